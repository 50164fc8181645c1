<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.personal_status" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= Server.HtmlEncode(utils.getLoginInfo("uname") & "") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<table class="tb1">
<tr><td nowrap><%= utils.getRes("sysconfig_res", "strsys_ucd") %></td><td><%= Server.HtmlEncode(utils.getLoginInfo("ucd") & "") %></td></tr>
<tr><td nowrap><%= utils.getRes("sysconfig_res", "strsys_uname") %></td><td><%= Server.HtmlEncode(utils.getLoginInfo("uname") & "") %></td></tr>
<tr><td nowrap><%= utils.getRes("sysconfig_res", "strsys_department") %></td><td><%= utils.getCollInfo("user_department", utils.getLoginInfo("department") & "", "") %></td></tr>
<tr><td nowrap><%= utils.getRes("sysconfig_res", "strsys_uemail") %></td><td><%= Server.HtmlEncode(utils.getLoginInfo("email") & "") %></td></tr>
</table>
<p>
<a href="pupdate_info.aspx"><%= utils.getRes("plan_res", "ptDETAIL") %></a> |
<a href="pupdate_pwd.aspx"><%= utils.getRes("sysconfig_res", "strpassword") %></a> |
<a href="personal_config.aspx"><%= utils.getRes("menu_res", "MYHOME") %></a> |
<a href="message_list.aspx"><%= utils.getRes("personal_res", "msP_MSG_TITLE") %></a>
</p>
</body>
</html>
