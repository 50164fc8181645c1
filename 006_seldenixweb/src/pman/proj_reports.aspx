<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.proj_reports" %>
<%@ Import Namespace="seldenix.common" %>
<% Dim bSelected As Object = False %>
<html>
<head><title><%= Server.HtmlEncode(GetProjectName(utils.getLastPCd()) & "") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<form name="frmReport" id="frmReport" method="post" action="effort_report.aspx">
<table class="tb1">
<tr><td nowrap><%= utils.getRes("pcrm_res", "pcrm_contract_detail_6") %></td>
<td><select name="selProj" class="input"><option value="all">*</option><%= getProjectList(utils.getLoginInfo("gguid"), utils.getLastPCd(), "", True, bSelected) %></select></td></tr>
<tr><td colspan="2" align="center">
<input type="submit" class="btn" value="effort_report" onclick="this.form.action='effort_report.aspx';">
<input type="submit" class="btn" value="quality_report" onclick="this.form.action='quality_report.aspx';">
</td></tr>
</table>
</form>
</body>
</html>
