<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.main" %>
<%@ Import Namespace="seldenix.common" %>
<%
    sMain = sUrl & ""
    If sMain = "" OrElse InStr(sMain, ":") > 0 OrElse sMain.StartsWith("//") Then sMain = utils.getLoginInfo("home_files") & ""
    If sMain = "" Then sMain = "home_all.aspx"
%>
<html>
<head>
<title><%= utils.getWindowTitle() %></title>
</head>
<frameset rows="60,*" border="0">
  <frame name="topframe" src="prm_topframe.aspx" scrolling="no">
  <frameset cols="180,10,*" id="fsBody">
    <frame name="menu" src="prm_menu.aspx">
    <frame name="pullpush" src="prm_pullpush.aspx" scrolling="no">
    <frame name="main" src="<%= Server.HtmlEncode(sMain) %>">
  </frameset>
</frameset>
</html>
