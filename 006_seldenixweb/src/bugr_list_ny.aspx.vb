' Lists the bugr records whose state field matches "NY" for one project and renders them as a
' paged grid or as an export through the shared GridPage helper. Page_Load resolves the project
' and checks permission, then feeds search conditions to listlib. It builds one WHERE clause used
' by both a count query and a joined data query, defines the columns and binds the recordset.
' getTdFieldValue and WGGetMessageContent produce per-cell output from the current row in
' listlib.goWGRecordSet. listlib.gsWGShowType is empty for the normal page; any other value
' switches to plain values and the full column set.
imports seldenix.common.utils
Imports seldenix.common.db

Public Class bugr_list_ny
    inherits seldenix.business.bugr


    Public dbnu As DBNull
    Public msPGuid
    Public msUGuid
    Public msPName
    Public sKeyWord
    Public sState
    Public sVGuid
    Public sMGuid
    Public sUGuid
    Public strSQL
    Public strWhere
    Public strOrderBy
    Public mlngTotalRds
    Public objRst
    ''' <summary>
    ''' Comma-separated gguid values of the rows rendered on the normal page, appended by the bugrcd
    ''' case of getTdFieldValue.
    ''' </summary>
    Public sGuidListString
    ''' <summary>
    ''' Shared by every method here: Page_Load configures searches and columns, and the cell methods
    ''' read the current row and row counter from it.
    ''' </summary>
    Public listlib As New seldenix.common.GridPage

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call WriteAspHeader()
        Call LoginCheck()
        msUGuid = getLoginInfo("gguid")

        ' Appending "" turns a missing query value into an empty string, so the fallback tests
        ' below work.
        msPGuid = Request.QueryString("pguid") & ""
        ' The project id falls back in order: pguid, then getLastPCd(), then the trimmed curpguid;
        ' a later source is used only while the id is still empty.
        If msPGuid = "" Then msPGuid = getLastPCd()
        If msPGuid = "" Then msPGuid = Trim(Request.QueryString("curpguid"))
        ' Runs before any data is read and uses the project id as finally resolved.
        Call NoPermEnd(msPGuid, "bugr_bconfirm")
        msPName = getProjValue(msPGuid, "pname")
        '以下是获取LIST页面的上下文

        sKeyWord = Request.QueryString("kwd") & ""
        sVGuid = Request.QueryString("vguid") & ""
        sMGuid = Request.QueryString("mguid") & ""
        sUGuid = Request.QueryString("uguid") & ""

        ' WGInit and WGParamParse run before the search and column setup that follows.
        Call listlib.WGInit()
        Call listlib.WGParamParse()
        Call bugr_edit_init(msPGuid, getLoginInfo("gguid"), "frmsearch", "../", Me)


        ' Seven slots hold the most conditions that can be added: five fixed ones, the state
        ' filter, and the optional user filter.
        Call listlib.WGResetSearchArray(7)
        Call listlib.WGAddSearch("bugrcd,bugroutline", "nkeyword", sKeyWord)
        Call listlib.WGAddSearch("bugr.pguid", "text", msPGuid)
        Call listlib.WGAddSearch("vguid", "text", sVGuid)
        Call listlib.WGAddSearch("mguid", "text", sMGuid)
        Call listlib.WGAddSearch("bugr.uguid", "text", sUGuid)

        Call listlib.WGAddSearch("state", "instr", "NY")
        ''过滤
        If Not getPerm(msPGuid, "bugr_ballbrow") Then
            Call listlib.WGAddSearch("uguid", "text", msUGuid)
        End If
        '构建WHERE语句和ORDER BY语句
        strWhere = listlib.WGBuildSearchSQL((strWhere))
        ' The same descending btime order is given as both arguments.
        strOrderBy = listlib.WGBuildOrderBySQL("bugr.btime desc", "bugr.btime desc")

        '记录总数
        strSQL = "select count(gguid) from bugr "
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
        mlngTotalRds = getSQLCount2("", strSQL)
        '以下是得到具体的记录
        '要跟基本情况的下拉功能中的查询字段对齐
        strSQL = "SELECT bugr.gguid, bugr.bugrcd, bugr.bugroutline, bugr.state, bugr.btime,bugr.attachfiles0,bugr.weight,"
        strSQL = strSQL & "bugr.projphase, bugr.testlanguage, bugr.reshow, bugr.hardenv, bugr.softenv,"
        strSQL = strSQL & "bugr.bugrdesc, bugr.finduser, bugr.finddate, bugr.custguid, bugr.chkrguid,"
        strSQL = strSQL & "bugr.checkresult, bugr.checkuguid, bugr.checktime, bugr.willdate, bugr.bugrcauseuser,"
        strSQL = strSQL & "bugr.bugrcausestyle, bugr.resolvetype, bugr.workuguid, bugr.worktime, bugr.closeuguid,"
        strSQL = strSQL & "bugr.closetime, bugr.resolvedesc, bugr.vguidchange,bugr.pguid,"
        '添加UDF
        strSQL = strSQL & " bugr.udf1,bugr.udf2,bugr.udf3,bugr.udf4,bugr.udf5,bugr.udf6,bugr.udf7,bugr.udf8,"
        strSQL = strSQL & " bugr.mguid, sys_project.pname, sys_pver.pvname, sys_pmodule.pmname, bugr.bugrtp,"
        strSQL = strSQL & " bugr.priority, bugr.severity, sys_user.uname,sys_user.gguid as uguid,"
        strSQL = strSQL & " bugr.lockuguid, bugr.locktime, bugr.pausestate, bugr.pauseuguid,bugr.pausetime"
        ' Correlated subqueries count the chkr and reqr rows linked to each bugr row. The results
        ' come back as chkrcount and reqrcount.
        strSQL = strSQL & " ,(SELECT COUNT(chkr.gguid)  FROM chkr WHERE chkr.bugrguid = bugr.gguid) AS chkrcount"
        strSQL = strSQL & " ,(SELECT COUNT(reqr.gguid)  FROM reqr WHERE reqr.bugrguid = bugr.gguid) AS reqrcount"
        ' Left joins keep a bugr row even when its module, project, version or user is missing;
        ' the joined name columns are then null.
        strSQL = strSQL & " FROM ((((bugr LEFT JOIN sys_pmodule ON bugr.mguid = sys_pmodule.gguid) "
        strSQL = strSQL & " LEFT JOIN sys_project ON bugr.pguid = sys_project.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_pver ON bugr.vguid = sys_pver.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_user ON bugr.uguid = sys_user.gguid)"
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
        If strOrderBy <> "" Then strSQL = strSQL & " order by " & strOrderBy
            
        ' A nonzero result from OpenDbRst is treated as failure: an error text is written and the
        ' response ends, so nothing below runs.
        If OpenDbRst("", strSQL, objRst) <> 0 Then
            Response.write( getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        Call WriteLog2("BUGR", getRes("bugr_res", "ptLOG_BA"), 1)

        ' The normal page adds exactly 12 columns. Otherwise 40 slots cover the 35 fixed columns
        ' plus those added by WGAddUDFColumns.
        If listlib.gsWGShowType = "" Then
            Call listlib.WGResetColumnArray(12)
        Else
            Call listlib.WGResetColumnArray(40)
        End If
        ' Each column typed "callb" has a matching Case in getTdFieldValue, selected by the
        ' column's first argument.
        Call listlib.WGAddColumn("state", "callb", "bugr.state", getRes("bugr_res", "ptBUGR_CURSTATE"), "5%", "center", "noWrap")
        Call listlib.WGAddColumn("bugrcd", "callb", "bugr.bugrcd", getRes("bugr_res", "ptBUGR_CODE"), "10%", "center", "noWrap")
        Call listlib.WGAddColumn("bugroutline", "callb", "bugr.bugroutline", getRes("bugr_res", "ptOutline"), "30%", "left", "")
        Call listlib.WGAddColumn("pvname", "", "sys_pver.pvname", getRes("ptest_res", "ptVER_VALID"), "10%", "center", "noWrap")
        Call listlib.WGAddColumn("pmname", "", "sys_pmodule.pmname", getRes("ptest_res", "ptMD_NAME"), "10%", "center", "noWrap")
        Call listlib.WGAddColumn("priority", "info:PRIORITY", "bugr.priority", getRes("ptest_res", "ptALL_PRIORITY"), "10%", "center", "noWrap")
        Call listlib.WGAddColumn("severity", "info:SEVERITY", "bugr.severity", getRes("ptest_res", "ptALL_SEVERITY"), "10%", "center", "noWrap")
        Call listlib.WGAddColumn("weight", "", "bugr.weight", getRes("reqr_res", "ptREQR_WEIGHT"), "5%", "center", "noWrap")
        Call listlib.WGAddColumn("chkrcount", "callb", "chkrcount", getRes("reqr_res", "RELATECHKR"), "5%", "center", "noWrap")
        Call listlib.WGAddColumn("reqrcount", "callb", "reqrcount", getRes("reqr_res", "RELATEREQR"), "5%", "center", "noWrap")
        ' The "uname" key is the one WGGetMessageContent handles for this "msguser" column.
        Call listlib.WGAddColumn("uname", "msguser", "sys_user.uname", getRes("bugr_res", "ptREPORT_MAN"), "5%", "center", "noWrap")
        Call listlib.WGAddColumn("btime", "callb", "bugr.btime", getRes("bugr_res", "ptBUGR_ADDDATE"), "10%", "center", "noWrap")
        If listlib.gsWGShowType <> "" Then
            Call listlib.WGAddColumn("projphase", "info:PROJPHASE", "bugr.projphase", getRes("ptest_res", "ptC_ProjPhase"), "5%", "center", "noWrap")
            Call listlib.WGAddColumn2("testlanguage", "info:prm_language", "bugr.testlanguage", getRes("bugr_res", "ptLANGUAGE_ENVI"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("reshow", "info:pREAPPEAR", "bugr.reshow", getRes("bugr_res", "ptSHOW_AGAIN"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("hardenv", "", "bugr.hardenv", getRes("bugr_res", "ptHARD_ENVI"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("softenv", "", "bugr.softenv", getRes("bugr_res", "ptSOFT_ENVI"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("bugrdesc", "decode", "bugr.bugrdesc", getRes("bugr_res", "ptERROR"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("finduser", "", "bugr.finduser", getRes("ptest_res", "ptB_FINDUSER"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("finddate", "callb", "bugr.finddate", getRes("ptest_res", "ptB_FINDDATE"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("custguid", "cust", "bugr.custguid", getRes("bugr_res", "ptBUGR_CUSTOMER"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("chkrguid", "chkr", "bugr.chkrguid", getRes("bugr_res", "ptBUGR_CHKR"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("checkresult", "", "bugr.checkresult", getRes("ptest_res", "pt_MEMO_CONF"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("checkuguid", "user", "bugr.checkuguid", getRes("bugr_res", "ptBUGR_CONF_MAN"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("checktime", "callb", "bugr.checktime", getRes("bugr_res", "ptQUE_TIME"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("willdate", "callb", "bugr.willdate", getRes("mytask_res", "ptMYTSK_PREDATE"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("bugrcauseuser", "user", "bugr.bugrcauseuser", getRes("mytask_res", "ptMYTSK_CHARGEMAN"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("bugrcausestyle", "info:pBUGSTYLE", "bugr.bugrcausestyle", getRes("bugr_res", "ptBUGR_STYLE"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("resolvetype", "info:pRESOLVETYPE", "bugr.resolvetype", getRes("ptest_res", "ptSolveType"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("workuguid", "user", "bugr.workuguid", getRes("ptest_res", "ptSolver"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("worktime", "callb", "bugr.worktime", getRes("ptest_res", "ptSolveTime"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("closeuguid", "user", "bugr.closeuguid", getRes("ptest_res", "ptCloser"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("closetime", "callb", "bugr.closetime", getRes("ptest_res", "ptCloseTime"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("resolvedesc", "", "bugr.resolvedesc", getRes("ptest_res", "ptSolveSchedule"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("vguidchange", "pver", "bugr.vguidchange", getRes("bugr_res", "ptBg_Chtover"), "5%", "center", "noWrap", "N")
            ' Adds the project's user-defined bugr columns, only in the non-empty show-type
            ' branch.
            Call listlib.WGAddUDFColumns(msPGuid, "bugr", "BUGR")
        End If

        ' mlngTotalRds is passed together with the recordset and Me.
        Call listlib.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)

        ' The page's reference is released once binding is done.
        objRst = Nothing
        ' When WGExport returns True the response ends, so no page markup follows the exported
        ' output.
        If listlib.WGExport() Then Response.End()
    End Sub

    ''' <summary>
    ''' aField(0) holds the column key. The result is HTML on the normal page and plain or encoded
    ''' text otherwise. Keys with no Case return "&amp;nbsp;". For example, btime is formatted with
    ''' FmtTime2 on the page and with FmtTime100 when gsWGShowType is set.
    ''' </summary>
    Function getTdFieldValue(ByVal aField) As Object
        Dim strValue
        Dim sWGImgState As String
        Dim tmpVal, btnFunc, txWKSAction, sFunc, btnCss, sbtnCss
        Dim tmpLockName, sLockTime, tmpPauseName, sPauseTime, tmpPauseState
        Dim nFileCount
        Dim sTmp
        Dim tip
        Dim space = "&nbsp;"
        Dim fTmpVal

        fTmpVal = aField(0)
        Select Case fTmpVal
            Case "finddate", "checktime", "worktime", "willdate", "closetime"
                ' Appending "" turns a null field into an empty string before formatting.
                strValue = listlib.goWGRecordSet(fTmpVal).Value & ""
                strValue = FmtTime100(strValue)
            Case "btime"
                If listlib.gsWGShowType <> "" Then
                    ' strValue is still empty here, so the result is just the formatted time.
                    strValue = strValue & FmtTime100(listlib.goWGRecordSet("btime").Value & "")
                Else
                    strValue = strValue & FmtTime2(listlib.goWGRecordSet("btime").Value & "")
                End If
            Case "state"
                ' With a show type set, the state becomes the PBUGRSTATE collection text. The page
                ' instead gets getStateImgHtml markup that also reflects lock and pause fields.
                If listlib.gsWGShowType <> "" Then
                    sTmp = "PBUGRSTATE"
                    strValue = getCollInfo(sTmp, listlib.goWGRecordSet(fTmpVal).Value, "")
                Else
                    sTmp = "PBUGRSTATE"
                    tmpVal = listlib.goWGRecordSet(fTmpVal).Value
                    tmpLockName = listlib.goWGRecordSet("lockuguid").Value & ""
                    sLockTime = listlib.goWGRecordSet("locktime").Value & ""
                    tmpPauseState = listlib.goWGRecordSet("pausestate").Value & ""
                    tmpPauseName = listlib.goWGRecordSet("pauseuguid").Value & ""
                    sPauseTime = listlib.goWGRecordSet("pausetime").Value & ""
                    strValue = getStateImgHtml(sTmp, tmpVal, tmpLockName, sLockTime, tmpPauseState, tmpPauseName, sPauseTime)
                End If
            Case "bugrcd"
                ' The action list is built from the row's id, state, pause and lock values. It is
                ' used only in the normal-page branch, where it is passed to writeOnContextEvent.
                sWGImgState = wkslib.WKSGetActionList(msPGuid, "", listlib.goWGRecordSet("gguid").Value, listlib.goWGRecordSet("state").Value, listlib.goWGRecordSet("pausestate").Value, listlib.goWGRecordSet("pauseuguid").Value, listlib.goWGRecordSet("lockuguid").Value, False)
                '添加一个查看明细的imgae button
                If listlib.gsWGShowType <> "" Then
                    strValue = listlib.goWGRecordSet(fTmpVal).Value
                Else
                    ' The anchor tag is left open. writeOnContextEvent's output and the alt
                    ' attribute are appended inside it before ">" closes it. The row counter
                    ' giWGTRCount ties the link to its row.
                    sTmp = "<a href=""javascript:showdetailbugr(" & listlib.giWGTRCount & ", '" & listlib.goWGRecordSet("gguid").Value & "');"""
                    strValue = sTmp & writeOnContextEvent(listlib.giWGTRCount, "bugr", listlib.goWGRecordSet("gguid").Value, listlib.goWGRecordSet("state").Value, 228, sWGImgState) & " alt=""" & getRes("bugr_res", "ptMsgViewDetail") & """>" & HtmlEncode(listlib.goWGRecordSet(fTmpVal).Value & "") & "</a>"
                    ' A clip image is added when attachfiles0 is greater than zero.
                    If listlib.goWGRecordSet("attachfiles0").Value > 0 Then strValue = strValue & "<img src=../images/clip.gif>"
                    ' A comma is added only before the second and later ids, so two rows give
                    ' "a,b".
                    If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
                    sGuidListString = sGuidListString & listlib.goWGRecordSet("gguid").Value & ""
                End If
            Case "bugroutline"
                ' CSV gets the raw outline. Other show types get the full text HTML-encoded. The
                ' page shows the text cut by GetBrief to 50 and keeps the full text in the title.
                If listlib.gsWGShowType = "CSV" Then
                    strValue = listlib.goWGRecordSet(fTmpVal).Value
                ElseIf listlib.gsWGShowType <> "" Then
                    strValue = HtmlEncode(listlib.goWGRecordSet(fTmpVal).Value & "")
                Else
                    strValue = "<font title=""" & HtmlEncode(listlib.goWGRecordSet(fTmpVal).Value) & """>" & HtmlEncode(GetBrief(listlib.goWGRecordSet(fTmpVal).Value & "", 50)) & "</font>"
                End If
            Case "weight"
                strValue = listlib.goWGRecordSet(fTmpVal).value & ""
            Case "chkrcount"
                If listlib.gsWGShowType <> "" Then
                    strValue = listlib.goWGRecordSet(fTmpVal).value & ""
                Else
                    ' The count links to showdetailbugr2 with the row counter and the record's
                    ' gguid; the tooltip text comes from getRes.
                    strValue = "<a href=""javascript:showdetailbugr2(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").Value & "');"" "
                    strValue = strValue & "title=""" & getRes("reqr_res", "RELATECHKR_tips") & """>"
                    strValue = strValue & listlib.goWGRecordSet(fTmpVal).value & "</a>"
                End If
            Case "reqrcount"
                If listlib.gsWGShowType <> "" Then
                    strValue = listlib.goWGRecordSet(fTmpVal).value & ""
                Else
                    ' Same pattern as chkrcount, but it calls showdetailbugr3.
                    strValue = "<a href=""javascript:showdetailbugr3(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").Value & "');"" "
                    strValue = strValue & "title=""" & getRes("reqr_res", "RELATEREQR_tips") & """>"
                    strValue = strValue & listlib.goWGRecordSet(fTmpVal).value & "</a>"
                End If
            Case Else
                strValue = space
        End Select

        getTdFieldValue = strValue
    End Function

    ''' <summary>
    ''' Fills the ByRef outputs only for the "uname" field and leaves them unchanged for any other
    ''' key; no return value is assigned.
    ''' </summary>
    Function WGGetMessageContent(ByVal aField, ByRef sUguid, ByRef sTitle, ByRef sContent, ByRef sURL)
        Dim fTmpVal
        fTmpVal = aField(0)
        Select Case fTmpVal
            Case "uname"
                ' uguid here is the alias of sys_user.gguid from the data query, which is the user
                ' joined through bugr.uguid.
                sUguid = listlib.goWGRecordSet("uguid").value
                sTitle = getRes("bug_res", "MSGBUG") & listlib.goWGRecordSet("bugrcd").value
                ' Only the project id is passed through SUrlEnc; the record gguid is appended as
                ' read.
                sURL = "pprm/bugr_detail_frame.aspx?bguid=" & listlib.goWGRecordSet("gguid").value & "&lastpcd=" & SUrlEnc(msPGuid)

        End Select

    End Function


End Class
