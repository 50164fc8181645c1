' Formats text and numbers for JavaScript and HTML output, sends localized notifications about
' project task traces, picks a default work category, and recalculates stored span and overload
' values for tasks in a date range. The helpers do not share state. AdjustTaskSpan walks the
' matching tasks, writes a history entry for each one, then updates that task's row.
Imports System.Web
Imports seldenix.common.utils
Imports seldenix.common.Database
Partial Public Class daily
 
    ''' <summary>
    ''' Escapes single quotes and CRLF line breaks so the text can sit inside a single-quoted
    ''' JavaScript string literal.
    ''' </summary>
    Public Function fmtTaskMemoForJs(ByVal s)
        fmtTaskMemoForJs = Replace(Replace(s, "'", "\'"), vbCrLf, "\n")
    End Function
    Public Function fmtQuotForJs(ByVal s)
        fmtQuotForJs = Replace(s, Chr(34), "&quot;")
    End Function


    ''' <summary>
    ''' Undoes only the quote escaping from fmtTaskMemoForJs; a "\n" produced there is not turned
    ''' back into a line break.
    ''' </summary>
    Public Function fmtTaskMemoForSaveDB(ByVal s)
        fmtTaskMemoForSaveDB = Replace(s, "\'", "'")
    End Function
    Public Function fmtNumber(ByVal f)
        ' Rounds to two places first, so 0.456 becomes 0.46, and -0.254 becomes -0.25 and prints
        ' as "-0.25".
        f = Math.Round(f, 2)
        If (f >= 1 Or f <= -1) Then
            fmtNumber = CStr(f)
        ElseIf (f < 1 And f > 0) Then
            ' Prefixes "0" only when the string form does not already start with a zero digit.
            If (Left(f, 1) <> "0") Then
                fmtNumber = "0" & CStr(f)
            Else
                fmtNumber = CStr(f)
            End If
        ElseIf (f = 0) Then
            fmtNumber = "0"
        ElseIf (f < 0 And f > -1) Then
            If (Left(Math.Abs(f), 1) <> "0") Then
                fmtNumber = "-0" & Math.Abs(f)
            Else
                fmtNumber = "-" & Math.Abs(f)
            End If
        End If
    End Function
    Public Function SendPTraceMsg(ByVal sPGuid, ByVal sTaskGuid, ByVal sUguid, ByVal sReporter, ByVal sDate, ByVal sTaskType, ByVal sReceiver)
        Dim sMsgTitle, sMsgDetail
        Dim sLink, sTitle
        Dim sDRptName
        Dim sDenglish
        Dim sToUguid
        sToUguid = sReceiver
        ' The receiver's default language selects every resource string in the title and detail.
        sDenglish = getUserValue(sToUguid, "deflang")
        ' PTRACE_ADD links to the check view; any other task type links to the add view and uses
        ' the failure title with the user name filled in.
        If sTaskType = "PTRACE_ADD" Then
            sLink = "pdaily/drpt_showtask.aspx?action=check" & "&txtdatesel=" & sDate & "&uguid=" & sReporter
            sTitle = getUserValue(sUguid, "uname") & getRes("pdaily_res", "PTRACE_ADD", sDenglish)
        Else
            sLink = "pdaily/drpt_showtask.aspx?action=add" & "&txtdatesel=" & sDate & "&uguid=" & sReporter
            sTitle = SFormat1(getRes("pdaily_res", "PTRACE_FAIL", sDenglish), getUserValue(sUguid, "uname"))
        End If

        sDRptName = getProjTaskValue(sPGuid, sTaskGuid, "name")
        ' The detail is built as HTML lines separated by <br>, starting from an unassigned
        ' variable.
        sMsgDetail = sMsgDetail & getRes("ptest_res", "ptPROJ_NAME", sDenglish) & getRes("pub_res", "gsColonTip", sDenglish) & getProjValue(sPGuid, "pname") & "<br>"
        sMsgDetail = sMsgDetail & getRes("plan_res", "ptTASK_NAME", sDenglish) & getRes("pub_res", "gsColonTip", sDenglish) & sDRptName & "<br>"
        sMsgDetail = sMsgDetail & getRes("pdaily_res", "ptDRPT_USER", sDenglish) & getRes("pub_res", "gsColonTip", sDenglish) & getUserValue(sReporter, "uname") & "<br>"
        sMsgDetail = sMsgDetail & getRes("pdaily_res", "msDAILY_REPORT_DATE", sDenglish) & getRes("pub_res", "gsColonTip", sDenglish) & FmtTime2(sDate) & "<br>"
        sMsgTitle = getProjValue(sPGuid, "pname") & "==>" & sTitle & "(" & getRes("pdaily_res", "msDAILY_REPORT_DATE", sDenglish) & getRes("pub_res", "gsColonTip", sDenglish) & FmtTime2(sDate) & ")"
        ' Self-notification is skipped unless the msg_notifyself setting is "Y".
        If getConfigInfo("msg_notifyself") & "" = "Y" Or sToUguid <> sUguid Then
            TaskNotify(sPGuid, sUguid, sToUguid, sTaskType, sMsgTitle, sMsgDetail, sLink)
        End If
    End Function
    Public Function GetFirstWorkCate()
        Dim workcatelist
        workcatelist = getWorkCateList()
        ' Returns the first field of the first entry, or an empty string when the list is not an
        ' array.
        If IsArray(workcatelist) Then
            GetFirstWorkCate = workcatelist(0)(0)
        Else
            GetFirstWorkCate = ""
        End If
    End Function
    Public Function AdjustTaskSpan(ByVal dateFrom, ByVal dateTo, ByVal caltype)
        Dim m_dr
        Dim sDSQL1
        Dim sDGGuid
        Dim spddate
        Dim sDuration
        Dim sPStartDate
        Dim sPFinishDate
        Dim sTaskOverLoad
        ' Does nothing unless both dates are given.
        If (dateFrom & "" = "" Or dateTo & "" = "") Then Exit Function
        Dim sDTask As TaskPage
        sDTask = New TaskPage
        ' Selects tasks overlapping the range, ending points included: a task from the 1st to the
        ' 10th matches a range from the 5th to the 20th.
        sDSQL1 = "select pguid,gguid,caltype,pstartdate,pfinishdate,pduration from prm_task where pstartdate<=" & SDateTimeEnc(dateTo) & " and pfinishdate>=" & SDateTimeEnc(dateFrom) & " and caltype=" & SqlEncodeUnicode(caltype) & ""

        OpenDbRst("", sDSQL1, m_dr, False)
        Do While Not m_dr.Eof
            sDGGuid = m_dr("gguid").Value.ToString
            sDuration = m_dr("pduration").Value.ToString
            sPStartDate = m_dr("pstartdate").value.ToString
            sPFinishDate = m_dr("pfinishdate").Value.ToString
            ' spddate is passed in without a value, and whatever it holds afterwards is written to
            ' both the history entry and pspandate.
            sTaskOverLoad = CalculateAverageWorkTime(sDuration, sPStartDate, sPFinishDate, m_dr("caltype").Value.ToString, spddate)
            sDTask.AddTaskHistory(m_dr("pguid").Value.ToString, sDGGuid, "CALCHANGE", "old", "old", "old", "old", spddate, "old", "old", "old", "old", getRes("infolist_res", "task_changesource_" & "CALCHANGE"), "")
            ' Each task row is updated separately by its gguid.
            sDSQL1 = "update prm_task set pspandate=" & spddate & ",ptaskoverload=" & sTaskOverLoad & " where gguid='" & sDGGuid & "'"
            ExecuteSQL("", sDSQL1)
            m_dr.MoveNext()
        Loop
    End Function
End Class
