' Maintains the task tree held in prm_task and prm_task_relation. It records relation rows, rolls
' child totals up into every ancestor, and opens a slot in a project's sort order. Both roll-up
' methods load a task with utils.getTaskArray and sum its direct children (rows whose gguidp is
' that task). They write the totals and dates back with a history entry, then call themselves on
' the task's own parent until that id is blank. SQL text is built by concatenation with single
' quotes doubled.
Imports System.Web
Imports System.Web.UI
Imports seldenix.common

Partial Public Class TaskPage
	Inherits Page

	''' <summary>
	''' Removes the relation row for this project and child, then inserts one naming the task as its
	''' own parent and child, leaving a self-relation row.
	''' </summary>
	Function DeleteRelationAndInsertSelf(ByVal ppguid, ByVal selftguid)
		Dim ssql, s
		ssql = "delete from prm_task_relation where pguid='" & Replace(ppguid & "", "'", "''") & "' and childguid='" & Replace(selftguid & "", "'", "''") & "'"
		s = ""
		Call Database.ExecuteSQL(s, ssql)

		ssql = "insert into prm_task_relation(pguid,parentguid,childguid) values ('" & Replace(ppguid & "", "'", "''") & "','" & Replace(selftguid & "", "'", "''") & "','" & Replace(selftguid & "", "'", "''") & "')"
		s = ""
		Call Database.ExecuteSQL(s, ssql)
	End Function

	Function updateParentSchedule(ByVal ppguid, ByVal ttguid, ByVal sBeginDate, ByVal sEndDate, ByVal selftguid)
		Dim sql, sprd, sprogress, s, sptype, aResult, sCalendar, iChange, iDayCount, sspandate
		' A blank ttguid stops the recursion, which happens once the walk passes the top of the
		' tree.
		If Trim(ttguid & "") <> "" Then
			'update parent
			aResult = utils.getTaskArray(ppguid, ttguid)
			Dim sPGuid
			sPGuid = aResult(1)
			sprd = aResult(13) 'beginDate
			sprogress = aResult(14) 'enddate
			sptype = aResult(5)
			sCalendar = aResult(12)
			iChange = 0
			' A parent with no valid stored date takes the child's date, so the CDate comparisons
			' below do not fail.
			If IsDate(sprd) = False Then sprd = sBeginDate
			If IsDate(sprogress) = False Then sprogress = sEndDate
			'开始时间修改
			If CDate(sprd) > CDate(sBeginDate) Then
				sprd = sBeginDate
				iChange = 1
			End If
			If CDate(sprogress) < CDate(sEndDate) Then
				sprogress = sEndDate
				iChange = 1
			End If
			'子任务调整了父任务
			sql = "insert into prm_task_relation(pguid,parentguid,childguid) values ('" & Replace(ppguid & "", "'", "''") & "','" & Replace(ttguid & "", "'", "''") & "','" & Replace(selftguid & "", "'", "''") & "')"
			s = ""
			Call Database.ExecuteSQL(s, sql)
			' SUM over no children gives one row of NULLs, which the empty-string checks below
			' turn into 0.
			sql = "select sum(convert(bigint,pduration)) as pdurationsum, sum(convert(bigint,worktime)) as worktimesum" & _
				",sum(convert(bigint,worktime2)) as worktime2sum, sum(convert(bigint,pduration) * convert(bigint,progress)) as pduration_progresssum" & _
				" from prm_task where gguidp='" & Replace(ttguid & "", "'", "''") & "'"
			Dim rs
			s = ""
			' On a query error the response is ended, so no later statement in the request runs.
			If Database.OpenDbRst(s, sql, rs, False) <> 0 Then
				HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
				HttpContext.Current.Response.End()
			End If
			Dim durationsum, worktimesum, worktime2sum, duration_progress_sum, sprogressnew
			If Not rs.Eof Then
				durationsum = rs("pdurationsum").Value.ToString()
				worktimesum = rs("worktimesum").Value.ToString()
				worktime2sum = rs("worktime2sum").Value.ToString()
				duration_progress_sum = rs("pduration_progresssum").Value.ToString()
				If durationsum & "" = "" Then durationsum = 0
				If worktimesum & "" = "" Then worktimesum = 0
				If worktime2sum & "" = "" Then worktime2sum = 0
				If duration_progress_sum & "" = "" Then duration_progress_sum = 0

				' Progress is weighted by duration. Children with durations 2 and 6 at progress
				' 100 and 0 give (200 + 0) / 8 = 25, rounded by CLng.
				If durationsum & "" <> "0" Then
					sprogressnew = CLng(duration_progress_sum / durationsum)
				Else
					sprogressnew = 0
				End If
			Else
				durationsum = 0
				worktimesum = 0
				worktime2sum = 0
				sprogressnew = 0
				sCalendar = "CAL_DEFAULT"
			End If
			rs = Nothing

			If sCalendar & "" = "" Then sCalendar = "CAL_DEFAULT"

			' The result is stored as ptaskoverload, and sspandate, passed as the last argument,
			' is written as pspandate.
			iDayCount = utils.CalculateAverageWorkTime(durationsum, sprd, sprogress, sCalendar, sspandate)

			sql = "update prm_task set pduration=" & durationsum & ",worktime=" & worktimesum & ",worktime2=" & worktime2sum & ",progress=" & sprogressnew & ", startdate = " & utils.SDateTimeEnc(sprd) & ", finishdate = " & utils.SDateTimeEnc(sprogress) & ", pstartdate = " & utils.SDateTimeEnc(sprd) & ", pfinishdate = " & utils.SDateTimeEnc(sprogress) & ",pspandate=" & sspandate & ",ptaskoverload=" & iDayCount & " where gguid ='" & Replace(ttguid & "", "'", "''") & "'"
			' The history entry is added before the update statement runs, with the new totals and
			' dates and "old" in the other positions.
			AddTaskHistory(ppguid, ttguid, "PLANEDIT", "old", durationsum, sprd, sprogress, "old", sprogressnew, "old", worktimesum, worktime2sum, "", "")
			s = ""
			Call Database.ExecuteSQL(s, sql)

			' Recurses with the widened range, so each ancestor is stretched to cover what its
			' child now covers.
			updateParentSchedule(ppguid, sPGuid, sprd, sprogress, selftguid)
		End If
	End Function

	Function updateParentSchedule2(ByVal ppguid, ByVal ttguid)
		Dim sql, sprd, sprogress, s, sptype, aResult, sCalendar, iChange, iDayCount
		If Trim(ttguid & "") <> "" Then
			'update parent
			aResult = utils.getTaskArray(ppguid, ttguid)
			Dim sPGuid
			sPGuid = aResult(1)
			' This method reads the dates from positions 17 and 20, not 13 and 14 as
			' updateParentSchedule does.
			sprd = aResult(17) 'beginDate
			sprogress = aResult(20) 'enddate
			sCalendar = aResult(12)
			iChange = 0

			sql = "select convert(bigint,sum(pduration)) as pdurationsum, convert(bigint,sum(worktime)) as worktimesum" & _
				",convert(bigint,sum(worktime2)) as worktime2sum, convert(bigint,sum(convert(bigint,pduration) * progress)) as pduration_progresssum,min(pstartdate) as pstartdate,max(pfinishdate) as pfinishdate" & _
				" from prm_task where gguidp='" & Replace(ttguid & "", "'", "''") & "'"
			Dim rs
			s = ""
			If Database.OpenDbRst(s, sql, rs, False) <> 0 Then
				HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
				HttpContext.Current.Response.End()
			End If
			Dim durationsum, worktimesum, worktime2sum, duration_progress_sum, sprogressnew, sPRDNew, sPFDNew
			If Not rs.Eof Then
				durationsum = rs("pdurationsum").Value.ToString()
				worktimesum = rs("worktimesum").Value.ToString()
				worktime2sum = rs("worktime2sum").Value.ToString()

				duration_progress_sum = rs("pduration_progresssum").Value.ToString()
				sPRDNew = rs("pstartdate").Value.ToString()
				sPFDNew = rs("pfinishdate").Value.ToString()

				If durationsum & "" = "" Then durationsum = 0
				If worktimesum & "" = "" Then worktimesum = 0
				If worktime2sum & "" = "" Then worktime2sum = 0
				If duration_progress_sum & "" = "" Then duration_progress_sum = 0

				If durationsum & "" <> "0" Then
					sprogressnew = CLng(duration_progress_sum / durationsum)
				Else
					sprogressnew = 0
				End If
				If sCalendar & "" = "" Then sCalendar = "CAL_DEFAULT"

				' The row and history are written only when all four dates parse. The recursion
				' below still runs either way.
				If IsDate(sprd) And IsDate(sPRDNew) And IsDate(sprogress) And IsDate(sPFDNew) Then
					If CDate(sprd) > CDate(sPRDNew) Then sprd = sPRDNew
					If CDate(sPFDNew) > CDate(sprogress) Then sprogress = sPFDNew
					' sptype, passed as the last argument, is written as pspandate.
					iDayCount = utils.CalculateAverageWorkTime(durationsum, sprd, sprogress, sCalendar, sptype)
					sql = "update prm_task set pduration=" & durationsum & ",worktime=" & worktimesum & ",worktime2=" & worktime2sum & ",progress=" & sprogressnew & ", startdate = " & utils.SDateTimeEnc(sprd) & ", finishdate = " & utils.SDateTimeEnc(sprogress) & ", pstartdate = " & utils.SDateTimeEnc(sprd) & ", pfinishdate = " & utils.SDateTimeEnc(sprogress) & ",pspandate=" & sptype & ",ptaskoverload=" & iDayCount & " where gguid ='" & Replace(ttguid & "", "'", "''") & "'"
					AddTaskHistory(ppguid, ttguid, "PLANEDIT", "old", durationsum, "old", "old", "old", sprogressnew, "old", worktimesum, worktime2sum, "", "")
					s = ""
					Call Database.ExecuteSQL(s, sql)
				End If
			Else
				durationsum = 0
				worktimesum = 0
				worktime2sum = 0
				sprogressnew = 0
				sprd = Now.Date
				sprogress = Now.Date
				sCalendar = "CAL_DEFAULT"
			End If
			rs = Nothing

			' Moves to the grandparent whether or not this level was updated.
			updateParentSchedule2(ppguid, sPGuid)
		End If
	End Function

	Function getBrotherSortID(ByVal pguid, ByVal sBrotherTGuid)
		Dim sSQL, s
		Dim iReturn

		' With no brother the new position is 1, so every task in the project shifts down.
		If sBrotherTGuid = "" Then
			iReturn = 1
		Else
			sSQL = "select sortid from prm_task where gguid = '" & Replace(sBrotherTGuid & "", "'", "''") & "' and pguid='" & Replace(pguid & "", "'", "''") & "'"
			s = ""
			' The brother's sortid is used as the position; a result of 0 is treated as not found
			' and becomes 1.
			iReturn = Database.getSQLCount2(s, sSQL)
			If iReturn = 0 Then
				iReturn = 1
			End If
		End If
		'insert a position
		sSQL = "update prm_task set sortid = sortid +1 where sortid >= " & iReturn & " and pguid='" & Replace(pguid & "", "'", "''") & "'"
		s = ""
		Call Database.ExecuteSQL(s, sSQL)
		getBrotherSortID = iReturn
	End Function
End Class
