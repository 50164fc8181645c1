<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.bugr_workflow" %>
<html>
<head>
<title><%= utils.getRes("ptest_res", "ptWorkFlow_TITLE") %></title>
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function SendMsg(u, t, l) { openwin('../personal/message_send.aspx?r=' + encodeURIComponent(u) + '&t=' + encodeURIComponent(t) + '&l=' + l, 'msg', 640, 480); }
</script>
</head>
<body>
<form name="form1">
<table>
<% Dim oCtl As Object
For Each oCtl In editlib.garrWEControls
    If IsArray(oCtl) Then %><tr><%= editlib.WEShowControl(oCtl(0)) %></tr>
<%  End If
Next %>
</table>
</form>
<h4><%= ptbugr_DeubgFLOW() %></h4>
<table width="100%" border="1" class="tb1">
<tr class="tdtitle" align="center"><td>State</td><td><%= utils.getRes("plan_res", "ptTASK") %></td><td>Worker</td><td>Checker</td><td>Finish</td><td>Result</td><td>Done</td><td></td><td></td></tr>
<%= GetTestList(sBugrGuid, "BUGRR") %>
</table>
<form name="frmBugrr" method="post" action="bugr_workflow.aspx?<%= utils.getLastPCdUrl() %>&amp;bguid=<%= Server.UrlEncode(sBugrGuid & "") %>&amp;act=CONF&amp;l=BUGRR">
<table class="tb1">
<tr><td class="tdcap"><input type="checkbox" name="addnewtask" value="Y" checked> <%= utils.getRes("plan_res", "ptTASK") %></td>
<td><select name="sltTGuid" class="input"><%= utils.getPTaskTreeHtmlOptions(gPguid & "", "", " ", "", True) %></select>
<input type="radio" name="optNodeType" value="son" checked>son <input type="radio" name="optNodeType" value="brother">brother</td></tr>
<tr><td class="tdcap">Task</td><td><input type="text" name="txt_name" class="input" style="width:400px" value="<%= Server.HtmlEncode(sTaskname & "") %>"></td></tr>
<tr><td class="tdcap"><%= utils.getRes("plan_res", "ptVERSION") %></td><td><select name="sel_ver" class="input"><%= utils.getPVerListHtmlOptions(gPguid & "", sVguid & "", "", True) %></select>
 <select name="sel_taskphase" class="input"><%= utils.getCollListHtmlOptions("PROJPHASE", sTaskphase & "", "", True) %></select>
 <select name="sel_tasktp" class="input"><%= utils.getWorkCateListHtmlOptions(sTasktp & "", "", True) %></select></td></tr>
<tr><td class="tdcap">Users</td><td><select name="sel_user_ms" class="input"><%= utils.getPMemListHTMLOptions(gPguid & "", sUguid_ms & "", "", True) %></select>
 <select name="sel_user_wk" class="input"><%= utils.getPMemListHTMLOptions(gPguid & "", suguid_wk0 & "", "", True) %></select>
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
<input type="submit" class="btn" value="OK">
</form>
<h4><%= ptbugr_TESTFLOW() %></h4>
<table width="100%" border="1" class="tb1">
<tr class="tdtitle" align="center"><td>State</td><td><%= utils.getRes("plan_res", "ptTASK") %></td><td>Worker</td><td>Checker</td><td>Finish</td><td>Result</td><td>Done</td><td>OK</td><td></td><td></td></tr>
<%= GetTestList(sBugrGuid, "BUGRT") %>
</table>
<form name="frmBugrt" method="post" action="bugr_workflow.aspx?<%= utils.getLastPCdUrl() %>&amp;bguid=<%= Server.UrlEncode(sBugrGuid & "") %>&amp;act=CONF&amp;l=BUGRT">
<table class="tb1">
<tr><td class="tdcap"><input type="checkbox" name="addnewtask" value="Y" checked> <%= utils.getRes("plan_res", "ptTASK") %></td>
<td><select name="sltTGuid" class="input"><%= utils.getPTaskTreeHtmlOptions(gPguid & "", "", " ", "", True) %></select>
<input type="radio" name="optNodeType" value="son" checked>son <input type="radio" name="optNodeType" value="brother">brother</td></tr>
<tr><td class="tdcap">Task</td><td><input type="text" name="txt_name" class="input" style="width:400px" value="<%= Server.HtmlEncode(sTaskname2 & "") %>"></td></tr>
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
<tr><td class="tdcap"><%= utils.getRes("ptest_res", "ptMEMO") %></td><td><textarea name="ta_memo2" rows="3" cols="60" class="input"><%= Server.HtmlEncode(sTaskMemo & "") %></textarea></td></tr>
<tr><td class="tdcap">Existing task</td><td><select name="sel_task" class="input"><%= utils.getPTaskTreeHtmlOptions2(gPguid & "", "", " ", "", "", "") %></select></td></tr>
</table>
<input type="submit" class="btn" value="OK">
</form>
<%= (New GridPage).WGWriteShowDetail("plan", sGuidListString & "", "plan_detail_frame.aspx") %>
</body>
</html>
