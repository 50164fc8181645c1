<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.rpt_daily_review" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pdaily_res", "ptDRPT_BROWSE") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(id) { var e = document.getElementById(id); if (e) e.className = 'tdhglight'; }
function Restore_bg(id, c) { var e = document.getElementById(id); if (e) e.className = c; }
function gotopage(i) { document.frmSearch.cpg.value = i; document.frmSearch.submit(); }
function Jump_onclick() { return true; }
function selectsort(i) { document.frmSearch.odr.value = i; document.frmSearch.submit(); }
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="rpt_daily_review.aspx">
<input type="hidden" name="odr" value="<%= sOrderBy %>">
<table width="100%"><tr><td nowrap>
<%= utils.getRes("pdaily_res", "ptMONTHRPT_TIME") %>
<input name="txtdate1" class="input" size="10" value="<%= Server.HtmlEncode(utils.FmtTime100(sDate1) & "") %>">-<input name="txtdate2" class="input" size="10" value="<%= Server.HtmlEncode(utils.FmtTime100(sDate2) & "") %>">
<select name="selpguid" class="input"><%= utils.getProjListHtmlOptions(strPguid & "", " ", True) %></select>
<select name="txtuguid" class="input"><option value="all"<%= If(uguid & "" = "all", " selected", "") %>>*</option><%= utils.getUserListHtmlOptions(uguid & "", "", True) %></select>
<input type="checkbox" name="chkRed" id="chkRed" value="on"<%= If(chkRed & "" <> "", " checked", "") %>><label for="chkRed"><%= utils.getRes("pdaily_res", "msNO_Daily_Report") %></label>
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
</td></tr></table>
<table width="100%" class="tb1" border="1" cellspacing="0" cellpadding="1">
<tr class="tdtitle" align="center">
<td nowrap><%= objDaily.DspSort(sOrderBy, utils.getRes("pdaily_res", "ptDRPT_USER"), 1) %></td>
<td nowrap><%= objDaily.DspSort(sOrderBy, utils.getRes("pdaily_res", "ptMONTHRPT_TIME"), 2) %></td>
<td nowrap><%= utils.getRes("pdaily_res", "msNORMAL_WORK") %></td>
<td nowrap><%= utils.getRes("pdaily_res", "msOVERTIME_WORK") %></td>
<td nowrap>Weekend</td><td nowrap>Holiday</td><td nowrap>Leave</td><td nowrap><%= utils.getRes("pdaily_res", "DATESTYLE_DSREST") %></td>
<td nowrap><%= utils.getRes("pdaily_res", "msUNCHECKED") %></td>
<td nowrap><%= utils.getRes("pdaily_res", "ptDRPT_BROWSE") %></td>
<td nowrap><%= utils.getRes("pdaily_res", "ptDRPT_MODIFY") %></td>
</tr>
<% GetList() %>
</table>
<table width="100%"><tr><%= objDaily.GetPageGuid(mlngTotalRds, mlngTotalPgs, iCurPage) %></tr></table>
</form>
</body>
</html>
