Imports seldenix.business
Imports seldenix.common
''' <summary>
''' Page_Load fills these fields from the query string, the posted form and the requirement record.
''' GetTestList and WEGetMessageContent then read msgReqrcd, sReqrGuid and gPguid, so they give
''' useful output only after Page_Load has run.
''' </summary>
Public Class reqr_workflow
    Inherits seldenix.business.RequirementForm
    ''' <summary>
    ''' These are late-bound Object fields. objRst keeps the requirement recordset opened in
    ''' Page_Load, and GetTestList builds sGuidListString as a comma-separated list of work task
    ''' ids.
    ''' </summary>
    Public sGuidListString, gPguid, gUguid, sActionType, strSql, objRst, sPriority, sSeverity, sAction, sReqrGuid, sState, sTasktype, strNoResult, sVname, sPname, Uname, Uname2, btime, sMname, cState, checkresult, checktime As Object
    Public sWorkGuid, sTiidp, sNodeType, sVguid, sTaskname, sTaskphase, sTasktp, sUguid_ms, sUguid_wk, sUguid_cn, sCalType, sDur, sTrace, sMemoTask As Object
    Public sDtbegin, sDtend, sDtbegin_act, sDtend_act, newTaskGuid, sFrom As Object
    Protected msgReqrcd As String
    Public sWAction, sWActionType, sWguid, sTguid As String
    Public sQuickTitleLink As String
    ''' <summary>
    ''' These fields have no declared type. They are passed to utils.GetWarningAndError as its last
    ''' six arguments at the end of Page_Load, using the version chosen there.
    ''' </summary>
    Protected outIsControl, outMax_Worktime, outWarning_FinishDate, outError_FinishDate, outWarning_Pduration, outError_Pduration
    ''' <summary>
    ''' tasklib is used only in the confirmation branch of Page_Load, to create a task when the form
    ''' asks for a new one.
    ''' </summary>
    Public tasklib As New seldenix.business.TaskPage


