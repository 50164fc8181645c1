<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.proj_list" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("sysconfig_res", "strproj_list") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(id) { var e = document.getElementById(id); if (e) e.className = 'tdhglight'; }
function Restore_bg(id, c) { var e = document.getElementById(id); if (e) e.className = c; }
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',scrollbars=yes,resizable=yes'); }
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="proj_list.aspx">
<table width="100%"><tr><td nowrap>
<%= utils.getRes("bugr_res", "ptWORD") %><input name="kwd" class="input" value="<%= Server.HtmlEncode(sKeyWord & "") %>">
<%= utils.getRes("sysconfig_res", "strproj_admin") %><select name="padmin" class="input"><%= utils.getUserListHtmlOptions(sPAdmin & "", "", True) %></select>
<%= utils.getRes("sysconfig_res", "strproj_state") %><select name="pstatus" class="input"><%= utils.getCollListHtmlOptions("pPROJSTATE", sPStatus & "", "", True) %></select>
<%= utils.getRes("sysconfig_res", "strproj_valid") %><select name="pisvalid" class="input"><%= utils.getCollListHtmlOptions("VALID", sPIsValid & "", "", True) %></select>
<%= utils.getRes("pman_res", "pmcontrolEstimate") %><select name="iscontrol_esti" class="input"><%= utils.getCollListHtmlOptions("WHETHER", sIsControl_esti & "", "", True) %></select>
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_SUBMIT_ADD") %>" onclick="location.href='proj_edit.aspx?acttype=SUBMIT&act=ADD';">
</td></tr></table>
<table width="100%"><tr><%= olist.WGDisplayGridTopHeader() %></tr></table>
<% olist.WGDisplayGrid("100%", "") %>
</form>
<%= olist.WGWriteShowDetail("proj", sGuidListString & "", "proj_detail_frame.aspx") %>
</body>
</html>
