<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.user_listaddr" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("sysconfig_res", "strsearchtitle") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function Hightlight_bg(id) { document.getElementById(id).style.backgroundColor = '#e3ecf8'; }
function Restore_bg(id, c) { document.getElementById(id).style.backgroundColor = ''; }
</script></head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="user_listaddr.aspx">
<table width="100%"><tr><td nowrap>
<%= utils.getRes("bugr_res", "ptWORD") %><input name="kwd" class="input" value="<%= Server.HtmlEncode(sKeyWord & "") %>">
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
</td></tr></table>
<table width="100%"><tr><%= oList.WGDisplayGridTopHeader() %></tr></table>
<% oList.WGDisplayGrid("100%", "") %>
</form>
<%= oList.WGWriteShowDetail("user", sGuidListString & "", "user_detail_frame.aspx") %>
</body>
</html>
