<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.home_pmanager" %>
<%@ Import Namespace="seldenix.common" %>
<%
    sUGuid = utils.getLoginInfo("gguid")
    sUserName = utils.getLoginInfo("uname")
    sIp = utils.getLoginInfo("logip")
    sTime = utils.getLoginInfo("logtime")
    strWelcome = Server.HtmlEncode(sUserName & "") & " (" & Server.HtmlEncode(sIp & "") & ", " & Server.HtmlEncode(sTime & "") & ")"
%>
<html>
<head>
<title><%= utils.getWindowTitle() %></title>
<%-- The code writes its links as ../main2.aspx, ../pman/..., ../images/...: they resolve from one folder down. --%>
<base href="<%= Request.ApplicationPath %>/pprm/">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
</script>
</head>
<body>
<p class="title"><%= strWelcome %></p>
<table width="100%" border="1" class="tb1">
<tr class="tdtitle" align="center">
<td><%= utils.getRes("ptest_res", "ptPROJ_NAME") %></td>
<td><%= utils.getRes("pman_res", "pmProjadmin") %></td>
<td><%= utils.getRes("pman_res", "pmSuperadmin") %></td>
<td><%= utils.getRes("plan_res", "ptVERSION") %></td>
<td>Open tasks</td>
<td>Overdue tasks</td>
<td>Daily items to check</td>
<td>Work to test</td>
<td>Work to check</td>
</tr>
<% WriteProjectList() %>
</table>
<br>
<table width="100%" border="1" class="tb1">
<% WriteProjectStatusReport() %>
</table>
</body>
</html>
