' Stand-in for ADO (ADODB), which can't be had here: Recordset, Command, Connection, Fields, Field,
' Parameters, Parameter, with the members the program calls late-bound, over SQLite (SqliteEngine).
' Recordsets are buffered: Open reads every row; NULL comes back as DBNull.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

<ProgId("ADODB.Connection")>
Public Class Connection
    Public ConnectionString As String = ""
    Public State As Integer
    Private InTrans As Boolean

    ' "Server=..;UID=..;PWD=..;Database=<file>" (or Initial Catalog=<file>).
    Friend Shared Function DbFile(ByVal cs As String) As String
        For Each part In Split(cs & "", ";")
            Dim kv = Split(part, "=", 2)
            If kv.Length = 2 AndAlso (Trim(kv(0)).Equals("Database", StringComparison.OrdinalIgnoreCase) OrElse Trim(kv(0)).Equals("Initial Catalog", StringComparison.OrdinalIgnoreCase)) Then Return Trim(kv(1))
        Next
        Throw New ArgumentException("No Database in the connection string")
    End Function

    ''' <summary>
    ''' UserID, Password and Options are ignored; only the Database entry of the string is used.
    ''' ADO, by contrast, passes the user and password to the provider.
    ''' </summary>
    Public Sub Open(Optional ByVal ConnectionString As Object = Nothing, Optional ByVal UserID As Object = Nothing, Optional ByVal Password As Object = Nothing, Optional ByVal Options As Object = Nothing)
        If ConnectionString IsNot Nothing Then Me.ConnectionString = CStr(ConnectionString)
        SqliteEngine.GetConnection(DbFile(Me.ConnectionString))
        State = 1
    End Sub

    Friend Function Conn() As SqliteConnection
        If State = 0 Then Open()
        Return SqliteEngine.GetConnection(DbFile(ConnectionString))
    End Function

    ' Runs sql (T-SQL, rewritten) with positional values for its "?" markers; returns the rows of
    ' the first statement that yields columns, and the count of rows changed.
    Friend Function Run(ByVal sql As String, ByVal values As IList, ByRef affected As Integer) As Recordset
        Dim rs As New Recordset
        SyncLock SqliteEngine.SyncRoot
            Using cmd As New SqliteCommand(SqliteEngine.Rewrite(sql), Conn())
                If values IsNot Nothing Then
                    For Each v In values
                        cmd.Parameters.Add(New SqliteParameter() With {.Value = DbValue(v)})
                    Next
                End If
                Using r = cmd.ExecuteReader()
                    rs.Load(r)
                    r.Close()
                    affected = r.RecordsAffected
                End Using
            End Using
        End SyncLock
        rs.ActiveConnection = Me
        Return rs
    End Function

    Friend Shared Function DbValue(ByVal v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is Field Then v = CType(v, Field).Value
        If TypeOf v Is DateTime Then Return SqliteEngine.DbDate(CDate(v))
        Return v
    End Function

    Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Options As Object = Nothing) As Recordset
        Dim n As Integer
        Execute = Run(CommandText, Nothing, n)
        RecordsAffected = n
    End Function

    ' One writer: the lock is held from BeginTrans to CommitTrans/RollbackTrans (same thread).
    Public Sub BeginTrans()
        Threading.Monitor.Enter(SqliteEngine.SyncRoot)
        Try
            Run("BEGIN", Nothing, 0)
            InTrans = True
        Catch
            Threading.Monitor.Exit(SqliteEngine.SyncRoot)
            Throw
        End Try
    End Sub
    Public Sub CommitTrans()
        EndTrans("COMMIT")
    End Sub
    Public Sub RollbackTrans()
        EndTrans("ROLLBACK")
    End Sub
    Private Sub EndTrans(ByVal sql As String)
        If Not InTrans Then Return
        InTrans = False
        Try
            Run(sql, Nothing, 0)
        Finally
            Threading.Monitor.Exit(SqliteEngine.SyncRoot)
        End Try
    End Sub

    Public Sub Close()
        RollbackTrans()
        State = 0
    End Sub
End Class

