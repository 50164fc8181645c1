<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.user_detail_top" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= Server.HtmlEncode(sUsername & "") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function SetStyle(i, sUrl) {
	try { parent.sM = i; } catch (e) {}
	for (var k = 0; document.getElementById('td' + k); k++) document.getElementById('td' + k).style.fontWeight = (k == i) ? 'bold' : 'normal';
	return true;
}
</script>
</head>
<body topmargin="0">
<table width="98%" align="center"><tr><td nowrap><%= Server.HtmlEncode(sWorkid & "") %> <b><%= Server.HtmlEncode(sUsercd & "") %></b> <%= Server.HtmlEncode(sUsername & "") %> [<%= utils.getCollInfo("user_department", sDepart & "", "") %>]</td></tr></table>
<%= DspMenu() %>
<% Dim sKey As String = "uguid"
   If defM & "" = "5" Then sKey = "txtuguid"
   If defM & "" = "6" Then sKey = "seluguid" %>
<script language="javascript">
SetStyle('<%= defM %>', '');
parent.fdown.location.replace('<%= defUrl %><%= sKey %>=<%= Server.UrlEncode(sUguid & "") %>');
</script>
</body>
</html>
