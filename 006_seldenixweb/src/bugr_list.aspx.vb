' Builds a paged, searchable list of bug records for one project and renders it through the shared
' GridPage helper in listlib. Page_Load finds the project id and checks login and permissions. It
' then registers search filters and grid columns, runs a count query and a joined select that
' share one WHERE clause, and binds the recordset to the grid. While binding, the grid calls back
' into getTdFieldValue for computed cells and WGGetMessageContent for the message column, and both
' read the current row from listlib.goWGRecordSet. When listlib.gsWGShowType is non-empty, for
' example "CSV", more columns are added and cells are written as plain text instead of links,
' images and tooltips.
Imports seldenix.business
Imports seldenix.common
Public Class bugr_list
    Inherits bugr

    ''' <summary>
    ''' Project id taken from the query string or its fallbacks in Page_Load; the SQL, the
    ''' permission checks and both grid callbacks all use it.
    ''' </summary>
    Public msPGuid
    ''' <summary>
    ''' Id of the logged-in user; when the user lacks the browse-all permission, only rows with this
    ''' uguid are listed.
    ''' </summary>
    Public msUGuid
    Public msPName
    ''' <summary>
    ''' Raw filter values from the query string. Page_Load appends "" to each, so a missing
    ''' parameter becomes an empty string before it reaches WGAddSearch.
    ''' </summary>
    Public sKeyWord
    Public sState
    Public sVGuid
    Public sMGuid
    Public sUGuid
    ''' <summary>
    ''' mlngTotalRds holds the row count that is passed to WGBindRecordSet for paging. objRst is the
    ''' recordset opened by OpenDbRst and cleared after binding.
    ''' </summary>
    Public strSQL, strWhere, strOrderBy, mlngTotalRds, objRst
    ''' <summary>
    ''' Comma-separated ids of the rows rendered in the default view, filled by getTdFieldValue in
    ''' row order during binding. It starts empty, so the first id gets no leading comma.
    ''' </summary>
    Public sGuidListString

    ''' <summary>
    ''' Grid state shared by Page_Load and both callbacks: search and column definitions, the
    ''' current row, the row counter and the show type.
    ''' </summary>
    Public listlib As New seldenix.common.GridPage


#Region "Web 窗体设计器生成的代码"
    '该调用是 Web 窗口设置器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '对页面进行初始代码设置。
        InitializeComponent()
    End Sub
