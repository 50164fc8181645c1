<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.pmem_list" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pman_res", "proj_Member_Title") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(id) { var e = document.getElementById(id); if (e) e.className = 'tdhglight'; }
function Restore_bg(id, c) { var e = document.getElementById(id); if (e) e.className = c; }
</script>
</head>
<body>
<% Dim sBack As String = utils.SUrlEnc(Request.ServerVariables("URL") & "?" & utils.getQueryStringPara()) %>
<form name="frmSearch" id="frmSearch" method="get" action="pmem_list.aspx">
<input type="hidden" name="pguid" value="<%= Server.HtmlEncode(msPGuid & "") %>">
<table width="100%"><tr><td nowrap><b><%= Server.HtmlEncode(msPName & "") %></b>
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_SUBMIT_ADD") %>" onclick="location.href='../sysconfig/uproj_edit.aspx?type=ENTER&caller=proj&pguid=<%= Server.UrlEncode(msPGuid & "") %>&url=<%= sBack %>';">
<input type="button" class="btn" value="<%= utils.getRes("pdaily_res", "msADDRow") %>" onclick="location.href='pmember_add_batch.aspx?pguid=<%= Server.UrlEncode(msPGuid & "") %>&url=<%= sBack %>';">
</td></tr></table>
<table width="100%"><tr><%= olist.WGDisplayGridTopHeader() %></tr></table>
<% olist.WGDisplayGrid("100%", "") %>
</form>
</body>
</html>
