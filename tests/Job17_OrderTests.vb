Imports System.Text.RegularExpressions
Imports Xunit

' Job 17: project orders kept through porder_edit, listed, shown per project and reported with their sums;
' porder_worktime reckons an order's work time from the project's checked daily reports.
Public Class Job17_OrderTests


    ' A project through proj_edit (job 5) with two days of checked daily work on it (job 13's figures: 120 and 60 minutes).
    Private Shared Function AddProject(ByVal b As Site, ByVal sName As String) As String
        b.PostPage("pman/proj_edit.aspx", Site.Form("pname", sName, "padmin", Site.AdminGuid, "sadmin", Site.AdminGuid, "tadmin", Site.AdminGuid, "pstatus", "D", "isvalid", "Y", _
            "starttime", "2026-01-01", "endtime", "2026-12-31", "plancontractfee", "0", "planworktimefee", "0", "planprojworktime", "0", "planeventfee", "0", _
            "reqrnotify", "N", "chkrnotify", "N", "bugrnotify", "N", "plannotify", "N", "ptracenotify", "N", "ifcheckworktime", "Y"), "acttype=SUBMIT&act=ADD&submit=Y")
        ' The new project's guid, braces included, comes from the pguid in the redirect.
        Dim p As String = Regex.Match(b.Headers, "pguid=(\{[^&]+\})").Groups(1).Value
        Dim s As Job15Seed = CType(Site.Host().InSite(GetType(Job15Seed)), Job15Seed)
        ' The two reports are dated 10 and 20 March: 120 + 60 = 180 minutes. The worktime page
        ' gives this as 3 hours for the whole project, and 2 for a span that holds only 10 March.
        s.Figures(p, sName & " code", "TPCODING", "workcate__DEV", 120, "2026-03-10", 1)
        s.Figures(p, sName & " test", "TPCODING", "workcate__TEST", 60, "2026-03-20", 1)
        Return p
    End Function

    Private Shared Function WorkTime(ByVal b As Site, ByVal p As String, ByVal sType As String, ByVal sFrom As String, ByVal sTo As String) As String
        ' The page answers with a script that sets the field named by durname. Its first .value =
        ' '…' literal is the figure, and the function returns empty when no such line is written.
        Dim s As String = b.PostPage("pman/porder_worktime.aspx", Site.Form("formname", "frmporderadd", "durname", "developworktime", "caltype", sType, "pguid", p, "vguid", "", "datefrom", sFrom, "dateto", sTo))
        Return Regex.Match(s, "\.value = '([^']*)'").Groups(1).Value
    End Function

    Private Shared Function AddOrder(ByVal b As Site, ByVal p As String, ByVal sName As String, ByVal sHours As String, ByVal sDevHours As String) As String
        ' Every order costs 100 and is dated 25 March; only the name, order hours and develop
        ' hours vary. Two orders therefore sum to a fee of 200.
        b.PostPage("pman/porder_edit.aspx", Site.Form("orderdate", "2026-03-25", "ordercd", "", "chk_ordercd", "Y", "ordername", sName, "pguid", p, "vguid", "", _
            "orderfee", "100", "contactman", "Ann", "masterman", "Bob", "orderworktime", sHours, "developworktime", sDevHours, "state", "N", "ordertype", "DEV", _
            "calculatetype", "P", "orderstartdate", "2026-03-01", "orderenddate", "2026-03-31", "ordermemo", "m"), "acttype=SUBMIT&act=ADD&submit=Y&pguid=&fguid=")
        ' Returned as a ready query part: fguid= plus the escaped guid from the redirect.
        Return "fguid=" & Uri.EscapeDataString(Regex.Match(b.Headers, "fguid=(\{[^&]+\})").Groups(1).Value)
    End Function

    <Fact>
    Public Sub TwoOrdersWithWorkTimeAreListedShownAndSummed()
        Dim b As Site = Site.Admin()
        Dim p As String = AddProject(b, "J17 Works")
        ' Type P with no dates gives the whole project's 180 minutes as 3.
        Dim sDev As String = WorkTime(b, p, "P", "", "")
        Assert.Equal("3", sDev)
        ' The first order takes the reckoned 3 develop hours and the second takes 2. The report
        ' sums 8 + 4 = 12 order hours and 3 + 2 = 5 develop hours.
        Dim q As String = AddOrder(b, p, "J17 first", "8", sDev)
        AddOrder(b, p, "J17 second", "4", "2")
        Assert.Contains("J17 first", b.GetPage("pman/porder_edit.aspx", "act=view&acttype=view&" & q))
        Dim sList As String = b.GetPage("pman/porder_list.aspx", "kwd=J17")
        Assert.Contains("J17 first", sList)
        Assert.Contains("J17 second", sList)
        ' porder_view lists the orders of the one project named by pguid.
        Assert.Contains("J17 second", b.GetPage("pman/porder_view.aspx", "pguid=" & Uri.EscapeDataString(p)))
        ' Tags and whitespace both become spaces, so the totals can be matched as one line of
        ' text.
        Dim sReport As String = Regex.Replace(b.GetPage("pman/porder_report.aspx", "kwd=J17"), "<[^>]*>|\s+", " ")
        Assert.Contains("J17 Works", sReport)
        Assert.Matches("Project order fee: \$200 &nbsp; Project order worktime: 12 &nbsp; Project develop worktime: 5 ", sReport)
    End Sub

    <Fact>
    Public Sub WorkTimeIsReckonedOverTheChosenDaysOrNotAtAll()
        Dim b As Site = Site.Admin()
        Dim p As String = AddProject(b, "J17 Span")
        ' Each type the order form lists gives its figure: the project's checked hours, the version's (none chosen: all), the chosen days', none.
        Dim a As New ArrayList
        ' The option values are read from the calculatetype select of the add form, so the
        ' asserted string follows the form's own types in the form's order.
        For Each m As Match In Regex.Matches(Regex.Match(b.GetPage("pman/porder_edit.aspx", "acttype=SUBMIT&act=ADD"), "name=['""]?calculatetype[\s\S]*?</select>").Value, "value=['""]?(\w+)")
            ' Each type is asked over 1 to 15 March. P ignores the span (3). V with no version
            ' counts all (3). D counts only 10 March's 120 minutes (2). N gives 0.
            a.Add(m.Groups(1).Value & "=" & WorkTime(b, p, m.Groups(1).Value, "2026-03-01", "2026-03-15"))
        Next
        ' This fails if the form gains, drops or reorders a type.
        Assert.Equal("P=3 V=3 D=2 N=0", String.Join(" ", a.ToArray()))
        ' Neither a visitor who is not signed in nor a plain user without order rights gets the figure.
        Assert.Equal("", WorkTime(New Site, p, "P", "", ""))
        Dim sGuid As String = Nothing
        Dim u As Site = UserProbe.SignIn("J17USER", "pw17", sGuid)
        Assert.Equal("", WorkTime(u, p, "P", "", ""))
        UserProbe.SignOut(u)
    End Sub

    <Fact>
    Public Sub ADeletedOrderLeavesTheReportAndItsPageSaysSo()
        Dim b As Site = Site.Admin()
        Dim p As String = AddProject(b, "J17 Gone")
        Dim q As String = AddOrder(b, p, "J17 dropped", "1", "1")
        ' The page's delete link, followed by a user who may only view orders, leaves the order.
        Dim sGuid As String = Nothing
        Dim u As Site = UserProbe.SignIn("J17VIEW", "pw17", sGuid)
        ' The user is given only sys_order_view, with an empty pguid, written straight into
        ' sys_permission.
        CType(Site.Host().InSite(GetType(Job20Raw)), Job20Raw).Sql("insert into sys_permission(uguid,pguid,funcid) values('" & sGuid & "','','sys_order_view')")
        ' The delete link followed by this viewer leaves the order in the report.
        u.GetPage("pman/porder_edit.aspx", "act=DELETE&acttype=DELETE&" & q)
        UserProbe.SignOut(u)
        Assert.Contains("J17 dropped", b.GetPage("pman/porder_report.aspx", "kwd=J17"))
        ' The admin's delete removes the order, and the view page then reports it missing.
        b.GetPage("pman/porder_edit.aspx", "act=DELETE&acttype=DELETE&" & q)
        Assert.DoesNotContain("J17 dropped", b.GetPage("pman/porder_report.aspx", "kwd=J17"))
        Assert.Contains("No such record.", b.GetPage("pman/porder_edit.aspx", "act=view&acttype=view&" & q))
    End Sub
End Class
