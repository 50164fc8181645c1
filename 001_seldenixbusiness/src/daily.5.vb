Imports System.Web
Imports seldenix.common

Partial Public Class daily

    ''' <summary>
    ''' Takes the first CALTYPE entry in infosort order when caltype is blank, then builds one pair
    ''' per DWORKSTYLE entry: the style's display text from getCollInfo and its changevalue. It
    ''' returns an array of two-element arrays, an HTML message string when no CALTYPE exists, or
    ''' writes an error and ends the response when the data is inconsistent.
    ''' </summary>
    Public Function GetWorkcostList(ByVal caltype)
        Dim arr(1)
        Dim arrList()
        Dim rs
        Dim rs1
        Dim sql
        Dim i
        Dim order

        ' Appending "" lets Nothing and DBNull compare equal to the empty string.
        If (caltype & "") = "" Then
            sql = "select infovalue from sys_infolist where infocode = " & SqlEncodeUnicode("CALTYPE") & " order by infosort"
            ExecuteSearch(sql, rs)

            If rs.RecordCount > 0 Then
                rs.move(0)
                caltype = rs("infovalue").value.tostring
            Else
                GetWorkcostList = "<div align=center><font color=red>" & getRes("pub_res", "ptMsgNoResult") & "</font></div>"
                Exit Function
            End If
        End If

        sql = "select infovalue, infodesc from sys_infolist where infocode = " & SqlEncodeUnicode("DWORKSTYLE") & " order by infosort"
        ExecuteSearch(sql, rs)

        i = 0
        If rs.RecordCount > 0 Then
            ReDim arrList(rs.RecordCount - 1)

            rs.move(0)
            For order = 0 To rs.RecordCount - 1
                sql = "select dworkstyle,changevalue from daily_workcost where caltype = " _
                & SqlEncodeUnicode(caltype) _
                & " and dworkstyle = " & SqlEncodeUnicode(rs("infovalue").value) & ""
                ExecuteSearch(sql, rs1)

                ' Exactly one daily_workcost row must exist for each caltype and style pair, so a
                ' missing row or a duplicate both stop the whole response.
                If rs1.RecordCount = 1 Then
                    rs1.move(0)
                    arr(0) = getCollInfo("DWORKSTYLE", rs1("dworkstyle").value.tostring, "")
                    arr(1) = rs1.Fields("changevalue").value.tostring
                    ' arr is reused on every pass, so a copy is stored. Without it every slot
                    ' would hold the same array and show the last style's values.
                    arrList(i) = arr.Clone()
                    i = i + 1
                    ' Only the outer DWORKSTYLE cursor advances; rs1 is re-queried on each pass.
                    rs.MoveNext()
                Else
                    HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
                    HttpContext.Current.Response.End()

                    Exit Function
                End If
            Next
        Else
            HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()

            Exit Function
        End If


        GetWorkcostList = arrList
    End Function


    ''' <summary>
    ''' Returns the row count and sets workStyle ByRef to an array of colName values, or to "" when
    ''' there are none. Only conValue goes through SqlEncodeUnicode; tableName, colName and conName
    ''' become SQL text as given, and the table needs an infosort column.
    ''' </summary>
    Public Function getStyleCount(ByVal tableName, ByVal colName, ByVal conName, ByVal conValue, ByRef workStyle)
        Dim rs
        Dim arrList()
        Dim rownum


        Dim strSql
        Dim rsCount
        strSql = "select " & colName & " from " & tableName & " where " & conName & " = " & SqlEncodeUnicode(conValue) & " order by infosort"
        ExecuteSearch(strSql, rs)
        rsCount = rs.RecordCount

        If rs.RecordCount > 0 Then
            ReDim arrList(rs.RecordCount - 1)
            rs.move(0)
        Else
            workStyle = ""
        End If


        ' With zero rows the loop body never runs, so the unallocated arrList is not touched.
        For rownum = 0 To rs.RecordCount - 1
            arrList(rownum) = rs.Fields(colName).Value.ToString()
            rs.movenext()
        Next

        If rs.RecordCount > 0 Then
            workStyle = arrList.Clone()
        End If

        getStyleCount = rsCount
    End Function


    ''' <summary>
    ''' memodata and workStyle are parallel arrays read at indexes 0 to count-1. A count below 1
    ''' returns -1; otherwise the result is 0. Blank memodata entries leave that style unchanged.
    ''' </summary>
    Public Function SetChangeValue(ByVal caltype, ByVal count, ByVal memodata, ByVal workStyle)
        Dim i, strSql

        If count < 1 Then
            SetChangeValue = -1
            Exit Function
        Else
            For i = 0 To count - 1
                If memodata(i) & "" <> "" Then
                    strSql = "update daily_workcost set changevalue = " & SqlEncodeUnicode(memodata(i)) & ", uguid = " & SqlEncodeUnicode(getLoginInfo("gguid")) & " where caltype = " & SqlEncodeUnicode(caltype) & " and dworkstyle = " & SqlEncodeUnicode(workStyle(i)) & ""
                    Call Database.ExecuteSQL("", strSql)
                    ' Runs after each single update, so only the styles that changed are reset.
                    resetWorkCostInfo(caltype, workStyle(i))
                End If
            Next
        End If

        SetChangeValue = 0
    End Function

    Public Function escape(ByVal str)
        escape = str
    End Function

    Public Function WorkTypeCanDel(ByVal worktype)
        Dim workFlag(6), i, rs
        workFlag(0) = 4
        workFlag(1) = 6
        workFlag(2) = 7
        workFlag(3) = 2
        workFlag(4) = 6
        workFlag(5) = 1
        workFlag(6) = 4

        ' wcorder is read as a number, and CDbl fails on text that is not numeric. For example,
        ' "8" gives 1 while "7" gives 2.
        If CDbl(getWorkCateValue(worktype, "wcorder")) > 7 Then
           WorkTypeCanDel = 1
        Else
           WorkTypeCanDel = 2
        End If
    End Function

    ''' <summary>
    ''' Returns rows of category description, formatted work time and content in rownum order, or ""
    ''' when the tcguid has no rows, so callers must check which type they got.
    ''' </summary>
    Public Function GetWorkcontentList(ByVal tcguid)
        Dim arr(2), arrRow(), rs, rownum, i
        Dim sql

        sql = "select wcate,worktime, workcontent,isovertime from daily_workcontent " & _
              "where daily_workcontent.tcguid = " & SqlEncodeUnicode(tcguid) & " order by  rownum"

        ExecuteSearch(sql, rs)

        rownum = 0
        If rs.RecordCount > 0 Then
            ReDim arrRow(rs.RecordCount - 1)
            rs.move(0)

            For i = 0 To rs.RecordCount - 1
                arr(0) = getWorkCateValue(rs("wcate").Value.ToString + "", "wcdesc")
                ' A null worktime is turned into zero before it is converted from type 1 to type
                ' 2.
                arr(1) = WorkTimeConvertFmt(dealNulltoZero(rs.Fields("worktime").Value.ToString), 1, 2)
                arr(2) = rs.Fields("workcontent").Value.ToString

                ' For overtime rows the formatted time is wrapped in parentheses, so X becomes
                ' (X).
                If rs.Fields("isovertime").Value.ToString = "Y" Then
                    arr(1) = "(" & arr(1) & ")"
                End If

                arrRow(rownum) = arr.Clone()
                rownum = rownum + 1

                rs.MoveNext()
            Next
        Else
            GetWorkcontentList = ""
            Exit Function
        End If

        GetWorkcontentList = arrRow
    End Function

    ''' <summary>
    ''' A blank value yields "&amp;nbsp;" so an HTML cell still renders. Other values are converted
    ''' and rounded to two places before formatting, so 1.236 becomes 1.24.
    ''' </summary>
    Public Function WorkTimeConvertFmt3(ByVal timeValue, ByVal lfromType, ByVal ltoType)
        If timeValue & "" = "" Then
            WorkTimeConvertFmt3 = "&nbsp;"
        Else
            WorkTimeConvertFmt3 = SFormatNumber(Math.Round(WorkTimeConvert(timeValue, lfromType, ltoType), 2))
        End If
    End Function
End Class
