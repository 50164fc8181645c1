' Provides row locking, draft pausing and state tracking for workflow objects stored in database
' tables whose rows are keyed by gguid. Each method builds SQL as strings, quotes every value
' through WKSSqlText, and runs it through Database. The lock methods share one pattern. A count
' query checks that the row is free or already held by the current login and is in the expected
' state. An update then claims the row, and a second count confirms the claim. An action type
' containing EDITP or UNLOCK skips both checks and forces the lock.
Partial Public Class WorkflowPage
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Returns True when the current login ends up holding the row's lock. For example, with
    ''' sActionType "EDIT" and a row locked by another login, the first count is 0, so nothing is
    ''' written and False is returned.
    ''' </summary>
    Public Function WKSLockObject(ByVal sObjTable, ByVal sPguid, ByVal sObjGuid, ByVal sActionType, ByVal sAction, ByVal sState)

        Dim sSQL = "select count(*) from " & sObjTable
        sSQL = sSQL & " where gguid='" & WKSSqlText(sObjGuid) & "' and (lockuguid is null or lockuguid='' or lockuguid='" & WKSSqlText(getLoginInfo("gguid")) & "')"
        sSQL = sSQL & " and (state='" & WKSSqlText(sState) & "' or state is null)"

        Dim bForceLock
        ' InStr returns a 1-based position or 0, so the substring appearing anywhere in
        ' sActionType forces the lock.
        bForceLock = InStr(sActionType, "EDITP") > 0 Or InStr(sActionType, "UNLOCK") > 0
        If bForceLock Or Database.getSQLCount2(, sSQL) > 0 Then
            sSQL = "update " & sObjTable & " set lockuguid='" & WKSSqlText(getLoginInfo("gguid")) & "',locktime=" & SDateTimeEnc(Now)
            sSQL = sSQL & " where gguid='" & WKSSqlText(sObjGuid) & "'"
            ' Without force, the update repeats the free-or-mine condition. A lock taken by
            ' another login between the count and the update is then not overwritten, and the
            ' re-count returns False.
            If Not bForceLock Then
                sSQL = sSQL & " and (lockuguid is null or lockuguid='' or lockuguid='" & WKSSqlText(getLoginInfo("gguid")) & "')"
            End If
            Database.ExecuteSQL(, sSQL)
            sSQL = "select count(*) from " & sObjTable & " where gguid='" & WKSSqlText(sObjGuid) & "' and lockuguid='" & WKSSqlText(getLoginInfo("gguid")) & "'"
            ' A forced lock returns True without depending on the re-count.
            WKSLockObject = bForceLock Or Database.getSQLCount2(, sSQL) > 0
        Else
            WKSLockObject = False
        End If
    End Function

    ''' <summary>
    ''' Works like WKSLockObject, but the state comes from the prm_works row joined through wguid.
    ''' An empty sObjGuid returns True without running any query.
    ''' </summary>
    Public Function WKSLockObjectReport(ByVal sObjTable, ByVal sPguid, ByVal sObjGuid, ByVal sActionType, ByVal sAction, ByVal sState)
        If sObjGuid = "" Then
            WKSLockObjectReport = True
            Exit Function
        End If
        Dim sSQL = "select count(*) from prm_works," & sObjTable
        sSQL = sSQL & " where " & sObjTable & ".gguid='" & WKSSqlText(sObjGuid) & "' and (" & sObjTable & ".lockuguid is null or " & sObjTable & ".lockuguid='' or " & sObjTable & ".lockuguid='" & WKSSqlText(getLoginInfo("gguid")) & "')"
        sSQL = sSQL & " and " & sObjTable & ".wguid=prm_works.gguid"
        ' The inner join excludes a row whose wguid matches no prm_works row, so such a row fails
        ' the check unless the lock is forced.
        sSQL = sSQL & " and (prm_works.state='" & WKSSqlText(sState) & "' or prm_works.state is null)"


        Dim bForceLock
        bForceLock = InStr(sActionType, "EDITP") > 0 Or InStr(sActionType, "UNLOCK") > 0
        If bForceLock Or Database.getSQLCount2(, sSQL) > 0 Then
            sSQL = "update " & sObjTable & " set lockuguid='" & WKSSqlText(getLoginInfo("gguid")) & "',locktime=" & SDateTimeEnc(Now)
            sSQL = sSQL & " where gguid='" & WKSSqlText(sObjGuid) & "'"
            If Not bForceLock Then
                sSQL = sSQL & " and (lockuguid is null or lockuguid='' or lockuguid='" & WKSSqlText(getLoginInfo("gguid")) & "')"
            End If
            Database.ExecuteSQL(, sSQL)
            sSQL = "select count(*) from " & sObjTable & " where gguid='" & WKSSqlText(sObjGuid) & "' and lockuguid='" & WKSSqlText(getLoginInfo("gguid")) & "'"
            WKSLockObjectReport = bForceLock Or Database.getSQLCount2(, sSQL) > 0
        Else
            WKSLockObjectReport = False
        End If
    End Function

    ''' <summary>
    ''' Sets lockuguid to an empty string, which the lock checks treat as free. Without force, this
    ''' succeeds only when the row is free or held by the current login; state is not checked here.
    ''' </summary>
    Public Function WKSUnlockObject(ByVal sObjTable, ByVal sPguid, ByVal sObjGuid, ByVal sActionType, ByVal sAction, ByVal sState)

        Dim sSQL = "select count(*) from " & sObjTable
        sSQL = sSQL & " where gguid='" & WKSSqlText(sObjGuid) & "' and (lockuguid is null or lockuguid='' or lockuguid='" & WKSSqlText(getLoginInfo("gguid")) & "')"

        Dim bForceLock
        bForceLock = InStr(sActionType, "EDITP") > 0 Or InStr(sActionType, "UNLOCK") > 0
        If bForceLock Or Database.getSQLCount2(, sSQL) > 0 Then
            sSQL = "update " & sObjTable & " set lockuguid='' where gguid='" & WKSSqlText(sObjGuid) & "'"
            Database.ExecuteSQL(, sSQL)
            WKSUnlockObject = True
        Else
            WKSUnlockObject = False
        End If
    End Function

    ''' <summary>
    ''' Records a pause state with the pausing login and time, leaving state and lock unchanged.
    ''' Always returns True.
    ''' </summary>
    Public Function WKSSaveObjectAsDraft(ByVal sObjTable, ByVal sObjGuid, ByVal sNewState)
        Dim sSQL = "update " & sObjTable & " set pausestate='" & WKSSqlText(sNewState) & "', pauseuguid='" & WKSSqlText(getLoginInfo("gguid")) & "',pausetime=" & SDateTimeEnc(Now)
        sSQL = sSQL & " where gguid='" & WKSSqlText(sObjGuid) & "'"
        Database.ExecuteSQL(, sSQL)
        WKSSaveObjectAsDraft = True
    End Function

    Public Function WKSCancelDraftOfObject(ByVal sObjTable, ByVal sObjGuid, ByVal sNewState)
        Dim sSQL = "update " & sObjTable & " set pausestate='', pauseuguid='' where gguid='" & WKSSqlText(sObjGuid) & "'"

        Database.ExecuteSQL(, sSQL)
        WKSCancelDraftOfObject = True
    End Function

    ''' <summary>
    ''' Returns the requested state rather than a value read back, even when no row matched.
    ''' </summary>
    Public Function WKSUpdateState(ByVal sObjTable, ByVal sObjGuid, ByVal sNewState)
        Dim sSQL = "update " & sObjTable & " set state='" & WKSSqlText(sNewState) & "' where gguid='" & WKSSqlText(sObjGuid) & "'"
        Database.ExecuteSQL(, sSQL)
        WKSUpdateState = sNewState
    End Function

    ''' <summary>
    ''' Concatenating with "" turns a null state into an empty string; a missing row also yields an
    ''' empty string.
    ''' </summary>
    Public Function WKSGetState(ByVal sObjTable, ByVal sObjGuid)
        Dim rs
        Dim sSQL = "select state from " & sObjTable & " where gguid='" & WKSSqlText(sObjGuid) & "'"
        Database.OpenDbRst(, sSQL, rs, False)
        If Not rs.Eof Then
            WKSGetState = rs("state").Value & ""
        Else
            WKSGetState = ""
        End If
        rs = Nothing
    End Function

    ''' <summary>
    ''' Returns the gguid of the first result row for the work item, provided that work belongs to
    ''' sObjGuid through prm_works.mainguid; otherwise it returns an empty string.
    ''' </summary>
    Public Function WKSGetReportByWork(ByVal sObjGuid, ByVal sResultTable, ByVal sWorkGuid)
        Dim rs
        Dim sSQL = "select " & sResultTable & ".gguid from " & sResultTable & ",prm_works " & " where "
        sSQL = sSQL & sResultTable & ".wguid=prm_works.gguid and prm_works.mainguid = '" & WKSSqlText(sObjGuid) & "' and " & sResultTable & ".wguid='" & WKSSqlText(sWorkGuid) & "'"

        Database.OpenDbRst(, sSQL, rs, False)
        If Not rs.Eof Then
            WKSGetReportByWork = rs("gguid").Value & ""
        Else
            WKSGetReportByWork = ""
        End If
        rs = Nothing
    End Function

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal; for example, it's
    ''' becomes it''s.
    ''' </summary>
    Private Function WKSSqlText(ByVal sValue) As String
        Return Replace("" & sValue, "'", "''")
    End Function


End Class
