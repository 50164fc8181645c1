<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.pmod_treeshow" %>
<html>
<head>
<title><%= utils.getRes("ptest_res", "ptMD_NAME") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function Hightlight_bg(id){var o=document.getElementById(id);if(o)o.style.backgroundColor='#ffffcc';}
function Restore_bg(id,c){var o=document.getElementById(id);if(o)o.style.backgroundColor='';}
</script>
</head>
<body>
<table width="100%" border="0" cellpadding="1" cellspacing="0" class="tb1">
<tr class="tdtitle"><td nowrap><a target="listmodule" href="../pprm/<%= sType %>_list<% If sType = "reqr" Then %>_ny<% End If %>.aspx?pguid=<%= Server.UrlEncode(mPguid & "") %>"><%= utils.HtmlEncode(utils.getProjValue(mPguid, "pname") & "") %></a></td></tr>
<%= strHtml %>
</table>
</body>
</html>
