<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.estimate_list" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("cateman_res", "EVALUATETIME_name") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(id) { var e = document.getElementById(id); if (e) e.className = 'tdhglight'; }
function Restore_bg(id, c) { var e = document.getElementById(id); if (e) e.className = c; }
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',scrollbars=yes,resizable=yes'); }
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="estimate_list.aspx">
<input type="hidden" name="hidAct" value="">
<table width="100%"><tr><td nowrap>
<%= utils.getRes("bugr_res", "ptWORD") %><input name="txtKwd" class="input" value="<%= Server.HtmlEncode(sKeyWord & "") %>">
<%= utils.getRes("plan_res", "ptProjName") %><select name="cboProject" class="input"><option value="all">*</option><%= utils.getProjListHtmlOptions(msPGuid & "", "", True) %></select>
<%= utils.getRes("plan_res", "ptVERSION") %><select name="cboVersion" class="input"><option value=""></option><% If msPGuid & "" <> "all" Then %><%= utils.getPVerListHtmlOptions(msPGuid, sVGuid & "", "", True) %><% End If %></select>
<%= utils.getRes("bugr_res", "ptSTATUS") %><select name="cboState" class="input"><%= utils.getCollListHtmlOptions("PROAPPLYSTATE", sState & "", "", True) %></select>
<%= utils.getRes("pman_res", "pmPROPOSER") %><select name="cboUser" class="input"><%= utils.getUserListHtmlOptions(sUGuid & "", "", True) %></select>
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
<input type="button" class="btn" value="<%= utils.getRes("reqr_res", "ptREQR_Approval") %>" onclick="document.frmSearch.hidAct.value='UNCONFIRM'; document.frmSearch.submit();">
<% If msPGuid & "" <> "all" And sVGuid & "" <> "" Then %>
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_SUBMIT_ADD") %>" onclick="location.href='estimate_edit.aspx?acttype=SUBMIT&act=E__N&pguid=<%= Server.UrlEncode(msPGuid & "") %>&vguid=<%= Server.UrlEncode(sVGuid & "") %>';">
<% End If %>
</td></tr></table>
<table width="100%"><tr><%= listlib.WGDisplayGridTopHeader() %></tr></table>
<% listlib.WGDisplayGrid("100%", "") %>
</form>
<%= listlib.WGWriteShowDetail("esti", sGuidListString & "", "estimate_detail_frame.aspx") %>
</body>
</html>
