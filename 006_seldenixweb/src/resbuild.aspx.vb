' Lists resource strings by group and language, with paging and export options. On first load,
' Page_Load fills the per-language column arrays and four table descriptors. Each descriptor holds
' the name of a value function, the name of an attribute function and a column list. The functions
' it names turn one record set row and one field name into HTML cell text or attribute text. Every
' load then calls init_list, which reads paging and export parameters from the request. arrRES,
' arrMD and arrNAME are parallel by index, so the lookups need the same language order in all
' three.
Imports seldenix.common

Partial Public Class resbuild
		Inherits System.Web.UI.Page

	Protected giTR As Integer = 0
	Protected giPageSize As Integer = 0
	Protected giCurPage As Integer = 0
	Protected giExportRecordNumber As Integer = 0
	Protected giTotalCount As Integer = 0
	Protected giTotalPage As Integer = 0
	Protected gsIsExport As String = ""
	Protected gsExportType As String = ""

	Protected Const LANGUAGE_COUNT As Integer = 3
	Protected Const iSearchWidth As String = "100px"
	Protected Const iInputWidth As String = "650px"

	Protected arrNAME

	Protected arrSearch
	Protected arrADDRES

	Protected objRst

	Protected arrLeftTableHeader2
	Protected arrLeftTableFields2
	Protected arrTableHeader2
	Protected arrTableFields2

#Region " Web 窗体设计器生成的代码 "

	'该调用是 Web 窗体设计器所必需的。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
	End Sub

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: Web 窗体设计器需要该方法调用。
		'不要使用代码编辑器修改它。
		InitializeComponent()
	End Sub

