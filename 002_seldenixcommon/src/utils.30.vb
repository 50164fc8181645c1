' Caches menu rows from sys_menu in application state and computes per-day workload figures.
' LoadMenuTree counts the menu rows and sizes an array, which SubLoadMenu fills depth-first by
' recursing on each row's menucd, so every child subtree follows its parent. Single rows are
' loaded lazily by getMenuInfo and cached under CC_MENU with makeKey(pguid, mguid), and
' resetMenuInfo clears both cache entries. The GetNewOverLoad overloads chain down to the
' ten-argument version, which adds a task's daily share of its duration to the running load from
' GetOverLoadWithoutTguid.
Partial Public Module utils

    Function LoadMenuTree(ByVal pguid)
        Dim rs, strTemp, aMenuTree()
        strTemp = "select count(*) from sys_menu"
        Database.OpenDbRst("", strTemp, rs, False)
        ' Sized to the total row count. Rows whose parent chain never reaches the root parent ""
        ' are never visited, so their slots stay empty.
        ReDim aMenuTree(rs.Fields(0).Value.ToString - 1)
        SubLoadMenu(aMenuTree, 0, "")

        setAppInfo(CC_MENUTREE, pguid, aMenuTree)
        LoadMenuTree = aMenuTree
    End Function

    ''' <summary>
    ''' Returns the next free index. For root A with child B, then root C, the rows land as A=0,
    ''' B=1, C=2.
    ''' </summary>
    Function SubLoadMenu(ByVal aMenuTree, ByVal lIndex, ByVal mparent)
        Dim rs1, strTemp, arrNode, vNode, nLoop
        strTemp = "select treelevel, menuparent, isvisible, menucd, rescd, descrescd, isvalid, issystem, ifprojshow," & _
                  "targetname,imgsrc,menuhref,versioncheck,userguid,projguid from sys_menu where menuparent='" & Replace(mparent & "", "'", "''") & "'" & _
                  " order by treelevel, sortid"
        Database.OpenDbRst("", strTemp, rs1, False)
        Do While Not rs1.Eof
            nLoop = 0
            ' Each node holds the field values in the select's column order.
            ReDim arrNode(rs1.Fields.Count - 1)
            For Each vNode In rs1.Fields
                arrNode(nLoop) = vNode.value
                nLoop = nLoop + 1
            Next
            aMenuTree(lIndex) = arrNode
            lIndex = SubLoadMenu(aMenuTree, lIndex + 1, rs1.Fields("menucd").Value.ToString)
            rs1.MoveNext()
        Loop

        SubLoadMenu = lIndex
    End Function

    Function resetMenuInfo(ByVal pguid, ByVal mguid)

        removeAppInfo(CC_MENU, makeKey(pguid, mguid))
        removeAppInfo(CC_MENUTREE, pguid)

    End Function

    Function getMenuInfo(ByVal pguid, ByVal mguid)
        Dim aMenu
        aMenu = getAppInfo(CC_MENU, makeKey(pguid, mguid))
        If aMenu Is Nothing Then
            aMenu = LoadMenuInfo(pguid, mguid)
        End If
        getMenuInfo = aMenu
    End Function

    Function getMenuValue(ByVal pguid, ByVal mguid, ByVal scode)
        Dim aMenu, lIndex
        aMenu = getMenuInfo(pguid, mguid)
        lIndex = CodeToIndex(CC_MENU, makeKey(pguid, mguid), scode)
        ' A -1 from CodeToIndex means the code is not a known column, and the result is an empty
        ' string.
        If lIndex = -1 Then
            getMenuValue = ""
        ElseIf aMenu Is Nothing Then
            getMenuValue = ""
        Else
            getMenuValue = aMenu(lIndex)
        End If
    End Function

    Function getMenuFullName(ByVal pguid, ByVal mguid)
        Dim vTemp, vTemp1, vTmp, strFullName
        vTemp = mguid
        ' Walks up through mparent, prepending "\" and pmname at each step until the parent is
        ' empty. C under B under A gives "\A\B\C".
        Do While vTemp <> ""
            vTemp1 = vTemp
            vTemp = ""
            vTmp = getMenuValue(pguid, vTemp1, "pmname")
            vTemp = getMenuValue(pguid, vTemp1, "mparent") & ""
            strFullName = "\" & vTmp & strFullName
        Loop
        getMenuFullName = strFullName
    End Function

    Function LoadMenuInfo(ByVal pguid, ByVal sMenucd)

        Dim strTemp, rsTemp

        strTemp = "select treelevel, menuparent, isvisible, menucd, rescd, descrescd, isvalid, issystem, ifprojshow," & _
                  "targetname,imgsrc,menuhref,versioncheck,userguid,projguid from sys_menu where menucd='" & Replace(sMenucd & "", "'", "''") & "'"
        Database.OpenDbRst("", strTemp, rsTemp, False)

        ' Returns before RowSaveToApp, so no cache entry is written for a menucd that does not
        ' exist.
        If rsTemp.Eof Then
            Return Nothing

        End If

        LoadMenuInfo = RowSaveToApp(CC_MENU, makeKey(pguid, sMenucd), rsTemp)
        rsTemp = Nothing
    End Function

    Function BatchResetResource(ByVal sGroup)
        Dim rsTemp, vTemp
        rsTemp = getCollList("LANGUAGE", "")
        If IsArray(rsTemp) Then
            For Each vTemp In rsTemp
                If IsArray(vTemp) Then
                    ' Only language entries whose third column is "Y" have their resources reset
                    ' for sGroup.
                    If vTemp(2) = "Y" Then
                        resetResourceInfo(sGroup, vTemp(0))
                    End If
                End If
            Next
        End If

    End Function

    Function CalculateAverageWorkTime(ByVal fWorkTime, ByVal dtStartDate, ByVal dtFinishDate, ByVal strCalType, ByRef lSpanDate)
        Dim lCount

        ' This exact marker text counts as zero work time.
        If (fWorkTime & "") = "Ω√...˝Ω¯––∆⁄º‰◊‘∂Øº∆À„£°" Then
            fWorkTime = 0

        End If

        lSpanDate = getWorkDaysBetweenDate(strCalType, dtStartDate, dtFinishDate)
        If lSpanDate = 0 Then
            ' When no work days are counted, the code falls back to inclusive calendar days. The
            ' 1st to the 3rd gives 3, so 9 averages to 3.
            lCount = Math.Abs(DateDiff(DateInterval.Day, CDate(dtStartDate), CDate(dtFinishDate))) + 1

            ' Math.Round rounds halves to even by default, so 2.5 becomes 2.
            CalculateAverageWorkTime = Math.Round(fWorkTime / lCount, 0)
        Else

            CalculateAverageWorkTime = Math.Round(fWorkTime / lSpanDate, 0)
        End If

    End Function

    Function GetNewOverLoad(ByVal tguid, ByVal sWorkUguid, ByVal sDateFrom, ByVal sDateTo, ByVal sDur, ByVal sCalType, ByVal sTaskType, ByVal sState)
        Dim iSpanDate
        ' Uses a throwaway span variable.
        GetNewOverLoad = GetNewOverLoad(tguid, sWorkUguid, sDateFrom, sDateTo, sDur, sCalType, sTaskType, sState, iSpanDate)
    End Function

    Function GetNewOverLoad(ByVal tguid, ByVal sWorkUguid, ByVal sDateFrom, ByVal sDateTo, ByVal sDur, ByVal sCalType, ByVal sTaskType, ByVal sState, ByRef iSpanDate)
        ' Passes "P" as the state given to GetOverLoadWithoutTguid.
        GetNewOverLoad = GetNewOverLoad(tguid, sWorkUguid, sDateFrom, sDateTo, sDur, sCalType, sTaskType, sState, iSpanDate, "P")
    End Function

    Function GetNewOverLoad(ByVal tguid, ByVal sWorkUguid, ByVal sDateFrom, ByVal sDateTo, ByVal sDur, ByVal sCalType, ByVal sTaskType, ByVal sState, ByRef iSpanDate, ByVal strState)

        Dim dblTemp
        Dim dDayDur, dOverload
        Dim dblRunning

        ' These early returns give 0 and leave iSpanDate untouched, because it is reset only
        ' below.
        If sWorkUguid & "" = "" Or Not IsDate(sDateFrom) Or Not IsDate(sDateTo) Then
            GetNewOverLoad = 0
            Exit Function
        End If

        dOverload = 0
        dDayDur = 0
        iSpanDate = 0

        ' dblTemp only receives the by-reference output, and its value is not used afterwards.
        dblRunning = GetOverLoadWithoutTguid(sWorkUguid, sDateFrom, sDateTo, tguid, dblTemp, strState)

        iSpanDate = getWorkDaysBetweenDate(sCalType, sDateFrom, sDateTo)
        If iSpanDate = 0 Then

            iSpanDate = Math.Abs(DateDiff(DateInterval.Day, CDate(sDateFrom), CDate(sDateTo))) + 1
        End If


        ' A duration of 16 over 4 days gives a daily share of 4.
        dDayDur = sDur / iSpanDate
        dOverload = dblRunning + dDayDur
        ' The daily share is kept only for a non-empty task type in state "P". Otherwise the
        ' result is just the running load, for example 3 rather than 7.
        If sTaskType & "" = "" Or Not sState & "" = "P" Then
            dOverload = dOverload - dDayDur
        End If
        GetNewOverLoad = Math.Round(dOverload, 2)
    End Function

    Function GetOverLoad(ByVal sWorkUguid, ByVal sDateFrom, ByVal sDateTo, ByRef bWeekEnd)
        ' An empty tguid excludes no task, and "P" is the state passed.
        GetOverLoad = GetOverLoadWithoutTguid(sWorkUguid, sDateFrom, sDateTo, "", bWeekEnd, "P")
    End Function
End Module
