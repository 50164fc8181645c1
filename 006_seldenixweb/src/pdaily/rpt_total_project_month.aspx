<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.rpt_total_project_month" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pdaily_res", "ptACTUALWORKTIME") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(id) { var e = document.getElementById(id); if (e) e.className = 'tdhglight'; }
function Restore_bg(id, c) { var e = document.getElementById(id); if (e) e.className = c; }
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="rpt_total_project_month.aspx">
<input type="hidden" name="show" value="data">
<table width="100%"><tr><td nowrap>
<%= utils.getRes("pdaily_res", "ptMONTHRPT_TIME") %>
<input name="txtdate1" class="input" size="10" value="<%= Server.HtmlEncode(utils.FmtTime100(sDate1) & "") %>">-<input name="txtdate2" class="input" size="10" value="<%= Server.HtmlEncode(utils.FmtTime100(sDate2) & "") %>">
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
</td></tr></table>
</form>
<table width="100%" class="tb1" border="1" cellspacing="0" cellpadding="1">
<tr class="tdtitle" align="center">
<td nowrap><%= utils.getRes("ptest_res", "ptPROJ_NAME") %></td><td nowrap><%= utils.getRes("pdaily_res", "msPROJECT_MANAGER") %></td>
<td nowrap><%= utils.getRes("pdaily_res", "msNORMAL_WORK") %></td><td nowrap><%= utils.getRes("pdaily_res", "msOVERTIME_WORK") %></td>
<td nowrap>Weekend</td><td nowrap>Holiday</td><td nowrap>Leave</td><td nowrap><%= utils.getRes("pdaily_res", "DATESTYLE_DSREST") %></td>
<td nowrap>Total</td><td nowrap><%= utils.getRes("pdaily_res", "ptACTUALWORKTIME") %></td>
</tr>
<% If msshowpreview = "data" Then %>
<%= strPreview %>
<% ElseIf Not bHasValidProject Then %>
<tr><td colspan="10" align="center"><font color="red"><%= utils.getRes("pub_res", "ptMsgNoResult") %></font></td></tr>
<% Else %>
<% getHtmlList(aProjWorkTimeList) %>
<% End If %>
</table>
<% If msshowpreview = "data" Then %>
<script language="javascript">location.replace('rpt_total_project_month.aspx?<%= HttpUtility.JavaScriptStringEncode(Request.QueryString.ToString()) %>&show=data');</script>
<% End If %>
</body>
</html>
