Imports Microsoft.VisualBasic
Imports System
Imports System.Web

Partial Public Class WorkflowPage
    Inherits System.Web.UI.Page

#Region "流程管理操作"
    '------------------------------------------------------------------
    '取得当前状态的所有者信息
    '输入参数
    '   sType   检查类型（TG，TS）
    '   sState  检查状态（N,Y,V..）
    '返回值
    '   所查找的状态的片断
    '   NOTHING 未找到对应的类型和状态时，该函数返回空值
    '------------------------------------------------------------------
    Public Function WKSFindOwnerArray(ByVal sType As Object, ByVal sState As Object) As Object
        Dim i As Object

        ' Walks garrOwner in order, where each entry holds a type at index 0 and a state at index
        ' 1, comparing both case-insensitively. The first matching entry is returned whole. If
        ' nothing matches, the function returns Nothing, the default for an Object result.
        For i = 0 To UBound(garrOwner)
            If UCase(sType) = UCase(garrOwner(i)(0)) And UCase(sState) = UCase(garrOwner(i)(1)) Then
                WKSFindOwnerArray = garrOwner(i)
                Exit For
            End If
        Next
    End Function

    '------------------------------------------------------------------
    '修改文件的所有者
    '------------------------------------------------------------------
    Public Function WKSUpdateOwner(ByVal sObjTable As Object, ByVal sPguid As Object, ByVal sObjGuid As Object, _
                                    ByVal sNewState As Object)
        Dim sql As String
        Dim RetOwner, rs As Object
        Dim sMaxColName As String
        Dim sTaskTable As String
        Dim sTaskGuid As String
        Dim sMaxTable As String

        ' The object's table name serves as the type in the owner lookup.
        RetOwner = WKSFindOwnerArray(sObjTable, sNewState)
        If (RetOwner Is Nothing) Then
            '把所有者改成项目管理员
            sMaxTable = getProjValue(sPguid, "padmin")
        Else
            ' For the queries below, index 2 of the owner entry is used as the table in the FROM
            ' clause and index 3 as the column to read.
            sMaxColName = RetOwner(2)
            sTaskTable = RetOwner(3)
            ' A state listed in no Case, for example "X", leaves sMaxTable empty, so the fallback
            ' after this block assigns the project admin.
            Select Case sNewState
                Case "Z", "N", "Y", "F", "V", "O"
                    '为界结束  退回枚举  销毁枚举 暂停枚举 作废  
                    sMaxTable = getProjValue(sPguid, "padmin")
                Case "W", "L", "G", "C", "S"
                    '总工带审（通过开并电路项目实现）、概预算编制、概预算审核、专业会签、工程报批
                    sql = "select " & sTaskTable & " from " & sMaxColName & " where gguid='" & Replace("" & sObjGuid, "'", "''") & "'"

                    ' The recordset comes back through rs. If no row matches, sMaxTable stays
                    ' empty and falls back to the admin.
                    OpenDbRst("", sql, rs, False)

                    If Not rs.Eof Then
                        sMaxTable = rs(sTaskTable).Value & ""
                    End If
                ' These states take their owner from a related work instead of from the object
                ' itself.
                Case "T", "M", "R", "A"
                    '	任务添加、修改、分模块修改、删除
                    sql = "select tguid from prm_works where mainguid = '" & Replace("" & sObjguid, "'", "''") & "' and state <> 'Y'"
                    ' Only the first row's tguid is used, even if several unfinished works exist.
                    ' If there are none, sTaskGuid stays empty and the next query looks for
                    ' gguid=''.
                    OpenDbRst("", sql, rs, False)

                    If Not rs.Eof Then
                        sTaskGuid = rs("tguid").Value & ""
                    End If

                    ' Reads the owner column for that task. The rs variable is reused, so it now
                    ' points to this new recordset.
                    sql = "select " & sTaskTable & " from " & sMaxColName & " where gguid='" & Replace("" & sTaskGuid, "'", "''") & "'"

                    OpenDbRst("", sql, rs, False)

                    If Not rs.Eof Then
                        sMaxTable = rs(sTaskTable).Value & ""
                    End If
            End Select

        End If

        ' This is the single fallback for every path that produced no owner, including empty
        ' database values.
        If sMaxTable & "" = "" Then
            sMaxTable = getProjValue(sPguid, "padmin")
        End If

        ' Writes the chosen owner into the object's own assignto column. Single quotes in the
        ' values are doubled so they stay inside the SQL literals.
        sql = "update " & sObjTable & _
            " set assignto='" & Replace("" & sMaxTable, "'", "''") & "' where gguid = '" & Replace("" & sObjGuid, "'", "''") & "'"

        ExecuteSQL("", sql)
    End Function


    Public Function WKSChangeReportState(ByVal sObjTable As Object, ByVal sResultTable As Object, ByVal sPguid As Object, ByVal sObjGuid As Object, _
    ByVal sWorkGuid As Object, ByVal sState As Object, ByVal sActionType As Object, _
    ByVal sAction As Object, ByVal sIfContinue As Object, ByVal sActionMemo As Object, _
    ByVal sTag As Object) As Object

        '修改增加对任务状态的更新，只有修改任务状态，方法才返回 true
        WKSChangeReportState = False

        Dim aryAction As Object
        ' Looks up the action definition. Index 3 holds the target state, and indexes 7 and 8 feed
        ' the notify-user lookup.
        aryAction = WKSFindActionArray(sActionType, sAction)

        If Not IsArray(aryAction) Then
            WKSChangeReportState = False
            Exit Function
        End If

        Dim sCurrentState As Object
        Dim sWorkState As Object
        Dim sReportGuid As Object
        Dim rs As Object

        sCurrentState = aryAction(3)
        sReportGuid = WKSGetReportByWork(sObjGuid, sResultTable, sWorkGuid)

        Dim sql As Object
        ' If the work row is missing, sWorkState and sTaskObjGuid remain unset and are passed on
        ' in that form.
        sql = "select state,tguid from prm_works where gguid = '" & Replace("" & sWorkGuid, "'", "''") & "'"
        Dim sTaskObjGuid As Object

        OpenDbRst("", sql, rs, False)

        If Not rs.Eof Then
            sWorkState = rs("state").Value & ""
            sTaskObjGuid = rs("tguid").Value & ""
        End If

        '任务管理统一处理

        '状态设置为加工中
        rs = Nothing

        ' The lock result doubles as the success flag. When it is False, no state, draft or
        ' history change follows.
        WKSChangeReportState = WKSLockObjectReport(sResultTable, sPguid, sReportGuid, sActionType, sAction, sWorkState)

        Dim sTo As Object
        ' Recipients are resolved before the lock result is checked, so this runs even when the
        ' lock fails.
        sTo = WKSGetNotifyUser(sPguid, getLoginInfo("gguid"), sTaskObjGuid, sReportGuid _
         , aryAction(7), aryAction(8))

        If WKSChangeReportState Then

            Select Case sActionType
                Case "REPORT_SUBMIT", "REPORT_MODIFY", "REPORT_EDITP", "REPORT_UNLOCK"
                    ' Editing or unlocking keeps the work at its existing state rather than the
                    ' action's target, and any draft held at that state is cancelled.
                    If sActionType = "REPORT_EDITP" Or sActionType = "REPORT_UNLOCK" Then
                        sCurrentState = sWorkState
                        Call WKSCancelDraftOfObject(sResultTable, sReportGuid, sCurrentState)
                    End If


                    ' With a submit and sIfContinue "Y", the work state is written twice with the
                    ' same value.
                    If sActionType = "REPORT_SUBMIT" Then
                        WKSUpdateState("prm_works", sWorkGuid, sCurrentState)
                    End If

                    ' Only an exact "Y" counts. Any other value saves a draft and sends no message
                    ' or history.
                    If sIfContinue = "Y" Then
                        WKSUpdateState("prm_works", sWorkGuid, sCurrentState)
                        Call WKSCancelDraftOfObject(sResultTable, sReportGuid, sCurrentState)

                        '退件后继续,状态回到原状态

                        Call WKSSendWorkFlowMsg(sPguid, getLoginInfo("gguid"), sTo, sObjTable, sObjGuid, _
                                    sActionType, sAction, "", "", 0)
                        ' History records the move from the work's previous state to
                        ' sCurrentState.
                        Call WKSWriteHistory(sPguid, UCase(sResultTable), _
                                             sObjGuid, sWorkGuid, _
                                             sAction, sWorkState, sCurrentState, sActionMemo)
                    Else
                        '生成草稿
                        Call WKSSaveObjectAsDraft(sResultTable, sReportGuid, sCurrentState)
                    End If
                Case "REPORT_DELETE"
                    ' A delete logs "D" as the new state without changing the work's state.
                    Call WKSWriteHistory(sPguid, UCase(sResultTable), _
                                         sObjGuid, sWorkGuid, _
                                         sAction, sWorkState, "D", sActionMemo)
            End Select

            ' These two calls run for every action type once the lock succeeded, including types
            ' not listed above. The unlock uses the caller's sState, not the action's target
            ' state.
            Call WKSAdjustObjectState(sObjTable, sPguid, sObjGuid, sActionMemo)
            Call WKSUnlockObject(sResultTable, sPguid, sReportGuid, sActionType, sAction, sState)

            WKSChangeReportState = True
        Else
            WKSChangeReportState = False
        End If
    End Function

#End Region
End Class
