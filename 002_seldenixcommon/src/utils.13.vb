' Builds cached lookup data for work categories, work cost factors, technical levels and manager
' users, and renders some of it as HTML option lists. The getters read a per-application cache
' through getAppInfo and fall back to Load functions that query the database. The reset functions
' remove cache entries, so the next getter reloads them. The option builders walk the lists from
' getWorkCateList or getUserList and mark the entry matching ovalue as SELECTED, wrapped in
' asterisks.
Partial Public Module utils

    Public Function getWorkCateList()
        Dim arr()
        Dim ret
        Dim tmp()
        Dim tmpcc
        Dim tmpzhiwu
        Dim arrzhiwu
        Dim i
        Dim rowttl
        Dim row
        ' One scratch row, filled per category and cloned into tmp. Slots: 0 the row's second
        ' column, 1 the third, 2 the localized name, 3 and 4 the comma-joined child codes and
        ' names, 5 to 8 columns four to seven.
        ReDim arr(8)
        ret = getCateTreeList("workcate", "")
        If IsArray(ret) Then
            ' tmp gets UBound(ret)+1 slots, one per entry in ret, so i never runs past it.
            ReDim tmp(UBound(ret))
            i = 0
            For Each row In ret
                If IsArray(row) Then
                    arr(0) = row(1)
                    arr(1) = row(2)
                    arr(2) = getRes("catetree_res", row(1))
                    tmpcc = ""
                    tmpzhiwu = ""
                    ' Children are fetched using the category's first column row(0) as the parent
                    ' key.
                    arrzhiwu = getCateTreeList("workcate", row(0))
                    If IsArray(arrzhiwu) Then
                        For Each rowttl In arrzhiwu
                            If IsArray(rowttl) Then
                                ' A comma is added only between items, so children "A" and "B"
                                ' give "A,B".
                                If tmpcc <> "" Then
                                    tmpcc = tmpcc & ","
                                End If
                                tmpcc = tmpcc & rowttl(1)
                                If tmpzhiwu <> "" Then
                                    tmpzhiwu = tmpzhiwu & ","
                                End If
                                tmpzhiwu = tmpzhiwu & getRes("catetree_res", rowttl(1))
                            End If
                        Next
                    End If
                    arr(3) = tmpcc
                    arr(4) = tmpzhiwu
                    arr(5) = row(3)
                    arr(6) = row(4)
                    arr(7) = row(5)
                    arr(8) = row(6)
                End If
                ' A non-array entry still takes a slot, holding a copy of the previous category's
                ' values, or empty slots if it comes first.
                tmp(i) = arr.Clone
                i = i + 1
            Next
        End If
        getWorkCateList = tmp
    End Function

    Public Function getWorkCateListHtmlOptions(ovalue, ocaption, bonlyvalid)
        Dim arr
        Dim arrtree
        Dim str
        str = vbCrLf
        If ocaption <> "" Then
            str = str & "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        End If
        str = str & "<OPTION value=''> -------- </OPTION>" & vbCrLf
        arrtree = getWorkCateList()
        For Each arr In arrtree
            ' Slot 8 is the validity flag compared with "Y". The current value is listed even when
            ' invalid, so an existing selection still shows.
            If (Not bonlyvalid) Or (bonlyvalid And UCase(arr(8)) = "Y") Or (ovalue = arr(0)) Then
                If ovalue = arr(0) Then
                    str = str & "<OPTION value='" & HtmlEncode(arr(0)) & "' SELECTED>*" & HtmlEncode(arr(2)) & "*</OPTION>" & vbCrLf
                Else
                    str = str & "<OPTION value='" & HtmlEncode(arr(0)) & "'>" & HtmlEncode(arr(2)) & "</OPTION>" & vbCrLf
                End If
            End If
        Next
        getWorkCateListHtmlOptions = str
    End Function

    Public Function LoadWorkCateList()
        LoadWorkCateList = LoadCateTreeList("workcate", "")
    End Function

    Public Function resetWorkCateInfo(wccode)
        removeAppInfo(CC_WORKCATE, wccode)
        ' The list entry is stored under an empty key, so both the single category and the whole
        ' list are reloaded on next use.
        removeAppInfo(CC_WORKCATELIST, "")
    End Function

    Public Function getWorkCostInfo(caltype, dworkstyle)
        Dim ret
        ' The cache key combines both arguments, so each pair has its own factor.
        ret = getAppInfo(CC_WORKCOST, makeKey(caltype, dworkstyle))
        If IsNothing(ret) Then
            ret = LoadWorkCostInfo(caltype, dworkstyle)
            ' The default "1" is cached too, so a row added later is only seen after
            ' resetWorkCostInfo.
            setAppInfo(CC_WORKCOST, makeKey(caltype, dworkstyle), ret)
        End If
        getWorkCostInfo = ret
    End Function

    '######################################################
    '######  从数据库中装载工资相关配置信息   ###############
    '######################################################
    Public Function LoadWorkCostInfo(caltype, dworkstyle)
        Dim ret, rs
        ' Both values pass through SqlEncodeUnicode before being joined into the query text.
        ret = "select changevalue from daily_workcost where caltype=" & SqlEncodeUnicode(caltype) & " and dworkstyle=" & SqlEncodeUnicode(dworkstyle) & ""
        Database.OpenDbRst("", ret, rs, False)
        If rs.eof Then
            ' With no matching row the factor is 1, so cost is left unchanged; like a found value it
            ' is text, which the callers compare with "".
            LoadWorkCostInfo = "1" ' 默认值
        Else
            LoadWorkCostInfo = rs.Fields("changevalue").value.ToString()
        End If
        rs = Nothing
    End Function

    Public Function resetWorkCostInfo(caltype, dworkstyle)
        removeAppInfo(cc_workcost, makeKey(caltype, dworkstyle))
    End Function

    Public Function getTechLevelInfo(tllevel)
        Dim ret
        ret = getAppInfo(cc_techlevel, tllevel)
        If IsNothing(ret) Then
            ' The result is not stored here, and stays Nothing when no row exists for the level.
            ret = LoadTechLevelInfo(tllevel)
        End If
        getTechLevelInfo = ret
    End Function
    '###################################################################################################
    '######        得到某种技术等级之上的某种类型的人员成本
    '###################################################################################################
    Public Function getTechLevelValue(tllevel, scode)
        Dim ret
        ' Appending "" turns Nothing or a non-text field value into text.
        ret = getTechLevelValue2(tllevel, scode) & ""
        getTechLevelValue = ret
    End Function
    Public Function getTechLevelValue2(tllevel, scode)
        Dim ret
        Dim tmp
        ret = getTechLevelInfo(tllevel)
        ' CodeToIndex maps scode to a position in the cached row; -1 means the code is unknown and
        ' yields "".
        tmp = CodeToIndex(cc_techlevel, tllevel, scode)
        If tmp = -1 Then
            getTechLevelValue2 = ""
        Else
            If IsNothing(ret) Then
                getTechLevelValue2 = ""
            Else
                getTechLevelValue2 = ret(tmp)
            End If
        End If
    End Function

    Public Function LoadTechLevelInfo(tllevel)
        Dim rs
        Dim qtllevel
        Dim sql
        ' A non-numeric level is queried as 0, e.g. "abc" gives "tllevel=0", but the row is still
        ' saved under the original "abc".
        If IsNumeric(tllevel) Then
            qtllevel = tllevel
        Else
            qtllevel = 0
        End If
        sql = "select * from month_techlevel where tllevel=" & qtllevel & ""
        Database.OpenDbRst("", sql, rs, False)
        If rs.eof Then
            LoadTechLevelInfo = Nothing
        Else
            LoadTechLevelInfo = RowSaveToApp(cc_techlevel, tllevel, rs)
        End If
        rs = Nothing
    End Function

    Public Function getTechLevelList()
        Dim ret
        ' The whole list is cached under an empty key.
        ret = getAppInfo(cc_techlevellist, "")
        If IsNothing(ret) Then
            ret = LoadTechLevelList()
            setAppInfo(cc_techlevellist, "", ret)
        End If
        getTechLevelList = ret
    End Function

    Public Function getHeaderListHtmlOptions(ovalue, ocaption, bonlyvalid)
        Dim arr, userdesc, headshiplevel
        Dim arrtree
        Dim str
        str = vbCrLf
        If ocaption <> "" Then
            str = str & "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        End If
        str = str & "<OPTION value=''> -------- </OPTION>" & vbCrLf
        arrtree = getUserList()
        For Each arr In arrtree
            userdesc = getUserValue(arr(0), "headshiplevel")
            ' A user without a headship level is looked up as level 0.
            If (userdesc & "") = "" Then
                userdesc = 0
            End If
            headshiplevel = getHeadShipValue(userdesc, "ismanager")
            ' In VB, And binds tighter than Or, so a user named in ovalue is listed even when not
            ' a manager or not valid.
            If ((Not bonlyvalid) Or (bonlyvalid And UCase(arr(3)) = "Y")) And (headshiplevel = "Y") Or (InStr("," & ovalue & ",", "," & arr(0) & ",") > 0) Then
                ' ovalue may hold several codes; wrapping both sides in commas stops partial
                ' matches, e.g. ",u1,u2," contains ",u2," but not ",u,".
                If InStr("," & ovalue & ",", "," & arr(0) & ",") > 0 Then
                    str = str & "<OPTION value='" & HtmlEncode(arr(0)) & "' SELECTED>*" & HtmlEncode(arr(1)) & "(" & HtmlEncode(arr(2)) & ")" & "*</OPTION>" & vbCrLf
                Else
                    str = str & "<OPTION value='" & HtmlEncode(arr(0)) & "'>" & HtmlEncode(arr(1)) & "(" & HtmlEncode(arr(2)) & ")" & "</OPTION>" & vbCrLf
                End If
            End If
        Next
        getHeaderListHtmlOptions = str
    End Function
End Module
