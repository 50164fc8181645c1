' Helpers for a web module. They look up a record's code by its guid through Database.OpenDbRst,
' and dump the request's form fields, server variables, query string and cookies as HTML-encoded
' tables. They also read and parse the license through a PRM.ServerConfig object pointed at the
' site's config XML, and format text and numbers for display. SFormat fills %-markers from its
' arguments in order, and SFormat1 and SFormat2 wrap it for one or two values. The number
' formatters return "&nbsp;" for empty input.
Imports System.Web

Partial Public Module utils

''' <summary>
''' Reads column tableNm &amp; "cd" from table tableNm for the row whose gguid matches. For example,
''' tableNm "proj" gives SELECT projcd FROM proj where gguid='...'. The result stays Nothing if
''' either input is empty, the name fails the check, the query errors or no row matches.
''' </summary>
Public Function GetMainCode(ByVal tableNm, ByVal guid)
    If tableNm = "" Or guid = "" Then Exit Function
    ' The table name is concatenated into the SQL, so only letters, digits and underscores are
    ' accepted. The guid is quoted by doubling single quotes.
    If CStr(tableNm) Like "*[!A-Za-z0-9_]*" Then Exit Function

    Dim rsQuery
    Dim rsQueryCmd
	rsQuery = "SELECT " & tableNm & "cd FROM " & tableNm & " where gguid='" & Replace(CStr(guid), "'", "''") & "'"
	Dim lErrNumber_1       As Long
    Dim sErrSource_1    As Object = ""
	' A zero return is treated as success, and only then is the recordset read.
	lErrNumber_1 = Database.OpenDbRst(sErrSource_1, rsQuery, rsQueryCmd, 0)
	If lErrNumber_1 = 0 Then
        If rsQueryCmd.recordcount > 0 Then
            ' Takes the first field of the first row.
            GetMainCode = rsQueryCmd(0)
        End If
        rsQueryCmd = Nothing
	End If

End Function

''' <summary>
''' Writes four tables, in the order form, server variables, query string and cookies, straight into
''' the response. Every key and value goes through HtmlText.
''' </summary>
Public Function debugOutPut()

    HttpContext.Current.Response.Write("Form<BR>" & vbCrLf)
    HttpContext.Current.Response.Write("<TABLE bgcolor=blank>")
    Dim key
    For Each key In HttpContext.Current.Request.Form
    	HttpContext.Current.Response.Write("<TR><TD>" & HtmlText(key) & "</TD><TD>" & HtmlText(HttpContext.Current.Request.Form.Item(key)) & "</TD></TR>" & vbCrLf)
    Next
    HttpContext.Current.Response.Write("</TABLE>" & vbCrLf)
    
    HttpContext.Current.Response.Write("ServerVariables<BR>" & vbCrLf)
    HttpContext.Current.Response.Write("<TABLE bgcolor=blank>")
    For Each key In HttpContext.Current.Request.ServerVariables
    	HttpContext.Current.Response.Write("<TR><TD>" & HtmlText(key) & "</TD><TD>" & HtmlText(HttpContext.Current.Request.ServerVariables.Item(key)) & "</TD></TR>" & vbCrLf)
    Next
    HttpContext.Current.Response.Write("</TABLE>" & vbCrLf)
    
    
    HttpContext.Current.Response.Write("QueryString<BR>" & vbCrLf)
    HttpContext.Current.Response.Write("<TABLE bgcolor=blank>")
    For Each key In HttpContext.Current.Request.QueryString
    	HttpContext.Current.Response.Write("<TR><TD>" & HtmlText(key) & "</TD><TD>" & HtmlText(HttpContext.Current.Request.QueryString.Item(key)) & "</TD></TR>" & vbCrLf)
    Next
    HttpContext.Current.Response.Write("</TABLE>" & vbCrLf)
    
    
    
    HttpContext.Current.Response.Write("Cookies<BR>" & vbCrLf)
    HttpContext.Current.Response.Write("<TABLE bgcolor=blank>")
    For Each key In HttpContext.Current.Request.Cookies
    	HttpContext.Current.Response.Write("<TR><TD>" & HtmlText(key) & "</TD><TD>" & HtmlText(HttpContext.Current.Request.Cookies.Item(key)) & "</TD></TR>" & vbCrLf)
    Next
    HttpContext.Current.Response.Write("</TABLE>" & vbCrLf)
End Function

''' <summary>
''' Appending "" turns Nothing into an empty string before encoding.
''' </summary>
Private Function HtmlText(ByVal value) As String
    Return HttpUtility.HtmlEncode(value & "")
End Function

Public Function getLicense(ByVal sVersion)
    Dim oServerConfig
    Dim sLicense
    oServerConfig = CreateObject("PRM.ServerConfig")
    oServerConfig.XMLPath = HttpContext.Current.Server.MapPath("/" & getSiteNm()) + gcConfigPath
    sLicense = oServerConfig.License()
    getLicense = sLicense
    oServerConfig = Nothing
End Function

