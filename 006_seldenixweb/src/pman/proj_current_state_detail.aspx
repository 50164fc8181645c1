<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.proj_monitor" %>
<%@ Import Namespace="seldenix.common" %>
<%-- Current state of one version (linked from proj_current_state_list and home_pmanager with pguid
     and vguid): the monitor's chart and health table for that version, so it reuses proj_monitor. --%>
<% Dim sP As String = Request.QueryString("pguid") & "" %>
<% Dim sV As String = Request.QueryString("vguid") & "" %>
<html>
<head><title><%= utils.getRes("pman_res", "pmHealth") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<table width="100%"><tr><td nowrap>
<b><a href="proj_detail_frame.aspx?pguid=<%= Server.UrlEncode(sP) %>"><%= Server.HtmlEncode(GetProjectName(sP) & "") %></a></b>
<%= Server.HtmlEncode(utils.getProjVerValue(sP, sV, "pvname") & "") %>
(<%= utils.FmtTime100(sDtstart) %> - <%= utils.FmtTime100(sDtend) %>)
<a href="proj_state_list.aspx?cboProject=<%= Server.UrlEncode(sP) %>&cboVersion=<%= Server.UrlEncode(sV) %>"><%= utils.getRes("cateman_res", "REPORTTIME_name") %></a>
<a href="estimate_list.aspx?cboProject=<%= Server.UrlEncode(sP) %>&cboVersion=<%= Server.UrlEncode(sV) %>"><%= utils.getRes("cateman_res", "EVALUATETIME_name") %></a>
<a href="proj_monitor.aspx?lastpcd=<%= Server.UrlEncode(sP) %>&cboVersion=<%= Server.UrlEncode(sV) %>"><%= utils.getRes("pman_res", "pmHealth") %></a>
</td></tr></table>
<% If sP <> "" And sV <> "" Then %>
<% utils.getArrWorktime(sP, sV, sDtstart, sDtend, lngPeriod, arrDate, arrTaskValue) %>
<% utils.draw(300, 700, sP, sV, lngPeriod, arrDate, arrTaskValue) %>
<table width="100%"><% WriteworktimeTable(sP, sV, sDtend) %></table>
<% End If %>
</body>
</html>
