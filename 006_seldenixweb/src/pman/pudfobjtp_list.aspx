<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.pudfobjtp_list" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pman_res", "proj_Custom_Title") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(id) { var e = document.getElementById(id); if (e) e.className = 'tdhglight'; }
function Restore_bg(id, c) { var e = document.getElementById(id); if (e) e.className = c; }
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="pudfobjtp_list.aspx">
<input type="hidden" name="pguid" value="<%= Server.HtmlEncode(msPGuid & "") %>">
<table width="100%"><tr><%= olist.WGDisplayGridTopHeader() %></tr></table>
<% olist.WGDisplayGrid("100%", "") %>
</form>
</body>
</html>
