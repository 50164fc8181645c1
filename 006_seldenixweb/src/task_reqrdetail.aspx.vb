Option Strict Off
Option Explicit On

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports seldenix.common
''' <summary>
''' Code-behind for the requirement list of one task: it reads the project and task ids, runs a
''' filtered, paged grid of requirement work items, and on an "DelWk" post unassigns the selected
''' work items and returns to the task view.
''' </summary>
Public Class task_reqrdetail
    Inherits Page

    ''' <summary>
    ''' Project id, taken from the query string, then the posted form, then utils.getLastPCd(); for
    ''' example, a request with no pguid in either source falls back to the last project used.
    ''' </summary>
    Protected msPguid
    Protected msUguid
    ''' <summary>
    ''' arrTask comes from utils.getTaskArray2; this page reads its entries 2, 3, 9 and 10, and
    ''' entry 9 is compared with the login user id to grant deletion.
    ''' </summary>
    Protected sTaskGuid, i, arrTask, arrWorkGuid, sReqrGuid
    ''' <summary>
    ''' Set only in Page_Load and read by getTdFieldValue to decide whether each row's checkbox is
    ''' enabled.
    ''' </summary>
    Protected bCanDelete
    Protected sAction, sKeyWord, sState, sVGuid, sMGuid, sUGuid

    ''' <summary>
    ''' objRst is reused for the per-item lookup and the grid query, and it is set to Nothing after
    ''' each use. sGuidListString collects requirement ids while rows are rendered.
    ''' </summary>
    Protected strWhere, strOrderBy, strSql, objRst, mlngTotalRds, sGuidListString
    Protected objList As New GridPage
    Protected objWks As New WorkflowPage

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The header is written and the login checked before any login info is read at the next
        ' line.
        utils.WriteAspHeader()
        utils.LoginCheck()

        msUguid = utils.getLoginInfo("gguid")
        msPguid = Request.QueryString("pguid") & ""
        If msPguid = "" Then
            msPguid = Request.Form("pguid") & ""
        End If
        If msPguid = "" Then
            msPguid = utils.getLastPCd()
        End If
        ' Task id, checked in the query string first and then in the posted form.
        sTaskGuid = Request.QueryString("tiid") & ""
        If sTaskGuid = "" Then
            sTaskGuid = Request.Form("tiid") & ""
        End If

        sAction = Request.Form("act") & ""

        sKeyWord = Request.Form("kwd") & ""

        sState = Request.Form("sstate") & ""

        sVGuid = Request.Form("vguid") & ""
        sMGuid = Request.Form("mguid") & ""
        sUGuid = Request.Form("uguid") & ""

        ' The grid object is initialised and its request parameters parsed before the search array
        ' is reset and filled.
        objList.WGInit()
        objList.WGParamParse()

        '初始化数组
        objList.WGResetSearchArray(8)

        objList.WGAddSearch("reqr.reqrcd,reqr.reqroutline", "nkeyword", sKeyWord, "")
        objList.WGAddSearch("w.state", "text", sState, "")
        objList.WGAddSearch("reqr.vguid", "text", sVGuid, "")
        objList.WGAddSearch("reqr.mguid", "text", sMGuid, "")
        objList.WGAddSearch("reqr.uguid", "text", sUGuid, "")
        objList.WGAddSearch("reqr.pguid", "text", msPguid, "")

        ' These last two filters limit rows to work items of this task whose task type is REQR.
        objList.WGAddSearch("w.tguid", "text", sTaskGuid, "")
        objList.WGAddSearch("w.tasktp", "text", "REQR", "")

        arrTask = utils.getTaskArray2(msPguid, sTaskGuid)

        ' A non-empty entry 2 adds the always-false condition 1<>1, so the count is 0, no rows are
        ' listed and bCanDelete ends up False.
        If arrTask(2) = "" Then
        Else
            strWhere = strWhere & " 1 <>1 "
        End If

        ' strWhere, possibly holding the 1<>1 condition, is passed to WGBuildSearchSQL, and the
        ' result is used as the WHERE text of both the count query and the grid query.
        strWhere = objList.WGBuildSearchSQL(strWhere)
        strOrderBy = objList.WGBuildOrderBySQL("reqr.btime desc", "reqr.btime desc")

        '执行归档,改变状态
        If sAction = "DelWk" AndAlso IsArray(arrTask) AndAlso (utils.getPerm(msPguid, "padmin") Or utils.getPerm(msPguid, "reqr_rconfirm") Or msUguid = arrTask(9)) Then
            objWks.WKSInit(msPguid, "form_Data", "../")
            ' Seven slots, matching the seven WKSAddAction calls that follow.
            objWks.WKSResetActionsArray(7)

            ' The loop below passes REPORT_DELETE with W_DELETE_D, the pair registered here, to
            ' WKSChangeReportState.
            objWks.WKSAddAction("REPORT_DELETE", "", "W_DELETE_D", "", utils.getRes("infolist_res", "REPORT_ACTION_W_DELETE_D"), "", "", "", "", "")

            objWks.WKSAddAction("MODIFY", "Y", "R_Y_A", "A", utils.getCollInfo("REQRACTION", "R_Y_A", ""), "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "Y", "R_Y_V", "V", utils.getCollInfo("REQRACTION", "R_Y_V", ""), "", "", "", "", "")

            objWks.WKSAddAction("MODIFY", "A", "R_A_Y", "Y", utils.getCollInfo("REQRACTION", "R_A_Y", ""), "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "A", "R_A_V", "V", utils.getCollInfo("REQRACTION", "R_A_V", ""), "", "", "", "", "")

            objWks.WKSAddAction("MODIFY", "V", "R_V_Y", "Y", utils.getCollInfo("REQRACTION", "R_V_Y", ""), "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "V", "R_Y_A", "A", utils.getCollInfo("REQRACTION", "R_Y_A", ""), "", "", "", "", "")

            ' reqrlist is a comma-separated list of prm_works ids; the loop stops at UBound - 1
            ' rather than at UBound.
            arrWorkGuid = Split(Request.Form("reqrlist"), ",")
            If IsArray(arrWorkGuid) Then
                For i = 0 To UBound(arrWorkGuid) - 1
                    ' Each work id is looked up for its mainguid, the requirement record it
                    ' belongs to; single quotes are doubled before the id is put into the SQL
                    ' text.
                    strSql = "select mainguid from prm_works where gguid='" & Replace(arrWorkGuid(i), "'", "''") & "'"
                    db.OpenDbRst("", strSql, objRst, False)
                    If Not objRst.EOF Then
                        sReqrGuid = objRst("mainguid").Value.ToString() & ""
                    Else
                        sReqrGuid = ""
                    End If
                    ' The recordset is released before the next pass opens it again.
                    objRst = Nothing

                    '卸下任务
                    objWks.WKSUnassignWork("reqr_result", arrWorkGuid(i) & "")
                    '状态日志
                    objWks.WKSChangeReportState("reqr", "reqr_result", msPguid, sReqrGuid, arrWorkGuid(i) & "", "", "REPORT_DELETE", "W_DELETE_D", "Y", "", "")
                    ' For each item the order is unassign, then record the state change, then
                    ' write the TASK log. When no prm_works row matches, sReqrGuid is an empty
                    ' string and is still passed on.
                    utils.WriteLog2("TASK", utils.getRes("pub_res", "ptLOG_WorkClear"), 3, arrWorkGuid(i))

                Next
            End If
            '可能是批量改。。
            Response.Redirect("task_view_work.aspx?" & utils.getLastPCdUrl() & "&pguid=" & msPguid & "&tiid=" & sTaskGuid)
        End If

        ' The count uses the inner join to prm_works and the same WHERE text as the grid query;
        ' the result is handed to WGBindRecordSet as the total for paging.
        strSql = "select count(*) from reqr INNER JOIN prm_works w on w.mainguid = reqr.gguid "
        If strWhere <> "" Then
            strSql = strSql & " where " & strWhere
        End If

        mlngTotalRds = db.getSQLCount2("", strSql)

        If IsArray(arrTask) Then
            ' Deletion also needs at least one row and non-empty arrTask entries 3 and 10; when
            ' any of these fails, or arrTask is not an array, bCanDelete is False whatever the
            ' permissions.
            If mlngTotalRds > 0 And arrTask(3) <> "" And arrTask(10) <> "" Then               '还是有可能存在没有
                If utils.getPerm(msPguid, "padmin") Or utils.getPerm(msPguid, "reqr_rconfirm") Or msUguid = arrTask(9) Then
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

        '展示grid
        strSql = "SELECT reqr.gguid, reqr.reqrcd, reqr.reqroutline,reqr.btime,"
        strSql = strSql & " reqr.reqrtp,reqr.pguid,"
        strSql = strSql & " sys_project.pname, sys_pver.pvname, sys_pmodule.pmname,"
        strSql = strSql & " reqr.priority,reqr.severity,sys_user.uname,"
        strSql = strSql & " w.gguid as wguid,w.state as state "
        ' The LEFT JOINs add project, version, module and user names, and a requirement with no
        ' match keeps null names; the INNER JOIN keeps only requirements that have a prm_works
        ' row.
        strSql = strSql & " FROM (((((" &
                          " reqr LEFT JOIN sys_pmodule ON reqr.mguid = sys_pmodule.gguid)" &
                          " LEFT JOIN sys_project ON reqr.pguid = sys_project.gguid)" &
                          " LEFT JOIN sys_pver ON reqr.vguid = sys_pver.gguid)" &
                          " LEFT JOIN sys_user ON reqr.uguid = sys_user.gguid)" &
                          " INNER JOIN prm_works w ON reqr.gguid = w.mainguid)"

        If strWhere <> "" Then
            strSql = strSql & " where " & strWhere
        End If

        If strOrderBy <> "" Then
            strSql = strSql & " order by " & strOrderBy
        End If

        ' A non-zero return from OpenDbRst is treated as failure, and the response ends with a
        ' database error message.
        If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        ' Nine slots for the nine columns. The columns marked "callb" are exactly the keys handled
        ' by getTdFieldValue.
        objList.WGResetColumnArray(9)
        objList.WGAddColumn("select", "callb", "", "<input type=""checkbox"" name=""checkall_addconf"" onclick=""javascript:try{doselectall();}catch(e){}"">" & utils.getRes("reqr_res", "ptSEL_ALL"), "5%", "center", "noWrap")
        objList.WGAddColumn("state", "callb", "w.state", utils.getRes("reqr_res", "ptREQR_CURSTATE"), "5%", "center", "noWrap")
        objList.WGAddColumn("reqrcd", "callb", "reqr.reqrcd", utils.getRes("reqr_res", "ptREQR_CODE"), "10%", "center", "noWrap")
        objList.WGAddColumn("reqroutline", "callb", "reqr.reqroutline", utils.getRes("reqr_res", "ptREQR_FUN_DESC"), "30%", "left", "")
        objList.WGAddColumn("pvname", "", "sys_pver.pvname", utils.getRes("ptest_res", "ptVER_VALID"), "10%", "center", "noWrap")
        objList.WGAddColumn("pmname", "", "sys_pmodule.pmname", utils.getRes("ptest_res", "ptMD_NAME"), "10%", "center", "noWrap")
        objList.WGAddColumn("reqrtp", "info:prm_reqtype", "reqr.reqrtp", utils.getRes("reqr_res", "ptreqr_TYPE"), "10%", "center", "noWrap")
        objList.WGAddColumn("uname", "", "sys_user.uname", utils.getRes("reqr_res", "ptREQR_ADD_MAN"), "5%", "center", "noWrap")
        objList.WGAddColumn("btime", "callb", "reqr.btime", utils.getRes("reqr_res", "ptREQR_ADDDATE"), "10%", "center", "noWrap")

        objList.WGBindRecordSet(objRst, "objRst", "form_Data", "../", mlngTotalRds, Me)
        objRst = Nothing

        ' When WGExport(False) returns True the response ends here, so nothing else is written
        ' after the export.
        If objList.WGExport(False) Then Response.End()

    End Sub
    '自定义的输出函数
    Function getTdFieldValue(aField)
        Select Case aField(0)
            Case "select"
                If objList.gsWGShowType <> "" Then
                    getTdFieldValue = ""
                Else
                    ' The checkbox value is the work id (wguid), and its id is numbered from
                    ' giWGTRCount. Without delete rights a disabled checkbox with an empty value
                    ' is shown.
                    If bCanDelete Then
                        getTdFieldValue = getTdFieldValue & "<input type='checkbox' name='check_addconf'  id='chk_data" & objList.giWGTRCount & "' value='" & objList.goWGRecordSet("wguid").Value.ToString() & "' onclick=""javascript:delcheckall('" & objList.goWGRecordSet("wguid").Value.ToString() & "', chk_data" & objList.giWGTRCount & ");"" >" & vbCrLf
                    Else
                        getTdFieldValue = getTdFieldValue & "<input type='checkbox' name='check_addconf' value='' disabled>"
                    End If
                End If
            Case "btime"
                If objList.gsWGShowType <> "" Then
                    ' FmtTime100 is used in plain mode and FmtTime2 in HTML mode, on the same
                    ' btime value.
                    getTdFieldValue = getTdFieldValue & utils.FmtTime100(objList.goWGRecordSet("btime").Value.ToString())
                Else
                    getTdFieldValue = getTdFieldValue & utils.FmtTime2(objList.goWGRecordSet("btime").Value.ToString())
                End If
            Case "state"
                If objList.gsWGShowType <> "" Then
                    ' The work state code is mapped through the PWORKSTATE collection: its text in
                    ' plain mode, its state image in HTML mode.
                    getTdFieldValue = utils.getCollInfo("PWORKSTATE", objList.goWGRecordSet(aField(0)).Value.ToString(), "")
                Else
                    getTdFieldValue = utils.getStateImgHtml("PWORKSTATE", objList.goWGRecordSet(aField(0)).Value.ToString(), "", "", "", "", "")
                End If
            Case "reqrcd"
                If objList.gsWGShowType <> "" Then
                    getTdFieldValue = objList.goWGRecordSet(aField(0)).Value.ToString()
                Else
                    ' The link text is HTML-encoded, and the link passes the row number and the
                    ' requirement id to showdetailreqr.
                    getTdFieldValue = "<a href=""javascript:showdetailreqr(" & objList.giWGTRCount & ", '" & objList.goWGRecordSet("gguid").Value.ToString() & "');"" alt=" & utils.getRes("reqr_res", "ptMsgViewDetail") & ">" & utils.HtmlEncode(objList.goWGRecordSet(aField(0)).Value.ToString() & "") & "</a>"
                    If sGuidListString <> "" Then
                        sGuidListString = sGuidListString & ","
                    End If
                    ' Requirement ids are appended in row order only in HTML mode; for example,
                    ' rows with ids a then b give "a,b".
                    sGuidListString = sGuidListString & objList.goWGRecordSet("gguid").Value.ToString() & ""
                End If
            Case "reqroutline"
                If objList.gsWGShowType <> "" Then
                    getTdFieldValue = objList.goWGRecordSet(aField(0)).Value.ToString()
                Else
                    ' The full encoded text goes in the title, while the cell shows it shortened
                    ' by GetBrief to 30.
                    getTdFieldValue = "<font title=""" & utils.HtmlEncode(objList.goWGRecordSet(aField(0)).Value.ToString()) & """>" & utils.GetBrief(utils.HtmlEncode(objList.goWGRecordSet(aField(0)).Value.ToString() & ""), 30) & "</font>"
                End If
            Case Else
                ' Any other column key yields an empty cell.
                getTdFieldValue = ""
        End Select
    End Function



#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

End Class
