<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.plan_list_workdetail" %>
<html>
<head>
<title><%= utils.getRes("plan_res", "ptVIEWWORK") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u,n,w,h){return window.open(u,n,'width='+w+',height='+h+',resizable=yes,scrollbars=yes');}
function Hightlight_bg(id){var o=document.getElementById(id);if(o)o.style.backgroundColor='#ffffcc';}
function Restore_bg(id,c){var o=document.getElementById(id);if(o)o.style.backgroundColor='';}
function goContext(g,n,h,d){return false;}
function SendMsg(u){openwin('../personal/message_send.aspx?r='+encodeURIComponent(u||''),'SendMessage','640','480');}
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="plan_list_workdetail.aspx">
<table width="98%" align="center" border="0">
<tr><td nowrap><b><%= utils.HtmlEncode(utils.getProjValue(mPguid, "pname") & "") %></b>
 <font color="red"><%= sMsg %></font><%= msMsg %></td>
<td nowrap align="right">
 <select name="sltVguid" class="input"><%= utils.getPVerListHtmlOptions(mPguid, sSelectedVGuid, utils.getRes("ptest_res", "ptALL_VERSION"), True) %></select>
 <select name="taskstate" class="input"><%= utils.getCollListHtmlOptions("pTASKSTATE", mstaskstates & "", utils.getRes("ptest_res", "ptALL_STATUS"), True) %></select>
 <input type="submit" class="btn" value="<%= utils.getRes("chkr_res", "ptSearch") %>">
 <a href="plan_list.aspx?sltVguid=<%= Server.UrlEncode(sSelectedVGuid & "") %>&taskstate=<%= Server.UrlEncode(mstaskstates & "") %>"><%= utils.getRes("menu_res", "plan_list") %></a>
</td></tr>
</table>
</form>
<table width="98%" align="center" border="1" borderColorDark="#ffffff" bordercolorlight="Navy" cellpadding="1" cellspacing="0" class="tb1">
<tr class="tdtitle" align="center">
 <td nowrap><%= utils.getRes("plan_res", "ptTASK_NAME") %></td>
 <td nowrap><%= utils.getRes("ptest_res", "ptVER_VALID") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptTASK_TYPE") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptDTSTART") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptDTEND") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptActualProgrss") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptTASK_LIST_WORK_MAN") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptTASK_LIST_CONF_MAN") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptTASK_LISTCP1") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptWorking") %></td>
 <td nowrap><%= utils.getRes("plan_res", "ptFinish_Works") %></td></tr>
<% getPTaskListTreeHtml(mPguid) %>
</table>
<%= objList.WGWriteShowDetail("plan", sGuidListString & "", "plan_detail_frame.aspx") %>
</body>
</html>
