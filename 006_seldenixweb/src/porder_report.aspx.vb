Option Strict Off
Option Explicit On

Imports seldenix.common
Imports System.Web

''' <summary>
''' Builds a filtered, sorted list of project orders, with their project and version names, and
''' hands it to a GridPage for display or export. Page_Load reads the filters from the query string,
''' fills in a default date range, checks permission, builds one where clause, counts the matching
''' rows and then opens the joined recordset and defines its 25 columns. The columns marked "callb"
''' have matching cases in getTdFieldValue, which formats each value and adds fee and work-time
''' figures into page-level totals. Its summary branch reads those totals back, so they are complete
''' only after every data row has passed through it. getCustValue and getAttachCount each run a
''' small lookup query for one key.
''' </summary>
Public Class porder_report
	Inherits System.Web.UI.Page
	
	Protected msPName As Object
	Protected sKeyWord As Object
	Protected sPOrderState As Object
	Protected sPOrderType As Object
	Protected sDate1 As Object
	Protected sDate2 As Object
	Protected nowDate As Object
	Protected sChkDate As Object
	Protected strSQL As Object
	Protected strWhere As Object
	Protected strOrderBy As Object
	''' <summary>
	''' Number of orders that match the filters, counted before the list query runs; it is passed to
	''' the grid and shown in the summary label.
	''' </summary>
	Protected mlngTotalRds As Object
	''' <summary>
	''' Joined order recordset; it is handed to the grid and then released.
	''' </summary>
	Protected objRst As Object
	Protected sGuidListString As Object
	
	'本文件的常规变量定义: 在此处加入本ASP文件中用到的局部变量:
	
	'以下是页面通常会用到的业务数据表类，用于维持列表各个字段显示时需要的而数据库默认内容没有提供的信息，如多选择中各选择项代表的意义等等；以及一些业务数据表的插入，删除，更新等常见处理任务代码。
	'列表显示等各种HTML控件的数据定义代码，封装了页面内常见的处理逻辑：
	'列表和表单的定义类
	Protected olist As New seldenix.common.GridPage
	
	'合计
	Protected lTotalOrderFee As Double = 0
	''' <summary>
	''' These totals, and the fee total above, start at zero on each request and only grow as
	''' getTdFieldValue formats rows.
	''' </summary>
	Protected lTotalOrderWorkTime As Double = 0
	Protected lTotalDevelopWorkTime As Double = 0
	
#Region " Web Form 设计器生成的代码 "
	
	'该调用是 Web 窗体设计器所必需的。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		
	End Sub
	
	'注意: 以下过程是 Web 窗体设计器所必需的
	'可以使用 Web 窗体设计器修改它。
	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: Web 窗体设计器需要该方法调用
		'不要使用代码编辑器修改它。
		InitializeComponent()
	End Sub
	
#End Region
	
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		
		' The header and login check run before any input is read.
		Call WriteAspHeader()
		Call LoginCheck()
		
		'1:传入条件
		sKeyWord = Request.QueryString("kwd") & ""
		sPOrderState = Request.QueryString("state") & ""
		sPOrderType = Request.QueryString("potype") & ""
		sChkDate = Request.QueryString("chkdate") & ""
		sDate1 = Request.QueryString("txtdate1") '审批日期1
		sDate2 = Request.QueryString("txtdate2") '审批日期2
		
		nowDate = DateTime.Now.Date
		
		' When either bound is blank, both are passed with today's date to getReportDuration; the
		' date filter below uses whatever sDate1 and sDate2 hold afterwards.
		If Trim(sDate1 & "") = "" Or Trim(sDate2 & "") = "" Then
			Call getReportDuration(nowDate, sDate1, sDate2)
		End If
		
		'2:检查权限,若没有权限，则产生提示并结束
		If Not (getPerm("", "sys_order_view") Or getPerm("", "sys_order_admin")) Then
			Call NoPermEnd("", "sys_order_view")
		End If
		
		'3:构造查询语句:
		olist.WGInit()
		olist.WGParamParse()
		
		' Three slots are reserved, one for each WGAddSearch call below.
		olist.WGResetSearchArray(3) '-- 重设查询信息数组
		' A single keyword is matched against both the order code and the order name.
		olist.WGAddSearch("ordercd,ordername", "nkeyword", sKeyWord, "") '--在字符型或者备注型上查询 nkeyword
		olist.WGAddSearch("state", "ninstr", sPOrderState, "")
		olist.WGAddSearch("ordertype", "text", sPOrderType, "")
		
		strWhere = ""
		strWhere = olist.WGBuildSearchSQL(strWhere) '设定Where查询条件
		
		' The date filter applies only when chkdate is exactly "on", the value a checked box
		' sends; both bounds are inclusive and are encoded by SDateTimeEnc.
		If sChkDate = "on" Then
			' With a state filter already present, the result reads "<state clause> and orderdate
			' >= <d1> and orderdate <= <d2>"; with no other filter, the clause starts with a space
			' instead.
			If strWhere <> "" Then
				strWhere = strWhere & " and " & "orderdate >= " & SDateTimeEnc(sDate1) & " and " & "orderdate <= " & SDateTimeEnc(sDate2) & ""
			Else
				strWhere = strWhere & " " & "orderdate >= " & SDateTimeEnc(sDate1) & " and " & "orderdate <= " & SDateTimeEnc(sDate2) & ""
			End If
		End If
		
		strOrderBy = olist.WGBuildOrderBySQL("orderdate desc", "orderdate desc") '查询排序和高速计算方法
		' The count uses the same where clause as the list, so mlngTotalRds matches the rows the
		' grid receives.
		strSQL = "select count(gguid) from proj_order "
		If strWhere <> "" Then
			strSQL = strSQL & " where " & strWhere
		End If
		mlngTotalRds = getSQLCount2("", strSQL)
		' Left joins keep orders that have no project or version; pname and pvname are then empty.
		strSQL = "select PO.gguid, PO.orderdate, PO.ordercd, PO.cguid, PO.ordername, PO.pguid, PO.vguid,PO.orderfee,PO.contactman, PO.masterman, PO.orderworktime, PO.developworktime, PO.state, PO.ordertype,PO.exchangedate,PO.checkdate,PO.hastendate,PO.getmoneydate,PO.ordersenddate,PO.confirmdate,PO.orderstartdate,PO.orderenddate,PO.confirmcd,PO.calculatetype,PO.attachfiles0,PO.ordermemo,PO.uguid ,P.pname,PV.pvname from (proj_order PO left join sys_project P on PO.pguid=P.gguid) left join sys_pver PV on PO.vguid = PV.gguid "
		If strWhere <> "" Then
			strSQL = strSQL & " where " & strWhere
		End If
		If strOrderBy <> "" Then
			strSQL = strSQL & " order by " & strOrderBy
		End If
		
		' Any non-zero result is treated as a failure, and the response ends with the database
		' error text.
		If OpenDbRst("", strSQL, objRst, False) <> 0 Then
			HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
			HttpContext.Current.Response.End()
		End If
		
		'4-1:表头和列定义（必需为所有要显示的字段都定义）：用含中文的表头替换字段名，其它信息不变
		'将每列的详细信息保存在列表结构中
		olist.WGResetColumnArray(25)
		' All 25 columns follow in display order; each "callb" field here has a case in
		' getTdFieldValue, and each "info:" entry names the lookup used for that coded field.
		olist.WGAddColumn("orderdate", "callb", "orderdate", getRes("pman_res", "Proj_Order_Date"), "", "center", "noWrap")
		olist.WGAddColumn("ordercd", "", "ordercd", getRes("pman_res", "Proj_Order_Code"), "", "center", "noWrap")
		olist.WGAddColumn("cguid", "callb", "cguid", getRes("pcrm_res", "pcrm_cust_name"), "", "center", "noWrap")
		olist.WGAddColumn("ordername", "", "ordername", getRes("pman_res", "Proj_Order_Name"), "", "center", "noWrap")
		
		olist.WGAddColumn("pname", "", "pname", getRes("login_res", "msNOPERM_PROJECT"), "", "center", "noWrap")
		olist.WGAddColumn("pvname", "", "pvname", getRes("mytask_res", "ptMYTSK_B_Title4"), "", "center", "noWrap")
		olist.WGAddColumn("orderfee", "callb", "orderfee", getRes("pman_res", "Proj_Order_Fee"), "", "center", "noWrap")
		
		olist.WGAddColumn("contactman", "", "contactman", getRes("pman_res", "Proj_Contact_Man"), "", "center", "noWrap")
		olist.WGAddColumn("masterman", "", "masterman", getRes("task_res", "ptTASK_ACT_MAN"), "", "center", "noWrap")
		olist.WGAddColumn("orderworktime", "callb", "orderworktime", getRes("pman_res", "Proj_Order_Worktime"), "", "center", "noWrap")
		olist.WGAddColumn("developworktime", "callb", "developworktime", getRes("pman_res", "Proj_Develop_Worktime"), "", "center", "noWrap")
		
		olist.WGAddColumn("exchangedate", "callb", "exchangedate", getRes("pman_res", "proj_order_exchangedate"), "", "center", "noWrap")
		olist.WGAddColumn("checkdate", "callb", "checkdate", getRes("pman_res", "proj_order_checkdate"), "", "center", "noWrap")
		olist.WGAddColumn("hastendate", "callb", "hastendate", getRes("pman_res", "proj_order_hastendate"), "", "center", "noWrap")
		olist.WGAddColumn("getmoneydate", "callb", "getmoneydate", getRes("pman_res", "proj_order_getmoneydate"), "", "center", "noWrap")
		
		olist.WGAddColumn("ordersenddate", "callb", "ordersenddate", getRes("pman_res", "proj_order_ordersenddate"), "", "center", "noWrap")
		olist.WGAddColumn("confirmdate", "callb", "confirmdate", getRes("pman_res", "proj_order_confirmdate"), "", "center", "noWrap")
		olist.WGAddColumn("orderstartdate", "callb", "orderstartdate", getRes("pman_res", "proj_order_orderstartdate"), "", "center", "noWrap")
		olist.WGAddColumn("orderenddate", "callb", "orderenddate", getRes("pman_res", "proj_order_orderenddate"), "", "center", "noWrap")
		
		olist.WGAddColumn("confirmcd", "", "confirmcd", getRes("pman_res", "proj_order_confirmcd"), "", "center", "noWrap")
		olist.WGAddColumn("attachfiles0", "", "attachfiles0", getRes("pman_res", "attach_file_count"), "", "center", "noWrap")
		olist.WGAddColumn("state", "info:orderstate", "state", getRes("bugr_res", "ptSTATUS"), "", "center", "noWrap")
		
		olist.WGAddColumn("calculatetype", "info:calculatetype", "calculatetype", getRes("pman_res", "Proj_Calculate_Type"), "", "center", "noWrap")
		olist.WGAddColumn("ordertype", "info:order_type", "ordertype", getRes("pman_res", "Proj_Order_Type"), "", "center", "noWrap")
		olist.WGAddColumn("ordermemo", "", "", getRes("pman_res", "Proj_Memo_Title"), "", "center", "noWrap")
		' The page itself is passed along with the recordset, the search form name and the total
		' count.
		olist.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)
		objRst = Nothing
		' A true result means export output has been written, so the normal page is not rendered.
		If olist.WGExport(True) Then
			Response.End()
		End If
		
	End Sub
	
	'-- End of 页面主程序
	
	
	'   getTdFieldValue: 取相应记录集内容，用于构造客户端的List table
	'
	Function getTdFieldValue(ByVal aField, Optional ByVal bSummary = False)
		' aField(0) holds the field name. In summary mode only four fields get a caption. For
		' example, fees of 100.5 and 200 on two rows give a fee total of 300.5, formatted through
		' SFormatCurrency and then SFormatMoney. Detail fields without a case return "".
		Dim sField, sCaption
		sField = aField(0)
		
		If bSummary Then
			Select Case sField
				Case "orderdate"
					sCaption = getRes("preport", "label_count_sum") & ":" & mlngTotalRds
				Case "orderfee"
					sCaption = SFormatMoney(SFormatCurrency(lTotalOrderFee))
				Case "orderworktime"
					sCaption = lTotalOrderWorkTime
				Case "developworktime"
					sCaption = lTotalDevelopWorkTime
			End Select
		Else
			Select Case sField
				Case "orderfee"
					sCaption = SFormatMoney(SFormatCurrency(olist.goWGRecordSet(sField).Value.ToString))
					' The raw database value, not the formatted text, is added to the total, and
					' rows whose formatted fee is empty are skipped.
					If sCaption & "" <> "" Then
						lTotalOrderFee = lTotalOrderFee + CDbl(olist.goWGRecordSet(sField).Value.ToString)
					End If
				Case "orderworktime"
					' The total is the sum of the converted values that are shown, so it is in the
					' same unit as the column.
					sCaption = WorkTimeConvert(olist.goWGRecordSet(sField).Value.ToString, 1, 2)
					If sCaption & "" <> "" Then
						lTotalOrderWorkTime = lTotalOrderWorkTime + CDbl(sCaption)
					End If
				Case "developworktime"
					sCaption = WorkTimeConvert(olist.goWGRecordSet(sField).Value.ToString, 1, 2)
					If sCaption & "" <> "" Then
						lTotalDevelopWorkTime = lTotalDevelopWorkTime + CDbl(sCaption)
					End If
				Case "orderdate"
					sCaption = FmtTime100(olist.goWGRecordSet(sField).Value.ToString)
				Case "exchangedate"
					sCaption = FmtTime100(olist.goWGRecordSet(sField).Value.ToString)
				Case "checkdate"
					sCaption = FmtTime100(olist.goWGRecordSet(sField).Value.ToString)
				Case "hastendate"
					sCaption = FmtTime100(olist.goWGRecordSet(sField).Value.ToString)
				Case "getmoneydate"
					sCaption = FmtTime100(olist.goWGRecordSet(sField).Value.ToString)
				Case "ordersenddate"
					sCaption = FmtTime100(olist.goWGRecordSet(sField).Value.ToString)
				Case "confirmdate"
					sCaption = FmtTime100(olist.goWGRecordSet(sField).Value.ToString)
				Case "orderstartdate"
					sCaption = FmtTime100(olist.goWGRecordSet(sField).Value.ToString)
				Case "orderenddate"
					sCaption = FmtTime100(olist.goWGRecordSet(sField).Value.ToString)
				Case "cguid"
					' Each row runs its own customer query; the name is HTML-encoded before
					' output.
					sCaption = HttpUtility.HtmlEncode(getCustValue(olist.goWGRecordSet(sField).Value.ToString, "custname") & "")
				Case Else
					sCaption = ""
			End Select
		End If
		
		getTdFieldValue = sCaption
	End Function
	
	' getAttachCount: 得到对应模块的对应主键的附件个数
	'   fguid         主键字段，传入值
	'   return []     对应主键值的附件个数
	Function getAttachCount(ByVal fguid)
		' Single quotes are doubled so the key stays inside the SQL literal, so O'Brien becomes
		' O''Brien.
		Dim lsSql As Object = "select count(*) from prm_files where mainguid='" & Replace(fguid & "", "'", "''") & "'"
		
		getAttachCount = getSQLCount2("", lsSql)
	End Function
	
	'   getCustValue: 返回客户信息
	'   cguid         客户guid
	'   return []     返回客户的部分信息。
	Function getCustValue(ByVal cguid, ByVal ccode)
		Dim Rst As Object
		Rst = CreateObject("ADODB.Recordset")
		Dim lsSql As Object = "select gguid,custname,crelation,ctraceuser,ctype from cust where gguid='" & Replace(cguid & "", "'", "''") & "'"
		
		OpenDbRst("", lsSql, Rst, True)
		' A row was found unless the recordset is at both BOF and EOF; the first row's value for
		' the named column is returned, and otherwise "".
		If Not (Rst.bof And Rst.eof) Then
			getCustValue = Rst(ccode).value
		Else
			getCustValue = ""
		End If
		
		' The recordset is closed and released on both paths.
		Rst.Close()
		Rst = Nothing
	End Function
	
End Class
