<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.msgchat_send" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("personal_res", "msPERSONAL_MSGDETAIL_TITLE") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<form name="fsend" id="fsend" method="post" action="message_send.aspx?action=send">
<table width="100%" class="tb1">
<tr><td nowrap><%= utils.getRes("personal_res", "msP_MSG_RECVER") %></td>
<td><input type="hidden" name="uname" value="<%= Server.HtmlEncode(sOriginSender & "") %>"><%= Server.HtmlEncode(utils.getUserValue(sOriginSender & "", "uname") & "") %>
<select class="input" onchange="if (this.value != '') document.fsend.uname.value += ',' + this.value;"><%= getProjListHtmlOptions2(" -------- ", True) %></select></td></tr>
<tr><td nowrap><%= utils.getRes("personal_res", "msPERSONAL_MSGDETAIL_TITLE") %></td><td><input name="txtTitle" class="input" style="width:415px" maxlength="200"></td></tr>
<tr><td nowrap><%= utils.getRes("personal_res", "msPERSONAL_DETAIL_CONTENT") %></td><td><textarea name="txtContent" class="input" style="width:415px;height:90px"></textarea></td></tr>
<tr><td colspan="2" align="center"><input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_Close") %>" onclick="window.close();"></td></tr>
</table>
</form>
</body>
</html>