#End Region

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		'在此处放置用户代码以初始化页面
		utils.LoginCheck()

		If Not Page.IsPostBack Then
			' Index i means the same language in arrRES, arrMD and arrNAME; getHeaders and
			' getFieldProperty2 find i in arrRES and then read arrNAME or arrMD at that index.
			arrRES = New String() {"res_1250", "res_936", "res_932"}
			arrMD = New String() {"md_1250", "md_936", "md_932"}
			arrNAME = New String() {"English", "Chinese", "Japanese"}

			' Each descriptor is {value function name, attribute function name, field list}, and
			' the names match functions further down this class.
			arrLeftTableHeader2 = New Object() {"getLeftHeaders", "getLeftHeadersProperty", New String() {"resgroup"}}
			arrLeftTableFields2 = New Object() {"getLeftFieldValue2", "getLeftFieldProperty2", New String() {"resgroup"}}

			arrTableHeader2 = New Object() {"getHeaders", "getHeadersProperty", New String() {"resgroup", "rescode", "res_1250", "res_936", "res_932", "action"}}
			arrTableFields2 = New Object() {"getFieldValue2", "getFieldProperty2", New String() {"resgroup", "rescode", "res_1250", "res_936", "res_932", "edit"}}

			Response.Buffer = True
			Response.AddHeader("Pragma", "no-cache")
			Response.Expires = -1000
		End If
		init_list()
	End Sub

	Function init_list()
		Dim sCurPage, sExportRecordNumber
		' The parameters come from the form on POST and from the query string otherwise, so both
		' submit and link navigation carry paging.
		If Request.ServerVariables("REQUEST_METHOD") = "POST" Then
			sCurPage = Request.Form("pn")
			sExportRecordNumber = Request.Form("recordnumber")
			gsIsExport = Request.Form("isexport") & ""
			gsExportType = UCase(Request.Form("exporttype") & "")
		Else
			sCurPage = Request.QueryString("pn")
			sExportRecordNumber = Request.QueryString("recordnumber")
			gsIsExport = Request.QueryString("isexport") & ""
			gsExportType = UCase(Request.QueryString("exporttype") & "")
		End If

		' A missing or non-numeric page number gives 1, and any value below 1 is raised to 1; for
		' example pn=0 or pn=-3 both give page 1.
		If IsNumeric(sCurPage) Then
			giCurPage = CLng(sCurPage)

			If giCurPage < 1 Then
				giCurPage = 1
			End If
		Else
			giCurPage = 1
		End If
		' A value of -1 marks an absent or non-numeric export record number.
		If IsNumeric(sExportRecordNumber) Then
			giExportRecordNumber = CLng(sExportRecordNumber)
		Else
			giExportRecordNumber = -1
		End If

		giPageSize = utils.PageRecCount()
	End Function

	Function getLeftHeaders(ByRef objRecordSet, ByVal sFieldName)
		Select Case LCase(sFieldName)
			Case "resgroup"
				getLeftHeaders = "<b>Group(count)</b>"

			Case Else
				getLeftHeaders = "&nbsp;"
		End Select
	End Function

	Function getLeftHeadersProperty(ByRef objRecordSet, ByVal sFieldName)
		getLeftHeadersProperty = ""
	End Function

	Function getLeftFieldValue2(ByRef objRecordSet, ByVal sFieldName)
		Select Case LCase(sFieldName)
			Case "resgroup"
				' The link passes the group to setResgroup and shows the group's count in red, so
				' the row must carry a rescount column.
				getLeftFieldValue2 = "<a href=""javascript:{setResgroup('" & objRecordSet.fields(sFieldName).value & "');}"">" & objRecordSet.fields(sFieldName).value & "(<font color=red>" & objRecordSet("rescount").value.ToString & "</font>)</a>"

				' With cacheupdate=Y, each rendered group row resets the resource info for that
				' group under every language column name, then resets the coll info.
				If Request.QueryString("cacheupdate") = "Y" Then
					Dim objResourceInfo
					For Each objResourceInfo In arrRES
						utils.resetResourceInfo(objRecordSet.fields(sFieldName).value & "", objResourceInfo)
					Next

					Call utils.resetCollInfo("")
				End If

				' Only an exact "Y" or "N" changes the resource debug session flag; any other
				' value leaves it as it was.
				If Request.QueryString("debug") = "N" Then
					Call utils.setSessionInfo("DEBUG", "RESOURCE", False)
				ElseIf Request.QueryString("debug") = "Y" Then
					Call utils.setSessionInfo("DEBUG", "RESOURCE", True)
				End If

			Case Else
				getLeftFieldValue2 = ""
		End Select

		' An empty result becomes a non-breaking space so the cell still renders.
		If getLeftFieldValue2 = "" Then
			getLeftFieldValue2 = "&nbsp;"
		End If
	End Function

	Function getLeftFieldProperty2(ByRef objRecordSet, ByVal sFieldName)
		Select Case LCase(sFieldName)
			Case "resgroup"
				getLeftFieldProperty2 = "title=""Resource Group " & objRecordSet.fields(sFieldName).value & " has " & objRecordSet.fields("rescount").value & " resources"""

			Case Else
				getLeftFieldProperty2 = ""
		End Select
	End Function

	Function getHeaders(ByRef objRecordSet, ByVal sFieldName)
		Dim i, iIndex

		Select Case LCase(sFieldName)
			Case "resgroup"
				iIndex = "<b>ResourceGroup</b>"

			Case "rescode"
				iIndex = "<b>ResourceCode</b>"

			Case "action"
				iIndex = "<b>Operate</b>"

			Case Else
				' Language headers come from the matching arrRES position; for example res_936 is
				' index 1, which gives "Chinese". An unmatched name falls through to &nbsp;.
				For i = 0 To UBound(arrRES)
					If LCase(arrRES(i)) = LCase(sFieldName) Then
						iIndex = "<b>" & arrNAME(i) & "</b>"
						Exit For
					End If
				Next
		End Select

		If iIndex = "" Then
			iIndex = "&nbsp;"
		End If

		getHeaders = iIndex
	End Function

	Function getHeadersProperty(ByRef objRecordSet, ByVal sFieldName)
		Select Case LCase(sFieldName)
			Case "action"
				getHeadersProperty = "width=""60"""
			Case Else
				getHeadersProperty = ""
		End Select
	End Function

	Function getFieldValue2(ByRef objRecordSet, ByVal sFieldName)
		Dim sQueryString, iResultValue

		sQueryString = ""
		Select Case LCase(sFieldName)
			Case "edit"
				' sQueryString is always empty here, so the edit link carries only frame, resgroup
				' and rescode and opens in the dataframe frame.
				iResultValue = "<a href=""resbuild.aspx?frame=fdata" & sQueryString & "&resgroup=" & objRecordSet("resgroup").value.ToString & "&rescode=" & objRecordSet("rescode").value.ToString & """ target=""dataframe"">Edit</a>"

			Case "resgroup", "rescode"
				iResultValue = objRecordSet.fields(sFieldName).value

			Case Else
				' An empty language value is shown as the text "Null" so that it still has a
				' clickable link. The link adds fieldname so the target knows which language to
				' edit.
				iResultValue = objRecordSet.fields(sFieldName).value & ""

				If iResultValue = "" Then
					iResultValue = "Null"
				End If

				iResultValue = "<a href=""resbuild.aspx?frame=fdata" & sQueryString & "&fieldname=" & sFieldName & "&resgroup=" & objRecordSet("resgroup").value.ToString & "&rescode=" & objRecordSet("rescode").value.ToString & """ target=""dataframe"">" & iResultValue & "</a>"
		End Select

		If IsNothing(iResultValue) Or iResultValue = "" Then
			iResultValue = "&nbsp;"
		End If

		getFieldValue2 = iResultValue
	End Function

	Function getFieldProperty2(ByRef objRecordSet, ByVal sFieldName)
		Dim i, iIndex

		Select Case LCase(sFieldName)
			Case "edit", "resgroup", "rescode"
				iIndex = ""

			Case Else
				For i = 0 To UBound(arrRES)
					If LCase(arrRES(i)) = LCase(sFieldName) Then
						' The tooltip comes from the matching md column; for example res_932 reads
						' md_932 from the same row.
						iIndex = "title=""" & objRecordSet(arrMD(i)).value.ToString & """"
						Exit For
					End If
				Next
		End Select

		getFieldProperty2 = iIndex
	End Function
End Class
