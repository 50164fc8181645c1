<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.proj_report_back" %>
<html>
<head><title></title><link rel="stylesheet" href="../main.css"></head>
<body><a href="proj_report.aspx?pguid=<%= Server.UrlEncode(sPGuid & "") %>">proj_report</a></body>
</html>
