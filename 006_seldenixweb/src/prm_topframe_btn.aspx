<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.prm_topframe_btn" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head>
<link rel="stylesheet" href="main.css">
<script language="javascript">
var m1project = <%= m1project %>, m2project = <%= m2project %>, m3project = <%= m3project %>;
// Breadcrumb click: the menu frame shows that level, this frame shows the shorter path.
function setMenu(m1, m2, m3, url, level) {
    parent.menu.location = url;
    location = 'prm_topframe_btn.aspx?m1=' + encodeURIComponent(m1) + '&m2=' + encodeURIComponent(m2) + '&m3=' + encodeURIComponent(m3);
}
function changeProject(v) {
    if (v != '') parent.menu.location = 'prm_menu_btn.aspx?curpguid=' + encodeURIComponent(v) + '&m1=<%= Server.UrlEncode(m1 & "") %>&m2=<%= Server.UrlEncode(m2 & "") %>';
}
</script>
</head>
<body style="margin:2px">
<table width="100%"><tr>
<td nowrap><b><%= utils.getProductTitle() %></b></td>
<td align="right" nowrap>
<form name="frmTop" style="margin:0">
<select name="selproj" class="input" onchange="changeProject(this.value);"><%= getUProjectListOptions() %></select>
<a href="login.aspx?action=logout" target="_top">Logout</a>
</form>
</td></tr></table>
<table cellspacing="0" cellpadding="0" class="tdtitle"><tr><%= strMenu %></tr></table>
</body>
</html>
