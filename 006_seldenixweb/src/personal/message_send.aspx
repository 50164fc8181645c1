<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.message_send" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("personal_res", "msPERSONAL_MSGDETAIL_TITLE") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript" src="../check.js"></script>
<script language="javascript">
function AddReceiver(o) {
	var f = document.fsend.uname;
	if (o.value != '') f.value = (f.value == '' ? '' : f.value + ',') + o.value;
	o.selectedIndex = 0;
}
</script>
</head>
<body>
<% If Action = "send" Then %><p class="msg"><% For Each g As String In Split(sUname & "", ",") %><% If g <> "" Then %><%= Server.HtmlEncode(utils.getUserValue(g, "uname") & "") %> (<%= utils.getRes("personal_res", If(utils.getOnlineInfobyUserGuid(g) Is Nothing, "msPERSONAL_NOTONLINE", "msPERSONAL_ONLINE")) %>) <% End If %><% Next %></p><% End If %>
<form name="fsend" id="fsend" method="post" enctype="multipart/form-data" action="message_send.aspx?action=send" onsubmit="return WECheck();">
<table width="100%" class="tb1">
<% For Each c As Object In oEdit.garrWEControls %><% If IsArray(c) Then %><tr><%= oEdit.WEShowControl(c(0)) %></tr>
<% End If %><% Next %>
<tr><td></td><td>
<select class="input" onchange="AddReceiver(this);"><%= utils.getUserListHtmlOptions("", " -------- ", True) %></select>
<select class="input" onchange="AddReceiver(this);"><%= getProjListHtmlOptions2(" -------- ", True) %></select>
<select class="input" onchange="AddReceiver(this);"><%= getDepartmentListHtmlOptions(" -------- ", True) %></select>
</td></tr>
<tr><td colspan="2" align="center"><input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_Close") %>" onclick="window.close();"></td></tr>
</table>
</form>
<script language="javascript">
<%= oEdit.WEExtendFieldSetScript() %>function WECheck() { <%= oEdit.gsWECheckScript %> return true; }
if (document.fsend.uname.value == '') document.fsend.uname.value = '<%= HttpUtility.JavaScriptStringEncode(sOriginSender & "") %>';
</script>
</body>
</html>
