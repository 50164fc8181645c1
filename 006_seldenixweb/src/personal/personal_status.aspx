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
<%-- The settings that personal_config saves. --%>
<tr><td nowrap><%= utils.getRes("sysconfig_res", "msCFG_SYS_PAGERECCOUNT_Name") %></td><td><%= utils.getLoginInfo("pagereccount") %></td></tr>
<tr><td nowrap><%= utils.getRes("sysconfig_res", "msCFG_MSG_SHOWFORM_Name") %></td><td><%= utils.getCollInfo("WHETHER", utils.getLoginInfo("msgshowform") & "", "") %></td></tr>
<tr><td nowrap><%= utils.getRes("sysconfig_res", "msCFG_MSG_AUTOMAIL_Name") %></td><td><%= utils.getCollInfo("WHETHER", utils.getLoginInfo("msgautomail") & "", "") %></td></tr>
<tr><td nowrap><%= utils.getRes("sysconfig_res", "msCFG_PERSON_PROPPOPUP_name") %></td><td><%= utils.getCollInfo("WHETHER", utils.getLoginInfo("proppopup") & "", "") %></td></tr>
<tr><td nowrap><%= utils.getRes("menu_res", "pdaily_left") %></td><td><%= Server.HtmlEncode(utils.getLoginInfo("drptdate") & "") %></td></tr>
<tr><td nowrap><%= utils.getRes("personal_res", "msCFG_PERSON_DEFLANG_Name") %></td><td><%= utils.getCollInfo("language", utils.getLoginInfo("deflang") & "", "") %></td></tr>
<tr><td nowrap><%= utils.getRes("sysconfig_res", "msCFG_SYS_DOMAINNAME_name") %></td><td><%= utils.getCollInfo("mail_siteurl", utils.getLoginInfo("mailsiteurl") & "", "") %></td></tr>
<tr><td nowrap><%= utils.getRes("menu_res", "MYHOME") %></td><td><%= utils.getCollInfo("homepage", utils.getLoginInfo("home_files") & "", "") %></td></tr>
</table>
<p>
<a href="pupdate_info.aspx"><%= utils.getRes("plan_res", "ptDETAIL") %></a> |
<a href="pupdate_pwd.aspx"><%= utils.getRes("sysconfig_res", "strpassword") %></a> |
<a href="personal_config.aspx"><%= utils.getRes("menu_res", "MYHOME") %></a> |
<a href="message_list.aspx"><%= utils.getRes("personal_res", "msP_MSG_TITLE") %></a>
</p>
</body>
</html>
