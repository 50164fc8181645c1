<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.mytasks" %>
<html>
<head>
<title><%= utils.getRes("menu_res", "mytask_left") %></title>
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
<table width="98%" align="center" border="0">
<tr><td nowrap><b><%= utils.HtmlEncode(utils.getProjValue(sPguid, "pname") & "") %></b> - <%= utils.HtmlEncode(utils.getUserValue(sUguid, "uname") & "") %></td>
<td nowrap align="right">
 <a href="mytasks.aspx?pguid=<%= Server.UrlEncode(sPguid & "") %>&uguid=<%= Server.UrlEncode(sUguid & "") %>&t=<%= Server.UrlEncode(t & "") %>&flag=<%= Server.UrlEncode(sFlag & "") %>&act=send"><%= utils.getRes("plan_res", "ptSendEmail") %></a>
 <% If utils.getPerm(sPguid, "task_tadmin") Then %>&nbsp;<a href="mytasks.aspx?pguid=<%= Server.UrlEncode(sPguid & "") %>&t=<%= Server.UrlEncode(t & "") %>&flag=<%= Server.UrlEncode(sFlag & "") %>&act=sendall"><%= utils.getRes("plan_res", "ptSendEmailAll") %></a><% End If %>
 <% If t & "" <> "" Then %>&nbsp;<a href="#" onclick="window.close();return false;"><%= utils.getRes("pub_res", "gsBTN_Close") %></a><% End If %>
</td></tr>
</table>
<% If wFlag Then %><table width="98%" align="center" border="0"><%= sMailSendMessage %></table><% End If %>
<%= objTask.getProjMyTaskList(sPguid, sUguid, 1) %>
<%= objTask.getHiddenTaskList(sPguid, mstaskstates) %>
<%= objList.WGWriteShowDetail("plan", objTask.sGuidListString & "", "plan_detail_frame.aspx") %>
</body>
</html>
