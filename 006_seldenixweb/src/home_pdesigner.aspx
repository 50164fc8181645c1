<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.home_pdesigner" %>
<html>
<head>
<title>Designer</title>
<link rel="stylesheet" href="main.css">
</head>
<body>
<ul>
<li><a href="pprm/reqr_list_analy_ny.aspx">Requirements to analyse</a></li>
<li><a href="pprm/reqr_list_lgfs.aspx">Requirements</a></li>
<li><a href="pprm/myworks.aspx">My work</a></li>
</ul>
</body>
</html>