''' <summary>
''' Builds its own ServerConfig and feeds it the license string from getLicense. Its results come
''' back through the ByRef parameters. AnalysisLicenseThin takes the user limit before the project
''' limit, the reverse of this method's parameter order. sFeatures is not returned.
''' </summary>
Public Function AnalysisLicense(ByVal sVersion, ByRef lMaxProj, ByRef lMaxUser)
    Dim oServerConfig
    Dim sLicense, sFeatures
    oServerConfig = CreateObject("PRM.ServerConfig")
    oServerConfig.XMLPath = HttpContext.Current.Server.MapPath("/" & getSiteNm()) + gcConfigPath
    sLicense = getLicense(sVersion)
    oServerConfig.AnalysisLicenseThin(sLicense, lMaxUser, lMaxProj, sFeatures)
    oServerConfig = Nothing
End Function
    

''' <summary>
''' Each argument in turn is paired with the next %s (text), %d (year-month-day) or %t (date plus
''' hour:minute:second); month, day and time are not zero-padded. For example, "%s of %s" with "3"
''' and "10" appends "" &amp; "3" (ichPrev 3), then " of " &amp; "10" (ichPrev 9), giving "3 of 10".
''' </summary>
Public Function SFormat(ByVal str, ByVal ParamArray rgArgs())

    Dim ichT			' Working index variable
    Dim fFound				' Flag: format mark found?
    Dim strRet				' Result string
    Dim ichPrev				' Previous index marker
    Dim ichUpCase			' Char (upper case always)

    ichT = 0
    ichPrev = 1
    ' A single array argument is unpacked, so callers may pass an Object array, as SFormat1 and
    ' SFormat2 do.
    If UBound(rgArgs) = 0 AndAlso IsArray(rgArgs(0)) Then rgArgs = rgArgs(0)

    ' For each found format marker, replace it with the appropriate parameter
    For Each vbarg As Object In rgArgs
        fFound = False
        While Not fFound
            ichT = InStr(ichT + 1, str, "%")

            ' Arguments left over when markers run out are ignored.
            If ichT < 1 Then
                ' No further format markers found
                Exit For
            End If

            ichUpCase = UCase(Mid(str, ichT + 1, 1))

            ' %% uses no argument: fFound stays False, so the search goes on for the same
            ' argument.
            If ichUpCase = "%" Then
                ' literal % desired
                strRet = strRet & Mid(str, ichPrev, ichT - ichPrev) & "%"
                ichPrev = ichT + 2
                ichT = ichT + 1

            ElseIf ichUpCase = "S" Then
                ' coerce case and append the string
                strRet = strRet & Mid(str, ichPrev, ichT - ichPrev) & vbarg
                ichPrev = ichT + 2
                ichT = ichT + 1
                fFound = True

            ElseIf ichUpCase = "D" Then
                strRet = strRet & Mid(str, ichPrev, ichT - ichPrev)
                strRet = strRet & Year(vbarg) & "-" & Month(vbarg) & "-" & Day(vbarg)
                ichPrev = ichT + 2
                ichT = ichT + 1
                fFound = True
            ElseIf ichUpCase = "T" Then
                strRet = strRet & Mid(str, ichPrev, ichT - ichPrev)
                strRet = strRet & Year(vbarg) & "-" & Month(vbarg) & "-" & Day(vbarg) & " "
                strRet = strRet & Hour(vbarg) & ":" & Minute(vbarg) & ":" & Second(vbarg)
                ichPrev = ichT + 2
                ichT = ichT + 1
                fFound = True
            Else
                ' Any other letter keeps the % as text. The letter itself is copied with the next
                ' segment.
                strRet = strRet & Mid(str, ichPrev, ichT - ichPrev)
                strRet = strRet & "%"
                ichPrev = ichT + 1
                ichT = ichT + 1
            End If
        End While
    Next

    ' Append any string past the last % marker.
    If Len(str) > ichPrev - 1 Then
        ' Copies the text after the last consumed marker and collapses %% there, because no loop
        ' walked those markers.
        strRet = strRet & Replace(Right(str, Len(str) - (ichPrev - 1)), "%%", "%")
    End If

    SFormat = strRet
End Function

Public Function SFormat1(ByVal str, ByVal var)
    SFormat1 = SFormat(str, New Object() {var})
End Function

Public Function SFormat2(ByVal str, ByVal var1, ByVal var2)
    SFormat2 = SFormat(str, New Object() {var1, var2})
End Function


''' <summary>
''' A leading "." gets a zero, e.g. ".5" becomes "0.5".
''' </summary>
Public Function SFormatNumber(ByVal fNumber)
    If fNumber & "" = "" Then
        SFormatNumber = "&nbsp;"
    Else
        Dim strNumber As String
        strNumber = fNumber & ""
        If Left(strNumber, 1) = "." Then strNumber = "0" & strNumber
        SFormatNumber = strNumber
    End If
End Function

Public Function SFormatFileSize(ByVal lFileSize)
If IsNumeric(lFileSize) Then
    ' Formats with no decimals, a leading digit, no parentheses for negatives and grouped digits.
    ' For example, 1234567 gives "1,234,567 Byte", with the separator following the culture.
    SFormatFileSize = FormatNumber(lFileSize, 0, TriState.True, TriState.False, TriState.True) + " Byte"
Else
    SFormatFileSize = "0 Byte"
End If
End Function


Public Function SFormatDouble(ByVal dblNumber)
    If dblNumber & "" = "" Then
        SFormatDouble = "&nbsp;"
    Else
        ' The number of decimals follows the digits after the last ".": two or more round to 2
        ' ("3.14159" → "3.14"), one keeps 1 ("2.5"), and none gives 0 ("7").
        If InStrRev(dblNumber & "", ".") > 0 And Len(dblNumber & "") - InStrRev(dblNumber & "", ".") > 1 Then
            SFormatDouble = FormatNumber(dblNumber, 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
        ElseIf InStrRev(dblNumber & "", ".") > 0 And Len(dblNumber & "") - InStrRev(dblNumber & "", ".") = 1 Then
            SFormatDouble = FormatNumber(dblNumber, 1, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
        Else
            SFormatDouble = FormatNumber(dblNumber, 0, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
        End If
        ' FormatNumber with UseDefault may drop the leading zero, so one is added back.
        If Left(SFormatDouble, 1) = "." Then SFormatDouble = "0" & SFormatDouble
    End If
End Function

End Module
