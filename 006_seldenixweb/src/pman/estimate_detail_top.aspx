<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.proj_state_detail_top" %>
<%@ Import Namespace="seldenix.common" %>
<%-- The estimate's tabs: proj_state_detail_top's, with the estimate form in place of the report form. --%>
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
<table width="98%" align="center"><tr><td nowrap><b><%= Server.HtmlEncode(msPName & "") %></b>
<%= Server.HtmlEncode(utils.getProjVerValue(msPGuid & "", sVguid & "", "pvname") & "") %> <%= Server.HtmlEncode(sEstimate_chance & "") %></td></tr></table>
<%= DspMenu().Replace("proj_state_edit.aspx", "estimate_edit.aspx") %>
<script language="javascript">
SetStyle('<%= HttpUtility.JavaScriptStringEncode(defM & "") %>', '', <%= defbYellow %>);
parent.fdown.location.replace('<%= HttpUtility.JavaScriptStringEncode(Replace(defUrl & "", "proj_state_edit.aspx", "estimate_edit.aspx") & "pguid=" & Server.UrlEncode(msPGuid & "") & "&eguid=" & Server.UrlEncode(sProjsGuid & "")) %>');
</script>
</body>
</html>
