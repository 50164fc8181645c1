<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.proj_detail_top" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= Server.HtmlEncode(msPName & "") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function SetStyle(i, sUrl, bYellow) {
	try { parent.sM = i; } catch (e) {}
	for (var k = 0; document.getElementById('td' + k); k++) document.getElementById('td' + k).style.fontWeight = (k == i) ? 'bold' : 'normal';
	return true;
}
</script>
</head>
<body topmargin="0">
<table width="98%" align="center"><tr><td nowrap><b><%= Server.HtmlEncode(msPName & "") %></b></td></tr></table>
<%= DspMenu() %>
<script language="javascript">
SetStyle('<%= HttpUtility.JavaScriptStringEncode(defM & "") %>', '', <%= defbYellow %>);
parent.fdown.location.replace('<%= HttpUtility.JavaScriptStringEncode(defUrl & "pguid=" & Server.UrlEncode(msPGuid & "")) %>');
</script>
</body>
</html>
