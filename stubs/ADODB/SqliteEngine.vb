' Stand-in for ADO (ADODB), which can't be had here: the SQLite side. One shared connection per
' database file (used under SyncRoot), the T-SQL functions the program's SQL calls, a collation that
' orders as StrComp(a, b, CompareMethod.Text), and the rewrite of the T-SQL forms the program uses.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Module SqliteEngine
    Public ReadOnly SyncRoot As New Object
    Private ReadOnly Conns As New Dictionary(Of String, SqliteConnection)
    Private Registered As Boolean

    Public Function GetConnection(ByVal dbFile As String) As SqliteConnection
        SyncLock SyncRoot
            Dim path As String = IO.Path.GetFullPath(dbFile)
            Dim c As SqliteConnection = Nothing
            If Conns.TryGetValue(path, c) Then Return c
            If Not Registered Then
                For Each t In New Type() {GetType(FnGetDate), GetType(FnYear), GetType(FnMonth), GetType(FnDay), GetType(FnCharIndex2), GetType(FnCharIndex3), GetType(FnLike2), GetType(FnLike3), GetType(VbText)}
                    SqliteFunction.RegisterFunction(t)
                Next
                Registered = True
            End If
            c = New SqliteConnection("Data Source=" & path & ";Version=3")
            c.Open()
            Using cmd As New SqliteCommand("PRAGMA busy_timeout=10000", c)
                cmd.ExecuteNonQuery()
            End Using
            Conns(path) = c
            Return c
        End SyncLock
    End Function

    ' A date as the database keeps it: "yyyy-MM-dd HH:mm:ss", or "yyyy-MM-dd" at midnight, so that
    ' text comparison orders dates and a date-only literal equals a midnight value.
    Public Function DbDate(ByVal d As DateTime) As String
        If d.TimeOfDay.Ticks = 0 Then Return d.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Return d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private ReadOnly DateLit As New Regex("^(\d{4})-(\d{1,2})-(\d{1,2})(?:[ T](\d{1,2}):(\d{1,2})(?::(\d{1,2})(?:\.\d+)?)?)?$")
    ' A date that VB wrote with "& d" (m/d/yyyy [h:mm[:ss] [AM|PM]]), read month first as SQL Server's us_english does.
    Private ReadOnly DateLitMdy As New Regex("^(\d{1,2})/(\d{1,2})/(\d{4})(?: (\d{1,2}):(\d{1,2})(?::(\d{1,2}))?(?: ?([AP])M)?)?$", RegexOptions.IgnoreCase)

    ' Tokens: kind "'" literal, """" identifier, " " space/comment, "w" word, "n" number, "p" other.
    Private Class Tok
        Public K As Char, S As String
        Sub New(ByVal k As Char, ByVal s As String)
            Me.K = k : Me.S = s
        End Sub
        Function Is_(ByVal ParamArray w() As String) As Boolean
            For Each x In w
                If String.Equals(S, x, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function
    End Class

    Private Function Lex(ByVal sql As String) As List(Of Tok)
        Dim r As New List(Of Tok), i As Integer = 0, n As Integer = sql.Length
        While i < n
            Dim c As Char = sql(i), j As Integer = i + 1
            If (c = "N"c OrElse c = "n"c) AndAlso j < n AndAlso sql(j) = "'"c AndAlso (i = 0 OrElse Not (Char.IsLetterOrDigit(sql(i - 1)) OrElse sql(i - 1) = "_"c)) Then
                i += 1 : Continue While            ' N'..' is a plain literal here
            ElseIf c = "'"c Then
                While j < n AndAlso Not (sql(j) = "'"c AndAlso Not (j + 1 < n AndAlso sql(j + 1) = "'"c))
                    j += If(sql(j) = "'"c, 2, 1)
                End While
                r.Add(New Tok("'"c, sql.Substring(i, Math.Min(j + 1, n) - i)))
                i = j + 1 : Continue While
            ElseIf c = "["c OrElse c = """"c Then
                Dim e As Char = If(c = "["c, "]"c, """"c)
                While j < n AndAlso sql(j) <> e : j += 1 : End While
                r.Add(New Tok(""""c, """" & sql.Substring(i + 1, Math.Min(j, n) - i - 1).Replace("""", """""") & """"))
                i = j + 1 : Continue While
            ElseIf Char.IsWhiteSpace(c) Then
                While j < n AndAlso Char.IsWhiteSpace(sql(j)) : j += 1 : End While
                r.Add(New Tok(" "c, sql.Substring(i, j - i)))
            ElseIf c = "-"c AndAlso j < n AndAlso sql(j) = "-"c Then
                While j < n AndAlso sql(j) <> vbLf : j += 1 : End While
                r.Add(New Tok(" "c, " "))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                While j < n AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c OrElse sql(j) = "@"c OrElse sql(j) = "#"c OrElse sql(j) = "$"c) : j += 1 : End While
                r.Add(New Tok("w"c, sql.Substring(i, j - i)))
            ElseIf Char.IsDigit(c) Then
                While j < n AndAlso (Char.IsDigit(sql(j)) OrElse sql(j) = "."c) : j += 1 : End While
                r.Add(New Tok("n"c, sql.Substring(i, j - i)))
            Else
                If j < n AndAlso Array.IndexOf(New String() {"<>", "<=", ">=", "!=", "||", "::"}, sql.Substring(i, 2)) >= 0 Then j += 1
                r.Add(New Tok("p"c, sql.Substring(i, j - i)))
            End If
            i = j
        End While
        Return r
    End Function

    Private Function Nx(ByVal t As List(Of Tok), ByVal i As Integer) As Integer
        i += 1
        While i < t.Count AndAlso t(i).K = " "c : i += 1 : End While
        Return i
    End Function
    Private Function Pv(ByVal t As List(Of Tok), ByVal i As Integer) As Integer
        i -= 1
        While i >= 0 AndAlso t(i).K = " "c : i -= 1 : End While
        Return i
    End Function
    Private Function At(ByVal t As List(Of Tok), ByVal i As Integer) As Tok
        If i < 0 OrElse i >= t.Count Then Return New Tok("x"c, "")
        Return t(i)
    End Function
    ' Index of the token that closes the clause starting at i: a ")" one level up, a ";" or the end.
    Private Function ScopeEnd(ByVal t As List(Of Tok), ByVal i As Integer, ByVal ParamArray stopWords() As String) As Integer
        Dim d As Integer = 0
        While i < t.Count
            If t(i).S = "(" Then
                d += 1
            ElseIf t(i).S = ")" Then
                If d = 0 Then Return i
                d -= 1
            ElseIf d = 0 AndAlso (t(i).S = ";" OrElse (t(i).K = "w"c AndAlso t(i).Is_(stopWords))) Then
                Return i
            End If
            i += 1
        End While
        Return i
    End Function

    ''' <summary>T-SQL as the program writes it -> SQLite (statements separated by ";").</summary>
    Public Function Rewrite(ByVal sql As String) As String
        Dim t As List(Of Tok) = Lex(sql)
        Dim i As Integer
        ' Statement breaks: T-SQL batches put statements one after another without ";".
        Dim first As String = "", depth As Integer = 0, seenValues As Boolean = False
        i = 0
        While i < t.Count
            Dim k = t(i)
            If k.S = "(" Then depth += 1
            If k.S = ")" Then depth -= 1
            If k.S = ";" Then first = "" : depth = 0
            If k.K = "w"c AndAlso depth = 0 Then
                Dim p = At(t, Pv(t, i))
                Dim brk As Boolean = False
                If first <> "" AndAlso k.Is_("insert", "update", "delete") Then
                    brk = Not p.Is_("on", "of", "for", "instead", "before", "after", "or", "begin")
                ElseIf first <> "" AndAlso k.Is_("select") Then
                    brk = Not (p.Is_("union", "all", "except", "intersect", "as", "(", "exists", "in") OrElse (first = "insert" AndAlso Not seenValues) OrElse first = "with")
                End If
                If brk Then t.Insert(i, New Tok("p"c, ";")) : i += 1 : first = ""
                If first = "" Then first = k.S.ToLowerInvariant() : seenValues = False
                If k.Is_("values") Then seenValues = True
            End If
            i += 1
        End While
        For i = 0 To t.Count - 1
            Dim k = t(i), nk = At(t, Nx(t, i))
            If k.K = "'"c AndAlso k.S.Length > 1 AndAlso k.S.EndsWith("'") Then
                Dim m = DateLit.Match(k.S.Substring(1, k.S.Length - 2))
                Dim ymd As Integer() = {1, 2, 3}, pm As Integer = 0
                If Not m.Success Then
                    m = DateLitMdy.Match(k.S.Substring(1, k.S.Length - 2))
                    ymd = New Integer() {3, 1, 2}
                    If m.Groups(7).Success Then pm = If(UCase(m.Groups(7).Value) = "P", 12, 0) - If(m.Groups(4).Value = "12", 12, 0)
                End If
                If m.Success Then
                    Dim g = Function(x As Integer) If(m.Groups(x).Success, CInt(m.Groups(x).Value), 0)
                    Try
                        k.S = "'" & DbDate(New DateTime(g(ymd(0)), g(ymd(1)), g(ymd(2)), g(4) + pm, g(5), g(6))) & "'"
                    Catch ex As ArgumentOutOfRangeException
                    End Try
                End If
            ElseIf k.K = "w"c AndAlso nk.S = "(" Then
                If k.Is_("isnull") Then k.S = "ifnull"
                ' length counts trailing spaces, while SQL Server's LEN leaves them out, so
                ' len('ab  ') gives 4 here and 2 there.
                If k.Is_("len") Then k.S = "length"
            ElseIf k.S = "+" AndAlso (At(t, Pv(t, i)).K = "'"c OrElse nk.K = "'"c) Then
                k.S = "||"
            ElseIf k.Is_("delete", "insert") AndAlso Not At(t, Pv(t, i)).Is_("on", "of", "for", "instead", "before", "after", "or") AndAlso nk.K <> "p"c AndAlso Not nk.Is_("from", "into") Then
                k.S &= If(k.Is_("delete"), " from", " into")
            ElseIf k.Is_("update") AndAlso Not At(t, Pv(t, i)).Is_("on", "of", "for", "instead", "before", "after", "or") Then
                ' update T set T.col=..., x.col2=...: SQLite takes no qualifier on the columns set.
                Dim j As Integer = Nx(t, i)
                Dim e As Integer = ScopeEnd(t, j, "where", "from")
                While j < e
                    If t(j).K = "w"c AndAlso At(t, Pv(t, j)).Is_("set", ",") AndAlso At(t, Nx(t, j)).S = "." AndAlso At(t, Nx(t, Nx(t, Nx(t, j)))).S = "=" Then
                        t(j).S = "" : t(Nx(t, j)).S = ""
                    End If
                    j += 1
                End While
            ElseIf k.Is_("order") AndAlso nk.Is_("by") Then
                ' Each ORDER BY term gets the collation that orders text as StrComp(.., Text) does.
                Dim j As Integer = Nx(t, Nx(t, i))
                Dim e As Integer = ScopeEnd(t, j, "limit", "union", "for", "option")
                Dim d As Integer = 0, last As Integer = -1
                For m As Integer = j To e
                    ' table.col of a table that FROM gave an alias: the alias (SQL Server 2000 took either).
                    If m < e AndAlso t(m).K = "w"c AndAlso At(t, Nx(t, m)).S = "." AndAlso At(t, Pv(t, m)).S <> "." Then
                        Dim a As String = AliasOf(t, i, t(m).S)
                        If a <> "" Then t(m).S = a
                    End If
                    Dim s As String = If(m < e, t(m).S, ",")
                    If s = "(" Then d += 1
                    If s = ")" Then d -= 1
                    If d = 0 AndAlso s = "," AndAlso last >= 0 Then
                        Dim p As Integer = last
                        If t(p).Is_("asc", "desc") Then p = Pv(t, p)
                        If Not At(t, Pv(t, p)).Is_("collate") Then t(p).S &= " COLLATE VBTEXT"
                        last = -1
                    ElseIf m < e AndAlso t(m).K <> " "c Then
                        last = m
                    End If
                Next
            End If
        Next
        ' convert(type, x[, style]) -> cast(x as type), innermost first.
        For i = t.Count - 1 To 0 Step -1
            If t(i).Is_("convert") AndAlso At(t, Nx(t, i)).S = "(" Then
                Dim o As Integer = Nx(t, i), c1 As Integer = -1, c2 As Integer = -1, d As Integer = 0, j As Integer = o + 1
                While j < t.Count
                    If t(j).S = "(" Then d += 1
                    If t(j).S = ")" Then
                        If d = 0 Then Exit While
                        d -= 1
                    End If
                    If t(j).S = "," AndAlso d = 0 Then
                        If c1 < 0 Then c1 = j Else If c2 < 0 Then c2 = j
                    End If
                    j += 1
                End While
                If c1 > 0 AndAlso j < t.Count Then
                    ' The style argument, if any, is dropped: convert(varchar, d, 103) becomes a
                    ' cast of d to varchar, so the formats SQL Server chooses by style do not
                    ' apply here.
                    Dim ty As String = Join(t, o + 1, c1), ex As String = Join(t, c1 + 1, If(c2 > 0, c2, j))
                    t.RemoveRange(i, j - i + 1)
                    t.Insert(i, New Tok("w"c, "cast(" & ex & " as " & ty & ")"))
                End If
            End If
        Next
        ' select [distinct] top n ... -> select [distinct] ... limit n
        For i = t.Count - 1 To 0 Step -1
            If t(i).Is_("top") AndAlso At(t, Pv(t, i)).Is_("select", "distinct") AndAlso At(t, Nx(t, i)).K = "n"c Then
                Dim nn As Integer = Nx(t, i), n As String = t(nn).S
                t(i).S = "" : t(nn).S = ""
                t.Insert(ScopeEnd(t, nn), New Tok("w"c, " LIMIT " & n))
            End If
        Next
        ' INFORMATION_SCHEMA.TABLES / .COLUMNS -> the same columns read from SQLite's own catalogue.
        For i = 0 To t.Count - 3
            If t(i).Is_("INFORMATION_SCHEMA") AndAlso t(i + 1).S = "." AndAlso t(i + 2).Is_("TABLES", "COLUMNS") Then
                t(i).S = If(t(i + 2).Is_("TABLES"), InfoTables, InfoColumns) : t(i + 1).S = "" : t(i + 2).S = ""
            End If
        Next
        Return Join(t, 0, t.Count)
    End Function
    ''' <summary>
    ''' Views are left out and every row has TABLE_TYPE 'BASE TABLE', whereas SQL Server's
    ''' INFORMATION_SCHEMA.TABLES also lists views, with type 'VIEW'.
    ''' </summary>
    Private Const InfoTables As String = "(select name as TABLE_NAME, 'BASE TABLE' as TABLE_TYPE from sqlite_master where type='table' and name not like 'sqlite%')"
    ''' <summary>
    ''' DATA_TYPE is the declared type in lower case, so a column declared nvarchar(50) reports
    ''' 'nvarchar(50)' where SQL Server reports 'nvarchar'. CHARACTER_OCTET_LENGTH is always null
    ''' here, while SQL Server gives it for character columns.
    ''' </summary>
    Private Const InfoColumns As String = "(select m.name as TABLE_NAME, p.cid+1 as ORDINAL_POSITION, p.name as COLUMN_NAME, lower(p.type) as DATA_TYPE, " & _
        "case when p.""notnull"" then 'NO' else 'YES' end as IS_NULLABLE, p.dflt_value as COLUMN_DEFAULT, null as CHARACTER_OCTET_LENGTH " & _
        "from sqlite_master m join pragma_table_info(m.name) p where m.type='table')"

    ' The alias that "from/join/, table [as] alias" gives a table in the statement before token i, at
    ' the same subquery level as token i, or "".
    Private Function AliasOf(ByVal t As List(Of Tok), ByVal i As Integer, ByVal table As String) As String
        Dim s As Integer = i
        While s > 0 AndAlso t(s - 1).S <> ";" : s -= 1 : End While
        Dim stack As New List(Of Boolean), found As New Dictionary(Of Integer, String)
        For x As Integer = s To i - 1
            If t(x).S = "(" Then stack.Add(At(t, Nx(t, x)).Is_("select"))
            If t(x).S = ")" AndAlso stack.Count > 0 Then stack.RemoveAt(stack.Count - 1)
            If t(x).K = "w"c AndAlso t(x).Is_(table) AndAlso At(t, Pv(t, x)).Is_("from", "join", ",", "(") AndAlso At(t, Nx(t, x)).S <> "." Then
                Dim y As Integer = Nx(t, x)
                If At(t, y).Is_("as") Then y = Nx(t, y)
                If At(t, y).K = "w"c AndAlso Not At(t, y).Is_("on", "where", "left", "right", "inner", "outer", "full", "cross", "join", "order", "group", "having", "union", "with") Then
                    found(stack.FindAll(Function(b) b).Count) = t(y).S
                Else
                    found(stack.FindAll(Function(b) b).Count) = ""
                End If
            End If
        Next
        Dim a As String = ""
        found.TryGetValue(stack.FindAll(Function(b) b).Count, a)
        Return a
    End Function

    Private Function Join(ByVal t As List(Of Tok), ByVal a As Integer, ByVal b As Integer) As String
        Dim sb As New Text.StringBuilder
        For i As Integer = a To b - 1
            sb.Append(t(i).S)
        Next
        Return sb.ToString()
    End Function

    ' ---- T-SQL functions ----
    Private Function ToDate(ByVal v As Object) As Object
        If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
        Dim d As DateTime
        If DateTime.TryParse(CStr(v), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
        ' Text that does not parse gives Nothing, so year, month and day return NULL for it,
        ' whereas SQL Server's YEAR, MONTH and DAY raise a conversion error.
        Return Nothing
    End Function

    <SqliteFunction(Name:="getdate", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Public Class FnGetDate : Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            ' Fractions of a second are dropped and the value is text; SQL Server's getdate
            ' returns a datetime that keeps milliseconds.
            Return DbDate(DateTime.Now)
        End Function
    End Class
    <SqliteFunction(Name:="year", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class FnYear : Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Dim d = ToDate(args(0))
            Return If(d Is Nothing, DBNull.Value, CObj(CLng(CDate(d).Year)))
        End Function
    End Class
    <SqliteFunction(Name:="month", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class FnMonth : Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Dim d = ToDate(args(0))
            Return If(d Is Nothing, DBNull.Value, CObj(CLng(CDate(d).Month)))
        End Function
    End Class
    <SqliteFunction(Name:="day", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class FnDay : Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Dim d = ToDate(args(0))
            Return If(d Is Nothing, DBNull.Value, CObj(CLng(CDate(d).Day)))
        End Function
    End Class

    ' charindex(find, in[, start]): 1-based position, 0 if absent, case-insensitive.
    Private Function CharIndex(ByVal args() As Object) As Object
        If IsDBNull(args(0)) OrElse IsDBNull(args(1)) Then Return DBNull.Value
        Dim st As Integer = If(args.Length > 2 AndAlso Not IsDBNull(args(2)), Math.Max(CInt(args(2)), 1), 1)
        Dim s As String = CStr(args(1))
        If st > s.Length Then Return 0L
        Return CLng(s.IndexOf(CStr(args(0)), st - 1, StringComparison.OrdinalIgnoreCase) + 1)
    End Function
    <SqliteFunction(Name:="charindex", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FnCharIndex2 : Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CharIndex(args)
        End Function
    End Class
    <SqliteFunction(Name:="charindex", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Public Class FnCharIndex3 : Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CharIndex(args)
        End Function
    End Class

    ' LIKE as T-SQL has it: % _ [abc] [a-z] [^abc], case-insensitive. SQLite calls like(pattern, value[, escape]).
    Private ReadOnly LikeCache As New Dictionary(Of String, Regex)
    Private Function TLike(ByVal args() As Object) As Object
        If IsDBNull(args(0)) OrElse IsDBNull(args(1)) Then Return DBNull.Value
        Dim pat As String = CStr(args(0)), esc As String = If(args.Length > 2 AndAlso Not IsDBNull(args(2)), CStr(args(2)), "")
        Dim re As Regex = Nothing
        SyncLock LikeCache
            If Not LikeCache.TryGetValue(esc & vbNullChar & pat, re) Then
                Dim sb As New Text.StringBuilder("^")
                Dim i As Integer = 0
                While i < pat.Length
                    Dim c As Char = pat(i)
                    If esc <> "" AndAlso c = esc(0) AndAlso i + 1 < pat.Length Then
                        i += 1 : sb.Append(Regex.Escape(pat(i)))
                    ElseIf c = "%"c Then
                        sb.Append(".*")
                    ElseIf c = "_"c Then
                        sb.Append(".")
                    ElseIf c = "["c AndAlso pat.IndexOf("]"c, i + 2) > 0 Then
                        Dim e As Integer = pat.IndexOf("]"c, i + 2)
                        Dim body As String = pat.Substring(i + 1, e - i - 1)
                        Dim neg As Boolean = body.StartsWith("^") AndAlso body.Length > 1
                        If neg Then body = body.Substring(1)
                        sb.Append(If(neg, "[^", "["))
                        For Each ch As Char In body
                            sb.Append(If(ch = "-"c, "-", Regex.Escape(ch).Replace("]", "\]").Replace("^", "\^")))
                        Next
                        sb.Append("]")
                        i = e
                    Else
                        sb.Append(Regex.Escape(c))
                    End If
                    i += 1
                End While
                re = New Regex(sb.Append("$").ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)
                LikeCache(esc & vbNullChar & pat) = re
            End If
        End SyncLock
        Dim v As String = If(TypeOf args(1) Is Byte(), Text.Encoding.UTF8.GetString(CType(args(1), Byte())), Convert.ToString(args(1), Globalization.CultureInfo.InvariantCulture))
        Return If(re.IsMatch(v), 1L, 0L)
    End Function
    <SqliteFunction(Name:="like", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FnLike2 : Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return TLike(args)
        End Function
    End Class
    <SqliteFunction(Name:="like", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Public Class FnLike3 : Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return TLike(args)
        End Function
    End Class

    ' Text order of VB's StrComp(a, b, CompareMethod.Text); every ORDER BY term is rewritten to use it.
    <SqliteFunction(Name:="VBTEXT", FuncType:=FunctionType.Collation)>
    Public Class VbText : Inherits SqliteFunction
        Public Overrides Function Compare(ByVal a As String, ByVal b As String) As Integer
            Return StrComp(a, b, CompareMethod.Text)
        End Function
    End Class
End Module
