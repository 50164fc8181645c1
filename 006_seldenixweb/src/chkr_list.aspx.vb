' Builds the paged list of check records (the chkr table) for one project. Page_Load finds the
' project id and checks permission on it, then turns query-string filters into search conditions
' on the shared listlib grid object. It counts the matching rows, opens the joined recordset under
' the same filter, and defines the columns: eleven in the brief view, and more when gsWGShowType
' is set. The page binds the recordset with itself passed in. The callb and msguser column kinds
' line up with the cases in getTdFieldValue and WGGetMessageContent, which read the current row
' from listlib.goWGRecordSet.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports seldenix.common

Public Class chkr_list
    Inherits seldenix.business.CheckFormSetup


    ''' <summary>
    ''' These fields are untyped (Object), so strings, counts and the recordset all share late-bound
    ''' storage.
    ''' </summary>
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
    ''' <summary>
    ''' Holds the total number of matching rows from the count query; it is given to the grid at
    ''' binding so paging covers the whole result, not just the open page.
    ''' </summary>
    Public mlngTotalRds
    Public objRst
    ''' <summary>
    ''' Holds a comma-separated list of the gguids of the rows rendered in the brief view, built up
    ''' by getTdFieldValue as each code cell is produced.
    ''' </summary>
    Public sGuidListString

    ''' <summary>
    ''' Holds the grid state shared by Page_Load and both cell callbacks: search conditions,
    ''' columns, show type, current recordset and row counter.
    ''' </summary>
    Public listlib As New seldenix.common.GridPage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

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

        msUGuid = getLoginInfo("gguid")
        ' Appending "" turns a missing query value into an empty string, so the checks below
        ' compare against "" rather than Nothing.
        msPGuid = Request.QueryString("pguid") & ""
        ' The project id is resolved in a fixed order: the pguid parameter, then the last project
        ' used, then a trimmed curpguid parameter. For example, with no pguid and no last project,
        ' ?curpguid= x gives "x".
        If msPGuid = "" Then
            msPGuid = getLastPCd()
        End If

        If msPGuid = "" Then
            msPGuid = Trim(Request.QueryString("curpguid"))
        End If

        ' The permission check on the resolved project runs before any project data or records are
        ' read.
        Call NoPermEnd(msPGuid, "chkr_cbrow")
        msPName = getProjValue(msPGuid, "pname")

        sKeyWord = Request.QueryString("kwd") & ""
        sState = Request.QueryString("sstate") & ""
        sVGuid = Request.QueryString("vguid") & ""
        sMGuid = Request.QueryString("mguid") & ""
        sUGuid = Request.QueryString("uguid") & ""

        ' WGInit and WGParamParse must run before the search and column setup, which rely on the
        ' grid's parsed request state such as gsWGShowType.
        With listlib
            .WGInit()
            .WGParamParse()
        End With

        Call chkr_edit_init(getLastPCd(), getLoginInfo("gguid"), "frmsearch", "../", Me)

        With listlib
            ' Five slots are reserved, one for each WGAddSearch call below. The keyword search
            ' spans both the code and the outline columns.
            .WGResetSearchArray(5)
            .WGAddSearch("chkrcd,chkroutline", "nkeyword", sKeyWord, "")
            .WGAddSearch("state", "text", sState, "")
            .WGAddSearch("vguid", "text", sVGuid, "")
            .WGAddSearch("mguid", "text", sMGuid, "")
            .WGAddSearch("chkr.uguid", "text", sUGuid, "")

            ' Single quotes in the project id are doubled so that it stays inside the SQL string
            ' literal. Records with an empty state are always left out.
            strWhere = "chkr.pguid = '" & Replace(msPGuid & "", "'", "''") & "' and state <>''"
            ' Users without the chkr_callbrow permission see only records whose uguid is their own
            ' login id.
            If Not getPerm(msPGuid, "chkr_callbrow") Then
                strWhere = strWhere & " and uguid = '" & msUGuid & "'"
            End If

            ' The user's search conditions are merged onto the base filter, so the project and
            ' ownership limits always apply.
            strWhere = .WGBuildSearchSQL(strWhere)

            ' The default sort puts the newest records first unless the grid's parsed request
            ' picks another order.
            strOrderBy = .WGBuildOrderBySQL("chkr.btime desc", "")
        End With

        ' The count query uses the same WHERE text as the data query, so the total matches the
        ' rows that can be paged through.
        strSQL = "select count(gguid) from chkr "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If

        mlngTotalRds = getSQLCount2("", strSQL)

        ' Three columns are aliased: sys_user.gguid as uguid, which is the assignee read by
        ' WGGetMessageContent, and the correlated subquery result bugrcount, which counts the bugr
        ' rows pointing back at each check record. The LEFT JOINs keep records that have no
        ' module, version or assignee, leaving those names null.
        strSQL = "SELECT chkr.gguid, chkr.chkrcd, chkr.chkroutline, chkr.state, chkr.btime,chkr.attachfiles0,chkr.weight,"
        strSQL = strSQL & " chkr.projphase,chkr.testenv,chkr.chkrtestdesc,chkr.chkrexpectation,chkr.reqrguid,"
        strSQL = strSQL & " chkr.bugrguid,chkr.vguidchange,chkr.testtp,chkr.checkresult,chkr.checkuguid,"
        strSQL = strSQL & " chkr.closeuguid,chkr.checktime,chkr.closetime,chkr.pguid,"
        strSQL = strSQL & " chkr.udf1,chkr.udf2,chkr.udf3,chkr.udf4,chkr.udf5,chkr.udf6,chkr.udf7,chkr.udf8,"
        strSQL = strSQL & " chkr.mguid, sys_project.pname, sys_pver.pvname, sys_pmodule.pmname, chkr.testtp,"
        strSQL = strSQL & " chkr.priority, chkr.severity, sys_user.uname, chkr.testtp, sys_user.gguid as uguid,"
        strSQL = strSQL & " chkr.lockuguid, chkr.locktime, chkr.pausestate, chkr.pauseuguid, chkr.pausetime"
        strSQL = strSQL & " ,(SELECT COUNT(bugr.gguid)  FROM bugr WHERE bugr.chkrguid = chkr.gguid) AS bugrcount"
        strSQL = strSQL & " FROM (((("
        strSQL = strSQL & " chkr LEFT JOIN sys_pmodule ON chkr.mguid = sys_pmodule.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_project ON chkr.pguid = sys_project.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_pver ON chkr.vguid = sys_pver.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_user ON chkr.assignto = sys_user.gguid)"

        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If

        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If

        ' Any non-zero result is treated as a failure: a localized database error is written and
        ' the response ends.
        If OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        Call WriteLog2("CHKR", ptLOG_CA(), 1, "")

        ' The brief view needs exactly the eleven columns added next. The detailed view sets aside
        ' 30 slots for the thirteen extra columns and the project's user-defined ones.
        If listlib.gsWGShowType = "" Then
            Call listlib.WGResetColumnArray(11)
        Else
            Call listlib.WGResetColumnArray(30)
        End If

        With listlib
            ' Arguments are key, render kind, sort field, header, width, alignment and wrap. The
            ' callb kind marks cells rendered by getTdFieldValue, and info:X kinds point at a
            ' named code list.
            .WGAddColumn("state", "callb", "chkr.state", ptCHKR_CURSTATE(), "5%", "center", "noWrap")
            .WGAddColumn("chkrcd", "callb", "chkr.chkrcd", ptCHKR_CODE(), "10%", "center", "noWrap")
            .WGAddColumn("chkroutline", "callb", "chkr.chkroutline", ptCHKR_FUN_DESC(), "30%", "left", "")
            .WGAddColumn("pvname", "", "sys_pver.pvname", ptVER_VALID(), "10%", "center", "noWrap")    '版本号
            .WGAddColumn("pmname", "", "sys_pmodule.pmname", ptMD_NAME(), "10%", "center", "noWrap")    '模块
            .WGAddColumn("priority", "info:PRIORITY", "chkr.priority", getRes("ptest_res", "ptALL_PRIORITY"), "10%", "center", "noWrap")
            .WGAddColumn("severity", "info:SEVERITY", "chkr.severity", getRes("ptest_res", "ptALL_SEVERITY"), "10%", "center", "noWrap")
            .WGAddColumn("weight", "", "chkr.weight", getRes("reqr_res", "ptREQR_WEIGHT"), "5%", "center", "noWrap")
            .WGAddColumn("bugrcount", "callb", "bugrcount", getRes("chkr_res", "RELATEBUGR"), "5%", "center", "noWrap")
            .WGAddColumn("uname", "msguser", "sys_user.uname", getRes("ptest_res", "ptOwner"), "5%", "center", "noWrap")
            .WGAddColumn("btime", "callb", "chkr.btime", ptCHKR_ADDDATE(), "10%", "center", "noWrap")

            '详细信息
            If .gsWGShowType <> "" Then
                .WGAddColumn2("projphase", "info:PROJPHASE", "chkr.projphase", ptC_ProjPhase(), "5%", "center", "noWrap", "N")
                .WGAddColumn2("testenv", "", "chkr.testenv", ptCHKR_ENVI(), "5%", "center", "noWrap", "N")
                .WGAddColumn2("chkrtestdesc", "decode", "chkr.chkrtestdesc", ptCHKR_OPERATION(), "5%", "center", "noWrap", "N")
                .WGAddColumn2("chkrexpectation", "", "chkr.chkrexpectation", ptCHKR_RESULT(), "5%", "center", "noWrap", "N")
                .WGAddColumn2("reqrguid", "reqr", "chkr.reqrguid", getRes("chkr_res", "ptCHKR_DEMID"), "5%", "center", "noWrap", "N")
                .WGAddColumn2("bugrguid", "bugr", "chkr.bugrguid", getRes("chkr_res", "ptCHKR_BUGID"), "5%", "center", "noWrap", "N")
                .WGAddColumn2("vguidchange", "pver", "chkr.vguidchange", ptCHANGEVER(), "5%", "center", "noWrap", "N")
                .WGAddColumn2("testtp", "info:prm_testtype", "chkr.testtp", getRes("chkr_res", "ptCHKR_TYPE"), "5%", "center", "noWrap", "N")
                .WGAddColumn2("checkresult", "", "chkr.checkresult", getRes("ptest_res", "pt_MEMO_CONF"), "5%", "center", "noWrap", "N")
                .WGAddColumn2("checkuguid", "user", "chkr.checkuguid", ptCHKR_CONF_MAN(), "5%", "center", "noWrap", "N")
                .WGAddColumn2("closeuguid", "user", "chkr.closeuguid", getRes("ptest_res", "ptCloser"), "5%", "center", "noWrap", "N")
                .WGAddColumn2("checktime", "callb", "chkr.checktime", ptDTCONF(), "5%", "center", "noWrap", "N")
                .WGAddColumn2("closetime", "callb", "chkr.closetime", getRes("ptest_res", "ptCloseTime"), "5%", "center", "noWrap", "N")


                ' Adds the project's user-defined chkr columns after the fixed detail columns.
                Call .WGAddUDFColumns(msPGuid, "chkr", "CHKR", "N")

            End If

            ' Binding hands over the recordset, the form name, the relative path and the total
            ' count. Me is passed so that the grid can reach this page's cell callbacks.
            Call .WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)

            ' The page drops its own reference once the grid holds the recordset; later cell reads
            ' go through listlib.goWGRecordSet.
            objRst = Nothing

            ' When an export was produced, the response ends so that no page HTML is added to the
            ' exported output.
            If .WGExport(False) Then
                Response.End()
            End If

        End With


    End Sub

    ''' <summary>
    ''' Returns the HTML or text for one cell of the current row, chosen by the column name in
    ''' aField(0). Columns with no case here get an empty string.
    ''' </summary>
    Function getTdFieldValue(ByVal aField) As Object
        Const lngTRCount = 228
        Dim sFld
        sFld = aField(0)
        Select Case sFld
            Case "checktime", "closetime"
                ' The function's return variable starts empty, so the concatenation yields just
                ' the formatted time.
                getTdFieldValue = getTdFieldValue & FmtTime100(listlib.goWGRecordSet(sFld).Value.ToString())
            Case "btime"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = getTdFieldValue & FmtTime100(listlib.goWGRecordSet("btime").Value.ToString())
                Else
                    getTdFieldValue = getTdFieldValue & FmtTime2(listlib.goWGRecordSet("btime").Value.ToString())
                End If

            ' The detailed view shows the state as plain text from the PCHKRSTATE list. The brief
            ' view shows an image that also reflects lock and pause details.
            Case "state"

                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = getCollInfo("PCHKRSTATE", listlib.goWGRecordSet(sFld).Value.ToString(), "")
                Else
                    getTdFieldValue = getStateImgHtml("PCHKRSTATE", listlib.goWGRecordSet(sFld).Value.ToString(), listlib.goWGRecordSet("lockuguid").Value.ToString(), listlib.goWGRecordSet("locktime").Value.ToString(), listlib.goWGRecordSet("pausestate").Value.ToString(), listlib.goWGRecordSet("pauseuguid").Value.ToString(), listlib.goWGRecordSet("pausetime").Value.ToString())
                End If

            Case "chkrcd"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = HtmlEncode(listlib.goWGRecordSet(sFld).Value.ToString())
                Else
                    Dim str1 As String
                    ' The workflow action list for this record's state, pause and lock values
                    ' feeds the row's context menu built just below.
                    str1 = WorkflowLibrary.WKSGetActionList(getLastPCd(), "", listlib.goWGRecordSet("gguid").Value.ToString(), listlib.goWGRecordSet("state").Value.ToString(), listlib.goWGRecordSet("pausestate").Value.ToString(), listlib.goWGRecordSet("pauseuguid").Value.ToString(), listlib.goWGRecordSet("lockuguid").Value.ToString(), False)
                    getTdFieldValue = "<a href=""javascript:showdetailchkr(" & listlib.giWGTRCount & ", '" & _
                        listlib.goWGRecordSet("gguid").Value.ToString() & "');"" " & _
                        writeOnContextEvent(listlib.giWGTRCount, "chkr", listlib.goWGRecordSet("gguid").Value.ToString(), listlib.goWGRecordSet("state").Value.ToString(), lngTRCount, str1) & _
                        " alt=""" & ptMsgViewDetail() & """>" & HtmlEncode(listlib.goWGRecordSet(sFld).Value.ToString()) & "</a>"

                    ' A paperclip icon is added when attachfiles0 is greater than zero.
                    If listlib.goWGRecordSet("attachfiles0").Value > 0 Then
                        getTdFieldValue = getTdFieldValue & "<img src=../images/clip.gif>"
                    End If
                    ' The comma goes in only before the second and later ids, so rows A then B
                    ' give "A,B".
                    If sGuidListString <> "" Then
                        sGuidListString = sGuidListString & ","
                    End If
                    sGuidListString = sGuidListString & listlib.goWGRecordSet("gguid").Value.ToString() & ""
                End If

            Case "chkroutline"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = HtmlEncode(listlib.goWGRecordSet(sFld).Value.ToString())
                Else
                    ' The full encoded outline goes in the tooltip, while the visible text is cut
                    ' by GetBrief with a length of 50.
                    getTdFieldValue = "<font " & "title=""" & HtmlEncode(listlib.goWGRecordSet(sFld).Value.ToString()) & """>" & GetBrief(HtmlEncode(listlib.goWGRecordSet(sFld).Value.ToString() & ""), 50) & "</font>"
                End If
            Case "weight"
                getTdFieldValue = listlib.goWGRecordSet(sFld).value.ToString

            Case "bugrcount"
                ' The count links to showdetailchkr2 with the row counter and the record gguid, as
                ' the code link does with showdetailchkr.
                getTdFieldValue = "<a href=""javascript:showdetailchkr2(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.ToString & "');"" title=""" & getRes("chkr_res", "RELATEBUGR_tips") & """"
                getTdFieldValue = getTdFieldValue & ">"
                getTdFieldValue = getTdFieldValue & listlib.goWGRecordSet(sFld).Value.ToString() & "</a>"


            Case Else
                getTdFieldValue = ""
        End Select
    End Function

    ''' <summary>
    ''' Fills the ByRef message fields for the msguser column. Only uname is handled, and sContent
    ''' is never set, so for other columns all outputs keep their incoming values. The recipient is
    ''' the assignee, the title is a localized prefix plus the record code, and the URL opens the
    ''' detail frame with the record gguid and the URL-encoded project id.
    ''' </summary>
    Function WGGetMessageContent(ByVal aField, ByRef sUguid, ByRef sTitle, ByRef sContent, ByRef sURL)

        Select Case aField(0)
            Case "uname"
                sUguid = listlib.goWGRecordSet("uguid").Value().ToString()
                sTitle = getRes("chk_res", "MSGCHK") & listlib.goWGRecordSet("chkrcd").Value.ToString
                sURL = "pprm/chkr_detail_frame.aspx?cguid=" & listlib.goWGRecordSet("gguid").Value & "&lastpcd=" & SUrlEnc(msPGuid)
        End Select
    End Function

End Class 'chkr_list
