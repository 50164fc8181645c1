<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.home_pdeveloper" %>
<html>
<head>
<title>Developer</title>
<link rel="stylesheet" href="main.css">
</head>
<body>
<ul>
<li><a href="pprm/bugr_list_debug_nw.aspx">Bugs to fix</a></li>
<li><a href="pprm/bugr_list_test_nw.aspx">Bugs to retest</a></li>
<li><a href="pprm/myworks.aspx">My work</a></li>
</ul>
</body>
</html>
