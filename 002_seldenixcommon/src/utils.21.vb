' Shared helpers that store a comment row, compute a task's progress from a working-day calendar,
' convert work time between units and build hidden detail-page forms. The progress and working-day
' functions count only days for which getDateStyleForDay returns "DSNORMAL"; getScheduleProcess2
' hands back to getScheduleProcess whenever its shortcut cannot give a usable count. Unit
' conversion reads the hours-per-day setting "daily_hpd" from configuration, and
' WorkTimeConvertFmt adds a unit label to that result. The two form builders produce the same form
' and script and differ only in how the detail window is opened.
Option Strict Off
Option Explicit On 

Imports System
Imports System.Data.OleDb
Imports System.Web
Imports System.Math
Imports Microsoft.VisualBasic

Partial Public Module utils

    ''' <summary>
    ''' Title and comments go through ReplaceStr and SqlEncodeUnicode, while the two object GUIDs
    ''' are quoted by doubling single quotes; the row gets a fresh GUID, the logged-in user's gguid
    ''' and the current time.
    ''' </summary>
    Public Function WriteComment(ByVal sObjTp, _
                            ByVal sObjsubTp, _
                            ByVal sObjguid, _
                            ByVal sObjsubGuid, _
                            ByVal sTitle, _
                            ByVal sComments)
        Dim dbsql
        sTitle = ReplaceStr(sTitle)
        sComments = ReplaceStr(sComments)
        dbsql = "insert into prm_comments (gguid,objtp,objsubtp,objguid,objsubguid,title,comments,uguid,btime)	"
        dbsql = dbsql & "values ('" & GetGGUID() & "'," & SqlEncodeUnicode(sObjTp) & "," & SqlEncodeUnicode(sObjsubTp) & ",'" & Replace(sObjguid & "", "'", "''") & "','" & Replace(sObjsubGuid & "", "'", "''") & "'," & SqlEncodeUnicode(sTitle) & "," & SqlEncodeUnicode(sComments) & ",'" & getLoginInfo("gguid") & "'," & SDateTimeEnc(GetNowTime()) & ")"
        Call Database.ExecuteSQL("", dbsql)
    End Function

    '获取日程任务的进度
    Function getScheduleProcess(ByVal sCalType, ByVal ddStartDate, ByVal ddFinishDate, ByVal ddNow)
        Dim ddStart, ddFinish, dd1, dd2
        ddStart = CDate(ddStartDate) : ddFinish = CDate(ddFinishDate)
        ' Progress counts only fully elapsed days, so dd2 is the day before ddNow; for example, if
        ' ddNow is Wednesday, Tuesday is the last counted day.
        dd2 = DateAdd("d", -1, CDate(ddNow))

        If dd2 <= ddStart Then
            getScheduleProcess = 0.0
        ElseIf dd2 > ddFinish Then
            getScheduleProcess = 1.0
        Else
            dd1 = ddStart
            Dim i1, i2
            i1 = 0 : i2 = 0
            ' i2 counts working days in the whole inclusive span and i1 counts those up to dd2; 5
            ' working days with 2 elapsed gives 0.4.
            While dd1 <= ddFinish '绝对工期
                If getDateStyleForDay(sCalType, dd1) = "DSNORMAL" Then
                    i2 = i2 + 1
                    If dd1 <= dd2 Then i1 = i1 + 1
                End If
                dd1 = DateAdd("d", 1, dd1)
            End While

            ' A span with no working days counts as finished rather than dividing by zero.
            If i2 = 0 Then
                getScheduleProcess = 1.0
            Else
                getScheduleProcess = i1 / i2
            End If
        End If
    End Function

    '获取日程任务的进度
    Function getScheduleProcess2(ByVal totalDays, ByVal sCalType, ByVal ddStartDate, ByVal ddFinishDate, ByVal ddNow)
        Dim ddStart, ddFinish, dd1, dd2
        ' A missing or non-numeric total falls back to the full calendar count, and a zero or
        ' negative total counts as finished.
        If IsNumeric(totalDays) = False Then
            getScheduleProcess2 = getScheduleProcess(sCalType, ddStartDate, ddFinishDate, ddNow)
            Exit Function
        End If
        If CLng(totalDays) <= 0 Then
            getScheduleProcess2 = 1.0 : Exit Function
        End If
        ddStart = CDate(ddStartDate) : ddFinish = CDate(ddFinishDate)
        dd2 = DateAdd("d", -1, CDate(ddNow))

        If dd2 <= ddStart Then
            getScheduleProcess2 = 0.0
        ElseIf dd2 > ddFinish Then
            getScheduleProcess2 = 1.0
        Else
            Dim d, i1, i2
            i1 = 0 : i2 = 0
            ' 先获取大概的值
            d = DateDiff(DateInterval.Day, CDate(ddStartDate), CDate(dd2))
            If CLng(d * 2) < CLng(totalDays) Then
                dd1 = ddStart
                While dd1 <= dd2 '工作日 进度时间
                    If getDateStyleForDay(sCalType, dd1) = "DSNORMAL" Then
                        i1 = i1 + 1
                    End If
                    dd1 = DateAdd("d", 1, dd1)
                End While
            Else
                dd1 = ddFinish
                While dd1 > dd2
                    If getDateStyleForDay(sCalType, dd1) = "DSNORMAL" Then
                        i2 = i2 + 1
                    End If
                    dd1 = DateAdd("d", -1, dd1)
                End While
                ' Elapsed working days are the total minus the working days still remaining after
                ' dd2.
                i1 = totalDays - i2
            End If

            ' A negative result means the calendar finds more remaining days than totalDays
            ' allows, so the exact day-by-day count is used instead.
            If i1 < 0 Then
                getScheduleProcess2 = getScheduleProcess(sCalType, ddStartDate, ddFinishDate, ddNow) : Exit Function
            End If

            getScheduleProcess2 = i1 / totalDays
        End If
    End Function

    Function getWorkDaysBetweenDate(ByVal sCalType, ByVal ddStartDate, ByVal ddFinishDate)
        Dim ddStart, ddFinish, dd1
        ' An empty calendar type falls back to "CAL_DEFAULT"; both dates are inclusive, and a
        ' finish date before the start date gives 0.
        If sCalType = "" Then sCalType = "CAL_DEFAULT"
        ddStart = CDate(ddStartDate) : ddFinish = CDate(ddFinishDate)
        dd1 = ddStart
        Dim i2
        i2 = 0


        While dd1 <= ddFinish '绝对工期
            If getDateStyleForDay(sCalType, dd1) = "DSNORMAL" Then
                i2 = i2 + 1
            End If
            dd1 = DateAdd("d", 1, dd1)
        End While
        getWorkDaysBetweenDate = i2
    End Function

    ''' <summary>
    ''' Types 1, 2 and 3 are minutes, hours and days. An empty value becomes 0, and an unknown or
    ''' equal type pair returns the value unchanged; with daily_hpd 8, 2 days to hours gives 16 and
    ''' 90 minutes to hours gives 1.5.
    ''' </summary>
    Function WorkTimeConvert(ByVal timeValue, ByVal lfromType, ByVal ltoType)
        Dim tval
        If timeValue & "" = "" Then
            timeValue = 0
        Else
            timeValue = CDbl(timeValue)
        End If
        '检查类型
        If (lfromType > 3) Or (lfromType < 1) Then
            tval = timeValue
        ElseIf (ltoType > 3) Or (ltoType < 1) Then
            tval = timeValue
        ElseIf lfromType = ltoType Then
            tval = timeValue
        ElseIf (lfromType = 1) And (ltoType = 2) Then '分转小时
            tval = timeValue / 60
        ElseIf (lfromType = 1) And (ltoType = 3) Then '分转天
            tval = timeValue / 60 / CDbl(getConfigInfo("daily_hpd"))
        ElseIf (lfromType = 2) And (ltoType = 1) Then '小时转分
            tval = timeValue * 60
        ElseIf (lfromType = 2) And (ltoType = 3) Then '小时转天
            tval = timeValue / CDbl(getConfigInfo("daily_hpd"))
        ElseIf (lfromType = 3) And (ltoType = 1) Then '天转分
            tval = timeValue * 60 * CDbl(getConfigInfo("daily_hpd"))
        ElseIf (lfromType = 3) And (ltoType = 2) Then '天转小时
            tval = timeValue * CDbl(getConfigInfo("daily_hpd"))
        Else
            tval = timeValue
        End If
        ' Math.Round to two decimals uses round-half-to-even by default.
        WorkTimeConvert = Round(tval, 2)
    End Function

    Function WorkTimeConvertFmt(ByVal timeValue, ByVal lfromType, ByVal ltoType)
        If timeValue & "" = "" Then
            ' An empty value yields a non-breaking space for HTML output instead of "0".
            WorkTimeConvertFmt = "&nbsp;"
            Exit Function
        End If
        ' The unit label is looked up in the WORKFMT collection under a key built from the target
        ' type, such as "WORKFMT2".
        WorkTimeConvertFmt = SFormatNumber(Round(WorkTimeConvert(timeValue, lfromType, ltoType), 2)) & getCollInfo("WORKFMT", "WORKFMT" & ltoType, "")
    End Function

    ''' <summary>
    ''' The form posts one guidlist field for each comma-separated GUID plus recnum; the generated
    ''' showdetail&lt;sName&gt;(sNum, …) opens a window named sName+"Detail"+sNum through
    ''' openwin800, aims the form at it, sets recnum and submits it.
    ''' </summary>
    Function writeShowDetail(ByVal sName, ByVal sGuidList, ByVal sTarget)
        Dim gArr, vgg, s
        ' An empty list produces a form with no guidlist fields.
        If sGuidList = "" Then
            gArr = Nothing
        Else
            gArr = Split(sGuidList, ",")
        End If
        ' The script refers to the form by its id, which carries sName so that several such forms
        ' can live on one page.
        s = "<FORM name=FrmShowDetail id=FrmShowDetail" & sName & " action='" & AttrEncode(sTarget) & "' method=post>" & vbCrLf
        s = s & "<input type=hidden name=recnum value=''>" & vbCrLf
        If Not gArr Is Nothing Then
            For Each vgg In gArr
                s = s & "<input type=hidden name=guidlist value='" & AttrEncode(vgg) & "'>" & vbCrLf
            Next
        End If
        s = s & "</FORM>" & vbCrLf
        s = s & "<SCRIPT language=javascript>" & vbCrLf
        s = s & "function showdetail" & sName & "(sNum, sGuid) {" & vbCrLf
        s = s & "	openwin800('','" & sName & "Detail'+sNum);" & vbCrLf
        s = s & "	FrmShowDetail" & sName & ".target='" & sName & "Detail'+sNum;" & vbCrLf
        s = s & "	FrmShowDetail" & sName & ".recnum.value=sNum;" & vbCrLf
        s = s & "	FrmShowDetail" & sName & ".submit();" & vbCrLf
        s = s & "}" & vbCrLf
        s = s & "</SCRIPT>" & vbCrLf
        writeShowDetail = s
    End Function

    ''' <summary>
    ''' Same form and script as writeShowDetail, except that the window is opened with openwin using
    ''' width and height, which are written into the script as given.
    ''' </summary>
    Function writeShowDetailPopup(ByVal sName, ByVal sGuidList, ByVal sActionUrl, ByVal width, ByVal height)
        Dim gArr, vgg, s
        If sGuidList = "" Then
            gArr = Nothing
        Else
            gArr = Split(sGuidList, ",")
        End If
        s = "<FORM name=FrmShowDetail id=FrmShowDetail" & sName & " action='" & AttrEncode(sActionUrl) & "' method=post>" & vbCrLf
        s = s & "<input type=hidden name=recnum value=''>" & vbCrLf
        If Not gArr Is Nothing Then
            For Each vgg In gArr
                s = s & "<input type=hidden name=guidlist value='" & AttrEncode(vgg) & "'>" & vbCrLf
            Next
        End If
        s = s & "</FORM>" & vbCrLf
        s = s & "<SCRIPT language=javascript>" & vbCrLf
        s = s & "function showdetail" & sName & "(sNum, sGuid) {" & vbCrLf
        s = s & "	openwin('','" & sName & "Detail'+sNum," & width & "," & height & ");" & vbCrLf
        s = s & "	FrmShowDetail" & sName & ".target='" & sName & "Detail'+sNum;" & vbCrLf
        s = s & "	FrmShowDetail" & sName & ".recnum.value=sNum;" & vbCrLf
        s = s & "	FrmShowDetail" & sName & ".submit();" & vbCrLf
        s = s & "}" & vbCrLf
        s = s & "</SCRIPT>" & vbCrLf
        writeShowDetailPopup = s
    End Function

    ''' <summary>
    ''' Attributes here are delimited by single quotes, so apostrophes are always turned into
    ''' &amp;#39; after HTML encoding; a Nothing value becomes an empty string through the
    ''' concatenation.
    ''' </summary>
    Private Function AttrEncode(ByVal sValue) As String
        Return Replace(HttpUtility.HtmlEncode(sValue & ""), "'", "&#39;")
    End Function
End Module
