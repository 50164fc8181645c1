<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.drpt_showtask" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("menu_res", "pdaily_left") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(id) { var e = document.getElementById(id); if (e) e.className = 'tdhglight'; }
function Restore_bg(id, c) { var e = document.getElementById(id); if (e) e.className = c; }
function openwin800(u, n) { return window.open(u, n || '', 'width=800,height=600,scrollbars=yes,resizable=yes'); }
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="drpt_showtask.aspx">
<input type="hidden" name="issubmit" value="Y">
<input type="hidden" name="action" value="<%= Server.HtmlEncode(action & "") %>">
<table width="100%"><tr><td nowrap>
<%= utils.getRes("pdaily_res", "ptMONTHRPT_TIME") %><input name="txtdatesel" class="input" size="10" value="<%= Server.HtmlEncode(Replace(dtmDate & "", ",", "-")) %>">
<select name="uguid" class="input"><%= utils.getUserListHtmlOptions(uguid & "", "", True) %></select>
<select name="curpguid" class="input"><%= utils.getProjListHtmlOptions(curpguid & "", " ", True) %></select>
<input type="checkbox" name="chkAllPerson" id="chkAllPerson" value="on"<%= If(bHideAllMember = "Y", " checked", "") %>><label for="chkAllPerson">Hide unassigned tasks</label>
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
<% If action = "check" Then %><a href="drpt_check.aspx"><%= utils.getRes("pdaily_res", "msCHECK") %></a><% End If %>
</td></tr>
<tr><td><%= Server.HtmlEncode(uname & "") %> (<%= Server.HtmlEncode(ucode & "") %>):
<%= msNORMAL_WORK %> <%= utils.SFormatNumber(fTotalTime) %><%= msHOUR %>, <%= msOVERTIME_WORK %> <%= utils.SFormatNumber(fTotalOverTime) %><%= msHOUR %> / <%= fMustTime %><%= msHOUR %></td></tr>
</table>
</form>
<table width="100%" class="tb1" border="1" cellspacing="0" cellpadding="1">
<tr class="tdtitle" align="center">
<td nowrap><%= utils.getRes("plan_res", "ptTASK_NAME") %></td>
<td nowrap><%= utils.getRes("plan_res", "ptVERSION") %></td>
<td nowrap><%= ptDirTaskRes %></td>
<td nowrap><%= msPROJECT_MANAGER %></td>
<td nowrap><%= utils.getRes("pman_res", "plan_start_time") %></td>
<td nowrap><%= utils.getRes("pman_res", "pmEstimate_finishdate") %></td>
<td nowrap><%= msTRUE_PROCESS %> / <%= msPRECAST_PROCESS %></td>
<td nowrap>&nbsp;</td>
<td nowrap><%= msNORMAL_WORK %>/<%= msOVERTIME_WORK %></td>
</tr>
<% GetTaskListByUserDateHtml(uguid, dtmDate) %>
</table>
<% If action = "check" AndAlso tclist & "" <> "" Then %>
<form name="frmCheck" method="get" action="drpt_showtask.aspx">
<input type="hidden" name="checktc" value="check">
<input type="hidden" name="tclist" value="<%= Server.HtmlEncode(tclist & "") %>">
<input type="checkbox" name="chkPercent" id="chkPercent" value="on"><label for="chkPercent"><%= msFINISH_PERCENT %></label>
<input type="checkbox" name="chkFinish" id="chkFinish" value="on"><label for="chkFinish"><%= msCHECKED %></label>
<input type="submit" class="btn" value="<%= msCHECK %>">
</form>
<% End If %>
<%= utils.writeShowDetail("plan", sGuidListString.ToString(), "../pprm/plan_detail_frame.aspx") %>
</body>
</html>
