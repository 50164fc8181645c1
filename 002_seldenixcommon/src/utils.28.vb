' Helpers for pages served from the current HttpContext, so most calls need an active request.
' They build localized titles and money text, write script variables and no-cache headers, and
' send users without a login guid to the login page. Values flow from getSQL into getColValFmt,
' which renders and checks each column value by its type. GetSysFunc fills the application cache
' on its first call and reads from that cache afterwards.
Imports System.Web
Imports System.Globalization

Partial Public Module utils

    ''' <summary>
    ''' The TimeOut registration flag chooses between two title resources, and the database version
    ''' fills the format placeholder. getProductTitle below uses the same choice with product
    ''' resources.
    ''' </summary>
    Public Function getWindowTitle(Optional ByVal sdeflang = "") As String
        If getRegInfo("TimeOut") Then
            getWindowTitle = SFormat1(getRes("pub_res", "gWindowTitle1", sdeflang), getConfigInfo("dbversion"))
        Else
            getWindowTitle = SFormat1(getRes("pub_res", "gWindowTitle2", sdeflang), getConfigInfo("dbversion"))
        End If
    End Function

    Public Function getProductTitle(Optional ByVal sdeflang = "") As String
        If getRegInfo("TimeOut") Then
            getProductTitle = SFormat1(getRes("pub_res", "gProductTitle1", sdeflang), getConfigInfo("dbversion"))
        Else
            getProductTitle = SFormat1(getRes("pub_res", "gProductTitle2", sdeflang), getConfigInfo("dbversion"))
        End If
    End Function

    Public Function writeScriptRes()
        Dim idx As Object, context As Object, skey As Object, sval As Object, i As Object
        ' The returned value is thrown away; the call runs before the two cache reads, which use
        ' the same resource key.
        getResourceValue("jscript_res", gLang(), "cl_resDateDrop")
        skey = getAppInfo(CC_RESOURCE, makeKey("jscript_res", gLang()) & "_INDEX")
        sval = getAppInfo(CC_RESOURCE, makeKey("jscript_res", gLang()))
        HttpContext.Current.Response.Write("<script language=""javascript"">")

        ' skey holds comma-separated variable names, and the i-th name pairs with sval(i). For
        ' example, names "a,b" produce "var a = '...';" and then "var b = '...';", with each value
        ' encoded for a JavaScript string.
        If Not skey Is Nothing And Not sval Is Nothing Then
            skey = Split(skey, ",")
            For i = 0 To UBound(skey)
                idx = skey(i)
                context = sval(i)
                HttpContext.Current.Response.Write("var " & idx & vbTab & "=" & vbTab & "'" & SJScriptStrEnc(context) & "';" & vbCrLf)
            Next
        End If
        HttpContext.Current.Response.Write("</script>")

    End Function


    ''' <summary>
    ''' Rebuilds the query string with each key and value URL-encoded and joined by "&amp;", with no
    ''' trailing "&amp;". For example, ?a=1&amp;b=x y becomes "a=1&amp;b=x+y". A value without a key
    ''' is written bare, and an empty query returns Nothing because tstr is never assigned.
    ''' </summary>
    Public Function getQueryStringPara() As String
        Dim i As Integer, tstr As String
        For i = 0 To HttpContext.Current.Request.QueryString.Count - 1
            Dim sKey As String = HttpContext.Current.Request.QueryString.Keys(i)
            Dim sPair As String = HttpUtility.UrlEncode(HttpContext.Current.Request.QueryString(i))
            If sKey IsNot Nothing Then sPair = HttpUtility.UrlEncode(sKey) & "=" & sPair
            If i = HttpContext.Current.Request.QueryString.Count - 1 Then
                tstr = tstr & sPair
            Else
                tstr = tstr & sPair & "&"
            End If
        Next
        getQueryStringPara = tstr
    End Function


    ''' <summary>
    ''' UCase makes the position setting case-insensitive. With "before" and "$", 10 becomes "$10";
    ''' any other setting, including an empty one, gives "10$".
    ''' </summary>
    Public Function SFormatMoney(ByVal money) As String
        Dim money_Symbol As Object, moneyposition As Object
        moneyposition = UCase(getConfigInfo("sys_moneyposition") & "")
        money_Symbol = getConfigInfo("sys_money") & ""


        If moneyposition = "BEFORE" Then
            SFormatMoney = money_Symbol & money
        Else
            SFormatMoney = money & money_Symbol
        End If
    End Function

    ''' <summary>
    ''' Buffering plus an expiry set in the past keeps browsers and proxies from reusing a cached
    ''' copy of the page.
    ''' </summary>
    Public Function WriteAspHeader()
        HttpContext.Current.Response.Buffer = True
        HttpContext.Current.Response.AddHeader("Pragma", "no-cache")
        HttpContext.Current.Response.Expires = -1000
    End Function

    '页面底部的版权信息
    Public Function WriteAspCopy()
        HttpContext.Current.Response.Write("<p align=""center"">" & getRes("pub_res", "gsMailCopyright") & "</p>")
    End Function

    Public Function LoginCheck()
        Dim strQueryString As Object
        Dim ServerName As Object, url As Object

        ' An expired registration sends the request to the localized register page, and
        ' Response.End stops the rest of the page from running.
        If getRegInfo("Expired") Then
            HttpContext.Current.Server.Transfer("/" & getSiteNm() & "/help_" & gLangCode() & "/register.htm")
            HttpContext.Current.Response.End()
        End If
        Dim strGuid As Object
        ' The guid is read only when the USERLOGIN cookie exists. Otherwise strGuid stays Nothing,
        ' which VB compares equal to "", so the user is redirected.
        If Not IsNothing(HttpContext.Current.Request.Cookies("USERLOGIN")) Then
            strGuid = DealNull(getSessionInfo("USERLOGIN", "guid"))
        End If
        If strGuid = "" Then
            ServerName = HttpContext.Current.Request.ServerVariables("SERVER_NAME")
            url = HttpContext.Current.Request.ServerVariables("url")
            strQueryString = HttpContext.Current.Request.ServerVariables("QUERY_STRING")
            ' The "?" is added even when the query string is empty. The whole path is encoded into
            ' u so the login page can receive the original address.
            url = url & "?" & strQueryString
            HttpContext.Current.Response.Redirect("/" & getSiteNm() & "/login.aspx?u=" & HttpContext.Current.Server.UrlEncode(url))
        End If
    End Function

    ''' <summary>
    ''' Adds a new table named sTable to the caller's DataSet, so that name must not already exist
    ''' there or Tables.Add throws. Columns are untyped and take the field names. Rows are added in
    ''' recordset order until EOF.
    ''' </summary>
    Public Function OpenDbDst(ByVal sDsn As String, ByRef oDst As DataSet, ByVal sSql As String, ByVal bServer As Boolean, ByVal sTable As String)
        Dim oTbl As DataTable, oDr As Object, oField As Object, aRow As ArrayList
        Database.OpenDbRst(sDsn, sSql, oDr, bServer)
        ' The rows are copied field by field: OleDbDataAdapter.Fill can't read the recordset here.
        oTbl = oDst.Tables.Add(sTable)
        For Each oField In oDr.Fields
            oTbl.Columns.Add(oField.Name)
        Next
        While Not oDr.EOF
            aRow = New ArrayList
            For Each oField In oDr.Fields
                aRow.Add(oField.Value)
            Next
            oTbl.Rows.Add(aRow.ToArray())
            oDr.MoveNext()
        End While
        oDr = Nothing
    End Function

    ''' <summary>
    ''' int and money values must parse as invariant-culture floats and are returned unchanged. So
    ''' "1.5" passes, while "1,5" and Nothing throw. An unrecognized type returns Nothing.
    ''' </summary>
    Public Function getColValFmt(ByVal sType As String, ByVal sValue As String)
        sType = LCase(sType)
        If sType = "int" Or sType = "money" Then
            Dim dNum As Double
            If sValue Is Nothing OrElse Not Double.TryParse(sValue, NumberStyles.Float, CultureInfo.InvariantCulture, dNum) Then
                Throw New ArgumentException("Value is not a valid number.", "sValue")
            End If
            getColValFmt = sValue
        ElseIf sType = "varchar" Then
            getColValFmt = SqlEncode(sValue)
        ElseIf sType = "nvarchar" Then
            getColValFmt = SqlEncodeUnicode(sValue)
        ElseIf sType = "date" Then
            getColValFmt = SDateTimeEnc(sValue)
        End If
    End Function

    ''' <summary>
    ''' Each Cols entry is an array indexed as (0) column name, (1) type, (2) key flag, (3) value
    ''' and (5) exclude-from-update flag. The result goes into sSql, and an unmatched sType leaves
    ''' sSql unchanged.
    ''' </summary>
    Public Function getSQL(ByRef sSql As String, ByVal Cols As Array, ByVal tableName As String, ByVal sType As String)
        Dim idx As Integer, where As String
        Select Case sType
            Case "insert"
                sSql = "insert into " & tableName & " ("
                For idx = 0 To Cols.Length - 1
                    If idx = Cols.Length - 1 Then
                        sSql = sSql & Cols(idx)(0) & ") values ("
                    Else
                        sSql = sSql & Cols(idx)(0) & ", "
                    End If
                Next
                For idx = 0 To Cols.Length - 1
                    If idx = Cols.Length - 1 Then
                        sSql = sSql & getColValFmt(Cols(idx)(1), Cols(idx)(3)) & ")"
                    Else
                        sSql = sSql & getColValFmt(Cols(idx)(1), Cols(idx)(3)) & ", "
                    End If
                Next
            ' Key columns go into the where clause, joined by "and". Other columns go into set
            ' unless flag (5) is True. For example, with id=5 as key and name="x", the result is
            ' "update t set name=<encoded x> where id=5 ".
            Case "update"
                sSql = "update " & tableName & " set "
                where = " where "
                For idx = 0 To Cols.Length - 1
                    If Cols(idx)(2) = True Then
                        where = where & Cols(idx)(0) & "=" & getColValFmt(Cols(idx)(1), Cols(idx)(3)) & " and "
                    ElseIf Cols(idx)(5) = False Then
                        sSql = sSql & Cols(idx)(0) & "=" & getColValFmt(Cols(idx)(1), Cols(idx)(3)) & ", "
                    End If
                Next
                ' Removes the ", " left after the last set item; the check below removes the
                ' trailing "and ".
                If sSql.EndsWith(", ") Then
                    sSql = sSql.Substring(0, sSql.Length - 2)
                End If
                If where.EndsWith("and ") Then
                    where = where.Substring(0, where.Length - 4)
                End If
                sSql = sSql & where
            Case "delete"
                sSql = "delete from " & tableName
                where = " where "
                For idx = 0 To Cols.Length - 1
                    If Cols(idx)(2) Then
                        where = where & Cols(idx)(0) & "=" & getColValFmt(Cols(idx)(1), Cols(idx)(3)) & " and "
                    End If
                Next
                If where.EndsWith("and ") Then
                    where = where.Substring(0, where.Length - 4)
                End If
                sSql = sSql & where
            Case "select"
                sSql = "select "
                For idx = 0 To Cols.Length - 1
                    sSql = sSql & Cols(idx)(0) & ", "
                Next
                If sSql.EndsWith(", ") Then
                    sSql = sSql.Substring(0, sSql.Length - 2)
                End If
                sSql = sSql & " from " & tableName
        End Select
    End Function

    ''' <summary>
    ''' Returns a flat array in groups of three: a top-level entry's id, its localized name, and a
    ''' comma list of "childId,childName" pairs. Entries with an empty val(2) start a group.
    ''' </summary>
    Public Function GetSysFunc()
        Dim val As Object, rval As Object, funcs() As Object, idx As Integer
        idx = -1
        rval = getAppInfo(CC_SYSFUNC, "")
        If rval Is Nothing Then
            rval = LoadSysFunc()
            setAppInfo(CC_SYSFUNC, "", rval)
        End If
        If (IsArray(rval)) Then
            For Each val In rval
                If (IsArray(val)) Then
                    If ((val(2) & "") = "") Then
                        idx = idx + 3
                        ReDim Preserve funcs(idx)

                        funcs(idx - 2) = val(0)
                        funcs(idx - 1) = getRes("marray_res", val(3))
                    Else
                        ' A child is kept only if val(2) matches the most recent top-level id, so
                        ' children must come right after their parent. For example, rows A(root),
                        ' B(parent A), C(parent A) give [A, name(A), "B,name(B),C,name(C)"].
                        If (funcs(idx - 2) = val(2)) Then
                            If ((funcs(idx) & "") <> "") Then funcs(idx) = funcs(idx) & ","
                            funcs(idx) = funcs(idx) & val(0) & "," & getRes("marray_res", val(3))
                        End If
                    End If
                End If
            Next
            GetSysFunc = funcs
        Else
            GetSysFunc = Nothing
        End If
    End Function
End Module
