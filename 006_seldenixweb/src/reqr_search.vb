' Runs the requirement search page: it registers a large set of criteria controls, fills them
' either from the submitted request or from the session, and turns each non-empty criterion into a
' filter on the reqr table. Page_Load counts the matching rows, then opens a joined query with the
' same filter and order and binds it to the grid with the page itself. getTdFieldValue returns the
' markup for one cell, keyed by the column name in aField(0); it covers the columns declared with
' the callb type. The hidden tform/ttitle/tvalue values switch the list into a pick mode that adds
' a selection column. DspSysInfoRadio separately renders a checkbox group from a code list.
Imports seldenix.business
Imports seldenix.common

Public Class reqr_search
    Inherits RequirementForm

	Public msPGuid, msUGuid, msPName
    Public sKeyWord , sState 
    Public sVGuid , sMGuid , sUGuid 
    Public strSQL, strWhere, strOrderBy
    Public mlngTotalRds, objRst
	''' <summary>
	''' Comma-separated gguids of the rows whose reqrcd cell was rendered on screen, in render
	''' order; it is only appended to in getTdFieldValue.
	''' </summary>
	Public sGuidListString
    ''' <summary>
    ''' Pick-mode values taken from the query string or from the hidden controls of the same names;
    ''' a non-empty tform adds the selection column.
    ''' </summary>
    Public tform, ttitle, tvalue
	
	''' <summary>
	''' Grid helper that builds the search conditions and order, holds the recordset and show type,
	''' and is read back inside getTdFieldValue.
	''' </summary>
	Public listlib As New seldenix.common.GridPage()

