' Shows a paged, exportable grid of rows from proj_order, filtered by keyword, state, order type
' and an optional order-date range taken from the query string. Page_Load reads the filters,
' checks permissions and builds one WHERE clause. It runs that clause twice, first to count rows
' and then to open the recordset, so the total and the listed rows agree. It then defines the
' columns and binds everything to the GridPage in olist. getTdFieldValue formats individual cells
' from olist's current record, and getCustValue looks up a customer field for the tooltip.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports seldenix.common
Public Class porder_list
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' These fields hold page-level state shared between Page_Load and getTdFieldValue, with
    ''' strWhere reused by both SQL statements.
    ''' </summary>
    Protected msPName,sKeyWord,sPOrderState,sPOrderType,sDate1,sDate2,nowDate,sChkDate,strSQL,strWhere,strOrderBy:Protected mlngTotalRds,objRst
    ''' <summary>
    ''' Accumulates a comma-separated list of uguid values across getTdFieldValue calls, so it grows
    ''' in row order.
    ''' </summary>
    Protected sGuidListString
    Protected olist As New GridPage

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
        utils.WriteAspHeader()
        utils.LoginCheck()
        '读入变量
        sKeyWord = Request.QueryString("kwd") & ""
        sPOrderState = Request.QueryString("state") & ""
        sPOrderType = Request.QueryString("potype") & ""
        sChkDate = Request.QueryString("chkdate") & ""

        sDate1 = Request.QueryString("txtdate1")
        sDate2 = Request.QueryString("txtdate2")
        '锁定查询的时段
        nowDate = Date.Now.Date
        ' Because the test uses Or, a single blank bound is enough to send both date variables to
        ' getReportDuration together with today's date.
        If Trim(sDate1 & "") = "" Or Trim(sDate2 & "") = "" Then
            utils.getReportDuration(nowDate, sDate1, sDate2)
        End If

        '权限判断
        If Not (utils.getPerm("", "sys_order_view") Or utils.getPerm("", "sys_order_admin")) Then
            utils.NoPermEnd("", "sys_order_view")
        End If

        olist.WGInit()
        olist.WGParamParse()
        ' Three search slots are reserved, matching the three WGAddSearch calls that follow.
        olist.WGResetSearchArray(3)
        olist.WGAddSearch("ordercd,ordername", "nkeyword", sKeyWord, "")
        olist.WGAddSearch("state", "ninstr", sPOrderState, "")
        olist.WGAddSearch("ordertype", "text", sPOrderType, "")
        '生成查询语句
        strWhere = ""
        ' Starts from an empty string, so strWhere holds only the grid's search conditions before
        ' the date filter is appended.
        strWhere = olist.WGBuildSearchSQL(strWhere)
        ' "on" is the default value a checked HTML checkbox submits. The " and " joiner is added
        ' only when a search condition already exists; with chkdate on and no other filters,
        ' strWhere becomes just the two orderdate bounds.
        If sChkDate = "on" Then
            If strWhere <> "" Then
                strWhere = strWhere & " and orderdate >= " & utils.SDateTimeEnc(sDate1) & " and orderdate <= " & utils.SDateTimeEnc(sDate2) & ""
            Else
                strWhere = strWhere & " orderdate >= " & utils.SDateTimeEnc(sDate1) & " and orderdate <= " & utils.SDateTimeEnc(sDate2) & ""
            End If
        End If
        ' Falls back to newest orders first.
        strOrderBy = olist.WGBuildOrderBySQL("orderdate desc", "orderdate desc")

        '计算总数

        strSQL = "select count(gguid) from proj_order "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        ' This total is later passed to WGBindRecordSet for paging.
        mlngTotalRds = db.getSQLCount2("", strSQL)

        '打开记录集
        strSQL = "select gguid, orderdate, ordercd, cguid, ordername, pguid, vguid,orderfee,contactman, masterman, orderworktime, developworktime, state, ordertype,calculatetype,attachfiles0,ordermemo,uguid from proj_order "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If

        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If
        ' Any non-zero return is treated as failure, and the response ends with a localized
        ' database-error message.
        If db.OpenDbRst("", strSQL, objRst, False) <> 0 Then
            HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If
        '创建列的表数组
        olist.WGResetColumnArray(11)
        '下面用于添加希望出现在列表中的字段，字段名必须与上面SQL语句中一致
        olist.WGAddColumn("orderdate", "callb", "orderdate", utils.getRes("pman_res", "Proj_Order_Date"), "12%", "center", "noWrap")
        olist.WGAddColumn("ordercd", "", "ordercd", utils.getRes("pman_res", "Proj_Order_Code"), "8%", "center", "noWrap")
        olist.WGAddColumn("ordername", "callb", "ordername", utils.getRes("pman_res", "Proj_Order_Name"), "20%", "center", "noWrap")
        olist.WGAddColumn("contactman", "callb", "contactman", utils.getRes("pman_res", "Proj_Contact_Man"), "8%", "center", "noWrap")
        olist.WGAddColumn("masterman", "", "masterman", utils.getRes("task_res", "ptTASK_ACT_MAN"), "8%", "center", "noWrap")
        olist.WGAddColumn("orderfee", "callb", "orderfee", utils.getRes("pman_res", "Proj_Order_Fee"), "7%", "center", "noWrap")
        olist.WGAddColumn("orderworktime", "callb", "orderworktime", utils.getRes("pman_res", "Proj_Order_Worktime"), "7%", "center", "noWrap")
        olist.WGAddColumn("developworktime", "callb", "developworktime", utils.getRes("pman_res", "Proj_Develop_Worktime"), "7%", "center", "noWrap")
        olist.WGAddColumn("attachfiles0", "", "attachfiles0", utils.getRes("pman_res", "attach_file_count"), "7%", "center", "noWrap")
        ' State and type columns use "info:" kinds with the names orderstate and order_type
        ' instead of raw values.
        olist.WGAddColumn("state", "info:orderstate", "state", utils.getRes("bugr_res", "ptSTATUS"), "8%", "center", "noWrap")
        olist.WGAddColumn("ordertype", "info:order_type", "ordertype", utils.getRes("pman_res", "Proj_Order_Type"), "8%", "center", "noWrap")
        '绑定记录集
        olist.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)
        ' The page drops its own reference once the grid holds the recordset.
        objRst = Nothing
        '执行导出
        If olist.WGExport(False) Then
            Response.End()
        End If
    End Sub


    '通过参数返回指定的数值
    Function getTdFieldValue(aField)
        Dim sField = aField(0)
        Select Case sField
            Case "orderdate"
                getTdFieldValue = utils.FmtTime100(olist.goWGRecordSet(sField).Value.ToString())

            Case "ordername"
                ' A non-empty gsWGShowType returns the raw name with no encoding or link;
                ' otherwise the name is encoded and linked.
                If olist.gsWGShowType <> "" Then
                    getTdFieldValue = olist.goWGRecordSet(sField).Value.ToString()
                Else
                    getTdFieldValue = olist.goWGRecordSet(sField).Value.ToString()
                    ' An empty name becomes a non-breaking space, so the link still has content to
                    ' click.
                    If getTdFieldValue & "" = "" Then
                        getTdFieldValue = "&nbsp;"
                    Else
                        getTdFieldValue = Server.HtmlEncode(getTdFieldValue & "")
                    End If
                    ' The link passes the row's gguid to showdetailfguid, while the list below
                    ' collects uguid. For example, three rendered names produce "u1,u2,u3".
                    getTdFieldValue = "<a href=""javascript:showdetailfguid('" & olist.goWGRecordSet("gguid").Value.ToString() & "');"" >" & getTdFieldValue & "</a>"
                    If sGuidListString <> "" Then
                        sGuidListString = sGuidListString & ","
                    End If
                    sGuidListString = sGuidListString & olist.goWGRecordSet("uguid").Value.ToString()
                End If
            Case "orderworktime"
                getTdFieldValue = utils.WorkTimeConvert(olist.goWGRecordSet(sField).Value.ToString(), 1, 2)
            Case "developworktime"
                getTdFieldValue = utils.WorkTimeConvert(olist.goWGRecordSet(sField).Value.ToString(), 1, 2)
            Case "orderfee"
                ' The value is formatted as currency first, and SFormatMoney is then applied to
                ' that result.
                getTdFieldValue = utils.SFormatMoney(utils.SFormatCurrency(olist.goWGRecordSet(sField).Value.ToString()))
            Case "contactman"
                ' The tooltip holds the customer name fetched by cguid, which costs one extra
                ' query per row; both the tooltip and the cell text are HTML-encoded.
                getTdFieldValue = "<font title=""" & Server.HtmlEncode(getCustValue(olist.goWGRecordSet("cguid").Value.ToString(), "custname") & "") & """>" & Server.HtmlEncode(olist.goWGRecordSet(sField).Value.ToString()) & "&nbsp;</font>"
            Case Else
                getTdFieldValue = ""
        End Select
    End Function

    Function getAttachCount(fguid)
        Dim strSQL
        ' Counts prm_files rows whose mainguid matches, with single quotes doubled inside the
        ' literal.
        strSQL = "select count(*) from prm_files where mainguid='" & Replace(fguid & "", "'", "''") & "'"
        getAttachCount = db.getSQLCount2("", strSQL)
    End Function

    '返回指定客户的指定字段的值
    Function getCustValue(cguid, ccode)
        ' A late-bound ADODB recordset is opened read-only by ccode.
        Dim rsC : rsC = CreateObject("ADODB.Recordset")
        Dim strSQL : strSQL = "select gguid,custname,crelation,ctraceuser,ctype from cust where gguid='" & Replace(cguid & "", "'", "''") & "'"
        db.OpenDbRst("", strSQL, rsC, True)
        ' BOF and EOF both true means no matching customer, so "" is returned.
        If Not (rsC.bof And rsC.eof) Then
            getCustValue = rsC(ccode).value
        Else
            getCustValue = ""
        End If
        rsC.Close()
        rsC = Nothing
    End Function

End Class
