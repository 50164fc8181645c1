' Builds a text key/value snapshot of a project version's plan and of its newest estimate report,
' then derives forecast and deviation figures from both. Plan values come from getProjVerValue and
' are set to 0 (or "N" for the control flag) when blank or not numeric. The planned working-day
' span is computed only when both plan dates are valid. The newest matching proj_state row
' supplies the actual, assigned, forecast and requirement/bug counters, and each blank column
' becomes 0 or an empty string. The forecasts scale used worktime and span by progress and by the
' estimate-to-assigned ratio, and the collection gets the same keys whether or not a row is found.
Option Strict Off
Option Explicit On

Imports System.Web

Partial Public Module utils

    ''' <summary>
    ''' Returns a NameValueCollection and writes nothing to the page, except on a database error,
    ''' where it writes a message and ends the response. pguid and sVguid are untyped and go
    ''' unchanged to getProjVerValue; only sVguid filters the proj_state query. Every value is
    ''' stored as text, so callers that need numbers must convert them back.
    ''' </summary>
    Function getarrLastConfirmEstiValue(ByVal pguid, ByVal sVguid)
        ' NameValueCollection.Add appends to an existing key instead of replacing it, so each key
        ' below must be added exactly once, or readers would get comma-joined values.
        Dim arr As New System.Collections.Specialized.NameValueCollection
        ' Locals are untyped Object so a variable can hold column text or the number 0 and still
        ' take part in late-bound arithmetic and comparisons under Option Strict Off.
        Dim used_worktime, assigned_worktime As Object
        Dim assigned_span, used_span As Object
        Dim new_forcast_worktime As Object
        Dim new_forcast_span, pver_new_worktime_warp, pver_new_span_warp, pver_new_max_worktime, iscontrol As Object
        Dim new_assigned_worktime_warp, new_forcast_worktime_warp, new_used_span_warp, new_assigned_span_warp, new_forcast_span_warp As Object
        Dim estimate_worktime As Object
        Dim estimate_size, estimate_span, planstartdate As Object
        Dim finished_worktime_progress, estimate_finishdate As Object
        ' Late-bound recordset filled by Database.OpenDbRst; fields are read as rsobj(name).value.
        Dim rsobj

        ' Plan values are read first because estimate_worktime and estimate_span feed the forecast
        ' and warp formulas at the end of the row branch.
        planstartdate = getProjVerValue(pguid, sVguid, "planstartdate")
        pver_new_worktime_warp = getProjVerValue(pguid, sVguid, "pver_new_worktime_warp")
        pver_new_span_warp = getProjVerValue(pguid, sVguid, "pver_new_span_warp")
        pver_new_max_worktime = getProjVerValue(pguid, sVguid, "pver_new_max_worktime")
        iscontrol = getProjVerValue(pguid, sVguid, "pver_iscontrol")
        estimate_finishdate = getProjVerValue(pguid, sVguid, "planfinishdate")
        estimate_worktime = getProjVerValue(pguid, sVguid, "planprojworktime")
        estimate_size = getProjVerValue(pguid, sVguid, "pver_estimate_size")

        ' A blank or non-numeric plan value becomes 0 here. The later divisions test these values
        ' against 0, so missing plan data produces zero results instead of a failed late-bound
        ' conversion.
        If Not IsNumeric(estimate_worktime) Or (estimate_worktime & "" = "") Then
            estimate_worktime = 0
        End If
        If Not IsNumeric(estimate_size) Or (estimate_size & "" = "") Then
            estimate_size = 0
        End If
        If Not IsNumeric(pver_new_worktime_warp) Or (pver_new_worktime_warp & "" = "") Then
            pver_new_worktime_warp = 0
        End If
        If Not IsNumeric(pver_new_span_warp) Or (pver_new_span_warp & "" = "") Then
            pver_new_span_warp = 0
        End If
        If Not IsNumeric(pver_new_max_worktime) Or (pver_new_max_worktime & "" = "") Then
            pver_new_max_worktime = 0
        End If
        ' An empty control flag defaults to "N"; any other value is passed through unchanged.
        If (iscontrol & "" = "") Then iscontrol = "N"

        ' The span is counted with getWorkDaysBetweenDate only when both dates parse; otherwise it
        ' is 0, which later makes every span warp 0 instead of dividing by it.
        If IsDate(planstartdate) And IsDate(estimate_finishdate) Then
            estimate_span = getWorkDaysBetweenDate("", planstartdate, estimate_finishdate)
        Else
            estimate_span = 0
        End If

        ' These plan keys are added before the query, so they are present on both the row path and
        ' the no-row path.
        arr.Add("estimate_span", CStr(estimate_span))
        arr.Add("pguid", pguid)
        arr.Add("vguid", sVguid)
        ' planstartdate is stored formatted through FmtTime100, while estimate_finishdate is
        ' stored as returned.
        arr.Add("planstartdate", FmtTime100(planstartdate))
        arr.Add("estimate_size", estimate_size)
        arr.Add("estimate_worktime", estimate_worktime)
        arr.Add("estimate_finishdate", estimate_finishdate)
        arr.Add("new_worktime_warp", pver_new_worktime_warp)
        arr.Add("new_span_warp", pver_new_span_warp)
        arr.Add("iscontrol", iscontrol)
        arr.Add("new_max_worktime", pver_new_max_worktime)

        ' strEr receives the error text from OpenDbRst; this method does not read it.
        Dim strSql As Object, strEr As Object = ""

        ' Only the first row of the result is read, so ordering by estimate_time descending picks
        ' the newest open report of type ESTIMATE, FROM_VER or FROM_VER_ADD for this version. The
        ' vguid goes through SqlEncode before it is placed in the text. When editing the column
        ' list, keep exactly one comma between names, since separators sit at both the start and
        ' the end of pieces.
        strSql = "select " & _
                               " used_worktime" & _
                               ", finished_worktime" & _
                               ", used_worktime_warp" & _
                               ", finished_worktime_progress" & _
                               ",plan_use_worktime_progress" & _
                               ", finished_worktime_progress_warp" & _
                               ", used_span" & _
                               ",old_estimate_span," & _
                               "used_span_warp" & _
                               ", assigned_worktime" & _
                               ", old_estimate_worktime" & _
                               ",assigned_worktime_warp" & _
                               ",old_estimate_worktime_warp" & _
                               ", assigned_span" & _
                               ", assigned_span_warp" & _
                               ", old_estimate_span_warp," & _
                               "forcast_worktime" & _
                               ", forcast_worktime_warp" & _
                               ", forcast_span" & _
                               ", forcast_span_warp," & _
                               "todo_reqr" & _
                               ", doing_reqr" & _
                               ", done_reqr" & _
                               ", cancel_reqr" & _
                               ",total_reqr," & _
                               "todo_bugr" & _
                               ", doing_bugr" & _
                               ", done_bugr" & _
                               ", cancel_bugr" & _
                               ", total_bugr" & _
                               ",plan_use_worktime" & _
                               ",used_worktime_progress" & _
                               ",old_estimate_finishdate," & _
                               "old_estimate_size" & _
                               ",uncheck_worktime" & _
                               ",old_confirm_uguid" & _
                               ",old_confirm_time" & _
                               ",estimate_chance" & _
                               ",confirm_uguid" & _
                               ",confirm_time " & _
                               " from proj_state " & _
                               " where vguid=" & SqlEncode(sVguid) & " and state='O' and (report_type='ESTIMATE' or report_type='FROM_VER' or report_type='FROM_VER_ADD') order by estimate_time desc"

        ' A non-zero return from OpenDbRst counts as failure. A localized database-error text is
        ' written and Response.End stops the request, so the code below never runs against an
        ' unopened recordset.
        If Database.OpenDbRst(strEr, strSql, rsobj, False) <> 0 Then
            HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If
        ' eof means no matching report exists; the Else branch then fills the same keys with
        ' defaults.
        If Not rsobj.eof Then
            ' ToString on a DBNull field yields an empty string, so null columns land in this
            ' blank test and are stored as 0. Otherwise numeric columns keep the text form
            ' returned by the database.
            If rsobj("old_estimate_size").value.ToString & "" = "" Then
                arr.Add("old_estimate_size", 0)
            Else
                arr.Add("old_estimate_size", rsobj("old_estimate_size").value.ToString & "")
            End If
            If rsobj("uncheck_worktime").value.ToString & "" = "" Then
                arr.Add("uncheck_worktime", 0)
            Else
                arr.Add("uncheck_worktime", rsobj("uncheck_worktime").value.ToString & "")
            End If

            ' Identifier and time fields get no zero default; a null confirm time reaches
            ' FmtTime100 as an empty string.
            arr.Add("old_confirm_uguid", rsobj("old_confirm_uguid").value.ToString & "")
            arr.Add("old_confirm_time", FmtTime100(rsobj("old_confirm_time").value.ToString & ""))
            ' used_worktime, finished_worktime_progress, used_span and assigned_worktime are also
            ' kept in locals because the forecast formulas need them. A blank becomes the number 0
            ' so the zero tests and the arithmetic work.
            used_worktime = rsobj("used_worktime").value.ToString & ""
            If used_worktime & "" = "" Then
                used_worktime = 0
                arr.Add("used_worktime", 0)
            Else
                arr.Add("used_worktime", used_worktime & "")
            End If
            If rsobj("finished_worktime").value.ToString & "" = "" Then
                arr.Add("finished_worktime", 0)
            Else
                arr.Add("finished_worktime", rsobj("finished_worktime").value.ToString & "")
            End If
            If rsobj("used_worktime_warp").value.ToString & "" = "" Then
                arr.Add("used_worktime_warp", 0)
            Else
                arr.Add("used_worktime_warp", rsobj("used_worktime_warp").value.ToString & "")
            End If
            finished_worktime_progress = rsobj("finished_worktime_progress").value.ToString & ""
            If finished_worktime_progress & "" = "" Then
                finished_worktime_progress = 0
                arr.Add("finished_worktime_progress", 0)
            Else
                arr.Add("finished_worktime_progress", finished_worktime_progress & "")
            End If
            If rsobj("plan_use_worktime_progress").value.ToString & "" = "" Then
                arr.Add("plan_use_worktime_progress", 0)
            Else
                arr.Add("plan_use_worktime_progress", rsobj("plan_use_worktime_progress").value.ToString & "")
            End If
            If rsobj("finished_worktime_progress_warp").value.ToString & "" = "" Then
                arr.Add("finished_worktime_progress_warp", 0)
            Else
                arr.Add("finished_worktime_progress_warp", rsobj("finished_worktime_progress_warp").value.ToString & "")
            End If
            used_span = rsobj("used_span").value.ToString & ""
            If used_span & "" = "" Then
                used_span = 0
                arr.Add("used_span", 0)
            Else
                arr.Add("used_span", used_span & "")
            End If
            If rsobj("old_estimate_span").value.ToString & "" = "" Then
                arr.Add("old_estimate_span", 0)
            Else
                arr.Add("old_estimate_span", rsobj("old_estimate_span").value.ToString & "")
            End If
            If rsobj("used_span_warp").value.ToString & "" = "" Then
                arr.Add("used_span_warp", 0)
            Else
                arr.Add("used_span_warp", rsobj("used_span_warp").value.ToString & "")
            End If
            assigned_worktime = rsobj("assigned_worktime").value.ToString & ""
            If assigned_worktime = "" Then
                assigned_worktime = 0
                arr.Add("assigned_worktime", 0)
            Else
                arr.Add("assigned_worktime", assigned_worktime)
            End If
            If rsobj("old_estimate_worktime").value.ToString & "" = "" Then
                arr.Add("old_estimate_worktime", 0)
            Else
                arr.Add("old_estimate_worktime", rsobj("old_estimate_worktime").value.ToString & "")
            End If
            If rsobj("assigned_worktime_warp").value.ToString & "" = "" Then
                arr.Add("assigned_worktime_warp", 0)
            Else
                arr.Add("assigned_worktime_warp", rsobj("assigned_worktime_warp").value.ToString & "")
            End If
            If rsobj("old_estimate_worktime_warp").value.ToString & "" = "" Then
                arr.Add("old_estimate_worktime_warp", 0)
            Else
                arr.Add("old_estimate_worktime_warp", rsobj("old_estimate_worktime_warp").value.ToString & "")
            End If
            assigned_span = rsobj("assigned_span").value.ToString & ""
            If assigned_span & "" = "" Then
                assigned_span = 0
                arr.Add("assigned_span", 0)
            Else
                arr.Add("assigned_span", assigned_span & "")
            End If
            If rsobj("assigned_span_warp").value.ToString & "" = "" Then
                arr.Add("assigned_span_warp", 0)
            Else
                arr.Add("assigned_span_warp", rsobj("assigned_span_warp").value.ToString & "")
            End If
            If rsobj("old_estimate_span_warp").value.ToString & "" = "" Then
                arr.Add("old_estimate_span_warp", 0)
            Else
                arr.Add("old_estimate_span_warp", rsobj("old_estimate_span_warp").value.ToString & "")
            End If
            If rsobj("forcast_worktime").value.ToString & "" = "" Then
                arr.Add("forcast_worktime", 0)
            Else
                arr.Add("forcast_worktime", rsobj("forcast_worktime").value.ToString & "")
            End If
            If rsobj("forcast_worktime_warp").value.ToString & "" = "" Then
                arr.Add("forcast_worktime_warp", 0)
            Else
                arr.Add("forcast_worktime_warp", rsobj("forcast_worktime_warp").value.ToString & "")
            End If
            If rsobj("forcast_span").value.ToString & "" = "" Then
                arr.Add("forcast_span", 0)
            Else
                arr.Add("forcast_span", rsobj("forcast_span").value.ToString & "")
            End If
            If rsobj("forcast_span_warp").value.ToString & "" = "" Then
                arr.Add("forcast_span_warp", 0)
            Else
                arr.Add("forcast_span_warp", rsobj("forcast_span_warp").value.ToString & "")
            End If

            ' Requirement and bug counters follow the same blank-to-0 rule; the totals are copied
            ' as stored, not summed from the four states.
            If rsobj("todo_reqr").value.ToString & "" = "" Then
                arr.Add("todo_reqr", 0)
            Else
                arr.Add("todo_reqr", rsobj("todo_reqr").value.ToString & "")
            End If
            If rsobj("doing_reqr").value.ToString & "" = "" Then
                arr.Add("doing_reqr", 0)
            Else
                arr.Add("doing_reqr", rsobj("doing_reqr").value.ToString & "")
            End If
            If rsobj("done_reqr").value.ToString & "" = "" Then
                arr.Add("done_reqr", 0)
            Else
                arr.Add("done_reqr", rsobj("done_reqr").value.ToString & "")
            End If
            If rsobj("cancel_reqr").value.ToString & "" = "" Then
                arr.Add("cancel_reqr", 0)
            Else
                arr.Add("cancel_reqr", rsobj("cancel_reqr").value.ToString & "")
            End If
            If rsobj("total_reqr").value.ToString & "" = "" Then
                arr.Add("total_reqr", 0)
            Else
                arr.Add("total_reqr", rsobj("total_reqr").value.ToString & "")
            End If

            If rsobj("todo_bugr").value.ToString & "" = "" Then
                arr.Add("todo_bugr", 0)
            Else
                arr.Add("todo_bugr", rsobj("todo_bugr").value.ToString & "")
            End If
            If rsobj("doing_bugr").value.ToString & "" = "" Then
                arr.Add("doing_bugr", 0)
            Else
                arr.Add("doing_bugr", rsobj("doing_bugr").value.ToString & "")
            End If
            If rsobj("done_bugr").value.ToString & "" = "" Then
                arr.Add("done_bugr", 0)
            Else
                arr.Add("done_bugr", rsobj("done_bugr").value.ToString & "")
            End If
            If rsobj("cancel_bugr").value.ToString & "" = "" Then
                arr.Add("cancel_bugr", 0)
            Else
                arr.Add("cancel_bugr", rsobj("cancel_bugr").value.ToString & "")
            End If
            If rsobj("total_bugr").value.ToString & "" = "" Then
                arr.Add("total_bugr", 0)
            Else
                arr.Add("total_bugr", rsobj("total_bugr").value.ToString & "")
            End If
            If rsobj("plan_use_worktime").value.ToString & "" = "" Then
                arr.Add("plan_use_worktime", 0)
            Else
                arr.Add("plan_use_worktime", rsobj("plan_use_worktime").value.ToString & "")
            End If
            If rsobj("used_worktime_progress").value.ToString & "" = "" Then
                arr.Add("used_worktime_progress", 0)
            Else
                arr.Add("used_worktime_progress", rsobj("used_worktime_progress").value.ToString & "")
            End If

            ' Date and text columns default to an empty string rather than 0, matching the
            ' defaults used when no row is found.
            If rsobj("old_estimate_finishdate").value.ToString & "" = "" Then
                arr.Add("old_estimate_finishdate", "")
            Else
                arr.Add("old_estimate_finishdate", rsobj("old_estimate_finishdate").value.ToString & "")
            End If
            arr.Add("estimate_chance", rsobj("estimate_chance").value.ToString & "")
            arr.Add("confirm_uguid", rsobj("confirm_uguid").value.ToString & "")
            If rsobj("confirm_time").value.ToString & "" = "" Then
                arr.Add("confirm_time", "")
            Else
                arr.Add("confirm_time", FmtTime100(rsobj("confirm_time").value.ToString & ""))
            End If

            ' Forecasts need both divisors to be non-zero. The late-bound comparison converts the
            ' column text to a number, so text such as "0.00" also counts as zero and takes the
            ' Else path.
            If (assigned_worktime <> 0) And (finished_worktime_progress <> 0) Then
                ' Forecast worktime extrapolates used worktime to completion (10000 / progress),
                ' rescales it by estimate over assigned worktime, and then CLng rounds it.
                ' Example: used 50, progress 2500, estimate 200 and assigned 100 give 50 * 10000 /
                ' 2500 = 200, times 200 / 100 = 2, so 400.
                new_forcast_worktime = CLng(used_worktime * 10000.0 / finished_worktime_progress * (estimate_worktime / assigned_worktime))
                ' The span forecast applies the same two factors to used_span; with the numbers
                ' above and used_span 15 it is 15 * 4 * 2 = 120. used_span itself is not tested,
                ' so a blank span just yields 0.
                new_forcast_span = CLng(used_span * 10000.0 / finished_worktime_progress * (estimate_worktime / assigned_worktime))
            Else
                new_forcast_worktime = 0
                new_forcast_span = 0
            End If
            arr.Add("new_forcast_worktime", CStr(new_forcast_worktime))
            arr.Add("new_forcast_span", CStr(new_forcast_span))
            ' Worktime warps are plain ratios minus one and are not multiplied by 10000, unlike
            ' the span warps below. With assigned 100, forecast 400 and estimate 200 they are -0.5
            ' and 1. A zero estimate gives 0 for both instead of dividing.
            If estimate_worktime <> 0 Then
                new_assigned_worktime_warp = (assigned_worktime / estimate_worktime) - 1
                new_forcast_worktime_warp = (new_forcast_worktime / estimate_worktime) - 1
            Else
                new_assigned_worktime_warp = 0
                new_forcast_worktime_warp = 0
            End If
            arr.Add("new_assigned_worktime_warp", CStr(new_assigned_worktime_warp))
            arr.Add("new_forcast_worktime_warp", CStr(new_forcast_worktime_warp))
            ' Span warps are relative deviations from the planned working-day span, scaled by
            ' 10000. An estimate_span of 0, from missing or invalid plan dates, gives 0 for all
            ' three.
            If estimate_span <> 0 Then
                ' Example: used_span 15 against estimate_span 10 gives (1.5 - 1) * 10000 = 5000.
                ' An assigned_span of 5 gives -5000, so spans under the estimate come out
                ' negative.
                new_used_span_warp = ((used_span / estimate_span) - 1) * 10000
                new_assigned_span_warp = ((assigned_span / estimate_span) - 1) * 10000
                new_forcast_span_warp = ((new_forcast_span / estimate_span) - 1) * 10000
            Else
                new_used_span_warp = 0
                new_assigned_span_warp = 0
                new_forcast_span_warp = 0
            End If
            ' CStr formats these doubles with the current culture, so fractional warps carry that
            ' culture's decimal separator.
            arr.Add("new_used_span_warp", CStr(new_used_span_warp))
            arr.Add("new_assigned_span_warp", CStr(new_assigned_span_warp))
            arr.Add("new_forcast_span_warp", CStr(new_forcast_span_warp))
        Else
            ' With no matching report, every state, counter and derived key is added as 0, or as
            ' an empty string for identifiers, times, dates and estimate_chance. Callers can
            ' therefore read any key without getting Nothing back.
            arr.Add("used_worktime_progress", 0)
            arr.Add("old_estimate_finishdate", "")
            arr.Add("plan_use_worktime", 0)
            arr.Add("old_estimate_size", 0)
            arr.Add("uncheck_worktime", 0)
            arr.Add("old_confirm_uguid", "")
            arr.Add("old_confirm_time", "")
            arr.Add("used_worktime", 0)
            arr.Add("finished_worktime", 0)
            arr.Add("used_worktime_warp", 0)
            arr.Add("finished_worktime_progress", 0)
            arr.Add("plan_use_worktime_progress", 0)
            arr.Add("finished_worktime_progress_warp", 0)
            arr.Add("used_span", 0)
            arr.Add("old_estimate_span", 0)
            arr.Add("used_span_warp", 0)
            arr.Add("assigned_worktime", 0)
            arr.Add("old_estimate_worktime", 0)
            arr.Add("assigned_worktime_warp", 0)
            arr.Add("old_estimate_worktime_warp", 0)
            arr.Add("assigned_span", 0)
            arr.Add("assigned_span_warp", 0)
            arr.Add("old_estimate_span_warp", 0)
            arr.Add("forcast_worktime", 0)
            arr.Add("forcast_worktime_warp", 0)
            arr.Add("forcast_span", 0)
            arr.Add("forcast_span_warp", 0)
            arr.Add("total_reqr", 0)
            arr.Add("todo_reqr", 0)
            arr.Add("doing_reqr", 0)
            arr.Add("done_reqr", 0)
            arr.Add("cancel_reqr", 0)
            arr.Add("total_bugr", 0)
            arr.Add("todo_bugr", 0)
            arr.Add("doing_bugr", 0)
            arr.Add("done_bugr", 0)
            arr.Add("cancel_bugr", 0)
            arr.Add("estimate_chance", "")
            arr.Add("confirm_uguid", "")
            arr.Add("confirm_time", "")
            arr.Add("new_forcast_worktime", 0)
            arr.Add("new_forcast_span", 0)
            arr.Add("new_assigned_worktime_warp", 0)
            arr.Add("new_forcast_worktime_warp", 0)
            arr.Add("new_used_span_warp", 0)
            arr.Add("new_assigned_span_warp", 0)
            arr.Add("new_forcast_span_warp", 0)
        End If
        Return arr
    End Function

End Module
