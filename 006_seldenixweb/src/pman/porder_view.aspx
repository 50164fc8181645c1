<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.porder_view" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pman_res", "proj_order_datetimes") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(id) { var e = document.getElementById(id); if (e) e.className = 'tdhglight'; }
function Restore_bg(id, c) { var e = document.getElementById(id); if (e) e.className = c; }
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',scrollbars=yes,resizable=yes'); }
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="porder_view.aspx">
<input type="hidden" name="pguid" value="<%= Server.HtmlEncode(msPGuid & "") %>">
<table width="100%"><tr><td nowrap>
<%= utils.getRes("bugr_res", "ptWORD") %><input name="kwd" class="input" value="<%= Server.HtmlEncode(sKeyWord & "") %>">
<input type="hidden" name="state" value="<%= Server.HtmlEncode(sPOrderState & "") %>">
<input type="checkbox" name="chkdate" id="chkdate" value="on"<%= If(sChkDate & "" = "on", " checked", "") %>><label for="chkdate"><%= utils.getRes("pman_res", "Proj_Order_Date") %></label>
<input name="txtdate1" class="input" size="10" value="<%= Server.HtmlEncode(utils.FmtTime100(sDate1) & "") %>">-<input name="txtdate2" class="input" size="10" value="<%= Server.HtmlEncode(utils.FmtTime100(sDate2) & "") %>">
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
</td></tr></table>
<table width="100%"><tr><%= olist.WGDisplayGridTopHeader() %></tr></table>
<% olist.WGDisplayGrid("100%", "") %>
</form>
</body>
</html>
