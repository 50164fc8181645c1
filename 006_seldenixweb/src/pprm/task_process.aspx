<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.task_process" %>
<html>
<head>
<title><%= ptTaskProgress %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(id){var o=document.getElementById(id);if(o)o.style.backgroundColor='#ffffcc';}
function Restore_bg(id,c){var o=document.getElementById(id);if(o)o.style.backgroundColor='';}
</script>
</head>
<body>
<table width="98%" align="center" border="1" borderColorDark="#ffffff" bordercolorlight="Navy" cellpadding="1" cellspacing="0" class="tb1">
<tr class="tdtitle"><td colspan="5" title="<%= taskTitle %>"><%= taskName %></td></tr>
<tr class="tdtitle" align="center">
 <td nowrap><%= utils.getRes("plan_res", "ptTASK_NAME") %></td>
 <td nowrap><%= ptPlanDur %>(<%= ptHOUR %>)</td>
 <td nowrap><%= msWork_WorkTime %>(<%= ptHOUR %>)</td>
 <td nowrap><%= msWork_WorkTime %>/<%= ptPlanDur %></td>
 <td nowrap><%= ptTaskProgress %></td></tr>
<%= sHtml %>
<tr class="tdtitle" align="center"><td>&nbsp;</td><td><%= utils.SFormatNumber(fTotalPlanWorktime) %></td><td><%= utils.SFormatNumber(fTotalRealWorktime) %></td>
 <td><% If fTotalPlanWorktime & "" <> "" AndAlso Val(fTotalPlanWorktime & "") <> 0 Then %><%= utils.SFormatNumber(Math.Round(fTotalRealWorktime * 100 / fTotalPlanWorktime, 2)) %>%<% Else %>-<% End If %></td><td>&nbsp;</td></tr>
</table>
</body>
</html>
