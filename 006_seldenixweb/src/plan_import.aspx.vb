' Imports project tasks from pasted CSV text into one project's task table and renders an HTML
' report of what happened to each row. On POST, Page_Load first confirms that the login user
' administers the chosen project. ImportTaskData then runs three stages over the shared
' arrTaskData array: TaskDataCSVToArray parses and validates every line, TaskDataArrayToDb inserts
' or updates one task per row and writes the task id and messages back into that row, and
' ShowImportReport turns the rows into a table. Each row is a 14-slot array: slot 0 holds the
' 1-based line number, slots 1 to 11 the CSV columns, slot 12 the task gguid and slot 13 the row's
' messages. Every line is parsed before any database write, so a single invalid line aborts the
' whole import and nothing is stored.
Imports System.Web
Imports seldenix.business
Imports seldenix.common
Public Class plan_import
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' mpguid is the project the import targets, and Page_Load may replace it with the project that
    ''' is actually selectable; sUguid is the user whose project list fills the selector.
    ''' </summary>
    Protected mpguid, sUguid

    ''' <summary>
    ''' Raw form values from the import form, kept as page fields because TaskDataArrayToDb and
    ''' RowDataToArray read them directly rather than taking them as parameters.
    ''' </summary>
    Protected mselCalendar, mselVersion, mselTaskPhase
    Protected msignoreheader, msautomakemember, msupdateinsert, mselSummaryValue
    Protected mtxtTaskData
    ''' <summary>
    ''' 1 when the first non-blank line is a header to skip, 0 otherwise; it is the start index of
    ''' every loop over arrTaskData and the line threshold for validation.
    ''' </summary>
    Protected mlIndexBase As Integer = 0
    ''' <summary>
    ''' Set by RowDataToArray with a formatted message naming the line and the column that failed
    ''' validation.
    ''' </summary>
    Protected mstrErrMsg As String
    ''' <summary>
    ''' arrTaskData is the row store shared by the parse, import and report stages, so those stages
    ''' must run in that order; sTempOut receives the report HTML, an empty string on GET, or DBNull
    ''' when parsing fails.
    ''' </summary>
    Protected arrTaskData, sTempOut
    Protected sSelectedPguid
    Protected strProjectOptions

    ''' <summary>
    ''' Shared helper that supplies task history records, child sort ids and the relation and
    ''' parent-schedule updates used by both the insert and the update paths.
    ''' </summary>
    Protected objTask As New seldenix.business.TaskPage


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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        utils.WriteAspHeader()
        utils.LoginCheck()

        ' A posted project id takes priority over the last project the user remembered.
        mpguid = Request.Form("lastpcd") & ""
        If mpguid = "" Then
            mpguid = utils.getLastPCd
        End If
        sUguid = Request.QueryString("uguid") & ""
        If sUguid = "" Then
            sUguid = utils.getLoginInfo("gguid")
        End If

        ' The form is read and the import runs only on POST; a GET only builds the project
        ' selector.
        If Request.ServerVariables("REQUEST_METHOD") = "POST" Then
            mselCalendar = Request.Form("selcalendar")
            mselVersion = Request.Form("selversion")
            mselTaskPhase = Request.Form("seltaskphase")

            msignoreheader = Request.Form("ignoreheader")
            msautomakemember = Request.Form("automakemember")
            msupdateinsert = Request.Form("updateinsert")
            mselSummaryValue = Request.Form("selsummaryvalue")

            mtxtTaskData = Request.Form("txttaskdata")

            ' The form posts the string "ON" for a ticked box, so any other value, including a
            ' missing one, means no header row.
            If UCase(msignoreheader) = "ON" Then
                mlIndexBase = 1
            Else
                mlIndexBase = 0
            End If

            ' oselected comes back equal to mpguid only when mpguid is among the projects the
            ' login user may administer; otherwise it holds the first eligible project or "". A
            ' mismatch therefore means no permission, and the import is skipped.
            Dim sPermPguid
            getAdminProjListHtmlOptions(utils.getLoginInfo("gguid"), mpguid, "", True, sPermPguid)
            If mpguid = "" Or sPermPguid <> mpguid Then
                utils.NoPermEnd(mpguid, "task_tadmin")
                Exit Sub
            End If

            sTempOut = ImportTaskData(mpguid, mtxtTaskData)
        Else
            sTempOut = ""
        End If

        ' Built for sUguid, which can come from the query string, so the selector may list another
        ' user's projects while the permission check above always uses the login user.
        strProjectOptions = getAdminProjListHtmlOptions(sUguid, mpguid, "", True, sSelectedPguid)

        ' Falls back to the first eligible project when the requested one cannot be selected; with
        ' no eligible project at all the page ends through NoPermEnd.
        mpguid = sSelectedPguid
        If sSelectedPguid = "" Then
            utils.NoPermEnd(mpguid, "task_tadmin")
        End If

    End Sub

    ''' <summary>
    ''' Builds an HTML fragment showing the project admin's name and code, with the test manager
    ''' appended only when the project has one. Appending to the function's unset return value
    ''' starts the string at empty.
    ''' </summary>
    Function ShowProjectInfo(ByVal pguid)
        Dim sTargetUguid

        sTargetUguid = utils.getProjValue(pguid, "padmin")
        ShowProjectInfo = ShowProjectInfo _
            & "&nbsp" & utils.getRes("plan_res", "ptProjadmin") & utils.getRes("pub_res", "gsColonTip") _
            & utils.ShowNameCode(utils.getUserValue(sTargetUguid, "uname"), utils.getUserValue(sTargetUguid, "ucd"))
        sTargetUguid = utils.getProjValue(pguid, "tadmin")
        If sTargetUguid <> "" Then
            ShowProjectInfo = ShowProjectInfo _
                    & "&nbsp" & utils.getRes("plan_res", "ptTestManager") & utils.getRes("pub_res", "gsColonTip") _
                    & utils.ShowNameCode(utils.getUserValue(sTargetUguid, "uname"), utils.getUserValue(sTargetUguid, "ucd"))
        End If
    End Function

    Function ImportInsertTask(ByVal spguid, ByVal stguidp, ByVal sVguid, ByVal sCalType, ByVal sTaskPhase, ByVal sTaskTp, ByVal sTaskName, ByVal sUguid_wk, ByVal dStart, _
                    ByVal dFinish, ByVal sTaskState, ByVal lProgress, ByVal sTaskMemo, ByVal uid_project)
        Dim stguid, lSelfTlevel, lSelfSortID, lParentTlevel, dTaskOverLoad, dSpanDate, sSQL, sRecordsAffected
        ' A parent is kept only if it is a task of this project whose tasktp is empty, which is
        ' how summary tasks are stored; otherwise the new task is placed at the top level.
        sSQL = "select count(*) from prm_task where gguid='" & Replace(stguidp & "", "'", "''") & "' and pguid='" & Replace(spguid & "", "'", "''") & "' and tasktp=''"
        sRecordsAffected = ""
        If db.getSQLCount2(sRecordsAffected, sSQL) = 0 Then
            stguidp = ""
        End If
        ' The level is one below the parent: with no parent the task gets level 1, and under a
        ' level 2 parent it gets 3.
        lParentTlevel = utils.getProjTaskValue(spguid, stguidp, "tlevel") & ""
        If lParentTlevel = "" Then
            lSelfTlevel = 1
        Else
            lSelfTlevel = CLng(lParentTlevel) + 1
        End If

        lSelfSortID = objTask.getSonSortID(spguid, stguidp)

        stguid = utils.GetGGUID()
        ' Duration 0 is passed because a new task has none yet; dSpanDate is passed in to receive
        ' the span that is stored as pspandate.
        dTaskOverLoad = utils.CalculateAverageWorkTime(0, dStart, dFinish, sCalType, dSpanDate)
        ' History is written under the new gguid before the task row itself is inserted, tagged
        ' PLANIMPORT with "old" markers and the plan_import menu text.
        objTask.AddTaskHistory(spguid, stguid, "PLANIMPORT", sUguid_wk, 0, dStart, dFinish, dSpanDate, _
                     lProgress, sTaskState, "old", "old", utils.getRes("menu_res", "plan_import"), "")

        ' Planned and actual dates both start as the imported dates, the project admin fills both
        ' masteruguid and checkuguid, and the responsible user becomes testuguid. Duration-related
        ' columns get fixed starting values, and task_uid_project stores the CSV task uid so that
        ' a later UPDATE import can find this row again.
        sSQL = "insert into prm_task(gguid, gguidp, taskphase, tasktp, name, pguid,vguid, masteruguid, testuguid, checkuguid, caltype" _
                & ", startdate, finishdate, pstartdate, pfinishdate, state, taskmemo, uguid, progress, sortid, task_uid_project, btime, mtime" _
                & ",tlevel,pduration,pdurationfmt,pspandate,pspandatefmt,ptaskoverload,worktime,worktime2" _
                & ") values (" _
                & utils.SqlEncode(stguid) & "," _
                & utils.SqlEncode(stguidp) & "," _
                & utils.SqlEncodeUnicode(sTaskPhase) & "," _
                & utils.SqlEncodeUnicode(sTaskTp) & "," _
                & utils.SqlEncodeUnicode(sTaskName) & "," _
                & utils.SqlEncode(spguid) & ", " _
                & utils.SqlEncode(sVguid & "") & "," _
                & utils.SqlEncode(utils.getProjValue(spguid, "padmin")) & "," _
                & utils.SqlEncode(sUguid_wk) & "," _
                & utils.SqlEncode(utils.getProjValue(spguid, "padmin")) & "," _
                & utils.SqlEncodeUnicode(sCalType) & "," _
                & utils.SDateTimeEnc(dStart) & ", " _
                & utils.SDateTimeEnc(dFinish) & "," _
                & utils.SDateTimeEnc(dStart) & "," _
                & utils.SDateTimeEnc(dFinish) & "," _
                & utils.SqlEncode(sTaskState) & "," _
                & utils.SqlEncodeUnicode(sTaskMemo) & "," _
                & utils.SqlEncode(utils.getLoginInfo("guid")) & ", " _
                & lProgress & "," _
                & lSelfSortID & "," _
                & utils.SqlEncode(uid_project) & "," _
                & utils.SDateTimeEnc(Date.Now) & "," _
                & utils.SDateTimeEnc(Date.Now) & "," _
                & lSelfTlevel & ",0,1," _
                & dSpanDate & ",3," _
                & dTaskOverLoad & ",0,0)"

        sRecordsAffected = ""
        db.ExecuteSQL(sRecordsAffected, sSQL)


        ' These helper calls run only after the insert, because they work on the stored task; the
        ' parent's schedule is then adjusted with this task's dates.
        objTask.DeleteRelationAndInsertSelf(spguid, stguid)

        objTask.updateParentSchedule(spguid, stguidp, dStart, dFinish, stguid)

        ' The caller stores this gguid in slot 12, which lets later rows find this task as their
        ' parent.
        ImportInsertTask = stguid

    End Function

    ''' <summary>
    ''' Changes only the name, dates, state, memo and schedule figures of an existing task.
    ''' Category, responsible user and progress from the CSV are ignored on this path.
    ''' </summary>
    Function ImportUpdateTask(ByVal spguid, ByVal stguid, ByVal sTaskName, ByVal dStart, _
                      ByVal dFinish, ByVal sTaskState, ByVal sTaskMemo)
        Dim spduration, sRecords, sRecordsAffected, sCalType, sProgress, dTaskOverLoad, dSpanDate, sTestUguid, sGguidp
        Dim sSQL As String
        sSQL = "select pduration, caltype, testuguid, pduration, progress,gguidp from prm_task where gguid='" & Replace(stguid & "", "'", "''") & "'"
        sRecordsAffected = ""
        ' A database error writes a message and ends the response, so no partial update follows.
        If (db.OpenDbRst(sRecordsAffected, sSQL, sRecords, False)) <> 0 Then
            HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If
        If Not sRecords.Eof Then
            sCalType = sRecords("caltype").Value.ToString()
            sTestUguid = sRecords("testuguid").Value.ToString()
            spduration = sRecords("pduration").Value.ToString()
            sProgress = sRecords("progress").Value.ToString()
            sGguidp = sRecords("gguidp").Value.ToString()
        Else
            sCalType = "CAL_DEFAULT"
            sTestUguid = ""
            spduration = "0"
            sProgress = "0"
            sGguidp = ""
        End If
        ' Unlike on insert, the task's stored duration and calendar are used, so the recomputed
        ' span and overload reflect the existing plan.
        dTaskOverLoad = utils.CalculateAverageWorkTime(spduration, dStart, dFinish, sCalType, dSpanDate)

        objTask.AddTaskHistory(spguid, stguid, "PLANIMPORT", sTestUguid, spduration, _
                dStart, dFinish, dSpanDate, _
                sProgress, sTaskState, "old", "old", utils.getRes("menu_res", "plan_import"), "")

        sSQL = "update prm_task set name=" & utils.SqlEncodeUnicode(sTaskName) _
                & ", startdate=" & utils.SDateTimeEnc(dStart) _
                & ", finishdate=" & utils.SDateTimeEnc(dFinish) _
                & ", state=" & utils.SqlEncode(sTaskState) _
                & ", taskmemo=" & utils.SqlEncodeUnicode(sTaskMemo) _
                & ", mtime=" & utils.SDateTimeEnc(Date.Now) _
                & ",pspandate=" & dSpanDate _
                & ",ptaskoverload=" & dTaskOverLoad _
                & " where pguid=" & utils.SqlEncode(spguid) _
                & " and gguid=" & utils.SqlEncode(stguid) & ""
        sRecordsAffected = ""
        db.ExecuteSQL(sRecordsAffected, sSQL)

        objTask.DeleteRelationAndInsertSelf(spguid, stguid)

        ' The parent comes from the stored gguidp, not from the CSV outline, so re-importing never
        ' moves a task in the hierarchy.
        objTask.updateParentSchedule(spguid, sGguidp, dStart, dFinish, stguid)

    End Function

    ''' <summary>
    ''' Returns True when the user already belongs to the project or has just been added; returns
    ''' False only when they are not a member and automatic membership is off.
    ''' </summary>
    Function ImportMakeMember(ByVal spguid, ByVal sMemberUguid, ByVal bautomake)
        Dim sSQL, sRecordsAffected
        sSQL = "select count(*) from sys_pmember where pguid='" & Replace(spguid & "", "'", "''") & "' and uguid='" & Replace(sMemberUguid & "", "'", "''") & "'"
        sRecordsAffected = ""
        If db.getSQLCount2(sRecordsAffected, sSQL) = 0 Then
            If bautomake Then
                sSQL = "insert sys_pmember(pguid, uguid, enterdate, memberposition, isvalid) values(" _
                        & utils.SqlEncode(spguid) & "," _
                        & utils.SqlEncode(sMemberUguid) & "," _
                        & utils.SDateTimeEnc(Date.Now.Date) & ",'','Y')"
                sRecordsAffected = ""
                db.ExecuteSQL(sRecordsAffected, sSQL)

                ' Cached member, project and permission data are reset so that later lookups in
                ' the same import see the new member.
                utils.resetPMemList(spguid)
                utils.resetUProj(sMemberUguid)
                utils.resetPermInfo(sMemberUguid, spguid)
                ImportMakeMember = True
            Else
                ImportMakeMember = False
            End If
        Else
            ImportMakeMember = True
        End If

    End Function

    ''' <summary>
    ''' Only users marked valid are matched; the result is "" when no user has the code.
    ''' </summary>
    Function FindUserByCode(ByVal ucode)
        Dim sSQL, sRecords
        sSQL = "select gguid from sys_user where ucd=" _
                & utils.SqlEncodeUnicode(ucode) & " and isvalid='Y'"
        db.OpenDbRst("", sSQL, sRecords, False)
        If sRecords.Eof Then
            FindUserByCode = ""
        Else
            FindUserByCode = sRecords.Fields("gguid").Value
        End If
        sRecords = Nothing
    End Function

    ''' <summary>
    ''' Ordering by btime descending returns the most recently created task when several tasks share
    ''' the same uid.
    ''' </summary>
    Function FindTaskByTaskUidForProject(ByVal pguid, ByVal taskuid)
        Dim sSQL, sRecords
        sSQL = "select gguid from prm_task where pguid='" & Replace(pguid & "", "'", "''") & "' and task_uid_project='" & Replace(taskuid, "'", "''") & "' order by btime desc"
        db.OpenDbRst("", sSQL, sRecords, False)
        If sRecords.Eof Then
            FindTaskByTaskUidForProject = ""
        Else
            FindTaskByTaskUidForProject = sRecords.Fields("gguid").Value
        End If
        sRecords = Nothing
    End Function

    ''' <summary>
    ''' Clears every task uid in the project so that, after an insert import, only the tasks created
    ''' by that import can be matched by a later UPDATE import.
    ''' </summary>
    Function ResetTaskUidForProject(ByVal pguid)
        Dim sSQL, sRecords
        sSQL = "update prm_task set task_uid_project='' where pguid='" & Replace(pguid & "", "'", "''") & "'"
        sRecords = ""
        db.ExecuteSQL(sRecords, sSQL)

    End Function

    Function TaskDataArrayToDb()
        Dim l
        Dim sErrorMsg, sTaskName, dTaskDateStart, dTaskDateEnd
        Dim sTaskState, lProgress, stguid, stguidp, sUguid
        Dim arrTaskCate, sTaskTp, sVguid, sProgress

        ' Recomputed from the same form value so that this method gives the same header handling
        ' even when called on its own.
        If UCase(msignoreheader) = "ON" Then
            mlIndexBase = 1
        Else
            mlIndexBase = 0
        End If
        ' In UPDATE mode each row is first matched to an existing task by its uid in slot 1. Found
        ' tasks are updated below, and unmatched rows keep an empty slot 12 and are inserted. In
        ' any other mode slot 12 stays empty from parsing, so every row is inserted.
        If UCase(msupdateinsert) = "UPDATE" Then
            For l = mlIndexBase To UBound(arrTaskData)
                If IsArray(arrTaskData(l)) Then
                    If Trim(arrTaskData(l)(1)) <> "" Then
                        stguid = FindTaskByTaskUidForProject(mpguid, arrTaskData(l)(1))
                        arrTaskData(l)(12) = stguid
                    End If
                End If
            Next
        Else
            ResetTaskUidForProject(mpguid)
        End If
        For l = mlIndexBase To UBound(arrTaskData)
            sErrorMsg = ""
            ' Slots for blank CSV lines were never filled, so non-array entries are skipped here
            ' and in the report.
            If IsArray(arrTaskData(l)) Then
                If Trim(arrTaskData(l)(1)) <> "" Then
                    sTaskName = arrTaskData(l)(6)
                    If sTaskName = "" Then
                        sTaskName = "NO TASK NAME"
                        sErrorMsg = sErrorMsg & utils.getRes("plan_res", "ptTaskCheckTo") & sTaskName & vbCrLf
                    End If
                    ' Names are cut to 25 characters, with a note, while slot 6 keeps the full
                    ' name for the report.
                    If Len(sTaskName) > 25 Then
                        sTaskName = Left(sTaskName, 25)
                        sErrorMsg = sErrorMsg & utils.getRes("plan_res", "ptTaskNameMaxChar") & sTaskName & vbCrLf
                    End If
                    ' Unparseable dates fall back to five days before today and are noted.
                    ' Validated rows already hold DateTime values here.
                    If IsDate(arrTaskData(l)(7)) Then
                        dTaskDateStart = CDate(arrTaskData(l)(7))
                    Else
                        dTaskDateStart = DateAdd(DateInterval.Day, -5, Date.Now.Date)
                        sErrorMsg = sErrorMsg & utils.getRes("plan_res", "ptStartTimeCheckTo") & dTaskDateStart & vbCrLf
                    End If
                    If IsDate(arrTaskData(l)(8)) Then
                        dTaskDateEnd = CDate(arrTaskData(l)(8))
                    Else
                        dTaskDateEnd = DateAdd(DateInterval.Day, -5, Date.Now.Date)
                        sErrorMsg = sErrorMsg & utils.getRes("plan_res", "ptEndTimeCheckTo") & dTaskDateEnd & vbCrLf
                    End If
                    ' Example: a start date after today gives "N"; a start and end both before
                    ' today give "Y"; a start on or before today with an end from today onward
                    ' gives "P".
                    If dTaskDateStart > Date.Now.Date Then
                        sTaskState = "N" 'NOT START YET
                    Else
                        If dTaskDateEnd < Date.Now.Date Then
                            sTaskState = "Y"
                        Else
                            sTaskState = "P"
                        End If
                    End If
                    If arrTaskData(l)(12) = "" Then
                        sErrorMsg = sErrorMsg & utils.getRes("plan_res", "ptAddTask") & vbCrLf & vbCrLf
                        ' The parent must be resolved now, because it reads slot 12 of earlier
                        ' rows, which this loop fills as it inserts them; a parent row must
                        ' therefore come before its children.
                        stguidp = FindParentInTaskArray(l)
                        ' A row whose slot 3 equals the form's summary value becomes a summary
                        ' task with an empty tasktp, which is what ImportInsertTask later accepts
                        ' as a parent.
                        If arrTaskData(l)(3) = mselSummaryValue Then
                            sTaskTp = ""
                        Else
                            arrTaskCate = New String() { _
                                            "workcate__DEV", _
                                            "workcate__TEST", _
                                            "workcate__REWORK", _
                                            "workcate__REWORK", _
                                            "workcate__OTHER" _
                            }
                            If utils.HasValueInArray(arrTaskCate, arrTaskData(l)(4)) Then
                                sTaskTp = arrTaskData(l)(4)
                            Else
                                sTaskTp = "workcate__OTHER"
                                sErrorMsg = sErrorMsg & utils.getRes("plan_res", "ptSubtaskCheckTo") & sTaskTp
                            End If
                        End If

                        ' Slot 10 may list several user codes separated by commas; only the first
                        ' is used as the responsible user.
                        sUguid = Split(arrTaskData(l)(10), ",")
                        sVguid = ""
                        If UBound(sUguid) >= 0 Then
                            sVguid = FindUserByCode(sUguid(0))
                        End If
                        If sVguid <> "" Then
                            ' When the user cannot be made a member, the task is created with no
                            ' responsible user and the codes are reported.
                            If Not ImportMakeMember(mpguid, sVguid, UCase(msautomakemember) = "ON") Then
                                sVguid = ""
                                sErrorMsg = sErrorMsg & utils.getRes("plan_res", "ptNoUserCode") & arrTaskData(l)(10) & vbCrLf
                            End If
                        End If

                        sProgress = Replace(arrTaskData(l)(9), "%", "")
                        ' Progress is stored scaled by 100: "37.5%" becomes 37.5, then 3750.
                        If IsNumeric(sProgress) Then
                            lProgress = CLng(CDbl(sProgress) * 100)
                        Else
                            lProgress = 0
                            sErrorMsg = sErrorMsg & utils.getRes("plan_res", "ptProcessCheckTo") & vbCrLf
                        End If
                        'INSERT
                        arrTaskData(l)(12) = ImportInsertTask( _
                                            mpguid, stguidp, mselVersion, mselCalendar, mselTaskPhase, sTaskTp, sTaskName, _
                                            sVguid, dTaskDateStart, dTaskDateEnd, sTaskState, lProgress, arrTaskData(l)(11), arrTaskData(l)(1))
                    Else
                        sErrorMsg = sErrorMsg & utils.getRes("plan_res", "ptEditTask") & vbCrLf
                        stguid = arrTaskData(l)(12)
                        ImportUpdateTask(mpguid, stguid, sTaskName, dTaskDateStart, dTaskDateEnd, sTaskState, arrTaskData(l)(11))
                    End If
                    ' Slot 13 collects every note for the row and is shown in the report's second
                    ' column.
                    arrTaskData(l)(13) = sErrorMsg
                End If
            End If
        Next
        TaskDataArrayToDb = arrTaskData
    End Function

    ''' <summary>
    ''' Returns the gguid of the nearest earlier row whose outline in slot 5 plus a dot prefixes
    ''' this row's outline, or "" for a top-level task. Example with rows 1, 1.1, 1.1.1, 1.2: for
    ''' 1.2, "1.1.1." and "1.1." fail, and "1." matches, so row 1 is the parent.
    ''' </summary>
    Function FindParentInTaskArray(ByVal llIndex)
        Dim l, sTempSearch

        FindParentInTaskArray = ""

        sTempSearch = arrTaskData(llIndex)(5)
        For l = llIndex - 1 To 0 Step -1
            If arrTaskData(l)(5) & "." = Left(sTempSearch, Len(arrTaskData(l)(5)) + 1) Then
                FindParentInTaskArray = arrTaskData(l)(12)
                Exit For
            End If
        Next
    End Function

    Function TaskDataCSVToArray(ByVal sTaskData)
        Dim mlReportIndex
        Dim l
        Dim sTaskDataSplit, arrTempData(13)

        ' Lines are split on CRLF and blank lines are skipped; mlReportIndex packs the remaining
        ' rows contiguously and gives each its 1-based line number.
        sTaskDataSplit = Split(sTaskData, vbCrLf)
        ReDim arrTaskData(UBound(sTaskDataSplit))
        mlReportIndex = 0
        For l = 0 To UBound(sTaskDataSplit)
            If Trim(sTaskDataSplit(l)) <> "" Then
                ' The first line that fails parsing or validation stops the whole conversion and
                ' returns DBNull.
                If Not RowDataToArray(mlReportIndex + 1, sTaskDataSplit(l), arrTempData) Then

                    TaskDataCSVToArray = DBNull.Value
                    Exit Function
                End If
                ' arrTempData is reused for every line, so each row is stored as a clone;
                ' otherwise all rows would share one array.
                arrTaskData(mlReportIndex) = arrTempData.Clone
                mlReportIndex = mlReportIndex + 1
            End If

        Next
        TaskDataCSVToArray = arrTaskData
    End Function


    ''' <summary>
    ''' Fills the caller's array in place, since only the reference is passed by value. The parser
    ''' treats commas as separators and double quotes as field delimiters, with a doubled quote
    ''' inside quotes giving one literal quote. Example: 5,"a,b",x puts 5 in slot 1, a,b in slot 2
    ''' and x in slot 3.
    ''' </summary>
    Function RowDataToArray(ByVal lLine, ByVal sRow, ByVal aColumnData) As Boolean
        Dim sTempOut, sFoundSplit, sQuoteChar, lColumnCount, l, sTempChar, bIsQuoted

        RowDataToArray = True

        sFoundSplit = ","
        sQuoteChar = """"

        aColumnData(0) = lLine

        ' Slots 1 to 13 are cleared so that values from the previous line cannot leak into a
        ' shorter row.
        For l = 1 To UBound(aColumnData)
            aColumnData(l) = ""
        Next

        bIsQuoted = False
        lColumnCount = 1
        sTempOut = ""

        For l = 1 To Len(sRow)
            sTempChar = Mid(sRow, l, 1)
            If bIsQuoted Then
                If sTempChar = sQuoteChar Then
                    If Mid(sRow, l + 1, 1) = sQuoteChar Then
                        sTempOut = sTempOut & sTempChar
                        l = l + 1
                    Else
                        bIsQuoted = False
                    End If
                Else
                    sTempOut = sTempOut & sTempChar
                End If
            Else
                If sTempChar = sQuoteChar Then
                    ' An opening quote discards any characters already collected for the field.
                    sTempOut = ""
                    bIsQuoted = True
                ElseIf sTempChar = sFoundSplit Then
                    aColumnData(lColumnCount) = sTempOut
                    sTempOut = ""
                    lColumnCount = lColumnCount + 1
                    ' Parsing stops when the eleventh comma is reached, so only columns 1 to 11
                    ' are kept and the rest of the line is dropped.
                    If lColumnCount = 12 Then
                        Exit For
                    End If
                Else
                    sTempOut = sTempOut & sTempChar
                End If
            End If
        Next
        If lColumnCount > 12 Then
            RowDataToArray = False
        End If
        ' The last field has no trailing comma, so it is stored here after the loop.
        aColumnData(lColumnCount) = sTempOut

        Dim arrCheckResult

        If lLine > mlIndexBase Then
            If Not checkDataValid(aColumnData, arrCheckResult) Then
                mstrErrMsg = utils.SFormat2(utils.getRes("plan_res", "ErrMsg_planImport"), lLine, arrCheckResult)
                RowDataToArray = False
                Exit Function
            End If
        End If
        ' The category code in slot 4 is mapped to an internal category for every line, header
        ' included: REQR to DEV, CHKR to TEST, BUGRR and BUGRT to REWORK, and anything else to
        ' OTHER.
        sTempOut = aColumnData(4)
        If sTempOut = "REQR" Then
            aColumnData(4) = "workcate__DEV"
        ElseIf sTempOut = "CHKR" Then
            aColumnData(4) = "workcate__TEST"
        ElseIf sTempOut = "BUGRR" OrElse sTempOut = "BUGRT" Then
            aColumnData(4) = "workcate__REWORK"
        Else
            aColumnData(4) = "workcate__OTHER"
        End If


    End Function

    ''' <summary>
    ''' Checks typed columns and replaces them in the row with parsed values: Int32 in slots 1 and
    ''' 2, DateTime in slots 7 and 8. On failure it stops at the first bad column and reports its
    ''' index through iErrColumnIndex, or 0 when the row is not an array.
    ''' </summary>
    Function checkDataValid(ByVal aDataCheck, ByRef iErrColumnIndex) As Boolean
        Dim tempCheck As String = ""
        Dim k
        checkDataValid = True
        iErrColumnIndex = 1
        If Not IsArray(aDataCheck) Then
            iErrColumnIndex = 0
            checkDataValid = False

            Exit Function
        Else
            For k = 1 To UBound(aDataCheck)
                tempCheck = aDataCheck(k)

                Select Case k
                    Case 1, 2 '-----------task_uid_project-----------
                        Try
                            aDataCheck(k) = Int32.Parse(tempCheck)
                        Catch
                            iErrColumnIndex = k
                            checkDataValid = False
                            Exit Function
                        End Try
                    Case 3
                    Case 4 '-----------task_order_type------------
                        Dim taskOrderType
                        taskOrderType = New String() {"REQR", "CHKR", "BUGRR", "BUGRT", "OTHER", ""}
                        If Not utils.HasValueInArray(taskOrderType, tempCheck) Then
                            iErrColumnIndex = k
                            checkDataValid = False
                            Exit Function
                        End If
                    Case 6 '-----------task_name-----------------
                    Case 5
                    Case 7, 8 '-----------task_start_date-----------
                        Try
                            aDataCheck(k) = DateTime.Parse(tempCheck)
                        Catch
                            iErrColumnIndex = k
                            checkDataValid = False
                            Exit Function
                        End Try
                    Case 9 '-----------task_progress_date-----
                        ' Progress must end with a percent sign and be numeric without it, so
                        ' "50%" passes while "50" and "half%" fail.
                        If tempCheck.EndsWith("%") And IsNumeric(tempCheck.Replace("%", "")) Then
                        Else
                            iErrColumnIndex = k
                            checkDataValid = False
                            Exit Function

                        End If
                    Case 10 '-----------task_resp_code------------

                End Select
            Next
        End If
    End Function

    ''' <summary>
    ''' Returns True as soon as sData equals the first field of any row the query returns, and False
    ''' when no row matches.
    ''' </summary>
    Function checkDataFomDB(ByVal sData, ByVal strSQL) As Boolean
        Dim sRecord
        checkDataFomDB = False
        db.OpenDbRst("", strSQL, sRecord, False)
        While Not sRecord.EoF

            If sData = "" & sRecord.Fields(0).Value Then

                checkDataFomDB = True
                sRecord = Nothing
                Exit Function

            End If
            sRecord.MoveNext()
        End While

        sRecord = Nothing


    End Function

    Function ImportTaskData(ByVal pguid, ByVal sTaskData)
        ' A DBNull result is passed through so the caller can tell a parse failure from a report.
        If IsDBNull(TaskDataCSVToArray(sTaskData)) Then
            ImportTaskData = DBNull.Value
            Exit Function
        End If
        TaskDataArrayToDb()
        ImportTaskData = ShowImportReport()
    End Function

    ''' <summary>
    ''' Lists rows from mlIndexBase onward with their line number, notes, name as given, mapped
    ''' category, progress text and task gguid, each HTML-encoded.
    ''' </summary>
    Function ShowImportReport()
        Dim sTempOut
        Dim l
        Dim sTempRow
        Dim sTempFirst
        sTempOut = "<TABLE border=1 cellpadding=0 cellspacing=0>" & vbCrLf
        For l = mlIndexBase To UBound(arrTaskData)
            sTempRow = arrTaskData(l)
            If IsArray(sTempRow) Then
                sTempOut = sTempOut & "<TR>" & vbCrLf
                sTempFirst = sTempRow(0)
                sTempOut = sTempOut & "<TD><font color=blue>" & utils.HtmlEncode(sTempFirst) & "</font></TD>" & vbCrLf
                sTempFirst = sTempRow(13)
                sTempOut = sTempOut & "<TD><font color=blue>" & utils.HtmlEncode(sTempFirst) & "</font></TD>" & vbCrLf
                sTempFirst = sTempRow(6) 'TaskName
                sTempOut = sTempOut & "<TD><font color=blue>" & utils.HtmlEncode(sTempFirst) & "</font></TD>" & vbCrLf
                sTempFirst = sTempRow(4)
                sTempOut = sTempOut & "<TD><font color=blue>" & utils.HtmlEncode(sTempFirst) & "</font></TD>" & vbCrLf
                sTempFirst = sTempRow(9) 'TaskProgress
                sTempOut = sTempOut & "<TD><font color=blue>" & utils.HtmlEncode(sTempFirst) & "</font></TD>" & vbCrLf
                sTempFirst = sTempRow(12)
                sTempOut = sTempOut & "<TD><font color=blue>" & utils.HtmlEncode(sTempFirst) & "</font></TD>" & vbCrLf
                sTempOut = sTempOut & "</TR>" & vbCrLf
            End If
        Next
        sTempOut = sTempOut & "</TABLE>" & vbCrLf
        ShowImportReport = sTempOut

    End Function

    ''' <summary>
    ''' Builds OPTION tags for the projects the user owns (record field 4) or, for projects flagged
    ''' "Y" in field 6, holds task_tadmin permission on. oselected is set to the first eligible
    ''' project and is replaced when ovalue matches a listed project, whose option is marked
    ''' SELECTED with asterisks around its name.
    ''' </summary>
    Function getAdminProjListHtmlOptions(ByVal uguid, ByVal ovalue, ByVal ocaption, ByVal bonlyvalid, ByRef oselected)
        Dim arrProj, aRecord, pguid, bCheck
        getAdminProjListHtmlOptions = ""
        oselected = ""
        ' A non-empty caption adds a leading option with an empty value.
        If ocaption <> "" Then
            getAdminProjListHtmlOptions = getAdminProjListHtmlOptions & "<OPTION value=''>" & utils.HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        End If
        arrProj = utils.getUProjList(uguid)
        For Each aRecord In utils.getProjList()
            pguid = aRecord(0)
            bCheck = False
            If aRecord(4) = uguid Then
                bCheck = True
            ElseIf aRecord(6) = "Y" Then
                If utils.getPerm(pguid, "task_tadmin") Then
                    bCheck = True
                Else
                    bCheck = False
                End If
            End If

            If bCheck Then


                If oselected = "" Then
                    oselected = pguid
                End If
                If ovalue = pguid Then
                    getAdminProjListHtmlOptions = getAdminProjListHtmlOptions & "<OPTION value='" & utils.HtmlEncode(pguid) & "' SELECTED>*" & utils.HtmlEncode(aRecord(2)) & "*</OPTION>" & vbCrLf
                    If pguid <> "" Then
                        oselected = pguid
                    End If
                Else
                    getAdminProjListHtmlOptions = getAdminProjListHtmlOptions & "<OPTION value='" & utils.HtmlEncode(pguid) & "'>" & utils.HtmlEncode(aRecord(2)) & "</OPTION>" & vbCrLf
                End If

            End If
        Next

    End Function
End Class
