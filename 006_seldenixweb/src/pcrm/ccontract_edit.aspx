<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.ccontract_edit" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pcrm_res", "cust_contract_title") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript" src="../check.js"></script>
<script language="javascript">
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function Hightlight_bg(id) { document.getElementById(id).style.backgroundColor = '#e3ecf8'; }
function Restore_bg(id, c) { document.getElementById(id).style.backgroundColor = ''; }
</script>
<script language="javascript">
function createDatePicker(n, y, m, d) { function p(v) { return (v < 10 ? '0' : '') + v; } document.write('<input class="input" size="10" name="' + n + '" id="' + n + '" value="' + y + '-' + p(m) + '-' + p(d) + '">'); }
</script>
</head>
<body>
<font color="red"><%= sMsg %> <%= sNoRecordMsg %></font>
<% If Not bDeleteFlag Then %>
<form name="frmbgadd" id="frmbgadd" method="post" enctype="multipart/form-data" action="ccontract_edit.aspx?acttype=<%= Server.UrlEncode(sActionType & "") %>&act=<%= Server.UrlEncode(sAction & "") %>&submit=Y&cguid=<%= Server.UrlEncode(cguid & "") %>&conguid=<%= Server.UrlEncode(conguid & "") %>" onsubmit="return WECheck();">
<input type="hidden" name="ccontract" value="<%= Server.HtmlEncode(conguid & "") %>">
<table width="100%" class="tb1">
<% For Each c As Object In oEdit.garrWEControls %><% If IsArray(c) Then %><tr><%= oEdit.WEShowControl(c(0)) %></tr>
<% End If %><% Next %>
<tr><td colspan="2" align="center">
<% If sAction = "VIEW" Then %>
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gs_EDIT") %>" onclick="location.href='ccontract_edit.aspx?acttype=MODIFY&act=EDIT&cguid=<%= Server.UrlEncode(cguid & "") %>&conguid=<%= Server.UrlEncode(conguid & "") %>';">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gs_DELETE") %>" onclick="if (confirm('<%= utils.getRes("pub_res", "gsMSG_DELCONF") %>')) location.href='ccontract_edit.aspx?acttype=DELETE&act=DELETE&cguid=<%= Server.UrlEncode(cguid & "") %>&conguid=<%= Server.UrlEncode(conguid & "") %>';">
<% Else %>
<input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>">
<% End If %>
<% If utils.getReturnUrl() <> "" Then %><input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_BACK") %>" onclick="location.href='<%= HttpUtility.JavaScriptStringEncode(utils.getReturnUrl() & "") %>';"><% End If %>
</td></tr>
</table>
</form>
<script language="javascript"><%= oEdit.WEExtendFieldSetScript() %>function WECheck() { <%= oEdit.gsWECheckScript %> return true; }</script>
<% End If %>
</body>
</html>
