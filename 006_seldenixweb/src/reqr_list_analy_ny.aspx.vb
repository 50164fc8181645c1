Imports System.Data.SqlClient
Imports seldenix.common

Public Class reqr_list_analy_ny
    Inherits business.RequirementForm

    Public msPGuid '系统GUID，根据请求参数不同而不同，先取参数，为空则根据路径取，再为空则取最后计划
    Public msUGuid '登录用户GUID，从session(去掉缓存部分)中取
    Public msPName '系统名称
    Public sKeyWord '搜索关键字
    Public sState '搜索状态
    ''' <summary>
    ''' sVGuid, sTiid and swkuguid are copied from the query string parameters vguid, tiid and
    ''' wkuguid, and are then used as search values.
    ''' </summary>
    Public sVGuid
    Public sTiid
    Public sMGuid
    Public swkuguid
    ''' <summary>
    ''' The same strSQL is built twice: first as the count query, then as the paged row query.
    ''' </summary>
    Public strSQL
    Public strWhere
    Public strOrderBy
    ''' <summary>
    ''' This is the row count from the count query, passed to WGBindRecordSet together with the
    ''' rows.
    ''' </summary>
    Public mlngTotalRds
    Public objRst
    ''' <summary>
    ''' This is a comma-separated list of rguid values, one per rendered row, filled by
    ''' getTdFieldValue only in on-screen mode.
    ''' </summary>
    Public sGuidListString
    ''' <summary>
    ''' This is a comma-separated list of task GUIDs (tiid) from the tname column, also filled only
    ''' in on-screen mode; a task that appears on several rows is appended each time.
    ''' </summary>
    Public sPlanGuidListString

    ''' <summary>
    ''' The grid object is shared between Page_Load, which defines the search terms and columns and
    ''' binds the records, and the two callbacks below, which read its current row (goWGRecordSet),
    ''' row number (giWGTRCount) and output mode (gsWGShowType).
    ''' </summary>
    Public listlib As New seldenix.common.GridPage()
#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置用户代码以初始化页面
        InitializeComponent()
    End Sub

