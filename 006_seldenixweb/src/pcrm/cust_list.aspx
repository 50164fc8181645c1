<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.cust_list" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("menu_res", "cust_list") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function Hightlight_bg(id) { document.getElementById(id).style.backgroundColor = '#e3ecf8'; }
function Restore_bg(id, c) { document.getElementById(id).style.backgroundColor = ''; }
</script></head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="cust_list.aspx">
<table width="100%"><tr><td nowrap>
<%= utils.getRes("bugr_res", "ptWORD") %><input name="kwd" class="input" value="<%= Server.HtmlEncode(sKeyWord & "") %>">
<%= utils.getRes("pcrm_res", "pcrm_cust_list_5") %><select name="crelation" class="input"><%= utils.getCollListHtmlOptions("cust_relation", sCRelation, "", True) %></select>
<%= utils.getRes("pcrm_res", "pcrm_cust_list_4") %><select name="ctype" class="input"><%= utils.getCollListHtmlOptions("cust_type", sCType, "", True) %></select>
<%= utils.getRes("pcrm_res", "pcrm_trace_man") %><select name="ctraceuser" class="input"><%= utils.getUserListHtmlOptions(sCTraceUser, "", True) %></select>
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_SUBMIT_ADD") %>" onclick="location.href='cust_edit.aspx?acttype=SUBMIT&act=ADD';">
</td></tr></table>
<table width="100%"><tr><%= oList.WGDisplayGridTopHeader() %></tr></table>
<% oList.WGDisplayGrid("100%", "") %>
</form>
<%= oList.WGWriteShowDetail("cust", sGuidListString & "", "cust_detail_frame.aspx") %>
</body>
</html>