#Region " Web Form Designer Generated Code "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs the whole request in a fixed order: permission checks, control registration, criteria
    ''' load, search conditions, count, main query, columns, binding, and an optional export.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' The header and login check run before any login info is read, so msUGuid and the
		' permission checks below see a logged-in user.
		Call WriteAspHeader()
        Call LoginCheck()
		
        msUGuid = getLoginInfo("gguid")

        ' 提取参数
        msPGuid = Request.QueryString("pguid") & ""

        ' The project guid falls back in order: the pguid query value, then getLastPCd(), then the
        ' trimmed curpguid value; the permission check below uses whichever is found.
        If msPGuid = "" Then msPGuid = getLastPCd()
        If msPGuid = "" Then msPGuid = Trim(Request.QueryString("curpguid"))
        Call NoPermEnd(msPGuid, "reqr_rallbrow")
        
        msPName = getProjValue(msPGuid, "pname")

		' The form name frmbgadd and base path "../" given here are passed again to
		' WGBindRecordSet, so the criteria form and the grid share them.
		editlib.WEInit(msPGuid, "frmbgadd", "../")
        reqr_edit_init(getLastPCd(), getLoginInfo("gguid"), "frmbgadd", "../", Me)
		editlib.WEResetControlsArray(48)	' 50 max
		' Every criteria control is registered before the submit check below parses or restores
		' values; a control added after that point would get no value from the request or the
		' session.
		editlib.WEAddControlExt("reqrcd", "reqrcd", "CODEINPUT", "REQR", "NVARCHAR", ptALL_CD(), "50", False, "width:120px", "colspan=3", true, True, "", "", "", "", "")	' form item
		editlib.WEAddControlExt("keyword","", "INPUT", "TEXT", "NVARCHAR", ptSCHWord(), "", False, "width:323px", "colspan=3", true, True, "", "", "", "", "")	' form item
		editlib.WEAddControlExt("state", "state", "SELECT", "INFO", "NVARCHAR", ptREQR_CURSTATE(), "", False, "width:120px", "colspan=3", true, True, "", "pREQRSTATE", "", "", "")	' form item
		editlib.WEAddControlExt("pguid", "pguid", "HIDDEN", "PROJ", "VARCHAR", getRes("ptest_res", "ptPROJ_NAME"), "", False, "width:120px", "", False, True, msPGuid, "", "", "", "")	' form item
		editlib.WEAddControlExt("projphase", "projphase", "MULTISELECT", "INFO", "NVARCHAR", ptC_ProjPhase(), "", False, "width:120px", "", true, True, "", "PROJPHASE", "", "", "")	' form item
		editlib.WEAddControlExt("priority", "priority", "MULTISELECT", "INFO", "NVARCHAR", ptALL_PRIORITY(), "", False, "width:120px", "", true, True, "", "PRIORITY", "", "", "")	' form item
		editlib.WEAddControlExt("severity", "severity", "MULTISELECT", "INFO", "NVARCHAR", ptALL_SEVERITY(), "", False, "width:120px", "", true, True, "", "SEVERITY", "", "", "")	' form item
		editlib.WEAddControlExt("vguid", "vguid", "MULTISELECT", "PVER", "VARCHAR", ptVER_VALID(), "", False, "width:120px", "", true, True, "", "N", "", "", "")	' form item
		editlib.WEAddControlExt("mguid", "mguid", "MULTISELECT", "PMOD", "VARCHAR", ptMD_NAME(), "", False, "width:120px", "", true, True, "", "", "", "", "")	' form item
		editlib.WEAddControlExt("reqrenv", "reqrenv", "INPUT", "TEXT", "NVARCHAR", ptREQR_ENVI(), "", False, "width:323px", "colspan=3", True, True, "", "", "", "", "")	' form item
		editlib.WEAddControlExt("reqroutline", "reqroutline", "INPUT", "TEXT", "NVARCHAR", ptREQR_FUN_DESC(), "", False, "width:323px", "colspan=3", True, True, "", "", "", "", "")	' form item
		editlib.WEAddControlExt("reqrexpectation", "reqrexpectation", "INPUT", "TEXT", "NVARCHAR", ptREQR_RESULT(), "", False, "width:323px", "colspan=3", True, True, "", "", "", "", "")	' form item
        ' The two branches differ only in one argument: "N" when the user has reqr_rallbrow
        ' permission on the project, "Y" otherwise; the assignto control below follows the same
        ' rule.
        if getPerm(msPGuid, "reqr_rallbrow") then
			editlib.WEAddControlExt("uguid", "uguid", "MULTISELECT", "PMEM", "VARCHAR", ptREQR_ADD_MAN(), "", False, "width:120px", "", true, True, "", "N", "", "", "")	' form item            
        else
			editlib.WEAddControlExt("uguid", "uguid", "MULTISELECT", "PMEM", "VARCHAR", ptREQR_ADD_MAN(), "", False, "width:120px", "", true, True, "", "Y", "", "", "")	' form item
		end if
        if getPerm(msPGuid, "reqr_rallbrow") then
			editlib.WEAddControlExt("assignto", "assignto", "MULTISELECT", "PMEM", "VARCHAR", getRes("ptest_res", "ptOwner"), "", False, "width:120px", "", true, True, "", "N", "", "", "")	' form item
		else
			editlib.WEAddControlExt("assignto", "assignto", "MULTISELECT", "PMEM", "VARCHAR", getRes("ptest_res", "ptOwner"), "", False, "width:120px", "", true, True, "", "Y", "", "", "")	' form item
        end if
		' Project-defined REQR fields are added to the form here; WGAddUDFSearchs later receives
		' editlib so it can read their values.
		editlib.WEAddUDFControls(msPGuid, "REQR", true)				
		editlib.WEAddControlExt("txt_custid", "custguid", "USELECT", "CUST", "VARCHAR", getRes("bugr_res" ,"ptBUGR_CUSTOMER"), "", False, "width:70px", "", true, True, "", "width:120px", "", "", "")	' form item
		editlib.WEAddControlExt("txt_reqrid", "reqrguid", "USELECT", "REQR", "VARCHAR", getRes("chkr_res" ,"ptREQR_RELATEREQR"), "", False, "width:70px", "", true, True, "", "width:120px", "", "", "")	' form item
		editlib.WEAddControlExt("txt_bugrid", "bugrguid", "USELECT", "BUGR", "VARCHAR", getRes("chkr_res","ptCHKR_RELATEBUGR"), "", False, "width:70px", "", true, True, "", "width:120px", "", "", "")	' form item
		editlib.WEAddControlExt("vguidchange", "vguidchange", "MULTISELECT", "PVER", "VARCHAR", ptCHANGEVER(), "", False, "width:120px", "", true, True, "", "", "", "", "")	' form item
		editlib.WEAddControlExt("resolvetype", "resolvetype", "MULTISELECT", "INFO", "NVARCHAR", getRes("ptest_res","ptSolveType"), "", False, "width:120px", "", true, True, "", "pRESOLVETYPE", "", "", "")	' form item
		editlib.WEAddControlExt("resolvedesc", "resolvedesc", "INPUT", "TEXT", "NVARCHAR", getRes("ptest_res" ,"ptSolveSchedule"), "", False, "width:323px;", "colspan=3", true, True, "", "", "", "", "")	' form item
		editlib.WEAddControlExt("checkresult", "checkresult", "INPUT", "TEXT", "NVARCHAR", getRes("ptest_res" ,"pt_MEMO_CONF"), "", False, "width:323px", "colspan=3", True, True, "", "", "", "", "")	' form item
		editlib.WEAddControlExt("analyuguid", "analyuguid", "MULTISELECT", "PMEM", "VARCHAR", getRes("reqr_res","ptREQR_ANA_MAN"), "", False, "width:120px", "", true, True, "", "N", "", "", "")	' form item
		editlib.WEAddControlExt("approvaluguid", "approvaluguid", "MULTISELECT", "PMEM", "VARCHAR", getRes("reqr_res","ptREQR_Approval"), "", False, "width:120px", "", true, True, "", "N", "", "", "")	' form item
        editlib.WEAddControlExt("designuguid", "designuguid", "MULTISELECT", "PMEM", "VARCHAR", getRes("pub_res","gsPROJ_Designer"), "", False, "width:120px", "", true, True, "", "N", "", "", "")	' form item
		editlib.WEAddControlExt("analydesc", "analydesc", "INPUT", "TEXT", "NVARCHAR", getRes("reqr_res" ,"ptREQR_ANA_DESC"), "", False, "width:323px","colspan=3", True, True, "", "", "", "", "")	' form item
		editlib.WEAddControlExt("txtdtanaly", "analytime", "UCONTROL", "TWODATE", "DATE", ptDTTEST(), "", false, "", "colspan=3", True, True, "", "", "", "", "")	' form item
		editlib.WEAddControlExt("txtdtapproval", "approvaltime", "UCONTROL", "TWODATE", "DATE", getRes("reqr_res","ptREQR_ApprovalTIME"), "", false, "", "colspan=3", True, True, "", "", "", "", "")	' form item
		editlib.WEAddControlExt("txtdtdesign", "designtime", "UCONTROL", "TWODATE", "DATE", getRes("reqr_res","ptREQR_DesignTime"), "", false, "", "colspan=3", True, True, "", "", "", "", "")	' form item
		editlib.WEAddControlExt("requestuser", "requestuser", "INPUT", "TEXT", "NVARCHAR", ptR_RequestUser(), "", False, "width:120px", "", true, True, "", "N", "", "", "")	' form item
		editlib.WEAddControlExt("checkuguid", "checkuguid", "MULTISELECT", "PMEM", "VARCHAR", ptREQR_CONF_MAN(), "", False, "width:120px", "", true, True, "", "N", "", "", "")	' form item
		editlib.WEAddControlExt("workuguid", "workuguid", "MULTISELECT", "PMEM", "VARCHAR", getRes("ptest_res","ptSolver"), "", False, "width:120px", "", true, True, "", "N", "", "", "")	' form item
		editlib.WEAddControlExt("closeuguid", "closeuguid", "MULTISELECT", "PMEM", "VARCHAR", getRes("ptest_res","ptCloser"), "", False, "width:120px", "", true, True, "", "N", "", "", "")	' form item
		editlib.WEAddControlExt("txtdtadd", "reqr.btime", "UCONTROL", "TWODATE", "DATE", ptREQR_ADDDATE(), "", false, "", "colspan=3", true, True, "", "", "", "", "")	' form item
		editlib.WEAddControlExt("txtdtrequest", "requestdate", "UCONTROL", "TWODATE", "DATE", ptR_RequestDate(), "", false, "", "colspan=3", true, True, "", "", "", "", "")	' form item
		editlib.WEAddControlExt("txtdtconfirm", "checktime", "UCONTROL", "TWODATE", "DATE", ptDTCONF(), "", false, "", "colspan=3", True, True, "", "", "", "", "")	' form item
		editlib.WEAddControlExt("txtdtvalidate", "worktime", "UCONTROL", "TWODATE", "DATE", getRes("ptest_res","ptSolveTime"), "", false, "", "colspan=3", True, True, "", "", "", "", "")	' form item
		editlib.WEAddControlExt("txtdtclose", "closetime", "UCONTROL", "TWODATE", "DATE", getRes("ptest_res","ptCloseTime"), "", false, "", "colspan=3", True, True, "", "", "", "", "")	' form item
		' These three hidden controls carry the pick-mode values between requests, so they survive
		' paging and resubmits of the criteria form.
		editlib.WEAddControlExt("tform", "", "HIDDEN", "HIDE", "", "", "", false, "", "", true, True, "", "", "", "", "")
		editlib.WEAddControlExt("ttitle", "", "HIDDEN", "HIDE", "", "", "", False, "", "", True, True, "", "", "", "", "")
		editlib.WEAddControlExt("tvalue", "", "HIDDEN", "HIDE", "", "", "", False, "", "", True, True, "", "", "", "", "")
		
		' With submit=Y the posted criteria and date ranges are parsed and written to the session;
		' any other request restores the last saved criteria, so paging or returning keeps the
		' same search.
		If Request.QueryString("submit") = "Y" Then
			editlib.WEParseData()
			editlib.WEParseTwoDate()
			editlib.WESaveDataToSession()
			editlib.WESaveTwoDateToSession()
		Else
			editlib.WELoadDataFromSession()
			editlib.WELoadTwoDateFromSession()
		End if
		
		' Pick-mode values from the query string take precedence and are written into the hidden
		' controls; without them the values come from the controls, filled above from the request
		' or the session.
		If CStr(Request.QueryString("tform") & "") <> "" Then
			tform = Request.QueryString("tform")
			ttitle = Request.QueryString("ttitle")
			tvalue = Request.QueryString("tvalue")

			editlib.WESetControlValue("tform", 12, tform)
			editlib.WESetControlValue("ttitle", 12, ttitle)
			editlib.WESetControlValue("tvalue", 12, tvalue)
		Else
			tform = editlib.WEGetControlValue("tform", 12)
			ttitle = editlib.WEGetControlValue("ttitle", 12)
			tvalue = editlib.WEGetControlValue("tvalue", 12)
		End If

		' Starts the grid and reads its paging and sort parameters before any search is added; the
		' search array is sized before the conditions are appended.
		listlib.WGInit()
        listlib.WGParamParse()
        listlib.WGResetSearchArray(60)

        ' The quick keyword box matches against both reqrcd and reqroutline with the nkeyword
        ' mode; the separate reqrcd control adds its own nlike condition.
        listlib.WGAddSearch("reqrcd,reqroutline", "nkeyword", editlib.WEGetControlValue("keyword", 12), "") '快速查询框
        listlib.WGAddSearch("reqrcd", "nlike", editlib.WEGetControlValue("reqrcd", 12), "")
        listlib.WGAddSearch("state", "instrc", editlib.WEGetControlValue("state", 12), "")
        ' The hidden pguid control holds msPGuid, so every search is limited to the current
        ' project through reqr.pguid.
        listlib.WGAddSearch("reqr.pguid", "text", editlib.WEGetControlValue("pguid", 12), "")
        listlib.WGAddSearch("projphase", "ninstrc", editlib.WEGetControlValue("projphase", 12), "")
        listlib.WGAddSearch("priority", "ninstrc", editlib.WEGetControlValue("priority", 12), "")
        listlib.WGAddSearch("severity", "ninstrc", editlib.WEGetControlValue("severity", 12), "")
        listlib.WGAddSearch("vguid", "instrc", editlib.WEGetControlValue("vguid", 12), "")
        listlib.WGAddSearch("mguid", "instrc", editlib.WEGetControlValue("mguid", 12), "")
        listlib.WGAddSearch("reqrenv", "nlike", editlib.WEGetControlValue("reqrenv", 12), "")
        listlib.WGAddSearch("reqroutline", "nlike", editlib.WEGetControlValue("reqroutline", 12), "")
        listlib.WGAddSearch("reqrexpectation", "nlike", editlib.WEGetControlValue("reqrexpectation", 12), "")
		listlib.WGAddSearch("reqr.uguid", "instrc", editlib.WEGetControlValue("uguid", 12), "")
        listlib.WGAddSearch("assignto", "instrc", editlib.WEGetControlValue("assignto", 12), "")

		' Conditions for the project-defined fields sit between the fixed ones and read their
		' values from the controls added by WEAddUDFControls.
		listlib.WGAddUDFSearchs(msPGuid, "REQR", editlib)

		listlib.WGAddSearch("vguidchange", "instrc", editlib.WEGetControlValue("vguidchange", 12), "")
        listlib.WGAddSearch("custguid", "text", editlib.WEGetControlValue("txt_custid", 12), "")
        listlib.WGAddSearch("reqrguid", "text", editlib.WEGetControlValue("txt_reqrid", 12), "")
        listlib.WGAddSearch("bugrguid", "text", editlib.WEGetControlValue("txt_bugrid", 12), "")
        listlib.WGAddSearch("resolvetype", "ninstrc", editlib.WEGetControlValue("resolvetype", 12), "")
        listlib.WGAddSearch("resolvedesc", "nlike", editlib.WEGetControlValue("resolvedesc", 12), "")
        listlib.WGAddSearch("checkresult", "nlike", editlib.WEGetControlValue("checkresult", 12), "")
        listlib.WGAddSearch("analyuguid", "instrc", editlib.WEGetControlValue("analyuguid", 12), "")
        listlib.WGAddSearch("approvaluguid", "instrc", editlib.WEGetControlValue("approvaluguid", 12), "")
        listlib.WGAddSearch("designuguid", "instrc", editlib.WEGetControlValue("designuguid", 12), "")
        listlib.WGAddSearch("analydesc", "nlike", editlib.WEGetControlValue("analydesc", 12), "")
		' A date range adds conditions only when the control's flag read with index 16 is "Y". The
		' value read with index 12 becomes the mindate bound, and the index-13 value passed
		' through GetMaxTime becomes the maxdate bound. Every date control below follows this
		' pattern.
		if editlib.WEGetControlValue("txtdtanaly", 16) = "Y" then 
	        listlib.WGAddSearch("analytime", "mindate", editlib.WEGetControlValue("txtdtanaly", 12), "")
			listlib.WGAddSearch("analytime", "maxdate", GetMaxTime(editlib.WEGetControlValue("txtdtanaly", 13)), "")
		end if
		
		if editlib.WEGetControlValue("txtdtapproval", 16) = "Y" then 
	        listlib.WGAddSearch("approvaltime", "mindate", editlib.WEGetControlValue("txtdtapproval", 12), "")
			listlib.WGAddSearch("approvaltime", "maxdate", GetMaxTime(editlib.WEGetControlValue("txtdtapproval", 13)), "")
		end if
		
		if editlib.WEGetControlValue("txtdtdesign", 16) = "Y" then 
	        listlib.WGAddSearch("designtime", "mindate", editlib.WEGetControlValue("txtdtdesign", 12), "")
			listlib.WGAddSearch("designtime", "maxdate", GetMaxTime(editlib.WEGetControlValue("txtdtdesign", 13)), "")
		end if
		
        listlib.WGAddSearch("requestuser", "nlike", editlib.WEGetControlValue("requestuser", 12), "")
        listlib.WGAddSearch("checkuguid", "instrc", editlib.WEGetControlValue("checkuguid", 12), "")
        listlib.WGAddSearch("workuguid", "instrc", editlib.WEGetControlValue("workuguid", 12), "")
        listlib.WGAddSearch("closeuguid", "instrc", editlib.WEGetControlValue("closeuguid", 12), "")
		if editlib.WEGetControlValue("txtdtadd", 16) = "Y" then 
	        listlib.WGAddSearch("reqr.btime", "mindate", editlib.WEGetControlValue("txtdtadd", 12), "")
            ' Each upper date bound is passed through GetMaxTime before it is added.
            listlib.WGAddSearch("reqr.btime", "maxdate", GetMaxTime(editlib.WEGetControlValue("txtdtadd", 13)), "")
		end if
		
		if editlib.WEGetControlValue("txtdtrequest", 16) = "Y" then 
	        listlib.WGAddSearch("requestdate", "mindate", editlib.WEGetControlValue("txtdtrequest", 12), "")
			listlib.WGAddSearch("requestdate", "maxdate", GetMaxTime(editlib.WEGetControlValue("txtdtrequest", 13)), "")
		end if
		
		if editlib.WEGetControlValue("txtdtconfirm", 16) = "Y" then 
	        listlib.WGAddSearch("checktime", "mindate", editlib.WEGetControlValue("txtdtconfirm", 12), "")
            listlib.WGAddSearch("checktime", "maxdate", GetMaxTime(editlib.WEGetControlValue("txtdtconfirm", 13)), "")
		end if
		
		if editlib.WEGetControlValue("txtdtvalidate", 16) = "Y" then 
	        listlib.WGAddSearch("worktime", "mindate", editlib.WEGetControlValue("txtdtvalidate", 12), "")
            listlib.WGAddSearch("worktime", "maxdate", GetMaxTime(editlib.WEGetControlValue("txtdtvalidate", 13)), "")
		end if
		
		if editlib.WEGetControlValue("txtdtclose", 16) = "Y" then 
	        listlib.WGAddSearch("closetime", "mindate", editlib.WEGetControlValue("txtdtclose", 12), "")
            listlib.WGAddSearch("closetime", "maxdate", GetMaxTime(editlib.WEGetControlValue("txtdtclose", 13)), "")
		end if
		
		' Merges all non-empty conditions into one WHERE fragment; the count and the main query
		' both use it unchanged.
		strWhere = listlib.WGBuildSearchSQL(strWhere)
		' Without a sort from the grid parameters, newest requirements come first through
		' reqr.btime desc.
		strOrderBy = listlib.WGBuildOrderBySQL("reqr.btime desc", "")

        ' The count runs on reqr alone with no joins, so every search condition must name only
        ' reqr columns; a condition on a joined table would break the count but not the main
        ' query.
        strSQL = "select count(gguid) from reqr "
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
		' The total is taken before the main query and is later handed to WGBindRecordSet for
		' paging.
		mlngTotalRds = getSQLCount2("", strSQL)
		
		strSQL = "SELECT reqr.gguid as gguid, reqr.reqrcd, reqr.reqroutline, reqr.state, reqr.btime,reqr.attachfiles0,"
		strSQL = strSQL &" reqr.projphase,reqr.requestuser,reqr.requestdate,reqr.reqrenv,reqr.reqroutline,"
		strSQL = strSQL &" reqr.reqrdesigndesc,reqr.reqrexpectation,reqr.vguidchange,reqr.resolvetype,reqr.resolvedesc,"
		strSQL = strSQL &" reqr.analyuguid,reqr.analytime,reqr.analydesc,reqr.approvaluguid,reqr.approvaltime,"
		strSQL = strSQL &" reqr.designuguid,reqr.designtime,reqr.checkuguid,reqr.checktime,reqr.checkresult,"
		strSQL = strSQL &" reqr.custguid,reqr.reqrguid,reqr.bugrguid,reqr.closeuguid,reqr.closetime,reqr.reqrtp,reqr.pguid,"
		strSQL = strSQL &" reqr.udf1,reqr.udf2,reqr.udf3,reqr.udf4,reqr.udf5,reqr.udf6,reqr.udf7,reqr.udf8,"
		strSQL = strSQL &" sys_project.pname, sys_pver.pvname, sys_pmodule.pmname, reqr.reqrtp, reqr.severity,"
		strSQL = strSQL &" reqr.lockuguid, reqr.locktime, reqr.pausestate, reqr.pauseuguid, reqr.pausetime,"
		strSQL = strSQL &" reqr.priority, sys_user.uname " 
		' Correlated subqueries count, per requirement, the chkr rows and the child reqr rows
		' whose reqrguid points at it; the alias r keeps the inner reqr apart from the outer one.
		strSQL = strSQL &" ,(SELECT COUNT(chkr.gguid)  FROM chkr WHERE chkr.reqrguid = reqr.gguid) AS chkrcount"
		strSQL = strSQL &" ,(SELECT COUNT(r.gguid)  FROM reqr r WHERE r.reqrguid = reqr.gguid) AS reqrcount"
		' LEFT JOINs keep requirements that have no module, version or assignee; those display
		' columns then come back empty instead of the row being dropped.
		strSQL = strSQL &" FROM ((((reqr LEFT JOIN sys_pmodule ON reqr.mguid = sys_pmodule.gguid)"
		strSQL = strSQL &" LEFT JOIN sys_project ON reqr.pguid = sys_project.gguid)"
		strSQL = strSQL &" LEFT JOIN sys_pver ON reqr.vguid = sys_pver.gguid)"
		strSQL = strSQL &" LEFT JOIN sys_user ON reqr.assignto = sys_user.gguid)"
        if strWhere <> "" then strSQL = strSQL & " where " & strWhere
        if strOrderBy <> "" then strSQL = strSQL & " order by " & strOrderBy
		' A non-zero return from OpenDbRst is treated as failure: the error text is written and
		' the response ends before any grid output.
		if OpenDbRst("", strSQL, objRst, False) <> 0 then	
			Response.Write(getRes("pub_res", "gsDataBaseError"))
			Response.End()
		end if

		' An empty show type means the normal on-screen list with 12 column slots; any other show
		' type reserves 44 slots for the extra columns added further down.
		if listlib.gsWGShowType = "" then
			listlib.WGResetColumnArray(12)
		else
			listlib.WGResetColumnArray(44)
		end if

        ' Columns typed callb are the ones getTdFieldValue formats; the others show the selected
        ' field, or a lookup such as info:PRIORITY.
        listlib.WGAddColumn("state", "callb", "reqr.state", ptREQR_CURSTATE(), "5%", "center", "noWrap") 
        listlib.WGAddColumn("reqrcd", "callb", "reqr.reqrcd", ptREQR_CODE(), "10%", "center", "noWrap")
        listlib.WGAddColumn("reqroutline", "callb", "reqr.reqroutline", ptREQR_FUN_DESC(), "30%", "left", "")  
		listlib.WGAddColumn("pvname", "", "sys_pver.pvname", ptVER_VALID(), "10%", "center", "noWrap")
        listlib.WGAddColumn("pmname", "", "sys_pmodule.pmname", ptMD_NAME(), "10%", "center", "noWrap")
        listlib.WGAddColumn("priority", "info:PRIORITY", "reqr.priority", getRes("ptest_res" ,"ptALL_PRIORITY"), "10%", "center", "noWrap")
        listlib.WGAddColumn("severity", "info:SEVERITY", "reqr.severity", getRes("ptest_res" ,"ptALL_SEVERITY"), "10%", "center", "noWrap")
        listlib.WGAddColumn("chkrcount", "callb", "chkrcount", getRes("reqr_res" ,"RELATECHKR"), "5%", "center", "noWrap")
        listlib.WGAddColumn("reqrcount", "callb", "reqrcount", getRes("reqr_res" ,"RELATEREQR"), "5%", "center", "noWrap")
        listlib.WGAddColumn("uname", "", "sys_user.uname", getRes("ptest_res" ,"ptOwner"), "5%", "center", "noWrap") 
        listlib.WGAddColumn("btime", "callb", "reqr.btime", ptREQR_ADDDATE(), "10%", "center", "noWrap")
		' The selection column exists only in pick mode, which is when tform is non-empty.
		if tform <> "" then
			listlib.WGAddColumn("selection", "callb", "", ptSEL(), "10%", "center", "noWrap")
		end if
		
		' The detail and project-defined columns are added only when a show type is set, so the
		' on-screen list keeps the short layout.
		if listlib.gsWGShowType <> "" then
			listlib.WGAddColumn2("projphase", "info:PROJPHASE", "reqr.projphase", ptC_ProjPhase(), "5%", "center", "noWrap", "N")
			listlib.WGAddColumn2("requestuser", "", "reqr.requestuser", ptR_RequestUser(), "5%", "center", "noWrap", "N")
			listlib.WGAddColumn2("requestdate", "callb", "reqr.requestdate", ptR_RequestDate(), "5%", "center", "noWrap", "N")
			listlib.WGAddColumn2("reqrenv", "","reqr.reqrenv", ptREQR_ENVI(), "5%", "center", "noWrap", "N")
			listlib.WGAddColumn2("reqroutline", "","reqr.reqroutline", ptREQR_FUN_DESC(), "5%", "center", "noWrap", "N")
			listlib.WGAddColumn2("reqrdesigndesc", "decode", "reqr.reqrdesigndesc", ptREQR_OPERATION(), "5%", "center", "noWrap", "N")
			listlib.WGAddColumn2("reqrexpectation", "", "reqr.reqrexpectation", ptREQR_RESULT(), "5%", "center", "noWrap", "N")
			listlib.WGAddColumn2("vguidchange", "pver", "reqr.vguidchange", ptCHANGEVER(), "5%", "center", "noWrap", "N")
			listlib.WGAddColumn2("resolvetype", "info:pRESOLVETYPE", "reqr.resolvetype", getRes("ptest_res", "ptSolveType"), "5%", "center", "noWrap", "N")
			listlib.WGAddColumn2("resolvedesc", "", "reqr.resolvedesc", getRes("ptest_res", "ptSolveSchedule"), "5%", "center", "noWrap", "N")
			listlib.WGAddColumn2("analyuguid", "user", "reqr.analyuguid", getRes("reqr_res", "ptREQR_ANA_MAN"), "5%", "center", "noWrap", "N")
			listlib.WGAddColumn2("analytime", "callb", "reqr.analytime", ptDTTEST(), "5%", "center", "noWrap", "N")
			listlib.WGAddColumn2("analydesc", "", "reqr.analydesc", getRes("reqr_res", "ptREQR_ANA_DESC"), "5%", "center", "noWrap", "N")
			listlib.WGAddColumn2("approvaluguid", "user", "reqr.approvaluguid", getRes("reqr_res" ,"ptREQR_Approval"), "5%", "center", "noWrap", "N")
			listlib.WGAddColumn2("approvaltime", "callb", "reqr.approvaltime", getRes("reqr_res" ,"ptREQR_ApprovalTIME"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("designuguid", "user", "reqr.designuguid", getRes("pub_res", "gsPROJ_Designer"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("designtime", "callb", "reqr.designtime", getRes("reqr_res" ,"ptREQR_DesignTime"), "5%", "center", "noWrap", "N")
			listlib.WGAddColumn2("checkuguid", "user", "reqr.checkuguid", ptREQR_CONF_MAN(), "5%", "center", "noWrap", "N")
			listlib.WGAddColumn2("checktime", "callb", "reqr.checktime", ptDTCONF(), "5%", "center", "noWrap", "N")
			listlib.WGAddColumn2("checkresult", "", "reqr.checkresult", getRes("ptest_res", "pt_MEMO_CONF"), "5%", "center", "noWrap", "N")
			listlib.WGAddColumn2("custguid", "cust", "reqr.custguid", getRes("bugr_res", "ptBUGR_CUSTOMER"), "5%", "center", "noWrap", "N")
			listlib.WGAddColumn2("reqrguid", "reqr", "reqr.reqrguid", getRes("chkr_res", "ptREQR_RELATEREQR"), "5%", "center", "noWrap", "N")
			listlib.WGAddColumn2("bugrguid", "bugr", "reqr.bugrguid", getRes("chkr_res" ,"ptCHKR_RELATEBUGR"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("closeuguid", "user", "reqr.closeuguid", getRes("ptest_res" ,"ptCloser"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("closetime", "callb", "reqr.closetime", getRes("ptest_res" ,"ptCloseTime"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("reqrtp", "info:prm_reqtype", "reqr.reqrtp", getRes("reqr_res" ,"ptreqr_TYPE"), "5%", "center", "noWrap", "N")
			listlib.WGAddUDFColumns(msPGuid, "reqr", "REQR", "N")					
		end if
		' Binds the open recordset together with the total from the count query, and passes the
		' page so the grid can reach getTdFieldValue and the public fields.
		Call listlib.WGBindRecordSet(objRst, "objRst", "frmbgadd", "../", mlngTotalRds, Me)
		
		objRst = Nothing
		' When WGExport returns True the response ends right away, so no page markup is appended
		' to the exported output.
		If listlib.WGExport(false) Then Response.End()
    End Sub

''' <summary>
''' Builds one cell from the current grid row, with aField(0) giving the column name. On screen
''' (empty show type) it returns links, images and shortened text. With a show type set it returns
''' plain or encoded values, and raw text for CSV. Names not listed return an empty string.
''' </summary>
Public Function getTdFieldValue( aField )
    Dim sIfAllowOper As String
    Dim sFieldValue
    Dim iFieldCount As Integer

    ' Passed on to writeOnContextEvent for the reqrcd link.
    iFieldCount = 228

  	sFieldValue = aField(0)
	
	  Select Case sFieldValue
      Case "requestdate", "analytime", "approvaltime", "designtime", "checktime", "closetime"
          ' Date columns use FmtTime100 in every mode; btime switches between FmtTime100 and
          ' FmtTime2 depending on the show type.
          getTdFieldValue = getTdFieldValue & FmtTime100(listlib.goWGRecordSet(sFieldValue).Value.tostring)
	   Case "selection" 
          ' gguid and reqrcd are first made safe as JavaScript string literals and then as HTML
          ' attribute text, because they sit inside quotes in an onclick attribute; reversing the
          ' order would leave the outer quoting unprotected.
          getTdFieldValue = getTdFieldValue & "<a href=# onclick=""SetRtnVal('" & System.Web.HttpUtility.HtmlAttributeEncode(System.Web.HttpUtility.JavaScriptStringEncode(listlib.goWGRecordSet("gguid").Value.tostring)) & "','" & System.Web.HttpUtility.HtmlAttributeEncode(System.Web.HttpUtility.JavaScriptStringEncode(listlib.goWGRecordSet("reqrcd").Value.tostring)) & "')""> "
        getTdFieldValue = getTdFieldValue & ptSEL() & "</a>"
        Case "btime"
           If listlib.gsWGShowType <> "" Then
              getTdFieldValue = getTdFieldValue & FmtTime100(listlib.goWGRecordSet("btime").Value.tostring)
           Else
              getTdFieldValue = getTdFieldValue & FmtTime2(listlib.goWGRecordSet("btime").Value.tostring)
           End If
        Case "state"
	          If listlib.gsWGShowType <> "" Then
	              ' A show type gets the state's text from the PREQRSTATE list; on screen the
	              ' state becomes an image that also reflects the row's lock and pause fields.
	              getTdFieldValue = getCollInfo("PREQRSTATE", listlib.goWGRecordSet(sFieldValue).Value.tostring, "")
            Else
                getTdFieldValue = getStateImgHtml("PREQRSTATE", listlib.goWGRecordSet(sFieldValue).Value.tostring, listlib.goWGRecordSet("lockuguid").Value.tostring, listlib.goWGRecordSet("locktime").Value.tostring, listlib.goWGRecordSet("pausestate").Value.tostring, listlib.goWGRecordSet("pauseuguid").Value.tostring, listlib.goWGRecordSet("pausetime").Value.tostring)
            End If
          Case "reqrcd"     '代码
             If listlib.gsWGShowType <> "" Then
                 getTdFieldValue = listlib.goWGRecordSet(sFieldValue).Value.tostring
             Else
                 ' The allowed-action list for the context event is worked out from the row's
                 ' state, pause and lock fields, so the menu can differ from row to row.
                 sIfAllowOper = WorkspaceLibrary.WKSGetActionList(getLastPCd(), "", listlib.goWGRecordSet("gguid").Value.tostring, listlib.goWGRecordSet("state").Value.tostring, listlib.goWGRecordSet("pausestate").Value.tostring, listlib.goWGRecordSet("pauseuguid").Value.tostring, listlib.goWGRecordSet("lockuguid").Value.tostring, False)

                 getTdFieldValue = "<a href=""javascript:showdetailreqr(" & listlib.giWGTRCount & ", '" & listlib.goWGRecordSet("gguid").Value.tostring & "');"""
                 getTdFieldValue = getTdFieldValue & writeOnContextEvent(listlib.giWGTRCount, "reqr", listlib.goWGRecordSet("gguid").Value.tostring, listlib.goWGRecordSet("state").Value.tostring, iFieldCount, sIfAllowOper) & " alt=""" & ptMsgViewDetail() & """>"
                 getTdFieldValue = getTdFieldValue & HtmlEncode(listlib.goWGRecordSet(sFieldValue).Value.tostring) & "</a>"
				 ' attachfiles0 above zero adds a clip icon after the code link.
				 if listlib.goWGRecordSet("attachfiles0").Value > 0 then getTdFieldValue = getTdFieldValue &"<img src=../images/clip.gif>"
				' A comma is added only when the list already holds a guid, so three rows give
				' "a,b,c" with no leading or trailing comma.
				If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
				sGuidListString = sGuidListString & listlib.goWGRecordSet("gguid").Value.tostring & ""
             End If

           Case "reqroutline"
             ' CSV gets the raw outline and other show types get it HTML-encoded. On screen the
             ' full encoded text goes in the tooltip and GetBrief shortens the visible part with a
             ' limit of 50.
             If listlib.gsWGShowType = "CSV" Then
               getTdFieldValue = listlib.goWGRecordSet(sFieldValue).Value.tostring
             ElseIf listlib.gsWGShowType <> "" Then
               getTdFieldValue = HtmlEncode(listlib.goWGRecordSet(sFieldValue).Value.tostring)
             Else
               getTdFieldValue = "<font title=""" & HtmlEncode(listlib.goWGRecordSet(sFieldValue).Value.tostring) & """>" & GetBrief(HtmlEncode(Cstr(listlib.goWGRecordSet(sFieldValue).Value.tostring) & ""), 50) & "</font>"
             End If


           Case "chkrcount"
              If listlib.gsWGShowType <> "" Then
                getTdFieldValue = listlib.goWGRecordSet(sFieldValue).Value.tostring
              Else
                ' Both counts link to a detail view that takes the row counter and the row's
                ' gguid; the two links differ in the script function and the tooltip resource.
                getTdFieldValue = "<a href=""javascript:showdetailreqr2(" &  listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.tostring & "');"" "
                getTdFieldValue = getTdFieldValue & "title=""" & getRes("reqr_res","RELATECHKR_tips") & """>" 
                getTdFieldValue = getTdFieldValue & listlib.goWGRecordSet(sFieldValue).Value.tostring & "</a>"
              End If
		   Case "reqrcount"
              If listlib.gsWGShowType <> "" Then
                getTdFieldValue = listlib.goWGRecordSet(sFieldValue).Value.tostring
              Else
                getTdFieldValue = "<a href=""javascript:showdetailreqr3(" &  listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.tostring & "');"" "
                getTdFieldValue = getTdFieldValue & "title=""" & getRes("reqr_res","RELATEREQR_tips") & """>" 
                getTdFieldValue = getTdFieldValue & listlib.goWGRecordSet(sFieldValue).Value.tostring & "</a>"
              End If
           Case   Else
           getTdFieldValue = ""
       End Select
	   
End Function

''' <summary>
''' Renders a checkbox group for the infocode list. It keeps only entries whose r(2) is "Y" in any
''' case and whose label r(1) is non-empty, using r(0) as the value. An optional unnamed leading
''' checkbox carries the ifAll label. Boxes get ids formAction_1, formAction_2 and so on, counting
''' only the kept entries.
''' </summary>
Function DspSysInfoRadio(infocode, ifAll, formAction)
	Dim r, rs, cnt, sRtnString, sChk, sSetVal

	sRtnString = vbCrLf
	rs = getCollList(infocode, "")

	if ifAll <> "" then sRtnString = sRtnString & "<input type=""checkbox"" class='checkbox' name="""">" & ifAll & vbCrLf      '全部口
	cnt = 0

	For Each r In rs
		if UCase(r(2)) = "Y" then
			if r(1) <> "" then
				cnt = cnt + 1
				sRtnString = sRtnString & "<input type=""checkbox"" class='checkbox' name=" & formAction & " id=" & formAction & "_" & cnt & " value=""" & r(0) & """"
				' The current selection comes from the posted form on POST and from the query
				' string otherwise.
				if Request.ServerVariables("REQUEST_METHOD") = "POST" then sChk = Request.Form.Item(formAction) & "" else sChk = Request.QueryString.Item(formAction) & ""
				' Spaces are removed and the list is wrapped in commas so each value matches
				' whole: "A, B" becomes ",A,B,", which contains ",A," but not ",AB,".
				sChk = Replace(sChk, " ", "")
				sSetVal = "," & sChk & ","
				' When the request carries no submit value, every box is checked, so a first visit
				' starts with the full set selected.
				if InStr(sSetVal, "," & r(0) & ",") > 0 or Request.QueryString("submit") = "" then sRtnString = sRtnString & " checked"
				sRtnString = sRtnString & " >"
				sRtnString = sRtnString & "<LABEL for=" & formAction & "_" & cnt & ">" & HtmlEncode(r(1)) & "</LABEL>" & vbCrLf & "&nbsp;&nbsp;"
			end if
		End if
	Next
	DspSysInfoRadio = sRtnString
End Function

End Class
