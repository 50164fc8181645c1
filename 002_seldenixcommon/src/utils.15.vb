' Shared helpers for loading project UDF definitions, caching record data in the application info
' store, searching cached code indexes, building HTML option lists and working out the site's root
' URL from request server variables. LoadProjUdfList returns one 12-string array per proj_udf row.
' RowSaveToApp and RstCodeValueSaveToApp store values alongside a comma-joined index string.
' CodeToIndex and CodeToIndex2 read that index back, so a save must come before a lookup on the
' same category. The URL helpers combine the request host or a per-user resource value with the
' first path segment of the request URL.
Option Strict Off
Option Explicit On 

Imports System.Security.Cryptography
Imports System.Web
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports common.license

Partial Public Module utils


	' 用戶缺省項目類型列表

    ' 取得某一PGUID的全部udf
    Function LoadProjUdfList(ByVal sPGuid, ByVal sObjTp)
        Dim szKey, szSql, rst, tempArr(), tempIns
        Dim scnt, Ins

        szSql = "select gguid, pguid, objtp, udfsort, fldname, shortdesc, longdesc, udftype, udflength, udfdefault, udfnull, isvalid "
        ' Both values pass through SqlEncode, and rows are ordered by udfsort so the returned list
        ' follows the defined sort order.
        szSql = szSql & vbTab & "from proj_udf where pguid=" & SqlEncode(sPGuid) & " and objtp=" & SqlEncode(sObjTp) & " order by udfsort"

        Database.OpenDbRst("", szSql, rst, False)

        ' The outer array is sized from RecordCount, so an empty result gives a zero-length array.
        ReDim tempArr(rst.RecordCount - 1)
        Ins = 0
        Dim tempArray(11)
        Do While Not rst.Eof
            tempArray(0) = rst.Fields("gguid").Value.Tostring
            tempArray(1) = rst.Fields("pguid").Value.Tostring
            tempArray(2) = rst.Fields("objtp").Value.Tostring
            tempArray(3) = rst.Fields("udfsort").Value.Tostring
            tempArray(4) = rst.Fields("fldname").Value.Tostring
            tempArray(5) = rst.Fields("shortdesc").Value.Tostring
            tempArray(6) = rst.Fields("longdesc").Value.Tostring
            tempArray(7) = rst.Fields("udftype").Value.Tostring
            tempArray(8) = rst.Fields("udflength").Value.Tostring
            tempArray(9) = rst.Fields("udfdefault").Value.Tostring
            tempArray(10) = rst.Fields("udfnull").Value.Tostring
            tempArray(11) = rst.Fields("isvalid").Value.Tostring
            ' tempArray is reused for every row, so it is cloned; without Clone every slot would
            ' point at one array holding the last row's values.
            tempArr(Ins) = tempArray.Clone
            Ins = Ins + 1
            rst.MoveNext()
        Loop

        rst = Nothing

        LoadProjUdfList = tempArr
    End Function


    ' 重新讀取項目UDF資料
    Function resetProjUdfInfo(ByVal sPGuid, ByVal sObjTp)
        Dim szKey, szSql

        ' Only the cached list for this project and object type is removed here; nothing is
        ' reloaded.
        removeAppInfo(CC_PROJUDFLIST, makeKey(sPGuid, sObjTp))
    End Function


    ' 用於模擬php中的in_array函數
    Function HasValueInArray(ByRef avar, ByVal svalue)
        Dim tempVal

        For Each tempVal In avar
            ' The first equal element wins; an empty array returns False.
            If tempVal = svalue Then
                HasValueInArray = True
                Exit Function
            End If
        Next

        HasValueInArray = False
    End Function

    ' 用於判斷某一字符串中是否包含另一字符串，僅用於判斷某角色是否被選中
    ' 判斷前必須保証svar中有前置或者後置的逗號
    Function HasValueInString(ByVal svar, ByVal svalue)
        Dim tempVal As Object

        ' Example: ",a,b," splits into "", "a", "b", "", so "a" is found, while stray empty
        ' elements only match an empty svalue.
        tempVal = Split(svar, ",")
        HasValueInString = HasValueInArray(tempVal, svalue)
    End Function

    ' 模擬三元運算符
    Function IIF(ByVal bTest, ByVal ValTrue, ByVal ValFalse)
        ' Both ValTrue and ValFalse are evaluated by the caller before this runs, unlike a real
        ' conditional operator.
        If bTest Then
            IIF = ValTrue
        Else
            IIF = ValFalse
        End If
    End Function


    ' 把數據庫中的一條記錄保存到cookie中
    Function RowSaveToApp(ByVal cate, ByVal key, ByRef rst)
        Dim field
        Dim szTempVal
        Dim Ins
        Dim tempIns

        szTempVal = ""

        Ins = 0
        Dim PtQGuid As Object
        ' There is one slot per field, and names are joined in the same order, so position i in
        ' the index names the field whose value is PtQGuid(i).
        ReDim PtQGuid(rst.Fields.Count - 1)
        For Each field In rst.Fields
            If szTempVal <> "" Then
                szTempVal = szTempVal & ","
            End If

            szTempVal = szTempVal & field.name

            PtQGuid(Ins) = field.Value.ToString
            Ins = Ins + 1
        Next
        setAppInfo(cate, key, PtQGuid)
        ' The index goes under the fixed key "_INDEX" for the category, which CodeToIndex reads;
        ' another call with the same category overwrites it.
        setAppInfo(cate, "_INDEX", szTempVal)

        RowSaveToApp = PtQGuid
    End Function

    ' 把數據庫中的一條記錄保存到cookie中
    Function RstCodeValueSaveToApp(ByVal cate, ByVal key, ByRef rst)
        Dim szTempVal
        Dim Ins
        Dim tempIns
        Dim PtQGuid As Object

        szTempVal = ""

        Ins = 0
        ' Column 0 builds the code index and column 1 the value array at the same position, e.g.
        ' rows (A,x),(B,y) give index "A,B" and values [x,y].
        ReDim PtQGuid(rst.RecordCount - 1)
        Do While Not rst.eof
            If szTempVal <> "" Then
                szTempVal = szTempVal & ","
            End If
            szTempVal = szTempVal & rst.Fields(0).Value.ToString
            PtQGuid(Ins) = rst.Fields(1).Value.ToString
            Ins = Ins + 1
            rst.MoveNext()
        Loop
        setAppInfo(cate, key, PtQGuid)
        ' Stored as key & "_INDEX", which is what CodeToIndex2 reads.
        setAppInfo(cate, key & "_INDEX", szTempVal)

        RstCodeValueSaveToApp = PtQGuid
    End Function

    ' 把字符串code對應的索引取出，用於加快速度, 索引未建立或者未找到, 返回-1
    Function CodeToIndex(ByVal cate, ByVal key, ByVal scode)
        Dim sindex
        Dim tempIndexArr
        Dim pos
        Dim allDeptArr
        Dim i
        Dim tmpObj

        sindex = getAppInfo(cate, "_INDEX")

        pos = -1
        ' When no index is cached the result stays -1; otherwise this is a linear scan with exact
        ' comparison.
        If Not (sindex Is Nothing) Then
            tempIndexArr = Split(sindex, ",")
            For i = 0 To UBound(tempIndexArr)
                If tempIndexArr(i) = scode Then
                    pos = i
                    Exit For
                End If
            Next i
        End If

        CodeToIndex = pos
    End Function

    ' 把字符串code對應的索引取出，用於加快速度, 索引未建立或者未找到, 返回-1, 用於二分查找
    Function CodeToIndex2(ByVal cate, ByVal key, ByVal scode)
        Dim sindex
        Dim tempIndexArr
        Dim pos
        Dim allDeptArr
        Dim i
        Dim tmpObj
        Dim jtemp
        Dim bLast
        Dim j1, j2
        Dim tempVal

        ' The binary search only works if the index codes were saved in ascending case-insensitive
        ' order, since the save routine keeps record order.
        sindex = getAppInfo(cate, key & "_INDEX")

        jtemp = -1
        If Not (sindex Is Nothing) Then
            tempIndexArr = Split(sindex, ",")

            ' 使用二分法取數據速度會快很多
            j1 = 0
            j2 = UBound(tempIndexArr)
            Do
                ' Trace for index "A,C,E" and code "E": j1=0, j2=2, jtemp=1 ("C"), StrComp gives 1
                ' so j1=2; next jtemp=2 matches.
                jtemp = Int((j2 + j1) / 2)
                tempVal = StrComp(scode, tempIndexArr(jtemp), CompareMethod.Text)
                If tempVal = 0 Then
                    Exit Do
                ElseIf tempVal = -1 Then
                    j2 = jtemp - 1
                Else
                    j1 = jtemp + 1
                End If
            Loop Until j1 > j2

            ' The loop can end on j1 > j2 without a match, so any nonzero last comparison means
            ' not found.
            If tempVal <> 0 Then
                jtemp = -1
            End If
        End If

        CodeToIndex2 = jtemp
    End Function


    ' 把字符串數組轉換為HTML選項, 用於選擇時記錄當前不存在的選項
    Function arrayToHtmlOptions(ByRef aValue, ByRef aCaption, ByVal oValue)
        Dim tempVal
        Dim tempHtml

        tempHtml = ""

        For tempVal = 0 To UBound(aValue)
            ' A matching option is marked SELECTED, and a non-empty selected caption is wrapped in
            ' asterisks. aCaption needs at least as many items as aValue.
            If aValue(tempVal) = oValue Then
                If oValue = "" Then
                    tempHtml = tempHtml & "<OPTION value='" & HtmlEncode(aValue(tempVal)) & "' SELECTED>" & HtmlEncode(aCaption(tempVal)) & "</OPTION>" & vbCrLf
                Else
                    tempHtml = tempHtml & "<OPTION value='" & HtmlEncode(aValue(tempVal)) & "' SELECTED>*" & HtmlEncode(aCaption(tempVal)) & "*</OPTION>" & vbCrLf
                End If
            Else
                tempHtml = tempHtml & "<OPTION value='" & HtmlEncode(aValue(tempVal)) & "'>" & HtmlEncode(aCaption(tempVal)) & "</OPTION>" & vbCrLf
            End If
        Next

        arrayToHtmlOptions = tempHtml
    End Function

    ' 從數組中取得文字對應的值
    Function getCaptionInArray(ByRef aValue, ByRef aCaption, ByVal oValue)
        Dim tempVal
        Dim tempHtml

        tempHtml = ""

        For tempVal = 0 To UBound(aValue)
            ' Returns the caption of the first equal value, or an empty string when none matches.
            If aValue(tempVal) = oValue Then
                getCaptionInArray = aCaption(tempVal)
                Exit Function
            End If
        Next

        getCaptionInArray = tempHtml
    End Function

    ' 取得服務器的網址
    Function GetServerNm()
        GetServerNm = HttpContext.Current.Request.ServerVariables("HTTP_HOST")
    End Function

    ' 取得服務器的網址
    Function GetServerNm(ByVal sUguid)
        Dim retVal
        ' 取得根路徑
        retVal = Trim(getRes("infolist_res", "mail_siteurl_" & getUserValue(sUguid, "mailsiteurl") & ""))
        If (retVal = "") Then
            retVal = HttpContext.Current.Request.ServerVariables("HTTP_HOST")
        End If

        GetServerNm = retVal
    End Function

    ' 取得站點開始地址
    Function getSiteNm()
        Dim surl
        Dim asurl

        surl = HttpContext.Current.Request.ServerVariables("URL")
        ' Example: "/app/page.aspx" becomes "app/page.aspx", splits into "app" and "page.aspx",
        ' giving "app"; "/page.aspx" has one part and gives "".
        If Left(surl, 1) = "/" Then
            surl = Mid(surl, 2)
        End If
        asurl = Split(surl, "/")
        If UBound(asurl) > 0 Then
            getSiteNm = CStr(asurl(0))
        Else
            getSiteNm = ""
        End If
    End Function

    ' 取得根路徑
    Function GetRootHttp()
        ' Appending "" turns a missing HTTPS variable into an empty string before the
        ' case-insensitive check for "on".
        If LCase(HttpContext.Current.Request.ServerVariables("HTTPS") & "") = "on" Then
            GetRootHttp = "https://" & GetServerNm() & "/" & getSiteNm() & "/"
        Else
            GetRootHttp = "http://" & GetServerNm() & "/" & getSiteNm() & "/"
        End If
    End Function

    ' 取得根路徑
    Function GetRootHttp2(ByVal sUguid)
        If LCase(HttpContext.Current.Request.ServerVariables("HTTPS") & "") = "on" Then
            GetRootHttp2 = "https://" & GetServerNm(sUguid) & "/" & getSiteNm() & "/"
        Else
            GetRootHttp2 = "http://" & GetServerNm(sUguid) & "/" & getSiteNm() & "/"
        End If
    End Function

	' 替換單引號
	Function ReplaceStr(ByVal strTemp)
		' DealNull runs first, then each single quote is doubled for use inside a quoted SQL
		' literal.
		ReplaceStr=Replace(DealNull(strTemp),"'","''")
	End Function

End Module
