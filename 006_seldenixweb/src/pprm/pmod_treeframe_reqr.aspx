<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.pmod_treeframe_reqr" %>
<html>
<head>
<title><%= utils.getRes("ptest_res", "ptMD_NAME") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<frameset cols="220,*">
<frame name="treemodule" src="pmod_treeshow.aspx?type=reqr&<% If Request.QueryString("pguid") & "" = "" Then %>pguid=<%= Server.UrlEncode(utils.getLastPCd() & "") %>&<% End If %><%= qs %>">
<frame name="listmodule" src="reqr_list_ny.aspx?<%= qs %>">
</frameset>
</html>
