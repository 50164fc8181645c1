' Lists a project's requirements (reqr rows in state Y, A or V) for one task and lets permitted
' users attach checked requirements to that task as work items. Page_Load works out the project
' and task ids, builds the filter and sort through GridPage, and sets bCanAdd from the task array
' and the user's permissions. When the form posts act "toWk", it assigns each posted requirement
' through WorkflowPage and redirects. Otherwise it counts and queries the rows, defines nine
' columns and binds the recordset, and getTdFieldValue renders the callback columns row by row.
' Page fields carry state between the two methods: bCanAdd, sTaskGuid, and two usage counts that
' the "select" column sets and the "reference" column reads for the same row.
Imports System.Web.UI
Imports seldenix.common

Public Class task_reqrlist
    Inherits System.Web.UI.Page

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求该调用。
        InitializeComponent()
    End Sub

#End Region


    '-----------------------------------------------------------------------------
    '用户页面信息
    '-----------------------------------------------------------------------------
    Protected objList As New seldenix.common.GridPage
    ''' <summary>
    ''' Used only on the "toWk" post, to register the allowed state transitions and then assign and
    ''' submit the chosen requirements.
    ''' </summary>
    Protected objWks As New seldenix.common.WorkflowPage
    Protected msUguid, msPguid As Object

    '-----------------------------------------------------------------------------
    '业务数据
    '-----------------------------------------------------------------------------
    Protected sTaskGuid, i, sWorkGuid As Object

    '-----------------------------------------------------------------------------
    'Pannal Zone
    '-----------------------------------------------------------------------------
    Protected arrTask, arrReqrGuid As Object
    ''' <summary>
    ''' bCanAdd is set by Page_Load and is read both by the action branch and by each row's
    ''' checkbox. The two counts are written by the "select" cell and reused by the "reference" cell
    ''' of the same row.
    ''' </summary>
    Protected iCurUsedCount, iOtherUsedCount, bCanAdd As Object

    '-----------------------------------------------------------------------------
    '检索条件
    '-----------------------------------------------------------------------------
    Protected sAction, sKeyWord, sState, sVGuid, sMGuid, sUGuid As Object

    '-----------------------------------------------------------------------------
    'SQL变量
    '-----------------------------------------------------------------------------
    Protected strWhere, strOrderBy, strSql, objRst, mlngTotalRds As Object
    ''' <summary>
    ''' Built up only while rows are rendered as HTML, so it stays empty for plain-text output.
    ''' </summary>
    Protected sGuidListString As Object

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '-----------------------------------------------------------------------------
        '显示页面头部
        '-----------------------------------------------------------------------------
        '写页头
        utils.WriteAspHeader()

        'session检查
        utils.LoginCheck()

        '-----------------------------------------------------------------------------
        '获取用户的基本信息
        '-----------------------------------------------------------------------------
        msUguid = utils.getLoginInfo("gguid")

        'step2 ------------------------------------------------------------------------
        msPguid = Request.QueryString("pguid") & ""
        ' The project id is looked up in the query string first, then in the posted form, and
        ' finally falls back to utils.getLastPCd().
        If msPguid = "" Then msPguid = Request.Form("pguid") & ""
        If msPguid = "" Then msPguid = utils.getLastPCd()

        '-----------------------------------------------------------------------------
        '获取交互信息
        '-----------------------------------------------------------------------------
        sTaskGuid = Request.QueryString("tiid") & ""
        ' The task id uses the same query-then-form lookup but has no third fallback, so it can
        ' stay empty.
        If sTaskGuid = "" Then sTaskGuid = Request.Form("tiid") & ""

        ' The action and all search filters come only from the posted form, never from the query
        ' string.
        sAction = Request.Form("act") & ""
        sKeyWord = Request.Form("kwd") & ""
        sState = Request.Form("sstate") & ""
        sVGuid = Request.Form("vguid") & ""
        sMGuid = Request.Form("mguid") & ""
        sUGuid = Request.Form("uguid") & ""


        '-----------------------------------------------------------------------------
        '分析并获取当前列表控制变量的值
        '-----------------------------------------------------------------------------
        objList.WGInit()
        ' These run before any search condition or column is added to objList.
        objList.WGParamParse()

        '-----------------------------------------------------------------------------
        '当前用户身份确认
        '-----------------------------------------------------------------------------
        arrTask = utils.getTaskArray2(msPguid, sTaskGuid)

        ' An empty third task element puts an always-false condition into strWhere before the
        ' search builder receives it.
        If arrTask(2) = "" Then strWhere = strWhere & " 1 <>1 "
        '-----------------------------------------------------------------------------
        '加入检索条件，开始组生SQL
        '-----------------------------------------------------------------------------
        objList.WGResetSearchArray(6)
        ' One keyword is matched against both the requirement code and the outline. The "text"
        ' filters below use the exact posted values.
        objList.WGAddSearch("reqr.reqrcd,reqr.reqroutline", "nkeyword", sKeyWord, "")
        objList.WGAddSearch("reqr.state", "text", sState, "")
        objList.WGAddSearch("reqr.vguid", "text", sVGuid, "")
        objList.WGAddSearch("reqr.mguid", "text", sMGuid, "")
        objList.WGAddSearch("reqr.uguid", "text", sUGuid, "")
        ' The project filter is always added, whatever the search form held.
        objList.WGAddSearch("reqr.pguid", "text", msPguid, "")


        '-----------------------------------------------------------------------------
        '其他非控制检索条件，依据具体的页面逻辑自行加入
        '-----------------------------------------------------------------------------
        strWhere = objList.WGBuildSearchSQL(strWhere)


        '-----------------------------------------------------------------------------
        '排序语句的生成
        '-----------------------------------------------------------------------------
        strOrderBy = objList.WGBuildOrderBySQL("reqr.btime desc", "reqr.btime desc")

        '--------------------------------------------------
        '当前用户的操作权限
        '--------------------------------------------------
        If IsArray(arrTask) Then
            '加入任务未分配的状态，显示指派的人， 取消对角色的分配
            If arrTask(3) <> "" And arrTask(10) <> "" And (arrTask(5) = "N" Or arrTask(5) = "P") Then
                ' bCanAdd is True only when task elements 3 and 10 are both non-empty and element
                ' 5 is "N" or "P", and the user also has padmin or reqr_rconfirm on the project or
                ' is the user in element 9. Every other case falls through to False.
                If utils.getPerm(msPguid, "padmin") Or utils.getPerm(msPguid, "reqr_rconfirm") Or msUguid = arrTask(9) Then
                    bCanAdd = True
                Else
                    bCanAdd = False
                End If
            Else
                bCanAdd = False
            End If
        Else
            bCanAdd = False
        End If

        '-----------------------------------------------------------------------------
        '交互处理
        '-----------------------------------------------------------------------------
        If (bCanAdd = True) And sAction = "toWk" Then
            ' The actions must be registered on objWks before WKSChangeReportState below can run
            ' the REPORT_SUBMIT W__P transition.
            Call objWks.WKSInit(msPguid, "form_Data", "../")
            ' Seven slots are reserved, matching the seven WKSAddAction calls that follow.
            Call objWks.WKSResetActionsArray(7)
            Call objWks.WKSAddAction("REPORT_SUBMIT", "", "W__P", "P", utils.getRes("infolist_res", "REPORT_ACTION_W__P"), "", "", "", "", "")

            Call objWks.WKSAddAction("MODIFY", "Y", "R_Y_A", "A", utils.getCollInfo("REQRACTION", "R_Y_A", ""), "", "", "", "", "")
            Call objWks.WKSAddAction("MODIFY", "Y", "R_Y_V", "V", utils.getCollInfo("REQRACTION", "R_Y_V", ""), "", "", "", "", "")
            Call objWks.WKSAddAction("MODIFY", "A", "R_A_Y", "Y", utils.getCollInfo("REQRACTION", "R_A_Y", ""), "", "", "", "", "")
            Call objWks.WKSAddAction("MODIFY", "A", "R_A_V", "V", utils.getCollInfo("REQRACTION", "R_A_V", ""), "", "", "", "", "")
            Call objWks.WKSAddAction("MODIFY", "V", "R_V_Y", "Y", utils.getCollInfo("REQRACTION", "R_V_Y", ""), "", "", "", "", "")
            Call objWks.WKSAddAction("MODIFY", "V", "R_Y_A", "A", utils.getCollInfo("REQRACTION", "R_Y_A", ""), "", "", "", "", "")


            '获取选择的项目ID
            arrReqrGuid = Split(Request.Form("reqrlist"), ",")


            '获取已经存在的或者新加入的项目model信息
            If IsArray(arrReqrGuid) = True Then
                ' The loop runs from 0 to UBound-1, so the piece after the last comma is not
                ' processed. For example, "g1,g2," splits into three pieces and only g1 and g2 are
                ' handled.
                For i = 0 To UBound(arrReqrGuid) - 1
                    ' Assigning comes first because the work guid it returns is passed into the
                    ' state change on the next line.
                    sWorkGuid = objWks.WKSAssignWork("REQR", sTaskGuid, arrReqrGuid(i))
                    Call objWks.WKSChangeReportState("reqr", "reqr_result", msPguid, arrReqrGuid(i), sWorkGuid, "P", "REPORT_SUBMIT", "W__P", "Y", "", "")

                    ' One log entry is written for each assigned requirement.
                    Call utils.WriteLog2("TASK", utils.getRes("pub_res", "ptLOG_WorkADD"), 3, arrReqrGuid(i))
                Next
            End If

            ' Response.Redirect with one argument ends the response, so the list query below does
            ' not run after an assignment.
            Response.Redirect("task_view_work.aspx?" & utils.getLastPCdUrl() & "&pguid=" & msPguid & "&tiid=" & sTaskGuid)
        End If

        '执行查询
        strSql = "select count(gguid) from reqr where state in ('Y','A','V')"
        If strWhere <> "" Then strSql = strSql & " and " & strWhere
        mlngTotalRds = db.getSQLCount2("", strSql)

        strSql = "SELECT reqr.gguid as gguid,reqr.reqrcd,reqr.reqroutline,reqr.state,reqr.btime,sys_project.pname, sys_pver.pvname, sys_pmodule.pmname,reqr.reqrtp,sys_user.uname FROM ((((reqr LEFT JOIN sys_pmodule ON reqr.mguid = sys_pmodule.gguid) LEFT JOIN sys_project ON reqr.pguid = sys_project.gguid)LEFT JOIN sys_pver ON reqr.vguid = sys_pver.gguid)LEFT JOIN sys_user ON reqr.uguid = sys_user.gguid)  where state in ('Y','A','V')"
        If strWhere <> "" Then strSql = strSql & " and " & strWhere
        If strOrderBy <> "" Then strSql = strSql & " order by " & strOrderBy

        ' Any non-zero return is treated as failure: a localized database error is written and the
        ' response stops.
        If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        ' Nine slots are reserved for the nine columns added below.
        objList.WGResetColumnArray(9)

        ' Each "callb" column has a matching Case in getTdFieldValue. The page itself is passed to
        ' WGBindRecordSet as Me.
        objList.WGAddColumn("select", "callb", "", "<input type=""checkbox"" name=""checkall_addconf"" onclick=""javascript:try{doselectall();}catch(e){}"">" & utils.getRes("reqr_res", "ptSEL_ALL"), "5%", "center", "noWrap")
        ' This column must stay after "select", because its cell reads the usage counts that the
        ' "select" cell has just computed for the row.
        objList.WGAddColumn("reference", "callb", "", utils.getRes("reqr_res", "ptREQR_CURSTATE"), "5%", "center", "noWrap")
        objList.WGAddColumn("reqrcd", "callb", "reqr.reqrcd", utils.getRes("reqr_res", "ptREQR_CODE"), "10%", "center", "noWrap")
        objList.WGAddColumn("reqroutline", "callb", "reqr.reqroutline", utils.getRes("reqr_res", "ptREQR_FUN_DESC"), "30%", "left", "")
        objList.WGAddColumn("pvname", "", "sys_pver.pvname", utils.getRes("ptest_res", "ptVER_VALID"), "10%", "center", "noWrap")
        objList.WGAddColumn("pmname", "", "sys_pmodule.pmname", utils.getRes("ptest_res", "ptMD_NAME"), "10%", "center", "noWrap")



        objList.WGAddColumn("reqrtp", "info:prm_reqtype", "reqr.reqrtp", utils.getRes("reqr_res", "ptreqr_TYPE"), "10%", "center", "noWrap")
        objList.WGAddColumn("uname", "", "sys_user.uname", utils.getRes("reqr_res", "ptREQR_ADD_MAN"), "5%", "center", "noWrap")

        objList.WGAddColumn("btime", "callb", "reqr.btime", utils.getRes("reqr_res", "ptREQR_ADDDATE"), "10%", "center", "noWrap")


        Call objList.WGBindRecordSet(objRst, "objRst", "form_Data", "../", mlngTotalRds, Me)
        objRst = Nothing

        ' When WGExport returns True, the response is ended right after binding.
        If objList.WGExport(False) Then Response.End()

    End Sub

    ''' <summary>
    ''' aField(0) holds the column key. A non-empty gsWGShowType gives plain text without markup,
    ''' and an empty one gives HTML. sTmp starts as Nothing, so the first concatenation yields just
    ''' the appended string.
    ''' </summary>
    Function getTdFieldValue(ByVal aField) As Object
        Dim sTmp, sFldNm As Object

        sFldNm = aField(0)
        Select Case sFldNm
            Case "select"
                ' This counts prm_works rows of type REQR with a non-empty state that link this
                ' requirement to the current task.
                strSql = "select count(gguid) as counts from prm_works where"
                strSql = strSql & " mainguid='" & objList.goWGRecordSet("gguid").Value.ToString & "' and state<>''"
                strSql = strSql & " and tasktp=" & utils.SqlEncodeUnicode("REQR") & " and tguid=" & utils.SqlEncodeUnicode(sTaskGuid) & " "
                iCurUsedCount = db.getSQLCount2("", strSql)

                ' This is the same count for every other task, found through tguid<> instead of
                ' tguid=.
                strSql = "select count(gguid) as counts from prm_works where"
                strSql = strSql & " mainguid='" & objList.goWGRecordSet("gguid").Value.ToString & "' and state<>''"
                strSql = strSql & " and tasktp=" & utils.SqlEncodeUnicode("REQR") & " and tguid<>" & utils.SqlEncodeUnicode(sTaskGuid) & " "
                iOtherUsedCount = db.getSQLCount2("", strSql)

                If objList.gsWGShowType <> "" Then
                    sTmp = ""
                Else
                    ' A live checkbox appears only if the requirement is not yet in this task and
                    ' bCanAdd is True. For example, iCurUsedCount 1 gives a disabled box with an
                    ' empty value. The checkbox id carries the grid's row counter.
                    If iCurUsedCount = 0 And bCanAdd Then
                        sTmp = sTmp & "<input type='checkbox' name='check_addconf'  id='chk_data" & objList.giWGTRCount & "' value='" & objList.goWGRecordSet("gguid").Value.ToString & "' onclick=""javascript:delcheckall('" & objList.goWGRecordSet("gguid").Value.ToString & "', chk_data" & objList.giWGTRCount & ");"" >"
                    Else
                        sTmp = sTmp & "<input type='checkbox' name='check_addconf' value='' disabled>"
                    End If
                    ' The state icon follows the checkbox in the same cell.
                    sTmp = sTmp & utils.getStateImgHtml("PREQRSTATE", objList.goWGRecordSet("state").Value.ToString, "", "", "", "", "")
                End If
            Case "reference"
                If objList.gsWGShowType <> "" Then
                    ' Plain-text output shows the state's collection text instead of the usage
                    ' icons.
                    sTmp = utils.getCollInfo("PREQRSTATE", objList.goWGRecordSet("state").Value.ToString, "")
                Else
                    If iCurUsedCount <> 0 Then sTmp = sTmp & "<img src=""../images/clip.gif"" title=""" & utils.getRes("ptest_res", "ptTask_WorkBeUsed") & """ WIDTH=""8"" HEIGHT=""16"">"
                    ' For example, if two other tasks already use the requirement, the icon's
                    ' title ends in 2 and a red "(2)" follows.
                    If iOtherUsedCount <> 0 Then sTmp = sTmp & "<img src=""../images/assistant.gif"" width=""16px"" height=""16px"" title=""" & utils.getRes("ptest_res", "ptTask_WorkBeOthUsed") & iOtherUsedCount & """><font color=red>(" & iOtherUsedCount & ")</font>"
                End If
            Case "btime"
                If objList.gsWGShowType <> "" Then
                    ' Plain output and HTML format the same btime value through different utils
                    ' formatters.
                    sTmp = sTmp & utils.FmtTime100(objList.goWGRecordSet("btime").Value.ToString)
                Else
                    sTmp = sTmp & utils.FmtTime2(objList.goWGRecordSet("btime").Value.ToString)
                End If
            Case "reqrcd"
                If objList.gsWGShowType <> "" Then
                    sTmp = objList.goWGRecordSet(sFldNm).Value.ToString
                Else
                    ' The displayed code is HTML-encoded, and the link passes the row counter and
                    ' the guid to showdetailreqr.
                    sTmp = "<a href=""javascript:showdetailreqr(" & objList.giWGTRCount & ", '" & objList.goWGRecordSet("gguid").Value.ToString & "');"" alt=" & utils.getRes("reqr_res", "ptMsgViewDetail") & ">" & utils.HtmlEncode(objList.goWGRecordSet(sFldNm).Value.ToString) & "</a>"
                    ' A comma is added only before the second and later guids, so rows g1 then g2
                    ' give "g1,g2".
                    If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
                    sGuidListString = sGuidListString & objList.goWGRecordSet("gguid").Value.ToString & ""
                End If

            Case "reqroutline"
                If objList.gsWGShowType <> "" Then
                    sTmp = objList.goWGRecordSet(sFldNm).Value.ToString
                Else
                    ' The full outline is kept HTML-encoded in the title tooltip, while the
                    ' visible text is cut by GetBrief with the limit 30.
                    sTmp = "<font title=""" & utils.HtmlEncode(objList.goWGRecordSet(sFldNm).Value.ToString) & """>" & utils.GetBrief(utils.HtmlEncode(objList.goWGRecordSet(sFldNm).Value.ToString & ""), 30) & "</font>"
                End If
            Case Else
                ' Columns without their own Case get an empty string from this function.
                sTmp = ""
        End Select

        getTdFieldValue = sTmp
    End Function

End Class
