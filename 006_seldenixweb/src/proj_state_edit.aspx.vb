' Edits one project-state record. Page_Load checks the login and reads the project, version,
' record id and report date from the request, then sets up the edit library. For an existing
' record it loads the stored row and its saved summary figures through setWarpValue. On SUBMIT it
' restores session data and then overwrites the controls with freshly computed values in
' setControlValue. Both paths fill the same public summary fields, and both fill the worktime
' arrays for the 30 days up to the report date.
Imports System.Collections.Specialized
Imports seldenix.common

Public Class proj_state_edit
    Inherits seldenix.business.EstimateService


    ''' <summary>
    ''' Declared without As, so each field is Object and holds whatever is last assigned to it.
    ''' sReport_date, for example, starts as a form string but holds a Date after Page_Load
    ''' normalises it.
    ''' </summary>
    Public sActionType, sAction, sAddUguid, sStateChanged, sLockFlag, sLockUguid, sLockTime, sPauseState, sPauseUguid, sPauseTime, gPguid, gUguid, sProjsGuid, sState, sVguid, mlngTotalRds, mlngTotalRds1, strSql, objRst, sNoRecordMsg, sFrom, sEstimate_chance, sReport_date, sFinishDate

    Public arrNewProjStateCollection As NameValueCollection = New NameValueCollection
    ''' <summary>
    ''' Replaced by setControlValue with the last confirmed estimate values. Only "iscontrol" and
    ''' "new_max_worktime" are read.
    ''' </summary>
    Public arrOldProjStateCollection As NameValueCollection = New NameValueCollection
    '周汇总数据
    Public used_worktime, finished_worktime, used_worktime_warp, finished_worktime_progress, plan_use_worktime_progress, finished_worktime_progress_warp, used_span, old_estimate_span, used_span_warp, assigned_worktime, _
           old_estimate_worktime, assigned_worktime_warp, old_estimate_worktime_warp, assigned_span, assigned_span_warp, old_estimate_span_warp, forcast_worktime, forcast_worktime_warp, forcast_span, forcast_span_warp, todo_reqr, doing_reqr, done_reqr, cancel_reqr, total_reqr, _
           todo_bugr, doing_bugr, done_bugr, cancel_bugr, total_bugr
    'worktime  
    Protected arrDate(), arrTaskValue()
    Private designerPlaceholderDeclaration As Object
    Public tasklib As New business.TaskPage

#Region " Web Form Designer Generated Code "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    ''' <summary>
    ''' Runs before Page_Load and only calls the empty designer method.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '        CODEGEN: Web 窗体设计器要求该方法调用
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The order matters here: session and login checks, then request parsing, then editor setup,
    ''' then data loading, then defaults, and for SUBMIT the computed values last so they win.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Call WriteAspHeader()
        Call LoginCheck()
        sFrom = Request.QueryString("from")
        gUguid = getLoginInfo("gguid")
        ' Appending "" turns a missing query value into an empty string, so a page opened without
        ' pguid falls back to getLastPCd.
        gPguid = Request.QueryString("pguid") & ""
        If gPguid & "" = "" Then gPguid = getLastPCd()
        sStateChanged = ""
        sLockFlag = ""
        sLockUguid = ""
        sLockTime = ""
        sActionType = Request.QueryString("acttype") & ""
        sAction = Request.QueryString("act") & ""
        sProjsGuid = Request.QueryString("eguid") & ""
        ' Without a posted report_date the default is yesterday's date with the time stripped. A
        ' posted value goes through CDate, so text that is not a date raises an exception here.
        sReport_date = Request.Form("report_date") & ""
        If sReport_date & "" = "" Then
            sReport_date = DateAdd("d", -1, Now).Date
        Else
            sReport_date = CDate(sReport_date).Date
        End If
        ' The posted hidden version wins over the query-string vguid.
        sVguid = Request.Form("hidVersion") & ""
        If sVguid = "" Then sVguid = Request.QueryString("vguid") & ""

        ' Counts this project and version's PROJ_STATE rows whose state is N or W. The result is
        ' kept in mlngTotalRds1.
        strSql = "select count(*) from proj_state where (pguid="
        strSql = strSql & SqlEncode(gPguid) & " and vguid=" & SqlEncode(sVguid)
        strSql = strSql & ") and (state='N' or state='W') and report_type= " & SqlEncodeUnicode("PROJ_STATE")
        mlngTotalRds1 = getSQLCount2("", strSql)

        ' Editor setup must run before any editlib call below.
        proj_state_edit_init(gPguid, gUguid, "frmbgadd", "../", Me)
        editlib.WELoadAction(sActionType, sAction)
        ' The record id from eguid goes into the fileguid control for both new and existing
        ' records.
        editlib.WESetControlValue("fileguid", 16, sProjsGuid)
        ' SUBMIT opens the editor in add mode, and its values come from the session and
        ' setControlValue rather than the database row.
        If sActionType = "SUBMIT" Then editlib.WESetAddModel(True)

        ' Non-SUBMIT requests load the stored summary figures first, then the record itself.
        If sActionType <> "SUBMIT" Then
            Call setWarpValue()
            strSql = "select * from proj_state where gguid=" & SqlEncode(sProjsGuid)
            ' A nonzero return means the query failed, so the response is cut off with a plain
            ' error text.
            If OpenDbRst("", strSql, objRst, False) <> 0 Then

                Response.Write("DataBase Error!")
                Response.End()
            End If

            If Not objRst.eof Then
                Call editlib.WELoadDataFromRst(objRst)
                ' The stored version and report date replace the request values, so the worktime
                ' window in Page_Load follows the record, not the form.
                sVguid = objRst("vguid").Value.ToString()
                sReport_date = objRst("report_date").Value.ToString()
                ' An empty stored report date stays an empty string; otherwise it is cut to the
                ' date part.
                If sReport_date <> "" Then sReport_date = CDate(objRst("report_date").Value.ToString()).Date
                sLockUguid = objRst("lockuguid").Value.ToString & ""
                sLockTime = objRst("locktime").Value.ToString & ""
                sState = objRst("state").Value.ToString & ""
                ' The caller can pass the state it last saw. If the record's state now differs, a
                ' message naming the current state is prepared for display.
                If Request.QueryString("state") & "" <> "" _
                        And sState <> Request.QueryString("state") & "" Then
                    sStateChanged = SFormat1(getRes("pub_res", "gs_State_Changed"), getCollInfo("PROJECTSTATE", sState, ""))
                End If
                sPauseState = objRst("pausestate").Value.ToString & ""
                sPauseUguid = objRst("pauseuguid").Value.ToString & ""
                sPauseTime = objRst("pausetime").Value.ToString & ""
                ' A non-empty lock user means someone else holds the record. The notice shows that
                ' user's name and lock time in red.
                If sLockUguid <> "" Then
                    sLockFlag = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;[" & getRes("ptest_res", "ptPPRM_NOEDITMGS1") _
                        & "<font color=red>" & getUserValue(sLockUguid, "uname") & "&lt;" & sLockTime & "&gt;</font>" & ptPPRM_NOEDITMSG2() & "]"

                End If

            Else

                ' No row matched eguid, so only the no-record message is set and the editor keeps
                ' its earlier values.
                sNoRecordMsg = getRes("pub_res", "gsMSG_ComNoRecord")

            End If
        Else
            ' SUBMIT redisplays what was held in the session instead of reading the database.
            Call editlib.WELoadDataFromSession()
        End If
        ' The window runs from 29 days before the report date through the report date, 30 days
        ' inclusive. arrDate and arrTaskValue are passed in to be filled.
        getArrWorktime(gPguid, sVguid, DateAdd("d", -29, sReport_date), sReport_date, 7, arrDate, arrTaskValue)
        ' Defaults are applied after the data load.
        editlib.WELoadDefaultValue()
        If sActionType = "SUBMIT" Then

            ' Runs last, so the computed values replace anything the session or the defaults put
            ' in these controls.
            Call setControlValue()
        End If

    End Sub
    ''' <summary>
    ''' Supplies the title and link for messages about the five user-reference fields: the resource
    ''' title plus the plain text of the production field, and a link to the estimate detail frame.
    ''' Any other name leaves the ByRef arguments unchanged.
    ''' </summary>
    Function WEGetMessageContent(ByVal sName, ByRef sTitle, ByRef sContent, ByRef sURL)
        Select Case LCase(sName)
            Case "old_confirm_uguid" _
                , "estimate_uguid" _
                , "confirm_uguid" _
                , "lockuguid" _
                , "pauseuguid"
                sTitle = getRes("pman_res", "MSGPROJ_STATE") & ConvertHTML2Text(editlib.WEGetControlValue("production", 12) & "")
                sURL = "pman/estimate_detail_frame.aspx?eguid=" & sProjsGuid & "&pguid=" & SUrlEnc(gPguid)
        End Select
    End Function
    ''' <summary>
    ''' Turns an empty string into 0 and returns any other value unchanged, still as a string.
    ''' Callers then divide it, so "90" / 60 gives 1.5 through Visual Basic's late-bound conversion.
    ''' </summary>
    Function getNumberData(ByVal sdata)
        If (sdata & "") = "" Then
            sdata = 0
        Else
            sdata = sdata
        End If
        Return sdata
    End Function
    ''' <summary>
    ''' Fills the summary fields from the stored row. Worktime fields are divided by 60 and rounded
    ''' to two decimals, and warp and progress fields are divided by 100. Spans and requirement or
    ''' bug counts are kept raw. For example, a stored used_worktime of 90 gives 1.5, and a stored
    ''' used_worktime_warp of 1234 gives 12.34.
    ''' </summary>
    Sub setWarpValue()
        strSql = "select  used_worktime, finished_worktime, used_worktime_warp, finished_worktime_progress,plan_use_worktime_progress, finished_worktime_progress_warp, used_span,old_estimate_span,"
        strSql = strSql & "used_span_warp, assigned_worktime, old_estimate_worktime,assigned_worktime_warp,old_estimate_worktime_warp, assigned_span, assigned_span_warp, old_estimate_span_warp,"
        strSql = strSql & "forcast_worktime, forcast_worktime_warp, forcast_span, forcast_span_warp,todo_reqr, doing_reqr, done_reqr, cancel_reqr,total_reqr,"
        strSql = strSql & "todo_bugr, doing_bugr, done_bugr, cancel_bugr, total_bugr"
        strSql = strSql & " from proj_state where gguid=" & SqlEncode(sProjsGuid)
        ' Every field is reset to 0 first, so a missing row leaves zeros instead of values from an
        ' earlier call.
        used_worktime = 0
        finished_worktime = 0
        used_worktime_warp = 0
        finished_worktime_progress = 0
        plan_use_worktime_progress = 0
        finished_worktime_progress_warp = 0
        used_span = 0
        old_estimate_span = 0
        used_span_warp = 0
        assigned_worktime = 0
        old_estimate_worktime = 0
        assigned_worktime_warp = 0
        old_estimate_worktime_warp = 0
        assigned_span = 0
        assigned_span_warp = 0
        old_estimate_span_warp = 0
        forcast_worktime = 0
        forcast_worktime_warp = 0
        forcast_span = 0
        forcast_span_warp = 0
        todo_reqr = 0
        doing_reqr = 0
        done_reqr = 0
        cancel_reqr = 0
        total_reqr = 0
        todo_bugr = 0
        doing_bugr = 0
        done_bugr = 0
        cancel_bugr = 0
        total_bugr = 0
        ' Uses HttpContext.Current rather than the page's Response, writes the database-error
        ' resource and ends the response.
        If OpenDbRst("", strSql, objRst, False) <> 0 Then
            With System.Web.HttpContext.Current
                .Response.Write(getRes("pub_res", "gsDataBaseError"))
                .Response.End()
            End With
        Else
            If Not objRst.eof Then
                used_worktime = Math.Round(getNumberData(objRst("used_worktime").value.ToString()) / 60, 2)
                finished_worktime = Math.Round(getNumberData(objRst("finished_worktime").value.ToString()) / 60, 2)
                used_worktime_warp = Math.Round(getNumberData(objRst("used_worktime_warp").value.ToString()) / 100, 2)
                finished_worktime_progress = Math.Round(getNumberData(objRst("finished_worktime_progress").value.ToString()) / 100, 2)
                plan_use_worktime_progress = Math.Round(getNumberData(objRst("plan_use_worktime_progress").value.ToString()) / 100, 2)
                finished_worktime_progress_warp = Math.Round(getNumberData(objRst("finished_worktime_progress_warp").value.ToString()) / 100, 2)
                used_span = getNumberData(objRst("used_span").value.ToString())
                old_estimate_span = getNumberData(objRst("old_estimate_span").value.ToString())
                used_span_warp = Math.Round(getNumberData(objRst("used_span_warp").value.ToString()) / 100, 2)
                assigned_worktime = Math.Round(getNumberData(objRst("assigned_worktime").value.ToString()) / 60, 2)
                old_estimate_worktime = Math.Round(getNumberData(objRst("old_estimate_worktime").value.ToString()) / 60, 2)
                assigned_worktime_warp = Math.Round(getNumberData(objRst("assigned_worktime_warp").value.ToString()) / 100, 2)
                old_estimate_worktime_warp = Math.Round(getNumberData(objRst("old_estimate_worktime_warp").value.ToString()) / 100, 2)
                assigned_span = getNumberData(objRst("assigned_span").value.ToString())
                assigned_span_warp = Math.Round(getNumberData(objRst("assigned_span_warp").value.ToString()) / 100, 2)
                old_estimate_span_warp = Math.Round(getNumberData(objRst("old_estimate_span_warp").value.ToString()) / 100, 2)
                forcast_worktime = Math.Round(getNumberData(objRst("forcast_worktime").value.ToString()) / 60, 2)
                forcast_worktime_warp = Math.Round(getNumberData(objRst("forcast_worktime_warp").value.ToString()) / 100, 2)
                forcast_span = getNumberData(objRst("forcast_span").value.ToString())
                forcast_span_warp = Math.Round(getNumberData(objRst("forcast_span_warp").value.ToString()) / 100, 2)
                todo_reqr = getNumberData(objRst("todo_reqr").value.ToString())
                doing_reqr = getNumberData(objRst("doing_reqr").value.ToString())
                done_reqr = getNumberData(objRst("done_reqr").value.ToString())
                cancel_reqr = getNumberData(objRst("cancel_reqr").value.ToString())
                total_reqr = getNumberData(objRst("total_reqr").value.ToString())
                todo_bugr = getNumberData(objRst("todo_bugr").value.ToString())
                doing_bugr = getNumberData(objRst("doing_bugr").value.ToString())
                done_bugr = getNumberData(objRst("done_bugr").value.ToString())
                cancel_bugr = getNumberData(objRst("cancel_bugr").value.ToString())
                total_bugr = getNumberData(objRst("total_bugr").value.ToString())
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds new figures for SUBMIT from GetNewProjStateCollection for the project, version,
    ''' report type and report date. Each deviation is (actual - baseline) / baseline * 100 rounded
    ''' to two decimals, and a zero baseline gives 0 to avoid dividing by zero. Here the deviations
    ''' come out as percentages directly, while setWarpValue divides the stored ones by 100.
    ''' </summary>
    Sub setControlValue()
        arrNewProjStateCollection = GetNewProjStateCollection(gPguid, sVguid, "PROJ_STATE", sReport_date)
        editlib.WESetControlValue("pguid", 12, gPguid)
        editlib.WESetControlValue("vguid", 12, sVguid)
        ' Worktime keys are divided by 60 and progress keys by 100, both rounded to two decimals.
        ' Span, date, size and user keys go to the controls unchanged.
        editlib.WESetControlValue("plan_use_worktime", 12, Math.Round(CDbl(arrNewProjStateCollection("plan_use_worktime")) / 60, 2))
        editlib.WESetControlValue("plan_use_worktime_progress", 12, Math.Round(CDbl(arrNewProjStateCollection("plan_use_worktime_progress")) / 100, 2)) '预计从任务最早开始计划时间到今天的工时
        editlib.WESetControlValue("finished_worktime", 12, Math.Round(CDbl(arrNewProjStateCollection("finished_worktime")) / 60, 2)) '完成的工时
        editlib.WESetControlValue("finished_worktime_progress", 12, Math.Round(CDbl(arrNewProjStateCollection("finished_worktime_progress")) / 100, 2)) '完成的工时在预计的总工时上所占的比例
        editlib.WESetControlValue("used_worktime", 12, Math.Round(CDbl(arrNewProjStateCollection("used_worktime")) / 60, 2)) '已用工时总数
        editlib.WESetControlValue("used_worktime_progress", 12, Math.Round(CDbl(arrNewProjStateCollection("used_worktime_progress")) / 100, 2)) '已用工时在预计的总工时上所占的比例
        editlib.WESetControlValue("assigned_worktime", 12, Math.Round(CDbl(arrNewProjStateCollection("assigned_worktime")) / 60, 2)) '分配的工时
        editlib.WESetControlValue("assigned_span", 12, arrNewProjStateCollection("assigned_span")) '分配的总天数
        editlib.WESetControlValue("startdate", 12, arrNewProjStateCollection("startdate")) '预计开始时间
        editlib.WESetControlValue("old_estimate_finishdate", 12, arrNewProjStateCollection("old_estimate_finishdate")) '预计完成时间
        editlib.WESetControlValue("old_estimate_span", 12, arrNewProjStateCollection("old_estimate_span")) '预计执行的总天数
        editlib.WESetControlValue("used_span", 12, arrNewProjStateCollection("used_span")) '已用天数
        editlib.WESetControlValue("old_estimate_size", 12, arrNewProjStateCollection("old_estimate_size")) '计算规模
        editlib.WESetControlValue("old_estimate_worktime", 12, Math.Round(CDbl(arrNewProjStateCollection("old_estimate_worktime")) / 60, 2)) '预计执行的总工时（上报时间到今天）
        editlib.WESetControlValue("forcast_worktime", 12, Math.Round(CDbl(arrNewProjStateCollection("forcast_worktime")) / 60, 2)) '预测执行的总工时
        editlib.WESetControlValue("forcast_span", 12, arrNewProjStateCollection("forcast_span")) '预测执行的总天数
        editlib.WESetControlValue("uncheck_worktime", 12, Math.Round(CDbl(arrNewProjStateCollection("uncheck_worktime")) / 60, 2)) '未执行的总工时（小于今天）
        editlib.WESetControlValue("old_confirm_uguid", 12, arrNewProjStateCollection("old_confirm_uguid")) '最后点击确认的用户
        editlib.WESetControlValue("old_confirm_time", 12, arrNewProjStateCollection("old_confirm_time"))
        ' Recomputed here rather than read back from the controls. For example, used 12 and
        ' finished 10 give (12 - 10) / 10 * 100 = 20.
        used_worktime = Math.Round(CDbl(arrNewProjStateCollection("used_worktime")) / 60, 2)
        finished_worktime = Math.Round(CDbl(arrNewProjStateCollection("finished_worktime")) / 60, 2)
        If (finished_worktime) <> 0 Then
            used_worktime_warp = Math.Round(((used_worktime - finished_worktime) * 1.0) / (finished_worktime) * 100, 2)
        Else
            used_worktime_warp = 0
        End If
        finished_worktime_progress = Math.Round(CDbl(arrNewProjStateCollection("finished_worktime_progress")) / 100, 2) '完成的百分比
        plan_use_worktime_progress = Math.Round(CDbl(arrNewProjStateCollection("plan_use_worktime_progress")) / 100, 2) '记录本次任务计划完成的百分比（在上次））
        If (plan_use_worktime_progress) <> 0 Then
            ' Both operands have already been divided by 100. For example, finished 0.4 against
            ' planned 0.5 gives -20.
            finished_worktime_progress_warp = Math.Round(((finished_worktime_progress - plan_use_worktime_progress) * 1.0) / (plan_use_worktime_progress) * 100, 2)
        Else
            finished_worktime_progress_warp = 0
        End If
        ' The spans stay as collection strings. The comparison and subtraction below rely on
        ' late-bound numeric conversion, so used 12 against an estimate of 10 gives 20.
        used_span = arrNewProjStateCollection("used_span") '记录系统中的已用天数
        old_estimate_span = arrNewProjStateCollection("old_estimate_span") '记录上次规模 
        If (old_estimate_span) <> 0 Then
            used_span_warp = Math.Round(((used_span - old_estimate_span) * 1.0) / (old_estimate_span) * 100, 2)
        Else
            used_span_warp = 0
        End If

        assigned_worktime = Math.Round(CDbl(arrNewProjStateCollection("assigned_worktime")) / 60, 2) '已分配的工时
        old_estimate_worktime = Math.Round(CDbl(arrNewProjStateCollection("old_estimate_worktime")) / 60, 2) '记录上次预计目标
        If (old_estimate_worktime) <> 0 Then
            assigned_worktime_warp = Math.Round(((assigned_worktime - old_estimate_worktime) * 1.0) / (old_estimate_worktime) * 100, 2)
        Else
            assigned_worktime_warp = 0
        End If

        ' Taken from the collection scaled by 100, not computed from other fields.
        old_estimate_worktime_warp = Math.Round(CDbl(arrNewProjStateCollection("old_estimate_worktime_warp")) / 100, 2) '记录上次"最新预测 / 计划" 
        assigned_span = arrNewProjStateCollection("assigned_span") '记录分配的天数 
        ' The assigned span is also measured against old_estimate_span, the same baseline as
        ' used_span_warp.
        If (old_estimate_span) <> 0 Then
            assigned_span_warp = Math.Round(((assigned_span - old_estimate_span) * 1.0) / (old_estimate_span) * 100, 2)
        Else
            assigned_span_warp = 0
        End If

        old_estimate_span_warp = Math.Round(CDbl(arrNewProjStateCollection("old_estimate_span_warp")) / 100, 2) '记录上次"最新预测 / 计划" 

        forcast_worktime = Math.Round(CDbl(arrNewProjStateCollection("forcast_worktime")) / 60, 2) '预测工时

        ' The forecast worktime uses the same old_estimate_worktime baseline as
        ' assigned_worktime_warp.
        If (old_estimate_worktime) <> 0 Then
            forcast_worktime_warp = Math.Round(((forcast_worktime - old_estimate_worktime) * 1.0) / (old_estimate_worktime) * 100, 2)
        Else
            forcast_worktime_warp = 0
        End If
        forcast_span = arrNewProjStateCollection("forcast_span") '预测天数

        If (old_estimate_span) <> 0 Then
            forcast_span_warp = Math.Round(((forcast_span - old_estimate_span) * 1.0) / (old_estimate_span) * 100, 2)
        Else
            forcast_span_warp = 0
        End If
        ' Requirement and bug counts are copied as they are, with no scaling.
        todo_reqr = arrNewProjStateCollection("todo_reqr")
        doing_reqr = arrNewProjStateCollection("doing_reqr")
        done_reqr = arrNewProjStateCollection("done_reqr") '记录管理点组中需求条目状态为d（完成）的条目
        cancel_reqr = arrNewProjStateCollection("cancel_reqr")
        total_reqr = arrNewProjStateCollection("total_reqr")

        todo_bugr = arrNewProjStateCollection("todo_bugr") '记录管理点组中未完成的bug数量，即bug单状态为n或者r
        doing_bugr = arrNewProjStateCollection("doing_bugr")
        done_bugr = arrNewProjStateCollection("done_bugr")
        cancel_bugr = arrNewProjStateCollection("cancel_bugr")
        total_bugr = arrNewProjStateCollection("total_bugr")

        ' Loaded after the new collection. Only iscontrol and new_max_worktime (divided by 60)
        ' reach the editor.
        arrOldProjStateCollection = getarrLastConfirmEstiValue(gPguid, sVguid)

        editlib.WESetControlValue("iscontrol", 12, arrOldProjStateCollection("iscontrol"))
        editlib.WESetControlValue("new_max_worktime", 12, Math.Round(CDbl(arrOldProjStateCollection("new_max_worktime")) / 60, 2))
    End Sub
End Class
