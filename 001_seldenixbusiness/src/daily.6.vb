' Reads daily work-log data from daily_workcontent and daily_taskcontent and shapes it for
' display. Lookups go by a task-content gguid, by user and date, or by project, task, user and
' date together. GetWorkcontentList2 builds rows of work items and marks overtime in one of two
' bracket styles. GetTotalWorkTimeByUserDate sums normal time and overtime with two separate
' queries. Four of the query methods write a database error message to the current HTTP response
' and end it when OpenDbRst returns nonzero. dealNull, dealNulltoZero and sDate are small
' formatting helpers.
Imports System.Web
Imports seldenix.common.utils
Imports seldenix.common.Database

Partial Public Class daily

    ''' <summary>
    ''' Returns an array with one entry per work-content row of task content tcguid. Each entry is a
    ''' four-element array: category description, formatted work time, content text and raw category
    ''' code. When no rows match, the result is the empty string instead of an array, so callers
    ''' must check for that before indexing.
    ''' </summary>
    Public Function GetWorkcontentList2(ByVal tcguid, ByVal strSearchWCate)
        Dim j, dim_GetWorkcontentList, rst, sSQL, dim_tmp()
        Dim orgTmp(3) As Object

        sSQL = "select daily_workcontent.wcate as wcate, " & _
               "daily_workcontent.worktime as worktime," & _
               " daily_workcontent.workcontent as workcontent," & _
               "daily_workcontent.isovertime as isovertime," & _
               "daily_taskcontent.datestyle as datestyle" & _
               " from daily_workcontent,daily_taskcontent" & _
               " where daily_workcontent.tcguid=daily_taskcontent.gguid and daily_workcontent.tcguid = " & _
                SqlEncodeUnicode(tcguid)

        ' Both "all" and an empty filter mean no category filter; any other value restricts the
        ' rows to that wcate.
        If (strSearchWCate <> "all") And (strSearchWCate <> "") Then
            sSQL = sSQL & " and wcate = " & SqlEncodeUnicode(strSearchWCate)
        End If

        sSQL = sSQL & " order by  rownum"
        call ExecuteSearch(sSQL, rst)

        j = 0
        If rst.RecordCount > 0 Then
            ' The array is sized once from RecordCount, and the loop runs exactly that many times,
            ' so j always stays within bounds.
            ReDim dim_tmp(rst.RecordCount - 1)
            rst.move (0)
            For dim_GetWorkcontentList = 0 To rst.RecordCount - 1
                orgTmp(0) = getWorkCateValue(rst("wcate").Value & "", "wcdesc")
                orgTmp(1) = WorkTimeConvertFmt(dealNulltoZero(rst("worktime").Value & ""), 1, 2)
                orgTmp(2) = rst("workcontent").Value & ""
                orgTmp(3) = rst("wcate").Value & ""
                ' Overtime marking depends on the task's date style. On a date whose style is not
                ' DSNORMAL, overtime time is wrapped in square brackets. On a DSNORMAL date it is
                ' wrapped in parentheses. Non-overtime time is left plain in both cases.
                If rst("datestyle").Value & "" <> "DSNORMAL" Then
                    If rst("isovertime").Value & "" = "Y" Then
                        ' This recomputes the same formatted value already held in orgTmp(1), so
                        ' the result equals wrapping orgTmp(1) in brackets.
                        orgTmp(1) = "[" & WorkTimeConvertFmt(dealNulltoZero(rst("worktime").Value & ""), 1, 2) & "]"
                    End If
                Else
                    If rst("isovertime").Value & "" = "Y" Then
                        orgTmp(1) = "(" & orgTmp(1) & ")"

                    End If
                End If

                ' orgTmp is reused on every pass. Storing it without Clone would make every entry
                ' the same array holding the last row's values; the shallow copy keeps each row
                ' separate.
                dim_tmp(j) = orgTmp.Clone()
                j = j + 1

                '再读下一条
                rst.MoveNext
            Next dim_GetWorkcontentList
        Else
            GetWorkcontentList2 = ""
            Exit Function
        End If


        '结果作为子函数返回值
        GetWorkcontentList2 = dim_tmp
    End Function
    ''' <summary>
    ''' Because of the concatenation with "", Nothing is treated like the empty string, and both
    ''' become the HTML non-breaking-space entity.
    ''' </summary>
    Public Function dealNull(ByVal sValue)
        If sValue & "" = "" Then
            dealNull = "&nbsp;"
        Else
            dealNull = sValue
        End If
    End Function
    ''' <summary>
    ''' Only Nothing maps to 0; an empty string is returned unchanged. In GetWorkcontentList2 the
    ''' argument has already been concatenated with "", so there it is never Nothing.
    ''' </summary>
    Public Function dealNulltoZero(ByVal sValue)
        If sValue Is Nothing Then
            dealNulltoZero = 0
        Else
            dealNulltoZero = sValue
        End If
    End Function
    ''' <summary>
    ''' Expects hyphen-separated year, month and day. It keeps the year's last two digits and pads
    ''' month and day to two digits, so month "3" becomes "03" through Right("0" &amp; "3", 2). It
    ''' adds a line break and the weekday name. Input with fewer than three parts fails when
    ''' indexing arrDates.
    ''' </summary>
    Public Function sDate(ByVal mDate)
        Dim sWeekDay, arrDates

        sWeekDay = getNameOfWeekDay(mDate, "")
        arrDates = Split(mDate, "-")
        sDate = Right(arrDates(0), 2) & "/" & Right("0" & arrDates(1), 2) & "/" & _
                Right("0" & arrDates(2), 2) & vbCrLf & sWeekDay
    End Function

    ''' <summary>
    ''' Returns two-element rows (project gguid, project isvalid) for the distinct projects the user
    ''' has task content on for inputDate. With an empty uguid nothing is assigned, so the result is
    ''' Nothing.
    ''' </summary>
    Public Function GetExistTaskContentProjectList(ByVal uguid, ByVal inputDate)
        Dim rst, sSQL, j
        Dim mGetExistProjectList()
        Dim orgGetExistProjectList(1) As Object

        If uguid <> "" Then
            sSQL = "select distinct sys_project.gguid as projguid, sys_project.isvalid as isprojvalid " & _
                   " from sys_project,daily_taskcontent " & _
                   " where daily_taskcontent.pguid=sys_project.gguid and " & _
                   " daily_taskcontent.uguid=" & SqlEncodeUnicode(uguid) & " and daily_taskcontent.inputdate=" & SDateTimeEnc(inputDate) & ""
            call OpenDbRst("", sSQL, rst, False)

            ' With zero rows this becomes ReDim(-1), a zero-length array, and the loop body never
            ' runs.
            ReDim mGetExistProjectList(rst.RecordCount - 1)
            j = 0
            Do While Not rst.Eof
                orgGetExistProjectList(0) = rst("projguid").Value & ""
                orgGetExistProjectList(1) = rst("isprojvalid").Value & ""

                mGetExistProjectList(j) = orgGetExistProjectList.Clone()
                j = j + 1

                '再读下一条
                rst.MoveNext
            Loop

            rst = Nothing

            '结果作为子函数返回值
            GetExistTaskContentProjectList = mGetExistProjectList
        End If

    End Function


    ''' <summary>
    ''' Results come back only through oTime and oOverTime. Both are reset to 0 first, so a query
    ''' with no rows leaves 0. Commas in inputDate are turned into hyphens before encoding.
    ''' </summary>
    Public Function GetTotalWorkTimeByUserDate(ByVal uguid, ByVal inputDate, ByRef oTime, ByRef oOverTime)
        Dim sSQL, sumTime, rst
        oTime = 0
        oOverTime = 0

        inputDate = Replace(inputDate, ",", "-")
        sSQL = "SELECT sum(daily_workcontent.worktime) as sumworktime " & _
               " FROM daily_workcontent ,daily_taskcontent" & _
               " where daily_workcontent.isovertime='N' and " & _
               "daily_workcontent.tcguid = daily_taskcontent.gguid and " & _
               " daily_taskcontent.uguid=" & SqlEncodeUnicode(uguid) & " and daily_taskcontent.inputdate=" & SDateTimeEnc(inputDate) & ""
        ' A nonzero return counts as failure. The localized error is written and the response is
        ' ended, so the rest of the method does not run for that request.
        If OpenDbRst("", sSQL, rst, True) <> 0 Then
            HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If
        If Not rst.Eof Then
            sumTime = rst("sumworktime").value & ""
            ' SUM over no matching rows yields NULL, which the concatenation turns into "", mapped
            ' here to 0.
            If sumTime = "" Then
                oTime = 0
            Else
                oTime = WorkTimeConvert(sumTime, 1, 2)
            End If
        End If
        '----------------加班时长-------------------
        sSQL = "SELECT sum(daily_workcontent.worktime) as sumworktime " & _
              " FROM daily_workcontent ,daily_taskcontent" & _
              " where daily_workcontent.isovertime='Y' and " & _
              "daily_workcontent.tcguid = daily_taskcontent.gguid " & "and " & _
              " daily_taskcontent.uguid=" & SqlEncodeUnicode(uguid) & " and daily_taskcontent.inputdate=" & SDateTimeEnc(inputDate) & ""
        ' This is the same query with isovertime='Y'; rst is reused for it.
        If OpenDbRst("", sSQL, rst, True) <> 0 Then
            HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If
        If Not rst.Eof Then
            sumTime = rst("sumworktime").value & ""
            If sumTime = "" Then
                oOverTime = 0
            Else
                oOverTime = WorkTimeConvert(sumTime, 1, 2)
            End If
        End If
    End Function
    ''' <summary>
    ''' scode goes into the select list and is also used to read the field, so it must name one
    ''' column of daily_taskcontent. Returns the first matching row's value as a string, or "" when
    ''' there is none.
    ''' </summary>
    Public Function GetTaskContentValue(ByVal pguid, ByVal tguid, ByVal uguid, ByVal inputDate, ByVal scode)
        Dim sSQL, rst


        GetTaskContentValue = ""
        sSQL = "select " & scode & " from daily_taskcontent where pguid=" & SqlEncodeUnicode(pguid) & " and tguid =" & SqlEncodeUnicode(tguid) & " and uguid=" & SqlEncodeUnicode(uguid) & " and inputdate=" & SDateTimeEnc(inputDate) & ""

        If OpenDbRst("", sSQL, rst, True) <> 0 Then
            HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If
        If Not rst.Eof Then
            GetTaskContentValue = rst(scode).value & ""
        End If
        rst = Nothing
    End Function

    ''' <summary>
    ''' Like GetTaskContentValue, but it finds the row directly by its gguid.
    ''' </summary>
    Public Function GetTaskContentValue2(ByVal tcguid, ByVal scode)
        Dim sSQL, rst


        GetTaskContentValue2 = ""
        sSQL = "select " & scode & " from daily_taskcontent where gguid=" & SqlEncodeUnicode(tcguid)

        If OpenDbRst("", sSQL, rst, True) <> 0 Then
            HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If
        If Not rst.Eof Then
            GetTaskContentValue2 = rst(scode).value & ""
        Else
            GetTaskContentValue2 = ""
        End If
        rst = Nothing
    End Function


    ''' <summary>
    ''' Fills seven ByRef outputs from the first matching row. When nothing matches, it sets empty
    ''' strings and a progress of 0 rather than leaving the callers' earlier values.
    ''' </summary>
    Public Function GetTaskContentValue3(ByVal pguid, ByVal tguid, ByVal uguid, ByVal inputDate, ByRef otcguid, ByRef ocaltype, ByRef oprogress, ByRef ochecker, ByRef odatecheck, ByRef ocheckstate, ByRef ocheckmemo)

        Dim sSQL, rst
        sSQL = "select gguid,caltype,progress,ucheck,datecheck,checkstate,checkmemo from daily_taskcontent where pguid=" & SqlEncodeUnicode(pguid) & " and tguid =" & SqlEncodeUnicode(tguid) & " and uguid=" & SqlEncodeUnicode(uguid) & " and inputdate=" & SDateTimeEnc(inputDate) & ""

        If OpenDbRst("", sSQL, rst, True) <> 0 Then
            HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If
        If Not rst.Eof Then
            otcguid = rst("gguid").value & ""
            ocaltype = rst("caltype").value & ""
            oprogress = rst("progress").value & ""
            ' Progress is divided by 100, so a stored 75 becomes 0.75. An empty value gives 0, and
            ' a non-numeric one makes CLng throw.
            If oprogress = "" Then oprogress = 0 Else oprogress = CLng(rst("progress").Value & "") / 100
            ochecker = rst("ucheck").value & ""
            odatecheck = rst("datecheck").value & ""
            ocheckstate = rst("checkstate").value & ""
            ocheckmemo = rst("checkmemo").value & ""
        Else
            '-- 未找到返回默认信息
            otcguid = ""
            ocaltype = ""
            oprogress = 0
            ochecker = ""
            odatecheck = ""
            ocheckstate = ""
            ocheckmemo = ""
        End If
    End Function

End Class
