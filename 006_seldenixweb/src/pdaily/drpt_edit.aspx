<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.drpt_edit" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pdaily_res", "msDAILY_REPORT_DATE") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function doPost(a) { document.frmDrpt.formact.value = a; document.frmDrpt.submit(); }
var aSub = {<% For Each c As Object In utils.getWorkCateList() %>"<%= c(0) %>": "<%= HttpUtility.JavaScriptStringEncode(oDaily.GetSubworkTypekListHtmlOptions(c(0), "", "", True)) %>", <% Next %>"": ""};
function doSub(i) { var f = document.frmDrpt; f["wsubcate" + i].innerHTML = aSub[f["wcate" + i].value] || ""; }
<% If bPosted Then %>try { if (window.opener) window.opener.location.reload(); } catch (e) {}<% End If %>
</script>
</head>
<body>
<font color="red"><%= sMsg %></font>
<table width="100%" class="tb1">
<tr><td nowrap><%= utils.getRes("ptest_res", "ptPROJ_NAME") %></td><td><%= Server.HtmlEncode(utils.getProjValue(pguid, "pname") & "") %></td>
<td nowrap><%= utils.getRes("plan_res", "ptTASK_NAME") %></td><td><%= Server.HtmlEncode(utils.getProjTaskValue(pguid, tguid, "name") & "") %></td></tr>
<tr><td nowrap><%= utils.getRes("pdaily_res", "ptDRPT_USER") %></td><td><%= Server.HtmlEncode(utils.getUserValue(uguid, "uname") & "") %></td>
<td nowrap><%= utils.getRes("pdaily_res", "msDAILY_REPORT_DATE") %></td><td><%= sDate %> (<%= utils.getCollInfo("DATESTYLE", utils.getDateStyleForDay(caltype, sDate), "") %>)</td></tr>
<tr><td nowrap><%= utils.getRes("pdaily_res", "msNORMAL_WORK") %>/<%= utils.getRes("pdaily_res", "msOVERTIME_WORK") %></td><td colspan="3">
<%= utils.SFormatNumber(fOtherTime) %>/<%= utils.SFormatNumber(fOtherOverTime) %> <%= utils.getRes("pdaily_res", "msHOUR") %>
<% If tcguid & "" <> "" Then %> - <%= utils.getCollInfo("TCSTATE", checkstate & "", "") %> <%= Server.HtmlEncode(utils.getUserValue(checker & "", "uname") & "") %> <%= datecheck %><% End If %></td></tr>
</table>
<form name="frmDrpt" id="frmDrpt" method="post" action="drpt_edit.aspx?action=<%= Server.UrlEncode(sAction & "") %>&thedate=<%= Server.UrlEncode(sDate & "") %>&uguid=<%= Server.UrlEncode(uguid & "") %>&pguid=<%= Server.UrlEncode(pguid & "") %>&tguid=<%= Server.UrlEncode(tguid & "") %>&tcguid=<%= Server.UrlEncode(tcguid & "") %>&caltype=<%= Server.UrlEncode(caltype & "") %>&fOtherTime=<%= fOtherTime %>&fOtherOverTime=<%= fOtherOverTime %>">
<input type="hidden" name="formact" value="">
<table width="100%" class="tb1" border="1" cellspacing="0" cellpadding="1">
<tr class="tdtitle" align="center"><td>Work type</td><td>Sub-type</td><td><%= utils.getRes("plan_res", "ptHOUR") %></td><td><%= utils.getRes("pdaily_res", "msOVERTIME_WORK") %></td><td>Added/Changed/Removed</td><td>Work content</td><td><%= utils.getRes("ptest_res", "ptMEMO") %></td></tr>
<% Dim iRow As Integer = 0 %>
<% For Each w As Object In arrWork %><% iRow = iRow + 1 %>
<% If sAction = "add" Or sAction = "edit" Then %>
<tr><td><select name="wcate<%= iRow %>" class="input" onchange="doSub(<%= iRow %>);"><%= oDaily.getWorkCateListHtmlOptionsWithoutCR(w(2) & "", "", True) %></select></td>
<td><select name="wsubcate<%= iRow %>" class="input"><%= oDaily.GetSubworkTypekListHtmlOptions(w(2) & "", "", w(3) & "", True) %></select></td>
<td><input name="worktime<%= iRow %>" class="input" size="5" value="<%= w(7) %>"></td>
<td align="center"><input type="checkbox" name="isovertime<%= iRow %>" value="Y"<%= If(w(10) & "" = "Y", " checked", "") %>></td>
<td nowrap><input name="insertvalue<%= iRow %>" class="input" size="4" value="<%= w(4) %>">/<input name="updatevalue<%= iRow %>" class="input" size="4" value="<%= w(5) %>">/<input name="deletevalue<%= iRow %>" class="input" size="4" value="<%= w(6) %>"></td>
<td><input name="workcontent<%= iRow %>" class="input" size="50" maxlength="200" value="<%= Server.HtmlEncode(w(11) & "") %>"></td>
<td><input name="workmemo<%= iRow %>" class="input" size="30" maxlength="200" value="<%= Server.HtmlEncode(w(12) & "") %>"></td></tr>
<% Else %>
<tr><td><%= Server.HtmlEncode(utils.getWorkCateValue(w(2) & "", "wcdesc") & "") %>&nbsp;</td><td><%= Server.HtmlEncode(utils.getRes("catetree_res", w(3) & "")) %>&nbsp;</td><td align="center"><%= w(7) %></td>
<td align="center"><%= w(10) %></td><td align="center"><%= w(4) %>/<%= w(5) %>/<%= w(6) %></td><td><%= Server.HtmlEncode(w(11) & "") %>&nbsp;</td><td><%= Server.HtmlEncode(w(12) & "") %>&nbsp;</td></tr>
<% End If %>
<% Next %>
<% If sAction = "add" Or sAction = "edit" Then %>
<% Dim sFirstCate As String = oDaily.GetFirstWorkCate() & "" %>
<% For k As Integer = 1 To 3 %><% iRow = iRow + 1 %>
<tr><td><select name="wcate<%= iRow %>" class="input" onchange="doSub(<%= iRow %>);"><%= oDaily.getWorkCateListHtmlOptionsWithoutCR(sFirstCate, "", True) %></select></td>
<td><select name="wsubcate<%= iRow %>" class="input"><%= oDaily.GetSubworkTypekListHtmlOptions(sFirstCate, "", "", True) %></select></td>
<td><input name="worktime<%= iRow %>" class="input" size="5" value=""></td>
<td align="center"><input type="checkbox" name="isovertime<%= iRow %>" value="Y"<%= If(oDaily.IsOvertimeForDate(caltype, sDate) = "Y", " checked", "") %>></td>
<td nowrap><input name="insertvalue<%= iRow %>" class="input" size="4" value="">/<input name="updatevalue<%= iRow %>" class="input" size="4" value="">/<input name="deletevalue<%= iRow %>" class="input" size="4" value=""></td>
<td><input name="workcontent<%= iRow %>" class="input" size="50" maxlength="200" value=""></td>
<td><input name="workmemo<%= iRow %>" class="input" size="30" maxlength="200" value=""></td></tr>
<% Next %>
<% End If %>
</table>
<input type="hidden" name="rowcount" value="<%= iRow %>">
<table width="100%">
<tr><td nowrap><%= utils.getRes("pdaily_res", "msFINISH_PERCENT") %>
<% If sAction = "add" Or sAction = "edit" Then %><input name="progress" class="input" size="5" value="<%= progress %>">%<% Else %><%= progress %>%<% End If %></td></tr>
<% If checkmemo & "" <> "" Or sAction = "check" Then %>
<tr><td><%= utils.getRes("ptest_res", "ptMEMO") %><br>
<% If sAction = "check" Then %><textarea name="checkmemo" rows="3" cols="80" class="input"><%= Server.HtmlEncode(checkmemo & "") %></textarea><% Else %><%= Server.HtmlEncode(checkmemo & "") %><% End If %></td></tr>
<% End If %>
<tr><td align="center">
<% If sAction = "add" Or sAction = "edit" Then %>
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>" onclick="doPost('save');">
<% If tcguid & "" <> "" Then %><input type="button" class="btn" value="<%= utils.getRes("pdaily_res", "msDELETE") %>" onclick="if (confirm('<%= HttpUtility.JavaScriptStringEncode(utils.getRes("sysconfig_res", "msDelete_confirm") & "") %>')) doPost('delete');"><% End If %>
<% ElseIf sAction = "check" And tcguid & "" <> "" And checkstate & "" = "N" Then %>
<input type="checkbox" name="chkPercent" id="chkPercent" value="on"><label for="chkPercent"><%= utils.getRes("pdaily_res", "msFINISH_PERCENT") %></label>
<input type="checkbox" name="chkFinish" id="chkFinish" value="on"><label for="chkFinish"><%= utils.getRes("pdaily_res", "msCHECKED") %></label>
<input type="button" class="btn" value="<%= utils.getRes("pdaily_res", "msCHECK") %>" onclick="doPost('check');">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsNOPASS") %>" onclick="doPost('nopass');">
<% ElseIf (sAction = "check" Or sAction = "uncheck") And (checkstate & "" = "Y" Or checkstate & "" = "X") Then %>
<input type="button" class="btn" value="<%= utils.getRes("pdaily_res", "msUNCHECK") %>" onclick="doPost('uncheck');">
<% End If %>
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_Close") %>" onclick="window.close();">
</td></tr>
</table>
</form>
</body>
</html>
