<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.user_level_set" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("sysconfig_res", "usrWorkLevel") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(id) { var e = document.getElementById(id); if (e) e.className = 'tdhglight'; }
function Restore_bg(id, c) { var e = document.getElementById(id); if (e) e.className = c; }
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',scrollbars=yes,resizable=yes'); }
function doSave() { document.frmSearch.hidAct.value = 'UPDATE'; document.frmSearch.submit(); }
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="post" action="user_level_set.aspx">
<input type="hidden" name="hidAct" value="">
<%-- SubmitUpdateData skips the first value of each field list, so one empty set comes first. --%>
<input type="hidden" name="hidGguid" value=""><input type="hidden" name="txtWorktimeprice" value=""><input type="hidden" name="txtContractprice" value="">
<input type="hidden" name="cboHeadshiplevel" value=""><input type="hidden" name="cboTeclevel" value=""><input type="hidden" name="cboSeniormember" value="">
<table width="100%"><tr><td nowrap>
<%= utils.getRes("bugr_res", "ptWORD") %><input name="txtKwd" class="input" value="<%= Server.HtmlEncode(sKeyWord & "") %>">
<%= utils.getRes("sysconfig_res", "strsys_ustate") %><select name="cboStatus" class="input"><%= utils.getCollListHtmlOptions("USER_STATUS", sStatus & "", "", True) %></select>
<%= utils.getRes("sysconfig_res", "strisvalid") %><select name="cboIsvalid" class="input"><%= utils.getCollListHtmlOptions("VALID", sValid & "", "", True) %></select>
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>" onclick="doSave();">
<% If sPerform = "SUCCESS" Then %><font color="red"><%= utils.getRes("sysconfig_res", "strUpdateSuccess") %></font><% End If %>
</td></tr></table>
<table width="100%"><tr><%= olist.WGDisplayGridTopHeader() %></tr></table>
<% olist.WGDisplayGrid("100%", "") %>
</form>
<%= olist.WGWriteShowDetail("user", sGuidListString & "", "../sysconfig/user_detail_frame.aspx") %>
</body>
</html>
