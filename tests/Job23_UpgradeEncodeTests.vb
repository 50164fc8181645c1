Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

' Job 23: the upgrade tool (005) re-encrypts the four coded columns, over SqlClient against the TDS stand-in.
Public Class Job23_UpgradeEncodeTests
    Private Shared Function Run(ByVal sExe As String, ByVal sArgs As String, ByVal bOutput As Boolean) As Process
        Dim oPsi As New ProcessStartInfo("mono", """" & sExe & """ " & sArgs)
        oPsi.UseShellExecute = False
        oPsi.RedirectStandardOutput = bOutput
        oPsi.RedirectStandardError = bOutput
        Return Process.Start(oPsi)
    End Function

    Private Shared Function Exec(ByVal cn As SqlConnection, ByVal sql As String, ParamArray ByVal aValues() As String) As Object
        Dim cmd As New SqlCommand(sql, cn)
        For i As Integer = 0 To aValues.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, aValues(i))
        Next
        Return cmd.ExecuteScalar()
    End Function

    <Fact>
    Public Sub UpgradeRecodesOneRowOfEachTable()
        Dim sRoot As String = Environment.GetEnvironmentVariable("PRM_ROOT")
        Dim sDb As String = Path.Combine(Path.GetTempPath(), "job23_" & Guid.NewGuid().ToString("N") & ".db")
        Process.Start("sh", "-c ""cat '" & sRoot & "/006_seldenixweb/sql/schema.sql' '" & sRoot & "/006_seldenixweb/sql/system.sql' | sqlite3 '" & sDb & "'""").WaitForExit()
        Dim oPort As New TcpListener(IPAddress.Loopback, 0)
        oPort.Start()
        Dim sServer As String = "127.0.0.1," & CType(oPort.LocalEndpoint, IPEndPoint).Port
        oPort.Stop()
        Dim aRows(,) As String = {{"sys_user", "pwd", "pass word"}, {"bugr", "bugrdesc", "bug text"},
                                  {"chkr", "chkrtestdesc", ""}, {"reqr", "reqrdesigndesc", "design text"}}
        Dim oTds As Process = Run(Path.Combine(sRoot, "stubs/tds/bin/Debug/net48/tds.exe"), "'" & sDb & "' " & sServer.Split(","c)(1), True)
        Try
            oTds.StandardOutput.ReadLine() ' "tds listening on ..."
            Using cn As New SqlConnection("data source=" & sServer & ";initial catalog=prm;user id=sa;password=")
                cn.Open()
                For i As Integer = 0 To 3
                    ' A database from before the upgrade: every value in the old codec.
                    Exec(cn, "delete from " & aRows(i, 0))
                    Exec(cn, "insert into " & aRows(i, 0) & " (gguid, " & aRows(i, 1) & ") values (@p0, @p1)",
                         "job23", New seldenix.license.clsLicense().DordatraEncode2(aRows(i, 2), ""))
                Next
            End Using

            Dim oTool As Process = Run(Path.Combine(sRoot, "005_part/src/bin/Debug/net48/upgradeencode.exe"), sServer & " prm sa", True)
            Dim sOut As String = oTool.StandardOutput.ReadToEnd() & oTool.StandardError.ReadToEnd()
            Assert.True(oTool.WaitForExit(60000) AndAlso oTool.ExitCode = 0, sOut)

            Using cn As New SqlConnection("data source=" & sServer & ";initial catalog=prm;user id=sa;password=")
                cn.Open()
                For i As Integer = 0 To 3
                    Dim sStored As String = Exec(cn, "select " & aRows(i, 1) & " from " & aRows(i, 0) & " where gguid=@p0", "job23")
                    Assert.Equal(aRows(i, 2), New seldenix.license.encrypt().Decrypting(sStored))
                Next
            End Using
        Finally
            oTds.Kill()
            oTds.WaitForExit()
            File.Delete(sDb)
        End Try
    End Sub
End Class
