<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.drpt_montheval" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= utils.getRes("menu_res", "MONTH_F_n") %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<% Dim k As Integer = 0 %>
<form name="frmEval" id="frmEval" method="post" action="drpt_montheval.aspx">
<table width="100%"><tr><td nowrap>
<input name="txtYear" class="input" size="4" maxlength="4" value="<%= Server.HtmlEncode(sYear & "") %>">
<select name="sel_mon" class="input"><% For m As Integer = 1 To 12 %><option value="<%= Right("0" & m, 2) %>"<%= If(m = Val(sMonth & ""), " selected", "") %>><%= Right("0" & m, 2) %></option><% Next %></select>
<button type="submit" name="sear" value="search" class="btn"><%= utils.getRes("sysconfig_res", "strsearchtitle") %></button>
<%= utils.FmtTime100(sdate1) %> - <%= utils.FmtTime100(sdate2) %> <font color="red"><%= sMsg %></font>
</td></tr></table>
<table width="100%" class="tb1" border="1" cellspacing="0" cellpadding="1">
<tr class="tdtitle" align="center"><td nowrap><%= utils.getRes("pdaily_res", "ptDRPT_USER") %></td>
<td>Amount</td><td>Quality</td><td>Difficulty</td><td>Activity</td><td>Discipline</td><td>Cooperation</td><td>Responsibility</td>
<td>Creativity</td><td>Guidance</td><td>Direction</td><td>Quotiety</td><td nowrap><%= utils.getRes("pdaily_res", "ptEVALINPUTTIME") %></td></tr>
<% Do While Not objRst.EOF %><% k = k + 1 %>
<tr><td nowrap><input type="hidden" name="uguid<%= k %>" value="<%= Server.HtmlEncode(objRst("gguid").Value & "") %>"><%= Server.HtmlEncode(objRst("uname").Value & "") %></td>
<% For Each sScore As String In aScores %><td><input name="<%= sScore & k %>" class="input" size="3" value="<%= Server.HtmlEncode(objRst(sScore).Value & "") %>"></td><% Next %>
<td><%= objRst("quotiety").Value & "" %>&nbsp;</td><td nowrap><%= objRst("inputtime").Value & "" %>&nbsp;</td></tr>
<% objRst.MoveNext() %><% Loop %>
</table>
<input type="hidden" name="count" value="<%= k %>">
<button type="submit" name="submi" value="submit" class="btn"><%= utils.getRes("pub_res", "gsBTN_CONF") %></button>
</form>
</body>
</html>
