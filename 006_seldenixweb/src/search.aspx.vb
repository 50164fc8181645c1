' Builds the search-and-list page for chkr records. Page_Load creates the filter controls in
' editlib, then fills them either from a submitted request (saving them to session) or from
' session for paging and sorting requests. It turns each control value into a condition in
' listlib, counts the matches, opens the joined recordset and defines the grid columns. The page
' then passes itself to the grid, and the grid's "callb" columns are the ones getTdFieldValue
' formats. Popup selection mode is carried by tform, ttitle and tvalue, and adds a selection
' column that returns a row's id and code to the opener.
Imports seldenix.common.edit
Imports seldenix.common.utils
Imports seldenix.common.list
Imports seldenix.common.db

''' <summary>
''' Page state lives in untyped public fields so that Page_Load can set it before the grid calls
''' back into getTdFieldValue during binding.
''' </summary>
Public Class chkr_search
    Inherits seldenix.business.CheckFormSetup
    ''' <summary>
    ''' msPGuid holds the project id resolved in Page_Load; every permission check, UDF lookup and
    ''' the project filter use this value.
    ''' </summary>
    Public msPGuid, msUGuid, msPName
    Public sKeyWord, sState
    Public sVGuid, sMGuid, sUGuid
    Public strSQL, strWhere, strOrderBy
    ''' <summary>
    ''' mlngTotalRds is the unpaged match count handed to the grid. objRst holds the result set only
    ''' until it has been bound.
    ''' </summary>
    Public mlngTotalRds, objRst
    ''' <summary>
    ''' getTdFieldValue grows this comma-separated list of row gguids in display mode, one entry for
    ''' each rendered chkrcd cell.
    ''' </summary>
    Public sGuidListString
    ''' <summary>
    ''' tform, ttitle and tvalue hold the popup target. tform is non-empty only in popup mode, and
    ''' that adds the selection column.
    ''' </summary>
    Public tform
    Public ttitle
    Public tvalue

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub
    ''' <summary>
    ''' The grid helper is created for each page instance; WGInit must run on it before any search
    ''' or column is added.
    ''' </summary>
    Public listlib As New common.GridPage
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        WriteAspHeader()       '添加输出asp头信息
        ' The login check runs before getLoginInfo so the user id read next belongs to an
        ' authenticated session.
        LoginCheck()

        msUGuid = getLoginInfo("gguid")
        ' The project id comes from the pguid query parameter first, then from the project stored
        ' in session, and last from curpguid. A later source is tried only while the id is still
        ' empty.
        msPGuid = Request.QueryString("pguid") & ""
        If msPGuid = "" Then
            '优先取上次已经保存在session中的工程id
            msPGuid = getLastPCd()
        End If

        If msPGuid = "" Then
            msPGuid = Trim(Request.QueryString("curpguid"))
        End If
        ' The chkr_callbrow permission is checked for the resolved project before any control or
        ' query is built.
        NoPermEnd(msPGuid, "chkr_callbrow")

        msPName = getProjValue(msPGuid, "pname")

        ' The form name "frmchadd" and the "../" path given here must match the ones passed to
        ' WGBindRecordSet later, because both helpers render into the same form.
        editlib.WEInit(msPGuid, "frmchadd", "../")
        chkr_edit_init(getLastPCd(), getLoginInfo("gguid"), "frmchadd", "../", Me)

        '初始化要转换成控件的数组大小
        editlib.WEResetControlsArray(34)
        '此段为添加查询选择域的代码 (总数，标签，表 [.字段 ]，字段类型，取值表达式，缺省值，是否必须，dom宽度属性)
        editlib.WEAddControlExt("chkrcd", "chkrcd", _
                     "CODEINPUT", "CHKR", "NVARCHAR", ptALL_CD(), "50", False, "width:120px", "colspan=3", True)
        ' The keyword control has no field binding; its value feeds a combined search over code
        ' and outline further down.
        editlib.WEAddControlExt("keyword", "", _
                 "INPUT", "TEXT", "NVARCHAR", ptSCHWord(), "", False, "width:323px", "colspan=3", True)
        editlib.WEAddControlExt("state", "state", _
                     "SELECT", "INFO", "NVARCHAR", ptCHKR_CURSTATE(), "", False, "width:120px", "colspan=3", True, , , "pCHKRSTATE", "")
        ' This hidden control defaults to msPGuid and later becomes an exact "text" condition on
        ' chkr.pguid, which keeps results inside the current project.
        editlib.WEAddControlExt("pguid", "pguid", _
                     "HIDDEN", "PROJ", "VARCHAR", getRes("ptest_res", "ptPROJ_NAME"), "", False, "width:120px", "", False, , msPGuid)
        editlib.WEAddControlExt("projphase", "projphase", _
                     "MULTISELECT", "INFO", "NVARCHAR", ptC_ProjPhase(), "", False, "width:120px", "", True, True, , "PROJPHASE", "")
        editlib.WEAddControlExt("priority", "priority", _
                     "MULTISELECT", "INFO", "NVARCHAR", ptALL_PRIORITY(), "", False, "width:120px", "", True, True, , "PRIORITY", "")
        editlib.WEAddControlExt("severity", "severity", _
                     "MULTISELECT", "INFO", "NVARCHAR", ptALL_SEVERITY(), "", False, "width:120px", "", True, True, , "SEVERITY", "")
        editlib.WEAddControlExt("vguid", "vguid", _
                     "MULTISELECT", "PVER", "VARCHAR", ptVER_VALID(), "", False, "width:120px", "", True, True, , "N", "")
        editlib.WEAddControlExt("mguid", "mguid", _
                     "MULTISELECT", "PMOD", "VARCHAR", ptMD_NAME(), "", False, "width:120px", "", True, True, , "")
        editlib.WEAddControlExt("testenv", "testenv", _
                     "INPUT", "TEXT", "NVARCHAR", ptCHKR_ENVI(), "", False, "width:323px", "colspan=3", True)

        editlib.WEAddControlExt("chkroutline", "chkroutline", _
                     "INPUT", "TEXT", "NVARCHAR", ptCHKR_FUN_DESC(), "", False, "width:323px", "colspan=3", True)
        editlib.WEAddControlExt("chkrexpectation", "chkrexpectation", _
                     "INPUT", "TEXT", "NVARCHAR", ptCHKR_RESULT(), "", False, "width:323px", "colspan=3", True)

        ' The two branches differ only in the "N" or "Y" argument, chosen by whether the user has
        ' chkr_callbrow on this project. The same choice is repeated for assignto.
        If getPerm(msPGuid, "chkr_callbrow") Then
            editlib.WEAddControlExt("uguid", "uguid", _
                        "MULTISELECT", "PMEM", "VARCHAR", ptCHKR_ADD_MAN(), "", False, "width:120px", "", True, True, , "N", "")
        Else
            editlib.WEAddControlExt("uguid", "uguid", _
                      "MULTISELECT", "PMEM", "VARCHAR", ptCHKR_ADD_MAN(), "", False, "width:120px", "", True, True, , "Y", "")
        End If

        If getPerm(msPGuid, "chkr_callbrow") Then
            editlib.WEAddControlExt("assignto", "assignto", _
                        "MULTISELECT", "PMEM", "VARCHAR", getRes("ptest_res", "ptOwner"), "", False, "width:120px", "", True, True, , "N", "")
        Else
            editlib.WEAddControlExt("assignto", "assignto", _
                      "MULTISELECT", "PMEM", "VARCHAR", getRes("ptest_res", "ptOwner"), "", False, "width:120px", "", True, True, , "Y", "")
        End If

        ' The UDF controls added here for type CHKR are read back by WGAddUDFSearchs, so both
        ' calls must use the same project and type.
        editlib.WEAddUDFControls(msPGuid, "CHKR", True)

        ' The control name differs from the column name: txt_reqrid edits reqrguid, and txt_bugid
        ' edits bugrguid. The search lines below use the control name to read and the column name
        ' to filter.
        editlib.WEAddControlExt("txt_reqrid", "reqrguid", "USELECT", "REQR", "VARCHAR", _
                        "&nbsp;&nbsp;" & getRes("chkr_res", "ptCHKR_DEMID"), , False, "width:70px", , True, True, , "width:120px")
        editlib.WEAddControlExt("txt_bugid", "bugrguid", "USELECT", "BUGR", "VARCHAR", _
                        "&nbsp;&nbsp;" & getRes("chkr_res", "ptCHKR_BUGID"), , False, "width:70px", , True, True, , "width:120px")


        editlib.WEAddControlExt("checkresult", "checkresult", "INPUT", "TEXT", "NVARCHAR", _
                     "&nbsp;&nbsp;&nbsp;&nbsp;" & getRes("ptest_res", "pt_MEMO_CONF"), , False, "width:323px", "colspan=3")


        editlib.WEAddControlExt("vguidchange", "vguidchange", _
                     "MULTISELECT", "PVER", "VARCHAR", ptCHANGEVER(), "", False, "width:120px", "", True, True, , "", "")
        editlib.WEAddControlExt("checkuguid", "checkuguid", _
                     "MULTISELECT", "PMEM", "VARCHAR", ptCHKR_CONF_MAN(), "", False, "width:120px", "", True, True, , "N", "")
        editlib.WEAddControlExt("closeuguid", "closeuguid", _
                     "MULTISELECT", "PMEM", "VARCHAR", getRes("ptest_res", "ptCloser"), "", False, "width:120px", "", True, True, , "N", "")
        ' TWODATE controls keep several values under index numbers. Below, index 16 is read as a
        ' "Y" flag that enables the range, 12 as the start and 13 as the end.
        editlib.WEAddControlExt("txtdtadd", "chkr.btime", "UCONTROL", "TWODATE", "DATE", ptCHKR_ADDDATE(), , False, "", "colspan=3")
        editlib.WEAddControlExt("txtdtconfirm", "checktime", "UCONTROL", "TWODATE", "DATE", ptDTCONF(), , False, "", "colspan=3")
        editlib.WEAddControlExt("txtdtclose", "closetime", "UCONTROL", "TWODATE", "DATE", getRes("ptest_res", "ptCloseTime"), , False, "", "colspan=3")

        ' These hidden controls give the popup parameters a place in editlib, so they can be read
        ' back on requests that do not repeat them in the query string.
        editlib.WEAddControlExt("tform", "", "HIDDEN", "HIDE", "", "", "", , "", "", True, True)
        editlib.WEAddControlExt("ttitle", "", "HIDDEN", "HIDE", "", "", "", , "", "", True, True)
        editlib.WEAddControlExt("tvalue", "", "HIDDEN", "HIDE", "", "", "", , "", "", True, True)

        '根据submit的参数的不同，来进行编辑条件对象的初始化
        '如果提交的话，从客户端获取参数值，并将参数值保存入session变量中
        '如果不是提交，由于其它分页，排序等动作，需要从session变量中获取参数值
        If Request.QueryString("submit") = "Y" Then
            editlib.WEParseData()
            editlib.WEParseTwoDate()
            editlib.WESaveDataToSession()
            editlib.WESaveTwoDateToSession()
        Else
            editlib.WELoadDataFromSession()
            editlib.WELoadTwoDateFromSession()
        End If
        '弹出查询的特殊处理(通知对象-发件人多值的显示，后面的序号不一样)=============
        If Request.QueryString("tform") & "" <> "" Then
            ' Popup parameters in the query string win and are written into the hidden controls.
            ' Otherwise they come back from those controls, which were just filled from the
            ' request or from session.
            tform = Request.QueryString("tform")
            ttitle = Request.QueryString("ttitle")
            tvalue = Request.QueryString("tvalue")

            editlib.WESetControlValue("tform", 12, tform) '将要查询的字段
            editlib.WESetControlValue("ttitle", 12, ttitle) '将要查询的字段
            editlib.WESetControlValue("tvalue", 12, tvalue) '将要查询的字段
        Else
            tform = editlib.WEGetControlValue("tform", 12)
            ttitle = editlib.WEGetControlValue("ttitle", 12)
            tvalue = editlib.WEGetControlValue("tvalue", 12)
        End If
        '============================================================================

        '初始化列表对象
        listlib.WGInit()
        ' Grid parameters are parsed before the search and column arrays are filled.
        listlib.WGParamParse()

        '生成查询的SQL语句的where部分
        listlib.WGResetSearchArray(42)
        ' One keyword is matched against both chkrcd and chkroutline with the "nkeyword" operator,
        ' inside a single search entry.
        listlib.WGAddSearch("chkrcd,chkroutline", "nkeyword", editlib.WEGetControlValue("keyword", 12))
        listlib.WGAddSearch("chkrcd", "nlike", editlib.WEGetControlValue("chkrcd", 12))
        listlib.WGAddSearch("state", "instrc", editlib.WEGetControlValue("state", 12))
        ' The project column is qualified with chkr. so the shared where text stays unambiguous
        ' once the joined tables are added to the main query.
        listlib.WGAddSearch("chkr.pguid", "text", editlib.WEGetControlValue("pguid", 12))
        listlib.WGAddSearch("projphase", "ninstrc", editlib.WEGetControlValue("projphase", 12))
        listlib.WGAddSearch("priority", "ninstrc", editlib.WEGetControlValue("priority", 12))
        listlib.WGAddSearch("severity", "ninstrc", editlib.WEGetControlValue("severity", 12))
        listlib.WGAddSearch("vguid", "instrc", editlib.WEGetControlValue("vguid", 12))
        listlib.WGAddSearch("mguid", "ninstrc", editlib.WEGetControlValue("mguid", 12))
        listlib.WGAddSearch("testenv", "ntext", editlib.WEGetControlValue("testenv", 12))
        listlib.WGAddSearch("chkroutline", "nlike", editlib.WEGetControlValue("chkroutline", 12))
        listlib.WGAddSearch("chkrexpectation", "nlike", editlib.WEGetControlValue("chkrexpectation", 12))

        ' Submitter and assignee filters both use "instrc" over multiselect values. The UDF
        ' searches are added between them and the version-change filter.
        listlib.WGAddSearch("chkr.uguid", "instrc", editlib.WEGetControlValue("uguid", 12))
        listlib.WGAddSearch("assignto", "instrc", editlib.WEGetControlValue("assignto", 12))
        listlib.WGAddUDFSearchs(msPGuid, "CHKR", editlib)
        listlib.WGAddSearch("vguidchange", "instrc", editlib.WEGetControlValue("vguidchange", 12))
        listlib.WGAddSearch("reqrguid", "text", editlib.WEGetControlValue("txt_reqrid", 12))
        listlib.WGAddSearch("bugrguid", "text", editlib.WEGetControlValue("txt_bugid", 12))

        listlib.WGAddSearch("checkresult", "nlike", editlib.WEGetControlValue("checkresult", 12))
        listlib.WGAddSearch("checkuguid", "instrc", editlib.WEGetControlValue("checkuguid", 12))
        listlib.WGAddSearch("closeuguid", "instrc", editlib.WEGetControlValue("closeuguid", 12))

        ' A date range is added only when the control's index-16 flag is "Y". The upper bound goes
        ' through GetMaxTime and becomes a "maxdate" condition.
        If editlib.WEGetControlValue("txtdtadd", 16) = "Y" Then
            listlib.WGAddSearch("chkr.btime", "mindate", editlib.WEGetControlValue("txtdtadd", 12))
            listlib.WGAddSearch("chkr.btime", "maxdate", GetMaxTime(editlib.WEGetControlValue("txtdtadd", 13)))
        End If
        If editlib.WEGetControlValue("txtdtconfirm", 16) = "Y" Then
            listlib.WGAddSearch("checktime", "mindate", editlib.WEGetControlValue("txtdtconfirm", 12))
            listlib.WGAddSearch("checktime", "maxdate", GetMaxTime(editlib.WEGetControlValue("txtdtconfirm", 13)))
        End If
        If editlib.WEGetControlValue("txtdtclose", 16) = "Y" Then
            listlib.WGAddSearch("closetime", "mindate", editlib.WEGetControlValue("txtdtclose", 12))
            listlib.WGAddSearch("closetime", "maxdate", GetMaxTime(editlib.WEGetControlValue("txtdtclose", 13)))
        End If

        ' strWhere has not been set earlier in Page_Load, so the where text comes only from the
        ' conditions added above.
        strWhere = listlib.WGBuildSearchSQL(strWhere)
        ' "chkr.btime desc" is passed as the default ordering to WGBuildOrderBySQL.
        strOrderBy = listlib.WGBuildOrderBySQL("chkr.btime desc")

        ' The count uses the same where text on chkr alone, so every condition must name columns
        ' that resolve without the joins below.
        strSQL = "select count(gguid) from chkr "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        ' The total is counted separately from the row query, and the grid uses it for paging.
        mlngTotalRds = getSQLCount2("", strSQL)

        strSQL = "SELECT chkr.gguid, chkr.chkrcd, chkr.chkroutline, chkr.state, chkr.btime,chkr.attachfiles0,"
        strSQL = strSQL & " chkr.projphase,chkr.testenv,chkr.chkrtestdesc,chkr.chkrexpectation,chkr.reqrguid,"
        strSQL = strSQL & " chkr.bugrguid,chkr.vguidchange,chkr.testtp,chkr.checkresult,chkr.checkuguid,"
        strSQL = strSQL & " chkr.closeuguid,chkr.checktime,chkr.closetime,chkr.pguid,"
        strSQL = strSQL & " chkr.udf1,chkr.udf2,chkr.udf3,chkr.udf4,chkr.udf5,chkr.udf6,chkr.udf7,chkr.udf8,"
        strSQL = strSQL & " chkr.mguid, chkr.priority, chkr.severity, sys_project.pname, sys_pver.pvname,"
        strSQL = strSQL & " sys_pmodule.pmname, chkr.testtp, sys_user.uname, chkr.testtp, chkr.uguid,"
        ' The lock and pause columns are not displayed; getTdFieldValue needs them for the state
        ' image and the workflow action list.
        strSQL = strSQL & " chkr.lockuguid, chkr.locktime, chkr.pausestate, chkr.pauseuguid, chkr.pausetime"

        '关联的Bug
        strSQL = strSQL & " ,(SELECT COUNT(bugr.gguid)  FROM bugr WHERE bugr.chkrguid = chkr.gguid) AS bugrcount"


        ' LEFT JOINs keep records whose module, project, version or assignee has no match; the
        ' joined name columns then come back null.
        strSQL = strSQL & " FROM ((((" & _
            " chkr LEFT JOIN sys_pmodule ON chkr.mguid = sys_pmodule.gguid)" & _
            " LEFT JOIN sys_project ON chkr.pguid = sys_project.gguid)" & _
            " LEFT JOIN sys_pver ON chkr.vguid = sys_pver.gguid)" & _
            " LEFT JOIN sys_user ON chkr.assignto = sys_user.gguid)"

        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If

        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If

        ' A non-zero return from OpenDbRst means the query failed. The page writes the database
        ' error text and ends the response.
        If OpenDbRst("", strSQL, objRst) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError")) '无法打开工程数据库：
            Response.End()
        End If

        '设置缺省输出
        '即初始化输出的记录列数，使gsColCaption等二维数组大小合适
        If listlib.gsWGShowType = "" Then     '缺省显示
            ' The default layout adds 10 columns plus the optional selection column, so 11 slots
            ' fit it exactly. The other layout sizes 31 slots for 23 fixed columns, the selection
            ' column and the UDF columns.
            Call listlib.WGResetColumnArray(11)

        Else
            '其它情况
            Call listlib.WGResetColumnArray(31)
        End If

        '设置输出的各个列的描述，内容，宽度等含义
        listlib.WGAddColumn("state", "callb", "chkr.state", ptCHKR_CURSTATE(), "5%", "center", "noWrap")
        ' Columns marked "callb" are rendered through getTdFieldValue; "info:" columns are looked
        ' up through the named code list.
        listlib.WGAddColumn("chkrcd", "callb", "chkr.chkrcd", ptCHKR_CODE(), "10%", "center", "noWrap")
        listlib.WGAddColumn("chkroutline", "callb", "chkr.chkroutline", ptCHKR_FUN_DESC(), "30%", "left", "")
        listlib.WGAddColumn("pvname", "", "sys_pver.pvname", ptVER_VALID(), "10%", "center", "noWrap")
        listlib.WGAddColumn("pmname", "", "sys_pmodule.pmname", ptMD_NAME(), "10%", "center", "noWrap")
        listlib.WGAddColumn("priority", "info:PRIORITY", "chkr.priority", getres("ptest_res", "ptALL_PRIORITY"), "10%", "center", "noWrap")
        listlib.WGAddColumn("severity", "info:SEVERITY", "chkr.severity", getres("ptest_res", "ptALL_SEVERITY"), "10%", "center", "noWrap")
        listlib.WGAddColumn("bugrcount", "callb", "bugrcount", getres("chkr_res", "RELATEBUGR"), "5%", "center", "noWrap")

        listlib.WGAddColumn("uname", "", "sys_user.uname", getRes("ptest_res", "ptOwner"), "5%", "center", "noWrap")
        listlib.WGAddColumn("btime", "callb", "chkr.btime", ptCHKR_ADDDATE(), "10%", "center", "noWrap")

        If tform <> "" Then
            ' The selection column exists only in popup mode. Its cell calls SetRtnVal with the
            ' row's gguid and chkrcd.
            listlib.WGAddColumn("selection", "callb", "", ptSEL(), "10%", "center", "noWrap")
        End If

        ' The extra columns are added only in non-default show types, and these are also the modes
        ' where getTdFieldValue returns plain text instead of HTML.
        If listlib.gsWGShowType <> "" Then
            '附加的附加默认输出列,为了便于导出
            listlib.WGAddColumn2("projphase", "info:PROJPHASE", "chkr.projphase", ptC_ProjPhase(), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("testenv", "", "chkr.testenv", ptCHKR_ENVI(), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("chkrtestdesc", "decode", "chkr.chkrtestdesc", ptCHKR_OPERATION(), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("chkrexpectation", "", "chkr.chkrexpectation", ptCHKR_RESULT(), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("reqrguid", "reqr", "chkr.reqrguid", getRes("chkr_res", "ptCHKR_DEMID"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("bugrguid", "bugr", "chkr.bugrguid", getRes("chkr_res", "ptCHKR_BUGID"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("vguidchange", "pver", "chkr.vguidchange", ptCHANGEVER(), "5%", "center", "noWrap", "N")

            listlib.WGAddColumn2("testtp", "info:prm_testtype", "chkr.testtp", getRes("chkr_res", "ptCHKR_TYPE"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("checkresult", "", "chkr.checkresult", getRes("ptest_res", "pt_MEMO_CONF"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("checkuguid", "user", "chkr.checkuguid", ptCHKR_CONF_MAN(), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("closeuguid", "user", "chkr.closeuguid", getRes("ptest_res", "ptCloser"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("checktime", "callb", "chkr.checktime", ptDTCONF(), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("closetime", "callb", "chkr.closetime", getRes("ptest_res", "ptCloseTime"), "5%", "center", "noWrap", "N")


            listlib.WGAddUDFColumns(msPGuid, "chkr", "CHKR", "N")
        End If


        ' The page passes itself (Me) to the grid along with the total count, which lets the grid
        ' call back getTdFieldValue while it writes rows.
        listlib.WGBindRecordSet(objRst, "objRst", "frmchadd", "../", mlngTotalRds, Me)
        ' The page's reference to the recordset is released once the grid holds it.
        objRst = Nothing

        ' When WGExport returns True, the response ends so nothing else is written after the
        ' exported output.
        If listlib.WGExport(False) Then
            Response.End()
        End If

    End Sub

    '在列表中要写入td标记的字段，都要用到getTdFieldValue()函数
    'aField为模版中用到的列名,index为用到的域的索引号
    '返回 值可以为数组,字符串等
    Function getTdFieldValue(ByVal aField) '名称不可更改
        ' The value 228 is passed unchanged to writeOnContextEvent in the chkrcd branch.
        Dim tBaseFuncType As Integer = 228
        Dim aFieldValue

        ' aField is an array whose first element is the template column name; the Select Case
        ' branches on that name.
        aFieldValue = aField(0)
        Select Case aFieldValue
            Case "checktime", "closetime"
                ' The function result starts empty, so appending to it yields just the formatted
                ' check or close time.
                getTdFieldValue = getTdFieldValue & FmtTime100(listlib.goWGRecordSet(aFieldValue).Value.ToString()) '赞以100表示
            Case "selection"
                ' JsStrEnc escapes both values for the single-quoted JavaScript arguments inside a
                ' double-quoted onclick attribute.
                getTdFieldValue = getTdFieldValue & "<a href=# onclick=""SetRtnVal('" & JsStrEnc(listlib.goWGRecordSet("gguid").Value.ToString()) & "','" & JsStrEnc(listlib.goWGRecordSet("chkrcd").Value.ToString()) & "')""> " & ptSEL() & "</a>"
                '转换时间的显示
            Case "btime"
                ' Non-default show types get FmtTime100, and the default list gets the shorter
                ' FmtTime2 form.
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = getTdFieldValue & FmtTime100(listlib.goWGRecordSet("btime").Value.ToString())
                Else
                    getTdFieldValue = getTdFieldValue & FmtTime2(listlib.goWGRecordSet("btime").Value.ToString())
                End If
            Case "state"
                If listlib.gsWGShowType <> "" Then
                    ' In non-default show types the state is shown as its text from the PCHKRSTATE
                    ' list. The default list gets image HTML built from the state plus lock and
                    ' pause data.
                    getTdFieldValue = getCollInfo("PCHKRSTATE", listlib.goWGRecordSet(aFieldValue).Value.ToString(), "")
                Else
                    getTdFieldValue = getStateImgHtml("PCHKRSTATE", listlib.goWGRecordSet(aFieldValue).Value.ToString(), listlib.goWGRecordSet("lockuguid").Value.ToString(), listlib.goWGRecordSet("locktime").Value.ToString(), listlib.goWGRecordSet("pausestate").Value.ToString(), listlib.goWGRecordSet("pauseuguid").Value.ToString(), listlib.goWGRecordSet("pausetime").Value.ToString())
                End If
            Case "chkrcd"
                Dim msActionList As String
                ' The action list is computed for every row, but only the display branch below
                ' passes it to writeOnContextEvent.
                msActionList = WorkflowLibrary.WKSGetActionList(getLastPCd(), "", listlib.goWGRecordSet("gguid").Value.ToString(), listlib.goWGRecordSet("state").Value.ToString(), listlib.goWGRecordSet("pausestate").Value.ToString(), listlib.goWGRecordSet("pauseuguid").Value.ToString(), listlib.goWGRecordSet("lockuguid").Value.ToString(), False)

                If listlib.gsWGShowType <> "" Then    '显示的特殊处理
                    getTdFieldValue = listlib.goWGRecordSet(aFieldValue).Value.ToString()
                Else
                    ' The row counter giWGTRCount ties the detail link and the context-menu
                    ' handler to the grid row being written.
                    getTdFieldValue = "<a href=""javascript:showdetailchkr(" & _
                                                        listlib.giWGTRCount & ", '" & _
                                                        listlib.goWGRecordSet("gguid").Value.ToString() & "');""" & _
                                                        writeOnContextEvent(listlib.giWGTRCount, "chkr", listlib.goWGRecordSet("gguid").Value.ToString(), listlib.goWGRecordSet("state").Value.ToString(), tBaseFuncType, msActionList) & _
                                                        " alt=""" & ptMsgViewDetail() & """>"
                    getTdFieldValue = getTdFieldValue & HtmlEncode(listlib.goWGRecordSet(aFieldValue).Value.ToString()) & "</a>"
                    ' A positive attachfiles0 count appends the paper-clip icon after the code
                    ' link.
                    If listlib.goWGRecordSet("attachfiles0").Value > 0 Then
                        getTdFieldValue = getTdFieldValue & ("<img src=../images/clip.gif>")
                    End If

                    ' A comma is added only before the second and later entries; three rows with
                    ' ids a, b and c give "a,b,c".
                    If sGuidListString <> "" Then
                        sGuidListString = sGuidListString & ","
                    End If
                    sGuidListString = sGuidListString & listlib.goWGRecordSet("gguid").Value.ToString() & ""

                End If
            Case "chkroutline"
                If listlib.gsWGShowType <> "" Then
                    getTdFieldValue = listlib.goWGRecordSet(aFieldValue).Value.ToString()
                Else
                    ' The title attribute carries the full encoded outline, while the cell body
                    ' shows GetBrief's 50-length cut of it.
                    getTdFieldValue = "<font title=""" & HtmlEncode(listlib.goWGRecordSet(aFieldValue).Value.ToString()) & """>" & GetBrief(HtmlEncode(listlib.goWGRecordSet(aFieldValue).Value.ToString() & ""), 50) & "</font>"
                End If

            Case "bugrcount"
                ' The related-bug count links to showdetailchkr2 with the row counter and gguid,
                ' so clicking the number opens that record's linked bugs.
                getTdFieldValue = "<a href=""javascript:showdetailchkr2(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.ToString() & "');"" " & "title=""" & getRes("chkr_res", "RELATEBUGR_tips") & """"
                getTdFieldValue = getTdFieldValue & ">" & listlib.goWGRecordSet(aFieldValue).Value.ToString() & "</a>"

            Case Else
                ' Columns without a branch here yield an empty string.
                getTdFieldValue = ""

        End Select
    End Function

    ''' <summary>
    ''' Escapes a value so it can sit inside a single-quoted JavaScript string that is itself inside
    ''' an HTML attribute.
    ''' </summary>
    Private Function JsStrEnc(ByVal s As String) As String
        ' Backslashes must be doubled first; otherwise the backslashes added by the later escapes
        ' would be doubled too. For example, a'b becomes a\x27b and not a\\x27b.
        s = Replace(s, "\", "\\")
        s = Replace(s, "'", "\x27")
        s = Replace(s, """", "\x22")
        ' Angle brackets, quotes and ampersands become hex escapes, so the value cannot end the
        ' attribute or the string, or open markup.
        s = Replace(s, "<", "\x3C")
        s = Replace(s, ">", "\x3E")
        s = Replace(s, "&", "\x26")
        ' Carriage return and line feed become \r and \n, because a raw line break would end the
        ' JavaScript string literal.
        s = Replace(s, vbCr, "\r")
        s = Replace(s, vbLf, "\n")
        Return s
    End Function

    ''' <summary>
    ''' Builds checkbox HTML for the entries of code list infocode. Each entry's element 0 is the
    ''' value, 1 is the label and 2 is an enable flag.
    ''' </summary>
    Function DspSysInfoRadio(ByVal infocode, ByVal ifAll, ByVal formAction)
        Dim strTmp, sVFVLst, objInfoList, objInfo, iAllCount
        strTmp = vbCrLf
        objInfoList = getCollList(infocode, "")

        '循环生成文字匹配的选择部分的HTML

        If ifAll <> "" Then
            ' When ifAll is given, a leading checkbox with an empty name is written, labelled with
            ' that text.
            strTmp = strTmp & "<input type=""checkbox"" class='checkbox' name="""">" & ifAll & vbCrLf
        End If

        iAllCount = 0
        For Each objInfo In objInfoList
            ' Only entries flagged "Y" (in any case) that have a non-empty label get a checkbox,
            ' and only those advance iAllCount.
            If UCase(objInfo(2)) = "Y" Then
                If objInfo(1) <> "" Then
                    iAllCount = iAllCount + 1
                    ' Ids are numbered from 1 across the entries written, so each label's for
                    ' attribute points at its own box.
                    strTmp = strTmp & "<input type=""checkbox"" class='checkbox' name=" & formAction & " id=" & formAction & "_" & iAllCount & " value=""" & objInfo(0) & """"
                    ' Selected values come from the form on POST and from the query string
                    ' otherwise, under the name formAction.
                    If Request.ServerVariables("REQUEST_METHOD") = "POST" Then
                        sVFVLst = Request.Form.item(formAction) & ""
                    Else
                        sVFVLst = Request.QueryString.item(formAction) & ""
                    End If
                    ' Spaces are removed and the list is wrapped in commas for whole-value
                    ' matching. For example, "A, B" becomes ",A,B,", which matches ",B," but not
                    ' ",BB,".
                    sVFVLst = Replace(sVFVLst, " ", "")
                    ' When the submit parameter is absent, every box is checked, whatever values
                    ' arrived.
                    If InStr("," & sVFVLst & ",", "," & objInfo(0) & ",") > 0 Or Request.QueryString("submit") = "" Then
                        strTmp = strTmp & " checked"
                    End If
                    strTmp = strTmp & " >" & "<LABEL for=" & formAction & "_" & iAllCount & ">" & HtmlEncode(objInfo(1)) & "</LABEL>" & vbCrLf & "&nbsp;&nbsp;"
                End If

            End If
        Next

        ' The result starts with a line break and holds one checkbox-and-label pair per written
        ' entry.
        DspSysInfoRadio = strTmp

    End Function

End Class
