' Reviews one daily task-content entry and rolls its hours up into the project task.
' CheckTaskContent either approves the entry or rejects it, and it does nothing for an entry that
' has already been reviewed. On approval it weights each work row by the calendar's cost
' multiplier for that day and stores the entry's totals. It then recomputes the task's approved
' hours and, when isCheck is set, its progress. Both outcomes write a task history record and
' finish by refreshing the parent task's schedule.
Imports System.Data.OleDb
Imports seldenix.common.utils
Imports seldenix.common.Database
Partial Public Class daily


    ''' <summary>
    ''' Returns False and changes nothing when tcguid is empty or the entry's checkstate is already
    ''' Y (approved) or X (rejected); otherwise returns True.
    ''' </summary>
    Public Function CheckTaskContent(ByVal pguid, ByVal tguid, ByVal tcguid, ByVal caltype, ByVal inputdate, ByVal datestyle, ByVal progress, ByVal isCheck, ByVal uguid, ByVal checkmemo, ByVal bPass, ByVal signcomplete)
        Dim tkinfo As TaskPage = New TaskPage
        CheckTaskContent = True
        Dim sql, rs, daystyle, workcost, pduration
        Dim dailydateset As String
        Dim pworktime, preworktime, cworktime, cworktime2

        If tcguid <> "" Then
            If GetTaskContentValue2(tcguid, "checkstate") = "Y" Or GetTaskContentValue2(tcguid, "checkstate") = "X" Then
                CheckTaskContent = False
                Exit Function
            End If
        Else
            CheckTaskContent = False
            Exit Function
        End If

        ' A missing or unparseable inputdate becomes an empty string, and that value is what the
        ' history records receive as their date.
        dailydateset = inputdate
        If dailydateset <> "" Then
            If IsDate(dailydateset) Then
                dailydateset = dailydateset
            Else
                dailydateset = ""
            End If
        Else
            dailydateset = ""
        End If

        If bPass Then
            ' The calendar day style is mapped to the work-cost key for that day; any style other
            ' than special or weekend counts as a normal working day.
            daystyle = getDateStyleForDay(caltype, inputdate)
            If daystyle = "DSSPECIAL" Then
                daystyle = "DWSSPECIAL"
            ElseIf daystyle = "DSWEEKEND" Then
                daystyle = "DWSWEEKEND"
            Else
                daystyle = "DWSNORMAL"
            End If

            workcost = getWorkCostInfo(caltype, daystyle)
            ' With no configured multiplier, the weighted time equals the raw time. For example,
            ' worktime 4 with multiplier 1.5 gives worktime2 6.
            If workcost = "" Or workcost Is Nothing Then
                workcost = 1
            End If

            sql = "update daily_workcontent set worktime2=worktime*" & workcost & " where tcguid=" & SqlEncodeUnicode(tcguid)
            ExecuteSQL("", sql)

            ' Overtime is re-weighted only on normal days; on special and weekend days, overtime
            ' rows keep that day's multiplier.
            If daystyle = "DWSNORMAL" Then
                workcost = getWorkCostInfo(caltype, "DWSOVER")
                If workcost = "" Or workcost Is Nothing Then
                    workcost = 1
                End If
                sql = "update daily_workcontent set worktime2=worktime*" & workcost & " where tcguid=" & SqlEncodeUnicode(tcguid) & " and isovertime='Y'"
                ExecuteSQL("", sql)
            End If

            sql = "select sum(worktime) as sumworktime,sum(worktime2) as sumworktime2 from daily_workcontent where tcguid=" & SqlEncodeUnicode(tcguid)
            OpenDbRst("", sql, rs, False)
            If Not rs.Eof Then
                ' Both sums are converted with CLng, so fractional totals are rounded to whole
                ' numbers before they are stored on the entry.
                cworktime = rs.Fields("sumworktime").Value.ToString
                If cworktime Is Nothing Or cworktime = "" Then
                    cworktime = 0
                Else
                    cworktime = CLng(cworktime)
                End If

                cworktime2 = rs.Fields("sumworktime2").Value.ToString
                If cworktime2 Is Nothing Or cworktime2 = "" Then
                    cworktime2 = 0
                Else
                    cworktime2 = CLng(cworktime2)
                End If
            End If

            ' The stored datestyle is the caller's value, not the daystyle computed above.
            sql = "update daily_taskcontent set datestyle=" & SqlEncodeUnicode(datestyle) & _
                ",worktime=" & cworktime & _
                ",worktime2=" & cworktime2 & _
                ",checkstate='Y',ucheck=" & SqlEncodeUnicode(getLoginInfo("gguid")) & _
                ",checkmemo=" & SqlEncodeUnicode(checkmemo) & _
                ",datecheck=" & SDateTimeEnc(Now) & " where gguid=" & SqlEncodeUnicode(tcguid)
            ExecuteSQL("", sql)

            ' These totals count only approved entries, so the entry just marked Y is included.
            pworktime = getSQLCount2("", "select sum(worktime) from daily_taskcontent where tguid=" & SqlEncodeUnicode(tguid) & " and checkstate='Y' ")
            preworktime = getSQLCount2("", "select sum(worktime2) from daily_taskcontent where tguid=" & SqlEncodeUnicode(tguid) & " and checkstate='Y'")

            ' An empty aggregate result, such as a task with no approved rows, is treated as 0.
            If pworktime & "" = "" Then pworktime = 0
            If preworktime & "" = "" Then preworktime = 0

            If isCheck Then
                ' Progress is derived here only for tasks whose iftrace is N; otherwise the
                ' caller's progress value is kept.
                If UCase(getProjTaskValue(pguid, tguid, "iftrace") & "") = "N" Then
                    If UCase(getProjTaskValue(pguid, tguid, "state") & "") = "Y" Then
                        progress = 100
                    Else
                        pduration = getProjTaskValue(pguid, tguid, "pduration")
                        If IsNumeric(pduration) Then
                            If pduration <> 0 Then
                                If CLng(pduration) > CLng(pworktime) Then
                                    ' Progress is planned duration consumed, capped at 100. For
                                    ' example, pduration 8 and pworktime 6 give 75, which is
                                    ' stored as 7500.
                                    progress = Math.Round(pworktime * 100.0 / pduration, 2)
                                Else
                                    progress = 100
                                End If
                            Else
                                progress = 0
                            End If
                        Else
                            progress = 0
                        End If
                    End If
                End If
                ' When signcomplete is Y, the task is also marked complete (state Y) in both the
                ' history record and prm_task.
                If signcomplete = "Y" Then
                    tkinfo.AddTaskHistory(pguid, tguid, "DAILYCHECK", "old", "old", "old", "old", "old", progress * 100, "Y", pworktime, preworktime, _
                        getRes("infolist_res", "task_changesource_DAILYCHECK"), dailydateset)
                    sql = "update prm_task set prm_task.state='Y',prm_task.progress=" & (progress * 100) & ",worktime=" & pworktime & _
                        ",worktime2=" & preworktime & _
                        "  where prm_task.gguid=" & SqlEncodeUnicode(tguid)
                Else
                    tkinfo.AddTaskHistory(pguid, tguid, "DAILYCHECK", "old", "old", "old", "old", "old", progress * 100, "old", pworktime, preworktime, _
                        getRes("infolist_res", "task_changesource_DAILYCHECK"), dailydateset)
                    sql = "update prm_task set prm_task.progress=" & (progress * 100) & ",worktime=" & pworktime & ",worktime2=" & preworktime & _
                        "  where prm_task.gguid = " & SqlEncodeUnicode(tguid)
                End If
                ExecuteSQL("", sql)
            End If

        Else
            ' A rejection leaves the entry's work rows and totals untouched, so the entry drops
            ' out of the approved sums below.
            sql = "update daily_taskcontent set checkstate='X',ucheck=" & SqlEncodeUnicode(getLoginInfo("gguid")) & _
                ",checkmemo=" & SqlEncodeUnicode(checkmemo) & _
                ",datecheck=" & SDateTimeEnc(Now) & " where gguid=" & SqlEncodeUnicode(tcguid)
            ExecuteSQL("", sql)
            pworktime = getSQLCount2("", "select sum(worktime) from daily_taskcontent where tguid=" & SqlEncodeUnicode(tguid) & " and checkstate='Y' ")
            preworktime = getSQLCount2("", "select sum(worktime2) from daily_taskcontent where tguid=" & SqlEncodeUnicode(tguid) & " and checkstate='Y'")
            If pworktime & "" = "" Then pworktime = 0
            If preworktime & "" = "" Then preworktime = 0
            ' On rejection the caller's progress is recorded unchanged, and prm_task progress is
            ' not rewritten.
            tkinfo.AddTaskHistory(pguid, tguid, "DAILYCHECK", "old", "old", "old", "old", "old", progress * 100, "old", pworktime, preworktime, _
                getRes("infolist_res", "task_changesource_DAILYCHECK"), dailydateset)
            tkinfo.UpdateTaskRealWorkTime(tguid)
            ' Notifies the entry's owner, uguid, that the entry failed review, using the original
            ' inputdate rather than the validated one.
            SendPTraceMsg(pguid, tguid, getLoginInfo("gguid"), uguid, inputdate, "PTRACE_FAIL", uguid)
        End If

        ' Runs on both approval and rejection, whether or not isCheck was set, so the parent task
        ' always reflects this entry's new state.
        tkinfo.updateParentSchedule2(pguid, getProjTaskValue(pguid, tguid, "gguidp"))
        tkinfo = Nothing
    End Function

End Class
