' Keeps workflow records (projects, estimates, requirement, check and bug records) in step with
' their work items and notifies users about comments. SendCommentNotifyMsg gathers recipient user
' ids from project admins, project members or confirm-permission holders plus a caller list,
' removes duplicates and hands them to WKSSendWorkFlowMsg under the table name with a _C suffix.
' WKSAdjustObjectState derives a state letter from the object's prm_works rows. It then runs a
' MODIFY change through WKSFindAction and WKSChangeState, or calls WKSUpdateOwner when the state
' is unchanged. setBugrWillDate pushes a bug's expected date out to its task's planned finish.
Imports System.Data.OleDb
Imports System.Security.Cryptography


Partial Public Class WorkflowPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' DefUser set to Y adds the default recipients for the object type, and sValueList2 is an
    ''' extra comma-separated user list. Every id is appended with a trailing comma, so the dedupe
    ''' loop and the final trim can rely on that shape.
    ''' </summary>
    Function SendCommentNotifyMsg(sObjTable, sPguid, sObjGuid, sActionType, sAction, DefUser, sValueList2, sTitle, sComment, AttCount)

        Dim rst, ii, i, n, aCode, sSQL
        Dim mUsers As String
        Const varItem As String = ","

        ii = 1
        n = ""
        aCode = ""
        mUsers = ""
        If DefUser = "Y" Then
            Select Case sObjTable
                Case "PROJ", "ESTIMATE", "PROJ_STATE"

                    sSQL = "SELECT padmin,sadmin FROM sys_project WHERE gguid=" & utils.SqlEncode(sPguid) & ""
                    Database.OpenDbRst("", sSQL, rst, False)
                    Do While Not rst.Eof

                        ' padmin is appended even when empty, while sadmin is only added when it
                        ' has a value.
                        mUsers = mUsers & rst.Fields("padmin").Value.ToString() & ","

                        If rst.Fields("sadmin").Value.ToString() <> "" Then
                            mUsers = mUsers & rst.Fields("sadmin").Value.ToString() & ","
                        End If


                        rst.MoveNext()
                    Loop

                    'PMEMBER
                    If sObjTable = "PROJ" Then
                        rst.close()
                        ' Only PROJ adds project members, and only those marked isvalid='Y';
                        ' ESTIMATE and PROJ_STATE notify the administrators alone.
                        sSQL = "Select uguid from sys_pmember where pguid=" & utils.SqlEncode(sPguid) & " and isvalid='Y'" 'project menber
                        Database.OpenDbRst("", sSQL, rst, False)
                        Do While Not rst.Eof
                            mUsers = mUsers & rst.Fields("uguid").Value.ToString() & ","
                            rst.MoveNext()
                        Loop
                    End If

                    rst.close()
                    rst = Nothing


                Case "REQR", "CHKR", "BUGR"
                    ' The permission id is the table name, an underscore, its first letter in
                    ' lower case and 'confirm'. For example, BUGR gives BUGR_bconfirm, so only
                    ' users allowed to confirm that record type are added.
                    sSQL = "SELECT uguid FROM sys_permission WHERE funcid='" & sObjTable & "_" & sObjTable.SubString(0, 1).ToLower & "confirm' and pguid=" & utils.SqlEncodeUnicode(sPguid)
                    Database.OpenDbRst("", sSQL, rst, False)
                    Do While Not rst.Eof

                        mUsers = mUsers & rst.Fields("uguid").Value.ToString() & ","
                        rst.MoveNext()
                    Loop
                    rst.close()
                    rst = Nothing

            End Select
        End If


        If sValueList2 <> "" Then

            mUsers = mUsers + sValueList2


            ' Walks the comma-terminated items: i is the start of an item and ii is its closing
            ' comma. Setting i = ii lets Next move to the first character of the following item.
            ' The upper bound is fixed when the loop starts.
            For i = 1 To Len(mUsers) - 1
                ii = i
                ii = InStr(ii, mUsers, varItem)
                ' n keeps its trailing comma and is kept only if the same text does not occur
                ' again after this item, so the last copy survives. Example: 'a,b,a,' skips the
                ' first 'a,' (found again at 5), then keeps 'b,' and 'a,', giving 'b,a,'.
                n = Mid(mUsers, i, ii - i + 1)

                '检查是否重复
                If InStr(ii, mUsers, n) = 0 Then
                    aCode = aCode + n
                End If
                i = ii
            Next

            ' Deduplication only runs when a caller list was supplied; default recipients alone
            ' are sent as collected.
            mUsers = aCode
        End If
        ' When not empty, mUsers ends with a comma here; the last character is dropped before
        ' splitting into recipients.
        If Len(mUsers) > 0 Then
            mUsers = Left(mUsers, Len(mUsers) - 1)
        End If
        Dim toMsg
        toMsg = Split(mUsers, ",")

        '相应表取到消息定制（发送）消息定制用户
        Select Case sObjTable
            ' Other table names pass through unchanged.
            Case "PROJ"
                sObjTable = "PROJ_C"
            Case "ESTIMATE"
                sObjTable = "ESTIMATE_C"
            Case "PROJ_STATE"
                sObjTable = "PROJ_STATE_C"
            Case "REQR"
                sObjTable = "REQR_C"
            Case "CHKR"
                sObjTable = "CHKR_C"
            Case "BUGR"
                sObjTable = "BUGR_C"

        End Select

        ' The current login's gguid is passed as the sender.
        Call WKSSendWorkFlowMsg(sPguid, utils.getLoginInfo("gguid"), toMsg, sObjTable, sObjGuid, sActionType, sAction, sTitle, sComment, AttCount)


    End Function

    ''' <summary>
    ''' Returns the derived state letter. Tables other than BUGR, CHKR and REQR get an empty string
    ''' and are left untouched.
    ''' </summary>
    Function WKSAdjustObjectState(ByVal sObjTable, ByVal sPGuid, ByVal sObjGuid, ByVal sActionMemo)
        WKSAdjustObjectState = ""

        Dim rst, sSQL
        Dim mDefAct, sSystemState, sUserState

        Select Case UCase(sObjTable)
            Case "BUGR"
                ' With no BUGRR or BUGRT work the state is Y. Otherwise any unfinished BUGRR gives
                ' M before BUGRT is checked, any unfinished BUGRT gives R, and all work finished
                ' gives V.
                sSQL = "select count(*) from prm_works  where (tasktp=" & utils.SqlEncodeUnicode("BUGRR") & " or tasktp=" & utils.SqlEncodeUnicode("BUGRT") & ") and mainguid=" & utils.SqlEncode(sObjGuid)
                If Database.getSQLCount2("", sSQL) = 0 Then
                    sUserState = "Y"
                Else

                    sSQL = "select count(*) from prm_works where mainguid =" & utils.SqlEncode(sObjGuid) & " and tasktp=" & utils.SqlEncodeUnicode("BUGRR") & " and state<>'Y'"
                    If Database.getSQLCount2("", sSQL) > 0 Then
                        sUserState = "M"
                    Else
                        sSQL = "select count(*) from prm_works where mainguid =" & utils.SqlEncode(sObjGuid) & " and tasktp=" & utils.SqlEncodeUnicode("BUGRT") & " and state<>'Y'"
                        If Database.getSQLCount2("", sSQL) > 0 Then
                            sUserState = "R"
                        Else
                            sUserState = "V"
                        End If
                    End If
                End If
            Case "CHKR"

                ' CHKR and REQR follow the same pattern with a single task type: no work gives Y,
                ' and any work not in state Y gives T for CHKR or A for REQR. When all work is
                ' finished the state is V.
                sSQL = "select count(*) from prm_works where mainguid =" & utils.SqlEncode(sObjGuid) & " and tasktp=" & utils.SqlEncodeUnicode("CHKR") & ""
                If Database.getSQLCount2("", sSQL) = 0 Then
                    sUserState = "Y"
                Else

                    sSQL = "select count(*) from prm_works where mainguid =" & utils.SqlEncode(sObjGuid) & " and tasktp=" & utils.SqlEncodeUnicode("CHKR") & " and state<>'Y'"
                    If Database.getSQLCount2("", sSQL) > 0 Then
                        sUserState = "T"
                    Else
                        sUserState = "V"
                    End If
                End If

            Case "REQR"

                sSQL = "select count(*) from prm_works where mainguid =" & utils.SqlEncode(sObjGuid) & " and tasktp=" & utils.SqlEncodeUnicode("REQR") & ""
                If Database.getSQLCount2("", sSQL) = 0 Then
                    sUserState = "Y"
                Else

                    sSQL = "select count(*) from prm_works where mainguid =" & utils.SqlEncode(sObjGuid) & " and tasktp=" & utils.SqlEncodeUnicode("REQR") & " and state<>'Y'"
                    If Database.getSQLCount2("", sSQL) > 0 Then
                        sUserState = "A"
                    Else
                        sUserState = "V"
                    End If
                End If

            Case Else
                Exit Function

        End Select



        ' The table name is used as passed, while the case match above was on its upper-case form.
        ' A missing row leaves the stored state empty, which always differs from the derived
        ' letter.
        sSQL = "select state from " & sObjTable & " where gguid=" & utils.SqlEncode(sObjGuid)
        Database.OpenDbRst("", sSQL, rst, False)
        If Not rst.Eof Then
            sSystemState = rst("state").Value.ToString() & ""
        Else
            sSystemState = ""
        End If

        rst.close()
        rst = Nothing

        '检测是否变更
        If sSystemState <> sUserState Then
            '系统状态与用户状态不相同状态发生改变
            mDefAct = WKSFindAction("MODIFY", sSystemState, sUserState)

            ' If no MODIFY action is defined for this transition nothing is written, yet the
            ' derived state is still returned.
            If mDefAct <> "" Then
                Call WKSChangeState(sObjTable, sPGuid, sObjGuid, sUserState, "MODIFY", mDefAct, "Y", sActionMemo, "")
            End If
        Else
            '写入实际执行人
            Call WKSUpdateOwner(sObjTable, sPGuid, sObjGuid, sUserState)
        End If

        WKSAdjustObjectState = sUserState

    End Function

    ''' <summary>
    ''' Sets the bug's willdate to the task's planned finish when willdate is empty or earlier, so
    ''' it only ever moves later. An empty pfinishdate changes nothing.
    ''' </summary>
    Function setBugrWillDate(sTGuid, sObjGuid)
        Dim pFinishDate, bugr_willDate
        Dim rst, sSQL
        sSQL = "select pfinishdate from prm_task where gguid=" & utils.SqlEncode(sTGuid)
        Database.OpenDbRst("", sSQL, rst, False)
        pFinishDate = rst("pfinishdate").Value
        rst.close()
        rst = Nothing
        If pFinishDate.ToString <> "" Then
            sSQL = "select willdate from bugr where gguid=" & utils.SqlEncode(sObjGuid)
            Database.OpenDbRst("", sSQL, rst, False)
            bugr_willDate = rst("willdate").Value
            rst.close()
            rst = Nothing
            If bugr_willDate.ToString = "" Then  '判断bugr当前的willdate是否为空
                sSQL = "update bugr set willdate=" & utils.SDateTimeEnc(pFinishDate.ToString) & " where gguid=" & utils.SqlEncode(sObjGuid)
                Database.ExecuteSQL("", sSQL)
            Else   ' 不为空 判断pFinishDate与bugr_willDate大小
                ' A pfinishdate equal to or before the current willdate leaves the bug as it is.
                If pFinishDate > bugr_willDate Then '任务完毕时间大于willdate 重置willdate为pFinishDate
                    sSQL = "update bugr set willdate=" & utils.SDateTimeEnc(pFinishDate.ToString) & " where gguid=" & utils.SqlEncode(sObjGuid)
                    Database.ExecuteSQL("", sSQL)

                End If
            End If
        End If

    End Function


End Class