#Region " Web 窗体设计器生成的代码 "

    '该调用用于 Web 窗体设计器。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 以下过程是 Web 窗体设计器所必需的
    '不要用代码编辑器修改它。
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '设计是所必需的。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The header and login check run before any request value is read, so the redirects below
        ' only happen for a logged-in user.
        utils.WriteAspHeader()
        utils.LoginCheck()
        sFrom = Request.QueryString("from")

        sReqrGuid = Request.QueryString("rguid")
        sAction = Request.QueryString("act")
        ' Prefixing "" turns a missing value into an empty string, so the fallback can fire. For
        ' example, a request without pguid uses utils.getLastPCd() as the project.
        gPguid = "" & Request.QueryString("pguid")
        If gPguid = "" Then
            gPguid = utils.getLastPCd()
        End If
        gUguid = utils.getLoginInfo("gguid")

        sWguid = "" & Request.QueryString("wguid")
        sTguid = "" & Request.QueryString("tguid")
        sWAction = Request.QueryString("wact")
        sWActionType = Request.QueryString("wacttype")
        ' When both wguid and tguid are present, the request is handed to reqr_analyse.aspx. The
        ' work, requirement, task and action values are passed along, and wacttype is sent as
        ' acttype.
        If sWguid <> "" And sTguid <> "" Then
            Response.Redirect("reqr_analyse.aspx?" & utils.getLastPCdUrl() & "&wguid=" & sWguid & "&rguid=" & sReqrGuid & "&act=" & sWAction & "&acttype=" & sWActionType & "&tguid=" & sTguid & "")
        End If

        ' The reqr_rbrow permission is checked for the project before the form is initialised or
        ' any data is loaded.
        utils.NoPermEnd(gPguid, "reqr_rbrow")
        sGuidListString = ""
        reqr_workflow_init(gPguid, utils.getLoginInfo("gguid"), "form1", "../", Me)

        '如果有新加任务
        sTiidp = Request.Form("sltTGuid") & ""
        ' An empty duration becomes "0". The trace checkbox is posted only when it is ticked, so
        ' any value maps to "Y" and absence maps to "N".
        sDur = Request.Form("txt_dur") & ""
        If sDur = "" Then sDur = "0"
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
        ' The actual begin and end dates start as copies of the planned dates posted by the form.
        sDtbegin_act = sDtbegin
        sDtend_act = sDtend
        sMemoTask = Request.Form("ta_memo") & ""
        sDur = Request.Form("txt_dur") & ""
        If sDur = "" Then sDur = "0"
        sTrace = Request.Form("chkTrace") & ""
        If sTrace = "" Then
            sTrace = "N"
        Else
            sTrace = "Y"
        End If
        sPriority = Request.Form("sel_priority") & ""
        sSeverity = Request.Form("sel_severity") & ""

        ' In the CONF branch, a task comes from the form: either a new one (addnewtask = "Y") or
        ' an existing one (sel_task). The page then redirects back without act, so reloading it
        ' does not repeat the confirmation.
        If sAction = "CONF" Then
            If Request.Form("addnewtask") & "" = "Y" Or Request.Form("sel_task") <> "" Then

                If Request.Form("addnewtask") & "" = "Y" Then
                    ' The literal "P" and "0" arguments are passed as given, along with the
                    ' current user's guid. The guid that addTask returns becomes the task for the
                    ' work assignment.
                    newTaskGuid = tasklib.addTask(gPguid, sTiidp, sNodeType, sVguid, sTaskname, sTaskphase, sUguid_ms, sUguid_wk, sUguid_cn, sDur, sCalType, sDtbegin, sDtend, sTrace, sMemoTask, sTasktype, sDtbegin_act, sDtend_act, "P", gUguid, "0", sPriority, sSeverity)
                Else
                    newTaskGuid = Request.Form("sel_task") & ""
                End If
                ' The work guid returned here is passed to WKSChangeReportState. GetTestList later
                ' finds works by tasktp "REQR" and a mainguid equal to this requirement guid.
                sWorkGuid = WorkspaceLibrary.WKSAssignWork("REQR", newTaskGuid, sReqrGuid)
                ' This records a REPORT_SUBMIT step with action "W__P" and state "P" against
                ' reqr_result for the new work.
                Call WorkspaceLibrary.WKSChangeReportState("reqr", "reqr_result", gPguid, sReqrGuid, sWorkGuid, "P", "REPORT_SUBMIT", "W__P", "Y", "", "")
            End If
            Response.Redirect("reqr_workflow.aspx?" & utils.getLastPCdUrl() & "&rguid=" & sReqrGuid)
            Response.End()
        End If


        ' The requirement row is loaded by its gguid. If the query reports a non-zero result, or
        ' the recordset is at EOF, a message is written and the response ends. The code below
        ' therefore runs only with a row present.
        strSql = "select mguid,reqrcd,reqroutline,uguid,btime,checkuguid,checkresult,checktime,state,vguid,resolvedesc,analydesc,reqrdesigndesc "
        strSql = strSql & " from reqr where reqr.gguid=" & utils.SqlEncodeUnicode(sReqrGuid)
        If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        ElseIf objRst.EOF Then
            Response.Write("<div align=center><font color=red>")
            Response.Write(utils.getRes("pub_res", "gsMSG_ComNoRecord"))
            Response.Write("</font></div>")
            Response.End()
        End If
        ' msgReqrcd becomes the suffix of the message titles built in GetTestList and
        ' WEGetMessageContent.
        msgReqrcd = objRst("reqrcd").value.ToString
        If objRst.EOF Or objRst.BOF Then
            strNoResult = utils.getRes("pub_res", "ptMsgNoResult")
        Else
            ' The record is loaded into the form. The default worker is then the "uprogrammer"
            ' setting of the requirement's module within the project.
            Call editlib.WELoadDataFromRst(objRst)
            sUguid_wk = utils.getProjModValue(gPguid, objRst("mguid").Value.ToString(), "uprogrammer")
        End If


        '如有新建的任务，显示新建任务信息
        If strNoResult = "" Then
            ' When the record loaded, strNoResult is still empty, so these defaults replace the
            ' posted values. They set trace on, the coding phase, the default calendar and the
            ' requirement's version. The duration comes from the daily_hpd configuration, and the
            ' current user becomes both the "ms" and the "cn" user.
            sTrace = "Y"
            sTaskphase = "TPCODING"
            sCalType = "CAL_DEFAULT"

            sVguid = objRst("vguid").Value.ToString() & ""
            sDur = utils.getConfigInfo("daily_hpd")
            sState = "P"
            sUguid_ms = utils.getLoginInfo("gguid")
            sUguid_cn = utils.getLoginInfo("gguid")
            ' The task name is built from the reqrdevelop resource template filled with the
            ' requirement code.
            sTaskname = utils.SFormat1(utils.getRes("ptest_res", "reqrdevelop"), objRst("reqrcd").Value.ToString())
            sMemoTask = objRst("reqroutline").Value.ToString() & ""

        End If


        ' If the requirement has no version, the project's newest version is used, and the warning
        ' and error limits are looked up for that version.
        If sVguid & "" = "" Then
            sVguid = utils.GetNewestVersion(gPguid)
        End If
        utils.GetWarningAndError(gPguid, "", sVguid, "", outIsControl, outMax_Worktime, outWarning_FinishDate, outError_FinishDate, outWarning_Pduration, outError_Pduration)
    End Sub

    ''' <summary>
    ''' GetTestList builds one table row per REQR work of the requirement. The left join keeps works
    ''' that have no matching task, leaving the task columns empty. The inner join drops works
    ''' without a reqr_result row, and lists a work once for each such row it has.
    ''' </summary>
    Function GetTestList(ByVal sReqrGuid)
        Dim strHTML, index, strSql, rstTemp
        Dim workcount, nCount
        Dim sTitleMsg, sURL As String

        index = 0
        workcount = 0
        strSql = "select c.gguid,c.tguid as tiid,c.mainguid as reqrguid,c.state, prm_task.gguid as tguid, prm_task.gguidp as gguidp,prm_task.name,prm_task.testuguid,prm_task.checkuguid, "
        strSql = strSql & " prm_task.state as tstate, reqr_result.btime as finishdate,prm_task.pfinishdate, "
        strSql = strSql & " reqr_result.lockuguid,reqr_result.locktime,reqr_result.pausestate,reqr_result.changesource, reqr_result.pauseuguid,reqr_result.pausetime "
        strSql = strSql & " from ((prm_works c left join prm_task on c.tguid = prm_task.gguid) inner join reqr_result on c.gguid=reqr_result.wguid) "
        strSql = strSql & " where c.mainguid = " & utils.SqlEncodeUnicode(sReqrGuid) & " and c.tasktp=" & utils.SqlEncodeUnicode("REQR") & ""

        If db.OpenDbRst("", strSql, rstTemp, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        ' When there are no rows, a single row spanning nine columns shows the no-result message.
        If Not rstTemp.eof Then
            Do While Not rstTemp.eof
                nCount = 0
                nCount = db.getSQLCount2("", "select count(*) from reqr_result where wguid='" & rstTemp("gguid").Value.ToString & "'")
                strHTML = strHTML & "<tr height=""20"">" & vbCrLf
                strHTML = strHTML & "<td align=""center"">" & vbCrLf
                strHTML = strHTML & utils.getStateImgHtml("PWORKSTATE", rstTemp("state").Value.ToString, rstTemp("lockuguid").Value.ToString, rstTemp("locktime").Value.ToString, rstTemp("pausestate").Value.ToString, rstTemp("pauseuguid").Value.ToString, rstTemp("pausetime").Value.ToString)
                strHTML = strHTML & "</td>" & vbCrLf
                strHTML = strHTML & "<td title='" & utils.getTaskTitleByArray(utils.getTaskArray(gPguid, rstTemp("tguid").Value.ToString & "")) & "'>"

                '任务权限
                If Not utils.getPerm(gPguid, "task_tbrow") Then
                    strHTML = strHTML & "[" & utils.getCollInfo("pTASKSTATE", rstTemp("tstate").Value.ToString & "", "") & "]" & utils.HtmlEncode(rstTemp("name").Value.ToString)
                Else
                    strHTML = strHTML & vbTab & "<a href=""javascript:showdetailplan(" & index + 1 & ", '" & rstTemp("tguid").Value.ToString & "');"" alt=" & utils.getRes("plan_res", "ptMsgViewDetail") & ">" & vbCrLf
                    strHTML = strHTML & "[" & utils.getCollInfo("pTASKSTATE", rstTemp("tstate").Value.ToString & "", "") & "]" & utils.GetBrief(utils.HtmlEncode(rstTemp("name").Value.ToString), 50) & "</a>" & vbCrLf
                    If sGuidListString <> "" Then
                        sGuidListString = sGuidListString & ","
                    End If
                    sGuidListString = sGuidListString & rstTemp("tiid").Value.ToString
                    index = index + 1
                End If

                strHTML = strHTML & "</td>" & vbCrLf
                ' The title and detail URL are the same for every row. The URL is encoded because
                ' it is passed as a JavaScript argument to SendMsg.
                sTitleMsg = utils.getRes("chk_res", "MSGCHK") & msgReqrcd
                sURL = Server.UrlEncode("pprm/reqr_detail_frame.aspx?lastpcd=" & gPguid & "&rguid=" & sReqrGuid)

                ' The tester and checker names link to SendMsg, which receives that user's guid,
                ' the title and the URL.
                strHTML = strHTML & "<td align=center><a href='#' onclick=" & """javascript:SendMsg('" & rstTemp("testuguid").Value.ToString & "','" & sTitleMsg & "','" & sURL & "');"">" & utils.getUserValue(rstTemp("testuguid").Value.ToString, "uname") & "</a></td>" & vbCrLf
                strHTML = strHTML & "<td align=center><a href='#' onclick=" & """javascript:SendMsg('" & rstTemp("checkuguid").Value.ToString & "','" & sTitleMsg & "','" & sURL & "');"">" & utils.getUserValue(rstTemp("checkuguid").Value.ToString, "uname") & "</a></td>" & vbCrLf

                strHTML = strHTML & "<td align=center>" & utils.FmtTime2(rstTemp("pfinishdate").Value.ToString) & "</td>" & vbCrLf
                strHTML = strHTML & "<td title='" & utils.HtmlEncode(rstTemp("changesource").Value.ToString) & "'>" & utils.GetBrief(utils.HtmlEncode(rstTemp("changesource").Value.ToString), 20) & "&nbsp;"
                strHTML = strHTML & "</td>" & vbCrLf

                strHTML = strHTML & "<td align=center>"
                ' The finish date, taken from reqr_result.btime, is shown only when the work state
                ' is "Y"; any other state shows "-".
                If rstTemp("state").Value.ToString = "Y" Then
                    strHTML = strHTML & utils.FmtTime2(rstTemp("finishdate").Value.ToString) & "</td>" & vbCrLf
                Else
                    strHTML = strHTML & "-" & "</td>" & vbCrLf
                End If

                strHTML = strHTML & vbTab & "<td  align=middle nowrap>" & vbCrLf
                ' Every row links to reqr_analyse.aspx for its work, requirement and task, with no
                ' action, as a history view.
                strHTML = strHTML & "<a href=""reqr_analyse.aspx?" & utils.getLastPCdUrl() & "&wguid=" & rstTemp("gguid").Value.ToString & "&rguid=" & rstTemp("reqrguid").Value.ToString & "&tguid=" & rstTemp("tiid").Value.ToString & """>" & ptHIS_ACT() & "</a>"
                strHTML = strHTML & vbTab & "</td>" & vbCrLf

                ' The quick action depends on both the work state and the current user. The tester
                ' of a "P" or "W" work gets a submit link (act W_P_N). The checker of an "N" work
                ' gets a W_N_Y link, and everyone else sees "-". For example, state "W" with the
                ' current user as tester gives the submit link.
                If (rstTemp("state").Value.ToString = "P" Or rstTemp("state").Value.ToString = "W") And rstTemp("testuguid").Value.ToString = utils.getLoginInfo("gguid") Then
                    sQuickTitleLink = "<a href=""reqr_analyse.aspx?" & utils.getLastPCdUrl() & "&wguid=" & rstTemp("gguid").Value.ToString & "&rguid=" & rstTemp("reqrguid").Value.ToString & "&tguid=" & rstTemp("tiid").Value.ToString & "&state=" & rstTemp("state").Value.ToString & "&acttype=REPORT_SUBMIT&act=W_P_N"">" & utils.getRes("infolist_res", "REPORT_ACTION_W_P_N") & "</a>"
                ElseIf rstTemp("state").Value.ToString = "N" And rstTemp("checkuguid").Value.ToString = utils.getLoginInfo("gguid") Then
                    sQuickTitleLink = "<a href=""reqr_analyse.aspx?" & utils.getLastPCdUrl() & "&wguid=" & rstTemp("gguid").Value.ToString & "&rguid=" & rstTemp("reqrguid").Value.ToString & "&tguid=" & rstTemp("tiid").Value.ToString & "&state=N&acttype=REPORT_MODIFY&act=W_N_Y"">" & utils.getRes("infolist_res", "BUGRACTION_B_N_Y") & "</a>"
                Else
                    sQuickTitleLink = "-"
                End If


                strHTML = strHTML & "<td align=""center"">" & sQuickTitleLink & "</td>" & vbCrLf

                strHTML = strHTML & "</tr>" & vbCrLf
                rstTemp.movenext()
            Loop
        Else
            strHTML = strHTML & "<tr height=""20"">" & vbCrLf
            strHTML = strHTML & "<td align=""center"" colspan=9>" & vbCrLf
            strHTML = strHTML & utils.getRes("pub_res", "ptMsgNoResult") & "</td>" & vbCrLf
            strHTML = strHTML & "</tr>" & vbCrLf
        End If
        GetTestList = strHTML
        ' The recordset variable is released once all the rows have been concatenated.
        rstTemp = Nothing
    End Function

    ''' <summary>
    ''' The message field name is matched case-insensitively. "uguid" and "checkuguid" get the same
    ''' title and detail URL. Any other name leaves sTitle empty and sURL unchanged, and sContent is
    ''' always cleared.
    ''' </summary>
    Function WEGetMessageContent(ByVal sName, ByRef sTitle, ByRef sContent, ByRef sURL)
        sTitle = ""
        sContent = ""

        Select Case LCase(sName)
            Case "uguid"
                sTitle = utils.getRes("req_res", "MSGREQ") & msgReqrcd
                sURL = "pprm/reqr_detail_frame.aspx?rguid=" & sReqrGuid & "&lastpcd=" & utils.SUrlEnc(gPguid)
            Case "checkuguid"
                sTitle = utils.getRes("req_res", "MSGREQ") & msgReqrcd
                sURL = "pprm/reqr_detail_frame.aspx?rguid=" & sReqrGuid & "&lastpcd=" & utils.SUrlEnc(gPguid)
        End Select
    End Function

End Class
