<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.info_edit" %>
<%@ Import Namespace="seldenix.common" %>
<%
Dim sValid As String = "Y", sCurMemo As Object = "", sCurStand As Object = ""
If Sact & "" = "edit" Then
	For Each aRow As Object In utils.getCollList(InfoCD, "")
		If aRow(0) & "" = InfoVL & "" Then
			sValid = aRow(2) & "" : sCurMemo = aRow(3) & "" : sCurStand = aRow(4) & ""
		End If
	Next
	If InfoCD & "" = "PROJPHASE" Then
		If IsNumeric(sCurMemo) Then sCurMemo = sCurMemo / 100
		If IsNumeric(sCurStand) Then sCurStand = sCurStand / 100
	End If
End If
If InfoCD & "" = "PROJPHASE" Then
	If sCurMemo & "" = "" Then sCurMemo = 0
	If sCurStand & "" = "" Then sCurStand = 0
End If
%>
<html>
<head><title><%= MainCateDesc %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<font color="red"><%= ssMsg %> <%= insMsg %> <%= sMsg %></font>
<% If Sact & "" = "add" Or Sact & "" = "edit" Then %>
<form name="frminfo" id="frminfo" method="post" action="info_edit.aspx?infocode=<%= Server.UrlEncode(InfoCD & "") %>&infovalue=<%= Server.UrlEncode(InfoVL & "") %>&action=<%= Server.UrlEncode(Sact & "") %>&upd=1">
<table class="tb1">
<tr><td colspan="2" class="tdtitle"><%= MainCateDesc %> <%= Server.HtmlEncode(InfoVL & "") %></td></tr>
<% If Sact & "" = "add" Then %><tr><td align="right">infovalue</td><td><input name="infovalue_code" class="input" maxlength="50"></td></tr><% End If %>
<%= sHtml %>
<tr><td align="right">sortid</td><td><input name="sort_id" class="input" size="5" value="<%= Server.HtmlEncode(Request.QueryString("sort") & "") %>"></td></tr>
<% If sCanvalid & "" = "Y" Or Sact & "" = "add" Then %>
<tr><td align="right"><label for="isvalid"><%= utils.getRes("sysconfig_res", "strisvalid") %></label></td><td><input type="checkbox" name="isvalid" id="isvalid"<% If sValid = "Y" Then %> checked<% End If %>></td></tr>
<tr><td align="right">memo</td><td><input name="memo" class="input" style="width:300px" value="<%= Server.HtmlEncode(sCurMemo & "") %>"></td></tr>
<% If InfoCD & "" = "PROJPHASE" Then %><tr><td align="right">%</td><td><input name="orgStand_bugs_killrate" class="input" size="8" value="<%= Server.HtmlEncode(sCurStand & "") %>"></td></tr><% End If %>
<% End If %>
<tr><td colspan="2" align="center"><input type="submit" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_CONF") %>">
<input type="button" class="btn" value="<%= utils.getRes("pub_res", "gsBTN_BACK") %>" onclick="location.href='info_list.aspx?infocode=<%= Server.UrlEncode(InfoCD & "") %>';"></td></tr>
</table>
</form>
<% Else %>
<a href="info_list.aspx?infocode=<%= Server.UrlEncode(InfoCD & "") %>"><%= utils.getRes("pub_res", "gsBTN_BACK") %></a>
<% End If %>
</body>
</html>
