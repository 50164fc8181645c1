<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.pmod_treeframe" %>
<html>
<head>
<title><%= utils.getRes("ptest_res", "ptMD_NAME") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<frameset cols="220,*">
<frame name="treemodule" src="pmod_treeshow.aspx?type=<%= Server.UrlEncode(sType & "") %>&pguid=<%= Server.UrlEncode(msPGuid & "") %>">
<frame name="listmodule" src="<%= System.Text.RegularExpressions.Regex.Replace(sType & "", "[^A-Za-z0-9_]", "") %>_list<% If sType = "reqr" Then %>_ny<% End If %>.aspx?pguid=<%= Server.UrlEncode(msPGuid & "") %>">
</frameset>
</html>
