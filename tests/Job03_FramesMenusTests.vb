Imports System.Text.RegularExpressions
Imports Xunit
Imports seldenix.common

' Makes users for the tests in the site's domain, as the user form of job 21 leaves them: valid, with
' the password encoded as login expects.
Public Class UserProbe
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Inserts a valid, non-customer user in department DEV with a fresh guid. The code is used in
    ''' the name and the mail, and the password is stored as utils.DordatraEncode gives it. Returns
    ''' the guid.
    ''' </summary>
    Public Function AddUser(ByVal sUcd As String, ByVal sPwd As String) As String
        Dim sGuid As String = utils.GetGGUID()
        Dim oCmd As Object = CreateObject("ADODB.Command")
        oCmd.CommandText = "insert into sys_user(gguid,ucd,uname,pwd,email,status,isvalid,department,deflang,home_files,iscustomer) values (?,?,?,?,?,'Y','Y','DEV','res_1250','home_all.aspx','N')"
        ' The five values fill the five ? placeholders in order: guid, code, name, encoded
        ' password and mail.
        For Each v As String In New String() {sGuid, sUcd, sUcd & " name", utils.DordatraEncode(sPwd), LCase(sUcd) & "@localhost"}
            ' ADO type 200 with direction 1 makes each value a varchar input parameter of at most
            ' 200 characters. The parameter name is left out.
            oCmd.Parameters.Append(oCmd.CreateParameter(, 200, 1, 200, v))
        Next
        oCmd.ActiveConnection = db.ConnectDb("")
        oCmd.Execute()
        utils.resetUserInfo(sGuid)
        Return sGuid
    End Function

    ' A signed-in browser (behind the licence check) of a new user.
    Public Shared Function SignIn(ByVal sUcd As String, ByVal sPwd As String, ByRef sGuid As String) As Site
        ' The user is added inside the site's domain first, so the login posted next can find the
        ' row. The guid is handed back through sGuid.
        sGuid = CType(Site.Host().InSite(GetType(UserProbe)), UserProbe).AddUser(sUcd, sPwd)
        Dim b As New Site
        b.GetPage("login.aspx")
        b.PostPage("login.aspx", "usercode=" & sUcd & "&userpwd=" & sPwd, "action=login&u=")
        Site.PassLicence()
        Return b
    End Function

    ' Signs the users out again: the refused licence that the sign-in page reads lets five users in at once.
    Public Shared Sub SignOut(ByVal ParamArray aUsers As Site())
        For Each u As Site In aUsers
            u.GetPage("login.aspx", "action=logout")
        Next
        Site.PassLicence()
    End Sub
End Class

' Job 3: the frames, the menu, the project switch in the top frame, the home pages and noperm.
Public Class Job03_FramesMenusTests
    <Fact>
    Public Sub ProjectShowsInTopFrameAndHomePagesAndMenusDifferByPermission()
        Dim b As Site = Site.Admin()
        J09Steps.NewProject(b, "J3 Frames", "", "")
        ' With a project in place, main.aspx loads prm_topframe.aspx. The next lines find the
        ' project in that frame and linked on both home pages.
        Assert.Contains("src=""prm_topframe.aspx""", b.GetPage("main.aspx"))
        Assert.Contains("J3 Frames", b.GetPage("prm_topframe.aspx"))
        Assert.Contains("J3 Frames</a>", b.GetPage("home_all.aspx"))
        Assert.Contains("J3 Frames</a>", b.GetPage("home_pmanager.aspx"))
        Assert.Contains("pprm/bugr_list.aspx", b.GetPage("prm_menu.aspx", "m1=QUALITY"))

        Dim sGuid As String = Nothing
        Dim u As Site = UserProbe.SignIn("J3USER", "pw3", sGuid)
        ' The new user was never added to the project, so the same menu lacks the bug list and the
        ' project shows on none of its pages.
        Assert.DoesNotContain("pprm/bugr_list.aspx", u.GetPage("prm_menu.aspx", "m1=QUALITY"))
        Assert.DoesNotContain("J3 Frames", u.GetPage("prm_topframe.aspx"))
        Assert.DoesNotContain("J3 Frames", u.GetPage("home_all.aspx"))
        ' home_pmanager answers this user with a redirect, so the check is made on the Location
        ' header, which names the missing sys_paddnew permission.
        u.GetPage("home_pmanager.aspx")
        Assert.Contains("Location: /prm/noperm.aspx?pguid=&funcid=sys_paddnew", u.Headers)
        UserProbe.SignOut(u)
    End Sub

    <Fact>
    Public Sub SwitchingProjectInTheMenuFrameSetsTheLastProjectAndAnUnknownOneFallsBack()
        Dim b As Site = Site.Admin()
        Dim sPguid As String = J09Steps.NewProject(b, "J3 Switch", "", "")(0)
        J09Steps.NewProject(b, "J3 Other", "", "")
        ' The project made last is the one marked with asterisks in the top frame's list, until
        ' the menu frame switches to another one.
        Assert.Contains(">*J3 Other*</OPTION>", b.GetPage("prm_topframe.aspx"))
        b.GetPage("prm_menu.aspx", "curpguid=" & sPguid)
        Assert.Contains(">*J3 Switch*</OPTION>", b.GetPage("prm_topframe.aspx"))
        ' An unknown guid makes the menu frame show a message whose text is a project name. That
        ' project then becomes the marked one.
        Dim sName As String = System.Text.RegularExpressions.Regex.Match(b.GetPage("prm_menu.aspx", "curpguid={J3-NO-SUCH}"), "<p class=""msg"">([^<]+)</p>").Groups(1).Value
        Assert.NotEqual("", sName)
        Assert.Contains(">*" & sName & "*</OPTION>", b.GetPage("prm_topframe.aspx"))
    End Sub

    <Fact>
    Public Sub Main2OpensThePageUnderItsMenuAndNopermNamesTheMissingPermission()
        Dim b As Site = Site.Admin()
        ' main2's output carries the menu path HOME, PERSONAL, PERSONAL_B and, in u, the requested
        ' page URL-encoded.
        Assert.Contains("m1=HOME&amp;m2=PERSONAL&amp;m3=PERSONAL_B&amp;u=pprm%2fmyworks.aspx", b.GetPage("main2.aspx", "u=pprm/myworks.aspx"))
        ' noperm names a known permission by its caption and falls back to the raw funcid for an
        ' unknown one, as sys_nosuch shows.
        Assert.Contains("No permission: Add projects", b.GetPage("noperm.aspx", "pguid=&funcid=sys_paddnew"))
        Assert.Contains("No permission: Noperm padmin", b.GetPage("noperm.aspx", "pguid=x&funcid=padmin"))
        Assert.Contains("No permission: sys_nosuch", b.GetPage("noperm.aspx", "pguid=&funcid=sys_nosuch"))
    End Sub
End Class

' Every menu entry opens a working page, and so do the frames it holds, from where the menu puts it.
Public Class Job03_MenuWalkTests
    <Fact>
    Public Sub AUserWithNoProjectReachesTheProjectListAndEveryMenuEntryOpens()
        Dim sGuid As String = Nothing
        Dim u As Site = UserProbe.SignIn("J3WALK", "pw", sGuid)
        ' A user with no project still gets the project list in the PROJECT menu, and that list
        ' opens without a database error.
        Assert.Contains("pman/proj_list.aspx", u.GetPage("prm_menu.aspx", "m1=PROJECT"))
        Assert.DoesNotContain("Database error.", u.GetPage("pman/proj_list.aspx"))
        UserProbe.SignOut(u)

        Dim b As Site = Site.Admin()
        Assert.Contains("proj_edit.aspx?acttype=SUBMIT&act=ADD", b.GetPage("pman/proj_list.aspx"))
        Dim p As String() = J09Steps.NewProject(b, "J3 Walk", "", "M1")
        J09Steps.Form(b, "pman/pver_edit.aspx", "acttype=SUBMIT&act=ADD&pguid=" & HttpUtility.UrlEncode(p(0)), "frmpveradd").SetField("pvname", "V1").SetField("planstartdate", "2026-01-01").Submit(b)
        ' The log is taken once before the walk and again after each page in Open, so each failure
        ' is reported with what was logged after the previous take.
        Site.Host().TakeLog()
        Dim aFailed As New ArrayList
        Try
            For Each sMenu1 As String In New String() {"HOME", "QUALITY", "PLAN", "PROJECT", "DAILY", "CRM", "SYSTEM"}
                ' Each link in every top menu is opened, together with the frames of the page it
                ' leads to.
                For Each m As Match In Regex.Matches(b.GetPage("prm_menu.aspx", "m1=" & sMenu1), "<a href=""([^""]+)""")
                    Open(b, HttpUtility.HtmlDecode(m.Groups(1).Value), True, aFailed)
                Next
            Next
            ' The member list's link to uproj_edit is relative to pman, so the folder is put in
            ' front. Its frames are not followed.
            Dim sEnter As String = Regex.Match(b.GetPage("pman/pmem_list.aspx", "pguid=" & HttpUtility.UrlEncode(p(0))), "href='([^']*uproj_edit.aspx[^']*)'").Groups(1).Value
            Open(b, "pman/" & sEnter, False, aFailed)
        Finally
            ' EndLog sits in Finally, so logging ends even when a page throws.
            Site.Host().EndLog()
        End Try
        Assert.True(aFailed.Count = 0, String.Join(vbLf, CType(aFailed.ToArray(GetType(String)), String())))
    End Sub

    ' Opens a page (a path below the site) and, once, the frames it holds; notes what fails.
    Private Shared Sub Open(ByVal b As Site, ByVal sUrl As String, ByVal bFrames As Boolean, ByVal aFailed As ArrayList)
        ' Resolving against /prm/ handles relative, ../ and rooted links alike, and cutting five
        ' characters drops /prm/ again. For example, pman/proj_list.aspx?kwd=J3 gives the path
        ' pman/proj_list.aspx and the query kwd=J3.
        Dim oUri As New Uri(New Uri("http://site/prm/"), sUrl)
        Dim sBody As String = b.GetPage(oUri.AbsolutePath.Substring(5), oUri.Query.TrimStart("?"c))
        Dim sLog As String = Site.Host().TakeLog()
        ' A page fails on any status other than 200, an empty body, exception or database error
        ' text, or a logged OpenDbRst or ExecuteSQL error. The note adds up to 3000 characters of
        ' the body, starting at its last [System. marker.
        If b.Status <> 200 OrElse sBody.Trim() = "" OrElse sBody.Contains("Exception") OrElse sBody.Contains("Database error.") OrElse sLog.Contains("OpenDbRst:") OrElse sLog.Contains("ExecuteSQL:") Then aFailed.Add(sUrl & " " & b.Status & " " & sLog & Mid(sBody, sBody.LastIndexOf("[System.") + 1, 3000))
        If bFrames Then
            For Each m As Match In Regex.Matches(sBody, "<i?frame [^>]*src=""([^""]+)""", RegexOptions.IgnoreCase)
                ' Frames are opened with bFrames set to False, so only one level of frames is
                ' followed. The path comes from the decoded src, and the query, with its ?, from
                ' the raw src.
                Open(b, New Uri(oUri, HttpUtility.HtmlDecode(m.Groups(1).Value)).AbsolutePath.Substring(5) & New Uri(oUri, m.Groups(1).Value).Query, False, aFailed)
            Next
        End If
    End Sub
End Class
