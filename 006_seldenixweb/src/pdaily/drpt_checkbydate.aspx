<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.drpt_checkbydate" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pdaily_res", "ptDRPT_RPTCHECK") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(id) { var e = document.getElementById(id); if (e) e.className = 'tdhglight'; }
function Restore_bg(id, c) { var e = document.getElementById(id); if (e) e.className = c; }
function openwin800(u, n) { return window.open(u, n || '', 'width=800,height=600,scrollbars=yes,resizable=yes'); }
function gotopage(i) { document.frmSearch.cpg.value = i; document.frmSearch.submit(); }
function Jump_onclick() { return true; }
function selectsort(i) { document.frmSearch.odr.value = i; document.frmSearch.submit(); }
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="drpt_checkbydate.aspx">
<input type="hidden" name="issubmit" value="Y">
<input type="hidden" name="odr" value="<%= sOrderBy %>">
<table width="100%"><tr><td nowrap>
<%= ptMONTHRPT_TIME %>
<input name="datstartdate" class="input" size="10" value="<%= Server.HtmlEncode(utils.FmtTime100(strStartDate) & "") %>">-<input name="datfinishdate" class="input" size="10" value="<%= Server.HtmlEncode(utils.FmtTime100(strFinishDate) & "") %>">
<select name="uguid" class="input"><%= utils.getUserListHtmlOptions(uguid & "", "", True) %></select>
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
<a href="drpt_check.aspx"><%= utils.getRes("pdaily_res", "ptDRPT_RPTCHECK") %></a>
</td></tr></table>
<% If issubmit = "Y" Then %>
<table width="100%" class="tb1" border="1" cellspacing="0" cellpadding="1">
<tr class="tdtitle" align="center">
<td nowrap><%= objDaily.DspSort(sOrderBy, utils.getRes("pdaily_res", "ptDRPT_USER"), 1) %></td>
<td nowrap><%= objDaily.DspSort(sOrderBy, ptMONTHRPT_TIME, 2) %></td>
<td nowrap><%= objDaily.DspSort(sOrderBy, utils.getRes("ptest_res", "ptPROJ_NAME"), 3) %></td>
<td nowrap><%= objDaily.DspSort(sOrderBy, utils.getRes("plan_res", "ptTASK_NAME"), 5) %></td>
<td nowrap><%= objDaily.DspSort(sOrderBy, utils.getRes("plan_res", "ptVERSION"), 6) %></td>
<td nowrap>Work type</td><td nowrap><%= ptHOUR %></td><td nowrap>Work content</td>
<td nowrap><%= ptTaskProgress %></td>
<td nowrap><%= utils.getRes("pdaily_res", "ptDRPT_RPTCHECK") %></td>
</tr>
<%= GetList %>
</table>
<table width="100%"><tr><%= objDaily.GetPageGuid(mlngTotalRds, mlngTotalPgs, iCurPage) %></tr></table>
<% Else %>
<%= GetList %>
<% End If %>
</form>
</body>
</html>
