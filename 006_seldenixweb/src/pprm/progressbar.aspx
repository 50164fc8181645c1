<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.progressbar" %>
<html>
<head>
<title><%= utils.getRes("menu_res", "ptPersonProgressBar") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u,n,w,h){return window.open(u,n,'width='+w+',height='+h+',resizable=yes,scrollbars=yes');}
function Hightlight_bg(id){var o=document.getElementById(id);if(o)o.style.backgroundColor='#ffffcc';}
function Restore_bg(id,c){var o=document.getElementById(id);if(o)o.style.backgroundColor='';}
function goContext(g,n,h,d){return false;}
function setwidth(){document.frmSearch.theclientWidth.value=Math.max(400,document.body.clientWidth-20);return true;}
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="progressbar.aspx" onsubmit="return setwidth();">
<input type="hidden" name="issubmit" value="Y">
<input type="hidden" name="theclientWidth" value="<%= iClientWidth + ((viewcolnum - 1) * 61) %>">
<table width="98%" align="center" border="0">
<tr><td nowrap align="right">
 <% If utils.getPerm("", "sys_paddnew") Then %><select name="uguid" class="input"><option value="all"<% If strUguid = "all" Then %> selected<% End If %>><%= utils.getRes("pdaily_res", "msALL_PERSON") %></option><%= utils.getUserListHtmlOptions(strUguid & "", "", True) %></select><% End If %>
 <select name="selpguid" class="input"><%= utils.getProjListHtmlOptions(mPguid & "", utils.getRes("pdaily_res", "msALL_PROJECT"), True) %></select>
 <% If mPguid & "" <> "" Then %><select name="sltVguid" class="input"><%= utils.getPVerListHtmlOptions(mPguid, sSelectedVGuid, utils.getRes("ptest_res", "ptALL_VERSION"), True) %></select><% End If %>
 <select name="taskstate" class="input"><%= utils.getCollListHtmlOptions("pTASKSTATE", mstaskstates & "", utils.getRes("ptest_res", "ptALL_STATUS"), True) %></select>
 <input type="checkbox" name="chkDate" id="chkDate" value="on"<% If chkDate = "on" Then %> checked<% End If %>><label for="chkDate"><%= utils.getRes("pdaily_res", "msDATE") %></label>
 <input type="text" name="datstartdate" class="input" style="width:90px" value="<%= utils.SInputEnc(utils.FmtTime(strStartDate)) %>"> ~
 <input type="text" name="datfinishdate" class="input" style="width:90px" value="<%= utils.SInputEnc(utils.FmtTime(strFinishDate)) %>">
 <input type="checkbox" name="chkAllPerson" id="chkAllPerson" value="on"<% If chkAllPerson = "on" Then %> checked<% End If %>><label for="chkAllPerson"><%= utils.getRes("plan_res", "ptTASK_WORK_MAN") %></label>
 <select name="viewcolnum" class="input"><% For iCol As Integer = 1 To 8 %><option value="<%= iCol %>"<% If iCol = viewcolnum Then %> selected<% End If %>><%= iCol %></option><% Next %></select>
 <input type="submit" class="btn" value="<%= utils.getRes("chkr_res", "ptSearch") %>">
</td></tr>
</table>
</form>
<%= strHtml.ToString() %>
<% If IfHasDataToShow(strUguid, strUserList, "", "", True, False) Then %>
<table border="0" cellpadding="0" cellspacing="0" align="center">
<tr><td valign="top">
<table border="1" borderColorDark="#ffffff" bordercolorlight="Navy" cellpadding="0" cellspacing="0" class="tb1">
<tr class="tdtitle" align="center" height="42">
 <td nowrap><%= utils.getRes("plan_res", "ptTASK_NAME") %></td>
 <% If viewcolnum > 1 Then %><td nowrap><%= utils.getRes("ptest_res", "ptVER_VALID") %></td><% End If %>
 <% If viewcolnum > 2 Then %><td nowrap><%= utils.getRes("plan_res", "ptTASK_TYPE") %></td><% End If %>
 <% If viewcolnum > 3 Then %><td nowrap><%= utils.getRes("plan_res", "ptDTSTART") %></td><% End If %>
 <% If viewcolnum > 4 Then %><td nowrap><%= utils.getRes("plan_res", "ptDTEND") %></td><% End If %>
 <% If viewcolnum > 5 Then %><td nowrap><%= utils.getRes("plan_res", "ptTASK_LIST_WORK_MAN") %></td><% End If %>
 <% If viewcolnum > 6 Then %><td nowrap><%= utils.getRes("plan_res", "ptTASK_LIST_CONF_MAN") %></td><% End If %>
 <% If viewcolnum > 7 Then %><td nowrap><%= utils.getRes("plan_res", "ptPlanDur") %></td><% End If %></tr>
<% getTotalTaskTreeHtml(strUguid, strUserList, "", "", True, False) %>
</table>
</td><td valign="top">
<% If strValidProjects & "" <> "" AndAlso DateDiff("d", dStartDate, dEndDate) >= 0 Then %>
<% GetSchedule("", iClientWidth, dStartDate, dEndDate, False) %>
<% getTotalProgressBarHtml(strValidProjects) %>
<% End If %>
</td></tr>
</table>
<% Else %>
<div align="center"><font color="red"><%= utils.getRes("pub_res", "ptMsgNoResult") %></font></div>
<% End If %>
<%= objList.WGWriteShowDetail("plan", sGuidListString & "", "plan_detail_frame.aspx") %>
</body>
</html>
