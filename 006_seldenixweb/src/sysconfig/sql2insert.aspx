<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.sql2insert" %>
<%
strSqlAndTable = Request.Form("sqlandtable") & ""
chkGO = Request.Form("chkgo") & ""
chkGGUID = Request.Form("chkgguid") & ""
%>
<html>
<head><title>sql2insert</title></head>
<body>
<form name="frmsql" id="frmsql" method="post" action="sql2insert.aspx">
table|select ...|keyfield,keyfield (one per line)<br>
<textarea name="sqlandtable" style="width:100%;height:150px" wrap="off"><%= Server.HtmlEncode(strSqlAndTable & "") %></textarea><br>
<input type="checkbox" name="chkgo" id="chkgo"<% If chkGO <> "" Then %> checked<% End If %>><label for="chkgo">GO</label>
<input type="checkbox" name="chkgguid" id="chkgguid"<% If chkGGUID <> "" Then %> checked<% End If %>><label for="chkgguid">new gguid</label>
<input type="submit" value="OK">
</form>
<pre>
<%
arrSqlAndTable = Split(strSqlAndTable, vbCrLf)
For Each sLine As String In arrSqlAndTable
	arrASqlAndTable = Split(sLine & "||", "|")
	If Trim(arrASqlAndTable(0)) <> "" Then GetInsert("", "", arrASqlAndTable(1), Trim(arrASqlAndTable(0)), Split(arrASqlAndTable(2), ","), chkGO, chkGGUID)
Next
%>
</pre>
</body>
</html>
