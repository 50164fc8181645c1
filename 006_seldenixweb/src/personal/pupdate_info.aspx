<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.pupdate_info" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= Server.HtmlEncode(utils.getLoginInfo("uname") & "") %></title></head>
<frameset rows="*">
<frame name="fdown" src="../sysconfig/user_edit.aspx?acttype=MODIFY&act=UPDATE&uguid=<%= Server.UrlEncode(utils.getLoginInfo("guid") & "") %>">
</frameset>
</html>
