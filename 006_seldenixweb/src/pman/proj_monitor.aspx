<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.proj_monitor" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pman_res", "pmHealth") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<% Dim bSel As Object = False %>
<form name="frmSearch" id="frmSearch" method="get" action="proj_monitor.aspx">
<input type="hidden" name="flag" value="Y">
<table width="100%"><tr><td nowrap>
<%= utils.getRes("plan_res", "ptProjName") %><select name="lastpcd" class="input" onchange="this.form.cboVersion.value='';"><%= getProjectList(msUGuid, strPguid, "", True, bSel) %></select>
<%= utils.getRes("plan_res", "ptVERSION") %><select name="cboVersion" class="input"><option value=""></option><%= utils.getPVerListHtmlOptions(strPguid, strVGuid & "", "", True) %></select>
<select name="cboPeriod" class="input"><% For Each p As Integer In New Integer() {1, 7, 10, 30} %><option value="<%= p %>"<%= If(p = lngPeriod, " selected", "") %>><%= p %></option><% Next %></select>
<input name="txtdtstart" class="input" size="10" value="<%= Server.HtmlEncode(utils.FmtTime100(sDtstart) & "") %>">-<input name="txtdtend" class="input" size="10" value="<%= Server.HtmlEncode(utils.FmtTime100(sDtend) & "") %>">
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
</td></tr></table>
</form>
<% If strVGuid & "" <> "" Then %>
<% utils.getArrWorktime(strPguid, strVGuid, sDtstart, sDtend, lngPeriod, arrDate, arrTaskValue) %>
<% utils.draw(300, 700, strPguid, strVGuid, lngPeriod, arrDate, arrTaskValue) %>
<table width="100%"><% WriteworktimeTable(strPguid, strVGuid, sDtend) %></table>
<% End If %>
</body>
</html>
