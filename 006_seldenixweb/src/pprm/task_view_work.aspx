<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.task_view_work" %>
<html>
<head>
<title><%= utils.getRes("plan_res", "ptWorkManagement2") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u,n,w,h){return window.open(u,n,'width='+w+',height='+h+',resizable=yes,scrollbars=yes');}
function Hightlight_bg(id){var o=document.getElementById(id);if(o)o.style.backgroundColor='#ffffcc';}
function Restore_bg(id,c){var o=document.getElementById(id);if(o)o.style.backgroundColor='';}
</script>
</head>
<body>
<form name="form_Data" id="form_Data" method="post" action="task_view_work.aspx?pguid=<%= Server.UrlEncode(msPGuid & "") %>&tiid=<%= Server.UrlEncode(sTaskGuid & "") %>">
<% If IsArray(arrTask) Then %>
<table width="98%" align="center" border="1" borderColorDark="#ffffff" bordercolorlight="Navy" cellpadding="2" cellspacing="0" class="tb1">
<tr class="tdtitle" align="center"><td colspan="6"><%= utils.HtmlEncode(arrTask(4) & "") %></td></tr>
<tr class="tdtitle" align="center"><td>&nbsp;</td><td><%= utils.getRes("plan_res", "ptTASK_LISTCP1") %></td><td><%= utils.getRes("plan_res", "ptFinish_Works") %></td><td><%= utils.getRes("plan_res", "ptWorking") %></td><td>&nbsp;</td><td>&nbsp;</td></tr>
<tr align="center"><td><%= utils.getCollInfo("pTASKTP", "REQR", "") %></td><td><%= iREQRAllWorks %></td><td><%= iREQRWorked %></td><td><%= iREQRWorking %></td><td><%= sREQRViewWorkLink %></td><td><%= sREQRAddWorkLink %></td></tr>
<tr align="center" class="td1"><td><%= utils.getCollInfo("pTASKTP", "CHKR", "") %></td><td><%= iCHKRAllWorks %></td><td><%= iCHKRWorked %></td><td><%= iCHKRWorking %></td><td><%= sCHKRViewWorkLink %></td><td><%= sCHKRAddWorkLink %></td></tr>
<tr align="center"><td><%= utils.getCollInfo("pTASKTP", "BUGRR", "") %></td><td><%= iBUGRRAllWorks %></td><td><%= iBUGRRWorked %></td><td><%= iBUGRRWorking %></td><td><%= sBUGRRViewWorkLink %></td><td><%= sBUGRRAddWorkLink %></td></tr>
<tr align="center" class="td1"><td><%= utils.getCollInfo("pTASKTP", "BUGRT", "") %></td><td><%= iBUGRTAllWorks %></td><td><%= iBUGRTWorked %></td><td><%= iBUGRTWorking %></td><td><%= sBUGRTViewWorkLink %></td><td><%= sBUGRTAddWorkLink %></td></tr>
</table>
<% End If %>
<br><div align="center"><b><%= utils.getCollInfo("pTASKTP", "REQR", "") %></b></div>
<% objList1.WGDisplayGrid("98%", "tb1") %>
<br><div align="center"><b><%= utils.getCollInfo("pTASKTP", "CHKR", "") %></b></div>
<% objList2.WGDisplayGrid("98%", "tb1") %>
<br><div align="center"><b><%= utils.getCollInfo("pTASKTP", "BUGRR", "") %></b></div>
<% objList3.WGDisplayGrid("98%", "tb1") %>
<br><div align="center"><b><%= utils.getCollInfo("pTASKTP", "BUGRT", "") %></b></div>
<% objList4.WGDisplayGrid("98%", "tb1") %>
</form>
<%= objList1.WGWriteShowDetail("reqr", sGuidListString & "", "reqr_detail_frame.aspx") %>
<%= objList2.WGWriteShowDetail("chkr", sGuidListString2 & "", "chkr_detail_frame.aspx") %>
<%= objList3.WGWriteShowDetail("bugrr", sGuidListString3 & "", "bugr_detail_frame.aspx") %>
<%= objList4.WGWriteShowDetail("bugrt", sGuidListString4 & "", "bugr_detail_frame.aspx") %>
</body>
</html>
