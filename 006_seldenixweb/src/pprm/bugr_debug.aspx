<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.bugr_debug" %>
<html>
<head>
<title><%= ptbugr_DeubgFLOW() %></title>
<link rel="stylesheet" href="../main.css">
<script language="javascript" src="../check.js"></script>
<script language="javascript">
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
<%= editlib.WEExtendFieldSetScript() %>
</script>
</head>
<body>
<p class="msg"><%= sNoRecordMsg %><%= sStateChanged %><%= sLockFlag %></p>
<form name="frmbgadd" method="post" enctype="multipart/form-data" action="bugr_debug_back.aspx" onsubmit="return checkform();">
<input type="hidden" name="acttype" value="<%= Server.HtmlEncode(sActionType & "") %>">
<input type="hidden" name="act" value="<%= Server.HtmlEncode(sAction & "") %>">
<input type="hidden" name="bguid" value="<%= Server.HtmlEncode(sBugrGuid & "") %>">
<input type="hidden" name="wguid" value="<%= Server.HtmlEncode(sWorkGuid & "") %>">
<input type="hidden" name="tguid" value="<%= Server.HtmlEncode(sTaskGuid & "") %>">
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
<% If sActionType & "" = "REPORT_MODIFY" And sAction & "" = "W_N_Y" Then %>
<table class="tb1">
<tr><td class="tdcap"><input type="checkbox" name="addnewtask" value="Y" checked> <%= utils.getRes("plan_res", "ptTASK") %></td>
<td><select name="sltTGuid" class="input"><%= utils.getPTaskTreeHtmlOptions(gPguid & "", "", " ", "", True) %></select>
<input type="radio" name="optNodeType" value="son" checked>son <input type="radio" name="optNodeType" value="brother">brother</td></tr>
<tr><td class="tdcap">Task</td><td><input type="text" name="txt_name" class="input" style="width:400px" value="<%= Server.HtmlEncode(sTaskname & "") %>"></td></tr>
<tr><td class="tdcap"><%= utils.getRes("plan_res", "ptVERSION") %></td><td><select name="sel_ver" class="input"><%= utils.getPVerListHtmlOptions(gPguid & "", sVguid & "", "", True) %></select>
 <select name="sel_taskphase" class="input"><%= utils.getCollListHtmlOptions("PROJPHASE", sTaskphase & "", "", True) %></select>
 <select name="sel_tasktp" class="input"><%= utils.getWorkCateListHtmlOptions(sTasktp & "", "", True) %></select></td></tr>
<tr><td class="tdcap">Users</td><td><select name="sel_user_ms" class="input"><%= utils.getPMemListHTMLOptions(gPguid & "", sUguid_ms & "", "", True) %></select>
 <select name="sel_user_wk" class="input"><%= utils.getPMemListHTMLOptions(gPguid & "", sUguid_wk & "", "", True) %></select>
 <select name="sel_user_cn" class="input"><%= utils.getPMemListHTMLOptions(gPguid & "", sUguid_cn & "", "", True) %></select></td></tr>
<tr><td class="tdcap">Dates</td><td><input type="text" name="txtdtbegin" class="input" value="<%= Today.ToString("yyyy-MM-dd") %>">
 <input type="text" name="txtdtend" class="input" value="<%= Today.ToString("yyyy-MM-dd") %>">
 <input type="text" name="txt_dur" class="input" style="width:40px" value="<%= Server.HtmlEncode(sDur & "") %>">
 <input type="hidden" name="sel_caltype" value="<%= Server.HtmlEncode(sCalType & "") %>">
 <input type="checkbox" name="chkTrace" value="Y"<%= If(sTrace & "" = "Y", " checked", "") %>>trace</td></tr>
<tr><td class="tdcap"></td><td><select name="sel_priority" class="input"><%= utils.getCollListHtmlOptions("PRIORITY", "NORMAL", "", True) %></select>
 <select name="sel_severity" class="input"><%= utils.getCollListHtmlOptions("SEVERITY", "AVERAGE", "", True) %></select></td></tr>
<tr><td class="tdcap"><%= utils.getRes("ptest_res", "ptMEMO") %></td><td><textarea name="ta_memo" rows="3" cols="60" class="input"><%= Server.HtmlEncode(sTaskMemo & "") %></textarea></td></tr>
<tr><td class="tdcap">Existing task</td><td><select name="sel_task" class="input"><%= utils.getPTaskTreeHtmlOptions2(gPguid & "", "", " ", "", "", "") %></select></td></tr>
</table>
<% End If %>
<% If sActionType & "" <> "" Then %>
<input type="submit" class="btn" value="OK"> <input type="button" class="btn" value="&lt;&lt;" onclick="history.back();">
<% Else
    Dim sViewUrl As String = "bugr_debug.aspx?" & utils.getLastPCdUrl() & "&bguid=" & Server.UrlEncode(sBugrGuid & "") & "&wguid=" & Server.UrlEncode(sWorkGuid & "") & "&tguid=" & Server.UrlEncode(sTaskGuid & "") & "&state=" & Server.UrlEncode(sState & "")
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
