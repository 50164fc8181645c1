<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.reqr_analyse" %>
<html>
<head>
<title><%= ptREQR_DETAIL() %></title>
<link rel="stylesheet" href="../main.css">
<script language="javascript" src="../check.js"></script>
<script language="javascript">
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
<%= editlib.WEExtendFieldSetScript() %>
</script>
</head>
<body>
<p class="msg"><%= sNoRecordMsg %><%= sStateChanged %><%= sLockFlag %></p>
<form name="frmbgadd" method="post" enctype="multipart/form-data" action="reqr_analyse_back.aspx" onsubmit="return checkform();">
<input type="hidden" name="acttype" value="<%= Server.HtmlEncode(sActionType & "") %>">
<input type="hidden" name="act" value="<%= Server.HtmlEncode(sAction & "") %>">
<input type="hidden" name="rguid" value="<%= Server.HtmlEncode(sReqrGuid & "") %>">
<input type="hidden" name="wguid" value="<%= Server.HtmlEncode(sWorkGuid & "") %>">
<input type="hidden" name="tguid" value="<%= Server.HtmlEncode(sTaskGuid & "") %>">
<input type="hidden" name="resultguid" value="<%= Server.HtmlEncode(sResultGuid & "") %>">
<input type="hidden" name="state" value="<%= Server.HtmlEncode(sState & "") %>">
<input type="hidden" name="ifcontinue" value="Y">
<input type="hidden" name="continueadd" value="">
<table>
<% Dim oCtl As Object
For Each oCtl In editlib.garrWEControls
    If IsArray(oCtl) Then %><tr><%= editlib.WEShowControl(oCtl(0)) %></tr>
<%  End If
Next %>
</table>
<% If sActionType & "" <> "" Then %>
<input type="submit" class="btn" value="OK"> <input type="button" class="btn" value="&lt;&lt;" onclick="history.back();">
<% Else
    Dim sViewUrl As String = "reqr_analyse.aspx?" & utils.getLastPCdUrl() & "&rguid=" & Server.UrlEncode(sReqrGuid & "") & "&wguid=" & Server.UrlEncode(sWorkGuid & "") & "&tguid=" & Server.UrlEncode(sTaskGuid & "") & "&state=" & Server.UrlEncode(sState & "")
    WorkspaceLibrary.WKSWriteActionButton(sViewUrl, gPguid, sTaskGuid, sResultGuid, sState & "", sPauseState & "", sPauseUguid & "", True)
    If sLockUguid & "" <> "" Or sPauseState & "" <> "" Then WorkspaceLibrary.WKSWriteUnlockButton(sViewUrl, gPguid, sResultGuid, sState, True)
    If gUguid & "" = utils.getProjValue(gPguid, "padmin") & "" Then
        WorkspaceLibrary.WKSWritePowerEditButton(sViewUrl, gPguid, sResultGuid, sState, True)
        WorkspaceLibrary.WKSWriteDeleteButton(sViewUrl, gPguid, sResultGuid, sState, True)
    End If
End If %>
</form>
<script language="javascript">
function checkform() {
<%= editlib.gsWECheckScript %>
return true;
}
</script>
</body>
</html>
