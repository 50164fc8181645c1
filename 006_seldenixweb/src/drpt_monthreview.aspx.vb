' Builds a monthly review table of users for the logged-in viewer. Permissions decide which users
' appear, and the month comes from the posted search form or the current date. A users query
' left-joined to checked month_score rows drives a loop that appends one HTML row per user to
' strhtml. Each row adds cost and plan time, recomputed and unchecked work time, and evaluation
' scores. Running sums in the protected fields are turned into averages after the loop.
Imports seldenix.common

Public Class drpt_monthreview
Inherits System.Web.UI.Page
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
	''' <summary>
	''' Untyped fields filled by Page_Load: strhtml holds the built rows, i counts rendered rows and
	''' ld counts rendered rows with a nonzero headship level.
	''' </summary>
	Protected sdate1,sdate2,uguid,ucode,uname
	Protected sMonth,sYear,sWhere,syearmonth
	Protected str1,strSql,objRst,strhtml,objCount,sCount
	Protected i,j,k,msMsg,buname,sright,ld
	Protected swtcalculate2
	Protected objRst1,objRst2,sncheck,sncheckfmt
	Protected sum_member,sum_wtcalculate
	Protected eval_amount,eval_quality, eval_difficulty, eval_activity, eval_discipline,eval_coordination,eval_responsibility
	Protected eval_creativity, eval_guidance, eval_direction, eval_quotiety
    protected ucheck,ucheck1
	''' <summary>
	''' iTotalPlanWorkTime and lTotalCostTime start empty and accumulate each rendered row's plan
	''' and cost time.
	''' </summary>
	Public lOverLoad,iSpanDate,iPlanWorkTime,iTotalPlanWorkTime,lTotalCostTime,lCostTime
	
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		'在此处放置用户代码以初始化页面
		WriteAspHeader()
		LoginCheck()
		uguid=utils.getLoginInfo("gguid")
		call GetUserNm(uguid,ucode,uname)
		PermEnd("","g_nodrbrow")
	   ' Each filter ends in " AND " so it can sit directly before the validity condition. An empty
	   ' filter lists every valid user.
	   IF utils.getPerm("", "sys_mreportview") then
			   sWhere="" 
		  Else
			   ' With sys_paddnew the viewer sees themself, users whose senior is the viewer, and
			   ' users whose senior's senior is the viewer. Otherwise only the viewer and direct
			   ' subordinates are listed.
			   if utils.getPerm("", "sys_paddnew") then
				   sWhere=" (c.gguid= '" & uguid & "' OR  c.seniormember IN( " & _
" SELECT b.gguid " & _
" FROM sys_user AS b" & _
" WHERE " & _
" (b.gguid ='" & uguid & "' OR b.seniormember='" & uguid & "') ) ) AND "
				 else
				   sWhere=" (c.gguid= '" & uguid & "' OR  c.seniormember IN( " & _
