<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.pudf_edit" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pman_res", "proj_Custom_Title") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript" src="../check.js"></script>
<script language="javascript">
<%= oedit.WEExtendFieldSetScript() %>
</script>
</head>
<body>
<font color="red"><%= sMsg %> <%= sMsgImportSuccess %></font>
<% If sAction <> "IMPORT" Then %>
<form name="frmpfilesadd" id="frmpfilesadd" method="post" action="pudf_edit.aspx?pguid=<%= Server.UrlEncode(pguid & "") %>&udfguid=<%= Server.UrlEncode(udfguid & "") %>&objtp=<%= Server.UrlEncode(objtp & "") %>&acttype=<%= Server.UrlEncode(sActionType & "") %>&act=<%= Server.UrlEncode(sAction & "") %>&submit=Y" onsubmit="return WECheck();">
<table width="100%" class="tb1">
<% For Each c As Object In oedit.garrWEControls %><% If IsArray(c) Then %><tr><%= oedit.WEShowControl(c(0)) %></tr>
<% End If %><% Next %>
<tr><td colspan="8" align="center">
<% If sAction = "EDIT" Then %>
<input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>">
<% Else %>
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gs_EDIT") %>" onclick="location.href='pudf_edit.aspx?acttype=MODIFY&act=EDIT&pguid=<%= Server.UrlEncode(pguid & "") %>&udfguid=<%= Server.UrlEncode(udfguid & "") %>&objtp=<%= Server.UrlEncode(objtp & "") %>';">
<% End If %>
</td></tr>
</table>
</form>
<script language="javascript">function WECheck() { <%= oedit.gsWECheckScript %> return true; }</script>
<% End If %>
<a href="pudf_list.aspx?pguid=<%= Server.UrlEncode(pguid & "") %>&objtp=<%= Server.UrlEncode(objtp & "") %>"><%= utils.getRes("pman_res", "proj_Custom_Title") %></a>
</body>
</html>
