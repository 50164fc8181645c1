<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.proj_tools" %>
<html>
<head><title>Project tools</title><link rel="stylesheet" href="../main.css"></head>
<body>
<ul>
<li><a href="proj_wizard.aspx">Project wizard</a></li>
<li><a href="proj_list.aspx">Projects</a></li>
<li><a href="proj_current_state_list.aspx">Current state of projects</a></li>
<li><a href="proj_state_list.aspx">Project status reports</a></li>
<li><a href="estimate_list.aspx">Estimates</a></li>
<li><a href="proj_monitor.aspx">Project monitor</a></li>
<li><a href="porder_list.aspx">Orders</a></li>
</ul>
</body>
</html>
