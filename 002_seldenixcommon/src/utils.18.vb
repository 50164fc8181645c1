Option Strict Off
Option Explicit On 

Imports System.Web
Partial Public Module utils

#Region "format"
    ''' <summary>
    ''' Picks the decimal count from the digits after the last "." in the input text: "12.345" has 3
    ''' and gets 2 decimals, "12.5" gets 1, and "12" gets 0. The -2 arguments keep the default
    ''' leading-digit, parentheses and grouping settings. Empty input gives "&amp;nbsp;" so that a
    ''' table cell still renders.
    ''' </summary>
    Public Function SFormatCurrency(ByVal curMoney)
        If curMoney & "" = "" Then
            SFormatCurrency = "&nbsp;"
        ElseIf InStrRev(curMoney & "", ".") > 0 And Len(curMoney & "") - InStrRev(curMoney & "", ".") > 1 Then
            SFormatCurrency = FormatNumber(curMoney, 2, -2, -2, -2)
        ElseIf InStrRev(curMoney & "", ".") > 0 And Len(curMoney & "") - InStrRev(curMoney & "", ".") = 1 Then
            SFormatCurrency = FormatNumber(curMoney, 1, -2, -2, -2)
        Else
            SFormatCurrency = FormatNumber(curMoney, 0, -2, -2, -2)
        End If
        ' This guard covers the case where FormatNumber itself returns an empty string.
        If SFormatCurrency = "" Then SFormatCurrency = "&nbsp;"
    End Function
    Public Function SFormatPercent(ByVal dblNumber)
        ' The -1 asks for the default number of decimal places; the other settings also stay at
        ' their defaults.
        SFormatPercent = FormatPercent(dblNumber, -1, -2, -2, -2)
    End Function
    Public Function SFormatDate(ByVal dtDate)
        ' Format 2 is the short date form of the current culture.
        SFormatDate = FormatDateTime(dtDate, 2)
    End Function
    Public Function SFormatTime(ByVal tmTime)
        ' Format 4 is the 24-hour short time form (hours and minutes).
        SFormatTime = FormatDateTime(tmTime, 4)
    End Function
#End Region

