#!/bin/bash
# Builds the site, creates its database when missing and serves it on
# http://127.0.0.1:8080/BlogDisplay.aspx until Ctrl-C.
set -e
cd "$(dirname "$0")"
dotnet build src/wd03.vbproj -nologo -v q
[ -f src/App_Data/blog.db ] || sqlite3 src/App_Data/blog.db < src/App_Data/blog.sql
mkdir -p .nginx
export PATH="$PWD/stubs:$PATH"
trap 'kill $(jobs -p) 2>/dev/null; exit' INT TERM
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 &
nginx -p "$PWD/" -c host/nginx.conf -e .nginx/error.log &
wait
