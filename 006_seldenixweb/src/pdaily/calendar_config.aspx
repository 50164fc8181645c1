<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.calendar_config" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getCollInfo("CALTYPE", caltype & "", "") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function Hightlight_bg(id) { document.getElementById(id).style.backgroundColor = '#e3ecf8'; }
function Restore_bg(id, c) { document.getElementById(id).style.backgroundColor = ''; }
</script>
<script language="javascript">
function DeleteCalCfg(s) { return confirm('<%= utils.getRes("pub_res", "gsMSG_DELCONF") %>'); }
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="calendar_config.aspx">
<select name="lstcalendar" class="input"><%= utils.getCollListHtmlOptions("CALTYPE", caltype & "", "", True) %></select>
<select name="sltYear" class="input"><%= odaily.getYearHtmlOptions(syear, "") %></select>
<select name="sltDateType" class="input"><%= utils.getCollListHtmlOptions("DATESTYLE", datetype & "", "", True) %></select>
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
</form>
<table width="100%" border="1" cellspacing="0" cellpadding="1">
<%= GetRowHTML() %>
</table>
<br>
<form name="frmAdd" id="frmAdd" method="get" action="calendar_config.aspx">
<input type="hidden" name="saction" value="save">
<input type="hidden" name="sltYear" value="<%= Server.HtmlEncode(syear & "") %>">
<input type="hidden" name="lstcalendar" value="<%= Server.HtmlEncode(caltype & "") %>">
<input name="txtdateselFrom" class="input" size="10" value="<%= utils.getDateServerString(utils.GetNowDate()) %>"> ~
<input name="txtdateselTo" class="input" size="10" value="<%= utils.getDateServerString(utils.GetNowDate()) %>">
<select name="lstcalendar2" class="input"><%= utils.getCollListHtmlOptions("CALTYPE", caltype & "", "", True) %></select>
<select name="sltDateType2" class="input"><%= utils.getCollListHtmlOptions("DATESTYLE", "", "", True) %></select>
<input name="memo" class="input" maxlength="200">
<input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_SUBMIT_ADD") %>">
</form>
</body>
</html>
