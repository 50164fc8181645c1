<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.estimate_edit" %>
<%@ Import Namespace="seldenix.common" %>
<% Dim sSelf As String = "estimate_edit.aspx?pguid=" & Server.UrlEncode(gPguid & "") & "&eguid=" & Server.UrlEncode(sEstiGuid & "") & "&state=" & Server.UrlEncode(sState & "") %>
<html>
<head><title><%= utils.getRes("cateman_res", "EVALUATETIME_name") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript" src="../check.js"></script>
<script language="javascript">
function createDatePicker(n, y, m, d) { function p(v) { return (v < 10 ? '0' : '') + v; } document.write('<input class="input" size="10" name="' + n + '" id="' + n + '" value="' + y + '-' + p(m) + '-' + p(d) + '">'); }
<%= editlib.WEExtendFieldSetScript() %>
</script>
</head>
<body>
<font color="red"><%= sStateChanged %> <%= sNoRecordMsg %></font>
<% If sNoRecordMsg & "" = "" Or sActionType = "SUBMIT" Then %>
<form name="frmbgadd" id="frmbgadd" method="post" enctype="multipart/form-data" action="estimate_edit_back.aspx" onsubmit="return WECheck();">
<input type="hidden" name="acttype" value="<%= Server.HtmlEncode(sActionType & "") %>">
<input type="hidden" name="act" value="<%= Server.HtmlEncode(sAction & "") %>">
<input type="hidden" name="eguid" value="<%= Server.HtmlEncode(sEstiGuid & "") %>">
<input type="hidden" name="link" value="">
<input type="hidden" name="continueadd" value="">
<input type="hidden" name="ifcontinue" value="Y">
<table width="100%" class="tb1">
<% For Each c As Object In editlib.garrWEControls %><% If IsArray(c) Then %><tr><%= editlib.WEShowControl(c(0)) %></tr>
<% End If %><% Next %>
</table>
<div align="center">
<% If sActionType = "" Then %>
<% Workflow.WKSWriteActionButton(sSelf, gPguid, "", sEstiGuid, sState, sPauseState, sPauseUguid, False) %>
<% Workflow.WKSWriteUnlockButton(sSelf, gPguid, sEstiGuid, sState, False) %>
<% Workflow.WKSWriteDeleteButton(sSelf, gPguid, sEstiGuid, sState, False) %>
<% Else %>
<input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CANCEL") %>" onclick="history.back();">
<% End If %>
</div>
</form>
<script language="javascript">function WECheck() { <%= editlib.gsWECheckScript %> return true; }</script>
<% End If %>
</body>
</html>
