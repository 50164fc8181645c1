<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.cust_edit" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("menu_res", "cust_list") %></title><link rel="stylesheet" href="../main.css">
<script language="javascript" src="../check.js"></script>
<script language="javascript">
function createDatePicker(n, y, m, d) { function p(v) { return (v < 10 ? '0' : '') + v; } document.write('<input class="input" size="10" name="' + n + '" id="' + n + '" value="' + y + '-' + p(m) + '-' + p(d) + '">'); }
</script>
</head>
<body>
<font color="red"><%= sMsg %> <%= sNoRecordMsg %></font>
<% If Not bDeleteFlag Then %>
<form name="frmcustadd" id="frmcustadd" method="post" action="cust_edit.aspx?acttype=<%= Server.UrlEncode(sActionType & "") %>&act=<%= Server.UrlEncode(sAction & "") %>&submit=Y&cguid=<%= Server.UrlEncode(cguid & "") %>" onsubmit="return WECheck();">
<table width="100%" class="tb1">
<% For Each c As Object In oEdit.garrWEControls %><% If IsArray(c) Then %><tr><%= oEdit.WEShowControl(c(0)) %></tr>
<% End If %><% Next %>
<tr><td colspan="2" align="center">
<% If sAction = "VIEW" Then %>
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gs_EDIT") %>" onclick="location.href='cust_edit.aspx?acttype=MODIFY&act=EDIT&cguid=<%= Server.UrlEncode(cguid & "") %>';">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gs_DELETE") %>" onclick="if (confirm('<%= utils.getRes("pub_res", "gsMSG_DELCONF") %>')) location.href='cust_edit.aspx?acttype=DELETE&act=DELETE&cguid=<%= Server.UrlEncode(cguid & "") %>';">
<% Else %>
<input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>">
<% End If %>
</td></tr>
</table>
</form>
<script language="javascript"><%= oEdit.WEExtendFieldSetScript() %>function WECheck() { <%= oEdit.gsWECheckScript %> return true; }</script>
<%= oEdit.WriteLoadSubCateTree("../lib/loadsubcate.aspx", "fLoadSubCate", "frmcustadd", "ccountry", "cprovince", "") %>
<iframe name="fLoadSubCate" style="display:none"></iframe>
<% End If %>
</body>
</html>
