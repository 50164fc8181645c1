' Renders a project health monitor page. Page_Load reads the report window, project, version and
' period from the query string and stores them in protected fields, falling back to defaults and
' to the first project the logged-in user administers. WriteworktimeTable reads the latest
' estimate baseline for the chosen version and takes the last eight-value group of arrTaskValue.
' From these it derives four deviations (productivity, effectiveness, projected hours and
' projected finish date) and writes them as HTML rows, each with a red or green marker set against
' stored tolerances. getFinishDate turns a count of working days into the date shown in the last
' row. WriteworktimeTable needs arrTaskValue filled and sDtend set by Page_Load before it runs.
Imports System.web
Imports System.Web.UI
Imports System.web.UI.WebControls

Imports seldenix.common


''' <summary>
''' Page class built on EstimateService, whose inherited helpers (getRes, OpenDbRst, getProjList,
''' getWorkDaysBetweenDate and others) supply the data and localized text used below.
''' </summary>
Public Class proj_monitor
    Inherits seldenix.business.EstimateService
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Login-derived values filled by Page_Load from the "guid" and "logip" login keys and the
    ''' server clock; sUGuid is kept apart from msUGuid, which comes from the "gguid" key.
    ''' </summary>
    Protected sUGuid
    Protected sUserName
    Protected sIp
    Protected sTime
    Protected strWelcome
    Public oEdit As New EditPage()
    ''' <summary>
    ''' Currently selected project guid, resolved in Page_Load so that it names a project in the
    ''' user's admin list whenever that list is not empty.
    ''' </summary>
    Protected strPguid As String
    Protected strVGuid As String
    ''' <summary>
    ''' Report window as strings; sDtend is the date the monitor is evaluated at, and
    ''' WriteworktimeTable measures elapsed working days up to it.
    ''' </summary>
    Protected sDtstart As String
    Protected sDtend As String
    Protected lngPeriod As Integer
    Protected strSql As String
    ''' <summary>
    ''' Recordset shared through the class; WriteworktimeTable opens it with the baseline query and
    ''' reads only its first row.
    ''' </summary>
    Protected objRst
    Protected sFlag As String
    Protected sAdminProjListString As String
    ''' <summary>
    ''' Hour totals taken from the last group of arrTaskValue, converted from minutes to hours in
    ''' WriteworktimeTable, and written into the first two rows of the table.
    ''' </summary>
    Protected usedWorktime As Double
    Protected completedWorktime As Double
    Protected plannedWorktime As Double
    ''' <summary>
    ''' Percent deviations for rows one to three; deviation4 is a day difference, or the text "N/A"
    ''' when sDtend falls outside the baseline window.
    ''' </summary>
    Protected deviation1
    Protected deviation2
    ''' <summary>
    ''' Tolerances in percent: threshold is compared with deviation1 to deviation3, while
    ''' thresholdSpan is turned into a day count for deviation4.
    ''' </summary>
    Protected threshold
    Protected deviation3
    Protected deviation4
    Protected thresholdSpan
    ''' <summary>
    ''' Read in groups of eight, where offset 0 is planned time, offset 1 is added to planned time,
    ''' and offsets 3 and 4 are used and completed time, all in minutes.
    ''' </summary>
    Protected arrTaskValue() 'array to store data in worktime table
    Protected arrDate()
    Protected msUGuid

    ''' <summary>
    ''' The header and login check run first, so that the login values read afterwards belong to an
    ''' authenticated session.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()
        msUGuid = utils.getLoginInfo("gguid")
        sDtstart = Me.Request.QueryString("txtdtstart") & ""
        sDtend = Me.Request.QueryString("txtdtend") & ""
        ' If either end of the window is missing, both ends are replaced, giving the month up to
        ' today, so a half-filled range never reaches the queries.
        If sDtstart & "" = "" Or sDtend & "" = "" Then
            sDtstart = DateAdd("m", -1, Now.Date)
            sDtend = DateAdd("m", 0, Now.Date)
        End If
        sFlag = ""
        sFlag = Me.Request.QueryString("flag") & ""
        If sFlag = "" Then
            sFlag = "N"
        End If
        ' Project choice order: the lastpcd parameter, then getLastPCd, then the admin list check
        ' below.
        strPguid = Me.Request.QueryString("lastpcd") & ""
        If strPguid = "" Then
            strPguid = getLastPCd()
        End If
        sAdminProjListString = getUadminProjList(msUGuid, "", True)
        ' The membership test is a substring search in the comma-separated admin list. A project
        ' outside the list is replaced by the first entry, so "a,b,c" yields "a", and an empty
        ' list yields "".
        If strPguid = "" Or InStr(sAdminProjListString, strPguid) = 0 Then
            If sAdminProjListString <> "" Then
                If InStr(sAdminProjListString, ",") > 0 Then
                    ' InStr is 1-based and Substring is 0-based, so subtracting one takes exactly
                    ' the text before the first comma.
                    strPguid = sAdminProjListString.Substring(0, InStr(sAdminProjListString, ",") - 1)
                Else
                    strPguid = sAdminProjListString
                End If
            Else
                strPguid = ""
            End If
        End If
        strVGuid = Me.Request.QueryString("cboVersion")
        ' The period defaults to 7. Otherwise the query string text is converted implicitly to
        ' Integer.
        If Me.Request.QueryString("cboPeriod") & "" = "" Then
            lngPeriod = 7
        Else
            lngPeriod = Me.Request.QueryString("cboPeriod")
        End If
        sUGuid = getLoginInfo("guid")
        sUserName = getUserValue(sUGuid, "uname")

        sIp = getLoginInfo("logip")
        ' Round-trips the current time through the server date string, so sTime holds the server's
        ' view of now as a Date.
        sTime = CDate(getDateServerString(FmtTime(Now)))

    End Sub

    ''' <summary>
    ''' Linear scan of getProjList rows: column 0 is matched as text against sPguid and column 2 is
    ''' returned from the first match, or "" if no row matches.
    ''' </summary>
    Function GetProjectName(ByVal sPguid)
        Dim v, s
        v = getProjList()
        GetProjectName = ""
        For Each s In v
            If s(0) & "" = sPguid Then

                GetProjectName = s(2)
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Builds OPTION tags from every project row. When bonlyvalid is set, rows whose column 6 is
    ''' not "Y" are skipped. Each label is built from the name in column 2, the user name looked up
    ''' from column 4 and a localized valid/invalid tag, all HTML-encoded.
    ''' </summary>
    Function getProjectList(ByVal uguid, ByVal ovalue, ByVal ocaption, ByVal bonlyvalid, ByRef oselected)
        Dim dptlist, s, vv, op
        Dim bwrite, oobvalid

        getProjectList = ""
        ' The ByRef flag starts as False and becomes True only if some written row matches ovalue,
        ' so callers can tell whether the preselected value was found.
        oselected = False
        ' A non-empty caption adds a leading option with an empty value, usually acting as a
        ' "choose one" entry.
        If ocaption <> "" Then
            getProjectList = getProjectList & "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        End If
        dptlist = getUProjList(uguid)
        vv = getProjList()
        For Each s In vv
            op = s(0)
            bwrite = True
            If bonlyvalid And s(6) & "" <> "Y" Then bwrite = False
            If s(6) & "" = "Y" Then '增加对 tuser表中valid列的判断
                oobvalid = getRes("infolist_res", "VALID_Y")
            Else
                oobvalid = getRes("infolist_res", "VALID_N")
            End If

            If bwrite Then
                ' The matching row is marked SELECTED and its label is wrapped in asterisks to
                ' make it stand out in the list.
                If ovalue = op Then
                    getProjectList = getProjectList & "<OPTION value='" & HtmlEncode(op) & "' SELECTED>*" & HtmlEncode(s(2)) & "(" & HtmlEncode(getUserValue(s(4), "uname")) & ") [" & HtmlEncode(oobvalid) & "]*</OPTION>" & vbCrLf
                    oselected = True
                Else
                    getProjectList = getProjectList & "<OPTION value='" & HtmlEncode(op) & "'>" & HtmlEncode(s(2)) & " (" & HtmlEncode(getUserValue(s(4), "uname")) & ") [" & HtmlEncode(oobvalid) & "]</OPTION>" & vbCrLf
                End If

            End If

        Next

    End Function

    ''' <summary>
    ''' The field, table and condition are joined into the statement text as they are given, so
    ''' sWhere must be a complete SQL condition; the count comes from getSQLCount2.
    ''' </summary>
    Function GetNum(ByVal sField, ByVal sTable, ByVal sWhere)
        Dim strSql
        strSql = ""
        GetNum = getSQLCount2(strSql, "select count(" & sField & ") from " & sTable & " where " & sWhere & "")
    End Function

    ''' <summary>
    ''' Same shape as GetNum but with sum(), so it returns the total of sField over the rows
    ''' matching sWhere.
    ''' </summary>
    Function GetSum(ByVal sField, ByVal sTable, ByVal sWhere)
        Dim strSql
        strSql = ""
        GetSum = getSQLCount2(strSql, "select sum(" & sField & ") from " & sTable & " where " & sWhere & "")
    End Function

    ''' <summary>
    ''' Writes the four health rows for version vguid as of finishDate. Nothing is written when
    ''' vguid is empty or when no baseline row matches.
    ''' </summary>
    Function WriteworktimeTable(ByVal pguid, ByVal vguid, ByVal finishDate)
        Dim estimateFinishDate '计划完成时间
        Dim estimateSpan '计划耗时
        Dim deviationSpan '偏差耗时
        Dim deviationPercent '偏差百分比
        Dim difference
        Dim operateDay '已运行时间
        Dim plannedWorktimeMinutes
        Dim actionIndex As Integer '工时数组行号
        Dim actualFinishDate
        Dim sValue
        Dim spanThreshold
        '页面需要显示的变量
        Dim planduration


        Dim baselineStartDate
        If vguid <> "" Then


            strSql = "select top 1 new_worktime_warp,new_span_warp,estimate_finishdate,estimate_worktime,startdate "
            strSql = strSql & " from proj_state "
            ' Picks the newest open estimate-type row whose estimate_time falls before the day
            ' after finishDate, which covers the whole of that calendar day.
            strSql = strSql & " where vguid=" & SqlEncode(vguid) & " and state='O' and (report_type=" & SqlEncodeUnicode("ESTIMATE") & " or report_type=" & SqlEncodeUnicode("FROM_VER") & " or report_type=" & SqlEncodeUnicode("FROM_VER_ADD") & ") and estimate_time<" & SDateTimeEnc(DateAdd("d", 1, CDate(finishDate).Date)) & " order by estimate_time desc"
            Dim sErr
            sErr = ""
            ' A failed query writes the localized database error and ends the response, so no
            ' partial table is emitted.
            If OpenDbRst(sErr, strSql, objRst, False) <> 0 Then
                HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
                HttpContext.Current.Response.End()
            End If
            If Not objRst.eof Then

                sValue = objRst("new_worktime_warp").value.ToString() & ""
                If IsNumeric(sValue) Then
                    ' Tolerances are stored multiplied by 100, so 1500 becomes 15 percent. A non-numeric
                    ' value gives 0, and then any nonzero deviation shows red.
                    threshold = Math.Round(CDbl(sValue) / 100, 2)
                Else
                    threshold = 0
                End If
                ' Same scaling as the worktime tolerance; thresholdSpan is later applied as a
                ' percentage of the baseline's working-day length.
                sValue = objRst("new_span_warp").value.ToString() & ""
                If IsNumeric(sValue) Then
                    thresholdSpan = Math.Round(CDbl(sValue) / 100, 2)
                Else
                    thresholdSpan = 0
                End If
                sValue = objRst("estimate_finishdate").value.ToString() & ""
                If IsDate(sValue) Then
                    estimateFinishDate = FmtTime100(sValue)
                End If
                sValue = objRst("estimate_worktime").value.ToString() & ""
                If IsNumeric(sValue) Then
                    estimateSpan = CDbl(sValue)
                Else
                    estimateSpan = 0
                End If
                sValue = objRst("startdate").value.ToString() & ""
                If IsDate(sValue) Then
                    baselineStartDate = FmtTime100(sValue)
                End If

                ' Start of the last eight-value group. For UBound 23 the array holds 24 values,
                ' 24/8 = 3 groups, and (3-1)*8 = 16.
                actionIndex = ((UBound(arrTaskValue, 1) + 1) / 8 - 1) * 8
                usedWorktime = arrTaskValue(actionIndex + 3)
                completedWorktime = arrTaskValue(actionIndex + 4)
                plannedWorktime = arrTaskValue(actionIndex)
                ' Adds offset 1 to planned time while both are still in minutes, before the
                ' divisions by 60 below.
                planduration = arrTaskValue(actionIndex + 1) + plannedWorktime
                ' Working days from the baseline start to the end of the report window, which
                ' serves as the elapsed time for the projection.
                operateDay = getWorkDaysBetweenDate("", baselineStartDate, sDtend)
                '工时\分钟 
                usedWorktime = Math.Round((usedWorktime / 60), 2)
                completedWorktime = Math.Round((completedWorktime / 60), 2)
                plannedWorktime = Math.Round((plannedWorktime / 60), 2)
                ' plannedWorktimeMinutes is assigned again in every branch of the planduration
                ' test below, so this rounding does not reach the output.
                plannedWorktimeMinutes = Math.Round((plannedWorktimeMinutes / 60), 2)
                estimateSpan = Math.Round((estimateSpan / 60), 2)
                If IsDate(estimateFinishDate) Then
                    ' Baseline length in working days, from its start to its estimated finish; it
                    ' stays 0 when the baseline has no valid finish date.
                    actualFinishDate = getWorkDaysBetweenDate("", baselineStartDate, estimateFinishDate)

                Else
                    actualFinishDate = 0

                End If
                If planduration <> 0 Then
                    ' Completion ratio scaled by 10000. For completedWorktime 50 and planduration
                    ' 200 it gives 2500, meaning 25 percent.
                    deviationPercent = CLng(completedWorktime / planduration * 10000)
                    If deviationPercent <> 0 Then
                        ' Projects the final hours from progress so far. With usedWorktime 60,
                        ' ratio 2500 and estimateSpan equal to planduration, this is 60*10000/2500
                        ' = 240.
                        plannedWorktimeMinutes = Math.Round(usedWorktime * 10000 / deviationPercent * (estimateSpan / planduration), 2)
                        ' Projects total working days the same way. With operateDay 10 and ratio
                        ' 2500, deviationSpan = 40.
                        deviationSpan = CLng(operateDay * 10000.0 / deviationPercent * (estimateSpan / planduration))
                    Else
                        plannedWorktimeMinutes = 0
                        deviationSpan = 0
                    End If
                Else
                    deviationPercent = 0
                    plannedWorktimeMinutes = 0
                    deviationSpan = 0
                End If


                '工时计算方法：计划工时=已完成工时/计划完成的百分比*计划工时
                '计划耗时计算方法：计划耗时=实际耗时/计划完成工时的百分比*已运行天数
                '计划完成日期计算方法：开始时间+计划耗时
                If completedWorktime <> 0 Then
                    ' Percent of used hours over completed hours. For used 60 and completed 50
                    ' this is (60-50)/50*100 = 20.
                    deviation1 = Math.Round((usedWorktime - completedWorktime) / completedWorktime * 100, 2)

                Else
                    deviation1 = 0
                End If
                If plannedWorktime <> 0 Then
                    ' Percent by which completed hours differ from planned hours; it is negative
                    ' when work lags the plan.
                    deviation2 = Math.Round(((completedWorktime - plannedWorktime) / plannedWorktime * 100), 2)
                Else
                    deviation2 = 0
                End If

                If (estimateSpan) <> 0 Then
                    ' Percent by which projected hours exceed the estimate. For 240 against 200
                    ' this is 20.
                    deviation3 = Math.Round(((plannedWorktimeMinutes - estimateSpan) / estimateSpan) * 100, 2)

                Else
                    deviation3 = 0
                End If
                If actualFinishDate <> 0 Then
                    ' Projected working days minus baseline working days, a signed day count
                    ' rather than a percentage.
                    deviation4 = deviationSpan - actualFinishDate
                Else
                    deviation4 = 0
                End If

                ' Outside the baseline window, where sDtend is after the estimated finish or
                ' before the start, no finish forecast is made and the date and day fields show
                ' "N/A".
                If DateDiff("d", estimateFinishDate, sDtend) > 0 Or DateDiff("d", sDtend, baselineStartDate) > 0 Then
                    difference = "N/A"
                    deviation4 = "N/A"
                Else
                    difference = getFinishDate(baselineStartDate, deviationSpan, actualFinishDate)
                End If

                Me.Response.Write("<tr><td  align=center colspan=8 height=20></td></tr>")
                Me.Response.Write("<tr><td align =left><table align=center border=0 width =80%>")
                Me.Response.Write("<tr><td></td>")
                Me.Response.Write("<td align=center>" & getRes("pman_res", "pmHealth") & "</td>")
                Me.Response.Write("<td align=center>" & getRes("pman_res", "pmUsed") & "(h)</td>")
                Me.Response.Write("<td align=center>" & getRes("pman_res", "pmFinished") & "(h)</td>")
                Me.Response.Write("<td align=center>" & getRes("pman_res", "pmWarp") & "(%)</td>")
                Me.Response.Write("<td align=center>" & getRes("pman_res", "pmWarpValue") & "(%)</td>")
                Me.Response.Write("</tr><tr><td align=center bgcolor=#5FBAFF width=100px><font color=#FFFFFF>" & getRes("pman_res", "pmProductivity") & "</font></td>")
                Me.Response.Write("<td align=center>")
                ' Each health marker is red only when the absolute deviation exceeds the
                ' tolerance, so a value equal to the tolerance stays green.
                If Math.Abs(deviation1) > threshold Then
                    Me.Response.Write("<img src='../images/red_circle.gif' align='absmiddle'>")
                Else
                    Me.Response.Write("<img src='../images/green_circle.gif' align='absmiddle'>")
                End If
                Me.Response.Write("</td>")
                Me.Response.Write("<td align=center><input id=usedWorktime name=usedWorktime class=read readonly style=width:120px value=" & usedWorktime & "></TD>")
                Me.Response.Write("<td align=center><input id=CompletedWorktime name=CompletedWorktime class=read readonly style=width:120px value=" & completedWorktime & "></td>")
                Me.Response.Write("<td align=center>")
                If Math.Abs(deviation1) > threshold Then
                    Me.Response.Write("<input id=deviation1 name=deviation1 class=read readonly style=BACKGROUND-COLOR:red;width:120px  value=" & deviation1 & ">")
                Else
                    Me.Response.Write("<input id=deviation1 name=deviation1 class=read readonly style=width:120px value=" & deviation1 & ">")
                End If
                Me.Response.Write("</td>")
                Me.Response.Write("<td align=center><input id=threshold1 name=threshold1 class=read readonly style=width:120px value=" & threshold & "></td>")
                Me.Response.Write("</tr></table></td></tr><td  ></td>")
                Me.Response.Write("<tr><td align =left><table align=center border=0 width =80%>")
                Me.Response.Write("<tr><td></td>")
                Me.Response.Write("<td align=center>" & getRes("pman_res", "pmHealth") & "</td>")
                Me.Response.Write("<td align=center>" & getRes("pman_res", "pmFinished") & "(h)</td>")
                Me.Response.Write("<td align=center>" & getRes("pman_res", "pmPlan_use") & "(h)</td>")
                Me.Response.Write("<td align=center>" & getRes("pman_res", "pmWarp") & "(%)</td>")
                Me.Response.Write("<td align=center>" & getRes("pman_res", "pmWarpValue") & "(%)</td>")
                Me.Response.Write("</tr><tr>")
                Me.Response.Write("<td align=center bgcolor=#5FBAFF width=100px><font color=#FFFFFF>" & getRes("pman_res", "pmEffectiveness") & "</font></td>")
                Me.Response.Write("<td align=center>")
                If Math.Abs(deviation2) > threshold Then
                    Me.Response.Write("<img src='../images/red_circle.gif' align='absmiddle'>")
                Else
                    Me.Response.Write("<img src='../images/green_circle.gif' align='absmiddle'>")
                End If
                Me.Response.Write("</td>")
                Me.Response.Write("<td align=center><input id=CompletedWorktime1 name=CompletedWorktime1 class=read readonly style=width:120px value=" & completedWorktime & "></TD>")
                Me.Response.Write("<td align=center><input id=plannedWorktime name=plannedWorktime class=read readonly style=width:120px value=" & plannedWorktime & "></td>")
                Me.Response.Write("<td align=center>")
                If Math.Abs(deviation2) > threshold Then
                    Me.Response.Write("<input id=deviation2 name=deviation2 class=read readonly style=BACKGROUND-COLOR:red;width:120px  value=" & deviation2 & ">")
                Else
                    Me.Response.Write("<input id=deviation2 name=deviation2 class=read readonly style=width:120px value=" & deviation2 & ">")
                End If
                Me.Response.Write("</td>")
                Me.Response.Write("<td align=center><input id=threshold2 name=threshold2 class=read readonly style=width:120px value=" & threshold & "></td>")
                Me.Response.Write("</tr></table></td></tr><td  ></td>")
                Me.Response.Write("<tr><td align =left><table align=center border=0 width =80%>")
                Me.Response.Write("<tr><td></td>")
                Me.Response.Write("<td align=center>" & getRes("pman_res", "pmHealth") & "</td>")
                Me.Response.Write("<td align=center>" & getRes("pman_res", "pmForcast") & "(h)</td>")
                Me.Response.Write("<td align=center>" & getRes("pman_res", "pmEstimate") & "(h)</td>")
                Me.Response.Write("<td align=center>" & getRes("pman_res", "pmWarp") & "(%)</td>")
                Me.Response.Write("<td align=center>" & getRes("pman_res", "pmWarpValue") & "(%)</td>")
                Me.Response.Write("</tr><tr>")
                Me.Response.Write("<td align=center bgcolor=#5FBAFF width=100px><font color=#FFFFFF>" & getRes("pman_res", "pmRisk") & "1</font></td>")
                Me.Response.Write("<td align=center>")
                If Math.Abs(deviation3) > threshold Then
                    Me.Response.Write("<img src='../images/red_circle.gif' align='absmiddle'>")
                Else
                    Me.Response.Write("<img src='../images/green_circle.gif' align='absmiddle'>")
                End If
                Me.Response.Write("</td>")

                ' In this row the input cells carry the projected hours and the estimated hours
                ' instead of used and completed hours.
                Me.Response.Write("<td align=center><input id=usedWorktime name=usedWorktime class=read readonly style=width:120px value=" & plannedWorktimeMinutes & "></TD>")
                Me.Response.Write("<td align=center><input id=CompletedWorktime name=CompletedWorktime class=read readonly style=width:120px value=" & estimateSpan & "></td>")
                Me.Response.Write("<td align=center>")
                If Math.Abs(deviation3) > threshold Then
                    Me.Response.Write("<input id=deviation3 name=deviation3 class=read readonly style=BACKGROUND-COLOR:red;width:120px  value=" & deviation3 & ">")
                Else
                    Me.Response.Write("<input id=deviation3 name=deviation3 class=read readonly style=width:120px value=" & deviation3 & ">")
                End If
                Me.Response.Write("</td>")
                Me.Response.Write("<td align=center><input id=threshold3 name=threshold3 class=read readonly style=width:120px value=" & threshold & "></td>")
                Me.Response.Write("</tr></table></td></tr>")
                Me.Response.Write("</tr></table></td></tr><td  ></td>")
                Me.Response.Write("<tr><td align =left><table align=center border=0 width =80%>")
                Me.Response.Write("<tr><td></td>")
                Me.Response.Write("<td align=center>" & getRes("pman_res", "pmHealth") & "</td>")
                Me.Response.Write("<td align=center>" & getRes("pman_res", "pmForcast") & "(date)</td>")
                Me.Response.Write("<td align=center>" & getRes("pman_res", "pmEstimate") & "(date)</td>")
                Me.Response.Write("<td align=center>" & getRes("pman_res", "pmDifference") & "(days)</td>")
                Me.Response.Write("<td align=center>" & getRes("pman_res", "pmWarpValue") & "(days)</td>")
                Me.Response.Write("</tr><tr>")
                Me.Response.Write("<td align=center bgcolor=#5FBAFF width=100px><font color=#FFFFFF>" & getRes("pman_res", "pmRisk") & "2</font></td>")
                Me.Response.Write("<td align=center>")
                ' Rounds the day tolerance up to a whole number of days, since CInt alone may
                ' round up or down. With thresholdSpan 15 and 22 baseline days, 3.3 becomes 4, and
                ' 3.6 also becomes 4.
                If thresholdSpan * actualFinishDate / 100 - CInt(thresholdSpan * actualFinishDate / 100) > 0 Then
                    spanThreshold = CInt(thresholdSpan * actualFinishDate / 100) + 1
                Else
                    spanThreshold = CInt(thresholdSpan * actualFinishDate / 100)
                End If
                ' An "N/A" deviation4 gets no marker and only a blank cell, because Math.Abs needs
                ' a number.
                If IsNumeric(deviation4) Then
                    If Math.Abs(deviation4) > spanThreshold Then
                        Me.Response.Write("<img src='../images/red_circle.gif' align='absmiddle'>")
                    Else
                        Me.Response.Write("<img src='../images/green_circle.gif' align='absmiddle'>")
                    End If
                Else
                    Me.Response.Write("&nbsp;")
                End If
                Me.Response.Write("</td>")
                Me.Response.Write("<td align=center><input id=usedWorktime name=usedWorktime class=read readonly style=width:120px value=" & difference & "></TD>")
                ' Shows the baseline's estimated finish date next to the forecast date in the
                ' difference field.
                Me.Response.Write("<td align=center><input id=CompletedWorktime name=CompletedWorktime class=read readonly style=width:120px value=" & FmtTime100(estimateFinishDate) & "></td>")
                Me.Response.Write("<td align=center>")
                If IsNumeric(deviation4) Then
                    If Math.Abs(deviation4) > spanThreshold Then
                        Me.Response.Write("<input id=deviation4 name=deviation4 class=read readonly style=BACKGROUND-COLOR:red;width:120px  value=" & deviation4 & ">")
                    Else
                        Me.Response.Write("<input id=deviation4 name=deviation4 class=read readonly style=width:120px value=" & deviation4 & ">")
                    End If
                Else
                    Me.Response.Write("<input id=deviation4 name=deviation4 class=read readonly style=width:120px value=" & deviation4 & ">")
                End If

                Me.Response.Write("</td>")
                Me.Response.Write("<td align=center><input id=threshold4 name=threshold4 class=read readonly style=width:120px value=" & spanThreshold & "></td>")
                Me.Response.Write("</tr></table></td></tr>")

            End If
        End If
    End Function

    ''' <summary>
    ''' Counts span working days forward from startDate, where a working day is one styled DSNORMAL
    ''' in the CAL_DEFAULT calendar, and returns the formatted date reached. It returns "" for a
    ''' non-date start.
    ''' </summary>
    Function getFinishDate(ByVal startDate, ByVal span, ByVal estimateSpan)
        Dim i As Integer
        getFinishDate = startDate
        If IsDate(startDate) Then
            ' When the projection exceeds the baseline by more than 30 days, localized "too much"
            ' text is returned instead of a date, which also bounds the loop below.
            If span - estimateSpan <= 30 Then

                ' i starts at 0, and only working days increase it. If three of the next four days
                ' are DSNORMAL, span 3 moves the date four days, and a span of 0 or less returns
                ' startDate unchanged but formatted.
                Do While i < span
                    getFinishDate = DateAdd(DateInterval.Day, 1, getFinishDate)
                    If getDateStyleForDay("CAL_DEFAULT", getFinishDate) & "" = "DSNORMAL" Then
                        i = i + 1
                    End If
                Loop
                getFinishDate = fmttime100(getFinishDate)
            Else
                getFinishDate = getRes("pman_res", "pmTooMuch")
            End If
        Else
            getFinishDate = ""
        End If
    End Function

End Class
