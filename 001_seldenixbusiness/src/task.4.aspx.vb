' Records one change to a task as a new history row and returns a word naming the kind of change.
' Any argument passed as the literal "old" is replaced by the task's current value, and the result
' is compared with that row to classify the change. With a valid report date, later
' non-daily-check history rows first get that date, and after the insert every history row dated
' later gets its work-time totals recomputed from approved daily task content. A failed read
' writes a resource error message and ends the response.
Imports Microsoft.VisualBasic
Imports seldenix.common
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls


Partial Public Class TaskPage
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Parameters are untyped, so each may arrive as Nothing, a string or a date; the string "old"
    ''' means "keep the task's stored value".
    ''' </summary>
    Function AddTaskHistory(pguid, tguid, changesource, workuguid, pduration, pstartdate, pfinishdate, pspandate, progress, state, worktime, worktime2, memo, Optional ByVal report_date = "")
        Dim begin_date, end_date, pchangetype, testrst, sSQL, testuguid, old_pduration, old_pstartdate, old_pfinishdate, old_pspandate, old_progress, old_state, old_worktime, old_worktime2, flag, sdate, mdate, report_dateY



        ' This row is the baseline both for resolving "old" arguments and for deciding which kind
        ' of change happened.
        sSQL = "select testuguid, pduration, pstartdate, pfinishdate, pspandate, progress, state, worktime,worktime2 from prm_task where gguid=" & utils.SqlEncode(tguid)
        If Database.OpenDbRst("", sSQL, testrst, False) <> 0 Then
            HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If

        ' flag marks whether the task row exists; when it does not, every old value is empty and
        ' the change is classified as ADDTASK.
        If Not testrst.Eof Then
            flag = True
            testuguid = testrst("testuguid").Value.ToString
            ' Concatenating with "" turns Nothing into an empty string, so the comparison cannot
            ' fail on a missing argument.
            If workuguid & "" = "old" Then
                workuguid = testuguid
            End If
            old_pduration = testrst("pduration").Value.ToString
            If pduration & "" = "old" Then
                pduration = old_pduration
            End If
            old_pstartdate = testrst("pstartdate").Value.ToString
            If pstartdate & "" = "old" Then
                pstartdate = old_pstartdate
            End If
            old_pfinishdate = testrst("pfinishdate").Value.ToString
            If pfinishdate & "" = "old" Then
                pfinishdate = old_pfinishdate
            End If
            old_pspandate = testrst("pspandate").Value.ToString
            If pspandate & "" = "old" Then
                pspandate = old_pspandate
            End If
            old_progress = testrst("progress").Value.ToString
            If progress & "" = "old" Then
                progress = old_progress
            End If
            old_state = testrst("state").Value.ToString
            If state & "" = "old" Then
                state = old_state
            End If
            old_worktime = testrst("worktime").Value.ToString
            If worktime & "" = "old" Then
                worktime = old_worktime
            End If
            old_worktime2 = testrst("worktime2").Value.ToString
            If worktime2 & "" = "old" Then
                worktime2 = old_worktime2
            End If
        Else
            flag = False
            testuguid = ""
            old_pduration = ""
            old_pstartdate = ""
            old_pfinishdate = ""
            old_pspandate = ""
            old_progress = ""
            old_state = ""
            old_worktime = ""
            old_worktime2 = ""
        End If
        ' Numeric fields still empty or "old" here are set to "0" because the insert runs them
        ' through CInt or SqlNumber; for example a missing task row with pduration "old" stores 0.
        If progress & "" = "" Or progress & "" = "old" Then
            progress = "0"
        End If
        If pduration & "" = "" Or pduration & "" = "old" Then
            pduration = "0"
        End If
        If pspandate & "" = "" Or pspandate & "" = "old" Then
            pspandate = "0"
        End If
        If worktime & "" = "" Or worktime & "" = "old" Then
            worktime = "0"
        End If
        If worktime2 & "" = "" Or worktime2 & "" = "old" Then
            worktime2 = "0"
        End If
        ' Defaulting the old values the same way keeps an empty stored value equal to an empty new
        ' value, so neither alone counts as a change.
        If old_pduration & "" = "" Then
            old_pduration = "0"
        End If
        If old_pspandate & "" = "" Then
            old_pspandate = "0"
        End If
        If old_progress & "" = "" Then
            old_progress = "0"
        End If

        If flag Then
            ' Categories are tested in a fixed order and only the first match is returned, so a
            ' call that moves dates and also changes state reports WORKTIME.
            If (utils.FmtTime100(pstartdate) <> utils.FmtTime100(old_pstartdate) Or utils.FmtTime100(pfinishdate) <> utils.FmtTime100(old_pfinishdate) Or pduration & "" <> old_pduration & "" Or pspandate & "" <> old_pspandate & "") Then
                pchangetype = "WORKTIME"
            ElseIf workuguid & "" <> testuguid & "" Then
                pchangetype = "WORKUGUID"
            ElseIf state & "" <> old_state & "" Then
                pchangetype = "STATE"
            ElseIf progress & "" <> old_progress & "" Then
                pchangetype = "PROGRESS"
            Else
                pchangetype = "OTHER"
            End If
        Else
            pchangetype = "ADDTASK"
        End If


        If report_date & "" <> "" Then
            If IsDate(report_date) Then
                report_dateY = "Y"
                mdate = CDate(report_date)
                ' The time part is dropped so that every report-date comparison below works on
                ' whole days.
                report_date = mdate.Date

                ' Finds the earliest daily-check row after the report date; its report date bounds
                ' the rows relabelled below, and the date part of its mtime becomes the second
                ' half of the stored date pair.
                sSQL = "select top 1 report_date,mtime from prm_task_history where tguid = " & utils.SqlEncode(tguid)
                sSQL = sSQL & " and changesource='DAILYCHECK'"
                sSQL = sSQL & " and report_date>" & utils.SDateTimeEnc(report_date)


                sSQL = sSQL & " order by report_date,mtime"


                If Database.OpenDbRst("", sSQL, testrst, False) <> 0 Then
                    HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
                    HttpContext.Current.Response.End()
                End If

                If Not testrst.eof Then
                    sdate = testrst("report_date").Value.ToString
                    If IsDate(sdate) Then
                        mdate = CDate(sdate)
                        begin_date = mdate.Date.ToString
                    End If

                    sdate = testrst("mtime").Value.ToString
                    If IsDate(sdate) Then
                        mdate = CDate(sdate)
                        end_date = mdate.Date.ToString
                    End If
                End If


                ' The pair is stored as two formatted dates joined by "&", the same shape the
                ' insert writes.
                sdate = utils.FmtTime300(report_date) & "&" & utils.FmtTime300(end_date)


                sSQL = "update prm_task_history "
                sSQL = sSQL & " set report_date=" & utils.SDateTimeEnc(report_date)
                sSQL = sSQL & " , report_date_mtime=" & utils.SqlEncodeUnicode(sdate)
                ' Later rows that are not daily checks take the new report date; without a later
                ' daily-check row the range has no upper end.
                sSQL = sSQL & "where tguid = " & utils.SqlEncode(tguid)
                sSQL = sSQL & " and changesource<>'DAILYCHECK'"


                sSQL = sSQL & " and report_date>" & utils.SDateTimeEnc(report_date)
                If begin_date <> "" Then
                    sSQL = sSQL & " and report_date<" & utils.SDateTimeEnc(begin_date)
                End If


                Database.ExecuteSQL("", sSQL)

                ' With a report date, the caller's work times are replaced by cumulative sums of
                ' checked daily content up to that day.
                worktime = Database.getSQLCount2("", "select sum(worktime) from daily_taskcontent where tguid=" & utils.SqlEncode(tguid) & " and checkstate='Y' and inputdate<=" & utils.SDateTimeEnc(report_date))
                worktime2 = Database.getSQLCount2("", "select sum(worktime2) from daily_taskcontent where tguid=" & utils.SqlEncode(tguid) & " and checkstate='Y'And inputdate <= " & utils.SDateTimeEnc(report_date))

            Else
                ' An unparseable report date is handled the same as none: today's date is used and
                ' no later rows are touched.
                report_dateY = "N"
                mdate = Now()
                report_date = mdate.Date
            End If
        Else
            report_dateY = "N"
            mdate = Now()
            report_date = mdate.Date
        End If

        ' mdate was reused while parsing dates, so it is reset to the current time for the row's
        ' mtime.
        mdate = Now()


        sdate = utils.FmtTime300(report_date) & "&" & utils.FmtTime300(mdate)


        ' pduration and progress go through CInt and must be integers; the other numbers go
        ' through SqlNumber so that, for example, 1.5 is written with a point whatever the server
        ' culture.
        sSQL = "insert into prm_task_history(gguid,tguid,pguid,changetype,changesource,workuguid,pduration,pstartdate,pfinishdate,pspandate,worktime,worktime2,progress,state,memo,uguid,mtime,report_date,report_date_mtime) values('" & utils.GetGGUID() & "'," & utils.SqlEncode(tguid & "") & "," & utils.SqlEncode(pguid & "") & "," & utils.SqlEncodeUnicode(pchangetype) & "," & utils.SqlEncodeUnicode(changesource) & "," & utils.SqlEncode(workuguid & "") & "," & CInt(pduration) & "," & utils.SDateTimeEnc(pstartdate) & "," & utils.SDateTimeEnc(pfinishdate) & "," & SqlNumber(pspandate) & "," & SqlNumber(worktime) & "," & SqlNumber(worktime2) & "," & CInt(progress) & "," & utils.SqlEncode(state & "") & "," & utils.SqlEncodeUnicode(memo) & ",'" & utils.getLoginInfo("gguid") & "'," & utils.SDateTimeEnc(mdate) & "," & utils.SDateTimeEnc(report_date) & "," & utils.SqlEncodeUnicode(sdate) & ")"
        Database.ExecuteSQL("", sSQL)

        ' The new row's report date equals report_date rather than exceeding it, so it is not part
        ' of this recalculation.
        If report_dateY = "Y" Then
            sSQL = "select  gguid,report_date from prm_task_history where tguid = " & utils.SqlEncode(tguid)

            sSQL = sSQL & " and report_date>" & utils.SDateTimeEnc(report_date)

            If Database.OpenDbRst("", sSQL, testrst, False) <> 0 Then
                HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
                HttpContext.Current.Response.End()
            End If

            While Not testrst.eof
                sdate = testrst("report_date").Value.ToString
                If IsDate(sdate) Then
                    mdate = CDate(sdate)
                    ' report_dateY now holds a date string; its earlier "Y" value is no longer
                    ' needed after the check above.
                    report_dateY = mdate.Date.ToString

                    worktime = Database.getSQLCount2("", "select sum(worktime) from daily_taskcontent where tguid=" & utils.SqlEncode(tguid) & " and checkstate='Y' and inputdate<=" & utils.SDateTimeEnc(report_dateY))

                    worktime2 = Database.getSQLCount2("", "select sum(worktime2) from daily_taskcontent where tguid=" & utils.SqlEncode(tguid) & " and checkstate='Y'And inputdate <= " & utils.SDateTimeEnc(report_dateY))

                    sSQL = "update prm_task_history "
                    ' The sums are placed into the SQL as returned by getSQLCount2, without
                    ' further formatting.
                    sSQL = sSQL & " set worktime=" & worktime
                    sSQL = sSQL & " , worktime2=" & worktime2
                    sSQL = sSQL & "where  gguid=" & utils.SqlEncode(testrst("gguid").Value.ToString & "")

                    Database.ExecuteSQL("", sSQL)

                End If

                testrst.MoveNext
            End While

        End If
        ' Callers receive ADDTASK, WORKTIME, WORKUGUID, STATE, PROGRESS or OTHER.
        AddTaskHistory = pchangetype
    End Function

    ''' <summary>
    ''' CDbl parses the value in the current culture and throws on an empty string, which is why
    ''' callers default blanks to "0" first.
    ''' </summary>
    Private Function SqlNumber(ByVal value As Object) As String
        Return CDbl(value).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function


End Class
