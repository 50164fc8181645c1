<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.chkr_list_ny" %>
<html>
<head>
<title><%= ptCHKR_CONFTITLE() %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript" src="../check.js"></script>
<script language="javascript">
function openwin(u,n,w,h){return window.open(u,n,'width='+w+',height='+h+',resizable=yes,scrollbars=yes');}
function Hightlight_bg(id){var o=document.getElementById(id);if(o)o.style.backgroundColor='#ffffcc';}
function Restore_bg(id,c){var o=document.getElementById(id);if(o)o.style.backgroundColor='';}
function showdetailchkr2(n,g){var f=document.getElementById('FrmShowDetailchkr');f.action='chkr_detail_frame.aspx?m=2';showdetailchkr(n,g);f.action='chkr_detail_frame.aspx';}
function changechksel(){var a=document.getElementsByName('chkSel');for(var i=0;i<a.length;i++)a[i].checked=document.getElementById('chkselall').checked;}
function dosearch(){document.frmbgadd.issubmit.value='';document.frmbgadd.submit();}
function CheckTaskForm(){
<%= tasklib.WriteCheckWarpJScript("frmbgadd", "txtdtend", "txt_dur", "sel_tasktp", "iscontrol", "max_worktime", "warning_finishdate", "error_finishdate", "warning_pduration", "error_pduration", "", "P") %>
return true;}
function dobatch(){if(!CheckTaskForm())return;document.frmbgadd.issubmit.value='Y';document.frmbgadd.submit();}
</script>
<%= writeContextClientFunction("chkr_list_ny") %>
</head>
<body>
<form name="frmbgadd" id="frmbgadd" method="post" action="chkr_list_ny.aspx?IfBatch=Y&pguid=<%= Server.UrlEncode(msPGuid & "") %>">
<input type="hidden" name="issubmit" value="">
<input type="hidden" name="acttype" value="MODIFY">
<input type="hidden" name="act" value="C_N_Y">
<input type="hidden" name="vguid" value="<%= utils.SInputEnc(sVGuid) %>">
<input type="hidden" name="iscontrol" value="<%= utils.SInputEnc(outIsControl) %>">
<input type="hidden" name="max_worktime" value="<%= utils.SInputEnc(outMax_Worktime) %>">
<input type="hidden" name="warning_finishdate" value="<%= utils.SInputEnc(outWarning_FinishDate) %>">
<input type="hidden" name="error_finishdate" value="<%= utils.SInputEnc(outError_FinishDate) %>">
<input type="hidden" name="warning_pduration" value="<%= utils.SInputEnc(outWarning_Pduration) %>">
<input type="hidden" name="error_pduration" value="<%= utils.SInputEnc(outError_Pduration) %>">
<table width="98%" align="center" border="0">
<tr>
 <td nowrap><%= utils.HtmlEncode(msPName & "") %></td>
 <td nowrap align="right">
  <%= ptSCHWord() %><input type="text" name="kwd" class="input" style="width:120px" value="<%= utils.SInputEnc(sKeyWord) %>">
  <select name="sSearchVGuid" class="input"><%= utils.getPVerListHtmlOptions(msPGuid, sSearchVGuid, ptALL_VERSION(), True) %></select>
  <select name="mguid" class="input"><%= utils.getPModTreeHtmlOptions(msPGuid, sMGuid, ptALL_MODULE(), True) %></select>
  <select name="uguid" class="input"><%= utils.getPMemListHTMLOptions(msPGuid, sUGuid, ptALL_ADD_MAN(), True) %></select>
  <input type="button" class="btn" value="<%= ptSearch() %>" onclick="dosearch();">
 </td>
</tr>
</table>
<table width="98%" align="center" border="0"><tr><%= listlib.WGDisplayGridTopHeader() %></tr></table>
<% listlib.WGDisplayGrid("98%", "tb1") %>
<br>
<table width="98%" align="center" border="1" cellpadding="2" cellspacing="0" class="tb1">
<tr><td class="tdtitle" colspan="4"><%= ptCHKR_CONF() %></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("ptest_res", "pt_MEMO_CONF") %></td>
 <td colspan="3"><textarea name="checkresult" class="input" style="width:600px;height:40px"></textarea></td></tr>
