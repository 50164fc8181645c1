<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.drpt_search" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("menu_res", "drpt_search") %></title><link rel="stylesheet" href="../main.css">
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
<form name="frmSearch" id="frmSearch" method="get" action="drpt_search.aspx">
<input type="hidden" name="odr" value="<%= sOrderBy %>">
<table width="100%"><tr><td nowrap>
<%= utils.getRes("pdaily_res", "ptMONTHRPT_TIME") %>
<input name="txtdate1" class="input" size="10" value="<%= Server.HtmlEncode(utils.FmtTime100(sDate1) & "") %>">-<input name="txtdate2" class="input" size="10" value="<%= Server.HtmlEncode(utils.FmtTime100(sDate2) & "") %>">
<select name="selpguid" class="input"><%= utils.getProjListHtmlOptions(strPguid & "", " ", True) %></select>
<select name="txtuguid" class="input"><option value="all"<%= If(uguid & "" = "all", " selected", "") %>>*</option><%= utils.getUserListHtmlOptions(uguid & "", "", True) %></select>
<select name="selworktype" class="input"><option value="all">*</option><%= oDaily.getWorkCateListHtmlOptionsWithoutCR(strWT & "", "", True) %></select>
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
</td></tr></table>
<table width="100%" class="tb1" border="1" cellspacing="0" cellpadding="1">
<tr class="tdtitle" align="center">
<td nowrap><%= oDaily.DspSort(sOrderBy, utils.getRes("pdaily_res", "ptDRPT_USER"), 1) %></td>
<td nowrap><%= oDaily.DspSort(sOrderBy, utils.getRes("pdaily_res", "ptMONTHRPT_TIME"), 2) %></td>
<td nowrap><%= oDaily.DspSort(sOrderBy, utils.getRes("ptest_res", "ptPROJ_NAME"), 3) %></td>
<td nowrap><%= oDaily.DspSort(sOrderBy, utils.getRes("plan_res", "ptTASK_NAME"), 5) %></td>
<td nowrap><%= oDaily.DspSort(sOrderBy, utils.getRes("plan_res", "ptVERSION"), 6) %></td>
<td nowrap>Work type</td><td nowrap><%= utils.getRes("plan_res", "ptHOUR") %></td><td nowrap>Work content</td>
<td nowrap><%= utils.getRes("plan_res", "ptTaskProgress") %></td>
<td nowrap><%= utils.getRes("pdaily_res", "msTASK_STATE") %></td>
<td nowrap><%= utils.getRes("pdaily_res", "ptDRPT_BROWSE") %></td>
<td nowrap><%= utils.getRes("pdaily_res", "ptDRPT_MODIFY") %></td>
</tr>
<%= GetList %>
</table>
<table width="100%"><tr><%= oDaily.GetPageGuid(mlngTotalRds, mlngTotalPgs, iCurPage) %></tr></table>
</form>
</body>
</html>
