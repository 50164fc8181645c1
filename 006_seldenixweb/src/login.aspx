<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.login" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head>
<title><%= utils.getWindowTitle() %></title>
<link rel="stylesheet" href="main.css">
<script language="javascript">
function openwin640(u, n) { return window.open(u, n, 'width=640,height=480,resizable=yes,scrollbars=yes'); }
</script>
</head>
<body>
<h3><%= utils.getProductTitle() %></h3>
<% If Not CheckVersion() Then %><p class="msg">Database version and program version differ.</p><% End If %>
<form name="frmLogin" method="post" action="login.aspx?action=login&u=<%= Server.UrlEncode(sUrl & "") %>">
<table>
<tr><td class="tdcap">User</td><td><input type="text" name="usercode" class="input" value="<%= Server.HtmlEncode(ucd & "") %>"></td></tr>
<tr><td class="tdcap">Password</td><td><input type="password" name="userpwd" class="input"></td></tr>
<tr><td></td><td><input type="submit" name="blogin" value="Login" class="btn"></td></tr>
<tr><td class="tdcap">Language</td><td><select name="sellang" class="input"><%= utils.getValidLanguageListHtmlOptions(utils.gLang(), "", True) %></select>
 <input type="submit" name="blang" value="Change language" class="btn"></td></tr>
</table>
</form>
<table>
<% ShowShortCutMenu("") %>
</table>
<script language="javascript">
<% getLoadScript() %>
</script>
</body>
</html>
