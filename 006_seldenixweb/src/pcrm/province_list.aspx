<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.province_list" %>
<%@ Import Namespace="seldenix.common" %>
<% Dim sBase As String = "gp=" & Server.UrlEncode(sGP & "") & "&catecode=" & Server.UrlEncode(InfoCD & "") %>
<html>
<head><title><%= utils.getRes("cateman_res", InfoCD & "_name") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<table width="100%"><tr><td>
<% If InfoCD & "" <> "" Then %><a href="province_list.aspx?gp=<%= Server.UrlEncode(sGP & "") %>&catecode="><%= utils.getRes("pub_res", "gsBTN_BACK") %></a> <% End If %>
<b><%= utils.getRes("catetree_res", sGP & "__" & InfoCD) %></b>
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_SUBMIT_ADD") %>" onclick="location.href='province_edit.aspx?<%= sBase %>&action=add';">
</td></tr></table>
<table width="100%" border="1" cellspacing="0" cellpadding="1">
<tr class="tdtitle"><td>catecode</td><td>&nbsp;</td><td>sortid</td><td><%= utils.getRes("sysconfig_res", "strisvalid") %></td><td>&nbsp;</td><td>&nbsp;</td></tr>
<% If IsArray(aRows) Then %>
<% For Each aRow As Object In aRows %><% If IsArray(aRow) Then %>
<tr><td><% If InfoCD & "" = "" Then %><a href="province_list.aspx?gp=<%= Server.UrlEncode(sGP & "") %>&catecode=<%= Server.UrlEncode(aRow(0) & "") %>"><%= Server.HtmlEncode(aRow(0) & "") %></a><% Else %><%= Server.HtmlEncode(aRow(0) & "") %><% End If %></td>
<td><%= Server.HtmlEncode(utils.getRes("catetree_res", aRow(1)) & "") %></td>
<td align="center"><%= aRow(2) %></td>
<td align="center"><%= utils.getCollInfo("VALID", aRow(6) & "", "") %></td>
<td align="center"><a href="province_edit.aspx?<%= sBase %>&action=edit&rescode=<%= Server.UrlEncode(aRow(1) & "") %>&sort=<%= Server.UrlEncode(aRow(2) & "") %>&valid=<%= Server.UrlEncode(aRow(6) & "") %>"><%= utils.getRes("pub_res", "gs_EDIT") %></a></td>
<td align="center"><a href="province_edit.aspx?<%= sBase %>&action=delete&rescode=<%= Server.UrlEncode(aRow(1) & "") %>" onclick="return confirm('<%= utils.getRes("pub_res", "gsMSG_DELCONF") %>');"><%= utils.getRes("pub_res", "gs_DELETE") %></a></td></tr>
<% End If %><% Next %>
<% End If %>
</table>
</body>
</html>
