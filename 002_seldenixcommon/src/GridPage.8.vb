' Builds HTML and JavaScript fragments for a grid page and registers user-defined fields with the
' grid. The detail form and the page-number check return their markup as strings, while the
' popup-menu helpers write straight to the current response. The user-defined field helpers read
' records from getProjUdfList and pass them on to WGAddColumn2 or WGAddSearch. The last two
' functions escape text for a SQL LIKE prefix match.
Imports System.Data.Odbc
Imports System.Web.HttpContext

Partial Public Class GridPage
    Inherits System.Web.UI.Page

    '20070423
    Function WGWriteShowDetail2(ByVal sName, ByVal sAction)
        Dim sReturn
        sReturn = "<FORM name=FrmShowDetail id=FrmShowDetail" & sName & " action='" & sAction & "' method=post>" & vbCrLf
        sReturn = sReturn & "<input type=hidden name=recnum value=''>" & vbCrLf
        If getUserValue(getLoginInfo("gguid"), "proppopup") = "Y" Then
            sReturn = sReturn & "<input type=hidden name=url value="""">" & vbCrLf
        Else
            Dim s
            ' For example, "/a.aspx" with query "x=1" gives "/a.aspx?x=1&", and with no query
            ' gives "/a.aspx?".
            s = System.Web.HttpContext.Current.Request.ServerVariables("URL").ToString & "?" & System.Web.HttpContext.Current.Request.QueryString.ToString
            If System.Web.HttpContext.Current.Request.QueryString.ToString <> "" Then
                s = s & "&"
            End If
            If System.Web.HttpContext.Current.Request.ServerVariables("REQUEST_METHOD") = "POST" Then
            End If
            ' The URL is encoded with SInputEnc before it is placed inside the quoted value
            ' attribute.
            sReturn = sReturn & "<input type=hidden name=url value=""" & SInputEnc(s) & """>"

        End If
        sReturn = sReturn & "<input type=hidden name=""" & sName & """ id=""" & sName & """ value=''>" & vbCrLf
        sReturn = sReturn & "</FORM>" & vbCrLf
        sReturn = sReturn & "<SCRIPT language=javascript>" & vbCrLf
        sReturn = sReturn & "function showdetail" & sName & "(sGuid) {" & vbCrLf
        ' The same proppopup test is repeated here so that the script's target matches the url
        ' field written above.
        If getUserValue(getLoginInfo("gguid"), "proppopup") = "Y" Then
            sReturn = sReturn & vbTab & "openwin('','" & sName & "Detail','880','600');" & vbCrLf
            sReturn = sReturn & vbTab & "FrmShowDetail" & sName & ".target='" & sName & "Detail';" & vbCrLf
        Else
            sReturn = sReturn & vbTab & "FrmShowDetail" & sName & ".target=""""" & vbCrLf
        End If

        ' The script reaches the form by its id and the field by sName, so sName must be usable as
        ' a JavaScript identifier.
        sReturn = sReturn & vbTab & "FrmShowDetail" & sName & "." & sName & ".value=sGuid;" & vbCrLf
        sReturn = sReturn & vbTab & "FrmShowDetail" & sName & ".submit();" & vbCrLf
        sReturn = sReturn & "}" & vbCrLf
        sReturn = sReturn & "</SCRIPT>" & vbCrLf
        WGWriteShowDetail2 = sReturn
    End Function

    ''' <summary>
    ''' Returns bare statements that contain "return false", so the caller must place them inside a
    ''' JavaScript function body. They reject a pn value that is not an integer, or that is below 1.
    ''' An empty strForm gives an empty string.
    ''' </summary>
    Function WGWriteFormSubmitScript(ByVal strForm)
        Dim sReturn = ""
        If strForm <> "" Then
            sReturn = sReturn & vbTab & vbTab & "if(isInteger(document." & strForm & ".pn.value)!=true)" & vbCrLf
            sReturn = sReturn & vbTab & vbTab & "{" & vbCrLf
            sReturn = sReturn & vbTab & vbTab & vbTab & "alert('" & getRes("pub_res", "ptMsgPageError") & "');" & vbCrLf
            sReturn = sReturn & vbTab & vbTab & vbTab & "document." & strForm & ".pn.focus();" & vbCrLf
            sReturn = sReturn & vbTab & vbTab & vbTab & "return false; " & vbCrLf
            sReturn = sReturn & vbTab & vbTab & "}" & vbCrLf
            ' For example, "0" passes isInteger but parseInt gives 0, so the value is rejected
            ' here.
            sReturn = sReturn & vbTab & vbTab & "if(parseInt(document." & strForm & ".pn.value)<1)" & vbCrLf
            sReturn = sReturn & vbTab & vbTab & "{" & vbCrLf
            sReturn = sReturn & vbTab & vbTab & vbTab & "alert('" & getRes("pub_res", "ptMsgPageError") & "');" & vbCrLf
            sReturn = sReturn & vbTab & vbTab & vbTab & "document." & strForm & ".pn.focus();" & vbCrLf
            sReturn = sReturn & vbTab & vbTab & vbTab & "return false; " & vbCrLf
            sReturn = sReturn & vbTab & vbTab & "}" & vbCrLf
        End If
        WGWriteFormSubmitScript = sReturn
    End Function

    Function WGClear()
        ' Drops the page's shared goWGRecordSet reference.
        goWGRecordSet = Nothing
    End Function
    ''' <summary>
    ''' Walks the records from getProjUdfList, where index 4 is the column, 5 the type, 7 the
    ''' control type and 11 the grid-show flag. Each record flagged Y is added as a 5% wide,
    ''' centred, no-wrap column on sTable.column.
    ''' </summary>
    Function WGAddUDFColumns(ByVal sPGuid, ByVal sTable, ByVal sObjType, Optional ByVal sIfList = "")
        Dim I = 0
        Dim sReturn = ""
        Dim arrProjUdfList
        arrProjUdfList = getProjUdfList(sPGuid, sObjType)
        If IsArray(arrProjUdfList) Then
            Dim arrRecord, sColumn, sType, sIfGridShow
            For Each arrRecord In arrProjUdfList
                If IsArray(arrRecord) Then
                    sColumn = arrRecord(4)
                    sType = arrRecord(5)
                    sIfGridShow = UCase(arrRecord(11))
                    Dim sControlType, ArrSplitType, MapName
                    sControlType = UCase(arrRecord(7))
                    ' For example, a control type of "checkbox_x" becomes "CHECKBOX_X", and its
                    ' first part "CHECKBOX" gives the column the "info:WHETHER" caption.
                    ArrSplitType = Split(sControlType, "_")
                    MapName = UCase(ArrSplitType(0))

                    If sIfGridShow = "Y" Then
                        If MapName = "CHECKBOX" Then
                            WGAddColumn2(sColumn, "info:WHETHER", sTable & "." & sColumn, sType, "5%", "center", "noWrap", sIfList)
                        Else
                            WGAddColumn2(sColumn, "", sTable & "." & sColumn, sType, "5%", "center", "noWrap", sIfList)
                        End If
                    End If
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Adds grid search conditions for user-defined fields whose index 11 flag is Y. The values
    ''' come from the objEdit controls named "DORDATRA" plus the column.
    ''' </summary>
    Function WGAddUDFSearchs(ByVal sPGuid, ByVal sObjType, ByRef objEdit)
        Dim I = 0
        Dim sIfQueryCriteria
        Dim sColumn
        Dim sReturn = ""
        Dim arrProjUdfList
        arrProjUdfList = getProjUdfList(sPGuid, sObjType)
        If IsArray(arrProjUdfList) Then
            Dim arrRecord
            For Each arrRecord In arrProjUdfList
                If IsArray(arrRecord) Then
                    sColumn = arrRecord(4)
                    sIfQueryCriteria = UCase(arrRecord(11))
                    If sIfQueryCriteria = "Y" Then
                        Select Case arrRecord(7)
                            Case "UCONTROL_DATE"
                                ' A date field filters only when its tag is Y, and then Value and
                                ' Value2 become the lower and upper bounds.
                                If objEdit.WEGetControlValue("DORDATRA" & sColumn, objEdit.giWETag) = "Y" Then
                                    WGAddSearch(sColumn, "minstrdate", objEdit.WEGetControlValue("DORDATRA" & sColumn, objEdit.giWEValue), "")
                                    WGAddSearch(sColumn, "maxstrdate", objEdit.WEGetControlValue("DORDATRA" & sColumn, objEdit.giWEValue2), "")
                                End If
                            Case Else
                                ' Any other control type adds an nlike condition with the
                                ' control's value.
                                WGAddSearch(sColumn, "nlike", objEdit.WEGetControlValue("DORDATRA" & sColumn, objEdit.giWEValue), "")
                        End Select
                    End If
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Writes straight to the response, so the order of calls sets the menu layout. Here sUrl sits
    ''' in a single-quoted onmousedown, while AddPopMenuElement uses double quotes, so the script
    ''' passed in must suit that quoting.
    ''' </summary>
    Function AddPopMenuTopElement(ByVal sID As String, ByVal sUrl As String, ByVal sCaption As String)
        System.Web.HttpContext.Current.Response.Write(" <DIV  id='" & sID & "' " + "style = 'position:relative;FONT-WEIGHT: bolder; top:0; left:0; background:ButtonFace;color=black; border:1px solid black; border-Bottom:0px solid #cccccc; border-top: 1px solid white; border-left:0px solid white; height:20px; font-family:verdana; padding:2px; padding-left:10px; font-size:8pt; cursor:hand' " + _
                "onmouseover = ""this.style.background='HighLight'; this.style.color='white';"" " + _
                "onmouseout = ""this.style.background='ButtonFace'; this.style.color='black';"" " + _
                "onmousedown='" & sUrl & "'>" & sCaption & "</DIV>")
    End Function

    Function AddPopMenuElement(ByVal sID As String, ByVal sUrl As String, ByVal sCaption As String)
        System.Web.HttpContext.Current.Response.Write("<DIV  id='" & sID & "' name='" & sID & "' " + _
                  "style = 'position:relative; top:0; left:0; background:ButtonFace; border:1px solid black; border-Bottom:0px solid #cccccc; border-top: 0px solid;  border-left:0px solid white; height:20px; color:black; font-family:verdana; padding:2px; padding-left:10px; font-size:8pt; cursor:hand' " + _
                  "onmouseover = ""this.style.background='HighLight'; this.style.color='white';"" " + _
                  "onmouseout = ""this.style.background='ButtonFace'; this.style.color='black';"" " + _
                  "onmousedown=""" & sUrl & """ >" & sCaption & "</DIV>")

    End Function
    Function AddPopMenuLine()
        ' A 1-pixel shadow row over a 1-pixel highlight row draws a separator.
        System.Web.HttpContext.Current.Response.Write("<TABLE border=0 cellpadding=0 cellspacing=0 width=100% height=2><tr><td height=1 bgcolor=buttonshadow></td></tr><tr><td height=1 bgcolor=buttonhighlight></td></tr></TABLE>")
    End Function


    ''' <summary>
    ''' Doubles single quotes, escapes the LIKE wildcards, appends %, and then applies SWCharEnc.
    ''' For example, "a_b'c" becomes "a[_]b''c%" before SWCharEnc.
    ''' </summary>
    Function SWSQLRightLikeEnc(ByVal s)
        s = DealNull(s)
        s = Replace(s, "'", "''")
        s = SSQLRightLikeEncWithoutQuote(s)
        s = SWCharEnc(s)
        SWSQLRightLikeEnc = s
    End Function

    Function SSQLRightLikeEncWithoutQuote(ByVal s)
        s = DealNull(s)
        ' The "[" is replaced first; otherwise the brackets added for %, _ and ^ would be escaped
        ' again. For example, "50%" gives "50[%]", not "50[[]%]".
        s = Replace(s, "[", "[[]")
        s = Replace(s, "%", "[%]")
        s = Replace(s, "_", "[_]")
        s = Replace(s, "^", "[^]")
        ' The trailing % makes the pattern match any value that starts with the input.
        s = s + "%"
        SSQLRightLikeEncWithoutQuote = s
    End Function


End Class