<tr><td colspan="4"><input type="checkbox" name="ifcontinue" id="ifcontinue" value="Y" checked><label for="ifcontinue"><%= ptCHKR_AddToWork() %></label>
 &nbsp;<input type="radio" name="addnewtask" id="addnewtaskY" value="Y" checked><label for="addnewtaskY"><%= utils.getRes("plan_res", "ptAddTask") %></label>
 &nbsp;<input type="radio" name="addnewtask" id="addnewtaskN" value="N"><label for="addnewtaskN"><%= ptPPRM_SELTASK() %></label>
 <select name="sel_task" class="input"><%= utils.getPTaskTreeHtmlOptions2(msPGuid, "", ptPPRM_SELTASK(), msUGuid, "NP", "") %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_PARENT") %></td>
 <td><select name="sltTGuid" class="input"><%= utils.getPTaskTreeHtmlOptions(msPGuid, sTiidp & "", "", "NP", True) %></select>
  <input type="radio" name="optNodeType" value="son" checked>son <input type="radio" name="optNodeType" value="brother">brother</td>
 <td nowrap align="right"><%= ptVER_VALID() %></td>
 <td><select name="sel_ver" class="input"><%= utils.getPVerListHtmlOptions(msPGuid, sVGuid, "", True) %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_NAME") %></td>
 <td colspan="3"><input type="text" name="txt_name" class="input" style="width:600px" value="<%= utils.SInputEnc(sInitTaskname) %>"></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_TYPE") %></td>
 <td><select name="sel_tasktp" class="input"><%= utils.getCollListHtmlOptions("pTASKTP", "workcate__TEST", "", True) %></select></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptTaskPhase") %></td>
 <td><select name="sel_taskphase" class="input"><%= utils.getCollListHtmlOptions("PROJPHASE", sTaskphase & "", "", True) %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_ACT_MAN") %></td>
 <td><select name="sel_user_ms" class="input"><%= utils.getPMemListHTMLOptions(msPGuid, sUguid_ms, "", True) %></select></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_WORK_MAN") %></td>
 <td><select name="sel_user_wk" class="input"><%= utils.getPMemListHTMLOptions(msPGuid, sUguid_wk & "", utils.getRes("plan_res", "ptAllProjPerson"), True) %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptTASK_CONF_MAN") %></td>
 <td><select name="sel_user_cn" class="input"><%= utils.getPMemListHTMLOptions(msPGuid, sUguid_cn, "", True) %></select></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptCALTYPE") %></td>
 <td><select name="sel_caltype" class="input"><%= utils.getCollListHtmlOptions("CALTYPE", sCalType, "", True) %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptPlanStartDT") %></td>
 <td><input type="text" name="txtdtbegin" class="input" style="width:120px" value="<%= utils.FmtTime(Now) %>"></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptPlanEndDT") %></td>
 <td><input type="text" name="txtdtend" class="input" style="width:120px" value="<%= utils.FmtTime(Now) %>"></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptPlanDur") %></td>
 <td><input type="text" name="txt_dur" class="input" style="width:60px" value="<%= utils.SInputEnc(sDur) %>"><%= utils.getRes("plan_res", "ptHOUR") %></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptIfTraceShort") %></td>
 <td><input type="checkbox" name="chkTrace" value="Y" checked></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("plan_res", "ptPriority") %></td>
 <td><select name="sel_priority" class="input"><%= utils.getCollListHtmlOptions("PRIORITY", "NORMAL", "", True) %></select></td>
 <td nowrap align="right"><%= utils.getRes("plan_res", "ptSeverity") %></td>
 <td><select name="sel_severity" class="input"><%= utils.getCollListHtmlOptions("SEVERITY", "AVERAGE", "", True) %></select></td></tr>
<tr><td nowrap align="right"><%= utils.getRes("ptest_res", "ptMEMO") %></td>
 <td colspan="3"><textarea name="ta_memo" class="input" style="width:600px;height:40px"></textarea></td></tr>
<tr><td colspan="4" align="center"><input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>" onclick="dobatch();"></td></tr>
</table>
</form>
<input type="hidden" name="hidGuid" id="hidGuid" value="">
<input type="hidden" name="hidState" id="hidState" value="">
<input type="hidden" name="iNum" id="iNum" value="">
<%= listlib.WGWriteShowDetail("chkr", sGuidListString & "", "chkr_detail_frame.aspx") %>
<% WorkflowLibrary.WKSWriteActionContext("chkr", False) %>
</body>
</html>
