' Lists one project's requirement records in a paged grid, filtered on the state column with the
' literal "NY", and switches to a wider column set when the grid's show type is non-empty.
' Page_Load checks login and permission and resolves the project. It then turns query-string
' filters into search conditions on the shared GridPage, runs a count query and a joined data
' query with the same WHERE clause, declares the columns and binds the recordset. getTdFieldValue
' and WGGetMessageContent build cell and message content from the current row in
' listlib.goWGRecordSet, which is the recordset handed to WGBindRecordSet together with Me.
Imports seldenix.common.utils
Imports seldenix.common.db

Public Class reqr_list_ny
    Inherits seldenix.business.RequirementForm
    Public msPGuid As Object
    Public msUGuid As Object
    Public msPName As Object
    Public sKeyWord As Object
    Public sState As Object
    Public sVGuid As Object
    Public sMGuid As Object
    Public sUGuid As Object
    Public strSQL As Object
    Public strWhere As Object
    Public strOrderBy As Object
    ''' <summary>
    ''' Row total from the count query (no joins, same WHERE as the data query); it is passed to
    ''' WGBindRecordSet with the recordset.
    ''' </summary>
    Public mlngTotalRds As Object
    Public objRst As Object

    ''' <summary>
    ''' Comma-joined gguids of the rows rendered in the on-screen view, built up by
    ''' getTdFieldValue's "reqrcd" case one row at a time.
    ''' </summary>
    Public sGuidListString As Object
    ''' <summary>
    ''' Grid state shared by Page_Load and both row callbacks: search and column arrays, the show
    ''' type, the current recordset and the row counter.
    ''' </summary>
    Public listlib As New seldenix.common.GridPage

