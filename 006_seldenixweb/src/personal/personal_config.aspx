<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.personal_config" %>
<%@ Import Namespace="seldenix.common" %>
<% Dim sMe As Object = utils.getLoginInfo("guid") %>
<html>
<head><title><%= utils.getRes("menu_res", "MYHOME") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<font color="red"><%= strmsg %></font>
<form name="frmconfig" id="frmconfig" method="post" action="personal_config.aspx">
<table width="100%" class="tb1">
<tr><td nowrap><%= utils.getRes("sysconfig_res", "msCFG_SYS_PAGERECCOUNT_Name") %></td><td><select name="lstpagereccount" class="input"><%= getPersonalCfgHtmlOptions("sys_pagereccount") %></select></td></tr>
<tr><td nowrap><%= utils.getRes("sysconfig_res", "msCFG_MSG_SHOWFORM_Name") %></td><td><select name="lstmsgshowform" class="input"><%= getPersonalCfgHtmlOptions("msg_showform") %></select></td></tr>
<tr><td nowrap><%= utils.getRes("sysconfig_res", "msCFG_MSG_AUTOMAIL_Name") %></td><td><select name="lstmsgautomail" class="input"><%= getPersonalCfgHtmlOptions("msg_automail") %></select></td></tr>
<tr><td nowrap><%= utils.getRes("sysconfig_res", "msCFG_PERSON_PROPPOPUP_name") %></td><td><select name="lstpersonproppopup" class="input"><%= getPersonalCfgHtmlOptions("person_proppopup") %></select></td></tr>
<tr><td nowrap><%= utils.getRes("menu_res", "pdaily_left") %></td><td><select name="lstdrptdate" class="input"><%= getPersonalCfgHtmlOptions("person_drptdate") %></select></td></tr>
<tr><td nowrap><%= utils.getRes("personal_res", "msCFG_PERSON_DEFLANG_Name") %></td><td><select name="lstdeflang" class="input"><%= utils.getValidLanguageListHtmlOptions(utils.getUserValue2(sMe, "deflang") & "", "", True) %></select></td></tr>
<tr><td nowrap><%= utils.getRes("sysconfig_res", "msCFG_SYS_DOMAINNAME_name") %></td><td><select name="mailsiteurl" class="input"><%= utils.getCollListHtmlOptions("mail_siteurl", utils.getUserValue2(sMe, "mailsiteurl") & "", "", True) %></select></td></tr>
<tr><td nowrap><%= utils.getRes("menu_res", "MYHOME") %></td><td><select name="lsthomepage" class="input"><%= utils.getCollListHtmlOptions("homepage", utils.getUserValue2(sMe, "home_files") & "", "", True) %></select></td></tr>
<tr><td colspan="2" align="center"><input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>"></td></tr>
</table>
</form>
</body>
</html>
