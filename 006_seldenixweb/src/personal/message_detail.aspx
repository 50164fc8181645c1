<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.message_detail" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("personal_res", "msPERSONAL_MSGDETAIL_TITLE") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<% If bDeleted Then %>
<font color="red"><%= utils.getRes("pub_res", "ptMsgDelSuccess") %></font>
<% ElseIf objRst.EOF Then %>
<font color="red"><%= utils.getRes("pub_res", "gsMSG_ComNoRecord") %></font>
<% Else %>
<table width="100%" class="tb1">
<tr><td class="tdtitle" nowrap><%= utils.getRes("personal_res", "msP_MSG_SENDER") %></td><td><%= Server.HtmlEncode(utils.getUserValue(objRst("sender").Value.ToString(), "uname") & "") %></td></tr>
<tr><td class="tdtitle" nowrap><%= utils.getRes("personal_res", "msP_MSG_RECVER") %></td><td><%= Server.HtmlEncode(utils.getUserValue(objRst("receiver").Value.ToString(), "uname") & "") %></td></tr>
<tr><td class="tdtitle" nowrap><%= utils.getRes("personal_res", "msP_MSG_TIME") %></td><td><%= utils.FmtTime100(objRst("createtime").Value.ToString()) %></td></tr>
<tr><td class="tdtitle" nowrap><%= utils.getRes("personal_res", "msP_MSG_TITLE") %></td><td><%= Server.HtmlEncode(objRst("title").Value.ToString()) %></td></tr>
<% If objRst("link").Value.ToString() <> "" Then %>
<tr><td class="tdtitle" nowrap><%= utils.getRes("personal_res", "msLINKS") %></td><td><a href="<%= Server.HtmlEncode(objRst("link").Value.ToString()) %>" target="_blank"><%= Server.HtmlEncode(objRst("link").Value.ToString()) %></a></td></tr>
<% End If %>
<tr><td class="tdtitle" nowrap><%= utils.getRes("personal_res", "msPERSONAL_DETAIL_CONTENT") %></td><td><%= utils.getMDataShowHtml("content", objRst("content").Value.ToString(), "", "", "") %></td></tr>
<tr><td class="tdtitle" nowrap><%= utils.getRes("bugr_res", "ptBUGR_ATTACH") %></td><td><%= New upload().getFileListHtml("MESSAGE", sGuid & "", False, "../lib/") %></td></tr>
<tr><td colspan="2" align="center">
<input type="button" class="btn" value="<%= utils.getRes("personal_res", "msPERSONAL_BTN_REPLY") %>" onclick="location.href='message_send.aspx?action=reply&guid=<%= Server.UrlEncode(sGuid & "") %>';">
<input type="button" class="btn" value="<%= utils.getRes("personal_res", "msPERSONAL_BTN_FORWARD") %>" onclick="location.href='message_send.aspx?action=forward&guid=<%= Server.UrlEncode(sGuid & "") %>';">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gs_DELETE") %>" onclick="if (confirm('<%= utils.getRes("pub_res", "gsMSG_DELCONF") %>')) location.href='message_detail.aspx?action=delete&guid=<%= Server.UrlEncode(sGuid & "") %>';">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_Close") %>" onclick="window.close();">
</td></tr>
</table>
<% End If %>
</body>
</html>
