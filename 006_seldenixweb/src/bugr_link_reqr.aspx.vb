' Lists the requirements linked to the record given by the "bguid" query value, within one
' project, as a searchable, sortable grid that can also be exported. Page_Load resolves the
' project and user, checks rights, builds one filter and runs a count query and a data query with
' it, then hands the recordset, the columns and the page itself to the shared GridPage. The grid's
' "callb" columns match the cases in getTdFieldValue, and the "msguser" column matches the case in
' WGGetMessageContent. Both functions read the current row through listlib, and the second also
' uses msPGuid set during the load.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports seldenix.common
Imports seldenix.business

Public Class bugr_link_reqr
    Inherits RequirementForm
    ''' <summary>
    ''' Required link key; the page produces no list without it.
    ''' </summary>
    Public sBguid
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
    ''' Comma-separated gguids of the rendered rows, filled by getTdFieldValue only when it builds
    ''' HTML.
    ''' </summary>
    Public sGuidListString
    ''' <summary>
    ''' Shared grid state: search terms, columns, the bound recordset, the show type and the row
    ''' counter read by the cell functions.
    ''' </summary>
    Public listlib As New GridPage

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求该调用。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        utils.WriteAspHeader()
        utils.LoginCheck()
     
        sBguid = Request.QueryString("bguid")
        ' True when bguid is empty, so the response ends before any query runs.
        If Not sBguid <> "" Then
            Response.End()
        End If

        '用户
        msUGuid = utils.getLoginInfo("gguid")

        '记录上次访问的项目
        msPGuid = Request.QueryString("pguid") & ""
        ' The project comes from the first non-empty source: "pguid", then the last visited
        ' project, then the trimmed "curpguid". For example, with no pguid and no last project,
        ' "curpguid" is used.
        If Not msPGuid <> "" Then
            msPGuid = utils.getLastPCd()
        End If
        If Not msPGuid <> "" Then
            msPGuid = Trim(Request.QueryString("curpguid")) '这句为了兼容以前的
        End If
        ' Rights are checked against whichever project was resolved above, before any data is
        ' read.
        utils.NoPermEnd(msPGuid, "reqr_rbrow")
        msPName = utils.getProjValue(msPGuid, "pname")

        '查询参数
        sKeyWord = Request.QueryString("kwd") & ""
        sState = Request.QueryString("sstate") & ""
        sVGuid = Request.QueryString("vguid") & ""
        sMGuid = Request.QueryString("mguid") & ""
        sUGuid = Request.QueryString("uguid") & ""

        '获取查询参数
        listlib.WGInit()
        listlib.WGParamParse()

        ' Sized for the five search terms added below.
        listlib.WGResetSearchArray(5)
        ' One keyword is matched against both the code and the outline columns.
        listlib.WGAddSearch("reqrcd,reqroutline", "nkeyword", sKeyWord)
        listlib.WGAddSearch("state", "text", sState)
        listlib.WGAddSearch("vguid", "text", sVGuid)
        listlib.WGAddSearch("mguid", "text", sMGuid)
        listlib.WGAddSearch("uguid", "text", sUGuid)

        '构造SQL
        ' Only requirements of the project whose rights were checked above are listed.
        strWhere = "bugrguid='" & Replace(sBguid, "'", "''") & "' and reqr.pguid='" & Replace(msPGuid, "'", "''") & "' and state <>''"

        '权限（缺省为可查看所有人）
        If Not utils.getPerm(msPGuid, "reqr_rallbrow") Then
            ' Without the view-all right, only rows whose uguid is the logged-in user are kept.
            strWhere = strWhere & " and uguid = '" & msUGuid & "'"
        End If

        ' Search terms are merged into the base filter; the count and the data query share this
        ' one filter, so the total matches the rows shown.
        strWhere = listlib.WGBuildSearchSQL(strWhere)
        ' reqr.btime desc is passed as the default order.
        strOrderBy = listlib.WGBuildOrderBySQL("reqr.btime desc")

        '-------------------------
        '取总记录数
        strSQL = "select count(gguid) from reqr "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        ' The total is passed to the grid in WGBindRecordSet for paging.
        mlngTotalRds = db.getSQLCount2("", strSQL)

        '-------------------------
        '取待显示的记录集
        strSQL = "SELECT reqr.gguid,reqr.reqrcd,reqr.reqroutline,reqr.state,reqr.btime,reqr.attachfiles0,"
        strSQL = strSQL & " sys_project.pname, sys_pver.pvname, sys_pmodule.pmname,"
        strSQL = strSQL & " reqr.lockuguid, reqr.locktime, reqr.pausestate, reqr.pauseuguid, reqr.pausetime, reqr.priority, reqr.severity,"
        ' The user's gguid is aliased uguid so WGGetMessageContent can read it as the message
        ' recipient.
        strSQL = strSQL & " sys_user.uname,sys_user.gguid as uguid "

        ' Correlated subqueries count each row's checkpoints and the requirements that point to it
        ' through reqrguid.
        strSQL = strSQL & " ,(SELECT COUNT(chkr.gguid)  FROM chkr WHERE chkr.reqrguid = reqr.gguid) AS chkrcount"
        strSQL = strSQL & " ,(SELECT COUNT(r.gguid)  FROM reqr r WHERE r.reqrguid = reqr.gguid) AS reqrcount"
        ' Left joins keep a requirement even when its module, project, version or user row is
        ' missing; those columns are then null.
        strSQL = strSQL & " FROM ((((reqr LEFT JOIN sys_pmodule ON reqr.mguid = sys_pmodule.gguid) "
        strSQL = strSQL & " LEFT JOIN sys_project ON reqr.pguid = sys_project.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_pver ON reqr.vguid = sys_pver.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_user ON reqr.uguid = sys_user.gguid)"

        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If

        ' Any nonzero return is treated as failure: a resource error text is written and the
        ' response ends.
        If db.OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        utils.WriteLog2("REQR", ptLOG_CA, 1)

        ' Sized for the eleven columns added below.
        listlib.WGResetColumnArray(11)

        listlib.WGAddColumn("state", "callb", "reqr.state", ptREQR_CURSTATE, "5%", "center", "noWrap") ' 状态
        listlib.WGAddColumn("reqrcd", "callb", "reqr.reqrcd", ptREQR_CODE, "10%", "center", "noWrap") ' 需求编号
        listlib.WGAddColumn("reqroutline", "callb", "reqr.reqroutline", ptREQR_FUN_DESC, "30%", "left") ' 需求名称
        listlib.WGAddColumn("pvname", "", "sys_pver.pvname", ptVER_VALID, "10%", "center", "noWrap")
        listlib.WGAddColumn("pmname", "", "sys_pmodule.pmname", ptMD_NAME, "10%", "center", "noWrap")
        listlib.WGAddColumn("priority", "info:PRIORITY", "reqr.priority", utils.getRes("ptest_res", "ptALL_PRIORITY"), "10%", "center", "noWrap") ' 优先级
        listlib.WGAddColumn("severity", "info:SEVERITY", "reqr.severity", utils.getRes("ptest_res", "ptALL_SEVERITY"), "10%", "center", "noWrap") ' 严重程度
        listlib.WGAddColumn("chkrcount", "callb", "chkrcount", utils.getRes("reqr_res", "RELATECHKR"), "5%", "center", "noWrap") ' 有几个检查点
        listlib.WGAddColumn("reqrcount", "callb", "reqrcount", utils.getRes("reqr_res", "RELATEREQR"), "5%", "center", "noWrap") ' 有几个关联的需求
        listlib.WGAddColumn("uname", "msguser", "sys_user.uname", ptREQR_ADD_MAN, "5%", "center", "noWrap") ' 提出人
        listlib.WGAddColumn("btime", "callb", "reqr.btime", ptREQR_ADDDATE, "10%", "center", "noWrap") ' 提出日期

        ' Me is passed so the grid can reach this page's cell and message functions.
        listlib.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)

        objRst = Nothing

        '处理导出
        If listlib.WGExport() Then
            ' After an export the response ends, so no page markup follows the exported data.
            Response.End()
        End If

    End Sub

    ''' <summary>
    ''' aField(0) names the column. A non-empty show type yields plain values; an empty one yields
    ''' HTML cells.
    ''' </summary>
    Function getTdFieldValue(ByVal aField)
        Select Case aField(0)
            Case "btime"
                If listlib.gsWGShowType <> "" Then
                    ' The function result starts empty here, so the concatenation acts as a plain
                    ' assignment.
                    getTdFieldValue = getTdFieldValue & utils.FmtTime100(listlib.goWGRecordSet("btime").Value.ToString)
                Else
                    getTdFieldValue = getTdFieldValue & utils.FmtTime2(listlib.goWGRecordSet("btime").Value.ToString)
                End If
            Case "state"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = utils.getCollInfo("PREQRSTATE", listlib.goWGRecordSet(aField(0)).Value.ToString, "")
                Else
                    ' The state image also takes the row's lock and pause fields, which is why the
                    ' query selects them.
                    getTdFieldValue = utils.getStateImgHtml("PREQRSTATE", listlib.goWGRecordSet(aField(0)).Value.ToString _
                        , listlib.goWGRecordSet("lockuguid").Value.ToString _
                        , listlib.goWGRecordSet("locktime").Value.ToString _
                        , listlib.goWGRecordSet("pausestate").Value.ToString _
                        , listlib.goWGRecordSet("pauseuguid").Value.ToString _
                        , listlib.goWGRecordSet("pausetime").Value.ToString)
                End If
            Case "reqrcd"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = listlib.goWGRecordSet(aField(0)).Value.ToString
                Else
                    ' The grid's row counter and the row gguid are passed to showdetailreqr.
                    getTdFieldValue = "<a href=""javascript:showdetailreqr(" & listlib.giWGTRCount & ", '" _
                    & listlib.goWGRecordSet("gguid").Value.ToString & "');"" alt=" & ptMsgViewDetail & ">" _
                    & utils.HtmlEncode(listlib.goWGRecordSet(aField(0)).Value.ToString & "") & "</a>"

                    ' A positive attachfiles0 adds a paperclip icon after the link.
                    If listlib.goWGRecordSet("attachfiles0").Value > 0 Then
                        getTdFieldValue = getTdFieldValue & "<img src=../images/clip.gif>"
                    End If
                    ' A comma goes in only before the second and later ids, giving "a", then
                    ' "a,b".
                    If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
                    sGuidListString = sGuidListString & listlib.goWGRecordSet("gguid").Value.ToString & ""
                End If
            Case "reqroutline"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = listlib.goWGRecordSet(aField(0)).Value.ToString
                Else
                    ' The full encoded outline goes in the tooltip, while the cell shows GetBrief
                    ' of it limited to 50.
                    getTdFieldValue = "<font title=""" & _
                    utils.HtmlEncode(listlib.goWGRecordSet(aField(0)).Value.ToString) & """>" & _
                    utils.GetBrief(utils.HtmlEncode(listlib.goWGRecordSet(aField(0)).Value.ToString & ""), 50) & _
                    "</font>"
                End If
            ' Like the columns above, the count cells are plain values when a show type is set.
            Case "chkrcount"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = listlib.goWGRecordSet(aField(0)).Value.ToString
                Else
                    getTdFieldValue = "<a href=""javascript:showdetailreqr2(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.ToString & "');"" "
                    getTdFieldValue = getTdFieldValue & "title=""" & utils.getRes("reqr_res", "RELATECHKR_tips") & """>"
                    getTdFieldValue = getTdFieldValue & listlib.goWGRecordSet(aField(0)).Value.ToString
                    getTdFieldValue = getTdFieldValue & "</a>"
                End If

            Case "reqrcount"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = listlib.goWGRecordSet(aField(0)).Value.ToString
                Else
                    getTdFieldValue = "<a href=""javascript:showdetailreqr3(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.ToString & "');"" "
                    getTdFieldValue = getTdFieldValue & "title=""" & utils.getRes("reqr_res", "RELATEREQR_tips") & """>"
                    getTdFieldValue = getTdFieldValue & listlib.goWGRecordSet(aField(0)).Value.ToString
                    getTdFieldValue = getTdFieldValue & "</a>"
                End If
            ' Fields with no case here render as an empty string.
            Case Else
                getTdFieldValue = ""
        End Select
    End Function

    '显示消息的内容
    Function WGGetMessageContent(ByVal aField, ByRef sUguid, ByRef sTitle, ByRef sContent, ByRef sURL)
        ' Only "uname" fills the ByRef outputs; for any other field they are left as passed in.
        Select Case aField(0)
            Case "uname"
                sUguid = listlib.goWGRecordSet("uguid").Value.ToString()
                sTitle = utils.getRes("req_res", "MSGREQ") & listlib.goWGRecordSet("reqrcd").Value.ToString()
                ' The link opens the requirement detail frame for this row and carries the current
                ' project as lastpcd.
                sURL = "pprm/reqr_detail_frame.aspx?rguid=" & listlib.goWGRecordSet("gguid").Value() & "&lastpcd=" & utils.SUrlEnc(msPGuid)
        End Select
    End Function
End Class
