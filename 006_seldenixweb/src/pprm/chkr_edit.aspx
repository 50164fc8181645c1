<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.chkr_edit" %>
<html>
<head>
<title><%= ptCHKR_DETAIL() %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript" src="../check.js"></script>
<script language="javascript">
function openwin(u,n,w,h){return window.open(u,n,'width='+w+',height='+h+',resizable=yes,scrollbars=yes');}
<%= editlib.WEExtendFieldSetScript() %>
</script>
</head>
<body>
<% If sNoRecordMsg & "" <> "" Then %>
<div align="center"><font color="red"><%= sNoRecordMsg %></font></div>
<% Else %>
<% If sStateChanged & "" <> "" Then %><div align="center"><font color="red"><%= sStateChanged %></font></div><% End If %>
<form name="frmbgadd" id="frmbgadd" method="post" enctype="multipart/form-data" action="chkr_edit_back.aspx" onsubmit="return WECheckForm();">
<input type="hidden" name="acttype" value="<%= utils.SInputEnc(sActionType) %>">
<input type="hidden" name="act" value="<%= utils.SInputEnc(sAction) %>">
<input type="hidden" name="cguid" value="<%= utils.SInputEnc(sChkrGuid) %>">
<input type="hidden" name="link" value="">
<% If sAction <> "C_N_Y" Then %><input type="hidden" name="ifcontinue" value="Y"><% End If %>
<input type="hidden" name="iscontrol" value="<%= utils.SInputEnc(outIsControl) %>">
<input type="hidden" name="max_worktime" value="<%= utils.SInputEnc(outMax_Worktime) %>">
<input type="hidden" name="warning_finishdate" value="<%= utils.SInputEnc(outWarning_FinishDate) %>">
<input type="hidden" name="error_finishdate" value="<%= utils.SInputEnc(outError_FinishDate) %>">
<input type="hidden" name="warning_pduration" value="<%= utils.SInputEnc(outWarning_Pduration) %>">
<input type="hidden" name="error_pduration" value="<%= utils.SInputEnc(outError_Pduration) %>">
<table width="98%" align="center" border="1" cellpadding="2" cellspacing="0" class="tb1">
<tr><td class="tdtitle" colspan="8"><% If sActionType = "SUBMIT" Then %><%= ptADD_TITLE() %><% Else %><%= ptCHKR_DETAIL() %><% End If %><%= sLockFlag %></td></tr>
<tr><%= editlib.WEShowControl("chkrcd") %><%= editlib.WEShowControl("state") %><%= editlib.WEShowControl("pguid") %></td></tr>
<tr><%= editlib.WEShowControl("projphase") %><%= editlib.WEShowControl("priority") %><%= editlib.WEShowControl("severity") %><%= editlib.WEShowControl("testtp") %></tr>
<tr><%= editlib.WEShowControl("vguid") %><%= editlib.WEShowControl("mguid") %><%= editlib.WEShowControl("vguidchange") %><%= editlib.WEShowControl("weight") %></tr>
<tr><%= editlib.WEShowControl("testenv") %><%= editlib.WEShowControl("uguid") %><%= editlib.WEShowControl("btime") %></tr>
<tr><%= editlib.WEShowControl("txt_reqrid") %><%= editlib.WEShowControl("txt_bugid") %><td colspan="4">&nbsp;</td></tr>
<tr><%= editlib.WEShowControl("chkroutline") %></tr>
<tr><%= editlib.WEShowControl("chkrtestdesc") %></tr>
<tr><%= editlib.WEShowControl("chkrexpectation") %></tr>
<tr><%= editlib.WEShowControl("checkresult") %></tr>
<tr><%= editlib.WEShowControl("checkuguid") %><%= editlib.WEShowControl("checktime") %><%= editlib.WEShowControl("closeuguid") %><%= editlib.WEShowControl("closetime") %></tr>
<%= editlib.WEShowUDFControls(gPguid, "CHKR") %>
<tr><%= editlib.WEShowControl("fileguid") %></tr>
<tr style="display:none"><%= editlib.WEShowControl("mtime") %></tr>
</table>
<script language="javascript">
function WECheckForm(){
<%= editlib.gsWECheckScript %>
<% If sAction = "C_N_Y" Then %>
if(document.frmbgadd.ifcontinue.checked && document.frmbgadd.addnewtask[0].checked){
<%= tasklib.WriteCheckWarpJScript("frmbgadd", "txtdtend", "txt_dur", "sel_tasktp", "iscontrol", "max_worktime", "warning_finishdate", "error_finishdate", "warning_pduration", "error_pduration", "", "P") %>
}
<% End If %>
return true;}
</script>
<% If sAction = "C_N_Y" Then %>
<table width="98%" align="center" border="1" cellpadding="2" cellspacing="0" class="tb1">
<tr><td colspan="4"><input type="checkbox" name="ifcontinue" id="ifcontinue" value="Y" checked><label for="ifcontinue"><%= ptCHKR_AddToWork() %></label>
 &nbsp;<input type="radio" name="addnewtask" id="addnewtaskY" value="Y" checked><label for="addnewtaskY"><%= utils.getRes("plan_res", "ptAddTask") %></label>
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
 <td><select name="sel_tasktp" class="input"><%= utils.getCollListHtmlOptions("pTASKTP", sTasktp, "", True) %></select></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptTaskPhase") %></td>
 <td><select name="sel_taskphase" class="input"><%= utils.getCollListHtmlOptions("PROJPHASE", sTaskphase, "", True) %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_ACT_MAN") %></td>
 <td><select name="sel_user_ms" class="input"><%= utils.getPMemListHTMLOptions(gPguid, sUguid_ms, "", True) %></select></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_WORK_MAN") %></td>
 <td><select name="sel_user_wk" class="input"><%= utils.getPMemListHTMLOptions(gPguid, sUguid_wk & "", utils.getRes("plan_res", "ptAllProjPerson"), True) %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_CONF_MAN") %></td>
 <td><select name="sel_user_cn" class="input"><%= utils.getPMemListHTMLOptions(gPguid, sUguid_cn, "", True) %></select></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptCALTYPE") %></td>
 <td><select name="sel_caltype" class="input"><%= utils.getCollListHtmlOptions("CALTYPE", sCalType, "", True) %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptPlanStartDT") %></td>
 <td><input type="text" name="txtdtbegin" class="input" style="width:120px" value="<%= utils.FmtTime(Now) %>"></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptPlanEndDT") %></td>
 <td><input type="text" name="txtdtend" class="input" style="width:120px" value="<%= utils.FmtTime(Now) %>"></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptPlanDur") %></td>
 <td><input type="text" name="txt_dur" class="input" style="width:60px" value="<%= utils.SInputEnc(sDur) %>"><%= utils.getRes("plan_res", "ptHOUR") %></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptIfTraceShort") %></td>
 <td><input type="checkbox" name="chkTrace" value="Y"<% If sTrace = "Y" Then %> checked<% End If %>></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptPriority") %></td>
 <td><select name="sel_priority" class="input"><%= utils.getCollListHtmlOptions("PRIORITY", editlib.WEGetControlValue("priority", 12) & "", "", True) %></select></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptSeverity") %></td>
 <td><select name="sel_severity" class="input"><%= utils.getCollListHtmlOptions("SEVERITY", editlib.WEGetControlValue("severity", 12) & "", "", True) %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("ptest_res", "ptMEMO") %></td>
 <td colspan="3"><textarea name="ta_memo" class="input" style="width:600px;height:40px"><%= utils.HtmlEncode(sTaskMemo) %></textarea></td></tr>
