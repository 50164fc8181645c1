<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.cust_search" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("sysconfig_res", "strsearchtitle") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript" src="../check.js"></script>
<script language="javascript">
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function Hightlight_bg(id) { document.getElementById(id).style.backgroundColor = '#e3ecf8'; }
function Restore_bg(id, c) { document.getElementById(id).style.backgroundColor = ''; }
</script>
<script language="javascript">
function createDatePicker(n, y, m, d) { function p(v) { return (v < 10 ? '0' : '') + v; } document.write('<input class="input" size="10" name="' + n + '" id="' + n + '" value="' + y + '-' + p(m) + '-' + p(d) + '">'); }
function SetRtnVal(sGuid, sCode) {
	var f = window.opener.document.forms['<%= HttpUtility.JavaScriptStringEncode(tform & "") %>'];
	f.elements['<%= HttpUtility.JavaScriptStringEncode(tvalue & "") %>'].value = sGuid;
	f.elements['<%= HttpUtility.JavaScriptStringEncode(ttitle & "") %>'].value = sCode;
	window.close();
}
</script>
</head>
<body>
<form name="frmbgadd" id="frmbgadd" method="post" action="cust_search.aspx?submit=Y" onsubmit="return WECheck();">
<table width="100%" class="tb1">
<% For Each c As Object In oEdit.garrWEControls %><% If IsArray(c) Then %><tr><%= oEdit.WEShowControl(c(0)) %></tr>
<% End If %><% Next %>
<tr><td colspan="2" align="center"><input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>"></td></tr>
</table>
<table width="100%"><tr><%= oList.WGDisplayGridTopHeader() %></tr></table>
<% oList.WGDisplayGrid("100%", "") %>
</form>
<script language="javascript"><%= oEdit.WEExtendFieldSetScript() %>function WECheck() { <%= oEdit.gsWECheckScript %> return true; }</script>
<%= oList.WGWriteShowDetail("cust", sGuidListString & "", "cust_detail_frame.aspx") %>
</body>
</html>
