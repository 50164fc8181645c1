<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.uproj_list" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("sysconfig_res", "strproj_list") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(id) { var e = document.getElementById(id); if (e) e.className = 'tdhglight'; }
function Restore_bg(id, c) { var e = document.getElementById(id); if (e) e.className = c; }
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="uproj_list.aspx">
<input type="hidden" name="uguid" value="<%= Server.HtmlEncode(msUGuid & "") %>">
<table width="100%"><tr><td nowrap>
<b><%= Server.HtmlEncode(utils.getUserValue(msUGuid & "", "uname") & "") %></b>
<%= utils.getRes("bugr_res", "ptWORD") %><input name="kwd" class="input" value="<%= Server.HtmlEncode(sKeyWord & "") %>">
<%= utils.getRes("sysconfig_res", "strproj_admin") %><select name="padmin" class="input"><%= utils.getUserListHtmlOptions(sPadmin & "", "", True) %></select>
<%= utils.getRes("sysconfig_res", "strproj_valid") %><select name="isvalid" class="input"><%= utils.getCollListHtmlOptions("VALID", sValid & "", "", True) %></select>
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_SUBMIT_ADD") %>" onclick="location.href='uproj_edit.aspx?caller=uproj&type=ENTER&uguid=<%= Server.UrlEncode(msUGuid & "") %>&url=<%= sUrl %>';">
</td></tr></table>
<table width="100%"><tr><%= olist.WGDisplayGridTopHeader() %></tr></table>
<% olist.WGDisplayGrid("100%", "") %>
</form>
</body>
</html>
