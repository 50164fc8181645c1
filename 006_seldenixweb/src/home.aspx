<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.home" %>
<html>
<head>
<title>Home</title>
<link rel="stylesheet" href="main.css">
</head>
<body>
<h3>Home</h3>
<ul>
<li><a href="home_all.aspx">My projects</a></li>
<li><a href="home_pmanager.aspx">Project manager</a></li>
<li><a href="home_pdesigner.aspx">Designer</a></li>
<li><a href="home_pdeveloper.aspx">Developer</a></li>
<li><a href="home_pcustmer.aspx">Customer</a></li>
</ul>
</body>
</html>
