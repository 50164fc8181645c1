<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.showcatch" %>
<html>
<head><title>showcatch</title></head>
<body>
Application<br>
<table border="1">
<% For Each sKey As String In Application.AllKeys %>
<tr><td valign="top"><%= Server.HtmlEncode(sKey & "") %></td><td><% WriteValue(Application(sKey), 0) %></td></tr>
<% Next %>
</table>
Session<br>
<table border="1">
<% For Each sKey As String In Session.Keys %>
<tr><td valign="top"><%= Server.HtmlEncode(sKey & "") %></td><td><% WriteValue(Session(sKey), 0) %></td></tr>
<% Next %>
</table>
<% debugOutPut() %>
</body>
</html>
