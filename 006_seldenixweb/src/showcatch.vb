' Renders debugging output straight into the response. WriteValue prints scalars and flattens
' nested arrays recursively, and debugOutPut writes the request's collections as tables. Page_Load
' does nothing, so neither routine runs unless something calls it.
Imports seldenix.common.utils

Public Class showcatch
	Inherits System.Web.UI.Page

#Region " Web 窗体设计器生成的代码 "

	'该调用是 Web 窗体设计器所必需的。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: Web 窗体设计器要求该调用。
		'不要使用代码编辑器修改它。
		InitializeComponent()
	End Sub

#End Region

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

	End Sub

	''' <summary>
	''' Each array element is written after a "|", and nested arrays also end with "&lt;BR&gt;". For
	''' example, Array(1, Array(2,3)) at level 0 writes "|1||2|3&lt;BR&gt;" followed by two line
	''' breaks.
	''' </summary>
	Function WriteValue(ByVal sValue, ByVal level)
		Dim subValue

		If IsArray(sValue) Then
			For Each subValue In sValue
				Response.Write("|")
				WriteValue(subValue, level + 1)
			Next
			If level > 0 Then
				Response.Write("<BR>")
			End If
			Response.Write(vbCrLf)
		Else
			Response.Write(sValue)
		End If
	End Function

	''' <summary>
	''' Dumps the form, server variables, query string and cookies as name and value tables, passing
	''' each name and value through HtmlEncode before writing.
	''' </summary>
	Function debugOutPut()
		Dim item

		Response.Write("Form<BR>" & vbCrLf)
		Response.Write("<TABLE bgcolor=blank>")
		For Each item In Request.Form
			Response.Write("<TR><TD>" & HtmlEncode(item) & "</TD><TD>" & HtmlEncode(Request.Form.Item(item)) & "</TD></TR>" & vbCr & vbLf)
		Next
		Response.Write("</TABLE>" & vbCrLf)

		Response.Write("ServerVariables<BR>" & vbCrLf)
		Response.Write("<TABLE bgcolor=blank>")
		For Each item In Request.ServerVariables
			Response.Write("<TR><TD>" & HtmlEncode(item) & "</TD><TD>" & HtmlEncode(Request.ServerVariables.Item(item)) & "</TD></TR>" & vbCr & vbLf)
		Next
		Response.Write("</TABLE>" & vbCrLf)

		Response.Write("QueryString<BR>" & vbCrLf)
		Response.Write("<TABLE bgcolor=blank>")
		For Each item In Request.QueryString
			Response.Write("<TR><TD>" & HtmlEncode(item) & "</TD><TD>" & HtmlEncode(Request.QueryString.Item(item)) & "</TD></TR>" & vbCr & vbLf)
		Next
		Response.Write("</TABLE>" & vbCrLf)

		Response.Write("Cookies<BR>" & vbCrLf)
		Response.Write("<TABLE bgcolor=blank>")
		' Cookies are written by their Value, since each item is a cookie object rather than a
		' string.
		For Each item In Request.Cookies
			Response.Write("<TR><TD>" & HtmlEncode(item) & "</TD><TD>" & HtmlEncode(Request.Cookies.Item(item).Value) & "</TD></TR>" & vbCr & vbLf)
		Next
		Response.Write("</TABLE>" & vbCrLf)
	End Function
End Class
