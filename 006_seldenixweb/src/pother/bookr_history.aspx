<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.bookr_history" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("resource_res", "book_history") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function Hightlight_bg(id) { document.getElementById(id).style.backgroundColor = '#e3ecf8'; }
function Restore_bg(id, c) { document.getElementById(id).style.backgroundColor = ''; }
</script></head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="bookr_history.aspx">
<input type="hidden" name="bguid" value="<%= Server.HtmlEncode(sBookGuid & "") %>">
<table width="100%"><tr><%= listlib.WGDisplayGridTopHeader() %></tr></table>
<% listlib.WGDisplayGrid("100%", "") %>
</form>
</body>
</html>
