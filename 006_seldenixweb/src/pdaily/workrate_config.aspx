<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.workrate_config" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getCollInfo("CALTYPE", caltype & "", "") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function Hightlight_bg(id) { document.getElementById(id).style.backgroundColor = '#e3ecf8'; }
function Restore_bg(id, c) { document.getElementById(id).style.backgroundColor = ''; }
</script></head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="workrate_config.aspx">
<select name="lstcalendar" class="input" onchange="this.form.submit();"><%= utils.getCollListHtmlOptions("CALTYPE", caltype & "", "", True) %></select>
</form>
<form name="frmRate" id="frmRate" method="get" action="workrate_config.aspx">
<input type="hidden" name="saction" value="mod">
<input type="hidden" name="lstcalendar" value="<%= Server.HtmlEncode(caltype & "") %>">
<table width="100%" border="1" cellspacing="0" cellpadding="1">
<%= GetRowHTML(caltype) %>
</table>
<input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>">
</form>
</body>
</html>
