Imports seldenix.business
Imports seldenix.common

Public Class bugr_list_test_n
    Inherits bugr
    ''' <summary>
    ''' These fields hold page-wide state that Page_Load fills and the cell callbacks below read
    ''' again; msPGuid and msUGuid are reused when building links, action lists and message URLs.
    ''' </summary>
    Public msPGuid, msUGuid, msPName
    Public sKeyWord, sVGuid, sTiid, scnuguid
    Public strSQL, strWhere, strOrderBy, mlngTotalRds
    ''' <summary>
    ''' sGuidListString and sPlanGuidListString start empty and grow as cells render, one
    ''' comma-separated key per row, so they are complete only after the grid has rendered every
    ''' row.
    ''' </summary>
    Public objRst, sGuidListString, sPlanGuidListString
    Public listlib As New GridPage
    Public sIfBatch As String
    Public sIsSubmit As String
    Public sState As String
    Public sSel As String
    Public sGuids As String
    Public sCheckResult As String
    ''' <summary>
    ''' arrSel holds one entry per ticked checkbox; arrIds holds the four '|'-separated keys of one
    ''' entry, in the order the "gguid" cell writes them.
    ''' </summary>
    Public arrSel As Array
    Public arrIds As Array
    Public iLoop  As Integer

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Page_Load runs header and login checks, resolves the project, applies any submitted batch
    ''' check, then builds filters, counts rows, opens the list query, defines the columns and binds
    ''' the recordset. The batch update runs before the list query so the grid reflects the
    ''' just-saved results.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call WriteAspHeader()
        Call LoginCheck()

        msUGuid = getLoginInfo("gguid")

        ' The project key falls back in order: the "pguid" query value, then getLastPCd(), then
        ' the trimmed "curpguid" query value. Only the last is trimmed, so a "pguid" with
        ' surrounding spaces is used as sent.
        msPGuid = Me.Request.QueryString("pguid") & ""
        If msPGuid = "" Then
            msPGuid = getLastPCd()
        End If
        If msPGuid = "" Then
            msPGuid = Trim(Me.Request.QueryString("curpguid"))
        End If
        ' The browse permission is checked before any batch update or query touches data for this
        ' project.
        Call NoPermEnd(msPGuid, "bugr_bbrow")

        msPName = getProjValue(msPGuid, "pname")

        Call bugr_test_init(msPGuid, msUGuid, "frmBatchReport", "../")
        '批量审核发布的bug
        sCheckResult = Me.Request.Form("checkresult") & ""
        sIfBatch = Me.Request.QueryString("IfBatch") & ""
        sSel = Me.Request.Form("chkSel") & ""
        ' Ticked checkboxes named chkSel arrive as one comma-joined string. With nothing ticked,
        ' Split returns a single empty element, which the loop skips through the sGuids <> ""
        ' test.
        arrSel = sSel.Split(",")
        sIsSubmit = Me.Request.Form("issubmit") & ""

        ' The batch block runs only when the query string flags batch mode and the form flags a
        ' real submit. A plain page load with IfBatch=Y but no issubmit changes nothing.
        If sIfBatch = "Y" And sIsSubmit = "Y" Then
            For iLoop = 0 To UBound(arrSel)
                sGuids = arrSel(iLoop)
                If sGuids <> "" Then
                    ' arrIds(0) is the work key, arrIds(1) the task key, arrIds(2) the bug key and
                    ' arrIds(3) the result key. Index 1 is not read in this loop.
                    arrIds = sGuids.Split("|")
                    ' The count confirms that the posted work, bug and result rows belong
                    ' together, that the task lies in the current project, and that the logged-in
                    ' user is the task's checker. Only then is the row updated; otherwise the
                    ' entry is silently skipped.
                    strSQL = "select count(*) from prm_works w inner join prm_task t on w.tguid=t.gguid" & _
                        " inner join bugr_resultb r on r.wguid=w.gguid where w.gguid='" & Replace(CStr(arrIds(0)), "'", "''") & _
                        "' and w.mainguid='" & Replace(CStr(arrIds(2)), "'", "''") & "' and r.gguid='" & Replace(CStr(arrIds(3)), "'", "''") & _
                        "' and t.pguid='" & Replace(CStr(msPGuid), "'", "''") & "' and t.checkuguid='" & Replace(CStr(msUGuid), "'", "''") & "'"
                    If db.getSQLCount2("", strSQL) > 0 Then
                    ' The work state is read before the update so the later state decision uses
                    ' the value the work had when it was checked.
                    strSQL = "select state from prm_works where gguid='" & Replace(CStr(arrIds(0)), "'", "''") & "'"
                    ' A nonzero return from OpenDbRst means the query failed. The page writes the
                    ' error text and ends, so later entries are not processed.
                    If db.OpenDbRst("", strSQL, objRst, False) <> 0 Then
                        Me.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
                        Me.Response.End()
                        Exit For
                    End If
                    sState = CStr(objRst(0).value)
                    ' Every selected row receives the same checkresult from the form, plus the
                    ' current user as checker and the current time encoded by SDateTimeEnc.
                    strSQL = "update bugr_resultb set checkresult='" & _
                        Replace(sCheckResult, "'", "''") & "',checkuguid='" & msUGuid & "',checktime=" & _
                        utils.SDateTimeEnc(Now) & " where gguid='" & Replace(CStr(arrIds(3)), "'", "''") & "'"
                    Call db.ExecuteSQL("", strSQL)

                    ' One log entry is written per checked work item, keyed by its work key.
                    Call WriteLog2("CHKR", ptLOG_B6, 3, arrIds(0))

                    ' Only works still in state "N" are passed to WKSChangeReportState, with the
                    ' bug key, the work key and the check result. Works in other states keep their
                    ' state and only get the result fields updated.
                    If sState = "N" Then
                        Call wkslib.WKSChangeReportState("bugr", "bugr_resultb", msPGuid, arrIds(2), arrIds(0), "N", "REPORT_MODIFY", "W_N_Y", "Y", sCheckResult, "")
                    End If
                    End If

                End If
            Next
        End If
        ' These posted filter values survive postbacks because they are re-read on every load and
        ' fed into the searches below.
        sKeyWord = Me.Request.Form("kwd") & ""
        sVGuid = Me.Request.Form("vguid") & ""
        sTiid = Me.Request.Form("tiid") & ""
        scnuguid = Me.Request.Form("cnuguid") & ""

        ' The grid is initialised and parses its own request parameters before any search or
        ' column is added.
        listlib.WGInit()
        listlib.WGParamParse()

        Call bugr_edit_init(msPGuid, getLoginInfo("gguid"), "frmBatchReport", "../", Me)
        listlib.WGResetSearchArray(9)
        listlib.WGAddSearch("bugrcd,bugroutline", "nkeyword", sKeyWord, "")
        listlib.WGAddSearch("t.gguid", "text", sTiid, "")
        listlib.WGAddSearch("t.vguid", "text", sVGuid, "")

        ' When the query string names a user and no checker was posted, the filter defaults to the
        ' logged-in user. In both branches, users with bugr_ballbrow are filtered by scnuguid, and
        ' other users are always filtered by their own gguid, whatever they post.
        If scnuguid = "" And Me.Request.QueryString("uguid") <> "" Then scnuguid = msUGuid
        If Me.Request.QueryString("uguid") = "" Then
            If getPerm(msPGuid, "bugr_ballbrow") Then
                listlib.WGAddSearch("t.checkuguid", "text", scnuguid, "")
            Else
                listlib.WGAddSearch("t.checkuguid", "text", msUGuid, "")
            End If
        ElseIf getPerm(msPGuid, "bugr_ballbrow") Then
            listlib.WGAddSearch("t.checkuguid", "text", scnuguid, "")
        Else
            listlib.WGAddSearch("t.checkuguid", "text", msUGuid, "")
        End If

        ' The project and task-type filters are added unconditionally, so no request can list
        ' tasks from another project.
        listlib.WGAddSearch("t.pguid", "text", msPGuid, "")
        listlib.WGAddSearch("w.tasktp", "ntext", "BUGRT", "")

        '添加我检查的任务状态筛选按钮
        listlib.WGAddSearch("w.state", "instr", "N", "")
        listlib.WGAddSearch("t.state", "instr", "PY", "")

        ' strWhere is still empty here, so the returned clause contains only the searches added
        ' above.
        strWhere = listlib.WGBuildSearchSQL(strWhere)
        ' The default sort is latest planned finish first. The second argument is passed along
        ' with it.
        strOrderBy = listlib.WGBuildOrderBySQL("t.pfinishdate desc", "bugr.gguid")

        ' The count query must keep the same joins and WHERE as the list query below, or
        ' mlngTotalRds will not match the listed rows and paging will be off. The inner join on
        ' bugr drops works with no matching bug in both queries.
        strSQL = "select count(*) "
        strSQL = strSQL & " from prm_works w left join prm_task t on w.tguid=t.gguid "
        strSQL = strSQL & " left join bugr_resultb on w.gguid=bugr_resultb.wguid "
        strSQL = strSQL & " inner join bugr on w.mainguid=bugr.gguid "
        strSQL = strSQL & " left join sys_pver on sys_pver.gguid=bugr.vguid "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        mlngTotalRds = db.getSQLCount2("", strSQL)

        ' The aliases wiid, bguid, tiid and resultguid, and the lock, pause, attachfiles0 and isok
        ' fields, are read by name in getTdFieldValue. Renaming one here breaks the cell that
        ' reads it.
        strSQL = "select w.gguid as wiid, w.mainguid as bguid, w.state as state, w.btime as btime,"
        strSQL = strSQL & "bugr.bugrcd as bugrcd,bugr.gguid,bugr.attachfiles0,"
        strSQL = strSQL & " bugr.bugroutline as bugroutline,bugr.bugrtp as bugrtp,bugr.priority,bugr.severity,t.gguid as tiid,"
        strSQL = strSQL & " bugr_resultb.lockuguid, bugr_resultb.locktime, bugr_resultb.pausestate, bugr_resultb.pauseuguid,bugr_resultb.pausetime,"
        strSQL = strSQL & " t.gguidp as tiidp, t.name as tname, sys_pver.pvname as pvname, t.masteruguid as masteruguid, t.testuguid as testuguid,"
        strSQL = strSQL & " t.checkuguid as checkuguid, t.pfinishdate as pfinishdate,bugr_resultb.isok,bugr_resultb.gguid as resultguid"
        ' Correlated subqueries count the chkr and reqr rows linked to each bug, one count per
        ' listed row.
        strSQL = strSQL & " ,(SELECT COUNT(chkr.gguid)  FROM chkr WHERE chkr.bugrguid = bugr.gguid) AS chkrcount"
        strSQL = strSQL & " ,(SELECT COUNT(reqr.gguid)  FROM reqr WHERE reqr.bugrguid = bugr.gguid) AS reqrcount"
        strSQL = strSQL & " from prm_works w left join prm_task t on w.tguid=t.gguid "
        strSQL = strSQL & " left join bugr_resultb on w.gguid=bugr_resultb.wguid "
        strSQL = strSQL & " inner join bugr on w.mainguid=bugr.gguid "
        strSQL = strSQL & " left join sys_pver on sys_pver.gguid=bugr.vguid "
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
        If strOrderBy <> "" Then strSQL = strSQL & " order by " & strOrderBy
        ' If the list query fails, the response ends before the grid is built.
        If db.OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Me.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Me.Response.End()
        End If
        Call WriteLog2("BUGR", ptLOG_BD, 1, "")

        ' The first argument of each WGAddColumn is the key that getTdFieldValue matches in its
        ' Select Case, so a new key needs a matching case there or it renders as a blank cell.
        listlib.WGResetColumnArray(15)
        listlib.WGAddColumn("state", "callb", "w.state", ptBUGR_CURSTATE, "5%", "center", "noWrap")
        listlib.WGAddColumn("tname", "callb", "tname", utils.getRes("pub_res", "gsBelongTask"), "10%", "center", "noWrap")
        listlib.WGAddColumn("bugrcd", "callb", "bugr.bugrcd", ptBUGR_CODE, "10%", "center", "noWrap")
        listlib.WGAddColumn("bugroutline", "callb", "bugr.bugroutline", ptOutline, "30%", "left", "")
        listlib.WGAddColumn("pvname", "", "sys_pver.pvname", ptVER_VALID, "10%", "center", "noWrap")
        listlib.WGAddColumn("priority", "info:PRIORITY", "bugr.priority", utils.getRes("ptest_res", "ptALL_PRIORITY"), "10%", "center", "noWrap")
        listlib.WGAddColumn("severity", "info:SEVERITY", "bugr.severity", utils.getRes("ptest_res", "ptALL_SEVERITY"), "10%", "center", "noWrap")
        listlib.WGAddColumn("chkrcount", "callb", "chkrcount", utils.getRes("reqr_res", "RELATECHKR"), "5%", "center", "noWrap")
        listlib.WGAddColumn("reqrcount", "callb", "reqrcount", utils.getRes("reqr_res", "RELATEREQR"), "5%", "center", "noWrap")
        listlib.WGAddColumn("masteruguid", "msguser", "t.masteruguid", ptBUGR_ACT_MAN, "10%", "center", "noWrap")
        listlib.WGAddColumn("testuguid", "msguser", "t.testuguid", ptBUGR_TESTFLOW_MAN, "10%", "center", "noWrap")
        listlib.WGAddColumn("checkuguid", "msguser", "t.checkuguid", ptBUGR_CONF_MAN, "10%", "center", "noWrap")
        listlib.WGAddColumn("pfinishdate", "callb", "t.pfinishdate", ptDTEND, "10%", "center", "noWrap")
        listlib.WGAddColumn("isok", "callb", "bugr_resultb.isok", utils.getRes("ptest_res", "ptPPRM_ISOK"), "5%", "center", "noWrap")
        ' The selection column appears only in the on-screen view, where gsWGShowType is empty.
        ' Exports leave it out, and the header box is rendered pre-ticked.
        If CStr(listlib.gsWGShowType & "") = "" Then
            listlib.WGAddColumn("gguid", "callb", "", "<input type=checkbox id='chkselall' name='chkselall' onclick='changechksel();' checked>" & utils.getRes("chkr_res", "ptSEL") & "</input>", "10%", "center", "noWrap")
        End If
        ' The total from the count query is passed so the grid can page over the full result while
        ' objRst supplies the rows.
        Call listlib.WGBindRecordSet(objRst, "objRst", "frmBatchReport", "../", mlngTotalRds, Me)
        objRst = Nothing

        ' When the grid handles an export, the response ends so no page markup follows the
        ' exported data.
        If listlib.WGExport(False) = True Then
            Me.Response.End()
        End If

    End Sub

    ''' <summary>
    ''' 获取表格中单元格显示的数据
    ''' </summary>
    ''' <param name="aField">单元格对应的字符串表示</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getTdFieldValue(ByVal aField) As Object
        ' lngPicSize is passed to writeOnContextEvent for the bug-code cell's context menu.
        Dim lngPicSize As Integer = 228
        Dim retval
        Dim sActionList As String
        Dim sField

        ' aField(0) is the column key given to WGAddColumn. In each case below, a non-empty
        ' gsWGShowType yields plain values for export, and an empty one yields HTML with links and
        ' icons.
        sField = aField(0)
        Select Case sField
            Case "pfinishdate"
                If listlib.gsWGShowType <> "" Then
                    retval = retval & utils.FmtTime100(listlib.goWGRecordSet("pfinishdate").Value & "")
                Else
                    retval = retval & utils.FmtTime2(listlib.goWGRecordSet("pfinishdate").Value & "")
                End If
            Case "tname"
                If listlib.gsWGShowType <> "" Then
                    retval = retval & listlib.goWGRecordSet("tname").Value & ""
                Else
                    retval = retval & "<a href=""javascript:showdetailplan(" & _
                        listlib.giWGTRCount & ", '" & listlib.goWGRecordSet("tiid").Value & _
                        "');"" alt=" & ptMsgViewDetail & ">" & _
                        utils.HtmlEncode(listlib.goWGRecordSet("tname").Value & "") & "</a>"
                    ' Each rendered row appends its task key. After two rows with task keys t1 and
                    ' t2, the string is "t1,t2".
                    If sPlanGuidListString <> "" Then
                        sPlanGuidListString = sPlanGuidListString & ","
                    End If
                    sPlanGuidListString = sPlanGuidListString & listlib.goWGRecordSet("tiid").Value & ""
                End If
            Case "state"
                If listlib.gsWGShowType <> "" Then
                    retval = utils.getCollInfo("pWORKSTATE", listlib.goWGRecordSet(sField).Value, "")
                Else
                    retval = utils.getStateImgHtml("pWORKSTATE", listlib.goWGRecordSet(sField).Value & "", _
                                          listlib.goWGRecordSet("lockuguid").Value & "", _
                                          listlib.goWGRecordSet("locktime").Value & "", _
                                          listlib.goWGRecordSet("pausestate").Value & "", _
                                          listlib.goWGRecordSet("pauseuguid").Value & "", _
                                          listlib.goWGRecordSet("pausetime").Value & "")
                End If
            Case "isok"
                If listlib.gsWGShowType <> "" Then
                    retval = listlib.goWGRecordSet("isok").Value & ""
                Else
                    If (listlib.goWGRecordSet("isok").Value & "") = "" Then
                        retval = ""
                    ElseIf UCase(listlib.goWGRecordSet("isok").Value & "") = "Y" Then
                        retval = "<img src='../images/test_yes.gif' title=""" & utils.getRes("infolist_res", "PASS_Y") & """>"
                    Else
                        retval = "<img src='../images/test_no.gif' title=""" & utils.getRes("infolist_res", "PASS_N") & """>"
                    End If
                End If

            Case "bugrcd"
                ' The action list is computed before the show-type test, so it is also fetched for
                ' exports, where it is not used.
                sActionList = wkslib.WKSGetActionList(msPGuid, "", listlib.goWGRecordSet("gguid").Value & "", listlib.goWGRecordSet("state").Value & "", listlib.goWGRecordSet("pausestate").Value & "", listlib.goWGRecordSet("pauseuguid").Value & "", listlib.goWGRecordSet("lockuguid").Value & "", False)
                If listlib.gsWGShowType <> "" Then
                    retval = listlib.goWGRecordSet(sField).Value
                Else
                    retval = "<a href=""javascript:showdetailbugr(" & _
                        listlib.giWGTRCount & ", '" & listlib.goWGRecordSet("gguid").Value
                    retval = retval & "');"""
                    retval = retval & writeOnContextEvent(listlib.giWGTRCount, "bugr", listlib.goWGRecordSet("gguid").Value & "", listlib.goWGRecordSet("state").Value & "", lngPicSize, sActionList) & " alt=""" & utils.getRes("bugr_res", "ptMsgViewDetail") & """>"
                    retval = retval & utils.HtmlEncode(listlib.goWGRecordSet(sField).Value & "") & "</a>"

                    ' A clip icon is shown when the bug's attachfiles0 count is above zero.
                    If listlib.goWGRecordSet("attachfiles0").Value > 0 Then
                        retval = retval & "<img src=../images/clip.gif>"
                    End If
                    If sGuidListString <> "" Then
                        sGuidListString = sGuidListString & ","
                    End If
                    ' Bug keys are collected the same way as task keys, from the bguid alias, in
                    ' row order.
                    sGuidListString = sGuidListString & listlib.goWGRecordSet("bguid").Value & ""
                End If
            Case "bugroutline"
                ' CSV export gets the raw outline, other exports get it HTML-encoded, and the
                ' screen view shows the first 50 characters via GetBrief with the full encoded
                ' text as a tooltip.
                If listlib.gsWGShowType = "CSV" Then
                    retval = listlib.goWGRecordSet(sField).Value & ""
                ElseIf listlib.gsWGShowType <> "" Then
                    retval = utils.HtmlEncode(listlib.goWGRecordSet(sField).Value & "")
                Else
                    retval = "<font title=""" & utils.HtmlEncode(listlib.goWGRecordSet(sField).Value & "") & """>" & _
                        utils.HtmlEncode(utils.GetBrief(listlib.goWGRecordSet(sField).Value & "", CInt(50))) & _
                        "</font>"
                End If

            Case "gguid"
                If CStr(listlib.gsWGShowType & "") = "" Then
                    ' The checkbox value is "wiid|tiid|gguid|resultguid", the format Page_Load
                    ' splits on '|' when the batch is submitted. Rows whose isok is exactly "Y"
                    ' start ticked.
                    If (listlib.goWGRecordSet("isok").value & "") = "Y" Then
                        retval = "<input type=checkbox id=chkSel name=chkSel value=" & listlib.goWGRecordSet("wiid").Value & "|" & listlib.goWGRecordSet("tiid").Value & "|" & listlib.goWGRecordSet("gguid").Value & "|" & listlib.goWGRecordSet("resultguid").Value & " checked></input>"
                    Else
                        retval = "<input type=checkbox id=chkSel name=chkSel value=" & listlib.goWGRecordSet("wiid").Value & "|" & listlib.goWGRecordSet("tiid").Value & "|" & listlib.goWGRecordSet("gguid").Value & "|" & listlib.goWGRecordSet("resultguid").Value & " ></input>"
                    End If

                End If
            Case "chkrcount"
                If listlib.gsWGShowType <> "" Then
                    retval = listlib.goWGRecordSet(sField).Value & ""
                Else
                    retval = "<a href=""javascript:showdetailbugr2(" & _
                                        listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value
                    retval = retval & "');"" "
                    retval = retval & "title=""" & utils.getRes("reqr_res", "RELATECHKR_tips") & """>"
                    retval = retval & listlib.goWGRecordSet(sField).Value & "</a>"
                End If
            Case "reqrcount"
                If listlib.gsWGShowType <> "" Then
                    retval = listlib.goWGRecordSet(sField).Value & ""
                Else
                    retval = "<a href=""javascript:showdetailbugr3(" & _
                                        listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value
                    retval = retval & "');"" "
                    retval = retval & "title=""" & utils.getRes("reqr_res", "RELATEREQR_tips") & """>"
                    retval = retval & listlib.goWGRecordSet(sField).Value & "</a>"
                End If
            ' Any key without a case renders as a non-breaking space, so the table cell is never
            ' empty.
            Case Else
                retval = "&nbsp;"
        End Select

        ' The return value stays empty when a case assigns nothing, for example the "gguid" key in
        ' an export view.
        getTdFieldValue = retval
    End Function
    ''' <summary>
    ''' 发送消息
    ''' </summary>
    ''' <param name="aField"></param>
    ''' <param name="sUguid"></param>
    ''' <param name="sTitle"></param>
    ''' <param name="sContent"></param>
    ''' <param name="sURL"></param>
    ''' <remarks></remarks>
    Public Function WGGetMessageContent(ByVal aField, ByRef sUguid, ByRef sTitle, ByRef sContent, ByRef sURL)
        ' The grid's user columns get their message recipient, title and link from here through
        ' the ByRef arguments. The three cases differ only in which user column becomes the
        ' recipient; sContent is never set, and any other field leaves all outputs unchanged.
        Select Case aField(0)
            Case "masteruguid"
                sUguid = listlib.goWGRecordSet("masteruguid").value
                sTitle = utils.getRes("bug_res", "MSGBUG") & listlib.goWGRecordSet("bugrcd").Value & ""
                ' The link opens the bug detail frame for this row's bug and carries the current
                ' project key, URL-encoded, as lastpcd.
                sURL = "pprm/bugr_detail_frame.aspx?bguid=" & listlib.goWGRecordSet("bguid").Value & "&lastpcd=" & utils.SUrlEnc(msPGuid)

            Case "testuguid"
                sUguid = listlib.goWGRecordSet("testuguid").Value
                sTitle = utils.getRes("bug_res", "MSGBUG") & listlib.goWGRecordSet("bugrcd").Value & ""
                sURL = "pprm/bugr_detail_frame.aspx?bguid=" & listlib.goWGRecordSet("bguid").Value & "&lastpcd=" & utils.SUrlEnc(msPGuid)

            Case "checkuguid"
                sUguid = listlib.goWGRecordSet("checkuguid").Value
                sTitle = utils.getRes("bug_res", "MSGBUG") & listlib.goWGRecordSet("bugrcd").Value & ""
                sURL = "pprm/bugr_detail_frame.aspx?bguid=" & listlib.goWGRecordSet("bguid").Value & "&lastpcd=" & utils.SUrlEnc(msPGuid)

        End Select
    End Function

End Class
