<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.drpt_monthcheck_gm" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pdaily_res", "score_confirmer") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin800(u, n) { return window.open(u, n || '', 'width=800,height=600,scrollbars=yes,resizable=yes'); }
</script>
</head>
<body>
<form name="frmCheck" id="frmCheck" method="post" action="drpt_monthcheck_gm.aspx?i=<%= Val(sum_member & "") %>">
<table width="100%"><tr><td nowrap>
<input name="txtYear" class="input" size="4" maxlength="4" value="<%= Server.HtmlEncode(sYear & "") %>"><% SelMonth(sMonth) %>
<button type="submit" name="sear" value="search" class="btn"><%= utils.getRes("sysconfig_res", "strsearchtitle") %></button>
<%= utils.FmtTime100(sdate1) %> - <%= utils.FmtTime100(sdate2) %> <%= sTotalTime %>
<font color="red"><%= sMsg %></font>
</td></tr></table>
<table width="100%" class="tb1" border="1" cellspacing="0" cellpadding="1">
<tr class="tdtitle" align="center">
<td nowrap>No.</td><td nowrap><%= utils.getRes("pdaily_res", "ptDRPT_USER") %></td>
<td nowrap>Used / planned (h)</td><td nowrap><%= utils.getRes("pdaily_res", "ptACTUALWORKTIME") %></td>
<td>Amount</td><td>Quality</td><td>Difficulty</td><td>Activity</td><td>Discipline</td><td>Cooperation</td><td>Responsibility</td>
<td>Creativity</td><td>Guidance</td><td>Direction</td><td>Quotiety</td>
<td nowrap><%= utils.getRes("pdaily_res", "score_confirmer") %></td>
</tr>
<%= strhtml %>
<tr class="tdtitle" align="center">
<td colspan="2"><%= sum_member %></td>
<td><%= lTotalCostTime %>&nbsp;/&nbsp;<%= iTotalPlanWorkTime %></td>
<td><%= Math.Round(Val(sum_wtcalculate & ""), 2) %></td>
<td><%= Math.Round(Val(eval_amount & ""), 2) %></td><td><%= Math.Round(Val(eval_quality & ""), 2) %></td>
<td><%= Math.Round(Val(eval_difficulty & ""), 2) %></td><td><%= Math.Round(Val(eval_activity & ""), 2) %></td>
<td><%= Math.Round(Val(eval_discipline & ""), 2) %></td><td><%= Math.Round(Val(eval_coordination & ""), 2) %></td>
<td><%= Math.Round(Val(eval_responsibility & ""), 2) %></td><td><%= Math.Round(Val(eval_creativity & ""), 2) %></td>
<td><%= Math.Round(Val(eval_guidance & ""), 2) %></td><td><%= Math.Round(Val(eval_direction & ""), 2) %></td>
<td><%= Math.Round(Val(eval_quotiety & ""), 2) %></td><td>&nbsp;</td>
</tr>
</table>
<button type="submit" name="submi" value="submit" class="btn"><%= utils.getRes("pub_res", "gsBTN_CONF") %></button>
</form>
</body>
</html>
