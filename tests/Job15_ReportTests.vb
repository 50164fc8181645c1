Imports System.Text.RegularExpressions
Imports Xunit

' Seeds the figures that jobs 9, 10 and 13 leave behind (bugs, task work time, checked daily work), in the site's domain.
Public Class Job15Seed
    Inherits MarshalByRefObject

    Private Sub Exec(ByVal sSQL As String, ByVal ParamArray aValues As Object())
        Dim oCmd As Object = CreateObject("ADODB.Command")
        oCmd.ActiveConnection = seldenix.common.db.ConnectDb()
        oCmd.CommandText = sSQL
        For Each v As Object In aValues
            oCmd.Parameters.Append(oCmd.CreateParameter("", 200, 1, 255, v))
        Next
        oCmd.Execute()
    End Sub

    ' A task of the project with its work time (minutes), one checked daily report line on it, and a bug.
    Public Sub Figures(ByVal sPGuid As String, ByVal sTask As String, ByVal sPhase As String, ByVal sType As String, ByVal iMinutes As Integer, ByVal sDay As String, ByVal iBugWeight As Integer)
        Dim sTGuid As String = "{" & Guid.NewGuid().ToString().ToUpper() & "}", sDGuid As String = "{" & Guid.NewGuid().ToString().ToUpper() & "}"
        Exec("insert into prm_task(gguid,pguid,vguid,name,taskphase,tasktp,worktime,state) values (?,?,'',?,?,?,?,'P')", sTGuid, sPGuid, sTask, sPhase, sType, iMinutes)
        Exec("insert into daily_taskcontent(gguid,pguid,tguid,uguid,inputdate,datestyle,checkstate,worktime) values (?,?,?,'{00000000-0000-0000-0000-000000000001}',?,'DSNORMAL','Y',?)", sDGuid, sPGuid, sTGuid, sDay, iMinutes)
        Exec("insert into daily_workcontent(gguid,tcguid,wcate,worktime,isovertime) values (?,?,?,?,'N')", "{" & Guid.NewGuid().ToString().ToUpper() & "}", sDGuid, sType, iMinutes)
        Exec("insert into bugr(gguid,pguid,vguid,bugroutline,projphase,bugroccurphase,weight,severity,bugrtp,bugrcausestyle) values (?,?,'',?,?,?,?,'SERIOUS','FUNC','CODE')", "{" & Guid.NewGuid().ToString().ToUpper() & "}", sPGuid, sTask, sPhase, sPhase, iBugWeight)
    End Sub

    ' What a pie of one slice with this legend label writes.
    Public Function Pie(ByVal sLabel As String) As String
        Dim w As New IO.StringWriter
        System.Web.HttpContext.Current = New System.Web.HttpContext(New System.Web.Hosting.SimpleWorkerRequest("login.aspx", "", w))
        Dim o As New seldenix.common.vml3dpie
        o.garrVMLData = New Object() {1}
        o.garrVMLLegend = New Object() {sLabel}
        o.VMLDraw3DPie()
        System.Web.HttpContext.Current.Response.Flush()
        Return w.ToString()
    End Function
End Class

