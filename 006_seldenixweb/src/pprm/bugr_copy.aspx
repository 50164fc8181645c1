<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.bugr_copy" %>
<html>
<head>
<title><%= Server.HtmlEncode(sBugrcd & "") %></title>
<link rel="stylesheet" href="../main.css">
</head>
<body>
<p class="title"><%= Server.HtmlEncode(msPName & "") %> / <%= Server.HtmlEncode(sBugrcd & "") %></p>
<p class="msg"><%= sNoRecordMsg %><%= sMsg %></p>
<form name="frmCopy" method="post" action="bugr_copy.aspx?bguid=<%= Server.UrlEncode(sBugrGuid & "") %>">
<input type="hidden" name="bguid" value="<%= Server.HtmlEncode(sBugrGuid & "") %>">
<input type="hidden" name="iscopy" value="Y">
<table width="100%">
<tr class="tdtitle"><td><%= utils.getRes("ptest_res", "ptVER_VALID") %></td><td><%= utils.getRes("ptest_res", "ptMD_NAME") %></td><td><%= utils.getRes("bugr_res", "ptLANGUAGE_ENVI") %></td></tr>
<%= sHtml %>
</table>
<input type="submit" class="btn" value="OK"> <input type="button" class="btn" value="&lt;&lt;" onclick="window.close();">
</form>
</body>
</html>
