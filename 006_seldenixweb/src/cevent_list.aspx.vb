Option Explicit On 

Imports System.Web

''' <summary>
''' Page that lists cust_event rows in a paged grid, filtered by the query-string values and, when
''' the viewer lacks the cust_eventbrow permission, limited to rows whose custmember matches the
''' login gguid.
''' </summary>
Public Class cevent_list
    Inherits System.Web.UI.Page

    Protected msCGuid 'string    'WIT客户GUID
    Protected sKeyWord 'string    '关键字查找
    Protected sEventPhase
    Protected sCustMember
    Protected sPguid
    Protected strSQL 'string    'SQL语句
    Protected strWhere 'string    'Where条件
    Protected strOrderBy 'string    'OrderBy条件
    ''' <summary>
    ''' Holds the result of the count query, which is passed to WGBindRecordSet along with the
    ''' recordset.
    ''' </summary>
    Protected mlngTotalRds ', mlngTemp 'long     '总记录数
    Protected objRst 'object    'Recordset对象
    ''' <summary>
    ''' Comma-separated gguid values of the event rows rendered as links, built up in
    ''' getTdFieldValue.
    ''' </summary>
    Protected sGuidListString 'string
    ''' <summary>
    ''' Comma-separated cguid values of the rendered customer links, built the same way as
    ''' sGuidListString.
    ''' </summary>
    Protected sGuidListString2 'string
    ''' <summary>
    ''' Shared between Page_Load and getTdFieldValue, which reads the current row through
    ''' goWGRecordSet, the row counter giWGTRCount and the display mode gsWGShowType.
    ''' </summary>
    Protected oList As New common.GridPage

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '标准的asp文件头
        common.utils.WriteAspHeader()
        '检查是否登录
        common.utils.LoginCheck()

        ' Appending "" turns a missing parameter (Nothing) into an empty string before it reaches
        ' the search builder.
        sKeyWord = Request.QueryString("kwd") & ""
        sEventPhase = Request.QueryString("eventphase") & ""
        sCustMember = Request.QueryString("custmember") & ""
        sPguid = Request.QueryString("pguid") & ""
        '获取输入条件
        '通过WGInit对list类进行初始化
        oList.WGInit()
        '----------解析页面传回参数，参数通过Request.Form或者Request.QueryString传回
        oList.WGParamParse()

        '通过WGAddSearch增加一项查询条件（条件存放在数组变量当中）
        oList.WGResetSearchArray(4)
        ' One keyword is searched across both eventcd and eoutline; the four WGAddSearch calls
        ' fill the array sized 4 just above.
        oList.WGAddSearch("eventcd,eoutline", "nkeyword", sKeyWord, "")			'模糊匹配
        oList.WGAddSearch("eventphase", "text", sEventPhase, "")
        oList.WGAddSearch("custmember", "text", sCustMember, "")
        oList.WGAddSearch("pguid", "text", sPguid, "")

        '得到Where 条件
        strWhere = ""
        ' Starts from an empty string, so the result stays empty when no search values are
        ' supplied.
        strWhere = oList.WGBuildSearchSQL(strWhere)
        '2007-04-23 添加了权限控制，如果没有查看“全部”的权限就只能出现自己的	
        If Not common.utils.getPerm("", "cust_eventbrow") Then
            ' " and " is added only after an existing condition, so with no filters the clause is
            ' just e.g. (custmember='abc').
            If strWhere <> "" Then
                strWhere = strWhere & " and "
            End If
            ' Single quotes in the login gguid are doubled so the value stays inside the SQL
            ' string literal.
            strWhere = strWhere & " (custmember='" & Replace(common.utils.getLoginInfo("gguid") & "", "'", "''") & "')"
        End If

        ' Passes eventdate desc as both arguments, so newest events come first unless the grid
        ' supplies another order.
        strOrderBy = oList.WGBuildOrderBySQL("eventdate desc", "eventdate desc")

        '记录总数
        strSQL = "select count(gguid) from cust_event "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        ' The count uses the same where clause as the data query, so the total matches the rows
        ' the grid pages through.
        mlngTotalRds = common.db.getSQLCount2("", strSQL)
        strSQL = "select gguid,eventcd, eoutline,cguid,custcontact,custmember,eventtype,eventphase,eventdate from cust_event"
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If
        ' A nonzero return from OpenDbRst is handled as failure: the SQL text and a localized
        ' error message are written and the response stops.
        If common.db.OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Response.Write(strSQL)
            Response.Write(common.utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        '定义Grid
        oList.WGResetColumnArray(8)
        '通过此方式定义表头，如果有中文，一定需要指定英文名称（最后一个参数），否则排序看起来会有问题
        oList.WGAddColumn("eventcd", "callb", "eventcd", common.utils.getRes("pcrm_res", "pcrm_event_list_1"), "12%", "center", "noWrap")
        oList.WGAddColumn("eoutline", "", "eoutline", common.utils.getRes("pcrm_res", "pcrm_event_list_2"), "20%", "center", "")
        ' Each column typed "callb" (eventcd, cguid, custmember, eventdate) has a matching case in
        ' getTdFieldValue.
        oList.WGAddColumn("cguid", "callb", "cguid", common.utils.getRes("pcrm_res", "pcrm_event_detail_3"), "20%", "center", "noWrap")
        oList.WGAddColumn("custcontact", "", "custcontact", common.utils.getRes("pcrm_res", "pcrm_event_detail_5"), "10%", "left", "")
        oList.WGAddColumn("custmember", "callb", "custmember", common.utils.getRes("pcrm_res", "pcrm_event_list_4"), "12%", "center", "noWrap")
        oList.WGAddColumn("eventtype", "info:cust_contact_type", "eventtype", common.utils.getRes("pcrm_res", "pcrm_event_list_5"), "12%", "center", "noWrap")
        oList.WGAddColumn("eventphase", "info:cust_event_phase", "eventphase", common.utils.getRes("pcrm_res", "cust_event_phase"), "12%", "center", "noWrap")
        oList.WGAddColumn("eventdate", "callb", "eventdate", common.utils.getRes("pcrm_res", "pcrm_event_list_6"), "12%", "center", "noWrap")

        '绑定Grid
        '通过把grid及分页的控制代码写在conttable.js中，在这里就看不到处理分页的代码，看起来比较优雅
        oList.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)

        ' Drops the page's reference once the grid has been bound.
        objRst = Nothing
        '导出
        If oList.WGExport(False) Then
            ' When WGExport returns True, the response ends so that nothing more is written after
            ' the export.
            Response.End()
        End If

    End Sub 'Page_Load

	''' <summary>
	''' Looks up one cust row by gguid with the quotes doubled and returns column ccode, or "" when
	''' no row matches; it opens a new recordset on each call, so the cguid column runs one query
	''' per grid row.
	''' </summary>
	Function getCustValue(cguid, ccode)
        Dim objRstTemp
        Dim sSQL
        objRstTemp = CreateObject("ADODB.Recordset")
        '这里不要设置过滤，判断权限
        sSQL = "select gguid,custname,crelation,ctraceuser,ctype from cust where gguid='" & Replace(cguid & "", "'", "''") & "'"
        '取数据
        common.db.OpenDbRst("", sSQL, objRstTemp, True)

        ' EOF on a freshly opened recordset means no customer has that gguid.
        If objRstTemp.EOF Then
            getCustValue = ""
        Else
            getCustValue = objRstTemp(ccode).value
        End If
        objRstTemp.Close()
        objRstTemp = Nothing
	End Function
	''' <summary>
	''' aField(0) names the column and selects the branch; the value is read from the grid's current
	''' row, and any column without a case gets "".
	''' </summary>
	Function getTdFieldValue(aField)
        Dim sField
        Dim sTdValue
        Dim sShowItem
        Dim sEventMemuActionList As String
        sField = aField(0)
        Select Case sField
            Case "eventdate"
                sTdValue = common.utils.FmtTime100(oList.goWGRecordSet(sField).Value.ToString)
            Case "eventcd"
                ' A non-empty gsWGShowType returns the raw value with no HTML; otherwise an
                ' HTML-encoded link is built.
                If oList.gsWGShowType <> "" Then
                    sTdValue = oList.goWGRecordSet(sField).Value
                Else
                    sShowItem = oList.goWGRecordSet(sField).Value.ToString
                    If sShowItem & "" = "" Then sShowItem = "&nbsp;"
                    ' With CanMDataInput true, the link also gets a context-menu handler that is
                    ' given the row gguid, giWGTRCount, 64 and the Y/N flag from
                    ' GetEventMemuActionList.
                    If common.utils.CanMDataInput() Then
                        sEventMemuActionList = GetEventMemuActionList(oList.goWGRecordSet("custmember").Value.ToString)
                        sTdValue = "<a href=""javascript:showdetailcevent('" & oList.goWGRecordSet("gguid").Value & "');"" onContextMenu=""goContext('" _
                        & oList.goWGRecordSet("gguid").Value.ToString & "'," & oList.giWGTRCount & ",64,'" & sEventMemuActionList & "');return false;"">" & HttpUtility.HtmlEncode(oList.goWGRecordSet(sField).Value.ToString) & "</a>"
                    Else
                        sTdValue = "<a href=""javascript:showdetailcevent('" & oList.goWGRecordSet("gguid").Value & "');"" >" & HttpUtility.HtmlEncode(oList.goWGRecordSet(sField).Value.ToString) & "</a>"
                    End If
                    ' The comma is added only between entries, giving e.g. "g1,g2,g3".
                    If sGuidListString <> "" Then
                        sGuidListString = sGuidListString & ","
                    End If
                    sGuidListString = sGuidListString & oList.goWGRecordSet("gguid").Value & ""
                End If
            Case "cguid"
                If oList.gsWGShowType <> "" Then
                    ' In show-type mode the plain customer name is returned without encoding or a
                    ' link.
                    sTdValue = getCustValue(oList.goWGRecordSet("cguid").Value.ToString, "custname")
                Else
                    ' The name is HTML-encoded, and an empty name becomes &nbsp; so the anchor
                    ' still has visible content.
                    sShowItem = HttpUtility.HtmlEncode(getCustValue(oList.goWGRecordSet("cguid").Value.ToString, "custname") & "")
                    If sShowItem & "" = "" Then sShowItem = "&nbsp;"
                    sTdValue = "<a href=""javascript:showdetailcust(" & oList.giWGTRCount & ", '" & oList.goWGRecordSet("cguid").Value & "');"" >" & sShowItem & "</a>"
                    If sGuidListString2 <> "" Then
                        sGuidListString2 = sGuidListString2 & ","
                    End If
                    sGuidListString2 = sGuidListString2 & oList.goWGRecordSet("cguid").Value & ""
                End If
            Case "custmember"
                ' Shows the user's uname in place of the stored custmember value.
                sTdValue = common.utils.getUserValue(oList.goWGRecordSet("custmember").Value.ToString, "uname")
            Case Else
                sTdValue = ""
        End Select
        getTdFieldValue = sTdValue
    End Function

    ''' <summary>
    ''' Returns "Y" when the user has cust_eventadmin or the row's custmember equals the login guid,
    ''' otherwise "N"; this flag is passed into the context-menu call.
    ''' </summary>
    Private Function GetEventMemuActionList(ByVal custmember As Object)
        If common.utils.getPerm("", "cust_eventadmin") Or custmember = common.utils.getLoginInfo("guid") Then
            GetEventMemuActionList = "Y"
        Else
            GetEventMemuActionList = "N"
        End If
    End Function

    ''' <summary>
    ''' Builds "url=" plus the path, "?" and the query string, with "&amp;" added when the query is
    ''' non-empty, e.g. path /a.aspx with kwd=x gives url=/a.aspx?kwd=x&amp; and an empty query
    ''' gives url=/a.aspx?.
    ''' </summary>
    Protected Function GetCurrentUrl()
        Dim sUrl As String        'URL
        sUrl = HttpContext.Current.Request.ServerVariables("URL").ToString & "?" & HttpContext.Current.Request.QueryString.ToString
        If HttpContext.Current.Request.QueryString.ToString <> "" Then
            sUrl = sUrl & "&"
        End If
        GetCurrentUrl = "url=" & sUrl
    End Function
End Class
