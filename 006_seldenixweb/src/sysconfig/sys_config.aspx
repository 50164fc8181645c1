<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.sys_config" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("sysconfig_res", "LOGTP_CONFIG") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<font color="red"><%= strmsg %></font>
<form name="frmconfig" id="frmconfig" method="post" action="sys_config.aspx">
<table width="100%" class="tb1">
<% For Each sCode As String In New String() {"sys_companyname", "sys_adminemail", "sys_mailserver", "sys_status", "sys_pagereccount", "sys_allowmlogin", "sys_logstatus", "sys_template", "msg_interval", "msg_showform", "msg_automail", "prj_reqrnotify", "prj_chkrnotify", "prj_bugrnotify", "daily_canoverhpd", "daily_hpd", "daily_maxworktime", "daily_minworktime", "daily_monthstartday", "sys_mailby", "sys_contractprice", "sys_worktimeprice", "person_proppopup", "sys_money", "sys_moneyposition", "sys_allowntlogin", "sys_allowonlinelist", "sys_logininfo", "sys_logininfocolor", "csv_format"}
	GetConfigValue(sCode) %>
<tr><td nowrap align="right"><%= msname %></td><td><input name="<%= sCode %>" id="<%= sCode %>" class="input" style="width:300px" value="<%= Server.HtmlEncode(msvalue & "") %>"></td><td><%= msdesc %></td></tr>
<% Next %>
<% For Each sCode As String In New String() {"msg_notifyself", "sys_viewotherproject", "edit_worktime"}
	GetConfigValue(sCode) %>
<tr><td nowrap align="right"><label for="<%= sCode %>"><%= sCode %></label></td><td><input type="checkbox" name="<%= sCode %>" id="<%= sCode %>"<% If msvalue & "" = "Y" Then %> checked<% End If %>></td><td>&nbsp;</td></tr>
<% Next %>
<tr><td colspan="3" align="center"><input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>"></td></tr>
</table>
</form>
</body>
</html>
