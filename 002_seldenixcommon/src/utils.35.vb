' Builds a name/value snapshot of one project version's state as of a report date. It gathers
' baseline estimate figures, the last confirmer, worktime and span progress summed from each
' task's latest history row, forecasts, unchecked daily worktime, and requirement and bug counts.
' Several SQL queries fill local counters, which are then added as strings to a single
' NameValueCollection that is returned. A failed query writes a resource error message and ends
' the current HTTP response, so the function needs an active HttpContext.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Data.SqlClient
Imports System.Security.Cryptography

Partial Public Module utils

    ''' <summary>
    ''' pguid selects the project and vguid the version. ReportType only filters the confirmer
    ''' lookup. report_date, when given, must parse with CDate, and its time part is dropped.
    ''' </summary>
    Function GetNewProjStateCollection(ByVal pguid As String, ByVal vguid As String, ByVal ReportType As String, Optional ByVal report_date As String = "") As Specialized.NameValueCollection
        Dim a As New Specialized.NameValueCollection
        Dim params() As Object
        Dim date_p As Object
        Dim pstartdate As Object
        Dim pfinishdate As Object
        Dim tmpstring As String
        Dim lsEstimateStartDate As Object
        Dim lsEstimateFinishDate As Object
        Dim assigned_worktime_warp As Long
        Dim assigned_span As Long
        Dim assigned_span_warp As Long
        Dim pworktime As Object
        Dim worktime As Object
        Dim confirm_uguid As String
        Dim confirm_time As String
        Dim used_worktime As Long
        Dim old_estimate_span As Long
        Dim plan_used_worktime As Long
        Dim plan_used_worktime_progress As Long
        Dim finished_worktime As Long
        Dim finished_worktime_progress As Long
        Dim finished_worktime_progress_warp As Long
        Dim used_worktime_warp As Long
        Dim estimate_worktime As Long
        Dim forcast_worktime As Long
        Dim forcast_span As Long
        Dim forcast_worktime_warp As Long
        Dim forcast_span_warp As Long
        Dim used_span As Long
        Dim used_span_warp As Long
        Dim pprogress As Object
        Dim used_worktime_progress As Long
        Dim estimate_worktime_progress As Long
        Dim depid As Object
        Dim WorkTimeProgress As Double
        Dim WorkDays As Long
        Dim uncheck_worktime As Long
        Dim min_finishdate As Object
        Dim new_worktime_warp As Long
        Dim new_span_warp As Long
        Dim lsSQL As Object
        Dim estimate_size As Long
        Dim iscontrol As Object
        Dim new_max_worktime As Long
        Dim rst As Object
        Dim rst2 As Object

        ' These totals must start at zero because the task loop and the later ratios build on
        ' them.
        WorkTimeProgress = 0
        plan_used_worktime = 0
        plan_used_worktime_progress = 0
        finished_worktime = 0
        finished_worktime_progress = 0
        used_worktime = 0
        used_worktime_progress = 0
        estimate_worktime_progress = 0
        assigned_span = 0
        old_estimate_span = 0
        used_span = 0
        estimate_size = 0
        estimate_worktime = 0
        forcast_worktime = 0
        forcast_span = 0
        uncheck_worktime = 0
        used_worktime_warp = 0
        finished_worktime_progress_warp = 0
        used_span_warp = 0
        assigned_worktime_warp = 0
        new_worktime_warp = 0
        assigned_span_warp = 0
        new_span_warp = 0
        forcast_worktime_warp = 0
        forcast_span_warp = 0
        new_max_worktime = 0


        ' Four slots (indexes 0 to 3) receive the per-state counts from getQalityStateNumber near
        ' the end.
        ReDim params(3)
        ' Concatenating with "" turns Nothing into an empty string, so a missing or empty
        ' report_date falls back to yesterday's date.
        If report_date & "" = "" Then
            date_p = DateAdd("d", -1, Now.Date)
        Else
            date_p = CDate(report_date.ToString).Date
        End If

        ' Although named min_finishdate, this holds the latest task finish date seen in the loop.
        ' Any valid later pfinishdate replaces this low seed.
        min_finishdate = "1900-01-01"

        ' Baseline query: the newest open ('O') record of type ESTIMATE, FROM_VER or FROM_VER_ADD
        ' whose estimate_time falls before the start of the day after date_p, which includes the
        ' whole report day.
        lsSQL = "select top 1  startdate ,estimate_finishdate,estimate_worktime,estimate_size,new_worktime_warp,new_span_warp,"
        lsSQL = lsSQL & "new_max_worktime, iscontrol"


        lsSQL = lsSQL & " from proj_state "
        lsSQL = lsSQL & " where vguid=" & SqlEncode(vguid) & " and state='O' and (report_type=" & SqlEncodeUnicode("ESTIMATE") & " or report_type=" & SqlEncodeUnicode("FROM_VER") & _
                        " or report_type=" & SqlEncodeUnicode("FROM_VER_ADD") & ") and estimate_time<" & SDateTimeEnc(DateAdd("d", 1, CDate(date_p).Date)) & _
                        " order by estimate_time desc"
        ' A nonzero return from OpenDbRst means failure. Response.End stops the request, so later
        ' code never sees an unopened recordset.
        If Database.OpenDbRst("", lsSQL, rst2) <> 0 Then
            HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If
        ' When a baseline row exists, numeric columns pass through dealNulltoZeroGlobal before
        ' CLng, so NULL becomes zero instead of raising a conversion error.
        If Not (rst2.eof) Then
            lsEstimateStartDate = (rst2("startdate").value).ToString & ""
            lsEstimateFinishDate = (rst2("estimate_finishdate").value).ToString & ""

            estimate_size = CLng(dealNulltoZeroGlobal((rst2("estimate_size").value).ToString & ""))
            estimate_worktime = CLng(dealNulltoZeroGlobal((rst2("estimate_worktime").value).ToString & ""))
            new_worktime_warp = CLng(dealNulltoZeroGlobal((rst2("new_worktime_warp").value).ToString & ""))
            new_span_warp = CLng(dealNulltoZeroGlobal((rst2("new_span_warp").value).ToString & ""))
            new_max_worktime = CLng(dealNulltoZeroGlobal((rst2("new_max_worktime").value).ToString & ""))
            iscontrol = (rst2("iscontrol").value).ToString & ""
        Else
            ' With no baseline row, the version's planned values stand in. Non-numeric text
            ' becomes 0, and an empty iscontrol defaults to "N".
            lsEstimateStartDate = getProjVerValue(pguid, vguid, "planstartdate") & ""
            lsEstimateFinishDate = getProjVerValue(pguid, vguid, "planfinishdate") & ""
            tmpstring = getProjVerValue(pguid, vguid, "pver_estimate_size") & ""
            If Not IsNumeric(tmpstring) Then
                estimate_size = 0
            Else
                estimate_size = CLng(tmpstring)
            End If
            tmpstring = getProjVerValue(pguid, vguid, "planprojworktime") & ""
            If Not IsNumeric(tmpstring) Then
                estimate_worktime = 0
            Else
                estimate_worktime = CLng(tmpstring)
            End If
            tmpstring = getProjVerValue(pguid, vguid, "pver_new_worktime_warp") & ""
            If Not IsNumeric(tmpstring) Then
                new_worktime_warp = 0
            Else
                new_worktime_warp = CLng(tmpstring)
            End If
            tmpstring = getProjVerValue(pguid, vguid, "pver_new_span_warp") & ""
            If Not IsNumeric(tmpstring) Then
                new_span_warp = 0
            Else
                new_span_warp = CLng(tmpstring)
            End If
            tmpstring = getProjVerValue(pguid, vguid, "pver_new_max_worktime") & ""
            If Not IsNumeric(tmpstring) Then
                new_max_worktime = 0
            Else
                new_max_worktime = CLng(tmpstring)
            End If
            tmpstring = getProjVerValue(pguid, vguid, "pver_iscontrol") & ""
            If tmpstring = "" Then
                iscontrol = "N"
            Else
                iscontrol = tmpstring
            End If
        End If



        ' Looks up who confirmed the latest open record, without the date limit the baseline query
        ' uses. "ESTIMATE" in any case matches all three estimate types, any other non-empty type
        ' must match exactly, and an empty ReportType matches every type.
        lsSQL = "select top 1  confirm_uguid as old_confirm_uguid,confirm_time as old_confirm_time "
        lsSQL = lsSQL & " from proj_state "
        If CStr(ReportType & "") <> "" Then
            If UCase(ReportType & "") = "ESTIMATE" Then
                lsSQL = lsSQL & " where vguid=" & SqlEncode(vguid) & " and state='O' and (report_type=" & SqlEncodeUnicode("ESTIMATE") & " or report_type=" & SqlEncodeUnicode("FROM_VER") & " or report_type=" & SqlEncodeUnicode("FROM_VER_ADD") & ") order by estimate_time desc"
            Else
                lsSQL = lsSQL & " where vguid=" & SqlEncode(vguid) & " and state='O' and report_type=" & SqlEncodeUnicode(ReportType) & " order by estimate_time desc"
            End If
        Else
            lsSQL = lsSQL & " where vguid=" & SqlEncode(vguid) & " and state='O' order by estimate_time desc"
        End If

        If Database.OpenDbRst("", lsSQL, rst2) <> 0 Then
            HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If
        ' With no matching row, confirm_uguid and confirm_time stay unassigned (Nothing) and are
        ' still added to the result below.
        If Not (rst2.eof) Then
            confirm_uguid = (rst2("old_confirm_uguid").value).ToString & ""
            confirm_time = (rst2("old_confirm_time").value).ToString & ""
        End If

        ' Derived table b takes each task's newest report_date_mtime from history rows dated
        ' before the day after date_p. The join back to prm_task_history then returns that one
        ' snapshot row per task, limited to tasks with a non-empty tasktp.
        lsSQL = "select a.pstartdate,a.pfinishdate,a.progress,a.pduration,a.pspandate,a.worktime ,a.state ,c.iftrace from prm_task_history a,prm_task c," & _
            " (select tguid, max(prm_task_history.report_date_mtime) as report_date_mtime  from prm_task_history,prm_task" & _
            "  where(prm_task_history.tguid = prm_task.gguid)" & _
            " and prm_task_history.pguid=" & SqlEncode(pguid)
        ' With an empty vguid, history from every version of the project is included.
        If vguid <> "" Then
            lsSQL = lsSQL & " and vguid=" & SqlEncode(vguid)
        End If

        lsSQL = lsSQL & " and tasktp<>'' and prm_task_history.report_date< " & SDateTimeEnc(DateAdd("d", 1, date_p & ""))
        lsSQL = lsSQL & " group by tguid) b"
        lsSQL = lsSQL & " where(a.tguid = b.tguid And  a.report_date_mtime = b.report_date_mtime and a.tguid=c.gguid)"

        If Database.OpenDbRst("", lsSQL, rst) <> 0 Then
            HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If
        ' Each row is one task's latest snapshot on or before the report date.
        Do While Not rst.Eof
            pstartdate = (rst("pstartdate").Value).ToString
            pfinishdate = (rst("pfinishdate").Value).ToString
            ' Non-numeric pduration, progress and worktime count as 0. Numeric ones stay as
            ' strings in Object variables and are converted when the arithmetic below uses them.
            If Not IsNumeric((rst("pduration").Value).ToString) Then
                pworktime = 0
            Else
                pworktime = (rst("pduration").Value).ToString
            End If
            If Not IsNumeric((rst("progress").Value).ToString) Then
                pprogress = 0
            Else
                pprogress = (rst("progress").Value).ToString
            End If
            If Not IsNumeric((rst("worktime").Value).ToString) Then
                worktime = 0
            Else
                worktime = (rst("worktime").Value).ToString
            End If
            ' used_worktime totals the actual worktime reported for the tasks.
            used_worktime = used_worktime + worktime
            ' WorkTimeProgress is the share of a task's planned duration due by date_p. It is 1
            ' once the finish day is reached, 0 before the start day, and otherwise a ratio of
            ' working days. For example, 4 of 10 working days elapsed gives 0.4, so a pduration of
            ' 80 adds 32 to plan_used_worktime.
            If IsDate(pstartdate) And IsDate(pfinishdate) Then
                If DateDiff(DateInterval.Day, CDate(pfinishdate), CDate(date_p)) >= 0 Then    '到任务的结束日期，工时进度完成
                    WorkTimeProgress = 1
                ElseIf DateDiff(DateInterval.Day, date_p, pstartdate) > 0 Then   '还没到任务的开始日期，工时进度没开始
                    WorkTimeProgress = 0
                Else
                    WorkDays = CLng(getWorkDaysBetweenDate(depid, pstartdate, pfinishdate))
                    ' A zero-length working span would divide by zero, so such a task is treated
                    ' as fully due.
                    If WorkDays <> 0 Then
                        WorkTimeProgress = getWorkDaysBetweenDate(depid, pstartdate, date_p) / WorkDays
                    Else
                        WorkTimeProgress = 1
                    End If
                End If

            Else
                ' A task missing either date counts its whole planned duration as due.
                WorkTimeProgress = 1
            End If
            plan_used_worktime = plan_used_worktime + WorkTimeProgress * pworktime
            ' Progress is scaled so that 10000 means complete. For example, progress 5000 on
            ' pduration 80 adds 40. Each task's share is rounded by CLng before it is summed.
            finished_worktime = finished_worktime + CLng((pprogress * pworktime) / 10000)
            ' The sum of all planned durations is the denominator for every ratio below, and it is
            ' reported as assigned_worktime.
            estimate_worktime_progress = estimate_worktime_progress + pworktime
            ' Only a strictly later valid finish date moves min_finishdate forward.
            If IsDate(pfinishdate) Then
                If DateDiff(DateInterval.Day, min_finishdate, CDate(pfinishdate)) > 0 Then
                    min_finishdate = pfinishdate
                End If
            End If
            rst.MoveNext()
        Loop
        ' Both spans are counted in working days from the baseline start: to the latest task
        ' finish date and to the report date. Without a valid start date both are 0.
        If IsDate(lsEstimateStartDate) Then
            assigned_span = getWorkDaysBetweenDate(depid, lsEstimateStartDate, min_finishdate)
            used_span = getWorkDaysBetweenDate(depid, lsEstimateStartDate, date_p)
        Else
            assigned_span = 0
            used_span = 0
        End If
        If IsDate(lsEstimateStartDate) And IsDate(lsEstimateFinishDate) Then
            old_estimate_span = CLng(getWorkDaysBetweenDate(depid, lsEstimateStartDate, lsEstimateFinishDate))
        Else
            old_estimate_span = 0
        End If


        ' The ratios use the same 10000 scale. For example, 32 planned-used out of 80 assigned
        ' gives 4000. With no assigned duration all three are 0, which avoids dividing by zero.
        If estimate_worktime_progress <> 0 Then
            plan_used_worktime_progress = CLng(plan_used_worktime / estimate_worktime_progress * 10000)
            used_worktime_progress = CLng(used_worktime / estimate_worktime_progress * 10000)
            finished_worktime_progress = CLng(finished_worktime / estimate_worktime_progress * 10000)
        Else
            plan_used_worktime_progress = 0
            used_worktime_progress = 0
            finished_worktime_progress = 0
        End If


        ' The forecast divides used worktime by the finished fraction and then scales by the
        ' baseline-to-assigned ratio. For example, used 50, finished 5000, estimate 100 and
        ' assigned 80 give 50*10000/5000*1.25 = 125. The span forecast works the same way from
        ' used_span.
        If Not (estimate_worktime_progress = 0) And Not (finished_worktime_progress = 0) Then
            forcast_worktime = CLng(used_worktime * 10000.0 / finished_worktime_progress * ((estimate_worktime / estimate_worktime_progress)))
            forcast_span = CLng(used_span * 10000.0 / finished_worktime_progress * ((estimate_worktime / estimate_worktime_progress)))
        Else
            forcast_worktime = 0
            forcast_span = 0
        End If

        ' Adds up daily worktime entries still unchecked (checkstate 'N') on this version's tasks
        ' with a non-empty tasktp.
        lsSQL = "select sum(cast(daily_workcontent.worktime as bigint)) from daily_taskcontent,daily_workcontent,prm_task" & _
            " where(daily_taskcontent.tguid = prm_task.gguid) and (daily_taskcontent.gguid=daily_workcontent.tcguid) "
        lsSQL = lsSQL & " and prm_task.tasktp<>'' and prm_task.vguid=" & SqlEncode(vguid)
        lsSQL = lsSQL & " and daily_taskcontent.checkstate='N' "
        uncheck_worktime = Database.getSQLCount2("", lsSQL)

        ' Progress values are on the 10000 scale, spans are in working days, and dates go through
        ' FmtTime100.
        Call a.Add("plan_use_worktime", CStr(plan_used_worktime))
        Call a.Add("plan_use_worktime_progress", CStr(plan_used_worktime_progress))
        Call a.Add("finished_worktime", CStr(finished_worktime))
        Call a.Add("finished_worktime_progress", CStr(finished_worktime_progress))
        Call a.Add("used_worktime", CStr(used_worktime))
        Call a.Add("used_worktime_progress", CStr(used_worktime_progress))
        Call a.Add("assigned_worktime", CStr(estimate_worktime_progress))
        Call a.Add("assigned_span", CStr(assigned_span))
        Call a.Add("startdate", FmtTime100(lsEstimateStartDate))
        Call a.Add("old_estimate_finishdate", FmtTime100(lsEstimateFinishDate))
        Call a.Add("old_estimate_span", CStr(old_estimate_span))
        Call a.Add("used_span", CStr(used_span))
        Call a.Add("old_estimate_size", CStr(estimate_size))
        Call a.Add("old_estimate_worktime", CStr(estimate_worktime))
        Call a.Add("forcast_worktime", CStr(forcast_worktime))
        Call a.Add("forcast_span", CStr(forcast_span))
        Call a.Add("uncheck_worktime", CStr(uncheck_worktime))
        Call a.Add("old_confirm_uguid", CStr(confirm_uguid))
        Call a.Add("old_confirm_time", FmtTime100(confirm_time))

        ' The old_estimate_*_warp keys carry the baseline new_*_warp values. The other warp keys
        ' report the zeros set at the start, since nothing in this function changes them.
        Call a.Add("used_worktime_warp", CStr(used_worktime_warp))
        Call a.Add("finished_worktime_progress_warp", CStr(finished_worktime_progress_warp))
        Call a.Add("used_span_warp", CStr(used_span_warp))
        Call a.Add("assigned_worktime_warp", CStr(assigned_worktime_warp))
        Call a.Add("old_estimate_worktime_warp", CStr(new_worktime_warp))
        Call a.Add("assigned_span_warp", CStr(assigned_span_warp))
        Call a.Add("old_estimate_span_warp", CStr(new_span_warp))
        Call a.Add("forcast_worktime_warp", CStr(forcast_worktime_warp))
        Call a.Add("forcast_span_warp", CStr(forcast_span_warp))

        Call a.Add("new_max_worktime", CStr(new_max_worktime))

        Call a.Add("iscontrol", CStr(iscontrol))

        ' The slots are reset before the call, which fills them by state. Index 0 is done, 1 is
        ' cancelled, 2 is in progress and 3 is to-do, and the total is the sum of all four.
        params(0) = 0
        params(1) = 0
        params(2) = 0
        params(3) = 0
        Call getQalityStateNumber(pguid, LOGTP_REQR, date_p, params)
        Call a.Add("total_reqr", CStr(params(0) + params(1) + params(2) + params(3)))
        Call a.Add("todo_reqr", CStr(params(3)))
        Call a.Add("doing_reqr", CStr(params(2)))
        Call a.Add("done_reqr", CStr(params(0)))
        Call a.Add("cancel_reqr", CStr(params(1)))

        params(0) = 0
        params(1) = 0
        params(2) = 0
        params(3) = 0
        ' Bug counts reuse the same array and the same index-to-state mapping as the requirement
        ' counts.
        Call getQalityStateNumber(pguid, LOGTP_BUGR, date_p, params)
        Call a.Add("total_bugr", CStr(params(0) + params(1) + params(2) + params(3)))

        Call a.Add("todo_bugr", CStr(params(3)))
        Call a.Add("doing_bugr", CStr(params(2)))
        Call a.Add("done_bugr", CStr(params(0)))
        Call a.Add("cancel_bugr", CStr(params(1)))

        ' Every key is added exactly once, so a caller reading a value gets a single string rather
        ' than a comma-joined list.
        GetNewProjStateCollection = a
    End Function

End Module
