<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.cust_link_contract" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pcrm_res", "cust_contract_title") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function Hightlight_bg(id) { document.getElementById(id).style.backgroundColor = '#e3ecf8'; }
function Restore_bg(id, c) { document.getElementById(id).style.backgroundColor = ''; }
</script>
<script language="javascript">
function showdetailccontract(sGuid) { location.href = 'ccontract_edit.aspx?cguid=<%= Server.UrlEncode(msCGuid & "") %>&conguid=' + encodeURIComponent(sGuid); }
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="cust_link_contract.aspx">
<input type="hidden" name="cguid" value="<%= Server.HtmlEncode(msCGuid & "") %>">
<table width="100%"><tr><td nowrap>
<%= utils.getRes("bugr_res", "ptWORD") %><input name="kwd" class="input" value="<%= Server.HtmlEncode(sKeyWord & "") %>">
<%= utils.getRes("pcrm_res", "pcrm_contract_detail_6") %><select name="pguid" class="input"><%= utils.getProjListHtmlOptions(sPguid, " -------- ", False) %></select>
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_SUBMIT_ADD") %>" onclick="location.href='ccontract_edit.aspx?acttype=SUBMIT&act=ADD&cguid=<%= Server.UrlEncode(msCGuid & "") %>';">
</td></tr></table>
<table width="100%"><tr><%= oList.WGDisplayGridTopHeader() %></tr></table>
<% oList.WGDisplayGrid("100%", "") %>
</form>
</body>
</html>
