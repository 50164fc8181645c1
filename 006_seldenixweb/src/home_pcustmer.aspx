<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.home_pcustmer" %>
<%@ Import Namespace="seldenix.common" %>
<% Dim sMe As String = utils.SqlEncode(utils.getLoginInfo("gguid") & "") %>
<html>
<head>
<title><%= utils.getWindowTitle() %></title>
<link rel="stylesheet" href="main.css">
</head>
<body>
<p class="title"><%= Server.HtmlEncode(utils.getLoginInfo("uname") & "") %></p>
<%-- The customer's own records: the bugs and requirements he reported, and his unread messages. --%>
<table class="tb1">
<tr><td><a href="pprm/bugr_list.aspx"><%= utils.getRes("menu_res", "BUGS_A_n") %></a></td><td><%= GetNum("gguid", "bugr", "uguid=" & sMe) %></td></tr>
<tr><td><a href="pprm/reqr_list_lgfs.aspx"><%= utils.getRes("menu_res", "REQS_B_n") %></a></td><td><%= GetNum("gguid", "reqr", "uguid=" & sMe) %></td></tr>
<tr><td><a href="personal/message_list.aspx"><%= utils.getRes("menu_res", "PERSONAL_D_n") %></a></td><td><%= GetNum("gguid", "user_message", "status='N' and receiver=" & sMe) %></td></tr>
</table>
</body>
</html>
