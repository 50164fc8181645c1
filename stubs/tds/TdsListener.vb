' Stand-in for SQL Server, which can't be had here: a small TDS 7.4 listener on 127.0.0.1 that answers
' SqlClient's PRELOGIN (no encryption), LOGIN7, SQL batches and RPC sp_executesql, and runs the statements
' on a SQLite file through the ADO stand-in's SqliteEngine. Usage: mono tds.exe <dbfile> <port>
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports ADODB
Imports Mono.Data.Sqlite

Module TdsListener
    Private dbFile As String
    ' SQL_Latin1_General_CP1_CI_AS: LCID 1033, ignore case/kana/width, sort id 52
    Private ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly Uni As Encoding = Encoding.Unicode

    Sub Main(ByVal args() As String)
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: tds.exe <dbfile> <port>")
            Environment.Exit(2)
        End If
        dbFile = args(0)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(1)))
        listener.Start()
        Console.WriteLine("tds listening on 127.0.0.1:" & args(1))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Dim packetSize As Integer = 4096
        Try
            Using client
                Dim s As NetworkStream = client.GetStream()
                Do
                    Dim type As Byte
                    Dim msg() As Byte = ReadMessage(s, type)
                    If msg Is Nothing Then Exit Do
                    Dim ms As New MemoryStream
                    Dim w As New BinaryWriter(ms)
                    Select Case type
                        Case &H12 : PreLogin(w)
                        Case &H10 : packetSize = Login(msg, w)
                        Case &H1 : Batch(msg, w)
                        Case &H3 : Rpc(msg, w)
                        Case &H6 : Done(w, &HFD, &H20, 0, 0) ' attention acknowledged
                        Case Else
                            ErrorToken(w, "Unsupported TDS message type " & type)
                            Done(w, &HFD, &H2, 0, 0)
                    End Select
                    Send(s, ms.ToArray(), packetSize)
                Loop
            End Using
        Catch ex As IOException
        Catch ex As SocketException
        End Try
    End Sub

    ' A message is one or more packets; the last has status bit 0x01 (EOM).
    Private Function ReadMessage(ByVal s As Stream, ByRef type As Byte) As Byte()
        Dim body As New MemoryStream
        Dim head(7) As Byte
        Do
            If Not ReadFull(s, head, 8) Then Return Nothing
            type = head(0)
            Dim len As Integer = (CInt(head(2)) << 8) Or head(3)
            Dim data(len - 9) As Byte
            If Not ReadFull(s, data, len - 8) Then Return Nothing
            body.Write(data, 0, len - 8)
            If (head(1) And 1) <> 0 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadFull(ByVal s As Stream, ByVal buf() As Byte, ByVal count As Integer) As Boolean
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = s.Read(buf, got, count - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ' Replies go out as tabular-result packets (type 0x04) no larger than the negotiated size.
    Private Sub Send(ByVal s As Stream, ByVal data() As Byte, ByVal packetSize As Integer)
        Dim pos As Integer = 0
        Dim id As Integer = 1
        Do
            Dim n As Integer = Math.Min(packetSize - 8, data.Length - pos)
            Dim last As Boolean = (pos + n >= data.Length)
            ' The header's session id is fixed at 51 for every connection, whereas SQL Server
            ' gives each connection its own.
            Dim head() As Byte = {&H4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 51, CByte(id And &HFF), 0}
            s.Write(head, 0, 8)
            s.Write(data, pos, n)
            pos += n
            id += 1
            If last Then Exit Do
        Loop
        s.Flush()
    End Sub

    Private Sub PreLogin(ByVal w As BinaryWriter)
        ' options: VERSION(6) ENCRYPTION(1) INSTOPT(1) MARS(1); offsets big-endian from payload start
        Dim opts() As Byte = {0, 6, 1, 1, 2, 1, 4, 1}
        Dim offset As Integer = opts.Length \ 2 * 5 + 1
        For i As Integer = 0 To opts.Length - 1 Step 2
            w.Write(opts(i))
            w.Write(CByte(offset >> 8)) : w.Write(CByte(offset And &HFF))
            w.Write(CByte(0)) : w.Write(opts(i + 1))
            offset += opts(i + 1)
        Next
        w.Write(CByte(&HFF))
        w.Write(New Byte() {11, 0, &HC, &H38, 0, 0}) ' server version 11.0.3128
        w.Write(CByte(2)) ' ENCRYPT_NOT_SUP
        w.Write(CByte(0)) ' instance ok
        w.Write(CByte(0)) ' no MARS
    End Sub

    Private Function Login(ByVal msg() As Byte, ByVal w As BinaryWriter) As Integer
        ' Only the packet size and database name are read from LOGIN7. The user name and password
        ' are never checked, whereas SQL Server refuses a login it cannot authenticate.
        Dim packetSize As Integer = BitConverter.ToInt32(msg, 8)
        Dim dbName As String = Uni.GetString(msg, BitConverter.ToUInt16(msg, 68), BitConverter.ToUInt16(msg, 70) * 2)
        If dbName = "" Then dbName = "master"
        Dim b As New BinaryWriter(New MemoryStream)
        b.Write(CByte(1)) ' SQL_TSQL
        b.Write(New Byte() {&H74, 0, 0, &H4}) ' TDS 7.4
        BVarChar(b, "Microsoft SQL Server")
        b.Write(New Byte() {11, 0, &HC, &H38})
        Token(w, &HAD, b)
        EnvChange(w, 1, dbName, "master")
        b = New BinaryWriter(New MemoryStream)
        b.Write(CByte(7)) : b.Write(CByte(5)) : b.Write(Collation) : b.Write(CByte(0))
        Token(w, &HE3, b)
        EnvChange(w, 4, packetSize.ToString(), packetSize.ToString())
        Done(w, &HFD, 0, 0, 0)
        Return packetSize
    End Function

    Private Sub EnvChange(ByVal w As BinaryWriter, ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
        Dim b As New BinaryWriter(New MemoryStream)
        b.Write(type)
        BVarChar(b, newValue)
        BVarChar(b, oldValue)
        Token(w, &HE3, b)
    End Sub

    Private Sub Batch(ByVal msg() As Byte, ByVal w As BinaryWriter)
        Dim start As Integer = BitConverter.ToInt32(msg, 0) ' skip ALL_HEADERS
        Dim sql As String = Uni.GetString(msg, start, msg.Length - start)
        Execute(sql, New List(Of SqliteParameter), w, False)
    End Sub

    ' RPC: only sp_executesql (ProcID 10 or by name): @stmt, @params, then the named parameters.
    Private Sub Rpc(ByVal msg() As Byte, ByVal w As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(msg))
        r.BaseStream.Position = r.ReadInt32()
        Dim nameLen As Integer = r.ReadUInt16()
        Dim proc As String
        If nameLen = &HFFFF Then
            proc = If(r.ReadUInt16() = 10, "sp_executesql", "proc id")
        Else
            proc = Uni.GetString(r.ReadBytes(nameLen * 2))
        End If
        r.ReadUInt16() ' option flags
        Dim sql As String = Nothing
        Dim pars As New List(Of SqliteParameter)
        Dim i As Integer = 0
        Try
            If LCase(proc) <> "sp_executesql" Then Throw New NotSupportedException("Could not find stored procedure '" & proc & "'.")
            While r.BaseStream.Position < msg.Length
                Dim name As String = Uni.GetString(r.ReadBytes(r.ReadByte() * 2))
                r.ReadByte() ' status flags
                Dim value As Object = ReadValue(r)
                ' The @params declaration (the second parameter) is read and dropped, so each
                ' value keeps the type it arrived with; SQL Server types the parameters by that
                ' declaration.
                If i = 0 Then
                    sql = CStr(value)
                ElseIf i > 1 Then
                    pars.Add(New SqliteParameter(name, value))
                End If
                i += 1
            End While
        Catch ex As Exception
            ErrorToken(w, ex.Message)
            Done(w, &HFE, &H2, 0, 0)
            Return
        End Try
        Execute(sql, pars, w, True)
    End Sub

    ' TYPE_INFO and value of one RPC parameter; DBNull for NULL.
    Private Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D ' INTN, BITN, FLTN
                r.ReadByte()
                Dim len As Integer = r.ReadByte()
                Dim b() As Byte = r.ReadBytes(len)
                If len = 0 Then Return DBNull.Value
                If type = &H6D Then Return If(len = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                Select Case len
                    Case 1 : Return CLng(b(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(b, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(b, 0))
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &HE7, &HEF ' NVARCHAR, NCHAR
                Dim maxLen As Integer = r.ReadUInt16()
                r.ReadBytes(5) ' collation
                If maxLen <> &HFFFF Then
                    Dim len As Integer = r.ReadUInt16()
                    If len = &HFFFF Then Return DBNull.Value
                    Return Uni.GetString(r.ReadBytes(len))
                End If
                If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return DBNull.Value
                Dim data As New MemoryStream
                Do ' PLP chunks up to a zero-length terminator
                    Dim chunk As Integer = r.ReadInt32()
                    If chunk = 0 Then Exit Do
                    data.Write(r.ReadBytes(chunk), 0, chunk)
                Loop
                Return Uni.GetString(data.ToArray())
            ' Any other type, such as datetime or decimal, ends the call with an error here,
            ' whereas SQL Server accepts it.
            Case Else
                Throw New NotSupportedException("Parameter type 0x" & Hex(type) & " is not supported.")
        End Select
    End Function

    ' Runs the statements on SQLite; every column goes out as nvarchar(max).
    Private Sub Execute(ByVal sql As String, ByVal pars As List(Of SqliteParameter), ByVal w As BinaryWriter, ByVal rpc As Boolean)
        Dim sets As New List(Of KeyValuePair(Of String(), List(Of String())))
        Dim affected As Integer
        Try
            ' All clients share the one SQLite connection and run one at a time, so a transaction
            ' begun by one client also covers the others' statements, whereas SQL Server gives
            ' each connection its own session.
            SyncLock SqliteEngine.SyncRoot
                Using cmd As New SqliteCommand(SqliteEngine.Rewrite(sql), SqliteEngine.GetConnection(dbFile))
                    For Each p As SqliteParameter In pars
                        cmd.Parameters.Add(p)
                    Next
                    Using rd As SqliteDataReader = cmd.ExecuteReader()
                        Do
                            If rd.FieldCount > 0 Then
                                Dim names(rd.FieldCount - 1) As String
                                For c As Integer = 0 To names.Length - 1
                                    names(c) = rd.GetName(c)
                                Next
                                Dim rows As New List(Of String())
                                While rd.Read()
                                    Dim row(names.Length - 1) As String
                                    For c As Integer = 0 To names.Length - 1
                                        If Not rd.IsDBNull(c) Then row(c) = Convert.ToString(rd.GetValue(c), Globalization.CultureInfo.InvariantCulture)
                                    Next
                                    rows.Add(row)
                                End While
                                sets.Add(New KeyValuePair(Of String(), List(Of String()))(names, rows))
                            End If
                        Loop While rd.NextResult()
                        affected = rd.RecordsAffected
                    End Using
                End Using
            End SyncLock
        Catch ex As Exception
            ErrorToken(w, ex.Message)
            Done(w, If(rpc, &HFE, &HFD), &H2, 0, 0)
            Return
        End Try
        Dim doneToken As Byte = If(rpc, &HFF, &HFD)
        For k As Integer = 0 To sets.Count - 1
            Dim names() As String = sets(k).Key
            w.Write(CByte(&H81)) : w.Write(CUShort(names.Length))
            For Each n As String In names
                w.Write(0UI) : w.Write(CUShort(1)) ' user type, flags: nullable
                w.Write(CByte(&HE7)) : w.Write(CUShort(&HFFFF)) : w.Write(Collation)
                BVarChar(w, n)
            Next
            For Each row As String() In sets(k).Value
                w.Write(CByte(&HD1))
                For Each v As String In row
                    If v Is Nothing Then
                        w.Write(&HFFFFFFFFFFFFFFFFUL)
                    Else
                        Dim b() As Byte = Uni.GetBytes(v)
                        w.Write(CULng(b.Length))
                        If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                        w.Write(0)
                    End If
                Next
            Next
            Dim more As Boolean = rpc OrElse k < sets.Count - 1 OrElse affected >= 0
            Done(w, doneToken, &H10 Or If(more, 1, 0), &HC1, sets(k).Value.Count)
        Next
        If affected >= 0 OrElse sets.Count = 0 Then
            Done(w, doneToken, If(affected >= 0, &H10, 0) Or If(rpc, 1, 0), 0, Math.Max(affected, 0))
        End If
        If rpc Then
            w.Write(CByte(&H79)) : w.Write(0) ' RETURNSTATUS 0
            Done(w, &HFE, 0, 0, 0)
        End If
    End Sub

    Private Sub Done(ByVal w As BinaryWriter, ByVal token As Byte, ByVal status As Integer, ByVal curCmd As Integer, ByVal count As Long)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(curCmd)) : w.Write(count)
    End Sub

    Private Sub ErrorToken(ByVal w As BinaryWriter, ByVal message As String)
        Dim b As New BinaryWriter(New MemoryStream)
        b.Write(50000) : b.Write(CByte(1)) : b.Write(CByte(16)) ' number, state, class
        b.Write(CUShort(message.Length)) : b.Write(Uni.GetBytes(message))
        BVarChar(b, "tds") : BVarChar(b, "")
        b.Write(1) ' line number
        Token(w, &HAA, b)
    End Sub

    Private Sub Token(ByVal w As BinaryWriter, ByVal type As Byte, ByVal body As BinaryWriter)
        Dim data() As Byte = CType(body.BaseStream, MemoryStream).ToArray()
        w.Write(type) : w.Write(CUShort(data.Length)) : w.Write(data)
    End Sub

    Private Sub BVarChar(ByVal w As BinaryWriter, ByVal s As String)
        w.Write(CByte(s.Length)) : w.Write(Uni.GetBytes(s))
    End Sub
End Module
