' Builds a per-person monthly review report as HTML table rows. Page_Load checks the login, picks
' a row filter from the user's permissions, and sets the month range from the posted search form
' or from the current month. getTheSummary then totals month_score rows per user for that range
' and writes one table row per user straight to the response. Each row's stored hours are compared
' with figures recalculated from daily records, and differences are shown in red. Column totals
' build up in the page's fields as rows are written, so getTheSummary needs Page_Load's sWhere,
' sdate1/sdate2 and year-month keys, and the totals are complete only after it returns.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports seldenix.common
Imports seldenix.license

Public Class rpt_mreview_person
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Fields declared without an As clause are Object, so arithmetic and comparisons on them are
    ''' late-bound; the ones never assigned start as Nothing, which late-bound addition treats as
    ''' zero.
    ''' </summary>
    Protected sdate1, sdate2, stempdate
    Protected uguid, ucode, uname
    Protected sStartMonth,sStartYear,sEndMonth,sEndYear
    Protected sWhere, sstartyearmonth, sendyearmonth
    Protected str1, strSql,objRst, objCount, sCount, sTotalTime
    Protected i,j,k,msMsg
    Protected buname
    Protected swtcalculate2
    Protected objRst1,objRst2
    Protected sncheck,sncheckfmt
    ''' <summary>
    ''' Running totals filled by getTheSummary: sum_member ends as the row count and sum_quotiety
    ''' ends as an average rather than a sum.
    ''' </summary>
    Protected sum_member,sum_wtcalculate,sum_basebonus,sum_tlallowance,sum_hlallowance,sum_quotiety,sum_workbonus,sum_monthfix,sum_finishmoney,sum_factpay
    Protected sum_wtfact,sum_wtover,sum_wtweekend,sum_wtspecail,sum_wtaffairrest,sum_wtrest,swtfact,swtover,swtweekend,swtspecail,swtaffairrest,swtrest,swtcalculate
    Protected stelephone,straffic,sum_stel,sum_stra
    Protected ucheck,ucheck1
    ''' <summary>
    ''' lOverLoad and iSpanDate are set again for each row; iTotalPlanWorkTime and lTotalCostTime
    ''' add up the per-row planned and cost figures across the whole report.
    ''' </summary>
    Public lOverLoad
    Public iSpanDate
    Public iPlanWorkTime
    Public iTotalPlanWorkTime
    Public lTotalCostTime        
    Public lCostTime
    
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

	Private Sub Page_Init(sender As System.Object, e As System.EventArgs) Handles MyBase.Init
		InitializeComponent()
	End Sub

    ''' <summary>
    ''' The order matters: login check and user lookup first, then the permission filter, then the
    ''' date range that getTheSummary's queries depend on.
    ''' </summary>
    Private Sub Page_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        seldenix.common.utils.WriteAspHeader()
        seldenix.common.utils.LoginCheck()
        uguid = seldenix.common.utils.getLoginInfo("gguid")
        Call seldenix.common.utils.GetUserNm(uguid, ucode, uname)
		Call seldenix.common.utils.PermEnd("", "g_nodrbrow")
		sWhere = ""
		' sWhere is placed right after WHERE in getTheSummary, so each non-empty form ends in "
		' AND ". Full report-view permission adds no filter. sys_paddnew shows the user plus
		' anyone whose seniormember is the user or one of the user's direct reports, which is two
		' levels down. Otherwise the user sees only themself and their direct reports.
		If seldenix.common.utils.getPerm("", "sys_mreportview") Then
			sWhere = ""
		ElseIf seldenix.common.utils.getPerm("", "sys_paddnew") Then
			sWhere = " (c.gguid= '" & uguid & "' OR  c.seniormember IN( " & " SELECT b.gguid " & " FROM sys_user AS b" & " WHERE " & " (b.gguid ='" & uguid & "' OR b.seniormember='" & uguid & "') ) ) AND "
		Else
			sWhere = " (c.gguid= '" & uguid & "' OR  c.seniormember IN( " & " SELECT b.gguid " & " FROM sys_user AS b" & " WHERE " & " b.gguid ='" & uguid & "' ) ) AND "
		End If
		' Only a posted search uses the form's year and month fields; any other request reports
		' the current month for both ends.
		If Trim(Request.Form("sear")) = "search" Then
			sStartYear = request.Form("txtStartYear")
			sEndYear = request.Form("txtEndYear")
			sStartMonth = request.Form("sel_monStart")
			sEndMonth = request.Form("sel_monEnd")
			' Both calls get the first day of a month. The start month's call keeps its second
			' out-argument as sdate1, and the end month's call keeps its third as sdate2;
			' stempdate takes the unused value each time.
			Call seldenix.common.utils.getReportDuration(sStartYear & "/" & sStartMonth & "/1", sdate1, stempdate)
			call seldenix.common.utils.getReportDuration(sEndYear & "/" & sEndMonth & "/1", stempdate, sdate2)
			' Right("00" & month, 2) pads the month, so "3" becomes "03" and "12" stays "12",
			' giving yyyymm keys that compare correctly as strings in the SQL range test.
			sstartyearmonth = sStartYear & right("00" & sStartMonth, 2)
			sendyearmonth = sEndYear & right("00" & sEndMonth, 2)
		Else
			' Defaults to the current month as both start and end, padded through UpStringZero.
			sStartYear =  UpStringZero(Year(Now.Date),4) 
			sStartMonth = UpStringZero(Month(Now.Date),2)
			sEndYear =  UpStringZero(Year(Now.Date),4) 
			sEndMonth = UpStringZero(Month(Now.Date),2)
			Call seldenix.common.utils.getReportDuration("", sdate1, sdate2)
			Call seldenix.common.utils.getReportDuration(sStartYear & "/" & sStartMonth & "/1", sdate1, stempdate)
			call seldenix.common.utils.getReportDuration(sEndYear & "/" & sEndMonth & "/1", stempdate, sdate2)
			sstartyearmonth = sStartYear & right("00" & sStartMonth, 2)
			sendyearmonth = sEndYear & right("00" & sEndMonth, 2)
		End If
	End Sub

    '输出空格
	Function Replacenull(value)
		' Empty or Nothing gives a non-breaking space. A leading "." gets a "0" in front before
		' the text is cut to four characters, so ".125" becomes "0.12" and "12345" becomes "1234".
		If value & "" = "" Then
			Replacenull = "&nbsp;"
		ElseIf Left(value, 1) = "." Then
			Replacenull = "0" & value
			Replacenull = Server.HtmlEncode(Left(Replacenull, 4))
		Else
			Replacenull = Server.HtmlEncode(Left(value, 4))
		End If
	End Function

	Private Function HtmlAttrEncode(ByVal value As String) As String
		' Single quotes become &#39; because the title attributes built in getTheSummary are
		' single-quoted.
		Return Server.HtmlEncode(value & "").Replace("'", "&#39;")
	End Function

	''' <summary>
	''' Same as Replacenull but without the four-character cut or the leading-zero fix.
	''' </summary>
	Function Replacenull1(value)
		if value & "" = "" Then
			Replacenull1 = "&nbsp;"
		Else
			Replacenull1 = Server.HtmlEncode(value & "")
		End If
    End Function '实质性工时转换为PH
	''' <summary>
	''' Adding 0.00001 lifts values lying just under a rounding step, so 0.249999 becomes 0.250009
	''' and shows as "0.3" with one decimal. A leading "." from the regional format gets a "0" in
	''' front.
	''' </summary>
	Function WorktTimeShow(dblWt)
		If dblWt & "" = "" Then
			WorktTimeShow = "&nbsp;"
		Else
			WorktTimeShow = formatnumber(dblWt + 0.00001, 1, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
			If Left(WorktTimeShow, 1) = "." Then WorktTimeShow = "0" & WorktTimeShow
		End If
	End Function

	''' <summary>
	''' Two-decimal version of WorktTimeShow: 0.124995 is lifted to 0.125005 and shows as "0.13".
	''' </summary>
	Function WorktTimeShow2(dblWt)
		If dblWt & "" = "" Then
			WorktTimeShow2 = "&nbsp;"
		Else
			WorktTimeShow2 = formatnumber(dblWt + 0.00001, 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
			If Left(WorktTimeShow2, 1) = "." Then WorktTimeShow2 = "0" & WorktTimeShow2
		End If
	End Function

	''' <summary>
	''' Writes the month dropdown straight to the response. It uses the page-level j as its loop
	''' counter and compares through CInt, so "03" and 3 both select the third option; values and
	''' labels are zero-padded.
	''' </summary>
	Function SelMonth(sMonth,sCtlName)
		response.write("<select name=" + sCtlName + " id=""sel_mon"" class=""inputd"" >")
		for j = 1 to 12
			if j = cint(sMonth) Then
				Response.write("<option value=""" & UpStringZero(j,2) & """ selected>" & Upstringzero(j,2) & seldenix.common.utils.getRes("pdaily_res", "pd_month") & "</option>")
			Else
				Response.write("<option value=""" & UpStringZero(j,2) & """>" & upstringzero(j,2) & seldenix.common.utils.getRes("pdaily_res", "pd_month") & "</option>")
			end if
		next
		response.write("</select>")
	End Function

	''' <summary>
	''' Left-pads s with zeros until Len reaches lmax, so "7" with lmax 2 gives "07"; input as long
	''' as lmax or longer is returned unchanged.
	''' </summary>
	Function UpStringZero(s, lmax)
		UpStringZero = s
		If Len(s) < lmax Then
			UpStringZero = New String("0"c, CInt(lmax - Len(s))) & s
		End If
	End Function

	''' <summary>
	''' Empty input becomes "0" so later numeric conversion has a value. A non-empty value2 acts as
	''' a maximum length, so ("12345", 3) gives "123"; callers here pass "", which only applies the
	''' empty-to-zero rule.
	''' </summary>
	Function Replaceintnull(value1, value2)
		If value1 & "" = "" Then
			Replaceintnull = "0"
		ElseIf (value2 <> "") Then
			If Len(value1 & "") > value2 Then
				Replaceintnull = Left(value1, value2)
			Else
				Replaceintnull = value1
			End If
		Else
			Replaceintnull = value1
		End If
	End Function

	''' <summary>
	''' Writes rows as it goes instead of returning markup, and adds every numeric column into the
	''' page's sum_ fields.
	''' </summary>
	Function getTheSummary()
		' For a single month the query also groups by a.ucheck and a.inputtime to fill the
		' work-number tooltip, so a user whose month_score rows differ in those columns gets more
		' than one row. The yearmonth range is inclusive at both ends.
		If sstartyearmonth = sendyearmonth Then
			strSQL = " SELECT a.inputtime,c.gguid,c.ucd,c.uname AS buname,c.worknumber AS bworknumber," _
			& "c.teclevel AS btechlevel,c.headshiplevel AS bheadshiplevel,c.status,a.ucheck," _
			& " SUM(a.wtfact) AS wtfact,SUM(a.wtover) AS wtover,SUM(a.wtweekend) AS wtweekend,SUM(a.wtspecail) AS wtspecail,SUM(a.wtaffairrest) AS wtaffairrest,SUM(a.wtrest) AS wtrest," _
			& "SUM(a.wtcalculate) AS wtcalculate,SUM(a.monthfix) AS monthfix,SUM(a.finishmoney) AS finishmoney," _
			& "SUM(a.basebonus) AS basebonus,SUM(a.workbonus) AS workbonus,SUM(a.tlallowance) AS tlallowance," _
			& "SUM(a.hlallowance) AS hlallowance,SUM(a.quotiety) AS quotiety,SUM(a.telephonefee) AS telephonefee,SUM(a.trafficfee) AS trafficfee," _
			& "SUM(a.factpay) AS factpay " _
			& "FROM sys_user AS c LEFT JOIN month_score AS a ON a.uguid=c.gguid " _
			& "WHERE " & sWhere & " c.isvalid='Y' AND a.yearmonth>=" & seldenix.common.utils.SqlEncodeUnicode(sstartyearmonth) _
			& "  AND a.yearmonth<=" & seldenix.common.utils.SqlEncodeUnicode(sendyearmonth) _
			& " AND a.checked='Y' AND (c.status<>'N' or a.yearmonth<>'') " _
			& " GROUP BY c.gguid,c.ucd,c.uname,c.worknumber,c.teclevel,c.headshiplevel,c.status ,a.ucheck,a.inputtime " _
			& " ORDER BY c.worknumber,c.ucd"
		Else
			' For a range of months the rows are grouped only by user columns, so each user's
			' months add up into one row with no evaluator tooltip.
			strSQL = " SELECT c.gguid,c.ucd,c.uname AS buname,c.worknumber AS bworknumber," _
			& "c.teclevel AS btechlevel,c.headshiplevel AS bheadshiplevel,c.status," _
			& " SUM(a.wtfact) AS wtfact,SUM(a.wtover) AS wtover,SUM(a.wtweekend) AS wtweekend,SUM(a.wtspecail) AS wtspecail,SUM(a.wtaffairrest) AS wtaffairrest,SUM(a.wtrest) AS wtrest," _
			& "SUM(a.wtcalculate) AS wtcalculate,SUM(a.monthfix) AS monthfix,SUM(a.finishmoney) AS finishmoney," _
			& "SUM(a.basebonus) AS basebonus,SUM(a.workbonus) AS workbonus,SUM(a.tlallowance) AS tlallowance," _
			& "SUM(a.hlallowance) AS hlallowance,SUM(a.quotiety) AS quotiety,SUM(a.telephonefee) AS telephonefee,SUM(a.trafficfee) AS trafficfee," _
			& "SUM(a.factpay) AS factpay " _
			& "FROM sys_user AS c LEFT JOIN month_score AS a ON a.uguid=c.gguid " _
			& "WHERE " & sWhere & " c.isvalid='Y' AND a.yearmonth>=" & seldenix.common.utils.SqlEncodeUnicode(sstartyearmonth) _
			& "  AND a.yearmonth<=" & seldenix.common.utils.SqlEncodeUnicode(sendyearmonth) _
			& " AND a.checked='Y' AND (c.status<>'N' or a.yearmonth<>'') " _
			& " GROUP BY c.gguid,c.ucd,c.uname,c.worknumber,c.teclevel,c.headshiplevel,c.status " _
			& " ORDER BY c.worknumber,c.ucd"
		End If	
		Dim str1
		' A non-zero return from OpenDbRst means the query failed; the error resource is written
		' and the response ends, so no partial table follows.
		If seldenix.common.db.OpenDbRst("", strSQL, objRst, True) <> 0 Then
			Response.Write(seldenix.common.utils.getRes("pub_res", "gsDataBaseError"))
			Response.End()
		End If
		' i numbers the rows: odd rows get class td1, and the id td<i> is what the highlight and
		' restore handlers target.
		i = 0
		While Not objRst.Eof
			i = i + 1
			If i Mod 2 <> 0 Then
				str1 = str1 & "<tr class=""td1"" id=td" & i & " OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','td1')"">" & vbCrLf
			Else
				str1 = str1 & "<tr id=td" & i & " OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','')"">" & vbCrLf
			End If
			' The evaluator name and input time appear only when wtcalculate has a value and the
			' report covers one month; GetUserNm fills ucheck1 and ucheck, and the title uses
			' ucheck.
			If Trim(objRst("wtcalculate").Value.ToString()) <> "" Then
				If sstartyearmonth = sendyearmonth Then
					call seldenix.common.utils.GetUserNm(objRst("ucheck").Value.ToString(), ucheck1, ucheck)
					str1 = str1 & "<td align=""center"" title='" & seldenix.common.utils.getRes("pdaily_res", "ptEVALPERSON") & HtmlAttrEncode(ucheck & "") & "&nbsp;&nbsp;" & seldenix.common.utils.getRes("pdaily_res", "ptEVALINPUTTIME") & HtmlAttrEncode(objRst("inputtime").Value.ToString()) & "'>" & Replacenull(objRst("bworknumber").Value.ToString()) & "</td>" & vbCrLf
				Else
					str1 = str1 & "<td align=""center"" >" & Replacenull(objRst("bworknumber").Value.ToString()) & "</td>" & vbCrLf
				End If
			Else
				str1 = str1 & "<td align=""center"">" & Replacenull(objRst("bworknumber").Value.ToString()) & "</td>" & vbCrLf
			End If
			' The name cell links to the daily report search for this user over sdate1..sdate2,
			' and its title joins the tech-level and headship descriptions.
			str1 = str1 & "<td nowrap height=""8"" align=""center"" title=""" & HtmlAttrEncode(seldenix.common.utils.getTechLevelValue(objRst("btechlevel").Value.ToString (), "tldesc") & " " & seldenix.common.utils.getHeadShipValue (objRst ("bheadshiplevel").Value.ToString (), "hldesc")) & """><A href=javascript:openwin800('drpt_search.aspx?txtuguid=" & objRst ("gguid").Value.ToString () & "&txtdate1=" & sdate1 & "&txtdate2=" & sdate2 & "');>"
			' The logged-in user's own name is shown in red.
			If objRst ("gguid").Value.ToString () & "" = uguid & "" Then str1 = str1 & "<font color=red>"
			str1 = str1 & Replacenull1(objRst ("buname").Value.ToString ()) & "</A></td>" & vbCrLf

			' Replaceintnull turns a missing tech level into "0" before the lookup, and
			' Replacenull cuts the description to four characters.
			str1 = str1 & "<td align=""center"" nowrap>" & Replacenull(seldenix.common.utils.getTechLevelValue(Replaceintnull(objRst("btechlevel").Value.ToString (), ""), "tldesc")) & "</td>" & vbCrLf
			' Gets this user's hour totals from the daily records into the sw* fields so the next
			' six cells can check them against the stored monthly sums.
			Call seldenix.common.utils.getUserProjDailyWorkTime(objRst ("gguid").Value.ToString (), "", sdate1, sdate2, swtfact, "", swtover, "", swtweekend, "", swtspecail, "", swtcalculate, swtaffairrest, swtrest)
			' Each of these six lines compares the recalculated value with the stored sum as
			' strings; any difference, including the same number written another way, shows the
			' stored value in red with the recalculated one as the tooltip.
			If swtfact <> objRst ("wtfact").Value.ToString () Then str1 = str1 & "<td align=""right"" title='" & seldenix.common.utils.WorkTimeConvert (swtfact, 1, 2) & "'><font color=red>" & WorktTimeShow(seldenix.common.utils.WorkTimeConvert (Replaceintnull(objRst ("wtfact").Value.ToString (), ""), 1, 2)) & "</font></td>" & vbCrLf Else str1 = str1 & "<td align=""right"">" & WorktTimeShow(seldenix.common.utils.WorkTimeConvert (Replaceintnull(objRst ("wtfact").Value.ToString (), ""), 1, 2)) & "</td>" & vbCrLf
			If swtover <> objRst ("wtover").Value.ToString () Then str1 = str1 & "<td align=""right"" title='" & seldenix.common.utils.WorkTimeConvert (swtover, 1, 2) & "'><font color=red>" & WorktTimeShow(seldenix.common.utils.WorkTimeConvert (Replaceintnull(objRst ("wtover").Value.ToString (), ""), 1, 2)) & "</font></td>" & vbCrLf Else str1 = str1 & "<td align=""right"" >" & WorktTimeShow(seldenix.common.utils.WorkTimeConvert (Replaceintnull(objRst ("wtover").Value.ToString (), ""), 1, 2)) & "</td>" & vbCrLf
			If swtweekend <> objRst ("wtweekend").Value.ToString () Then str1 = str1 & "<td align=""right"" title='" & seldenix.common.utils.WorkTimeConvert (swtweekend, 1, 2) & "'><font color=red>" & WorktTimeShow(seldenix.common.utils.WorkTimeConvert (Replaceintnull(objRst ("wtweekend").Value.ToString (), ""), 1, 2)) & "</font></td>" & vbCrLf Else str1 = str1 & "<td align=""right"" >" & WorktTimeShow(seldenix.common.utils.WorkTimeConvert (Replaceintnull(objRst ("wtweekend").Value.ToString (), ""), 1, 2)) & "</td>" & vbCrLf
			If swtspecail <> objRst ("wtspecail").Value.ToString () Then str1 = str1 & "<td align=""right"" title='" & seldenix.common.utils.WorkTimeConvert (swtspecail, 1, 2) & "'><font color=red>" & WorktTimeShow(seldenix.common.utils.WorkTimeConvert (Replaceintnull(objRst ("wtspecail").Value.ToString (), ""), 1, 2)) & "</font></td>" & vbCrLf Else str1 = str1 & "<td align=""right"" >" & WorktTimeShow(seldenix.common.utils.WorkTimeConvert (Replaceintnull(objRst ("wtspecail").Value.ToString (), ""), 1, 2)) & "</td>" & vbCrLf
			If swtaffairrest <> objRst ("wtaffairrest").Value.ToString () Then str1 = str1 & "<td align=""right"" title='" & seldenix.common.utils.WorkTimeConvert (swtaffairrest, 1, 2) & "'><font color=red>" & WorktTimeShow(seldenix.common.utils.WorkTimeConvert (Replaceintnull(objRst ("wtaffairrest").Value.ToString (), ""), 1, 2)) & "</font></td>" & vbCrLf Else str1 = str1 & "<td align=""right"" >" & WorktTimeShow(seldenix.common.utils.WorkTimeConvert (Replaceintnull(objRst ("wtaffairrest").Value.ToString (), ""), 1, 2)) & "</td>" & vbCrLf
			If swtrest <> objRst ("wtrest").Value.ToString () Then str1 = str1 & "<td align=""right"" title='" & seldenix.common.utils.WorkTimeConvert (swtrest, 1, 2) & "'><font color=red>" & WorktTimeShow(seldenix.common.utils.WorkTimeConvert (Replaceintnull(objRst ("wtrest").Value.ToString (), ""), 1, 2)) & "</font></td>" & vbCrLf Else str1 = str1 & "<td align=""right"" >" & WorktTimeShow(seldenix.common.utils.WorkTimeConvert (Replaceintnull(objRst ("wtrest").Value.ToString (), ""), 1, 2)) & "</td>" & vbCrLf

			' iSpanDate is read right after this call, and planned work time is span times load,
			' so a span of 20 and a load of 8 gives 160.
			lOverLoad = seldenix.common.utils.GetNewOverLoad("", objRst("gguid").Value.ToString(), sdate1, sdate2, 0, "", "", "", iSpanDate, "")
			iPlanWorkTime = iSpanDate * lOverLoad

			' Sums worktime on checked task entries in range for tasks that have a type and list
			' this user as testuguid. The bigint cast keeps the SUM from overflowing int, and
			' dividing by 60 is integer division, so 150 gives 2.
			strSql = "SELECT SUM(cast(daily_taskcontent.worktime as bigint))/60 AS CostTime FROM daily_taskcontent INNER JOIN "
			strSql = strSql & " prm_task ON daily_taskcontent.tguid = prm_task.gguid  "
			strSql = strSql & " WHERE (prm_task.tasktp <> '') AND (prm_task.testuguid = '" & objRst("gguid").Value.ToString() & "') AND (daily_taskcontent.checkstate = 'Y') "
			strSql = strSql & " AND (daily_taskcontent.inputdate >= " & seldenix.common.utils.SDateTimeEnc(sdate1) & ") AND (daily_taskcontent.inputdate <= " & seldenix.common.utils.SDateTimeEnc(sdate2) & ")"
			lCostTime = seldenix.common.db.getSQLCount2("", strSql)
		
			' The cell shows cost over plan and links to the progress page for this user and date
			' range.
			str1 = str1 & "<td align=""center""><a href=""../pprm/progressbar.aspx?issubmit=Y&uguid=" & objRst("gguid").Value.ToString() & "&viewcolnum=8&chkDate=on&datStartDate=" & sdate1 & "&datFinishDate=" & sdate2 & "&chkAllPerson=on"" target=""_blank"">" & lCostTime & "&nbsp;/&nbsp;" & iPlanWorkTime & "</a></td>" & vbCrLf
			iTotalPlanWorkTime = iTotalPlanWorkTime + iPlanWorkTime
			lTotalCostTime = lTotalCostTime + lCostTime       
			
			' The second call passes "" for every slot except swtcalculate2, which it reads alone.
			Call seldenix.common.utils.getUserProjDailyWorkTime(objRst ("gguid").Value.ToString (), "", sdate1, sdate2, "", "", "", "", "", "", "", "", swtcalculate2, "", "")
			' Adds up work entries whose daily task rows are not yet checked (checkstate other
			' than 'Y') for this user in the date range; a non-zero total marks the hours cell
			' with asterisks.
			strSql = "select sum(dw.worktime) as totaltime from daily_workcontent dw " _
			& "inner join daily_taskcontent dt on dw.tcguid = dt.gguid " _
			& "where dt.inputdate>=" & seldenix.common.utils.SDateTimeEnc(sdate1) _
			& " and dt.inputdate<=" & seldenix.common.utils.SDateTimeEnc(sdate2) _
			& " and dt.checkstate<>'Y' and dt.uguid='" & objRst("gguid").Value.ToString() & "'"
			If seldenix.common.db.OpenDbRst("", strSQL, objRst1, True) <> 0 Then
				Response.Write(seldenix.common.utils.getRes("pub_res", "gsDataBaseError"))
				Response.End()
			End If
			' sncheck is used in the numeric > 0 tests below, and sncheckfmt is the display form
			' of the same total for the tooltip.
			sncheck = seldenix.common.utils.WorkTimeConvert(objRst1("totaltime").Value.ToString(),1,2)
			sncheckfmt = seldenix.common.utils.WorkTimeConvertFmt(objRst1("totaltime").Value.ToString(),1,2)	
			objRst1.Close()
			' The tooltip lists the recalculated work time, then the stored evaluated time, then
			' the unchecked total when there is one.
			str1 = str1 & "<td align=""right"" nowrap title='" & seldenix.common.utils.getRes("pdaily_res", "ptACTUALWORKTIME") & seldenix.common.utils.WorkTimeConvertFmt(swtcalculate2,1,2) & " " & seldenix.common.utils.getRes("pdaily_res", "ptEVALWORKTIME") & seldenix.common.utils.WorkTimeConvertFmt(Replaceintnull(objRst("wtcalculate").Value.ToString(),""),1,2)
		
            If sncheck > 0 Then
                str1 = str1 & " " & seldenix.common.utils.getRes("pdaily_res", "ptMONTHRPT_UCTOL") & sncheckfmt
            Else
                str1 = str1 & ""
            End If
            str1 = str1 & "'><A href=javascript:openwin800('drpt_monthrpt.aspx?seluguid=" & objRst("gguid").Value.ToString()
            str1 = str1 & "&datStartDate=" & sdate1 & "&datFinishDate=" & sdate2 & "');><b>"
            
			' Red when a stored wtcalculate exists and differs from the recalculated total;
			' asterisks on both sides mark that unchecked entries are still waiting.
			If Not (objRst("wtcalculate").Value.ToString() = "") And Not (swtcalculate2 = objRst("wtcalculate").Value.ToString()) Then str1 = str1 & "<font color=red>"
			If sncheck > 0 Then str1 = str1 & "* "
			str1 = str1 & WorktTimeShow2(seldenix.common.utils.WorkTimeConvert(Replaceintnull(objRst ("wtcalculate").Value.ToString (), ""), 1, 2))
			If sncheck > 0 Then str1 = str1 & " *"
			str1 = str1 & "</a></td>"
			' Money columns go through SFormatCurrency; quotiety alone uses SFormatDouble because
			' it is a factor, not an amount.
			str1 = str1 & "<td align=""right"">" & seldenix.common.utils.SFormatCurrency(objRst("monthfix").Value.ToString()) & "</td>" & vbCrLf
			str1 = str1 & "<td align=""right"">" & seldenix.common.utils.SFormatCurrency(objRst("finishmoney").Value.ToString()) & "</td>" & vbCrLf
			str1 = str1 & "<td align=""right"">" & seldenix.common.utils.SFormatCurrency(objRst("basebonus").Value.ToString()) & "</td>" & vbCrLf
			str1 = str1 & "<td align=""right"">" & seldenix.common.utils.SFormatCurrency(objRst("workbonus").Value.ToString()) & "</td>" & vbCrLf
			str1 = str1 & "<td align=""right"">" & seldenix.common.utils.SFormatCurrency(objRst("tlallowance").Value.ToString()) & "</td>" & vbCrLf
			str1 = str1 & "<td align=""right"">" & seldenix.common.utils.SFormatCurrency(objRst("hlallowance").Value.ToString()) & "</td>" & vbCrLf
			str1 = str1 & "<td align=""right"">" & seldenix.common.utils.SFormatDouble(objRst("quotiety").Value.ToString()) & "</td>" & vbCrLf
			str1 = str1 & "<td align=""right"">" & seldenix.common.utils.SFormatCurrency(objRst("telephonefee").Value.ToString()) & "</td>" & vbCrLf
			str1 = str1 & "<td align=""right"">" & seldenix.common.utils.SFormatCurrency(objRst("trafficfee").Value.ToString()) & "</td>" & vbCrLf
			str1 = str1 & "<td align=""right"">" & seldenix.common.utils.SFormatCurrency(objRst("factpay").Value.ToString()) & "</td>" & vbCrLf
			str1 = str1 & "</tr>" & vbCrLf
			' Each row is written as soon as it is built, and the local str1 is cleared, so output
			' streams row by row instead of growing into one string.
			response.write(str1)
			str1 = ""

			' FormatToDbl turns empty values, such as sums over no month_score rows, into 0 so the
			' totals stay numeric.
			sum_wtcalculate = sum_wtcalculate + FormatToDbl(objRst("wtcalculate").Value.ToString())
			sum_basebonus = sum_basebonus + FormatToDbl(objRst("basebonus").Value.ToString())
			sum_tlallowance = sum_tlallowance + FormatToDbl(objRst("tlallowance").Value.ToString())
			sum_hlallowance = sum_hlallowance + FormatToDbl(objRst("hlallowance").Value.ToString())
			sum_quotiety = sum_quotiety + FormatToDbl(objRst("quotiety").Value.ToString())
			sum_workbonus = sum_workbonus + FormatToDbl(objRst("workbonus").Value.ToString())
			sum_monthfix = sum_monthfix + FormatToDbl(objRst("monthfix").Value.ToString())
			sum_finishmoney = sum_finishmoney + FormatToDbl(objRst("finishmoney").Value.ToString())
			sum_factpay = sum_factpay + FormatToDbl(objRst("factpay").Value.ToString())

			sum_wtfact = sum_wtfact + FormatToDbl(objRst("wtfact").Value.ToString())
			sum_wtover = sum_wtover + FormatToDbl(objRst("wtover").Value.ToString())
			sum_wtweekend = sum_wtweekend + FormatToDbl(objRst("wtweekend").Value.ToString())
			sum_wtspecail = sum_wtspecail + FormatToDbl(objRst("wtspecail").Value.ToString())
			sum_wtaffairrest = sum_wtaffairrest + FormatToDbl(objRst("wtaffairrest").Value.ToString())
			sum_wtrest = sum_wtrest + FormatToDbl(objRst("wtrest").Value.ToString())

			
			' sum_stel and sum_stra total the same telephone and traffic columns separately from
			' the other sums.
			sum_stel = sum_stel + FormatToDbl(objRst("telephonefee").Value.ToString())
			sum_stra = sum_stra + FormatToDbl(objRst("trafficfee").Value.ToString())

			objRst.MoveNext()
		End While
		objRst.Close()
		' After the loop sum_member is the number of rows written; quotiety becomes its mean, and
		' with zero rows the division is skipped so nothing divides by zero.
		sum_member = i
		If sum_member<>0 Then
			sum_quotiety = sum_quotiety / sum_member
		End If
	End Function

	''' <summary>
	''' Empty text gives 0 (UCase does not change whether it is empty); any other text goes through
	''' CDbl, which raises InvalidCastException for text it cannot parse.
	''' </summary>
	Function FormatToDbl(sValue As String) As Double
		If UCase(sValue)="" Then
			FormatToDbl = 0
		Else
			FormatToDbl = CDbl(sValue)
		End If
	End Function
End Class
