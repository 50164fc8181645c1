Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports seldenix.common

''' <summary>
''' Lists the bug reports tied to one task instance's work items and lets permitted users clear
''' those work items. Page_Load takes the project, task and filter values from the query string or
''' form and passes them to a GridPage as search conditions. When the posted action is DelWk, it
''' sends each posted work through a WorkflowPage to unassign it and change its report state, then
''' redirects. Otherwise it counts and queries the joined rows, decides bCanDelete and binds the
''' recordset to the grid together with the page. getTdFieldValue then renders the "callb" cells for
''' each row and reads page fields that Page_Load must set before binding.
''' </summary>
Public Class task_bugrdetail
    Inherits System.Web.UI.Page

    Protected msPguid, msUguid
    Protected sTaskGuid, i, arrTask, arrWorkGuid
    Protected sTaskType
    Protected sBugrGuid
    ''' <summary>
    ''' bCanDelete is read by getTdFieldValue for each row, so it must be settled before
    ''' WGBindRecordSet runs.
    ''' </summary>
    Protected bCanDelete, sAction, sKeyWord, sState, sVGuid, sMGuid, sUGuid
    ''' <summary>
    ''' While the grid renders, sGuidListString gains one bug report gguid for each HTML row.
    ''' </summary>
    Protected strWhere, strOrderBy, strSql, objRst, mlngTotalRds, sGuidListString
    Protected objList As New seldenix.common.GridPage
    Protected objWks As New seldenix.common.WorkflowPage

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '代码生成
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        WriteAspHeader()                '输出头

        '登录认证
        LoginCheck()

        '获取当前用户Guid
        msUguid = getLoginInfo("gguid")

        '获取工程Guid
        msPguid = Request.QueryString("pguid") & ""
        ' The query string wins, and the form is read only when the query string has no value.
        If msPguid = "" Then
            msPguid = Request.Form("pguid") & ""
        End If
        '如果没有工程Guid，使用记忆的工程
        If msPguid = "" Then
            ' With no pguid in either source, the remembered project from getLastPCd is used.
            msPguid = getLastPCd()
        End If

        '获取任务实例文件编号Guid
        sTaskGuid = Request.QueryString("tiid") & ""
        If sTaskGuid = "" Then
            sTaskGuid = Request.Form("tiid") & ""
        End If

        '获取操作类型
        sAction = Request.Form("act") & ""
        '任务类型
        sTaskType = UCase(Request.QueryString(".tp") & "")
        ' The type is upper-cased on both paths, so later comparisons with BUGRR and BUGRT ignore
        ' the case of the input.
        If sTaskType = "" Then
            sTaskType = UCase(Request.Form(".tp") & "")
        End If

        'Form Parameter
        sKeyWord = Request.Form("kwd") & ""
        sState = Request.Form("sstate") & ""
        sVGuid = Request.Form("vguid") & ""
        sMGuid = Request.Form("mguid") & ""
        sUGuid = Request.Form("uguid") & ""

        '初始化列表。
        objList.WGInit()
        objList.WGParamParse()

        '重置查询字段
        objList.WGResetSearchArray(8)
        ' The eight conditions fill the eight slots reserved just above. The keyword condition
        ' covers both the code and the outline columns.
        objList.WGAddSearch("bugr.bugrcd,bugr.bugroutline", "nkeyword", sKeyWord, "")
        objList.WGAddSearch("w.state", "text", sState, "")
        objList.WGAddSearch("bugr.vguid", "text", sVGuid, "")
        objList.WGAddSearch("bugr.mguid", "text", sMGuid, "")
        objList.WGAddSearch("bugr.uguid", "text", sUGuid, "")
        objList.WGAddSearch("bugr.pguid", "text", msPguid, "")
        objList.WGAddSearch("w.tguid", "text", sTaskGuid, "")
        objList.WGAddSearch("w.tasktp", "text", sTaskType, "")

        '获取任务数组
        arrTask = getTaskArray2(msPguid, sTaskGuid)
        '如果没有生成权限
        If arrTask(2) = "" Then
            ' An empty third element of the task array adds the always-false " 1 <>1 " before
            ' WGBuildSearchSQL runs, so the count is zero and no rows are listed.
            strWhere = strWhere & " 1 <>1 "
        End If

        strWhere = objList.WGBuildSearchSQL(strWhere)
        strOrderBy = objList.WGBuildOrderBySQL("bugr.btime desc", "bugr.btime desc")


        ' The delete branch runs before any counting and always ends in a redirect, so its
        ' requests never reach the listing below.
        If sAction = "DelWk" Then
            '没有删除权限时不执行
            If Not (IsArray(arrTask) AndAlso Not (arrTask(3) = "") AndAlso Not (arrTask(10) = "") AndAlso ((getPerm(msPguid, "padmin") Or getPerm(msPguid, "bugr_bconfirm")) Or msUguid = arrTask(9))) Then
                ' Response.Redirect with one argument ends the response, so nothing after it runs
                ' for a user without permission.
                Response.Redirect("task_view_work.aspx?" & getLastPCdUrl() & "&pguid=" & msPguid & "&tiid=" & sTaskGuid)
            End If
            objWks.WKSInit(msPguid, "form_Data", "../")
            ' Thirteen slots for thirteen actions: one REPORT_DELETE, then three MODIFY
            ' transitions out of each of the states Y, M, R and V.
            objWks.WKSResetActionsArray(13)
            objWks.WKSAddAction("REPORT_DELETE", "", "W_DELETE_D", "", getRes("infolist_res", "REPORT_ACTION_W_DELETE_D"), "", "", "", "", "")
            'Modify=>Assign
            objWks.WKSAddAction("MODIFY", "Y", "B_Y_M", "M", "", "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "Y", "B_Y_R", "R", "", "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "Y", "B_Y_V", "V", "", "", "", "", "", "")
            'Assign
            objWks.WKSAddAction("MODIFY", "M", "B_M_Y", "Y", "", "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "M", "B_M_R", "R", "", "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "M", "B_M_V", "V", "", "", "", "", "", "")
            'Rework
            objWks.WKSAddAction("MODIFY", "R", "B_R_M", "M", "", "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "R", "B_R_Y", "Y", "", "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "R", "B_R_V", "V", "", "", "", "", "", "")
            'reject
            objWks.WKSAddAction("MODIFY", "V", "B_V_Y", "Y", "", "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "V", "B_Y_M", "M", "", "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "V", "B_Y_R", "R", "", "", "", "", "", "")

            ' The posted list holds work gguids, which are the wguid values put on the row
            ' checkboxes.
            arrWorkGuid = Split(Request.Form("bugrlist"), ",")
            If IsArray(arrWorkGuid) Then
                ' The loop stops one short of UBound. For "a,b," the split gives a, b and an empty
                ' piece, UBound is 2, and i runs over 0 and 1.
                For i = 0 To UBound(arrWorkGuid) - 1
                    ' Single quotes are doubled because the work guid is placed straight into the
                    ' SQL literal.
                    strSql = "select mainguid from prm_works where gguid='" & Replace(arrWorkGuid(i) & "", "'", "''") & "'"
                    OpenDbRst("", strSql, objRst, False)
                    If Not objRst.EOF Then
                        sBugrGuid = objRst("mainguid").Value.ToString & ""
                    Else
                        ' A work with no prm_works row still goes on with an empty report guid.
                        sBugrGuid = ""
                    End If
                    ' The recordset is dropped before the next pass opens a new one into the same
                    ' variable.
                    objRst = Nothing

                    ' Only BUGRR and BUGRT works are unassigned and moved to W_DELETE_D. Every
                    ' other type is only logged.
                    If sTaskType = "BUGRR" Then
                        '执行工作
                        objWks.WKSUnassignWork("bugr_resulta", arrWorkGuid(i) & "")
                        objWks.WKSChangeReportState("bugr", "bugr_resulta", msPguid, sBugrGuid, arrWorkGuid(i) & "", "", "REPORT_DELETE", "W_DELETE_D", "Y", "", "")
                    ElseIf sTaskType = "BUGRT" Then
                        '审核工作
                        objWks.WKSUnassignWork("bugr_resultb", arrWorkGuid(i) & "")
                        objWks.WKSChangeReportState("bugr", "bugr_resultb", msPguid, sBugrGuid, arrWorkGuid(i) & "", "", "REPORT_DELETE", "W_DELETE_D", "Y", "", "")
                    End If
                    '调用日志函数
                    WriteLog2("TASK", getRes("pub_res", "ptLOG_WorkClear"), 3, arrWorkGuid(i))
                Next
            End If
            ' After all works are handled, control returns to the task work view for the same
            ' project and task.
            Response.Redirect("task_view_work.aspx?" & getLastPCdUrl() & "&pguid=" & msPguid & "&tiid=" & sTaskGuid)
        End If

        'Count Record
        strSql = "select count(*) from bugr INNER JOIN prm_works w on w.mainguid = bugr.gguid "
        If strWhere <> "" Then
            strSql = strSql & " where " & strWhere
        End If
        ' The count uses the same join and where clause as the main query. It gives the grid total
        ' and also gates bCanDelete.
        mlngTotalRds = getSQLCount2("", strSql)

        '是否可删除
        If IsArray(arrTask) Then
            ' Deleting is offered only when there is at least one row and task elements 3 and 10
            ' are set.
            If (mlngTotalRds > 0) And Not (arrTask(3) = "") And Not (arrTask(10) = "") Then
                If (getPerm(msPguid, "padmin") Or getPerm(msPguid, "bugr_bconfirm")) Or msUguid = arrTask(9) Then
                    bCanDelete = True
                Else
                    bCanDelete = False
                End If
            Else
                bCanDelete = False
            End If
        Else
            bCanDelete = False
        End If
        '搜索
        strSql = "SELECT bugr.gguid, bugr.bugrcd, bugr.bugroutline,bugr.btime,"
        strSql = strSql & " bugr.pguid,"
        strSql = strSql & " sys_project.pname, sys_pver.pvname, sys_pmodule.pmname,"
        strSql = strSql & " bugr.priority,bugr.severity,sys_user.uname,"
        strSql = strSql & " w.gguid as wguid,w.state as state "
        strSql = strSql & " FROM ((((("
        strSql = strSql & " bugr LEFT JOIN sys_pmodule ON bugr.mguid = sys_pmodule.gguid)"
        strSql = strSql & " LEFT JOIN sys_project ON bugr.pguid = sys_project.gguid)"
        strSql = strSql & " LEFT JOIN sys_pver ON bugr.vguid = sys_pver.gguid)"
        strSql = strSql & " LEFT JOIN sys_user ON bugr.uguid = sys_user.gguid)"
        strSql = strSql & " INNER JOIN prm_works w ON bugr.gguid = w.mainguid)"
        If strWhere <> "" Then
            strSql = strSql & " where " & strWhere
        End If
        If strOrderBy <> "" Then
            strSql = strSql & " order by " & strOrderBy
        End If
        ' A non-zero result from OpenDbRst is treated as failure: a database error message is
        ' written and the response ends.
        If OpenDbRst("", strSql, objRst, False) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If


        ' Eight column slots. The five columns marked "callb" are the ones getTdFieldValue
        ' handles.
        objList.WGResetColumnArray(8)
        ' The header checkbox calls doselectall inside try/catch, so a page without that script
        ' raises no error.
        objList.WGAddColumn("select", "callb", "", "<input type=""checkbox"" name=""checkall_addconf"" onclick=""javascript:try{doselectall();}catch(e){}"">" & getRes("bugr_res", "ptSEL_ALL"), "5%", "center", "noWrap")
        objList.WGAddColumn("state", "callb", "w.state", getRes("bugr_res", "ptBUGR_CURSTATE"), "5%", "center", "noWrap")
        objList.WGAddColumn("bugrcd", "callb", "bugr.bugrcd", getRes("bugr_res", "ptBUGR_CODE"), "10%", "center", "noWrap")
        objList.WGAddColumn("bugroutline", "callb", "bugr.bugroutline", getRes("bugr_res", "ptOutline"), "30%", "left", "")
        objList.WGAddColumn("pvname", "", "sys_pver.pvname", getRes("ptest_res", "ptVER_VALID"), "10%", "center", "noWrap")
        objList.WGAddColumn("pmname", "", "sys_pmodule.pmname", getRes("ptest_res", "ptMD_NAME"), "10%", "center", "noWrap")
        objList.WGAddColumn("uname", "", "sys_user.uname", getRes("bugr_res", "ptREPORT_MAN"), "5%", "center", "noWrap")
        objList.WGAddColumn("btime", "callb", "bugr.btime", getRes("bugr_res", "ptBUGR_ADDDATE"), "10%", "center", "noWrap")
        ' The page itself (Me) goes to the grid along with the total row count.
        objList.WGBindRecordSet(objRst, "objRst", "form_Data", "../", mlngTotalRds, Me)
        objRst = Nothing
        '调用导出
        If objList.WGExport(False) = True Then
            Response.End()
        End If

    End Sub

    ''' <summary>
    ''' Builds one cell from the current grid row, using the column key in aField(0). An empty
    ''' gsWGShowType means HTML output; any other value gets plain text.
    ''' </summary>
    Function getTdFieldValue(aField)
        Select Case aField(0)
            '可选择的
            Case "select"
                ' Outside HTML mode the selection column is blank.
                If objList.gsWGShowType <> "" Then
                    getTdFieldValue = ""
                ElseIf bCanDelete Then
                    ' The checkbox value is the row's work gguid, which DelWk later looks up. Its
                    ' id carries the grid's row counter, so each row's id differs.
                    getTdFieldValue = getTdFieldValue & "<input type='checkbox' name='check_addconf'  id='chk_data" & objList.giWGTRCount & "' value='" & objList.goWGRecordSet("wguid").Value.ToString & "' onclick=""javascript:delcheckall('" & objList.goWGRecordSet("wguid").Value.ToString & "', chk_data" & objList.giWGTRCount & ");"" >"
                Else
                    getTdFieldValue = getTdFieldValue & "<input type='checkbox' name='check_addconf' value='' disabled>"
                End If
            Case "btime"
                If objList.gsWGShowType <> "" Then
                    ' Export uses FmtTime100 and HTML uses FmtTime2 for the same btime value.
                    getTdFieldValue = getTdFieldValue & FmtTime100(objList.goWGRecordSet("btime").Value.ToString)
                Else
                    getTdFieldValue = getTdFieldValue & FmtTime2(objList.goWGRecordSet("btime").Value.ToString)
                End If
            Case "state"
                If objList.gsWGShowType <> "" Then
                    ' The state is shown as PWORKSTATE text for export and as an image for HTML.
                    getTdFieldValue = getCollInfo("PWORKSTATE", objList.goWGRecordSet(aField(0)).Value.ToString, "")
                Else
                    getTdFieldValue = getStateImgHtml("PWORKSTATE", objList.goWGRecordSet(aField(0)).Value.ToString, "", "", "", "", "")
                End If

            Case "bugrcd"
                If objList.gsWGShowType <> "" Then
                    getTdFieldValue = objList.goWGRecordSet(aField(0)).Value.ToString
                Else
                    ' The link passes the row counter and the bug report gguid to showdetailbugr.
                    getTdFieldValue = "<a href=""javascript:showdetailbugr(" & objList.giWGTRCount & ", '" & objList.goWGRecordSet("gguid").Value.ToString & "');"" alt=" & getRes("bugr_res", "ptMsgViewDetail") & ">"
                    getTdFieldValue = getTdFieldValue & HtmlEncode(objList.goWGRecordSet(aField(0)).Value.ToString & "") & "</a>"
                    '获得所有id的GuidList字符串，用于"一键关闭"功能
                    If sGuidListString <> "" Then
                        ' A comma goes before every id except the first, so three rows give
                        ' "a,b,c" with no trailing comma.
                        sGuidListString = sGuidListString & ","
                    End If
                    sGuidListString = sGuidListString & objList.goWGRecordSet("gguid").Value.ToString & ""
                End If
            Case "bugroutline"
                ' CSV gets the raw outline, other exports get it HTML-encoded, and HTML shows a
                ' 30-character brief with the full encoded text as its title.
                If objList.gsWGShowType = "CSV" Then
                    getTdFieldValue = objList.goWGRecordSet(aField(0)).Value.ToString
                ElseIf objList.gsWGShowType <> "" Then
                    getTdFieldValue = HtmlEncode(objList.goWGRecordSet(aField(0)).Value.ToString & "")
                Else
                    getTdFieldValue = "<font title=""" & HtmlEncode(objList.goWGRecordSet(aField(0)).Value.ToString()) & """>"
                    getTdFieldValue = getTdFieldValue & GetBrief(HtmlEncode(objList.goWGRecordSet(aField(0)).Value.ToString() & ""), 30) & "</font>"
                End If

            ' Columns not handled above, such as pvname, return an empty string.
            Case Else
                getTdFieldValue = ""
        End Select
    End Function
End Class
