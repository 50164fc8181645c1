Imports System.Web
Imports System.Web.UI.WebControls
Imports seldenix.common


''' <summary>
''' Code-behind for the check-record workflow page. It loads one check record and can create or pick
''' a task to assign test work to that record. GetTestList renders the record's existing test work
''' items as table rows.
''' </summary>
Public Class chkr_workflow
    Inherits business.CheckFormSetup

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '注意：以下代码是 Web 窗体设计器所必需的。
        '请不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Comma-separated tiid values of the rows that GetTestList renders as task links. Page_Load
    ''' clears it before any list is built, and GetTestList only appends to it.
    ''' </summary>
    Public sGuidListString
    Public gPguid
    Public gUguid
    Public strSql
    Public objRst
    ''' <summary>
    ''' Priority and severity posted with the assignment form; they are used only when a new task is
    ''' created on confirm.
    ''' </summary>
    Public sPriority, sSeverity

    Public sAction, sChkrGuid, sState, sTasktype
    Public strNoResult
    Public sVname, sPname, Uname, Uname2, btime, sMname
    Public cState, checkresult, checktime
    Public sWorkGuid, mguid
    ''' <summary>
    ''' Task fields are first filled from the posted form so the CONF branch can create a task. When
    ''' the check record has data, they are then overwritten with display defaults taken from that
    ''' record.
    ''' </summary>
    Public sTasktp, sTiidp, sNodeType, sVguid, sTaskname, sTaskphase, sUguid_ms, sUguid_wk, sUguid_cn, sCalType, sDur, sTrace, sTaskMemo, sFlag, sDtbegin, sDtend, sDtbegin_act, sDtend_act, newTaskGuid

    ''' <summary>
    ''' Used only in the CONF branch, to create a new task before test work is assigned to it.
    ''' </summary>
    Public tasklib As New seldenix.business.TaskPage

    Public sFrom
    ''' <summary>
    ''' The chkrcd of the loaded check record, appended to message titles in GetTestList and
    ''' WEGetMessageContent.
    ''' </summary>
    Protected sChkrID As String
    ''' <summary>
    ''' Query values for a single work item; when both wguid and tguid are present, the request is
    ''' forwarded to chkr_test.aspx.
    ''' </summary>
    Public sWAction, sWActionType, sWguid, sTguid As String
    ''' <summary>
    ''' Rebuilt for every row in GetTestList, so after the loop it holds the last row's quick
    ''' action.
    ''' </summary>
    Public sQuickTitleLink As String
    ''' <summary>
    ''' Filled through ByRef arguments by GetWarningAndError at the end of Page_Load.
    ''' </summary>
    Protected outIsControl, outMax_Worktime, outWarning_FinishDate, outError_FinishDate, outWarning_Pduration, outError_Pduration

    ''' <summary>
    ''' Order matters: login check, query parsing and a possible forward, permission check, form
    ''' init, form parsing, the CONF submit, then loading the check record and setting display
    ''' defaults.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()

        'need check login command
        utils.LoginCheck()

        sFrom = Request.QueryString("from")
        sChkrGuid = Request.QueryString("cguid")
        sAction = Request.QueryString("act")

        ' Appending "" turns a missing query value into an empty string, so the fallback to the
        ' last project code can be tested.
        gPguid = Request.QueryString("pguid") & ""
        If gPguid = "" Then
            gPguid = utils.getLastPCd
        End If

        sWguid = Request.QueryString("wguid") & ""
        sTguid = Request.QueryString("tguid") & ""
        sWAction = Request.QueryString("wact")
        sWActionType = Request.QueryString("wacttype")

        ' The wact and wacttype values are passed on under the names act and acttype, which
        ' chkr_test.aspx reads.
        If sWguid <> "" And sTguid <> "" Then
            Response.Redirect("chkr_test.aspx?" & utils.getLastPCdUrl & "&wguid=" & sWguid & "&cguid=" & sChkrGuid & "&act=" & sWAction & "&acttype=" & sWActionType & "&tguid=" & sTguid & "")
        End If

        gUguid = utils.getLoginInfo("gguid")

        ' Checks the chkr_cbrow permission for the project before the check record is read.
        utils.NoPermEnd(gPguid, "chkr_cbrow")

        sGuidListString = ""

        chkr_workflow_init(gPguid, utils.getLoginInfo("gguid"), "form1", "../", Me)

        '得到任务信息
        sTiidp = Request.Form("sltTGuid") & ""
        sDur = Request.Form("txt_dur") & ""
        ' An empty duration is stored as "0", so addTask never receives an empty duration.
        If sDur = "" Then
            sDur = "0"
        End If
        ' A checkbox posts a value only when ticked, so any value means "Y" and absence means "N".
        sTrace = Request.Form("chkTrace") & ""
        If sTrace = "" Then
            sTrace = "N"
        Else
            sTrace = "Y"
        End If
        sTasktype = Request.Form("sel_tasktp") & ""
        sNodeType = Request.Form("optNodeType") & ""
        sVguid = Request.Form("sel_ver") & ""
        sTaskname = Request.Form("txt_name") & ""
        sTaskphase = Request.Form("sel_taskphase") & ""
        sUguid_ms = Request.Form("sel_user_ms") & ""
        sUguid_wk = Request.Form("sel_user_wk") & ""
        sUguid_cn = Request.Form("sel_user_cn") & ""
        sCalType = Request.Form("sel_caltype") & ""
        sDtbegin = Request.Form("txtdtbegin") & ""
        sDtend = Request.Form("txtdtend") & ""
        ' Actual begin and end dates start equal to the planned dates when a task is created here.
        sDtbegin_act = sDtbegin
        sDtend_act = sDtend
        sTaskMemo = Request.Form("ta_memo") & ""
        sDur = Request.Form("txt_dur") & ""
        If sDur = "" Then
            sDur = "0"
        End If
        sTrace = Request.Form("chkTrace") & ""
        If sTrace = "" Then
            sTrace = "N"
        Else
            sTrace = "Y"
        End If

        sPriority = Request.Form("sel_priority") & ""
        sSeverity = Request.Form("sel_severity") & ""

        '已经选择分配新工作，提交分配任务
        If sAction = "CONF" Then
            ' VB string comparison treats a missing sel_task (Nothing) as equal to "", so a
            ' missing field counts as no selection.
            If Request.Form("addnewtask") & "" = "Y" Or Not Request.Form("sel_task") = "" Then
                If Request.Form("addnewtask") & "" = "Y" Then
                    ' The new task is created in state "P", with the logged-in user as creator.
                    newTaskGuid = tasklib.addTask(gPguid, sTiidp, sNodeType, sVguid, sTaskname, sTaskphase, sUguid_ms, sUguid_wk, sUguid_cn, sDur, sCalType, sDtbegin, sDtend, sTrace, sTaskMemo, sTasktype, sDtbegin_act, sDtend_act, "P", gUguid, "0", sPriority, sSeverity)
                Else
                    newTaskGuid = Request.Form("sel_task") & ""
                End If

                ' The returned work guid ties the CHKR work to the report state change on the next
                ' line.
                sWorkGuid = WorkflowLibrary.WKSAssignWork("CHKR", newTaskGuid, sChkrGuid)
                ' Moves the chkr_result for this work into state "P" with action REPORT_SUBMIT and
                ' code "W__P".
                WorkflowLibrary.WKSChangeReportState("chkr", "chkr_result", gPguid, sChkrGuid, sWorkGuid, "P", "REPORT_SUBMIT", "W__P", "Y", "", "")

                utils.WriteLog2("CHKR", ptLOG_C3, 3, sChkrGuid)
            End If

            utils.WriteComment("CHKR", "", sChkrGuid, "", ptLOG_C3, sTaskMemo)
            ' The redirect URL carries no act value, so reloading the resulting page does not
            ' repeat the assignment.
            Response.Redirect("chkr_workflow.aspx?" & utils.getLastPCdUrl & "&cguid=" & sChkrGuid)
            Response.End()
        End If

        ' Single quotes in the guid are doubled so the value stays inside the SQL string literal.
        strSql = "select chkrcd,chkroutline,uguid,btime,mguid,checkuguid,checkresult,checktime,state,vguid,chkrtestdesc,chkrexpectation from chkr where chkr.gguid='" & Replace(sChkrGuid & "", "'", "''") & "'"
        ' A nonzero return is a database failure and EOF means no record; both write a message and
        ' end the response, so the reads below always have a current row.
        If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        ElseIf objRst.EOF Then
            Response.Write("<div align=center><font color=red>")
            Response.Write(utils.getRes("pub_res", "gsMSG_ComNoRecord"))
            Response.Write("</font></div>")
            Response.End()
        End If

        sChkrID = objRst("chkrcd").value.ToString
        mguid = objRst("mguid").value.ToString
        ' The default worker for a new task is the module's utestor value for this project.
        sUguid_wk = utils.getProjModValue(gPguid, mguid, "utestor")

        ' strNoResult stays empty when the recordset is on a row; in that case the record fields
        ' are loaded into the edit form.
        If objRst.EOF Or objRst.BOF Then
            strNoResult = utils.getRes("pub_res", "ptMsgNoResult")
        Else
            editlib.WELoadDataFromRst(objRst)
        End If

        ' Defaults for the new-task form: a test category, the coding phase, the default calendar
        ' and the daily hours from configuration. The current user becomes manager and contact,
        ' and the task name is built from the chkrtest resource and the check code.
        If strNoResult = "" Then
            sTrace = "Y"
            sTasktp = "workcate__TEST"
            sTaskphase = "TPCODING"
            sCalType = "CAL_DEFAULT"
            sVguid = objRst("vguid").Value.ToString & ""
            sDur = utils.getConfigInfo("daily_hpd")
            sState = "P"
            sUguid_ms = utils.getLoginInfo("gguid")
            sUguid_cn = utils.getLoginInfo("gguid")
            sTaskname = utils.SFormat1(utils.getRes("ptest_res", "chkrtest"), objRst("chkrcd").Value.ToString)
            sTaskMemo = objRst("chkroutline").Value.ToString() & ""
        End If

        ' If the record has no version, the project's newest version is used so the limits below
        ' have a version.
        If sVguid & "" = "" Then
            sVguid = utils.GetNewestVersion(gPguid)
        End If

        ' Loads the project and version limits for work time, finish dates and durations into the
        ' out fields.
        utils.GetWarningAndError(gPguid, "", sVguid, "", outIsControl, outMax_Worktime, outWarning_FinishDate, outError_FinishDate, outWarning_Pduration, outError_Pduration)

    End Sub

    ''' <summary>
    ''' Lists work items of type CHKR whose mainguid is this check. The left join keeps a work row
    ''' even if its task is gone. The inner join drops work that has no chkr_result row.
    ''' </summary>
    Public Function GetTestList(ByVal sChkrGuid)
        Dim iCount, iCar_TestCnt
        iCount = 0
        iCar_TestCnt = 0

        Dim objTmpRst, sTmpContent
        Dim strSql
        Dim sMsg, sURL As String
        strSql = "select c.gguid,c.tguid as tiid,c.mainguid as chkrguid,c.state, prm_task.gguidp as gguidp, prm_task.name, prm_task.gguid as tguid,  prm_task.state as tstate,prm_task.testuguid,prm_task.checkuguid,chkr_result.btime as finishdate, chkr_result.lockuguid,chkr_result.locktime,chkr_result.pausestate,chkr_result.testresult, prm_task.pfinishdate,chkr_result.pauseuguid,chkr_result.pausetime,chkr_result.isok " & _
                " from ((prm_works c left join prm_task on c.tguid = prm_task.gguid)  inner join chkr_result on chkr_result.wguid = c.gguid)  where c.mainguid = '" & Replace(sChkrGuid & "", "'", "''") & "' and c.tasktp=" & utils.SqlEncodeUnicode("CHKR") & ""

        ' On a query failure the response ends, so the loop never runs on a missing recordset.
        If db.OpenDbRst("", strSql, objTmpRst, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        If Not objTmpRst.eof Then
            Do While Not objTmpRst.eof
                iCar_TestCnt = 0
                iCar_TestCnt = db.getSQLCount2("", "select count(*) from chkr_result where wguid='" & objTmpRst("gguid").Value.ToString & "'")
                sTmpContent = sTmpContent & "<tr height=""20"">" & vbCrLf
                sTmpContent = sTmpContent & "<td align=""center"">" & vbCrLf
                ' The state icon also reflects lock and pause details from chkr_result.
                sTmpContent = sTmpContent & utils.getStateImgHtml("PWORKSTATE", objTmpRst("state").Value.ToString, objTmpRst("lockuguid").Value.ToString, objTmpRst("locktime").Value.ToString, objTmpRst("pausestate").Value.ToString, objTmpRst("pauseuguid").Value.ToString, objTmpRst("pausetime").Value.ToString) & "</td>" & vbCrLf
                sTmpContent = sTmpContent & "<td title='" & utils.getTaskTitleByArray(utils.getTaskArray(gPguid, objTmpRst("tguid").Value.ToString)) & "'>"
                ' Users without task_tbrow see the task state and name as plain text. Others get a
                ' showdetailplan link with a 1-based index counted over linked rows only. For
                ' example, three linked rows get indexes 1, 2 and 3, and the list becomes "a,b,c".
                If Not utils.getPerm(gPguid, "task_tbrow") Then
                    sTmpContent = sTmpContent & "["
                    sTmpContent = sTmpContent & utils.getCollInfo("pTASKSTATE", objTmpRst("tstate").Value.ToString & "", "")
                    sTmpContent = sTmpContent & "]"
                    sTmpContent = sTmpContent & utils.HtmlEncode(objTmpRst("name").Value.ToString)
                Else
                    sTmpContent = sTmpContent & "	<a href=""javascript:showdetailplan(" & (iCount + 1) & ", '" & objTmpRst("tguid").Value.ToString & "');"" alt=" & utils.getRes("plan_res", "ptMsgViewDetail") & ">" & vbCrLf
                    sTmpContent = sTmpContent & "["
                    sTmpContent = sTmpContent & utils.getCollInfo("pTASKSTATE", objTmpRst("tstate").Value.ToString & "", "")
                    sTmpContent = sTmpContent & "]"
                    sTmpContent = sTmpContent & utils.GetBrief(utils.HtmlEncode(objTmpRst("name").Value.ToString), 50) & "</a>" & vbCrLf
                    If sGuidListString <> "" Then
                        sGuidListString = sGuidListString & ","
                    End If
                    sGuidListString = sGuidListString & objTmpRst("tiid").Value.ToString

                    iCount = iCount + 1
                End If
                sTmpContent = sTmpContent & "</td>" & vbCrLf


                sMsg = utils.getRes("chk_res", "MSGCHK") & sChkrID
                ' The detail URL is URL-encoded because it travels as a quoted argument to
                ' SendMsg.
                sURL = Server.UrlEncode("pprm/chkr_detail_frame.aspx?lastpcd=" & gPguid & "&cguid=" & sChkrGuid)
                sTmpContent = sTmpContent & "<td align=center><a href='#' onclick=""javascript:SendMsg('" & objTmpRst("testuguid").Value.ToString & "','" & sMsg & "','" & sURL & "');"">" & utils.getUserValue(objTmpRst("testuguid").Value.ToString, "uname") & "</a></td>" & vbCrLf
                sTmpContent = sTmpContent & "<td align=center><a href='#' onclick=""javascript:SendMsg('" & objTmpRst("checkuguid").Value.ToString & "','" & sMsg & "','" & sURL & "');"">" & utils.getUserValue(objTmpRst("checkuguid").Value.ToString, "uname") & "</a></td>" & vbCrLf

                sTmpContent = sTmpContent & "<td align=center>" & utils.FmtTime2(objTmpRst("pfinishdate").Value.ToString) & "</td>" & vbCrLf
                sTmpContent = sTmpContent & "<td title='" & utils.HtmlEncode(objTmpRst("testresult").Value.ToString) & "'>" & utils.GetBrief(utils.HtmlEncode(objTmpRst("testresult").Value.ToString), 20) & "&nbsp;"
                sTmpContent = sTmpContent & "</td>" & vbCrLf
                sTmpContent = sTmpContent & "<td align=center>"
                ' A finish date is shown only for work in state "Y"; otherwise the cell shows "-".
                If objTmpRst("state").Value.ToString = "Y" Then
                    sTmpContent = sTmpContent & utils.FmtTime2(objTmpRst("finishdate").Value.ToString) & "</td>" & vbCrLf
                Else
                    sTmpContent = sTmpContent & "-" & "</td>" & vbCrLf
                End If

                sTmpContent = sTmpContent & "<td align=center>"
                ' isok: empty shows no icon, "Y" in any case shows the yes icon, and any other
                ' value shows the no icon.
                If objTmpRst("isok").Value.ToString & "" = "" Then
                    sTmpContent = sTmpContent & ""
                ElseIf UCase(objTmpRst("isok").Value.ToString & "") = "Y" Then
                    sTmpContent = sTmpContent & "<img src='../images/test_yes.gif' title=""" & utils.getRes("pdaily_res", "pd_ifconfirm") & """>"
                Else
                    sTmpContent = sTmpContent & "<img src='../images/test_no.gif' title=""" & utils.getRes("plan_res", "ptTASK_LIST5") & """>"
                End If
                sTmpContent = sTmpContent & "&nbsp;</td>"

                sTmpContent = sTmpContent & "	<td  align=middle nowrap>" & vbCrLf
                sTmpContent = sTmpContent & "<a href=""chkr_test.aspx?" & utils.getLastPCdUrl & "&wguid=" & objTmpRst("gguid").Value.ToString & "&cguid=" & objTmpRst("chkrguid").Value.ToString & "&tguid=" & objTmpRst("tguid").Value.ToString & """>" & ptHIS_ACT & "</a>"
                sTmpContent = sTmpContent & "	</td>" & vbCrLf

                ' Work in state P or W gets a submit link when the current user is its tester.
                ' Work in state N gets a modify link when the current user is its checker. Every
                ' other row shows "-".
                If (objTmpRst("state").Value.ToString = "P" Or objTmpRst("state").Value.ToString = "W") And objTmpRst("testuguid").Value.ToString = utils.getLoginInfo("gguid") Then
                    sQuickTitleLink = "<a href=""chkr_test.aspx?" & utils.getLastPCdUrl & "&wguid=" & objTmpRst("gguid").Value.ToString & "&cguid=" & objTmpRst("chkrguid").Value.ToString & "&tguid=" & objTmpRst("tguid").Value.ToString & "&state=" & objTmpRst("state").Value.ToString & "&acttype=REPORT_SUBMIT&act=W_P_N"">" & utils.getRes("infolist_res", "REPORT_ACTION_W_P_N") & "</a>"
                ElseIf objTmpRst("state").Value.ToString = "N" And objTmpRst("checkuguid").Value.ToString = utils.getLoginInfo("gguid") Then
                    sQuickTitleLink = "<a href=""chkr_test.aspx?" & utils.getLastPCdUrl & "&wguid=" & objTmpRst("gguid").Value.ToString & "&cguid=" & objTmpRst("chkrguid").Value.ToString & "&tguid=" & objTmpRst("tguid").Value.ToString & "&state=N&acttype=REPORT_MODIFY&act=W_N_Y"">" & utils.getRes("infolist_res", "BUGRACTION_B_N_Y") & "</a>"
                Else
                    sQuickTitleLink = "-"
                End If
                sTmpContent = sTmpContent & "<td align=""center"">" & sQuickTitleLink & "</td>" & vbCrLf

                sTmpContent = sTmpContent & "</tr>" & vbCrLf

                objTmpRst.movenext
            Loop

        Else
            ' With no work items, a single row spanning 10 columns shows the no-result message.
            sTmpContent = sTmpContent & "<tr height=""20"">" & vbCrLf
            sTmpContent = sTmpContent & "<td align=""center"" colspan=10>" & vbCrLf
            sTmpContent = sTmpContent & utils.getRes("pub_res", "ptMsgNoResult") & "</td>" & vbCrLf
            sTmpContent = sTmpContent & "</tr>" & vbCrLf
        End If

        GetTestList = sTmpContent

        objTmpRst = Nothing

    End Function

    ''' <summary>
    ''' Sets the message title and detail URL for the recipient field named by sName, compared
    ''' case-insensitively. Other names leave the ByRef arguments unchanged, sContent is never
    ''' assigned, and no return value is set.
    ''' </summary>
    Public Function WEGetMessageContent(ByVal sName, ByRef sTitle, ByRef sContent, ByRef sURL)

        Select Case LCase(sName)

            Case "uguid"
                '分配人
                sTitle = utils.getRes("chk_res", "MSGCHK") & sChkrID
                ' Both recipients get the same title and URL; the check guid and project code are
                ' URL-encoded.
                sURL = "pprm/chkr_detail_frame.aspx?cguid=" & utils.SUrlEnc(sChkrGuid) & "&lastpcd=" & utils.SUrlEnc(gPguid)

            Case "checkuguid"
                '验收人
                sTitle = utils.getRes("chk_res", "MSGCHK") & sChkrID
                sURL = "pprm/chkr_detail_frame.aspx?cguid=" & utils.SUrlEnc(sChkrGuid) & "&lastpcd=" & utils.SUrlEnc(gPguid)

        End Select

    End Function

End Class
