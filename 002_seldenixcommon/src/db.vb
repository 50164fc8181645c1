' The data module that every page calls, as db., as Database. and unqualified: ADO's
' late-bound objects opened on the site's connection string (getDbDsn).
Public Module db

    '取得站点的数据库连接字
    Public Function getDbDsn(Optional ByVal dsn As Object = "") As String
        getDbDsn = utils.GetConnectionString()
    End Function

    '打开数据库连接
    Public Function ConnectDb(Optional ByVal dsn As Object = "") As Object
        Dim oConn As Object = CreateObject("ADODB.Connection")
        ' A failing Open is not caught here, so the error reaches the caller; ExecuteSQL relies on
        ' this, because its own Catch then reports the failure.
        oConn.Open(getDbDsn(dsn))
        ConnectDb = oConn
    End Function

    Public Function GetDBCon(ByVal lMode As Object, ByRef oConn As Object, Optional ByVal dsn As Object = "") As Long
        ' The result is always 0. A connection failure comes out as an exception from ConnectDb,
        ' not as a return code.
        oConn = ConnectDb(dsn)
        GetDBCon = 0
    End Function

    '打开记录集：成功返回0；失败返回1，rst仍是一个空记录集
    Public Function OpenDbRst(Optional ByVal dsn As Object = "", Optional ByVal sSQL As String = "", Optional ByRef rst As Object = Nothing, Optional ByVal bServer As Boolean = False) As Long
        rst = CreateObject("ADODB.Recordset")
        ' bServer=True selects ADO's server-side cursor location (2). Otherwise the client-side
        ' location (3) is used.
        rst.CursorLocation = IIf(bServer, 2, 3)
        Try
            ' The recordset is opened static (3) and read-only (1) and is given the connection
            ' string itself, so ADO opens a connection of its own for it.
            rst.Open(sSQL, getDbDsn(dsn), 3, 1)
            OpenDbRst = 0
        Catch ex As Exception
            ' The failure is only written to standard error, together with the SQL. The caller
            ' sees the result 1 and an rst that was never opened.
            Console.Error.WriteLine("OpenDbRst: " & ex.Message & vbCrLf & sSQL)
            OpenDbRst = 1
        End Try
    End Function

    '执行SQL语句：成功返回0，失败返回1
    Public Function ExecuteSQL(Optional ByVal dsn As Object = "", Optional ByVal sSQL As String = "") As Long
        Try
            ' Each call opens a new connection through ConnectDb, so an error while connecting and
            ' an error while running the statement end in the same Catch.
            ConnectDb(dsn).Execute(sSQL)
            ExecuteSQL = 0
        Catch ex As Exception
            Console.Error.WriteLine("ExecuteSQL: " & ex.Message & vbCrLf & sSQL)
            ExecuteSQL = 1
        End Try
    End Function

    '取查询结果第一行第一列的数值（如count、sum），没有则为0
    Public Function getSQLCount2(Optional ByVal dsn As Object = "", Optional ByVal sSQL As String = "") As Double
        Dim rst As Object = Nothing
        getSQLCount2 = 0
        ' AndAlso means rst.EOF is not read when the open failed. An empty result leaves 0, and so
        ' does a DBNull: a sum over no rows gives 0, and a count of 7 gives 7.0.
        If OpenDbRst(dsn, sSQL, rst) = 0 AndAlso Not rst.EOF Then
            If Not IsDBNull(rst.Fields(0).Value) Then getSQLCount2 = CDbl(rst.Fields(0).Value)
        End If
    End Function

    '取查询结果的行数
    Public Function getSQLCount(Optional ByVal dsn As Object = "", Optional ByVal sSQL As String = "") As Long
        Dim rst As Object = Nothing
        OpenDbRst(dsn, sSQL, rst)
        ' RecordCount comes from the static cursor that OpenDbRst opens.
        getSQLCount = rst.RecordCount
    End Function

End Module

' The same data module under the name that part of the code calls it by.
Public Class Database
    ''' <summary>
    ''' Each shared member passes its arguments unchanged to the db module member of the same name,
    ''' so both ways of calling reach one implementation.
    ''' </summary>
    Public Shared Function getDbDsn(Optional ByVal dsn As Object = "") As String
        Return db.getDbDsn(dsn)
    End Function
    Public Shared Function ConnectDb(Optional ByVal dsn As Object = "") As Object
        Return db.ConnectDb(dsn)
    End Function
    Public Shared Function GetDBCon(ByVal lMode As Object, ByRef oConn As Object, Optional ByVal dsn As Object = "") As Long
        Return db.GetDBCon(lMode, oConn, dsn)
    End Function
    Public Shared Function OpenDbRst(Optional ByVal dsn As Object = "", Optional ByVal sSQL As String = "", Optional ByRef rst As Object = Nothing, Optional ByVal bServer As Boolean = False) As Long
        Return db.OpenDbRst(dsn, sSQL, rst, bServer)
    End Function
    Public Shared Function ExecuteSQL(Optional ByVal dsn As Object = "", Optional ByVal sSQL As String = "") As Long
        Return db.ExecuteSQL(dsn, sSQL)
    End Function
    Public Shared Function getSQLCount2(Optional ByVal dsn As Object = "", Optional ByVal sSQL As String = "") As Double
        Return db.getSQLCount2(dsn, sSQL)
    End Function
    Public Shared Function getSQLCount(Optional ByVal dsn As Object = "", Optional ByVal sSQL As String = "") As Long
        Return db.getSQLCount(dsn, sSQL)
    End Function
End Class
