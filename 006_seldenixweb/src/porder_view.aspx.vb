Imports System
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI

Imports seldenix.common
Imports seldenix.business

Public Class porder_view
    Inherits System.Web.UI.Page

	'   前台服务器控件映射
	Protected msPName
	Protected sKeyWord
	Protected sPOrderState
	Protected sDate1, sDate2, nowDate
	Protected sChkDate
	Protected msPGuid
    
    '   记录集，数量集，记录数
    Protected strSQL,strWhere, strOrderBy
    Protected mlngTotalRds, objRst
    Protected sGuidListString

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

	Protected olist As GridPage = New GridPage()

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		utils.WriteAspHeader()
		utils.LoginCheck()
        
		' Appending "" turns a missing query parameter (Nothing) into an empty string, so the
		' later comparisons with "" and "on" work without null checks.
		sKeyWord = Request.QueryString("kwd") & ""
		sPOrderState = Request.QueryString("state") & ""
		sChkDate = Request.QueryString("chkdate") & ""
		msPGuid = Request.QueryString("pguid") & ""

        sDate1 = Request.QueryString("txtdate1")
        sDate2 = Request.QueryString("txtdate2")
		nowDate = DateTime.Now.Date
		' The report range is computed only when either bound is blank. If both bounds are given,
		' they are used exactly as sent.
		If Trim(sDate1 & "") = "" Or Trim(sDate2 & "") = "" Then utils.getReportDuration(nowDate, sDate1, sDate2) 
            
		'»®œﬁ≈–∂œ
		If Not utils.getPerm(msPGuid, "padmin") Then Call utils.NoPermEnd(msPGuid, "padmin")

		'Œ™”¶∂‘∞Î π”√∏Ò ΩªØµƒ„ÚœÚ…Ë÷√ÀÆ∆Ω£¨ ˚÷±≤ıÀ—£¨ π”√∏Ò ΩªØœﬁ÷∆µƒ∆Ù”√ºÊ»›
		olist.WGInit()
		olist.WGParamParse()
		olist.WGResetSearchArray(3)
		' One keyword is matched against two fields at once, the order code and the order name.
		' The state parameter gets its own condition.
		olist.WGAddSearch("ordercd,ordername", "nkeyword", sKeyWord, "")
		olist.WGAddSearch("state", "ninstr", sPOrderState, "")
        
		strWhere = ""
		' strWhere starts empty, so the result holds only the conditions built from the parameters
		' registered above.
		strWhere = olist.WGBuildSearchSQL(strWhere)
		' The date filter applies only when the checkbox posts "on". Both bounds are inclusive.
		' The leading " and " is added only when search conditions already exist, so the clause
		' never starts with a dangling "and".
		If sChkDate = "on" Then
			If strWhere <> "" Then 
				strWhere = strWhere & " and orderdate >= " & utils.SDateTimeEnc(sDate1) & " and orderdate <= " & utils.SDateTimeEnc(sDate2) & ""
			Else
				strWhere = strWhere & " orderdate >= " & utils.SDateTimeEnc(sDate1) & " and orderdate <= " & utils.SDateTimeEnc(sDate2) & ""
			End If
		End If
		' The project condition is always appended, so every query below is limited to one pguid.
		' Single quotes are doubled for the SQL literal, so O'Neil becomes 'O''Neil'.
		If strWhere <> "" Then strWhere = strWhere & " and "
		strWhere = strWhere & " pguid= '" & Replace(msPGuid & "", "'", "''") & "'"
        
        ' Orders are shown newest first unless the grid parameters ask for another sort.
        strOrderBy = olist.WGBuildOrderBySQL("orderdate desc", "orderdate desc")
        		
        '	—°‘Ò◊÷∂Œ
        strSQL = "select count(gguid) from proj_order "
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
		mlngTotalRds = db.getSQLCount2("", strSQL)
        
        '    ˝æ›‘¥
		strSQL = "select gguid, orderdate, ordercd, cguid, ordername, pguid, vguid,orderfee,contactman, masterman, orderworktime, developworktime, state,exchangedate,checkdate,hastendate,getmoneydate,ordersenddate,confirmdate,orderstartdate,orderenddate,ordertype,calculatetype,attachfiles0,ordermemo,uguid from proj_order "
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
        If strOrderBy <> "" Then strSQL = strSQL & " order by " & strOrderBy
		' A nonzero return from OpenDbRst counts as failure. The page then writes the localized
		' database error and stops the response.
		If db.OpenDbRst("", strSQL, objRst, False) <> 0 Then
			HttpContext.Current.Response.Write(utils.getRes("pub_res","gsDataBaseError"))
			HttpContext.Current.Response.End()
		End If
        
        ' The columns marked "callb" have their cell text produced by getTdFieldValue, which
        ' handles exactly those field names. The state column is rendered through
        ' "info:orderstate" instead.
        olist.WGResetColumnArray(10)
        olist.WGAddColumn("orderdate","callb","orderdate", utils.getRes("pman_res", "Proj_Order_Date"), "9%","center","noWrap")
        olist.WGAddColumn("ordercd","","ordercd", utils.getRes("pman_res", "Proj_Order_Code"), "8%","center","noWrap")
        olist.WGAddColumn("cguid","callb","cguid", utils.getRes("pcrm_res", "pcrm_cust_name"), "18%","center","noWrap")
        olist.WGAddColumn("ordername","","ordername", utils.getRes("pman_res", "Proj_Order_Name"), "18%","center","noWrap")
        olist.WGAddColumn("developworktime","callb","developworktime", utils.getRes("pman_res", "Proj_Develop_Worktime"), "6%","center","noWrap")
        olist.WGAddColumn("exchangedate","callb","exchangedate", utils.getRes("pman_res","proj_order_exchangedate"), "9%","center","noWrap")
        olist.WGAddColumn("checkdate","callb","checkdate", utils.getRes("pman_res","proj_order_checkdate"), "9%","center","noWrap")
        olist.WGAddColumn("orderstartdate","callb","orderstartdate", utils.getRes("pman_res","proj_order_orderstartdate"), "9%","center","noWrap")
        olist.WGAddColumn("orderenddate","callb","orderenddate", utils.getRes("pman_res","proj_order_orderenddate"), "9%","center","noWrap")
        olist.WGAddColumn("state","info:orderstate","state",utils.getRes("bugr_res","ptSTATUS"),"6%","center","noWrap")
        '	∞Û∂®ºØ¬º£¨ ‰≥ˆHTML≤ΩæÌ
        Call olist.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)
        objRst = Nothing
        
        '   ‰≥ˆExcel.....
        If olist.WGExport(False) Then Response.End()
    End Sub
   
    ''' <summary>
    ''' aField(0) holds the field name, and the value is read from the grid's current row. Date
    ''' fields go through FmtTime100 and work time through WorkTimeConvert. The fee is formatted as
    ''' money. The contact is shown with the customer name as a tooltip. The cguid is replaced by
    ''' the customer name. Any other field yields "".
    ''' </summary>
    Public Function getTdFieldValue(ByVal aField)
        Dim v as Object, revalue as Object
        v = aField(0)
        Select Case v
        Case "orderdate" 
            revalue = utils.FmtTime100(olist.goWGRecordSet(v).Value.ToString())
        Case "exchangedate" 
            revalue = utils.FmtTime100(olist.goWGRecordSet(v).Value.ToString())
        Case "checkdate" 
            revalue = utils.FmtTime100(olist.goWGRecordSet(v).Value.ToString())
        Case "orderstartdate" 
            revalue = utils.FmtTime100(olist.goWGRecordSet(v).Value.ToString())
        Case "orderenddate" 
            revalue = utils.FmtTime100(olist.goWGRecordSet(v).Value.ToString())
        Case "developworktime" 
            revalue = utils.WorkTimeConvert(olist.goWGRecordSet(v).Value.ToString(),1,2)
        Case "orderfee"
            revalue = utils.SFormatMoney(utils.SFormatCurrency(olist.goWGRecordSet(v).Value.ToString()))
        Case "contactman"
            revalue = "<font title='" & Server.HtmlEncode(getCustValue(olist.goWGRecordSet("cguid").Value.ToString(), "custname") & "") & "'>" & Server.HtmlEncode(olist.goWGRecordSet(v).Value.ToString()) & "&nbsp;</font>"
        Case "cguid"
            revalue = getCustValue(olist.goWGRecordSet(v).Value.ToString(), "custname")
            ' HTML encoding is skipped for CSV output, so the exported file holds the raw customer
            ' name rather than entities.
            If olist.gsWGShowType <> "CSV" Then revalue = Server.HtmlEncode(revalue & "")
		Case Else
			revalue = ""
        End Select
        getTdFieldValue = revalue
    End Function    	
	
	'ªÒµ√–ﬁ∏ƒƒÍ°¢…˙≤˙—˘ ΩµƒÃÿ ‚SQL”Ôæ‰
    Function getAttachCount(ByVal fguid)
        Dim strTemp, strCount
        strTemp = "select count(*) from prm_files where mainguid='" & Replace(fguid & "", "'", "''") & "'"
		strCount = db.getSQLCount2("", strTemp)
        getAttachCount = strCount
    End Function
    
    '   ªÒ»°ø Õ∑Ω◊÷∂Œ÷µ
    Function getCustValue(ByVal cguid, ByVal ccode)
        Dim objRst1, strSQL, tmpValue
		objRst1 = CreateObject("ADODB.Recordset")
		strSQL = "select gguid,custname,crelation,ctraceuser,ctype from cust where gguid='" & Replace(cguid & "", "'", "''") & "'"
		Call db.OpenDbRst("", strSQL, objRst1, True)
        ' A recordset with BOF and EOF both true is empty, meaning no customer matched.
        If Not (objRst1.bof And objRst1.eof) Then
			tmpValue = objRst1(ccode).value
        Else
			tmpValue = ""
        End If
		objRst1.Close()
        objRst1 = Nothing
        getCustValue = tmpValue
    End Function

	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()

	End Sub
End Class
