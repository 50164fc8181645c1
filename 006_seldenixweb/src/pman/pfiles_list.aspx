<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.pfiles_list" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("pman_res", "proj_Files_Title") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(id) { var e = document.getElementById(id); if (e) e.className = 'tdhglight'; }
function Restore_bg(id, c) { var e = document.getElementById(id); if (e) e.className = c; }
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',scrollbars=yes,resizable=yes'); }
</script>
</head>
<body>
<form name="frmSearch" id="frmSearch" method="get" action="pfiles_list.aspx">
<input type="hidden" name="pguid" value="<%= Server.HtmlEncode(msPGuid & "") %>">
<table width="100%"><tr><td nowrap>
<b><%= Server.HtmlEncode(msPName & "") %></b>
<%= utils.getRes("bugr_res", "ptWORD") %><input name="kwd" class="input" value="<%= Server.HtmlEncode(sKeyWord & "") %>">
<%= utils.getRes("pman_res", "Proj_File_Type") %><select name="pftype" class="input"><%= utils.getCollListHtmlOptions("pfiles_cate", sPFileType & "", "", True) %></select>
<%= utils.getRes("sysconfig_res", "strproj_valid") %><select name="state" class="input"><%= utils.getCollListHtmlOptions("VALID", sPFileValid & "", "", True) %></select>
<input type="submit" class="btn" value="<%= utils.getRes("sysconfig_res", "strsearchtitle") %>">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_SUBMIT_ADD") %>" onclick="location.href='pfiles_edit.aspx?acttype=SUBMIT&act=ADD&pguid=<%= Server.UrlEncode(msPGuid & "") %>';">
</td></tr></table>
<table width="100%"><tr><%= olist.WGDisplayGridTopHeader() %></tr></table>
<% olist.WGDisplayGrid("100%", "") %>
</form>
<%= olist.WGWriteShowDetail2("fguid", "pfiles_edit.aspx?pguid=" & Server.UrlEncode(msPGuid & "")) %>
</body>
</html>
