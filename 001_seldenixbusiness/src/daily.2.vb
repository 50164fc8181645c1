' Builds an HTML month report table for one user or for all users, limited to a project, and hands
' it back as a single string through the ByRef argument. The header rows come from resource
' strings plus project and user lookups. The body walks arrWCData row by row, with lStrLen giving
' how many consecutive rows belong to each category, so one shared row counter advances in step
' with those counts across every category. Each category closes with a subtotal row that reads
' flags, name and measure from its last data row. A summary row then adds figures from
' getUserProjDailyWorkTime and a work-time sum queried from the database, while EncodeReportCell
' escapes text cells built from data.
Option Strict Off
Option Explicit On


Imports System.Web
Imports seldenix.common


Partial Public Class daily

    ''' <summary>
    ''' Parameters are untyped, so under Option Strict Off each is an Object used through late
    ''' binding. Columns of arrWCData are read by index: 2 to 4 fill the added, modified and deleted
    ''' cells, 5 is work time, 6 the category, 7 the detail category, 8 the measure, 9 meeting time,
    ''' and 10 and 11 are two flags. The HTML reaches the caller only through arrWorkCateStrDisplay;
    ''' the function sets no return value.
    ''' </summary>
    Function FillWorkCateStrFrm( _
            ByVal strUguid, _
            ByVal lStrLen, _
            ByVal arrWCData, _
            ByVal strStartDate, _
            ByVal strFinishDate, _
            ByVal strPguid, _
            ByRef arrWorkCateStrDisplay _
        )

        Dim strSaveDaily, row, dTotalSameCateTimeADD, dTotalSameCateTimeMod, dTotalSameCateTimeDel, dTotalMeet, strClsRowStyle
        Dim i, j, iLen, rs, dTotalTime, strSql, WorkDay, WorkDay1, iTaskTime
        Dim dTotalLeave, dTotalOT
        Dim iTemp
        Dim strNormalWork As Object
        Dim strNormalOT As Object
        Dim strWeekendOT As Object
        Dim strSpecialOT As Object
        Dim strTotalOT As Object
        Dim iOverTime As Object
        Dim iMeet As Object
        Dim iLeave As Object
        Dim iBizTrip As Object
        Dim iNoValueWork As Object
        Dim iNoValueTime As Object
        Dim strProjName As Object
        Dim iNoValueTotal As Object
        Dim iNormalWork As Object
        Dim iWeekendWork As Object
        Dim iSpecialOTTotal As Object
        Dim iTaskTotalSum As Object
        Dim adRows As Object

        ' An empty or Nothing project name falls back to the all-projects resource text.
        strProjName = getProjValue(strPguid, "pname")
        If strProjName = "" Or strProjName Is Nothing Then
            strProjName = getRes("pdaily_res", "msALL_PROJECT")
        End If

        strSaveDaily = "<TABLE width=""98%"" border=1 borderColorDark=""#ffffff"" bordercolorlight=""Navy""  cellPadding=""1"" cellSpacing=""0"" align=center>"
        strSaveDaily = strSaveDaily & "<tr class=tdtitle height = 20>" & vbCrLf
        strSaveDaily = strSaveDaily & "<td colSpan=9 align = ""center"" style=""FONT-SIZE: 20pt; "">" & vbCrLf
        strSaveDaily = strSaveDaily & getRes("pdaily_res", "ptMONTHRPT_HEAD") & "</td>" & vbCrLf
        strSaveDaily = strSaveDaily & "</tr>" & vbCrLf
        '输出统计人
        strSaveDaily = strSaveDaily & "<TR class=tdtitle height=20 align = ""left"">" & vbCrLf
        strSaveDaily = strSaveDaily & "<TD noWrap colSpan=1><STRONG>" & getRes("pdaily_res", "ptMONTHRPT_NAME") & "</STRONG></td>" & vbCrLf
        ' The literal "all" stands for every user; the same test decides later whether the SQL
        ' gets a user condition.
        If strUguid = "all" Then
            strSaveDaily = strSaveDaily & "<TD noWrap colSpan=8>" & getRes("pdaily_res", "msALL_PERSON") & "</td>" & vbCrLf
        Else
            strSaveDaily = strSaveDaily & "<TD noWrap colSpan=8>" & EncodeReportCell(getUserValue2(strUguid, "uname")) & "</td>" & vbCrLf
        End If
        strSaveDaily = strSaveDaily & "</tr>" & vbCrLf

        '输出日期
        strSaveDaily = strSaveDaily & "<TR class=tdtitle height=20 align = ""left"">" & vbCrLf
        strSaveDaily = strSaveDaily & "<TD noWrap colSpan=1><STRONG>" & getRes("pdaily_res", "ptMONTHRPT_TIME") & "</STRONG></td>" & vbCrLf
        ' Both dates pass through FmtTime2 and are written without HTML encoding.
        strSaveDaily = strSaveDaily & "<TD noWrap colSpan=8>" & FmtTime2(strStartDate) & "  ----  " & FmtTime2(strFinishDate) & "</td>" & vbCrLf
        strSaveDaily = strSaveDaily & "</tr>" & vbCrLf

        '输出统计项目
        strSaveDaily = strSaveDaily & "<TR class=tdtitle height=20 align = ""left"">" & vbCrLf
        strSaveDaily = strSaveDaily & "<TD noWrap colSpan=1><STRONG>" & getRes("pdaily_res", "ptMONTHRPT_PROJ") & "</STRONG></td>" & vbCrLf
        strSaveDaily = strSaveDaily & "<TD noWrap colSpan=8>" & EncodeReportCell(strProjName) & "</td>" & vbCrLf
        strSaveDaily = strSaveDaily & "</tr>" & vbCrLf
        '输出标题
        strSaveDaily = strSaveDaily & "<TR class=tdtitle height=20 align = ""middle"">" & vbCrLf
        strSaveDaily = strSaveDaily & "<TD rowSpan = 2 width = 15% noWrap><STRONG> " & getRes("pdaily_res", "ptMONTHRPT_CLS") & "</STRONG></td>" & vbCrLf
        strSaveDaily = strSaveDaily & "<TD rowSpan = 2 width = 15% noWrap><STRONG>" & getRes("pdaily_res", "ptMONTHRPT_DETCLS") & "</STRONG></td>" & vbCrLf
        ' This heading spans the four count columns; with the rowspan cells the header totals nine
        ' columns, matching colSpan=9 in the title rows above.
        strSaveDaily = strSaveDaily & "<TD noWrap width = 20% colSpan = 4><STRONG>" & getRes("pdaily_res", "ptMONTHRPT_WFORCE") & "</STRONG></td>" & vbCrLf
        strSaveDaily = strSaveDaily & "<TD rowSpan = 2 width = 5% noWrap><STRONG>" & getRes("pdaily_res", "ptMONTHRPT_WTIME") & "</STRONG></td>" & vbCrLf
        strSaveDaily = strSaveDaily & "<TD rowSpan = 2 width = 5% noWrap><STRONG>" & getRes("pdaily_res", "ptMONTHRPT_WTACT") & "</STRONG></td>" & vbCrLf
        strSaveDaily = strSaveDaily & "<TD rowSpan = 2 width = 30% noWrap><STRONG>" & getRes("pdaily_res", "ptMONTHRPT_COM") & "</STRONG></td>" & vbCrLf
        strSaveDaily = strSaveDaily & "</tr>" & vbCrLf

        strSaveDaily = strSaveDaily & "<TR class=tdtitle height=20 align = ""middle"" colSpan = 13>" & vbCrLf
        strSaveDaily = strSaveDaily & "<TD width = 5% noWrap><STRONG>" & getRes("pdaily_res", "ptMONTHRPT_ADD") & "</STRONG></td>" & vbCrLf
        strSaveDaily = strSaveDaily & "<TD width = 5% noWrap><STRONG>" & getRes("pdaily_res", "ptMONTHRPT_MODIFY") & "</STRONG></td>" & vbCrLf
        strSaveDaily = strSaveDaily & "<TD width = 5% noWrap><STRONG>" & getRes("pdaily_res", "ptMONTHRPT_DELETE") & "</STRONG></td>" & vbCrLf
        strSaveDaily = strSaveDaily & "<TD width = 5% noWrap><STRONG>" & getRes("pdaily_res", "ptMONTHRPT_MEAS") & "</STRONG></td>" & vbCrLf
        strSaveDaily = strSaveDaily & "</tr>" & vbCrLf
        '输出明细
        row = 0
        dTotalTime = 0
        dTotalMeet = 0
        dTotalLeave = 0
        dTotalOT = 0
        strClsRowStyle = "td1"
        ' Subtracting one leaves the last element of lStrLen out; for lStrLen = {2, 0, 5}, UBound
        ' is 2, iLen is 1, and only the first two entries become categories.
        iLen = UBound(lStrLen) - 1
        For i = 0 To iLen

            ' The style flips once per category and again per detail row, so shading runs across
            ' the whole table instead of restarting with each category.
            If strClsRowStyle = "" Then
                strClsRowStyle = "td1"
            Else
                strClsRowStyle = ""
            End If

            iTaskTime = lStrLen(i)
            dTotalSameCateTimeADD = 0
            dTotalSameCateTimeMod = 0
            dTotalSameCateTimeDel = 0
            ' Time and meeting totals restart for each category, so the subtotal row shows only
            ' that category's sums.
            dTotalTime = 0
            dTotalMeet = 0
            ' A zero count is raised to one, so the category still consumes one arrWCData row;
            ' with {2, 0, 5} the first category uses rows 0 and 1 and the second uses row 2.
            If iTaskTime = 0 Then
                iTaskTime = 1
            End If
            For j = 0 To iTaskTime - 1
                If strClsRowStyle = "" Then
                    strClsRowStyle = "td1"
                Else
                    strClsRowStyle = ""
                End If

                ' row is never reset between categories, so the counts, with zeros taken as one,
                ' must not add up past the first dimension of arrWCData.
                WorkDay = arrWCData(row, 6)
                WorkDay1 = arrWCData(row, 7)
                CheckNull(WorkDay)
                CheckNull(WorkDay1)
                strSaveDaily = strSaveDaily & "<tr class='" & strClsRowStyle & "' align = ""center"""
                ' Flags 0 and 0 colour the row red, 0 and 1 green, and any other pair leaves the
                ' default colour; the same pairs choose the meeting cell below.
                If (arrWCData(row, 10) & "") = "0" And (arrWCData(row, 11) & "") = "0" Then
                    strSaveDaily = strSaveDaily & " style='color:red'>" & vbCrLf
                ElseIf (arrWCData(row, 10) & "") = "0" And (arrWCData(row, 11) & "") = "1" Then
                    strSaveDaily = strSaveDaily & " style='color:green'>" & vbCrLf
                Else
                    strSaveDaily = strSaveDaily & " >" & vbCrLf
                End If
                ' Only the first row of a category emits the category cell, spanning iTaskTime
                ' rows, so the following rows begin at the detail-category column.
                If j = 0 Then
                    strSaveDaily = strSaveDaily & "<TD rowSpan = " & iTaskTime & " noWrap><STRONG>" & EncodeReportCell(WorkDay) & "</STRONG></TD>" & vbCrLf
                End If
                strSaveDaily = strSaveDaily & "<TD noWrap><STRONG>" & EncodeReportCell(WorkDay1) & "</STRONG></TD>" & vbCrLf
                ' An empty or "&nbsp;" measure collapses the four count cells into one blank cell.
                ' That row's added, modified and deleted counts are then left out of the category
                ' totals.
                If (arrWCData(row, 8) & "") = "" Or (arrWCData(row, 8) & "") = "&nbsp;" Then
                    strSaveDaily = strSaveDaily & "<TD noWrap colSpan = 4>&nbsp;</TD>" & vbCrLf
                Else
                    strSaveDaily = strSaveDaily & "<TD noWrap>" & EncodeReportCell(arrWCData(row, 2)) & "</TD>" & vbCrLf
                    strSaveDaily = strSaveDaily & "<TD noWrap>" & EncodeReportCell(arrWCData(row, 3)) & "</TD>" & vbCrLf
                    strSaveDaily = strSaveDaily & "<TD noWrap>" & EncodeReportCell(arrWCData(row, 4)) & "</TD>" & vbCrLf
                    strSaveDaily = strSaveDaily & "<TD noWrap>" & EncodeReportCell(arrWCData(row, 8)) & "</TD>" & vbCrLf
                    ' Counts are summed only for rows that have a measure.
                    dTotalSameCateTimeADD = dTotalSameCateTimeADD + arrWCData(row, 2)
                    dTotalSameCateTimeMod = dTotalSameCateTimeMod + arrWCData(row, 3)
                    dTotalSameCateTimeDel = dTotalSameCateTimeDel + arrWCData(row, 4)
                End If
                ' The displayed value goes through dealNulltoZero, while the sum on the next line
                ' adds column 5 directly.
                strSaveDaily = strSaveDaily & "<TD noWrap>" & WorkTimeConvertFmt(dealNulltoZero(arrWCData(row, 5)), 1, 2) & "</TD>" & vbCrLf
                dTotalTime = dTotalTime + arrWCData(row, 5)
                'get the total meet
                If (arrWCData(row, 10) & "") = "1" And (arrWCData(row, 11) & "") = "0" Then
                    ' Flags 1 and 0 show column 9 as meeting time and add it to the category
                    ' total.
                    strSaveDaily = strSaveDaily & "<TD noWrap>" & WorkTimeConvertFmt(dealNulltoZero(arrWCData(row, 9)), 1, 2) & "</TD>" & vbCrLf
                    dTotalMeet = dTotalMeet + arrWCData(row, 9)
                Else
                    If (arrWCData(row, 10) & "") = "0" And (arrWCData(row, 11) & "") = "0" Then
                        ' Flags 0 and 0 show minus one and a half times the work time; a work time
                        ' of 2 shows -3 and lowers the category total by 3.
                        strSaveDaily = strSaveDaily & "<TD noWrap>" & WorkTimeConvertFmt(-1.5 * arrWCData(row, 5), 1, 2) & "</TD>" & vbCrLf
                        dTotalMeet = dTotalMeet - 1.5 * arrWCData(row, 5)
                    ElseIf (arrWCData(row, 10) & "") = "0" And (arrWCData(row, 11) & "") = "1" Then
                        ' Flags 0 and 1, and every other pair, show zero and leave the meeting
                        ' total unchanged.
                        strSaveDaily = strSaveDaily & "<TD noWrap>" & WorkTimeConvertFmt(0, 1, 2) & "</TD>" & vbCrLf
                    Else
                        strSaveDaily = strSaveDaily & "<TD noWrap>" & WorkTimeConvertFmt(0, 1, 2) & "</TD>" & vbCrLf
                    End If
                End If
                strSaveDaily = strSaveDaily & "<TD noWrap>&nbsp;</TD>" & vbCrLf
                strSaveDaily = strSaveDaily & "</tr>" & vbCrLf
                ' Advancing after each detail row leaves row one past the category's last row,
                ' which is why the subtotal reads row - 1.
                row = row + 1
            Next
            ' TOTAL
            strSaveDaily = strSaveDaily & "<tr bgcolor=#9fd1ff align = ""center"" "
            ' Colour, category name and measure for the subtotal come from the category's last row
            ' only, so values on earlier rows do not affect them.
            If (arrWCData(row - 1, 10) & "") = "0" And (arrWCData(row - 1, 11) & "") = "0" Then
                strSaveDaily = strSaveDaily & " style='color:red'>" & vbCrLf
            Else
                If (arrWCData(row - 1, 10) & "") = "0" And (arrWCData(row - 1, 11) & "") = "1" Then
                    strSaveDaily = strSaveDaily & " style='color:green'>" & vbCrLf
                Else
                    strSaveDaily = strSaveDaily & " >" & vbCrLf
                End If
            End If
            strSaveDaily = strSaveDaily & "<TD noWrap><STRONG>" & EncodeReportCell(arrWCData(row - 1, 6)) & getRes("pdaily_res", "ptMONTHRPT_TOTAL") & "</STRONG></TD>" & vbCrLf
            strSaveDaily = strSaveDaily & "<TD noWrap>&nbsp;</TD>" & vbCrLf
            ' When the last row has no measure, the summed counts are hidden even if earlier rows
            ' added to them.
            If (arrWCData(row - 1, 8) & "") = "" Or (arrWCData(row - 1, 8) & "") = "&nbsp;" Then
                strSaveDaily = strSaveDaily & "<TD noWrap colSpan = 4>&nbsp;</TD>" & vbCrLf
            Else
                strSaveDaily = strSaveDaily & "<TD noWrap>" & dTotalSameCateTimeADD & "</TD>" & vbCrLf
                strSaveDaily = strSaveDaily & "<TD noWrap>" & dTotalSameCateTimeMod & "</TD>" & vbCrLf
                strSaveDaily = strSaveDaily & "<TD noWrap>" & dTotalSameCateTimeDel & "</TD>" & vbCrLf
                strSaveDaily = strSaveDaily & "<TD noWrap>" & EncodeReportCell(arrWCData(row - 1, 8)) & "</TD>" & vbCrLf
            End If
            ' Subtotals are formatted the same way as the detail cells, with the same 1 and 2
            ' arguments to WorkTimeConvertFmt.
            strSaveDaily = strSaveDaily & "<TD noWrap>" & WorkTimeConvertFmt(dealNulltoZero(dTotalTime), 1, 2) & "</TD>" & vbCrLf
            strSaveDaily = strSaveDaily & "<TD noWrap>" & WorkTimeConvertFmt(dealNulltoZero(dTotalMeet), 1, 2) & "</font></TD>" & vbCrLf
            strSaveDaily = strSaveDaily & "<TD noWrap>&nbsp;</TD>" & vbCrLf
            strSaveDaily = strSaveDaily & "</tr>" & vbCrLf
        Next
        ' 工时详细情况统计
        getUserProjDailyWorkTime(strUguid, strPguid, strStartDate, strFinishDate, iTaskTotalSum, iSpecialOTTotal, iNormalWork, iNoValueWork, iOverTime, iWeekendWork, iLeave, iBizTrip, iMeet, iNoValueTime, iNoValueTotal)

        ' 平时加班,休息日加班时间,节假日加班时间,有效工时+加班时间
        strNormalWork = WorkTimeConvertFmt(dealNulltoZero(iTaskTotalSum), 1, 2)
        strWeekendOT = WorkTimeConvertFmt(dealNulltoZero(iOverTime), 1, 2)
        strSpecialOT = WorkTimeConvertFmt(dealNulltoZero(iLeave), 1, 2)
        strNormalOT = WorkTimeConvertFmt(dealNulltoZero(iNormalWork), 1, 2)
        iTemp = dealNulltoZero(iNormalWork) + dealNulltoZero(iOverTime) + dealNulltoZero(iLeave)
        strTotalOT = WorkTimeConvertFmt(dealNulltoZero(iTemp), 1, 2)
        ' Labels and values pair as assigned above: ptNormalWork shows iTaskTotalSum, ptNormalOT
        ' shows iNormalWork, ptWeekendOT shows iOverTime and ptSpecialOT shows iLeave.
        strSaveDaily = strSaveDaily & "<tr><td colSpan = 9 align = ""center"">" & getRes("pdaily_res", "ptNormalWork") & "<B>: " & strNormalWork & "</b>; " & getRes("pdaily_res", "ptNormalOT") & "<b>: " & strNormalOT & "</B>; "
        strSaveDaily = strSaveDaily & getRes("pdaily_res", "ptWeekendOT") & "<B>:" & strWeekendOT & "</B>; "
        strSaveDaily = strSaveDaily & getRes("pdaily_res", "ptSpecialOT") & "<B>:" & strSpecialOT & "</B>; "
        ' The no-value work, rest and meeting figures are formatted inline from iNoValueTime,
        ' iNoValueTotal and iMeet.
        strSaveDaily = strSaveDaily & getRes("pdaily_res", "ptNoValueWork") & "<B>:" & WorkTimeConvertFmt(dealNulltoZero(iNoValueTime), 1, 2) & "</B>; "
        strSaveDaily = strSaveDaily & getRes("pdaily_res", "pd_valuerest") & "<B>:" & WorkTimeConvertFmt(dealNulltoZero(iNoValueTotal), 1, 2) & "</B>; "
        strSaveDaily = strSaveDaily & getRes("pdaily_res", "ptMONTHRPT_CTTOL") & "<B>:" & WorkTimeConvertFmt(dealNulltoZero(iMeet), 1, 2) & "</B>; "
        '超出定义工作日的未定份额工时
        strSql = "select sum(dw.worktime) as totaltime from daily_workcontent dw inner join daily_taskcontent dt on dw.tcguid = dt.gguid where dt.inputdate>=" & SDateTimeEnc(strStartDate) & " and dt.inputdate<=" & SDateTimeEnc(strFinishDate) & " and dt.checkstate<>'Y'"
        ' The query sums work time for tasks in the date range whose checkstate is not Y; for all
        ' users it adds no user condition.
        If strUguid = "all" Then
            strSql = strSql & ""
        Else
            ' Single quotes in the user id are doubled before it goes into the SQL literal, and
            ' the dates go through SDateTimeEnc.
            strSql = strSql & " and dt.uguid='" & Replace(strUguid, "'", "''") & "'"
        End If
        adRows = ""
        ' A non-zero result from OpenDbRst counts as failure: the error text is written and the
        ' response ends, so no report is returned.
        If Database.OpenDbRst(adRows, strSql, rs, True) <> 0 Then
            HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If
        ' The summed value is turned into a string before dealNulltoZero, and it is shown in red
        ' to close the summary line.
        strSaveDaily = strSaveDaily & getRes("pdaily_res", "ptMONTHRPT_UCTOL") & "<B><font color=red>" & WorkTimeConvertFmt(dealNulltoZero(rs("totaltime").value.ToString), 1, 2) & "</font></B>"

        strSaveDaily = strSaveDaily & "</td></tr>" & vbCrLf

        strSaveDaily = strSaveDaily & "</table>" & vbCrLf
        ' The finished table, with all category rows and the summary, is passed back through the
        ' ByRef argument.
        arrWorkCateStrDisplay = strSaveDaily
    End Function

    ''' <summary>
    ''' Appending an empty string turns Nothing into an empty string. A literal "&amp;nbsp;" is
    ''' returned unchanged so placeholder cells still render as blanks; anything else is
    ''' HTML-encoded, so markup characters in the data appear as text.
    ''' </summary>
    Private Function EncodeReportCell(ByVal value) As String
        Dim s As String = value & ""
        If s = "&nbsp;" Then
            Return s
        End If
        Return HttpUtility.HtmlEncode(s)
    End Function

End Class
