' Estimates project work hours up to a given day. It also builds a stacked bar chart of weighted
' object states, sampled at evenly spaced dates. getEstimateWorktime reads the latest open
' estimate for each version and falls back to the planned work time once the plan start has
' passed. For the chart, DrawQulityTrend gets its dates from getArrayDate and passes them to
' GetQualityTrend, which calls getQalityStateNumber once per date; only then are the dates
' rewritten as MM/DD labels. When a query fails, each database routine writes a localized error
' and ends the HTTP response instead of returning.
Imports System.Web
Imports System.Diagnostics.Debug
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports seldenix.license.License


Partial Public Module utils
#Region "根据项目的任务信息中的状态和开始结束时间、应该使用的工时信息估算当このバー日VER_ADD应累计多少"
	''' <summary>
	''' Returns the estimated work time as of nowdate. With an empty vguid it sums one value per
	''' version of project pguid; otherwise it returns the value for that version alone. For each
	''' version, the newest row with state 'O' and an ESTIMATE, FROM_VER or FROM_VER_ADD report type
	''' wins. Failing that, planprojworktime is used once nowdate reaches planstartdate, and 0
	''' before then.
	''' </summary>
	Public Function getEstimateWorktime(ByVal pguid, ByVal vguid, ByVal nowdate)
		Dim rsTemp, rsTemp1

		Dim strSql As String
		Dim dEstimateWorktime
		' Starts at 0, so if no versions are found the sum stays 0.
		Dim sEstimateWorktime As Double
		Dim sWorktime As String  'クエリー出来るデータ
		Dim sPlanstartdate As String
		Dim sGGuid

		'リクエストのパラメータをチェック
		if vguid = "" then

			'１．VERのguidを取得

			strSql = "select gguid from sys_pver where pguid=" & SqlEncode(pguid)
			' A nonzero result means the query failed, and the request stops here without a value
			' being returned.
			if Database.OpenDbRst("", strSql, rsTemp1, False) <> 0 then
				HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
				HttpContext.Current.Response.End()
			end if
			Do While Not rsTemp1.Eof

				sGGuid = rsTemp1("gguid").Value.ToString()

				strSql = "select top 1 estimate_worktime "
				strSql = strSql & " from proj_state "
				strSql = strSql & " where vguid=" & SqlEncode(sGGuid) & " and state='O' and (report_type=" & SqlEncodeUnicode("ESTIMATE")
				' Comparing against the start of the next day keeps every estimate made at any
				' time on nowdate itself; descending order with top 1 picks the latest one.
				strSql = strSql & " or report_type=" & SqlEncodeUnicode("FROM_VER") & " or report_type=" & SqlEncodeUnicode("FROM_VER_ADD") & ") and estimate_time<" & SDateTimeEnc(DateAdd("d", 1, CDate(nowdate).Date()))
				strSql = strSql & " order by estimate_time desc"

				if Database.OpenDbRst("", strSql, rsTemp, False) <> 0 then
					HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
					HttpContext.Current.Response.End()
				end If

				'ESTIMATE 取得できない場合

				if not rsTemp.Eof Then

					sWorktime = rsTemp("estimate_worktime").Value.ToString() & ""

				else

					'バージョを取得

					sPlanstartdate = getProjVerValue(pguid, sGGuid, "planstartdate") & ""

					' A missing or unparseable plan start date is treated the same as a date not
					' yet reached.
					If IsDate(sPlanstartdate) Then

						'＜計画开始时间を超える、見積りできる

						If CDate(nowdate) >= CDate(sPlanstartdate) then

							sWorktime = getProjVerValue(pguid, sGGuid, "planprojworktime") & ""

						Else

							'日付を超えない、見積りできない
							sWorktime = 0

						End IF

					Else

							'日付を超えない、見積りできない
							sWorktime = 0

					End If
				end If
				' Empty or non-numeric stored values add 0 instead of raising a conversion error.
				if not IsNumeric( sWorktime ) then

					dEstimateWorktime = 0

				Else

					dEstimateWorktime= CDbl(sWorktime)

				end If
				sEstimateWorktime = sEstimateWorktime + dEstimateWorktime

				rsTemp1.MoveNext()
			Loop

		Else
			'２．指定されたVERのguidから取得される
			'お客さんに指定されたVER版のESTIMATE取得
			strSql = "select top 1 estimate_worktime "
			strSql = strSql & " from proj_state "
			' Uses the same filter as the per-version query above, applied to the caller's version
			' only.
			strSql = strSql & " where vguid=" & SqlEncode(vguid) & " and state='O' and (report_type=" & SqlEncodeUnicode("ESTIMATE") & " or report_type=" & SqlEncodeUnicode("FROM_VER") & " or report_type=" &  SqlEncodeUnicode("FROM_VER_ADD") & ") and estimate_time<" & SDateTimeEnc(DateAdd("d", 1, CDate(nowdate).Date())) & " order by estimate_time desc"

			if Database.OpenDbRst("", strSql, rsTemp, False) <> 0 then
				HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
				HttpContext.Current.Response.End()
			end If
				'ESTIMATE 取得できない場合

				if not rsTemp.Eof Then

					sWorktime = rsTemp("estimate_worktime").Value.ToString() & ""

				else

					'バージョを取得

					sPlanstartdate = getProjVerValue(pguid, vguid, "planstartdate") & ""

					If IsDate(sPlanstartdate) then

						'＜計画开始时间を超える、見積りできる

						If CDate(nowdate) >= CDate(sPlanstartdate) then

							sWorktime = getProjVerValue(pguid, vguid, "planprojworktime") & ""

						Else

							'日付を超えない、見積りできない
							sWorktime = 0

						End IF

					Else

							'日付を超えない、見積りできない
							sWorktime = 0

					End If
				end If
				if not IsNumeric( sWorktime ) then

					sEstimateWorktime = 0

				Else

					sEstimateWorktime = CDbl(sWorktime)

				end If
		end if
		if IsNumeric( sEstimateWorktime ) then

			getEstimateWorktime = sEstimateWorktime

		Else

			getEstimateWorktime = 0

		end If
	end function

#End Region
'---------------------------------------------------------------------
'　処理の機能：指定した期間内にして、截止日數と期間などで、（等間隔に）期間の上限下限以内と区切る日付のデータを生成します
'
'　パラメタ　　：dStartdate	開始日付
'　　　　　　ｄFinishDate　終了日付
'　　　　　　ｌngPeriod　等間隔の單位整数
'　　　　　　ByRef ArrDate　出力配列
'
'　戻り値　：なし
'---------------------------------------------------------------------
	Public Sub getArrayDate(ByVal dStartdate As Object, ByVal dFinishDate As Object, ByVal lngperiod As Object, ByRef ArrDate() As Object)
		' All three are Integer. lngDateCount starts at 0, so a zero or non-numeric period leaves
		' it at 0, and the ReDim below then yields an empty array.
		Dim i, lngArrayLen, lngDateCount As Integer

		lngArrayLen = DateDiff("d", dStartdate, dFinishDate)

		'1．パラメタをチェックして、不当であれば、デフォルト値を設定する
		if IsDBNull(lngperiod) then
			' The count of 5 set here is replaced by the calculation below, because 7 is numeric
			' and nonzero.
			lngperiod = 7
			lngDateCount = 5			' デフォルトが7日間、5つ
		end if

		if IsNumeric(lngperiod) AndAlso lngperiod <> 0 then
			if lngArrayLen Mod lngperiod <> 0 then
				' A remainder needs one extra step so the earliest date reaches back past
				' dStartdate. For example, 30 days at period 7 gives Int(30/7)+2 = 6 dates.
				lngDateCount = Int(lngArrayLen / lngperiod) + 2
			else
				' This is an exact fit: 30 days at period 15 gives 3 dates, and the first one
				' equals dStartdate.
				lngDateCount = Int(lngArrayLen / lngperiod) + 1
			end If

		End if

		'2．日付配列を構築
		ReDim ArrDate(lngDateCount - 1)
		for i = 0 To lngDateCount - 1
			' Counts backwards from dFinishDate, so the array runs oldest first and its last entry
			' is dFinishDate. For 6 dates at period 7 the offsets are -35, -28 and so on up to 0
			' days, so the first date lands before dStartdate. Values are stored as date strings
			' in the current culture's format.
			ArrDate(i) = DateAdd("d", (i - lngDateCount + 1) * lngperiod, dFinishDate).Date.ToString()
		Next
	End Sub


'-------------------------------------------------------------------------------------
' 機能、パラメタdDateの「xxxx年xx月xx日」を「xx/xx」にフォーマットして返す
'-------------------------------------------------------------------------------------
	public function FmtDateToMMDD(dDate)
		dim sResult
		if IsDate(dDate) then
			' Month and day are padded to two digits and the year is dropped, so month 3, day 5
			' gives 03/05.
			sResult = Right("00" & CStr(Month(CDate(dDate))), 2) & _
							"/" & Right("00" & CStr(Day(CDate(dDate))), 2)
		Else
			' Input that is not a date is returned unchanged.
			sResult = dDate
		End if
		FmtDateToMMDD =	sResult
	End function

'----------------------------------------------------------------------------
'表作成時間（周）に標題（月０７１５半月３０）どのセレクトシートを返す函数
'----------------------------------------------------------------------------
	Public function getDayHtmlOptions(ovalue)
		dim	s
		s = vbcrlf
		' Appending an empty string forces a text comparison, so a numeric 7 and the string "7"
		' both select the week option. Any other value leaves no option selected.
		if ovalue & "" = "7" then
			s = s & "<option value=7 SELECTED>" & getRes("task_res","ptWeek") & "</option>"
		else
			s = s & "<option value=7 >" & getRes("task_res","ptWeek") & "</option>"
		end if

		if ovalue & "" = "15" then
			s = s & "<option value=15 SELECTED>" & getRes("task_res","ptHalfMonth") & "</option>"
		else
			s = s & "<option value=15 >" & getRes("task_res","ptHalfMonth") & "</option>"
		end if

		if ovalue & "" = "30" then
			s = s & "<option value=30 SELECTED>" &  getRes("task_res","ptMonth") & "</option>"
		else
			s = s & "<option value=30 >" & getRes("task_res","ptMonth") & "</option>"
		end if

		getDayHtmlOptions = s

	End Function
'---------------------------------------------------------------------
'　処理の機能：品質並行面グラフを生成する
'
'　パラメタ　　：lngHeight Long 柱化けの上限
'　　　　　　objType	表サポート対象物のタイブ、空の場合は、全部対象サポート
'   			 pguid プロジェクトのguid
'				  Dtstart 開始日付
'　　　　　　　ＤtEnd	終了日付
'				等間隔の単位  7 :周　　30:月
'
'　戻り値　：なし
Public Function DrawQulityTrend(ByVal lngHeight, ByVal objType, ByVal pguid, ByVal Dtstart, ByVal Dtend, ByVal Period, Optional ByVal bShowLegend = True, Optional ByVal bForJavascript = False, Optional ByVal iSplitCount = 10)
	Dim i As Integer

	Dim ArrDate() As Object
	Dim arrGraphData() As Object
	Dim objVml As New VmlBarChartWriter

	' ArrDate must still hold full dates here, because GetQualityTrend queries the state as of
	' each date; the loop below overwrites them with MM/DD labels afterwards.
	getArrayDate(Dtstart, Dtend, Period, ArrDate)

	GetQualityTrend(pguid, objType, ArrDate, arrGraphData)
	objVml.glVMLXLabelCount = iSplitCount 'ちょうど１０等分

	objVml.gbVMLShowLegend = bShowLegend
	objVml.gbForJavascript = bForJavascript

	For i = 0 To UBound(ArrDate)
		ArrDate(i) = FmtDateToMMDD(ArrDate(i))
	Next

	objVml.garrVMLLabel = ArrDate
	' These four labels pair, in order, with the four values per date that GetQualityTrend stores.
	objVml.garrVMLBarLabel = New String() {getRes("bugr_res","ptBUGR_DEALED"), getRes("infolist_res","pVERSTATE_N"), getRes("pman_res","pmDoing"), getRes("pman_res","pmUndo")}
	objVml.garrVMLData = arrGraphData	'グラフ用データ

	objVml.gsVMLXcoordinateText = getRes("bugr_res","ptDATE")
	objVml.gsVMLYcoordinateText = getRes("pdaily_res","pd_amount")
	objVml.giVMLHeight = lngHeight  'グラフ部分の上限柱化け幅（ｐｘ）	,50pxが一格
	objVml.gsVMLFillColor = "#6B9DF8"	'柱化けの一般色、指定しなかったら既定値が青色

	' The function assigns no return value of its own, so it returns Nothing.
	objVml.VMLDrawStackBarChart()
End Function

'-------------------------------------------------------------------------------------
' 機能、指定した項目指定した日付間隔のスタータス粗数値を算出する
'-------------------------------------------------------------------------------------
Public Function GetQualityTrend(ByVal pguid As Object, ByVal objType As Object, ByVal arrSplitDate() As Object, ByRef arrQulityValue As Object)

	Dim MIDate	'対象マイ日付
	Dim arrState(3)	'状態数
	Dim i	'カウント
	' This is a flat array with four slots per date: date i uses indices i*4 to i*4+3. For
	' example, 6 dates need 24 elements, and date 2 occupies indices 8 to 11.
	ReDim arrQulityValue((UBound(arrSplitDate) + 1) * 4 - 1)

	for i = 0 to UBound(arrSplitDate)
		arrState(0) = 0	'完了状態総数
		arrState(1) = 0	'再処理完了(手戻り)総数
		arrState(2) = 0	'処理中状态総数
		arrState(3) = 0	'まだ未処理状態総数

		MIDate = arrSplitDate(i).ToString()

		' Runs one database query per date and overwrites all four entries of arrState.
		getQalityStateNumber(pguid, objType, MIDate, arrState)

		arrQulityValue(i*4+0) = arrState(0)
		arrQulityValue(i*4+1) = arrState(1)
		arrQulityValue(i*4+2) = arrState(2)
		arrQulityValue(i*4+3) = arrState(3)
	Next

End Function

'-------------------------------------------------------------------------------------
' 機能、指定した項目指定した日付の状態毎粗数値を算出する
'-------------------------------------------------------------------------------------
Public Function getQalityStateNumber(ByVal pguid, ByVal objType, eDate, ByRef arrState() )
	Dim rstTemp As Object, str As String
	Dim IntState0, IntState1, IntState2, IntState3 As Integer 'stateによる粗数値
	Dim dStateWeight As Integer 'stateによった加重値
	Dim sWeight, sState As String
	IntState0 = 0	'完了状態総数
	IntState1 = 0	'再処理完了(手戻り)総数
	IntState2 = 0	'処理中状态総数
	IntState3 = 0	'まだ未処理状態総数

	' objType serves both as the table name, bracket-quoted here, and as the objtp value in the
	' history filter.
	Dim sTable As String = QuoteSqlName(objType)
	str = " select statenew,c.weight from prm_state_his a," & sTable & " c, "
	' For each object in the project, the inner query finds the latest history time before the day
	' after eDate. The outer join then takes the state recorded at that time and the object's
	' weight.
	str = str & " (select prm_state_his.mainguid AS mainguid ,max(prm_state_his.btime) AS btime"
	str = str & " from " & sTable & ", prm_state_his"
	str = str & " where(" & sTable & ".gguid = prm_state_his.mainguid)"
	str = str & " and prm_state_his.pguid=" & SqlEncode(pguid)
	str = str & " and objtp=" & SqlEncode(objType) & " AND  prm_state_his.btime < "  & SDateTimeEnc(DateAdd("d", 1, eDate))

	str = str & " GROUP BY prm_state_his.mainguid) b"

	str = str & "  where(a.mainguid = b.mainguid And a.btime = b.btime and c.gguid=a.mainguid)"

	if Database.OpenDbRst("", str, rstTemp, false) <> 0 then
		HttpContext.Current.Response.Write(getRes("pub_res","gsDataBaseError"))
		HttpContext.Current.Response.End()
	end if

	do while not rstTemp.Eof
		' Blank or non-numeric weights count as 0. CInt rounds fractional weights to the nearest
		' integer, with ties going to the even number.
		sWeight = rstTemp("weight").Value.ToString() & ""
		if not IsNumeric(sWeight) then
			dStateWeight = 0
		Else
			dStateWeight = CInt(sWeight)
		end If
		sState = rstTemp("statenew").Value.ToString() & ""
		' Each row adds its weight, not 1, to exactly one bucket. N, then Z or W, then V or O each
		' have their own bucket, and every other state goes to the in-progress bucket.
		if sState = "N" then	'完成済み
			IntState0 = IntState0 + dStateWeight
		Elseif sState = "Z" or sState = "W" then	'再処理完了
			IntState1 = IntState1 + dStateWeight
		Elseif sState = "V" or sState = "O" then	'処理おっけー
			IntState3 = IntState3 + dStateWeight
		Else
			IntState2 = IntState2 + dStateWeight
		end if

		rstTemp.MoveNext()
	loop
	' The output order differs from the counter order: slot 0 receives the V/O total and slot 3
	' the N total, while slots 1 and 2 keep their counters. Callers read the slots by position.
	arrState(0) = IntState3
	arrState(1) = IntState1
	arrState(2) = IntState2
	arrState(3) = IntState0


End Function

''' <summary>
''' Wraps a name in square brackets and doubles any closing bracket inside it, so a]b becomes
''' [a]]b].
''' </summary>
Private Function QuoteSqlName(ByVal sName As Object) As String
	Return "[" & CStr(sName).Replace("]", "]]") & "]"
End Function


End Module
