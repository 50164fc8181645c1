' Works out monthly report periods that start on a configurable day of the month, and builds the
' HTML and JavaScript for a two-field date range picker from them. The picker builders fill in
' missing range dates from the period calculators and also compute the period containing today for
' the current-month shortcut. Periods are returned as date strings with dashes turned into
' slashes.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.HttpUtility
Partial Public Module utils
	Function getReportDuration(ByRef sDate, ByRef sDurationStart, ByRef sDurationEnd)
		Dim iMonthStartDay 'User defined monthly start day
		' A missing or non-numeric config value falls back to day 1, so the periods become
		' calendar months.
		iMonthStartDay = getConfigInfo("daily_monthstartday")
		If Not IsNumeric(iMonthStartDay) Then iMonthStartDay = 1
		iMonthStartDay = CInt(iMonthStartDay)
		' sDate is ByRef, so a caller that passes a non-date gets today's date written back.
		If Not IsDate(sDate) Then sDate = Date.Now.Date
		' The strict comparison sends the start day itself to the Else branch. With start day 1
		' and a date of January 1, that gives the previous December 1 to December 31.
		If Day(sDate) > CInt(iMonthStartDay) Then
			sDurationStart = Replace(DateSerial(Year(sDate), Month(sDate), iMonthStartDay), "-", "/")
			' DateSerial rolls month and day overflow into the next unit. With start day 5 and a
			' date of December 15, this gives December 5 to January 4 of the next year. With start
			' day 1, day 0 becomes the last day of the previous month.
			sDurationEnd = Replace(DateSerial(Year(sDate), Month(sDate) + 1, iMonthStartDay - 1), "-", "/")
		Else
			sDurationStart = Replace(DateSerial(Year(sDate), Month(sDate) - 1, iMonthStartDay), "-", "/")
			sDurationEnd = Replace(DateSerial(Year(sDate), Month(sDate), iMonthStartDay - 1), "-", "/")
		End If
	End Function

	''' <summary>
	''' Same branch rule as getReportDuration, but both ends move forward one month, giving the
	''' period after the one that contains sDate.
	''' </summary>
	Function getReportDuration2(ByRef sDate, ByRef sDurationStart, ByRef sDurationEnd)
		Dim iMonthStartDay 'User defined monthly start day
		iMonthStartDay = getConfigInfo("daily_monthstartday")
		If Not IsNumeric(iMonthStartDay) Then iMonthStartDay = 1
		iMonthStartDay = CInt(iMonthStartDay)
		If Not IsDate(sDate) Then sDate = Date.Now.Date
		If Day(sDate) > CInt(iMonthStartDay) Then
			sDurationStart = Replace(DateSerial(Year(sDate), Month(sDate) + 1, iMonthStartDay), "-", "/")
			sDurationEnd = Replace(DateSerial(Year(sDate), Month(sDate) + 2, iMonthStartDay - 1), "-", "/")
		Else
			sDurationStart = Replace(DateSerial(Year(sDate), Month(sDate), iMonthStartDay), "-", "/")
			sDurationEnd = Replace(DateSerial(Year(sDate), Month(sDate) + 1, iMonthStartDay - 1), "-", "/")
		End If
	End Function

	Function getNameOfWeekDay(ByVal dt, Optional ByVal sDeflang = "")
		If IsDate(dt) Then
			' FirstDayOfWeek 1 makes Sunday 1 and Saturday 7, so each day maps to one resource key
			' in the given language.
			Select Case Weekday(dt, 1)
				Case 1 : getNameOfWeekDay = getRes("pub_res", "gsSunday", sDeflang)
				Case 2 : getNameOfWeekDay = getRes("pub_res", "gsMonday", sDeflang)
				Case 3 : getNameOfWeekDay = getRes("pub_res", "gsTuesday", sDeflang)
				Case 4 : getNameOfWeekDay = getRes("pub_res", "gsWednesday", sDeflang)
				Case 5 : getNameOfWeekDay = getRes("pub_res", "gsThursday", sDeflang)
				Case 6 : getNameOfWeekDay = getRes("pub_res", "gsFriday", sDeflang)
				Case 7 : getNameOfWeekDay = getRes("pub_res", "gsSaturday", sDeflang)
				Case Else
			End Select
		Else
			' Non-date input gets a fixed placeholder instead of a resource lookup.
			getNameOfWeekDay = "--"
		End If
	End Function

	Function getRangeDatePicker(dp1, dp2, ByRef sDurationStart, ByRef sDurationEnd, bNeedBoolean)
		Dim sReturn
		Dim sThisMonthS, sThisMonthE
		' If either end is not a date, both ends are replaced, and the caller sees the new values
		' through ByRef.
		If Not IsDate(sDurationStart) Or Not IsDate(sDurationEnd) Then
			getReportDuration("", sDurationStart, sDurationEnd)
		End If
		' Passing an empty date makes getReportDuration use today, so sThisMonthS and sThisMonthE
		' hold the period containing today.
		getReportDuration("", sThisMonthS, sThisMonthE)
		If bNeedBoolean = True Then
			sReturn = getRes("pub_res", "gsSelectTimeRange") & vbCrLf
		Else
			sReturn = ""
		End If
		' The dtM1 picker script comes before the links and the dtM2 script comes after them. Both
		' variables are only read when a link is clicked, by which time both have been created.
		sReturn = sReturn & "<script LANGUAGE=""JAVASCRIPT"">" & vbCrLf
		sReturn = sReturn & "var dtM1=createDatePicker('" & dp1 & "'," & getDateClientString(sDurationStart) & ");" & vbCrLf
		sReturn = sReturn & "</script>" & vbCrLf
		' The first and third links pass the same selected range. Only the final argument, 0 or 2,
		' tells them apart.
		sReturn = sReturn & "<a href = '#' onclick = 'MonJump_Onclick(" & Year(sDurationStart) & "," & Month(sDurationStart) & "," & Day(sDurationStart) & "," & Year(sDurationEnd) & "," & Month(sDurationEnd) & "," & Day(sDurationEnd) & ",dtM1,dtM2,0);'>" & getRes("pub_res", "gsSelectTimeLMonth") & "</a>" & vbCrLf
		sReturn = sReturn & "<a href = '#' onclick = 'MonJump_Onclick(" & Year(sThisMonthS) & "," & Month(sThisMonthS) & "," & Day(sThisMonthS) & "," & Year(sThisMonthE) & "," & Month(sThisMonthE) & "," & Day(sThisMonthE) & ",dtM1,dtM2,1);'>" & getRes("pub_res", "gsSelectTimeTMonth") & "</a>" & vbCrLf
		sReturn = sReturn & "<a href = '#' onclick = 'MonJump_Onclick(" & Year(sDurationStart) & "," & Month(sDurationStart) & "," & Day(sDurationStart) & "," & Year(sDurationEnd) & "," & Month(sDurationEnd) & "," & Day(sDurationEnd) & ",dtM1,dtM2,2);'>" & getRes("pub_res", "gsSelectTimeNMonth") & "</a>" & vbCrLf
		sReturn = sReturn & "<script LANGUAGE='JAVASCRIPT'>" & vbCrLf
		sReturn = sReturn & "var dtM2=createDatePicker('" & dp2 & "'," & getDateClientString(sDurationEnd) & ");" & vbCrLf
		sReturn = sReturn & "</script>" & vbCrLf
		getRangeDatePicker = sReturn
	End Function

	''' <summary>
	''' Same output as getRangeDatePicker, but defaults and the shortcut period come from
	''' getReportDuration2. So the current-month link gets the period after the one containing
	''' today.
	''' </summary>
	Function getRangeDatePicker2(dp1, dp2, ByRef sDurationStart, ByRef sDurationEnd, bNeedBoolean)
		Dim sReturn
		Dim sThisMonthS, sThisMonthE
		If Not IsDate(sDurationStart) Or Not IsDate(sDurationEnd) Then
			getReportDuration2("", sDurationStart, sDurationEnd)
		End If
		' An empty date again means today, shifted forward one period by getReportDuration2.
		getReportDuration2("", sThisMonthS, sThisMonthE)
		If bNeedBoolean = True Then
			sReturn = getRes("pub_res", "gsSelectTimeRange") & vbCrLf
		Else
			sReturn = ""
		End If
		sReturn = sReturn & "<script LANGUAGE=""JAVASCRIPT"">" & vbCrLf
		sReturn = sReturn & "var dtM1=createDatePicker('" & dp1 & "'," & getDateClientString(sDurationStart) & ");" & vbCrLf
		sReturn = sReturn & "</script>" & vbCrLf
		sReturn = sReturn & "<a href = '#' onclick = 'MonJump_Onclick(" & Year(sDurationStart) & "," & Month(sDurationStart) & "," & Day(sDurationStart) & "," & Year(sDurationEnd) & "," & Month(sDurationEnd) & "," & Day(sDurationEnd) & ",dtM1,dtM2,0);'>" & getRes("pub_res", "gsSelectTimeLMonth") & "</a>" & vbCrLf
		sReturn = sReturn & "<a href = '#' onclick = 'MonJump_Onclick(" & Year(sThisMonthS) & "," & Month(sThisMonthS) & "," & Day(sThisMonthS) & "," & Year(sThisMonthE) & "," & Month(sThisMonthE) & "," & Day(sThisMonthE) & ",dtM1,dtM2,1);'>" & getRes("pub_res", "gsSelectTimeTMonth") & "</a>" & vbCrLf
		sReturn = sReturn & "<a href = '#' onclick = 'MonJump_Onclick(" & Year(sDurationStart) & "," & Month(sDurationStart) & "," & Day(sDurationStart) & "," & Year(sDurationEnd) & "," & Month(sDurationEnd) & "," & Day(sDurationEnd) & ",dtM1,dtM2,2);'>" & getRes("pub_res", "gsSelectTimeNMonth") & "</a>" & vbCrLf
		sReturn = sReturn & "<script LANGUAGE='JAVASCRIPT'>" & vbCrLf
		sReturn = sReturn & "var dtM2=createDatePicker('" & dp2 & "'," & getDateClientString(sDurationEnd) & ");" & vbCrLf
		sReturn = sReturn & "</script>" & vbCrLf
		getRangeDatePicker2 = sReturn
	End Function


End Module
