' Lists the bug reports in states Y, M, R and V that match the posted keyword, state, version,
' module and user filters for one project, and lets a permitted user attach the ticked reports to
' a test task as work items. Page_Load reads the request and builds the search SQL through
' objList. It loads the task record to set bCanAdd. On a "toWk" post it registers workflow actions
' on objWks, assigns each ticked report to the task and redirects; otherwise it queries the rows
' and binds them to the grid. getTdFieldValue renders the "callb" cells for the current grid row,
' and its "select" case sets the usage counts that the later "reference" case reads.
Imports Microsoft.VisualBasic
Imports seldenix.common

Partial Public Class task_bugrlist
    Inherits System.Web.UI.Page

    Protected msPguid
    Protected msUguid
    Protected sTaskGuid
    Protected i
    Protected sWorkGuid
    Protected arrTask
    Protected arrBugrGuid
    ''' <summary>
    ''' Set per row in the "select" cell and read again in the "reference" cell, so that column must
    ''' be added before "reference".
    ''' </summary>
    Protected iCurUsedCount
    Protected iOtherUsedCount
    Protected sTaskType
    ''' <summary>
    ''' Decides both whether the "toWk" post is acted on and whether row checkboxes are enabled.
    ''' </summary>
    Protected bCanAdd
    Protected sAction
    Protected sKeyWord
    Protected sState
    Protected sVGuid
    Protected sMGuid
    Protected sUGuid
    Protected strWhere
    Protected strOrderBy
    Protected strSql
    Protected objRst
    Protected mlngTotalRds
    ''' <summary>
    ''' Comma-joined gguids of the rows rendered interactively, built up in the "bugrcd" cell.
    ''' </summary>
    Protected sGuidListString
    Protected objList As New seldenix.common.GridPage()
    Protected objWks As New seldenix.common.WorkflowPage()

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意:  以下过程是 Web 窗体设计器所必需的
    '不要使用代码编辑器修改它。
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置用户代码以初始化页面
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Utils.WriteAspHeader()
        Utils.LoginCheck()

        msUguid = Utils.getLoginInfo("gguid")
        ' Project guid is taken from the query string first, then the form, then the last project
        ' used.
        msPguid = Request.QueryString("pguid") & ""
        If msPguid = "" Then msPguid = Request.Form("pguid") & ""
        If msPguid = "" Then msPguid = Utils.getLastPCd

        sTaskGuid = Request.QueryString("tiid") & ""
        If sTaskGuid = "" Then sTaskGuid = Request.Form("tiid") & ""

        sAction = Request.Form("act") & ""

        ' Upper-cased so the comparisons with "BUGRR" and "BUGRT" ignore the case of the posted
        ' value.
        sTaskType = UCase(Request.QueryString(".tp") & "")
        If sTaskType = "" Then sTaskType = UCase(Request.Form(".tp") & "")


        sKeyWord = Request.Form("kwd") & ""
        sState = Request.Form("sstate") & ""
        sVGuid = Request.Form("vguid") & ""
        sMGuid = Request.Form("mguid") & ""
        sUGuid = Request.Form("uguid") & ""

        objList.WGInit()
        objList.WGParamParse()
        ' Sized for exactly the six WGAddSearch calls that follow.
        objList.WGResetSearchArray(6)
        objList.WGAddSearch("bugr.bugrcd,bugr.bugroutline", "nkeyword", sKeyWord, "")

        objList.WGAddSearch("bugr.state", "text", sState, "")
        objList.WGAddSearch("bugr.vguid", "text", sVGuid, "")
        objList.WGAddSearch("bugr.mguid", "text", sMGuid, "")
        objList.WGAddSearch("bugr.uguid", "text", sUGuid, "")

        ' Project filter is always added, so rows are limited to the resolved project.
        objList.WGAddSearch("bugr.pguid", "text", msPguid, "") '关于项目的搜索条件

        arrTask = Utils.getTaskArray2(msPguid, sTaskGuid)   '获取该测试任务的状态

        ' An always-false predicate, so when the task's third field is empty the count and list
        ' queries return no rows.
        If arrTask(2) = "" Then strWhere &= " 1 <>1 " '检查该测试任务是否可用

        strWhere = objList.WGBuildSearchSQL(strWhere)
        strOrderBy = objList.WGBuildOrderBySQL("bugr.btime desc", "bugr.btime desc")


        '能否添加'
        If IsArray(arrTask) Then
            ' Adding needs task fields 3 and 10 to be filled and field 5 to be "N" or "P", plus
            ' either project-admin or bugr_bconfirm permission, or the login user matching task
            ' field 9.
            If arrTask(3) <> "" And arrTask(10) <> "" And (arrTask(5) = "N" Or arrTask(5) = "P") Then
                If (Utils.getPerm(msPguid, "padmin") Or Utils.getPerm(msPguid, "bugr_bconfirm")) Or (msUguid = arrTask(9)) Then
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


        ' Assigning runs only for a permitted user, the "toWk" action and one of the two bug task
        ' types; any other type falls through to the normal listing.
        If bCanAdd And sAction = "toWk" And (sTaskType = "BUGRR" Or sTaskType = "BUGRT") Then
            objWks.WKSInit(msPguid, "form_Data", "../")
            ' Sized for the thirteen WKSAddAction calls below: one submit action plus three MODIFY
            ' transitions out of each of Y, M, R and V.
            objWks.WKSResetActionsArray(13)

            objWks.WKSAddAction("REPORT_SUBMIT", "", "W__P", "P", Utils.getRes("infolist_res", "REPORT_ACTION_W__P"), "", "", "", "", "")

            objWks.WKSAddAction("MODIFY", "Y", "B_Y_M", "M", "", "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "Y", "B_Y_R", "R", "", "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "Y", "B_Y_V", "V", "", "", "", "", "", "")

            objWks.WKSAddAction("MODIFY", "M", "B_M_Y", "Y", "", "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "M", "B_M_R", "R", "", "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "M", "B_M_V", "V", "", "", "", "", "", "")

            objWks.WKSAddAction("MODIFY", "R", "B_R_M", "M", "", "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "R", "B_R_Y", "Y", "", "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "R", "B_R_V", "V", "", "", "", "", "", "")

            objWks.WKSAddAction("MODIFY", "V", "B_V_Y", "Y", "", "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "V", "B_Y_M", "M", "", "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "V", "B_Y_R", "R", "", "", "", "", "", "")

            ' The loop stops at UBound - 1, so the posted list is expected to end with a comma:
            ' "a,b," splits to a, b and "", and only a and b are assigned.
            arrBugrGuid = Split(Request.Form("bugrlist"), ",")
            If IsArray(arrBugrGuid) Then
                For i = 0 To UBound(arrBugrGuid) - 1
                    ' The returned work guid links the state change and log entry below to this
                    ' assignment.
                    sWorkGuid = objWks.WKSAssignWork(sTaskType, sTaskGuid, arrBugrGuid(i))
                    If sTaskType = "BUGRR" Then
                        ' BUGRR tasks record their result in bugr_resulta, while BUGRT tasks use
                        ' bugr_resultb.
                        objWks.WKSChangeReportState("bugr", "bugr_resulta", msPguid, arrBugrGuid(i), sWorkGuid, "P", "REPORT_SUBMIT", "W__P", "Y", "", "")
                    ElseIf sTaskType = "BUGRT" Then
                        objWks.WKSChangeReportState("bugr", "bugr_resultb", msPguid, arrBugrGuid(i), sWorkGuid, "P", "REPORT_SUBMIT", "W__P", "Y", "", "")
                    End If

                    Utils.WriteLog2("TASK", Utils.getRes("pub_res", "ptLOG_WorkADD"), 3, arrBugrGuid(i))
                Next
            End If
            ' After assigning, control leaves for the task's work view, so the list below is not
            ' rendered on this post.
            Response.Redirect("task_view_work.aspx?" & Utils.getLastPCdUrl & "&pguid=" & msPguid & "&tiid=" & sTaskGuid)
        End If

        ' Uses the same state set and where clause as the list query so the paging total matches
        ' the rows shown.
        strSql = "select count(gguid) from bugr where state in ('Y','M','R','V')"
        If strWhere <> "" Then strSql &= " and " & strWhere
        mlngTotalRds = db.getSQLCount2("", strSql)

        strSql = "SELECT bugr.gguid as gguid,bugr.bugrcd,bugr.bugroutline," &
                "bugr.state,bugr.btime,sys_project.pname," &
                " sys_pver.pvname, sys_pmodule.pmname,sys_user.uname " &
                "FROM ((((bugr LEFT JOIN sys_pmodule ON bugr.mguid = sys_pmodule.gguid)" &
                " LEFT JOIN sys_project ON bugr.pguid = sys_project.gguid)LEFT JOIN sys_pver ON bugr.vguid = sys_pver.gguid)LEFT JOIN sys_user ON bugr.uguid = sys_user.gguid)  where state in ('Y','M','R','V')"
        If strWhere <> "" Then strSql &= " and " & strWhere
        If strOrderBy <> "" Then strSql &= " order by " & strOrderBy
        ' A non-zero return means the query failed; the page writes the error text and stops.
        If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
            Response.Write(Utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        ' Sized for the eight columns below.
        objList.WGResetColumnArray(8)
        objList.WGAddColumn("select", "callb", "", "<input type=""checkbox"" name=""checkall_addconf"" onclick=""javascript:try{doselectall();}catch(e){}"">" & Utils.getRes("bugr_res", "ptSEL_ALL"), "5%", "center", "noWrap")
        objList.WGAddColumn("reference", "callb", "", Utils.getRes("bugr_res", "ptBUGR_CURSTATE"), "5%", "center", "noWrap")
        objList.WGAddColumn("bugrcd", "callb", "bugr.bugrcd", Utils.getRes("bugr_res", "ptBUGR_CODE"), "10%", "center", "noWrap")
        objList.WGAddColumn("bugroutline", "callb", "bugr.bugroutline", Utils.getRes("bugr_res", "ptOutline"), "30%", "left", "")
        objList.WGAddColumn("pvname", "", "sys_pver.pvname", Utils.getRes("ptest_res", "ptVER_VALID"), "10%", "center", "noWrap")
        objList.WGAddColumn("pmname", "", "sys_pmodule.pmname", Utils.getRes("ptest_res", "ptMD_NAME"), "10%", "center", "noWrap")
        objList.WGAddColumn("uname", "", "sys_user.uname", Utils.getRes("bugr_res", "ptREPORT_MAN"), "5%", "center", "noWrap")
        objList.WGAddColumn("btime", "callb", "bugr.btime", Utils.getRes("bugr_res", "ptBUGR_ADDDATE"), "10%", "center", "noWrap")

        ' Passes the total count and this page so the grid can page the rows and call back for
        ' cell values.
        objList.WGBindRecordSet(objRst, "objRst", "form_Data", "../", mlngTotalRds, Me)
        objRst = Nothing

        ' When an export was requested the grid has written the output, so the page ends here.
        If objList.WGExport(False) Then
            Response.End()
        End If

    End Sub

    ''' <summary>
    ''' aField(0) is the column key; the result starts as Nothing and is appended to with &amp;= in
    ''' most branches.
    ''' </summary>
    Function getTdFieldValue(ByVal aField)
        Select Case aField(0)
            Case "select"
                ' Counts this row's non-empty-state work items of the same task type under the
                ' current task.
                strSql = "select count(gguid) as counts from prm_works where"
                strSql &= " mainguid='" & objList.goWGRecordSet("gguid").Value.ToString & "' and state<>''"
                strSql &= " and tasktp=" & Utils.SqlEncodeUnicode(sTaskType) & " and tguid='" & Replace(sTaskGuid, "'", "''") & "' "
                iCurUsedCount = db.getSQLCount2("", strSql)

                ' Same count with tguid <> the current task, giving usage by other tasks.
                strSql = "select count(gguid) as counts from prm_works where"
                strSql &= " mainguid='" & objList.goWGRecordSet("gguid").Value.ToString & "' and state<>''"
                strSql &= " and tasktp=" & Utils.SqlEncodeUnicode(sTaskType) & " and tguid<>'" & Replace(sTaskGuid, "'", "''") & "' "
                iOtherUsedCount = db.getSQLCount2("", strSql)
                '说明是候选作业的时候才写多选的作业框'
                If objList.gsWGShowType <> "" Then
                    getTdFieldValue = ""
                Else
                    ' The checkbox carries the row gguid only if the report is not yet used in
                    ' this task and adding is allowed; otherwise a disabled empty box is shown.
                    If iCurUsedCount = 0 And bCanAdd Then
                        getTdFieldValue &= "<input type='checkbox' name='check_addconf'  id='chk_data" & objList.giWGTRCount & "' value='" & objList.goWGRecordSet("gguid").Value.ToString & "' onclick=""javascript:delcheckall('" & objList.goWGRecordSet("gguid").Value.ToString & "', chk_data" & objList.giWGTRCount & ");"" >"
                    Else
                        getTdFieldValue &= "<input type='checkbox' name='check_addconf' value='' disabled>"
                    End If
                    getTdFieldValue &= Utils.getStateImgHtml("PBUGRSTATE", objList.goWGRecordSet("state").Value.ToString, "", "", "", "", "")
                End If

            Case "reference"
                If objList.gsWGShowType <> "" Then
                    getTdFieldValue = Utils.getCollInfo("PBUGRSTATE", objList.goWGRecordSet("state").Value.ToString, "")
                Else
                    ' Icons mark use in this task and, with the count in red, use by other tasks;
                    ' both rely on the counts set in the "select" cell.
                    If iCurUsedCount <> 0 Then getTdFieldValue &= "<img src=""../images/clip.gif"" title=""" & Utils.getRes("ptest_res", "ptTask_WorkBeUsed") & """ WIDTH=""8"" HEIGHT=""16"">"
                    If iOtherUsedCount <> 0 Then getTdFieldValue &= "<img src=""../images/assistant.gif"" width=""16px"" height=""16px"" title=""" & Utils.getRes("ptest_res", "ptTask_WorkBeOthUsed") & iOtherUsedCount & """><font color=red>(" & iOtherUsedCount & ")</font>"
                End If

            ' Export output and screen output use different time formats.
            Case "btime" '录入时间
                If objList.gsWGShowType <> "" Then
                    getTdFieldValue &= Utils.FmtTime100(objList.goWGRecordSet("btime").Value.ToString())

                Else
                    getTdFieldValue &= Utils.FmtTime2(objList.goWGRecordSet("btime").Value.ToString())
                End If
            Case "bugrcd"
                If objList.gsWGShowType <> "" Then
                    getTdFieldValue = objList.goWGRecordSet(aField(0)).Value.ToString
                Else
                    ' Interactive mode links the code to a detail script call with the row index
                    ' and gguid.
                    getTdFieldValue &= "<a href=""javascript:showdetailbugr(" & objList.giWGTRCount & ", '" & objList.goWGRecordSet("gguid").Value.ToString & "');"" alt=" & Utils.getRes("bugr_res", "ptMsgViewDetail") & ">"
                    getTdFieldValue &= Utils.HtmlEncode(objList.goWGRecordSet(aField(0)).Value.ToString) & "</a>"

                    ' A comma is added only between entries, e.g. "g1" then "g1,g2".
                    If sGuidListString <> "" Then sGuidListString &= ","
                    sGuidListString &= objList.goWGRecordSet("gguid").Value.ToString

                End If
            Case "bugroutline"
                ' CSV gets the raw outline, other exports get it HTML-encoded, and the screen
                ' shows the first 30 characters with the full encoded text as a tooltip.
                If objList.gsWGShowType = "CSV" Then
                    getTdFieldValue = objList.goWGRecordSet(aField(0)).Value.ToString
                ElseIf objList.gsWGShowType <> "" Then
                    getTdFieldValue = Utils.HtmlEncode(objList.goWGRecordSet(aField(0)).Value.ToString & "")
                Else
                    getTdFieldValue = "<font title=""" & _
                                      Utils.HtmlEncode(objList.goWGRecordSet(aField(0)).Value.ToString) & _
                                      """>" & _
                                      Utils.GetBrief(Utils.HtmlEncode(objList.goWGRecordSet(aField(0)).Value.ToString & ""), 30) & "</font>"
                End If

            ' Columns without a custom rendering produce an empty cell from this function.
            Case Else
                getTdFieldValue = ""
        End Select
    End Function
End Class