<ProgId("ADODB.Recordset")>
Public Class Recordset
    Public CursorLocation As Integer = 2
    Public CursorType As Integer
    Public LockType As Integer = 1
    Public PageSize As Integer = 10
    Public ActiveConnection As Object
    Public State As Integer
    Friend Names As New List(Of String), Types As New List(Of Integer), Rows As New List(Of Object())
    Friend Pos As Integer
    Private ReadOnly _Fields As New Fields(Me)
    Private Table As String, RowIdCol As Integer = -1, Edit As Object(), Dirty As New List(Of Integer), IsNew As Boolean

    Public ReadOnly Property Fields As Fields
        Get
            Return _Fields
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal Index As Object) As Field
        Get
            Return _Fields(Index)
        End Get
    End Property
    Public ReadOnly Property EOF As Boolean
        Get
            Return Pos >= Rows.Count
        End Get
    End Property
    Public ReadOnly Property BOF As Boolean
        Get
            Return Pos < 0 OrElse Rows.Count = 0
        End Get
    End Property
    Public ReadOnly Property RecordCount As Integer
        Get
            ' The stub always gives the buffered row count. ADO returns -1 for a forward-only
            ' cursor.
            Return Rows.Count
        End Get
    End Property
    Public ReadOnly Property PageCount As Integer
        Get
            Return CInt(Math.Ceiling(Rows.Count / Math.Max(PageSize, 1)))
        End Get
    End Property
    Public Property AbsolutePage As Integer
        Get
            ' The stub gives -3 at BOF as well as at EOF. ADO gives -2 (adPosBOF) at BOF.
            Return If(EOF OrElse BOF, -3, Pos \ Math.Max(PageSize, 1) + 1)
        End Get
        Set(ByVal value As Integer)
            Pos = Math.Min((value - 1) * Math.Max(PageSize, 1), Rows.Count)
        End Set
    End Property

    Public Sub MoveNext()
        Move(1)
    End Sub
    Public Sub MoveFirst()
        Pos = 0
    End Sub
    ''' <summary>
    ''' Start is ignored, so moves are always relative to the current row. In ADO, Start names a
    ''' bookmark to move from.
    ''' </summary>
    Public Sub Move(ByVal NumRecords As Integer, Optional ByVal Start As Object = Nothing)
        Pos = Math.Max(-1, Math.Min(Rows.Count, Pos + NumRecords))
    End Sub

    ' (field, row) array of the rows from the current one on; leaves the recordset at EOF.
    Public Function GetRows(Optional ByVal Rows As Object = Nothing, Optional ByVal Start As Object = Nothing, Optional ByVal Fields As Object = Nothing) As Object(,)
        ' The Rows, Start and Fields arguments are ignored: every remaining row and column is
        ' returned. ADO uses them to limit the result.
        Dim n As Integer = Math.Max(Me.Rows.Count - Math.Max(Pos, 0), 0), b As Integer = _Fields.Base
        Dim a(Names.Count - 1 - b, n - 1) As Object
        For r As Integer = 0 To n - 1
            For c As Integer = 0 To Names.Count - 1 - b
                a(c, r) = Me.Rows(Math.Max(Pos, 0) + r)(c + b)
            Next
        Next
        Pos = Me.Rows.Count
        Return a
    End Function

    Public Sub Open(Optional ByVal Source As Object = Nothing, Optional ByVal ActiveConnection As Object = Nothing, Optional ByVal CursorType As Object = Nothing, Optional ByVal LockType As Object = Nothing, Optional ByVal Options As Object = Nothing)
        Close()
        If ActiveConnection IsNot Nothing Then Me.ActiveConnection = ActiveConnection
        If CursorType IsNot Nothing AndAlso Not TypeOf CursorType Is Reflection.Missing Then Me.CursorType = CInt(CursorType)
        If LockType IsNot Nothing AndAlso Not TypeOf LockType Is Reflection.Missing Then Me.LockType = CInt(LockType)
        Dim con As Connection = TryCast(Me.ActiveConnection, Connection)
        If con Is Nothing Then
            con = New Connection()
            con.Open(CStr(Me.ActiveConnection))
        End If
        Dim sql As String = CStr(Source)
        ' An updatable recordset on one table carries the rowid (hidden) for Update.
        Dim m = Regex.Match(sql, "^\s*select\s+(?!distinct\b|top\b)(.+?)\s+from\s+([\w\[\]""]+)(\s+(as\s+)?\w+)?\s*(where\b|order\b|$)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim editable As Boolean = Me.LockType > 1 AndAlso m.Success AndAlso Not Regex.IsMatch(m.Groups(3).Value, "^\s*(where|order)$", RegexOptions.IgnoreCase)
        If editable Then sql = sql.Substring(0, m.Groups(1).Index) & "rowid as ""$rowid"", " & sql.Substring(m.Groups(1).Index)
        Dim rs = con.Run(sql, Nothing, 0)
        Names = rs.Names : Types = rs.Types : Rows = rs.Rows : Pos = 0
        Me.ActiveConnection = con
        If editable Then
            Table = m.Groups(2).Value : RowIdCol = 0
        End If
        State = 1
    End Sub

    ' Reads all rows; ADO type numbers from the declared column types.
    Friend Sub Load(ByVal r As SqliteDataReader)
        Names.Clear() : Types.Clear() : Rows.Clear() : Pos = 0
        For i As Integer = 0 To r.FieldCount - 1
            Names.Add(r.GetName(i))
            Types.Add(AdoType(r.GetDataTypeName(i), r.GetFieldType(i)))
        Next
        While r.Read()
            Dim row(r.FieldCount - 1) As Object
            For i As Integer = 0 To r.FieldCount - 1
                Try
                    row(i) = r.GetValue(i)
                Catch ex As FormatException
                    ' datetime column holding text that is no date: '' is SQL Server's 1900-01-01
                    Dim s As String = r.GetString(i)
                    row(i) = If(s = "", CObj(New DateTime(1900, 1, 1)), s)
                End Try
                If TypeOf row(i) Is Long AndAlso Types(i) = 3 AndAlso Math.Abs(CLng(row(i))) <= Integer.MaxValue Then row(i) = CInt(row(i))
            Next
            Rows.Add(row)
        End While
        State = 1
    End Sub

    Private Shared Function AdoType(ByVal decl As String, ByVal t As Type) As Integer
        Dim d As String = Regex.Replace(LCase(decl & ""), "\(.*", "").Trim()
        Select Case d
            Case "bigint" : Return 20
            Case "int", "integer" : Return 3
            Case "smallint" : Return 2
            Case "tinyint" : Return 17
            Case "bit" : Return 11
            Case "float" : Return 5
            Case "real" : Return 5
            Case "money", "smallmoney" : Return 6
            Case "decimal", "numeric" : Return 131
            Case "datetime", "smalldatetime", "date" : Return 135
            Case "char" : Return 129
            Case "nchar" : Return 130
            Case "varchar" : Return 200
            Case "nvarchar" : Return 202
            Case "text" : Return 202
            Case "ntext" : Return 203
            Case "image", "varbinary", "binary", "blob" : Return 205
        End Select
        If t Is GetType(Long) OrElse t Is GetType(Integer) Then Return 3
        If t Is GetType(Double) Then Return 5
        If t Is GetType(Decimal) Then Return 131
        If t Is GetType(DateTime) Then Return 135
        If t Is GetType(Byte()) Then Return 205
        Return 202
    End Function

    Public Sub AddNew()
        Edit = New Object(Names.Count - 1) {}
        For i As Integer = 0 To Edit.Length - 1 : Edit(i) = DBNull.Value : Next
        Dirty.Clear() : IsNew = True
        Rows.Add(Edit)
        Pos = Rows.Count - 1
    End Sub

    Friend Sub SetValue(ByVal i As Integer, ByVal v As Object)
        If EOF OrElse BOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
        If Edit Is Nothing Then Edit = Rows(Pos) : Dirty.Clear() : IsNew = False
        Edit(i) = If(v Is Nothing, DBNull.Value, v)
        If Not Dirty.Contains(i) Then Dirty.Add(i)
    End Sub

    ' Writes the added or changed row to the table the recordset was opened on.
    Public Sub Update(Optional ByVal Fields As Object = Nothing, Optional ByVal Values As Object = Nothing)
        ' The Fields and Values arguments are ignored, unlike ADO, which assigns them before
        ' saving.
        If Edit Is Nothing Then Return
        If Table Is Nothing Then Throw New InvalidOperationException("Recordset is not updatable")
        Dim cols As New List(Of String), vals As New List(Of Object)
        For Each i In Dirty
            cols.Add("""" & Names(i) & """") : vals.Add(Edit(i))
        Next
        Dim con As Connection = CType(ActiveConnection, Connection)
        SyncLock SqliteEngine.SyncRoot
            If IsNew Then
                con.Run("insert into " & Table & " (" & String.Join(",", cols) & ") values (" & String.Join(",", cols.ConvertAll(Function(x) "?")) & ")", vals, 0)
                Edit(RowIdCol) = con.Run("select last_insert_rowid()", Nothing, 0).Rows(0)(0)
            ElseIf cols.Count > 0 Then
                vals.Add(Edit(RowIdCol))
                con.Run("update " & Table & " set " & String.Join(",", cols.ConvertAll(Function(x) x & "=?")) & " where rowid=?", vals, 0)
            End If
        End SyncLock
        Edit = Nothing
    End Sub

    Public Sub Close()
        Names = New List(Of String) : Types = New List(Of Integer) : Rows = New List(Of Object()) : Pos = 0
        Edit = Nothing : State = 0 : Table = Nothing : RowIdCol = -1
    End Sub
End Class

Public Class Fields
    Implements IEnumerable
    Private ReadOnly Rs As Recordset
    Friend Sub New(ByVal rs As Recordset)
        Me.Rs = rs
    End Sub
    Friend ReadOnly Property Base As Integer
        Get
            Return If(Rs.Names.Count > 0 AndAlso Rs.Names(0) = "$rowid", 1, 0)
        End Get
    End Property
    Public ReadOnly Property Count As Integer
        Get
            Return Rs.Names.Count - Base
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal Index As Object) As Field
        Get
            If TypeOf Index Is String Then
                For i As Integer = Base To Rs.Names.Count - 1
                    If String.Equals(Rs.Names(i), CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return New Field(Rs, i)
                Next
                Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & CStr(Index))
            End If
            Dim n As Integer = CInt(Index)
            If n < 0 OrElse n >= Count Then Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & n)
            Return New Field(Rs, n + Base)
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Dim l As New List(Of Field)
        For i As Integer = 0 To Count - 1 : l.Add(Item(i)) : Next
        Return l.GetEnumerator()
    End Function