#Region "html , sql string encoding"
    Public Function HtmlEncode(ByVal s)
        Dim tmpstr
        tmpstr = DealNull(s)
        ' "&" must be replaced first; otherwise the "&" in the entities added below would be
        ' encoded a second time.
        tmpstr = Replace(tmpstr, "&", "&amp;")
        tmpstr = Replace(tmpstr, Chr(34), "&quot;")
        tmpstr = Replace(tmpstr, "<", "&lt;")
        tmpstr = Replace(tmpstr, ">", "&gt;")
        tmpstr = Replace(tmpstr, "'", "&#39;")
        HtmlEncode = tmpstr
    End Function

    ''' <summary>
    ''' Encodes only double and single quotes, so the text can sit inside a quoted HTML attribute
    ''' value; "&lt;", "&gt;" and "&amp;" are left as they are.
    ''' </summary>
    Public Function SInputEnc(ByVal s)
        Dim tmpstr
        tmpstr = DealNull(s)
        tmpstr = Replace(tmpstr, Chr(34), "&quot;")
        tmpstr = Replace(tmpstr, "'", "&#39;")
        SInputEnc = tmpstr
    End Function
    Public Function SUrlEnc(ByVal s)
        Dim tmpstr
        tmpstr = DealNull(s)
        tmpstr = _
            HttpContext.Current.Server.UrlEncode(tmpstr)
        SUrlEnc = tmpstr
    End Function
    ''' <summary>
    ''' Doubles each single quote, then wraps the result in quotes, giving a complete SQL string
    ''' literal: O'Neil becomes 'O''Neil'.
    ''' </summary>
    Public Function SqlEncode(ByVal s)
        SqlEncode = SCharEnc(Replace(DealNull(s), "'", "''"))
    End Function
    Public Function SqlEncodeUnicode(ByVal s)
        SqlEncodeUnicode = SWCharEnc(Replace(DealNull(s), "'", "''"))
    End Function
    Public Function SSQLEncWithoutQuote(ByVal s)
        SSQLEncWithoutQuote = Replace(DealNull(s), "'", "''")
    End Function
    Public Function SWSQLEncWithoutQuote(ByVal s)
        SWSQLEncWithoutQuote = Replace(DealNull(s), "'", "''")
    End Function
    ''' <summary>
    ''' Quotes are doubled before the LIKE escaping and the outer quoting is added last, so the
    ''' wildcard escapes never see a raw quote.
    ''' </summary>
    Public Function SSQLLikeEnc(ByVal s)
        Dim sTmp
        sTmp = DealNull(s)
        sTmp = Replace(sTmp, "'", "''")
        sTmp = SSQLLikeEncWithoutQuote(sTmp)
        sTmp = SCharEnc(sTmp)
        SSQLLikeEnc = sTmp
    End Function
    Public Function SWSQLLikeEnc(ByVal s)
        Dim sTmp
        sTmp = DealNull(s)
        sTmp = Replace(sTmp, "'", "''")
        sTmp = SWSQLLikeEncWithoutQuote(sTmp)
        sTmp = SWCharEnc(sTmp)
        SWSQLLikeEnc = sTmp
    End Function
    Public Function SSQLLikeEncWithoutQuote(ByVal s)
        Dim sTmp
        sTmp = DealNull(s)
        ' "[" is escaped first so that the brackets added by the next replacements are not escaped
        ' again. For example, 50%_a becomes %50[%][_]a%, which matches it anywhere in the column.
        sTmp = Replace(sTmp, "[", "[[]")
        sTmp = Replace(sTmp, "%", "[%]")
        sTmp = Replace(sTmp, "_", "[_]")
        sTmp = Replace(sTmp, "^", "[^]")
        sTmp = "%" & sTmp & "%"
        SSQLLikeEncWithoutQuote = sTmp
    End Function
    Public Function SWSQLLikeEncWithoutQuote(ByVal s)
        SWSQLLikeEncWithoutQuote = SSQLLikeEncWithoutQuote(s)
    End Function
    ''' <summary>
    ''' Adds the N prefix for a Unicode literal only when IsSqlServer is true; otherwise it uses a
    ''' plain quoted literal like SCharEnc.
    ''' </summary>
    Public Function SWCharEnc(ByVal s)
        If IsSqlServer() Then
            SWCharEnc = "N'" & s & "'"
        Else
            SWCharEnc = "'" & s & "'"
        End If
    End Function
    Public Function SCharEnc(ByVal s)
        SCharEnc = "'" & s & "'"
    End Function
    ''' <summary>
    ''' The value is first normalised by FmtTime100. IsSqlServer then chooses the delimiter: quotes
    ''' for SQL Server, # for the other engine.
    ''' </summary>
    Public Function SDateTimeEnc(ByVal s)
        s = FmtTime100(s)
        If IsSqlServer() Then
            SDateTimeEnc = "'" & s & "'"
        Else
            SDateTimeEnc = "#" & s & "#"
        End If
    End Function
#End Region