#End Region
    '*****************************页面处理部分******************************

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Call WriteAspHeader() '输出页面头

        '调用登录检测函数
        Call LoginCheck()

        '取当前登录用户GUID，这个值是登录的时候生成的，然后设在Session里的
        msUGuid = getLoginInfo("gguid")

        '根据参数从request中取系统GUID，取不到时根据路径取，再取不到取最后一个计划
        msPGuid = Request.QueryString("pguid") & ""
        '根据参数取不到时，根据URL取，解决IE中的BUG，返回时，不会重新加载页面导致根据参数取不到而取最后计划
        If msPGuid = "" Then msPGuid = getLastPCd()

        ' curpguid is the third fallback, read only when both pguid and getLastPCd yield an empty
        ' string; unlike pguid, it is trimmed.
        If msPGuid = "" Then
            msPGuid = Trim(Request.QueryString("curpguid"))
        End If

        '检测当前用户是否有对此页面的访问权，用当前计划GUID和页面代码检测
        Call NoPermEnd(msPGuid, "reqr_rbrow")

        '根据计划GUID取计划名称，传到页面上显示
        msPName = getProjValue(msPGuid, "pname")
        '取其它传入参数
        sKeyWord = Request.QueryString("kwd") & ""
        ' Appending "" turns a missing parameter (Nothing) into an empty string, so later
        ' comparisons and search values never see Nothing.
        sState = Request.QueryString("sstate") & ""
        sVGuid = Request.QueryString("vguid") & ""
        sTiid = Request.QueryString("tiid") & ""
        swkuguid = Request.QueryString("wkuguid") & ""
        '检测用户查询参数并保存在数组中
        listlib.WGInit()
        listlib.WGParamParse()

        '初始化详细页面属性
        Call reqr_edit_init(getLastPCd(), getLoginInfo("gguid"), "frmsearch", "../", Me)

        '增加搜索条件到搜索条件数组
        listlib.WGResetSearchArray(9)

        ' The keyword is matched against two columns, reqrcd and reqroutline, as a single search
        ' term.
        listlib.WGAddSearch("reqrcd,reqroutline", "nkeyword", sKeyWord, "")
        listlib.WGAddSearch("w.state", "text", sState, "")
        listlib.WGAddSearch("t.vguid", "text", sVGuid, "")
        listlib.WGAddSearch("t.gguid", "text", sTiid, "")

        ' Without a uguid parameter, a user who has reqr_rallbrow filters testers by the wkuguid
        ' parameter (possibly empty), and everyone else is limited to their own GUID. When uguid
        ' is present, its value is ignored and the filter is always the login user.
        If Request.QueryString("uguid") = "" Then
            If getPerm(msPGuid, "reqr_rallbrow") Then
                listlib.WGAddSearch("testuguid", "text", swkuguid, "")
            Else
                listlib.WGAddSearch("testuguid", "text", msUGuid, "")
            End If
        Else
            listlib.WGAddSearch("testuguid", "text", msUGuid, "")
        End If

        '准备 增加系统的查询条件
        listlib.WGAddSearch("t.pguid", "text", msPGuid, "")

        ' These are fixed conditions on task type, work state and task state that the user cannot
        ' change. The strings NWP and PY are passed with the instr search type.
        listlib.WGAddSearch("w.tasktp", "ntext", "REQR", "")
        listlib.WGAddSearch("w.state", "instr", "NWP", "")
        listlib.WGAddSearch("t.state", "instr", "PY", "")

        '根据搜索条件数组生成SQL语句
        strWhere = listlib.WGBuildSearchSQL(strWhere)
        ' This runs after strWhere is built, so it does not change the filter. It only changes the
        ' public field's value for anything that reads it later.
        If swkuguid = "" And Request.QueryString("uguid") <> "" Then
            swkuguid = msUGuid
        End If

        '根据排序参数生成排序语句
        strOrderBy = listlib.WGBuildOrderBySQL("reqr.btime desc", "")

        '追加COUNT语句到strSQL
        strSQL = "select count(*)"

        ' The joins and WHERE clause must stay identical to the row query below, or the total and
        ' the listed rows diverge. The inner join to reqr drops works that have no matching reqr
        ' row.
        strSQL = strSQL & " from prm_works w left join prm_task t on w.tguid=t.gguid " & _
        " left join reqr_result on w.gguid=reqr_result.wguid " & _
        " inner join reqr on w.mainguid=reqr.gguid " & _
        " left join sys_pver on sys_pver.gguid=reqr.vguid "

        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        ' An empty first argument is passed the same way as in the OpenDbRst call below.
        mlngTotalRds = getSQLCount2("", strSQL)

        '准备 支持多页的语句
        strSQL = "SELECT w.gguid, w.mainguid as rguid, w.state as state, w.btime as btime, reqr.reqrcd as reqrcd,reqr.attachfiles0,"
        ' t.gguid is aliased as tiid, which getTdFieldValue uses for the task link and the plan
        ' list.
        strSQL = strSQL & " reqr.reqroutline as reqroutline, reqr.priority, reqr.severity, t.gguid as tiid, t.gguidp as tiidp,"
        strSQL = strSQL & " reqr_result.lockuguid, reqr_result.locktime, reqr_result.pausestate, reqr_result.pauseuguid, reqr_result.pausetime,"
        strSQL = strSQL & " t.name as tname, sys_pver.pvname as pvname, t.masteruguid as masteruguid, t.testuguid as testuguid, t.checkuguid as checkuguid, t.pfinishdate as pfinishdate"
        ' Correlated subqueries count the chkr and reqr rows whose reqrguid points at this reqr.
        ' They feed the chkrcount and reqrcount columns.
        strSQL = strSQL & " ,(SELECT COUNT(chkr.gguid)  FROM chkr WHERE chkr.reqrguid = reqr.gguid) AS chkrcount"
        strSQL = strSQL & " ,(SELECT COUNT(r.gguid)  FROM reqr r WHERE r.reqrguid = reqr.gguid) AS reqrcount"

        ' This must mirror the FROM clause of the count query above.
        strSQL = strSQL & " from prm_works w left join prm_task t on w.tguid=t.gguid " & _
        " left join reqr_result on w.gguid=reqr_result.wguid " & _
        " inner join reqr on w.mainguid=reqr.gguid " & _
        " left join sys_pver on sys_pver.gguid=reqr.vguid "

        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        ' When the user gives no sort, WGBuildOrderBySQL is given reqr.btime desc as the default.
        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If

        '执行SQL语句取记录集
        If OpenDbRst("", strSQL, objRst, False) <> 0 Then
            ' A nonzero return from OpenDbRst is treated as failure. Response.End stops the page,
            ' so no logging or grid binding happens.
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        '在日志列表中加入记录,传入参数：模块缩写，日志CODE，工作量系数（用于加总操作数），日志内容
        Call WriteLog2("REQR", ptLOG_CC(), 1, "")

        ' The 13 slots match the 13 WGAddColumn calls that follow.
        listlib.WGResetColumnArray(13)
        '以状态、变更编号、描述、优先级、严重性、完成时间的顺序显示列表
        listlib.WGAddColumn("state", "callb", "reqr.state", ptREQR_CURSTATE(), "5%", "center", "noWrap")
        listlib.WGAddColumn("tname", "callb", "tname", getRes("pub_res", "gsBelongTask"), "10%", "center", "noWrap")
        listlib.WGAddColumn("reqrcd", "callb", "reqr.reqrcd", ptREQR_CODE(), "10%", "center", "noWrap")
        listlib.WGAddColumn("reqroutline", "callb", "reqr.reqroutline", ptREQR_FUN_DESC(), "30%", "left", "")
        listlib.WGAddColumn("pvname", "", "sys_pver.pvname", ptVER_VALID(), "10%", "center", "noWrap")

        listlib.WGAddColumn("priority", "info:PRIORITY", "reqr.priority", getRes("ptest_res", "ptALL_PRIORITY"), "10%", "center", "noWrap")
        listlib.WGAddColumn("severity", "info:SEVERITY", "reqr.severity", getRes("ptest_res", "ptALL_SEVERITY"), "10%", "center", "noWrap")
        listlib.WGAddColumn("chkrcount", "callb", "chkrcount", getRes("reqr_res", "RELATECHKR"), "5%", "center", "noWrap")
        listlib.WGAddColumn("reqrcount", "callb", "reqrcount", getRes("reqr_res", "RELATEREQR"), "5%", "center", "noWrap")

        listlib.WGAddColumn("masteruguid", "msguser", "t.masteruguid", ptREQR_ACT_MAN(), "10%", "center", "noWrap")
        listlib.WGAddColumn("testuguid", "msguser", "t.testuguid", ptREQR_TEST_MAN(), "10%", "center", "noWrap")
        listlib.WGAddColumn("checkuguid", "msguser", "t.checkuguid", ptREQR_CONF_MAN(), "10%", "center", "noWrap")

        listlib.WGAddColumn("pfinishdate", "callb", "t.pfinishdate", ptDTEND(), "10%", "center", "noWrap")
        '绑定记录集
        Call listlib.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)

        objRst = Nothing '还是要提前
        '支持导出
        If listlib.WGExport(False) Then
            Response.End()
        End If

    End Sub

    ''' <summary>
    ''' Builds one cell for the current grid row. A non-empty gsWGShowType yields plain or export
    ''' text, and an empty one yields HTML links and images. The result starts as Nothing and is
    ''' built by concatenation, which treats Nothing as an empty string.
    ''' </summary>
    Function getTdFieldValue(ByVal aField)
        'aField为列的属性,取出列和含有搜索项的字段名.
        '必需注意的是:浏览状态下只有这个列全部在数据库取出了信息时才会转入这个函数,盖第一行也就是
        '所有字段都有定义为callb属性的列 处理
        Dim sResult
        Dim sWorkFlowPath As String
        Dim sCleanBefore As Integer

        sCleanBefore = 228

        sResult = aField(0)
        Select Case sResult
            Case "pfinishdate"
                ' Export output uses FmtTime100, and the screen uses FmtTime2.
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = getTdFieldValue & FmtTime100(listlib.goWGRecordSet("pfinishdate").Value.ToString)
                Else
                    getTdFieldValue = getTdFieldValue & FmtTime2(listlib.goWGRecordSet("pfinishdate").Value.ToString)
                End If

            Case "tname"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = getTdFieldValue & listlib.goWGRecordSet("tname").Value.ToString
                Else
                    ' The link passes the grid row number and the task GUID to showdetailplan. The
                    ' task name is HTML-encoded on screen but exported raw.
                    getTdFieldValue = "<a href=""javascript:showdetailplan(" & listlib.giWGTRCount & ", '" & _
                    listlib.goWGRecordSet("tiid").Value.ToString & "');"" alt=" & ptMsgViewDetail() & ">" & _
                    HtmlEncode(listlib.goWGRecordSet("tname").Value.ToString) & _
                    "</a>"

                    '记录所有的计划g列表
                    If sPlanGuidListString <> "" Then
                        ' A comma is added only when the list is non-empty, so there is no leading
                        ' comma: tiids A then B give "A,B".
                        sPlanGuidListString = sPlanGuidListString & ","
                    End If
                    sPlanGuidListString = sPlanGuidListString & listlib.goWGRecordSet("tiid").Value.ToString & ""
                End If
            Case "state"
                If listlib.gsWGShowType <> "" Then
                    ' Export shows the state text from getCollInfo. The screen shows an image
                    ' built from the state together with the lock and pause fields.
                    getTdFieldValue = getCollInfo("pWORKSTATE", listlib.goWGRecordSet(sResult).Value.ToString, "")
                Else
                    getTdFieldValue = getStateImgHtml("pWORKSTATE", _
                    listlib.goWGRecordSet(sResult).Value.ToString, _
                    listlib.goWGRecordSet("lockuguid").Value.ToString, _
                    listlib.goWGRecordSet("locktime").Value.ToString, _
                    listlib.goWGRecordSet("pausestate").Value.ToString, _
                    listlib.goWGRecordSet("pauseuguid").Value.ToString, _
                    listlib.goWGRecordSet("pausetime").Value.ToString)
                End If

            Case "reqrcd"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = listlib.goWGRecordSet(sResult).Value.ToString
                Else
                    ' The work's action list is computed from its GUID, state, pause and lock
                    ' fields, and is handed to writeOnContextEvent.
                    sWorkFlowPath = WorkspaceLibrary.WKSGetActionList(getLastPCd, "", listlib.goWGRecordSet("gguid").Value.ToString, _
                    listlib.goWGRecordSet("state").Value.ToString, _
                    listlib.goWGRecordSet("pausestate").Value.ToString, _
                    listlib.goWGRecordSet("pauseuguid").Value.ToString, _
                    listlib.goWGRecordSet("lockuguid").Value.ToString, False)
                    getTdFieldValue = "<a " & _
                    "href=""javascript:showdetailreqr(" & listlib.giWGTRCount & ", '" & listlib.goWGRecordSet("gguid").Value.ToString & "');"""
                    ' writeOnContextEvent's output is inserted inside the opening a tag, between
                    ' href and alt, so it must be attribute text.
                    getTdFieldValue = getTdFieldValue & writeOnContextEvent(listlib.giWGTRCount, "reqr", listlib.goWGRecordSet("gguid").Value.ToString, _
                    listlib.goWGRecordSet("state").Value.ToString, sCleanBefore, sWorkFlowPath) & _
                    "alt=""" & ptMsgViewDetail() & """>"

                    getTdFieldValue = getTdFieldValue & HtmlEncode(listlib.goWGRecordSet(sResult).Value.ToString) & "</a>"

                    ' A paperclip image is appended after the link when attachfiles0 is greater
                    ' than zero.
                    If listlib.goWGRecordSet("attachfiles0").Value > 0 Then
                        getTdFieldValue = getTdFieldValue & "<img src=../images/clip.gif>"
                    End If
                    '记录所有的需求guid列表，用这个列表中的工作优先级进行for，记录工作优先级日志
                    If sGuidListString <> "" Then
                        sGuidListString = sGuidListString & ","
                    End If
                    ' rguid holds w.mainguid, the reqr GUID; commas are added the same way as in
                    ' the plan list.
                    sGuidListString = sGuidListString & listlib.goWGRecordSet("rguid").Value.ToString & ""
                End If
            Case "reqroutline"
                ' CSV gets the raw text, other export types get HTML-encoded text, and the screen
                ' shows an encoded copy cut by GetBrief to 50, with the full encoded text as a
                ' tooltip.
                If listlib.gsWGShowType = "CSV" Then
                    getTdFieldValue = listlib.goWGRecordSet(sResult).Value.ToString
                ElseIf listlib.gsWGShowType <> "" Then
                    getTdFieldValue = HtmlEncode(listlib.goWGRecordSet(sResult).Value.ToString)
                Else
                    '截取50个字符
                    getTdFieldValue = "<font title=""" & HtmlEncode(listlib.goWGRecordSet(sResult).Value.ToString) & """>" & GetBrief(HtmlEncode(listlib.goWGRecordSet(sResult).Value.ToString & ""), 50) & "</font>"
                End If
            Case "chkrcount"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = listlib.goWGRecordSet(sResult).Value.ToString
                Else
                    ' Both count links pass the work GUID (gguid), not the reqr GUID. chkrcount
                    ' calls showdetailreqr2, and reqrcount calls showdetailreqr3.
                    getTdFieldValue = "<a href=""javascript:showdetailreqr2(" & listlib.giWGTRCount & ",'" & _
                                        listlib.goWGRecordSet("gguid").value.ToString & "');"" "
                    getTdFieldValue = getTdFieldValue & "title=""" & getRes("reqr_res", "RELATECHKR_tips") & """>"
                    getTdFieldValue = getTdFieldValue & listlib.goWGRecordSet(sResult).Value.ToString & "</a>"
                End If

            Case "reqrcount"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = listlib.goWGRecordSet(sResult).Value.ToString
                Else
                    getTdFieldValue = "<a href=""javascript:showdetailreqr3(" & listlib.giWGTRCount & ",'" & _
                                        listlib.goWGRecordSet("gguid").value.ToString & "');"" "
                    getTdFieldValue = getTdFieldValue & "title=""" & getRes("reqr_res", "RELATEREQR_tips") & """>"
                    getTdFieldValue = getTdFieldValue & listlib.goWGRecordSet(sResult).Value.ToString & "</a>"
                End If

            Case Else
                ' Any key without its own case renders as a non-breaking space, so the cell never
                ' collapses.
                getTdFieldValue = "&nbsp;"
        End Select

    End Function

    ''' <summary>
    ''' Fills the ByRef outputs for the three user columns: the recipient comes from that column,
    ''' and the title is MSGREQ plus reqrcd. Only sUguid, sTitle and sURL are set; other keys leave
    ''' all outputs untouched.
    ''' </summary>
    Function WGGetMessageContent(ByVal aField, ByRef sUguid, ByRef sTitle, ByRef sContent, ByRef sURL)
        '用当前列的值给消息内容赋值
        '返回：
        '字段名称
        '字段值
        '消息标题
        '消息内容
        'receiveuguid,title,content
        Select Case aField(0)

            Case "masteruguid"
                sUguid = listlib.goWGRecordSet("masteruguid").Value.ToString
                sTitle = getRes("req_res", "MSGREQ") & listlib.goWGRecordSet("reqrcd").Value.ToString
                ' The rguid parameter carries the work GUID unencoded, while msPGuid goes through
                ' SUrlEnc.
                sURL = "pprm/reqr_detail_frame.aspx?rguid=" & listlib.goWGRecordSet("gguid").Value & "&lastpcd=" & SUrlEnc(msPGuid)


            Case "testuguid"
                sUguid = listlib.goWGRecordSet("testuguid").Value.ToString
                sTitle = getRes("req_res", "MSGREQ") & listlib.goWGRecordSet("reqrcd").Value.ToString

                sURL = "pprm/reqr_detail_frame.aspx?rguid=" & listlib.goWGRecordSet("gguid").Value & "&lastpcd=" & SUrlEnc(msPGuid)

            Case "checkuguid"
                sUguid = listlib.goWGRecordSet("checkuguid").Value.ToString
                sTitle = getRes("req_res", "MSGREQ") & listlib.goWGRecordSet("reqrcd").Value.ToString

                sURL = "pprm/reqr_detail_frame.aspx?rguid=" & listlib.goWGRecordSet("gguid").Value & "&lastpcd=" & SUrlEnc(msPGuid)


        End Select
    End Function

End Class
