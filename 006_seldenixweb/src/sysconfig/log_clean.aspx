<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.log_clean" %>
<%@ Import Namespace="seldenix.common" %>
<%
Dim aLogTp As String() = New String() {"CRMMANAGE", "DRPT", "TASK", "LOGIN", "LOGOUT", "NTLOGIN", "FINDPWD", "REQR", "CHKR", "UPLOAD", "BUGR", "PERSONAL", "USERMANAGE", "LOGMANAGE", "SYSETTING", "PROJMANAGE", "VERMANAGE", "MODMANAGE"}
Dim sToday As String = utils.getDateServerString(utils.GetNowDate())
%>
<html>
<head><title><%= utils.getRes("sysconfig_res", "LOGTP_LOGCLEAN") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<% If Request.QueryString("type") & "" = "ok" Then %><font color="red"><%= utils.getRes("pub_res", "ptMsgDelSuccess") %></font><% End If %>
<form name="frmlog" id="frmlog" method="post" action="log_clean.aspx?type=ok" onsubmit="return confirm('<%= utils.getRes("pub_res", "gsMSG_DELCONF") %>');">
<table class="tb1">
<tr><td nowrap><%= utils.getRes("sysconfig_res", "strhandlers") %></td><td><select name="lstopu" class="input"><%= utils.getUserListHtmlOptions("", "", False) %></select></td></tr>
<tr><td nowrap><%= utils.getRes("sysconfig_res", "strlogtype") %></td><td><select name="lstoptype" class="input"><option value=""> -------- </option>
<% For Each sTp As String In aLogTp %><option value="<%= sTp %>"><%= sTp %></option><% Next %>
</select></td></tr>
<tr><td nowrap><%= utils.getRes("sysconfig_res", "strlogtime") %></td><td>
<input type="checkbox" name="chkBdate" value="1"><input name="txtdtbegin" class="input" size="10" value="<%= sToday %>"> ~
<input type="checkbox" name="chkEdate" value="1"><input name="txtdtend" class="input" size="10" value="<%= sToday %>"></td></tr>
<tr><td colspan="2" align="center"><input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gs_DELETE") %>"></td></tr>
</table>
</form>
</body>
</html>
