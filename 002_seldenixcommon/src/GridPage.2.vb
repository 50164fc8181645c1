Imports System
Imports System.Web.UI

Partial Public Class GridPage
    Inherits Page
    ''' <summary>
    ''' Search conditions read by WGBuildSearchSQL; each entry is indexed as an array whose item 0
    ''' is the column name (a comma list for the keyword types), item 1 the match type and item 2
    ''' the entered value, and the first Nothing entry ends the scan, so unused trailing slots may
    ''' stay empty.
    ''' </summary>
    Public garrWGSearch() As Object
    ''' <summary>
    ''' Builds a WHERE fragment by starting from sMoreWhere and joining one parenthesised group per
    ''' filled search entry with " and "; entries with an empty value or an unknown type add
    ''' nothing.
    ''' </summary>
    Function WGBuildSearchSQL(ByVal sMoreWhere)
        Dim arrSplit
        Dim oSearchCase
        Dim j
        Dim sVarName
        Dim sVarType
        Dim sVarVal
        Dim sSQLWhere
        Dim sSubWhere
        Dim k
        Dim m
        sSQLWhere = Trim("" & sMoreWhere)
        ' With no entries the result is an empty string, so sMoreWhere is not returned on this
        ' path.
        If UBound(garrWGSearch) = -1 Then
            WGBuildSearchSQL = ""
            Exit Function
        End If
        For Each oSearchCase In garrWGSearch
            If oSearchCase Is Nothing Then Exit For
            sVarName = oSearchCase(0)
            sVarType = oSearchCase(1)
            sVarVal = oSearchCase(2)
            j = oSearchCase(3)
            ' An empty value skips the entry, so blank search boxes impose no filter.
            If sVarVal <> "" Then
                Select Case LCase(sVarType)
                    Case "keyword"
                        ' One value is matched against several columns with "or", e.g. name "a,b"
                        ' gives "a like ... or b like ...", so a hit in any listed column keeps
                        ' the row.
                        arrSplit = Split(sVarName, ",")
                        If UBound(arrSplit) >= 0 Then
                            For k = 0 To UBound(arrSplit)
                                If sSubWhere <> "" Then sSubWhere = sSubWhere & " or "
                                sSubWhere = sSubWhere & arrSplit(k) & " like " & _
                                            SSQLLikeEnc(sVarVal)
                            Next 'k
                        End If
                    Case "nkeyword"
                        arrSplit = Split(sVarName, ",")
                        If UBound(arrSplit) >= 0 Then
                            For k = 0 To UBound(arrSplit)
                                If sSubWhere <> "" Then sSubWhere = sSubWhere & " or "
                                sSubWhere = sSubWhere & arrSplit(k) & " like " & _
                                            SWSQLLikeEnc(sVarVal)
                            Next 'k
                        End If
                    Case "nrightkeywordinstr" '逗号分隔的值中的一个的最右字符在key中
                        arrSplit = Split(sVarName, ",")
                        If UBound(arrSplit) >= 0 Then
                            For k = 0 To UBound(arrSplit)
                                ' The space-stripped value is split into single characters, and
                                ' each character is tried against each column, so two columns and
                                ' value "xy" yield four "or" terms.
                                sVarVal = Replace(sVarVal, " ", "") '去掉所有空格
                                sVarVal = Trim(sVarVal)
                                If sVarVal <> "" Then
                                    For m = 1 To Len(sVarVal)
                                        If sSubWhere <> "" Then sSubWhere = sSubWhere & " or "
                                        sSubWhere = sSubWhere & arrSplit(k) & " like " & _
                                               SWSQLRightLikeEnc(Mid(sVarVal, m, 1))
                                    Next 'm
                                End If
                            Next 'k
                        End If
                    Case "text"
                        ' sSubWhere is empty here because it is cleared after every group is
                        ' added, so this case yields exactly one comparison.
                        sSubWhere = sSubWhere & sVarName & "=" & _
                                 SqlEncode(sVarVal)
                    Case "ntext"
                        sSubWhere = sSubWhere & sVarName & "=" & _
                                 SqlEncodeUnicode(sVarVal)
                    Case "number"
                        ' Val keeps only the leading numeric part of the input and Str turns it
                        ' back into text, so only a number is placed in the clause, e.g. "12abc"
                        ' becomes " 12".
                        sSubWhere = sSubWhere & sVarName & "=" & _
                                 Str(Val(sVarVal))
                    Case "date"
                        sSubWhere = sSubWhere & sVarName & "=" & _
                                 SDateTimeEnc(sVarVal)
                    Case "like"
                        sSubWhere = sSubWhere & sVarName & " like " & _
                                SSQLLikeEnc(sVarVal)
                    Case "nlike"
                        sSubWhere = sSubWhere & sVarName & " like " & _
                                SWSQLLikeEnc(sVarVal)
                    Case "maxnumber"
                        sSubWhere = sSubWhere & sVarName & "<=" & _
                                 Str(Val(sVarVal))
                    Case "minnumber"
                        sSubWhere = sSubWhere & sVarName & ">=" & _
                                 Str(Val(sVarVal))
                    Case "maxdate"
                        sSubWhere = sSubWhere & sVarName & "<=" & _
                                 SDateTimeEnc(sVarVal)
                    Case "mindate"
                        sSubWhere = sSubWhere & sVarName & ">=" & _
                                 SDateTimeEnc(sVarVal)
                    Case "maxstrdate"
                        ' The date text is reformatted by FmtTime100 and compared as an encoded
                        ' string, for columns that store dates as text rather than date values.
                        sSubWhere = sSubWhere & sVarName & "<=" & _
                                 SqlEncodeUnicode(FmtTime100(sVarVal))
                    Case "minstrdate"
                        sSubWhere = sSubWhere & sVarName & ">=" & _
                                 SqlEncodeUnicode(FmtTime100(sVarVal))
                    Case "instr"
                        sVarVal = Replace(sVarVal, " ", "") '去掉所有空格
                        sVarVal = Trim(sVarVal)
                        If sVarVal <> "" Then
                            ' Each remaining character becomes its own equality test, e.g. "A B"
                            ' becomes "A" and "B", giving "col=<A> or col=<B>".
                            For k = 1 To Len(sVarVal)
                                If sSubWhere <> "" Then sSubWhere = sSubWhere & " or "
                                sSubWhere = sSubWhere & sVarName & "=" & _
                                       SqlEncode(Mid(sVarVal, k, 1))
                            Next 'k
                        End If
                    Case "ninstr"
                        sVarVal = Replace(sVarVal, " ", "") '去掉所有空格
                        sVarVal = Trim(sVarVal)
                        If sVarVal <> "" Then
                            For k = 1 To Len(sVarVal)
                                If sSubWhere <> "" Then sSubWhere = sSubWhere & " or "
                                sSubWhere = sSubWhere & sVarName & "=" & _
                                       SqlEncodeUnicode(Mid(sVarVal, k, 1))
                            Next 'k
                        End If
                    Case "instrc"  '逗号分隔的精确匹配
                        sVarVal = Replace(sVarVal, " ", "") '去掉所有空格
                        ' sVarVal is reused to hold the split array, so after this line it is no
                        ' longer a string; an input of "1, 2" becomes the two items "1" and "2".
                        sVarVal = Split(sVarVal, ",")
                        If IsArray(sVarVal) Then
                            For k = 0 To UBound(sVarVal)
                                If sSubWhere <> "" Then sSubWhere = sSubWhere & " or "
                                sSubWhere = sSubWhere & sVarName & "=" & _
                                        SqlEncode(sVarVal(k))
                            Next
                        End If
                    Case "ninstrc"  '逗号分隔
                        sVarVal = Replace(sVarVal, " ", "") '去掉所有空格
                        sVarVal = Split(sVarVal, ",")
                        If IsArray(sVarVal) Then
                            For k = 0 To UBound(sVarVal)
                                If sSubWhere <> "" Then sSubWhere = sSubWhere & " or "
                                sSubWhere = sSubWhere & sVarName & "=" & _
                                        SqlEncodeUnicode(sVarVal(k))
                            Next
                        End If
                    Case Else
                        ' Clearing the fragment makes an unrecognised type contribute no condition
                        ' instead of reusing earlier text.
                        sSubWhere = ""
                End Select
                If sSubWhere <> "" Then
                    If sSQLWhere <> "" Then sSQLWhere = sSQLWhere & " and "
                    sSQLWhere = sSQLWhere & "(" & sSubWhere & ")"
                    ' Resetting here keeps each entry's terms inside its own parentheses and stops
                    ' them from leaking into the next group.
                    sSubWhere = ""
                End If
            End If
        Next
        WGBuildSearchSQL = sSQLWhere
    End Function
    ''' <summary>
    ''' Returns the ORDER BY list: the stored sort (or the default when nothing is stored), followed
    ''' by the parts of sFixOrderBy whose column differs from the leading column of that sort.
    ''' </summary>
    Function WGBuildOrderBySQL(ByVal sDefOrderBy, Optional ByVal sFixOrderBy = "")
        Dim strOrderBy
        Dim x
        Dim xx
        strOrderBy = gsWGOrderBy & ""
        If strOrderBy = "" Then
            strOrderBy = sDefOrderBy
            ' Writing the default back lets later calls see it as the current sort.
            gsWGOrderBy = sDefOrderBy '系统默认
        End If
        If sFixOrderBy <> "" Then
            x = Split(sFixOrderBy, ",")
            For Each xx In x
                ' Only the first word of each part and of the whole current sort is compared, e.g.
                ' current "name desc" with fixed "name asc,id" gives "name desc,id", so the user's
                ' direction on that column wins.
                If Split(Trim(xx), " ")(0) <> Split(Trim(strOrderBy), " ")(0) Then
                    If strOrderBy <> "" Then strOrderBy = strOrderBy & ","
                    strOrderBy = strOrderBy & xx
                End If
            Next
        End If
        WGBuildOrderBySQL = strOrderBy
    End Function
    ''' <summary>
    ''' Overload that binds without a host object by passing Nothing for it.
    ''' </summary>
    Function WGBindRecordSet(ByVal oRecordSet, ByVal sRecordSet, ByVal sFormName, ByVal sPathRoot, ByVal lTotalSize)
        WGBindRecordSet(oRecordSet, sRecordSet, sFormName, sPathRoot, lTotalSize, Nothing)
    End Function
    ''' <summary>
    ''' Stores the record set, names and host in the shared fields, then derives the total rows,
    ''' total pages and a valid current page; it reads giWGPageSize and giWGPageNo, so both must
    ''' hold their values before this call.
    ''' </summary>
    Function WGBindRecordSet(ByVal oRecordSet, ByVal sRecordSet, ByVal sFormName, ByVal sPathRoot, ByVal lTotalSize, ByRef oHost)
        goWGRecordSet = oRecordSet
        gsWGRecordSet = sRecordSet
        gsWGFormName = sFormName
        gsWGPathRoot = sPathRoot
        giWGTotalSize = lTotalSize
        goWGHost = oHost
        ' A negative lTotalSize means the caller did not count rows, so the count and page count
        ' are taken from the record set after applying the page size.
        If giWGTotalSize < 0 Then
            If Not goWGRecordSet.EOF Then
                giWGTotalSize = goWGRecordSet.RecordCount
                goWGRecordSet.PageSize = giWGPageSize
                giWGTotalPage = oRecordSet.PageCount
            Else
                giWGTotalSize = 0
                giWGTotalPage = 0
            End If
        Else
            giWGTotalPage = CInt(giWGTotalSize / giWGPageSize)
            ' Rounds the page count up, e.g. 25 rows with a page size of 10 gives Int(34/10) = 3
            ' pages.
            giWGTotalPage = Int((giWGTotalSize + giWGPageSize - 1) / giWGPageSize)
        End If
        ' A requested page past the end is moved to the last page; with zero pages it becomes 0
        ' and the next line makes it 1.
        If CLng(giWGTotalPage) < CLng(giWGPageNo) Then giWGPageNo = giWGTotalPage
        If giWGPageNo = 0 Then giWGPageNo = 1
    End Function
End Class
