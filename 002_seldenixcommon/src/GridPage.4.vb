' Renders one page of a record set as an HTML table, writing it straight to the current HTTP
' response. Its input comes from public fields that must be set before WGDisplayGrid is called: a
' column-definition array, the record set, and the paging, sort and form settings. It first writes
' a header row of sort links and a hidden "ob" field holding the current sort. When a form name is
' set, it also writes a script that puts a new sort into that field and submits the form. It then
' moves to the requested page and writes one row per record, up to the page size.
Imports System.Web
Imports System.Web.UI
Imports seldenix.license

Partial Public Class GridPage
    Inherits Page

    ''' <summary>
    ''' Shared grid state read by WGDisplayGrid; giWGTRCount is also the row loop counter, so a call
    ''' overwrites it.
    ''' </summary>
    Public giWGTRCount, giWGPageNo, giWGPageSize, gsWGShowType, gsWGOrderBy, gsWGFormName, goWGRecordSet As Object
    ''' <summary>
    ''' Only elements that are arrays describe columns: index 7 equal to "Y" (any case) shows the
    ''' column, 2 and 3 feed the header sort link, 4 is the header width, 5 the cell alignment and 6
    ''' extra cell attributes.
    ''' </summary>
    Public garrWGColumn As Object()
    Public giWGLeftTabCount As Object

    Public Function WGDisplayGrid(ByVal sTableWidth, ByVal sTableClass)
        Dim sParam As Object
        Dim sLeftTab, sString, sFieldID
        Dim sFieldValue

        ' Any non-empty show type suppresses the grid and returns False; a normal render returns
        ' True.
        If gsWGShowType <> "" Then
            WGDisplayGrid = False
            Exit Function
        End If
        ' Every emitted line is indented by giWGLeftTabCount tab characters.
        sLeftTab = New String(ChrW(9), giWGLeftTabCount)
        sString = sLeftTab & "<table width=""" & sTableWidth & """ border=""1"" borderColorDark=""#ffffff"" bordercolorlight=""" & gsBorderColor & """ class=""" & sTableClass & """ cellPadding=""1"" cellSpacing=""0"" align=""center"">" & vbCrLf
        HttpContext.Current.Response.Write(sString)
        sString = sLeftTab & Chr(9) & "<tr align=""center"" class=""" & gsHeaderClass & """ valign=""bottom"" height=22>" & vbCrLf
        HttpContext.Current.Response.Write(sString)
        For Each sParam In garrWGColumn
            If IsArray(sParam) Then
                If UCase(sParam(7)) = "Y" Then
                    sString = sLeftTab & Chr(9) & "<td width='" & sParam(4) & "' align=center noWrap >"
                    sString = sString & Me.WGShowHeaderSort(gsWGOrderBy, sParam(2), sParam(3))
                    sString = sString & "</TD>" & vbCrLf
                    HttpContext.Current.Response.Write(sString)
                End If
            End If
        Next
        sString = sLeftTab & Chr(9) & "</tr>" & vbCrLf
        HttpContext.Current.Response.Write(sString)
        ' The hidden "ob" field carries the current sort back on post; it is HTML-encoded because
        ' it is placed inside an attribute value.
        sString = sLeftTab & "<input type=""hidden"" name=""ob"" id=""ob"" value=""" & HttpUtility.HtmlEncode(gsWGOrderBy & "") & """>" & vbCrLf
        HttpContext.Current.Response.Write(sString)
        If gsWGFormName <> "" Then
            sString = ""
            sString = sString & sLeftTab & "<script language=javascript>" & vbCrLf
            ' sb(sort) writes the chosen sort key into "ob" and submits the form named by
            ' gsWGFormName.
            sString = sString & sLeftTab & vbTab & "function sb(sort) {" & gsWGFormName & ".item('ob').value = sort;" & gsWGFormName & ".submit();}" & vbCrLf
            sString = sString & sLeftTab & "</script>" & vbCrLf
            HttpContext.Current.Response.Write(sString)
        End If
        If goWGRecordSet.Eof Then
            sString = ""
            sString = sString & sLeftTab & vbTab & "<tr align=""center"" height=40>" & vbCrLf
            ' The colspan counts every element of garrWGColumn (UBound + 1), including hidden and
            ' non-array entries.
            sString = sString & sLeftTab & vbTab & vbTab & "<td colspan=""" & UBound(garrWGColumn) + 1 & """><font color=red>" & utils.getRes("plan_res", "scNO_RECORD") & "</font></td>" & vbCrLf
            sString = sString & sLeftTab & vbTab & "</tr>" & vbCrLf
            HttpContext.Current.Response.Write(sString)
        Else
            ' Skips the rows of earlier pages: a page size of 20 on page 3 moves 40 records, so
            ' records 41 to 60 are shown; page 1 moves 0.
            goWGRecordSet.Move(CInt(giWGPageSize * (giWGPageNo - 1)))
            ' The loop always runs page-size times, but iterations after Eof write nothing, so a
            ' short last page just has fewer rows.
            For giWGTRCount = 1 To giWGPageSize Step 1
                If Not goWGRecordSet.Eof Then
                    ' The row tooltip comes from the gsTRFieldName column, formatted through
                    ' gsTRString when that is set; sFieldID keeps its earlier value when no
                    ' tooltip field is set.
                    If gsTRFieldName & "" <> "" Then
                        If gsTRString & "" = "" Then
                            sFieldID = " title=""" & HttpUtility.HtmlEncode(goWGRecordSet(gsTRFieldName).Value.ToString()) & """ "
                        Else
                            sFieldID = " title=""" & HttpUtility.HtmlEncode(utils.SFormat1(gsTRString, goWGRecordSet(gsTRFieldName).Value.ToString()) & "") & """ "
                        End If
                    End If
                    If gbWGHighLight = True Then
                        ' Even rows get the alternating class; the row id joins gsWGTableID and
                        ' the counter, e.g. "g" and row 4 give "g4", which the mouse handlers use
                        ' to restore that class.
                        If giWGTRCount Mod 2 = 0 Then
                            sString = sLeftTab & vbTab & "<tr align=""center"" " & sFieldID & " class=""" & gsAlternatingItemClass & """ id=" & gsWGTableID & giWGTRCount & " OnMouseOver=""Hightlight_bg('" & gsWGTableID & "" & giWGTRCount & "')"" OnMouseOut=""Restore_bg('" & gsWGTableID & "" & giWGTRCount & "','" & gsAlternatingItemClass & "')"">" & vbCrLf
                        Else
                            sString = sLeftTab & vbTab & "<tr align=""center"" " & sFieldID & " id=" & gsWGTableID & "" & giWGTRCount & " OnMouseOver=""Hightlight_bg('" & gsWGTableID & "" & giWGTRCount & "')"" OnMouseOut=""Restore_bg('" & gsWGTableID & "" & giWGTRCount & "','')"">" & vbCrLf
                        End If
                    Else
                        If giWGTRCount Mod 2 = 0 Then
                            sString = sLeftTab & vbTab & "<tr align=""center"" " & sFieldID & " class=""" & gsAlternatingItemClass & """ id=" & gsWGTableID & "" & giWGTRCount & ">" & vbCrLf
                        Else
                            sString = sLeftTab & vbTab & "<tr align=""center"" " & sFieldID & " id=" & gsWGTableID & "" & giWGTRCount & " >" & vbCrLf
                        End If
                    End If
                    HttpContext.Current.Response.Write(sString)
                    For Each sParam In garrWGColumn
                        If IsArray(sParam) Then
                            If UCase(sParam(7)) = "Y" Then
                                sFieldValue = WGGetShowValue(goWGRecordSet, sParam, False)
                                ' An empty value becomes a non-breaking space so the cell still
                                ' renders with borders.
                                If sFieldValue & "" = "" Then sFieldValue = " &nbsp;"
                                sString = sLeftTab & Chr(9) & "<td align='" & sParam(5) & "' " & sParam(6) & ">" & sFieldValue & "</TD>" & vbCrLf
                                HttpContext.Current.Response.Write(sString)
                            End If
                        End If
                    Next
                    sString = sLeftTab & Chr(9) & "</tr>" & vbCrLf
                    HttpContext.Current.Response.Write(sString)
                    ' Advances only after a row is written, so the cursor ends just past the last
                    ' row shown.
                    goWGRecordSet.MoveNext()
                End If
            Next
        End If

        sString = sLeftTab & "</table>" & vbCrLf
        HttpContext.Current.Response.Write(sString)
        WGDisplayGrid = True
    End Function

End Class
