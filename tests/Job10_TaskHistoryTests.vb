Imports System.Text.RegularExpressions
Imports System.Web
Imports Xunit

' Job 10: tasks and task history.
Public Class Job10_TaskHistoryTests
    Inherits J09Steps

    ' A task of 40 hours for ADMIN added on the plan form (dates in 2031, kept apart from other tests' tasks); returns its guid.
    Private Shared Function NewTask(ByVal b As Site, ByVal p As String(), ByVal sName As String, ByVal sBegin As String, ByVal sEnd As String) As String
        ' The task is added to project p(0) under version p(1), in state P, with ADMIN as both
        ' worker and checker.
        Form(b, "pprm/plan_add.aspx", "act=add&pguid=" & Q(p(0)), "frmplan").SetField("txt_name", sName) _
            .SetField("sel_tasktp", "workcate__DEV").SetField("sel_ver", p(1)).SetField("sel_state", "P") _
            .SetField("sel_user_wk", Admin).SetField("sel_user_cn", Admin).SetField("txtdtbegin", sBegin) _
            .SetField("txtdtend", sEnd).SetField("txt_dur", "40").Submit(b)
        ' The new task's guid is taken from the response headers: the text after "tiid=" up to the
        ' next "&" or whitespace.
        Return Find(b.Headers, "tiid=([^&\s]+)")
    End Function

    ''' <summary>
    ''' Edits the task through plan_edit, setting its progress, the hours worked and a history memo;
    ''' each call adds one report.
    ''' </summary>
    Private Shared Sub Report(ByVal b As Site, ByVal p As String(), ByVal sTask As String, ByVal sProgress As String, ByVal sHours As String, ByVal sMemo As String)
        Form(b, "pprm/plan_edit.aspx", "act=edit&tiid=" & Q(sTask) & "&pguid=" & Q(p(0)), "frmplan") _
            .SetField("txt_progress", sProgress).SetField("new_worktime", sHours).SetField("ta_historymemo", sMemo).Submit(b)
    End Sub

    <Fact>
    Public Sub TaskReportedTwiceShowsInProgressHistoryAndOverload()
        ' The task runs Monday 2031-03-03 to Thursday 2031-03-06 with 40 planned hours.
        Dim b As Site = Site.Admin()
        Dim p As String() = NewProject(b, "J10 tasks", "V1.0", "")
        Dim sTask As String = NewTask(b, p, "Build parser", "2031-03-03", "2031-03-06")
        ' Reports must run in this order; the progress and hours asserted below are those of the
        ' second report.
        Report(b, p, sTask, "30", "4", "first report")
        Report(b, p, sTask, "60", "9", "second report")

        ' 9 of 40 planned hours used.
        Dim sProcess As String = b.GetPage("pprm/task_process.aspx", "tiid=" & Q(sTask))
        Assert.Contains("Task progress: 60%", sProcess)
        ' 22.5% is 9 / 40, so the page uses the second report's 9 hours; adding the reports (4 + 9
        ' = 13) would give 32.5%.
        Assert.Contains("22.5%", sProcess)
        Dim sHistory As String = b.GetPage("pprm/prm_task_history.aspx", "tiid=" & Q(sTask))
        ' The add and the two reports make three history records.
        Assert.Contains("3 records", sHistory)
        Assert.Contains("second report", sHistory)
        ' The report is limited to this project, and chkNotShowNoChange is emptied so that filter
        ' stays off.
        Dim sReport As String = Form(b, "pprm/prm_task_history_report.aspx", "", "frmSearch").SetField("selpguid", p(0)) _
            .SetField("chkNotShowNoChange", "").SetField("viewcolnum", "7").Submit(b)
        ' (.|\n)* spans line breaks, so the task's name only has to come somewhere before a cell
        ' that holds the 40 planned hours.
        Assert.Matches("Build parser(.|\n)*>40<", sReport)

        ' 40 hours over four working days is 10 a day, over the 8 of a day: shown as overload.
        Dim sLoad As String = Form(b, "pprm/prm_task_overload.aspx", "", "frmOverload").SetField("uguid", Admin) _
            .SetField("txtdtstart", "2031-03-03").SetField("txtdtend", "2031-03-09").SetField("ShowOverload", "TABLE").Submit(b)
        ' The first day's 10 hours are drawn in red.
        Assert.Matches("2031-03-03</SPAN></td><td align=right><font color=""#ee0000"">10<", sLoad)
        ' 2031-03-08 is a Saturday: it is wrapped in italics and has 0 hours in black.
        Assert.Matches("2031-03-08</font></i></SPAN></td><td align=right><font color=""black"">0<", sLoad)
    End Sub

    ' A bug's retest added to the task from its work page counts as work in progress there.
    <Fact>
    Public Sub BugAddedAsWorkOfTheTaskIsListedOnItsWorkPages()
        Dim b As Site = Site.Admin()
        Dim p As String() = NewProject(b, "J10 works", "V1.0", "")
        ' The dates are in April 2031, apart from the first test's March task.
        Dim sTask As String = NewTask(b, p, "Fix release", "2031-04-07", "2031-04-10")
        Dim sBug As String = NewBug(b, p(1), "Parser loops", "On empty input")
        ' While the task is open, the bug list for retests (.tp=BUGRT) offers the toWk action.
        Assert.Contains("doaction('toWk')", b.GetPage("pprm/task_bugrlist.aspx", "tiid=" & Q(sTask) & "&.tp=BUGRT"))
        ' bugrlist is a comma-ended list of bug guids; here it holds the one new bug.
        Form(b, "pprm/task_bugrlist.aspx", "tiid=" & Q(sTask) & "&.tp=BUGRT", "form_Data").SetField("act", "toWk").SetField("bugrlist", sBug & ",").Submit(b)
        ' After the first cell, the task's work row must read 1, 0, 1.
        Assert.Matches("<td>[^<]*</td><td>1</td><td>0</td><td>1</td>", b.GetPage("pprm/task_view_work.aspx", "tiid=" & Q(sTask)))
        Assert.Contains("Parser loops", b.GetPage("pprm/task_bugrdetail.aspx", "tiid=" & Q(sTask) & "&.tp=BUGRT"))
        ' These pages are checked only for a full page (ending in </html>) and status 200, not for
        ' their content.
        For Each sPage As String In New String() {"task_reqrlist", "task_reqrdetail", "task_chkrlist", "task_chkrdetail", "task_drptlist"}
            Assert.Contains("</html>", b.GetPage("pprm/" & sPage & ".aspx", "tiid=" & Q(sTask)))
            Assert.Equal(200, b.Status)
        Next
        ' A finished task takes no more work.
        Form(b, "pprm/plan_edit.aspx", "act=edit&tiid=" & Q(sTask) & "&pguid=" & Q(p(0)), "frmplan").SetField("sel_state", "Y").Submit(b)
        ' State Y finishes the task, and the same list then no longer offers toWk.
        Assert.DoesNotContain("doaction('toWk')", b.GetPage("pprm/task_bugrlist.aspx", "tiid=" & Q(sTask) & "&.tp=BUGRT"))
    End Sub

    ' A mistyped date on the overload form falls back to the current week.
    <Fact>
    Public Sub OverloadWithMistypedDateShowsTheCurrentWeek()
        Dim b As Site = Site.Admin()
        ' 2031-02-30 is not a real date.
        Dim sLoad As String = Form(b, "pprm/prm_task_overload.aspx", "", "frmOverload").SetField("uguid", Admin) _
            .SetField("txtdtstart", "2031-02-30").SetField("txtdtend", "2031-03-09").SetField("ShowOverload", "TABLE").Submit(b)
        ' Steps back to this week's Monday: DayOfWeek is 0 for Sunday, so Sunday goes back (0 + 6)
        ' Mod 7 = 6 days, Wednesday (3) goes back 2, and Monday goes back 0.
        Dim dMonday As Date = Today.AddDays(-((CInt(Today.DayOfWeek) + 6) Mod 7))
        Assert.Contains(">" & dMonday.ToString("yyyy-MM-dd") & "<", sLoad)
        ' The end date typed on the form is dropped along with the bad start date.
        Assert.DoesNotContain("2031-03-09", sLoad)
    End Sub

End Class
