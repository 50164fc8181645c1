' Reads daily task-content rows and reads and maintains work-calendar rows in daily_calendar. It
' builds SQL text by concatenation, doubling quotes in ids and encoding values through
' SqlEncodeUnicode and SDateTimeEnc, then runs it through Database. When a recordset fails to
' open, the read methods that check for it write a localized database error to the current HTTP
' response and end it. SaveCalConfig writes one row per day; GetCalConfigValue, UpdateCalConfig
' and DeleteCalConfig act on one row by gguid; GetCalendarConfigList and getYearHtmlOptions read
' the rows back for listing and year selection.
Option Strict Off
Option Explicit On
Imports seldenix.common

Imports seldenix.common.utils
Imports System.Data.SqlClient
Imports System.Web

Partial Public Class daily

    ''' <summary>
    ''' Joins with commas the values of the column named by scode for each of the user's
    ''' task-content rows on the date, so rows a and b give "a,b" and no rows give "". The same
    ''' scode string names both the selected column and the field that is read.
    ''' </summary>
    Public Function GetExistTaskContentList(ByVal uguid, ByVal inputDate, ByVal scode)
        Dim ors

        Dim ExistTaskContentList
        ExistTaskContentList = ""
        Dim strsql
        strsql = "select " & scode & " from daily_taskcontent where	uguid='" & Replace(uguid, "'", "''") & "' and inputdate=" & SDateTimeEnc(inputDate) & ""

        ' A nonzero result from OpenDbRst counts as failure, and ending the response stops any
        ' further output for the request.
        If Database.OpenDbRst("", strsql, ors, True) <> 0 Then
            HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If

        While Not ors.Eof()
            ExistTaskContentList = ExistTaskContentList & ors(scode).Value.ToString() & ","
            ors.MoveNext()
        End While

        ' Left with Len minus one drops only the trailing comma that the loop adds after the last
        ' value.
        If ExistTaskContentList <> "" Then
            GetExistTaskContentList = Left(ExistTaskContentList, Len(ExistTaskContentList) - 1)
        Else
            GetExistTaskContentList = ExistTaskContentList
        End If
    End Function

    ''' <summary>
    ''' Gives True when getSQLCount2 returns a value above zero for this exact combination of user,
    ''' pguid, tguid and date.
    ''' </summary>
    Public Function IsExistTaskContent(ByVal uguid, ByVal pguid, ByVal tguid, ByVal inputdate)
        Dim IsExist = False
        Dim strSQL = "select count(*) as cnt from daily_taskcontent where	uguid='" & Replace(uguid, "'", "''") & "' and pguid='" & Replace(pguid, "'", "''") & "' and tguid='" & Replace(tguid, "'", "''") & "' and inputdate=" & SDateTimeEnc(inputdate) & ""

        Dim cnt = ""
        If Database.getSQLCount2(cnt, strSQL) > 0 Then
            IsExist = True
        End If
        IsExistTaskContent = IsExist
    End Function

    Public Function IsOvertimeForDate(ByVal scaltype, ByVal inputdate)
        ' 传入参数caltype=日历类型,inputdate=要判断的日期
        ' 返回值，如果判断为节假日或休息日，则返回"Y", 否则返回"N"

        Dim retStr = "N"

        Dim dateStyle
        dateStyle = getDateStyleForDay(scaltype, inputdate)


        ' Only these two styles give "Y", so any other style returned for the day, including an
        ' empty one, gives "N".
        If dateStyle = "DSSPECIAL" Or dateStyle = "DSWEEKEND" Then
            retStr = "Y"
        End If

        IsOvertimeForDate = retStr

    End Function


    ''' <summary>
    ''' An empty uguid returns "" without querying; any other uguid reads the tguid column.
    ''' </summary>
    Public Function GetExistTaskContentTCGUIDList(ByVal uguid, ByVal inputDate)
        If uguid = "" Then
            GetExistTaskContentTCGUIDList = ""
        Else
            GetExistTaskContentTCGUIDList = GetExistTaskContentList(uguid, inputDate, "tguid")
        End If
    End Function

    ''' <summary>
    ''' Copies the row's fields as strings into the four ByRef arguments, or sets all four to ""
    ''' when no row has that gguid. The function leaves its own return value unset.
    ''' </summary>
    Public Function GetCalConfigValue(ByVal ccguid, ByRef ocaltype, ByRef ocaldate, ByRef odatestyle, ByRef odatememo)
        Dim ccors
        Dim strsql = "select caltype,caldate,datestyle,datememo,uguid,btime,mtime  from daily_calendar where gguid='" & Replace(ccguid, "'", "''") & "'"
        If Database.OpenDbRst("", strsql, ccors, True) <> 0 Then
            HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If

        If Not ccors.Eof() Then
            ocaltype = ccors("caltype").value.ToString()
            ocaldate = ccors("caldate").value.ToString()
            odatestyle = ccors("datestyle").value.ToString()
            odatememo = ccors("datememo").value.ToString()
        Else
            ocaltype = ""
            ocaldate = ""
            odatestyle = ""
            odatememo = ""
        End If
    End Function

    Public Function DeleteCalConfig(ByVal ccguid)
        Dim strsql
        strsql = "delete from daily_calendar where gguid='" & Replace(ccguid, "'", "''") & "'"
        Database.ExecuteSQL("", strsql)

    End Function


    ''' <summary>
    ''' Sets the current time in mtime, while caldate and the btime and uguid values from creation
    ''' stay unchanged.
    ''' </summary>
    Public Function UpdateCalConfig(ByVal ccguid, ByVal caltype, ByVal caldate, ByVal datestyle, ByVal datememo)

        Dim strsql


        strsql = "update daily_calendar " &
              "set caltype=" & SqlEncodeUnicode(caltype) &
              ",datestyle=" & SqlEncodeUnicode(datestyle) &
              ",datememo=" & SqlEncodeUnicode(datememo) &
              ",mtime=" & SDateTimeEnc(DateTime.Now()) &
             " where gguid='" & Replace(ccguid, "'", "''") & "'"

        Database.ExecuteSQL("", strsql)


    End Function

    ''' <summary>
    ''' Walks each day from dateFrom to dateTo inclusive. For each day it deletes rows with the same
    ''' caltype and date, then inserts a new row with a new gguid, the login gguid and the current
    ''' time as btime. A range from the 1st to the 3rd gives three rows. A dateTo earlier than
    ''' dateFrom writes nothing.
    ''' </summary>
    Public Function SaveCalConfig(ByVal dateFrom, ByVal dateTo, ByVal caltype, ByVal datestyle, ByVal datememo)

        Dim d_from = CType(dateFrom, Date)

        While (DateDiff("d", d_from, CType(dateTo, Date)) >= 0)
            Dim strsql
            strsql = "delete from daily_calendar where caltype=" & SqlEncodeUnicode(caltype) & " and caldate=" & SDateTimeEnc(d_from) & ""
            Database.ExecuteSQL("", strsql)
            strsql = "insert into daily_calendar (gguid,caltype,caldate,datestyle,datememo,uguid,btime) " & _
                        "values('" & GetGGUID() & "'," & SqlEncodeUnicode(caltype) & "," & SDateTimeEnc(d_from) & "," & SqlEncodeUnicode(datestyle) & "," & SqlEncodeUnicode(datememo) & ",'" & getLoginInfo("gguid") & "'," & SDateTimeEnc(DateTime.Now()) & ")"


            Database.ExecuteSQL("", strsql)
            ' DateAdd returns an Object, so the result is converted back to Date for the next
            ' DateDiff.
            d_from = CType(DateAdd("d", 1, d_from), Date)
        End While

    End Function


    ''' <summary>
    ''' Gives one OPTION for each distinct calendar year in ascending order, after an empty-valued
    ''' caption option when ocaption is given. The entry that equals ovalue is marked SELECTED and
    ''' shown between asterisks.
    ''' </summary>
    Public Function getYearHtmlOptions(ByVal ovalue, ByVal ocaption)
        Dim ors
        Dim bSelected = False
        Dim strHTML, curYear
        strHTML = ""


        If ocaption <> "" Then
            strHTML = strHTML & "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        End If


        Dim strsql = "select distinct(year(caldate)) as ayear from daily_calendar order by year(caldate)"

        If Database.OpenDbRst("", strsql, ors, False) <> 0 Then
            HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If

        curYear = ""

        While Not ors.Eof()

            ' These are string comparisons. An ovalue between the previous and the current year
            ' gets its own selected option at that place, so stored years 5 and 7 with ovalue 6
            ' give 5, *6*, 7. Because curYear starts as "", an ovalue below the first year is
            ' placed first.
            If curYear < CStr(ovalue) And CStr(ovalue) < CStr(HtmlEncode(ors("ayear").value.ToString)) Then
                strHTML = strHTML & "<OPTION value='" & HtmlEncode(CStr(ovalue)) & "' SELECTED>*" & HtmlEncode(CStr(ovalue)) & "*</OPTION>" & vbCrLf
                bSelected = True
            End If

            If CStr(ovalue) = CStr(HtmlEncode(ors("ayear").value.ToString)) Then
                strHTML = strHTML & "<OPTION value='" & HtmlEncode(ors("ayear").value.ToString()) & "' SELECTED>*" & HtmlEncode(ors("ayear").value.ToString()) & "*</OPTION>" & vbCrLf
                bSelected = True
                ovalue = HtmlEncode(ors("ayear").value.ToString)
            Else
                strHTML = strHTML & "<OPTION value='" & HtmlEncode(ors("ayear").value.ToString()) & "'>" & HtmlEncode(ors("ayear").value.ToString()) & "</OPTION>" & vbCrLf
            End If
            curYear = HtmlEncode(ors("ayear").value.ToString)
            ors.MoveNext()
        End While

        ' An ovalue that neither matched a year nor fell between two years, such as one above all
        ' stored years, is added last as the selected option.
        If Not bSelected Then
            strHTML = strHTML & "<OPTION value='" & HtmlEncode(CStr(ovalue)) & "' SELECTED>*" & HtmlEncode(CStr(ovalue)) & "*</OPTION>" & vbCrLf
        End If

        getYearHtmlOptions = strHTML
    End Function

    ''' <summary>
    ''' Gives an array of 8-element string arrays in the order gguid, caltype, caldate, datestyle,
    ''' datememo, uguid, btime, mtime, sorted by caldate and then caltype. An empty argument leaves
    ''' out its filter. syear passes through Val, so text that is not numeric becomes year 0.
    ''' </summary>
    Public Function GetCalendarConfigList(ByVal scaltype, ByVal syear, ByVal sdatetype)
        Dim aCol(7)
        Dim ors
        Dim strsql = "SELECT gguid, caltype, caldate, datestyle, datememo, uguid, btime, mtime " & _
            "FROM daily_calendar where 1=1 "
        If scaltype <> "" Then
            strsql = strsql & " and caltype=" & SqlEncodeUnicode(scaltype) & ""
        End If
        If CStr(syear) <> "" Then
            strsql = strsql & " and year(caldate)=" & Val(syear)
        End If

        If sdatetype <> "" Then
            strsql = strsql & " and datestyle=" & SqlEncodeUnicode(sdatetype) & ""
        End If
        strsql = strsql & " order by caldate,caltype"

        Database.OpenDbRst("", strsql, ors, False)

        ' Sized from RecordCount, so zero records give an empty array with upper bound -1.
        Dim acalendar(ors.RecordCount - 1) As Object


        Dim j = 0
        Do While Not ors.Eof
            aCol(0) = ors.Fields("gguid").Value.ToString()
            aCol(1) = ors.Fields("caltype").Value.ToString()
            aCol(2) = ors.Fields("caldate").Value.ToString()
            aCol(3) = ors.Fields("datestyle").Value.ToString()
            aCol(4) = ors.Fields("datememo").Value.ToString()
            aCol(5) = ors.Fields("uguid").Value.ToString()
            aCol(6) = ors.Fields("btime").Value.ToString()
            aCol(7) = ors.Fields("mtime").Value.ToString()

            ' aCol is reused for every row, so Clone gives each entry its own copy. Without it,
            ' all entries would share one array that holds the last row.
            acalendar(j) = aCol.Clone()
            j = j + 1
            ors.MoveNext()
        Loop

        ors = Nothing

        GetCalendarConfigList = acalendar
    End Function

End Class
