<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.prm_topframe" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head>
<link rel="stylesheet" href="main.css">
<script language="javascript">
// The tab cells' ids are l|c|f|r + menu code + _Y|_N; a click opens that menu in the menu frame.
function prmTopMenu_code(o) { return o.id.substring(1, o.id.length - 2); }
function prmTopMenu_onMouseDown(o) { parent.menu.location = 'prm_menu.aspx?m1=' + encodeURIComponent(prmTopMenu_code(o)); }
function prmTopMenu_onMouseOver(o) { }
function prmTopMenu_onMouseUp(o) { }
function prmTopMenu_onMouseOut(o) { }
function changeProject(v) { if (v != '') parent.menu.location = 'prm_menu.aspx?curpguid=' + encodeURIComponent(v); }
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
<table cellspacing="0" cellpadding="0"><tr><%= strMenu %></tr></table>
</body>
</html>
