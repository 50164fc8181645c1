Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports seldenix.common
''' <summary>
''' Lists bug records for one project, filtered by query string values and the caller's permissions.
''' Page_Load builds a count query and a row query from one shared WHERE clause and binds both
''' results to listlib. It passes Me to the grid, so the two functions below can turn each row into
''' cell markup or message fields.
''' </summary>
Public Class bugr_list_debug_n
    Inherits seldenix.business.bugr


#Region " Web 窗体设计器生成的代码 "

    ''' <summary>
    ''' One grid instance serves the whole request. Page_Load fills it, and getTdFieldValue and
    ''' WGGetMessageContent read the current row and show type from it.
    ''' </summary>
    Public listlib As New seldenix.common.GridPage

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub


    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器需要该方法调用
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' These fields are untyped public Object fields, so string and numeric operations on them rely
    ''' on late binding.
    ''' </summary>
    Public msPGuid, msUGuid, msPName
    Public sKeyWord, sVGuid, sTiid, scnuguid
    Public strSQL, strWhere, strOrderBy
    ''' <summary>
    ''' mlngTotalRds holds the unpaged match count. objRst receives the row set from OpenDbRst and
    ''' is released once it has been bound.
    ''' </summary>
    Public mlngTotalRds, objRst
    ''上一列数据,判断当前列是新行还是新列的起始，同时起到保存值的作用
    Public sGuidListString, sPlanGuidListString

    '根据用户输入的查询条件，显示缺陷
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        utils.WriteAspHeader()
        ''''''''''''''''''''''''''''''''''''''''''
        ''' 基本权限检查
        utils.LoginCheck()

        ''取得当前工作人员ID
        msUGuid = utils.getLoginInfo("gguid")
        ''当前项目状态
        ''取得相关参数
        msPGuid = CStr(Me.Request.QueryString("pguid")) & ""

        ' The project id falls back in order: the pguid parameter, then utils.getLastPCd, then the
        ' curpguid parameter. If all three are empty, "" reaches NoPermEnd.
        If msPGuid = "" Then msPGuid = utils.getLastPCd()
        If msPGuid = "" Then msPGuid = Trim(Me.Request.QueryString("curpguid"))
        ' The permission check runs before any project value or bug row is read.
        utils.NoPermEnd(msPGuid, "bugr_bbrow")
        msPName = utils.getProjValue(msPGuid, "pname")


        ''''''''''''''''''''''''''''''''''''''''''
        ''' 查询数据
        ''' 1、确定查询的车间
        sKeyWord = CStr(Me.Request.QueryString("kwd")) & ""
        ' CStr of a missing key gives an empty string, so an absent filter compares equal to ""
        ' below.
        sVGuid = CStr(Me.Request.QueryString("vguid")) & ""
        sTiid = CStr(Me.Request.QueryString("tiid")) & ""
        scnuguid = CStr(Me.Request.QueryString("cnuguid")) & ""
        ''检查排序、翻页、查询的变更
        listlib.WGInit()
        ' The grid is initialised and parsed before search conditions or columns are added to it.
        listlib.WGParamParse()

        ' The form name and the "../" path match those later given to WGBindRecordSet.
        bugr_edit_init(msPGuid, utils.getLoginInfo("gguid"), "frmsearch", "../", Me)

        ''''''''''''''''''
        ''下面建立搜索SQL
        listlib.WGResetSearchArray(9) '最多10个域
        ' One keyword is matched against two columns, bugrcd and bugroutline. Eight conditions are
        ' added in all after the reset to 9.
        listlib.WGAddSearch("bugrcd,bugroutline", "nkeyword", sKeyWord, "")
        ''本任务
        listlib.WGAddSearch("t.gguid", "text", sTiid, "")
        listlib.WGAddSearch("t.vguid", "text", sVGuid, "")
        ' When a uguid parameter is present but cnuguid is empty, the filter defaults to the
        ' logged-in user.
        If scnuguid = "" And Me.Request.QueryString("uguid") <> "" Then
            scnuguid = Me.msUGuid
        End If
        ' Without bugr_ballbrow the filter is msUGuid in both branches. With it, the filter is
        ' scnuguid. Example: uguid=x, cnuguid empty, permission held gives scnuguid = msUGuid. No
        ' uguid and no cnuguid gives an empty value.
        If Me.Request.QueryString("uguid") = "" Then
            ''无责任人过滤时，检查是否有权限
            If utils.getPerm(msPGuid, "bugr_ballbrow") Then
                listlib.WGAddSearch("t.checkuguid", "text", scnuguid, "")
            Else
                listlib.WGAddSearch("t.checkuguid", "text", msUGuid, "")
            End If
        ElseIf utils.getPerm(msPGuid, "bugr_ballbrow") Then
            ''有责任人过滤时，按指定责任人过滤
            listlib.WGAddSearch("t.checkuguid", "text", scnuguid, "")
        Else
            listlib.WGAddSearch("t.checkuguid", "text", msUGuid, "")
        End If
        ' The project restriction is added whatever the other parameters hold.
        listlib.WGAddSearch("t.pguid", "text", msPGuid, "")
        listlib.WGAddSearch("w.tasktp", "ntext", "BUGRR", "")

        ' The work state and the task state are passed as "instr" conditions with the value
        ' strings "N" and "PY". WGBuildSearchSQL turns them into SQL.
        listlib.WGAddSearch("w.state", "instr", "N", "")
        listlib.WGAddSearch("t.state", "instr", "PY", "")

        ' strWhere is still empty when it is passed in. The result is reused by both queries, so
        ' the count and the rows share the same conditions.
        strWhere = listlib.WGBuildSearchSQL(strWhere)

        ' Rows are ordered by the task's pfinishdate, latest first, by default.
        strOrderBy = listlib.WGBuildOrderBySQL("t.pfinishdate desc", "bugr.gguid")


        '取得列表
        '1、确定记录总数
        strSQL = "select count(*) "
        ' This FROM clause must stay identical to the row query's FROM. The inner join to bugr
        ' drops any work item whose mainguid has no bugr row.
        strSQL = strSQL & " from prm_works w left join prm_task t on w.tguid=t.gguid " _
                 & " left join bugr_resulta  br on w.gguid=br.wguid " _
                 & " inner join bugr on w.mainguid=bugr.gguid " _
                 & " left join sys_pver on sys_pver.gguid=bugr.vguid "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        ' The total is taken before paging and later handed to WGBindRecordSet.
        mlngTotalRds = db.getSQLCount2("", strSQL)
        '2、读记录
        strSQL = "select w.gguid as wiid, w.mainguid as bguid, w.state as state,bugr.attachfiles0, w.btime as btime, bugr.bugrcd as bugrcd,bugr.gguid,bugr.attachfiles0,"
        strSQL = strSQL & "bugr.bugrcd as bugrcd,bugr.bugroutline as bugroutline,bugr.bugrtp as bugrtp,bugr.priority,bugr.severity,"
        strSQL = strSQL & " br.lockuguid, br.locktime, br.pausestate, br.pauseuguid,br.pausetime,"
        strSQL = strSQL & "t.gguid as tiid,t.gguidp as tiidp,t.name as tname,sys_pver.pvname as pvname,t.masteruguid as masteruguid,"
        strSQL = strSQL & "t.testuguid as testuguid, t.checkuguid as checkuguid,t.pfinishdate as pfinishdate "
        ' Correlated subqueries count the linked chkr and reqr rows per bug, giving 0 when none
        ' exist.
        strSQL = strSQL & " ,(SELECT COUNT(chkr.gguid)  FROM chkr WHERE chkr.bugrguid = bugr.gguid) AS chkrcount"
        strSQL = strSQL & " ,(SELECT COUNT(reqr.gguid)  FROM reqr WHERE reqr.bugrguid = bugr.gguid) AS reqrcount"
        strSQL = strSQL & " from prm_works w left join prm_task t on w.tguid=t.gguid " _
         & " left join bugr_resulta br on w.gguid=br.wguid " _
         & " inner join bugr on w.mainguid=bugr.gguid " _
         & " left join sys_pver on sys_pver.gguid=bugr.vguid "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If

        ' A nonzero return is treated as failure. The error text is written and the response ends,
        ' so no logging or binding happens.
        If db.OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        utils.WriteLog2("BUGR", ptLOG_BD, 1, "")


        ''设置详细输出（WGExport 函数）要显示的字段

        listlib.WGResetColumnArray(13)
        ' The first argument is the key getTdFieldValue switches on. The three "msguser" keys are
        ' the same keys WGGetMessageContent handles.
        listlib.WGAddColumn("state", "callb", "w.state", ptBUGR_CURSTATE, "5%", "center", "noWrap")
        listlib.WGAddColumn("tname", "callb", "tname", utils.getRes("pub_res", "gsBelongTask"), "10%", "center", "noWrap")
        listlib.WGAddColumn("bugrcd", "callb", "bugr.bugrcd", ptBUGR_CODE, "10%", "center", "noWrap")
        listlib.WGAddColumn("bugroutline", "callb", "bugr.bugroutline", ptOutline, "30%", "left", "")
        ' This cast succeeds only if the runtime page type derives from ProjectParamsPage.
        ' Otherwise it throws InvalidCastException.
        listlib.WGAddColumn("pvname", "", "sys_pver.pvname", CType(Me, seldenix.business.ProjectParamsPage).ptVER_VALID, "10%", "center", "noWrap")
        listlib.WGAddColumn("priority", "info:PRIORITY", "bugr.priority", utils.getRes("ptest_res", "ptALL_PRIORITY"), "10%", "center", "noWrap")
        listlib.WGAddColumn("severity", "info:SEVERITY", "bugr.severity", utils.getRes("ptest_res", "ptALL_SEVERITY"), "10%", "center", "noWrap")
        listlib.WGAddColumn("chkrcount", "callb", "chkrcount", utils.getRes("reqr_res", "RELATECHKR"), "5%", "center", "noWrap")
        listlib.WGAddColumn("reqrcount", "callb", "reqrcount", utils.getRes("reqr_res", "RELATEREQR"), "5%", "center", "noWrap")
        listlib.WGAddColumn("masteruguid", "msguser", "t.masteruguid", ptBUGR_ACT_MAN, "10%", "center", "noWrap")
        listlib.WGAddColumn("testuguid", "msguser", "t.testuguid", ptBUGR_TEST_MAN, "10%", "center", "noWrap")
        listlib.WGAddColumn("checkuguid", "msguser", "t.checkuguid", ptBUGR_CONF_MAN, "10%", "center", "noWrap")
        '1.08增加要求完成时间
        listlib.WGAddColumn("pfinishdate", "callb", "t.pfinishdate", ptDTEND, "10%", "center", "noWrap")

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''' 与显示和导出有关的函数
        ''' getTdFieldValue ：在显示时，将列表的值显示为什么
        ''' WGGetMessageContent ：当需要给登记部门发消息时，发什么内容

        listlib.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)
        ' The page drops its own reference once the grid holds the row set.
        objRst = Nothing
        ''处理 QueryString("export")，将显示的HTML表单内容以EXCEL或WORD格式输出
        If listlib.WGExport(False) Then Response.End()
    End Sub


    ''' <summary>
    ''' aField(0) is the column key. An empty gsWGShowType means screen HTML; any other value gives
    ''' plain or encoded export text. sTmp starts as Empty, so the concatenations begin from "".
    ''' Keys with no Case here return "&amp;nbsp;".
    ''' </summary>
    Function getTdFieldValue(ByVal aField)
        ' This menu width is only used for the bugrcd context-menu markup.
        Dim iMenuSize As Integer = 228
        Dim sTmp
        ''''''''''''''''''''''''''''''''''''''''''''''
        Select Case aField(0)
            ''要求完成时间
            Case "pfinishdate"
                ' Export output and screen output format the date with different helpers.
                If listlib.gsWGShowType <> "" Then
                    sTmp = sTmp & utils.FmtTime100(listlib.goWGRecordSet("pfinishdate").Value.ToString)
                Else
                    sTmp = sTmp & utils.FmtTime2(listlib.goWGRecordSet("pfinishdate").Value.ToString)
                End If

                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                '   BUGR基本信息列表
                '

                '所属任务
            Case "tname"
                If listlib.gsWGShowType <> "" Then
                    sTmp = sTmp & listlib.goWGRecordSet("tname").Value.ToString()
                Else
                    ' The link carries the grid row counter and the task id. Each screen-rendered
                    ' row also appends tiid to sPlanGuidListString, so ids "a" then "b" give
                    ' "a,b".
                    sTmp = "<a href=""javascript:showdetailplan(" & listlib.giWGTRCount _
                           & ", '" & listlib.goWGRecordSet("tiid").Value.ToString() _
                           & "');"" alt=" & ptMsgViewDetail & ">"
                    sTmp = sTmp & utils.HtmlEncode(listlib.goWGRecordSet("tname").Value.ToString()) & "</a>"
                    If sPlanGuidListString <> "" Then sPlanGuidListString = sPlanGuidListString & ","
                    sPlanGuidListString = sPlanGuidListString & listlib.goWGRecordSet("tiid").Value.ToString() & ""
                End If
                '状态
            Case "state"
                If listlib.gsWGShowType <> "" Then
                    ' Export shows the state's collection text. Screen mode draws an image that
                    ' also reflects the lock and pause columns.
                    sTmp = utils.getCollInfo("pWORKSTATE", listlib.goWGRecordSet(aField(0)).Value.ToString, "")
                Else
                    sTmp = utils.getStateImgHtml("pWORKSTATE", listlib.goWGRecordSet(aField(0)).Value.ToString, listlib.goWGRecordSet("lockuguid").Value.ToString, listlib.goWGRecordSet("locktime").Value.ToString, listlib.goWGRecordSet("pausestate").Value.ToString, listlib.goWGRecordSet("pauseuguid").Value.ToString, listlib.goWGRecordSet("pausetime").Value.ToString)
                End If
                '编号
            Case "bugrcd"
                Dim sActionList As String
                ' The action list is computed for every row, but only the screen branch uses it.
                sActionList = wkslib.WKSGetActionList(msPGuid, "", listlib.goWGRecordSet("gguid").Value.ToString, listlib.goWGRecordSet("state").Value.ToString, listlib.goWGRecordSet("pausestate").Value.ToString, listlib.goWGRecordSet("pauseuguid").Value.ToString, listlib.goWGRecordSet("lockuguid").Value.ToString, False)
                If listlib.gsWGShowType <> "" Then
                    ' Export returns the raw field Value, not its string form.
                    sTmp = listlib.goWGRecordSet(aField(0)).Value
                Else
                    ' The anchor tag is left open so the context-menu attributes and the alt
                    ' attribute go inside it before ">".
                    sTmp = "<a href=""javascript:showdetailbugr(" & listlib.giWGTRCount & ", '" & listlib.goWGRecordSet("gguid").Value.ToString() & "');"""
                    '写入onContextMenu消息
                    sTmp = sTmp & CType(Me, seldenix.business.ProjectParamsPage).writeOnContextEvent(listlib.giWGTRCount, "bugr", CStr(listlib.goWGRecordSet("gguid").Value.ToString()), listlib.goWGRecordSet("state").Value.ToString(), iMenuSize, sActionList)
                    sTmp = sTmp & " alt=""" & utils.getRes("bugr_res", "ptMsgViewDetail") & """>"
                    sTmp = sTmp & utils.HtmlEncode(listlib.goWGRecordSet(aField(0)).Value.ToString()) & "</a>"
                    ' The attachment count is compared numerically. Any positive value adds the
                    ' clip icon.
                    If listlib.goWGRecordSet("attachfiles0").Value > 0 Then sTmp = sTmp & "<img src=../images/clip.gif>"
                    ' Each screen-rendered row appends its bguid, comma-separated, in the same way
                    ' as the task list.
                    If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
                    sGuidListString = sGuidListString & listlib.goWGRecordSet("bguid").Value.ToString() & ""
                End If
                ' 问题概述
            Case "bugroutline"
                ' CSV gets raw text and other exports get HTML-encoded text. The screen shows a
                ' 50-character brief, with the full text in the title attribute.
                If listlib.gsWGShowType = "CSV" Then
                    sTmp = listlib.goWGRecordSet(aField(0)).Value.ToString
                ElseIf listlib.gsWGShowType <> "" Then
                    sTmp = utils.HtmlEncode(listlib.goWGRecordSet(aField(0)).Value.ToString)
                Else
                    sTmp = "<font title=""" & utils.HtmlEncode(listlib.goWGRecordSet(aField(0)).Value.ToString) & """>"
                    sTmp = sTmp & utils.HtmlEncode(utils.GetBrief(listlib.goWGRecordSet(aField(0)).Value.ToString & "", 50)) & "</font>"
                End If
            Case "chkrcount"
                '验证意见记录管理登记数量
                If listlib.gsWGShowType <> "" Then
                    sTmp = listlib.goWGRecordSet(aField(0)).Value.ToString()
                Else
                    ' The link passes the row counter and the bug gguid. The reqrcount case
                    ' differs only in the script function and tooltip.
                    sTmp = "<a href=""javascript:showdetailbugr2(" & listlib.giWGTRCount & "," _
                           & "'" & listlib.goWGRecordSet("gguid").value.ToString() _
                           & "');"" "
                    sTmp = sTmp & "title=""" & utils.getRes("reqr_res", "RELATECHKR_tips") & """>"
                    sTmp = sTmp & listlib.goWGRecordSet(aField(0)).Value.ToString() & "</a>"
                End If
            Case "reqrcount"
                '需求记录管理登记数量
                If listlib.gsWGShowType <> "" Then
                    sTmp = listlib.goWGRecordSet(aField(0)).Value.ToString()
                Else
                    sTmp = "<a href=""javascript:showdetailbugr3(" & listlib.giWGTRCount & "," _
                           & "'" & listlib.goWGRecordSet("gguid").value.ToString() _
                           & "');"" "
                    sTmp = sTmp & "title=""" & utils.getRes("reqr_res", "RELATEREQR_tips") & """>"
                    sTmp = sTmp & listlib.goWGRecordSet(aField(0)).Value.ToString() & "</a>"
                End If
            Case Else
                ' Columns rendered here without a matching case show a non-breaking space.
                sTmp = "&nbsp;"
        End Select
        ' The result is returned by assigning to the function name.
        getTdFieldValue = sTmp
    End Function

    '拼成消息的内容：标题、文本、URL
    'aField 就是一个 recordset
    Function WGGetMessageContent(ByVal aField, ByRef sUguid, ByRef sTitle, ByRef sContent, ByRef sURL)
        ' Only the three user columns set the ByRef outputs. Each takes the recipient from that
        ' column, a title made of the MSGBUG resource plus bugrcd, and a URL with bguid and the
        ' URL-encoded project id. sContent is never assigned, and any other key leaves every
        ' output as it was.
        Select Case aField(0)
            Case "masteruguid"
                '行动售后计划人是谁
                sUguid = listlib.goWGRecordSet("masteruguid").Value.ToString()
                sTitle = utils.getRes("bug_res", "MSGBUG") & listlib.goWGRecordSet("bugrcd").Value.ToString
                '20080809 增加发消息时的 pguid 问题
                sURL = "pprm/bugr_detail_frame.aspx?bguid=" & listlib.goWGRecordSet("bguid").Value _
                       & "&lastpcd=" & utils.SUrlEnc(Me.msPGuid)
            Case "testuguid"
                sUguid = listlib.goWGRecordSet("testuguid").Value.ToString()
                sTitle = utils.getRes("bug_res", "MSGBUG") & listlib.goWGRecordSet("bugrcd").Value.ToString
                sURL = "pprm/bugr_detail_frame.aspx?bguid=" & listlib.goWGRecordSet("bguid").Value _
                       & "&lastpcd=" & utils.SUrlEnc(Me.msPGuid)
            Case "checkuguid"
                sUguid = listlib.goWGRecordSet("checkuguid").Value.ToString()
                sTitle = utils.getRes("bug_res", "MSGBUG") & listlib.goWGRecordSet("bugrcd").Value.ToString
                sURL = "pprm/bugr_detail_frame.aspx?bguid=" & listlib.goWGRecordSet("bguid").Value _
                       & "&lastpcd=" & utils.SUrlEnc(Me.msPGuid)
        End Select
    End Function

End Class
