' Helpers for web pages that turn dates, numbers and text into HTML fragments, read and write
' cookies, turn null values into empty strings, and write activity log rows. Most string helpers
' first pass input through DealNull or IsDate/IsNumeric checks and return non-matching input
' unchanged or as a placeholder. FmtTime2 and FmtTimeVML wrap a day-relative description from
' getDateTimeDescription or getDateTimeDescriptionVML in a span whose tooltip holds the FmtTime100
' text plus the weekday name. WriteLog2 checks a configured threshold, may insert a sys_log row,
' then updates online values and calls AddPoints.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpServerUtility
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.Strings

Partial Public Module utils

    Public Function ReplaceText(ByVal strTemp1, ByVal strTemp2)
        ' Both arguments go through DealNull, so a Nothing source or search text is treated as an
        ' empty string before every match is wrapped in red font.
        strTemp1 = Replace(DealNull(strTemp1), DealNull(strTemp2), "<font color=red>" & strTemp2 & "</font>")
        Return strTemp1
    End Function

    Public Function FmtTime(ByVal strTime)
        If IsDate(strTime) Then
            ' Month and day are padded to two digits through Right("00" & n, 2): month 3 gives
            ' "003", whose right two characters are "03".
            FmtTime = Year(CDate(strTime)) & "/" & Right("00" & Month(CDate(strTime)), 2) & "/" & Right("00" & Day(CDate(strTime)), 2)
        Else
            ' Values that are not dates come back unchanged, including Nothing.
            FmtTime = strTime
        End If
    End Function
    Public Function FmtTime2(ByVal strTime)
        If IsDate(strTime) Then
            Dim tmpWeekDay
            tmpWeekDay = FmtTime100(CStr(strTime)) & " " & getNameOfWeekDay(CDate(strTime), "")
            FmtTime2 = "<SPAN title='" & tmpWeekDay & "'>" & getDateTimeDescription(CDate(strTime)) & "</SPAN>"
        Else
            FmtTime2 = strTime
        End If
        ' This empty check runs after the If block, so empty input always gets the dash
        ' placeholder.
        If strTime & "" = "" Then FmtTime2 = "&nbsp;&nbsp;&nbsp;--&nbsp;&nbsp;&nbsp;"
    End Function

    Public Function FmtTimeVML(ByVal strTime)
        If IsDate(strTime) Then
            Dim tmpWeekDay
            tmpWeekDay = FmtTime100(CStr(strTime)) & " " & getNameOfWeekDay(CDate(strTime), "")
            FmtTimeVML = "<SPAN title='" & tmpWeekDay & "'>" & getDateTimeDescriptionVML(CDate(strTime)) & "</SPAN>"
        Else
            FmtTimeVML = strTime
        End If
        If strTime & "" = "" Then FmtTimeVML = "&nbsp;&nbsp;&nbsp;--&nbsp;&nbsp;&nbsp;"
    End Function


    Public Function getDateTimeDescriptionVML(ByVal dTime)
        Dim bToday
        ' Only the calendar day is compared, so any time on today's date counts as today.
        If DateDiff(DateInterval.Day, Now.Date, CDate(dTime)) = 0 Then
            bToday = True
        Else
            bToday = False
        End If
        Dim bFreeDay
        ' With Sunday as the first day, Weekday gives 1 for Sunday and 7 for Saturday, so both
        ' weekend days are greyed.
        If Weekday(CDate(dTime), FirstDayOfWeek.Sunday) = 1 Or Weekday(CDate(dTime), FirstDayOfWeek.Sunday) = 7 Then
            bFreeDay = True
        Else
            bFreeDay = False
        End If
        Dim dTimeResult
        dTimeResult = FmtTime100(dTime)
        If bToday Then dTimeResult = "<b>" & dTimeResult & "</b>"
        ' The weekend wrapper goes outside the bold tag, so a weekend date that is today gets both
        ' styles.
        If bFreeDay Then dTimeResult = "<i><font color=gray>" & dTimeResult & "</font></i>"
        getDateTimeDescriptionVML = dTimeResult
    End Function


    Public Function FmtNumber(ByVal iNumber)
        If IsNumeric(iNumber) Then
            ' The number of decimals comes from the digits after the point in the string form:
            ' "3.14159" has the point at 2 and length 7, so it gets 2 decimals, "2.5" gets 1, and
            ' whole numbers get 0.
            If InStr(iNumber & "", ".") > 0 And Len(iNumber & "") - InStr(iNumber & "", ".") > 1 Then
                FmtNumber = FormatNumber(iNumber, 2)
            ElseIf InStr(iNumber & "", ".") > 0 And Len(iNumber & "") - InStr(iNumber & "", ".") = 1 Then
                FmtNumber = FormatNumber(iNumber, 1)
            Else
                FmtNumber = FormatNumber(iNumber, 0)
            End If
        Else
            ' Input that is not numeric gives the string "0", not an error.
            FmtNumber = "0"
        End If
    End Function

    Public Function getDateClientString(ByVal dDate)
        Dim tmpDate : tmpDate = dDate
        ' Empty input falls back to today's date.
        If tmpDate & "" = "" Then tmpDate = GetNowDate
        ' FmtTime's slash-separated yyyy/MM/dd output becomes comma-separated.
        getDateClientString = Replace(FmtTime(tmpDate), "/", ",")
    End Function

    Public Function getDateServerString(ByVal sDate)
        Dim tmpStr
        tmpStr = Replace(DealNull(sDate), "/", "-")
        getDateServerString = tmpStr
    End Function

    Public Function getDateTimeDescription(ByVal dTime)
        Dim nHour, nDate, sTimeNo
        nHour = DatePart("h", dTime)
        If nHour < 12 Then
            sTimeNo = getRes("pub_res", "gsMorning")
        Else
            sTimeNo = getRes("pub_res", "gsAfternoon")
        End If
        ' Calendar-day offset from today; offsets from -2 to 2 get emphasis, and any other offset
        ' keeps the plain yy-MM-dd string.
        nDate = DateDiff(DateInterval.Day, Now.Date, CDate(dTime))
        Dim dTimeResult, dTimeStr
        ' Only the last two digits of the year are kept.
        dTimeStr = Right(Year(CDate(dTime)), 2) & "-" & Right("00" & Month(CDate(dTime)), 2) & "-" & Right("00" & Day(CDate(dTime)), 2)
        dTimeResult = dTimeStr
        Select Case nDate
            Case -2 '前天
                dTimeResult = "<i>" & dTimeStr & "</i>"
            Case -1 '昨天
                dTimeResult = "<u>" & dTimeStr & "</u>"
            Case 0 '今天
                dTimeResult = "<b><u>" & dTimeStr & "</u></b>"
            Case 1 '明天
                dTimeResult = "<u>" & dTimeStr & "</u>"
            Case 2 '后天
                dTimeResult = "<i>" & dTimeStr & "</i>"
        End Select
        getDateTimeDescription = dTimeResult
    End Function

    Public Function FmtTime3(ByVal dTime)
        Dim nDate
        ' DateDiff with "d" counts day boundaries, so the time of day in Now() does not change the
        ' offset.
        nDate = DateDiff("d", Now(), dTime)
        Dim result
        Select Case nDate
            Case -2 '前天
                result = "<i>" & CStr(dTime) & "</i>"
            Case -1 '昨天
                result = "<u>" & CStr(dTime) & "</u>"
            Case 0 '今天
                result = "<b><u>" & CStr(dTime) & "</u></b>"
            Case 1 '明天
                result = "<u>" & CStr(dTime) & "</u>"
            Case 2 '后天
                result = "<i>" & CStr(dTime) & "</i>"
            Case Else
                ' Dates more than two days away are returned as plain CStr text with no markup.
                result = CStr(dTime)
        End Select
        FmtTime3 = result
    End Function

    Public Function FmtPercent(ByVal nPercent)
        Dim nRounded
        ' A fraction becomes a percent rounded to two places: 0.1234 becomes 12.34.
        nRounded = CDbl(Math.Round(nPercent * 100, 2))
        FmtPercent = SFormatNumber(CStr(nRounded)) & "%"
    End Function

    Public Function GetNowTime()
        ' Builds yyyy/MM/dd HH:mm:ss with every part padded to two digits except the year.
        GetNowTime = Year(Now) & "/" & Right("00" & Month(Now), 2) & "/" & Right("00" & Day(Now), 2) & " " & Right("00" & Hour(Now), 2) & ":" & Right("00" & Minute(Now), 2) & ":" & Right("00" & Second(Now), 2)
    End Function

    Public Function GetNowDate()
        GetNowDate = Year(Now) & "/" & Right("00" & Month(Now), 2) & "/" & Right("00" & Day(Now), 2)
    End Function

    Public Function GetFullTime()
        GetFullTime = Year(Now) & "/" & Right("00" & Month(Now), 2) & "/" & Right("00" & Day(Now), 2) & " " & Right("00" & Hour(Now), 2) & ":" & Right("00" & Minute(Now), 2) & ":" & Right("00" & Second(Now), 2)
    End Function

    Public Function WriteCookie(ByVal strName, ByVal strVal)
        ' Sets the value on the outgoing response cookie with that name.
        HttpContext.Current.Response.Cookies.Item(strName).Value = strVal
    End Function

    Public Function GetCookie(ByVal strName)
        ' Returns the request's HttpCookie object, not its value, and Nothing when no cookie of
        ' that name was sent.
        GetCookie = HttpContext.Current.Request.Cookies.Item(strName)
    End Function

    Public Function DealNull(ByVal vInfo)
        ' Nothing, DBNull and empty strings all give "" because each concatenates with "" to an
        ' empty string.
        On Error Resume Next
        If vInfo Is Nothing Or vInfo & "" = "" Then
            DealNull = ""
        Else
            DealNull = vInfo
        End If
    End Function

    Public Function WriteLog2(ByVal sLogType, ByVal sLogDesc, Optional ByVal nActionType = 1, Optional ByVal sObjGuid = "")
        Dim sSql, sLogLimit, sTmpVal, bInLog
        bInLog = 0 '是否需要写入日志
        sTmpVal = sObjGuid

        ' With no sys_logstatus setting, the threshold is 1, so the default action type 1 is
        ' logged.
        If getConfigInfo("sys_logstatus") & "" = "" Then
            sLogLimit = 1
        Else
            sLogLimit = getConfigInfo("sys_logstatus")
        End If

        ' A row is inserted only when the action level is at least the threshold; each value goes
        ' through the SqlEncode helpers before it is joined into the statement.
        If CInt(nActionType) >= CInt(sLogLimit) Then
            sSql = "insert into sys_log(gguid, uguid, uip, logtime, logtp, description, objguid) " & _
                " values(" & SqlEncode(GetGGUID()) & "," & SqlEncode(getLoginInfo("guid")) & "," & SqlEncodeUnicode(getLoginInfo("logip")) & "," & SDateTimeEnc(Date.Now) & "," & SqlEncodeUnicode(sLogType) & "," & SqlEncodeUnicode(sLogDesc) & "," & SqlEncode(sObjGuid) & ")"
            Dim tmpsql
            tmpsql = ""
            Database.ExecuteSQL(tmpsql, sSql)
            bInLog = 1
        End If

        ' The summary is stored in online slot 8 and the time in slot 7 whether or not a row was
        ' inserted.
        sTmpVal = sLogType & ":" & sLogDesc & ":" & nActionType

        setOnlineValue(7, Date.Now) '最后刷新时间
        setOnlineValue(8, sTmpVal)

        ' Passes 5 points per action level, so level 2 passes 10.
        AddPoints(5 * nActionType)
        ' Returns 1 when a row was inserted and 0 otherwise.
        WriteLog2 = bInLog
    End Function

    Public Function AddPoints(ByVal nPoints)


    End Function

    Public Function GetBrief(ByVal strVal, ByVal strLen)
        strVal = Trim(strVal)
        ' A length of 0 means 10; "..." is added after the cut, so a shortened result is strLen +
        ' 3 characters long.
        If strLen = 0 Then strLen = 10
        If strVal <> "" Then
            If Len(strVal) > strLen Then
                GetBrief = Left(strVal, strLen) & "..."
            Else
                GetBrief = strVal
            End If
        Else
            ' Empty or whitespace-only input gives a non-breaking space, which keeps an HTML cell
            ' from being empty.
            GetBrief = "&nbsp;"
        End If
    End Function

    Public Function GetProjNm(ByVal pguid, ByRef Opcode, ByRef Opname)

        ' Results come back through the ByRef arguments; the function's own return value is never
        ' set.
        Opcode = getProjValue(pguid, "pcd")
        Opname = getProjValue(pguid, "pname")
    End Function


    Public Function GetUserNm(ByVal uguid, ByRef Oucode, ByRef Ouname)

        ' Like GetProjNm, the code and name come back only through the ByRef arguments.
        Oucode = getUserValue(uguid, "ucd")
        Ouname = getUserValue(uguid, "uname")
    End Function

    Public Function ShowNameCode(ByVal sname, ByVal scode)
        ' Shows the name followed by the code in grey parentheses, with neither value encoded.
        ShowNameCode = sname & "<font color=gray>(" & scode & ")</font>"
    End Function
End Module
