Imports Xunit
Imports System.Collections.Generic
Imports seldenix.common

' Runs in the site's domain: an answer of the daily library that no page asks for.
Public Class J13Daily
    Inherits MarshalByRefObject

    Public Function WorkTypeCanDel(ByVal sType As String) As Integer
        Return CInt(New seldenix.business.daily().WorkTypeCanDel(sType))
    End Function
End Class

' Job 13: daily reports written and checked (drpt_edit, drpt_showtask, drpt_check, drpt_search,
' drpt_checkbydate, drpt_monthrpt, rpt_daily_review), levels, staff and work rates.
Public Class Job13_DailyTests

    ' One day's report of ADMIN on a task, written (action=add) or checked (action=check) on drpt_edit.
    Private Shared Function Report(ByVal b As Site, ByVal p As String, ByVal t As String, ByVal sDay As String, ByVal sAction As String, ByVal sForm As String) As String
        Return b.PostPage("pdaily/drpt_edit.aspx", sForm, "action=" & sAction & "&thedate=" & sDay & "&uguid=" & PlanAdmin & "&pguid=" & p & "&tguid=" & t)
    End Function

    ' The first work type that drpt_edit's list offers for a task.
    Private Shared Function WorkType(ByVal b As Site, ByVal p As String, ByVal t As String) As String
        Return PageForm.Find(Report(b, p, t, "2026-03-02", "add", ""), "name=""wcate1""[^>]*><OPTION value='([^']+)'")
    End Function

    ' ADMIN's row of the staff page, edited and updated with these fields ("teclevel_edit=7", ...).
    Private Shared Function SetAdminStaff(ByVal b As Site, ByVal ParamArray aFields As String()) As String
        Dim s As String = b.GetPage("pdaily/staff_evaluate.aspx")
        s = b.PostPage("pdaily/staff_evaluate.aspx", ServerForm(s, "__EVENTTARGET=" & PageForm.Find(s, "<td>ADMIN</td>[\s\S]*?__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)"">" & Res("pdaily_res", "msEDIT") & "<")))
        Dim sRow As String = PageForm.Find(s, "name=""(staff_datagrid\$ctl\d+)\$teclevel_edit""")
        Dim aChanged As New List(Of String)
        aChanged.Add("__EVENTTARGET=" & PostBackTarget(s, Res("pdaily_res", "ptUpdate")))
        For Each f As String In aFields
            aChanged.Add(sRow & "$" & f)
        Next
        Return b.PostPage("pdaily/staff_evaluate.aspx", ServerForm(s, aChanged.ToArray()))
    End Function

    <Fact>
    Public Sub TwoDaysOfWorkOneCheckedShowInTheDailyAndMonthlyReports()
        Dim b As Site = Site.Admin()
        Dim p As String = PageForm.AddProject(b, "J13 Daily")
        Dim t As String = AddTask(b, p, "", "J13 Coding", "workcate__DEV", "2026-03-02", "2026-03-13", "40")
        Assert.Matches("J13 Coding[\s\S]*drpt_edit\.aspx\?[^']*tguid=" & t & "[^']*&action=add", _
                       b.GetPage("pdaily/drpt_showtask.aspx", "issubmit=Y&txtdatesel=2026-03-02&uguid=" & PlanAdmin & "&curpguid=" & p))
        Report(b, p, t, "2026-03-02", "add", "formact=save&rowcount=1&wcate1=" & WorkType(b, p, t) & "&worktime1=8&workcontent1=J13 day one&progress=20")
        Report(b, p, t, "2026-03-03", "add", "formact=save&rowcount=2&wcate1=workcate__DEV&worktime1=5&workcontent1=J13 day two" & _
               "&wcate2=workcate__TEST&worktime2=1.5&workcontent2=J13 tests&progress=35")
        Assert.Contains("J13 day one", b.PostPage("pdaily/drpt_check.aspx", "action="))
        Report(b, p, t, "2026-03-02", "check", "formact=check&checkmemo=J13 fine")
        Dim s As String = b.GetPage("pdaily/drpt_search.aspx", "txtuguid=" & PlanAdmin & "&txtdate1=2026-03-01&txtdate2=2026-03-31&selpguid=" & p)
        Assert.Matches("J13 day two[\s\S]*Unchecked[\s\S]*J13 day one[\s\S]*Checked", s)
        Assert.DoesNotContain("J13 day one", b.PostPage("pdaily/drpt_check.aspx", "action="))
        ' Checked hours count as done work of the task; the month report counts them and the
        ' unchecked ones apart. (A session's first project page opens the user's first project, whatever
        ' it asks for; the list then shows the one asked for.)
        b.GetPage("pprm/plan_list.aspx", "lastpcd=" & p)
        Assert.Matches("J13 Coding[\s\S]*?8 / 40", b.GetPage("pprm/plan_list.aspx", "lastpcd=" & p))
        s = b.GetPage("pdaily/drpt_monthrpt.aspx", "show=data&seluguid=" & PlanAdmin & "&selpguid=" & p & "&datstartdate=2026-03-01&datfinishdate=2026-03-31")
        Assert.Matches("Development[\s\S]*?" & Res("pdaily_res", "ptNormalWork") & "<B>: 8h", s)
        Assert.Contains("6.5h", s)
    End Sub

    <Fact>
    Public Sub EachWorkRowKeepsItsSubTypeAndCountsForTheMonthReport()
        Dim b As Site = Site.Admin()
        Dim p As String = PageForm.AddProject(b, "J13 Counts")
        Dim t As String = AddTask(b, p, "", "J13 Counted", "workcate__DEV", "2026-03-09", "2026-03-13", "40")
        ' A new row offers its type's sub-types; the page's script holds every type's list for a changed type.
        Dim s As String = Report(b, p, t, "2026-03-09", "add", "")
        Assert.Matches("name=""wsubcate1""[^>]*><OPTION value='workcate_DEV_CODE'", s)
        Assert.Contains("""workcate__TEST"": ""\u003cOPTION value=\u0027workcate_TEST_RUN\u0027\u003eTesting", s)
        Report(b, p, t, "2026-03-09", "add", PageForm.Fields(s, "frmDrpt", "formact=save", "wcate1=workcate__DEV", "wsubcate1=workcate_DEV_CODE", "worktime1=6", _
               "insertvalue1=120", "updatevalue1=30", "deletevalue1=5", "workcontent1=J13 coded", "wcate2=workcate__TEST", "wsubcate2=workcate_TEST_RUN", _
               "worktime2=1", "workcontent2=J13 tested", "progress=30"))
        ' Opened again, both rows show their sub-types and counts; saved unchanged, they stay.
        s = Report(b, p, t, "2026-03-09", "edit", "")
        Assert.Matches("name=""wsubcate1""[^>]*><OPTION value='workcate_DEV_CODE' SELECTED>[\s\S]*value=""120""[\s\S]*value=""30""[\s\S]*value=""5""[\s\S]*" & _
                       "name=""wsubcate2""[^>]*><OPTION value='workcate_TEST_RUN' SELECTED>", s)
        Report(b, p, t, "2026-03-09", "edit", PageForm.Fields(s, "frmDrpt", "formact=save"))
        s = Report(b, p, t, "2026-03-09", "check", "")
        Report(b, p, t, "2026-03-09", "check", PageForm.Fields(s, "frmDrpt", "formact=check"))
        s = b.GetPage("pdaily/drpt_monthrpt.aspx", "show=data&seluguid=" & PlanAdmin & "&selpguid=" & p & "&datstartdate=2026-03-01&datfinishdate=2026-03-31")
        Assert.Matches("Coding</STRONG></TD>\s*<TD noWrap>120</TD>\s*<TD noWrap>30</TD>\s*<TD noWrap>5</TD>\s*<TD noWrap>lines</TD>\s*<TD noWrap>6h</TD>", s)
        Assert.Matches("Development" & Res("pdaily_res", "ptMONTHRPT_TOTAL") & "</STRONG></TD>\s*<TD noWrap>&nbsp;</TD>\s*<TD noWrap>120</TD>\s*<TD noWrap>30</TD>\s*<TD noWrap>5</TD>\s*<TD noWrap>lines</TD>\s*<TD noWrap>6h</TD>", s)
        Assert.Matches("Testing</STRONG></TD>\s*<TD noWrap colSpan = 4>&nbsp;</TD>\s*<TD noWrap>1h</TD>", s)
        Assert.Matches("Test" & Res("pdaily_res", "ptMONTHRPT_TOTAL") & "</STRONG></TD>\s*<TD noWrap>&nbsp;</TD>\s*<TD noWrap colSpan = 4>&nbsp;</TD>\s*<TD noWrap>1h</TD>", s)
    End Sub

    <Fact>
    Public Sub ACheckedReportStaysAsCheckedAndADayCannotPassTheMostHours()
        Dim b As Site = Site.Admin()
        Dim p As String = PageForm.AddProject(b, "J13 Rules")
        Dim t As String = AddTask(b, p, "", "J13 Rule task", "workcate__DEV", "2026-03-02", "2026-03-13", "40")
        Report(b, p, t, "2026-03-04", "add", "formact=save&rowcount=1&wcate1=workcate__DEV&worktime1=6&workcontent1=J13 kept&progress=10")
        Report(b, p, t, "2026-03-04", "check", "formact=check&checkmemo=ok")
        Dim s As String = Report(b, p, t, "2026-03-04", "add", "formact=save&rowcount=1&wcate1=workcate__DEV&worktime1=2&workcontent1=J13 changed&progress=10")
        Assert.Contains(Res("pdaily_res", "msCHECKED"), s)
        Assert.Contains("J13 kept", s)
        ' 20 hours on the 5th plus 5 more on another task of the same day pass daily_maxworktime (24).
        Dim t2 As String = AddTask(b, p, "", "J13 Other task", "workcate__DEV", "2026-03-02", "2026-03-13", "40")
        Report(b, p, t, "2026-03-05", "add", "formact=save&rowcount=1&wcate1=workcate__DEV&worktime1=20&workcontent1=J13 long day&progress=10")
        s = Report(b, p, t2, "2026-03-05", "add", "formact=save&rowcount=1&wcate1=workcate__DEV&worktime1=5&workcontent1=J13 too much&progress=10")
        Assert.Contains(utils.SFormat1(Res("pdaily_res", "msNO_TooMuch_Time"), 24), s)
        Assert.DoesNotContain("J13 too much", b.GetPage("pdaily/drpt_search.aspx", "txtuguid=" & PlanAdmin & "&txtdate1=2026-03-05&txtdate2=2026-03-05&selpguid=" & p))
        ' A checked Saturday counts as weekend work in the month report.
        Report(b, p, t, "2026-03-07", "add", "formact=save&rowcount=1&wcate1=workcate__DEV&worktime1=3&isovertime1=Y&workcontent1=J13 saturday&progress=10")
        Report(b, p, t, "2026-03-07", "check", "formact=check&checkmemo=ok")
        Assert.Contains(Res("pdaily_res", "ptWeekendOT") & "<B>:3h", _
                       b.GetPage("pdaily/drpt_monthrpt.aspx", "show=data&seluguid=" & PlanAdmin & "&selpguid=" & p & "&datstartdate=2026-03-07&datfinishdate=2026-03-07"))
    End Sub

    <Fact>
    Public Sub LevelsAreAddedGivenToStaffAndKeptWhileHeldAndWorkRatesAreSet()
        Dim b As Site = Site.Admin()
        Dim s As String = b.GetPage("pdaily/techlevel_list.aspx")
        Dim sFoot As String = PageForm.Find(s, "name=""([^""]*)\$tllevel_add""")
        s = b.PostPage("pdaily/techlevel_list.aspx", ServerForm(s, "__EVENTTARGET=" & PostBackTarget(s, "\+"), _
                       sFoot & "$tllevel_add=7", sFoot & "$tldesc_add=J13 Senior", sFoot & "$tlbasebonus_add=1000"))
        Assert.Contains("J13 Senior", s)
        ' A level that is there already gets the page's message and no second row, technical and head levels alike.
        For Each k As String() In New String()() {New String() {"techlevel_list", "tl", "7"}, New String() {"headlevel_list", "hl", "9"}}
            For i As Integer = 1 To 2
                s = b.GetPage("pdaily/" & k(0) & ".aspx")
                sFoot = PageForm.Find(s, "name=""([^""]*)\$" & k(1) & "level_add""")
                s = b.PostPage("pdaily/" & k(0) & ".aspx", ServerForm(s, "__EVENTTARGET=" & PostBackTarget(s, "\+"), sFoot & "$" & k(1) & "level_add=" & k(2), sFoot & "$" & k(1) & "desc_add=J13 Twice" & i))
            Next
            Assert.Contains(Res("pdaily_res", k(1) & "level_dup"), s)
            Assert.DoesNotContain("J13 Twice2", s)
        Next
        ' ADMIN gets level 7 on the staff page, which then keeps the level from being deleted.
        Assert.Matches("<td>ADMIN</td><td>Administrator</td><td>[^<]*</td><td[^>]*>7</td>", SetAdminStaff(b, "teclevel_edit=7"))
        s = b.GetPage("pdaily/techlevel_list.aspx")
        s = b.PostPage("pdaily/techlevel_list.aspx", ServerForm(s, "__EVENTTARGET=" & PageForm.Find(s, "J13 Senior[\s\S]*?__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)"">X<")))
        Assert.Contains(Res("pdaily_res", "mslevelDel"), s)
        Assert.Contains("J13 Senior", s)
        ' A work type of the reference data (order 1) is not one that may be deleted.
        Assert.Equal(2, CType(Site.Host().InSite(GetType(J13Daily)), J13Daily).WorkTypeCanDel("workcate__DEV"))
        ' The overtime rate of the default calendar (second work style) changes.
        Assert.Matches("<TD[^>]*>1\.75</TD>", b.GetPage("pdaily/workrate_config.aspx", "saction=mod&lstcalendar=CAL_DEFAULT&memo1=1.75"))
    End Sub

    <Fact>
    Public Sub AMonthIsEvaluatedCheckedByTheManagerConfirmedAndReviewed()
        Dim b As Site = Site.Admin()
        SetAdminStaff(b, "seniormember_edit=" & PlanAdmin)
        ' Seven checked hours of a work type from the report form's list, in April: the period of "05" with months starting on the 1st.
        Dim p As String = PageForm.AddProject(b, "J13 Month")
        Dim t As String = AddTask(b, p, "", "J13 April task", "workcate__DEV", "2026-04-06", "2026-04-10", "40")
        Report(b, p, t, "2026-04-06", "add", "formact=save&rowcount=1&wcate1=" & WorkType(b, p, t) & "&worktime1=7&workcontent1=J13 april&progress=10")
        Report(b, p, t, "2026-04-06", "check", "formact=check&checkmemo=ok")
        Const sMonth As String = "txtYear=2026&sel_mon=05"
        Dim s As String = b.PostPage("pdaily/drpt_montheval.aspx", sMonth & "&sear=search")
        Dim k As String = PageForm.Find(s, "name=""uguid(\d+)"" value=""" & PlanAdmin)
        s = b.PostPage("pdaily/drpt_montheval.aspx", PageForm.Fields(s, "frmEval", "submi=submit", "amount" & k & "=8", "quality" & k & "=9", "difficulty" & k & "=7", _
                       "activity" & k & "=8", "discipline" & k & "=8", "coordination" & k & "=8", "responsibility" & k & "=9"))
        ' Not a manager: (4 quality + difficulty + 2 responsibility + activity + discipline + cooperation + amount) / 10.
        Assert.Contains("<td>9.3&nbsp;</td>", s)
        ' Confirming waits for the manager's check.
        Dim sConfirm As String = b.PostPage("pdaily/drpt_monthconfirm.aspx", sMonth & "&sear=search")
        k = PageForm.Find(sConfirm, "name=uguid(\d+) id=uguid\d+ value='" & PlanAdmin)
        b.PostPage("pdaily/drpt_monthconfirm.aspx", PageForm.Fields(sConfirm, "frmConfirm", "submi=submit", "checkbox" & k & "=Y"), PageForm.Find(sConfirm, "drpt_monthconfirm\.aspx\?(i=\d+)"))
        ' The review lists the user without the score until the manager has checked it.
        Dim sReview As String = b.PostPage("pdaily/drpt_monthreview.aspx", sMonth & "&sear=search")
        Assert.Contains("Administrator", sReview)
        Assert.DoesNotMatch("Administrator[\s\S]*?9\.3", sReview)
        s = b.PostPage("pdaily/drpt_monthcheck_gm.aspx", sMonth & "&sear=search")
        k = PageForm.Find(s, "name=uguid(\d+) id=uguid\d+ value='" & PlanAdmin)
        b.PostPage("pdaily/drpt_monthcheck_gm.aspx", PageForm.Fields(s, "frmCheck", "submi=submit", "gmcheckbox" & k & "=Y"), PageForm.Find(s, "drpt_monthcheck_gm\.aspx\?(i=\d+)"))
        sConfirm = b.PostPage("pdaily/drpt_monthconfirm.aspx", sMonth & "&sear=search")
        b.PostPage("pdaily/drpt_monthconfirm.aspx", PageForm.Fields(sConfirm, "frmConfirm", "submi=submit", "checkbox" & k & "=Y"), PageForm.Find(sConfirm, "drpt_monthconfirm\.aspx\?(i=\d+)"))
        Assert.Matches("Administrator[\s\S]*?9\.3", b.PostPage("pdaily/drpt_monthreview.aspx", sMonth & "&sear=search"))
        s = b.PostPage("pdaily/rpt_mreview_person.aspx", "sear=search&txtStartYear=2026&sel_monStart=05&txtEndYear=2026&sel_monEnd=05")
        Assert.Matches("Administrator[\s\S]*?9\.3", s)
        ' The evaluation's normal hours are April's seven.
        Assert.Matches("Administrator</A></td>\s*<td[^>]*>[^<]*</td>\s*<td align=""right"">7\.0</td>", s)
    End Sub

End Class
