Imports seldenix.common
Imports seldenix.common.app
Imports seldenix.common.db

Imports seldenix.business


Public Class bugr_workflow
    Inherits seldenix.business.bugr

    ''' <summary>
    ''' Comma-separated list of task ids. Page_Load resets it to empty, and GetTestList appends one
    ''' id for each row it renders as a detail link. For example, after tasks T1 and T2 it holds
    ''' "T1,T2".
    ''' </summary>
    Public sGuidListString
    ''' <summary>
    ''' These untyped page-level fields hold values that Page_Load reads from the query string, the
    ''' form and the bug record, so that GetTestList and the page markup can use them after loading.
    ''' </summary>
    Public gPguid, gUguid, strSql, objRst, sPriority, sSeverity, sAction, sBugrGuid, sState, mguid, strNoResult
    Public sVname, sPname, Uname, Uname2, btime, sMname, cState, checkresult, checktime
    ''' <summary>
    ''' i counts the detail links rendered so far. Page_Load sets it to 0, and GetTestList
    ''' increments it only for rows shown as links, so link numbering follows render order.
    ''' </summary>
    Public sWorkGuid, sTasktype, i, sTiidp
    Public sNodeType, sVguid, sTaskname, sTaskphase, sTasktp, sUguid_ms, sUguid_wk, suguid_wk0, sUguid_cn, sCalType, sDur, sTrace, sTaskMemo, sFlag
    Public sDtbegin, sDtend, sDtbegin_act, sDtend_act, newTaskGuid, sTaskname2, sFrom
    ''' <summary>
    ''' Holds the bug code from the bugr row. Page_Load sets it, and GetTestList and
    ''' WEGetMessageContent use it to build message titles, so those two only give full titles after
    ''' Page_Load has loaded the record.
    ''' </summary>
    Protected msgBugCd As String
    ''' <summary>
    ''' Read from the query parameters wact and wacttype. When a work id and a task id are both
    ''' present, Page_Load forwards them as act and acttype to the quick-link page.
    ''' </summary>
    Public sWAction As String
    Public sWActionType As String
    Public sWguid As String
    Public sTguid As String
    Public sWtype As String
    ''' <summary>
    ''' The page that work links target. It is bugr_debug.aspx when wtype is "BUGRR" and
    ''' bugr_test.aspx for any other value, including an empty one.
    ''' </summary>
    Public sQuickLink As String
    ''' <summary>
    ''' HTML for the action cell of the row GetTestList is currently writing. It is overwritten on
    ''' every row.
    ''' </summary>
    Public sQuickTitleLink As String

    ''' <summary>
    ''' Output arguments that utils.GetWarningAndError fills at the end of Page_Load for the chosen
    ''' project version.
    ''' </summary>
    Protected outIsControl, outMax_Worktime, outWarning_FinishDate, outError_FinishDate, outWarning_Pduration, _
        outError_Pduration

    ''' <summary>
    ''' Task helper that Page_Load uses only in the CONF branch, to create a new task from the
    ''' posted fields.
    ''' </summary>
    Public tasklib As New seldenix.business.TaskPage

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: 该调用是 ASP.NET Web 窗体设计器所必需的。
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Steps run in order: header and login check, query values, an optional redirect to the work
    ''' page, a permission check, form initialisation, posted task fields, an optional save followed
    ''' by a redirect, loading the bug record, task defaults and workload limits.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The login check comes before any use of utils.getLoginInfo below.
        utils.WriteAspHeader()
        utils.LoginCheck()

        '新建任务入口Y,退回时保存了哪里来的
        sFrom = Request.QueryString("from")

        i = 0

        '进入通知模版
        sBugrGuid = Request.QueryString("bguid")
        sAction = Request.QueryString("act")

        ' Prefixing "" turns a missing query value into an empty string, so the comparison works.
        ' When pguid is absent, the project falls back to utils.getLastPCd.
        gPguid = "" & Request.QueryString("pguid")
        If gPguid = "" Then
            gPguid = utils.getLastPCd
        End If

        sWguid = "" & Request.QueryString("wguid")
        sTguid = "" & Request.QueryString("tguid")
        sWAction = "" & Request.QueryString("wact")
        sWActionType = "" & Request.QueryString("wacttype")
        sWtype = "" & Request.QueryString("wtype")

        ' Example: wtype=BUGRR gives bugr_debug.aspx. wtype=BUGRT or no wtype gives
        ' bugr_test.aspx.
        If sWtype = "BUGRR" Then
            sQuickLink = "bugr_debug.aspx"
        Else
            sQuickLink = "bugr_test.aspx"
        End If


        ' With both wguid and tguid set, the page does not render. It forwards to the work page
        ' and renames wact to act and wacttype to acttype. For example, wguid=W1&tguid=T1&wact=X
        ' leads to ...&wguid=W1&bguid=...&act=X&acttype=&tguid=T1.
        If sWguid <> "" And sTguid <> "" Then
            Response.Redirect(sQuickLink & "?" & utils.getLastPCdUrl & "&wguid=" & sWguid & "&bguid=" & sBugrGuid & "&act=" & sWAction & "&acttype=" & sWActionType & "&tguid=" & sTguid & "")
        End If

        gUguid = utils.getLoginInfo("gguid")

        ' The project's bugr_bbrow permission is checked before the inherited form is initialised.
        utils.NoPermEnd(gPguid, "bugr_bbrow")

        sGuidListString = ""

        ' Initialises the inherited workflow form. It passes the project, the current user, the
        ' form name "form1", the relative path "../" and this page.
        Me.bugr_workflow_init(gPguid, utils.getLoginInfo("gguid"), "form1", "../", Me)


        '从reg中单独获得的字段
        sTiidp = "" & Request.Form("sltTGuid")

        ' An empty duration becomes "0". For chkTrace, any non-empty posted value becomes "Y" and
        ' a missing value becomes "N".
        sDur = "" & Request.Form("txt_dur")
        If sDur = "" Then sDur = "0"

        sTrace = "" & Request.Form("chkTrace")
        If sTrace = "" Then
            sTrace = "N"
        Else
            sTrace = "Y"
        End If

        sTasktype = "" & Request.Form("sel_tasktp")
        sNodeType = "" & Request.Form("optNodeType")
        sVguid = "" & Request.Form("sel_ver")
        sTaskname = "" & Request.Form("txt_name")
        sTaskphase = "" & Request.Form("sel_taskphase")
        sUguid_ms = "" & Request.Form("sel_user_ms")
        sUguid_wk = "" & Request.Form("sel_user_wk")
        sUguid_cn = "" & Request.Form("sel_user_cn")
        sCalType = "" & Request.Form("sel_caltype")

        sDtbegin = "" & Request.Form("txtdtbegin")
        sDtend = "" & Request.Form("txtdtend")

        ' The actual begin and end dates given to addTask are the same as the planned dates from
        ' the form.
        sDtbegin_act = sDtbegin
        sDtend_act = sDtend

        ' Query parameter l chooses the memo field: ta_memo for "BUGRR", ta_memo2 for any other
        ' value.
        If Request.QueryString("l") = "BUGRR" Then
            sTaskMemo = "" & Request.Form("ta_memo")
        Else
            sTaskMemo = "" & Request.Form("ta_memo2")
        End If

        sDur = "" & Request.Form("txt_dur")
        If sDur = "" Then sDur = "0"

        sTrace = "" & Request.Form("chkTrace")
        If sTrace = "" Then
            sTrace = "N"
        Else
            sTrace = "Y"
        End If

        sPriority = "" & Request.Form("sel_priority")
        sSeverity = "" & Request.Form("sel_severity")


        '保存过后刷新
        If sAction = "CONF" Then
            '表示是做了一个新建，保存是新建，需要执行WKSAssign
            If "" & Request.Form("addnewtask") = "Y" Or Request.Form("sel_task") <> "" Then

                ' If addnewtask is "Y", a task is created from the posted fields. Otherwise the
                ' task chosen in sel_task is reused. addnewtask wins when both are set, and
                ' newTaskGuid holds the task id either way.
                If "" & Request.Form("addnewtask") = "Y" Then

                    newTaskGuid = tasklib.addTask(gPguid, sTiidp, sNodeType, sVguid, sTaskname, sTaskphase, sUguid_ms, sUguid_wk, sUguid_cn, sDur, sCalType, sDtbegin, sDtend, sTrace, sTaskMemo, sTasktype, sDtbegin_act, sDtend_act, "P", gUguid, "0", sPriority, sSeverity)
                Else
                    newTaskGuid = "" & Request.Form("sel_task")
                End If

                'BUGR_DEBUG
                If Request.QueryString("l") = "BUGRR" Then
                    ' Work of type BUGRR is assigned to the task for this bug, and the report row
                    ' in bugr_resulta is then changed using the returned work id. The assignment
                    ' must come first because the state change needs sWorkGuid.
                    sWorkGuid = wkslib.WKSAssignWork("BUGRR", newTaskGuid, sBugrGuid)
                    wkslib.WKSChangeReportState("bugr", "bugr_resulta", gPguid, sBugrGuid, sWorkGuid, "P", "REPORT_SUBMIT", "W__P", "Y", "", "")
                ElseIf Request.QueryString("l") = "BUGRT" Then
                    sWorkGuid = wkslib.WKSAssignWork("BUGRT", newTaskGuid, sBugrGuid)
                    wkslib.WKSChangeReportState("bugr", "bugr_resultb", gPguid, sBugrGuid, sWorkGuid, "P", "REPORT_SUBMIT", "W__P", "Y", "", "")
                End If

            End If

            ' After a CONF request the page redirects to itself with only the project and bug id.
            ' A browser refresh then repeats a plain load instead of the save. Response.End stops
            ' the rest of Page_Load.
            Response.Redirect("bugr_workflow.aspx?" & utils.getLastPCdUrl & "&bguid=" & sBugrGuid)
            Response.End()
        End If

        '取得Bug基本信息
        strSql = "select bugrcd,bugroutline,uguid,btime,checkuguid,checkresult,checktime,state,vguid,resolvedesc,bugrdesc,mguid from bugr where bugr.gguid=" & utils.SqlEncodeUnicode("" & sBugrGuid)
        ' A non-zero result from OpenDbRst is treated as a database error. An empty result writes
        ' a red no-record message. Both cases end the response, so the code below reads the first
        ' row of an existing bug.
        If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        ElseIf objRst.EOF Then
            Response.Write("<div align=center><font color=red>")
            Response.Write(utils.getRes("pub_res", "gsMSG_ComNoRecord"))
            Response.Write("</font></div>")
            Response.End()
        End If
        msgBugCd = objRst("bugrcd").value.ToString
        mguid = objRst("mguid").value.ToString

        ' The tester and programmer come from this module's project settings. They replace any
        ' tester posted in sel_user_wk.
        sUguid_wk = utils.getProjModValue(gPguid, mguid, "utestor")
        suguid_wk0 = utils.getProjModValue(gPguid, mguid, "uprogrammer")

        If objRst.EOF Or objRst.BOF Then
            strNoResult = utils.getRes("pub_res", "ptMsgNoResult")
        Else
            'Read Data From Database!
            editlib.WELoadDataFromRst(objRst)
        End If

        ' When the record loaded, the page prefills a rework task on the bug's version. These
        ' values replace the posted ones read earlier: trace "Y", coding phase, default calendar,
        ' duration from daily_hpd, the current user as manager and confirmer, a name from the
        ' bugrmodify resource with the bug code, and the bug outline as memo. sTaskname2 holds the
        ' retest task name.
        If strNoResult = "" Then
            sTrace = "Y"
            sTasktp = "workcate__REWORK"
            sTaskphase = "TPCODING"
            sCalType = "CAL_DEFAULT"
            '新增1个当前版本的任务来修复
            sVguid = objRst.Item("vguid").Value.ToString & ""
            sDur = utils.getConfigInfo("daily_hpd")
            sState = "P"
            sUguid_ms = utils.getLoginInfo("gguid")
            sUguid_cn = utils.getLoginInfo("gguid")
            sTaskname = utils.SFormat1(utils.getRes("ptest_res", "bugrmodify"), objRst.Item("bugrcd").Value.ToString)
            sTaskMemo = objRst.Item("bugroutline").Value.ToString & ""
            '需要增加一个再测试任务
            sTaskname2 = utils.SFormat1(utils.getRes("ptest_res", "bugrretest"), objRst.Item("bugrcd").Value.ToString)
        End If

        ' A bug with no version uses the project's newest version, so the workload check below
        ' always gets a version.
        If sVguid & "" = "" Then
            sVguid = utils.GetNewestVersion(gPguid)
        End If
        'Check workload warning.
        utils.GetWarningAndError(gPguid, "", sVguid, "", outIsControl, outMax_Worktime, _
                    outWarning_FinishDate, outError_FinishDate, _
                    outWarning_Pduration, outError_Pduration)

    End Sub


    ''' <summary>
    ''' Builds the HTML table rows for the bug's work items of type strTp, ordered by the task's
    ''' planned finish date. BUGRR rows read bugr_resulta and link to bugr_debug.aspx. BUGRT rows
    ''' read bugr_resultb and link to bugr_test.aspx. It also extends sGuidListString and i, and it
    ''' uses msgBugCd and gPguid as set by Page_Load.
    ''' </summary>
    Function GetTestList(ByVal sBugrGuid, ByVal strTp)

        Dim strQuery, Dur, rst, tiid
        Dim strNum, sTaskUser, sCheckUser
        Dim tbrAry, btnAry, imgAry, stpAry, collAry
        Dim strtitle, sURL
        Dim sList
        Dim iEditCount

        iEditCount = 0

        ' With an empty type or bug id, the function returns at once, so the caller gets no rows.
        If strTp = "" Or sBugrGuid = "" Then
            Exit Function
        End If

        '根据不同的状态获得快捷链接
        If strTp = "BUGRR" Then
            '查看所有工作包需求
            sURL = "bugr_debug.aspx"
            ' The left join keeps work items that have no task. The inner join drops work items
            ' that have no result row.
            strQuery = "select c.gguid as wiid, c.tguid as tiid, c.mainguid, c.state, prm_task.gguidp as tiidp, prm_task.gguid as tguid, prm_task.name, prm_task.testuguid,prm_task.checkuguid, prm_task.state as tstate, br.uguid, br.btime as finishdate,prm_task.pfinishdate, br.lockuguid,br.locktime,br.pausestate,br.pauseuguid,br.pausetime,br.changeoutline from ((prm_works c left join prm_task on c.tguid = prm_task.gguid) inner JOIN bugr_resulta as br on c.gguid = br.wguid)where c.mainguid = " & utils.SqlEncodeUnicode("" & sBugrGuid) & " and c.tasktp=" & utils.SqlEncodeUnicode(strTp) & " order by prm_task.pfinishdate"
        ElseIf strTp = "BUGRT" Then
            '查看所有BUG测试
            sURL = "bugr_test.aspx"
            strQuery = "select c.gguid as wiid, c.tguid as tiid, c.mainguid, c.state, prm_task.gguidp as tiidp, prm_task.gguid as tguid, prm_task.name, prm_task.testuguid,prm_task.checkuguid, prm_task.state as tstate, br.uguid, br.btime as finishdate,prm_task.pfinishdate, br.lockuguid,br.locktime,br.pausestate,br.pauseuguid,br.pausetime,br.testresult ,br.isok as isok from ((prm_works c left join prm_task on c.tguid = prm_task.gguid) inner JOIN bugr_resultb as br on c.gguid = br.wguid)where c.mainguid = " & utils.SqlEncodeUnicode("" & sBugrGuid) & " and c.tasktp=" & utils.SqlEncodeUnicode(strTp) & " order by prm_task.pfinishdate"
        End If


        '正式执行查询
        If db.OpenDbRst("", strQuery, rst, False) <> 0 Then
            ' A database error writes the error resource and ends the response, so no partial
            ' table is returned.
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        '避免异常，加上对记录集的判断
        If (Not rst.eof) Then
            ' Each work item becomes one table row.
            Do While (Not rst.eof)
                sTaskUser = rst("testuguid").Value.ToString
                sCheckUser = rst("checkuguid").Value.ToString
                '取得测试本需求的测试用例数
                strNum = 0
                '?待处理，未执行完成，再测试统一放在执行中
                If strTp = "BUGRR" Then
                    strNum = db.getSQLCount2("", "select count(*) from bugr_resulta where wguid=" & utils.SqlEncodeUnicode(rst("wiid").Value.ToString))
                ElseIf strTp = "BUGRT" Then
                    strNum = db.getSQLCount2("", "select count(*) from bugr_resultb where wguid=" & utils.SqlEncodeUnicode(rst("wiid").Value.ToString))
                End If

                GetTestList = GetTestList & "<tr height=""20"">" & vbCrLf

                GetTestList = GetTestList & "<td align=""center"">" & vbCrLf

                '排除测试记录集错误后添加，灰显！
                GetTestList = GetTestList & utils.getStateImgHtml("PWORKSTATE", _
                                    rst("state").Value.ToString, rst("lockuguid").Value.ToString, _
                                    rst("locktime").Value.ToString, rst("pausestate").Value.ToString, _
                                    rst("pauseuguid").Value.ToString, rst("pausetime").Value.ToString)


                GetTestList = GetTestList & "</td>" & vbCrLf

                ' The cell's title attribute is a summary built from the task's data by
                ' utils.getTaskArray.
                GetTestList = GetTestList & "<td title='" & utils.getTaskTitleByArray(utils.getTaskArray(gPguid, rst("tguid").Value.ToString & "")) & "'>"
                ' Without task_tbrow permission, the task state and full name are shown as plain
                ' text, and the row is neither added to sGuidListString nor counted in i. With
                ' permission, the name is cut to 50 characters and wrapped in a detail link.
                If Not utils.getPerm(gPguid, "task_tbrow") Then

                    '0304add,如果没有任务管理权限，则不可查看所有任务信息
                    GetTestList = GetTestList & "[" & utils.getCollInfo("pTASKSTATE", rst("tstate").Value.ToString & "", "") & "]" & utils.HtmlEncode(rst("name").Value.ToString)

                Else

                    ' i + 1 numbers the link, so the first linked row passes 1 to showdetailplan.
                    GetTestList = GetTestList & vbTab & "<a href=""javascript:showdetailplan(" & i + 1 & ", '" & rst("tiid").Value.ToString & "');"" alt=" & utils.getRes("plan_res", "ptMsgViewDetail") & ">" & vbCrLf

                    GetTestList = GetTestList & "[" & utils.getCollInfo("pTASKSTATE", rst("tstate").Value.ToString & "", "") & "]"

                    GetTestList = GetTestList & utils.GetBrief(utils.HtmlEncode(rst("name").Value.ToString), 50) & "</a>" & vbCrLf

                    If sGuidListString <> "" Then
                        sGuidListString = sGuidListString & ","
                    End If

                    sGuidListString = sGuidListString & rst("tiid").Value.ToString

                    i = i + 1

                End If

                GetTestList = GetTestList & "</td>" & vbCrLf
                sList = utils.getRes("bug_res", "MSGBUG") & msgBugCd
                ' Backslashes and single quotes are escaped for the single-quoted JavaScript
                ' argument of SendMsg before HTML encoding. For example, a'b becomes a\'b.
                sList = utils.HtmlEncode(Replace(Replace(sList, "\", "\\"), "'", "\'"))
                ' The detail-frame address is URL-encoded so that it travels as one SendMsg
                ' argument.
                strtitle = Server.UrlEncode("pprm/bugr_detail_frame.aspx?lastpcd=" & gPguid & "&bguid=" & sBugrGuid)
                ' The tester cell and the checker cell each open SendMsg for their own user, with
                ' the same title and link.
                GetTestList = GetTestList & "<td align=center><a href='#' onclick=""javascript:SendMsg('" & rst("testuguid").Value.ToString & "','" & sList & "','" & strtitle & "');"">" & utils.getUserValue(sTaskUser, "uname") & "</a></td>" & vbCrLf
                GetTestList = GetTestList & "<td align=center><a href='#' onclick=""javascript:SendMsg('" & rst("checkuguid").Value.ToString & "','" & sList & "','" & strtitle & "');"">" & utils.getUserValue(sCheckUser, "uname") & "</a></td>" & vbCrLf

                GetTestList = GetTestList & "<td align=center>" & utils.FmtTime2(rst("pfinishdate").Value.ToString) & "</td>" & vbCrLf

                '变更单显示
                If strTp = "BUGRR" Then
                    ' The text column depends on the type: the change outline for BUGRR and the
                    ' test result for BUGRT. Each is cut to 20 characters, with the full text in
                    ' the title.
                    GetTestList = GetTestList & "<td title='" & utils.HtmlEncode(rst("changeoutline").Value.ToString) & "'>" & utils.GetBrief(utils.HtmlEncode(rst("changeoutline").Value.ToString), 20) & "&nbsp;" & "</td>" & vbCrLf

                ElseIf strTp = "BUGRT" Then
                    GetTestList = GetTestList & "<td title='" & utils.HtmlEncode(rst("testresult").Value.ToString) & "'>" & utils.GetBrief(utils.HtmlEncode(rst("testresult").Value.ToString), 20) & "&nbsp;" & "</td>" & vbCrLf
                Else
                    GetTestList = GetTestList & "<td>&nbsp;</td>" & vbCrLf
                End If


                '实际执行结束时间
                GetTestList = GetTestList & "<td align=center>"

                ' The actual finish date is shown only when the work state is "Y". Every other
                ' state shows "-".
                If rst("state").Value.ToString = "Y" Then

                    '实际执行结束时间

                    GetTestList = GetTestList & utils.FmtTime2(rst("finishdate").Value.ToString) & "</td>" & vbCrLf
                Else
                    GetTestList = GetTestList & "-" & "</td>" & vbCrLf
                End If

                ' Only BUGRT rows get a result cell. An empty isok leaves it blank, "Y" in any
                ' case shows the yes image, and any other value shows the no image.
                If strTp = "BUGRT" Then


                    GetTestList = GetTestList & "<td align=center>"


                    If rst("isok").Value.ToString & "" = "" Then
                        GetTestList = GetTestList & ""
                    ElseIf UCase(rst("isok").Value.ToString & "") = "Y" Then
                        GetTestList = GetTestList & "<img src='../images/test_yes.gif' title=""" & _
                              (utils.getRes("pdaily_res", "pd_ifconfirm")) & """>"
                    Else
                        GetTestList = GetTestList & "<img src='../images/test_no.gif' title=""" & _
                                  (utils.getRes("plan_res", "ptTASK_LIST5")) & """>"

                    End If

                    GetTestList = GetTestList & "&nbsp;</td>"

                Else
                    GetTestList = GetTestList & "" & vbCrLf
                End If

                '历史
                GetTestList = GetTestList & "<td align=center nowrap>" & vbCrLf

                ' The history link opens the type's page with the work, bug and task ids of this
                ' row.
                GetTestList = GetTestList & "<a href=""" & sURL & "?" & utils.getLastPCdUrl & "&wguid=" & rst("wiid").Value.ToString & "&bguid=" & rst("mainguid").Value.ToString & "&tguid=" & rst("tiid").Value.ToString & """>" & ptHIS_ACT() & "</a>"

                GetTestList = GetTestList & "</td>" & vbCrLf


                '动作列的控制
                'bugr_test.aspx?bguid=&wguid=&tguid=
                '测试中
                ' Check Out One Work!
                If (rst("state").Value.ToString = "P" Or rst("state").Value.ToString = "W") And rst("testuguid").Value.ToString = utils.getLoginInfo("gguid") Then

                    ' A work item in state P or W belonging to the current tester gets a submit
                    ' link with acttype REPORT_SUBMIT and act W_P_N. The link also carries the
                    ' current state.
                    sQuickTitleLink = "<a href=""" & sURL & "?" & utils.getLastPCdUrl & "&wguid=" & rst("wiid").Value.ToString & "&bguid=" & _
                        rst("mainguid").Value.ToString & "&tguid=" & rst("tiid").Value.ToString & "&state=" & _
                        rst("state").Value.ToString & _
                        "&acttype=REPORT_SUBMIT&act=W_P_N"">" & utils.getRes("infolist_res", "REPORT_ACTION_W_P_N") & "</a>"

                ElseIf rst("state").Value.ToString = "N" And rst("checkuguid").Value.ToString = utils.getLoginInfo("gguid") Then

                    ' A work item in state N whose checker is the current user gets a modify link
                    ' with acttype REPORT_MODIFY and act W_N_Y. Every other case shows "-".
                    sQuickTitleLink = "<a href=""" & sURL & "?" & utils.getLastPCdUrl & "&wguid=" & rst("wiid").Value.ToString & "&bguid=" & _
                        rst("mainguid").Value.ToString & "&tguid=" & rst("tiid").Value.ToString & _
                        "&state=N&acttype=REPORT_MODIFY&act=W_N_Y"">" & utils.getRes("infolist_res", "BUGRACTION_B_N_Y") & "</a>"

                Else

                    sQuickTitleLink = "-"

                End If

                GetTestList = GetTestList & "<td align=""center"">" & sQuickTitleLink & "</td>" & vbCrLf

                GetTestList = GetTestList & "</tr>" & vbCrLf
                ' The record set advances here. Without this step the loop would not end.
                rst.movenext()
            Loop

        Else
            ' With no work items, the function returns a single row spanning 10 columns that holds
            ' the no-result message.
            GetTestList = GetTestList & "<tr height=""20"">" & vbCrLf
            GetTestList = GetTestList & "<td align=""center"" colspan=10>" & vbCrLf
            GetTestList = GetTestList & utils.getRes("pub_res", "ptMsgNoResult") & "</td>" & vbCrLf
            GetTestList = GetTestList & "</tr>" & vbCrLf
        End If

        rst = Nothing

        Exit Function

    End Function


    ''' <summary>
    ''' For sName "uguid" or "checkuguid", in any letter case, this sets the title to the bug
    ''' message resource plus the bug code. It also sets the URL to the bug detail frame with bguid
    ''' and the URL-encoded project. sContent is never set, and any other name leaves all ByRef
    ''' arguments unchanged.
    ''' </summary>
    Function WEGetMessageContent(ByVal sName, ByRef sTitle, ByRef sContent, ByRef sURL)

        Select Case LCase(sName)
            Case "uguid"
                sTitle = utils.getRes("bug_res", "MSGBUG") & msgBugCd
                sURL = "pprm/bugr_detail_frame.aspx?bguid=" & sBugrGuid & "&lastpcd=" & utils.SUrlEnc(gPguid)

            Case "checkuguid"
                sTitle = utils.getRes("bug_res", "MSGBUG") & msgBugCd
                sURL = "pprm/bugr_detail_frame.aspx?bguid=" & sBugrGuid & "&lastpcd=" & utils.SUrlEnc(gPguid)

        End Select

    End Function

End Class
