' Builds the HTML pager cells for a paged record list. GetPageControlHtml first calls
' getRecordsetSize, which sets the shared total count, total page and current page counters. It
' then wraps getPageLeft (the record and page counts) and getPageRight (the navigation links and
' page box) in left- and right-aligned table cells. EvalFunction2 picks one header or field helper
' by its name.
Imports System
Imports System.Web
Imports seldenix.common.utils

Partial Public Class resbuild
	Inherits System.Web.UI.Page
	
	''' <summary>
	''' The first line has no indentation. Later lines get iLeftTab tabs, so 0 gives none. When
	''' objRecordSet is not a reference it returns "" and does not touch the counters.
	''' </summary>
	Public Function GetPageControlHtml(ByVal iLeftTab, ByRef objRecordSet, ByVal strForm, ByVal sImagePath)
		Dim i, strLeftTab, strPageControl

		For i = 1 To iLeftTab
			strLeftTab = strLeftTab & vbTab
		Next

		If Not IsReference(objRecordSet) Then
			GetPageControlHtml = ""
		Else
			' This must come before getPageLeft and getPageRight, because both read giTotalCount,
			' giCurPage and giTotalPage.
			getRecordsetSize(objRecordSet)

			strPageControl = ""

			strPageControl = strPageControl & "<td align=""left"">" & vbCrLf
			strPageControl = strPageControl & strLeftTab & getPageLeft(strLeftTab) & vbCrLf
			strPageControl = strPageControl & strLeftTab & "</td>" & vbCrLf

			strPageControl = strPageControl & strLeftTab & "<td align=""right"">" & vbCrLf
			strPageControl = strPageControl & strLeftTab & getPageRight(strLeftTab, strForm, sImagePath) & vbCrLf
			strPageControl = strPageControl & strLeftTab & "</td>"

			GetPageControlHtml = strPageControl
		End If
	End Function

	''' <summary>
	''' A recordset that is already at EOF counts as empty. In export mode it reports one page of at
	''' most giExportRecordNumber rows, where -1 means all rows. For example, 250 rows with a limit
	''' of 100 give 100, and with -1 they give 250.
	''' </summary>
	Public Function getRecordsetSize(ByRef objRecordSet)
		If Not IsReference(objRecordSet) Then

			giTotalCount = 0
			giTotalPage = 0
		Else
			If Not objRecordSet.EOF Then
				objRecordSet.PageSize = giPageSize
				giTotalCount = objRecordSet.RecordCount
				
				If gsIsExport <> "" Then
					If (giExportRecordNumber = -1) Or (giTotalCount < giExportRecordNumber) Then
						giExportRecordNumber = giTotalCount
					End If
				
					giTotalCount = giExportRecordNumber
					giTotalPage = 1
				Else
					giTotalPage = objRecordSet.PageCount
				End If
			Else
				giTotalCount = 0
				giTotalPage = 0
			End If
		End If

		' This clamps the current page into the valid range. If there are 3 pages and the current
		' page is 5, it becomes 3. With 0 pages it drops to 0, and the next check raises it to 1.
		If giTotalPage < giCurPage Then
			giCurPage = giTotalPage
		End If

		If giCurPage = 0 Then
			giCurPage = 1
		End If
	End Function

	''' <summary>
	''' An unknown strFunc matches no case and returns Nothing.
	''' </summary>
	Public Function EvalFunction2(ByVal strFunc, ByRef objRecordSet, ByVal strFieldName)
		Dim strResult, objRecord, strField

		If IsNothing(objRecordSet) Then
			objRecord = "nothing"
		Else
			objRecord = objRecordSet
		End If

		strField = """" & strFieldName & """"

		Select Case strFunc
			Case "getLeftHeaders"
				strResult = getLeftHeaders(objRecordSet, strFieldName)

			Case "getLeftFieldValue2"
				strResult = getLeftFieldValue2(objRecordSet, strFieldName)

			Case "getHeaders"
				strResult = getHeaders(objRecordSet, strFieldName)

			Case "getFieldValue2"
				strResult = getFieldValue2(objRecordSet, strFieldName)

			Case "getLeftHeadersProperty"
				strResult = getLeftHeadersProperty(objRecordSet, strFieldName)

			Case "getLeftFieldProperty2"
				strResult = getLeftFieldProperty2(objRecordSet, strFieldName)

			Case "getHeadersProperty"
				strResult = getHeadersProperty(objRecordSet, strFieldName)

			Case "getFieldProperty2"
				strResult = getFieldProperty2(objRecordSet, strFieldName)
		End Select

		EvalFunction2 = strResult
	End Function

	Public Function getPageLeft(ByVal sLeft)
		Dim strPageLeft

		strPageLeft = ""

		strPageLeft = strPageLeft & vbTab & "<font class=""list"">" & getRes("pub_res", "gsCUR_RECS") & "<font color=""red"">" & giTotalCount & "</font>" & getRes("pub_res", "gsTOTAL_RECS") & "</font>" & vbCrLf
		strPageLeft = strPageLeft & sLeft & vbTab & getRes("pub_res", "gsCUR_PAGE") & "<font color=""red"">" & giCurPage & "</font>" & getRes("pub_res", "gsPAGE") & getRes("pub_res", "gsTOTAL_PAGE") & "<font color=""red"">" & giTotalPage & "</font>" & getRes("pub_res", "gsPAGE")

		getPageLeft = strPageLeft
	End Function

	''' <summary>
	''' On page 1 the first and previous labels are plain text, and on the last page the next and
	''' last labels are plain text. For example, page 3 of 5 links to gotopage(1), (2), (4) and (5).
	''' With 0 total pages, the next and last labels stay as text.
	''' </summary>
	Public Function getPageRight(ByVal sLeft, ByVal strForm, ByVal sImagePath)
		Dim strPageLeft

		strPageLeft = vbTab & "<font class=""list"">"

		If giCurPage <= 1 Then
			strPageLeft = strPageLeft & getRes("pub_res", "gsLNK_FSTPAGE") & "&nbsp;"
		Else
			strPageLeft = strPageLeft & "<a href ='javascript:gotopage(1);'>" & getRes("pub_res", "gsLNK_FSTPAGE") & "</a>&nbsp;"
		End If

		If giCurPage <= 1 Then
			strPageLeft = strPageLeft & getRes("pub_res", "gsLNK_PREPAGE") & "&nbsp;"
		Else
			strPageLeft = strPageLeft & "<a href='javascript:gotopage(" & (giCurPage - 1) & ");'>" & getRes("pub_res", "gsLNK_PREPAGE") & "</a>&nbsp;"
		End If

		If giCurPage >= giTotalPage Then
			strPageLeft = strPageLeft & getRes("pub_res", "gsLNK_NXTPAGE") & "&nbsp;"
		Else
			strPageLeft = strPageLeft & "<a href ='javascript:gotopage(" & (giCurPage + 1) & ");'>" & getRes("pub_res", "gsLNK_NXTPAGE") & "</a>&nbsp;"
		End If


		If giCurPage >= giTotalPage Then
			strPageLeft = strPageLeft & getRes("pub_res", "gsLNK_LSTPAGE") & "&nbsp;"
		Else
			strPageLeft = strPageLeft & "<a href ='javascript:gotopage(" & giTotalPage & ");'>" & getRes("pub_res", "gsLNK_LSTPAGE") & "</a>&nbsp;"
		End If

		' The "pn" box shows the current page, and the image input submits the form with any page
		' number the user typed.
		strPageLeft = strPageLeft & getRes("pub_res", "gsGO_PAGE") & "<input type=""text"" name=""pn"" id=""pn"" value=""" & giCurPage & """ class=""input"" style=""width:25px"" onfocus=""select();"">" & getRes("pub_res", "gsPAGE") & "<input type=""image"" src=""" & sImagePath & """ id=image2 name=image2></font>" & vbCrLf

		' gotopage is defined only when a form name is given. It writes the target page into that
		' form's pn field and submits the form.
		If strForm <> "" Then
			strPageLeft = strPageLeft & sLeft & vbTab & "<script language=javascript>" & vbCrLf
			strPageLeft = strPageLeft & sLeft & vbTab & vbTab & "function gotopage(i){document." & strForm & ".pn.value = i;document." & strForm & ".submit();}" & vbCrLf
			strPageLeft = strPageLeft & sLeft & vbTab & "</script>"
		End If

		getPageRight = strPageLeft
	End Function
End Class
