' Drives a customer search page with an optional picker mode. Page_Load first registers the filter
' controls on oEdit. It then fills them either from the posted form, which is saved to session, or
' from the session copy. Each control value becomes a search condition on oList, and the WHERE
' clause built from those conditions is shared by a count query and a joined select. Columns typed
' "callb" are rendered through getTdFieldValue on this page. When a tform query parameter is
' present, an extra column lets the user pick a customer, and SetRtnVal is called with its gguid
' and code.
Imports seldenix.common
Public Class cust_search
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These fields are declared without a type, so they are Object. tform, ttitle and tvalue hold
    ''' the picker context. sGuidListString collects row gguids, comma-joined, as the custcd cells
    ''' render in HTML mode.
    ''' </summary>
    Protected msCGuid, strSQL, strWhere, strOrderBy, mlngTotalRds, objRst, sGuidListString, tform, ttitle, tvalue
    Protected oList As New GridPage, oEdit As New EditPage

#Region " Web Form Designer Generated Code "

    '该调用是Web窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求此调用。
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' The order of steps matters. Controls must be registered before they are parsed or loaded
    ''' from session. Search conditions read the control values, so they must come after loading.
    ''' The columns must be defined before the recordset is bound.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The header, login check and the "cust_custbrow" permission check all run before any
        ' query-string value is used.
        Call WriteAspHeader()
        Call LoginCheck()
        Call NoPermEnd("", "cust_custbrow")

        ' Appending "" turns a missing parameter (Nothing) into an empty string.
        msCGuid = Request.QueryString("cguid") & ""
        Call oEdit.weInit(msCGuid, "frmbgadd", "../")
        ' The 42 slots match the 42 controls registered below, counting one ctraceuser call per
        ' branch and the three hidden fields.
        Call oEdit.WEResetControlsArray(42)
        ' keyword has no field name of its own. Its value is searched across both custcd and
        ' custname by the nkeyword condition further down.
        Call oEdit.WEAddControlExt("keyword", "", "INPUT", "TEXT", "NVARCHAR", getRes("bugr_res", "ptWORD"), "", False, "width:190px", "colspan=3", True, True)
        Call oEdit.WEAddControlExt("custcd", "custcd", "CODEINPUT", "CUST", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_list_1"), "50", False, "width:190px", "colspan=7", True, True)
        Call oEdit.WEAddControlExt("custname", "custname", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_list_2"), "200", False, "width:735px", "colspan=7", True, True)
        Call oEdit.WEAddControlExt("crelation", "crelation", "MULTISELECT", "INFO", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_3"), "", False, "width:120px", "", True, True, "", "cust_relation")
        Call oEdit.WEAddControlExt("ctype", "ctype", "MULTISELECT", "INFO", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_5"), "", False, "width:120px", "", True, True, "", "cust_type")

        Call oEdit.WEAddControlExt("cindustry", "cindustry", "MULTISELECT", "INFO", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_4"), "", False, "width:120px", "", True, True, "", "cust_industry")
        Call oEdit.WEAddControlExt("ccountry", "ccountry", "SELECT", "COUNTRY", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_7"), "", True, "width:120px", "", True, True, "", "cprovince")
        Call oEdit.WEAddControlExt("cprovince", "cprovince", "MULTISELECT", "PROVINCE", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_9"), "", True, "width:120px", "", True, True)
        Call oEdit.WEAddControlExt("cgettype", "cgettype", "MULTISELECT", "INFO", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_from"), "", False, "width:120px", "", True, True, "", "cust_gettype")
        Call oEdit.WEAddControlExt("ccomkind", "ccomkind", "MULTISELECT", "INFO", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_property"), "", False, "width:120px", "", True, True, "", "cust_comkind")
        Call oEdit.WEAddControlExt("cmembercount", "cmembercount", "MULTISELECT", "INFO", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_members"), "", False, "width:120px", "", True, True, "", "cust_membercount")
        Call oEdit.WEAddControlExt("comphone", "comphone", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_office_tel"), "50", False, "width:120px", "", True, True)
        Call oEdit.WEAddControlExt("comfax", "comfax", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_office_fax"), "50", False, "width:120px", "", True, True)
        Call oEdit.WEAddControlExt("address", "address", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_8"), "200", False, "width:735px", "colspan=7", True, True)
        Call oEdit.WEAddControlExt("zipcode", "zipcode", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_10"), "50", False, "width:120px", "", True, True)
        Call oEdit.WEAddControlExt("custemail", "custemail", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_email"), "50", False, "width:325px", "colspan=3", True, True)
        Call oEdit.WEAddControlExt("homepage", "homepage", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_6"), "200", False, "width:325px", "colspan=3", True, True)
        Call oEdit.WEAddControlExt("custmemo", "custmemo", "UCONTROL", "MEDIT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_15"), "65535", False, "width:735px;height:60px", "colspan=7", True, True)

        ' The two ctraceuser registrations differ only in their final "N"/"Y" argument, which is
        ' chosen by whether the user holds cust_custbrow.
        If getPerm("", "cust_custbrow") Then
            Call oEdit.WEAddControlExt("ctraceuser", "ctraceuser", "MULTISELECT", "USER", "NVARCHAR", getRes("pcrm_res", "pcrm_trace_man"), "", False, "width:120px", "", True, True, "", "", "", "", "N")
        Else
            Call oEdit.WEAddControlExt("ctraceuser", "ctraceuser", "MULTISELECT", "USER", "NVARCHAR", getRes("pcrm_res", "pcrm_trace_man"), "", False, "width:120px", "", True, True, "", "", "", "", "Y")
        End If

        Call oEdit.WEAddControlExt("person1", "person1", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_contact_name"), "50", False, "width:100px", "", True, True)
        Call oEdit.WEAddControlExt("tel1", "tel1", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_13"), "50", False, "width:100px", "", True, True)
        Call oEdit.WEAddControlExt("sex1", "sex1", "MULTISELECT", "INFO", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_contact_sex"), "", False, "width:100px", "", True, True, "", "SEX")
        Call oEdit.WEAddControlExt("department1", "department1", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_department"), "50", False, "width:100px", "", True, True)
        Call oEdit.WEAddControlExt("position1", "position1", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_duty"), "50", False, "width:100px", "", True, True)
        Call oEdit.WEAddControlExt("email1", "email1", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_14"), "50", False, "width:100px", "", True, True)
        Call oEdit.WEAddControlExt("mobile1", "mobile1", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_mobile"), "50", False, "width:100px", "", True, True)
        Call oEdit.WEAddControlExt("person2", "person2", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_contact_name"), "50", False, "width:100px", "", True, True)
        Call oEdit.WEAddControlExt("tel2", "tel2", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_13"), "50", False, "width:100px", "", True, True)
        Call oEdit.WEAddControlExt("sex2", "sex2", "MULTISELECT", "INFO", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_contact_sex"), "", False, "width:100px", "", True, True, "", "SEX")
        Call oEdit.WEAddControlExt("department2", "department2", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_department"), "50", False, "width:100px", "", True, True)
        Call oEdit.WEAddControlExt("position2", "position2", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_duty"), "50", False, "width:100px", "", True, True)
        Call oEdit.WEAddControlExt("email2", "email2", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_detail_14"), "50", False, "width:100px", "", True, True)
        Call oEdit.WEAddControlExt("mobile2", "mobile2", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_mobile"), "50", False, "width:100px", "", True, True)

        Call oEdit.WEAddControlExt("custbankname", "custbankname", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_bank"), "200", False, "width:325px", "colspan=3", True, True)
        Call oEdit.WEAddControlExt("custbankaccount", "custbankaccount", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_bank_no"), "200", False, "width:120px", "", True, True)
        Call oEdit.WEAddControlExt("custtaxnumber", "custtaxnumber", "INPUT", "TEXT", "NVARCHAR", getRes("pcrm_res", "pcrm_cust_tax"), "50", False, "width:120px", "", True, True)

        Call oEdit.WEAddControlExt("state", "state", "MULTISELECT", "INFO", "VARCHAR", getRes("sysconfig_res", "strproj_valid"), "", False, "width:120px", "", True, True, "", "VALID")
        Call oEdit.WEAddControlExt("cuser", "cuser", "MULTISELECT", "USER", "VARCHAR", getRes("pcrm_res", "pcrm_event_detail_10"), "", False, "width:120px", "", True, True, "", "N")

        ' txtdtadd is a two-date control on cust.btime. Below, index 16 is read as its "Y" enable
        ' flag, and indexes 12 and 13 as the start and end values.
        Call oEdit.WEAddControlExt("txtdtadd", "cust.btime", "UCONTROL", "TWODATE", "DATE", getRes("bugr_res", "ptBUGR_ADDDATE"), "", False, "", "colspan=3", True, True)
        ' These hidden controls carry the picker context through form posts and the session copy,
        ' so picker mode survives paging and re-submission.
        Call oEdit.WEAddControlExt("tform", "", "HIDDEN", "HIDE", "", "", "", False, "", "", True, True)
        Call oEdit.WEAddControlExt("ttitle", "", "HIDDEN", "HIDE", "", "", "", False, "", "", True, True)
        Call oEdit.WEAddControlExt("tvalue", "", "HIDDEN", "HIDE", "", "", "", False, "", "", True, True)

        ' With submit=Y the posted filter is parsed and stored in session. Otherwise the last
        ' stored filter is restored, so the search persists across navigation.
        If Request.QueryString("submit") = "Y" Then
            Call oEdit.weParseData()
            Call oEdit.WEParseTwoDate()
            Call oEdit.WESaveDataToSession()
            Call oEdit.WESaveTwoDateToSession()
        Else
            Call oEdit.weLoadDataFromSession()
            Call oEdit.WELoadTwoDateFromSession()
        End If

        ' A tform in the query string overrides the stored picker context and is written into the
        ' hidden controls. Otherwise the context is read back from those controls. Index 12 is the
        ' control value throughout this page.
        If Request.QueryString("tform") & "" <> "" Then
            tform = Request.QueryString("tform")
            ttitle = Request.QueryString("ttitle")
            tvalue = Request.QueryString("tvalue")
            Call oEdit.WESetControlValue("tform", 12, tform)
            Call oEdit.WESetControlValue("ttitle", 12, ttitle)
            Call oEdit.WESetControlValue("tvalue", 12, tvalue)
        Else
            tform = oEdit.WEGetControlValue("tform", 12)
            ttitle = oEdit.WEGetControlValue("ttitle", 12)
            tvalue = oEdit.WEGetControlValue("tvalue", 12)
        End If

        Call oList.WGInit()
        Call oList.WGParamParse()
        ' The 40 search slots equal the 38 fixed conditions plus the two date bounds added when
        ' the date range is enabled.
        Call oList.WGResetSearchArray(40)
        ' nkeyword applies one value to both listed columns.
        Call oList.WGAddSearch("cust.custcd,cust.custname", "nkeyword", oEdit.WEGetControlValue("keyword", 12), "")
        Call oList.WGAddSearch("cust.custcd", "nlike", oEdit.WEGetControlValue("custcd", 12), "")
        Call oList.WGAddSearch("cust.custname", "nlike", oEdit.WEGetControlValue("custname", 12), "")
        Call oList.WGAddSearch("cust.custemail", "nlike", oEdit.WEGetControlValue("custemail", 12), "")
        Call oList.WGAddSearch("cust.homepage", "nlike", oEdit.WEGetControlValue("homepage", 12), "")
        Call oList.WGAddSearch("cust.address", "nlike", oEdit.WEGetControlValue("address", 12), "")
        Call oList.WGAddSearch("cust.zipcode", "nlike", oEdit.WEGetControlValue("zipcode", 12), "")
        ' Contact, bank and classification columns are left unqualified. Each must resolve
        ' unambiguously both in the count query over cust alone and in the select joined with
        ' sys_user.
        Call oList.WGAddSearch("person1", "nlike", oEdit.WEGetControlValue("person1", 12), "")
        Call oList.WGAddSearch("tel1", "nlike", oEdit.WEGetControlValue("tel1", 12), "")
        ' Multiselect controls use ninstrc and text inputs use nlike. cuser, ctraceuser and state
        ' use instrc instead.
        Call oList.WGAddSearch("sex1", "ninstrc", oEdit.WEGetControlValue("sex1", 12), "")
        Call oList.WGAddSearch("department1", "nlike", oEdit.WEGetControlValue("department1", 12), "")
        Call oList.WGAddSearch("position1", "nlike", oEdit.WEGetControlValue("position1", 12), "")
        Call oList.WGAddSearch("email1", "nlike", oEdit.WEGetControlValue("email1", 12), "")
        Call oList.WGAddSearch("mobile1", "nlike", oEdit.WEGetControlValue("mobile1", 12), "")
        Call oList.WGAddSearch("person2", "nlike", oEdit.WEGetControlValue("person2", 12), "")
        Call oList.WGAddSearch("tel2", "nlike", oEdit.WEGetControlValue("tel2", 12), "")
        Call oList.WGAddSearch("sex2", "ninstrc", oEdit.WEGetControlValue("sex2", 12), "")
        Call oList.WGAddSearch("department2", "nlike", oEdit.WEGetControlValue("department2", 12), "")
        Call oList.WGAddSearch("position2", "nlike", oEdit.WEGetControlValue("position2", 12), "")
        Call oList.WGAddSearch("email2", "nlike", oEdit.WEGetControlValue("email2", 12), "")
        Call oList.WGAddSearch("mobile2", "nlike", oEdit.WEGetControlValue("mobile2", 12), "")
        Call oList.WGAddSearch("crelation", "ninstrc", oEdit.WEGetControlValue("crelation", 12), "")
        Call oList.WGAddSearch("ctype", "ninstrc", oEdit.WEGetControlValue("ctype", 12), "")
        Call oList.WGAddSearch("cindustry", "ninstrc", oEdit.WEGetControlValue("cindustry", 12), "")
        Call oList.WGAddSearch("ccountry", "ninstrc", oEdit.WEGetControlValue("ccountry", 12), "")
        Call oList.WGAddSearch("cprovince", "ninstrc", oEdit.WEGetControlValue("cprovince", 12), "")
        Call oList.WGAddSearch("cgettype", "ninstrc", oEdit.WEGetControlValue("cgettype", 12), "")
        Call oList.WGAddSearch("ccomkind", "ninstrc", oEdit.WEGetControlValue("ccomkind", 12), "")
        Call oList.WGAddSearch("cmembercount", "ninstrc", oEdit.WEGetControlValue("cmembercount", 12), "")
        Call oList.WGAddSearch("comphone", "nlike", oEdit.WEGetControlValue("comphone", 12), "")
        Call oList.WGAddSearch("comfax", "nlike", oEdit.WEGetControlValue("comfax", 12), "")
        Call oList.WGAddSearch("custbankname", "nlike", oEdit.WEGetControlValue("custbankname", 12), "")
        Call oList.WGAddSearch("custbankaccount", "nlike", oEdit.WEGetControlValue("custbankaccount", 12), "")
        Call oList.WGAddSearch("custtaxnumber", "nlike", oEdit.WEGetControlValue("custtaxnumber", 12), "")
        Call oList.WGAddSearch("custmemo", "nlike", oEdit.WEGetControlValue("custmemo", 12), "")
        Call oList.WGAddSearch("cuser", "instrc", oEdit.WEGetControlValue("cuser", 12), "")
        Call oList.WGAddSearch("ctraceuser", "instrc", oEdit.WEGetControlValue("ctraceuser", 12), "")
        Call oList.WGAddSearch("cust.state", "instrc", oEdit.WEGetControlValue("state", 12), "")

        ' The date bounds are added only when the range is flagged "Y". The upper bound passes
        ' through GetMaxTime first.
        If oEdit.WEGetControlValue("txtdtadd", 16) = "Y" Then
            Call oList.WGAddSearch("cust.btime", "mindate", oEdit.WEGetControlValue("txtdtadd", 12), "")
            Call oList.WGAddSearch("cust.btime", "maxdate", GetMaxTime(oEdit.WEGetControlValue("txtdtadd", 13)), "")
        End If

        strWhere = oList.WGBuildSearchSQL(strWhere)
        ' The default order and the fallback order are both cust.custcd descending.
        strOrderBy = oList.WGBuildOrderBySQL("cust.custcd desc", "cust.custcd desc")

        ' The count uses the same strWhere as the main query. This is why no condition may
        ' reference sys_user, which appears only in the joined select.
        strSQL = "select count(gguid) from cust "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        ' The total row count is passed to the grid binding for paging.
        mlngTotalRds = seldenix.common.db.getSQLCount2("", strSQL)

        ' gguid and ctraceuser are selected although they are not shown as columns.
        ' getTdFieldValue reads them to build links, context menus and the selection callback.
        strSQL = "select cust.gguid, cust.custcd,cust.custname,cust.crelation,sys_user.uname,cust.ctraceuser,"
        strSQL = strSQL & "cust.ctype,cust.comphone,cust.custemail from cust left join "
        strSQL = strSQL & " sys_user on cust.ctraceuser=sys_user.gguid "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If
        ' A nonzero return means the query failed. The page then writes a localized database error
        ' and ends the response.
        If OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        ' Eight slots cover the seven fixed columns plus the optional selection column.
        Call oList.WGResetColumnArray(8)
        Call oList.WGAddColumn("custcd", "callb", "cust.custcd", getRes("pcrm_res", "pcrm_cust_list_1"), "15%", "center", "noWrap")
        Call oList.WGAddColumn("custname", "callb", "cust.custname", getRes("pcrm_res", "pcrm_cust_list_2"), "30%", "center", "noWrap")
        Call oList.WGAddColumn("crelation", "info:cust_relation", "cust.crelation", getRes("pcrm_res", "pcrm_cust_list_5"), "10%", "center", "noWrap")
        Call oList.WGAddColumn("uname", "", "sys_user.uname", getRes("pcrm_res", "pcrm_trace_man"), "10%", "center", "noWrap")
        Call oList.WGAddColumn("ctype", "info:cust_type", "cust.ctype", getRes("pcrm_res", "pcrm_cust_list_4"), "10%", "center", "noWrap")
        Call oList.WGAddColumn("comphone", "", "cust.comphone", getRes("pcrm_res", "pcrm_cust_office_tel"), "10%", "center", "noWrap")
        Call oList.WGAddColumn("custemail", "", "cust.custemail", getRes("pcrm_res", "pcrm_cust_email"), "15%", "center", "noWrap")

        ' The selection column is added only in picker mode and when gsWGShowType is empty, the
        ' mode in which cells return HTML.
        If tform <> "" And oList.gsWGShowType = "" Then
            Call oList.WGAddColumn("selection", "callb", "", getRes("reqr_res", "ptSEL"), "10%", "center", "noWrap")
        End If

        ' Me is passed so the grid can reach this page; the columns typed "callb" are the ones
        ' getTdFieldValue handles.
        Call oList.WGBindRecordSet(objRst, "objRst", "frmbgadd", "../", mlngTotalRds, Me)
        objRst = Nothing
        ' When WGExport returns True the response ends, so nothing after the exported output is
        ' written.
        If oList.WGExport(False) Then Response.End()
    End Sub

    ''' <summary>
    ''' Called once per cell; aField(0) is the column name. A non-empty gsWGShowType yields plain
    ''' text, and an empty one yields HTML. Names other than custcd, custname and selection return
    ''' an empty string.
    ''' </summary>
    Function getTdFieldValue(ByVal aField)
        dim sValue, sFieldName, tFieldData
        dim sAction As String
        sFieldName = aField(0)
        select case sFieldName
            Case "custcd"
                if oList.gsWGShowType <> "" then
                    sValue = oList.goWGRecordSet(sFieldName).Value.ToString()
                else
                    ' The code is HTML-encoded before being placed inside the link. An empty code
                    ' becomes &nbsp; so the link still has visible content.
                    tFieldData = HtmlEncode(oList.goWGRecordSet(sFieldName).Value.ToString())
                    If tFieldData & "" = "" Then tFieldData = "&nbsp;"
                    ' When canMdataInput is true, the link also gets a goContext context menu. Its
                    ' action flag from GetCustMemuActionList depends on the row's ctraceuser.
                    If canMdataInput() Then
                        sAction = Me.GetCustMemuActionList(oList.goWGRecordSet("ctraceuser").Value.ToString())
                        sValue = "<a href=""javascript:showdetailcust(" & oList.giWGTRCount & ", '" & oList.goWGRecordSet("gguid").value.ToString() &"',0);"" onContextMenu=""goContext('"& oList.goWGRecordSet("gguid").Value.ToString() & "'," & oList.giWGTRCount & ",106,'" & sAction & "');return false;"">" & tFieldData & "</a>"
                    Else
                        sValue = "<a href=""javascript:showdetailcust(" & oList.giWGTRCount & ", '" & oList.goWGRecordSet("gguid").value.ToString()  & "',0);"" >" & tFieldData & "</a>"
                    End If
                    ' A comma separator is added only after the first gguid, so the list reads
                    ' "g1,g2,g3" in row order.
                    if sGuidListString <> "" then sGuidListString = sGuidListString & ","
                    sGuidListString = sGuidListString & oList.goWGRecordSet("gguid").Value.ToString() & ""
                end if

            Case "custname"
                if oList.gsWGShowType <> "" then
                    sValue = oList.goWGRecordSet(sFieldName).Value.ToString()
                else
                    ' In HTML mode the name is shortened through GetBrief with 30; exports keep
                    ' the full value.
                    sValue = GetBrief(oList.goWGRecordSet(sFieldName).Value.ToString(), 30)
                end if

            Case "selection"    ''选择
                if oList.gsWGShowType <> "" then
                    ' sValue starts empty, so this cell's text is just "--".
                    sValue = sValue & "--"
                else
                    ' Both gguid and custcd pass through GetJsArg because they sit inside
                    ' single-quoted JavaScript strings within a double-quoted onclick attribute.
                    sValue = sValue & "<a href=# onclick=""SetRtnVal('" & GetJsArg(oList.goWGRecordSet("gguid").value.ToString()) & "','" & GetJsArg(oList.goWGRecordSet("custcd").value.ToString()) & "')""> "
                    sValue = sValue & getRes("reqr_res", "ptSEL") & "</a>"
                end if

            case Else
                sValue = ""
        end select
        getTdFieldValue = sValue
    End Function

    '    DspSysInfoRadio(infocode, ifAll, formAction)
    Public Function DspSysInfoRadio(ByVal infocode, ByVal ifAll, ByVal formAction)
        ' Builds checkbox HTML for the code list getCollList returns for infocode. Each entry's
        ' (0) is the value, (1) the label and (2) an enabled flag. Only entries flagged "Y" that
        ' have a non-empty label are emitted, numbered formAction_1, formAction_2 and so on, with
        ' a label tied to each id.
        Dim tRs, sSetting, sValue, preDelChkBoxs
        Dim iFlag
        preDelChkBoxs = vbCrLf
        '----------获查找码表的相关信息
        tRs = getCollList(infocode, "")
        ' The optional ifAll text adds a leading unnamed checkbox, so its state is not posted
        ' under formAction.
        If ifAll <> "" Then preDelChkBoxs = preDelChkBoxs & "<input type=""checkbox"" class='checkbox' name="""">" & ifAll & vbCrLf
        iFlag = 0
        For Each sSetting In tRs
            If UCase(sSetting(2)) = "Y" Then
                If sSetting(1) <> "" Then
                    iFlag = iFlag + 1
                    preDelChkBoxs = preDelChkBoxs & "<input type=""checkbox"" class='checkbox' name=" & formAction & " id=" & formAction & "_" & iFlag & " value=""" & sSetting(0) & """"
                    ' The selected values come from the form on POST and from the query string
                    ' otherwise.
                    If Request.ServerVariables("REQUEST_METHOD") = "POST" Then
                        sValue = Request.Form(formAction) & ""
                    Else
                        sValue = Request.QueryString(formAction) & ""
                    End If
                    ' Removing spaces lets a value list like "A, B" match as "A,B".
                    sValue = Replace(sValue, " ", "")
                    ' Wrapping both sides in commas matches whole values only. For example,
                    ' ",A,BC," contains ",BC," but not ",B,". When submit is absent, QueryString
                    ' returns Nothing, which equals "" in VB, so every box starts checked.
                    If InStr("," & sValue & ",", "," & sSetting(0) & ",") > 0 Or Request.QueryString("submit") = "" Then
                        preDelChkBoxs = preDelChkBoxs & " checked"
                    End If
                    preDelChkBoxs = preDelChkBoxs & " >"
                    preDelChkBoxs = preDelChkBoxs & "<LABEL for=" & formAction & "_" & iFlag & ">" & HtmlEncode(sSetting(1)) & "</LABEL>" & vbCrLf & "&nbsp;&nbsp;"
                End If
            End If
        Next
        DspSysInfoRadio = preDelChkBoxs
    End Function

    ''' <summary>
    ''' Escapes text for a single-quoted JavaScript string. Backslashes are doubled first so the
    ''' escapes added afterwards are not doubled again; a'b becomes a\'b. The result is then
    ''' HTML-encoded because it sits inside an HTML attribute, which the browser decodes before
    ''' running the script.
    ''' </summary>
    Private Function GetJsArg(ByVal sText As String) As String
        Dim s As String = sText & ""
        s = s.Replace("\", "\\").Replace("'", "\'").Replace(vbCr, "\r").Replace(vbLf, "\n")
        GetJsArg = Server.HtmlEncode(s)
    End Function

    ''' <summary>
    ''' Returns "Y" when the user holds cust_custadmin or the row's ctraceuser equals the login
    ''' guid, and "N" otherwise. The flag is passed into the goContext call on the custcd link.
    ''' </summary>
    Private Function GetCustMemuActionList(ByVal ctraceuser)
        dim sActionList As String
        if getPerm("", "cust_custadmin") or ctraceuser = getLoginInfo("guid") then
            sActionList ="Y"
        else
            sActionList ="N"
        end if
        GetCustMemuActionList = sActionList
    End Function

End Class
