<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.prm_task_history_report" %>
<html xmlns:v="urn:schemas-microsoft-com:vml">
<head>
<title><%= utils.getRes("plan_res", "task_changehistory") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<style>v\:* { behavior: url(#default#VML); }</style>
<script language="javascript">
function openwin(u,n,w,h){return window.open(u,n,'width='+w+',height='+h+',resizable=yes,scrollbars=yes');}
function Hightlight_bg(id){var o=document.getElementById(id);if(o)o.style.backgroundColor='#ffffcc';}
function Restore_bg(id,c){var o=document.getElementById(id);if(o)o.style.backgroundColor='';}
function goContext(g,n,h,d){return false;}
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="prm_task_history_report.aspx">
<input type="hidden" name="issubmit" value="Y">
<table width="98%" align="center" border="0">
<tr><td nowrap align="right">
 <% If utils.getPerm("", "sys_paddnew") Then %><select name="uguid" class="input"><%= utils.getUserListHtmlOptions(strUguid & "", "", True) %></select><% End If %>
 <select name="selpguid" class="input"><%= utils.getProjListHtmlOptions(mPguid & "", utils.getRes("pdaily_res", "msALL_PROJECT"), True) %></select>
 <% If mPguid & "" <> "" Then %><select name="sltVguid" class="input"><%= utils.getPVerListHtmlOptions(mPguid, sSelectedVGuid, utils.getRes("ptest_res", "ptALL_VERSION"), True) %></select><% End If %>
 <select name="taskstate" class="input"><%= utils.getCollListHtmlOptions("pTASKSTATE", mstaskstates & "", utils.getRes("ptest_res", "ptALL_STATUS"), True) %></select>
 <%= utils.getRes("plan_res", "task_changetime") %>
 <input type="text" name="txtdtstart" class="input" style="width:90px" value="<%= utils.SInputEnc(utils.FmtTime(sDtstart)) %>"> ~
 <input type="text" name="txtdtend" class="input" style="width:90px" value="<%= utils.SInputEnc(utils.FmtTime(sDtend)) %>">
</td></tr>
<tr><td nowrap align="right">
 <input type="checkbox" name="chkDate" id="chkDate" value="on"<% If chkDate = "on" Then %> checked<% End If %>><label for="chkDate"><%= utils.getRes("pdaily_res", "msDATE") %></label>
 <input type="text" name="datstartdate" class="input" style="width:90px" value="<%= utils.SInputEnc(utils.FmtTime(strStartDate)) %>"> ~
 <input type="text" name="datfinishdate" class="input" style="width:90px" value="<%= utils.SInputEnc(utils.FmtTime(strFinishDate)) %>">
 <input type="checkbox" name="chkAllPerson" id="chkAllPerson" value="on"<% If chkAllPerson = "on" Then %> checked<% End If %>><label for="chkAllPerson"><%= utils.getRes("plan_res", "ptTASK_WORK_MAN") %></label>
 <input type="checkbox" name="chkNotShowNoChange" id="chkNotShowNoChange" value="on"<% If chkNotShowNoChange = "on" Then %> checked<% End If %>><label for="chkNotShowNoChange">-</label>
 <input type="text" name="pdurationcontrol" class="input" style="width:30px" value="<%= pdurationcontrol %>">
 <input type="text" name="changetimecontrol" class="input" style="width:30px" value="<%= changetimecontrol %>">
 <input type="text" name="pspandatecontrol" class="input" style="width:30px" value="<%= pspandatecontrol %>">
 <select name="viewcolnum" class="input"><% For iCol As Integer = 1 To 7 %><option value="<%= iCol %>"<% If iCol = viewcolnum Then %> selected<% End If %>><%= iCol %></option><% Next %></select>
 <select name="showmethod" class="input">
  <option value="DETAIL"<% If showmethod = "DETAIL" Then %> selected<% End If %>>DETAIL</option>
  <option value="TABLE"<% If showmethod = "TABLE" Then %> selected<% End If %>>TABLE</option>
  <option value="TREND"<% If showmethod = "TREND" Then %> selected<% End If %>>TREND</option></select>
 <input type="submit" class="btn" value="<%= utils.getRes("chkr_res", "ptSearch") %>">
</td></tr>
</table>
</form>
<% If Not IfHasDataToShow(strUguid, strUserList, "", "", True, False) Then %>
<div align="center"><font color="red"><%= utils.getRes("pub_res", "ptMsgNoResult") %></font></div>
<% ElseIf showmethod = "TREND" Then %>
<% getTotalTaskTreeHtmlTrend(strUguid, strUserList, "", "", True, False) %>
<% ElseIf showmethod = "TABLE" Then %>
<table width="98%" align="center" border="1" borderColorDark="#ffffff" bordercolorlight="Navy" cellpadding="1" cellspacing="0" class="tb1">
<tr class="tdtitle" align="center">
 <td nowrap><%= utils.getRes("plan_res", "ptProjName") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptDTSTART") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptDTEND") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptProjadmin") %></td>
 <td nowrap colspan="9"><%= utils.getRes("plan_res", "task_changehistory") %></td></tr>
<% getTotalTaskTreeHtmlTable(strUguid, strUserList, "", "", True, False) %>
</table>
<% Else %>
<table width="98%" align="center" border="1" borderColorDark="#ffffff" bordercolorlight="Navy" cellpadding="1" cellspacing="0" class="tb1">
<tr class="tdtitle" align="center">
 <td nowrap><%= utils.getRes("plan_res", "ptTASK_NAME") %></td>
 <% If viewcolnum > 1 Then %><td nowrap><%= utils.getRes("ptest_res", "ptVER_VALID") %></td><% End If %>
 <% If viewcolnum > 2 Then %><td nowrap><%= utils.getRes("plan_res", "ptTASK_TYPE") %></td><% End If %>
 <% If viewcolnum > 3 Then %><td nowrap><%= utils.getRes("plan_res", "ptDTSTART") %></td><% End If %>
 <% If viewcolnum > 4 Then %><td nowrap><%= utils.getRes("plan_res", "ptDTEND") %></td><% End If %>
 <% If viewcolnum > 5 Then %><td nowrap><%= utils.getRes("plan_res", "ptTASK_LIST_WORK_MAN") %></td><% End If %>
 <% If viewcolnum > 6 Then %><td nowrap><%= utils.getRes("plan_res", "ptTASK_LIST_CONF_MAN") %></td><% End If %>
 <td nowrap><%= utils.getRes("plan_res", "task_changehistory") %></td>
 <td nowrap colspan="2"><%= utils.getRes("plan_res", "ptPlanDur") %></td>
 <td nowrap colspan="2"><%= utils.getRes("pman_res", "msWork_WorkTime") %></td>
 <td nowrap colspan="2"><%= utils.getRes("plan_res", "ptPlanStartDT") %></td>
 <td nowrap colspan="2"><%= utils.getRes("plan_res", "ptPlanEndDT") %></td>
 <td nowrap colspan="2"><%= utils.getRes("infolist_res", "DATESTYLE_DSNORMAL") %></td>
 <td nowrap colspan="2"><%= utils.getRes("plan_res", "ptActualProgrss") %></td>
 <td nowrap colspan="2"><%= utils.getRes("plan_res", "ptTASK_STATE") %></td></tr>
<% getTotalTaskTreeHtml(strUguid, strUserList, "", "", True, False) %>
</table>
<% End If %>
<%= objList.WGWriteShowDetail("plan", sGuidListString & "", "plan_detail_frame.aspx") %>
</body>
</html>
