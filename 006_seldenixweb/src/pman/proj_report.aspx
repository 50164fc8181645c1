<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.proj_report" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pman_res", "proj_Report_Title") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<table width="100%"><tr><td nowrap><b><%= Server.HtmlEncode(utils.getProjValue(sPGuid, "pname") & "") %></b> <%= utils.FmtTime100(sBTime) %>
<input type="button" class="btn" value="<%= utils.getRes("pman_res", "proj_Report_Title") %>" onclick="location.href='proj_report_back.aspx?pguid=<%= Server.UrlEncode(sPGuid & "") %>';">
</td></tr></table>
<table width="100%" class="tb1" border="1" cellspacing="0" cellpadding="1">
<tr class="tdtitle" align="center"><td>&nbsp;</td><td>&nbsp;</td>
<td><%= utils.getRes("pman_res", "plan_start_time") %></td><td><%= utils.getRes("pman_res", "pmEstimate_finishdate") %></td>
<td><%= utils.getRes("pman_res", "plan_proj_worktime") %></td><td><%= utils.getRes("pman_res", "pmWorktime2") %></td>
<td><%= utils.getRes("pman_res", "pmProgress") %></td><td><%= utils.getRes("pman_res", "plan_worktime_fee") %></td><td><%= utils.getRes("pman_res", "plan_contract_fee") %></td></tr>
<%= sRows %>
</table>
</body>
</html>
