' Totals how far a set of tasks drifted over a date range. For each task it compares the last
' history snapshot before the start date with the last snapshot inside the range.
' GetProjectDiffValue walks the rows of a query built from the project key. Per task it runs two
' snapshot queries and one change-count query, adding the results into its ByRef counters. It
' relies on the page-level strSQL and objRst and ends the response on any database error.
Imports seldenix.common
Imports seldenix.common.utils

Partial Class prm_task_history_report
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Results come back only through the ByRef arguments; the function sets no return value, so
    ''' callers must read the counters.
    ''' </summary>
    Function GetProjectDiffValue(ByVal pguid, ByVal sDateStart, ByVal sDateEnd, ByRef pfinishdatecount, ByRef pspandatecount, ByRef pdurationcount, ByRef changecount, ByRef worktimecount)

        ' The counters are reset first, so any values the caller passes in are discarded.
        pfinishdatecount = 0
        pspandatecount = 0
        pdurationcount = 0
        changecount = 0
        worktimecount = 0
        Dim bfirstflag
        Dim bflag
        Dim mpfinishdate = Nothing
        Dim mfinishdate = Nothing
        strSQL = BuildSql(pguid)

        Dim pfinishdate, finishdate, spandate, pspandate, pprogress, progress, duration, pduration, state, pstate, mtime, mtimechange, GUID, worktime, pworktime
        Dim errinfo = ""
        ' If a query fails, Response.End stops the page, so the loop below never runs against a
        ' failed recordset.
        If seldenix.common.db.OpenDbRst(errinfo, strSQL, objRst, False) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()

        End If

        Dim changecountsql, finishdatesql, onedatesql, rsfinish, rsoneday
        ' The upper bound is the end date plus one day minus one second, so an end date D takes in
        ' everything up to D 23:59:59. Each per-task query keeps the $GGUID$ placeholder until the
        ' task key is substituted in the loop.
        changecountsql = "select count(*) from " & _
            "prm_task_history where " & _
            "tguid='$GGUID$' and " & _
            "mtime>=" & SDateTimeEnc(sDateStart) & " and " & _
            "mtime <=" & SDateTimeEnc(DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Day, 1, sDateEnd))) & " and " & _
            "(changetype=" & SqlEncodeUnicode("WORKTIME") & " or " & _
            "changetype=" & SqlEncodeUnicode("WORKUGUID") & " or " & _
            "changetype=" & SqlEncodeUnicode("ADDTASK") & ") "

        ' Newest first, so the first row is the task's baseline state just before the range
        ' starts.
        onedatesql = "select pstartdate,pfinishdate,pspandate,pduration,progress,state,worktime from prm_task_history where mtime<" & SDateTimeEnc(sDateStart) & " and tguid='$GGUID$' order by mtime desc"

        ' Also newest first, so the first row is the last state recorded within the range.
        finishdatesql = "select pstartdate,pfinishdate,pspandate,pduration,progress,state,worktime from prm_task_history where tguid='$GGUID$' and " & _
            "mtime<=" & SDateTimeEnc(DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Day, 1, sDateEnd))) & " and mtime >=" & SDateTimeEnc(sDateStart) & " order by mtime desc"
        While Not objRst.eof
            GUID = (objRst("tguid").Value).ToString
            errinfo = ""
            If seldenix.common.db.OpenDbRst(errinfo, Replace(onedatesql, "$GGUID$", GUID), rsoneday, False) <> 0 Then
                Response.Write(getRes("pub_res", "gsDataBaseError"))
                Response.End()

            End If


            If Not rsoneday.eof Then
                bfirstflag = True
                mpfinishdate = (rsoneday("pstartdate").Value).ToString
                pfinishdate = (rsoneday("pfinishdate").Value).ToString
                ' mfinishdate keeps the latest baseline finish date across all tasks; a DateDiff
                ' above 0 means the new date is later and replaces it.
                If Not IsNothing(mfinishdate) Then
                    If DateDiff(DateInterval.Day, mfinishdate, pfinishdate) > 0 Then
                        mfinishdate = pfinishdate
                    End If
                Else : mfinishdate = pfinishdate
                End If

                ' Prefixing "0" turns an empty or null field into 0: "" becomes "0", and "12"
                ' becomes "012", which converts to 12.
                pspandate = CLng("0" & (rsoneday("pspandate").Value).ToString)
                pduration = CLng("0" & (rsoneday("pduration").Value).ToString)
                pprogress = CLng("0" & (rsoneday("progress").Value).ToString)
                pstate = (rsoneday("state").Value).ToString
                pworktime = CLng("0" & (rsoneday("worktime").Value).ToString)
            Else
                bfirstflag = False
                mpfinishdate = ""
                pfinishdate = ""
                pspandate = ""
                pduration = ""
                pprogress = ""
                pstate = ""
            End If

            errinfo = ""
            If seldenix.common.db.OpenDbRst(errinfo, Replace(finishdatesql, "$GGUID$", GUID), rsfinish, False) <> 0 Then
                Response.Write(getRes("pub_res", "gsDataBaseError"))
                Response.End()

            End If

            If Not rsfinish.eof Then
                bflag = True
                mtime = (rsfinish("pstartdate").Value).ToString
                finishdate = (rsfinish("pfinishdate").Value).ToString
                ' This takes the same running maximum, here over the in-range finish dates.
                If Not IsNothing(mtimechange) Then
                    If DateDiff(DateInterval.Day, mtimechange, finishdate) > 0 Then
                        mtimechange = finishdate
                    End If
                Else : mtimechange = finishdate
                End If
                spandate = CLng("0" & (rsfinish("pspandate").Value).ToString)
                duration = CLng("0" & (rsfinish("pduration").Value).ToString)
                progress = CLng("0" & (rsfinish("progress").Value).ToString)
                state = (rsfinish("state").Value).ToString
                worktime = CLng("0" & (rsfinish("worktime").Value).ToString)

            Else
                bflag = False
                mtime = ""
                finishdate = ""
                spandate = ""
                duration = ""
                progress = ""
                state = ""
                worktime = ""
            End If

            ' Only tasks with a snapshot in the range contribute. With a baseline the growth is
            ' added, e.g. a span of 3 before and 5 in the range adds 2; without one, the full 5 is
            ' added.
            If bflag Then
                If bfirstflag Then
                    pspandatecount = pspandatecount + spandate - pspandate
                    ' Durations and work time go through WorkTimeConvert(value, 1, 2) before
                    ' summing, while spans are added unconverted.
                    pdurationcount = pdurationcount + WorkTimeConvert(duration - pduration, 1, 2)
                    worktimecount = worktimecount + WorkTimeConvert(worktime - pworktime, 1, 2)
                Else
                    pspandatecount = pspandatecount + spandate
                    pdurationcount = pdurationcount + WorkTimeConvert(duration, 1, 2)
                    worktimecount = worktimecount + WorkTimeConvert(worktime, 1, 2)
                End If
            End If

            errinfo = ""
            ' Adds the number of this task's WORKTIME, WORKUGUID and ADDTASK history rows within
            ' the range.
            changecount = changecount + db.getSQLCount2(errinfo, Replace(changecountsql, "$GGUID$", GUID))
            objRst.MoveNext()

        End While
        ' The finish-date shift is the day gap from the latest baseline finish date to the latest
        ' in-range one; it stays 0 unless both were found.
        If Not IsNothing(mfinishdate) And Not IsNothing(mtimechange) Then
            pfinishdatecount = DateDiff(DateInterval.Day, mfinishdate, mtimechange)

        End If

    End Function


End Class
