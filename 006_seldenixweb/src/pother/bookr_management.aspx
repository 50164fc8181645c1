<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.bookr_management" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("resource_res", "book_management") %></title><link rel="stylesheet" href="../main.css"><script language="javascript" src="../check.js"></script></head>
<body>
<font color="red"><%= sMsg %> <%= sNoRecordMsg %></font>
<form name="frmbookmanage" id="frmbookmanage" method="post" action="bookr_management.aspx?bguid=<%= Server.UrlEncode(sBookGuid & "") %>&submit=Y" onsubmit="return WECheck();">
<table width="100%" class="tb1">
<% For Each c As Object In bkEdit.garrWEControls %><% If IsArray(c) Then %><tr><%= bkEdit.WEShowControl(c(0)) %></tr>
<% End If %><% Next %>
<tr><td colspan="2" align="center"><input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>"></td></tr>
</table>
</form>
<script language="javascript"><%= bkEdit.WEExtendFieldSetScript() %>function WECheck() { <%= bkEdit.gsWECheckScript %> return true; }</script>
</body>
</html>
