' Module helpers that total approved daily-report work time and child-task planned time from the
' database, plus small formatting and database-type checks. getUserProjDailyWorkTime builds a
' WHERE fragment, runs one grouped query and sorts each row into its ByRef totals.
' getSummaryOfATaskHtml first calls getSummaryOfATask to fill its ByRef totals, then renders them
' as table cells. If either query fails to open, both functions write the database error resource
' and end the HTTP response.
Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports System.Web.HttpContext
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography

Partial Public Module utils

    ''' <summary>
    ''' Fills eleven ByRef totals for checked ('Y') task entries whose inputdate lies inclusively
    ''' between datebegin and dateend. Each "Pure" total sums worktime, and its partner sums
    ''' worktime2.
    ''' </summary>
    Public Function getUserProjDailyWorkTime(ByVal uguid, ByVal pguid,ByVal datebegin,ByVal dateend,    _
        ByRef oWtNormalPure, ByRef oWtNormal,ByRef oWtOverPure,ByRef oWtOver,ByRef oWtWeekEndPure,ByRef oWtWeekEnd,ByRef oWtSpecialPure,ByRef oWtSpecial, ByRef oWtCalculate,ByRef oWtAffairRest,ByRef oWtRest)
        ' Every output is reset, so results come only from this call's query.
        oWtNormalPure=0
        oWtNormal=0
        oWtOverPure=0
        oWtOver=0
        oWtWeekEndPure=0
        oWtWeekEnd=0
        oWtSpecialPure=0
        oWtSpecial=0
        oWtCalculate=0
        oWtAffairRest=0
        oWtRest=0
        
		Dim i,aUProj,rs,sSql, sCon
        sCon=""
		' An empty uguid or "all" means no user filter is added.
		If uguid & "" <> "" And uguid <> "all" Then
			sCon=sCon & " and dt.uguid=" & SqlEncode(uguid)
		else
			sCon=sCon & ""
		End If
		If pguid & ""<>"" Then
            sCon=sCon & " and dt.pguid=" & SqlEncode(pguid)
		End If

		' Unless the config allows viewing other projects, entries are limited to the projects
		' that getAllUProjList returns for the logged-in user, as a parenthesised OR list, e.g. "
		' and ( dt.pguid=A or dt.pguid=B )".
		If getConfigInfo("sys_viewotherproject")<>"Y" Then
			Dim aUProjList
			aUProjList = getAllUProjList(getLoginInfo("gguid"),"",True)
			aUProj = Split(aUProjList,",")
			If IsArray(aUProj) Then
				If UBound(aUProj) >= 0 Then
					sCon=sCon & " and ("
					For i = 0 To UBound(aUProj)
						If i <> 0 Then
							sCon=sCon & " or "
						End If
						sCon=sCon & " dt.pguid=" & SqlEncode(aUProj(i))
					Next 
					sCon=sCon & " )"
				End If
			End If
		End If
		' Grouping by these four columns gives one row per distinct combination, so the loop adds
		' each category's sum once.
		sSql = "select dc.isworktime,dt.datestyle,dw.isovertime,dc.isrest,sum(dw.worktime) as totaltime, sum(dw.worktime2) as totaltime2 " _
		& "from (daily_workcontent dw inner join daily_taskcontent dt on dw.tcguid = dt.gguid) inner join sys_catetree dc on dw.wcate = dc.rescode " _
		& "where dt.inputdate>=" & SDateTimeEnc(datebegin) & " and dt.inputdate<=" & SDateTimeEnc(dateend) & " and dt.checkstate='Y'"& sCon _
		& " group by dc.isworktime,dt.datestyle,dw.isovertime,dc.isrest "
		 
		' Ending the response here keeps the loop below from running when the query fails.
		If Database.OpenDbRst("",sSql,rs,True) <> 0 Then 
			HttpContext.Current.Response.Write(getRes("pub_res","gsDataBaseError"))
			HttpContext.Current.Response.End()
		End If
		do until rs.EOF
		' Work-time rows split by datestyle: DSNORMAL goes to normal or overtime by isovertime
		' ("N" is normal), DSWEEKEND to weekend, DSSPECIAL to special, and any other datestyle is
		' skipped.
		If rs("isworktime").Value.ToString() & ""="1" Then
			If rs("datestyle").Value.ToString() & ""="DSNORMAL" Then
				If rs("isovertime").Value.ToString() & ""="N" Then
					oWtNormalPure = oWtNormalPure + dealNulltoZeroGlobal(rs("totaltime").value.ToString())
					oWtNormal = oWtNormal + dealNulltoZeroGlobal(rs("totaltime2").value.ToString())
				Else
					oWtOverPure = oWtOverPure + dealNulltoZeroGlobal(rs("totaltime").value.ToString())
					oWtOver = oWtOver + dealNulltoZeroGlobal(rs("totaltime2").value.ToString())
				End If
			Else
				If rs("datestyle").Value.ToString() & ""="DSWEEKEND" Then
				    oWtWeekEndPure = oWtWeekEndPure + dealNulltoZeroGlobal(rs("totaltime").value.ToString())
				    oWtWeekEnd = oWtWeekEnd + dealNulltoZeroGlobal(rs("totaltime2").value.ToString())
				Else
				    If rs("datestyle").Value.ToString() & ""="DSSPECIAL" Then
				    oWtSpecialPure = oWtSpecialPure + dealNulltoZeroGlobal(rs("totaltime").value.ToString())
				    oWtSpecial = oWtSpecial + dealNulltoZeroGlobal(rs("totaltime2").value.ToString())
				       End If
				End If
			End If
		Else
			' Non-work rows add only worktime: isrest "0" counts as affair rest, and any other
			' value counts as rest.
			If rs("isrest").Value.ToString() & ""="0" Then
				oWtAffairRest = oWtAffairRest + dealNulltoZeroGlobal(rs("totaltime").value.ToString())
			Else
				oWtRest = oWtRest + dealNulltoZeroGlobal(rs("totaltime").value.ToString())
			End If
        End If
        rs.MoveNext()
		loop
		rs = Nothing
		' Affair rest counts at half weight. For example, normal 40, over 5, weekend 8, special 0
		' and affair rest 4 give 40+5+8+0-2 = 51.
		oWtCalculate = oWtNormal + oWtOver + oWtWeekEnd + oWtSpecial - oWtAffairRest*0.5
	End Function
    ''' <summary>
    ''' Null or empty becomes 0, and any other value is returned unchanged.
    ''' </summary>
    Public Function dealNulltoZeroGlobal(ByVal sValue)

        If sValue & "" = "" Then
            dealNulltoZeroGlobal = 0
            Exit Function
        Else
            dealNulltoZeroGlobal = sValue
        End If
    End Function

    ''' <summary>
    ''' Blank or whitespace-only input becomes the HTML non-breaking-space entity, so the rendered
    ''' table cell is never empty.
    ''' </summary>
    Public Function dealEmptyStr(ByVal str1)
        If Trim(str1 & "") = "" Then
            dealEmptyStr = "&nbsp;"
            Exit Function
        Else
            dealEmptyStr = str1
        End If
    End Function

    ''' <summary>
    ''' Each of the three database predicates compares getDbType() with one fixed name.
    ''' </summary>
    Public Function IsAcesss()
        If getDbType() = "ACCESS" Then
            IsAcesss = True
        Else
            IsAcesss = False
        End If
    End Function

    Public Function IsSqlServer()
        If getDbType() = "SQLSERVER" Then
            IsSqlServer = True
        Else
            IsSqlServer = False
        End If
    End Function

    Public Function IsOracle()
        If getDbType() = "ORACLE" Then
            IsOracle = True
        Else
            IsOracle = False
        End If
    End Function

    ''' <summary>
    ''' Emits four cells: the HTML-encoded task name, planned time, real time and real/planned as a
    ''' percentage. For example, plan 8 and real 6 give 75%.
    ''' </summary>
    Public Function getSummaryOfATaskHtml(ByVal pguid, ByVal tguid, ByVal taskName, ByRef foTotalPlanWorktime, ByRef foTotalRealWorktime, ByRef foTotalProcessWorktime, ByRef foTotalPlaningWorktime, ByRef foTotalProcessingWorktime, ByRef foTotalFinishedWorktime, ByRef foTotalCanceledWorktime)
        Dim sOut
		sOut = ""
		getSummaryOfATask(pguid,tguid,foTotalPlanWorktime,foTotalRealWorktime,foTotalProcessWorktime,foTotalPlaningWorktime,foTotalProcessingWorktime,foTotalFinishedWorktime,foTotalCanceledWorktime)
		
		sOut = sOut & "	<td nowrap>&nbsp;" & HttpUtility.HtmlEncode(taskName & "") & "</td>" & vbNewLine
		sOut = sOut & "	<td nowrap align=""center"">" & SFormatNumber(foTotalPlanWorktime) & "</td>" & vbNewLine
		sOut = sOut & "	<td nowrap align=""center"">" & SFormatNumber(foTotalRealWorktime) & "</td>" & vbNewLine
		
		sOut = sOut & "	<td nowrap align=""center"" title=""" & getRes("pman_res","msWork_WorkTime") & "/" & getRes("plan_res","ptPlanDur") & """>"
		' A zero plan shows "-" instead of dividing by zero.
		if foTotalPlanWorktime=0 then
			sOut = sOut & "-"
		else
			sOut = sOut & SFormatNumber(Math.Round(foTotalRealWorktime*100/foTotalPlanWorktime,2)) & "%"
		end if
		sOut = sOut & "</td>" & vbNewLine
		getSummaryOfATaskHtml = sOut
    End Function

    ''' <summary>
    ''' Sums the planned duration of the child tasks linked under tguid in project pguid, using one
    ''' row per child because of the grouping by state and gguid.
    ''' </summary>
    Public Function getSummaryOfATask(ByVal pguid, ByVal tguid, ByRef foTotalPlanWorktime, ByRef foTotalRealWorktime, ByRef foTotalProcessWorktime, ByRef foTotalPlaningWorktime, ByRef foTotalProcessingWorktime, ByRef foTotalFinishedWorktime, ByRef foTotalCanceledWorktime)
        Dim sSql, rs, nPlanWorktime, nWorktime
		foTotalPlanWorktime = 0
		foTotalProcessWorktime = 0
		foTotalPlaningWorktime = 0
		foTotalProcessingWorktime = 0
		foTotalFinishedWorktime = 0
		foTotalCanceledWorktime = 0
		
		sSql = "select sum(child.pduration) as tpduration," _
		& "	(select sum(daily_taskcontent.worktime) " _
		& "	from daily_taskcontent " _
		& "	where daily_taskcontent.tguid=child.gguid and daily_taskcontent.checkstate='Y' ) as tworktime" _
		& " from prm_task_relation,prm_task as child" _
		& " where prm_task_relation.pguid = " & SqlEncode(pguid) & " and prm_task_relation.parentguid=" & SqlEncode(tguid) _
		& " and child.tasktp<>" & SqlEncodeUnicode("") & " and prm_task_relation.childguid = child.gguid  " _
		& " group by child.state,child.gguid "
		
		
		If Database.OpenDbRst("",sSql,rs,false) <> 0 Then 
			HttpContext.Current.Response.Write(getRes("pub_res","gsDataBaseError"))
			HttpContext.Current.Response.End()
		End If
		do until rs.eof
			' The "0" prefix turns a null or empty value into "0", so CLng returns 0; "12" becomes
			' "012" and then 12.
			nPlanWorktime = CLng("0" & rs("tpduration").Value.ToString())
			nWorktime = CLng("0" & rs("tworktime").Value.ToString())
			foTotalPlanWorktime = foTotalPlanWorktime + nPlanWorktime
			
			rs.MoveNext()
		Loop
		rs = Nothing
		' The plan total is the only one summed in the loop; each output passes through
		' WorkTimeConvert(…,1,2) and is rounded to two decimals.
		foTotalPlanWorktime = Math.Round(WorkTimeConvert(foTotalPlanWorktime,1,2),2)
		foTotalRealWorktime = Math.Round(WorkTimeConvert(foTotalRealWorktime,1,2),2)
		foTotalProcessWorktime = Math.Round(WorkTimeConvert(foTotalProcessWorktime,1,2),2)
		foTotalPlaningWorktime = Math.Round(WorkTimeConvert(foTotalPlaningWorktime,1,2),2)
		foTotalProcessingWorktime = Math.Round(WorkTimeConvert(foTotalProcessingWorktime,1,2),2)
		foTotalFinishedWorktime = Math.Round(WorkTimeConvert(foTotalFinishedWorktime,1,2),2)
		foTotalCanceledWorktime = Math.Round(WorkTimeConvert(foTotalCanceledWorktime,1,2),2)
	End Function
End Module
