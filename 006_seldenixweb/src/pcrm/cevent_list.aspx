<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.cevent_list" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pcrm_res", "cust_event_title") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function Hightlight_bg(id) { document.getElementById(id).style.backgroundColor = '#e3ecf8'; }
function Restore_bg(id, c) { document.getElementById(id).style.backgroundColor = ''; }
</script>
<script language="javascript">
function showdetailcevent(sGuid) { location.href = 'cevent_edit.aspx?eguid=' + encodeURIComponent(sGuid); }
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="cevent_list.aspx">
<table width="100%"><tr><td nowrap>
<%= utils.getRes("bugr_res", "ptWORD") %><input name="kwd" class="input" value="<%= Server.HtmlEncode(sKeyWord & "") %>">
<%= utils.getRes("pcrm_res", "cust_event_phase") %><select name="eventphase" class="input"><%= utils.getCollListHtmlOptions("cust_event_phase", sEventPhase, "", True) %></select>
<%= utils.getRes("pcrm_res", "pcrm_event_list_4") %><select name="custmember" class="input"><%= utils.getUserListHtmlOptions(sCustMember, "", True) %></select>
<%= utils.getRes("pcrm_res", "pcrm_contract_detail_6") %><select name="pguid" class="input"><%= utils.getProjListHtmlOptions(sPguid, " -------- ", False) %></select>
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_SUBMIT_ADD") %>" onclick="location.href='cevent_edit.aspx?acttype=SUBMIT&act=ADD';">
</td></tr></table>
<table width="100%"><tr><%= oList.WGDisplayGridTopHeader() %></tr></table>
<% oList.WGDisplayGrid("100%", "") %>
</form>
<%= oList.WGWriteShowDetail("cust", sGuidListString2 & "", "cust_detail_frame.aspx") %>
</body>
</html>
