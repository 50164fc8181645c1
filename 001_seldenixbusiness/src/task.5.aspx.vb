' Sends localized notifications about a newly added or edited plan task to the people assigned to
' it. SendPlanMsg reads the task's name, version and three assignee ids (tester, responsible
' person, checker) from prm_task, then handles each assignee in turn. Each message gets a subject,
' an HTML body and a shared link, and is passed to utils.TaskNotify. Assignees are deduplicated in
' a fixed order, so someone holding several roles gets one message.
Imports seldenix.common

Partial Public Class TaskPage
    Inherits System.Web.UI.Page

    '计划  发送消息
    Public Function SendPlanMsg(ByVal sPGuid, ByVal sTaskGuid, ByVal sUguid, ByVal bNew)
        ' sPGuid is the project, sTaskGuid the task, sUguid the acting user (the sender) and bNew
        ' picks "added" over "changed" wording. The function sets no return value.
        Dim sCmd

        Dim rs
        Dim sTaskName, sTestuguid, sMasteruguid, sVGuid, sCheckuguid
        ' Single quotes in the task id are doubled before it is placed in the SQL literal.
        sCmd = "SELECT name,vguid,testuguid,masteruguid,checkuguid FROM prm_task WHERE gguid='" & Replace(sTaskGuid & "", "'", "''") & "'"

        Database.OpenDbRst("", sCmd, rs, False)
        ' Only the first matching row is read. If no row exists the five variables stay unset, the
        ' empty checks below treat them as empty, and no notification is sent.
        If Not rs.Eof Then
            ' Appending "" turns a database null into an empty string, so a null assignee column
            ' counts as "no assignee".
            sTaskName = rs("name").Value & ""
            sVGuid = rs("vguid").Value & ""
            sTestuguid = rs("testuguid").Value & ""
            sMasteruguid = rs("masteruguid").Value & ""
            sCheckuguid = rs("checkuguid").Value & ""
        End If
        ' The recordset is closed before the notification calls, so it is not held open while they
        ' run.
        rs.close()
        rs = Nothing

        Dim sLnk
        ' The link is built once and shared by all three recipients.
        sLnk = "pprm/plan_detail_frame.aspx?" & utils.getLastPCdUrl() & "&tiid=" & sTaskGuid

        '通知 测试人员
        If sTestuguid <> "" Then
            Dim sMail As Object = ""
            ' Each recipient's own default language drives every resource lookup for their
            ' message.
            Dim sLang = utils.getUserValue(sTestuguid, "deflang")

            '判断是否给自己发消息
            If (utils.getConfigInfo("msg_notifyself") & "" = "Y") Or (sTestuguid <> sUguid) Then

                Dim sSub
                Dim sAct

                ' bNew selects both the subject template (its $UNAME$ placeholder gets the acting
                ' user's name) and the action code passed to TaskNotify.
                If bNew Then
                    sSub = Replace(utils.getRes("plan_res", "user_add_task", sLang), "$UNAME$", utils.getUserValue(sUguid, "uname"))
                    sAct = "PLAN_ADD"
                Else
                    sSub = Replace(utils.getRes("plan_res", "user_edit_task", sLang), "$UNAME$", utils.getUserValue(sUguid, "uname"))
                    sAct = "PLAN_CHANGE"
                End If

                ' Each body line is a localized label, a localized colon and an HTML-encoded
                ' value, ended with <br>. Names come from the stored user and version ids, so an
                ' empty id yields an empty value.
                sMail = sMail & utils.getRes("ptest_res", "ptPROJ_NAME", sLang) & utils.getRes("pub_res", "gsColonTip", sLang) & Server.HtmlEncode(utils.getProjValue(sPGuid, "pname") & "") & "<br>"
                sMail = sMail & utils.getRes("plan_res", "ptTASK_NAME", sLang) & utils.getRes("pub_res", "gsColonTip", sLang) & Server.HtmlEncode(sTaskName & "") & "<br>"
                sMail = sMail & utils.getRes("plan_res", "ptTaskVersion", sLang) & utils.getRes("pub_res", "gsColonTip", sLang) & Server.HtmlEncode(utils.getProjVerValue(sPGuid, sVGuid, "pvname") & "") & "<br>"
                sMail = sMail & utils.getRes("plan_res", "ptTASK_LIST_WORK_MAN", sLang) & utils.getRes("pub_res", "gsColonTip", sLang) & Server.HtmlEncode(utils.getUserValue(sTestuguid, "uname") & "") & "<br>"
                sMail = sMail & utils.getRes("plan_res", "ptTASK_ACT_MAN", sLang) & utils.getRes("pub_res", "gsColonTip", sLang) & Server.HtmlEncode(utils.getUserValue(sMasteruguid, "uname") & "") & "<br>"
                sMail = sMail & utils.getRes("plan_res", "ptTASK_CONF_MAN", sLang) & utils.getRes("pub_res", "gsColonTip", sLang) & Server.HtmlEncode(utils.getUserValue(sCheckuguid, "uname") & "") & "<br>"

                ' The final subject reads "project name==>template text", then a colon and the
                ' task name. Unlike the body, these values are not HTML-encoded.
                sSub = utils.getProjValue(sPGuid, "pname") & "==>" & sSub & utils.getRes("pub_res", "gsColonTip", sLang) & sTaskName

                ' The acting user is passed as sender and the tester as recipient.
                utils.TaskNotify(sPGuid, sUguid, sTestuguid, sAct, sSub, sMail, sLnk)
            End If
        End If

        '责任人
        If sMasteruguid <> "" Then
            ' The responsible person gets the same message as the tester, built in their own
            ' language.
            Dim sMail As Object = ""
            Dim sLang = utils.getUserValue(sMasteruguid, "deflang")
            '判断是否给自己发消息
            If (utils.getConfigInfo("msg_notifyself") & "" = "Y") Or (sMasteruguid <> sUguid) Then
                '已经通知了的人员就不重复通知
                If sMasteruguid <> sTestuguid Then
                    Dim sSub
                    Dim sAct

                    If bNew Then
                        sSub = Replace(utils.getRes("plan_res", "user_add_task", sLang), "$UNAME$", utils.getUserValue(sUguid, "uname"))
                        sAct = "PLAN_ADD"
                    Else
                        sSub = Replace(utils.getRes("plan_res", "user_edit_task", sLang), "$UNAME$", utils.getUserValue(sUguid, "uname"))
                        sAct = "PLAN_CHANGE"
                    End If

                    sMail = sMail & utils.getRes("ptest_res", "ptPROJ_NAME", sLang) & utils.getRes("pub_res", "gsColonTip", sLang) & Server.HtmlEncode(utils.getProjValue(sPGuid, "pname") & "") & "<br>"
                    sMail = sMail & utils.getRes("plan_res", "ptTASK_NAME", sLang) & utils.getRes("pub_res", "gsColonTip", sLang) & Server.HtmlEncode(sTaskName & "") & "<br>"
                    sMail = sMail & utils.getRes("plan_res", "ptTaskVersion", sLang) & utils.getRes("pub_res", "gsColonTip", sLang) & Server.HtmlEncode(utils.getProjVerValue(sPGuid, sVGuid, "pvname") & "") & "<br>"
                    sMail = sMail & utils.getRes("plan_res", "ptTASK_LIST_WORK_MAN", sLang) & utils.getRes("pub_res", "gsColonTip", sLang) & Server.HtmlEncode(utils.getUserValue(sTestuguid, "uname") & "") & "<br>"
                    sMail = sMail & utils.getRes("plan_res", "ptTASK_ACT_MAN", sLang) & utils.getRes("pub_res", "gsColonTip", sLang) & Server.HtmlEncode(utils.getUserValue(sMasteruguid, "uname") & "") & "<br>"
                    sMail = sMail & utils.getRes("plan_res", "ptTASK_CONF_MAN", sLang) & utils.getRes("pub_res", "gsColonTip", sLang) & Server.HtmlEncode(utils.getUserValue(sCheckuguid, "uname") & "") & "<br>"

                    ' The subject is built as in the tester block.
                    sSub = utils.getProjValue(sPGuid, "pname") & "==>" & sSub & utils.getRes("pub_res", "gsColonTip", sLang) & sTaskName

                    utils.TaskNotify(sPGuid, sUguid, sMasteruguid, sAct, sSub, sMail, sLnk)
                End If
            End If
        End If

        '检查人
        If sCheckuguid <> "" Then
            Dim sMail As Object = ""
            ' The checker gets the same message, built in their own language.
            Dim sLang = utils.getUserValue(sCheckuguid, "deflang")

            '判断是否给自己发消息
            If (utils.getConfigInfo("msg_notifyself") & "" = "Y") Or (sCheckuguid <> sUguid) Then

                '已经通知了的人员就不重复通知
                If sCheckuguid <> sTestuguid And sCheckuguid <> sMasteruguid Then
                    Dim sSub
                    Dim sAct

                    If bNew Then
                        sSub = Replace(utils.getRes("plan_res", "user_add_task", sLang), "$UNAME$", utils.getUserValue(sUguid, "uname"))
                        sAct = "PLAN_ADD"
                    Else
                        sSub = Replace(utils.getRes("plan_res", "user_edit_task", sLang), "$UNAME$", utils.getUserValue(sUguid, "uname"))
                        sAct = "PLAN_CHANGE"
                    End If

                    sMail = sMail & utils.getRes("ptest_res", "ptPROJ_NAME", sLang) & utils.getRes("pub_res", "gsColonTip", sLang) & Server.HtmlEncode(utils.getProjValue(sPGuid, "pname") & "") & "<br>"
                    sMail = sMail & utils.getRes("plan_res", "ptTASK_NAME", sLang) & utils.getRes("pub_res", "gsColonTip", sLang) & Server.HtmlEncode(sTaskName & "") & "<br>"
                    sMail = sMail & utils.getRes("plan_res", "ptTaskVersion", sLang) & utils.getRes("pub_res", "gsColonTip", sLang) & Server.HtmlEncode(utils.getProjVerValue(sPGuid, sVGuid, "pvname") & "") & "<br>"
                    sMail = sMail & utils.getRes("plan_res", "ptTASK_LIST_WORK_MAN", sLang) & utils.getRes("pub_res", "gsColonTip", sLang) & Server.HtmlEncode(utils.getUserValue(sTestuguid, "uname") & "") & "<br>"
                    sMail = sMail & utils.getRes("plan_res", "ptTASK_ACT_MAN", sLang) & utils.getRes("pub_res", "gsColonTip", sLang) & Server.HtmlEncode(utils.getUserValue(sMasteruguid, "uname") & "") & "<br>"
                    sMail = sMail & utils.getRes("plan_res", "ptTASK_CONF_MAN", sLang) & utils.getRes("pub_res", "gsColonTip", sLang) & Server.HtmlEncode(utils.getUserValue(sCheckuguid, "uname") & "") & "<br>"

                    sSub = utils.getProjValue(sPGuid, "pname") & "==>" & sSub & utils.getRes("pub_res", "gsColonTip", sLang) & sTaskName

                    ' Last send, with the checker as recipient.
                    utils.TaskNotify(sPGuid, sUguid, sCheckuguid, sAct, sSub, sMail, sLnk)
                End If

            End If
        End If

    End Function

End Class
