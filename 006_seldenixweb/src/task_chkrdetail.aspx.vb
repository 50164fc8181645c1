Imports seldenix.common.db
Imports seldenix.common.utils
Imports System.Web
Imports System.Web.UI

''' <summary>
''' Lists the check records (chkr) attached as works to one task of a project, filtered by keyword,
''' state, version, module and user, and lets authorised users unassign selected works and mark them
''' deleted. Page_Load reads the project and task ids and the filters, builds one WHERE and ORDER BY
''' through objList, and handles a posted "DelWk" action before anything is listed. It then counts
''' and selects the matching rows, decides bCanDelete and binds the recordset to the grid.
''' getTdFieldValue renders the "callb" cells from the grid's current row, reading bCanDelete, and
''' outputs plain text instead of HTML whenever gsWGShowType is set.
''' </summary>
Public Class task_chkrdetail
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Project guid, taken from the query string, then the posted form, then getLastPCd; used in
    ''' every filter, permission check and redirect.
    ''' </summary>
    Protected msPguid
    ''' <summary>
    ''' Guid of the logged-in user, compared with arrTask(9) as an alternative to the padmin and
    ''' chkr_cconfirm permissions.
    ''' </summary>
    Protected msUguid
    Protected sTaskGuid
    Protected i
    ''' <summary>
    ''' Task data from getTaskArray2; this page reads items 2, 3, 9 and 10.
    ''' </summary>
    Protected arrTask
    Protected arrWorkGuid
    Protected sChkrGuid
    ''' <summary>
    ''' Set in Page_Load before binding, so getTdFieldValue can enable or disable each row's
    ''' checkbox.
    ''' </summary>
    Protected bCanDelete
    Protected sAction
    Protected sKeyWord, sState, sVGuid, sMGuid, sUGuid
    Protected strWhere, strOrderBy, strSql, objRst, mlngTotalRds
    ''' <summary>
    ''' Chkr guids gathered while chkrcd cells are rendered, e.g. "g1,g2" after two rows.
    ''' </summary>
    Protected sGuidListString
    Protected objList As New common.GridPage
    Protected objWks As New common.WorkflowPage
#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        
    End Sub
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        WriteAspHeader()
        LoginCheck()
        msUguid = getLoginInfo("gguid")
        msPguid = Request.QueryString("pguid") & ""
        If msPguid = "" Then msPguid = Request.Form("pguid") & ""
        If msPguid = "" Then msPguid = getLastPCd()
        sTaskGuid = Request.QueryString("tiid") & ""
        If sTaskGuid = "" Then sTaskGuid = Request.Form("tiid") & ""
        sAction = Request.Form("act") & ""
        sKeyWord = Request.Form("kwd") & ""
        sState = Request.Form("sstate") & ""
        sVGuid = Request.Form("vguid") & ""
        sMGuid = Request.Form("mguid") & ""
        sUGuid = Request.Form("uguid") & ""

        objList.WGInit()
        objList.WGParamParse()

        ' Sized for the eight WGAddSearch calls below; the last three pin the list to the current
        ' project, the current task and works of type CHKR.
        objList.WGResetSearchArray(8)
        objList.WGAddSearch("chkr.chkrcd,chkr.chkroutline", "nkeyword", sKeyWord, "")
        objList.WGAddSearch("w.state", "text", sState, "")
        objList.WGAddSearch("chkr.vguid", "text", sVGuid, "")
        objList.WGAddSearch("chkr.mguid", "text", sMGuid, "")
        objList.WGAddSearch("chkr.uguid", "text", sUGuid, "")
        objList.WGAddSearch("chkr.pguid", "text", msPguid, "")
        objList.WGAddSearch("w.tguid", "text", sTaskGuid, "")
        objList.WGAddSearch("w.tasktp", "text", "CHKR", "")

        arrTask = getTaskArray2(msPguid, sTaskGuid)
        ' An empty item 2 seeds the always-false condition 1 <>1, so both the count and the list
        ' return no rows.
        If arrTask(2) = "" Then strWhere = strWhere & " 1 <>1 "

        ' strWhere is passed in so the seeded condition is combined with the search conditions.
        strWhere = objList.WGBuildSearchSQL(strWhere)
        strOrderBy = objList.WGBuildOrderBySQL("chkr.btime desc", "chkr.btime desc")

        If sAction = "DelWk" Then
            Call objWks.WKSInit(msPguid, "form_Data", "../")
            ' Seven actions: one REPORT_DELETE and six MODIFY transitions among states Y, T and V;
            ' the loop below requests REPORT_DELETE with W_DELETE_D.
            objWks.WKSResetActionsArray(7)
            objWks.WKSAddAction("REPORT_DELETE", "", "W_DELETE_D", "", getRes("infolist_res", "REPORT_ACTION_W_DELETE_D"), "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "Y", "C_Y_T", "T", getRes("infolist_res", "CHKRACTION_C_Y_T"), "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "Y", "C_Y_V", "V", getRes("infolist_res", "CHKRACTION_C_Y_V"), "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "T", "C_T_Y", "Y", getRes("infolist_res", "CHKRACTION_C_T_Y"), "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "T", "C_Y_V", "V", getRes("infolist_res", "CHKRACTION_C_Y_V"), "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "V", "C_V_Y", "Y", getRes("infolist_res", "CHKRACTION_C_V_Y"), "", "", "", "", "")
            objWks.WKSAddAction("MODIFY", "V", "C_Y_T", "T", getRes("infolist_res", "CHKRACTION_C_Y_T"), "", "", "", "", "")
            ' The posted value is a comma-separated list of work guids (prm_works.gguid).
            arrWorkGuid = Split(Request.Form("chkrlist"), ",")

            ' Deleting needs padmin, chkr_cconfirm, or the current user matching arrTask(9).
            If IsArray(arrWorkGuid) AndAlso (getPerm(msPguid, "padmin") Or getPerm(msPguid, "chkr_cconfirm") Or msUguid = arrTask(9)) Then
                ' The loop stops one short of UBound, so "w1,w2," splits into three items and only
                ' w1 and w2 are processed.
                For i = 0 To UBound(arrWorkGuid) - 1
                    ' Single quotes are doubled so the guid stays inside the SQL string literal.
                    strSql = "select mainguid from prm_works where gguid='" & Replace(arrWorkGuid(i) & "", "'", "''") & "'"
                    Call OpenDbRst("", strSql, objRst, False)
                    If Not objRst.EOF Then
                        sChkrGuid = objRst("mainguid").Value.ToString & ""
                    Else
                        sChkrGuid = ""
                    End If
                    ' The lookup recordset is released before the workflow calls; an unknown work
                    ' leaves sChkrGuid empty.
                    objRst = Nothing
                    Call objWks.WKSUnassignWork("chkr_result", arrWorkGuid(i) & "")
                    Call objWks.WKSChangeReportState("chkr", "chkr_result", msPguid, sChkrGuid, arrWorkGuid(i) & "", "", "REPORT_DELETE", "W_DELETE_D", "Y", "", "")

                    Call WriteLog2("TASK", getRes("pub_res", "ptLOG_WorkClear"), 3, arrWorkGuid(i))
                Next
            End If
            ' Response.Redirect ends the response by default, so a DelWk post never reaches the
            ' listing code below.
            Response.Redirect("task_view_work.aspx?" & getLastPCdUrl() & "&pguid=" & msPguid & "&tiid=" & sTaskGuid)
        End If

        ' Uses the same inner join and WHERE as the list query, so mlngTotalRds matches the rows
        ' the grid pages through.
        strSql = "select count(*) from chkr INNER JOIN prm_works w on w.mainguid = chkr.gguid "
        If strWhere <> "" Then
            strSql = strSql & " where " & strWhere
        End If
        mlngTotalRds = getSQLCount2("", strSql)

        If IsArray(arrTask) Then
            ' Deletion is offered only when rows exist, task items 3 and 10 are non-empty and the
            ' user has the rights checked above.
            If (mlngTotalRds > 0) And Not (arrTask(3) = "") And Not (arrTask(10) = "") Then
                If (getPerm(msPguid, "padmin") Or getPerm(msPguid, "chkr_cconfirm")) Or msUguid = arrTask(9) Then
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

        strSql = "SELECT chkr.gguid, chkr.chkrcd, chkr.chkroutline,chkr.btime,"
        strSql = strSql & " chkr.testtp,chkr.pguid,chkr.chkrtestdesc, "
        strSql = strSql & " sys_project.pname, sys_pver.pvname, sys_pmodule.pmname,"
        strSql = strSql & " chkr.priority,chkr.severity,sys_user.uname,"
        strSql = strSql & " w.gguid as wguid,w.state as state "
        ' The nested parentheses wrap each join in turn; the LEFT JOINs keep chkr rows lacking a
        ' project, version, module or user, while the INNER JOIN yields one row per work.
        strSql = strSql & " FROM ((((("
        strSql = strSql & " chkr LEFT JOIN sys_pmodule ON chkr.mguid = sys_pmodule.gguid)"
        strSql = strSql & " LEFT JOIN sys_project ON chkr.pguid = sys_project.gguid)"
        strSql = strSql & " LEFT JOIN sys_pver ON chkr.vguid = sys_pver.gguid)"
        strSql = strSql & " LEFT JOIN sys_user ON chkr.uguid = sys_user.gguid)"
        strSql = strSql & " INNER JOIN prm_works w ON chkr.gguid = w.mainguid)"
        If strWhere <> "" Then
            strSql = strSql & " where " & strWhere
        End If
        If strOrderBy <> "" Then
            strSql = strSql & " order by " & strOrderBy
        End If

        ' A failed query writes the database error text and stops the page.
        If OpenDbRst("", strSql, objRst, False) <> 0 Then Response.Write(getRes("pub_res", "gsDataBaseError")) : Response.End()

        ' Nine columns normally; the tenth is chkrtestdesc, added only when gsWGShowType is set.
        If objList.gsWGShowType = "" Then
            objList.WGResetColumnArray(9)
        Else
            objList.WGResetColumnArray(10)
        End If

        ' The header cell carries a select-all checkbox that calls doselectall.
        objList.WGAddColumn("select", "callb", "", "<input type=" & """" & "checkbox" & """" & " name=" & """" & "checkall_addconf" & """" & " onclick=" & """javascript:try{doselectall();}catch(e){}""" & ">" & getRes("chkr_res", "ptSEL_ALL"), "5%", "center", "noWrap")
        objList.WGAddColumn("state", "callb", "w.state", getRes("chkr_res", "ptCHKR_CURSTATE"), "5%", "center", "noWrap")
        objList.WGAddColumn("chkrcd", "callb", "chkr.chkrcd", getRes("chkr_res", "ptCHKR_CODE"), "10%", "center", "noWrap")
        objList.WGAddColumn("chkroutline", "callb", "chkr.chkroutline", getRes("chkr_res", "ptCHKR_FUN_DESC"), "30%", "left", "")
        objList.WGAddColumn("pvname", "", "sys_pver.pvname", getRes("ptest_res", "ptVER_VALID"), "10%", "center", "noWrap")
        objList.WGAddColumn("pmname", "", "sys_pmodule.pmname", getRes("ptest_res", "ptMD_NAME"), "10%", "center", "noWrap")
        objList.WGAddColumn("testtp", "info:prm_testtype", "chkr.testtp", getRes("chkr_res", "ptCHKR_TYPE"), "10%", "center", "noWrap")
        objList.WGAddColumn("uname", "", "sys_user.uname", getRes("chkr_res", "ptCHKR_ADD_MAN"), "5%", "center", "noWrap")
        If objList.gsWGShowType <> "" Then
            objList.WGAddColumn2("chkrtestdesc", "decode", "chkr.chkrtestdesc", getRes("chkr_res", "ptCHKR_OPERATION"), "5%", "center", "noWrap", "N")
        End If
        objList.WGAddColumn("btime", "callb", "chkr.btime", getRes("chkr_res", "ptCHKR_ADDDATE"), "10%", "center", "noWrap")

        ' Me is passed along with the recordset; the columns marked "callb" are exactly the keys
        ' getTdFieldValue handles.
        Call objList.WGBindRecordSet(objRst, "objRst", "form_Data", "../", mlngTotalRds, Me)
        objRst = Nothing

        ' When WGExport returns True the response is closed so no page markup follows.
        If objList.WGExport(False) Then
            Response.End()
        End If

    End Sub
    ''' <summary>
    ''' Returns the cell content for the column whose key is aField(0), using the grid's current
    ''' record and row counter; unknown keys give an empty string.
    ''' </summary>
    Function getTdFieldValue(ByVal aField)
        Select Case aField(0)
            Case "select"

                ' When gsWGShowType is set the selection column is left blank.
                If objList.gsWGShowType <> "" Then
                    getTdFieldValue = ""
                Else
                    If bCanDelete Then
                        ' The checkbox value is the work guid, not the chkr guid, and its id
                        ' includes the row counter, e.g. chk_data3 for row 3.
                        getTdFieldValue = getTdFieldValue & "<input type='checkbox' name='check_addconf' "
                        getTdFieldValue = getTdFieldValue & " id='chk_data" & objList.giWGTRCount & "'"
                        getTdFieldValue = getTdFieldValue & " value='" & objList.goWGRecordSet("wguid").Value.ToString & "'"
                        getTdFieldValue = getTdFieldValue & " onclick=""javascript:delcheckall('" & objList.goWGRecordSet("wguid").Value.ToString & "', chk_data" & objList.giWGTRCount & ");"" >"
                    Else
                        ' Without delete rights every row still shows a checkbox, but disabled and
                        ' empty.
                        getTdFieldValue = getTdFieldValue & "<input type='checkbox' name='check_addconf' value='' disabled>"
                    End If
                End If
            Case "btime"
                If objList.gsWGShowType <> "" Then
                    ' FmtTime100 is used when gsWGShowType is set, FmtTime2 otherwise.
                    getTdFieldValue = getTdFieldValue & FmtTime100(objList.goWGRecordSet("btime").Value.ToString)
                Else
                    getTdFieldValue = getTdFieldValue & FmtTime2(objList.goWGRecordSet("btime").Value.ToString)
                End If

            Case "state"
                If objList.gsWGShowType <> "" Then
                    ' Text from getCollInfo when gsWGShowType is set, otherwise an image from
                    ' getStateImgHtml, both looked up under PWORKSTATE.
                    getTdFieldValue = getCollInfo("PWORKSTATE", objList.goWGRecordSet(aField(0)).Value.ToString, "")
                Else
                    getTdFieldValue = getStateImgHtml("PWORKSTATE", objList.goWGRecordSet(aField(0)).Value.ToString, "", "", "", "", "")
                End If
            Case "chkrcd"
                If objList.gsWGShowType <> "" Then
                    getTdFieldValue = objList.goWGRecordSet(aField(0)).Value.ToString
                Else
                    ' The link passes the row counter and the chkr guid to showdetailchkr; the
                    ' code itself is HTML-encoded.
                    getTdFieldValue = "<a href=""javascript:showdetailchkr(" & objList.giWGTRCount & ", '" & objList.goWGRecordSet("gguid").Value.ToString & "');"" alt=" & getRes("chkr_res", "ptMsgViewDetail") & ">" & HtmlEncode(objList.goWGRecordSet(aField(0)).Value.ToString & "") & "</a>"
                    ' Each rendered row adds its chkr guid, comma-separated, to sGuidListString.
                    If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
                    sGuidListString = sGuidListString & objList.goWGRecordSet("gguid").Value.ToString & ""
                End If
            Case "chkroutline"

                If objList.gsWGShowType <> "" Then
                    getTdFieldValue = objList.goWGRecordSet(aField(0)).Value.ToString
                Else
                    ' The full outline goes HTML-encoded into the title tooltip, while the visible
                    ' text is shortened by GetBrief with a limit of 30.
                    getTdFieldValue = "<font title=""" & HtmlEncode(objList.goWGRecordSet(aField(0)).Value.ToString) & """>" & GetBrief(HtmlEncode(objList.goWGRecordSet(aField(0)).Value.ToString & ""), 30) & "</font>"
                End If
            Case Else
                getTdFieldValue = ""
        End Select
    End Function
#End Region

End Class
