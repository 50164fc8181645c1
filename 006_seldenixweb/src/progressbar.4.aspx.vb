' Renders a week-aligned timeline as HTML straight into the page response, sized to a given client
' width. GetSchedule first widens the requested range to whole weeks. It then chooses how many
' days each small cell spans and how many weeks each large cell spans, so that no cell falls below
' the minimum cell width. In normal mode it writes two header tables (week groups, then ticks) and
' a third table filled by DrawProcessTable. In overflow mode it queries the project's parent tasks
' and writes one bar per task through DrawProcessBar, using filters and a recordset held in fields
' set outside the method.
Imports seldenix.common
Imports System.Math
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Partial Class progressbar
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' All output goes to Response. pguid keys the task query, theClientWidth is the total pixel
    ''' width, and isOverFlow picks between header-and-grid output and task-bar output.
    ''' </summary>
    Function GetSchedule(ByVal pguid, ByVal theClientWidth, ByVal theStartDate, ByVal theEndDate, ByVal isOverFlow)

        Dim tableWidth, totalWidth
        Dim TickCounts, SubPeriod
        Dim dayCounts
        Dim totalPeriodCount
        Dim n, i, subn, cquery, rquery
        Dim strTemp = ""
        Dim subTotalWidth, cellWidth
        Dim tmpdate, tmpfinishdate
        Dim strLabel, strUserName, schprs, strTip, strConn

        '刚好放时间轴的宽度
        tableWidth = theClientWidth - scSUB_CELL_MIN_WIDTH   '减去边界

        '格式化开始结束时间
        theStartDate = CDate(theStartDate)
        ' Both bounds must be parseable dates, since CDate throws otherwise.
        theEndDate = CDate(theEndDate)

        ' 取星期，调整到周一
        cquery = Weekday(CDate(theStartDate), 1)
        ' With Sunday as day 1, Monday is 2. The start moves back to a Monday strictly before the
        ' given date: Sunday goes back six days, Tuesday to Saturday go back to their own Monday,
        ' and Monday goes back a whole week.
        If cquery < 2 Then
            theStartDate = DateAdd("d", cquery - 7, theStartDate)
        ElseIf cquery > 2 Then
            theStartDate = DateAdd("d", 2 - cquery, theStartDate)
        Else
            theStartDate = DateAdd("d", -7, theStartDate)
        End If

        ' Any day but Sunday moves forward to the following Sunday; a Friday (6) gains 2 days, and
        ' a Sunday stays.
        cquery = Weekday(CDate(theEndDate), 1)
        If cquery > 1 Then
            theEndDate = DateAdd("d", 8 - cquery, theEndDate)
        End If

        ' Two extra weeks follow the last Sunday. Since the range runs Monday to Sunday, dayCounts
        ' is 6 more than a multiple of 7. A Wednesday-to-next-Friday request becomes Monday to
        ' Sunday (13 days) plus 14, giving 27.
        theEndDate = DateAdd("d", 14, theEndDate)

        dayCounts = DateDiff("d", theStartDate, theEndDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)

        strTemp = ""

        ' This is overwritten below by the rounded per-day width when the range is valid.
        Dim subWidth = tableWidth / dayCounts
        ' A negative span arises only when the end lies well before the start. Then nothing is
        ' written, and the ERROR text is neither sent nor returned.
        If dayCounts < 0 Then
            strTemp = "ERROR"
        Else
            ' A near-zero table width would make the ratios below divide by zero, so each cell
            ' falls back to one day and one week.
            If Abs(tableWidth) < 0.01 Then
                TickCounts = 1
                SubPeriod = 1
            Else
                ' TickCounts is days per small cell: the days that must share one minimum-width
                ' cell, rounded via +0.5 and CLng, and at least 1. SubPeriod is the same ratio in
                ' weeks. A ratio of 2.6 gives 3-day ticks, and 0.37 weeks becomes 1 week.
                TickCounts = max(1, CLng(dayCounts * scSUB_CELL_MIN_WIDTH / tableWidth + 0.5))
                SubPeriod = max(1, CLng(dayCounts * scSUB_CELL_MIN_WIDTH / (tableWidth * 7) + 0.5))
            End If
            ' Grows the week group until it spans at least two ticks. With a ratio of 9.2,
            ' TickCounts is 9 and SubPeriod starts at 1; 7<18 and 14<18 push it to 3, where 21≥18
            ' stops.
            Do While (SubPeriod * 7 < 2 * TickCounts)
                SubPeriod = SubPeriod + 1
            Loop

            ' Both counts are ceilings: 27 days with 3-day ticks give 9 tick cells, and with
            ' one-week groups 27\7=3 plus the remainder gives 4 group cells.
            totalPeriodCount = dayCounts \ TickCounts
            If dayCounts Mod TickCounts <> 0 Then totalPeriodCount = totalPeriodCount + 1
            subn = dayCounts \ (SubPeriod * 7)
            If dayCounts Mod (SubPeriod * 7) <> 0 Then subn = subn + 1

            ' Tick width is rounded to whole pixels, so the ticks' sum can differ slightly from
            ' tableWidth. subTotalWidth is one week group measured in those rounded ticks.
            cellWidth = CLng(tableWidth * TickCounts / dayCounts)
            '每大段落的间隔时间
            subTotalWidth = CLng(cellWidth * SubPeriod * 7 / TickCounts)
            ' Pixels per day come from the rounded tick width and are passed on as subWidth, so
            ' the grid and bars use the same scale as the header ticks.
            subWidth = cellWidth / TickCounts

            '显示深入表格的第一行：为了对齐

            If Not isOverFlow Then
                Response.Write("<table width ='" & theClientWidth & "' border='1' borderColor=#000000  borderColorDark=#ffffff borderColorLight=#000080 cellspacing='0' cellpadding='0' >" & vbCrLf)
                Response.Write(vbTab & "<tr width='100%' class='tdtitle' height='20'>" & vbCrLf)

                ' Running pixel total of the group cells written so far, used to snap group
                ' borders to tick borders and to trim the last label.
                totalWidth = 0
                '显示月/周定位框
                For n = 1 To subn - 1   '最后的余数显示时多一个值

                    ' Group n covers days (n-1)*SubPeriod*7 through n*SubPeriod*7-1 from the
                    ' start. The last group is written after the loop so it can take the leftover
                    ' width and run to theEndDate.
                    tmpdate = DateAdd("d", (n - 1) * SubPeriod * 7, theStartDate)
                    tmpfinishdate = DateAdd("d", n * SubPeriod * 7 - 1, theStartDate)

                    ' The label scale compares the days sharing one minimum-width cell with the
                    ' scMONTH and scYEAR thresholds: a dense scale gives the full date, a middle
                    ' one the month, a coarser one the year. The same three-way test recurs for
                    ' every label below.
                    If tableWidth * scMONTH >= dayCounts * scSUB_CELL_MIN_WIDTH Then
                        strLabel = "" & tmpdate
                    ElseIf (tableWidth * scMONTH < dayCounts * scSUB_CELL_MIN_WIDTH And tableWidth * scYEAR >= dayCounts * scSUB_CELL_MIN_WIDTH) Then
                        strLabel = GetMonth(tmpdate)
                    Else
                        strLabel = GetYear(tmpdate)
                    End If

                    cquery = tmpdate & "(" & utils.getNameOfWeekDay(tmpdate, "") & ") - " _
                                   & tmpfinishdate & "(" & utils.getNameOfWeekDay(tmpfinishdate, "") & ")"

                    ' The group's end offset is n*SubPeriod*7 days. On a tick boundary, the width
                    ' is the tick-aligned position minus the width already used, so rounding does
                    ' not accumulate; otherwise the nominal group width applies. For example,
                    ' offset 21 with 3-day ticks of 40 px gives 280 minus the width so far.
                    If DateDiff("d", theStartDate, DateAdd("d", n * SubPeriod * 7, theStartDate)) Mod TickCounts = 0 Then
                        rquery = DateDiff("d", theStartDate, DateAdd("d", n * SubPeriod * 7, theStartDate)) / TickCounts * cellWidth - totalWidth
                    Else
                        rquery = subTotalWidth
                    End If

                    totalWidth = totalWidth + rquery
                    ' The written width is two less than the amount added to totalWidth; the title
                    ' shows the group's date range with weekday names.
                    strTemp = strTemp & vbTab & vbTab & "<td width='" & rquery - 2 & "' title='" & cquery & "'>" & strLabel & "</td>" & vbCrLf
                Next

                ' After the loop, n equals subn, or 1 if the loop did not run, so
                ' (n-1)*SubPeriod*7 is the start of the final group.
                If tableWidth * scMONTH >= dayCounts * scSUB_CELL_MIN_WIDTH Then
                    '月/日
                    strLabel = GetMonthDay(DateAdd("d", (n - 1) * SubPeriod * 7, theStartDate))
                ElseIf (tableWidth * scMONTH < dayCounts * scSUB_CELL_MIN_WIDTH And tableWidth * scYEAR >= dayCounts * scSUB_CELL_MIN_WIDTH) Then

                    strLabel = Right(GetMonth(DateAdd("d", (n - 1) * SubPeriod * 7, theStartDate)), 2)

                    ' The final cell has no width and takes what is left of the client width, so
                    ' its label is trimmed to fit. From 37 to 54 pixels keeps 5 characters, from
                    ' 15 to 36 keeps 2, and 14 or less leaves it empty.
                    If theClientWidth - totalWidth < 55 And theClientWidth - totalWidth > 36 Then
                        strLabel = Right(strLabel, 5)
                    ElseIf theClientWidth - totalWidth <= 36 And theClientWidth - totalWidth > 14 Then
                        strLabel = Right(strLabel, 2)
                    ElseIf theClientWidth - totalWidth <= 18 Then
                        strLabel = ""
                    End If

                Else
                    strLabel = GetYear(DateAdd("d", (n - 1) * SubPeriod * 7, theStartDate))
                End If
                ' The final group's tooltip runs from its start to the padded end date, not a full
                ' group length.
                tmpdate = DateAdd("d", (n - 1) * SubPeriod * 7, theStartDate)
                tmpfinishdate = theEndDate

                cquery = tmpdate & "(" & utils.getNameOfWeekDay(tmpdate, "") & ") - " _
                               & tmpfinishdate & "(" & utils.getNameOfWeekDay(tmpfinishdate, "") & ")"

                strTemp = strTemp & vbTab & vbTab & "<td title='" & cquery & "'>" & strLabel & "</td>" & vbCrLf
                strTemp = strTemp & vbTab & "</tr></table>" & vbCrLf

                ' The group row is flushed and strTemp reset before the tick row is built as a
                ' separate table of the same width.
                Response.Write(strTemp)
                strTemp = ""
                Response.Write("<table width ='" & theClientWidth & "' border='1' borderColor=#000000  borderColorDark=#ffffff borderColorLight=#000080 cellspacing='0' cellpadding='0'>" & vbCrLf)
                Response.Write(vbTab & "<tr width='100%' class='tdtitle' height='20'>" & vbCrLf)

                ' Tick n covers TickCounts days from (n-1)*TickCounts; every tick except the last
                ' gets the fixed cellWidth.
                For n = 1 To totalPeriodCount - 1

                    ' At the finest scale, ticks get the weekday label; both coarser scales use
                    ' month/day.
                    If tableWidth * scMONTH >= dayCounts * scSUB_CELL_MIN_WIDTH Then
                        '月/日
                        strLabel = getSubnameOfWeekDay(DateAdd("d", (n - 1) * TickCounts, theStartDate))
                    ElseIf (tableWidth * scMONTH < dayCounts * scSUB_CELL_MIN_WIDTH And tableWidth * scYEAR >= dayCounts * scSUB_CELL_MIN_WIDTH) Then
                        strLabel = GetMonthDay(DateAdd("d", (n - 1) * TickCounts, theStartDate))
                    Else
                        strLabel = GetMonthDay(DateAdd("d", (n - 1) * TickCounts, theStartDate))
                    End If
                    tmpdate = DateAdd("d", (n - 1) * TickCounts, theStartDate)
                    tmpfinishdate = DateAdd("d", n * TickCounts - 1, theStartDate)

                    ' A one-day tick shows a single date instead of a range.
                    If DateDiff("d", tmpdate, tmpfinishdate) = 0 Then
                        cquery = tmpdate & "(" & utils.getNameOfWeekDay(tmpdate, "") & ")"
                    Else
                        cquery = tmpdate & "(" & utils.getNameOfWeekDay(tmpdate, "") & ") - " _
                                   & tmpfinishdate & "(" & utils.getNameOfWeekDay(tmpfinishdate, "") & ")"
                    End If
                    strTemp = strTemp & vbTab & vbTab & "<td width='" & cellWidth - 2 & "' title='" & cquery & "'>" & strLabel & "</td>" & vbCrLf

                Next
                ' As in the group row, n is now totalPeriodCount (or 1), so this last tick starts
                ' at (n-1)*TickCounts, runs to theEndDate and takes the remaining width.
                If tableWidth * scMONTH >= dayCounts * scSUB_CELL_MIN_WIDTH Then
                    strLabel = getSubnameOfWeekDay(DateAdd("d", (n - 1) * TickCounts, theStartDate))
                ElseIf (tableWidth * scMONTH < dayCounts * scSUB_CELL_MIN_WIDTH And tableWidth * scYEAR >= dayCounts * scSUB_CELL_MIN_WIDTH) Then
                    strLabel = GetMonthDay(DateAdd("d", (n - 1) * TickCounts, theStartDate))
                Else
                    strLabel = GetMonthDay(DateAdd("d", (n - 1) * TickCounts, theStartDate))
                End If
                tmpdate = DateAdd("d", (n - 1) * TickCounts, theStartDate)
                tmpfinishdate = theEndDate
                If DateDiff("d", tmpdate, tmpfinishdate) = 0 Then
                    cquery = tmpdate & "(" & utils.getNameOfWeekDay(tmpdate, "") & ")"
                Else
                    cquery = tmpdate & "(" & utils.getNameOfWeekDay(tmpdate, "") & ") - " _
                               & tmpfinishdate & "(" & utils.getNameOfWeekDay(tmpfinishdate, "") & ")"
                End If
                strTemp = strTemp & vbTab & vbTab & "<td title='" & cquery & "'>" & strLabel & "</td>" & vbCrLf
                strTemp = strTemp & vbTab & "</tr>" & vbCrLf
                strTemp = strTemp & "</table>" & vbCrLf
                ' The third table, with id tbl, is opened here; its rows come from
                ' DrawProcessTable, and its closing tag is written after them.
                strTemp = strTemp & "<table width ='" & theClientWidth & "' border='1' borderColor=#000000  borderColorDark=#ffffff borderColorLight=#000080 cellspacing='0' cellpadding='0' id=tbl>" & vbCrLf

                ' Passes the layout values computed above, so the grid uses the same start, tick
                ' size, group size and pixel widths as the headers.
                strTemp = strTemp & DrawProcessTable(theStartDate, theEndDate, subn, SubPeriod, TickCounts, subTotalWidth, cellWidth, False, dayCounts, subWidth, tableWidth)
                Response.Write(strTemp)
                strTemp = ""
                Response.Write("</table>" & vbCrLf)

            Else

                ' Selects the project's tasks that appear as parents in prm_task_relation of at
                ' least one child matching the filters below. The filters test the child, and
                ' values pass through utils.SqlEncode before entering the text.
                strWhere = ""
                strWhere = strWhere & "where pguid=" & utils.SqlEncode(pguid) & " and gguid in "
                strWhere = strWhere & "(select prm_task_relation.parentguid from prm_task as parent,prm_task as child,prm_task_relation "
                strWhere = strWhere & vbTab & "where prm_task_relation.pguid = " & utils.SqlEncode(pguid) & " "
                strWhere = strWhere & vbTab & "and prm_task_relation.parentguid = parent.gguid "
                strWhere = strWhere & vbTab & "and prm_task_relation.childguid = child.gguid and child.tasktp<>" & utils.SqlEncodeUnicode("") & " "
                ' Applies an optional version filter on the child, only when sSelectedVGuid is
                ' non-empty.
                If (sSelectedVGuid <> "") Then
                    strWhere = strWhere & " and child.vguid=" & utils.SqlEncode(sSelectedVGuid)
                End If

                '构造条件判断
                If mstaskstates <> "" Then
                    sStateSql = ""
                    ' Each character of mstaskstates is one state code, and the codes are OR-ed
                    ' inside one parenthesis, so "ab" keeps children whose state is a or b.
                    For iStateSql = 1 To Len(mstaskstates)
                        If sStateSql = "" Then
                            sStateSql = sStateSql & " and (child.state=" & utils.SqlEncode(Mid(mstaskstates, iStateSql, 1)) & " "
                        Else
                            sStateSql = sStateSql & " or child.state=" & utils.SqlEncode(Mid(mstaskstates, iStateSql, 1)) & " "
                        End If
                    Next
                    sStateSql = sStateSql & ")"
                End If
                ' When the date check is set, only children overlapping the chosen period are
                ' kept: those starting on or before strFinishDate and finishing on or after
                ' strStartDate.
                If chkDate <> "" Then
                    sStateSql = sStateSql & " and (child.startdate<=" & utils.SDateTimeEnc(strFinishDate) & " and child.finishdate>=" & utils.SDateTimeEnc(strStartDate) & ")"
                End If
                strWhere = strWhere & sStateSql
                ' Matching wraps testuguid in commas and looks for it inside strUserList, so that
                ' list needs a comma before and after every id, including the first and last.
                ' Without chkAllPerson, children with no tester also pass.
                If chkAllPerson <> "" Then
                    strWhere = strWhere & " and (charindex(','+child.testuguid+','," & utils.SqlEncode(strUserList) & ")>0)"
                Else
                    strWhere = strWhere & " and (child.testuguid='' or (charindex(','+child.testuguid+','," & utils.SqlEncode(strUserList) & ")>0))"
                End If

                ' This closing parenthesis ends the subquery opened by "gguid in"; results are
                ' then ordered by sortid.
                strWhere = strWhere & sStateSql & ")"
                strOrderBy = " order by sortid "
                '获取查询地
                ' *** Create the sql statement
                strSQL = "select tlevel,gguid,tasktp,name,state,masteruguid,testuguid,"
                strSQL = strSQL & "checkuguid,caltype,startdate,finishdate,pduration,pdurationfmt,"
                strSQL = strSQL & "pstartdate,pduration,pdurationfmt,pfinishdate,"
                strSQL = strSQL & "progress,iftrace,taskmemo,pguid,gguid as tguid,worktime,vguid "
                strSQL = strSQL & "from prm_task " & strWhere & strOrderBy
                strConn = ""
                ' A nonzero result from OpenDbRst means failure: an error text is written and the
                ' response ends, so nothing after it runs.
                If db.OpenDbRst(strConn, strSQL, objRst, False) <> 0 Then
                    Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
                    Response.End()
                End If
                ' An empty spacer row of height iTR_HEIGHT precedes the bars.
                Response.Write("<tr height='" & iTR_HEIGHT & "'><td>&nbsp;</td></tr>" & vbCrLf)
                Do While Not objRst.Eof

                    '====================================<一般情况输出>=================================================
                    tlevel = objRst("tlevel").Value.ToString() & ""
                    gguid = objRst("gguid").Value.ToString() & ""
                    tasktp = objRst("tasktp").Value.ToString() & ""
                    name = objRst("name").Value.ToString() & ""
                    state = objRst("state").Value.ToString() & ""
                    masteruguid = objRst("masteruguid").Value.ToString() & ""
                    testuguid = objRst("testuguid").Value.ToString() & ""
                    checkuguid = objRst("checkuguid").Value.ToString() & ""
                    caltype = objRst("caltype").Value.ToString() & ""
                    task_startdate = objRst("startdate").Value.ToString() & ""
                    task_finishdate = objRst("finishdate").Value.ToString() & ""
                    pduration = objRst("pduration").Value.ToString() & ""
                    pdurationfmt = objRst("pdurationfmt").Value.ToString() & ""
                    progress = objRst("progress").Value.ToString() & ""
                    iftrace = objRst("iftrace").Value.ToString() & ""
                    taskmemo = objRst("taskmemo").Value.ToString() & ""

                    ' Missing dates fall back to 1900-01-01, so CDate and the bar drawing still
                    ' receive a value.
                    If task_startdate <> "" Then
                        tmpdate = CDate(task_startdate)
                    Else
                        tmpdate = CDate("1900-01-01")
                    End If
                    If task_finishdate <> "" Then

                        tmpfinishdate = CDate(task_finishdate)
                    Else
                        tmpfinishdate = CDate("1900-01-01")
                    End If

                    strUserName = utils.getUserValue(testuguid, "uname")

                    ' Stored progress is divided by 10000, so 2500 becomes 0.25.
                    i = CDbl(progress / 10000)
                    ' Planned progress as of today, computed from the task's calendar type, start
                    ' and finish.
                    schprs = utils.getScheduleProcess(caltype, CDate(tmpdate), CDate(tmpfinishdate), DateTime.Now.Date)
                    ' 构造提示信息
                    strTip = utils.getTaskTitleByRst2(objRst, gsColonTip, msTASK_STATE, ptDirTask, ptPlanDur, msWork_WorkTime, ptHOUR, ptMONTHRPT_TIME, ptTASK_LIST_WORK_MAN, ptTASK_LIST_CONF_MAN, ptTaskProgress) & ""

                    ' The two calls differ only in the Boolean: False for an empty task type, True
                    ' otherwise.
                    If tasktp = "" Then
                        strTemp = strTemp & DrawProcessBar(pguid, gguid, subWidth, theStartDate, theEndDate, tmpdate, tmpfinishdate, i, strUserName, False, TickCounts, cellWidth, theClientWidth, schprs, tasktp, state, iftrace, strTip)
                    Else
                        strTemp = strTemp & DrawProcessBar(pguid, gguid, subWidth, theStartDate, theEndDate, tmpdate, tmpfinishdate, i, strUserName, True, TickCounts, cellWidth, theClientWidth, schprs, tasktp, state, iftrace, strTip)
                    End If

                    ' Each bar is written as soon as it is built, then strTemp is cleared, so
                    ' output grows row by row.
                    Response.Write(strTemp)
                    strTemp = ""
                    objRst.MoveNext()
                Loop

            End If
        End If
    End Function
End Class
