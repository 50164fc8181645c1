<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.home_pcustmer" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head>
<title><%= utils.getWindowTitle() %></title>
<link rel="stylesheet" href="main.css">
</head>
<body>
<p class="title"><%= Server.HtmlEncode(utils.getLoginInfo("uname") & "") %></p>
<ul>
<li><a href="pprm/bugr_list.aspx">Bug reports</a></li>
<li><a href="pprm/reqr_list_lgfs.aspx">Requirements</a></li>
</ul>
</body>
</html>
