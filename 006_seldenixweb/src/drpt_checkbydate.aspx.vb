Imports seldenix.common
Imports seldenix.common.utils
''' <summary>
''' Page that lists daily task-content entries within a date range, limited to tasks the logged-in
''' user checks or projects that user administers, and builds the rows of the result table as one
''' HTML string in GetList.
''' </summary>
Public Class drpt_checkbydate
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These members are declared without types, so each is an Object that may hold a string, a
    ''' number or an array, depending on the step that last set it.
    ''' </summary>
    Protected i, ii, sGuidListString, strDate, sCDate, sCaltype, sTmpDate
    Protected issubmit, sparent, spname, fullpath, state, lprocess
    Protected GetList, strClassNm, uguid, ucode, uname, disname, disuname, dispname, attachfiles0
    ''' <summary>
    ''' subTable holds the work-content lines of one entry, and rowW holds the rowSpan attribute
    ''' that makes the entry's own cells span those lines; the f-prefixed values are hours used to
    ''' build the edit link.
    ''' </summary>
    Protected subTable, rowW, avalue, tcguid, fTotalTime, fTotalOverTime, fOtherTime, fOtherOverTime, fTime, fOverTime

    ''' <summary>
    ''' mlngTotalPgs first receives the record count and is then turned into a page count, while
    ''' mlngTotalRds keeps the record count.
    ''' </summary>
    Protected strWhere, iCurPage, strSql, objRst, strOrder, sOrderBy
    Protected mlngTotalPgs, mlngTotalRds
    ''' <summary>
    ''' Resource labels loaded once per request and passed together to getTaskTitleByRst2 for each
    ''' row's task tooltip.
    ''' </summary>
    Protected gsColonTip, msTASK_STATE, ptDirTask, ptPlanDur, msWork_WorkTime, ptHOUR, ptMONTHRPT_TIME
    Protected ptTASK_LIST_WORK_MAN, ptTASK_LIST_CONF_MAN, ptTaskProgress
    ''' <summary>
    ''' A single business object serves the whole request: it supplies the last work date, the
    ''' work-content lines and the per-user and per-entry hours.
    ''' </summary>
    Protected objDaily As New seldenix.business.daily
    ''' <summary>
    ''' Range bounds come from the query string, or from getReportDuration when either one is blank.
    ''' </summary>
    Protected strStartDate, strFinishDate

#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Only calls InitializeComponent, which is empty.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置初始化页的用户代码
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs in order: header and login check, labels, query parameters, sort order, then an early
    ''' exit unless issubmit is Y; otherwise it counts matches, clamps the page, queries one page of
    ''' rows and appends their HTML.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        WriteAspHeader()
        '判断是否已经登录
        LoginCheck()

        ' The labels are loaded before the issubmit check, so they are set even when the page only
        ' shows the search prompt.
        gsColonTip = getRes("pub_res", "gsColonTip")
        msTASK_STATE = getRes("pdaily_res", "msTASK_STATE")
        ptDirTask = getRes("pub_res", "ptDirTask") '"任务分类"
        ptPlanDur = getRes("plan_res", "ptPlanDur") '计划工期
        msWork_WorkTime = getRes("pman_res", "msWork_WorkTime") '工时
        ptHOUR = getRes("plan_res", "ptHOUR")
        ptMONTHRPT_TIME = getRes("pdaily_res", "ptMONTHRPT_TIME") '申报时间
        ptTASK_LIST_WORK_MAN = getRes("plan_res", "ptTASK_LIST_WORK_MAN")
        ptTASK_LIST_CONF_MAN = getRes("plan_res", "ptTASK_LIST_CONF_MAN")
        ptTaskProgress = getRes("plan_res", "ptTaskProgress")

        ' Appending "" turns a missing query value (Nothing) into an empty string, so the blank
        ' checks below work.
        strStartDate = Request.QueryString("datstartdate") & ""
        strFinishDate = Request.QueryString("datfinishdate") & ""
        issubmit = Request.QueryString("issubmit") & ""
        uguid = Request.QueryString("uguid") & ""
        '需要先判断日期初始化值
        If Trim(strStartDate & "") = "" Or Trim(strFinishDate & "") = "" Then
            ' The call is given today's date and both bound variables, and it supplies the range
            ' that is used when either bound is missing.
            Call seldenix.common.utils.getReportDuration(System.DateTime.Now.Date, strStartDate, strFinishDate)
        End If

        ' odr encodes the sort: its magnitude picks the column and a negative sign means
        ' descending, so -3 sorts by project name descending.
        If Request.QueryString("odr") & "" <> "" Then
            sOrderBy = CLng(Request.QueryString("odr"))
        Else
            sOrderBy = 2
        End If
        ' An odr of 0 is treated like a missing one and falls back to input date ascending.
        If sOrderBy = 0 Then
            sOrderBy = 2
        End If
        strOrder = ""

        Select Case sOrderBy
            Case 1 '//按姓名的升序
                strOrder = " order by sys_user.uname"
            Case -1 '//按姓名的降序
                strOrder = " order by sys_user.uname desc"
            Case 2 '//按申报时间的升序
                strOrder = " order by daily_taskcontent.inputdate"
            Case -2 '//按申报时间的降序
                strOrder = " order by daily_taskcontent.inputdate desc"
            Case 3 '//按项目名的升序
                strOrder = " order by sys_project.pname"
            Case -3 '//按项目名的降序
                strOrder = " order by sys_project.pname desc"
            Case 4 '//按类型的升序
                strOrder = " order by daily_taskcontent.caltype"
            Case -4 '//按类型的降序
                strOrder = " order by daily_taskcontent.caltype desc"
            Case 5 '//按任务的升序
                strOrder = " order by prm_task.name"
            Case -5 '//按任务的降序
                strOrder = " order by prm_task.name desc"
            Case 6 '//按版本的升序
                strOrder = " order by sys_pver.pvname"
            Case -6 '//按版本的降序
                strOrder = " order by sys_pver.pvname desc"
        End Select
        ' A code outside ±1..±6, for example 7, matches no case and ends up sorting by the entry's
        ' user id.
        If strOrder = "" Then
            strOrder = " order by daily_taskcontent.uguid"
        End If
        '////////////////////////////////日期

        strDate = Request.QueryString("txtdate")
        If strDate = "" Then
            ' With no txtdate, the first ten characters of the last work date are kept as the
            ' date.
            strDate = Mid(objDaily.GetLastDateOfWork, 1, 10)
        End If

        ' This value is only provisional; it is read again and clamped once the page count is
        ' known.
        iCurPage = Request.QueryString("cpg")
        If Not IsNumeric(iCurPage) Then iCurPage = 1

        ' Without issubmit=Y no query runs and GetList only holds the search prompt.
        If issubmit <> "Y" Then
            GetList = "<center><br><br><br>" & getRes("plan_res", "pleasesearch") & "</center>"
            Exit Sub
        End If
        '///////////////////////////////////////////////////////////////////////////
        strWhere = " daily_taskcontent.inputdate>=" & SDateTimeEnc(strStartDate) & " and daily_taskcontent.inputdate<=" & SDateTimeEnc(strFinishDate)
        ' Both conditions use the same login value, so an entry is kept when the user is the
        ' task's checker or the project's admin.
        strWhere = strWhere & " and (prm_task.checkuguid='" & seldenix.common.utils.getLoginInfo("gguid") & "' or sys_project.padmin='" & seldenix.common.utils.getLoginInfo("gguid") & "') "
        If uguid & "" <> "" Then
            ' Single quotes in uguid are doubled before it is placed inside the SQL string
            ' literal.
            strWhere = strWhere & " and daily_taskcontent.uguid='" & Replace(uguid, "'", "''") & "'"
        End If

        '//////////////////////////////////////////////////
        '//下面分页用
        '//取总记录数
        strSql = "select count(daily_taskcontent.gguid) " _
            & " FROM ((daily_taskcontent LEFT JOIN sys_project ON daily_taskcontent.pguid = sys_project.gguid) " _
            & " LEFT JOIN prm_task ON daily_taskcontent.tguid = prm_task.gguid) where " & strWhere

        ' The count uses only the joins that strWhere refers to, so it matches the row set of the
        ' listing query below.
        mlngTotalPgs = db.getSQLCount2("", strSql)

        If mlngTotalPgs <> 0 Then
            mlngTotalRds = mlngTotalPgs
            ' Ceiling division: 45 records with 20 per page gives Int((45+19)/20) = Int(3.2) = 3
            ' pages.
            mlngTotalPgs = Int((mlngTotalPgs + PageRecCount() - 1) / PageRecCount())
        Else
            mlngTotalRds = mlngTotalPgs
        End If
        ' cpg is clamped into 1..page count, so cpg=5 with 3 pages shows page 3; with no records
        ' it becomes 0, but the listing below is skipped then.
        iCurPage = Request.QueryString("cpg")
        If IsNumeric(iCurPage) Then
            iCurPage = CLng(iCurPage)
            If iCurPage < 1 Then
                iCurPage = 1
            ElseIf iCurPage > mlngTotalPgs Then
                iCurPage = mlngTotalPgs
            End If
        Else
            iCurPage = 1
        End If

        '当日期搜了，和排序时添加第二排序段
        If InStr(strOrder, "inputdate") > 0 Then
            strOrder = strOrder & ",sys_user.ucd"
        ElseIf InStr(strOrder, "ucd") > 0 Then
            strOrder = strOrder & ",daily_taskcontent.inputdate"
        Else
            If strOrder <> "" Then
                strOrder = strOrder & ",sys_user.ucd,daily_taskcontent.inputdate"
            Else
                strOrder = strOrder & " order by sys_user.ucd,daily_taskcontent.inputdate"
            End If
        End If

        ' The listing runs only when at least one record matched; otherwise GetList is left as it
        ' was.
        If mlngTotalPgs <> 0 Then

            ' daily_progress and tcguid are aliased because prm_task also has progress and gguid,
            ' and the only unaliased gguid selected is sys_user.gguid, which later serves as the
            ' user id in links.
            strSql = "SELECT daily_taskcontent.inputdate,daily_taskcontent.progress as daily_progress, " _
                & " daily_taskcontent.caltype,daily_taskcontent.checkstate,daily_taskcontent.attachfiles0," _
                & "prm_task.name,prm_task.pguid,prm_task.gguidp,prm_task.progress,prm_task.state,prm_task.startdate," _
                & "prm_task.pduration,prm_task.worktime,prm_task.finishdate,prm_task.testuguid,prm_task.checkuguid," _
                & "sys_project.pname,sys_user.uname,sys_user.ucd ,sys_user.gguid,daily_taskcontent.tguid , daily_taskcontent.gguid as tcguid," _
                & "daily_taskcontent.ucheck,daily_taskcontent.datecheck, sys_pver.pvname,prm_task.vguid " _
                & " FROM ((((daily_taskcontent LEFT JOIN sys_project ON daily_taskcontent.pguid = sys_project.gguid)" _
                & " LEFT JOIN prm_task ON daily_taskcontent.tguid = prm_task.gguid)LEFT JOIN sys_user ON daily_taskcontent.uguid = sys_user.gguid)" _
                & "LEFT JOIN sys_pver ON prm_task.vguid = sys_pver.gguid) " _
                & "where " & strWhere & strOrder

            ' A True result from OpenDbRst is handled as a failure here: an error message is
            ' written and Response.End stops the request.
            If OpenDbRst("", strSql, objRst, True) Then
                Response.Write(getRes("pub_res", "gsDataBaseError"))
                Response.End()
            End If

            ' Rows of earlier pages are skipped, so page 3 with 20 rows per page moves past 40
            ' rows.
            objRst.Move(CInt((iCurPage - 1) * PageRecCount))

            ' At most one page of rows is read; i numbers them for the alternating class and the
            ' row ids.
            For i = 1 To PageRecCount
                If objRst.Eof Then Exit For
                tcguid = objRst("tcguid").Value.ToString()

                ' Even-numbered rows get the td1 class, giving alternate row shading.
                If i Mod 2 = 0 Then
                    strClassNm = "td1"
                Else
                    strClassNm = ""
                End If
                ' sCDate is the formatted time shown in the cell, while sTmpDate is the client
                ' date string used in links and for the daily total.
                sCDate = objRst("inputdate").Value.ToString()
                If sCDate = "" Then
                    sCDate = "&nbsp;"
                Else
                    sCDate = FmtTime2(sCDate)
                End If
                sTmpDate = objRst("inputdate").Value.ToString()
                sTmpDate = getDateClientString(sTmpDate)

                spname = objRst("pguid").Value.ToString()
                sparent = objRst("gguidp").Value.ToString()

                ' The result is used as the title attribute of the task cell, and an empty title
                ' becomes a non-breaking space.
                fullpath = getTaskTitleByRst2(objRst, gsColonTip,
                                              msTASK_STATE, ptDirTask, ptPlanDur,
                                              msWork_WorkTime, ptHOUR, ptMONTHRPT_TIME, ptTASK_LIST_WORK_MAN,
                                              ptTASK_LIST_CONF_MAN, ptTaskProgress) & ""
                If fullpath = "" Then
                    fullpath = "&nbsp;"
                End If

                ' The state text comes from the TCSTATE lookup: Y gets a tooltip with checker and
                ' check time on two lines, X gets the same tooltip in red, N is shown in blue, and
                ' any other value is left plain.
                state = getCollInfo("TCSTATE", objRst("checkstate").Value.ToString(), "")
                If objRst("checkstate").Value.ToString() = "Y" Then
                    state = "<font title=""" & getRes("pdaily_res", "msCHECK_MAN") & ":" _
                      & HtmlEncode(getUserValue(objRst("ucheck").Value.ToString() & "", "uname")) _
                      & Chr(13) & Chr(10) & getRes("pdaily_res", "msCHECK_TIME") & ":" _
                      & objRst("datecheck").Value.ToString() & """>" & state & "</font>"
                Else
                    If objRst("checkstate").Value.ToString() = "X" Then
                        state = "<font color = ""red"" title=""" & getRes("pdaily_res", "msCHECK_MAN") & ":" _
                        & HtmlEncode(getUserValue(objRst("ucheck").Value.ToString() & "", "uname")) _
                        & Chr(13) & Chr(10) & getRes("pdaily_res", "msCHECK_TIME") & ":" _
                        & objRst("datecheck").Value.ToString() & """>" & state & "</font>"
                    Else
                        If objRst("checkstate").Value.ToString() = "N" Then
                            state = "<font color = ""blue"">" & state & "</font>"
                        End If
                    End If
                End If


                ' Progress is stored scaled by 10000, so 5000 becomes 0.5 before FmtPercent
                ' formats it; an empty or non-numeric value makes CDbl throw, lprocess stays "",
                ' and the cell shows a non-breaking space.
                lprocess = ""
                Try
                    lprocess = CDbl(objRst("daily_progress").Value.ToString()) / 10000
                Catch ex As Exception

                End Try
                If CStr(lprocess & "") = "" Then
                    lprocess = "&nbsp;"
                Else
                    lprocess = seldenix.common.utils.FmtPercent(lprocess)
                End If

                sCaltype = getCollInfo("caltype", objRst("caltype").Value.ToString(), "") & ""
                If sCaltype = "" Then
                    sCaltype = "&nbsp;"
                End If

                ' When an array comes back, its first dimension gives the span, so an upper bound
                ' of 2 yields rowSpan = 3; anything else means no work-content lines and no span.
                subTable = objDaily.GetWorkcontentList(tcguid)
                If IsArray(subTable) Then
                    rowW = " rowSpan = " & UBound(subTable, 1) + 1 & " "
                Else
                    rowW = ""
                End If

                ' Non-numeric results from either time call are reset to 0, so the subtractions
                ' below always operate on numbers.
                Call objDaily.GetTotalWorkTimeByUserDate(objRst("gguid").Value.ToString(), sTmpDate, fTotalTime, fTotalOverTime)
                If Not IsNumeric(fTotalTime) Then fTotalTime = 0
                If Not IsNumeric(fTotalOverTime) Then fTotalOverTime = 0

                Call objDaily.GetSumTimeFromWorkContent(objRst("tcguid").Value.ToString(), fTime, fOverTime)
                If Not IsNumeric(fTime) Then fTime = 0
                If Not IsNumeric(fOverTime) Then fOverTime = 0

                ' Hours the user logged on other entries that day, for example 8 total minus 3
                ' here gives 5; these are passed on to the edit page.
                fOtherTime = fTotalTime - fTime
                fOtherOverTime = fTotalOverTime - fOverTime

                ' Names are HTML-encoded before insertion, and an empty result becomes a
                ' non-breaking space so the cell is not empty.
                disname = HtmlEncode(objRst("name").Value.ToString()) & ""
                If disname = "" Then
                    disname = "&nbsp;"
                End If

                disuname = HtmlEncode(objRst("uname").Value.ToString()) & ""
                If disuname = "" Then
                    disuname = "&nbsp;"
                End If

                dispname = HtmlEncode(objRst("pname").Value.ToString()) & ""
                If dispname = "" Then
                    dispname = "&nbsp;"
                End If


                ' The row colour follows the check state: X is red, Y is blue, and other states
                ' use the default colour.
                If objRst("checkstate").Value.ToString() = "X" Then
                    GetList = GetList & "<tr style=""color:red;"" class='" & strClassNm & "' id='td" & i & "' OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','" & strClassNm & "')"">" & vbCrLf
                ElseIf objRst("checkstate").Value.ToString() = "Y" Then
                    GetList = GetList & "<tr style=""color:blue;"" class='" & strClassNm & "' id='td" & i & "' OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','" & strClassNm & "')"">" & vbCrLf
                Else
                    GetList = GetList & "<tr class='" & strClassNm & "' id='td" & i & "' OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','" & strClassNm & "')"">" & vbCrLf
                End If


                ' Every cell carrying rowW spans all of the entry's work-content lines.
                GetList = GetList & "" _
                & "	<td " & rowW & " align=middle>" & disuname & "</td>" & vbCrLf

                ' The date links to drpt_showtask for this user and date, using sTmpDate and the
                ' user's gguid.
                GetList = GetList & "" _
                  & "	<td " & rowW & " align=middle><a href = ""drpt_showtask.aspx?action=check&txtdatesel=" & sTmpDate & "&uguid=" & objRst("gguid").Value.ToString() & """>" _
                 & sCDate & "</a></td>" & vbCrLf


                ' The project cell's tooltip shows the calculation type, and the task cell's
                ' tooltip shows the task path built above.
                GetList = GetList & "" _
                  & "	<td " & rowW & " title = """ & sCaltype & """ align=left>" & dispname & "</td>" & vbCrLf

                GetList = GetList & "" _
                & "	<td " & rowW & " title = """ & fullpath & """ align=left>" & disname & "</td>" & vbCrLf

                GetList = GetList _
                    & "	<td " & rowW & " align=left>" & HtmlEncode(objRst("pvname").Value.ToString()) & "&nbsp;</td>" & vbCrLf
                ' With no work-content lines, one three-column blank fills the line columns;
                ' otherwise only the first line's three values are written on this row, because of
                ' Exit For.
                If rowW = "" Then
                    GetList = GetList _
                        & "	<td colSpan = 3>&nbsp;</td>" & vbCrLf
                Else
                    For Each avalue In subTable
                        GetList = GetList _
                            & "	<td>" & avalue(0) & "</td><td align = ""center"">" & avalue(1) & "</td><td>" & avalue(2) & "</td>" & vbCrLf
                        Exit For
                    Next
                End If


                attachfiles0 = objRst("attachfiles0").Value.ToString() & ""
                ' An attachment count of "0" or empty shows progress only; any other value adds a
                ' clip icon whose tooltip shows the count.
                If attachfiles0 = "0" Or attachfiles0 = "" Then
                    GetList = GetList _
                        & "	<td " & rowW & " align=middle>" & lprocess & "</td>" & vbCrLf
                Else
                    GetList = GetList _
                        & "	<td " & rowW & " align=middle>" & lprocess & "[<img title='" _
                        & getRes("pman_res", "attach_file_count") & getRes("pub_res", "gsColonTip") & attachfiles0 _
                        & "' src='../images/clip.gif'>]</td>" & vbCrLf
                End If

                ' Entries already checked (X or Y) link to the uncheck action and all others link
                ' to check; both pass the same identifiers, the other hours, the raw progress and
                ' the caltype to drpt_edit through openwin800.
                If objRst("checkstate").Value.ToString() = "X" Or objRst("checkstate").Value.ToString() = "Y" Then
                    GetList = GetList _
                        & "	<td " & rowW & " align=middle><a href = ""javascript:openwin800('drpt_edit.aspx?action=uncheck&thedate=" _
                        & sTmpDate & "&uguid=" & objRst("gguid").Value.ToString() _
                        & "&pguid=" & objRst("pguid").Value.ToString() _
                        & "&tguid=" & objRst("tguid").Value.ToString() _
                        & "&parenttguid=" & objRst("gguidp").Value.ToString() _
                        & "&tcguid=" & objRst("tcguid").Value.ToString() _
                        & "&fOtherTime=" & SFormatNumber(fOtherTime) & "&fOtherOverTime=" & SFormatNumber(fOtherOverTime) _
                        & "&progress=" & objRst("daily_progress").Value.ToString() _
                        & "&caltype=" & objRst("caltype").Value.ToString() _
                    & "');"">" & state & "</a></td>" & vbCrLf
                Else
                    GetList = GetList _
                    & "	<td " & rowW & " align=middle><a href = ""javascript:openwin800('drpt_edit.aspx?action=check&thedate=" _
                        & sTmpDate & "&uguid=" & objRst("gguid").Value.ToString() _
                        & "&pguid=" & objRst("pguid").Value.ToString() _
                        & "&tguid=" & objRst("tguid").Value.ToString() _
                        & "&parenttguid=" & objRst("gguidp").Value.ToString() _
                        & "&tcguid=" & objRst("tcguid").Value.ToString() _
                        & "&fOtherTime=" & SFormatNumber(fOtherTime) & "&fOtherOverTime=" & SFormatNumber(fOtherOverTime) _
                        & "&progress=" & objRst("daily_progress").Value.ToString() _
                        & "&caltype=" & objRst("caltype").Value.ToString() _
                    & "');"">" & state & "</a></td>" & vbCrLf
                End If
                GetList = GetList & "</tr>"


                ii = 0

                If rowW <> "" Then
                    For Each avalue In subTable
                        If ii <> 0 Then
                            GetList = GetList & "<tr class='" & strClassNm & "' id='td" & i & "' OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','" & strClassNm & "')"">" & vbCrLf
                            GetList = GetList _
                                & "	<td>" & avalue(0) & "</td><td align = ""center"">" & avalue(1) & "</td><td>" & avalue(2) & "</td></tr>" & vbCrLf

                        End If
                        ii = ii + 1
                    Next
                End If

                ' Moves to the next record; the Eof test at the top of the loop ends it early on
                ' the last page.
                objRst.movenext()

            Next

            ' strDate is converted to the client date string only after a listing was produced.
            strDate = getDateClientString(strDate)

        End If

    End Sub


End Class
