<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.chkr_workflow" %>
<html>
<head>
<title><%= ptWorkFlow_TITLE() %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript" src="../check.js"></script>
<script language="javascript">
function openwin(u,n,w,h){return window.open(u,n,'width='+w+',height='+h+',resizable=yes,scrollbars=yes');}
function SendMsg(u,t,l){openwin('../personal/message_send.aspx?r='+encodeURIComponent(u||'')+'&t='+encodeURIComponent(t||'')+'&l='+(l||''),'SendMessage','640','480');}
function CheckTaskForm(){
if(document.form1.addnewtask[0].checked){
<%= tasklib.WriteCheckWarpJScript("form1", "txtdtend", "txt_dur", "sel_tasktp", "iscontrol", "max_worktime", "warning_finishdate", "error_finishdate", "warning_pduration", "error_pduration", "", "P") %>
}
return true;}
</script>
</head>
<body>
<table width="98%" align="center" border="1" cellpadding="2" cellspacing="0" class="tb1">
<tr><td class="tdtitle" colspan="8"><%= ptCHKR_TESTFLOW() %> <%= utils.HtmlEncode(sChkrID & "") %></td></tr>
<tr><%= editlib.WEShowControl("uguid") %><%= editlib.WEShowControl("btime") %><%= editlib.WEShowControl("checkuguid") %><%= editlib.WEShowControl("checktime") %></tr>
<tr><%= editlib.WEShowControl("chkroutline") %></tr>
<tr><%= editlib.WEShowControl("chkrtestdesc") %></tr>
<tr><%= editlib.WEShowControl("chkrexpectation") %></tr>
<tr><%= editlib.WEShowControl("checkresult") %></tr>
</table>
<br>
<table width="98%" align="center" border="1" cellpadding="2" cellspacing="0" class="tb1">
<tr class="tdtitle" align="center">
 <td nowrap><%= ptCHKR_STATE() %></td><td nowrap><%= ptBELONGTOTASK() %></td><td nowrap><%= ptCHKR_TEST_MAN() %></td><td nowrap><%= ptCHKR_CONF_MAN() %></td>
 <td nowrap><%= ptDTEND() %></td><td nowrap><%= ptTEST_RESULT() %></td><td nowrap><%= ptDTTEST() %></td><td nowrap><%= ptTESTPASS() %></td>
 <td nowrap><%= ptHIS_ACT() %></td><td nowrap><%= utils.getRes("pdaily_res", "msOPERATE") %></td></tr>