' Job 15: the reports and charts, computed from a project's figures and from the research answers entered on cmm_research.
Public Class Job15_ReportTests


    ' The page as text: tags dropped, &nbsp; as "_", white space squeezed.
    Private Shared Function Text(ByVal sHtml As String) As String
        Return Regex.Replace(Regex.Replace(sHtml, "<[^>]*>", " ").Replace("&nbsp;", "_"), "\s+", " ")
    End Function

    <Fact>
    Public Sub ReportsComputeTheProjectFiguresAndDrawThemAsCharts()
        Dim b As Site = Site.Admin()
        b.PostPage("pman/proj_edit.aspx", Site.Form("pname", "J15 Figures", "padmin", Site.AdminGuid, "sadmin", Site.AdminGuid, "tadmin", Site.AdminGuid, "pstatus", "D", "isvalid", "Y", _
            "starttime", "2026-01-01", "endtime", "2026-12-31", "plancontractfee", "0", "planworktimefee", "0", "planprojworktime", "0", "planeventfee", "0", _
            "reqrnotify", "N", "chkrnotify", "N", "bugrnotify", "N", "plannotify", "N", "ptracenotify", "N", "ifcheckworktime", "Y"), "acttype=SUBMIT&act=ADD&submit=Y")
        Dim p As String = Regex.Match(b.Headers, "pguid=(\{[^&]+\})").Groups(1).Value
        Dim s As Job15Seed = CType(Site.Host().InSite(GetType(Job15Seed)), Job15Seed)
        s.Figures(p, "J15 code", "TPCODING", "workcate__DEV", 120, Now.Year & "-03-10", 3)
        s.Figures(p, "J15 test", "PROJPHASE3", "workcate__TEST", 60, Now.Year & "-03-11", 2)

        ' The reports page: ChartPage's bars (bugs, their weight, tasks, task and daily minutes) and the monthly line of checked work.
        Dim sHub As String = b.GetPage("pman/proj_reports.aspx", "lastpcd=" & Uri.EscapeDataString(p))
        For Each v As String In New String() {"2", "5", "180"}
            Assert.Contains("ALT='" & v & "'", sHub)
        Next
        Assert.DoesNotContain("'<TD COLSPAN", sHub)
        Assert.DoesNotContain("BORDER='<", sHub)
        Assert.Matches("(<td align='left'>0</td>.*){2}<td align='left'>3</td>", sHub)
        ' The images that draw the bars are served.
        Dim aImages As MatchCollection = Regex.Matches(sHub, "SRC='\.\./(images/[^']+)'")
        Assert.NotEmpty(aImages)
        For Each m As Match In aImages
            b.GetPage(m.Groups(1).Value)
            Assert.Equal(200, b.Status)
        Next
        ' Effort: hours per phase and task type, the development subtotal, the shares and the two pies.
        Dim sEffort As String = b.PostPage("pman/effort_report.aspx", Site.Form("selProj", p, "selVer", ""))
        Assert.Contains("Type total 2 _ 2 _ 1 _ 3 ", Text(sEffort))
        Assert.Contains("Coding 2 100% 25% 300% ", Text(sEffort))
        Assert.Contains("Coding: 2", sEffort)
        ' A legend label with an apostrophe stays whole in the slice's title and in the legend.
        Dim sPie As String = s.Pie("Users' tests")
        Assert.Contains("title='Users&#39; tests", sPie)
        Assert.Contains(">Users&#39; tests", sPie)
        ' Quality: bug weights by phase, bugs per hour, by severity, and the VML bars.
        Dim sQuality As String = Text(b.PostPage("pman/quality_report.aspx", Site.Form("selProj", p, "selVer", "")))
        Assert.Contains("Coding _ _ _ 3 3 3 100.00% 85.00% 17.65% ", sQuality)
        Assert.Contains("Test 2 1 2.000 ", sQuality)
        Assert.Contains("Serious _ _ 2 3 5 ", sQuality)
        Assert.Contains("J15 Figures Administrator 3 0 ", Text(b.GetPage("pdaily/rpt_total_project_month.aspx", "show=data&txtdate1=" & Now.Year & "-03-01&txtdate2=" & Now.Year & "-03-31")))
    End Sub

    <Fact>
    Public Sub ResearchAnswersAreCheckedRecordedOncePerUserAndCounted()
        Dim b As Site = Site.Admin()
        Dim sForm As String = b.GetPage("pman/cmm_research.aspx")
        Dim a As New ArrayList(New String() {"__VIEWSTATE", Regex.Match(sForm, "id=""__VIEWSTATE"" value=""([^""]*)""").Groups(1).Value, "btnOK", "OK", _
            "manyi", "J15 likes", "bumanyi", "J15 misses", "other", "none", "total", "fine"})
        For i As Integer = 2 To 13
            a.Add("grp" & i) : a.Add("opt" & i & "_" & If(i = 9 Or i = 11, 4, 2))
        Next
        Dim aForm As String() = CType(a.ToArray(GetType(String)), String())
        Assert.Contains("[1. CMM适合我们公司吗]，请选择", b.PostPage("pman/cmm_research.aspx", Site.Form(aForm) & "&grp1="))
        Assert.Contains("提交成功", b.PostPage("pman/cmm_research.aspx", Site.Form(aForm) & "&grp1=opt1_2"))
        Assert.Contains("提交成功", b.PostPage("pman/cmm_research.aspx", Site.Form(aForm) & "&grp1=opt1_3"))
        Dim sReport As String = b.GetPage("pman/cmm_research_report.aspx")
        Assert.Contains("for=""opt1_2"">B=<font color=red>0</font>", sReport)
        Assert.Contains("for=""opt1_3"">C=<font color=red>1</font>", sReport)
        Assert.Contains("for=""opt9_4"">D=<font color=red>1</font>", sReport)
        Assert.Contains("<pre>J15 misses</pre>", sReport)
    End Sub

    <Fact>
    Public Sub DbReportListsTheTablesThenTheColumnsOfTheChosenOnes()
        Dim b As Site = Site.Admin()
        Dim sNone As String = b.PostPage("pman/dbreport.aspx", Site.Form("server", "127.0.0.1", "dbname", "/nonexistent/prm.db", "user", "sa", "pwd", "x", "type", "make"))
        Assert.Contains("Unable to open the database file", sNone)
        Assert.DoesNotContain("Database Report", sNone)
        Dim sTables As String = b.PostPage("pman/dbreport.aspx", Site.Form("server", "127.0.0.1", "dbname", Site.DbFile, "user", "sa", "pwd", "x", "type", "make"))
        Assert.Contains("value='res_book'", sTables)
        Assert.DoesNotContain("sqlite_", sTables)
        Dim sColumns As String = b.PostPage("pman/dbreport.aspx", Site.Form("type", "makeReports", "selectedTables", "cust|res_book"))
        Assert.Contains("2 Of ", sColumns)
        Assert.Contains("<TD>custname</TD><TD>text(0)</TD><TD>YES</TD>", sColumns)
        Assert.Contains("<TD>borrowtimes</TD><TD>integer(0)</TD><TD>YES</TD><TD>0</TD>", sColumns)
    End Sub
End Class
