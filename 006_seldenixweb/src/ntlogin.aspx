<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.ntlogin" %>
<html>
<head>
<title>Login</title>
<link rel="stylesheet" href="main.css">
<script language="javascript">
function openwin640(u, n) { return window.open(u, n, 'width=640,height=480,resizable=yes,scrollbars=yes'); }
</script>
</head>
<body>
<p><a href="login.aspx?u=<%= Server.UrlEncode(Request.QueryString("u") & "") %>" target="_top">login.aspx</a></p>
<script language="javascript">
<% getLoadScript() %>
</script>
</body>
</html>
