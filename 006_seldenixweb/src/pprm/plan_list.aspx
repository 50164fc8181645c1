<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.plan_list" %>
<html>
<head>
<title><%= utils.getRes("menu_res", "plan_list") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u,n,w,h){return window.open(u,n,'width='+w+',height='+h+',resizable=yes,scrollbars=yes');}
function Hightlight_bg(id){var o=document.getElementById(id);if(o)o.style.backgroundColor='#ffffcc';}
function Restore_bg(id,c){var o=document.getElementById(id);if(o)o.style.backgroundColor='';}
function goContext(g,n,h,d){return false;}
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="plan_list.aspx">
<table width="98%" align="center" border="0">
<tr><td nowrap><b><%= utils.HtmlEncode(utils.getProjValue(mPguid, "pname") & "") %></b>
 <font color="red"><%= sMsg %></font><%= msMsg %></td>
<td nowrap align="right">
 <select name="sltVguid" class="input"><%= utils.getPVerListHtmlOptions(mPguid, sSelectedVGuid, utils.getRes("ptest_res", "ptALL_VERSION"), True) %></select>
 <select name="taskstate" class="input"><%= utils.getCollListHtmlOptions("pTASKSTATE", mstaskstates & "", utils.getRes("ptest_res", "ptALL_STATUS"), True) %></select>
 <input type="submit" class="btn" value="<%= utils.getRes("chkr_res", "ptSearch") %>">
 <% If utils.getPerm(mPguid, "task_tadmin") Then %>
 <input type="button" class="btn" value="<%= utils.getRes("plan_res", "ptAddTask") %>" onclick="openwin('plan_add.aspx?act=add&pguid=<%= utils.SJScriptStrEnc(Server.UrlEncode(mPguid & "")) %>&sltVguid=<%= utils.SJScriptStrEnc(Server.UrlEncode(sSelectedVGuid & "")) %>','planadd','800','600');">
 <a href="plan_add_batch.aspx?pguid=<%= Server.UrlEncode(mPguid & "") %>&sltVguid=<%= Server.UrlEncode(sSelectedVGuid & "") %>"><%= utils.getRes("pdaily_res", "msADDRow") %></a>
 <a href="plan_edit_batch.aspx?sltTGuid=all&sltVguid=<%= Server.UrlEncode(sSelectedVGuid & "") %>&states=<%= Server.UrlEncode(mstaskstates & "") %>"><%= utils.getRes("plan_res", "ptEditTask") %></a>
 <a href="plan_import.aspx"><%= utils.getRes("menu_res", "plan_import") %></a>
 <% End If %>
 <a href="plan_list_workdetail.aspx?sltVguid=<%= Server.UrlEncode(sSelectedVGuid & "") %>&taskstate=<%= Server.UrlEncode(mstaskstates & "") %>"><%= utils.getRes("plan_res", "ptVIEWWORK") %></a>
 <a href="progressbar.aspx?issubmit=Y&selpguid=<%= Server.UrlEncode(mPguid & "") %>&sltVguid=<%= Server.UrlEncode(sSelectedVGuid & "") %>&taskstate=<%= Server.UrlEncode(mstaskstates & "") %>"><%= utils.getRes("menu_res", "ptPersonProgressBar") %></a>
</td></tr>
</table>
</form>
<table width="98%" align="center" border="1" borderColorDark="#ffffff" bordercolorlight="Navy" cellpadding="1" cellspacing="0" class="tb1">
<tr class="tdtitle" align="center">
 <td nowrap><%= utils.getRes("plan_res", "ptTASK_NAME") %></td>
 <td nowrap><%= utils.getRes("ptest_res", "ptVER_VALID") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptTaskPhase") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptTASK_TYPE") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptDTSTART") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptDTEND") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptActualProgrss") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptPlanDur") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptTASK_LIST_WORK_MAN") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptTASK_LIST_CONF_MAN") %></td></tr>
<% getPTaskListTreeHtml(mPguid) %>
</table>
<%= objList.WGWriteShowDetail("plan", sGuidListString & "", "plan_detail_frame.aspx") %>
</body>
</html>
