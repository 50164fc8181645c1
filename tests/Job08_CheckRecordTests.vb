Imports Xunit
Imports System.Text.RegularExpressions

' Job 8: check records (test cases) entered through chkr_edit/chkr_edit_back, listed, confirmed into a
' test task, tested through chkr_test, linked to a bug (job 9's form) and deleted, as the pages join them.
Public Class Job08_CheckRecordTests

    ' A check record through the add form as chkr_edit renders it; returns its guid.
    Private Shared Function AddChkr(ByVal b As Site, ByVal p As String(), ByVal sOutline As String, ByVal sDesc As String) As String
        J09Steps.Form(b, "pprm/chkr_edit.aspx", J78.Q(p) & "&acttype=SUBMIT&act=C__N", "frmbgadd").SetField("vguid", p(1)).SetField("mguid", p(2)) _
            .SetField("testenv", "linux").SetField("chkroutline", sOutline).SetField("chkrtestdesc", sDesc).SetField("chkrexpectation", "saved").Submit(b)
        Return J78.Data().Value("select gguid from chkr where pguid=? and chkroutline=?", p(0), sOutline)
    End Function

    ' Confirms a check record (C_N_Y) on its rendered form into a new test task; returns the work's guid.
    Private Shared Function Confirm(ByVal b As Site, ByVal p As String(), ByVal c As String) As String
        J09Steps.Form(b, "pprm/chkr_edit.aspx", J78.Q(p) & "&cguid=" & c & "&state=N&acttype=MODIFY&act=C_N_Y", "frmbgadd").SetField("checkresult", "ok") _
            .SetField("txt_name", "J08 test task").SetField("sel_user_wk", Site.AdminGuid).SetField("sel_user_cn", Site.AdminGuid).Submit(b)
        Return J78.Data().Value("select gguid from prm_works where mainguid=?", c)
    End Function

    ' The test report form (W_P_N: tested, waiting for the check) as the workflow page links to it.
    Private Shared Function ReportForm(ByVal b As Site, ByVal p As String(), ByVal c As String) As J09Form
        Dim sLink As String = J09Steps.Find(b.GetPage("pprm/chkr_workflow.aspx", J78.Q(p) & "&cguid=" & c), "chkr_test\.aspx\?([^""]*act=W_P_N)")
        Return J09Steps.Form(b, "pprm/chkr_test.aspx", sLink, "frmbgadd")
    End Function

    ' A bug found by a check record, through the bug form's post.
    Private Shared Sub AddBug(ByVal b As Site, ByVal p As String(), ByVal c As String, ByVal sOutline As String)
        b.PostPage("pprm/bugr_edit_back.aspx", Site.Form("acttype", "SUBMIT", "act", "B__N", "bguid", "", "ifcontinue", "Y", "bugrcd", "", "chk_bugrcd", "Y", _
            "pguid", p(0), "txt_chid", c, "vguid", p(1), "mguid", p(2), "priority", "HIGH", "severity", "AVERAGE", "projphase", "PROJPHASE3", _
            "testlanguage", "", "reshow", "", "bugroutline", sOutline, "bugrdesc", "trace", "weight", "1", "uguid", Site.AdminGuid), J78.Q(p))
    End Sub

    <Fact>
    Public Sub TwoCheckRecordsAreListedOneIsTestedAndLinkedToABug()
        Dim b As Site = Site.Admin()
        Dim p As String() = J78.NewProject(b, "J08 project")
        Assert.Contains("name=""chkroutline""", b.GetPage("pprm/chkr_edit.aspx", J78.Q(p) & "&acttype=SUBMIT&act=C__N"))
        Dim c1 As String = AddChkr(b, p, "J08 check export", "press export")
        Dim c2 As String = AddChkr(b, p, "J08 check import", "load a sheet")
        ' Saved as a new record, not a draft: a history row, and C_N_Y offered on its page.
        Assert.Equal("1", J78.Data().Value("select count(*) from prm_state_his where mainguid=?", c1))
        Assert.Contains("name=""C_N_Y""", b.GetPage("pprm/chkr_edit.aspx", J78.Q(p) & "&cguid=" & c1))
        Dim sList As String = b.GetPage("pprm/chkr_list.aspx", J78.Q(p))
        Assert.Contains("J08 check export", sList)
        Assert.Contains("J08 check import", sList)
        Assert.Contains(J78.Data().Value("select chkrcd from chkr where gguid=?", c1), b.GetPage("pprm/chkr_detail_top.aspx", J78.Q(p) & "&cguid=" & c1))

        Dim w As String = Confirm(b, p, c1)
        Assert.Contains("chkr_test.aspx?", b.GetPage("pprm/chkr_workflow.aspx", J78.Q(p) & "&cguid=" & c1))
        Assert.Contains("J08 check export", b.GetPage("pprm/chkr_list_test_nw.aspx", J78.Q(p)))
        Dim sNy As String = b.GetPage("pprm/chkr_list_ny.aspx", J78.Q(p))
        Assert.Contains("J08 check import", sNy)
        Assert.DoesNotContain("J08 check export", sNy)

        Dim f As J09Form = ReportForm(b, p, c1)
        Assert.NotNull(f.Value("testresult"))
        f.SetField("testresult", "J08 works").SetField("isok", "Y").Submit(b)
        Assert.Equal("N|J08 works", J78.Data().Value("select state||'|'||(select testresult from chkr_result where wguid=?) from prm_works where gguid=?", w, w))
        Assert.Contains("J08 check export", b.GetPage("pprm/chkr_list_test_n.aspx", J78.Q(p)))

        AddBug(b, p, c1, "J08 export crashes")
        Assert.Contains("J08 export crashes", b.GetPage("pprm/chkr_link_bugr.aspx", J78.Q(p) & "&cguid=" & c1))
    End Sub

    ' The test description goes into the table through the field codec and the workflow page shows it plain.
    <Fact>
    Public Sub TestDescriptionIsStoredEncodedAndShownPlain()
        Dim b As Site = Site.Admin()
        Dim p As String() = J78.NewProject(b, "J08 codec")
        Dim c As String = AddChkr(b, p, "J08 coded", "J08 secret steps")
        Dim d As J78Data = J78.Data()
        Dim sStored As String = d.Value("select chkrtestdesc from chkr where gguid=?", c)
        Assert.NotEqual("J08 secret steps", sStored)
        Assert.Equal("J08 secret steps", d.Decode(sStored))
        Assert.Contains("J08 secret steps", b.GetPage("pprm/chkr_workflow.aspx", J78.Q(p) & "&cguid=" & c))
    End Sub

    ' A report posted from a form whose work state is out of date is refused with the page's message.
    <Fact>
    Public Sub ReportFromAnOutdatedStateIsRefused()
        Dim b As Site = Site.Admin()
        Dim p As String() = J78.NewProject(b, "J08 stale")
        Dim c As String = AddChkr(b, p, "J08 stale check", "s")
        Dim w As String = Confirm(b, p, c)
        Dim fLate As J09Form = ReportForm(b, p, c)
        ReportForm(b, p, c).SetField("testresult", "J08 first").Submit(b)
        Assert.Contains("State changed to", fLate.SetField("testresult", "J08 late").Submit(b))
        Assert.Equal("N", J78.Data().Value("select state from prm_works where gguid=?", w))
    End Sub

    ' Deleting a check record takes its history with it and unlinks the bugs it found.
    <Fact>
    Public Sub DeleteRemovesTheRecordAndUnlinksItsBugs()
        Dim b As Site = Site.Admin()
        Dim p As String() = J78.NewProject(b, "J08 delete")
        Dim c As String = AddChkr(b, p, "J08 doomed", "s")
        AddBug(b, p, c, "J08 orphan bug")
        b.PostPage("pprm/chkr_edit_back.aspx", Site.Form("acttype", "DELETE", "act", "C_DELETE_D", "cguid", c, "state", "N"), J78.Q(p))
        Assert.Equal("0|0|", J78.Data().Value("select (select count(*) from chkr where gguid=?)||'|'||(select count(*) from prm_state_his where mainguid=?)||'|'||chkrguid from bugr where bugroutline='J08 orphan bug'", c, c))
        Assert.DoesNotContain("J08 doomed", b.GetPage("pprm/chkr_list.aspx", J78.Q(p)))
    End Sub
End Class
