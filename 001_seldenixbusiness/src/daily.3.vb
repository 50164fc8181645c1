' Builds a table of work categories and subcategories, then adds the daily work-content figures of
' the given records into the matching rows. GetWorkData first lays out one row for each
' comma-separated subcategory pair in the category list. It then runs one query per guid and adds
' its insert, update, delete and two work-time values to rows whose key and subcategory match.
' CheckNull replaces empty values with an HTML non-breaking space.
Imports System.Data.OleDb
Imports System.Web
Imports seldenix.common

Partial Public Class daily
    ''' <summary>
    ''' Returns 0 and passes the filled array back through arrWCData. Returns -1, leaving arrWCData
    ''' unassigned, when a category's two lists differ in length or the rows would exceed capacity.
    ''' </summary>
    Public Function GetWorkData(ByVal arrPguid, ByVal lStrLen, ByRef arrWCData)

        Dim intI
        Dim rs As Object
        Dim workCategory As Object
        Dim arrData
        Dim varCate
        Dim strWC
        Dim strWSubC
        Dim varSCRow
        Dim varWCRow
        Dim varWCCol
        Dim j
        Dim strSQL

        Dim intRow

        ' Row capacity is the last element of lStrLen: for {3, 8}, UBound is 1, so intI is 8 and
        ' arrData gets rows 0 to 7 with 12 columns.
        intI = UBound(lStrLen)
        intI = lStrLen(intI)
        ReDim arrData(intI - 1, 11)
        intRow = 0

        '-------------------------取全部工作类别-------------------------
        '-------------------------赋值各工作分类栏-------------------------
        '======= 生成所有工作类别对象：取工作类别为第四个键值=====
        workCategory = utils.getWorkCateList()

        For Each varCate In workCategory
            ' Fields 3 and 4 hold parallel comma lists: "A,B" with "X,Y" yields rows (A,X) and
            ' (B,Y), while "A,B" with "X" returns -1.
            strWC = Split(varCate(3) & "", ",")
            strWSubC = Split(varCate(4) & "", ",")
            varWCRow = UBound(strWC)
            varWCCol = UBound(strWSubC)
            If varWCRow <> varWCCol Then
                GetWorkData = -1
                Exit Function
            End If
            For varSCRow = 0 To varWCRow     '日常工作分类次序号
                ' Stops before writing past the last allocated row.
                If intRow >= intI Then
                    GetWorkData = -1
                    Exit Function
                End If
                arrData(intRow, 0) = varCate(0) '--------第一列赋主键--------
                arrData(intRow, 1) = strWC(varSCRow) '--------第二列赋工作分类--------
                ' Columns 2 to 5 and 9 start at zero because the query loop below adds into them.
                arrData(intRow, 2) = 0
                arrData(intRow, 3) = 0
                arrData(intRow, 4) = 0
                arrData(intRow, 5) = 0
                arrData(intRow, 9) = 0
                arrData(intRow, 6) = varCate(2)
                arrData(intRow, 7) = strWSubC(varSCRow)
                arrData(intRow, 10) = varCate(6)
                arrData(intRow, 11) = varCate(7)
                If varCate(5) = "" Or varCate(5) Is Nothing Then
                    arrData(intRow, 8) = "&nbsp;"
                Else
                    arrData(intRow, 8) = varCate(5)
                End If
                intRow += 1         '日常工作问卷数组主指标下标
            Next
            ' A category whose split gives no elements still gets one row, with an empty
            ' subcategory and an empty column 8 instead of the placeholder.
            If varWCRow = -1 Then
                If intRow >= intI Then
                    GetWorkData = -1
                    Exit Function
                End If
                arrData(intRow, 0) = varCate(0)
                arrData(intRow, 1) = ""
                arrData(intRow, 2) = 0
                arrData(intRow, 3) = 0
                arrData(intRow, 4) = 0
                arrData(intRow, 5) = 0
                arrData(intRow, 9) = 0
                arrData(intRow, 6) = varCate(2)
                arrData(intRow, 7) = ""
                arrData(intRow, 10) = varCate(6)
                arrData(intRow, 11) = varCate(7)

                If varCate(5) = "" Or varCate(5) Is Nothing Then
                    arrData(intRow, 8) = ""
                Else
                    arrData(intRow, 8) = varCate(5)
                End If
                intRow += 1
            End If
        Next

        '-------------------------填充日常信息库的数据-------------------------
        For j = 0 To UBound(arrPguid)

            ' Single quotes in the guid are doubled so the value stays inside the SQL string
            ' literal.
            strSQL = "select wcate, wsubcate, insertvalue, updatevalue, deletevalue, worktime, worktime2 from daily_workcontent where tcguid = '" & Replace(arrPguid(j) & "", "'", "''") & "'"
            ExecuteSearch(strSQL, rs)
            If rs.RecordCount > 0 Then
                rs.move(0)

                For varWCCol = 0 To rs.RecordCount - 1
                    strWC = rs("wcate").value.ToString()
                    strWSubC = rs("wsubcate").value.ToString()
                    ' Scans all intI rows, including unfilled ones. A record adds to every row
                    ' whose key and subcategory both match, and adds nothing if none match.
                    For varSCRow = 0 To intI - 1

                        If arrData(varSCRow, 0) = strWC And arrData(varSCRow, 1) = strWSubC Then
                            arrData(varSCRow, 2) = arrData(varSCRow, 2) + rs("insertvalue").value.ToString()
                            arrData(varSCRow, 3) = arrData(varSCRow, 3) + rs("updatevalue").value.ToString()
                            arrData(varSCRow, 4) = arrData(varSCRow, 4) + rs("deletevalue").value.ToString()
                            arrData(varSCRow, 5) = arrData(varSCRow, 5) + rs("worktime").value.ToString()
                            arrData(varSCRow, 9) = arrData(varSCRow, 9) + rs("worktime2").value.ToString()
                        End If
                    Next
                    ' Advances only before the last record, so the cursor is never moved past the
                    ' end.
                    If varWCCol < rs.RecordCount - 1 Then
                        rs.movenext()
                    End If
                Next
            End If

        Next

        arrWCData = arrData
        GetWorkData = 0
    End Function

    ''' <summary>
    ''' An empty or Nothing value becomes "&amp;nbsp;" so a table cell still renders; any other
    ''' value is returned unchanged.
    ''' </summary>
    Public Function CheckNull(ByVal strIn)
        If strIn = "" Or strIn Is Nothing Then
            strIn = "&nbsp;"
        End If
        CheckNull = strIn
    End Function

End Class
