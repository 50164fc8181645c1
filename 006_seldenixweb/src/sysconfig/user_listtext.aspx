<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.user_listtext" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("sysconfig_res", "strsearchtitle") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<textarea class="input" style="width:100%;height:90%" wrap="off" readonly>
<% Do While Not oRst.EOF %><%= Server.HtmlEncode(oRst("ucd").Value.ToString() & ",," & oRst("uname").Value.ToString() & "," & oRst("ntaccount").Value.ToString() & "," & oRst("department").Value.ToString() & "," & oRst("email").Value.ToString()) %>
<% oRst.MoveNext() %><% Loop %></textarea>
</body>
</html>