#Region " Web Form Designer Generated Code "

    <DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call WriteAspHeader()
        Call LoginCheck()

        '取得登录时的 UserGuid.
        msUGuid = getLoginInfo("gguid")

        ' 取得Project Guid
        '取当前项目
        msPGuid = Trim(Request.QueryString("pguid") & "")
        ' The project guid falls back in order: the "pguid" query value, then getLastPCd(), then
        ' "curpguid".
        If msPGuid = "" Then
            msPGuid = getLastPCd()
        End If
        If msPGuid = "" Then
            msPGuid = Trim(Request.QueryString("curpguid"))
        End If

        ' The permission check runs on the resolved guid before any project data is read.
        Call NoPermEnd(msPGuid, "reqr_rconfirm")

        'Project Name
        msPName = getProjValue(msPGuid, "pname")

        sKeyWord = Trim(Request.QueryString("kwd") & "")
        sState = Trim(Request.QueryString("sstate") & "")

        sVGuid = Trim(Request.QueryString("vguid") & "")
        sMGuid = Trim(Request.QueryString("mguid") & "")
        sUGuid = Trim(Request.QueryString("uguid") & "")

        '取出网格的查询条件放入searcharray数组
        listlib.WGInit()

        'list 解析参数
        listlib.WGParamParse()

        ' Passes getLastPCd() and a fresh login lookup, not msPGuid and msUGuid, so it can get a
        ' different project than the one resolved above when "pguid" was supplied.
        Call reqr_edit_init(getLastPCd(), getLoginInfo("gguid"), "frmsearch", "../", Me)

        ' Sized for six searches, which is exactly the count when the conditional uguid filter
        ' below is added; without it five are used.
        Call listlib.WGResetSearchArray(6)

        ' One keyword is matched against both reqrcd and reqroutline, as the comma-separated field
        ' list shows.
        Call listlib.WGAddSearch("reqrcd,reqroutline", "nkeyword", sKeyWord, "")

        Call listlib.WGAddSearch("vguid", "text", sVGuid, "")
        Call listlib.WGAddSearch("mguid", "text", sMGuid, "")

        Call listlib.WGAddSearch("reqr.uguid", "text", sUGuid, "")

        ' Fixed filter on state with the literal "NY" in "instr" mode; how that mode compares is
        ' decided by GridPage.
        Call listlib.WGAddSearch("state", "instr", "NY", "")

        'sys admin / pm / pd 可以浏览所有的记录
        If Not getPerm(msPGuid, "reqr_rallbrow") Then
            ' Users without the browse-all permission see only rows whose uguid equals their own
            ' login guid.
            Call listlib.WGAddSearch("uguid", "text", msUGuid, "")
        End If

        '表达式
        strWhere = "reqr.pguid = '" & Replace(msPGuid & "", "'", "''") & "' and state <>''"

        '组织WHERE的SQL语句
        strWhere = listlib.WGBuildSearchSQL(strWhere)

        '组织ORDER BY的SQL语句
        strOrderBy = listlib.WGBuildOrderBySQL("reqr.btime desc", "")

        '形成SQL,执行数据库查询
        strSQL = "select count(gguid) from reqr "
        ' WGBuildSearchSQL gets the non-empty base condition, so the guard matters only if that
        ' method returns an empty string.
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If

        ' The total is taken before the data query so paging can use it; both queries must keep
        ' the same WHERE to stay consistent.
        mlngTotalRds = getSQLCount2("", strSQL)

        ' reqr.reqroutline and reqr.reqrtp are both selected twice; the duplicates are harmless to
        ' the column list below but appear twice in the recordset.
        strSQL = "SELECT reqr.gguid, reqr.reqrcd, reqr.reqroutline, reqr.state, reqr.btime,reqr.attachfiles0,reqr.weight,"

        strSQL = strSQL & " reqr.projphase,reqr.requestuser,reqr.requestdate,reqr.reqrenv,reqr.reqroutline,"
        strSQL = strSQL & " reqr.reqrdesigndesc,reqr.reqrexpectation,reqr.vguidchange,reqr.resolvetype,reqr.resolvedesc,"

        strSQL = strSQL & " reqr.analyuguid,reqr.analytime,reqr.analydesc,reqr.approvaluguid,reqr.approvaltime,"

        strSQL = strSQL & " reqr.designuguid,reqr.designtime,reqr.checkuguid,reqr.checktime,reqr.checkresult,"

        strSQL = strSQL & " reqr.custguid,reqr.reqrguid,reqr.bugrguid,reqr.closeuguid,reqr.closetime,reqr.reqrtp,reqr.pguid,"
        strSQL = strSQL & " reqr.udf1,reqr.udf2,reqr.udf3,reqr.udf4,reqr.udf5,reqr.udf6,reqr.udf7,reqr.udf8,"
        strSQL = strSQL & " reqr.mguid, sys_project.pname, sys_pver.pvname, sys_pmodule.pmname, reqr.reqrtp,"
        ' sys_user.gguid is aliased as uguid so WGGetMessageContent can read the creator's guid by
        ' that name.
        strSQL = strSQL & " reqr.priority,reqr.severity,sys_user.uname,sys_user.gguid as uguid,"
        strSQL = strSQL & " reqr.lockuguid, reqr.locktime, reqr.pausestate, reqr.pauseuguid, reqr.pausetime"

        '是否有分支
        strSQL = strSQL & " ,(SELECT COUNT(chkr.gguid)  FROM chkr WHERE chkr.reqrguid = reqr.gguid) AS chkrcount"

        '是否有关联的reqr
        strSQL = strSQL & " ,(SELECT COUNT(r.gguid)  FROM reqr r WHERE r.reqrguid = reqr.gguid) AS reqrcount"


        ' Each join is wrapped in its own parenthesis, so adding a join needs one more opening
        ' parenthesis here. The following strings begin with no space and rely on the preceding
        ' ")" to separate tokens.
        strSQL = strSQL & " FROM ((((reqr LEFT JOIN sys_pmodule ON reqr.mguid = sys_pmodule.gguid)"
        strSQL = strSQL & "LEFT JOIN sys_project ON reqr.pguid = sys_project.gguid)"
        strSQL = strSQL & "LEFT JOIN sys_pver ON reqr.vguid = sys_pver.gguid)"
        strSQL = strSQL & "LEFT JOIN sys_user ON reqr.uguid = sys_user.gguid)"

        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If

        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If

        '执行查询
        If OpenDbRst("", strSQL, objRst, False) Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        Call WriteLog2("REQR", ptLOG_CG(), 1, "")

        '网格属性
        If listlib.gsWGShowType = "" Then
            ' Twelve equals the number of unconditional WGAddColumn calls below; the 43-slot size
            ' is used when the 26 WGAddColumn2 calls and the UDF columns are added as well.
            Call listlib.WGResetColumnArray(12)
        Else
            Call listlib.WGResetColumnArray(43)
        End If

        '栏目序列
        Call listlib.WGAddColumn("state", "callb", ("reqr.state"), ptREQR_CURSTATE, "5%", "center", "noWrap")
        Call listlib.WGAddColumn("reqrcd", "callb", ("reqr.reqrcd"), ptREQR_CODE, "10%", "center", "noWrap")
        Call listlib.WGAddColumn("reqroutline", "callb", ("reqr.reqroutline"), ptREQR_FUN_DESC, "30%", "left", "")
        Call listlib.WGAddColumn("pvname", "", "sys_pver.pvname", ptVER_VALID, "10%", "center", "noWrap")
        Call listlib.WGAddColumn("pmname", "", "sys_pmodule.pmname", ptMD_NAME, "10%", "center", "noWrap")

        Call listlib.WGAddColumn("priority", "info:PRIORITY", "reqr.priority", getRes("ptest_res", "ptALL_PRIORITY"), "10%", "center", "noWrap")
        Call listlib.WGAddColumn("severity", "info:SEVERITY", "reqr.severity", getRes("ptest_res", "ptALL_SEVERITY"), "10%", "center", "noWrap")

        Call listlib.WGAddColumn("weight", "", ("reqr.weight"), getRes("reqr_res", "ptREQR_WEIGHT"), "5%", "center", "noWrap")

        Call listlib.WGAddColumn("chkrcount", "callb", ("chkrcount"), getRes("reqr_res", "RELATECHKR"), "5%", "center", "noWrap")
        Call listlib.WGAddColumn("reqrcount", "callb", ("reqrcount"), getRes("reqr_res", "RELATEREQR"), "5%", "center", "noWrap")

        ' The "msguser" type pairs with the "uname" case in WGGetMessageContent, which fills the
        ' message recipient, title and link.
        Call listlib.WGAddColumn("uname", "msguser", "sys_user.uname", ptREQR_ADD_MAN, "5%", "center", "noWrap")
        Call listlib.WGAddColumn("btime", "callb", "reqr.btime", ptREQR_ADDDATE, "10%", "center", "noWrap")
        If listlib.gsWGShowType <> "" Then
            ' The last argument "N" is passed to every extra column and to the UDF columns alike.
            Call listlib.WGAddColumn2("projphase", "info:PROJPHASE", "reqr.projphase", ptC_ProjPhase, "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("requestuser", "", "reqr.requestuser", ptR_RequestUser, "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("requestdate", "callb", "reqr.requestdate", ptR_RequestDate, "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("reqrenv", "", "reqr.reqrenv", ptREQR_ENVI, "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("reqroutline", "", "reqr.reqroutline", ptREQR_FUN_DESC, "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("reqrdesigndesc", "decode", "reqr.reqrdesigndesc", ptREQR_OPERATION, "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("reqrexpectation", "", "reqr.reqrexpectation", ptREQR_RESULT, "5%", "center", "noWrap", "N")

            Call listlib.WGAddColumn2("vguidchange", "pver", "reqr.vguidchange", ptCHANGEVER, "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("resolvetype", "info:pRESOLVETYPE", "reqr.resolvetype", getRes("ptest_res", "ptSolveType"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("resolvedesc", "", "reqr.resolvedesc", getRes("ptest_res", "ptSolveSchedule"), "5%", "center", "noWrap", "N")

            Call listlib.WGAddColumn2("analyuguid", "user", "reqr.analyuguid", getRes("reqr_res", "ptREQR_ANA_MAN"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("analytime", "callb", "reqr.analytime", ptDTTEST, "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("analydesc", "", "reqr.analydesc", getRes("reqr_res", "ptREQR_ANA_DESC"), "5%", "center", "noWrap", "N")

            Call listlib.WGAddColumn2("approvaluguid", "user", "reqr.approvaluguid", getRes("reqr_res", "ptREQR_Approval"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("approvaltime", "callb", "reqr.approvaltime", getRes("reqr_res", "ptREQR_ApprovalTIME"), "5%", "center", "noWrap", "N")

            Call listlib.WGAddColumn2("designuguid", "user", "reqr.designuguid", getRes("pub_res", "ptDevMan"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("designtime", "callb", "reqr.designtime", getRes("reqr_res", "ptREQR_DesignTime"), "5%", "center", "noWrap", "N")

            Call listlib.WGAddColumn2("checkuguid", "user", "reqr.checkuguid", ptREQR_CONF_MAN, "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("checktime", "callb", "reqr.checktime", ptDTCONF, "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("checkresult", "", "reqr.checkresult", getRes("ptest_res", "pt_MEMO_CONF"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("custguid", "cust", "reqr.custguid", getRes("bugr_res", "ptBUGR_CUSTOMER"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("reqrguid", "reqr", "reqr.reqrguid", getRes("chkr_res", "ptREQR_RELATEREQR"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("bugrguid", "bugr", "reqr.bugrguid", getRes("chkr_res", "ptCHKR_RELATEBUGR"), "5%", "center", "noWrap", "N")

            Call listlib.WGAddColumn2("closeuguid", "user", "reqr.closeuguid", getRes("ptest_res", "ptCloser"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("closetime", "callb", "reqr.closetime", getRes("ptest_res", "ptCloseTime"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("reqrtp", "info:prm_reqtype", "reqr.reqrtp", getRes("reqr_res", "ptreqr_TYPE"), "5%", "center", "noWrap", "N")

            Call listlib.WGAddUDFColumns(msPGuid, "reqr", "REQR", "N")
        End If

        '绑定数据
        Call listlib.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)


        '导出数据时，中止页面的进一步输出
        If listlib.WGExport(False) Then
            Response.End() 'will silently throw an exception to kill the page processing
        End If
    End Sub

    ''' <summary>
    ''' Returns cell content for one field of the current grid row: plain values when gsWGShowType
    ''' is non-empty, HTML with links and icons when it is empty. Unknown fields yield "". retValue
    ''' starts as Nothing, so the "retValue &amp;" concatenations behave as if it started empty.
    ''' </summary>
    Public Function getTdFieldValue(ByVal aField) As Object
        ' This fixed value is only passed on to writeOnContextEvent for the reqrcd link.
        Dim sReturn As Integer = 228
        Dim sField
        Dim retValue As Object
        ' The first element of aField is the field key declared in WGAddColumn, e.g. "reqrcd".
        sField = aField(0)
        Select Case sField
            Case "requestdate", "analytime", "approvaltime", "designtime", "checktime", "closetime"
                '属性为时间的Field
                retValue = retValue & FmtTime100(listlib.goWGRecordSet(sField).Value.ToString)
            ' The creation time uses FmtTime2 on screen and FmtTime100 in the alternate view, like
            ' the other time fields.
            Case "btime"
                If listlib.gsWGShowType <> "" Then
                    retValue = retValue & FmtTime100(listlib.goWGRecordSet("btime").Value.ToString)
                Else
                    retValue = retValue & FmtTime2(listlib.goWGRecordSet("btime").Value.ToString)
                End If
            Case "state" '状态
                '是否是显式类型
                If listlib.gsWGShowType <> "" Then
                    retValue = getCollInfo("PREQRSTATE", listlib.goWGRecordSet(sField).Value.ToString, "")
                Else
                    ' These locals shadow the class field sState only inside this branch.
                    Dim sState As String
                    Dim sLockUGuid As String
                    Dim sLockTime As String
                    Dim sPauseState As String
                    Dim sPauseUGuid As String

                    sState = listlib.goWGRecordSet("state").Value.ToString
                    sLockUGuid = listlib.goWGRecordSet("lockuguid").Value.ToString
                    sLockTime = listlib.goWGRecordSet("locktime").Value.ToString
                    sPauseState = listlib.goWGRecordSet("pausestate").Value.ToString
                    sPauseUGuid = listlib.goWGRecordSet("pauseuguid").Value.ToString

                    ' The on-screen state cell combines state, lock and pause data from the same
                    ' row into the HTML that getStateImgHtml returns.
                    retValue = getStateImgHtml("PREQRSTATE", sState, sLockUGuid, sLockTime, sPauseState, sPauseUGuid, _
                    listlib.goWGRecordSet("pausetime").Value.ToString)
                End If

            Case "reqrcd" '编号
                If listlib.gsWGShowType <> "" Then
                    retValue = listlib.goWGRecordSet(sField).Value.ToString
                Else
                    Dim sHTMLReturn As String
                    Dim sActionList As String

                    ' The action list is computed per row from its state, pause and lock values
                    ' and is passed into the context-event markup.
                    sActionList = WorkspaceLibrary.WKSGetActionList(getLastPCd(), "", listlib.goWGRecordSet("gguid").Value.ToString, listlib.goWGRecordSet("state").Value.ToString, listlib.goWGRecordSet("pausestate").Value.ToString, listlib.goWGRecordSet("pauseuguid").Value.ToString, listlib.goWGRecordSet("lockuguid").Value.ToString, False)
                    ' giWGTRCount is the grid's row counter, so each link's script call gets that
                    ' row's index and guid.
                    sHTMLReturn = "<a href=""javascript:showdetailreqr(" & listlib.giWGTRCount & ", '" & _
                                  listlib.goWGRecordSet("gguid").Value.ToString & "');"""
                    retValue = sHTMLReturn & _
                    writeOnContextEvent(listlib.giWGTRCount, "reqr", listlib.goWGRecordSet("gguid").Value.ToString, listlib.goWGRecordSet("state").Value.ToString, sReturn, sActionList) & _
                    "alt=""" & ptMsgViewDetail & """>" & _
                    HtmlEncode(listlib.goWGRecordSet(sField).Value.ToString) & "</a>"

                    ' A positive attachfiles0 adds a clip icon after the link.
                    If listlib.goWGRecordSet("attachfiles0").Value > 0 Then
                        retValue &= "<img src=../images/clip.gif>"
                    End If

                    '取得GUID字符串，用于select all
                    If sGuidListString <> "" Then
                        ' The first row skips the comma because a Nothing field compares equal to
                        ' "". After rows with guids A and B the string is "A,B".
                        sGuidListString = sGuidListString & ","
                    End If

                    sGuidListString = sGuidListString & listlib.goWGRecordSet("gguid").Value.ToString & ""
                End If

            Case "reqroutline"
                '是否是显式类型
                If listlib.gsWGShowType = "CSV" Then
                    retValue = listlib.goWGRecordSet(sField).Value.ToString
                ElseIf listlib.gsWGShowType <> "" Then
                    retValue = HtmlEncode(listlib.goWGRecordSet(sField).Value.ToString)
                Else
                    retValue = "<font title=""" & HtmlEncode(listlib.goWGRecordSet(sField).Value.ToString) & _
                    """>" & GetBrief(HtmlEncode(listlib.goWGRecordSet(sField).Value.ToString & ""), 50) & "</font>"
                End If

            Case "weight" '权重
                retValue = listlib.goWGRecordSet(sField).value.ToString

            Case "chkrcount" '是否有分支
                ' The cell text is the chkrcount subquery result, so a row with no branches
                ' still shows 0 (as a link on screen).
                If listlib.gsWGShowType <> "" Then
                    retValue = listlib.goWGRecordSet(sField).Value.ToString
                Else
                    retValue = "<a href=""javascript:showdetailreqr2(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.ToString & "');"" "
                    retValue = retValue & "title=""" & getRes("reqr_res", "RELATECHKR_tips") & """>" & listlib.goWGRecordSet(sField).Value.ToString & "</a>"
                End If

            ' Mirrors the chkrcount case, linking to showdetailreqr3 with the count from the
            ' reqrcount subquery.
            Case "reqrcount" '是否有关联的reqr
                If listlib.gsWGShowType <> "" Then
                    retValue = listlib.goWGRecordSet(sField).Value.ToString
                Else
                    retValue = "<a href=""javascript:showdetailreqr3(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.ToString & "');"" "
                    retValue = retValue & "title=""" & getRes("reqr_res", "RELATEREQR_tips") & """>" & listlib.goWGRecordSet(sField).Value.ToString & "</a>"
                End If
            Case Else
                retValue = ""
        End Select

        getTdFieldValue = retValue
    End Function

    ''' <summary>
    ''' Fills the ByRef outputs only for "uname". sContent is never set, other fields leave every
    ''' output untouched, and the function sets no return value.
    ''' </summary>
    Public Function WGGetMessageContent(ByVal aField, ByRef sUguid, ByRef sTitle, ByRef sContent, ByRef sURL)
        Dim sField

        sField = aField(0)

        Select Case sField
            Case "uname"
                ' "uguid" is the alias of sys_user.gguid from the data query, i.e. the record
                ' creator.
                sUguid = listlib.goWGRecordSet("uguid").Value.ToString
                sTitle = getRes("req_res", "MSGREQ") & listlib.goWGRecordSet("reqrcd").Value.ToString
                ' The record gguid goes into the link unencoded and the project guid through
                ' SUrlEnc.
                sURL = "pprm/reqr_detail_frame.aspx?rguid=" & listlib.goWGRecordSet("gguid").Value & "&lastpcd=" & SUrlEnc(msPGuid)
        End Select
    End Function

End Class
