<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.pmod_treeframe_chkr" %>
<html>
<head>
<title><%= utils.getRes("ptest_res", "ptMD_NAME") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<frameset cols="220,*">
<frame name="treemodule" src="pmod_treeshow.aspx?type=chkr&<% If Request.QueryString("pguid") & "" = "" Then %>pguid=<%= Server.UrlEncode(utils.getLastPCd() & "") %>&<% End If %><%= qs %>">
<frame name="listmodule" src="chkr_list.aspx?<%= qs %>">
</frameset>
</html>
