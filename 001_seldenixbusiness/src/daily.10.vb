' Approves, rejects, resets and deletes one daily task content entry (a daily_taskcontent row
' keyed by gguid and its daily_workcontent rows keyed by tcguid), then carries the approved hours
' and progress into the project task in prm_task. Approval and rejection read the entry's fields
' through GetTaskContentValue2 and stamp the check state. They then re-sum every approved entry of
' the task, record a DAILYCHECK history through TaskPage and refresh the parent task's schedule.
' Unchecking zeroes the entry's hours, returns it to state 'N' and repeats the re-sum, history and
' parent refresh. The tcguid and tguid values are quoted by doubling single quotes before they go
' into SQL.
Imports System.Web.HttpUtility
Imports System.Web.HttpServerUtility
Imports System.Math
Imports seldenix.common

Partial Public Class daily

    ''' <summary>
    ''' Returns False with no writes when tcguid is empty or the entry is already 'Y' (approved) or
    ''' 'X' (rejected), and True otherwise. bPass chooses approve or reject. isCheck chooses whether
    ''' prm_task progress is recalculated. bSignToFinished lets the task be marked finished.
    ''' </summary>
    Public Function CheckTaskContent2(ByVal tcguid, ByVal isCheck, ByVal uguid, ByVal checkmemo, ByVal bPass, ByVal bSignToFinished)

        Dim otask As New TaskPage
        CheckTaskContent2 = True
        If tcguid = "" Then
            CheckTaskContent2 = False
            Exit Function
        End If

        ' The entry's progress uses the same 0..10000 scale as the task, and an empty value counts
        ' as 0.
        Dim progress = GetTaskContentValue2(tcguid, "progress")
        If progress & "" = "" Then
            progress = 0
        Else
            progress = CLng(progress)
        End If

        Dim caltype = GetTaskContentValue2(tcguid, "caltype")

        Dim pguid = GetTaskContentValue2(tcguid, "pguid")
        Dim tguid = GetTaskContentValue2(tcguid, "tguid")
        Dim tcguidSql As String = Replace(tcguid & "", "'", "''")
        Dim tguidSql As String = Replace(tguid & "", "'", "''")

        Dim inputdate As String = GetTaskContentValue2(tcguid, "inputdate")
        If GetTaskContentValue2(tcguid, "checkstate") = "Y" Or GetTaskContentValue2(tcguid, "checkstate") = "X" Then
            CheckTaskContent2 = False
            Exit Function
        End If

        Dim cDatecheck
        ' An empty or unparsable input date becomes "", and that value is what the day-style
        ' lookup and the history record receive.
        If inputdate <> "" AndAlso IsDate(inputdate) Then
            cDatecheck = inputdate
        Else
            cDatecheck = ""
        End If

        Dim sql

        If bPass Then

            Dim sDayStyle
            ' Day styles map to work-cost keys. Special and weekend days get their own rates, and
            ' any other style falls back to the normal-day rate.
            sDayStyle = utils.getDateStyleForDay(caltype, cDatecheck)
            If sDayStyle = "DSSPECIAL" Then
                sDayStyle = "DWSSPECIAL"
            ElseIf sDayStyle = "DSWEEKEND" Then
                sDayStyle = "DWSWEEKEND"
            Else
                sDayStyle = "DWSNORMAL"
            End If

            Dim tmp

            tmp = utils.getWorkCostInfo(caltype, sDayStyle)
            ' A missing multiplier becomes 1, so worktime2 equals worktime. A multiplier of 1.5
            ' turns an 8-hour row into 12.
            If tmp = "" Or tmp Is Nothing Then
                tmp = 1
            End If

            sql = "update daily_workcontent set worktime2=worktime*" & tmp & " where tcguid='" & tcguidSql & "'"
            Database.ExecuteSQL("", sql)

            ' Only on normal days is the overtime rate applied, and it overwrites the normal rate
            ' on rows flagged isovertime='Y'. With a normal rate of 1 and an overtime rate of 1.5,
            ' a 4h row stays 4 and a 2h overtime row becomes 3. On special and weekend days the
            ' day rate covers overtime rows too.
            If sDayStyle = "DWSNORMAL" Then
                tmp = utils.getWorkCostInfo(caltype, "DWSOVER")
                If tmp = "" Or tmp Is Nothing Then
                    tmp = 1
                End If
                sql = "update daily_workcontent set worktime2=worktime*" & tmp & " where tcguid='" & tcguidSql & "' and isovertime='Y'"
                Database.ExecuteSQL("", sql)
            End If

            sql = "select sum(worktime) as sumworktime,sum(worktime2) as sumworktime2 from daily_workcontent where tcguid='" & tcguidSql & "'"
            Dim ornetime
            Dim sumworktime
            Dim sumworktime2
            Database.OpenDbRst("", sql, ornetime, False)
            If Not ornetime.Eof Then
                sumworktime = ornetime.Fields("sumworktime").Value.ToString()
                ' An aggregate over no rows yields NULL, which ToString turns into "" and then 0.
                ' CLng rounds fractional sums, so 7.5 becomes 8.
                If sumworktime Is Nothing Or sumworktime & "" = "" Then
                    sumworktime = 0
                Else
                    sumworktime = CLng(sumworktime)
                End If
                sumworktime2 = ornetime.Fields("sumworktime2").Value.ToString()
                If sumworktime2 Is Nothing Or sumworktime2 & "" = "" Then
                    sumworktime2 = 0
                Else
                    sumworktime2 = CLng(sumworktime2)
                End If
            End If


            sql = "update daily_taskcontent set worktime=" & sumworktime & ",worktime2=" & sumworktime2 & ",checkstate='Y',ucheck='" & utils.getLoginInfo("gguid") & "',checkmemo=" & utils.SqlEncodeUnicode(checkmemo) & ",datecheck=" & utils.SDateTimeEnc(DateTime.Now) & " where gguid='" & tcguidSql & "'"
            Database.ExecuteSQL("", sql)
            Dim sum1, sum2
            ' These sums run after the entry was set to 'Y', so they include this entry's hours
            ' alongside every other approved entry of the task.
            sum1 = Database.getSQLCount2("", "select sum(worktime) from daily_taskcontent where tguid='" & tguidSql & "' and checkstate='Y' ")
            sum2 = Database.getSQLCount2("", "select sum(worktime2) from daily_taskcontent where tguid='" & tguidSql & "' and checkstate='Y'")
            If sum1 & "" = "" Then sum1 = 0
            If sum2 & "" = "" Then sum2 = 0

            If isCheck Then
                ' jt keeps the entry's own progress, because progress may be replaced below by a
                ' value computed for the whole task.
                Dim jt = progress
                '' 最新3月接口要求通过手动业务增量日报增加工时时可以完成任务。
                '' 2013.3.30修改 以前的手动完成方法与负责产品的人员所指定的方法不相同。现统一一下。
                If UCase(utils.getProjTaskValue(pguid, tguid, "iftrace") & "") = "N" Then
                    '' 如果没有跟踪，只要任务状态是完成，则那数量为100
                    If UCase(utils.getProjTaskValue(pguid, tguid, "state") & "") = "Y" Then
                        progress = 10000
                    Else
                        Dim projTaskWorkhour = utils.getProjTaskValue(pguid, tguid, "pduration") '获取项目任务总工时
                        If IsNumeric(projTaskWorkhour) Then
                            If projTaskWorkhour <> 0 Then
                                ' Progress is approved hours over planned hours. With pduration 40
                                ' and sum1 10 the result is 10*10000/40 = 2500. Once sum1 reaches
                                ' pduration it is capped at 10000. A zero or non-numeric pduration
                                ' gives 0.
                                If CLng(projTaskWorkhour) > CLng(sum1) Then
                                    progress = Round(sum1 * 10000.0 / projTaskWorkhour, 2) '计算进度，以百分之一为单位, 根据图表值，在进度为100时，实际进度应为10000
                                Else
                                    progress = 100 * 100
                                End If
                            Else
                                progress = 0
                            End If
                        Else
                            progress = 0
                        End If
                    End If
                End If

                ' The task is set to state 'Y' only when the entry itself was at 10000 and the
                ' caller allows finishing. Otherwise only progress and hours are written. For
                ' tasks whose iftrace is not 'N', progress is still the entry's own value.
                If CLng(jt) = 10000 And isCheck And bSignToFinished Then '增加该任务下一内容的完成度时，如果完成度为100%，且选择不是未完
                    oTask.AddTaskHistory(pguid, tguid, "DAILYCHECK", "old", "old", "old", "old", "old", progress, "Y", sum1, sum2, utils.getRes("infolist_res", "task_changesource_DAILYCHECK"), cDatecheck)
                    sql = "update prm_task set state='Y',prm_task.progress=" & progress & ",worktime=" & sum1 & ",worktime2=" & sum2 & "  where prm_task.gguid = '" & tguidSql & "'"
                Else
                    oTask.AddTaskHistory(pguid, tguid, "DAILYCHECK", "old", "old", "old", "old", "old", progress, "old", sum1, sum2, utils.getRes("infolist_res", "task_changesource_DAILYCHECK"), cDatecheck)
                    sql = "update prm_task set prm_task.progress=" & progress & ",worktime=" & sum1 & ",worktime2=" & sum2 & "  where prm_task.gguid = '" & tguidSql & "'"
                End If

                Database.ExecuteSQL("", sql)

            Else
                ' Without isCheck, progress is recorded as "old" and the task's hours are
                ' refreshed through UpdateTaskRealWorkTime instead of a direct prm_task update.
                oTask.AddTaskHistory(pguid, tguid, "DAILYCHECK", "old", "old", "old", "old", "old", "old", "old", sum1, sum2, utils.getRes("infolist_res", "task_changesource_DAILYCHECK"), cDatecheck)
                oTask.UpdateTaskRealWorkTime(tguid)

            End If

        Else
            ' A rejected entry keeps its hours. It drops out of the task totals only because the
            ' sums count 'Y' entries alone.
            sql = "update daily_taskcontent set checkstate='X',ucheck='" & utils.getLoginInfo("gguid") & "',checkmemo=" & utils.SqlEncodeUnicode(checkmemo) & ",datecheck=" & utils.SDateTimeEnc(DateTime.Now) & " where gguid='" & tcguidSql & "'"
            Database.ExecuteSQL("", sql)

            Dim sum1, sum2
            sum1 = Database.getSQLCount2("", "select sum(worktime) from daily_taskcontent where tguid='" & tguidSql & "' and checkstate='Y'")
            sum2 = Database.getSQLCount2("", "select sum(worktime2) from daily_taskcontent where tguid='" & tguidSql & "' and checkstate='Y'")
            If sum1 & "" = "" Then sum1 = 0
            If sum2 & "" = "" Then sum2 = 0

            oTask.AddTaskHistory(pguid, tguid, "DAILYCHECK", "old", "old", "old", "old", "old", progress, "old", sum1, sum2, utils.getRes("infolist_res", "task_changesource_DAILYCHECK"), cDatecheck)
            oTask.UpdateTaskRealWorkTime(tguid)
            ' Sends a PTRACE_FAIL message naming the checker and the entry's owner uguid.
            SendPTraceMsg(pguid, tguid, utils.getLoginInfo("gguid"), uguid, cDatecheck, "PTRACE_FAIL", uguid)
        End If

        '' 2012.12.7修改 更新父任务百分比
        otask.updateParentSchedule2(pguid, utils.getProjTaskValue(pguid, tguid, "gguidp"))


    End Function

    ''' <summary>
    ''' Undoes a check so the entry can be checked again, because CheckTaskContent2 refuses only 'Y'
    ''' and 'X'. pguid is looked up from the task row and is "" when that row is absent. With an
    ''' empty tcguid nothing is written.
    ''' </summary>
    Function UncheckTaskContent(ByVal tguid, ByVal tcguid)
        Dim oTask As New TaskPage
        Dim tmp As String
        Dim tmp1 As String
        Dim oRst0, sql0, pguid, nowprogress
        Dim tguidSql As String = Replace(tguid & "", "'", "''")
        Dim tcguidSql As String = Replace(tcguid & "", "'", "''")

        sql0 = "select pguid from prm_task where gguid='" & tguidSql & "'"
        Database.OpenDbRst("", sql0, oRst0, False)
        If Not oRst0.Eof Then
            pguid = oRst0("pguid").Value.ToString()
        Else
            pguid = ""
        End If

        ' The current progress is only carried into the history record; prm_task progress is not
        ' recalculated here.
        nowprogress = GetTaskContentValue2(tcguid, "progress")
        If nowprogress & "" = "" Then
            nowprogress = 0
        Else
            nowprogress = CInt(nowprogress)
        End If
        If tcguid <> "" Then
            tmp = GetTaskContentValue2(tcguid, "inputdate") & ""
            If tmp <> "" AndAlso IsDate(tmp) Then
                tmp1 = tmp
            Else
                tmp1 = ""
            End If

            ' worktime2 is cleared on the work rows, and worktime stays so a later approval can
            ' re-weight it. The entry's own totals and check fields are cleared.
            sql0 = "update daily_workcontent set worktime2=0 where tcguid='" & tcguidSql & "'"
            Database.ExecuteSQL("", sql0)
            sql0 = "update daily_taskcontent set worktime=0,worktime2=0,checkstate='N',ucheck=NULL,datecheck=NULL where gguid='" & tcguidSql & "'"
            Database.ExecuteSQL("", sql0)

            Dim sum1, sum2
            ' The task totals are re-summed without this entry, since it is no longer 'Y'.
            sum1 = Database.getSQLCount2("", "select sum(worktime) from daily_taskcontent where tguid='" & tguidSql & "' and checkstate='Y' ")
            sum2 = Database.getSQLCount2("", "select sum(worktime2) from daily_taskcontent where tguid='" & tguidSql & "' and checkstate='Y'")
            If sum1 & "" = "" Then sum1 = 0
            If sum2 & "" = "" Then sum2 = 0

            oTask.AddTaskHistory(pguid, tguid, "DAILYCHECK", "old", "old", "old", "old", "old", nowprogress, "old", sum1, sum2, utils.getRes("infolist_res", "task_changesource_DAILYCHECK"), tmp1)
            oTask.UpdateTaskRealWorkTime(tguid)

            '' 2012.12.7修改 更新父任务百分比
            oTask.updateParentSchedule2(pguid, utils.getProjTaskValue(pguid, tguid, "gguidp"))
        End If


    End Function

    ''' <summary>
    ''' Work rows are removed before the entry row that owns them. An empty id deletes nothing, and
    ''' task totals are not recalculated here.
    ''' </summary>
    Function DeleteTaskContent(ByVal tcguid)
        If tcguid <> "" Then
            Dim sql
            Dim tcguidSql As String = Replace(tcguid & "", "'", "''")
            sql = "delete from daily_workcontent where tcguid='" & tcguidSql & "'"
            Database.ExecuteSQL("", sql)
            sql = "delete from daily_taskcontent where gguid='" & tcguidSql & "'"
            Database.ExecuteSQL("", sql)
        End If
    End Function
    
End Class
