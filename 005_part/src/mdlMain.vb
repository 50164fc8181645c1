Imports seldenix.license
Imports ADODB
Imports System.data.sqlclient
Imports System.io

Module mdlMain

    ''' <summary>
    ''' Entry point: normalizes the raw command line, splits it into server, database, user and
    ''' optional password, and hands them to updateEncryptWord; any other argument count logs a
    ''' usage message to the error file and shows it in a message box.
    ''' </summary>
    <STAThread()> _
    Public Sub main()
        Dim i As Integer
        Dim argcmd() As String
        Dim strCommand As String = Command()
        Call deleteErrorFile()

        ' Repeated spaces are collapsed so that extra gaps do not produce empty arguments; for
        ' example "srv  db   sa pw" becomes "srv db sa pw", which splits into four items with
        ' UBound 3.
        While InStr(strCommand, "  ") > 0
            strCommand = Replace(strCommand, "  ", " ")
        End While
        strCommand = Trim(strCommand)
        argcmd = strCommand.Split(" "c)
        If IsArray(argcmd) Then
            If UBound(argcmd) = 2 Then
                If argcmd(0) <> "" And argcmd(1) <> "" And argcmd(2) <> "" Then
                    ' The three-argument form is accepted as well, and it passes an empty
                    ' password.
                    Call updateEncryptWord(argcmd(0), argcmd(1), argcmd(2), "")
                Else
                    Call writeErrorFile("The parameter is error.Please call like upgradeencode <server> <dbname> <user> <password>")
                    MsgBox("Please call like upgradeencode <server> <dbname> <user> <password>")
                End If
            ElseIf UBound(argcmd) = 3 Then
                If argcmd(0) <> "" And argcmd(1) <> "" And argcmd(2) <> "" And argcmd(3) <> "" Then
                    Call updateEncryptWord(argcmd(0), argcmd(1), argcmd(2), argcmd(3))
                Else
                    Call writeErrorFile("The parameter is error.Please call like upgradeencode <server> <dbname> <user> <password>")
                    MsgBox("Please call like upgradeencode <server> <dbname> <user> <password>")
                End If
            Else
                Call writeErrorFile("The parameter is error.Please call like upgradeencode <server> <dbname> <user> <password>")
                MsgBox("Please call like upgradeencode <server> <dbname> <user> <password>")
            End If
        Else
            Call writeErrorFile("The parameter is error.Please call like upgradeencode <server> <dbname> <user> <password>")
            MsgBox("Please call like upgradeencode <server> <dbname> <user> <password>")
        End If
    End Sub



    ''' <summary>
    ''' Converts stored ciphertext in four columns (sys_user.pwd, bugr.bugrdesc, chkr.chkrtestdesc,
    ''' reqr.reqrdesigndesc) by reading each row, decrypting it with oldDecrypt, re-encrypting it
    ''' with newEncrypt and writing it back by gguid. It assumes every value is still in the old
    ''' format.
    ''' </summary>
    Public Function updateEncryptWord(ByVal strServer As String, ByVal strDBName As String, ByVal strUser As String, ByVal strPassword As String)
        Dim conn, conn1 As New sqlconnection
        Dim cmd, cmd1 As New sqlcommand
        Dim dr As sqldatareader
        Dim sql As String

        Try
            ' Two connections are opened because an open SqlDataReader occupies conn, so the
            ' per-row UPDATEs must run on conn1 while the reader is still being read.
            conn.ConnectionString = "data source=" & strServer & ";initial catalog=" & strDBName & ";password=" & strPassword & ";persist security info=True;user id=" & strUser & ";workstation id=" & strServer & ";packet size=4096"
            conn1.ConnectionString = "data source=" & strServer & ";initial catalog=" & strDBName & ";password=" & strPassword & ";persist security info=True;user id=" & strUser & ";workstation id=" & strServer & ";packet size=4096"
            conn.Open()
            conn1.Open()
            Try
                'Table : sys_user
                cmd.Connection = conn
                cmd.CommandText = "select gguid,pwd from sys_user"
                dr = cmd.ExecuteReader()
                Try
                    While dr.Read()
                        sql = "update sys_user set pwd=@value where gguid=@gguid"
                        cmd1.Connection = conn1
                        cmd1.CommandText = sql
                        cmd1.Parameters.Clear()
                        ' A null column becomes an empty string before oldDecrypt. The trailing &
                        ' "" turns a Nothing result from newEncrypt, which is what it returns
                        ' after a logged failure, into an empty string that is then stored.
                        cmd1.Parameters.AddWithValue("@value", newEncrypt(oldDecrypt(dr("pwd") & "")) & "")
                        cmd1.Parameters.AddWithValue("@gguid", dr("gguid"))
                        cmd1.ExecuteNonQuery()
                    End While
                Catch ex As Exception
                    writeErrorFile(ex.ToString)
                    MsgBox(ex.ToString)
                Finally
                    dr.Close()
                End Try
                'Table : bugr
                cmd.Connection = conn
                cmd.CommandText = "select gguid,bugrdesc from bugr"
                dr = cmd.ExecuteReader()
                Try
                    While dr.Read()
                        sql = "update bugr set bugrdesc=@value where gguid=@gguid"
                        ' cmd1 keeps the conn1 connection set in the first loop. Parameters are
                        ' cleared on every row so each UPDATE carries only that row's value and
                        ' gguid.
                        cmd1.CommandText = sql
                        cmd1.Parameters.Clear()
                        cmd1.Parameters.AddWithValue("@value", newEncrypt(oldDecrypt(dr("bugrdesc") & "")) & "")
                        cmd1.Parameters.AddWithValue("@gguid", dr("gguid"))
                        cmd1.ExecuteNonQuery()
                    End While
                Finally
                    dr.Close()
                End Try
                'Table : chkr
                cmd.Connection = conn
                cmd.CommandText = "select gguid,chkrtestdesc from chkr"
                dr = cmd.ExecuteReader()
                Try
                    While dr.Read()
                        sql = "update chkr set chkrtestdesc=@value where gguid=@gguid"
                        cmd1.CommandText = sql
                        cmd1.Parameters.Clear()
                        cmd1.Parameters.AddWithValue("@value", newEncrypt(oldDecrypt(dr("chkrtestdesc") & "")) & "")
                        cmd1.Parameters.AddWithValue("@gguid", dr("gguid"))
                        cmd1.ExecuteNonQuery()
                    End While
                Finally
                    dr.Close()
                End Try
                'Table : reqr
                cmd.Connection = conn
                cmd.CommandText = "select gguid,reqrdesigndesc from reqr"
                dr = cmd.ExecuteReader()
                Try
                    While dr.Read()
                        sql = "update reqr set reqrdesigndesc=@value where gguid=@gguid"
                        cmd1.CommandText = sql
                        cmd1.Parameters.Clear()
                        cmd1.Parameters.AddWithValue("@value", newEncrypt(oldDecrypt(dr("reqrdesigndesc") & "")) & "")
                        cmd1.Parameters.AddWithValue("@gguid", dr("gguid"))
                        cmd1.ExecuteNonQuery()
                    End While
                Finally
                    dr.Close()
                End Try
            Catch ex As Exception
                writeErrorFile(ex.ToString)
                MsgBox(ex.ToString)
            Finally
                conn.Close()
                conn1.Close()

            End Try
        Catch ex As Exception
            writeErrorFile(ex.ToString)
            MsgBox(ex.ToString)
        End Try
    End Function
#Region "Encrypt"
    ''' <summary>
    ''' Encrypts with the seldenix.license DES provider. A fresh encrypt instance is built on each
    ''' call, so each of the many calls made per row is independent.
    ''' </summary>
    Public Function newEncrypt(ByVal strSourceKey As String) As String
        Try
            Dim license As New seldenix.license.encrypt(encrypt.SymmProvEnum.DES)
            newEncrypt = license.Encrypting(strSourceKey)
            license = Nothing
        Catch ex As Exception
            writeErrorFile(ex.ToString)
            MsgBox(ex.ToString)
        End Try
    End Function
    Public Function newDecrypt(ByVal strSourceKey As String) As String
        Try
            Dim license As New seldenix.license.encrypt(encrypt.SymmProvEnum.DES)
            newDecrypt = license.Decrypting(strSourceKey)
            license = Nothing
        Catch ex As Exception
            writeErrorFile(ex.ToString)
            MsgBox(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Calls DordatraEncode2 through late binding on a COM object created by ProgID for each call.
    ''' On error it logs the problem and returns Nothing.
    ''' </summary>
    Public Function oldEncrypt(ByVal strSourceKey As String) As String
        Dim license
        Try
            license = CreateObject("PRM.ServerConfig")
            oldEncrypt = license.DordatraEncode2(strSourceKey & "", "")
            license = Nothing
        Catch ex As Exception
            writeErrorFile(ex.ToString)
            MsgBox(ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' This is the reverse of oldEncrypt through DordatraDecode2. Its output feeds newEncrypt in
    ''' updateEncryptWord.
    ''' </summary>
    Public Function oldDecrypt(ByVal strSourceKey As String) As String
        Dim license
        Try
            license = CreateObject("PRM.ServerConfig")
            oldDecrypt = license.DordatraDecode2(strSourceKey & "", "")
            license = Nothing
        Catch ex As Exception
            writeErrorFile(ex.ToString)
            MsgBox(ex.ToString)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Writes one error with a timestamp footer to upgradeencodeERROR.txt beside the executable.
    ''' </summary>
    Function writeErrorFile(ByVal sError As String)
        Dim objFileStream As FileStream
        sError = sError & vbCrLf & "--------------" & Now() & "--------------"
        ' File.Create truncates any existing file, so only the most recent error survives a run.
        objFileStream = File.Create(Application.StartupPath & "\upgradeencodeERROR.txt")
        ' ASCII encoding yields one byte per character, so sError.Length equals the byte count.
        ' Any non-ASCII character is written as '?'.
        objFileStream.Write(System.Text.Encoding.ASCII.GetBytes(sError), 0, sError.Length)

        objFileStream.Close()
    End Function
    ''' <summary>
    ''' Called first in main, so if the error file exists after a run, that run logged an error.
    ''' </summary>
    Public Function deleteErrorFile()
        System.IO.File.Delete(System.Windows.Forms.Application.StartupPath & "\upgradeencodeERROR.txt")

    End Function
End Module
