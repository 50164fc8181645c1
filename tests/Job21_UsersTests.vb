Imports Xunit
Imports System.Text.RegularExpressions

' Job 21: users added and edited through user_edit (the form engine saves each action's fields), listed by user_list,
' user_listaddr and user_listtext, shown by user_detail_top, levelled by user_level_set and added in bulk by user_addtext.
Public Class Job21_UsersTests
    Private Shared Function AddUser(ByVal b As Site, ByVal sUcd As String, ByVal sName As String, ByVal sPwd As String) As String
        Return b.PostPage("sysconfig/user_edit.aspx", "ucd=" & sUcd & "&uname=" & sName & "&pwd=" & sPwd & "&pwd_confirm=" & sPwd & _
            "&ntaccount=&worknumber=W" & sUcd & "&officenumber=O1&umobile=M" & sUcd & "&email=" & sUcd & "@x&status=Y&isvalid=Y&department=&contractprice=0&worktimeprice=0", "acttype=SUBMIT&act=ADD&uguid=&submit=Y")
    End Function

    Private Shared Function UserGuid(ByVal b As Site, ByVal sUcd As String) As String
        Return Regex.Match(b.GetPage("sysconfig/user_list.aspx", "kwd=" & sUcd), "showdetailuser\(\d+, '(\{[^']+\})'[^>]*>" & sUcd & "<").Groups(1).Value
    End Function

    Private Shared Function Raw() As Job20Raw
        Return CType(Site.Host().InSite(GetType(Job20Raw)), Job20Raw)
    End Function

    <Fact>
    Public Sub TwoUsersAddedAreListedOneSignsInAndADuplicateCodeIsRefused()
        Dim b As Site = Site.Admin()
        AddUser(b, "J21A", "Alice", "pa")
        Assert.Contains("Location: /prm/sysconfig/user_list.aspx", b.Headers)
        AddUser(b, "J21B", "Bob", "pb")
        Dim sList As String = b.GetPage("sysconfig/user_list.aspx", "kwd=J21")
        Assert.Contains(">J21A</a>", sList)
        Assert.Contains(">J21B</a>", sList)
        Assert.Contains("User code j21a exists.", AddUser(b, "j21a", "Dup", "x"))
        Assert.Equal(200, b.Status)

        Dim u As New Site
        u.GetPage("login.aspx")
        u.PostPage("login.aspx", "usercode=J21B&userpwd=pb", "action=login&u=")
        Assert.Equal(302, u.Status)
        Assert.Contains("Location: /prm/main.aspx", u.Headers)
    End Sub

    <Fact>
    Public Sub AnEditIsShownAndAProjectAdminIsNotDeleted()
        Dim b As Site = Site.Admin()
        AddUser(b, "J21C", "Carol", "pc")
        Dim g As String = UserGuid(b, "J21C")
        J09Steps.Form(b, "sysconfig/user_edit.aspx", "acttype=MODIFY&act=EDIT&uguid=" & g, "frmbgadd").SetField("uname", "Caroline").SetField("officenumber", "O2").Submit(b)
        Assert.Contains("act=view&uguid=", b.Headers)
        Assert.Equal("MJ21C", J09Steps.Form(b, "sysconfig/user_edit.aspx", "acttype=MODIFY&act=EDIT&uguid=" & g, "frmbgadd").Value("umobile"))
        Assert.Matches("(?s)>WJ21C<.*>O2<", b.GetPage("sysconfig/user_listaddr.aspx", "kwd=J21C"))
        Assert.Contains("Caroline", b.GetPage("sysconfig/user_detail_top.aspx", "uguid=" & g))
        Assert.Contains("user_edit.aspx?acttype=view&act=view&", b.GetPage("sysconfig/user_detail_top.aspx", "uguid=" & g))

        Raw().Sql("insert into sys_project(gguid,pcd,pname,padmin) values('{J21-P}','J21','J21 project','" & g & "')")
        Assert.Contains("Delete eerror", b.GetPage("sysconfig/user_edit.aspx", "acttype=DELETE&act=DELETE&uguid=" & g))
        Raw().Sql("delete from sys_project where gguid='{J21-P}'")
        b.GetPage("sysconfig/user_edit.aspx", "acttype=DELETE&act=DELETE&uguid=" & g)
        Assert.Equal("", UserGuid(b, "J21C"))
    End Sub

    <Fact>
    Public Sub TheLicencesUserLimitStopsAnAdd()
        Dim b As Site = Site.Admin()
        AddUser(b, "J21G", "Gil", "pg")
        Raw().SetRegister("MaxUser", "1")
        Try
            Assert.Contains("Message userfull", AddUser(b, "J21D", "Dan", "pd"))
        Finally
            Raw().SetRegister("MaxUser", "0")
        End Try
        Assert.Equal("", UserGuid(b, "J21D"))
    End Sub

    <Fact>
    Public Sub TextListAddsAllRowsOrNoneAndTheListsShowThem()
        Dim b As Site = Site.Admin()
        Dim sBad As String = b.PostPage("sysconfig/user_addtext.aspx", "tainfor=" & Uri.EscapeDataString("J21E,pe,Eve,,,e@x" & vbCrLf & "J21F,pf"), "type=addm")
        Assert.Contains("Strtextadd rowJ21EStrtextadd syntaxok", sBad)
        Assert.Contains("Strtextadd rowJ21FStrtextadd erformatStrtextadd counterr", sBad)
        Assert.Equal("", UserGuid(b, "J21E"))
        b.PostPage("sysconfig/user_addtext.aspx", "tainfor=" & Uri.EscapeDataString("J21E,pe,Eve,,,e@x" & vbCrLf & "J21F,pf,Fay,,,f@x"), "type=addm")
        Assert.Contains("J21E,,Eve,,,e@x", b.GetPage("sysconfig/user_listtext.aspx"))
        Assert.Contains(">J21F</a>", b.GetPage("sysconfig/user_listaddr.aspx", "kwd=J21F"))
        ' Each row added is logged with the signed-in user and the client address.
        Assert.Equal("0", J78.Data().Value("select count(*) from sys_log where logtp='USERMANAGE' and (uguid='' or uip='')"))

        Dim g As String = UserGuid(b, "J21F")
        b.PostPage("pdaily/user_level_set.aspx", "hidAct=UPDATE&txtKwd=J21F&hidGguid=&hidGguid=" & Uri.EscapeDataString(g) & _
            "&txtWorktimeprice=&txtWorktimeprice=7.5&txtContractprice=&txtContractprice=3&cboHeadshiplevel=&cboHeadshiplevel=&cboTeclevel=&cboTeclevel=&cboSeniormember=&cboSeniormember=")
        Assert.Contains("value=7.5", b.PostPage("pdaily/user_level_set.aspx", "txtKwd=J21F"))
    End Sub
End Class
