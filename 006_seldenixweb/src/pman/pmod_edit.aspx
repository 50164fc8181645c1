<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.pmod_edit" %>
<%@ Import Namespace="seldenix.common" %>
<% Dim bInput As Boolean = (sAction = "ADD" Or sAction = "EDIT") %>
<html>
<head><title><%= utils.getRes("pman_res", "proj_Module_Title") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript" src="../check.js"></script>
<script language="javascript">
<%= oedit.WEExtendFieldSetScript() %>
</script>
</head>
<body>
<font color="red"><%= sMsg %> <%= sNoRecordMsg %></font>
<% If Not bDeleteFlag Then %>
<form name="frmpmodadd" id="frmpmodadd" method="post" action="pmod_edit.aspx?pguid=<%= Server.UrlEncode(pguid & "") %>&mguid=<%= Server.UrlEncode(mguid & "") %>&acttype=<%= Server.UrlEncode(sActionType & "") %>&act=<%= Server.UrlEncode(sAction & "") %>&submit=Y" onsubmit="return WECheck();">
<table width="100%" class="tb1">
<tr><td align="right"><%= utils.getRes("pman_res", "pmParent") %></td><td colspan="7">
<% If bInput Then %><select name="mparent" class="input"><%= utils.getPModTreeHtmlOptions(pguid, sMParent & "", " ", True) %></select>
<% Else %><input type="hidden" name="mparent" value="<%= Server.HtmlEncode(sMParent & "") %>"><%= Server.HtmlEncode(utils.getProjModValue(pguid, sMParent & "", "pmname") & "") %><% End If %></td></tr>
<% For Each c As Object In oedit.garrWEControls %><% If IsArray(c) Then %><tr><%= oedit.WEShowControl(c(0)) %></tr>
<% End If %><% Next %>
<tr><td colspan="8" align="center">
<% If sAction = "VIEW" Then %>
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gs_EDIT") %>" onclick="location.href='pmod_edit.aspx?acttype=MODIFY&act=EDIT&pguid=<%= Server.UrlEncode(pguid & "") %>&mguid=<%= Server.UrlEncode(mguid & "") %>';">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gs_DELETE") %>" onclick="if (confirm('<%= HttpUtility.JavaScriptStringEncode(utils.getRes("sysconfig_res", "msDelete_confirm") & "") %>')) location.href='pmod_edit.aspx?acttype=DELETE&act=DELETE&pguid=<%= Server.UrlEncode(pguid & "") %>&mguid=<%= Server.UrlEncode(mguid & "") %>';">
<% Else %>
<% If sAction = "ADD" Then %><input type="checkbox" name="addmore" id="addmore" value="Y"><label for="addmore"><%= utils.getRes("pub_res", "gsBTN_SUBMIT_ADD") %></label><% End If %>
<input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>">
<% End If %>
<input type="button" class="btn" value="<%= utils.getRes("pman_res", "proj_Module_Title") %>" onclick="location.href='pmod_list.aspx?pguid=<%= Server.UrlEncode(pguid & "") %>';">
</td></tr>
</table>
</form>
<script language="javascript">
function WECheck() {
<% If sAction = "EDIT" And mguid & "" <> "" Then %><%= GetChildren(mguid) %>
  if (document.frmpmodadd.mparent.value == '<%= HttpUtility.JavaScriptStringEncode(mguid & "") %>') return false;
<% End If %>
<%= oedit.gsWECheckScript %> return true; }
</script>
<% End If %>
</body>
</html>
