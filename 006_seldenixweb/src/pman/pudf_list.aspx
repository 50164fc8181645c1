<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.pudf_list" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pman_res", "proj_Custom_Title") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(id) { var e = document.getElementById(id); if (e) e.className = 'tdhglight'; }
function Restore_bg(id, c) { var e = document.getElementById(id); if (e) e.className = c; }
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="pudf_list.aspx">
<input type="hidden" name="pguid" value="<%= Server.HtmlEncode(msPGuid & "") %>">
<input type="hidden" name="objtp" value="<%= Server.HtmlEncode(objtp & "") %>">
<table width="100%"><tr><td nowrap><b><%= Server.HtmlEncode(getObjtpDesc(objtp) & "") %></b>
<input type="button" class="btn" value="Import defaults" onclick="location.href='pudf_edit.aspx?acttype=FUNCTION&act=IMPORT&pguid=<%= Server.UrlEncode(msPGuid & "") %>&objtp=<%= Server.UrlEncode(objtp & "") %>';">
<a href="pudfobjtp_list.aspx?pguid=<%= Server.UrlEncode(msPGuid & "") %>"><%= utils.getRes("pman_res", "proj_Custom_Title") %></a>
</td></tr></table>
<table width="100%"><tr><%= olist.WGDisplayGridTopHeader() %></tr></table>
<% olist.WGDisplayGrid("100%", "") %>
</form>
</body>
</html>