<%= GetTestList(sChkrGuid) %>
</table>
<form name="FrmShowDetail" id="FrmShowDetailplan" action="plan_detail_frame.aspx" method="post">
<input type="hidden" name="recnum" value="">
<% For Each sPlanGuid As String In Split(sGuidListString & "", ",") %><input type="hidden" name="guidlist" value="<%= utils.SInputEnc(sPlanGuid) %>"><% Next %>
</form>
<script language="javascript">
function showdetailplan(n,g){var f=document.getElementById('FrmShowDetailplan');f.recnum.value=n;f.submit();}
</script>
<div align="center"><% WorkflowLibrary.WKSWriteActionButton("chkr_edit.aspx?" & utils.getLastPCdUrl() & "&cguid=" & Server.UrlEncode(sChkrGuid & "") & "&state=" & Server.UrlEncode(WorkflowLibrary.WKSGetState("chkr", sChkrGuid) & ""), gPguid, "", sChkrGuid, WorkflowLibrary.WKSGetState("chkr", sChkrGuid) & "", "", "", False) %></div>
<% If utils.getPerm(gPguid, "chkr_cconfirm") And InStr("YTV", WorkflowLibrary.WKSGetState("chkr", sChkrGuid) & "") > 0 And WorkflowLibrary.WKSGetState("chkr", sChkrGuid) & "" <> "" Then %>
<form name="form1" id="form1" method="post" action="chkr_workflow.aspx?<%= utils.getLastPCdUrl() %>&pguid=<%= Server.UrlEncode(gPguid & "") %>&cguid=<%= Server.UrlEncode(sChkrGuid & "") %>&act=CONF" onsubmit="return CheckTaskForm();">
<input type="hidden" name="iscontrol" value="<%= utils.SInputEnc(outIsControl) %>">
<input type="hidden" name="max_worktime" value="<%= utils.SInputEnc(outMax_Worktime) %>">
<input type="hidden" name="warning_finishdate" value="<%= utils.SInputEnc(outWarning_FinishDate) %>">
<input type="hidden" name="error_finishdate" value="<%= utils.SInputEnc(outError_FinishDate) %>">
<input type="hidden" name="warning_pduration" value="<%= utils.SInputEnc(outWarning_Pduration) %>">
<input type="hidden" name="error_pduration" value="<%= utils.SInputEnc(outError_Pduration) %>">
<table width="98%" align="center" border="1" cellpadding="2" cellspacing="0" class="tb1">
<tr><td class="tdtitle" colspan="4"><%= ptCHKR_AddToWork() %></td></tr>
<tr><td colspan="4"><input type="radio" name="addnewtask" id="addnewtaskY" value="Y" checked><label for="addnewtaskY"><%= utils.getRes("plan_res", "ptAddTask") %></label>
 &nbsp;<input type="radio" name="addnewtask" id="addnewtaskN" value="N"><label for="addnewtaskN"><%= ptPPRM_SELTASK() %></label>
 <select name="sel_task" class="input"><%= utils.getPTaskTreeHtmlOptions2(gPguid, "", ptPPRM_SELTASK(), gUguid, "NP", "") %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_PARENT") %></td>
 <td><select name="sltTGuid" class="input"><%= utils.getPTaskTreeHtmlOptions(gPguid, sTiidp & "", "", "NP", True) %></select>
  <input type="radio" name="optNodeType" value="son" checked>son <input type="radio" name="optNodeType" value="brother">brother</td>
 <td nowrap align="right"><%= ptVER_VALID() %></td>
 <td><select name="sel_ver" class="input"><%= utils.getPVerListHtmlOptions(gPguid, sVguid & "", "", True) %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_NAME") %></td>
 <td colspan="3"><input type="text" name="txt_name" class="input" style="width:600px" value="<%= utils.SInputEnc(sTaskname) %>"></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_TYPE") %></td>
 <td><select name="sel_tasktp" class="input"><%= utils.getCollListHtmlOptions("pTASKTP", sTasktp & "", "", True) %></select></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptTaskPhase") %></td>
 <td><select name="sel_taskphase" class="input"><%= utils.getCollListHtmlOptions("PROJPHASE", sTaskphase & "", "", True) %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_ACT_MAN") %></td>
 <td><select name="sel_user_ms" class="input"><%= utils.getPMemListHTMLOptions(gPguid, sUguid_ms & "", "", True) %></select></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_WORK_MAN") %></td>
 <td><select name="sel_user_wk" class="input"><%= utils.getPMemListHTMLOptions(gPguid, sUguid_wk & "", utils.getRes("plan_res", "ptAllProjPerson"), True) %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_CONF_MAN") %></td>
 <td><select name="sel_user_cn" class="input"><%= utils.getPMemListHTMLOptions(gPguid, sUguid_cn & "", "", True) %></select></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptCALTYPE") %></td>
 <td><select name="sel_caltype" class="input"><%= utils.getCollListHtmlOptions("CALTYPE", sCalType & "", "", True) %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptPlanStartDT") %></td>
 <td><input type="text" name="txtdtbegin" class="input" style="width:120px" value="<%= utils.FmtTime(Now) %>"></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptPlanEndDT") %></td>
 <td><input type="text" name="txtdtend" class="input" style="width:120px" value="<%= utils.FmtTime(Now) %>"></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptPlanDur") %></td>
 <td><input type="text" name="txt_dur" class="input" style="width:60px" value="<%= utils.SInputEnc(sDur) %>"><%= utils.getRes("plan_res", "ptHOUR") %></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptIfTraceShort") %></td>
 <td><input type="checkbox" name="chkTrace" value="Y"<% If sTrace = "Y" Then %> checked<% End If %>></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptPriority") %></td>
 <td><select name="sel_priority" class="input"><%= utils.getCollListHtmlOptions("PRIORITY", "NORMAL", "", True) %></select></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptSeverity") %></td>
 <td><select name="sel_severity" class="input"><%= utils.getCollListHtmlOptions("SEVERITY", "AVERAGE", "", True) %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("ptest_res", "ptMEMO") %></td>
 <td colspan="3"><textarea name="ta_memo" class="input" style="width:600px;height:40px"><%= utils.HtmlEncode(sTaskMemo) %></textarea></td></tr>
<tr><td colspan="4" align="center"><input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>"></td></tr>
</table>
</form>
<% End If %>
</body>
</html>