#End Region
    ''' <summary>
    ''' Order matters here: login, then project and permission, then grid setup, then queries, then
    ''' columns, then binding, and export last.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        ' The login check runs before getLoginInfo reads the user id.
        utils.LoginCheck()
        msUGuid = utils.getLoginInfo("gguid")

        ' Project id fallback chain: "pguid" first, then utils.getLastPCd, then the trimmed
        ' "curpguid" parameter, each tried only while the id is still empty.
        msPGuid = Request.QueryString("pguid") & ""
        If msPGuid = "" Then
            msPGuid = utils.getLastPCd
        End If
        If msPGuid = "" Then
            msPGuid = Trim(Request.QueryString("curpguid"))
        End If
        ' The permission check runs on the final resolved id, after all fallbacks.
        utils.NoPermEnd(msPGuid, "bugr_bbrow")

        msPName = utils.getProjValue(msPGuid, "pname")
        sKeyWord = Request.QueryString("kwd") & ""
        sState = Request.QueryString("sstate") & ""
        sVGuid = Request.QueryString("vguid") & ""
        sMGuid = Request.QueryString("mguid") & ""
        sUGuid = Request.QueryString("uguid") & ""

        listlib.WGInit()
        listlib.WGParamParse()
        bugr_edit_init(msPGuid, utils.getLoginInfo("gguid"), "frmsearch", "../", Me)

        ' Five WGAddSearch calls follow, the same number as the size passed here; adding a filter
        ' means raising this count too.
        listlib.WGResetSearchArray(5)
        ' One keyword filter matches against both bugrcd and bugroutline.
        listlib.WGAddSearch("bugrcd,bugroutline", "nkeyword", sKeyWord, "")
        listlib.WGAddSearch("state", "text", sState, "")
        listlib.WGAddSearch("vguid", "text", sVGuid, "")
        listlib.WGAddSearch("mguid", "text", sMGuid, "")
        listlib.WGAddSearch("bugr.uguid", "text", sUGuid, "")

        ' Single quotes in the project id are doubled before quoting, so O'x becomes 'O''x'. The
        ' state <> '' clause leaves out rows whose state is empty.
        strWhere = "bugr.pguid = '" & Replace(msPGuid, "'", "''") & "' and state <>''"
        ' Without bugr_ballbrow the user sees only rows whose uguid is their own id.
        If Not utils.getPerm(msPGuid, "bugr_ballbrow") Then
            strWhere = strWhere & " and uguid = '" & msUGuid & "'"
        End If
        ' WGBuildSearchSQL extends this base condition with the filters registered above, and the
        ' same result is used by both the count and the select.
        strWhere = listlib.WGBuildSearchSQL(strWhere)
        ' Newest first by add time is the default order.
        strOrderBy = listlib.WGBuildOrderBySQL("bugr.btime desc", "bugr.btime desc")

        ' The count uses the same WHERE as the select, so the paging total agrees with the rows
        ' returned.
        strSQL = "select count(gguid) from bugr "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        mlngTotalRds = db.getSQLCount2("", strSQL)

        ' Some fields selected here are not shown as columns: lockuguid, locktime, pausestate,
        ' pauseuguid, pausetime and attachfiles0 are read by getTdFieldValue when it builds icons,
        ' menus and links.
        strSQL = "SELECT bugr.gguid, bugr.bugrcd, bugr.bugroutline, bugr.state, bugr.btime, bugr.pguid,bugr.attachfiles0, "
        strSQL = strSQL & "bugr.projphase, bugr.testlanguage, bugr.reshow, bugr.hardenv, bugr.softenv,bugr.weight,"
        strSQL = strSQL & "bugr.bugrdesc, bugr.finduser, bugr.finddate, bugr.custguid, bugr.chkrguid,"
        strSQL = strSQL & "bugr.checkresult, bugr.checkuguid, bugr.checktime, bugr.willdate, bugr.bugrcauseuser,"
        strSQL = strSQL & "bugr.bugrcausestyle, bugr.resolvetype, bugr.workuguid, bugr.worktime, bugr.closeuguid,"
        strSQL = strSQL & "bugr.closetime, bugr.resolvedesc, bugr.vguidchange,"
        strSQL = strSQL & "bugr.mguid, sys_project.pname, sys_pver.pvname, sys_pmodule.pmname, bugr.bugrtp,"
        ' sys_user.gguid is aliased uguid; it is the assignee's id, which WGGetMessageContent uses
        ' as the recipient.
        strSQL = strSQL & " bugr.priority, bugr.severity, sys_user.uname, sys_user.gguid as uguid, "
        strSQL = strSQL & " bugr.lockuguid, bugr.locktime, bugr.pausestate,bugr.pauseuguid,bugr.pausetime,"
        strSQL = strSQL & " bugr.udf1,bugr.udf2,bugr.udf3,bugr.udf4,bugr.udf5,bugr.udf6,bugr.udf7,bugr.udf8"
        ' Correlated subqueries count the chkr and reqr rows linked to each bug; the counts are
        ' shown as clickable columns.
        strSQL = strSQL & " ,(SELECT COUNT(chkr.gguid)  FROM chkr WHERE chkr.bugrguid = bugr.gguid) AS chkrcount"
        strSQL = strSQL & " ,(SELECT COUNT(reqr.gguid)  FROM reqr WHERE reqr.bugrguid = bugr.gguid) AS reqrcount"
        ' LEFT JOINs keep bugs that have no module, project, version or assignee; the joined name
        ' columns are then null.
        strSQL = strSQL & " FROM ((((bugr LEFT JOIN sys_pmodule ON bugr.mguid = sys_pmodule.gguid) "
        strSQL = strSQL & " LEFT JOIN sys_project ON bugr.pguid = sys_project.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_pver ON bugr.vguid = sys_pver.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_user ON bugr.assignto = sys_user.gguid)"

        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If

        ' Any non-zero return from OpenDbRst is treated as failure. A localized error is written
        ' and the response stops.
        If db.OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        ' A log entry is written for each page view.
        utils.WriteLog2("BUGR", utils.getRes("bugr_res", "ptLOG_BA"), 1, "")

        ' The twelve WGAddColumn calls that always run below match the size of 12. The other
        ' branch adds 23 more fixed columns plus the user-defined ones before the size of 40
        ' applies.
        If listlib.gsWGShowType = "" Then
            listlib.WGResetColumnArray(12)
        Else
            listlib.WGResetColumnArray(40)
        End If
        ' Every column given "callb" here has a matching case in getTdFieldValue, which supplies
        ' its cell text.
        listlib.WGAddColumn("state", "callb", "bugr.state", utils.getRes("bugr_res", "ptBUGR_CURSTATE"), "5%", "center", "noWrap")
        listlib.WGAddColumn("bugrcd", "callb", "bugr.bugrcd", utils.getRes("bugr_res", "ptBUGR_CODE"), "10%", "center", "noWrap")
        listlib.WGAddColumn("bugroutline", "callb", "bugr.bugroutline", utils.getRes("bugr_res", "ptOutline"), "30%", "left", "")
        listlib.WGAddColumn("pvname", "", "sys_pver.pvname", utils.getRes("ptest_res", "ptVER_VALID"), "10%", "center", "noWrap")
        listlib.WGAddColumn("pmname", "", "sys_pmodule.pmname", utils.getRes("ptest_res", "ptMD_NAME"), "10%", "center", "noWrap")
        listlib.WGAddColumn("priority", "info:PRIORITY", "bugr.priority", utils.getRes("ptest_res", "ptALL_PRIORITY"), "10%", "center", "noWrap")

        listlib.WGAddColumn("weight", "", "bugr.weight", utils.getRes("reqr_res", "ptREQR_WEIGHT"), "5%", "center", "noWrap")
        listlib.WGAddColumn("chkrcount", "callb", "chkrcount", utils.getRes("reqr_res", "RELATECHKR"), "5%", "center", "noWrap")
        listlib.WGAddColumn("reqrcount", "callb", "reqrcount", utils.getRes("reqr_res", "RELATEREQR"), "5%", "center", "noWrap")

        ' The "msguser" column is handled by WGGetMessageContent under the key "uname".
        listlib.WGAddColumn("uname", "msguser", "sys_user.uname", utils.getRes("ptest_res", "ptOwner"), "5%", "center", "noWrap")

        listlib.WGAddColumn("willdate", "callb", "bugr.willdate", utils.getRes("mytask_res", "ptMYTSK_PREDATE"), "5%", "center", "noWrap")
        listlib.WGAddColumn("closetime", "callb", "bugr.closetime", utils.getRes("ptest_res", "ptCloseTime"), "5%", "center", "noWrap")

        ' Extra detail columns appear only when a show type is set.
        If listlib.gsWGShowType <> "" Then
            listlib.WGAddColumn("projphase", "info:PROJPHASE", "bugr.projphase", utils.getRes("ptest_res", "ptC_ProjPhase"), "5%", "center", "noWrap")
            listlib.WGAddColumn2("testlanguage", "info:prm_language", "bugr.testlanguage", utils.getRes("bugr_res", "ptLANGUAGE_ENVI"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("reshow", "info:pREAPPEAR", "bugr.reshow", utils.getRes("bugr_res", "ptSHOW_AGAIN"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("severity", "info:SEVERITY", "bugr.severity", utils.getRes("ptest_res", "ptALL_SEVERITY"), "10%", "center", "noWrap", "N")
            listlib.WGAddColumn2("hardenv", "", "bugr.hardenv", utils.getRes("bugr_res", "ptHARD_ENVI"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("softenv", "", "bugr.softenv", utils.getRes("bugr_res", "ptSOFT_ENVI"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("bugrdesc", "decode", "bugr.bugrdesc", utils.getRes("bugr_res", "ptERROR"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("finduser", "", "bugr.finduser", utils.getRes("ptest_res", "ptB_FINDUSER"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("finddate", "callb", "bugr.finddate", utils.getRes("ptest_res", "ptB_FINDDATE"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("custguid", "cust", "bugr.custguid", utils.getRes("bugr_res", "ptBUGR_CUSTOMER"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("chkrguid", "chkr", "bugr.chkrguid", utils.getRes("bugr_res", "ptBUGR_CHKR"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("checkresult", "", "bugr.checkresult", utils.getRes("ptest_res", "pt_MEMO_CONF"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("checkuguid", "user", "bugr.checkuguid", utils.getRes("bugr_res", "ptBUGR_CONF_MAN"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("checktime", "callb", "bugr.checktime", utils.getRes("bugr_res", "ptQUE_TIME"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("bugrcauseuser", "user", "bugr.bugrcauseuser", utils.getRes("mytask_res", "ptMYTSK_CHARGEMAN"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("bugrcausestyle", "info:pBUGSTYLE", "bugr.bugrcausestyle", utils.getRes("bugr_res", "ptBUGR_STYLE"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("resolvetype", "info:pRESOLVETYPE", "bugr.resolvetype", utils.getRes("ptest_res", "ptSolveType"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("workuguid", "user", "bugr.workuguid", utils.getRes("ptest_res", "ptSolver"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("worktime", "callb", "bugr.worktime", utils.getRes("ptest_res", "ptSolveTime"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("closeuguid", "user", "bugr.closeuguid", utils.getRes("ptest_res", "ptCloser"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("btime", "callb", "bugr.btime", utils.getRes("bugr_res", "ptBUGR_ADDDATE"), "10%", "center", "noWrap", "N")
            listlib.WGAddColumn2("resolvedesc", "", "bugr.resolvedesc", utils.getRes("ptest_res", "ptSolveSchedule"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("vguidchange", "pver", "bugr.vguidchange", utils.getRes("bugr_res", "ptBg_Chtover"), "5%", "center", "noWrap", "N")
            listlib.WGAddUDFColumns(msPGuid, "bugr", "BUGR", "N")
        End If

        ' getTdFieldValue and WGGetMessageContent run during this call, so sGuidListString is only
        ' filled after it returns.
        listlib.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)
        objRst = Nothing

        ' When WGExport returns True, the response ends here and no further page output follows.
        If listlib.WGExport(False) = True Then
            Response.End()
        End If

    End Sub
    ''' <summary>
    ''' Returns the cell text for the current row of listlib.goWGRecordSet; aField(0) is the column
    ''' key. Most cases return plain text when gsWGShowType is set and HTML in the default view.
    ''' </summary>
    Public Function getTdFieldValue(ByVal aField)
        ' i is only passed on to writeOnContextEvent.
        Dim i As Integer = 228
        Dim sField
        Dim sOValue As String

        sField = aField(0)
        Select Case sField
            ' These detail-only dates always use FmtTime100.
            Case "finddate", "checktime", "worktime"
                getTdFieldValue = utils.FmtTime100(listlib.goWGRecordSet(sField).Value.ToString)
            ' getTdFieldValue is still unset at this point, so the concatenation yields only the
            ' formatted time: FmtTime100 with a show type, FmtTime2 without.
            Case "btime"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = getTdFieldValue & utils.FmtTime100(listlib.goWGRecordSet("btime").Value.ToString)
                Else
                    getTdFieldValue = getTdFieldValue & utils.FmtTime2(listlib.goWGRecordSet("btime").Value.ToString)
                End If
            Case "willdate"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = getTdFieldValue & utils.FmtTime100(listlib.goWGRecordSet("willdate").Value.ToString)
                Else
                    getTdFieldValue = getTdFieldValue & utils.FmtTime2(listlib.goWGRecordSet("willdate").Value.ToString)
                End If
            Case "closetime"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = getTdFieldValue & utils.FmtTime100(listlib.goWGRecordSet("closetime").Value.ToString)
                Else
                    getTdFieldValue = getTdFieldValue & utils.FmtTime2(listlib.goWGRecordSet("closetime").Value.ToString)
                End If
            ' With a show type, the state is rendered as a text label from the PBUGRSTATE
            ' collection; without one, it is an image built from the state plus the lock and pause
            ' fields.
            Case "state"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = utils.getCollInfo("PBUGRSTATE", listlib.goWGRecordSet(sField).Value, "")
                Else
                    getTdFieldValue = utils.getStateImgHtml("PBUGRSTATE", listlib.goWGRecordSet(sField).Value, _
                    listlib.goWGRecordSet("lockuguid").Value.ToString, _
                    listlib.goWGRecordSet("locktime").Value.ToString, _
                    listlib.goWGRecordSet("pausestate").Value.ToString, _
                    listlib.goWGRecordSet("pauseuguid").Value.ToString, _
                    listlib.goWGRecordSet("pausetime").Value.ToString)

                End If
            ' With a show type, only the raw code is returned. In the default view the code
            ' becomes a detail link with a context menu, a paperclip icon and an entry in
            ' sGuidListString.
            Case "bugrcd"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = listlib.goWGRecordSet(sField).Value

                Else

                    ' The action list is built for the listed project and is attached to the
                    ' link's context menu.
                    sOValue = wkslib.WKSGetActionList(msPGuid, _
                                              "", _
                                              listlib.goWGRecordSet("gguid").Value.ToString, _
                                              listlib.goWGRecordSet("state").Value.ToString, _
                                              listlib.goWGRecordSet("pausestate").Value.ToString, _
                                              listlib.goWGRecordSet("pauseuguid").Value.ToString, _
                                              listlib.goWGRecordSet("lockuguid").Value.ToString, _
                                              False)

                    ' The tooltip always shows the add time in FmtTime100 form, whatever the view.
                    getTdFieldValue = "<span title=""" & utils.getRes("bugr_res", "ptBUGR_ADDDATE") & utils.getRes("pman_res", "str_maohao") & utils.FmtTime100(listlib.goWGRecordSet("btime").Value.ToString) & """>"
                    ' giWGTRCount, the grid's row counter, goes to showdetailbugr with the bug id.
                    ' The code text itself is HTML-encoded.
                    getTdFieldValue = getTdFieldValue & "<a href=""javascript:showdetailbugr(" & listlib.giWGTRCount & ", '" & listlib.goWGRecordSet("gguid").Value.ToString & _
                    "');"" " & writeOnContextEvent(listlib.giWGTRCount, "bugr", listlib.goWGRecordSet("gguid").Value.ToString, listlib.goWGRecordSet("state").Value.ToString, i, sOValue) & _
                    " alt=""" & utils.getRes("bugr_res", "ptMsgViewDetail") & """ > " & utils.HtmlEncode(listlib.goWGRecordSet(sField).Value.ToString & "") & "</a>" & "</span>"

                    ' The paperclip icon marks rows with at least one attachment.
                    If listlib.goWGRecordSet("attachfiles0").Value > 0 Then
                        getTdFieldValue = getTdFieldValue & "<img src=../images/clip.gif>"
                    End If

                    ' Ids are collected only in the default view, so two rows a and b give "a,b",
                    ' and the value stays empty for exports.
                    If sGuidListString <> "" Then
                        sGuidListString = sGuidListString & ","
                    End If
                    sGuidListString = sGuidListString & listlib.goWGRecordSet("gguid").Value.ToString & ""
                End If
            ' CSV gets the raw outline and other show types get encoded text. The default view
            ' shows an encoded brief of 50 characters, with the full encoded text as a tooltip.
            Case "bugroutline"
                If listlib.gsWGShowType = "CSV" Then
                    getTdFieldValue = listlib.goWGRecordSet(sField).Value.ToString & ""
                ElseIf listlib.gsWGShowType <> "" Then
                    getTdFieldValue = utils.HtmlEncode(listlib.goWGRecordSet(sField).Value.ToString & "")
                Else
                    getTdFieldValue = "<font title=""" & utils.HtmlEncode(listlib.goWGRecordSet(sField).value.ToString) & """>" & utils.GetBrief(utils.HtmlEncode(listlib.goWGRecordSet(sField).Value.ToString & ""), 50) & "</font>"
                End If
            ' Weight is returned as plain text in every view.
            Case "weight"
                getTdFieldValue = listlib.goWGRecordSet(sField).value.ToString

            ' The related-check count links to showdetailbugr2, and the related-requirement count
            ' links to showdetailbugr3; both receive the row counter and the bug id.
            Case "chkrcount"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = listlib.goWGRecordSet(sField).Value.ToString
                Else
                    getTdFieldValue = "<a href=""javascript:showdetailbugr2(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.ToString & "');"" "
                    getTdFieldValue = getTdFieldValue & "title=""" & utils.getRes("reqr_res", "RELATECHKR_tips") & """>"
                    getTdFieldValue = getTdFieldValue & listlib.goWGRecordSet(sField).Value.ToString & "</a>"
                End If
            Case "reqrcount"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = listlib.goWGRecordSet(sField).Value.ToString
                Else
                    getTdFieldValue = "<a href=""javascript:showdetailbugr3(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.ToString & "');"" "
                    getTdFieldValue = getTdFieldValue & "title=""" & utils.getRes("reqr_res", "RELATEREQR_tips") & """>"
                    getTdFieldValue = getTdFieldValue & listlib.goWGRecordSet(sField).Value.ToString & "</a>"
                End If

            ' Any other key gives an empty cell.
            Case Else
                getTdFieldValue = ""
        End Select


        Return getTdFieldValue
    End Function
    ''' <summary>
    ''' Fills its ByRef arguments to build a message about the current row. Only the "uname" key
    ''' sets anything, and sContent is never assigned here.
    ''' </summary>
    Public Function WGGetMessageContent(ByVal aField, ByRef sToUguid, ByRef sTitle, ByRef sContent, ByRef sURL)
        Dim sField
        sField = aField(0)
        Select Case sField
            Case "uname"
                ' The recipient is the assignee, from the uguid alias in the select.
                sToUguid = listlib.goWGRecordSet("uguid").Value.ToString
                sTitle = utils.getRes("bug_res", "MSGBUG") & listlib.goWGRecordSet("bugrcd").Value.ToString

                ' The link opens the bug's detail frame and carries the project id, URL-encoded,
                ' as lastpcd.
                sURL = "pprm/bugr_detail_frame.aspx?bguid=" & listlib.goWGRecordSet("gguid").Value & _
                "&lastpcd=" & utils.SUrlEnc(msPGuid)
        End Select
    End Function

End Class