</table>
<% End If %>
<div align="center">
<% If sActionType <> "" Then %>
 <% If sActionType = "SUBMIT" Then %><input type="checkbox" name="continueadd" id="continueadd" value="Y"><label for="continueadd"><%= ptCHKR_ADDMORE() %></label>&nbsp;<% End If %>
 <input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>">
 <% If sChkrGuid & "" <> "" Then %><input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CANCEL") %>" onclick="window.location='chkr_edit.aspx?cguid=<%= utils.SJScriptStrEnc(Server.UrlEncode(sChkrGuid & "")) %>';"><% End If %>
<% Else %>
 <% WorkflowLibrary.WKSWriteActionButton("chkr_edit.aspx?" & utils.getLastPCdUrl() & "&cguid=" & Server.UrlEncode(sChkrGuid & "") & "&state=" & Server.UrlEncode(sState & ""), gPguid, "", sChkrGuid, sState, sPauseState, sPauseUguid, False) %>
 <% WorkflowLibrary.WKSWritePowerEditButton("chkr_edit.aspx?" & utils.getLastPCdUrl() & "&cguid=" & Server.UrlEncode(sChkrGuid & "") & "&state=" & Server.UrlEncode(sState & ""), gPguid, sChkrGuid, sState, False) %>
 <% WorkflowLibrary.WKSWriteUnlockButton("", gPguid, sChkrGuid, sState, False) %>
 <% WorkflowLibrary.WKSWriteDeleteButton("", gPguid, sChkrGuid, sState, False) %>
<% End If %>
</div>
</form>
<% End If %>
</body>
</html>