End Class

' A column of the current row; converts as its Value does (rs("x") & "", CStr(rs("x"))).
Public Class Field
    Implements IConvertible
    Private ReadOnly Rs As Recordset, Col As Integer
    Friend Sub New(ByVal rs As Recordset, ByVal col As Integer)
        Me.Rs = rs : Me.Col = col
    End Sub
    Public ReadOnly Property Name As String
        Get
            Return Rs.Names(Col)
        End Get
    End Property
    Public ReadOnly Property Type As Integer
        Get
            Return Rs.Types(Col)
        End Get
    End Property
    Public Property Value As Object
        Get
            If Rs.EOF OrElse Rs.BOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            Return Rs.Rows(Rs.Pos)(Col)
        End Get
        Set(ByVal v As Object)
            Rs.SetValue(Col, v)
        End Set
    End Property
    Public Sub AppendChunk(ByVal Data As Object)
        Dim old = If(Rs.EOF OrElse Rs.BOF, Nothing, Rs.Rows(Rs.Pos)(Col))
        If TypeOf old Is Byte() AndAlso TypeOf Data Is Byte() Then
            Dim a = CType(old, Byte()), b = CType(Data, Byte())
            Dim c(a.Length + b.Length - 1) As Byte
            a.CopyTo(c, 0) : b.CopyTo(c, a.Length)
            Data = c
        End If
        Rs.SetValue(Col, Data)
    End Sub
    Public Function GetChunk(Optional ByVal Length As Object = Nothing) As Object
        ' Length is ignored and the whole value is returned on every call. ADO returns at most
        ' Length bytes and continues from there on the next call.
        Return Value
    End Function
    Public Overrides Function ToString() As String
        Return Convert.ToString(Value)
    End Function

    Public Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
        Return Convert.GetTypeCode(Value)
    End Function
    Private Function V() As Object
        Return Value
    End Function
    Public Function ToBoolean(p As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
        Return Convert.ToBoolean(V, p)
    End Function
    Public Function ToByte(p As IFormatProvider) As Byte Implements IConvertible.ToByte
        Return Convert.ToByte(V, p)
    End Function
    Public Function ToChar(p As IFormatProvider) As Char Implements IConvertible.ToChar
        Return Convert.ToChar(V, p)
    End Function
    Public Function ToDateTime(p As IFormatProvider) As Date Implements IConvertible.ToDateTime
        Return Convert.ToDateTime(V, p)
    End Function
    Public Function ToDecimal(p As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
        Return Convert.ToDecimal(V, p)
    End Function
    Public Function ToDouble(p As IFormatProvider) As Double Implements IConvertible.ToDouble
        Return Convert.ToDouble(V, p)
    End Function
    Public Function ToInt16(p As IFormatProvider) As Short Implements IConvertible.ToInt16
        Return Convert.ToInt16(V, p)
    End Function
    Public Function ToInt32(p As IFormatProvider) As Integer Implements IConvertible.ToInt32
        Return Convert.ToInt32(V, p)
    End Function
    Public Function ToInt64(p As IFormatProvider) As Long Implements IConvertible.ToInt64
        Return Convert.ToInt64(V, p)
    End Function
    Public Function ToSByte(p As IFormatProvider) As SByte Implements IConvertible.ToSByte
        Return Convert.ToSByte(V, p)
    End Function
    Public Function ToSingle(p As IFormatProvider) As Single Implements IConvertible.ToSingle
        Return Convert.ToSingle(V, p)
    End Function
    Public Function ToString1(p As IFormatProvider) As String Implements IConvertible.ToString
        Return Convert.ToString(V, p)
    End Function
    Public Function ToType(t As Type, p As IFormatProvider) As Object Implements IConvertible.ToType
        Return Convert.ChangeType(V, t, p)
    End Function
    Public Function ToUInt16(p As IFormatProvider) As UShort Implements IConvertible.ToUInt16
        Return Convert.ToUInt16(V, p)
    End Function
    Public Function ToUInt32(p As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
        Return Convert.ToUInt32(V, p)
    End Function
    Public Function ToUInt64(p As IFormatProvider) As ULong Implements IConvertible.ToUInt64
        Return Convert.ToUInt64(V, p)
    End Function
End Class

<ProgId("ADODB.Parameter")>
Public Class Parameter
    Public Name As String = "", Type As Integer, Direction As Integer = 1, Size As Integer
    Public Value As Object
End Class

<ProgId("ADODB.Parameters")>
Public Class Parameters
    Implements IEnumerable
    Friend ReadOnly List As New List(Of Parameter)
    Public Sub Append(ByVal p As Object)
        List.Add(CType(p, Parameter))
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal Index As Object) As Parameter
        Get
            ' A name not in the list gives Nothing here. ADO raises an error instead.
            If TypeOf Index Is String Then Return List.Find(Function(p) String.Equals(p.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
            Return List(CInt(Index))
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return List.GetEnumerator()
    End Function
End Class

<ProgId("ADODB.Command")>
Public Class Command
    Public ActiveConnection As Object
    Public CommandText As String = ""
    Public CommandType As Integer = 1
    Public ReadOnly Parameters As New Parameters

    Public Function CreateParameter(Optional ByVal Name As Object = "", Optional ByVal Type As Object = 0, Optional ByVal Direction As Object = 1, Optional ByVal Size As Object = 0, Optional ByVal Value As Object = Nothing) As Parameter
        Return New Parameter() With {.Name = CStr(Name), .Type = CInt(Type), .Direction = CInt(Direction), .Size = CInt(Size), .Value = Value}
    End Function

    ' Values bind to the "?" markers in order. Date parameters (adDate, adDBDate, adDBTimeStamp)
    ' given as date text are stored as dates.
    Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Parameters As Object = Nothing, Optional ByVal Options As Object = Nothing) As Recordset
        ' The Parameters argument, CommandType and each parameter's Direction are never read.
        ' Values come only from the appended parameters, and output parameters are never filled,
        ' unlike ADO.
        Dim con As Connection = TryCast(ActiveConnection, Connection)
        If con Is Nothing Then
            con = New Connection()
            con.Open(CStr(ActiveConnection))
        End If
        Dim vals As New List(Of Object)
        For Each p In Me.Parameters.List
            Dim v = p.Value
            If (p.Type = 7 OrElse p.Type = 133 OrElse p.Type = 135) AndAlso TypeOf v Is String AndAlso IsDate(v) Then v = CDate(v)
            vals.Add(v)
        Next
        Dim n As Integer
        Execute = con.Run(CommandText, vals, n)
        RecordsAffected = n
    End Function
End Class
