Imports System
Imports System.Data.OleDb
Imports seldenix.common
Public Class bugr_link_chkr
    Inherits seldenix.business.bugr

    ''' <summary>
    ''' Required query value; Page_Load ends the response when it is empty, and the list shows only
    ''' chkr rows whose bugrguid equals it.
    ''' </summary>
    Public sBguid
    Public msPGuid, msUGuid, msPName
    Public sKeyWord
    Public sState
    Public sVGuid
    Public sMGuid
    Public sUGuid
    ''' <summary>
    ''' strSQL holds the count query first and the row query after it, and both take the same
    ''' strWhere, so the total count matches the listed rows.
    ''' </summary>
    Public strSQL, strWhere, strOrderBy
    ''' <summary>
    ''' mlngTotalRds receives the count from the first query and goes to WGBindRecordSet, objRst is
    ''' filled by OpenDbRst and cleared after binding, and sGuidListString collects the gguid of
    ''' each chkrcd cell built in getTdFieldValue.
    ''' </summary>
    Public mlngTotalRds, objRst, sGuidListString
    ''' <summary>
    ''' Grid helper whose search list, column list, current record, show type and row counter are
    ''' shared by Page_Load and the two functions below.
    ''' </summary>
    Public listlib As New seldenix.common.GridPage

#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The steps run in a fixed order: login and input checks, search filter, count query, row
    ''' query, column definitions, then binding and optional export.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        '判断用户是否已经登录
        Call WriteAspHeader()
        ' Runs before any query value is read.
        Call LoginCheck()

        sBguid = Request.QueryString("bguid")
        If sBguid = "" Then Response.End()

        msUGuid = getLoginInfo("gguid")
        ' Appending "" turns a missing query value into an empty string, so the comparisons below
        ' work.
        msPGuid = Request.QueryString("pguid") & ""
        ' The project falls back in turn: the pguid query value, then getLastPCd, then the trimmed
        ' curpguid value.
        If msPGuid = "" Then
            msPGuid = getLastPCd()
        End If
        If msPGuid = "" Then msPGuid = Trim(Request.QueryString("curpguid"))

        ' Runs only after msPGuid is settled, because the permission check is per project.
        Call NoPermEnd(msPGuid, "chkr_cbrow")

        msPName = getProjValue(msPGuid, "pname")

        sKeyWord = Request.QueryString("kwd") & ""
        sState = Request.QueryString("sstate") & ""
        sVGuid = Request.QueryString("vguid") & ""
        sMGuid = Request.QueryString("mguid") & ""
        sUGuid = Request.QueryString("uguid") & ""

        '生成查询的sql
        Call listlib.WGInit()
        Call listlib.WGParamParse()
        ' Sized for the five WGAddSearch calls that follow.
        Call listlib.WGResetSearchArray(5)

        ' A single keyword is matched against both chkrcd and chkroutline.
        Call listlib.WGAddSearch("chkrcd,chkroutline", "nkeyword", sKeyWord, "")
        Call listlib.WGAddSearch("state", "text", sState, "")
        Call listlib.WGAddSearch("vguid", "text", sVGuid, "")
        Call listlib.WGAddSearch("mguid", "text", sMGuid, "")
        Call listlib.WGAddSearch("uguid", "text", sUGuid, "")

        ' Single quotes in bguid are doubled so the value stays inside its literal, and state <>''
        ' leaves out rows with an empty state.
        strWhere = "bugrguid='" & Replace(sBguid, "'", "''") & "' and state <>''"
        ' Without the chkr_callbrow permission, the list is limited to records whose uguid is the
        ' logged-in user.
        If Not getPerm(msPGuid, "chkr_callbrow") Then
            strWhere = strWhere & " and uguid = '" & msUGuid & "'"
        End If
        strWhere = listlib.WGBuildSearchSQL(strWhere)
        ' chkr.btime desc is passed as the default ordering, so the newest records come first.
        strOrderBy = listlib.WGBuildOrderBySQL("chkr.btime desc", "")


        strSQL = "select count(gguid) from chkr "
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
        mlngTotalRds = getSQLCount2("", strSQL)


        ' The bugrcount subquery counts the bugr rows that point back to each chkr row through
        ' bugr.chkrguid.
        strSQL = "SELECT chkr.gguid,chkr.chkrcd,chkr.chkroutline,chkr.state,chkr.btime,chkr.attachfiles0,"
        strSQL = strSQL & " sys_project.pname, sys_pver.pvname, sys_pmodule.pmname,"
        strSQL = strSQL & " chkr.lockuguid, chkr.locktime, chkr.pausestate, chkr.pauseuguid, chkr.pausetime, chkr.priority, chkr.severity,"
        strSQL = strSQL & " chkr.testtp,sys_user.uname,sys_user.gguid as uguid,chkr.testtp "
        strSQL = strSQL & " ,(SELECT COUNT(bugr.gguid)  FROM bugr WHERE bugr.chkrguid = chkr.gguid) AS bugrcount"
        ' LEFT JOINs keep chkr rows that have no matching module, project, version or user; those
        ' name columns then come back null.
        strSQL = strSQL & " FROM ((((chkr LEFT JOIN sys_pmodule ON chkr.mguid = sys_pmodule.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_project ON chkr.pguid = sys_project.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_pver ON chkr.vguid = sys_pver.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_user ON chkr.uguid = sys_user.gguid)"
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
        If strOrderBy <> "" Then strSQL = strSQL & " order by " & strOrderBy


        '根据生成的sql, 从数据库提取所要的数据
        If OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If
        ' The log entry is written only once the query has succeeded.
        Call WriteLog2("CHKR", getRes("chkr_res", "ptLOG_CA"), 1, "")


        ' Sized for the ten columns added below.
        Call listlib.WGResetColumnArray(10)

        ' The columns marked callb here (state, chkrcd, chkroutline, bugrcount, btime) are exactly
        ' the keys that getTdFieldValue handles.
        Call listlib.WGAddColumn("state", "callb", "chkr.state", getRes("chkr_res", "ptCHKR_CURSTATE"), "5%", "center", "noWrap")
        Call listlib.WGAddColumn("chkrcd", "callb", "chkr.chkrcd", getRes("chkr_res", "ptCHKR_CODE"), "10%", "center", "noWrap")
        Call listlib.WGAddColumn("chkroutline", "callb", "chkr.chkroutline", getRes("chkr_res", "ptCHKR_FUN_DESC"), "30%", "left", "")
        Call listlib.WGAddColumn("pvname", "", "sys_pver.pvname", ptVER_VALID(), "10%", "center", "noWrap")
        Call listlib.WGAddColumn("pmname", "", "sys_pmodule.pmname", ptMD_NAME(), "10%", "center", "noWrap")
        Call listlib.WGAddColumn("priority", "info:PRIORITY", "chkr.priority", getRes("ptest_res", "ptALL_PRIORITY"), "10%", "center", "noWrap")
        Call listlib.WGAddColumn("severity", "info:SEVERITY", "chkr.severity", getRes("ptest_res", "ptALL_SEVERITY"), "10%", "center", "noWrap")
        Call listlib.WGAddColumn("bugrcount", "callb", "bugrcount", getRes("chkr_res", "RELATEBUGR"), "5%", "center", "noWrap")
        Call listlib.WGAddColumn("uname", "msguser", "sys_user.uname", getRes("chkr_res", "ptCHKR_ADD_MAN"), "5%", "center", "noWrap")
        Call listlib.WGAddColumn("btime", "callb", "chkr.btime", getRes("chkr_res", "ptCHKR_ADDDATE"), "10%", "center", "noWrap")


        Call listlib.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)
        ' Drops the page's reference once the grid has the recordset.
        objRst = Nothing

        ' When export returns True the response ends, so no further page output is added.
        If listlib.WGExport(False) Then
            Response.End()
        End If
    End Sub

    ''' <summary>
    ''' aField(0) is the column key and the current row is read from listlib.goWGRecordSet; a
    ''' nonempty gsWGShowType gives plain text, an empty one gives HTML.
    ''' </summary>
    Function getTdFieldValue(ByVal aField)
        Select Case aField(0)
            Case "btime"
                If listlib.gsWGShowType <> "" Then
                    ' The result is still empty at this point, so the concatenation yields just
                    ' the formatted time.
                    getTdFieldValue = getTdFieldValue & FmtTime100(listlib.goWGRecordSet("btime").Value.ToString)
                Else
                    getTdFieldValue = getTdFieldValue & FmtTime2(listlib.goWGRecordSet("btime").Value.ToString)
                End If

            Case "state"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = getCollInfo("PCHKRSTATE", listlib.goWGRecordSet(aField(0)).Value.ToString, "")
                Else
                    ' The state image also takes the row's lock and pause fields.
                    getTdFieldValue = getStateImgHtml("PCHKRSTATE", listlib.goWGRecordSet(aField(0)).Value.ToString, listlib.goWGRecordSet("lockuguid").Value.ToString, _
                      listlib.goWGRecordSet("locktime").Value.ToString, listlib.goWGRecordSet("pausestate").Value.ToString, listlib.goWGRecordSet("pauseuguid").Value.ToString, _
                      listlib.goWGRecordSet("pausetime").Value.ToString)
                End If
            Case "chkrcd"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = listlib.goWGRecordSet(aField(0)).Value.ToString
                Else
                    ' The link passes the grid row counter and the record gguid to showdetailchkr.
                    getTdFieldValue = "<a href=""javascript:showdetailchkr(" & listlib.giWGTRCount & ", '" & listlib.goWGRecordSet("gguid").Value.ToString & "');"" alt=" & ptMsgViewDetail & ">" _
                      & HtmlEncode(listlib.goWGRecordSet(aField(0)).Value.ToString) & "</a>"
                    ' Any attachfiles0 value above zero adds the clip icon.
                    If listlib.goWGRecordSet("attachfiles0").Value > 0 Then
                        getTdFieldValue = getTdFieldValue & "<img src=../images/clip.gif>"
                    End If
                    ' A comma goes only between entries; for rows A then B the list becomes "A,B".
                    If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
                    sGuidListString = sGuidListString & listlib.goWGRecordSet("gguid").Value.ToString

                End If
            Case "chkroutline"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = listlib.goWGRecordSet(aField(0)).Value.ToString
                Else
                    ' The full encoded text goes in the tooltip, while the cell shows GetBrief's
                    ' version limited by 50.
                    getTdFieldValue = "<font title=""" & HtmlEncode(listlib.goWGRecordSet(aField(0)).Value.ToString) & """>" _
                        & GetBrief(HtmlEncode(listlib.goWGRecordSet(aField(0)).Value.ToString & ""), 50) & "</font>"
                End If
            ' Unlike the other keys, this cell is rendered as a link whatever gsWGShowType is.
            Case "bugrcount"
                getTdFieldValue = "<a href=""javascript:showdetailchkr2(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.ToString & "');"" title=""" _
                    & getRes("chkr_res", "RELATEBUGR_tips") & """"
                getTdFieldValue = getTdFieldValue & ">" & listlib.goWGRecordSet(aField(0)).Value.ToString & "</a>"
            ' Unhandled keys produce an empty string.
            Case Else
                getTdFieldValue = ""
        End Select
    End Function

    ''' <summary>
    ''' Fills the ByRef recipient, title and URL for the uname column; sContent is never set, and
    ''' for other keys nothing is changed.
    ''' </summary>
    Function WGGetMessageContent(ByVal aField, ByRef sUguid, ByRef sTitle, ByRef sContent, ByRef sURL)
        Select Case aField(0)
            Case "uname"
                sUguid = listlib.goWGRecordSet("uguid").Value.ToString
                sTitle = getRes("chk_res", "MSGCHK") & listlib.goWGRecordSet("chkrcd").Value.ToString
                ' lastpcd is URL-encoded, while the gguid is appended as read.
                sURL = "pprm/chkr_detail_frame.aspx?cguid=" & listlib.goWGRecordSet("gguid").Value & "&lastpcd=" & SUrlEnc(msPGuid)
            Case Else
        End Select
    End Function
End Class
