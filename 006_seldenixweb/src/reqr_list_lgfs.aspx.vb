' Lists the requirement records of one project that are waiting at the analysis (L), feedback (F)
' or design (S) stage, plus approval (G) for users with approval permission, and renders them
' through the shared GridPage helper. Page_Load resolves the project, checks permissions, builds
' one WHERE clause used for both the row count and the joined recordset, then registers either a
' short set of columns or a long one and binds the recordset. getTdFieldValue and
' WGGetMessageContent read the row currently held in listlib.goWGRecordSet. Their Select cases
' match the keys of the columns registered with "callb" and "msguser". sGuidListString is built up
' across rows as cells are rendered.
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports seldenix.common
Imports seldenix.business


''' <summary>
''' The page inherits RequirementForm, which supplies the login, permission, resource and database
''' helpers called below.
''' </summary>
Public Class reqr_list_lgfs
    Inherits seldenix.business.RequirementForm


    ''' <summary>
    ''' msUGuid is the logged-in user and msPGuid the project being listed; the other s-prefixed
    ''' fields hold the query-string filters, each trimmed and never Nothing.
    ''' </summary>
    Public msPGuid,msUGuid,msPName,sKeyWord,sState, sVGuid, sMGuid, sUGuid
    Public strSQL,strWhere,strOrderBy
    ''' <summary>
    ''' mlngTotalRds holds the filtered row count that is passed to the grid, and objRst the
    ''' recordset that is bound to it.
    ''' </summary>
    Public mlngTotalRds,objRst
    ''' <summary>
    ''' Holds a comma-separated list of the gguids of rendered rows, filled by getTdFieldValue.
    ''' </summary>
    Public sGuidListString
    ''' <summary>
    ''' The user whose pending records are shown; an empty value means records of every user in the
    ''' allowed states.
    ''' </summary>
    Public curUGuid

    ''' <summary>
    ''' The grid helper is shared by Page_Load, which configures and binds it, and by both cell
    ''' callbacks, which read its current row and show type.
    ''' </summary>
    Public listlib As New seldenix.common.GridPage

#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '用于初始化 Web 窗体的 Web 窗体设计器所必需的
        '不要使用代码编辑器修改它
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' 将您的用户代码放入下面以初始化页面
        Call WriteAspHeader()
        ' The login check must run before getLoginInfo is read on the next line.
        Call LoginCheck()

        msUGuid = getLoginInfo("gguid")
        ' The project comes from the pguid parameter, then from the last project used, then from
        ' curpguid, in that order.
        msPGuid = Trim(Request.QueryString("pguid")) & ""
        If msPGuid = "" Then msPGuid = getLastPCd()
        If msPGuid = "" Then msPGuid = Trim(Request.QueryString("curpguid"))
        ' The browse permission is checked on the resolved project before any of its data is read.
        Call NoPermEnd(msPGuid, "reqr_rbrow")
        msPName = getProjValue(msPGuid, "pname")

        sKeyWord = Trim(Request.QueryString("kwd")) & ""
        sState = Trim(Request.QueryString("sstate")) & ""
        sVGuid = Trim(Request.QueryString("vguid")) & ""
        sMGuid = Trim(Request.QueryString("mguid")) & ""
        ' uguid only takes effect when the user holds reqr_rallbrow; otherwise it is replaced by
        ' the logged-in user below.
        sUGuid = Trim(Request.QueryString("uguid")) & ""

        ' The grid is initialised and its request parameters parsed before any search or column
        ' entries are added.
        listlib.WGInit()
        listlib.WGParamParse()

        call reqr_edit_init(getLastPCd(), getLoginInfo("gguid"), "frmsearch", "../", me)

        ' Four search slots are reserved for the four WGAddSearch calls that follow; the keyword
        ' is matched against both reqrcd and reqroutline.
        call listlib.WGResetSearchArray(4)
        call listlib.WGAddSearch("reqrcd,reqroutline", "nkeyword", sKeyWord, "")
        call listlib.WGAddSearch("state", "text", sState, "")
        call listlib.WGAddSearch("vguid", "text", sVGuid, "")
        call listlib.WGAddSearch("mguid", "text", sMGuid, "")

        '查询语句
        strWhere = "reqr.pguid = '" & Replace(msPGuid & "", "'", "''") & "' and state <>''"
        ' Users without the browse-all permission see only their own pending work; those with it
        ' see the uguid filter's user, or everyone when uguid is empty.
        If not getPerm(msPGuid, "reqr_rallbrow") then
            curUGuid = msUGuid
        else
            curUGuid = sUGuid
        end if
        ' Single quotes are doubled so the user guid can sit inside the quoted SQL literals below.
        Dim sqlUGuid As String = Replace(curUGuid & "", "'", "''")

        ' Each state is tied to the user who owns that stage: L to the analyst, F to the
        ' submitter, S to the designer. For example, user X sees an L row only when its analyuguid
        ' is X.
        if curUGuid <> "" then
            strWhere = strWhere & " and ("
            strWhere = strWhere & " (state = 'L' and analyuguid='" & sqlUGuid & "')"
            strWhere = strWhere & " or (state = 'F' and reqr.uguid='" & sqlUGuid & "')"
            strWhere = strWhere & " or (state = 'S' and designuguid='" & sqlUGuid & "')"
            ' Approval-stage rows (G) are added only with approval permission, and only when X is
            ' the analyst, submitter or designer of the row.
            if getPerm(msPGuid, "reqr_rapproval") then
                strWhere = strWhere & " or ((state = 'G') and ((analyuguid='" & sqlUGuid & "') or (reqr.uguid='" & sqlUGuid & "') or (designuguid='" & sqlUGuid & "')))"
            End if
        else
            ' With no user to match, the same states are listed for everyone.
            strWhere = strWhere & " and ("
            strWhere = strWhere & " (state = 'L')"
            strWhere = strWhere & " or (state = 'F')"
            strWhere = strWhere & " or (state = 'S')"
            if getPerm(msPGuid, "reqr_rapproval") then
                strWhere = strWhere & " or (state = 'G')"
            end if
        end if
        ' This closes the parenthesis opened by both branches, so the OR group stays inside the
        ' AND with the project and non-empty state test.
        strWhere = strWhere & ")"
        ' The four search conditions are appended to the clause built so far.
        strWhere = listlib.WGBuildSearchSQL(strWhere)

        ' Rows are ordered by newest creation time unless the grid parameters set another order.
        strOrderBy = listlib.WGBuildOrderBySQL("reqr.btime desc","")

        'SUM
        strSQL = "select count(gguid) from reqr "
        if strWhere <> "" then strSQL = strSQL & " where " & strWhere
        ' The count uses the same WHERE clause as the recordset, so the total passed to the grid
        ' matches the rows that can be paged.
        mlngTotalRds = getSQLCount2("", strSQL)

        '记录集
        strSQL = "SELECT reqr.gguid, reqr.reqrcd, reqr.reqroutline, reqr.state, reqr.btime, reqr.analyuguid, reqr.designuguid,reqr.attachfiles0,"
        strSQL = strSQL & " reqr.projphase,reqr.requestuser,reqr.requestdate,reqr.reqrenv,reqr.reqroutline,"
        strSQL = strSQL & " reqr.reqrdesigndesc,reqr.reqrexpectation,reqr.vguidchange,reqr.resolvetype,reqr.resolvedesc,"
        strSQL = strSQL & " reqr.analyuguid,reqr.analytime,reqr.analydesc,reqr.approvaluguid,reqr.approvaltime,"
        strSQL = strSQL & " reqr.designuguid,reqr.designtime,reqr.checkuguid,reqr.checktime,reqr.checkresult,"
        strSQL = strSQL & " reqr.custguid,reqr.reqrguid,reqr.bugrguid,reqr.closeuguid,reqr.closetime,reqr.reqrtp,reqr.pguid,"
        strSQL = strSQL & " reqr.udf1,reqr.udf2,reqr.udf3,reqr.udf4,reqr.udf5,reqr.udf6,reqr.udf7,reqr.udf8,"
        strSQL = strSQL & " reqr.lockuguid, reqr.locktime, reqr.pausestate, reqr.pauseuguid, reqr.pausetime,"
        strSQL = strSQL & " reqr.mguid, sys_project.pname, sys_pver.pvname, sys_pmodule.pmname, reqr.reqrtp,"
        strSQL = strSQL & " reqr.priority,reqr.severity,sys_user.uname,reqr.uguid,"
        strSQL = strSQL & " sys_user1.uname as analyser,sys_user1.gguid as analyserid, sys_user2.uname as designer,sys_user2.gguid as designerid"
        ' These correlated subqueries count the check records and the child requirements that
        ' point at each row; they become the chkrcount and reqrcount columns.
        strSQL = strSQL & " ,(SELECT COUNT(chkr.gguid)  FROM chkr WHERE chkr.reqrguid = reqr.gguid) AS chkrcount"
        strSQL = strSQL & " ,(SELECT COUNT(r.gguid)  FROM reqr r WHERE r.reqrguid = reqr.gguid) AS reqrcount"
        ' Each of the six LEFT JOINs closes one of these opening parentheses. sys_user is joined
        ' three times under different aliases, for the submitter, the analyst and the designer.
        strSQL = strSQL & " FROM (((((("
        strSQL = strSQL & " reqr LEFT JOIN sys_pmodule ON reqr.mguid = sys_pmodule.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_project ON reqr.pguid = sys_project.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_pver ON reqr.vguid = sys_pver.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_user ON reqr.uguid = sys_user.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_user as sys_user1 ON reqr.analyuguid = sys_user1.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_user as sys_user2 ON reqr.designuguid = sys_user2.gguid)"

        if strWhere <> "" then strSQL = strSQL & " where " & strWhere
        if strOrderBy <> "" then strSQL = strSQL & " order by " & strOrderBy


        ' A non-zero result from OpenDbRst is treated as a failure: an error message is written
        ' and the request stops.
        if OpenDbRst("", strSQL, objRst) <> 0 then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End
        end if

        Call writeLog2("REQR",ptLOG_CA,"1","")

        ' The short view has exactly the 13 columns added below. The long view adds 24 fixed
        ' columns to reach 37, which leaves six more entries in the array of 43 before the UDF
        ' columns are added.
        if listlib.gsWGShowType = "" then
            Call listlib.WGResetColumnArray(13)
        else
            Call listlib.WGResetColumnArray(43)
        end if
        ' The first argument is the key that getTdFieldValue switches on for "callb" columns and
        ' WGGetMessageContent for "msguser" columns.
        Call listlib.WGAddColumn("state","callb","reqr.state",ptREQR_CURSTATE, "5%", "center", "noWrap")
        Call listlib.WGAddColumn("reqrcd","callb","reqr.reqrcd",ptREQR_CODE, "10%",   "center", "noWrap")
        Call listlib.WGAddColumn("reqroutline","callb","reqr.reqroutline",ptREQR_FUN_DESC, "30%", "left", "")
        Call listlib.WGAddColumn("pvname","","sys_pver.pvname",ptVER_VALID, "10%", "center", "noWrap")
        Call listlib.WGAddColumn("pmname","","sys_pmodule.pmname",ptMD_NAME, "10%", "center", "noWrap")

        Call listlib.WGAddColumn("priority","info:PRIORITY","reqr.priority",getRes("ptest_res", "ptALL_PRIORITY"), "10%", "center", "noWrap")
        Call listlib.WGAddColumn("severity","info:SEVERITY","reqr.severity",getRes("ptest_res", "ptALL_SEVERITY"), "10%", "center", "noWrap")
        ' The count columns use the bare subquery aliases, since those are not table columns.
        Call listlib.WGAddColumn("chkrcount","callb","chkrcount",getRes("reqr_res","RELATECHKR"), "5%", "center", "noWrap")
        Call listlib.WGAddColumn("reqrcount","callb","reqrcount",getRes("reqr_res","RELATEREQR"), "5%", "center", "noWrap")
        Call listlib.WGAddColumn("analyser","msguser","sys_user1.uname",getRes("reqr_res","ptREQR_ANA_MAN"), "5%", "center", "noWrap")
        Call listlib.WGAddColumn("designer","msguser","sys_user2.uname",getRes("pub_res","gsPROJ_Designer"), "5%", "center", "noWrap")
        Call listlib.WGAddColumn("uname","msguser","sys_user.uname",ptREQR_ADD_MAN, "5%", "center", "noWrap")
        Call listlib.WGAddColumn("btime","callb","reqr.btime",ptREQR_ADDDATE, "10%", "center", "noWrap")

        ' The extra columns exist only when a show type is set, and getTdFieldValue then returns
        ' plain text instead of links and images.
        if listlib.gsWGShowType <> "" then
            Call listlib.WGAddColumn2("projphase","info:PROJPHASE","reqr.projphase",ptC_ProjPhase, "5%","center", "noWrap","N")
            Call listlib.WGAddColumn2("requestuser","","reqr.requestuser",ptR_RequestUser, "5%","center", "noWrap","N")
            Call listlib.WGAddColumn2("requestdate","callb","reqr.requestdate",ptR_RequestDate, "5%","center", "noWrap","N")

            Call listlib.WGAddColumn2("reqrenv","","reqr.reqrenv",ptREQR_ENVI, "5%","center", "noWrap","N")
            ' reqroutline is registered a second time here without "callb", so this copy shows the
            ' raw field.
            Call listlib.WGAddColumn2("reqroutline","","reqr.reqroutline",ptREQR_FUN_DESC, "5%","center", "noWrap","N")
            Call listlib.WGAddColumn2("reqrdesigndesc","decode","reqr.reqrdesigndesc",ptREQR_OPERATION, "5%","center", "noWrap","N")
            Call listlib.WGAddColumn2("reqrexpectation","","reqr.reqrexpectation",ptREQR_RESULT, "5%","center", "noWrap","N")

            Call listlib.WGAddColumn2("vguidchange","pver","reqr.vguidchange",ptCHANGEVER, "5%", "center", "noWrap","N")
            Call listlib.WGAddColumn2("resolvetype","info:pRESOLVETYPE","reqr.resolvetype",getRes("ptest_res", "ptSolveType"), "5%", "center", "noWrap","N")
            Call listlib.WGAddColumn2("resolvedesc","","reqr.resolvedesc",getRes("ptest_res", "ptSolveSchedule"), "5%", "center", "noWrap","N")

            Call listlib.WGAddColumn2("analytime","callb","reqr.analytime",ptDTTEST, "5%", "center", "noWrap","N")
            Call listlib.WGAddColumn2("analydesc","","reqr.analydesc",getRes("reqr_res", "ptREQR_ANA_DESC"), "5%", "center", "noWrap","N")

            Call listlib.WGAddColumn2("approvaluguid","user","reqr.approvaluguid",getRes("reqr_res", "ptREQR_Approval"), "5%", "center", "noWrap","N")
            Call listlib.WGAddColumn2("approvaltime","callb","reqr.approvaltime",getRes("reqr_res", "ptREQR_ApprovalTIME"), "5%", "center", "noWrap","N")
            Call listlib.WGAddColumn2("designtime","callb","reqr.designtime",getRes("reqr_res", "ptREQR_DesignTime"), "5%", "center", "noWrap","N")

            Call listlib.WGAddColumn2("checkuguid","user","reqr.checkuguid",ptREQR_CONF_MAN, "5%", "center", "noWrap","N")
            Call listlib.WGAddColumn2("checktime","callb","reqr.checktime",ptDTCONF, "5%", "center", "noWrap","N")
            Call listlib.WGAddColumn2("checkresult","","reqr.checkresult",getRes("ptest_res", "pt_MEMO_CONF"), "5%", "center", "noWrap","N")

            Call listlib.WGAddColumn2("custguid","cust","reqr.custguid",getRes("bugr_res", "ptBUGR_CUSTOMER"), "5%", "center", "noWrap","N")
            Call listlib.WGAddColumn2("reqrguid","reqr","reqr.reqrguid",getRes("chkr_res", "ptREQR_RELATEREQR"), "5%", "center", "noWrap","N")
            Call listlib.WGAddColumn2("bugrguid","bugr","reqr.bugrguid",getRes("chkr_res", "ptCHKR_RELATEBUGR"), "5%", "center", "noWrap","N")
            Call listlib.WGAddColumn2("closeuguid","user","reqr.closeuguid",getRes("ptest_res", "ptCloser"), "5%", "center", "noWrap","N")
            Call listlib.WGAddColumn2("closetime","callb","reqr.closetime",getRes("ptest_res", "ptCloseTime"), "5%", "center", "noWrap","N")
            Call listlib.WGAddColumn2("reqrtp","info:prm_reqtype","reqr.reqrtp",getRes("reqr_res", "ptreqr_TYPE"), "5%", "center", "noWrap","N")

            ' The project's user-defined fields for REQR are appended after the fixed columns.
            Call listlib.WGAddUDFColumns(msPGuid, "reqr","REQR","N")
        end if

        ' The total count and the page itself are passed along with the recordset, so the grid can
        ' page the rows and call back into this page.
        Call listlib.WGBindRecordSet(objRst, "objRst", "frmSearch", "../",mlngTotalRds,me)

        objRst = Nothing

        ' When WGExport returns True the response is ended here, so nothing more is written after
        ' the export.
        if listlib.WGExport(false) then response.End

    End Sub

    ''' <summary>
    ''' Returns the cell content for key aField(0) from the current row of listlib.goWGRecordSet;
    ''' unlisted keys give an empty string.
    ''' </summary>
    function getTdFieldValue(aField)
        Dim topen As Integer = 228
        dim tvalue1
        tvalue1 = aField(0)
        Select Case tvalue1
            Case "requestdate","analytime","approvaltime","designtime","checktime","closetime"
                ' The function's return value is still empty here, so the concatenation yields
                ' only the formatted time.
                getTdFieldValue = getTdFieldValue & FmtTime100(listlib.goWGRecordSet(tvalue1).Value.ToString())
            Case "btime"
                ' The long view shows the full time with FmtTime100, while the short view uses the
                ' shorter FmtTime2 format.
                if listlib.gsWGShowType <> "" then
                    getTdFieldValue = getTdFieldValue & FmtTime100(listlib.goWGRecordSet("btime").Value.ToString())
                else
                    getTdFieldValue = getTdFieldValue & FmtTime2(listlib.goWGRecordSet("btime").Value.ToString())
                end if
            Case "state"
                ' The long view gets the state as text. The short view gets an image that also
                ' reflects the row's lock and pause fields.
                if listlib.gsWGShowType <> "" then
                    getTdFieldValue = getCollInfo("PREQRSTATE", listlib.goWGRecordSet(tvalue1).Value.ToString(), "")
                Else
                    getTdFieldValue = getStateImgHtml("PREQRSTATE", listlib.goWGRecordSet(tvalue1).Value.ToString(), _
                                                                       listlib.goWGRecordSet("lockuguid").Value.ToString(), listlib.goWGRecordSet("locktime").Value.ToString(), _
                                                                       listlib.goWGRecordSet("pausestate").Value.ToString(), listlib.goWGRecordSet("pauseuguid").Value.ToString(), _
                                                                       listlib.goWGRecordSet("pausetime").Value.ToString())
                End If
            ' The long view returns the bare code. The short view builds a link that opens the
            ' detail by row counter and gguid, with context-menu attributes built from the row's
            ' allowed actions.
            Case "reqrcd"
                if listlib.gsWGShowType <> "" then
                    getTdFieldValue = listlib.goWGRecordSet(tvalue1).Value.ToString()
                Else

                    Dim actionList As String
                    actionList = WorkspaceLibrary.WKSGetActionList(getLastPCd(), "",listlib.goWGRecordSet("gguid").Value.ToString(),listlib.goWGRecordSet("state").Value.ToString(), _
                                   listlib.goWGRecordSet("pausestate").Value.ToString(),listlib.goWGRecordSet("pauseuguid").Value.ToString(), _
                                   listlib.goWGRecordSet("lockuguid").Value.ToString(),False)
                    getTdFieldValue = "<a href=""javascript:showdetailreqr(" & listlib.giWGTRCount & ", '" _
                                    & listlib.goWGRecordSet("gguid").Value.ToString() & "');""" & writeOnContextEvent(listlib.giWGTRCount, "reqr", _
                                    listlib.goWGRecordSet("gguid").Value.ToString(), listlib.goWGRecordSet("state").Value.ToString(), topen, actionList) & "alt=""" _
                                    & ptMsgViewDetail & """>" & _
                                    HtmlEncode(listlib.goWGRecordSet(tvalue1).Value.ToString()) & "</a>"
                    ' A clip icon is added when the row has attachments.
                    if listlib.goWGRecordSet("attachfiles0").Value>0 then getTdFieldValue = getTdFieldValue & "<img src=../images/clip.gif>"
                    ' The comma goes only between entries; for example, rows A then B give "A,B".
                    ' The list grows only in the short view, because only that branch reaches
                    ' here.
                    if sGuidListString <> "" then
                        sGuidListString = sGuidListString & ","
                    end if
                    sGuidListString = sGuidListString & listlib.goWGRecordSet("gguid").Value.ToString() & ""
                 End if
            Case "reqroutline"
                if listlib.gsWGShowType <> "" then
                    getTdFieldValue = listlib.goWGRecordSet(tvalue1).Value.ToString()
                else
                    ' The tooltip carries the full HTML-encoded text, and the visible text is cut
                    ' to 50 characters by GetBrief after encoding.
                    getTdFieldValue = "<font title=""" & _
                        HtmlEncode(listlib.goWGRecordSet(tvalue1).Value.ToString()) & _
                        """>" & GetBrief(HtmlEncode(listlib.goWGRecordSet(tvalue1).Value.ToString() & ""), 50) & _
                        "</font>"
                End If
            ' This cell renders the same in both views: the count is a link that passes the row
            ' counter and gguid to showdetailreqr2.
            case "chkrcount"
                getTdFieldValue = "<a href=""javascript:showdetailreqr2(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.ToString() & "');"" "
                getTdFieldValue = getTdFieldValue & "title=""" & getRes("reqr_res", "RELATECHKR_tips") & """>"
                getTdFieldValue = getTdFieldValue & listlib.goWGRecordSet(tvalue1).Value.ToString() & "</a>"
         
            ' This cell works like chkrcount but calls showdetailreqr3 for the child requirements.
            case "reqrcount"
                getTdFieldValue = "<a href=""javascript:showdetailreqr3(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.ToString() & "');"" "
                getTdFieldValue = getTdFieldValue & "title=""" & getRes("reqr_res", "RELATEREQR_tips") & """>"
                getTdFieldValue = getTdFieldValue & listlib.goWGRecordSet(tvalue1).Value.ToString() & "</a>"

            Case else
                getTdFieldValue = ""
        End Select
    End Function

''' <summary>
''' Fills the ByRef recipient, title and URL for a message about the current row to the analyst,
''' designer or submitter. Any other key leaves the outputs unchanged, and no return value is
''' assigned.
''' </summary>
function WGGetMessageContent(aField, ByRef msgUguid , ByRef sTitle , ByRef  sContent, byRef sURL )
dim tvalue1
        tvalue1 = aField(0)
        Select Case tvalue1
            case "analyser"
                ' The recipient comes from the aliased gguid column of the joined analyst user,
                ' not from the name that is shown.
                msgUguid = listlib.goWGRecordSet("analyserid").Value.ToString()
                sTitle = getRes("req_res", "MSGREQ") & listlib.goWGRecordSet("reqrcd").Value.ToString()
                ' The URL points to the row's detail frame and carries the URL-encoded project
                ' guid as lastpcd.
                sURL = "pprm/reqr_detail_frame.aspx?rguid=" & listlib.goWGRecordSet("gguid").Value & "&lastpcd=" & SUrlEnc(msPGuid)
            case "designer"
                msgUguid = listlib.goWGRecordSet("designerid").Value.ToString()
                sTitle = getRes("req_res", "MSGREQ") & listlib.goWGRecordSet("reqrcd").Value.ToString()
                sURL = "pprm/reqr_detail_frame.aspx?rguid=" & listlib.goWGRecordSet("gguid").Value & "&lastpcd=" & SUrlEnc(msPGuid)
            case "uname"
                msgUguid = listlib.goWGRecordSet("uguid").Value.ToString()
                sTitle = getRes("req_res", "MSGREQ") & listlib.goWGRecordSet("reqrcd").Value.ToString()
                sURL = "pprm/reqr_detail_frame.aspx?rguid=" & listlib.goWGRecordSet("gguid").Value & "&lastpcd=" & SUrlEnc(msPGuid)
        End Select
End function
End Class
