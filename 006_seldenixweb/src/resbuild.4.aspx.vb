' Renders a recordset as an HTML table or as a plain-text export, streaming rows to the response
' or returning the markup. The header and field arrays each hold at index 0 the cell-content input
' and at index 1 the cell-attribute input, which EvalFunction2 evaluates for every name in the
' array at index 2. The page-level values gsIsExport, gsExportType, giTotalCount, giPageSize,
' giCurPage, giTotalPage and giTR steer output and paging, and giTR is advanced here as a running
' row number.
Imports System.Data.OleDb
Imports System.IO
Imports seldenix.common

Partial Class resbuild
    Inherits System.Web.UI.Page


#Region " -GetTableHtml2-"
    ''' <summary>
    ''' bWrite makes each finished row go straight to Response.Write, so the returned string then
    ''' holds only what was not yet written.
    ''' </summary>
    Function GetTableHtml2IsWrite(ByVal iLeftTab, ByRef objRecordSet, ByVal strRecordSet, ByVal arrTableHeader, ByVal arrTableFields, ByVal strForm, ByVal sOrderBy, ByVal bPagination, ByVal bWrite)
        Dim bIsHtml
        ' bIsHtml is True only when an export is requested with a type other than "HTML"; that
        ' mode writes no table tags, just the evaluated cell text with one line per row.
        If (gsIsExport = "") Or ((gsIsExport <> "") And (gsExportType = "HTML")) Then
            bIsHtml = False
        Else
            bIsHtml = True
        End If

        ' The unpaged loop below is capped by giTotalCount, so getRecordsetSize is called on the
        ' recordset when that count is not a positive number.
        If IsNumeric(giTotalCount) = False Or giTotalCount < 1 Then getRecordsetSize(objRecordSet)
        Dim sHref, i, sTemp, arrTDHtml, sTDHtml, sFunction, sHtml
        If bIsHtml = True Then
            ' Text export always streams and is sent as a download, so the returned string is
            ' empty in this mode.
            bWrite = True
            Response.ContentType = "application/octet-stream"
            sHref = Request.ServerVariables("SCRIPT_NAME")
            ' The file name comes from the script name with its path, extension and any part from
            ' "[" on removed, e.g. "/app/report.aspx" gives "report.txt"; an empty result falls
            ' back to "unknown".
            sHref = Mid(sHref, InStrRev(sHref, "/") + 1)
            If InStr(sHref, ".") > 0 Then sHref = Left(sHref, InStr(sHref, ".") - 1)
            If InStr(sHref, "[") > 0 Then sHref = Trim(Left(sHref, InStr(sHref, "[") - 1))
            If sHref = "" Then sHref = "unknown"
            Response.AddHeader("Content-Disposition", "attachment;filename=""" & sHref & ".txt""")

        End If

        ' Exports always take every row, never a single page.
        If gsIsExport <> "" Then bPagination = False

        ' VB's Or does not short-circuit, so index 2 of each array is read even when the first
        ' test already failed.
        If _
            Not IsArray(arrTableHeader) _
            Or Not IsArray(arrTableHeader(2)) _
            Or Not IsArray(arrTableFields) _
            Or Not IsArray(arrTableFields(2)) _
        Then
            GetTableHtml2IsWrite = ""
            Exit Function
        End If
        sTDHtml = ""
        ' sTDHtml is a prefix of iLeftTab tabs that indents every emitted line; zero or less gives
        ' no indent.
        For i = 1 To iLeftTab
            sTDHtml = sTDHtml & vbTab
        Next

        If Not bIsHtml Then
            sHtml = sHtml & "<table width=""100%"" border=""1"" borderColorDark=""#ffffff"" bordercolorlight=""Navy"" class=""tb1"" cellPadding=""1"" cellSpacing=""0"" align=""center"">" & vbCrLf
            sHtml = sHtml & sTDHtml & vbTab & "<tr align=""center"" class=""tdtitle"" valign=""bottom"" height=22>" & vbCrLf
        End If
        For Each sTemp In arrTableHeader(2)
            sFunction = EvalFunction2(arrTableHeader(0), objRecordSet, sTemp)
            arrTDHtml = EvalFunction2(arrTableHeader(1), objRecordSet, sTemp)
            If Not bIsHtml Then
                sHtml = sHtml & sTDHtml & vbTab & vbTab & "<td " & arrTDHtml & ">" & sFunction & "</td>" & vbCrLf
            Else
                sHtml = sHtml & sFunction
            End If
        Next
        If Not bIsHtml Then
            sHtml = sHtml & sTDHtml & vbTab & "</tr>" & vbCrLf
        Else
            sHtml = sHtml & vbCrLf
        End If
        If IsNothing(objRecordSet) Or IsDBNull(objRecordSet) Then
            If Not bIsHtml Then
                sHtml = sHtml & sTDHtml & vbTab & "<tr align=""center"" height=40>" & vbCrLf
                ' The message cell spans the header columns: UBound is zero-based, so four header
                ' names (0 to 3) give colspan 4.
                sHtml = sHtml & sTDHtml & vbTab & vbTab & "<td colspan=""" & UBound(arrTableHeader(2)) + 1 & """><font color=red>" & utils.getRes("plan_res", "scNO_RECORD") & "</font></td>" & vbCrLf
                sHtml = sHtml & sTDHtml & vbTab & "</tr>" & vbCrLf
            Else
                sHtml = sHtml & vbCrLf & utils.getRes("plan_res", "scNO_RECORD") & vbCrLf
            End If
        Else

            ' Positioning is skipped on an empty recordset, where BOF and EOF are both True;
            ' paging moves to giCurPage using giPageSize rows per page.
            If Not (objRecordSet.BOF And objRecordSet.EOF) Then
                If bPagination Then
                    objRecordSet.PageSize = giPageSize
                    objRecordSet.AbsolutePage = giCurPage
                Else
                    objRecordSet.MoveFirst()
                End If
            End If
            ' A requested page past giTotalPage, or a recordset already at EOF, falls through to
            ' the no-record row.
            If (giTotalPage >= giCurPage Or Not bPagination) And Not objRecordSet.Eof Then
                If bPagination Then
                    ' Takes at most giPageSize rows and stops early at EOF, so the last page may
                    ' be short.
                    For i = 1 To giPageSize
                        If Not bIsHtml Then
                            If gsIsExport = "" Then
                                ' On screen, even giTR rows get class td1 and odd rows none, and
                                ' the id tdg plus giTR feeds the Hightlight_bg and Restore_bg
                                ' hover handlers; HTML exports get a bare tr.
                                If (giTR Mod 2) = 0 Then
                                    sHtml = sHtml & sTDHtml & vbTab & "<tr align=""center"" class=""td1"" id=tdg" & giTR & " OnMouseOver=""Hightlight_bg('tdg" & giTR & "')"" OnMouseOut=""Restore_bg('tdg" & giTR & "','td1')"">" & vbCrLf
                                Else
                                    sHtml = sHtml & sTDHtml & vbTab & "<tr align=""center"" id=tdg" & giTR & " OnMouseOver=""Hightlight_bg('tdg" & giTR & "')"" OnMouseOut=""Restore_bg('tdg" & giTR & "','')"">" & vbCrLf
                                End If
                            Else
                                sHtml = sHtml & sTDHtml & vbTab & "<tr>" & vbCrLf
                            End If
                        End If
                        For Each sTemp In arrTableFields(2)
                            sFunction = EvalFunction2(arrTableFields(0), objRecordSet, sTemp)
                            arrTDHtml = EvalFunction2(arrTableFields(1), objRecordSet, sTemp)
                            If Not bIsHtml Then
                                sHtml = sHtml & sTDHtml & vbTab & vbTab & "<td " & arrTDHtml & ">" & sFunction & "</td>" & vbCrLf
                            Else
                                sHtml = sHtml & sFunction
                            End If
                        Next
                        If Not bIsHtml Then
                            sHtml = sHtml & sTDHtml & vbTab & "</tr>" & vbCrLf
                        Else
                            sHtml = sHtml & vbCrLf
                        End If
                        ' Flushing after each row keeps the buffer to one row in streaming mode.
                        If bWrite Then Response.Write(sHtml) : sHtml = ""
                        ' giTR is never reset here, so row ids and striping continue from whatever
                        ' value the caller left.
                        giTR = giTR + 1
                        objRecordSet.MoveNext()
                        If objRecordSet.EOF Then Exit For
                    Next
                Else
                    ' Stops at EOF or once giTR reaches giTotalCount; because giTR is shared, a
                    ' nonzero starting value lowers the number of rows written.
                    While (Not objRecordSet.EOF) And (giTR < giTotalCount)
                        If Not bIsHtml Then
                            If gsIsExport = "" Then
                                If (giTR Mod 2) = 0 Then
                                    sHtml = sHtml & sTDHtml & vbTab & "<tr align=""center"" class=""td1"" id=tdg" & giTR & " OnMouseOver=""Hightlight_bg('tdg" & giTR & "')"" OnMouseOut=""Restore_bg('tdg" & giTR & "','td1')"">" & vbCrLf
                                Else
                                    sHtml = sHtml & sTDHtml & vbTab & "<tr align=""center"" id=tdg" & giTR & " OnMouseOver=""Hightlight_bg('tdg" & giTR & "')"" OnMouseOut=""Restore_bg('tdg" & giTR & "','')"">" & vbCrLf
                                End If
                            Else
                                sHtml = sHtml & sTDHtml & vbTab & "<tr>" & vbCrLf
                            End If
                        End If
                        For Each sTemp In arrTableFields(2)
                            sFunction = EvalFunction2(arrTableFields(0), objRecordSet, sTemp)
                            arrTDHtml = EvalFunction2(arrTableFields(1), objRecordSet, sTemp)
                            If Not bIsHtml Then
                                sHtml = sHtml & sTDHtml & vbTab & vbTab & "<td " & arrTDHtml & ">" & sFunction & "</td>" & vbCrLf
                            Else
                                sHtml = sHtml & sFunction
                            End If
                        Next
                        If Not bIsHtml Then
                            sHtml = sHtml & sTDHtml & vbTab & "</tr>" & vbCrLf
                        Else
                            sHtml = sHtml & vbCrLf
                        End If
                        If bWrite Then Response.Write(sHtml) : sHtml = ""
                        giTR = giTR + 1
                        objRecordSet.MoveNext()
                    End While
                End If
            Else
                If Not bIsHtml Then
                    sHtml = sHtml & sTDHtml & vbTab & "<tr align=""center"">" & vbCrLf
                    sHtml = sHtml & sTDHtml & vbTab & vbTab & "<td colspan=""" & UBound(arrTableHeader(2)) + 1 & """><font color=red>" & utils.getRes("plan_res", "scNO_RECORD") & "</font></td>" & vbCrLf
                    sHtml = sHtml & sTDHtml & vbTab & "</tr>" & vbCrLf
                Else
                    sHtml = sHtml & vbCrLf & utils.getRes("plan_res", "scNO_RECORD") & vbCrLf
                End If
            End If
        End If
        If Not bIsHtml Then
            sHtml = sHtml & sTDHtml & "</table>" & vbCrLf
            If gsIsExport = "" Then
                ' The hidden ob field carries the current sort order back on submit; prefixing
                ' with "" turns a Nothing value into an empty string before encoding.
                sHtml = sHtml & sTDHtml & "<input type=""hidden"" name=""ob"" id=""ob"" value=""" & Server.HtmlEncode("" & sOrderBy) & """>" & vbCrLf
                If strForm <> "" Then
                    sHtml = sHtml & sTDHtml & "<script language=javascript>" & vbCrLf
                    ' sb(sort) stores the sort key in ob and submits the form named by strForm,
                    ' which is placed into the script unchanged; the script is emitted only when a
                    ' form name is given.
                    sHtml = sHtml & sTDHtml & vbTab & "function sb(sort) {" & strForm & ".item('ob').value = sort;" & strForm & ".submit();}" & vbCrLf
                    sHtml = sHtml & sTDHtml & "</script>" & vbCrLf
                End If
            End If
        End If
        ' Writes the closing markup in streaming mode and clears it, so with bWrite the function
        ' returns "" and without it returns the whole table.
        If bWrite Then Response.Write(sHtml) : sHtml = ""
        GetTableHtml2IsWrite = sHtml
    End Function
#End Region


End Class
