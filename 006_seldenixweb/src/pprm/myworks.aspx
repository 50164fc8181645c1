<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.myworks" %>
<html>
<head>
<title><%= utils.getRes("mytask_res", "ptLinkViewWork") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u,n,w,h){return window.open(u,n,'width='+w+',height='+h+',resizable=yes,scrollbars=yes');}
</script>
</head>
<body>
<table width="98%" align="center" border="0">
<tr><td nowrap><b><%= utils.HtmlEncode(utils.getProjValue(sPguid, "pname") & "") %></b> - <%= utils.HtmlEncode(utils.getUserValue(sUguid, "uname") & "") %></td>
<td nowrap align="right">
 <a href="myworks.aspx?pguid=<%= Server.UrlEncode(sPguid & "") %>&uguid=<%= Server.UrlEncode(sUguid & "") %>&t=<%= Server.UrlEncode(t & "") %>&act=send"><%= utils.getRes("plan_res", "ptSendEmail") %></a>
 <% If utils.getPerm(sPguid, "task_tadmin") Then %>&nbsp;<a href="myworks.aspx?pguid=<%= Server.UrlEncode(sPguid & "") %>&t=<%= Server.UrlEncode(t & "") %>&act=sendall"><%= utils.getRes("plan_res", "ptSendEmailAll") %></a><% End If %>
 <% If t & "" <> "" Then %>&nbsp;<a href="#" onclick="window.close();return false;"><%= utils.getRes("pub_res", "gsBTN_Close") %></a><% End If %>
</td></tr>
</table>
<% If wFlag Then %><table width="98%" align="center" border="0"><%= sMailSendMessage %></table><% End If %>
<% For Each sFuntp As String In New String() {"R_NOPASS", "R_NEEDANALY", "R_NEEDAPPROVE", "R_NEEDREPLY", "R_NEEDDESIGN", "R_CONF", "R_ANALY", "R_ACONF", "C_NOPASS", "C_CONF", "C_TEST", "C_TCONF", "B_NOPASS", "B_CHECK", "B_CONF", "B_DEBUG", "B_DCONF", "B_TEST", "B_TCONF"} %>
<%= objTask.GetTaskListHtml(sPguid, sUguid, sFuntp, 1) %>
<% Next %>
</body>
</html>
