<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.proj_reports" %>
<%@ Import Namespace="seldenix.common" %>
<% Dim bSelected As Object = False %>
<html xmlns:v="urn:schemas-microsoft-com:vml">
<head><title><%= Server.HtmlEncode(GetProjectName(utils.getLastPCd()) & "") %></title><link rel="stylesheet" href="../main.css">
<style>v\:* { behavior: url(#default#VML); }</style>
</head>
<body>
<form name="frmReport" id="frmReport" method="post" action="effort_report.aspx">
<table class="tb1">
<tr><td nowrap><%= utils.getRes("pcrm_res", "pcrm_contract_detail_6") %></td>
<td><select name="selProj" class="input"><option value="all">*</option><%= getProjectList(utils.getLoginInfo("gguid"), utils.getLastPCd(), "", True, bSelected) %></select></td></tr>
<tr><td colspan="2" align="center">
<input type="submit" class="btn" value="effort_report" onclick="this.form.action='effort_report.aspx';">
<input type="submit" class="btn" value="quality_report" onclick="this.form.action='quality_report.aspx';">
</td></tr>
<tr><td colspan="2" align="center"><a href="../pdaily/rpt_total_project_month.aspx"><%= utils.getRes("pdaily_res", "ptACTUALWORKTIME") %></a>
| <a href="cmm_research.aspx">cmm_research</a> | <a href="cmm_research_report.aspx">cmm_research_report</a> | <a href="dbreport.aspx">dbreport</a></td></tr>
</table>
</form>
<% Dim sPGuid As String = utils.getLastPCd() & "" %>
<% If sPGuid <> "" Then
	Dim sWhere As String = "pguid=" & utils.SqlEncode(sPGuid)
	Dim sDaily As String = "daily_workcontent dw inner join daily_taskcontent dt on dw.tcguid=dt.gguid"
	Dim aValues As Object() = {GetNum("gguid", "bugr", sWhere), GetSum("weight", "bugr", sWhere), GetNum("gguid", "prm_task", sWhere), GetSum("worktime", "prm_task", sWhere), GetSum("dw.worktime", sDaily, "dt." & sWhere & " and dt.checkstate='Y'")}
	Dim aLabels As Object() = {"bugr", "weight", "prm_task", "worktime", "daily"}
	Dim oBar As New seldenix.business.ChartPage()
	oBar.ShowChart(aValues, aLabels, GetProjectName(sPGuid), "", "")
	Dim aMonths(12, 1) As Object
	aMonths(0, 1) = "#0000ff,2,1,3," & utils.getRes("pdaily_res", "ptACTUALWORKTIME")
	For m As Integer = 1 To 12
		aMonths(m, 0) = m
		aMonths(m, 1) = Math.Round(GetSum("dw.worktime", sDaily, "dt." & sWhere & " and dt.checkstate='Y' and year(dt.inputdate)=" & Now.Year & " and month(dt.inputdate)=" & m) / 60, 2)
	Next %>
<div style="position:relative;height:300px"><% Dim oLine As New seldenix.common.vmllinechart() : oLine.VMLDrawLineChart(aMonths, 10, 30, 600, 200, 1) %></div>
<% End If %>
</body>
</html>
