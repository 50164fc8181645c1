<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.user_edit" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("plan_res", "ptDETAIL") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript" src="../check.js"></script>
<script language="javascript">
function createDatePicker(n, y, m, d) { function p(v) { return (v < 10 ? '0' : '') + v; } document.write('<input class="input" size="10" name="' + n + '" id="' + n + '" value="' + y + '-' + p(m) + '-' + p(d) + '">'); }
</script>
</head>
<body>
<font color="red"><%= msLicenseError %> <%= sMsg %> <%= sNoRecordMsg %></font>
<form name="frmbgadd" id="frmbgadd" method="post" action="user_edit.aspx?acttype=<%= Server.UrlEncode(sActionType & "") %>&act=<%= Server.UrlEncode(sAction & "") %>&uguid=<%= Server.UrlEncode(sUguid & "") %>&submit=Y" onsubmit="return WECheck();">
<table width="100%" class="tb1">
<% For Each c As Object In oUser.Editor.garrWEControls %><% If IsArray(c) Then %><tr><%= oUser.Editor.WEShowControl(c(0)) %></tr>
<% End If %><% Next %>
<tr><td colspan="2" align="center">
<% If sAction = "VIEW" Then %>
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gs_EDIT") %>" onclick="location.href='user_edit.aspx?acttype=MODIFY&act=EDIT&uguid=<%= Server.UrlEncode(sUguid & "") %>';">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gs_DELETE") %>" onclick="if (confirm('<%= utils.getRes("pub_res", "gsMSG_DELCONF") %>')) location.href='user_edit.aspx?acttype=DELETE&act=DELETE&uguid=<%= Server.UrlEncode(sUguid & "") %>';">
<% ElseIf sAction <> "DELETE" Then %>
<input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>">
<% End If %>
</td></tr>
</table>
</form>
<script language="javascript"><%= oUser.Editor.WEExtendFieldSetScript() %>function WECheck() { <%= oUser.Editor.gsWECheckScript %> return true; }</script>
</body>
</html>
