<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.message_list" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("personal_res", "msP_MSG_TITLE") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function Hightlight_bg(id) { document.getElementById(id).style.backgroundColor = '#e3ecf8'; }
function Restore_bg(id, c) { document.getElementById(id).style.backgroundColor = ''; }
</script>
<script language="javascript">
function createDatePicker(n, y, m, d) { function p(v) { return (v < 10 ? '0' : '') + v; } document.write('<input class="input" size="10" name="' + n + '" id="' + n + '" value="' + y + '-' + p(m) + '-' + p(d) + '">'); }
function openwin640(sUrl, sName) { window.open(sUrl, sName, 'width=640,height=480,resizable=yes,scrollbars=yes'); }
function openwin800(sUrl, sName) { window.open(sUrl, sName, 'width=800,height=600,resizable=yes,scrollbars=yes'); }
function changechkdel() {
	var b = document.getElementById('chkdelall').checked;
	for (var i = 1; document.getElementById('chkdel' + i); i++) { var o = document.getElementById('chkdel' + i); if (!o.disabled) o.checked = b; }
}
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="post" action="message_list.aspx">
<input type="hidden" name="submitstate" value="Y">
<table width="100%" class="tb1"><tr>
<td nowrap><%= utils.getRes("bugr_res", "ptWORD") %><input name="kwd" class="input" value="<%= Server.HtmlEncode(sKeyWord & "") %>">
<select name="sendertype" class="input"><%= getSendUserTypeListHtmlOptions(sSenderType, "", False) %></select>
<select name="user" class="input"><%= utils.getUserListHtmlOptions(Replace(sUser & "", "''", "'"), "", True) %></select></td>
<%= oEdit.WEShowControl("txtdtadd") %>
<td nowrap><input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
<input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gs_DELETE") %>" onclick="return confirm('<%= utils.getRes("pub_res", "gsMSG_DELCONF") %>');">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_SUBMIT_ADD") %>" onclick="openwin640('message_send.aspx', '');"></td>
</tr></table>
<table width="100%"><tr><%= oList.WGDisplayGridTopHeader() %></tr></table>
<% oList.WGDisplayGrid("100%", "") %>
</form>
</body>
</html>
