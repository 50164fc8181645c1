<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.selfcheck" %>
<html>
<head><title>selfcheck</title></head>
<body>
<%= SelfCheck() %>
</body>
</html>
