<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.proj_state_edit" %>
<%@ Import Namespace="seldenix.common" %>
<% Dim sSelf As String = "proj_state_edit.aspx?pguid=" & Server.UrlEncode(gPguid & "") & "&eguid=" & Server.UrlEncode(sProjsGuid & "") & "&state=" & Server.UrlEncode(sState & "") %>
<html>
<head><title><%= utils.getRes("cateman_res", "REPORTTIME_name") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript" src="../check.js"></script>
<script language="javascript">
function createDatePicker(n, y, m, d) { function p(v) { return (v < 10 ? '0' : '') + v; } document.write('<input class="input" size="10" name="' + n + '" id="' + n + '" value="' + y + '-' + p(m) + '-' + p(d) + '">'); }
function recalc() {
	var f = document.frmbgadd, d = document.frmDate;
	d.hidReportDate.value = f.report_date ? f.report_date.value : '';
	d.submit();
}
<%= editlib.WEExtendFieldSetScript() %>
</script>
</head>
<body>
<font color="red"><%= sStateChanged %> <%= sNoRecordMsg %></font><%= sLockFlag %>
<% If sActionType = "SUBMIT" And mlngTotalRds1 <> 0 Then %><font color="red"><%= utils.getRes("pman_res", "pmNReport") %> (<%= mlngTotalRds1 %>)</font><% End If %>
<% If sNoRecordMsg & "" = "" Or sActionType = "SUBMIT" Then %>
<form name="frmbgadd" id="frmbgadd" method="post" enctype="multipart/form-data" action="proj_state_edit_back.aspx" onsubmit="return WECheck();">
<input type="hidden" name="acttype" value="<%= Server.HtmlEncode(sActionType & "") %>">
<input type="hidden" name="act" value="<%= Server.HtmlEncode(sAction & "") %>">
<input type="hidden" name="eguid" value="<%= Server.HtmlEncode(sProjsGuid & "") %>">
<input type="hidden" name="link" value="">
<input type="hidden" name="continueadd" value="">
<input type="hidden" name="ifcontinue" value="Y">
<table width="100%" class="tb1">
<% For Each c As Object In editlib.garrWEControls %><% If IsArray(c) Then %><tr><%= editlib.WEShowControl(c(0)) %></tr>
<% End If %><% Next %>
</table>
<table width="100%" class="tb1" border="1" cellspacing="0" cellpadding="1">
<tr class="tdtitle" align="center"><td>&nbsp;</td><td><%= utils.getRes("pman_res", "pmWorktime2") %></td><td><%= utils.getRes("pman_res", "pmFnished_worktime") %></td><td><%= utils.getRes("pman_res", "pmUsed_worktime_warp") %></td>
<td><%= utils.getRes("pman_res", "pmProgress") %></td><td><%= utils.getRes("pman_res", "pmPlan_use_worktime_progress") %></td><td><%= utils.getRes("pman_res", "pmFinished_worktime_progress_warp") %></td></tr>
<tr align="center"><td>&nbsp;</td><td><%= used_worktime %></td><td><%= finished_worktime %></td><td><%= used_worktime_warp %>%</td>
<td><%= finished_worktime_progress %>%</td><td><%= plan_use_worktime_progress %>%</td><td><%= finished_worktime_progress_warp %>%</td></tr>
<tr class="tdtitle" align="center"><td>&nbsp;</td><td><%= utils.getRes("pman_res", "pmUsed_span") %></td><td><%= utils.getRes("pman_res", "pmOld_estimate_span") %></td><td><%= utils.getRes("pman_res", "pmUsed_span_warp") %></td>
<td><%= utils.getRes("pman_res", "pmAssigned_span") %></td><td><%= utils.getRes("pman_res", "pmForcast_span") %></td><td><%= utils.getRes("pman_res", "pmForcast_progress_warp") %></td></tr>
<tr align="center"><td>&nbsp;</td><td><%= used_span %></td><td><%= old_estimate_span %></td><td><%= used_span_warp %>%</td>
<td><%= assigned_span %> (<%= assigned_span_warp %>%)</td><td><%= forcast_span %></td><td><%= forcast_span_warp %>%</td></tr>
<tr class="tdtitle" align="center"><td>&nbsp;</td><td><%= utils.getRes("pman_res", "pmWorktime") %></td><td><%= utils.getRes("pman_res", "pmOld_confirm_effort") %></td><td><%= utils.getRes("pman_res", "pmEffort_warp") %></td>
<td><%= utils.getRes("pman_res", "pmOld_confirm_effort_warp") %></td><td><%= utils.getRes("pman_res", "pmForcast_worktime") %></td><td><%= utils.getRes("pman_res", "pmForcast_effort_warp") %></td></tr>
<tr align="center"><td>&nbsp;</td><td><%= assigned_worktime %></td><td><%= old_estimate_worktime %></td><td><%= assigned_worktime_warp %>%</td>
<td><%= old_estimate_worktime_warp %>%</td><td><%= forcast_worktime %></td><td><%= forcast_worktime_warp %>%</td></tr>
<tr align="center"><td><%= utils.getRes("pman_res", "pmTotal_reqr") %></td><td><%= total_reqr %></td><td><%= todo_reqr %></td><td><%= doing_reqr %></td><td><%= done_reqr %></td><td><%= cancel_reqr %></td><td>&nbsp;</td></tr>
<tr align="center"><td><%= utils.getRes("pman_res", "pmTotal_bugr") %></td><td><%= total_bugr %></td><td><%= todo_bugr %></td><td><%= doing_bugr %></td><td><%= done_bugr %></td><td><%= cancel_bugr %></td><td>&nbsp;</td></tr>
</table>
<div align="center">
<% If sActionType = "" Then %>
<% Workflow.WKSWriteActionButton(sSelf, gPguid, "", sProjsGuid, sState, sPauseState, sPauseUguid, False) %>
<% Workflow.WKSWriteUnlockButton(sSelf, gPguid, sProjsGuid, sState, False) %>
<% Workflow.WKSWriteDeleteButton(sSelf, gPguid, sProjsGuid, sState, False) %>
<% Else %>
<% If sActionType = "SUBMIT" Then %><input type="button" class="btn" value="<%= utils.getRes("pman_res", "msVC_BugrDate") %>" onclick="recalc();"><% End If %>
<input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CANCEL") %>" onclick="history.back();">
<% End If %>
</div>
</form>
<script language="javascript">function WECheck() { <%= editlib.gsWECheckScript %> return true; }</script>
<% If sVguid & "" <> "" And IsArray(arrTaskValue) Then utils.draw(200, 700, gPguid, sVguid, 7, arrDate, arrTaskValue) %>
<% If sActionType = "SUBMIT" Then %>
<form name="frmDate" method="post" action="proj_state_date.aspx?source=frmbgadd" target="fDate">
<input type="hidden" name="hidPguid" value="<%= Server.HtmlEncode(gPguid & "") %>">
<input type="hidden" name="hidVersion" value="<%= Server.HtmlEncode(sVguid & "") %>">
<input type="hidden" name="hidReportDate" value="">
</form>
<iframe name="fDate" style="display:none"></iframe>
<% End If %>
<% End If %>
</body>
</html>
