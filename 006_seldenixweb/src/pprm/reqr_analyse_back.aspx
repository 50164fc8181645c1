<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.reqr_analyse_back" %>
<%
    Dim sNext As String = ""
    sNext = "reqr_workflow.aspx?" & utils.getLastPCdUrl() & "&rguid=" & Server.UrlEncode(sReqrGuid & "")
%>
<html>
<head>
<title>OK</title>
<link rel="stylesheet" href="../main.css">
<script language="javascript">
// Inside a record's detail frame the whole frame is reloaded, elsewhere this window.
function go(u) { if (parent != window && parent.ftitle) parent.location = u; else location = u; }
</script>
</head>
<body>
<% If sStateChanged & "" <> "" Then %>
<p class="msg"><%= sStateChanged %></p>
<input type="button" class="btn" value="&lt;&lt;" onclick="history.back();">
<% Else %>
<p>OK</p>
<p><a href="<%= Server.HtmlEncode(sNext) %>">&gt;&gt;</a></p>
<script language="javascript">location.replace('<%= HttpUtility.JavaScriptStringEncode(sNext) %>');</script>
<% End If %>
</body>
</html>
