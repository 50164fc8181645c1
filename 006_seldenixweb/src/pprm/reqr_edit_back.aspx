<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.reqr_edit_back" %>
<%
    Dim sNext As String = ""
    If sFromLink & "" <> "" Then
        sNext = sFromLink & ".aspx?" & utils.getLastPCdUrl()
    ElseIf sActionType & "" = "DELETE" Then
        sNext = "reqr_list_lgfs.aspx?" & utils.getLastPCdUrl()
    ElseIf sContinueAdd & "" = "Y" Then
        sNext = "reqr_edit.aspx?" & utils.getLastPCdUrl() & "&acttype=SUBMIT&act=" & Server.UrlEncode(sAction & "")
    Else
        sNext = "reqr_detail_frame.aspx?" & utils.getLastPCdUrl() & "&rguid=" & Server.UrlEncode(sReqrGuid & "")
    End If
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
<script language="javascript">go('<%= HttpUtility.JavaScriptStringEncode(sNext) %>');</script>
<% End If %>
</body>
</html>
