<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.home_pdesigner" %>
<%@ Import Namespace="seldenix.common" %>
<% Dim oTask As New seldenix.business.TaskPage %>
<html>
<head>
<title><%= utils.getWindowTitle() %></title>
<%-- The task lists link as ../main2.aspx and ../images: they resolve from one folder down. --%>
<base href="<%= Request.ApplicationPath %>/pprm/">
<link rel="stylesheet" href="../main.css">
</head>
<body>
<p class="title"><%= Server.HtmlEncode(utils.getProjValue(utils.getLastPCd(), "pname") & "") %> - <%= Server.HtmlEncode(utils.getLoginInfo("uname") & "") %></p>
<%-- A designer's requirement work in the current project, as on myworks. --%>
<% For Each sFuntp As String In New String() {"R_NEEDANALY", "R_NEEDDESIGN", "R_ANALY", "R_ACONF"} %>
<%= oTask.GetTaskListHtml(utils.getLastPCd(), utils.getLoginInfo("gguid"), sFuntp, 1) %>
<% Next %>
<a href="myworks.aspx"><%= utils.getRes("menu_res", "PERSONAL_B_n") %></a>
</body>
</html>
