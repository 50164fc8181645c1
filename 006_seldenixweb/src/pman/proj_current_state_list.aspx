<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.proj_current_state_list" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("cateman_res", "REPORTTIME_name") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<form name="frmSearch" id="frmSearch" method="post" action="proj_current_state_list.aspx?flag=Y">
<table width="100%"><tr><td nowrap>
<%= utils.getRes("plan_res", "ptProjName") %><select name="cboProject" class="input" onchange="this.form.cboVersion.value='valid';"><option value="all">*</option><%= utils.getProjListHtmlOptions(msPGuid & "", "", True) %></select>
<%= utils.getRes("plan_res", "ptVERSION") %><select name="cboVersion" class="input">
<option value="valid"<%= If(sVGuid & "" = "valid", " selected", "") %>><%= utils.getRes("pman_res", "version_valid") %></option>
<option value="all"<%= If(sVGuid & "" = "all", " selected", "") %>>*</option>
<% If msPGuid & "" <> "all" Then %><%= utils.getPVerListHtmlOptions(msPGuid, sVGuid & "", "", True) %><% End If %></select>
<%= utils.getRes("pman_res", "pmProjadmin") %><select name="padmin" class="input"><%= utils.getUserListHtmlOptions(sPAdmin & "", "", True) %></select>
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
<% If msPGuid & "" <> "all" And sVGuid & "" <> "all" And sVGuid & "" <> "valid" Then %>
<a href="estimate_list.aspx?cboProject=<%= Server.UrlEncode(msPGuid & "") %>&cboVersion=<%= Server.UrlEncode(sVGuid & "") %>"><%= utils.getRes("pman_res", "pmNEstimate") %> (<%= getEstiNumApply(msPGuid, sVGuid) %>)</a>
<% End If %>
</td></tr></table>
</form>
<table width="100%" class="tb1" border="1" cellspacing="0" cellpadding="1">
<tr class="tdtitle" align="center">
<td>&nbsp;</td><td><%= utils.getRes("plan_res", "ptProjName") %></td><td><%= utils.getRes("plan_res", "ptVERSION") %></td>
<td><%= utils.getRes("pman_res", "pmProjadmin") %> / <%= utils.getRes("pman_res", "pmSuperadmin") %></td>
<td><%= utils.getRes("pman_res", "plan_start_time") %></td><td><%= utils.getRes("pman_res", "pmEstimate_finishdate") %></td>
<td><%= utils.getRes("pman_res", "pmProgress") %></td><td><%= utils.getRes("pman_res", "pmWorktime2_a") %></td>
<td><%= utils.getRes("pman_res", "pmForcast_worktime") %></td><td><%= utils.getRes("cateman_res", "EVALUATETIME_name") %></td>
<td><%= utils.getRes("cateman_res", "REPORTTIME_name") %></td>
</tr>
<% WriteProjectStatusReport() %>
</body>
</html>
