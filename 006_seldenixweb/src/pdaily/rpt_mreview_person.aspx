<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.rpt_mreview_person" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pdaily_res", "ptEVALPERSON") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(id) { var e = document.getElementById(id); if (e) e.className = 'tdhglight'; }
function Restore_bg(id, c) { var e = document.getElementById(id); if (e) e.className = c; }
function openwin800(u, n) { return window.open(u, n || '', 'width=800,height=600,scrollbars=yes,resizable=yes'); }
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="post" action="rpt_mreview_person.aspx">
<table width="100%"><tr><td nowrap>
<input name="txtStartYear" class="input" size="4" maxlength="4" value="<%= Server.HtmlEncode(sStartYear & "") %>"><% SelMonth(sStartMonth, "sel_monStart") %> -
<input name="txtEndYear" class="input" size="4" maxlength="4" value="<%= Server.HtmlEncode(sEndYear & "") %>"><% SelMonth(sEndMonth, "sel_monEnd") %>
<button type="submit" name="sear" value="search" class="btn"><%= utils.getRes("sysconfig_res", "strsearchtitle") %></button>
<%= utils.FmtTime100(sdate1) %> - <%= utils.FmtTime100(sdate2) %>
</td></tr></table>
</form>
<table width="100%" class="tb1" border="1" cellspacing="0" cellpadding="1">
<tr class="tdtitle" align="center">
<td nowrap>No.</td><td nowrap><%= utils.getRes("pdaily_res", "ptDRPT_USER") %></td><td nowrap><%= utils.getRes("pdaily_res", "tllevel") %></td>
<td nowrap><%= utils.getRes("pdaily_res", "msNORMAL_WORK") %></td><td nowrap><%= utils.getRes("pdaily_res", "msOVERTIME_WORK") %></td>
<td nowrap>Weekend</td><td nowrap>Holiday</td><td nowrap>Leave</td><td nowrap><%= utils.getRes("pdaily_res", "DATESTYLE_DSREST") %></td>
<td nowrap>Used / planned (h)</td><td nowrap><%= utils.getRes("pdaily_res", "ptEVALWORKTIME") %></td>
<td nowrap><%= utils.getRes("pdaily_res", "tlmonthfix") %></td><td nowrap>Finish money</td>
<td nowrap><%= utils.getRes("pdaily_res", "tlbasebonus") %></td><td nowrap>Work bonus</td>
<td nowrap><%= utils.getRes("pdaily_res", "tlallowance") %></td><td nowrap><%= utils.getRes("pdaily_res", "hlallowance") %></td>
<td nowrap>Quotiety</td><td nowrap>Telephone fee</td><td nowrap>Traffic fee</td><td nowrap>Pay</td>
</tr>
<% getTheSummary() %>
<tr class="tdtitle" align="right">
<td colspan="3" align="center"><%= sum_member %></td>
<td><%= WorktTimeShow(utils.WorkTimeConvert(Val(sum_wtfact & ""), 1, 2)) %></td>
<td><%= WorktTimeShow(utils.WorkTimeConvert(Val(sum_wtover & ""), 1, 2)) %></td>
<td><%= WorktTimeShow(utils.WorkTimeConvert(Val(sum_wtweekend & ""), 1, 2)) %></td>
<td><%= WorktTimeShow(utils.WorkTimeConvert(Val(sum_wtspecail & ""), 1, 2)) %></td>
<td><%= WorktTimeShow(utils.WorkTimeConvert(Val(sum_wtaffairrest & ""), 1, 2)) %></td>
<td><%= WorktTimeShow(utils.WorkTimeConvert(Val(sum_wtrest & ""), 1, 2)) %></td>
<td align="center"><%= lTotalCostTime %>&nbsp;/&nbsp;<%= iTotalPlanWorkTime %></td>
<td><%= WorktTimeShow(utils.WorkTimeConvert(Val(sum_wtcalculate & ""), 1, 2)) %></td>
<td><%= utils.SFormatCurrency(Val(sum_monthfix & "")) %></td><td><%= utils.SFormatCurrency(Val(sum_finishmoney & "")) %></td>
<td><%= utils.SFormatCurrency(Val(sum_basebonus & "")) %></td><td><%= utils.SFormatCurrency(Val(sum_workbonus & "")) %></td>
<td><%= utils.SFormatCurrency(Val(sum_tlallowance & "")) %></td><td><%= utils.SFormatCurrency(Val(sum_hlallowance & "")) %></td>
<td><%= utils.SFormatDouble(Val(sum_quotiety & "")) %></td>
<td><%= utils.SFormatCurrency(Val(sum_stel & "")) %></td><td><%= utils.SFormatCurrency(Val(sum_stra & "")) %></td>
<td><%= utils.SFormatCurrency(Val(sum_factpay & "")) %></td>
</tr>
</table>
</body>
</html>
