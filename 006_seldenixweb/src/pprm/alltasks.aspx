<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.alltasks" %>
<html>
<head>
<title><%= utils.getRes("plan_res", "ptAllProjPerson") %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<link rel="stylesheet" href="../main.css">
<script language="javascript">
function openwin(u,n,w,h){return window.open(u,n,'width='+w+',height='+h+',resizable=yes,scrollbars=yes');}
</script>
</head>
<body>
<table width="60%" align="center" border="1" borderColorDark="#ffffff" bordercolorlight="Navy" cellpadding="2" cellspacing="0" class="tb1">
<tr class="tdtitle" align="center"><td colspan="3"><%= utils.HtmlEncode(utils.getProjValue(sPguid, "pname") & "") %></td></tr>
<tr class="tdtitle" align="center">
 <td><%= utils.getRes("pdaily_res", "ptDRPT_USER") %></td>
 <td><%= utils.getRes("mytask_res", "ptLinkViewTask") %></td>
 <td><%= utils.getRes("mytask_res", "ptLinkViewWork") %></td></tr>
<%= GetMemberList() %>
</table>
</body>
</html>
