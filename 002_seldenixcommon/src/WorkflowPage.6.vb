Partial Public Class WorkflowPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns False without touching the row when no action matches or the lock fails. Otherwise
    ''' it applies the action's effect by action type, then updates the owner and releases the lock.
    ''' The action array's entry 3 is the target state, and entries 7 and 8 feed the notify-user
    ''' lookup.
    ''' </summary>
    Public Function WKSChangeState(ByVal sObjTable, ByVal sPguid, ByVal sObjGuid, ByVal sState, ByVal sActionType, ByVal sAction, ByVal sIfContinue, ByVal sActionMemo, ByVal sTag)
        Dim vaAction, rst1
        Dim nextUser, sql, vaObjGuid, vaObjState
        Dim bLockSuccess
        bLockSuccess = False
        vaAction = WKSFindActionArray(sActionType, sAction)
        ' An unknown type/action pair stops here, before any database read or lock is taken.
        If Not IsArray(vaAction) Then
            WKSChangeState = False
            Exit Function
        End If

        vaObjGuid = vaAction(3)

        ' Doubling single quotes keeps the guid inside its SQL literal. sObjTable goes into the
        ' SQL as given, so it must be a real table name.
        sql = "select state from " & sObjTable & " where gguid = '" & Replace(sObjGuid & "", "'", "''") & "'"
        Call Database.OpenDbRst("", sql, rst1, False)
        ' When no row matches, vaObjState stays Empty, and that empty value is what the lock and
        ' history receive as the old state.
        If Not rst1.Eof Then
            vaObjState = rst1("state").Value.ToString() & ""
        End If
        rst1 = Nothing
        bLockSuccess = WKSLockObject(sObjTable, sPguid, sObjGuid, sActionType, sAction, vaObjState)

        ' The next user is resolved before any state change, and even when the lock then fails.
        nextUser = WKSGetNotifyUser(sPguid, utils.getLoginInfo("gguid"), "", sObjGuid, vaAction(7), vaAction(8))

        If bLockSuccess Then
            Select Case sActionType
                Case "SUBMIT", "MODIFY", "EDITP", "UNLOCK", "ASSIGNWORK"

                    ' For EDITP and UNLOCK the target becomes the current state. For example, a
                    ' row in state "M" keeps "M", and its draft is cancelled under "M".
                    If sActionType = "EDITP" Or sActionType = "UNLOCK" Then
                        vaObjGuid = vaObjState
                        WKSCancelDraftOfObject(sObjTable, sObjGuid, vaObjGuid)
                    End If

                    If sActionType = "SUBMIT" Then
                        WKSUpdateState(sObjTable, sObjGuid, vaObjGuid)
                    End If

                    '如果非会签（即拥有权限可以直接提交的），将审批行为当前State写入
                    If sIfContinue = "Y" Then
                        WKSUpdateState(sObjTable, sObjGuid, vaObjGuid)
                        ' For the states M, R, A and T the draft is kept. Any other target state
                        ' cancels it.
                        If vaObjGuid <> "M" And vaObjGuid <> "R" And vaObjGuid <> "A" And vaObjGuid <> "T" Then
                            WKSCancelDraftOfObject(sObjTable, sObjGuid, vaObjGuid)
                        End If

                        WKSSendWorkFlowMsg(sPguid, utils.getLoginInfo("gguid"), nextUser, sObjTable, sObjGuid, sActionType, sAction, "", "", 0)
                        WKSWriteHistory(sPguid, UCase(sObjTable), sObjGuid, "", sAction, vaObjState, vaObjGuid, sActionMemo)
                    Else
                        WKSSaveObjectAsDraft(sObjTable, sObjGuid, vaObjGuid)
                    End If

                Case "CHANGESTATE"
                    ' CHANGESTATE uses the caller's sState rather than the action's target, and
                    ' history logs the old-to-new pair.
                    WKSUpdateState(sObjTable, sObjGuid, sState)
                    WKSWriteHistory(sPguid, UCase(sObjTable), sObjGuid, "", sAction, vaObjState, sState, sActionMemo)

                Case "CONVERT"
                    WKSUpdateState(sObjTable, sObjGuid, "Z")
                    WKSWriteHistory(sPguid, UCase(sObjTable), sObjGuid, "", sAction, vaObjState, "Z", sActionMemo)

                Case "DELETE"
                    ' DELETE only logs a "D" transition here and does not change the state column.
                    WKSWriteHistory(sPguid, UCase(sObjTable), sObjGuid, "", sAction, vaObjState, "D", sActionMemo)
            End Select

            ' An empty target, such as an empty current state after EDITP, falls back to sState so
            ' the owner update still gets a state.
            If vaObjGuid = "" Then vaObjGuid = sState
            WKSUpdateOwner(sObjTable, sPguid, sObjGuid, vaObjGuid)
            ' The unlock is passed sState, not the state just written, so it must match whatever
            ' WKSUnlockObject expects.
            WKSUnlockObject(sObjTable, sPguid, sObjGuid, sActionType, sAction, sState)
            WKSChangeState = True
        Else
            WKSChangeState = False
        End If

    End Function

    ' 仅供excel导入的模型，这样的模型没有人看到界面上去操作，不需要当建模的时候xml中有配置
    ' 目前写死config中的内容，只适应于现在使用的模型，不要用于其他模型
    Public Function WKSChangeStateForExcelInput(ByVal sObjTable, ByVal sPguid, ByVal sObjGuid, _
        ByVal sState, ByVal sActionType, ByVal sAction, ByVal sIfContinue, ByVal sActionMemo, ByVal sTag)
        ' config mirrors the action array from WKSFindActionArray: index 3 is the target state,
        ' and indexes 7 and 8 go to WKSGetNotifyUser. Because it is hard-coded, SUBMIT here always
        ' targets state "N".
        Dim config(9) As String
        Dim caozuoState, rst1
        Dim nextUser, sql, tableConfig, bLockSuccess
        bLockSuccess = False
        config(0) = "SUBMIT"
        config(1) = ""
        config(2) = sAction
        config(3) = "N"
        config(4) = "提交"
        config(7) = "[project]"
        config(9) = ""
        ' A table other than reqr, chkr or bugr leaves entries 5, 6 and 8 as Nothing, so the
        ' notify lookup gets Nothing for its last argument.
        Select Case sObjTable
            Case "reqr" ' 需求任务
                config(5) = "[project]"
                config(6) = "reqr_radmin"
                config(8) = "reqr_rconfirm"
            Case "chkr" ' 单体任务
                config(5) = "[project],[project],[project]"
                config(6) = "padmin,tadmin,chkr_caddnew"
                config(8) = "chkr_cconfirm"
            Case "bugr" ' bug任务
                config(5) = "[project],[project],[project]"
                config(6) = "bugr_baddnew,padmin,tadmin"
                config(8) = "bugr_bconfirm"
        End Select

        ' tableConfig plays the role that vaObjGuid plays in WKSChangeState. It starts as the "N"
        ' target, and the rest of the flow repeats that function step for step.
        tableConfig = config(3)
        sql = "select state from " & sObjTable & " where gguid = '" & Replace(sObjGuid & "", "'", "''") & "'"
        Database.OpenDbRst("", sql, rst1, False)
        If Not rst1.Eof Then
            caozuoState = rst1("state").Value.ToString() & ""
        End If
        rst1 = Nothing
        bLockSuccess = WKSLockObject(sObjTable, sPguid, sObjGuid, sActionType, sAction, caozuoState)

        nextUser = WKSGetNotifyUser(sPguid, utils.getLoginInfo("gguid"), "", sObjGuid, config(7), config(8))

        If bLockSuccess Then
            Select Case sActionType
                Case "SUBMIT", "MODIFY", "EDITP", "UNLOCK", "ASSIGNWORK"

                    If sActionType = "EDITP" Or sActionType = "UNLOCK" Then
                        ' EDITP and UNLOCK keep the row's current state as the target, as in
                        ' WKSChangeState.
                        tableConfig = caozuoState
                        WKSCancelDraftOfObject(sObjTable, sObjGuid, tableConfig)
                    End If

                    If sActionType = "SUBMIT" Then
                        WKSUpdateState(sObjTable, sObjGuid, tableConfig)
                    End If

                    If sIfContinue = "Y" Then
                        WKSUpdateState(sObjTable, sObjGuid, tableConfig)
                        If tableConfig <> "M" And tableConfig <> "R" And tableConfig <> "A" And tableConfig <> "T" Then
                            WKSCancelDraftOfObject(sObjTable, sObjGuid, tableConfig)
                        End If
                        WKSSendWorkFlowMsg(sPguid, utils.getLoginInfo("gguid"), nextUser, sObjTable, sObjGuid, sActionType, sAction, "", "", 0)
                        WKSWriteHistory(sPguid, UCase(sObjTable), sObjGuid, "", sAction, caozuoState, tableConfig, sActionMemo)
                    Else
                        WKSSaveObjectAsDraft(sObjTable, sObjGuid, tableConfig)
                    End If

                Case "CHANGESTATE"
                    WKSUpdateState(sObjTable, sObjGuid, sState)
                    WKSWriteHistory(sPguid, UCase(sObjTable), sObjGuid, "", sAction, caozuoState, sState, sActionMemo)

                Case "CONVERT"
                    WKSUpdateState(sObjTable, sObjGuid, "Z")
                    WKSWriteHistory(sPguid, UCase(sObjTable), sObjGuid, "", sAction, caozuoState, "Z", sActionMemo)

                Case "DELETE"
                    WKSWriteHistory(sPguid, UCase(sObjTable), sObjGuid, "", sAction, caozuoState, "D", sActionMemo)
            End Select

            ' The empty-target fallback to sState applies here too, before the owner update and
            ' the unlock with sState.
            If tableConfig = "" Then tableConfig = sState
            WKSUpdateOwner(sObjTable, sPguid, sObjGuid, tableConfig)
            WKSUnlockObject(sObjTable, sPguid, sObjGuid, sActionType, sAction, sState)
            WKSChangeStateForExcelInput = True
        Else
            WKSChangeStateForExcelInput = False
        End If

    End Function

End Class
