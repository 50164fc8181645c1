' Renders a grid's bound recordset as a complete standalone HTML table and turns single field
' values into display text for that export and for other show types. WGDisplayHTML writes the
' header row from the column definitions and then one row per record, calling WGGetShowValue for
' each cell. The shared globals gsWGShowType, garrWGColumn, goWGRecordSet and goWGHost must be set
' up first. gsWGShowType decides the form of each value: raw text for "CSV", encoded HTML
' otherwise, with a non-breaking-space filler only when it is empty.
Imports System.Web

Partial Public Class GridPage

    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns False and writes nothing unless the show type is "HTML". Otherwise it streams the
    ''' page to the response and returns True. The recordset is read forward from its current
    ''' position and is left at EOF.
    ''' </summary>
    Public Function WGDisplayHTML()
        'Notes: writes the list as an HTML table

        If gsWGShowType <> "HTML" Then
            WGDisplayHTML = False
        Else

            Dim sTmp, sColumn, sShow
            sTmp = "<html><head><!--" & vbCrLf
            sTmp = sTmp & "SELDENIX html source generate" & vbCrLf
            sTmp = sTmp & "Version " & getConfigInfo("dbversion") & vbCrLf
            sTmp = sTmp & "Date: " & Now & vbCrLf
            sTmp = sTmp & "www.vendor.example" & vbCrLf
            sTmp = sTmp & "support@vendor.example" & vbCrLf
            sTmp = sTmp & "-->" & vbCrLf
            sTmp = sTmp & "<meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"">" & vbCrLf
            sTmp = sTmp & "<title>" & getWindowTitle("") & "</title></head>" & vbCrLf
            sTmp = sTmp & "<body>" & vbCrLf
            sTmp = sTmp & "<TABLE border=1 cellpadding=0 cellspacing=0>" & vbCrLf

            sTmp = sTmp & "<TR>"
            ' Each column entry is an array: index 0 is the field name, 1 the field type and 3 the
            ' header caption. Entries with an empty field name are skipped here and in the row
            ' loop, so headers and cells stay aligned.
            For Each sColumn In garrWGColumn
                If IsArray(sColumn) Then
                    If sColumn(0) <> "" Then
                        ' The caption may contain markup, so it is reduced to text first and then
                        ' encoded for the table cell.
                        sTmp = sTmp & "<TD>" & HtmlEncode(ConvertHTML2Text(sColumn(3))) & "</TD>"
                    End If
                End If
            Next
            sTmp = sTmp & "</TR>"
            ' The header row is written and sTmp is reset for each record, so only one row is held
            ' in the string at a time.
            HttpContext.Current.Response.Write(sTmp)
            HttpContext.Current.Response.Write(vbCrLf)

            ' giWGTRCount ends as the number of data rows written. For example, a recordset with 3
            ' remaining records gives 3.
            giWGTRCount = 0
            While Not goWGRecordSet.EOF
                giWGTRCount = giWGTRCount + 1
                sTmp = "<TR>"

                For Each sColumn In garrWGColumn
                    If IsArray(sColumn) Then
                        If sColumn(0) <> "" Then
                            sShow = WGGetShowValue(goWGRecordSet, sColumn, False)
                            ' Empty values get a space filler so the bordered cell still renders.
                            If (sShow & "") = "" Then
                                sTmp = sTmp & "<TD> &nbsp;</TD>"
                            Else
                                sTmp = sTmp & "<TD>" & sShow & "</TD>"
                            End If
                        End If
                    End If
                Next
                sTmp = sTmp & "</TR>"
                HttpContext.Current.Response.Write(sTmp)
                HttpContext.Current.Response.Write(vbCrLf)
                ' Without this advance the loop would never reach EOF.
                goWGRecordSet.MoveNext()
            End While
            sTmp = "</TABLE></body></html>"
            HttpContext.Current.Response.Write(sTmp)
            HttpContext.Current.Response.Write(vbCrLf)

            WGDisplayHTML = True
        End If
    End Function

    ''' <summary>
    ''' Produces the display string for one column of the current record. An empty field name gives
    ''' " &amp;nbsp;". A summary request is passed to goWGHost. Otherwise the field type chooses a
    ''' lookup or formatting rule.
    ''' </summary>
    Public Function WGGetShowValue(ByRef oRecordSet, ByRef aColumn, Optional ByVal bSummary = False)

        Dim sFieldType, sValue, sResult, sSQL, aTmp, lTmp
        Dim sFieldName, sTmpShowFieldName, sTmpValueFieldName, sMsgContent
        Dim sDispValue

        sFieldName = aColumn(0) & ""
        sFieldType = aColumn(1) & ""

        If sFieldName = "" Then
            sDispValue = " &nbsp;"
        ElseIf bSummary Then
            sDispValue = goWGHost.getTdFieldValue(aColumn, bSummary)
        Else

            Select Case sFieldType
                Case "user"
                    ' The stored value is an identifier; getUserValue maps it to the "uname"
                    ' value, which is then shown.
                    sValue = oRecordSet(sFieldName).Value.ToString()
                    sResult = WGTextToHtml(getUserValue(sValue, "uname"))

                Case "msguser"
                    ' This case needs a host object. Without one, a message naming WGBindRecordSet
                    ' is written and the response is ended, which stops the page.
                    If Not goWGHost Is Nothing Then
                        ' The host fills sValue, the two field names and the message content
                        ' through the ByRef arguments.
                        Call goWGHost.WGGetMessageContent(aColumn, sValue, sTmpShowFieldName, sTmpValueFieldName, sMsgContent)
                        ' Any export show type gets the plain user name. Only the interactive grid
                        ' (empty show type) builds the send-message link.
                        If gsWGShowType <> "" Then
                            sResult = WGTextToHtml(getUserValue(sValue, "uname"))
                        ElseIf (sValue & "") = "" Then
                            sResult = ""
                        Else
                            ' Each parameter is URL-encoded and then escaped for a JavaScript
                            ' string, because it sits inside a quoted openwin call within an
                            ' onclick attribute.
                            sResult = "<a href='#' onclick=""openwin('../personal/message_send.aspx?t=" & _
                                    SJScriptStrEnc(SUrlEnc(sTmpShowFieldName)) & _
                                    "&c=" & _
                                    SJScriptStrEnc(SUrlEnc(sTmpValueFieldName)) & _
                                    "&r=" & _
                                    SJScriptStrEnc(SUrlEnc(sValue)) & _
                                    "&l=" & _
                                    SJScriptStrEnc(SUrlEnc(sMsgContent)) & _
                                    "','SendMessage','640','480');"">" & _
                                    WGTextToHtml(getUserValue(sValue, "uname")) & _
                                    "</a>"
                        End If
                    Else
                        HttpContext.Current.Response.Write("the goWGHost is nothing,please call WGBindRecordSet(ByVal oRecordSet, ByVal sRecordSet, ByVal sFormName, ByVal sPathRoot, ByVal lTotalSize, ByRef oHost)")
                        HttpContext.Current.Response.End()
                    End If

                Case "proj"
                    sValue = oRecordSet(sFieldName).Value.ToString()
                    sResult = WGTextToHtml(getProjValue(sValue, "pname"))

                Case "pmod"
                    sValue = oRecordSet(sFieldName).Value.ToString()
                    ' Module and version lookups also read the record's "pguid" column, so the
                    ' recordset must include it.
                    sResult = WGTextToHtml(getProjModValue(oRecordSet("pguid").Value.ToString & "", sValue, "mcd"))
                Case "pver"
                    sValue = oRecordSet(sFieldName).Value.ToString()
                    sResult = WGTextToHtml(getProjVerValue(oRecordSet("pguid").Value.ToString & "", sValue, "pvname"))

                Case "callb"
                    ' The host computes this cell. goWGHost is dereferenced here without a Nothing
                    ' check.
                    sResult = goWGHost.getTdFieldValue(aColumn)

                Case "bugr"
                    sValue = oRecordSet(sFieldName).Value.ToString()

                    ' Single quotes are doubled so the value stays inside the SQL literal; for
                    ' example O'Neil becomes O''Neil. The same pattern applies to the chkr, reqr
                    ' and cust cases.
                    sSQL = "select bugrcd from bugr where gguid='" & Replace(sValue, "'", "''") & "'"
                    lTmp = ""
                    ' OpenDbRst fills aTmp through its ByRef argument. No matching row leaves aTmp
                    ' at EOF, which gives an empty result.
                    Call OpenDbRst(lTmp, sSQL, aTmp, False)
                    If aTmp.EOF Then
                        sResult = ""
                    Else
                        sResult = WGTextToHtml(aTmp("bugrcd").Value.ToString() & "")
                    End If
                    aTmp = Nothing

                Case "chkr"
                    sValue = oRecordSet(sFieldName).Value.ToString()
                    sSQL = "select chkrcd from chkr where gguid='" & Replace(sValue, "'", "''") & "'"
                    lTmp = ""
                    Call OpenDbRst(lTmp, sSQL, aTmp, False)
                    If aTmp.EOF Then
                        sResult = ""
                    Else
                        sResult = WGTextToHtml(aTmp("chkrcd").Value.ToString())
                    End If
                    aTmp = Nothing

                Case "reqr"
                    sValue = oRecordSet(sFieldName).Value.ToString()

                    sSQL = "select reqrcd from reqr where gguid='" & Replace(sValue, "'", "''") & "'"
                    lTmp = ""
                    Call OpenDbRst(lTmp, sSQL, aTmp, False)
                    If aTmp.EOF Then
                        sResult = ""
                    Else
                        sResult = WGTextToHtml(aTmp("reqrcd").Value.ToString())
                    End If
                    aTmp = Nothing

                Case "cust"
                    sValue = oRecordSet(sFieldName).Value.ToString()

                    sSQL = "select custcd from cust where gguid='" & Replace(sValue, "'", "''") & "'"
                    lTmp = ""
                    Call OpenDbRst(lTmp, sSQL, aTmp, False)
                    If aTmp.EOF Then
                        sResult = ""
                    Else
                        sResult = WGTextToHtml(aTmp("custcd").Value.ToString())
                    End If
                    aTmp = Nothing

                Case "decode"
                    sValue = oRecordSet(sFieldName).Value.ToString()

                    ' The converted value is turned into plain text for CSV and into HTML for any
                    ' other show type.
                    sResult = DordatraDecode(sValue)
                    If gsWGShowType = "CSV" Then
                        sResult = ConvertHTML2Text(sResult)
                    Else
                        sResult = ConvertText2HTML2(sResult)
                    End If
                Case "encode"
                    sValue = oRecordSet(sFieldName).Value.ToString()

                    sResult = DordatraEncode(sValue)
                    If gsWGShowType = "CSV" Then
                        sResult = ConvertHTML2Text(sResult)
                    Else
                        sResult = ConvertText2HTML2(sResult)
                    End If
                Case Else
                    ' A field type such as "info:status" passes "status" (the text after the
                    ' five-character prefix) and the value to getCollInfo. That result is used
                    ' unencoded.
                    If Left(sFieldType, 5) = "info:" Then
                        sValue = oRecordSet(sFieldName).Value.ToString()

                        sFieldType = Mid(sFieldType, 6)
                        sResult = getCollInfo(sFieldType, sValue, "")
                    Else
                        ' Default case: the raw column value, converted to text for CSV or to HTML
                        ' otherwise. Appending "" keeps the result a string.
                        sResult = oRecordSet(sFieldName).Value.ToString() & ""
                        If gsWGShowType = "CSV" Then
                            sResult = ConvertHTML2Text(sResult)
                        Else
                            sResult = ConvertText2HTML2(sResult)
                        End If
                    End If
            End Select

            ' The filler applies only when the show type is empty, so exports receive genuinely
            ' empty strings.
            If gsWGShowType = "" And (sResult & "") = "" Then
                sResult = " &nbsp;"
            End If
            sDispValue = sResult
        End If

        WGGetShowValue = sDispValue
    End Function

    ''' <summary>
    ''' CSV output keeps the text as is. Every other show type gets it HTML-encoded, with ""
    ''' appended so a Nothing value becomes an empty string before encoding.
    ''' </summary>
    Private Function WGTextToHtml(ByVal sText)
        If gsWGShowType = "CSV" Then
            WGTextToHtml = sText
        Else
            WGTextToHtml = HtmlEncode(sText & "")
        End If
    End Function

End Class
