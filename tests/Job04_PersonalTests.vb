Imports Xunit

' Job 4: the user's own password, settings and status, and the work and tasks assigned to the user.
Public Class Job04_PersonalTests
    <Fact>
    Public Sub PasswordChangesOnlyWithTheCurrentOneAndSettingsShowInTheStatus()
        Dim sGuid As String = Nothing
        Dim u As Site = UserProbe.SignIn("J4USER", "old4", sGuid)
        ' The wrong current password is tried first, because once the change succeeds old4 is no
        ' longer the current password.
        Assert.Contains("Personal alert wrongpwd", u.PostPage("personal/pupdate_pwd.aspx", "curpwd=nope&txtpwd1=new4&txtpwd2=new4", "action=update"))
        Assert.Contains("Personal chanpwd succeed", u.PostPage("personal/pupdate_pwd.aspx", "curpwd=old4&txtpwd1=new4&txtpwd2=new4", "action=update"))

        Assert.Contains("Personal msgok", u.PostPage("personal/personal_config.aspx", "lstpagereccount=15&lstmsgshowform=N&lstmsgautomail=Y&lstpersonproppopup=N" & _
                                                     "&lstdrptdate=yesterday&lstdeflang=res_1250&mailsiteurl=localhost&lsthomepage=home_pdeveloper.aspx"))
        ' The status page is checked for the page size and report date just posted, and for
        ' Developer.
        Dim sStatus As String = u.GetPage("personal/personal_status.aspx")
        Assert.Contains(">15<", sStatus)
        Assert.Contains(">yesterday<", sStatus)
        Assert.Contains(">Developer<", sStatus)

        ' The info page holds a frame whose src starts with ../. The capture keeps the rest, a
        ' path below the site plus its query, which is then split at ? into the page and the query
        ' for the form calls.
        Dim sFrame As String = System.Text.RegularExpressions.Regex.Match(u.GetPage("personal/pupdate_info.aspx"), "src=""\.\./([^""]*)""").Groups(1).Value
        Assert.Contains("act=UPDATE", sFrame)
        J09Steps.Form(u, sFrame.Split("?"c)(0), sFrame.Split("?"c)(1), "frmbgadd").SetField("uname", "J4 renamed").SetField("umobile", "J4m").SetField("utelephone", "J4t").Submit(u)
        Assert.Contains(">J4 renamed<", u.GetPage("personal/personal_status.aspx"))
        ' Loading the form again reads the stored mobile and telephone back from its fields.
        Dim fInfo As J09Form = J09Steps.Form(u, sFrame.Split("?"c)(0), sFrame.Split("?"c)(1), "frmbgadd")
        Assert.Equal("J4m J4t", fInfo.Value("umobile") & " " & fInfo.Value("utelephone"))

        u.GetPage("login.aspx", "action=logout")
        u.GetPage("login.aspx")
        ' Signing in with new4 must redirect to main.aspx, and main then uses the home page chosen
        ' in the settings.
        u.PostPage("login.aspx", "usercode=J4USER&userpwd=new4", "action=login&u=")
        Assert.Contains("Location: /prm/main.aspx", u.Headers)
        Site.PassLicence()
        Assert.Contains("home_pdeveloper.aspx", u.GetPage("main.aspx"))
        UserProbe.SignOut(u)
    End Sub

    ' A task that the project's manager assigns through the plan form (jobs 10 and 11) is listed on the
    ' worker's task page and on the project's member page.
    <Fact>
    Public Sub TaskAssignedThroughThePlanFormIsListedForTheWorker()
        Dim sGuid As String = Nothing
        Dim u As Site = UserProbe.SignIn("J4WORK", "pw", sGuid)
        Dim b As Site = Site.Admin()
        Dim p As String() = J09Steps.NewProject(b, "J4 Proj", "V1.0", "")
        Dim sPguid As String = J09Steps.Q(p(0))
        ' The worker is first made a project member as DEV, then set in both user fields of the
        ' plan task.
        J09Steps.Form(b, "sysconfig/uproj_edit.aspx", "type=ENTER&pguid=" & sPguid & "&uguid=" & J09Steps.Q(sGuid), "frmModify").SetField("memberposition", "DEV").Submit(b)
        ' Element 1 of NewProject's result fills the version field.
        J09Steps.Form(b, "pprm/plan_add.aspx", "act=add&pguid=" & sPguid, "frmplan").SetField("txt_name", "J4 task").SetField("sel_tasktp", "workcate__DEV") _
            .SetField("sel_ver", p(1)).SetField("sel_state", "P").SetField("txt_dur", "8").SetField("sel_user_wk", sGuid).SetField("sel_user_cn", sGuid).Submit(b)
        ' The task shows on the worker's own list, the worker's name and code show on the
        ' project's full list, and a message mentions the project.
        Assert.Contains("J4 task", u.GetPage("pprm/mytasks.aspx", "pguid=" & sPguid))
        Assert.Contains("J4WORK name(J4WORK)", b.GetPage("pprm/alltasks.aspx", "pguid=" & sPguid))
        Assert.Contains("J4 Proj==&gt;", u.GetPage("personal/message_list.aspx"))
        UserProbe.SignOut(u)
    End Sub
End Class
