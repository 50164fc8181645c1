<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.user_addtext" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("sysconfig_res", "straddtitle") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<% If sHTML & "" <> "" Then %>
<%= sHTML %>
<% Else %>
<form name="frmaddtext" id="frmaddtext" method="post" action="user_addtext.aspx?type=addm">
<table width="85%" align="center" class="tb1">
<tr><td class="tdtitle"><%= utils.getRes("sysconfig_res", "straddtitle") %>: <%= utils.getRes("sysconfig_res", "strsys_ucd") %>, <%= utils.getRes("sysconfig_res", "strpassword2") %>, <%= utils.getRes("sysconfig_res", "strsys_uname") %>, <%= utils.getRes("sysconfig_res", "strsys_ntaccount") %>, <%= utils.getRes("sysconfig_res", "strsys_department") %>, <%= utils.getRes("sysconfig_res", "strsys_uemail") %></td></tr>
<tr><td><textarea name="tainfor" class="input" style="width:100%;height:300px" wrap="off"><%= Server.HtmlEncode(sTextArea & "") %></textarea></td></tr>
<tr><td align="center"><input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_BACK") %>" onclick="history.back();"></td></tr>
</table>
</form>
<% End If %>
</body>
</html>
