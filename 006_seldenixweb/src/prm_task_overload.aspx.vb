' Builds a task-overload report. Page_Load reads options from the posted form, falls back to the
' query string and then to defaults, settles a date range, and calls GetData only on a submitted
' request. GetData picks people through GetValidUserList, which expands department and project
' tokens via InDepartment and InProject. It then walks the range backwards by day, week, month or
' as one span, filling the parallel label, data, weekend and bar-label arrays of the shared
' VmlBarChartWriter. OutDataTable reads those same arrays and the page fields to write an HTML
' table, so it has content only after GetData has run.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports seldenix.common.utils

''' <summary>
''' Fields set in Page_Load are read by GetData, GetValidUserList and OutDataTable, so Page_Load
''' must run before any of them.
''' </summary>
Public Class prm_task_overload
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Chart writer shared by GetData, which fills its arrays, and OutDataTable, which reads them
    ''' back. Its labels hold one entry per group (a user or a period), and its data and weekend
    ''' arrays hold group count times bar count entries, stored group by group.
    ''' </summary>
    Protected objVML As New seldenix.common.VmlBarChartWriter
    ''' <summary>
    ''' These fields are late-bound. Each starts as request text, and several are converted in place
    ''' later: toolowcontrol to Double, chkdisplay to Boolean, and sDtstart and sDtend to Date.
    ''' </summary>
    Protected issubmit, strUguid, sOverLoadSpan, sDtstart, sDtend, sYcoordinate, toolowcontrol, chkdisplay, ShowOverload

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Call WriteAspHeader()
        Call LoginCheck()
        ' Raises the request time limit to 600 seconds. GetData makes one lookup per user per
        ' period, so wide ranges with many users multiply the work.
        Server.ScriptTimeout = 600
        If Not getPerm("", "g_pcheck") And Not getPerm("", "sys_paddnew") Then NoPermEnd("", "sys_paddnew")

        ' Each option is read from the form first and the query string second, so a posted value
        ' wins over one in the URL. Prefixing with an empty string turns a missing value into "".
        issubmit = "" & Request.Form("issubmit")
        If issubmit = "" Then issubmit = "" & Request.QueryString("issubmit")
        strUguid = "" & Request.Form("uguid")
        If strUguid = "" Then strUguid = "" & Request.QueryString("uguid")
        ' The logged-in user's gguid becomes the selection only on a first visit (issubmit not Y)
        ' with no uguid. A submitted request with an empty uguid keeps it empty, which
        ' GetValidUserList treats as every flagged, active user.
        If Not ("" & issubmit = "Y") And strUguid = "" Then strUguid = getLoginInfo("gguid")

        sOverLoadSpan = UCase("" & Request.Form("overloadspan"))
        If sOverLoadSpan = "" Then sOverLoadSpan = UCase("" & Request.QueryString("overloadspan"))
        ' The span values compared later are DAY, WEEK, MONTH and SELECTED. Any other value gets
        ' through Page_Load, but GetData then fills no data for it.
        If sOverLoadSpan = "" Then sOverLoadSpan = "DAY"

        sYcoordinate = UCase("" & Request.Form("ycoordinate"))
        If sYcoordinate = "" Then sYcoordinate = UCase("" & Request.QueryString("ycoordinate"))
        ' Any value other than USER selects the date-grouped layout in both GetData and
        ' OutDataTable.
        If sYcoordinate = "" Then sYcoordinate = "USER"

        ShowOverload = UCase("" & Request.Form("ShowOverload"))
        If ShowOverload = "" Then ShowOverload = UCase("" & Request.QueryString("ShowOverload"))
        If ShowOverload = "" Then ShowOverload = "CHART"

        sDtstart = "" & Request.Form("txtdtstart")
        If sDtstart = "" Then sDtstart = "" & Request.QueryString("txtdtstart")
        sDtend = "" & Request.Form("txtdtend")
        If sDtend = "" Then sDtend = "" & Request.QueryString("txtdtend")

        toolowcontrol = "" & Request.Form("toolowcontrol")
        If toolowcontrol = "" Then toolowcontrol = "" & Request.QueryString("toolowcontrol")
        ' Non-numeric input, including an empty value, falls back to a too-low threshold of 4.
        ' Numeric text such as "2.5" becomes the Double 2.5.
        If Not IsNumeric(toolowcontrol) Then
            toolowcontrol = 4
        Else
            toolowcontrol = CDbl(toolowcontrol)
        End If


        ' An unchecked HTML checkbox is not posted at all, so any non-empty value in either source
        ' counts as checked.
        If "" & Request.Form("chkdisplay") <> "" Then
            chkdisplay = True
        ElseIf "" & Request.QueryString("chkdisplay") <> "" Then
            chkdisplay = True
        Else
            chkdisplay = False
        End If
        ' A first visit has no posted checkbox, so bar text is forced on. Only a submitted request
        ' can turn it off.
        If "" & issubmit <> "Y" Then
            chkdisplay = True
        End If

        ' If either bound is not a date, both are replaced with the current Monday-to-Sunday week,
        ' so a half-valid range is never kept.
        If Not IsDate(sDtstart) Or Not IsDate(sDtend) Then
            sDtstart = Me.GetFirstDayOfWeek(Now.Date)
            sDtend = Me.GetLastDayOfWeek(Now.Date)
        End If

        ' WEEK widens the range to whole Monday-to-Sunday weeks and MONTH to whole calendar
        ' months. GetData's backward walk steps in full periods from the end, so this makes it
        ' land exactly on the start. DAY and SELECTED keep the dates as given.
        If sOverLoadSpan = "WEEK" Then
            sDtstart = Me.GetFirstDayOfWeek(sDtstart)
            sDtend = Me.GetLastDayOfWeek(sDtend)
        ElseIf sOverLoadSpan = "MONTH" Then

            sDtstart = Me.GetFirstDayOfMonth(sDtstart)
            sDtend = Me.GetLastDayOfMonth(sDtend)
        End If

        ' From here both fields hold Date values, and GetData and OutDataTable rely on that.
        sDtstart = CDate(sDtstart)
        sDtend = CDate(sDtend)

        ' The chart arrays stay empty unless the request is a submission.
        If "" & issubmit = "Y" Then
            Call GetData()
        End If

    End Sub
    ''' <summary>
    ''' Fills objVML's arrays for the chosen layout. In both layouts, periods are produced newest
    ''' first: the walk starts at sDtend and steps back while the period start is not before
    ''' sDtstart.
    ''' </summary>
    Public Function GetData()
        Dim sUserIdx, arrUser, iPoint, iValidLabel, arrDate, iMaxY, iRequire, bWeekEnd
        Dim dblValue
        ' The configured daily_hpd value is the line above which a value counts as overload.
        ' Non-numeric config gives 0.
        iRequire = getConfigInfo("daily_hpd")
        If (IsNumeric(iRequire)) Then
            iRequire = CDbl(iRequire)
        Else
            iRequire = 0
        End If
        objVML.gfVMLOverLoad = iRequire

        objVML.gsVMLNormalLegnd = getRes("plan_res", "NormalWork")
        objVML.gsVMLOverTimeLegend = getRes("plan_res", "OverLoadWork")
        objVML.gsVMLTooLowSeries = getRes("plan_res", "TooLowWork")
        objVML.gsVMLXcoordinateText = getRes("pdaily_res", "ptMONTHRPT_WFORCE")
        objVML.TooLowThreshold = toolowcontrol

        objVML.gbVMLShowBarText = chkdisplay

        ' iValidLabel turns True after the first group is written. That way garrVMLBarLabel is
        ' filled only once, holding one entry per bar in a group, and every group shares it.
        iValidLabel = False

        ' arrUser may be Nothing when no one qualifies. IsArray then skips all data filling.
        arrUser = GetValidUserList()

        ' USER layout has one group per user, and that user's bars are the periods. iMaxY keeps
        ' counting across users, so data for user k starts at k times the period count.
        If sYcoordinate = "USER" Then
            objVML.gsVMLYcoordinateText = getRes("plan_res", "ptTASK_WORK_MAN")
            iPoint = 0
            iMaxY = 0
            If IsArray(arrUser) Then
                For Each sUserIdx In arrUser
                    ReDim Preserve objVML.garrVMLLabel(iPoint)
                    ' The group label links to progressbar.aspx for this user over the whole
                    ' range. sUserIdx(0) is the user id and sUserIdx(2) the shown name, as they
                    ' are used throughout.
                    objVML.garrVMLLabel(iPoint) = "<a href=""progressbar.aspx?issubmit=Y&chkDate=on&chkAllPerson=on&uguid=" & sUserIdx(0) & "&taskstate=P&datStartDate=" & FmtTime100(sDtstart) & "&datFinishDate=" & FmtTime100(sDtend) & """ target=""_new"">" & sUserIdx(2) & "</a>"
                    iPoint = iPoint + 1
                    If sOverLoadSpan = "DAY" Then
                        arrDate = sDtend
                        ' Day walk example, from the 3rd to the 9th: arrDate goes 9, 8, ..., 3,
                        ' giving 7 bars per user. DateDiff ends the loop once arrDate falls before
                        ' the start.
                        While (DateDiff(DateInterval.Day, CDate(sDtstart), CDate(arrDate)) >= 0)
                            ReDim Preserve objVML.garrVMLData(iMaxY)
                            ReDim Preserve objVML.garrVMLWeekEnd(iMaxY)
                            If Not iValidLabel Then
                                ReDim Preserve objVML.garrVMLBarLabel(iMaxY)
                                objVML.garrVMLBarLabel(iMaxY) = FmtTimeVML(arrDate)
                            End If
                            ' Whatever bWeekEnd holds after the lookup is stored beside the value.
                            ' OutDataTable uses it to hold back the too-low colour.
                            objVML.garrVMLData(iMaxY) = GetOverLoadDaily(sUserIdx(0), arrDate, bWeekEnd)
                            objVML.garrVMLWeekEnd(iMaxY) = bWeekEnd
                            iMaxY += 1
                            arrDate = DateAdd(DateInterval.Day, -1, CDate(arrDate))
                        End While
                        iValidLabel = True
                    ElseIf sOverLoadSpan = "WEEK" Then
                        arrDate = sDtend
                        ' Each week bar runs from dblValue, six days before arrDate, to arrDate.
                        ' With the range snapped to Monday-to-Sunday, the last bar starts exactly
                        ' on sDtstart.
                        dblValue = DateAdd(DateInterval.Day, -6, CDate(arrDate))
                        While (DateDiff(DateInterval.Day, CDate(sDtstart), CDate(dblValue)) >= 0)
                            ReDim Preserve objVML.garrVMLData(iMaxY)
                            ReDim Preserve objVML.garrVMLWeekEnd(iMaxY)
                            If Not iValidLabel Then
                                ReDim Preserve objVML.garrVMLBarLabel(iMaxY)
                                objVML.garrVMLBarLabel(iMaxY) = FmtTimeVML(dblValue) & " ~ " & FmtTimeVML(arrDate)
                            End If
                            objVML.garrVMLData(iMaxY) = GetOverLoad(sUserIdx(0), dblValue, arrDate, bWeekEnd)
                            objVML.garrVMLWeekEnd(iMaxY) = bWeekEnd
                            iMaxY += 1
                            arrDate = DateAdd(DateInterval.Day, -7, CDate(arrDate))
                            dblValue = DateAdd(DateInterval.Day, -6, CDate(arrDate))
                        End While
                        iValidLabel = True
                    ElseIf sOverLoadSpan = "MONTH" Then
                        ' The month walk starts at the month holding sDtend. After each bar,
                        ' dblValue moves back one month and is re-snapped to the 1st, and arrDate
                        ' to that month's last day, so varying month lengths come out right.
                        dblValue = GetFirstDayOfMonth(sDtend)
                        arrDate = GetLastDayOfMonth(sDtend)
                        While (DateDiff(DateInterval.Day, CDate(sDtstart), CDate(dblValue)) >= 0)
                            ReDim Preserve objVML.garrVMLData(iMaxY)
                            ReDim Preserve objVML.garrVMLWeekEnd(iMaxY)
                            If Not iValidLabel Then
                                ReDim Preserve objVML.garrVMLBarLabel(iMaxY)
                                ' Month labels are year-month, with the month padded to two
                                ' digits; for example, month 3 becomes "03".
                                objVML.garrVMLBarLabel(iMaxY) = Year(CDate(dblValue)) & "-" & Right("00" & Month(CDate(dblValue)), 2)
                            End If
                            objVML.garrVMLData(iMaxY) = GetOverLoad(sUserIdx(0), dblValue, arrDate, bWeekEnd)
                            objVML.garrVMLWeekEnd(iMaxY) = bWeekEnd
                            iMaxY += 1
                            dblValue = DateAdd(DateInterval.Month, -1, CDate(dblValue))
                            dblValue = GetFirstDayOfMonth(dblValue)
                            arrDate = GetLastDayOfMonth(dblValue)
                        End While
                        iValidLabel = True
                    ElseIf sOverLoadSpan = "SELECTED" Then
                        ReDim Preserve objVML.garrVMLData(iMaxY)
                        ReDim Preserve objVML.garrVMLWeekEnd(iMaxY)
                        If Not iValidLabel Then
                            ReDim Preserve objVML.garrVMLBarLabel(iMaxY)
                            objVML.garrVMLBarLabel(iMaxY) = FmtTimeVML(sDtstart) & " ~ " & FmtTimeVML(sDtend)
                        End If
                        objVML.garrVMLData(iMaxY) = GetOverLoad(sUserIdx(0), sDtstart, sDtend, bWeekEnd)
                        objVML.garrVMLWeekEnd(iMaxY) = bWeekEnd
                        iMaxY += 1
                        iValidLabel = True
                    End If
                Next
            End If
        Else
            ' Date layout has one group per period and one bar per user inside it. Data is
            ' therefore period-major, and the bar labels are user names taken during the first
            ' period.
            objVML.gsVMLYcoordinateText = getRes("pdaily_res", "msDATE")
            iPoint = 0
            iMaxY = 0
            If sOverLoadSpan = "DAY" Then
                arrDate = sDtend
                While (DateDiff(DateInterval.Day, CDate(sDtstart), CDate(arrDate)) >= 0)
                    ReDim Preserve objVML.garrVMLLabel(iPoint)
                    ' These links pass uguid=all with the period's own dates, where the USER
                    ' layout passes one user id with the whole range.
                    objVML.garrVMLLabel(iPoint) = "<a href=""progressbar.aspx?issubmit=Y&chkDate=on&chkAllPerson=on&uguid=all&taskstate=P&datStartDate=" & FmtTime100(arrDate) & "&datFinishDate=" & FmtTime100(arrDate) & """ target=""_new"">" & FmtTimeVML(arrDate) & "</a>"
                    iPoint += 1
                    ' The period label is added even when no user qualifies, but then no data or
                    ' bar label is written for that period.
                    If IsArray(arrUser) Then
                        For Each sUserIdx In arrUser
                            ReDim Preserve objVML.garrVMLData(iMaxY)
                            ReDim Preserve objVML.garrVMLWeekEnd(iMaxY)
                            If Not iValidLabel Then
                                ReDim Preserve objVML.garrVMLBarLabel(iMaxY)
                                objVML.garrVMLBarLabel(iMaxY) = sUserIdx(2)
                            End If
                            objVML.garrVMLData(iMaxY) = GetOverLoadDaily(sUserIdx(0), arrDate, bWeekEnd)
                            objVML.garrVMLWeekEnd(iMaxY) = bWeekEnd
                            iMaxY += 1
                        Next
                        iValidLabel = True
                    End If
                    arrDate = DateAdd(DateInterval.Day, -1, CDate(arrDate))
                End While
            ElseIf sOverLoadSpan = "WEEK" Then
                arrDate = sDtend
                dblValue = DateAdd(DateInterval.Day, -6, CDate(arrDate))
                While (DateDiff(DateInterval.Day, CDate(sDtstart), CDate(dblValue)) >= 0)
                    ReDim Preserve objVML.garrVMLLabel(iPoint)
                    objVML.garrVMLLabel(iPoint) = "<a href=""progressbar.aspx?issubmit=Y&chkDate=on&chkAllPerson=on&uguid=all&taskstate=P&datStartDate=" & FmtTime100(dblValue) & "&datFinishDate=" & FmtTime100(arrDate) & """ target=""_new"">" & FmtTimeVML(dblValue) & "<br>" & FmtTimeVML(arrDate) & "</a>"
                    iPoint += 1
                    If IsArray(arrUser) Then
                        For Each sUserIdx In arrUser
                            ReDim Preserve objVML.garrVMLData(iMaxY)
                            ReDim Preserve objVML.garrVMLWeekEnd(iMaxY)
                            If Not iValidLabel Then
                                ReDim Preserve objVML.garrVMLBarLabel(iMaxY)
                                objVML.garrVMLBarLabel(iMaxY) = sUserIdx(2)
                            End If
                            objVML.garrVMLData(iMaxY) = GetOverLoad(sUserIdx(0), dblValue, arrDate, bWeekEnd)
                            objVML.garrVMLWeekEnd(iMaxY) = bWeekEnd
                            iMaxY += 1
                        Next
                        iValidLabel = True
                    End If
                    arrDate = DateAdd(DateInterval.Day, -7, CDate(arrDate))
                    dblValue = DateAdd(DateInterval.Day, -6, CDate(arrDate))
                End While
                iValidLabel = True
            ElseIf sOverLoadSpan = "MONTH" Then
                dblValue = GetFirstDayOfMonth(sDtend)
                arrDate = GetLastDayOfMonth(sDtend)
                While (DateDiff(DateInterval.Day, CDate(sDtstart), CDate(dblValue)) >= 0)
                    ReDim Preserve objVML.garrVMLLabel(iPoint)
                    objVML.garrVMLLabel(iPoint) = "<a href=""progressbar.aspx?issubmit=Y&chkDate=on&chkAllPerson=on&uguid=all&taskstate=P&datStartDate=" & FmtTime100(dblValue) & "&datFinishDate=" & FmtTime100(arrDate) & """ target=""_new"">" & Year(CDate(dblValue)) & "-" & Right("00" & Month(CDate(dblValue)), 2) & "</a>"
                    iPoint += 1
                    If IsArray(arrUser) Then
                        For Each sUserIdx In arrUser
                            ReDim Preserve objVML.garrVMLData(iMaxY)
                            ReDim Preserve objVML.garrVMLWeekEnd(iMaxY)
                            If Not iValidLabel Then
                                ReDim Preserve objVML.garrVMLBarLabel(iMaxY)
                                objVML.garrVMLBarLabel(iMaxY) = sUserIdx(2)
                            End If
                            objVML.garrVMLData(iMaxY) = GetOverLoad(sUserIdx(0), dblValue, arrDate, bWeekEnd)
                            objVML.garrVMLWeekEnd(iMaxY) = bWeekEnd
                            iMaxY += 1
                        Next
                        iValidLabel = True
                    End If
                    dblValue = DateAdd(DateInterval.Month, -1, CDate(dblValue))
                    dblValue = GetFirstDayOfMonth(dblValue)
                    arrDate = GetLastDayOfMonth(dblValue)
                End While
                iValidLabel = True
            ElseIf sOverLoadSpan = "SELECTED" Then
                ' SELECTED writes a single period label at index 0 and one bar per user.
                ReDim Preserve objVML.garrVMLLabel(0)
                objVML.garrVMLLabel(0) = "<a href=""progressbar.aspx?issubmit=Y&chkDate=on&chkAllPerson=on&uguid=all&taskstate=P&datStartDate=" & FmtTime100(sDtstart) & "&datFinishDate=" & FmtTime100(sDtend) & """ target=""_new"">" & FmtTimeVML(sDtstart) & "<br>" & FmtTimeVML(sDtend) & "</a>"
                If IsArray(arrUser) Then
                    For Each sUserIdx In arrUser
                        ReDim Preserve objVML.garrVMLData(iMaxY)
                        ReDim Preserve objVML.garrVMLWeekEnd(iMaxY)
                        If Not iValidLabel Then
                            ReDim Preserve objVML.garrVMLBarLabel(iMaxY)
                            objVML.garrVMLBarLabel(iMaxY) = sUserIdx(2)
                        End If
                        objVML.garrVMLData(iMaxY) = GetOverLoad(sUserIdx(0), sDtstart, sDtend, bWeekEnd)
                        objVML.garrVMLWeekEnd(iMaxY) = bWeekEnd
                        iMaxY += 1
                    Next
                End If
                iValidLabel = True
            End If
        End If
    End Function


    ''' <summary>
    ''' Returns the Monday of dtDate's week, treating weeks as Monday to Sunday. Weekday counts
    ''' Sunday as 1, so Sunday steps back 6 days and any other day steps by 2 minus its number;
    ''' Wednesday (4), for example, moves -2. Invalid input returns today, unsnapped.
    ''' </summary>
    Public Function GetFirstDayOfWeek(ByVal dtDate)
        If IsDate(dtDate) Then
            Dim iPtoFirstDay, iValue
            iValue = Weekday(dtDate)
            If iValue = 1 Then
                iPtoFirstDay = -6
            Else
                iPtoFirstDay = 2 - iValue
            End If
            GetFirstDayOfWeek = DateAdd(DateInterval.Day, iPtoFirstDay, dtDate)
        Else
            GetFirstDayOfWeek = Now.Date
        End If
    End Function
    ''' <summary>
    ''' Returns the Sunday that ends dtDate's week. Sunday stays put, and other days move forward 8
    ''' minus their number; Wednesday (4), for example, moves +4. Invalid input returns today.
    ''' </summary>
    Public Function GetLastDayOfWeek(ByVal dtDate)
        If IsDate(dtDate) Then
            Dim iPtoLastDay, iValue
            iValue = Weekday(dtDate)
            If iValue = 1 Then
                iPtoLastDay = 0
            Else
                iPtoLastDay = 8 - iValue
            End If
            GetLastDayOfWeek = DateAdd(DateInterval.Day, iPtoLastDay, dtDate)
        Else
            GetLastDayOfWeek = Now.Date
        End If
    End Function
    ''' <summary>
    ''' Builds a year-month-01 string and parses it with CDate. Non-dates fall back to the current
    ''' month.
    ''' </summary>
    Public Function GetFirstDayOfMonth(ByVal dtDate)
        If Not IsDate(dtDate) Then
            dtDate = Now.Date
        End If
        GetFirstDayOfMonth = CDate(Year(CDate(dtDate)) & "-" & Month(CDate(dtDate)) & "-" & "01")
    End Function
    ''' <summary>
    ''' Adds one month to the first of the month, then steps back a day, so the result follows the
    ''' month's length; a leap-year February gives the 29th.
    ''' </summary>
    Public Function GetLastDayOfMonth(ByVal dtDate)
        If Not IsDate(dtDate) Then
            dtDate = Now.Date
        End If
        GetLastDayOfMonth = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, GetFirstDayOfMonth(dtDate)))
    End Function
    ''' <summary>
    ''' Selects user records from getUserList by matching strUguid, a comma-separated list of user
    ''' ids, "[department]" tokens and "&lt;project&gt;" tokens. Returns Nothing when none match;
    ''' otherwise returns the matching records in getUserList order.
    ''' </summary>
    Public Function GetValidUserList()
        Dim arrUser, aUser, arrRet, iValidCount, bSelected
        iValidCount = 0
        arrUser = getUserList()
        arrRet = Nothing
        If IsArray(arrUser) Then
            For Each aUser In arrUser
                bSelected = False
                ' Wrapping both sides in commas makes the match whole-token, so id 12 does not
                ' match inside 112. An explicitly listed user is selected without the flag and
                ' status checks below.
                If InStr("," & strUguid & ",", "," & aUser(0) & ",") > 0 Then
                    bSelected = True
                ElseIf UCase(aUser(3) & "") = "Y" And getUserValue(aUser(0), "status") = "Y" Then
                    If strUguid = "" Then
                        bSelected = True
                    ElseIf InDepartment(strUguid, aUser(0)) Then
                        bSelected = True
                    ElseIf InProject(strUguid, aUser(0)) Then
                        bSelected = True
                    Else
                        bSelected = False
                    End If
                Else
                    bSelected = False
                End If
                If bSelected Then
                    ReDim Preserve arrRet(iValidCount)
                    arrRet(iValidCount) = aUser
                    iValidCount += 1
                End If
            Next
        End If
        GetValidUserList = arrRet
    End Function
    ''' <summary>
    ''' True when some department whose id appears as a "[id]" token in the list is also the user's
    ''' department. Stops at the first hit.
    ''' </summary>
    Public Function InDepartment(ByVal strDepartmentProjectUser, ByVal sUguid)
        Dim arrDepartment, sDepIdx
        Dim bRet
        bRet = False
        arrDepartment = getCollList("user_department", "")
        If IsArray(arrDepartment) Then
            For Each sDepIdx In arrDepartment
                If InStr("," & strDepartmentProjectUser & ",", ",[" & sDepIdx(0) & "],") > 0 Then '选部门执行
                    If getUserValue(sUguid, "department") = sDepIdx(0) Then
                        bRet = True
                        Exit For
                    End If
                End If
            Next
        End If
        InDepartment = bRet
    End Function
    ''' <summary>
    ''' True when the user is padmin or tadmin of a project listed as a "&lt;id&gt;" token, or is a
    ''' member of it whose flag in column 1 is Y.
    ''' </summary>
    Public Function InProject(ByVal strDepartmentProjectUser, ByVal sUguid)
        Dim arrProject, sprojIdx, arrMember, sMemberIdx
        Dim bRet
        bRet = False
        arrProject = getProjList()
        If IsArray(arrProject) Then
            For Each sprojIdx In arrProject
                If InStr("," & strDepartmentProjectUser & ",", ",<" & sprojIdx(0) & ">,") > 0 Then '选项目执行
                    If getProjValue(sprojIdx(0), "padmin") = sUguid Or getProjValue(sprojIdx(0), "tadmin") = sUguid Then
                        bRet = True
                        Exit For
                    Else
                        arrMember = getPMemList(sprojIdx(0))
                        For Each sMemberIdx In arrMember
                            If UCase(sMemberIdx(1) & "") = "Y" And sMemberIdx(0) & "" = sUguid Then
                                bRet = True
                                Exit For
                            End If
                        Next
                        ' The inner Exit For leaves only the member loop, so this check ends the
                        ' project loop as well.
                        If bRet Then Exit For
                    End If

                End If
            Next
        End If
        InProject = bRet
    End Function

    ''' <summary>
    ''' Writes table rows straight to the response from the arrays GetData filled: one rowspan cell
    ''' per group, then one row per bar. iRequire is read from daily_hpd again, the same source
    ''' GetData used for the chart.
    ''' </summary>
    Public Function OutDataTable()
        Dim strTr, iMaxX
        Dim iRequire
        iRequire = getConfigInfo("daily_hpd")
        If (IsNumeric(iRequire)) Then
            iRequire = CDbl(iRequire)
        Else
            iRequire = 0
        End If
        Dim iR, iX, iY, sColor
        strTr = ""
        iX = 0
        iR = 0
        If IsArray(objVML.garrVMLData) And IsArray(objVML.garrVMLLabel) And IsArray(objVML.garrVMLBarLabel) Then
            Dim iMaxR, iMaxC
            iMaxR = UBound(objVML.garrVMLLabel) + 1
            iMaxC = UBound(objVML.garrVMLData) + 1
            ' Bars per group. For example, 3 users over 7 days gives 3 labels and 21 values, so
            ' iMaxX is 7. This relies on every group having the same number of bars, which
            ' GetData's loops provide.
            iMaxX = iMaxC \ iMaxR
            If sYcoordinate = "USER" Then
                strTr = strTr & "<tr class=""tdtitle"" height=""22"" align=center><td>" & getRes("plan_res", "ptTASK_WORK_MAN") & "</td><td>" & getRes("pdaily_res", "msDATE") & "</td><td>" & getRes("pdaily_res", "ptMONTHRPT_WFORCE") & "</tr>" & vbCrLf
                Response.Write(strTr)
                strTr = ""
                For iX = 0 To iMaxR - 1
                    strTr = strTr & "<tr align=center>"
                    strTr = strTr & "<td rowspan=" & iMaxX & ">" & objVML.garrVMLLabel(iX) & "</td>" & vbCrLf
                    Response.Write(strTr)
                    strTr = ""
                    ' Walks each user's block backwards so rows run oldest period first, since
                    ' GetData stored them newest first. iY - iR is the bar's position in the block
                    ' and indexes the shared bar labels.
                    For iY = iR + iMaxX - 1 To iR Step -1
                        ' The first row printed for a group continues the row that holds the
                        ' rowspan cell, so only later rows open a new one.
                        If iY <> iR + iMaxX - 1 Then strTr = strTr & "<tr align=center>"
                        ' Colour rule example with daily_hpd 8 and threshold 4: 9 is overtime, 3
                        ' on a weekday is too low, and 3 on a weekend or 6 stays black. The
                        ' overtime test is checked first.
                        If CDbl(objVML.garrVMLData(iY)) > iRequire Then
                            sColor = objVML.gsVMLOverTimeColor
                        ElseIf Not objVML.garrVMLWeekEnd(iY) And CDbl(objVML.garrVMLData(iY)) < CDbl(toolowcontrol) Then
                            sColor = objVML.gsVMLTooLowColor
                        Else
                            sColor = "black"
                        End If
                        strTr = strTr & "<td>" & objVML.garrVMLBarLabel(iY - iR) & "</td><td align=right><font color=""" & sColor & """>" & objVML.garrVMLData(iY) & "</font></td></tr>" & vbCrLf
                        Response.Write(strTr)
                        strTr = ""
                    Next
                    iR = iR + iMaxX
                Next
            Else
                strTr = strTr & "<tr class=""tdtitle"" height=""22"" align=center><td>" & getRes("pdaily_res", "msDATE") & "</td><td>" & getRes("plan_res", "ptTASK_WORK_MAN") & "</td><td>" & getRes("pdaily_res", "ptMONTHRPT_WFORCE") & "</tr>" & vbCrLf
                Response.Write(strTr)
                strTr = ""
                ' Periods were stored newest first, so groups are written from the last index down
                ' to put the oldest period at the top. iR is recomputed from iX for each group,
                ' and users inside a group keep their list order.
                For iX = iMaxR - 1 To 0 Step -1
                    iR = iX * iMaxX
                    strTr = strTr & "<tr align=center>"
                    strTr = strTr & "<td rowspan=" & iMaxX & ">" & objVML.garrVMLLabel(iX) & "</td>" & vbCrLf
                    Response.Write(strTr)
                    strTr = ""
                    For iY = iR To iR + iMaxX - 1 Step 1
                        If iY <> iR Then strTr = strTr & "<tr align=center>"
                        If CDbl(objVML.garrVMLData(iY)) > iRequire Then
                            sColor = objVML.gsVMLOverTimeColor
                        ElseIf Not objVML.garrVMLWeekEnd(iY) And CDbl(objVML.garrVMLData(iY)) < CDbl(toolowcontrol) Then
                            sColor = objVML.gsVMLTooLowColor
                        Else
                            sColor = "black"
                        End If
                        strTr = strTr & "<td>" & objVML.garrVMLBarLabel(iY - iR) & "</td><td align=right><font color=""" & sColor & """>" & objVML.garrVMLData(iY) & "</font></td></tr>" & vbCrLf
                        Response.Write(strTr)
                        strTr = ""
                    Next
                    iR = iR + iMaxX
                Next
            End If
        End If
    End Function
End Class
