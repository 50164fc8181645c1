' Computes schedule figures for a project from its task history and its latest estimate record.
' getFinshedWorktime walks a list of cut-off dates. For each date it reads every task's most
' recent history row reported before the following day, and packs eight planned and earned
' duration figures into a caller array. GetLastThreshod reads the newest open estimate for a
' version and turns its scaled warp values into a work-time threshold and a finish date. It then
' passes the span value to getUpperLowerFinishDate, which widens that finish date into upper and
' lower bounds counted in normal calendar days. A database failure ends the current HTTP response.
Imports System.Web
Imports System.Data.SqlClient
Imports System.Web.Mail

Imports license.license


Partial Public Module utils


    ''' <summary>
    ''' Results come back only through arrTaskValue, where date index ii owns slots ii*8 to ii*8+7.
    ''' </summary>
    Public Function getFinshedWorktime(ByVal pguid As Object, ByVal vguid As Object, ByVal arrDateEnd As Object, ByRef arrTaskValue() As Object)
        Dim rsTask
        Dim strWbsError As Object
        ' The array is sized to eight slots per date, so three dates give UBound 2 and slots 0 to
        ' 23.
        ReDim arrTaskValue(UBound(arrDateEnd) * 8 + 7)
        Dim preFinishedWorktime, finishWorktime, FinishedSpantime, FinishedProgress
        Dim preDate As Object, strDate As String
        Dim prepSpanDate, prePDuration, preprogress, preworktime
        Dim sumWorktime
        Dim ii
        For ii = 0 To UBound(arrDateEnd)
            ' The accumulators are reset for each date so that each block reflects only that
            ' cut-off.
            preFinishedWorktime = 0
            finishWorktime = 0
            FinishedProgress = 0
            sumWorktime = 0
            FinishedSpantime = 0
            preDate = arrDateEnd(ii).ToString
            FinishedProgress = getEstimateWorktime(pguid, vguid, preDate)
            ' Derived table b picks each task's latest report_date_mtime among history rows before
            ' the day after the cut-off. Joining back on that timestamp gives one snapshot per
            ' task as of the end of that date.
            Dim mySql = "select a.pstartdate,a.pfinishdate,a.progress,a.pduration,a.pspandate,a.worktime ,a.state ,c.iftrace from prm_task_history a,prm_task c,"
            mySql &= " (select tguid, max(prm_task_history.report_date_mtime) as report_date_mtime  from prm_task_history,prm_task"
            mySql &= "  where(prm_task_history.tguid = prm_task.gguid)"
            mySql &= " and prm_task_history.pguid=" & SqlEncode(pguid)
            ' An empty vguid drops the version filter, so rows from every version of the project
            ' are read.
            If vguid <> "" Then
                mySql &= " and vguid=" & SqlEncode(vguid)
            End If
            mySql &= " and tasktp<>''"
            mySql &= " and prm_task_history.report_date< " & SDateTimeEnc(DateAdd("d", 1, arrDateEnd(ii) & ""))
            mySql &= " group by tguid) b"

            mySql &= " where(a.tguid = b.tguid And " _
                         & " a.report_date_mtime = b.report_date_mtime and a.tguid=c.gguid)"

            strWbsError = ""
            ' A query failure ends the response, so later dates are never processed.
            If Database.OpenDbRst(strWbsError, mySql, rsTask, False) <> 0 Then
                HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
                HttpContext.Current.Response.End()
            End If
            While Not rsTask.Eof
                Dim iftrace, state
                Dim strPstartdate, strPfinishdate, strWorktime, sumpduration
                Dim progress, pspandate, prePstartdate, prePfinishdate
                Dim ratio
                Dim myECount

                strPstartdate = rsTask("pstartdate").Value.ToString
                strPfinishdate = rsTask("pfinishdate").Value.ToString
                ' Non-numeric or null fields count as zero, so blank values add nothing to the
                ' sums.
                If Not IsNumeric(rsTask("pduration").Value.ToString) Then
                    sumpduration = 0
                Else
                    sumpduration = rsTask("pduration").Value.ToString
                End If
                If Not IsNumeric(rsTask("progress").Value.ToString) Then
                    progress = 0
                Else
                    progress = rsTask("progress").Value.ToString
                End If
                If Not IsNumeric(rsTask("worktime").Value.ToString) Then
                    strWorktime = 0
                Else
                    strWorktime = rsTask("worktime").Value.ToString
                End If
                sumWorktime = sumWorktime + strWorktime

                ' ratio is the share of the planned duration that is due by the cut-off. It is 1
                ' when the finish is on or before the cut-off, 0 when the start is after it, and
                ' otherwise a working-day proportion. For example, 3 working days out of 10 gives
                ' 0.3, so a pduration of 80 contributes 24. Unparsable dates count the task as
                ' fully due.
                If IsDate(strPstartdate) And IsDate(strPfinishdate) Then
                    If DateDiff(DateInterval.Day, strPfinishdate, preDate) >= 0 Then
                        ratio = 1
                    ElseIf DateDiff(DateInterval.Day, preDate, strPstartdate) > 0 Then
                        ratio = 0
                    Else

                        myECount = getWorkDaysBetweenDate(prepSpanDate, strPstartdate, strPfinishdate)
                        If myECount <> 0 Then
                            ratio = getWorkDaysBetweenDate(prepSpanDate, strPstartdate, preDate) / myECount
                        Else
                            ratio = 1
                        End If
                    End If
                Else
                    ratio = 1
                End If
                preFinishedWorktime = preFinishedWorktime + ratio * sumpduration
                ' Earned duration is progress times duration divided by 10000, so progress 5000
                ' with pduration 80 adds 40. CLng makes each task's share a whole number before it
                ' is summed.
                FinishedSpantime = FinishedSpantime + CLng(progress * sumpduration / 10000)
                finishWorktime = finishWorktime + sumpduration
                rsTask.MoveNext()
            End While
            rsTask.Close()
            ' Slot layout: 0 planned due, 1 planned not yet due, 2 the getEstimateWorktime value,
            ' 3 summed worktime, 4 earned, 5 total planned duration, 6 earned as a percent of
            ' total, 7 planned due as a percent of total.
            arrTaskValue(ii * 8 + 0) = preFinishedWorktime
            arrTaskValue(ii * 8 + 1) = finishWorktime - preFinishedWorktime
            arrTaskValue(ii * 8 + 2) = FinishedProgress
            arrTaskValue(ii * 8 + 3) = sumWorktime
            arrTaskValue(ii * 8 + 4) = FinishedSpantime
            arrTaskValue(ii * 8 + 5) = finishWorktime


            If IsNumeric(FinishedSpantime) And IsNumeric(finishWorktime) Then
                ' A zero total makes the percentage 0 rather than dividing. For example, 40 earned
                ' out of 160 gives 25.
                If finishWorktime <> 0 Then
                    arrTaskValue(ii * 8 + 6) = Math.Round(FinishedSpantime * 100.0 / finishWorktime, 2)
                Else
                    arrTaskValue(ii * 8 + 6) = 0
                End If
            End If

            If IsNumeric(preFinishedWorktime) And IsNumeric(finishWorktime) Then
                If finishWorktime <> 0 Then
                    arrTaskValue(ii * 8 + 7) = Math.Round(preFinishedWorktime * 100.0 / finishWorktime, 2)
                Else
                    arrTaskValue(ii * 8 + 7) = 0
                End If
            End If

        Next
    End Function

    ''' <summary>
    ''' Returns "exist" after setting the ByRef outputs, or "none" and leaves them untouched. Only
    ''' the newest open row of the three report types, with estimate_time before the day after
    ''' nowdate, is used.
    ''' </summary>
    Public Function GetLastThreshod(ByVal pguid, ByVal vguid, ByVal nowdate, ByRef worktimeThreod, ByRef finishDate, ByRef UpperFinishDate, ByRef LowerFinishdate)
        Dim strWbsError
        Dim rs
        Dim strsql As String
        strsql = "select top 1 new_worktime_warp,estimate_finishdate,new_span_warp "
        strsql &= " from proj_state "
        strsql &= " where vguid=" & SqlEncode(vguid)
        strsql &= " and state='O' and (report_type=" & SqlEncodeUnicode("ESTIMATE")
        strsql &= " or report_type=" & SqlEncodeUnicode("FROM_VER")
        strsql &= " or report_type=" & SqlEncodeUnicode("FROM_VER_ADD") & ")"
        strsql &= " and estimate_time<" & SDateTimeEnc(DateAdd("d", 1, CType(nowdate, DateTime).Date))
        strsql &= " order by estimate_time desc"
        strWbsError = ""


        If Database.OpenDbRst(strWbsError, strsql, rs, False) <> 0 Then
            HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If
        Dim strtmp As String, startDate As Object
        ' The version's plan start date is used only to size the span bounds.
        startDate = getProjVerValue(pguid, vguid, "planstartdate")
        If Not rs.eof Then
            strtmp = rs("new_worktime_warp").value.ToString & ""
            If IsNumeric(strtmp) Then
                ' Warp values are stored scaled by 10000, so 1500 becomes 0.15.
                worktimeThreod = Math.Round(strtmp / 10000, 2)
            Else
                worktimeThreod = 0
            End If

            strtmp = rs("estimate_finishdate").value.ToString & ""
            If IsDate(strtmp) Then
                finishDate = CType(strtmp, DateTime).Date
            Else
                ' An unparsable estimated finish date falls back to today.
                finishDate = Now().Date
            End If

            Dim spanThreod, expectedDoneWorktime

            strtmp = rs("new_span_warp").value.ToString & ""
            If IsNumeric(strtmp) Then
                spanThreod = Math.Round(strtmp / 10000, 2)
                getUpperLowerFinishDate(spanThreod, finishDate, startDate, UpperFinishDate, LowerFinishdate)
            Else
                spanThreod = 0
                UpperFinishDate = finishDate
                LowerFinishdate = finishDate
            End If
            Return "exist"
        Else
            Return "none"
        End If
    End Function

    ''' <summary>
    ''' The margin on each side is spanThreod times the working days from start to finish. It is
    ''' counted in days that getDateStyleForDay reports as DSNORMAL on CAL_DEFAULT.
    ''' </summary>
    Public Function getUpperLowerFinishDate(ByVal spanThreod, ByVal finishDate, ByVal startDate, ByRef UpperFinishDate, ByRef LowerFinishdate)
        Dim workDayCount As Integer
        If IsDate(startDate) And IsDate(finishDate) Then
            workDayCount = getWorkDaysBetweenDate("", startDate, finishDate)
        Else
            workDayCount = 0
        End If

        If IsDate(finishDate) And IsDate(startDate) Then
            Dim upSpanDay As Integer = 0
            Dim lowerSpanDay As Integer = 0
            Dim specialWorkDayCount = spanThreod
            If IsNumeric(specialWorkDayCount) Then
                UpperFinishDate = finishDate
                LowerFinishdate = finishDate
                ' Each loop steps one calendar day and counts only normal days, so non-working
                ' days widen the bound without counting. A fractional target rounds up: 0.1 × 45 =
                ' 4.5 needs 5 normal days. A zero or negative target leaves the bound on the
                ' finish date.
                While upSpanDay < specialWorkDayCount * workDayCount
                    UpperFinishDate = DateAdd(DateInterval.Day, 1, UpperFinishDate)
                    If getDateStyleForDay("CAL_DEFAULT", UpperFinishDate) & "" = "DSNORMAL" Then
                        upSpanDay = upSpanDay + 1
                    End If
                End While
                While lowerSpanDay < specialWorkDayCount * workDayCount
                    LowerFinishdate = DateAdd(DateInterval.Day, -1, LowerFinishdate)
                    If getDateStyleForDay("CAL_DEFAULT", LowerFinishdate) & "" = "DSNORMAL" Then
                        lowerSpanDay = lowerSpanDay + 1
                    End If
                End While
            Else
                UpperFinishDate = finishDate
                LowerFinishdate = finishDate
            End If
            ' Both bounds are cut to their date part and formatted with FmtTime100.
            UpperFinishDate = FmtTime100(CType(UpperFinishDate, DateTime).Date)
            LowerFinishdate = FmtTime100(CType(LowerFinishdate, DateTime).Date)

        Else
            ' Without valid dates no margin is applied, and both bounds become the formatted
            ' finish date.
            UpperFinishDate = FmtTime100(CType(finishDate, DateTime).Date)
            LowerFinishdate = FmtTime100(CType(finishDate, DateTime).Date)
        End If
    End Function

End Module
