<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.porder_edit" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pman_res", "order_manage") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript" src="../check.js"></script>
<script language="javascript">
function createDatePicker(n, y, m, d) { function p(v) { return (v < 10 ? '0' : '') + v; } document.write('<input class="input" size="10" name="' + n + '" id="' + n + '" value="' + y + '-' + p(m) + '-' + p(d) + '">'); }
function fv(n) { var e = document.frmporderadd.elements[n]; return e ? e.value : ''; }
function calcWorktime() {
	var w = document.frmWorktime;
	w.caltype.value = fv('calculatetype'); w.datefrom.value = fv('orderstartdate'); w.dateto.value = fv('orderenddate');
	w.pguid.value = fv('pguid'); w.vguid.value = fv('vguid'); w.submit();
}
<%= oedit.WEExtendFieldSetScript() %>
</script>
</head>
<body>
<font color="red"><%= sMsg %> <%= sNoRecordMsg %></font>
<% If Not bDeleteFlag Then %>
<form name="frmporderadd" id="frmporderadd" method="post" enctype="multipart/form-data" action="porder_edit.aspx?pguid=<%= Server.UrlEncode(pguid & "") %>&fguid=<%= Server.UrlEncode(fguid & "") %>&acttype=<%= Server.UrlEncode(sActionType & "") %>&act=<%= Server.UrlEncode(sAction & "") %>&submit=Y" onsubmit="return WECheck();">
<input type="hidden" name="url" value="<%= Server.HtmlEncode(utils.getReturnUrl() & "") %>">
<table width="100%" class="tb1">
<% For Each c As Object In oedit.garrWEControls %><% If IsArray(c) Then %><tr><%= oedit.WEShowControl(c(0)) %></tr>
<% End If %><% Next %>
<tr><td colspan="8" align="center">
<% If sAction = "VIEW" Then %>
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gs_EDIT") %>" onclick="location.href='porder_edit.aspx?acttype=MODIFY&act=EDIT&fguid=<%= Server.UrlEncode(fguid & "") %>';">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gs_DELETE") %>" onclick="if (confirm('<%= HttpUtility.JavaScriptStringEncode(utils.getRes("sysconfig_res", "msDelete_confirm") & "") %>')) location.href='porder_edit.aspx?acttype=DELETE&act=DELETE&fguid=<%= Server.UrlEncode(fguid & "") %>';">
<% Else %>
<input type="button" class="btn" value="<%= utils.getRes("pman_res", "Proj_Develop_Worktime") %>" onclick="calcWorktime();">
<input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>">
<% End If %>
<input type="button" class="btn" value="<%= utils.getRes("pman_res", "order_manage") %>" onclick="location.href='porder_list.aspx';">
</td></tr>
</table>
</form>
<script language="javascript">function WECheck() { <%= oedit.gsWECheckScript %> return true; }</script>
<form name="frmWorktime" method="post" action="porder_worktime.aspx" target="fWorktime">
<input type="hidden" name="formname" value="frmporderadd"><input type="hidden" name="durname" value="developworktime">
<input type="hidden" name="caltype"><input type="hidden" name="datefrom"><input type="hidden" name="dateto">
<input type="hidden" name="pguid"><input type="hidden" name="vguid">
</form>
<iframe name="fWorktime" style="display:none"></iframe>
<% End If %>
</body>
</html>
