<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.dbreport" %>
<%
Select Case LCase(sType & "")
	Case "make"
		WriteHtmlBegin() : WriteHiddenForm() : WriteReportNavHTML()
		If MakeTablesToSession() Then WriteReportHTML()
		WriteHtmlEnd()
	Case "makereports"
		WriteHtmlBegin() : WriteHiddenForm() : WriteReportNavHTML()
		If MakeSelectedTablesToSession() Then WriteReportHTML()
		WriteHtmlEnd()
	Case "html"
		WriteHtmlBegin() : WriteHiddenForm() : WriteReportNavHTML() : WriteReportHTML() : WriteHtmlEnd()
	Case "open"
		Response.ContentType = "application/vnd.ms-excel"
		Response.AddHeader("Content-Disposition", "attachment; filename=dbreport.xls")
		WriteHtmlBegin() : WriteReportHTML() : WriteHtmlEnd()
	Case Else
		WriteHtmlBegin() : WriteInputForm() : WriteHtmlEnd()
End Select
%>
<% If LCase(sType & "") = "make" Then %>
<script language="vbscript">
Sub checkAll(n)
	Dim i
	For i = 1 To n
		document.all("chk_" & i).checked = document.all("chkAll").checked
	Next
End Sub
Sub getReports(n)
	Dim i, s
	s = ""
	For i = 1 To n
		If document.all("chk_" & i).checked Then
			If s <> "" Then s = s & "|"
			s = s & document.all("chk_" & i).value
		End If
	Next
	frmSelect.selectedTables.value = s
	frmSelect.submit()
End Sub
</script>
<% End If %>
