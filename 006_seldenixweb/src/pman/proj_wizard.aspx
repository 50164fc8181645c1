<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.proj_wizard" %>
<%@ Import Namespace="seldenix.common" %>
<% Dim sP As String = Request.QueryString("pguid") & "" %>
<% Dim bSel As Object = False %>
<html>
<head><title><%= utils.getRes("sysconfig_res", "strproj_list") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<form name="frmWizard" method="get" action="proj_wizard.aspx">
<select name="pguid" class="input" onchange="this.form.submit();"><%= getProjectList(utils.getLoginInfo("gguid"), sP, " ", True, bSel) %></select>
<b><%= Server.HtmlEncode(GetProjectName(sP) & "") %></b>
</form>
<ol>
<li><a href="proj_edit.aspx?acttype=SUBMIT&act=ADD"><%= utils.getRes("pub_res", "gsBTN_SUBMIT_ADD") %></a></li>
<% If sP <> "" Then %>
<li><a href="proj_edit.aspx?acttype=MODIFY&act=EDIT&pguid=<%= Server.UrlEncode(sP) %>"><%= utils.getRes("pman_res", "proj_prop_detail_info") %></a></li>
<li><a href="pmem_list.aspx?pguid=<%= Server.UrlEncode(sP) %>"><%= utils.getRes("pman_res", "proj_Member_Title") %></a></li>
<li><a href="pver_list.aspx?pguid=<%= Server.UrlEncode(sP) %>"><%= utils.getRes("pman_res", "proj_Version_Title") %></a></li>
<li><a href="pmod_list.aspx?pguid=<%= Server.UrlEncode(sP) %>"><%= utils.getRes("pman_res", "proj_Module_Title") %></a></li>
<li><a href="../pprm/plan_list.aspx?curpguid=<%= Server.UrlEncode(sP) %>"><%= utils.getRes("plan_res", "ptTASK_NAME") %></a></li>
<% End If %>
</ol>
</body>
</html>
