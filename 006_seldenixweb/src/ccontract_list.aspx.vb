Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports seldenix.common.utils
Imports seldenix.common.db

''' <summary>
''' Lists contract rows from cust_contract in a paged grid, filtered by a keyword over contract code
''' and name and by the pguid query value. Page_Load checks login and permission, builds the WHERE
''' and ORDER BY clauses through the shared GridPage object oList, counts matching rows, opens the
''' row set, registers six columns and binds them. getTdFieldValue formats the contract code,
''' customer and member cells from oList's current row, looking up customer names through
''' getCustValue. While formatting, it appends contract guids and customer guids to two
''' comma-separated page fields.
''' </summary>
Public Class ccontract_list
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Untyped fields that hold the query text and filter values Page_Load builds for this request.
    ''' </summary>
    Protected msCGuid, sKeyWord, sPguid, strSQL, strWhere, strOrderBy
    ''' <summary>
    ''' sGuidListString and sGuidListString2 start empty and are filled only by getTdFieldValue as
    ''' rows are formatted.
    ''' </summary>
    Protected mlngTotalRds, objRst, sGuidListString, sGuidListString2
    Protected oList As New seldenix.common.GridPage

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求此方法调用
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        WriteAspHeader()
        LoginCheck()
        '权限判断
        If Not (getPerm("", "cust_contractadmin") Or getPerm("", "cust_contractbrow")) Then
            ' Either the admin or the browse permission is enough; a denial is reported against
            ' the browse permission.
            NoPermEnd("", "cust_contractbrow")
        End If

        '定义变量
        sKeyWord = Request.QueryString("kwd") & ""
        sPguid = Request.QueryString("pguid") & ""

        '创建并打开数据库连接。
        oList.WGInit()

        '分解参数
        oList.WGParamParse()

        '初始化SearchArray和相应的变量
        oList.WGResetSearchArray(2)
        ' The keyword is searched across both concd and conname; the pguid value below narrows to
        ' one parent.
        oList.WGAddSearch("concd,conname", "nkeyword", sKeyWord, "")
        oList.WGAddSearch("pguid", "text", sPguid, "")

        ''跟接检索条件是用户检索条件
        strWhere = ""
        ' Starting from an empty string means the WHERE clause holds only the user's search
        ' conditions.
        strWhere = oList.WGBuildSearchSQL(strWhere)

        '列表OrderBy 条件
        strOrderBy = oList.WGBuildOrderBySQL("concd desc", "concd desc")

        '先取符合条件的记录总数（目的是让分页工作）
        strSQL = "select count(gguid) from cust_contract "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        ' The count uses the same WHERE as the data query, so the pager total matches the rows
        ' listed.
        mlngTotalRds = getSQLCount2("", strSQL)

        strSQL = "select gguid,concd, conname,cguid,concontact,conmember,attachfiles0 from cust_contract "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If

        ' A nonzero return is treated as failure: a localized error is written and the response
        ' stops.
        If OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        '添加列检索参数
        oList.WGResetColumnArray(6)

        ' Only the concd, cguid and conmember columns are registered with "callb", and they match
        ' the cases in getTdFieldValue.
        oList.WGAddColumn("concd", "callb", "concd", getRes("pcrm_res", "pcrm_contract_list_1"), "12%", "center", "noWrap")
        oList.WGAddColumn("conname", "", "conname", getRes("pcrm_res", "pcrm_contract_detail_2"), "20%", "center", "noWrap")
        oList.WGAddColumn("cguid", "callb", "cguid", getRes("pcrm_res", "pcrm_event_detail_3"), "12%", "center", "noWrap")
        oList.WGAddColumn("concontact", "", "concontact", getRes("pcrm_res", "pcrm_contract_detail_4"), "12%", "center", "noWrap")

        'conmember
        oList.WGAddColumn("conmember", "callb", "conmember", getRes("pcrm_res", "pcrm_contract_detail_5"), "12%", "center", "noWrap")

        '附件
        oList.WGAddColumn("attachfiles0", "", "attachfiles0", getRes("pman_res", "attach_file_count"), "12%", "center", "noWrap")
        ' The total from the count query is passed for paging; the page's own reference to the row
        ' set is then dropped.
        oList.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)
        objRst = Nothing

        '下载Excel输出数据
        If oList.WGExport(False) Then
            Response.End()
        End If
    End Sub

    '取客户信息
    Public Function getCustValue(ByVal cguid, ByVal ccode)
        Dim strResult

        Dim objCustRst, sSQL
        objCustRst = CreateObject("ADODB.Recordset")
        ' Single quotes are doubled so the guid stays inside the literal, e.g. a'b becomes a''b.
        sSQL = "select gguid,custname,crelation,ctraceuser,ctype from cust where gguid='" & Replace(cguid & "", "'", "''") & "'"
        OpenDbRst("", sSQL, objCustRst, True)
        ' A guid with no matching customer gives an empty string; ccode must name one of the five
        ' selected columns.
        If objCustRst.EOF Then
            strResult = ""
        Else
            strResult = objCustRst(ccode).value
        End If
        objCustRst.Close()
        objCustRst = Nothing

        Return strResult
    End Function

    Public Function getTdFieldValue(ByVal aField)
        Dim sField
        Dim strTdValue
        Dim nameHref
        sField = aField(0)
        ' aField(0) holds the column's field name.
        Select Case sField
            Case "concd" '合同编号
                ' A non-empty gsWGShowType gives the raw value, with no link and no guid
                ' collected.
                If oList.gsWGShowType <> "" Then
                    strTdValue = oList.goWGRecordSet(sField).Value '不在此加链接
                Else '加链接
                    nameHref = oList.goWGRecordSet(sField).Value
                    If (nameHref & "") = "" Then nameHref = "&nbsp;"
                    strTdValue = "<a href=""javascript:showdetailccontract('" & oList.goWGRecordSet("gguid").Value & "');"" >" & Server.HtmlEncode(oList.goWGRecordSet(sField).Value & "") & "</a>"
                    ' With data input rights, the link also gets a context-menu handler passing
                    ' the guid, the row counter giWGTRCount and 64.
                    If CanMDataInput() Then
                        strTdValue = "<a href=""javascript:showdetailccontract('" & oList.goWGRecordSet("gguid").Value & "');"" onContextMenu=""goContext('" & oList.goWGRecordSet("gguid").Value.ToString() & "'," & oList.giWGTRCount & ",64);return false;"">" & Server.HtmlEncode(oList.goWGRecordSet(sField).Value & "") & "</a>"
                    Else
                        strTdValue = "<a href=""javascript:showdetailccontract('" & oList.goWGRecordSet("gguid").Value & "');"" >" & Server.HtmlEncode(oList.goWGRecordSet(sField).Value & "") & "</a>"
                    End If
                    '构建GuidString
                    If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
                    ' Guids join in row order, e.g. rows g1 then g2 give "g1,g2".
                    sGuidListString = sGuidListString & oList.goWGRecordSet("gguid").Value & ""

                End If
            Case "cguid" '客户名称
                '客户编号：cguid,列名:custname
                If oList.gsWGShowType <> "" Then
                    strTdValue = getCustValue(oList.goWGRecordSet("cguid").Value.ToString(), "custname")
                Else
                    If Trim(oList.goWGRecordSet("cguid").Value.ToString()) = "" Or IsDBNull(oList.goWGRecordSet("cguid").Value.ToString()) Then
                        strTdValue = ""
                    Else
                        nameHref = Server.HtmlEncode(getCustValue(oList.goWGRecordSet("cguid").Value.ToString(), "custname") & "")
                        If (nameHref & "") = "" Then nameHref = "&nbsp;"
                        strTdValue = "<a href=""javascript:showdetailcust(" & oList.giWGTRCount & ", '" & oList.goWGRecordSet("cguid").Value & "');"" >" & nameHref & "</a>"
                        '构建pguid2,注，此pguid将供客户、家庭成员、客户联系人等下级关系共用
                        '构建GuidString
                        If sGuidListString2 <> "" Then sGuidListString2 = sGuidListString2 & ","
                        ' Customer guids are appended the same way; several contracts for one
                        ' customer add that guid more than once.
                        sGuidListString2 = sGuidListString2 & oList.goWGRecordSet("cguid").Value.ToString() & ""
                    End If
                End If
            Case "conmember" '合同负责人id
                ' The member id is shown as the user's uname through getUserValue.
                strTdValue = getUserValue(oList.goWGRecordSet("conmember").Value.ToString(), "uname")
            Case Else
                ' Any other field is returned as its value with a leading "B".
                strTdValue = "B" & oList.goWGRecordSet(sField).Value
        End Select
        getTdFieldValue = strTdValue
    End Function


    Protected Function GetCurrentUrl()
        Dim strUrl, strQuery

        strUrl = System.Web.HttpContext.Current.Request.ServerVariables("URL").ToString()
        strQuery = System.Web.HttpContext.Current.Request.QueryString.ToString()
        ' A trailing & lets callers append parameters, e.g. query kwd=x gives "url=/path?kwd=x&",
        ' while an empty query gives "url=/path?".
        If Not strQuery = "" Then strQuery = strQuery & "&"

        GetCurrentUrl = "url=" & strUrl & "?" & strQuery
    End Function


End Class
