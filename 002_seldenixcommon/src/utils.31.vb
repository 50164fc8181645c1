' Computes a worker's overload from prm_task rows, grouped by each distinct calendar type among
' the worker's tasks. The range function adds the durations of tasks lying wholly inside the
' period to the clipped overload of tasks crossing its edges. It divides that by the period's
' working days, converts the result with WorkTimeConvert and sums it across calendar types. The
' daily function sums ptaskoverload for tasks covering one date. Both take bWeekEnd ByRef, set it
' True and clear it once any calendar type shows a working day.
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Math

Partial Public Module utils

    ''' <summary>
    ''' Each character of strState is one state code, so "PA" adds " and (state='P' or state='A' )".
    ''' A non-empty tguid leaves that task's gguid out of every query.
    ''' </summary>
    Private Function GetOverLoadWithoutTguid(ByVal sWorkUguid, ByVal sDateFrom, ByVal sDateTo, ByVal tguid, ByRef bWeekEnd, Optional ByVal strState = "P")
        bWeekEnd = True
        Dim sQuery
        Dim rstCaltp
        Dim rstTaskt
        Dim rstTask
        Dim rnFact As Object = 0
        Dim dbOverLoad As Object = 0
        Dim rnWorkDaysQnt
        Dim sPstart
        Dim sPfinish
        Dim sCltp
        Dim j
        Dim sWhere
        Dim sDbg
        Dim summ As Object = 0.0
        ' On an empty worker id or an unparsable date, the function exits without assigning a
        ' result and bWeekEnd stays True.
        If sWorkUguid & "" = "" Or Not IsDate(sDateFrom) Or Not IsDate(sDateTo) Then Exit Function
        If strState <> "" Then
            sDbg = ""
            For j = 1 To Len(strState)
                If sDbg = "" Then
                    sDbg = sDbg & " and (state='" & Replace(Mid(strState, j, 1), "'", "''") & "' "
                Else
                    sDbg = sDbg & " or state='" & Replace(Mid(strState, j, 1), "'", "''") & "' "
                End If
            Next
            sDbg = sDbg & ")"
        End If
        'found caltypes
        sWhere = " tasktp<>'' and testuguid='" & Replace(sWorkUguid & "", "'", "''") & "' " & sDbg
        If tguid & "" <> "" Then
            sWhere = sWhere & " and gguid <> '" & Replace(tguid & "", "'", "''") & "'"
        End If
        sQuery = "select distinct caltype from prm_task where " & sWhere

        Database.OpenDbRst("", sQuery, rstCaltp, False)

        Do While Not rstCaltp.Eof
            ' Both totals restart for each calendar type so that each type gets its own average.
            rnFact = 0
            dbOverLoad = 0
            sCltp = rstCaltp("caltype").Value.ToString
            'found workdays
            rnWorkDaysQnt = getWorkDaysBetweenDate(sCltp, sDateFrom, sDateTo)

            ' If the calendar reports no working days, inclusive calendar days are used instead,
            ' so the 1st to the 3rd gives 3. bWeekEnd stays True only if every calendar type fell
            ' back this way.
            If rnWorkDaysQnt = 0 Then
                rnWorkDaysQnt = Abs(DateDiff(DateInterval.Day, CDate(sDateFrom), CDate(sDateTo))) + 1
            Else
                bWeekEnd = False
            End If
            If sCltp <> "" Then
                'found all rnFacts in this period
                rnFact = Database.getSQLCount2("", "select sum(pduration) from prm_task where " & sWhere & " and caltype=" _
                        & SqlEncodeUnicode(sCltp) _
                        & " and pstartdate>=" & SDateTimeEnc(sDateFrom) _
                        & " and pfinishdate<=" & SDateTimeEnc(sDateTo))
                'delta of dbOverload
                sQuery = "select pstartdate,pfinishdate,pspandate,ptaskoverload, caltype from prm_task  where " _
                        & sWhere _
                        & " and caltype=" & SqlEncodeUnicode(sCltp) _
                        & " and ((pstartdate<" & SDateTimeEnc(sDateFrom) & " and pfinishdate>" & SDateTimeEnc(sDateTo) & ")" _
                        & " or (pstartdate<" & SDateTimeEnc(sDateFrom) & "and pfinishdate<=" & SDateTimeEnc(sDateTo) & " and pfinishdate>=" & SDateTimeEnc(sDateFrom) & ")" _
                        & " or (pstartdate>=" & SDateTimeEnc(sDateFrom) & " and pfinishdate>" & SDateTimeEnc(sDateTo) & " and pstartdate<=" & SDateTimeEnc(sDateTo) & "))"


                Database.OpenDbRst("", sQuery, rstTask, False)
                Do While Not rstTask.Eof
                    sPstart = rstTask("pstartdate").Value.ToString
                    sPfinish = rstTask("pfinishdate").value.ToString
                    If IsDate(sPstart) And IsDate(sPfinish) Then
                        ' The task is clipped to the period so that only overlapping days count.
                        If CDate(sDateFrom) > CDate(sPstart) Then sPstart = sDateFrom
                        If CDate(sDateTo) < CDate(sPfinish) Then sPfinish = sDateTo
                        ' When pspandate is "0", every calendar day counts; otherwise only working
                        ' days count. A clipped span of the 5th to the 7th with overload 2 adds
                        ' 3*2=6. The "0" prefix turns an empty overload into 0.
                        If rstTask("pspandate").Value.ToString = "0" Then
                            dbOverLoad = dbOverLoad + CLng(Abs(DateDiff(DateInterval.Day, CDate(sPstart), CDate(sPfinish))) + 1) * CLng("0" & rstTask("ptaskoverload").Value.ToString)
                        Else
                            dbOverLoad = dbOverLoad + getWorkDaysBetweenDate(sCltp, sPstart, sPfinish) * CLng("0" & rstTask("ptaskoverload").Value.ToString)
                        End If
                    End If
                    rstTask.MoveNext
                Loop


            End If
            ' The load for this calendar type is averaged per working day before conversion.
            summ = summ + WorkTimeConvert((rnFact + dbOverLoad) / rnWorkDaysQnt, 1, 2)
            rstCaltp.MoveNext
        Loop
        GetOverLoadWithoutTguid = summ
    End Function

    Public Function GetOverLoadDaily(ByVal sWorkUguid, ByVal sDate, ByRef bWeekEnd)
        Dim i As Object = 0
        Dim rstCaltp
        Dim sCltp
        Dim sSQLWhere
        Dim sQuery
        bWeekEnd = True
        If sWorkUguid & "" = "" Or Not IsDate(sDate) Then Exit Function
        ' Only tasks in state 'P' count here.
        sSQLWhere = " tasktp<>'' and testuguid='" & Replace(sWorkUguid & "", "'", "''") & "' and state='P' "
        sQuery = "select distinct caltype from prm_task where " & sSQLWhere
        Database.OpenDbRst("", sQuery, rstCaltp, False)
        i = 0
        Do While Not rstCaltp.Eof
            sCltp = rstCaltp("caltype").Value.ToString
            If sCltp <> "" Then
                ' On a normal day, only tasks whose span counts working days (pspandate>0) apply.
                ' On other days, only tasks with pspandate=0 apply, because they run every
                ' calendar day.
                If getDateStyleForDay(sCltp, sDate) = "DSNORMAL" Then
                    i = i + Database.getSQLCount2("", "select sum(ptaskoverload) from prm_task where " _
                            & sSQLWhere _
                            & " and caltype=" & SqlEncodeUnicode(sCltp) _
                            & " and pstartdate<=" & SDateTimeEnc(sDate) _
                            & " and pfinishdate>=" & SDateTimeEnc(sDate) _
                            & " and pspandate>0")
                    bWeekEnd = False
                Else
                    i = i + Database.getSQLCount2("", "select sum(ptaskoverload) from prm_task where " _
                            & sSQLWhere _
                            & " and caltype=" & SqlEncodeUnicode(sCltp) _
                            & " and pstartdate<=" & SDateTimeEnc(sDate) _
                            & " and pfinishdate>=" & SDateTimeEnc(sDate) _
                            & " and pspandate=0")
                End If
            End If
            rstCaltp.MoveNext
        Loop
        ' The total of all calendar types is converted once at the end.
        GetOverLoadDaily = WorkTimeConvert(i, 1, 2)
    End Function

End Module
