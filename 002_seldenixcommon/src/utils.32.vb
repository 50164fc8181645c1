' Moves a task's finish date until the load computed by GetNewOverLoad settles at or just under
' the daily_hpd target, then returns the adjusted date. Each move re-queries GetNewOverLoad with
' the new date, and the latest load is handed back through lNewOverload.
Partial Public Module utils

    Function GetAdjustedFinishDate(ByVal tguid, ByVal sWorkUguid, ByVal sDateFrom, ByVal sDateTo, ByVal sDur, ByVal sCalType, ByVal sTaskType, ByVal sState, ByVal daily_hpd, ByRef lNewOverload)
        Dim d, hpd
        lNewOverload = 0
        lNewOverload = GetNewOverLoad(tguid, sWorkUguid, sDateFrom, sDateTo, sDur, sCalType, sTaskType, sState, d)
        ' A near-zero target or load ends the search with lNewOverload set to 0; this also keeps
        ' daily_hpd out of the divisions below.
        If (Math.Abs(CDbl(daily_hpd)) < 0.000000001) Or (Math.Abs(CDbl(lNewOverload)) < 0.000000001) Then
            lNewOverload = 0
            Exit Function
        End If
        If (CDbl(lNewOverload) > daily_hpd) Then
            ' Estimates the extra days from the excess, using integer division. For example, load
            ' 10, daily_hpd 8 and d 4 give (2*4)\8 = 1 day.
            hpd = (lNewOverload - daily_hpd) * d \ daily_hpd
            ' A small excess such as load 9 gives 4\8 = 0, so at least one day is always added.
            If (hpd = 0) Then hpd = 1
            sDateTo = DateAdd(DateInterval.Day, hpd, sDateTo)
            lNewOverload = GetNewOverLoad(tguid, sWorkUguid, sDateFrom, sDateTo, sDur, sCalType, sTaskType, sState, d)
            While (CDbl(lNewOverload) > daily_hpd)
                hpd = (lNewOverload - daily_hpd) * d \ daily_hpd
                If (hpd = 0) Then hpd = 1
                sDateTo = DateAdd(DateInterval.Day, hpd, sDateTo)
                lNewOverload = GetNewOverLoad(tguid, sWorkUguid, sDateFrom, sDateTo, sDur, sCalType, sTaskType, sState, d)
            End While
        Else
            ' When the load is under target, the finish date is pulled earlier instead.
            If (CDbl(lNewOverload) <> daily_hpd) Then
                If (Math.Abs(lNewOverload) < 0.000000001) Then
                    lNewOverload = 0
                    Exit Function
                End If
                ' Load 6, daily_hpd 8 and d 4 give (-8)\8 = -1 day. Because \ truncates toward
                ' zero, a small shortfall yields 0, which is forced to -1.
                hpd = (lNewOverload - daily_hpd) * d \ daily_hpd
                If (hpd = 0) Then hpd = -1
                sDateTo = DateAdd(DateInterval.Day, hpd, sDateTo)
                lNewOverload = GetNewOverLoad(tguid, sWorkUguid, sDateFrom, sDateTo, sDur, sCalType, sTaskType, sState, d)

                Do While (CDbl(lNewOverload) < daily_hpd)
                    If (Math.Abs(lNewOverload) < 0.000000001) Then
                        lNewOverload = 0
                        Exit Function
                    End If
                    hpd = (lNewOverload - daily_hpd) * d \ daily_hpd
                    If (hpd = 0) Then hpd = -1
                    sDateTo = DateAdd(DateInterval.Day, hpd, sDateTo)
                    lNewOverload = GetNewOverLoad(tguid, sWorkUguid, sDateFrom, sDateTo, sDur, sCalType, sTaskType, sState, d)
                Loop
                ' Pulling the date earlier can overshoot, so it steps forward one day at a time
                ' until the load is no longer above daily_hpd.
                While (CDbl(lNewOverload) > daily_hpd)
                    sDateTo = DateAdd(DateInterval.Day, 1, sDateTo)
                    lNewOverload = GetNewOverLoad(tguid, sWorkUguid, sDateFrom, sDateTo, sDur, sCalType, sTaskType, sState)
                End While
            End If
        End If
        GetAdjustedFinishDate = sDateTo
    End Function

End Module
