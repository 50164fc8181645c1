<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.noperm" %>
<html>
<head>
<title>No permission</title>
<link rel="stylesheet" href="main.css">
</head>
<body>
<p class="msg">No permission: <%= msfuncname %></p>
<p><input type="button" class="btn" value="&lt;&lt;" onclick="history.back();"></p>
</body>
</html>
