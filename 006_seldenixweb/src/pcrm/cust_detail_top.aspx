<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.cust_detail_top" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= Server.HtmlEncode(sCustName & "") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function SetStyle(i, sUrl, bYellow) {
	try { parent.sM = i; } catch (e) {}
	for (var k = 0; document.getElementById('td' + k); k++) document.getElementById('td' + k).style.fontWeight = (k == i) ? 'bold' : 'normal';
	return true;
}
</script>
</head>
<body topmargin="0">
<table width="98%" align="center"><tr><td nowrap><b><%= Server.HtmlEncode(sCustCD & "") %></b> <%= Server.HtmlEncode(sCustName & "") %>
 [<%= utils.getCollInfo("cust_relation", sCustRelation & "", "") %>] [<%= utils.getCollInfo("cust_type", sCustType & "", "") %>] <%= Server.HtmlEncode(utils.getUserValue(sCtraceUser & "", "uname") & "") %></td></tr></table>
<%= DspMenu() %>
<script language="javascript">
SetStyle('<%= defM %>', '', <%= defbYellow %>);
parent.fdown.location.replace('<%= defUrl %>cguid=<%= Server.UrlEncode(msCGuid & "") %>');
</script>
</body>
</html>
