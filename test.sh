#!/bin/bash
# Builds the site and the tests, makes a fresh database, starts the host on loopback, runs the
# tests and stops the host; exits non-zero when a test fails.
set -e
cd "$(dirname "$0")"
dotnet build tests -nologo -v q
rm -f src/App_Data/blog.db
./start.sh &
site=$!
trap 'kill $site' EXIT
for i in $(seq 120); do
    curl -sf -o /dev/null http://127.0.0.1:8080/BlogDisplay.aspx && break
    sleep 1
done
dotnet test tests --no-build -nologo
