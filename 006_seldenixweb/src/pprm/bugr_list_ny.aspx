<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.bugr_list_ny" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head>
<title><%= Server.HtmlEncode(msPName & "") %></title>
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(id) { var e = document.getElementById(id); if (e) e.className = 'tdover'; }
function Restore_bg(id, c) { var e = document.getElementById(id); if (e) e.className = c; }
function openwin(u, n, w, h) { return window.open(u, n, 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function showdetailbugr2(n, g) { location = 'bugr_detail_frame.aspx?bguid=' + g + '&m=2'; }
function showdetailbugr3(n, g) { location = 'bugr_detail_frame.aspx?bguid=' + g + '&m=3'; }
</script>
<%= writeContextClientFunction("bugr_list") %>
</head>
<body>
<p class="title"><%= Server.HtmlEncode(msPName & "") %></p>
<form name="frmSearch" method="get" action="bugr_list_ny.aspx">
<input type="hidden" name="pguid" value="<%= Server.HtmlEncode(msPGuid & "") %>">
<table>
<tr><td class="tdcap"><%= ptWORD() %></td><td><input type="text" name="kwd" class="input" value="<%= Server.HtmlEncode(sKeyWord & "") %>"></td></tr>
<tr><td class="tdcap"><%= utils.getRes("ptest_res", "ptVER_VALID") %></td><td><select name="vguid" class="input"><%= utils.getPVerListHtmlOptions(msPGuid, sVGuid & "", "", True) %></select></td></tr>
<tr><td class="tdcap"><%= utils.getRes("ptest_res", "ptMD_NAME") %></td><td><select name="mguid" class="input"><%= utils.getPModTreeHtmlOptions(msPGuid, sMGuid & "", "", True) %></select></td></tr>
<tr><td class="tdcap"><%= utils.getRes("bugr_res", "ptREPORT_MAN") %></td><td><select name="uguid" class="input"><%= utils.getPMemListHTMLOptions(msPGuid, sUGuid & "", "", True) %></select></td></tr>
<tr><td></td><td><input type="submit" value="Search" class="btn"></td></tr>
</table>
<table width="100%"><tr><%= listlib.WGDisplayGridTopHeader() %></tr></table>
<% listlib.WGDisplayGrid("100%", "list") %>
</form>
<% wkslib.WKSWriteActionButton("bugr_edit.aspx?" & utils.getLastPCdUrl(), msPGuid, "", "", "", "", "", False) %>
<input type="hidden" id="hidGuid" name="hidGuid"><input type="hidden" id="hidState" name="hidState"><input type="hidden" id="iNum" name="iNum">
<% wkslib.WKSWriteActionContext("bugr", False) %>
<%= listlib.WGWriteShowDetail("bugr", sGuidListString & "", "bugr_detail_frame.aspx") %>
</body>
</html>
