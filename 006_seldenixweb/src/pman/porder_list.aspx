<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.porder_list" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pman_res", "order_manage") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(id) { var e = document.getElementById(id); if (e) e.className = 'tdhglight'; }
function Restore_bg(id, c) { var e = document.getElementById(id); if (e) e.className = c; }
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',scrollbars=yes,resizable=yes'); }
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="porder_list.aspx">
<table width="100%"><tr><td nowrap>
<%= utils.getRes("bugr_res", "ptWORD") %><input name="kwd" class="input" value="<%= Server.HtmlEncode(sKeyWord & "") %>">
<%= utils.getRes("bugr_res", "ptSTATUS") %><select name="state" class="input"><%= utils.getCollListHtmlOptions("orderstate", sPOrderState & "", "", True) %></select>
<%= utils.getRes("pman_res", "Proj_Order_Type") %><select name="potype" class="input"><%= utils.getCollListHtmlOptions("order_type", sPOrderType & "", "", True) %></select>
<input type="checkbox" name="chkdate" id="chkdate" value="on"<%= If(sChkDate & "" = "on", " checked", "") %>><label for="chkdate"><%= utils.getRes("pman_res", "Proj_Order_Date") %></label>
<input name="txtdate1" class="input" size="10" value="<%= Server.HtmlEncode(utils.FmtTime100(sDate1) & "") %>">-<input name="txtdate2" class="input" size="10" value="<%= Server.HtmlEncode(utils.FmtTime100(sDate2) & "") %>">
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_SUBMIT_ADD") %>" onclick="location.href='porder_edit.aspx?acttype=SUBMIT&act=ADD';">
</td></tr></table>
<table width="100%"><tr><%= olist.WGDisplayGridTopHeader() %></tr></table>
<% olist.WGDisplayGrid("100%", "") %>
</form>
<%= olist.WGWriteShowDetail2("fguid", "porder_edit.aspx") %>
</body>
</html>
