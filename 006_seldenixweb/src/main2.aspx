<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.main2" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head>
<title><%= utils.getWindowTitle() %></title>
</head>
<frameset rows="60,*" border="0">
  <frame name="topframe" src="prm_topframe_btn.aspx?<%= Server.HtmlEncode(m) %>" scrolling="no">
  <frameset cols="180,10,*" id="fsBody">
    <frame name="menu" src="prm_menu_btn.aspx?m1=<%= Server.UrlEncode(m1 & "") %>&amp;m2=<%= Server.UrlEncode(m2 & "") %>">
    <frame name="pullpush" src="prm_pullpush.aspx" scrolling="no">
    <frame name="main" src="prm_menu_btn.aspx?<%= Server.HtmlEncode(m) %>&amp;u=<%= Server.UrlEncode(u & "") %>">
  </frameset>
</frameset>
</html>
