<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.province_edit" %>
<%@ Import Namespace="seldenix.common" %>
<% Dim sBase As String = "gp=" & Server.UrlEncode(sGP & "") & "&catecode=" & Server.UrlEncode(InfoCD & "") %>
<html>
<head><title><%= MainCateDesc %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<font color="red"><%= ssMsg %> <%= insMsg %> <%= sMsg %></font>
<% If Sact & "" = "add" Or Sact & "" = "edit" Then %>
<form name="frmprovince" id="frmprovince" method="post" action="province_edit.aspx?<%= sBase %>&action=<%= Server.UrlEncode(Sact & "") %>&upd=1&rescode=<%= Server.UrlEncode(rsCode & "") %>">
<table class="tb1">
<tr><td align="right">catecode<font color="#ff0000">*</font></td><td><input name="catecode" class="input" maxlength="50" value="<%= Server.HtmlEncode(Replace(rsCode & "", sGP & "_" & InfoCD & "_", "")) %>"></td></tr>
<%= sHtml %>
<tr><td align="right">sortid</td><td><input name="sort_id" class="input" size="5" value="<%= Server.HtmlEncode(Request.QueryString("sort") & "") %>"></td></tr>
<tr><td align="right"><label for="isvalid"><%= utils.getRes("sysconfig_res", "strisvalid") %></label></td><td><input type="checkbox" name="isvalid" id="isvalid"<% If Request.QueryString("valid") & "" <> "N" Then %> checked<% End If %>></td></tr>
<tr><td colspan="2" align="center"><input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_BACK") %>" onclick="location.href='province_list.aspx?<%= sBase %>';"></td></tr>
</table>
</form>
<% Else %>
<a href="province_list.aspx?<%= sBase %>"><%= utils.getRes("pub_res", "gsBTN_BACK") %></a>
<% End If %>
</body>
</html>
