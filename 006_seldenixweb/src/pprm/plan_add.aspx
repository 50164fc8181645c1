<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.plan_add" %>
<html>
<head>
<title><%= utils.getRes("plan_res", "ptAddTask") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript" src="../check.js"></script>
<script language="javascript">
function CheckForm(){
var f=document.frmplan;
if(/^\s*$/.test(f.txt_name.value)){alert('<%= utils.SJScriptStrEnc(utils.getRes("plan_res", "ptTASK_NAME")) %>');f.txt_name.focus();return false;}
<%= objTask.WriteCheckWarpJScript("frmplan", "txtdtend", "txt_dur", "sel_tasktp", "iscontrol", "max_worktime", "warning_finishdate", "error_finishdate", "warning_pduration", "error_pduration", "sel_state", sState) %>
return true;}
</script>
</head>
<body>
<form name="frmplan" id="frmplan" method="post" action="plan_add.aspx?act=add&upd=1&pguid=<%= Server.UrlEncode(gPguid & "") %>" onsubmit="return CheckForm();">
<input type="hidden" name="pguid" value="<%= utils.SInputEnc(gPguid) %>">
<input type="hidden" name="iscontrol" value="<%= utils.SInputEnc(outIsControl) %>">
<input type="hidden" name="max_worktime" value="<%= utils.SInputEnc(outMax_Worktime) %>">
<input type="hidden" name="warning_finishdate" value="<%= utils.SInputEnc(outWarning_FinishDate) %>">
<input type="hidden" name="error_finishdate" value="<%= utils.SInputEnc(outError_FinishDate) %>">
<input type="hidden" name="warning_pduration" value="<%= utils.SInputEnc(outWarning_Pduration) %>">
<input type="hidden" name="error_pduration" value="<%= utils.SInputEnc(outError_Pduration) %>">
<table width="98%" align="center" border="1" borderColorDark="#ffffff" bordercolorlight="Navy" cellpadding="2" cellspacing="0" class="tb1">
<tr><td class="tdtitle" colspan="4"><%= utils.getRes("plan_res", "ptAddTask") %> - <%= utils.HtmlEncode(utils.getProjValue(gPguid, "pname") & "") %></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_PARENT") %></td>
 <td colspan="3"><% If ifCanRechooseParent Then %><select name="sltTGuid" class="input"><%= utils.getPTaskTreeHtmlOptions(gPguid, sTiidp & "", utils.getRes("plan_res", "ptProjName"), "", True) %></select>
  <input type="radio" name="optNodeType" id="optson" value="son"<% If sNodeType & "" <> "brother" Then %> checked<% End If %>><label for="optson">son</label>
  <input type="radio" name="optNodeType" id="optbrother" value="brother"<% If sNodeType & "" = "brother" Then %> checked<% End If %>><label for="optbrother">brother</label>
  <% Else %><input type="hidden" name="sltTGuid" value="<%= utils.SInputEnc(sTiidp) %>"><input type="hidden" name="optNodeType" value="son"><%= utils.HtmlEncode(utils.getProjTaskValue(gPguid, sTiidp & "", "name") & "") %><% End If %></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_NAME") %><font color="red">*</font></td>
 <td colspan="3"><input type="text" name="txt_name" class="input" style="width:500px" maxlength="200" value="<%= utils.SInputEnc(sTaskname) %>"></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_TYPE") %></td>
 <td><select name="sel_tasktp" class="input"><option value=""><%= utils.getRes("pub_res", "ptDirTask") %></option><%= utils.getCollListHtmlOptions("pTASKTP", sTasktp & "", "", True) %></select></td>
 <td nowrap align="right"><%= utils.getRes("ptest_res", "ptVER_VALID") %></td>
 <td><select name="sel_ver" class="input"><%= utils.getPVerListHtmlOptions(gPguid, sVguid & "", "", True) %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTaskPhase") %></td>
 <td><select name="sel_taskphase" class="input"><%= utils.getCollListHtmlOptions("PROJPHASE", sTaskPhase & "", "", True) %></select></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_STATE") %></td>
 <td><select name="sel_state" class="input"><%= utils.getCollListHtmlOptions("pTASKSTATE", sState & "", "", True) %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_ACT_MAN") %></td>
 <td><select name="sel_user_ms" class="input"><%= utils.getPMemListHTMLOptions(gPguid, sUguid_ms & "", "", True) %></select></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_WORK_MAN") %></td>
 <td><select name="sel_user_wk" class="input"><%= utils.getPMemListHTMLOptions(gPguid, sUguid_wk & "", utils.getRes("plan_res", "ptAllProjPerson"), True) %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_CONF_MAN") %></td>
 <td><select name="sel_user_cn" class="input"><%= utils.getPMemListHTMLOptions(gPguid, sUguid_cn & "", "", True) %></select></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptCALTYPE") %></td>
 <td><select name="sel_caltype" class="input"><%= utils.getCollListHtmlOptions("CALTYPE", sCalType & "", "", True) %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptPlanStartDT") %></td>
 <td><input type="text" name="txtdtbegin" class="input" style="width:120px" value="<%= utils.FmtTime(sDtbegin) %>"><input type="hidden" name="txtdtbegin_act" value="<%= utils.FmtTime(sDtbegin_act) %>"></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptPlanEndDT") %></td>
 <td><input type="text" name="txtdtend" class="input" style="width:120px" value="<%= utils.FmtTime(sDtend) %>"><input type="hidden" name="txtdtend_act" value="<%= utils.FmtTime(sDtend_act) %>"></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptPlanDur") %></td>
 <td><input type="text" name="txt_dur" class="input" style="width:60px" value="<%= utils.SInputEnc(sDur) %>"><%= utils.getRes("plan_res", "ptHOUR") %></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptIfTraceShort") %></td>
 <td><input type="checkbox" name="chkTrace" value="Y"<% If sTrace = "Y" Then %> checked<% End If %>></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptPriority") %></td>
 <td><select name="sel_priority" class="input"><%= utils.getCollListHtmlOptions("PRIORITY", sPriority & "", "", True) %></select></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptSeverity") %></td>
 <td><select name="sel_severity" class="input"><%= utils.getCollListHtmlOptions("SEVERITY", sSeverity & "", "", True) %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("ptest_res", "ptMEMO") %></td>
 <td colspan="3"><textarea name="ta_memo" class="input" style="width:500px;height:60px"><%= utils.HtmlEncode(sMemo & "") %></textarea></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "task_addcause") %></td>
 <td colspan="3"><textarea name="ta_historymemo" class="input" style="width:500px;height:40px"><%= utils.HtmlEncode(sHistoryMemo & "") %></textarea></td></tr>
<tr><td colspan="4" align="center"><input type="hidden" name="addmore" value="">
 <input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>">
 <input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_SUBMIT_ADD") %>" onclick="document.frmplan.addmore.value='Y';">
 <input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_Close") %>" onclick="if(window.opener)window.close();else history.back();"></td></tr>
</table>
</form>
</body>
</html>
