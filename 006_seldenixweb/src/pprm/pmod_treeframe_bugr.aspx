<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.pmod_treeframe_bugr" %>
<html>
<head>
<title><%= utils.getRes("ptest_res", "ptMD_NAME") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<frameset cols="220,*">
<frame name="treemodule" src="pmod_treeshow.aspx?type=bugr&<% If Request.QueryString("pguid") & "" = "" Then %>pguid=<%= Server.UrlEncode(utils.getLastPCd() & "") %>&<% End If %><%= qs %>">
<frame name="listmodule" src="bugr_list.aspx?<%= qs %>">
</frameset>
</html>
