<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.user_list" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("sysconfig_res", "strsearchtitle") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function Hightlight_bg(id) { document.getElementById(id).style.backgroundColor = '#e3ecf8'; }
function Restore_bg(id, c) { document.getElementById(id).style.backgroundColor = ''; }
</script></head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="user_list.aspx">
<table width="100%"><tr><td nowrap>
<%= utils.getRes("bugr_res", "ptWORD") %><input name="kwd" class="input" value="<%= Server.HtmlEncode(sKeyWord & "") %>">
<%= utils.getRes("sysconfig_res", "strsys_department") %><select name="department" class="input"><%= utils.getCollListHtmlOptions("user_department", sDepartment, "", True) %></select>
<%= utils.getRes("sysconfig_res", "strsys_ustate") %><select name="status" class="input"><%= utils.getCollListHtmlOptions("USER_STATUS", sStatus, "", True) %></select>
<%= utils.getRes("sysconfig_res", "strisvalid") %><select name="isvalid" class="input"><%= utils.getCollListHtmlOptions("VALID", sValid, "", True) %></select>
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_SUBMIT_ADD") %>" onclick="location.href='user_edit.aspx?acttype=SUBMIT&act=ADD';">
<a href="user_addtext.aspx"><%= utils.getRes("sysconfig_res", "straddtitle") %></a>
<a href="user_listtext.aspx">TXT</a>
</td></tr></table>
<table width="100%"><tr><%= olist.WGDisplayGridTopHeader() %></tr></table>
<% olist.WGDisplayGrid("100%", "") %>
</form>
<%= olist.WGWriteShowDetail("user", sGuidListString & "", "user_detail_frame.aspx") %>
</body>
</html>
