<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.pfiles_edit" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pman_res", "proj_Files_Title") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript" src="../check.js"></script>
<script language="javascript">
function createDatePicker(n, y, m, d) { function p(v) { return (v < 10 ? '0' : '') + v; } document.write('<input class="input" size="10" name="' + n + '" id="' + n + '" value="' + y + '-' + p(m) + '-' + p(d) + '">'); }
<%= oedit.WEExtendFieldSetScript() %>
</script>
</head>
<body>
<font color="red"><%= sMsg %> <%= sNoRecordMsg %></font>
<% If Not bDeleteFlag Then %>
<form name="frmpfilesadd" id="frmpfilesadd" method="post" enctype="multipart/form-data" action="pfiles_edit.aspx?pguid=<%= Server.UrlEncode(pguid & "") %>&fguid=<%= Server.UrlEncode(fguid & "") %>&acttype=<%= Server.UrlEncode(sActionType & "") %>&act=<%= Server.UrlEncode(sAction & "") %>&submit=Y" onsubmit="return WECheck();">
<input type="hidden" name="url" value="<%= Server.HtmlEncode(utils.getReturnUrl() & "") %>">
<table width="100%" class="tb1">
<% For Each c As Object In oedit.garrWEControls %><% If IsArray(c) Then %><tr><%= oedit.WEShowControl(c(0)) %></tr>
<% End If %><% Next %>
<tr><td colspan="8" align="center">
<% If sAction = "VIEW" Then %>
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gs_EDIT") %>" onclick="location.href='pfiles_edit.aspx?acttype=MODIFY&act=EDIT&pguid=<%= Server.UrlEncode(pguid & "") %>&fguid=<%= Server.UrlEncode(fguid & "") %>';">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gs_DELETE") %>" onclick="if (confirm('<%= HttpUtility.JavaScriptStringEncode(utils.getRes("sysconfig_res", "msDelete_confirm") & "") %>')) location.href='pfiles_edit.aspx?acttype=DELETE&act=DELETE&pguid=<%= Server.UrlEncode(pguid & "") %>&fguid=<%= Server.UrlEncode(fguid & "") %>';">
<% Else %>
<input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>">
<% End If %>
<input type="button" class="btn" value="<%= utils.getRes("pman_res", "proj_Files_Title") %>" onclick="location.href='pfiles_list.aspx?pguid=<%= Server.UrlEncode(pguid & "") %>';">
</td></tr>
</table>
</form>
<script language="javascript">function WECheck() { <%= oedit.gsWECheckScript %> return true; }</script>
<% End If %>
</body>
</html>
