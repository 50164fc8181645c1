Imports Xunit
Imports seldenix.common

' The data module through the ADO stand-in on the shipped schema, run in the site's domain.
Public Class DataProbe
    Inherits MarshalByRefObject

    ''' <summary>
    ''' The description is written as the expression N'x' + 'y', so reading back xy shows that it
    ''' was evaluated. The result joins that description and the count of rows with this guid, which
    ''' the test expects to be xy|1.
    ''' </summary>
    Public Function WriteAndRead(ByVal sName As String) As String
        db.ExecuteSQL("", "insert sys_log(gguid, logtp, description) values (N'" & sName & "', 'T', N'x' + 'y')")
        Dim rst As Object = Nothing
        db.OpenDbRst("", "select top 1 description from sys_log where gguid=" & utils.SqlEncodeUnicode(sName), rst, False)
        Return rst("description").Value & "|" & db.getSQLCount2("", "select count(*) from sys_log where gguid='" & sName & "'")
    End Function

    ''' <summary>
    ''' Uses DELETE without FROM and returns how many rows with the guid are left, which the test
    ''' expects to be zero.
    ''' </summary>
    Public Function DeleteWithoutFrom(ByVal sName As String) As Double
        db.ExecuteSQL("", "delete sys_log where gguid='" & sName & "'")
        Return db.getSQLCount2("", "select count(*) from sys_log where gguid='" & sName & "'")
    End Function

    ''' <summary>
    ''' Joins three results: the return of an open on a missing column, the EOF of the recordset it
    ''' leaves, and the return of an update on a missing table. The test expects 1|True|1.
    ''' </summary>
    Public Function FailingStatement() As String
        Dim rst As Object = Nothing
        Dim lRet As Long = db.OpenDbRst("", "select nosuchcolumn from sys_log", rst, False)
        Return lRet & "|" & rst.EOF & "|" & db.ExecuteSQL("", "update nosuchtable set x=1")
    End Function

End Class

Public Class DataTests
    ''' <summary>
    ''' Passes the licence check, then gets a probe made in the site's domain, so the probe's calls
    ''' run there.
    ''' </summary>
    Private Shared Function Probe() As DataProbe
        Site.PassLicence()
        Return CType(Site.Host().InSite(GetType(DataProbe)), DataProbe)
    End Function

    <Fact>
    Public Sub RowWrittenWithExecuteSQLIsReadBackAndDeleted()
        Dim p As DataProbe = Probe()
        Assert.Equal("xy|1", p.WriteAndRead("{T1}"))
        Assert.Equal(0.0, p.DeleteWithoutFrom("{T1}"))
    End Sub

    <Fact>
    Public Sub FailingStatementGivesNonZeroAndAnEmptyRecordset()
        Assert.Equal("1|True|1", Probe().FailingStatement())
    End Sub

End Class

' List pages behind the licence check show the seeded rows.
Public Class ListPageTests
    <Fact>
    Public Sub InfoListAndUserListShowSeededRows()
        Dim b As Site = Site.Admin()
        Assert.Contains("ADMIN", b.GetPage("sysconfig/user_list.aspx"))
        Assert.Contains("NORMAL", b.GetPage("sysconfig/info_list.aspx", "infocode=PRIORITY"))
    End Sub
End Class
