<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.bugr_test" %>
<html>
<head>
<title><%= ptbugr_TESTFLOW() %></title>
<link rel="stylesheet" href="../main.css">
<script language="javascript" src="../check.js"></script>
<script language="javascript">
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
<%= editlib.WEExtendFieldSetScript() %>
</script>
</head>
<body>
<p class="msg"><%= sNoRecordMsg %><%= sStateChanged %><%= sLockFlag %></p>
<form name="frmbgadd" method="post" enctype="multipart/form-data" action="bugr_test_back.aspx" onsubmit="return checkform();">
<input type="hidden" name="acttype" value="<%= Server.HtmlEncode(sActionType & "") %>">
<input type="hidden" name="act" value="<%= Server.HtmlEncode(sAction & "") %>">
<input type="hidden" name="bguid" value="<%= Server.HtmlEncode(sBugrGuid & "") %>">
<%-- wguid and tguid come with editlib's hidden controls of the same names (bugr_test_init). --%>
<input type="hidden" name="resultguid" value="<%= Server.HtmlEncode(sResultGuid & "") %>">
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
    Dim sViewUrl As String = "bugr_test.aspx?" & utils.getLastPCdUrl() & "&bguid=" & Server.UrlEncode(sBugrGuid & "") & "&wguid=" & Server.UrlEncode(sWorkGuid & "") & "&tguid=" & Server.UrlEncode(sTaskGuid & "") & "&state=" & Server.UrlEncode(sState & "")
    wkslib.WKSWriteActionButton(sViewUrl, gPguid, sTaskGuid, sResultGuid, sState & "", sPauseState & "", sPauseUguid & "", True)
    If sLockUguid & "" <> "" Or sPauseState & "" <> "" Then wkslib.WKSWriteUnlockButton(sViewUrl, gPguid, sResultGuid, sState, True)
    If gUguid & "" = utils.getProjValue(gPguid, "padmin") & "" Then
        wkslib.WKSWritePowerEditButton(sViewUrl, gPguid, sResultGuid, sState, True)
        wkslib.WKSWriteDeleteButton(sViewUrl, gPguid, sResultGuid, sState, True)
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
