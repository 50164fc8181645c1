<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.user_permission" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("sysconfig_res", "strpermtitle") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<font color="red"><%= strMsg %></font>
<form name="frmperm" id="frmperm" method="post" action="user_permission.aspx?uguid=<%= Server.UrlEncode(muguid & "") %>&submit=Y">
<table width="100%">
<% Dim aPerm As Object = marray.gSysPerm %>
<% If IsArray(aPerm) Then %>
<% For i As Integer = 0 To UBound(aPerm) - 2 Step 3 %>
<tr><td><fieldset><legend><b><%= aPerm(i + 1) %></b></legend><%= WritePermArray(aPerm(i), aPerm(i + 2)) %></fieldset></td></tr>
<% Next %>
<% End If %>
<tr><td align="center"><input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>"></td></tr>
</table>
</form>
</body>
</html>
