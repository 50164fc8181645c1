<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.comment_detail" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("comment_res", "ptCOMM_TITLE") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function Hightlight_bg(id) { document.getElementById(id).style.backgroundColor = '#e3ecf8'; }
function Restore_bg(id, c) { document.getElementById(id).style.backgroundColor = ''; }
</script></head>
<body>
<form name="form_addconf" id="form_addconf" method="get" action="comment_detail.aspx">
<input type="hidden" name="objguid" value="<%= Server.HtmlEncode(objGuid & "") %>">
<input type="hidden" name="objtp" value="<%= Server.HtmlEncode(objTp & "") %>">
<table width="100%"><tr><td nowrap>
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_SUBMIT_ADD") %>" onclick="location.href='comment_add.aspx?act=add&objguid=<%= Server.UrlEncode(objGuid & "") %>&objtp=<%= Server.UrlEncode(objTp & "") %>';">
</td><%= objList.WGDisplayGridTopHeader() %></tr></table>
<% objList.WGDisplayGrid("100%", "") %>
</form>
</body>
</html>
