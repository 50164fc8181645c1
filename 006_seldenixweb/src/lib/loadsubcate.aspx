<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.loadsubcate" %>
<%@ Import Namespace="seldenix.common" %>
<%
Dim sCateType As String = Request.Form("catetype") & ""
If sCateType = "" Then sCateType = "country"
Dim sParent As String = Replace(Request.Form("country") & "", sCateType & "__", "")
%>
<html>
<body>
<select id="subcate"><%= utils.getSubCateTreeInfoHtmlOptions(sCateType, sParent, "", "", True) %></select>
<script language="javascript">
try {
	var f = parent.document.forms['<%= HttpUtility.JavaScriptStringEncode(Request.Form("formname") & "") %>'];
	var t = f.elements['<%= HttpUtility.JavaScriptStringEncode(Request.Form("provincename") & "") %>'];
	var s = document.getElementById('subcate');
	t.options.length = 0;
	for (var i = 0; i < s.options.length; i++) t.options[t.options.length] = new parent.Option(s.options[i].text, s.options[i].value);
} catch (e) {}
</script>
</body>
</html>
