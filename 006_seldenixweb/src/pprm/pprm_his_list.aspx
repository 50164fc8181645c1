<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.pprm_his_list" %>
<html>
<head>
<title><%= utils.getRes("bugr_res", "ptBTN_HISTORY") %></title>
<link rel="stylesheet" href="../main.css">
</head>
<body>
<table width="100%" border="1" class="tb1">
<tr class="tdtitle" align="center"><td>Time</td><td>User</td><td>Action</td><td>From</td><td>To</td><td>Memo</td></tr>
<% Dim nRow As Integer = 0
Do While Not objRst.EOF
    nRow = nRow + 1 %>
<tr<%= If(nRow Mod 2 = 0, " class=""td1""", "") %>>
<td nowrap><%= utils.FmtTime100(objRst("btime").Value.ToString()) %></td>
<td nowrap><%= Server.HtmlEncode(utils.getUserValue(objRst("uguid").Value.ToString(), "uname") & "") %></td>
<td nowrap><%= Server.HtmlEncode(objRst("actiontype").Value.ToString()) %></td>
<td nowrap><%= utils.getCollInfo(sStateCode & "", objRst("stateold").Value.ToString(), "") %></td>
<td nowrap><%= utils.getCollInfo(sStateCode & "", objRst("statenew").Value.ToString(), "") %></td>
<td><%= Server.HtmlEncode(objRst("actionmemo").Value.ToString()).Replace(vbLf, "<br>") %></td>
</tr>
<%  objRst.MoveNext()
Loop %>
</table>
</body>
</html>
