''' <summary>
''' Lists the bugr records tied to one chkr, named by the cguid query value, as a paged, searchable
''' and sortable grid that can also be exported. Page_Load checks login and permission, then builds
''' one Where clause from the cguid, the user's rights and five search filters. It counts the
''' matching rows, runs the full joined query, and hands the recordset, the column definitions and
''' the page itself (Me) to the GridPage in listlib. getTdFieldValue and WGGetMessageContent build
''' single cells from the current row of listlib.goWGRecordSet, keyed by the column names declared
''' in Page_Load.
''' </summary>
Public Class chkr_link_bugr
    Inherits seldenix.business.bugr
    '***************************************************************************
    '*列表页面使用的全局变量
    '***************************************************************************
    Public sCguid
    ''' <summary>
    ''' Project guid, taken in turn from pguid, then getLastPCd, then curpguid; it drives the
    ''' permission checks, the project name and the message URL.
    ''' </summary>
    Public msPGuid
    Public msUGuid
    Public msPName
    Public sKeyWord
    Public sState
    Public sVGuid
    Public sMGuid
    Public sUGuid
    '查询条件
    Public strSQL
    Public strWhere
    Public strOrderBy
    ''' <summary>
    ''' Row total from a separate count query with the same Where clause, passed to WGBindRecordSet
    ''' for paging.
    ''' </summary>
    Public mlngTotalRds
    Public objRst
    '增加一个相关bugr表单的参数
    Public sGuidListString
    '***************************************************************************
    Public listlib As New seldenix.common.GridPage
    '***************************************************************************
#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    '此函数完成以下功能:
    '1.调用外部函数INC_List.aspx文件中所定义的函数初化化函数, 生成Wee列表.
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Call seldenix.common.utils.WriteAspHeader()

        '判断是否正确登录
        Call seldenix.common.utils.LoginCheck()

        '读取QueryString中的cguid
        sCguid = Request.QueryString("cguid")
        '如果cguid为空，结束页面
        If sCguid = "" Then Response.End()
        '登录用户的guid
        msUGuid = seldenix.common.utils.getLoginInfo("gguid")
        '获取传递进来的pguid
        msPGuid = Request.QueryString("pguid") & ""
        ' The first non-empty source wins, so curpguid is read only when both pguid and the last
        ' project code are empty.
        If msPGuid = "" Then
            msPGuid = seldenix.common.utils.getLastPCd()
        End If

        If msPGuid = "" Then
            msPGuid = Trim(Request.QueryString("curpguid"))
        End If

        '检查权限
        Call seldenix.common.utils.NoPermEnd(msPGuid, "bugr_bbrow")

        '获取项目Name
        msPName = seldenix.common.utils.getProjValue(msPGuid, "pname")

        '缺省的查询关键字
        sKeyWord = Request.QueryString("kwd") & ""
        sState = Request.QueryString("sstate") & ""
        sVGuid = Request.QueryString("vguid") & ""
        sMGuid = Request.QueryString("mguid") & ""
        sUGuid = Request.QueryString("uguid") & ""

        '(6.1)初始化list类
        Call listlib.WGInit()
        '(6.2)获取QueryString参数及排序功能参数
        Call listlib.WGParamParse()
        '(6.3)设置搜索条件(传入查询类型, 字段, 关键字, 默认值)---条件为关键字Like查询
        '最下面的查询TEXT+EMAIL，必须加入
        Call listlib.WGResetSearchArray(5)

        ' The keyword filter spans two columns, bugrcd and bugroutline; together with the four
        ' text filters below it fills the five slots reserved by WGResetSearchArray(5).
        Call listlib.WGAddSearch("bugrcd,bugroutline", "nkeyword", sKeyWord, "")
        Call listlib.WGAddSearch("state", "text", sState, "")
        Call listlib.WGAddSearch("vguid", "text", sVGuid, "")
        Call listlib.WGAddSearch("mguid", "text", sMGuid, "")
        Call listlib.WGAddSearch("uguid", "text", sUGuid, "")

        '(7.1)数据查询Where子句
        strWhere = "chkrguid='" & Replace(sCguid, "'", "''") & "' and state <>''"

        '如果没有查看所有人发生的bugr的权限,则只能查看自己发生的bugr
        If Not seldenix.common.utils.getPerm(msPGuid, "bugr_ballbrow") Then
            ' Without bugr_ballbrow the list narrows to rows whose uguid is the logged-in user, on
            ' top of the chkr filter.
            strWhere = strWhere & " and uguid = '" & msUGuid & "'"
        End If

        '(7.2)根据搜索参数生成Where子句
        strWhere = listlib.WGBuildSearchSQL(strWhere)

        '(7.4)生成排序SQL语句
        strOrderBy = listlib.WGBuildOrderBySQL("bugr.btime desc", "")

        '(4.2)查询所要显示的纪录(Request("strTable")表名)
        strSQL = "select count(gguid) from bugr "
        ' The count shares strWhere with the data query, so the paging total and the listed rows
        ' agree.
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
        mlngTotalRds = seldenix.common.db.getSQLCount2("", strSQL)

        '(7.3)生成SQL语句
        strSQL = "SELECT bugr.gguid,bugr.bugrcd,bugr.bugroutline,bugr.state,bugr.btime,bugr.attachfiles0,"
        ' lockuguid, locktime and the pause columns are selected only because the state cell
        ' passes them to getStateImgHtml.
        strSQL = strSQL & " bugr.lockuguid, bugr.locktime, bugr.pausestate, bugr.pauseuguid, bugr.pausetime, bugr.priority, bugr.severity,"
        strSQL = strSQL & " sys_project.pname, sys_pver.pvname, sys_pmodule.pmname,"
        ' The user's gguid is aliased to uguid so WGGetMessageContent can read the submitter's
        ' guid by that name.
        strSQL = strSQL & " bugr.bugrtp,sys_user.uname,sys_user.gguid as uguid "
        ''查询关联的任务数量
        strSQL = strSQL & " ,(SELECT COUNT(chkr.gguid)  FROM chkr WHERE chkr.bugrguid = bugr.gguid) AS chkrcount"
        ''查询关联的需求数量
        strSQL = strSQL & " ,(SELECT COUNT(reqr.gguid)  FROM reqr WHERE reqr.bugrguid = bugr.gguid) AS reqrcount"
        ' LEFT JOINs keep bugr rows whose module, project, version or user is missing; those name
        ' fields then come back null.
        strSQL = strSQL & " FROM ((((bugr LEFT JOIN sys_pmodule ON bugr.mguid = sys_pmodule.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_project ON bugr.pguid = sys_project.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_pver ON bugr.vguid = sys_pver.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_user ON bugr.uguid = sys_user.gguid)"
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        ' WGBuildOrderBySQL gets "bugr.btime desc" as its default, so the newest rows come first
        ' unless the request asks for another sort.
        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If

        '(4.3)执行查询
        If seldenix.common.db.OpenDbRst("", strSQL, objRst, False) <> 0 Then
            ' Any non-zero result from OpenDbRst writes a database error message and stops the
            ' page before the grid is built.
            Response.Write(seldenix.common.utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        '写入Log记录
        Call seldenix.common.utils.WriteLog2("BUGR", ptLOG_BA, 1, "")

        '(8.1)重置列选择数组大小
        '列1-state, 2-项目, 3-版本, 4-模块, 5-状态, 6-严重度, 7-类型, 8-提交人员, 9-发生日期, 10-关联的任务数量
        Call listlib.WGResetColumnArray(11)

        '(8.2)增加列
        Call listlib.WGAddColumn("state", "callb", "bugr.state", ptBUGR_CURSTATE, "5%", "center", "noWrap")
        ' Eleven columns are added here, matching the size set by WGResetColumnArray(11).
        Call listlib.WGAddColumn("bugrcd", "callb", "bugr.bugrcd", ptBUGR_CODE, "10%", "center", "noWrap")
        Call listlib.WGAddColumn("bugroutline", "callb", "bugr.bugroutline", ptOutline, "30%", "left", "")
        Call listlib.WGAddColumn("pvname", "", "sys_pver.pvname", ptVER_VALID, "10%", "center", "noWrap")
        Call listlib.WGAddColumn("pmname", "", "sys_pmodule.pmname", ptMD_NAME, "10%", "center", "noWrap")
        Call listlib.WGAddColumn("priority", "info:PRIORITY", "bugr.priority", seldenix.common.utils.getRes("ptest_res", "ptALL_PRIORITY"), "10%", "center", "noWrap")
        Call listlib.WGAddColumn("severity", "info:SEVERITY", "bugr.severity", seldenix.common.utils.getRes("ptest_res", "ptALL_SEVERITY"), "10%", "center", "noWrap")
        ' chkrcount and reqrcount are aliases of correlated subqueries, not table columns, so the
        ' alias serves as the field name here.
        Call listlib.WGAddColumn("chkrcount", "callb", "chkrcount", seldenix.common.utils.getRes("reqr_res", "RELATECHKR"), "5%", "center", "noWrap")
        Call listlib.WGAddColumn("reqrcount", "callb", "reqrcount", seldenix.common.utils.getRes("reqr_res", "RELATEREQR"), "5%", "center", "noWrap")
        ' This is the only "msguser" column; WGGetMessageContent answers the matching "uname"
        ' field name.
        Call listlib.WGAddColumn("uname", "msguser", "sys_user.uname", ptREPORT_MAN, "5%", "center", "noWrap")
        Call listlib.WGAddColumn("btime", "callb", "bugr.btime", ptBUGR_ADDDATE, "10%", "center", "noWrap")


        '(4.4)将查询的内容显示在网页上
        Call listlib.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)
        '(4.4a)释放recordset变量
        objRst = Nothing

        '如果为Excel格式输出，则进入WGExport函数输出文件并结束页面
        If listlib.WGExport(False) Then
            ' When WGExport returns True, the export has been written and the response ends so no
            ' page HTML follows it.
            Response.End()
        End If

    End Sub

    '输入:
    '  aField-------所查询的字段
    '返回:
    '  字段在此情况下的值
    '描述:
    '  1-获取并格式化处理字段值: 将aField转换成小写, 去掉空格
    '  2-根据aField的不同, 获取并格式化处理后的不同字段值返回
    Function getTdFieldValue(ByVal aField)
        '(2.1)局部变量定义
        Dim sFieldName
        ' Starts Empty, so each branch's concatenation returns just its txt.
        Dim sReturnValue
        Dim txt
        Dim hlink

        '(2.2)获取字段名
        sFieldName = aField(0)

        '(2.3)根据字段名逐一判断
        Select Case sFieldName
        ' A non-empty gsWGShowType marks a non-HTML output; those branches give plain values
        ' instead of markup.
        Case "btime"
            '发生日期
            If listlib.gsWGShowType <> "" Then
                txt = seldenix.common.utils.FmtTime100(listlib.goWGRecordSet("btime").Value.ToString)
            Else
                txt = seldenix.common.utils.FmtTime2(listlib.goWGRecordSet("btime").Value.ToString)
            End If
            sReturnValue = sReturnValue & txt

        ' Exports show the state as collection text; the HTML view shows an image that also
        ' reflects lock and pause data.
        Case "state"
            '状态
            If listlib.gsWGShowType <> "" Then
                txt = seldenix.common.utils.getCollInfo("PBUGRSTATE", listlib.goWGRecordSet(sFieldName).Value.ToString, "")
            Else
                txt = seldenix.common.utils.getStateImgHtml("PBUGRSTATE", listlib.goWGRecordSet(sFieldName).Value.ToString, listlib.goWGRecordSet("lockuguid").Value.ToString, listlib.goWGRecordSet("locktime").Value.ToString, listlib.goWGRecordSet("pausestate").Value.ToString, listlib.goWGRecordSet("pauseuguid").Value.ToString, listlib.goWGRecordSet("pausetime").Value.ToString)
            End If
            sReturnValue = sReturnValue & txt

        Case "bugrcd"
            '故障编号
            If listlib.gsWGShowType <> "" Then
                txt = listlib.goWGRecordSet(sFieldName).Value.ToString
            Else
                ' giWGTRCount (the current row counter) and the row's gguid are passed to
                ' showdetailbugr so the script can locate the row.
                hlink = "<a href=""javascript:showdetailbugr(" & listlib.giWGTRCount & ", '" & listlib.goWGRecordSet("gguid").Value.ToString & "');"" alt=" & ptMsgViewDetail & ">"
                txt = hlink & seldenix.common.utils.HtmlEncode(listlib.goWGRecordSet(sFieldName).Value.ToString) & "</a>"

                ' A positive attachfiles0 adds a paperclip icon after the code link.
                If listlib.goWGRecordSet("attachfiles0").Value > 0 Then
                    txt = txt & "<img src=../images/clip.gif>"
                End If

                '构造调用bugr窗体的参数
                If sGuidListString <> "" Then
                    ' A comma goes in only between entries: after rows with guids A and B the
                    ' string is "A,B". Entries are added only in HTML mode, one per bugrcd cell
                    ' rendered.
                    sGuidListString = sGuidListString & ","
                End If
                sGuidListString = sGuidListString & (listlib.goWGRecordSet("gguid").Value.ToString) & ""

            End If
            sReturnValue = sReturnValue & txt

        ' CSV gets the raw outline; other export types get it HTML-encoded. The HTML view shows
        ' the encoded outline cut by GetBrief to 50, with the full text in the font title as a
        ' tooltip.
        Case "bugroutline"
            '题目
            If listlib.gsWGShowType = "CSV" Then
                txt = listlib.goWGRecordSet(sFieldName).Value.ToString
            ElseIf listlib.gsWGShowType <> "" Then
                txt = seldenix.common.utils.HtmlEncode(listlib.goWGRecordSet(sFieldName).Value.ToString)
            Else
                txt = "<font title=""" & seldenix.common.utils.HtmlEncode(listlib.goWGRecordSet(sFieldName).Value.ToString) & """>"
                txt = txt & seldenix.common.utils.GetBrief(seldenix.common.utils.HtmlEncode(listlib.goWGRecordSet(sFieldName).Value.ToString & ""), 50) & "</font>"
            End If
            sReturnValue = sReturnValue & txt

        Case "chkrcount"
            '相关的任务数量

            If listlib.gsWGShowType <> "" Then
                txt = listlib.goWGRecordSet(sFieldName).Value.ToString
            Else
                ' In the HTML view the related-chkr count becomes a link to showdetailbugr2 with
                ' the row counter and the gguid.
                txt = "<a href=""javascript:showdetailbugr2(" & listlib.giWGTRCount & ",'"
                txt = txt & listlib.goWGRecordSet("gguid").value.ToString
                txt = txt & "');"" "
                txt = txt & "title=""" & seldenix.common.utils.getRes("reqr_res", "RELATECHKR_tips") & """>"
                txt = txt & listlib.goWGRecordSet(sFieldName).Value.ToString
                txt = txt & "</a>"
            End If

            sReturnValue = sReturnValue & txt

        Case "reqrcount"
            '相关的需求数量

            If listlib.gsWGShowType <> "" Then
                txt = listlib.goWGRecordSet(sFieldName).Value.ToString
            Else
                ' Same pattern as chkrcount, calling showdetailbugr3 for the related-reqr count.
                txt = "<a href=""javascript:showdetailbugr3(" & listlib.giWGTRCount & ",'"
                txt = txt & listlib.goWGRecordSet("gguid").value.ToString
                txt = txt & "');"" "
                txt = txt & "title=""" & seldenix.common.utils.getRes("reqr_res", "RELATEREQR_tips") & """>"
                txt = txt & listlib.goWGRecordSet(sFieldName).Value.ToString
                txt = txt & "</a>"
            End If

            sReturnValue = sReturnValue & txt

        ' Any other field name yields an empty cell.
        Case Else
            sReturnValue = sReturnValue & ""

        End Select

        getTdFieldValue = sReturnValue
    End Function


    ''' <summary>
    ''' Sets the ByRef outputs only for the "uname" field: the recipient is the row's submitter
    ''' uguid, the title is a resource prefix plus the bugr code, and the URL opens the bugr detail
    ''' frame. sContent is never set, and other field names leave every output unchanged.
    ''' </summary>
    Function WGGetMessageContent(ByVal aField, ByRef sUguid, ByRef sTitle, ByRef sContent, ByRef sURL)

        '(7.1)局部变量定义
        Dim sFieldName
        '(7.2)获取字段名
        sFieldName = aField(0)
        '(7.3)根据字段名逐一判断
        Select Case sFieldName

        Case "uname"
            sUguid = listlib.goWGRecordSet("uguid").Value.ToString
            sTitle = seldenix.common.utils.getRes("bug_res", "MSGBUG") & listlib.goWGRecordSet("bugrcd").Value.ToString
            ' msPGuid passes through SUrlEnc, while the gguid is appended as it is.
            sURL = "pprm/bugr_detail_frame.aspx?bguid=" & listlib.goWGRecordSet("gguid").Value & "&lastpcd=" & seldenix.common.utils.SUrlEnc(msPGuid)
        End Select
    End Function

End Class
