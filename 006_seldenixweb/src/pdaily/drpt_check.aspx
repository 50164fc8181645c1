<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.drpt_check" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pdaily_res", "ptDRPT_RPTCHECK") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(id) { var e = document.getElementById(id); if (e) e.className = 'tdhglight'; }
function Restore_bg(id, c) { var e = document.getElementById(id); if (e) e.className = c; }
function openwin800(u, n) { return window.open(u, n || '', 'width=800,height=600,scrollbars=yes,resizable=yes'); }
function gotopage(i) { document.frmCheck.cpg.value = i; document.frmCheck.submit(); }
function Jump_onclick() { return true; }
function selectsort(i) { document.frmCheck.odr.value = i; document.frmCheck.submit(); }
function doCheck(a) { document.frmCheck.action.value = a; document.frmCheck.submit(); }
function selAll(b) { for (var i = 1; document.getElementById('chk' + i); i++) document.getElementById('chk' + i).checked = b; }
</script>
</head>
<body>
<form name="frmCheck" id="frmCheck" method="post" action="drpt_check.aspx">
<input type="hidden" name="odr" value="<%= sOrderBy %>">
<input type="hidden" name="action" value="">
<table width="100%" class="tb1" border="1" cellspacing="0" cellpadding="1">
<tr class="tdtitle" align="center">
<td><input type="checkbox" onclick="selAll(this.checked);"></td>
<td nowrap><%= objDaily.DspSort(sOrderBy, utils.getRes("pdaily_res", "ptDRPT_USER"), 1) %></td>
<td nowrap><%= objDaily.DspSort(sOrderBy, ptMONTHRPT_TIME, 2) %></td>
<td nowrap><%= objDaily.DspSort(sOrderBy, utils.getRes("ptest_res", "ptPROJ_NAME"), 3) %></td>
<td nowrap><%= objDaily.DspSort(sOrderBy, utils.getRes("plan_res", "ptTASK_NAME"), 5) %></td>
<td nowrap><%= objDaily.DspSort(sOrderBy, utils.getRes("plan_res", "ptVERSION"), 6) %></td>
<td nowrap>Work type</td><td nowrap><%= ptHOUR %></td><td nowrap>Work content</td>
<td nowrap><%= ptTaskProgress %></td>
<td nowrap><%= utils.getRes("pdaily_res", "ptDRPT_RPTCHECK") %></td>
</tr>
<%= GetList %>
</table>
<table width="100%"><tr><%= objDaily.GetPageGuid(mlngTotalRds, mlngTotalPgs, iCurPage) %></tr></table>
<input type="checkbox" name="chkPercent" id="chkPercent" value="on"><label for="chkPercent"><%= utils.getRes("pdaily_res", "msFINISH_PERCENT") %></label>
<input type="checkbox" name="chkFinish" id="chkFinish" value="on"><label for="chkFinish"><%= utils.getRes("pdaily_res", "msCHECKED") %></label>
<input type="button" class="btn" value="<%= utils.getRes("pdaily_res", "msCHECK") %>" onclick="doCheck('check');">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsNOPASS") %>" onclick="doCheck('nopass');">
<a href="drpt_checkbydate.aspx"><%= ptMONTHRPT_TIME %></a>
</form>
</body>
</html>
