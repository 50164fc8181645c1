<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.bookr_edit" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("resource_res", "book_detail") %></title><link rel="stylesheet" href="../main.css"><script language="javascript" src="../check.js"></script></head>
<body>
<font color="red"><%= sMsg %> <%= sNoRecordMsg %></font>
<% If Not bDeleteFlag Then %>
<form name="frmbookadd" id="frmbookadd" method="post" action="bookr_edit.aspx?acttype=<%= Server.UrlEncode(sActionType & "") %>&act=<%= Server.UrlEncode(sAction & "") %>&submit=Y&bguid=<%= Server.UrlEncode(sBookGuid & "") %>" onsubmit="return WECheck();">
<table width="100%" class="tb1">
<% For Each c As Object In bkEdit.garrWEControls %><% If IsArray(c) Then %><tr><%= bkEdit.WEShowControl(c(0)) %></tr>
<% End If %><% Next %>
<tr><td colspan="2" align="center">
<% If sAction = "VIEW" Then %>
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gs_EDIT") %>" onclick="location.href='bookr_edit.aspx?acttype=MODIFY&act=EDIT&bguid=<%= Server.UrlEncode(sBookGuid & "") %>';">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gs_DELETE") %>" onclick="if (confirm('<%= utils.getRes("pub_res", "gsMSG_DELCONF") %>')) location.href='bookr_edit.aspx?acttype=DELETE&act=DELETE&bguid=<%= Server.UrlEncode(sBookGuid & "") %>';">
<% Else %>
<input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>">
<% End If %>
</td></tr>
</table>
</form>
<script language="javascript"><%= bkEdit.WEExtendFieldSetScript() %>function WECheck() { <%= bkEdit.gsWECheckScript %> return true; }</script>
<%= bkEdit.WriteLoadSubCateTree("../lib/loadsubcate.aspx", "fLoadSubCate", "frmbookadd", "bkcatetype", "bkdisk", "media") %>
<iframe name="fLoadSubCate" style="display:none"></iframe>
<% End If %>
</body>
</html>
