<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.cust_stat" %>
<%@ Import Namespace="seldenix.common" %>
<html>
<head><title><%= getCateDesc(curCate) %></title><link rel="stylesheet" href="../main.css"></head>
<body>
<table align="center"><tr>
<% For Each sCate As Object In maCate : WriteOneSpan(sCate) : Next %>
</tr></table>
<br>
<%
Dim aCateColumn As Object() = New Object() {"cust_industry", "cindustry", "cust_type", "ctype", "cust_relation", "crelation", "cust_gettype", "cgettype", "cust_comkind", "ccomkind", "cust_membercount", "cmembercount"}
For i As Integer = 0 To UBound(aCateColumn) Step 2
	If aCateColumn(i) = curCate Then GetSubCategory(curCate, getCateDesc(curCate), aCateColumn(i + 1))
Next
%>
</body>
</html>
