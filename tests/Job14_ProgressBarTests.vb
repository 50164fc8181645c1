Imports Xunit

' Job 14: progressbar (and its pieces progressbar.2-.5, scheduleProgressbar) draws a project's tasks
' as bars from their dates, progress and state, filtered by user and state.
Public Class Job14_ProgressBarTests

    ' A plan of a directory task over three tasks: one of ADMIN's, one left to all project persons, one done.
    Private Shared Function PlanOf(ByVal b As Site, ByVal sName As String) As String
        Dim p As String = PageForm.AddProject(b, sName)
        Dim tA As String = AddTask(b, p, "", "J14 Phase", "", "2026-03-02", "2026-03-27", "80")
        AddTask(b, p, tA, "J14 Mine", "workcate__DEV", "2026-03-02", "2026-03-13", "40")
        AddTask(b, p, tA, "J14 Anyone", "workcate__DEV", "2026-03-16", "2026-03-20", "16", "")
        AddTask(b, p, tA, "J14 Done", "workcate__TEST", "2026-03-23", "2026-03-27", "8", PlanAdmin, "Y")
        Return p
    End Function

    Private Shared Function Bars(ByVal b As Site, ByVal p As String, ByVal sMore As String) As String
        Return b.GetPage("pprm/progressbar.aspx", "issubmit=Y&viewcolnum=8&uguid=" & PlanAdmin & "&selpguid=" & p & sMore)
    End Function

    <Fact>
    Public Sub PlanIsDrawnForOneUserWithOrWithoutTheTasksLeftToEveryone()
        Dim b As Site = Site.Admin()
        Dim p As String = PlanOf(b, "J14 Bars")
        Dim s As String = Bars(b, p, "")
        ' ADMIN's tasks and the ones left to all project persons, each with its bar under its name:
        ' an open task past its dates at 0 % is behind (red), a done one is gray.
        Assert.Contains("J14 Anyone", s)
        Assert.Matches("spacer_red\.gif' width='\d+' title='[^']*J14 Mine", s)
        Assert.Matches("spacer_gray\.gif' width='\d+' title='[^']*J14 Done", s)
        ' Only the user's own tasks when the box says so.
        s = Bars(b, p, "&chkAllPerson=on")
        Assert.Contains("J14 Mine", s)
        Assert.DoesNotContain("J14 Anyone", s)
    End Sub

    <Fact>
    Public Sub StateAndDateFiltersAndAUserOutsideTheProjectsShowWhatTheyAllow()
        Dim b As Site = Site.Admin()
        Dim p As String = PlanOf(b, "J14 Filters")
        Dim s As String = Bars(b, p, "&taskstate=Y")
        Assert.Contains("J14 Done", s)
        Assert.DoesNotContain("J14 Mine", s)
        s = Bars(b, p, "&chkDate=on&datstartdate=2026-03-16&datfinishdate=2026-03-20")
        Assert.Contains("J14 Anyone", s)
        Assert.DoesNotContain("J14 Done", s)
        Dim sOther As String = CType(Site.Host().InSite(GetType(UserProbe)), UserProbe).AddUser("J14OTHER", "x")
        s = b.GetPage("pprm/progressbar.aspx", "issubmit=Y&uguid=" & sOther & "&selpguid=" & p)
        Assert.Contains(Res("pub_res", "ptMsgNoResult"), s)
        Assert.DoesNotContain("J14 Mine", s)
    End Sub

End Class