#Region "database field constant"
    ''' <summary>
    ''' Builds the last second of the given day, for example "2-3-2024" style input giving
    ''' Year-Month-Day " 23:59:59" without zero padding, for use as an inclusive upper bound. Input
    ''' that is not a date leaves the result unassigned.
    ''' </summary>
    Public Function GetMaxTime(ByVal sDate)
        If IsDate(sDate) Then
            GetMaxTime = Year(sDate) & "-" & Month(sDate) & "-" & Day(sDate) & " 23:59:59"
        End If
    End Function
#End Region

    Public Function SJScriptStrEnc(ByVal s)
        Dim tmpstr
        tmpstr = DealNull(s)
        ' Backslashes are doubled first so that the escapes added below keep their single
        ' backslash.
        tmpstr = Replace(tmpstr, "\", "\\")
        tmpstr = Replace(tmpstr, "'", "\'")
        tmpstr = Replace(tmpstr, Chr(34), "\" & Chr(34))
        ' Only CR+LF pairs become \n; a lone CR or LF stays in the output unchanged.
        tmpstr = Replace(tmpstr, Chr(13) & Chr(10), "\n")
        SJScriptStrEnc = tmpstr
    End Function
    Public Function getadWChar()
        ' The returned code depends only on IsSqlServer; the two sibling getters below return
        ' fixed codes.
        If IsSqlServer() Then
            getadWChar = 130
        Else
            getadWChar = 129
        End If
    End Function
    Public Function getadVarWChar()
        getadVarWChar = 202
    End Function
    Public Function getadLongVarWChar()
        getadLongVarWChar = 203
    End Function
    ''' <summary>
    ''' Reads the number between "MSIE " and the next ";" in the user agent. For example, "MSIE
    ''' 6.0;" yields "6.0", which CLng turns into 6. A user agent without MSIE, or with no ";" after
    ''' it, returns 0.
    ''' </summary>
    Public Function getIEVersion()
        Dim s
        Dim iCur As Object
        Dim iEnd As Object
        Dim iVer
        s = HttpContext.Current.Request.ServerVariables("HTTP_USER_AGENT") & ""
        iCur = InStr(1, s, "MSIE")
        iEnd = -1
        iVer = 0
        If iCur > 0 Then
            iEnd = InStr(CInt(iCur), CStr(s), ";")
            If iEnd > 0 Then
                On Error Resume Next
                iVer = CLng(Mid(s, CInt(iCur + 5), iEnd - iCur - 5))
                If Err.Number <> 0 Then
                    Err.Clear()
                    ' If the first parse fails, it retries with one character fewer. If that fails
                    ' too, it assumes version 5.
                    iVer = CLng(Mid(s, CInt(iCur + 5), iEnd - iCur - 6))
                    If Err.Number <> 0 Then
                        Err.Clear()
                        iVer = 5
                    End If
                End If
            End If
        End If
        getIEVersion = iVer
    End Function
    Public Function CanMDataInput()
        Dim v
        v = 5.5
        ' Because getIEVersion returns 0 for other browsers, only user agents with an MSIE version
        ' of at least 5.5 get the editable DIV.
        CanMDataInput = (getIEVersion() >= v)
    End Function
    Public Function getMDataInputHtml(ByVal sfname, ByVal sname, ByVal svalue, ByVal swidth, ByVal sheight, ByVal smore)
        Dim shtmlStr As String
        Dim ssText As String
        shtmlStr = ""
        If Trim(svalue & "") = "" Then svalue = ""
        ' In rich mode, a hidden input carries the value: the DIV's onblur copies its innerHTML
        ' into it. The inline script copies it once at load, so a form posted without the DIV ever
        ' being focused still sends the content.
        If CanMDataInput() Then
            ssText = ConvertText2HTML(svalue)
            shtmlStr = shtmlStr & "<INPUT type=hidden id='" & sname & "' name='" & sname & "'></INPUT>" & vbNewLine
            shtmlStr = shtmlStr & "<DIV "
            ' A non-empty smore replaces the whole default style, so the width and height are then
            ' ignored.
            If smore = "" Then
                shtmlStr = shtmlStr & "style='border:1 outset #000000; overflow:auto; width:" & swidth & "; height:" & sheight & "' "
            Else
                shtmlStr = shtmlStr & smore
            End If
            shtmlStr = shtmlStr & " contenteditable id='" & sname & "DIV'" & " name='" & sname & "DIV' onblur='" & IIf(sfname = "", "", sfname & ".") & sname & ".value=" & sname & "DIV.innerHTML;'>"
            shtmlStr = shtmlStr & ssText
            shtmlStr = shtmlStr & "</DIV>" & vbNewLine
            shtmlStr = shtmlStr & "<script language=javascript>" & vbNewLine
            If sfname = "" Then
                shtmlStr = shtmlStr & sname & ".value=" & sname & "DIV.innerHTML;" & vbNewLine
            Else
                shtmlStr = shtmlStr & sfname & "." & sname & ".value=" & sname & "DIV.innerHTML;" & vbNewLine
            End If
            shtmlStr = shtmlStr & "</script>" & vbNewLine
        Else
            shtmlStr = shtmlStr & "<TEXTAREA "
            If smore = "" Then
                shtmlStr = shtmlStr & "style='overflow:auto; width:" & swidth & "; height:" & sheight & "'"
            Else
                shtmlStr = shtmlStr & smore
            End If
            shtmlStr = shtmlStr & " id='" & sname & "' name='" & sname & "' wrap=off>"
            ' In the plain textarea fallback, the raw value is HTML-encoded rather than converted
            ' with ConvertText2HTML.
            shtmlStr = shtmlStr & HtmlEncode(svalue)
            shtmlStr = shtmlStr & "</TEXTAREA>" & vbNewLine
        End If
        getMDataInputHtml = shtmlStr
    End Function
    ''' <summary>
    ''' This is the read-only counterpart of getMDataInputHtml. It uses the same ConvertText2HTML
    ''' rendering, the same DIV id and the same smore rule, but has no hidden input and no editing.
    ''' </summary>
    Public Function getMDataShowHtml(ByVal sname, ByVal svalue, ByVal swidth, ByVal sheight, ByVal smore)
        Dim shtmlStr As String
        shtmlStr = ""
        Dim ssText As String
        ssText = ConvertText2HTML(svalue)
        shtmlStr = shtmlStr & "<DIV id='" & sname & "DIV'" & " name='" & sname & "DIV' "
        If smore = "" Then
            shtmlStr = shtmlStr & "style='width:" & swidth & "; height:" & sheight & "'"
        Else
            shtmlStr = shtmlStr & smore
        End If
        shtmlStr = shtmlStr & ">" & ssText & "</DIV>" & vbNewLine
        getMDataShowHtml = shtmlStr
    End Function
    Public Function getMEditPath()
        ' Builds a relative folder path with the language code from gLangCode, such as
        ' "../lib/edit_" plus the code plus "/".
        getMEditPath = "../lib/edit" & "_" & gLangCode() & "/"
    End Function
    Public Function getMDataInputName(ByVal sfname, ByVal sname)
        ' Returns the client-side reference of the element holding the editable text. It must use
        ' the same CanMDataInput test as getMDataInputHtml so the reference matches the markup
        ' that was emitted.
        getMDataInputName = IIF(CanMDataInput(), sname & "DIV", sfname & "." & sname)
    End Function
    ''' <summary>
    ''' The emitted script reloads the opener page if one exists and ignores any error from doing
    ''' so. The finally block closes the current window in every case.
    ''' </summary>
    Public Function ExpParentRefresh()
        Dim shtmlStr As String
        shtmlStr = "<script language=""javascript"">" & vbNewLine
        shtmlStr = shtmlStr & "try {" & vbNewLine
        shtmlStr = shtmlStr & "if (window.opener != null)" & vbNewLine
        shtmlStr = shtmlStr & "window.opener.location.reload();" & vbNewLine
        shtmlStr = shtmlStr & "}" & vbNewLine
        shtmlStr = shtmlStr & "catch(e)" & vbNewLine
        shtmlStr = shtmlStr & "{" & vbNewLine
        shtmlStr = shtmlStr & "//ignore all error" & vbNewLine
        shtmlStr = shtmlStr & "}" & vbNewLine
        shtmlStr = shtmlStr & "finally {" & vbNewLine
        shtmlStr = shtmlStr & "window.close();" & vbNewLine
        shtmlStr = shtmlStr & "}" & vbNewLine
        shtmlStr = shtmlStr & "</script>" & vbNewLine
        ExpParentRefresh = shtmlStr
    End Function

End Module
