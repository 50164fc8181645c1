Imports System.Web

Partial Public Class GridPage
    Inherits System.Web.UI.Page


#Region "Public global variables for page"

#End Region
''' <summary>
''' Writes the grid as an HTML table straight into the response and returns True. It returns False
''' and writes nothing when gsWGShowType is set, so a CSV request is left to WGDisplayCSV. Rows come
''' from goWGRecordSet, starting at its current position.
''' </summary>
Function WGDisplayGridWithoutPage(ByVal sTableWidth, _
                                  ByVal sTableClass, _
                                  Optional ByVal bSum = False)


    Dim sTemp, vItem, sTabs, sValue


    If gsWGShowType <> "" Then
        WGDisplayGridWithoutPage = False
        Exit Function
    End If

    ' Each emitted line is indented by giWGLeftTabCount tab characters. For example, a count of 2
    ' prefixes every line with two tabs.
    sTabs = New String(vbTab, giWGLeftTabCount)
    ' Start Table
    sTemp = sTabs & "<table width=""" & sTableWidth & _
            """ border=""1"" borderColorDark=""#ffffff"" bordercolorlight=""" & gsBorderColor & """ class=""" & sTableClass & """ cellPadding=""1"" cellSpacing=""0"" align=""center"">" & vbCrLf
    Response.Write(sTemp)


    sTemp = sTabs & vbTab & "<tr align=""center"" class=""" & gsHeaderClass & """ valign=""bottom"" height=22>" & vbCrLf
    Response.Write(sTemp)

    ' Show the header line -- Headers
    For Each vItem In garrWGColumn
        ' Entries of garrWGColumn that are not arrays are skipped everywhere. For array entries,
        ' index 4 is written as the cell width and indexes 2 and 3 go to WGShowHeaderSort along
        ' with the current order.
        If IsArray(vItem) Then
            sTemp = sTabs & vbTab & "<td width='" & vItem(4) & "' align=center noWrap >" & _
                     WGShowHeaderSort(gsWGOrderBy, vItem(2), vItem(3)) & "</TD>" & vbCrLf
            Response.Write(sTemp)
        End If
    Next
    sTemp = sTabs & vbTab & "</tr>" & vbCrLf
    Response.Write(sTemp)

    ' The hidden "ob" field carries the current order back on the next post. Appending "" turns a
    ' Null order into an empty string before encoding.
    sTemp = sTabs & "<input type=""hidden"" name=""ob"" id=""ob"" value=""" & HttpUtility.HtmlEncode(gsWGOrderBy & "") & """>" & vbCrLf
    Response.Write(sTemp)

    ' The sb(sort) script stores the chosen order in "ob" and submits the named form. It is only
    ' emitted when gsWGFormName is given.
    If gsWGFormName <> "" Then
        sTemp = ""
        sTemp = sTemp & sTabs & "<script language=javascript>" & vbCrLf
        sTemp = sTemp & sTabs & vbTab & "function sb(sort) {" & gsWGFormName & ".item('ob').value = sort;" & gsWGFormName & ".submit();}" & vbCrLf
        sTemp = sTemp & sTabs & "</script>" & vbCrLf
        Response.Write(sTemp)
    End If
    ' Add an empty record if there is no any record
    If (goWGRecordSet.Eof) Then
        sTemp = ""
        sTemp = sTemp & sTabs & vbTab & "<tr align=""center"" height=40>" & vbCrLf
        ' The colspan counts every slot of garrWGColumn, including non-array ones. For example,
        ' UBound 4 gives colspan 5.
        sTemp = sTemp & sTabs & vbTab & vbTab & "<td colspan=""" & UBound(garrWGColumn) + 1 & """><font color=red>" & utils.getRes("plan_res", "scNO_RECORD") & "</font></td>" & vbCrLf

        sTemp = sTemp & sTabs & vbTab & "</tr>" & vbCrLf
        ' The no-record row is only written when bSum is False. With bSum set, the totals row
        ' below is written instead.
        If bSum = False Then
            Response.Write(sTemp)
        End If
    Else
        ' Show the data from the record set
        For giWGTRCount = 1 To giWGTotalSize + 1
            ' The loop runs giWGTotalSize + 1 times but writes nothing once the recordset is at
            ' Eof, so at most that many rows appear. giWGTRCount is the shared row counter.
            If Not goWGRecordSet.Eof Then
                ' Even counts get the alternating class. Each row id is gsWGTableID followed by
                ' the count, e.g. "grid" and 2 give grid2. Restore_bg receives the class to put
                ' back on mouse-out.
                If giWGTRCount Mod 2 = 0 Then
                    sTemp = sTabs & vbTab & "<tr align=""center"" class=""" & gsAlternatingItemClass & """ id=" & gsWGTableID & giWGTRCount & _
                            " OnMouseOver=""Hightlight_bg('" & gsWGTableID & giWGTRCount & "')"" OnMouseOut=""Restore_bg('" & gsWGTableID & giWGTRCount & "','" & gsAlternatingItemClass & "')"">" & vbCrLf

                Else
                    sTemp = sTabs & vbTab & "<tr align=""center"" id=" & gsWGTableID & giWGTRCount & _
                           " OnMouseOver=""Hightlight_bg('" & gsWGTableID & giWGTRCount & "')"" OnMouseOut=""Restore_bg('" & gsWGTableID & giWGTRCount & "','')"">" & vbCrLf
                End If
                Response.Write(sTemp)
                For Each vItem In garrWGColumn
                    If IsArray(vItem) Then
                        ' False asks WGGetShowValue for the row value. An empty or Null value
                        ' becomes &nbsp; so the cell still renders. Index 5 is the alignment and
                        ' index 6 is written as extra cell attributes.
                        sValue = WGGetShowValue(goWGRecordSet, vItem, False)
                        If sValue & "" = "" Then sValue = " &nbsp;"
                        sTemp = sTabs & vbTab & "<td align='" & vItem(5) & "' " & vItem(6) & ">" & sValue & "</TD>" & vbCrLf
                        Response.Write(sTemp)
                    End If
                Next
                sTemp = sTabs & vbTab & "</tr>" & vbCrLf
                Response.Write(sTemp)
                ' After the loop, the recordset is left just past the last written row, which is
                ' the position the totals row reads from.
                goWGRecordSet.MoveNext()
            End If
        Next
    End If
    ' Show the total data
    If bSum = True Then
        sTemp = sTabs & vbTab & "<tr align=""center"">" & vbCrLf
        Response.Write(sTemp)
        For Each vItem In garrWGColumn
            If IsArray(vItem) Then
                ' True asks WGGetShowValue for the summary value of the column, read at the
                ' recordset's current position.
                sValue = WGGetShowValue(goWGRecordSet, vItem, True)
                If sValue & "" = "" Then sValue = " &nbsp;"
                sTemp = sTabs & vbTab & "<td align='" & vItem(5) & "' " & vItem(6) & "><B>" & sValue & "</B></TD>" & vbCrLf
                Response.Write(sTemp)
            End If
        Next
        sTemp = sTabs & vbTab & "</tr>" & vbCrLf
        Response.Write(sTemp)
    End If
    sTemp = sTabs & "</table>" & vbCrLf
    Response.Write(sTemp)
    ' True tells the caller the table was written.
    WGDisplayGridWithoutPage = True
End Function
''' <summary>
''' Sends the whole recordset as a downloadable text file, but only when gsWGShowType is "CSV";
''' otherwise it returns False. Buffered output and headers are cleared first, so only the file
''' reaches the client.
''' </summary>
Function WGDisplayCSV(Optional ByVal bSummary = False)

    Dim iItemCount
    Dim sLine
    Dim vItem
    Dim sName
    If gsWGShowType <> "CSV" Then
        WGDisplayCSV = False
        Exit Function
    End If


    ' Output HTTP Header
    Response.Clear()
    Response.ClearContent()
    Response.ClearHeaders()

    ' A csv_format of TAB or empty sends plain octet-stream. Any other format picks the encoding
    ' from utils.gLang: code page 936, 932 or 950, with 1250 as the fallback.
    If (UCase(utils.getConfigInfo("csv_format") & "") = "TAB") Or (UCase(utils.getConfigInfo("csv_format") & "") = "") Then
        Response.ContentType = "application/octet-stream"
    Else
        Select Case utils.gLang()
            Case "res_936"
                Response.ContentType = "application/octet-stream;charset=gb2312"
                Response.Charset = "gb2312"
                Response.ContentEncoding = System.Text.Encoding.GetEncoding(936)
            Case "res_932"
                Response.ContentType = "application/octet-stream;charset=shift-jis"
                Response.Charset = "shift-jis"
                Response.ContentEncoding = System.Text.Encoding.GetEncoding(932)
            Case "res_950"
                Response.ContentType = "application/octet-stream;charset=big5"
                Response.Charset = "big5"
                Response.ContentEncoding = System.Text.Encoding.GetEncoding(950)
            Case Else
                Response.ContentType = "application/octet-stream"
                Response.ContentEncoding = System.Text.Encoding.GetEncoding(1250)

        End Select
    End If
    ' The file name is taken from the script name. For example, "/app/report[2].aspx" becomes
    ' "report[2].aspx", then "report[2]" at the first dot, then "report" at the bracket. An empty
    ' result becomes "unknown".
    sName = Request.ServerVariables("SCRIPT_NAME")
    sName = Mid(sName, InStrRev(sName, "/") + 1)
    If InStr(sName, ".") > 0 Then
        sName = Left(sName, InStr(sName, ".") - 1)
    End If
    If InStr(sName, "[") > 0 Then
        sName = Trim(Left(sName, InStr(sName, "[") - 1))
    End If
    If sName = "" Then sName = "unknown"

    If (UCase(utils.getConfigInfo("csv_format") & "") = "TAB") Or (UCase(utils.getConfigInfo("csv_format") & "") = "") Then
        ' TAB or empty format gives a .txt name; other formats give .csv. This matches the
        ' content-type choice above.
        Response.AddHeader("Content-Disposition", "attachment;filename=""" & sName & ".txt""")
    Else
        Response.AddHeader("Content-Disposition", "attachment;filename=""" & sName & ".csv""")
    End If
    sLine = ""
    ' Only columns whose index 0 is non-empty are exported. iItemCount puts gsWGCSVSplit before
    ' every cell after the first, so no separator leads or trails.
    iItemCount = 1
    For Each vItem In garrWGColumn
        If IsArray(vItem) Then
            If vItem(0) <> "" Then    ' Check the if display the column or not
                If iItemCount > 1 Then sLine = sLine & gsWGCSVSplit
                ' Header text at index 3 is converted from HTML to plain text before CsvCell.
                sLine = sLine & CsvCell(utils.ConvertHTML2Text(vItem(3)))
                iItemCount = iItemCount + 1
            End If
        End If
    Next
    Response.Write(sLine)
    Response.Write(vbCrLf)

    ' Unlike the HTML grid, this loop has no page limit and reads until Eof. giWGTRCount ends as
    ' the number of data rows written.
    giWGTRCount = 0
    While Not goWGRecordSet.EOF
        giWGTRCount = giWGTRCount + 1
        sLine = ""
        iItemCount = 1
        For Each vItem In garrWGColumn
            If IsArray(vItem) Then
                If vItem(0) <> "" Then    ' Check the if display the column or not
                    If iItemCount > 1 Then sLine = sLine & gsWGCSVSplit
                    sLine = sLine & CsvCell(WGGetShowValue(goWGRecordSet, vItem, False))
                    iItemCount = iItemCount + 1
                End If
            End If
        Next
        Response.Write(sLine)
        Response.Write(vbCrLf)
        goWGRecordSet.MoveNext()
    End While
    ' The summary line is read after the loop, with the recordset already at Eof.
    If bSummary Then

        sLine = ""
        iItemCount = 1
        For Each vItem In garrWGColumn
            If IsArray(vItem) Then
                If vItem(0) <> "" Then    ' Check the if display the column or not
                    If iItemCount > 1 Then sLine = sLine & gsWGCSVSplit
                    sLine = sLine & CsvCell(WGGetShowValue(goWGRecordSet, vItem, True))
                    iItemCount = iItemCount + 1
                End If
            End If
        Next
        Response.Write(sLine)
        Response.Write(vbCrLf)
    End If
    WGDisplayCSV = True
End Function

' The list pages make their grid with New: ASP.NET never serves it, so it writes to the request being served.
Shadows ReadOnly Property Response As HttpResponse
    Get
        Return HttpContext.Current.Response
    End Get
End Property
''' <summary>
''' Like Response, Request comes from the current HttpContext, so the SCRIPT_NAME lookup in
''' WGDisplayCSV reads the request being served.
''' </summary>
Shadows ReadOnly Property Request As HttpRequest
    Get
        Return HttpContext.Current.Request
    End Get
End Property
End Class
