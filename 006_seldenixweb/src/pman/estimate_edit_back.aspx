<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.estimate_edit_back" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("cateman_res", "EVALUATETIME_name") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<% If sStateChanged & "" <> "" Then %>
<p align="center"><font color="red"><%= sStateChanged %></font></p>
<% ElseIf mlngTotalRds <> 0 And sAction = "E_O_W" Then %>
<p align="center"><font color="red"><%= utils.getRes("pman_res", "pmNEstimate") %> (<%= mlngTotalRds %>)</font></p>
<% Else %>
<p align="center"><%= utils.getRes("sysconfig_res", "strUpdateSuccess") %></p>
<script language="javascript">
<% If sFromLink & "" <> "" And Left(sFromLink & "", 2) <> "//" And InStr(sFromLink & "", ":") = 0 Then %>location.replace('<%= HttpUtility.JavaScriptStringEncode(sFromLink & "") %>');
<% ElseIf sActionType <> "DELETE" Then %>location.replace('estimate_edit.aspx?pguid=<%= Server.UrlEncode(gPguid & "") %>&eguid=<%= Server.UrlEncode(sEstiGuid & "") %>');
<% Else %>try { if (window.opener) window.opener.location.reload(); } catch (e) {}
<% End If %>
</script>
<% End If %>
<p align="center"><a href="estimate_list.aspx"><%= utils.getRes("cateman_res", "EVALUATETIME_name") %></a></p>
</body>
</html>
