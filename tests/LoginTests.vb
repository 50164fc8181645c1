Imports Xunit

' Job 2: sign in and out through login.aspx and login.vb; the licence stays refused.
Public Class LoginTests
    <Fact>
    Public Sub AdminSignsInAndTheRefusedLicenceSendsPagesToRegister()
        Dim b As Site = Site.Admin()
        b.GetPage("login.aspx", "action=logout")
        Assert.Contains("name=""usercode""", b.GetPage("login.aspx"))
        b.PostPage("login.aspx", "usercode=ADMIN&userpwd=admin", "action=login&u=")
        Assert.Equal(302, b.Status)
        Assert.Contains("Location: /prm/main.aspx", b.Headers)
        Assert.Contains("register", b.GetPage("main.aspx").ToLower())
        ' The debug page lists the request's cookies with their values.
        Assert.Contains("<TD>USERLOGIN</TD><TD>guid=" & Site.AdminGuid, b.GetPage("lib/showcatch.aspx"))
    End Sub

    <Fact>
    Public Sub WrongPasswordUnknownUserAndSecondSessionGetTheLoginMessages()
        Site.Admin()
        Dim b As New Site
        b.GetPage("login.aspx")
        Assert.Contains("alert('Wrong password.')", b.PostPage("login.aspx", "usercode=ADMIN&userpwd=nope", "action=login&u="))
        Assert.Contains("alert('No such user:')", b.PostPage("login.aspx", "usercode=&userpwd=admin", "action=login&u="))
        Assert.DoesNotContain("Location:", b.Headers)
        Dim sMsg As String = b.PostPage("login.aspx", "usercode=ADMIN&userpwd=admin", "action=login&u=")
        Assert.Equal(200, b.Status)
        Assert.Contains("This user is already logged in.", sMsg)
    End Sub
End Class