" SELECT b.gguid " & _
" FROM sys_user AS b" & _
" WHERE " & _
" b.gguid ='" & uguid & "' ) ) AND "
			end if
     end if
		' A posted search uses the form's year and month, and anything else falls back to the
		' current month.
		if Trim(request.form("sear"))="search" Then
	'溢出参数后，自动搜索
			sYear = request.form("txtYear")
			sMonth = request.form("sel_mon")
			call getReportDuration(sYear & "/" & sMonth & "/1", sdate1, sdate2)
			' Right("00" & sMonth, 2) pads a one-digit month, so "3" becomes "03" and the key is
			' always year plus two month digits.
			syearmonth = sYear & Right("00" & sMonth, 2)
		Else
			'缺省是当月
			sYear=UpStringZero(Year(now().date),4)
			sMonth=UpStringZero(Month(now().date),2)
			' The outputs of this call are replaced by the next call, so the range is taken from
			' the first day of the current month.
			call getReportDuration("",sdate1, sdate2)
			call getReportDuration(sYear & "/" & sMonth & "/1", sdate1, sdate2)
			syearmonth = sYear & Right("00" & sMonth, 2)
		End if
		' The LEFT JOIN keeps users with no checked score for the month, and their a.* columns
		' come back empty.
		strSql = "SELECT c.gguid,c.ucd,c.uname AS buname,c.worknumber AS bworknumber ,c.teclevel AS btechlevel,c.headshiplevel AS bheadshiplevel, c.status,a.* FROM sys_user AS c LEFT JOIN month_score AS a ON a.uguid=c.gguid AND a.yearmonth=" & SqlEncodeUnicode(syearmonth) & " AND a.checked='Y' " & _
		"WHERE " & sWhere & " c.isvalid='Y'  ORDER BY c.worknumber,c.ucd "

		if OpenDbRst("",strSql,objrst,true) <> 0 Then
			response.Write(utils.getRes("pub_res","gsDataBaseError"))
			response.End()
		end if
		i=0
		ld=0
		' The loop only advances through the MoveNext in each branch, so a new branch must also
		' move the recordset.
		Do While Not objRst.Eof
			' Users with status N are hidden only when they have no score row for the month; those
			' with a checked score still appear.
			if Objrst("status").Value.ToString = "N" And  Objrst("yearmonth").Value.ToString & "" = "" then
				Objrst.MoveNext
			Else
				i=i+1
				' Odd rows get class td1, and the mouse-out handler restores that class; the id
				' tdN ties each row to its highlight handlers.
				if (i mod 2)<>0 Then
					strhtml=strhtml & "<tr class=""td1"" id=td" & i & " OnMouseOver=""Hightlight_bg('td" &  i & "')"" OnMouseOut=""Restore_bg('td" & i & "','td1')"">" & vbcrlf
				Else
					strhtml=strhtml & "<tr id=td" & i & " OnMouseOver=""Hightlight_bg('td" &  i & "')"" OnMouseOut=""Restore_bg('td" & i & "','')"">" & vbcrlf
				End If

				if Not Trim(Objrst("wtcalculate").Value.ToString())="" then
					call GetUserNm(Objrst("ucheck").Value.ToString(),ucheck1,ucheck)
			     strhtml=strhtml & "<td align=""center"" title='" & utils.getRes("pdaily_res","ptEVALPERSON") & HtmlText(ucheck) & "&nbsp;&nbsp;" & utils.getRes("pdaily_res","ptEVALINPUTTIME") & HtmlText(Objrst("inputtime").Value.ToString()) & "'>" & Replacenull(Objrst("bworknumber").Value.ToString()) & "</td>" & vbcrlf
				 else
			     strhtml=strhtml & "<td align=""center"">" & Replacenull(Objrst("bworknumber").Value.ToString()) & "</td>" & vbcrlf
			     end if
			     strhtml=strhtml & "<td nowrap height=""8"" align=""center"" title=""" & utils.getTechLevelValue(Objrst("btechlevel").Value.ToString(),"tldesc") & " " & utils.getHeadShipValue(Objrst("bheadshiplevel").Value.ToString(),"hldesc") & """><A href=javascript:openwin800('drpt_search.aspx?txtuguid=" & Objrst("gguid").Value.ToString()  & "&txtdate1=" & sdate1 & "&txtdate2=" & sdate2 & "');>"
         	    ' The viewer's own row shows the name in red.
         	    if Objrst("gguid").Value.ToString() & "" = uguid & "" then
				  strhtml = strhtml & "<font color=red>"
				 end if 
				strhtml = strhtml & Replacenull1(Objrst("buname").Value.ToString()) & "</A></td>" & vbcrlf
		'取人员月度计划工时
				lOverLoad=utils.GetNewOverLoad("", Objrst("gguid").Value.ToString(),sdate1,sdate2,0,"","","",iSpanDate,"")
				' Plan time is load times iSpanDate as left by GetNewOverLoad, e.g. 8 × 22 = 176.
				iPlanWorkTime=lOverLoad*iSpanDate

				' Sums checked task-content minutes for typed tasks where this user is testuguid
				' in the range. The bigint division by 60 truncates, so 150 minutes gives 2.
				strSql = "SELECT SUM(cast(daily_taskcontent.worktime as bigint))/60 AS CostTime FROM daily_taskcontent INNER JOIN "
				strSql = strSql & " prm_task ON daily_taskcontent.tguid = prm_task.gguid  "
				strSql = strSql & " WHERE (prm_task.tasktp <> '') AND (prm_task.testuguid = '" & Objrst("gguid").Value.ToString() & "') AND (daily_taskcontent.checkstate = 'Y') "
				strSql = strSql & " AND (daily_taskcontent.inputdate >=" & SDateTimeEnc(sdate1) & ") AND (daily_taskcontent.inputdate <= " & SDateTimeEnc(sdate2) & ")"
				lCostTime = getSQLCount2("",strSql)
				strhtml = strhtml & "<td align=""center""><a href=""../pprm/progressbar.aspx?issubmit=Y&uguid=" & Objrst("gguid").Value.ToString() & "&viewcolnum=8&chkDate=on&datStartDate=" & sdate1 & "&datFinishDate=" & sdate2 & "&chkAllPerson=on"" target=""_blank"">" & lCostTime & "&nbsp;/&nbsp;" & iPlanWorkTime & "</a></td>" & vbcrlf
				iTotalPlanWorkTime = iTotalPlanWorkTime + iPlanWorkTime
				lTotalCostTime = lTotalCostTime + lCostTime

				' swtcalculate2 receives the recomputed actual project time, which is compared
				' with the stored evaluated time below.
				call getUserProjDailyWorkTime(Objrst("gguid").Value.ToString(),"",sdate1, sdate2,"","","","","","","","",swtcalculate2,"","")
				' Sums work time still unchecked in the range; when positive it adds tooltip text
				' and surrounds the evaluated time with asterisks.
				strSql = "select sum(dw.worktime) as totaltime from daily_workcontent dw inner join daily_taskcontent dt on dw.tcguid = dt.gguid where dt.inputdate>=" & SDateTimeEnc(sdate1) & " and dt.inputdate<=" & SDateTimeEnc(sdate2) & " and dt.checkstate<>'Y' and dt.uguid='" & Objrst("gguid").Value.ToString() & "'"
				if OpenDbRst("",strSql,objrst1,true) <> 0 Then
					response.Write(utils.getRes("pub_res","gsDataBaseError"))
					response.End()
				End If
				sncheck=utils.WorkTimeConvert(objrst1("totaltime").Value.ToString(), 1,2)
				sncheckfmt=utils.WorkTimeConvertFmt(objrst1("totaltime").Value.ToString(), 1,2)
				strhtml = strhtml & "<td align=""center"" title='" & utils.getRes("pdaily_res","ptACTUALWORKTIME") &WorkTimeConvertFmt(swtcalculate2, 1,2) 

			  strhtml = strhtml & " " & utils.getRes("pdaily_res","ptEVALWORKTIME") & utils.WorkTimeConvertFmt( Replaceintnull(Objrst("wtcalculate").Value.ToString(),""),1,2)
			If sncheck>0  then
				strhtml = strhtml & " " & utils.getRes("pdaily_res","ptMONTHRPT_UCTOL") & sncheckfmt
		    else 
				strhtml = strhtml & ""
			end if 	
            
		    strhtml = strhtml & "'><A href=javascript:openwin800('drpt_monthrpt.aspx?seluguid=" & Objrst("gguid").Value.ToString() & "&datStartDate=" & sdate1 & "&datFinishDate=" & sdate2 & "');>"
'实际工时聚人员
			if Not(Objrst("wtcalculate").Value.ToString() = "") AndAlso not(swtcalculate2 = Objrst("wtcalculate").Value.ToString()) then
				strhtml = strhtml & "<font color=red>"
			end if 
			if sncheck>0  then
				strhtml = strhtml & "* "			
			end if 	
			strhtml = strhtml & WorkTimeConvert(Replaceintnull(Objrst("wtcalculate").Value.ToString(),""), 1,2)
			if sncheck>0 then
				strhtml = strhtml & " *"
				end if 	
			strhtml = strhtml & "</a></td>" & vbcrlf
			strhtml = strhtml & "<td align=""center"">" & Replacenull(Objrst("amount").Value.ToString()) & "</td>" & vbcrlf
			strhtml = strhtml & "<td align=""center"">" & Replacenull(Objrst("quality").Value.ToString()) & "</td>" & vbcrlf
			strhtml = strhtml & "<td align=""center"">" & Replacenull(Objrst("difficulty").Value.ToString()) & "</td>" & vbcrlf
			strhtml = strhtml & "<td align=""center"">" & Replacenull(Objrst("activity").Value.ToString()) & "</td>" & vbcrlf
			strhtml = strhtml & "<td align=""center"">" & Replacenull(Objrst("discipline").Value.ToString()) & "</td>" & vbcrlf
			strhtml = strhtml & "<td align=""center"">" & Replacenull(Objrst("coordination").Value.ToString()) & "</td>" & vbcrlf
		    strhtml = strhtml & "<td align=""center"">" & Replacenull(Objrst("responsibility").Value.ToString()) & "</td>" & vbcrlf
    ''''计算平均分
			If Objrst("bheadshiplevel").Value.ToString() = "0" OR  Objrst("bheadshiplevel").Value.ToString() & "" = "" then
				strhtml = strhtml & "<td align=""center"">&nbsp;</td>" & vbcrlf
				strhtml = strhtml & "<td align=""center"">&nbsp;</td>" & vbcrlf
				strhtml = strhtml & "<td align=""center"">&nbsp;</td>" & vbcrlf
			Else
				  ld=	ld+1
				strhtml = strhtml & "<td align=""center"">" & Replacenull(Objrst("creativity").Value.ToString()) & "</td>" & vbcrlf
				strhtml = strhtml & "<td align=""center"">" & Replacenull(Objrst("guidance").Value.ToString()) & "</td>" & vbcrlf
				strhtml = strhtml & "<td align=""center"">" & Replacenull(Objrst("direction").Value.ToString()) & "</td>" & vbcrlf
			End If	
				strhtml = strhtml & "<td align=""center"">" & Replacenull(Objrst("quotiety").Value.ToString()) & "</td></tr>" & vbcrlf

			' Rows without a score add 0 through FormatToDbl, so they lower the averages. Two
			' users with amounts 8 and none average 4.
			sum_wtcalculate=sum_wtcalculate+utils.WorkTimeConvert( Replaceintnull(Objrst("wtcalculate").Value.ToString(),""), 1,2)
			eval_amount=eval_amount+FormatToDbl(Objrst("amount").Value.ToString())
			eval_quality=eval_quality+FormatToDbl(Objrst("quality").Value.ToString())
			eval_difficulty=eval_difficulty+FormatToDbl(Objrst("difficulty").Value.ToString())
			eval_activity=eval_activity+FormatToDbl(Objrst("activity").Value.ToString())
			eval_discipline=eval_discipline+FormatToDbl(Objrst("discipline").Value.ToString())
			eval_coordination=eval_coordination+FormatToDbl(Objrst("coordination").Value.ToString())
			eval_responsibility=eval_responsibility+FormatToDbl(Objrst("responsibility").Value.ToString())
			eval_creativity=eval_creativity+FormatToDbl(Objrst("creativity").Value.ToString())
			eval_guidance=eval_guidance+FormatToDbl(Objrst("guidance").Value.ToString())
			eval_direction=eval_direction+FormatToDbl(Objrst("direction").Value.ToString())
			eval_quotiety=eval_quotiety+FormatToDbl(Objrst("quotiety").Value.ToString())
		     '''''2007-7-13 增加wtcalculate 转换数字

			objrst.movenext
			End if
		Loop

'计算平均值
		sum_member=i
		' The guard avoids dividing by zero when no row was rendered.
		If sum_member<>0 Then
			eval_amount=eval_amount/sum_member
			eval_quality=eval_quality/sum_member
			eval_difficulty=eval_difficulty/sum_member
			eval_activity=eval_activity/sum_member
			eval_discipline=eval_discipline/sum_member
			eval_coordination=eval_coordination/sum_member
			eval_responsibility=eval_responsibility/sum_member
			eval_quotiety=eval_quotiety/sum_member
		End If

		' These three averages divide by ld, the count of leader rows. Their sums come from every
		' rendered row, though non-leader values are usually empty and add 0.
		If ld<>0 Then
			eval_creativity=eval_creativity/ld
			eval_guidance=eval_guidance/ld
			eval_direction=eval_direction/ld
		End If
End Sub

	''' <summary>
	''' Empty gives 0; any other text goes to CDbl, which throws on non-numeric input.
	''' </summary>
	Function FormatToDbl(ByVal sValue As String) As Double
		If ucase(sValue) = "" Then
			FormatToDbl = 0
		Else
			FormatToDbl = CDbl(sValue)
		End If
	End Function

	''' <summary>
	''' Blank becomes a non-breaking space so table cells keep their borders. A leading-dot value
	''' gets a zero first, then at most 4 characters are kept and encoded: ".75" becomes "0.75",
	''' "12.345" becomes "12.3".
	''' </summary>
	Function Replacenull(ByVal value)
		If value & "" = "" Then
			Replacenull = "&nbsp;"
		Elseif left(value, 1) = "." Then
			Replacenull = "0" & value
			Replacenull = HtmlText(left(Replacenull, 4))
		Else
			Replacenull = HtmlText(left(value, 4))
		End If
	End Function

	''' <summary>
	''' Apostrophes are encoded as well because values are placed inside single-quoted title
	''' attributes.
	''' </summary>
	Private Function HtmlText(ByVal value) As String
		Return Server.HtmlEncode(value & "").Replace("'", "&#39;")
	End Function
	''' <summary>
	''' Like Replacenull but keeps the whole value, which suits names.
	''' </summary>
	Function Replacenull1(ByVal value)
		If value & "" = "" Then
			Replacenull1 = "&nbsp;"
		Else
			Replacenull1 = HtmlText(value)
		End If
	End Function

	''' <summary>
	''' Writes the month dropdown straight to the response, selecting the option equal to sMonth, so
	''' "07" selects month 7. It uses the shared field j as counter, and Cint throws on a
	''' non-numeric sMonth.
	''' </summary>
	Function SelMonth(ByVal sMonth)
		response.Write("<select name=""sel_mon"" id=""sel_mon"" class=""inputd"" >")
		FOR j = 1 to 12
			if j = Cint(sMonth) then
				response.Write("<option value=""" & UpStringZero(j,2) & """ selected>" & UpStringZero(j,2) & utils.getRes("pdaily_res","pd_month") & "</option>")
			Else
				response.Write("<option value=""" & UpStringZero(j,2) & """>" & UpStringZero(j,2) & utils.getRes("pdaily_res","pd_month") & "</option>")
			End if
		Next
		response.Write("</select>")
	End Function
	''' <summary>
	''' Pads on the left with zeros to lmax characters: 7 with width 2 gives "07". Longer input is
	''' returned unchanged.
	''' </summary>
	Function UpStringZero(s, lmax)
	'在输入数字前加零
		UpStringZero = s
		if Len(s) < lmax then
			UpStringZero = New String("0"c, lmax - Len(s)) & s
			End if
	End Function
	''' <summary>
	''' Empty gives "0". A non-empty value2 acts as a maximum length, so ("12345", "3") gives "123",
	''' and every other value is returned as is.
	''' </summary>
	Function Replaceintnull(ByVal value1, ByVal value2) 
	'其它，返回本身
	If value1 & "" = "" Then
	   Replaceintnull = "0"
	Elseif value2 & "" <> "" Then
		if Len(value1 & "") > value2 then
		Replaceintnull =Left(value1 & "", Cint(value2))
		Else
		Replaceintnull = value1
		End if
	Else 
		Replaceintnull = value1
	End if
	End Function
End Class
