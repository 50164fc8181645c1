' Looks up technical levels, department head levels, localized resource strings and project custom
' field lists, caching the results in application-wide storage. Get functions read the cache with
' getAppInfo and, on a miss, call a Load function that queries the database. Reset functions
' remove cache entries so the next get reloads them. List loaders return one cloned string array
' per row, which the HtmlOptions builders render as OPTION markup. Value getters map a code to a
' column index and return an empty string when either the index or the row is missing.
Imports System.Text.RegularExpressions


Partial Public Module utils

    '######################################################################################################################################################
    '技术级别
    '######################################################################################################################################################

    Function getTechLevelListHtmlOptions(ovalue, ocaption, bonlyvalid)
        ' ovalue may hold several comma-separated codes, so more than one option can come out
        ' SELECTED.
        Dim i, l, s
        s = vbCrLf
        If ocaption <> "" Then
            s = s & "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        End If
        ' The dashed separator is always emitted with an empty value, after the optional caption.
        s = s & "<OPTION value=''> -------- </OPTION>" & vbCrLf
        l = getTechLevelList()
        For Each i In l
            ' Wrapping both strings in commas makes InStr match whole codes only: with ovalue
            ' "1,12", code "12" matches but code "2" does not.
            If InStr("," & ovalue & ",", "," & i(0) & ",") > 0 Then
                ' Selected entries also get asterisks around their caption so they stand out in
                ' the list.
                s = s & "<OPTION value='" & HtmlEncode(i(0)) & "' SELECTED>*" & HtmlEncode(i(1)) & "*</OPTION>" & vbCrLf
            Else
                s = s & "<OPTION value='" & HtmlEncode(i(0)) & "'>" & HtmlEncode(i(1)) & "</OPTION>" & vbCrLf
            End If
        Next
        getTechLevelListHtmlOptions = s
    End Function

    Function LoadTechLevelList()
        ' l is a reusable seven-column row buffer, and r gets one slot per record.
        Dim l(6), r(), c, s, k, i
        s = "select tllevel, tldesc, tlworkfeelv, tlworkbase, tlmonthfix, tldevelopfee, tlallowance from month_techlevel order by tllevel"
        k = ""
        Database.OpenDbRst(k, s, c, False)
        ' With zero records this is ReDim r(-1), which gives an empty array, so the loop and
        ' callers see no rows.
        ReDim r(c.RecordCount - 1)
        i = 0
        Do While Not c.Eof
            l(0) = c.Fields("tllevel").Value.ToString
            l(1) = c.Fields("tldesc").Value.ToString
            l(2) = c.Fields("tlworkfeelv").Value.ToString
            l(3) = c.Fields("tlworkbase").Value.ToString
            l(4) = c.Fields("tlmonthfix").Value.ToString
            l(5) = c.Fields("tldevelopfee").Value.ToString
            l(6) = c.Fields("tlallowance").Value.ToString
            ' Clone is required because l is overwritten on every row; storing l itself would make
            ' every element the same array holding the last row.
            r(i) = l.Clone
            i = i + 1
            c.MoveNext()
        Loop
        c = Nothing
        LoadTechLevelList = r
    End Function

    Function resetTechLevelInfo(tllevel)
        ' Both the per-level entry and the whole list are dropped, so neither keeps stale data
        ' after a level changes.
        removeAppInfo(CC_TECHLEVEL, tllevel)
        removeAppInfo(CC_TECHLEVELLIST, "")
    End Function

    '######################################################################################################################################################
    '部门主管级别
    '######################################################################################################################################################

    Function getHeadShipInfo(hllevel)
        Dim r
        r = getAppInfo(CC_HEADSHIP, hllevel)
        ' Unlike getHeadShipList, nothing is stored with setAppInfo here; the loader returns the
        ' row it builds with RowSaveToApp.
        If r Is Nothing Then
            r = LoadHeadShipInfo(hllevel)
        End If
        getHeadShipInfo = r
    End Function

    Function getHeadShipValue(hllevel, scode)
        Dim r
        ' Appending "" turns a Nothing result into an empty string for callers.
        r = getHeadShipValue2(hllevel, scode) & ""
        getHeadShipValue = r
    End Function

    Function getHeadShipValue2(hllevel, scode)
        Dim l, i
        l = getHeadShipInfo(hllevel)
        i = CodeToIndex(CC_HEADSHIP, hllevel, scode)
        ' -1 means the code has no known column index for this level.
        If (i = -1) Then
            getHeadShipValue2 = ""
            Exit Function
        End If
        If l Is Nothing Then
            getHeadShipValue2 = ""
            Exit Function
        End If
        getHeadShipValue2 = l(i)
    End Function


    Function LoadHeadShipInfo(hllevel)
        Dim i, s, c
        ' A non-numeric level is replaced by 0, so only a number is concatenated into the SQL; for
        ' example "abc" queries hllevel=0.
        If IsNumeric(hllevel) Then
            i = hllevel
        Else
            i = 0
        End If
        s = "select * from month_headshiplevel where hllevel=" & i & ""
        Database.OpenDbRst("", s, c, False)
        ' When no row matches, the result is Nothing, which makes getHeadShipValue2 return "".
        If c.Eof Then
            LoadHeadShipInfo = Nothing
        Else
            LoadHeadShipInfo = RowSaveToApp(CC_HEADSHIP, hllevel, c)
        End If
        c = Nothing
    End Function

    Function getHeadShipList()
        Dim r
        r = getAppInfo(CC_HEADSHIPLIST, "")
        If r Is Nothing Then
            r = LoadHeadShipList()
            ' The list is cached under an empty key because there is only one list.
            setAppInfo(CC_HEADSHIPLIST, "", r)
        End If
        getHeadShipList = r
    End Function

    Function getHeadShipListHtmlOptions(ovalue, ocaption, bonlyvalid)
        Dim i, l, s
        s = vbCrLf
        If ocaption <> "" Then
            s = s & "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        End If
        s = s & "<OPTION value=''> -------- </OPTION>" & vbCrLf
        l = getHeadShipList()
        For Each i In l
            If InStr("," & ovalue & ",", "," & i(0) & ",") > 0 Then
                s = s & "<OPTION value='" & HtmlEncode(i(0)) & "' SELECTED>*" & HtmlEncode(i(1)) & "*</OPTION>" & vbCrLf
            Else
                s = s & "<OPTION value='" & HtmlEncode(i(0)) & "'>" & HtmlEncode(i(1)) & "</OPTION>" & vbCrLf
            End If
        Next
        getHeadShipListHtmlOptions = s
    End Function

    Function LoadHeadShipList()
        Dim l(2), r(), c, s, k, i
        s = "select hllevel, hldesc, hlallowance from month_headshiplevel order by hllevel"
        k = ""
        Database.OpenDbRst(k, s, c, False)
        ' Same sizing as LoadTechLevelList; an empty table yields an empty array.
        ReDim r(c.RecordCount - 1)
        i = 0
        Do While Not c.Eof
            l(0) = c.Fields("hllevel").Value.ToString
            l(1) = c.Fields("hldesc").Value.ToString
            l(2) = c.Fields("hlallowance").Value.ToString
            ' Clone keeps each row separate from the reused three-column buffer.
            r(i) = l.Clone
            i = i + 1
            c.MoveNext()
        Loop
        c = Nothing
        LoadHeadShipList = r
    End Function

    Function resetHeadShipInfo(hllevel)
        removeAppInfo(CC_HEADSHIP, hllevel)
        removeAppInfo(CC_HEADSHIPLIST, "")
    End Function

    '######################################################################################################################################################
    '资源管理
    '######################################################################################################################################################
    Function getResourceInfo(resGroup, resLang)
        Dim r
        ' makeKey joins group and language into a single cache key, so each pair is cached
        ' separately.
        r = getAppInfo(CC_RESOURCE, makeKey(resGroup, resLang))
        If r Is Nothing Then
            r = LoadResourceInfo(resGroup, resLang)
        End If
        getResourceInfo = r
    End Function


    Function getResourceValue(resGroup, resLang, resCode)
        Dim v
        v = getResourceValue2(resGroup, resLang, resCode) & ""
        getResourceValue = v
    End Function

    Function getResourceValue2(resGroup, resLang, resCode)
        Dim r, l, i, s
        l = getResourceInfo(resGroup, resLang)
        i = CodeToIndex2(CC_RESOURCE, makeKey(resGroup, resLang), resCode)
        If (i = -1) Then
            getResourceValue2 = ""
            Exit Function
        End If
        If l Is Nothing Then
            getResourceValue2 = ""
            Exit Function
        End If
        ' When the session's DEBUG/RESOURCE flag is on, the value is formatted together with its
        ' group and code, which shows where each displayed string comes from.
        If getSessionInfo("DEBUG", "RESOURCE") Then
            s = "[%s][%s]%s"
            r = SFormat(s, resGroup, resCode, l(i))
            getResourceValue2 = r
        Else
            getResourceValue2 = l(i)
        End If
    End Function

    Function LoadResourceInfo(resGroup, resLang)
        Dim s, k, i, c, d
        d = "rescode," & resLang
        ' The language becomes a column name, so the Regex removes every non-word character, e.g.
        ' "en-US" becomes "enUS"; the group is passed through SqlEncode as a value.
        s = "select rescode," & Regex.Replace(resLang & "", "\W", "") & " from sys_resource where resgroup=" & SqlEncode(resGroup) & " order by rescode"
        k = ""
        Database.OpenDbRst(k, s, c, False)
        ' Code/value pairs are saved under the same key that getResourceValue2 uses with
        ' CodeToIndex2.
        i = RstCodeValueSaveToApp(CC_RESOURCE, makeKey(resGroup, resLang), c)
        c = Nothing
        LoadResourceInfo = i
    End Function

    Function resetResourceInfo(resGroup, resLang)
        ' Only this group and language pair is cleared, and other languages stay cached.
        removeAppInfo(CC_RESOURCE, makeKey(resGroup, resLang))
    End Function


    '######################################################################################################################################################
    '项目定制字段
    '######################################################################################################################################################
    Function getProjUdfList(sPGuid, sObjTp)
        Dim r
        ' The cache key combines project and object type, so each project keeps its own list per
        ' object type.
        r = getAppInfo(CC_PROJUDFLIST, makeKey(sPGuid, sObjTp))
        If r Is Nothing Then
            r = LoadProjUdfList(sPGuid, sObjTp)
            ' The freshly loaded list is stored so later calls skip the database.
            setAppInfo(CC_PROJUDFLIST, makeKey(sPGuid, sObjTp), r)
        End If
        getProjUdfList = r
    End Function


End Module
