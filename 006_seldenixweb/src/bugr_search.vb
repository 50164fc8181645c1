' Builds a bug-record search page: it registers the search form's controls, loads the criteria
' from the posted request or from Session, turns them into one WHERE clause, counts and fetches
' the matching bugr rows joined to module, project, version and user names, and binds them to a
' paged grid. The edit helper (editlib) holds the control values and the grid helper (listlib)
' holds search terms, columns and the current record. Controls must be registered before values
' are parsed or restored, searches must be added before the SQL is built, and columns must be
' defined before binding. getTdFieldValue builds the HTML for many cells from listlib's current
' record, and DspSysInfoRadio renders a checkbox group for one code list.
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports seldenix.business
Imports seldenix.common

Public Class bugr_search
    Inherits seldenix.business.bugr


    ''' <summary>
    ''' Untyped public fields are Object. msPGuid is the current project id; it drives the
    ''' permission checks, editor initialisation, the user-defined field controls and the action
    ''' list for each row.
    ''' </summary>
    Public gPguid, gUguid, msPGuid, msUGuid, msPName, sKeyWord, sState, sVGuid, sMGuid, sUGuid
    ''' <summary>
    ''' The same strWhere feeds both the count query and the list query, so mlngTotalRds (the paging
    ''' total) always matches the rows that are fetched. objRst holds the open recordset until the
    ''' grid has been bound.
    ''' </summary>
    Public strSQL, strWhere, strOrderBy, mlngTotalRds, objRst
    ''' <summary>
    ''' Starts as Nothing. VB compares Nothing with "" as equal, so the first gguid appended gets no
    ''' leading comma.
    ''' </summary>
    Public sGuidListString As Object
    ''' <summary>
    ''' When tform is non-empty the page runs as a picker: a selection column is added and each row
    ''' gets a link that returns its id and code.
    ''' </summary>
    Public tform, ttitle, tvalue As Object
    Public listlib As New seldenix.common.GridPage

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Only calls the empty designer initialiser before Page_Load runs.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置初始化页的用户代码
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Runs the whole request in a fixed order: login and permission checks, control setup,
    ''' restoring the criteria, building the query, fetching the data, defining the columns,
    ''' binding, and an optional export.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        Call WriteAspHeader()
        Call LoginCheck()

        ' The login record's gguid identifies the current user.
        msUGuid = getLoginInfo("gguid")
        ' Appending "" turns a missing query value (Nothing) into an empty string, so the
        ' fallbacks below can test against "".
        msPGuid = Request.QueryString("pguid") & ""
        ' Project id fallback chain: the pguid query value, then the last used project, then
        ' curpguid. For example, a request without pguid uses getLastPCd, and only if that is
        ' empty does it use curpguid.
        If msPGuid = "" Then msPGuid = getLastPCd()
        If msPGuid = "" Then msPGuid = Trim(Request.QueryString("curpguid"))
        ' Checks the permission against the resolved project before any data is read.
        Call NoPermEnd(msPGuid, "bugr_ballbrow")
        msPName = getProjValue(msPGuid, "pname")
        ' The form name frmbgadd and the "../" path prefix are used again when the grid is bound,
        ' so the editor and the grid work on the same form.
        Call editlib.WEInit(msPGuid, "frmbgadd", "../")
        bugr_edit_init(msPGuid, getLoginInfo("gguid"), "frmbgadd", "../", Me)


        '	'对待插入或更新的记录进行初始化
        Call editlib.WEResetControlsArray(44)
        ' Each control's first argument is the name later passed to WEGetControlValue, and the
        ' second is its column. The keyword control has no column of its own; its value is
        ' searched across bugrcd and bugroutline.
        Call editlib.WEAddControlExt("bugrcd", "bugrcd", "CODEINPUT", "BUGR", "NVARCHAR", ptALL_CD, "50", False, "width:120px", "colspan=3", True, True, "", "", "", "", "")
        Call editlib.WEAddControlExt("keyword", "", "INPUT", "TEXT", "NVARCHAR", ptWORD, "", False, "width:323px", "colspan=3", True, True, "", "", "", "", "")
        Call editlib.WEAddControlExt("state", "state", "SELECT", "INFO", "NVARCHAR", ptBUGR_CURSTATE, "", False, "width:120px", "colspan=3", True, True, "", "pBUGRSTATE", "", "", "")
        ' The hidden pguid control is registered with msPGuid as its value, and its value later
        ' becomes the project filter on bugr.pguid.
        Call editlib.WEAddControlExt("pguid", "pguid", "HIDDEN", "PROJ", "VARCHAR", getRes("ptest_res", "ptPROJ_NAME"), "", False, "width:120px", "", False, True, msPGuid, "", "", "", "")
        Call editlib.WEAddControlExt("projphase", "projphase", "MULTISELECT", "INFO", "NVARCHAR", ptC_ProjPhase, "", False, "width:120px", "", True, True, "", "PROJPHASE", "", "", "")
        Call editlib.WEAddControlExt("priority", "priority", "MULTISELECT", "INFO", "NVARCHAR", ptALL_PRIORITY, "", False, "width:120px", "", True, True, "", "PRIORITY", "", "", "")
        Call editlib.WEAddControlExt("severity", "severity", "MULTISELECT", "INFO", "NVARCHAR", ptALL_SEVERITY, "", False, "width:120px", "", True, True, "", "SEVERITY", "", "", "")
        Call editlib.WEAddControlExt("vguid", "vguid", "MULTISELECT", "PVER", "VARCHAR", ptVER_VALID, "", False, "width:120px", "", True, True, "", "N", "", "", "")
        Call editlib.WEAddControlExt("mguid", "mguid", "MULTISELECT", "PMOD", "VARCHAR", ptMD_NAME, "", False, "width:120px", "", True, True, "", "", "", "", "")
        Call editlib.WEAddControlExt("testlanguage", "testlanguage", "MULTISELECT", "INFO", "NVARCHAR", ptLANGUAGE_ENVI, "", False, "width:120px", "", True, True, "", "prm_language", "", "", "")
        Call editlib.WEAddControlExt("reshow", "reshow", "MULTISELECT", "INFO", "NVARCHAR", ptSHOW_AGAIN, "", False, "width:120px", "", True, True, "", "pREAPPEAR", "", "", "")
        Call editlib.WEAddControlExt("hardenv", "hardenv", "INPUT", "TEXT", "NVARCHAR", ptHARD_ENVI, "", False, "width:323px", "colspan=3", True, True, "", "", "", "", "")
        Call editlib.WEAddControlExt("softenv", "softenv", "INPUT", "TEXT", "NVARCHAR", ptSOFT_ENVI, "", False, "width:323px", "colspan=3", True, True, "", "", "", "", "")
        Call editlib.WEAddControlExt("bugroutline", "bugroutline", "INPUT", "TEXT", "NVARCHAR", ptOutline, "", False, "width:730px", "colspan=7", True, True, "", "", "", "", "")
        ' The same permission check runs twice and selects "Y" or "N" for the reporter list here
        ' and for the owner list below. Users with the permission get "N", everyone else gets "Y".
        If getPerm(msPGuid, "bugr_ballbrow") Then
            Call editlib.WEAddControlExt("uguid", "uguid", "MULTISELECT", "PMEM", "VARCHAR", ptREPORT_MAN, "", False, "width:120px", "", True, True, "", "N", "", "", "")
        Else
            Call editlib.WEAddControlExt("uguid", "uguid", "MULTISELECT", "PMEM", "VARCHAR", ptREPORT_MAN, "", False, "width:120px", "", True, True, "", "Y", "", "", "")
        End If

        If getPerm(msPGuid, "bugr_ballbrow") Then
            Call editlib.WEAddControlExt("assignto", "assignto", "MULTISELECT", "PMEM", "VARCHAR", getRes("ptest_res", "ptOwner"), "", False, "width:120px", "", True, True, "", "N", "", "", "")
        Else
            Call editlib.WEAddControlExt("assignto", "assignto", "MULTISELECT", "PMEM", "VARCHAR", getRes("ptest_res", "ptOwner"), "", False, "width:120px", "", True, True, "", "Y", "", "", "")
        End If
        Call editlib.WEAddControlExt("finduser", "finduser", "INPUT", "TEXT", "NVARCHAR", ptB_FINDUSER, "", False, "width:120px", "", True, True, "", "", "", "", "")

        ' User-defined field controls for BUGR are inserted at this point in the form. Matching
        ' search terms are added with the same project and the same "BUGR" key.
        Call editlib.WEAddUDFControls(msPGuid, "BUGR", True)

        ' The leading &nbsp; entities only indent the label text.
        Call editlib.WEAddControlExt("bugrcauseuser", "bugrcauseuser", "MULTISELECT", "PMEM", "VARCHAR", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & getRes("mytask_res", "ptMYTSK_CHARGEMAN"), "", False, "width:120px", "", True, True, "", "N", "", "", "")
        Call editlib.WEAddControlExt("vguidchange", "vguidchange", "MULTISELECT", "PVER", "VARCHAR", "&nbsp;&nbsp;&nbsp;" & ptBg_Chtover, "", False, "width:120px", "", True, True, "", "", "", "", "")
        Call editlib.WEAddControlExt("resolvetype", "resolvetype", "MULTISELECT", "INFO", "NVARCHAR", "&nbsp;&nbsp;&nbsp;" & getRes("ptest_res", "ptSolveType"), "", False, "width:120px", "", True, True, "", "pRESOLVETYPE", "", "", "")
        Call editlib.WEAddControlExt("bugrcausestyle", "bugrcausestyle", "MULTISELECT", "INFO", "NVARCHAR", ptBUGR_STYLE, "", False, "width:120px", "", True, True, "", "pBUGSTYLE", "", "", "")
        ' The control names txt_custid and txt_chid differ from their columns. The search terms
        ' read them by control name and filter on custguid and chkrguid.
        Call editlib.WEAddControlExt("txt_custid", "custguid", "USELECT", "CUST", "VARCHAR", getRes("bugr_res", "ptBUGR_CUSTOMER"), "", False, "width:70px", "", True, True, "", "width:120px", "", "", "")
        Call editlib.WEAddControlExt("txt_chid", "chkrguid", "USELECT", "CHKR", "VARCHAR", getRes("bugr_res", "ptBUGR_CHKR"), "", False, "width:70px", "", True, True, "", "width:120px", "", "", "")
        Call editlib.WEAddControlExt("confirm_memo", "checkresult", "INPUT", "TEXT", "NVARCHAR", getRes("ptest_res", "pt_MEMO_CONF"), "", False, "width:323px", "colspan=3", True, True, "", "", "", "", "")
        Call editlib.WEAddControlExt("resolvedesc", "resolvedesc", "INPUT", "TEXT", "NVARCHAR", getRes("ptest_res", "ptSolveSchedule"), "", False, "width:323px;", "colspan=3", True, True, "", "", "", "", "")
        Call editlib.WEAddControlExt("checkuguid", "checkuguid", "MULTISELECT", "PMEM", "VARCHAR", ptBUGR_CONF_MAN, "", False, "width:120px", "", True, True, "", "N", "", "", "")
        Call editlib.WEAddControlExt("workuguid", "workuguid", "MULTISELECT", "PMEM", "VARCHAR", getRes("ptest_res", "ptSolver"), "", False, "width:120px", "", True, True, "", "N", "", "", "")
        Call editlib.WEAddControlExt("closeuguid", "closeuguid", "MULTISELECT", "PMEM", "VARCHAR", getRes("ptest_res", "ptCloser"), "", False, "width:120px", "", True, True, "", "N", "", "", "")

        ' Each TWODATE control holds a date range. A filter is applied only when the control's
        ' flag reads "Y" (checked further down).
        Call editlib.WEAddControlExt("txtdtadd", "bugr.btime", "UCONTROL", "TWODATE", "DATE", ptBUGR_ADDDATE, "", False, "", "colspan=3", True, True, "", "", "", "", "")
        Call editlib.WEAddControlExt("txtdtfind", "finddate", "UCONTROL", "TWODATE", "DATE", ptB_FINDDATE, "", False, "", "colspan=3", True, True, "", "", "", "", "")
        Call editlib.WEAddControlExt("txtdtconfirm", "checktime", "UCONTROL", "TWODATE", "DATE", ptQUE_TIME, "", False, "", "colspan=3", True, True, "", "", "", "", "")
        Call editlib.WEAddControlExt("txtdtvalidate", "worktime", "UCONTROL", "TWODATE", "DATE", getRes("ptest_res", "ptSolveTime"), "", False, "", "colspan=3", True, True, "", "", "", "", "")
        Call editlib.WEAddControlExt("txtdtclose", "closetime", "UCONTROL", "TWODATE", "DATE", getRes("ptest_res", "ptCloseTime"), "", False, "", "colspan=3", True, True, "", "", "", "", "")
        ' These hidden controls carry the picker parameters (tform, ttitle, tvalue) from one
        ' submission to the next.
        Call editlib.WEAddControlExt("tform", "", "HIDDEN", "HIDE", "", "", "", False, "", "", True, True, "", "", "", "", "")
        Call editlib.WEAddControlExt("ttitle", "", "HIDDEN", "HIDE", "", "", "", False, "", "", True, True, "", "", "", "", "")
        Call editlib.WEAddControlExt("tvalue", "", "HIDDEN", "HIDE", "", "", "", False, "", "", True, True, "", "", "", "", "")

        '——从控件中分离出数据填充字符串,并将数据保存到Session中。
        If Request.QueryString("submit") = "Y" Then
            Call editlib.WEParseData()
            Call editlib.WEParseTwoDate()
            Call editlib.WESaveDataToSession()
            Call editlib.WESaveTwoDateToSession()
        Else
            Call editlib.WELoadDataFromSession()
            Call editlib.WELoadTwoDateFromSession()
        End If
        ' Picker parameters in the query string take priority and are copied into the hidden
        ' controls. Without them, the values come back from the hidden controls, which were just
        ' restored.
        If Request.QueryString("tform") & "" <> "" Then
            tform = Request.QueryString("tform")
            ttitle = Request.QueryString("ttitle")
            tvalue = Request.QueryString("tvalue")
            Call editlib.WESetControlValue("tform", 12, tform)
            Call editlib.WESetControlValue("ttitle", 12, ttitle)
            Call editlib.WESetControlValue("tvalue", 12, tvalue)
        Else
            tform = editlib.WEGetControlValue("tform", 12)
            ttitle = editlib.WEGetControlValue("ttitle", 12)
            tvalue = editlib.WEGetControlValue("tvalue", 12)
        End If

        'create wherearrang
        Call listlib.WGInit()
        Call listlib.WGParamParse()
        Call listlib.WGResetSearchArray(54)
        ' Operators follow the control type: multi-selects use instrc or ninstrc, free text uses
        ' nlike, and single ids use text.
        Call listlib.WGAddSearch("bugrcd,bugroutline", "nkeyword", editlib.WEGetControlValue("keyword", 12), "")
        Call listlib.WGAddSearch("bugrcd", "nlike", editlib.WEGetControlValue("bugrcd", 12), "")
        Call listlib.WGAddSearch("state", "instrc", editlib.WEGetControlValue("state", 12), "")
        ' Restricts results to the current project.
        Call listlib.WGAddSearch("bugr.pguid", "text", editlib.WEGetControlValue("pguid", 12), "")
        Call listlib.WGAddSearch("projphase", "ninstrc", editlib.WEGetControlValue("projphase", 12), "")
        Call listlib.WGAddSearch("priority", "ninstrc", editlib.WEGetControlValue("priority", 12), "")
        Call listlib.WGAddSearch("severity", "ninstrc", editlib.WEGetControlValue("severity", 12), "")
        Call listlib.WGAddSearch("vguid", "instrc", editlib.WEGetControlValue("vguid", 12), "")
        Call listlib.WGAddSearch("mguid", "instrc", editlib.WEGetControlValue("mguid", 12), "")
        Call listlib.WGAddSearch("testlanguage", "ninstrc", editlib.WEGetControlValue("testlanguage", 12), "")
        Call listlib.WGAddSearch("reshow", "ninstrc", editlib.WEGetControlValue("reshow", 12), "")
        Call listlib.WGAddSearch("hardenv", "nlike", editlib.WEGetControlValue("hardenv", 12), "")
        Call listlib.WGAddSearch("softenv", "nlike", editlib.WEGetControlValue("softenv", 12), "")
        Call listlib.WGAddSearch("bugroutline", "nlike", editlib.WEGetControlValue("bugroutline", 12), "")
        ' The resulting WHERE clause is also used by the count query, which selects from bugr
        ' alone, so every column named in a search term must exist on bugr.
        Call listlib.WGAddSearch("bugr.uguid", "instrc", editlib.WEGetControlValue("uguid", 12), "")
        Call listlib.WGAddSearch("assignto", "instrc", editlib.WEGetControlValue("assignto", 12), "")
        Call listlib.WGAddSearch("finduser", "nlike", editlib.WEGetControlValue("finduser", 12), "")
        ' User-defined field terms come from the same editlib controls added with
        ' WEAddUDFControls.
        Call listlib.WGAddUDFSearchs(msPGuid, "BUGR", editlib)
        Call listlib.WGAddSearch("bugrcauseuser", "instrc", editlib.WEGetControlValue("bugrcauseuser", 12), "")
        Call listlib.WGAddSearch("vguidchange", "instrc", editlib.WEGetControlValue("vguidchange", 12), "")
        Call listlib.WGAddSearch("resolvetype", "ninstrc", editlib.WEGetControlValue("resolvetype", 12), "")
        Call listlib.WGAddSearch("bugrcausestyle", "ninstrc", editlib.WEGetControlValue("bugrcausestyle", 12), "")
        Call listlib.WGAddSearch("custguid", "text", editlib.WEGetControlValue("txt_custid", 12), "")
        Call listlib.WGAddSearch("chkrguid", "text", editlib.WEGetControlValue("txt_chid", 12), "")
        Call listlib.WGAddSearch("checkresult", "nlike", editlib.WEGetControlValue("confirm_memo", 12), "")
        Call listlib.WGAddSearch("resolvedesc", "nlike", editlib.WEGetControlValue("resolvedesc", 12), "")
        Call listlib.WGAddSearch("checkuguid", "instrc", editlib.WEGetControlValue("checkuguid", 12), "")
        Call listlib.WGAddSearch("workuguid", "instrc", editlib.WEGetControlValue("workuguid", 12), "")
        Call listlib.WGAddSearch("closeuguid", "instrc", editlib.WEGetControlValue("closeuguid", 12), "")

        ' Each date range adds a lower bound from value 12 and an upper bound from value 13 passed
        ' through GetMaxTime. This happens only when flag 16 equals "Y"; otherwise dates typed
        ' into the control are ignored.
        If editlib.WEGetControlValue("txtdtadd", 16) = "Y" Then
            Call listlib.WGAddSearch("bugr.btime", "mindate", editlib.WEGetControlValue("txtdtadd", 12), "")
            Call listlib.WGAddSearch("bugr.btime", "maxdate", GetMaxTime(editlib.WEGetControlValue("txtdtadd", 13)), "")
        End If
        If editlib.WEGetControlValue("txtdtfind", 16) = "Y" Then
            Call listlib.WGAddSearch("finddate", "mindate", editlib.WEGetControlValue("txtdtfind", 12), "")
            Call listlib.WGAddSearch("finddate", "maxdate", GetMaxTime(editlib.WEGetControlValue("txtdtfind", 13)), "")
        End If
        If editlib.WEGetControlValue("txtdtconfirm", 16) = "Y" Then
            Call listlib.WGAddSearch("checktime", "mindate", editlib.WEGetControlValue("txtdtconfirm", 12), "")
            Call listlib.WGAddSearch("checktime", "maxdate", GetMaxTime(editlib.WEGetControlValue("txtdtconfirm", 13)), "")
        End If
        If editlib.WEGetControlValue("txtdtvalidate", 16) = "Y" Then
            Call listlib.WGAddSearch("worktime", "mindate", editlib.WEGetControlValue("txtdtvalidate", 12), "")
            Call listlib.WGAddSearch("worktime", "maxdate", GetMaxTime(editlib.WEGetControlValue("txtdtvalidate", 13)), "")
        End If
        If editlib.WEGetControlValue("txtdtclose", 16) = "Y" Then
            Call listlib.WGAddSearch("closetime", "mindate", editlib.WEGetControlValue("txtdtclose", 12), "")
            Call listlib.WGAddSearch("closetime", "maxdate", GetMaxTime(editlib.WEGetControlValue("txtdtclose", 13)), "")
        End If

        '生成查询语句、获取记录
        strWhere = listlib.WGBuildSearchSQL(strWhere)
        ' Newest bugs come first unless the grid's sort parameters give another order.
        strOrderBy = listlib.WGBuildOrderBySQL("bugr.btime desc", "")
        ' Counting gguid over the same condition gives the total used for paging.
        strSQL = "select count(gguid) from bugr "
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
        mlngTotalRds = getSQLCount2("", strSQL)

        ' The lock, pause and attachfiles0 columns are not shown directly. getTdFieldValue needs
        ' them for the state image, the row action list and the attachment icon.
        strSQL = "SELECT bugr.gguid, bugr.bugrcd, bugr.bugroutline, bugr.state, bugr.btime,bugr.attachfiles0,"
        strSQL = strSQL & "bugr.projphase, bugr.testlanguage, bugr.reshow, bugr.hardenv, bugr.softenv,"
        strSQL = strSQL & "bugr.bugrdesc, bugr.finduser, bugr.finddate, bugr.custguid, bugr.chkrguid,"
        strSQL = strSQL & "bugr.checkresult, bugr.checkuguid, bugr.checktime, bugr.willdate, bugr.bugrcauseuser,"
        strSQL = strSQL & "bugr.bugrcausestyle, bugr.resolvetype, bugr.workuguid, bugr.worktime, bugr.closeuguid,"
        strSQL = strSQL & "bugr.closetime, bugr.resolvedesc, bugr.vguidchange,bugr.pguid,"
        strSQL = strSQL & " bugr.udf1,bugr.udf2,bugr.udf3,bugr.udf4,bugr.udf5,bugr.udf6,bugr.udf7,bugr.udf8,"
        strSQL = strSQL & " bugr.severity, bugr.priority, sys_project.pname, sys_pver.pvname, sys_pmodule.pmname,"
        strSQL = strSQL & " bugr.lockuguid, bugr.locktime, bugr.pausestate, bugr.pauseuguid,bugr.pausetime,"
        strSQL = strSQL & " bugr.bugrtp, sys_user.uname "

        ' Correlated subqueries count, for each bug, the chkr and reqr rows that point to it
        ' through bugrguid. The grid shows these counts as links.
        strSQL = strSQL & " ,(SELECT COUNT(chkr.gguid)  FROM chkr WHERE chkr.bugrguid = bugr.gguid) AS chkrcount"
        strSQL = strSQL & " ,(SELECT COUNT(reqr.gguid)  FROM reqr WHERE reqr.bugrguid = bugr.gguid) AS reqrcount"

        ' Each LEFT JOIN is nested in parentheses. LEFT keeps bugs that have no module, project,
        ' version or assignee, and the matching pmname, pname, pvname or uname is then null.
        strSQL = strSQL & " FROM ((((bugr LEFT JOIN sys_pmodule ON bugr.mguid = sys_pmodule.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_project ON bugr.pguid = sys_project.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_pver ON bugr.vguid = sys_pver.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_user ON bugr.assignto = sys_user.gguid)"

        strSQL = strSQL
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
        If strOrderBy <> "" Then strSQL = strSQL & " order by " & strOrderBy
        ' A non-zero result from OpenDbRst means the query failed; a localised error is written
        ' and the response stops.
        If OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        '显示记录列表
        If listlib.gsWGShowType = "" Then
            Call listlib.WGResetColumnArray(12)
        Else
            Call listlib.WGResetColumnArray(41)
        End If

        ' Columns of type "callb" are among the keys getTdFieldValue renders. Columns such as
        ' pvname and uname show the joined value.
        Call listlib.WGAddColumn("state", "callb", "bugr.state", ptBUGR_CURSTATE, "5%", "center", "noWrap")
        Call listlib.WGAddColumn("bugrcd", "callb", "bugr.bugrcd", ptBUGR_CODE, "10%", "center", "noWrap")
        Call listlib.WGAddColumn("bugroutline", "callb", "bugr.bugroutline", ptOutline, "30%", "left", "")
        Call listlib.WGAddColumn("pvname", "", "sys_pver.pvname", ptVER_VALID, "10%", "center", "noWrap")
        Call listlib.WGAddColumn("pmname", "", "sys_pmodule.pmname", ptMD_NAME, "10%", "center", "noWrap")
        Call listlib.WGAddColumn("priority", "info:PRIORITY", "bugr.priority", getRes("ptest_res", "ptALL_PRIORITY"), "10%", "center", "noWrap")
        Call listlib.WGAddColumn("chkrcount", "callb", "chkrcount", getRes("reqr_res", "RELATECHKR"), "5%", "center", "noWrap")
        Call listlib.WGAddColumn("reqrcount", "callb", "reqrcount", getRes("reqr_res", "RELATEREQR"), "5%", "center", "noWrap")
        Call listlib.WGAddColumn("uname", "", "sys_user.uname", getRes("ptest_res", "ptOwner"), "5%", "center", "noWrap")
        Call listlib.WGAddColumn("willdate", "callb", "bugr.willdate", getRes("mytask_res", "ptMYTSK_PREDATE"), "5%", "center", "noWrap")
        Call listlib.WGAddColumn("closetime", "callb", "bugr.closetime", getRes("ptest_res", "ptCloseTime"), "5%", "center", "noWrap")
        ' The selection column exists only in picker mode.
        If tform <> "" Then
            Call listlib.WGAddColumn("selection", "callb", "", getRes("reqr_res", "ptSEL"), "10%", "center", "noWrap")
        End If

        '追加列
        If listlib.gsWGShowType <> "" Then
            Call listlib.WGAddColumn("projphase", "info:PROJPHASE", "bugr.projphase", ptC_ProjPhase, "5%", "center", "noWrap")
            Call listlib.WGAddColumn2("testlanguage", "info:prm_language", "bugr.testlanguage", ptLANGUAGE_ENVI, "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("severity", "info:SEVERITY", "bugr.severity", getRes("ptest_res", "ptALL_SEVERITY"), "10%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("reshow", "info:pREAPPEAR", "bugr.reshow", ptSHOW_AGAIN, "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("hardenv", "", "bugr.hardenv", ptHARD_ENVI, "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("softenv", "", "bugr.softenv", ptSOFT_ENVI, "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("bugrdesc", "decode", "bugr.bugrdesc", ptERROR, "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("finduser", "", "bugr.finduser", ptB_FINDUSER, "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("finddate", "callb", "bugr.finddate", ptB_FINDDATE, "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("custguid", "cust", "bugr.custguid", getRes("bugr_res", "ptBUGR_CUSTOMER"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("chkrguid", "chkr", "bugr.chkrguid", getRes("bugr_res", "ptBUGR_CHKR"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("checkresult", "", "bugr.checkresult", getRes("ptest_res", "pt_MEMO_CONF"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("checkuguid", "user", "bugr.checkuguid", ptBUGR_CONF_MAN, "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("checktime", "callb", "bugr.checktime", ptQUE_TIME, "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("willdate", "callb", "bugr.willdate", getRes("mytask_res", "ptMYTSK_PREDATE"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("bugrcauseuser", "user", "bugr.bugrcauseuser", getRes("mytask_res", "ptMYTSK_CHARGEMAN"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("bugrcausestyle", "info:pBUGSTYLE", "bugr.bugrcausestyle", ptBUGR_STYLE, "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("resolvetype", "info:pRESOLVETYPE", "bugr.resolvetype", getRes("ptest_res", "ptSolveType"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("workuguid", "user", "bugr.workuguid", getRes("ptest_res", "ptSolver"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("worktime", "callb", "bugr.worktime", getRes("ptest_res", "ptSolveTime"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("closeuguid", "user", "bugr.closeuguid", getRes("ptest_res", "ptCloser"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("btime", "callb", "bugr.btime", ptBUGR_ADDDATE, "10%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("resolvedesc", "", "bugr.resolvedesc", getRes("ptest_res", "ptSolveSchedule"), "5%", "center", "noWrap", "N")
            Call listlib.WGAddColumn2("vguidchange", "pver", "bugr.vguidchange", ptBg_Chtover, "5%", "center", "noWrap", "N")
            Call listlib.WGAddUDFColumns(msPGuid, "bugr", "BUGR", "N")
        End If
        ' Passes the recordset, the total count for paging and this page instance to the grid.
        Call listlib.WGBindRecordSet(objRst, "objRst", "frmbgadd", "../", mlngTotalRds, Me)
        ' The page's reference is released once the grid has been bound.
        objRst = Nothing
        ' When WGExport returns True, the response is ended so the normal page markup is not sent
        ' after the exported output.
        If listlib.WGExport(False) Then Response.End()

    End Sub

    '###### 显示指定页的记录内容开始
    Public Function getTdFieldValue(ByVal aField)                                   '外部单元格的显示值
        ' aField(0) is the column key. Values come from listlib's current record, and the result
        ' is an HTML string; any key not handled here returns "". rtnHtml starts as Nothing, and
        ' concatenating Nothing with a string yields the string, so the branches that use & start
        ' cleanly.
        Dim rtnHtml As Object
        Dim tmpState As Integer = 208
        Select Case aField(0)
            ' These three dates always use the FmtTime100 format, in both views.
            Case "finddate", "checktime", "worktime"
                rtnHtml = FmtTime100(listlib.goWGRecordSet(aField(0)).Value.ToString)
            ' The gguid and bugrcd sit inside single-quoted script strings within a double-quoted
            ' onclick, so both go through JsAttrStr before they are embedded.
            Case "selection"
                rtnHtml = rtnHtml & "<a href=# onclick=""SetRtnVal('" & JsAttrStr(listlib.goWGRecordSet("gguid").Value.ToString) & _
                "','" & JsAttrStr(listlib.goWGRecordSet("bugrcd").Value.ToString) & "')""> "
                rtnHtml = rtnHtml & getRes("reqr_res", "ptSEL") & "</a>"
            ' btime, willdate and closetime use FmtTime100 in the extended view and FmtTime2 in
            ' the normal view.
            Case "btime"
                If listlib.gsWGShowType <> "" Then
                    rtnHtml = rtnHtml & FmtTime100(listlib.goWGRecordSet("btime").Value.ToString)
                Else
                    rtnHtml = rtnHtml & FmtTime2(listlib.goWGRecordSet("btime").Value.ToString)
                End If
            Case "willdate"
                If listlib.gsWGShowType <> "" Then
                    rtnHtml = rtnHtml & FmtTime100(listlib.goWGRecordSet("willdate").Value.ToString)
                Else
                    rtnHtml = rtnHtml & FmtTime2(listlib.goWGRecordSet("willdate").Value.ToString)
                End If
            Case "closetime"
                If listlib.gsWGShowType <> "" Then
                    rtnHtml = rtnHtml & FmtTime100(listlib.goWGRecordSet("closetime").Value.ToString)
                Else
                    rtnHtml = rtnHtml & FmtTime2(listlib.goWGRecordSet("closetime").Value.ToString)
                End If
            ' The extended view gets plain code-list text for the state. The normal view gets an
            ' image built from the state together with the lock and pause fields.
            Case "state"
                If listlib.gsWGShowType <> "" Then
                    rtnHtml = getCollInfo("PBUGRSTATE", listlib.goWGRecordSet(aField(0)).Value.ToString, "")
                Else
                    rtnHtml = getStateImgHtml("PBUGRSTATE", listlib.goWGRecordSet(aField(0)).Value.ToString, listlib.goWGRecordSet("lockuguid").Value.ToString, listlib.goWGRecordSet("locktime").Value.ToString, listlib.goWGRecordSet("pausestate").Value.ToString, listlib.goWGRecordSet("pauseuguid").Value.ToString, listlib.goWGRecordSet("pausetime").Value.ToString)
                End If
            ' The extended view shows the encoded code only. The normal view builds a detail link
            ' keyed by the row counter giWGTRCount and a context-menu event whose actions come
            ' from the workflow action list for this row's state, pause and lock values.
            Case "bugrcd"
                If listlib.gsWGShowType <> "" Then
                    rtnHtml = HtmlEncode(listlib.goWGRecordSet(aField(0)).Value.ToString)
                Else
                    Dim myActionList As String
                    myActionList = wkslib.WKSGetActionList(msPGuid, "", listlib.goWGRecordSet("gguid").Value.ToString, listlib.goWGRecordSet("state").Value.ToString, listlib.goWGRecordSet("pausestate").Value.ToString, listlib.goWGRecordSet("pauseuguid").Value.ToString, listlib.goWGRecordSet("lockuguid").Value.ToString, False)
                    rtnHtml = "<a href=""javascript:showdetailbugr(" & listlib.giWGTRCount & ", '" & listlib.goWGRecordSet("gguid").Value.ToString & "');"""
                    rtnHtml = rtnHtml & writeOnContextEvent(listlib.giWGTRCount, "bugr", listlib.goWGRecordSet("gguid").Value.ToString, listlib.goWGRecordSet("state").Value.ToString, tmpState, myActionList) & " alt=""" & ptMsgViewDetail & """>"
                    rtnHtml = rtnHtml & HtmlEncode(listlib.goWGRecordSet(aField(0)).Value.ToString) & "</a>"
                    ' A clip icon marks rows whose attachfiles0 value is greater than zero.
                    If listlib.goWGRecordSet("attachfiles0").Value > 0 Then
                        rtnHtml = rtnHtml & "<img src=../images/clip.gif>"
                    End If
                    ' Collects the gguid of each row rendered in the normal view. For example,
                    ' rows a then b give "a" and then "a,b".
                    If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
                    sGuidListString = sGuidListString & listlib.goWGRecordSet("gguid").Value.ToString & ""
                End If
            ' The normal view shows the encoded outline cut by GetBrief at 50, with the full
            ' encoded text in the title tooltip.
            Case "bugroutline"
                If listlib.gsWGShowType <> "" Then
                    rtnHtml = HtmlEncode(listlib.goWGRecordSet(aField(0)).Value.ToString)
                Else
                    rtnHtml = "<font title=""" & HtmlEncode(listlib.goWGRecordSet(aField(0)).Value.ToString) & """>" & GetBrief(HtmlEncode(listlib.goWGRecordSet(aField(0)).Value.ToString & ""), 50) & "</font>"
                End If
            ' The chkr and reqr counts link to showdetailbugr2 and showdetailbugr3 with the row
            ' counter and gguid. The extended view shows the bare number.
            Case "chkrcount"
                If listlib.gsWGShowType <> "" Then
                    rtnHtml = listlib.goWGRecordSet(aField(0)).Value.ToString
                Else
                    rtnHtml = "<a href=""javascript:showdetailbugr2(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.ToString & "');"" "
                    rtnHtml = rtnHtml & "title=""" & getRes("reqr_res", "RELATECHKR_tips") & """>"
                    rtnHtml = rtnHtml & listlib.goWGRecordSet(aField(0)).Value.ToString & "</a>"
                End If
            Case "reqrcount"
                If listlib.gsWGShowType <> "" Then
                    rtnHtml = listlib.goWGRecordSet(aField(0)).Value.ToString
                Else
                    rtnHtml = "<a href=""javascript:showdetailbugr3(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.ToString & "');"" "
                    rtnHtml = rtnHtml & "title=""" & getRes("reqr_res", "RELATEREQR_tips") & """>"
                    rtnHtml = rtnHtml & listlib.goWGRecordSet(aField(0)).Value.ToString & "</a>"
                End If
            Case Else
                rtnHtml = ""
        End Select

        getTdFieldValue = rtnHtml
    End Function

    ' Makes a value safe inside a single-quoted script string within a double-quoted attribute.
    Private Function JsAttrStr(ByVal s As String) As String
        ' Backslashes are escaped first so the backslashes added by later replacements are not
        ' doubled. For example, a'b becomes a\'b; doing this step last would turn it into a\\'b
        ' and end the string early.
        s = Replace(s, "\", "\\")
        s = Replace(s, "'", "\'")
        ' Double quotes, ampersands and angle brackets become \x escapes so they cannot close the
        ' onclick attribute or start HTML. Carriage returns and line feeds become \r and \n
        ' because a script string literal cannot span lines.
        s = Replace(s, """", "\x22")
        s = Replace(s, "&", "\x26")
        s = Replace(s, "<", "\x3C")
        s = Replace(s, ">", "\x3E")
        s = Replace(s, vbCr, "\r")
        s = Replace(s, vbLf, "\n")
        Return s
    End Function
    '###### 显示指定页的记录内容结束

    '###### 系统代码及值是横向表格、带全部选项的开始
    Public Function DspSysInfoRadio(ByVal infocode, ByVal ifAll, ByVal formAction)
        ' Builds one checkbox per code-list entry whose flag, item 2, is "Y" (case-insensitive)
        ' and whose label, item 1, is non-empty. Each box has value item 0, the name formAction
        ' and the id formAction_n, with n counting only the entries shown. When ifAll is
        ' non-empty, one extra checkbox with that text comes first.
        Dim sysInfo, infoList, infoIndex
        Dim rtnHtml As Object = vbCrLf
        Dim selValue
        infoList = getCollList(infocode, "")
        If ifAll <> "" Then
            rtnHtml = rtnHtml & "<input type=""checkbox"" class='checkbox' name="""">" & ifAll & vbCrLf
        End If
        infoIndex = 0
        For Each sysInfo In infoList
            If UCase(sysInfo(2)) = "Y" Then
                If sysInfo(1) <> "" Then
                    infoIndex = infoIndex + 1
                    rtnHtml = rtnHtml & "<input type=""checkbox"" class='checkbox' name=" & formAction & " id=" & formAction & "_" & infoIndex & " value=""" & sysInfo(0) & """"
                    ' The current selection is read from the posted form on POST and from the
                    ' query string otherwise.
                    If Request.ServerVariables("REQUEST_METHOD") = "POST" Then
                        selValue = Request.Form(formAction) & ""
                    Else
                        selValue = Request.QueryString(formAction) & ""
                    End If
                    ' Spaces are removed and the list is wrapped in commas so only whole values
                    ' match. For example, "1, 12" becomes ",1,12,", which contains ",12," but not
                    ' ",2,", so value 2 stays unchecked.
                    selValue = Replace(selValue, " ", "")
                    ' Every box is checked when the query string has no submit value, so a first
                    ' visit starts with all values selected.
                    If InStr("," & selValue & ",", "," & sysInfo(0) & ",") > 0 Or Request.QueryString("submit") = "" Then
                        rtnHtml = rtnHtml & " checked"
                    End If
                    rtnHtml = rtnHtml & " >"
                    ' The label's for attribute matches the checkbox id, so clicking the text
                    ' toggles that box.
                    rtnHtml = rtnHtml & "<LABEL for=" & formAction & "_" & infoIndex & ">" & HtmlEncode(sysInfo(1)) & "</LABEL>" & vbCrLf & "&nbsp;&nbsp;"
                End If
            End If
        Next
        DspSysInfoRadio = rtnHtml
    End Function
    '###### 系统代码及值是横向表格、带全部选项的结束
End Class
