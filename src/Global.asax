<%@ Application Language="vb" Codebehind="Global.asax.vb" Inherits="wd03.Global" %>
