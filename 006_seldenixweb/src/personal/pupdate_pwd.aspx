<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.pupdate_pwd" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("sysconfig_res", "strpassword") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function CheckPwd(f) { if (f.txtpwd1.value != f.txtpwd2.value) { alert('<%= HttpUtility.JavaScriptStringEncode(utils.getRes("sysconfig_res", "strpassword_confirm") & "") %>'); f.txtpwd2.focus(); return false; } return true; }
</script>
</head>
<body>
<font color="red"><%= sMsg %></font>
<form name="frmpwd" id="frmpwd" method="post" action="pupdate_pwd.aspx?action=update" onsubmit="return CheckPwd(this);">
<table class="tb1">
<tr><td nowrap><%= utils.getRes("sysconfig_res", "strpassword") %> (old)</td><td><input type="password" name="curpwd" class="input"></td></tr>
<tr><td nowrap><%= utils.getRes("sysconfig_res", "strpassword") %></td><td><input type="password" name="txtpwd1" class="input"></td></tr>
<tr><td nowrap><%= utils.getRes("sysconfig_res", "strpassword_confirm") %></td><td><input type="password" name="txtpwd2" class="input"></td></tr>
<tr><td colspan="2" align="center"><input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>"></td></tr>
</table>
</form>
</body>
</html>
