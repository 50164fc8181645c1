Imports Xunit
Imports seldenix.common

' Resource texts as the site's database holds them.
Public Class ResProbe
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Reads the res_1250 column for one group and code, with both values passed through
    ''' utils.SqlEncode. The class derives from MarshalByRefObject so that it can be called through
    ''' a proxy across application domains; PlanPages.Res gets it from Site.Host().InSite.
    ''' </summary>
    Public Function Res(ByVal sGroup As String, ByVal sCode As String) As String
        Dim rst As Object = Nothing
        db.OpenDbRst("", "select res_1250 from sys_resource where resgroup=" & utils.SqlEncode(sGroup) & " and rescode=" & utils.SqlEncode(sCode), rst, False)
        Return rst("res_1250").Value & ""
    End Function
End Class

' What the plan, daily-report and progress-bar tests share: plan tasks added through plan_add, the
' event target of a server-control link, a resource text.
Public Module PlanPages
    ''' <summary>
    ''' This guid is used as manager, worker and checker of every task that AddTask adds, unless a
    ''' worker is passed.
    ''' </summary>
    Public Const PlanAdmin As String = "{00000000-0000-0000-0000-000000000001}"

    ' A task added through plan_add (under sParent, or at the top when it is ""); sType "" makes a
    ' directory task, sWorker "" leaves it to all project persons. Gives its guid.
    Public Function AddTask(ByVal b As Site, ByVal p As String, ByVal sParent As String, ByVal sName As String, ByVal sType As String, _
                            ByVal sFrom As String, ByVal sTo As String, ByVal sHours As String, _
                            Optional ByVal sWorker As String = PlanAdmin, Optional ByVal sState As String = "P") As String
        ' The values are joined into the body as they are, so they must hold no "&" or "=". Every
        ' task is traced (chkTrace=Y) in phase TPCODING on the default calendar, with "plan" as
        ' its history memo.
        b.PostPage("pprm/plan_add.aspx", "pguid=" & p & "&sltTGuid=" & sParent & "&optNodeType=son&txt_name=" & sName & "&sel_tasktp=" & sType & _
                   "&sel_ver=&sel_taskphase=TPCODING&sel_state=" & sState & "&sel_user_ms=" & PlanAdmin & "&sel_user_wk=" & sWorker & "&sel_user_cn=" & PlanAdmin & _
                   "&sel_caltype=CAL_DEFAULT&txtdtbegin=" & sFrom & "&txtdtend=" & sTo & "&txt_dur=" & sHours & _
                   "&chkTrace=Y&sel_priority=NORMAL&sel_severity=AVERAGE&ta_memo=&ta_historymemo=plan", "act=add&upd=1&pguid=" & p)
        ' Unlike the Job 10 helper, this pattern only accepts a guid in braces.
        Return PageForm.Find(b.Headers, "tiid=(\{[^}&]*\})")
    End Function

    ' The control a server-control link (__doPostBack) with this text posts back for.
    Public Function PostBackTarget(ByVal sHtml As String, ByVal sText As String) As String
        ' The link's text must follow its closing quote and ">" directly, and its argument must be
        ' empty. For example, `__doPostBack(&#39;btnDel&#39;,&#39;&#39;)">Delete<` gives btnDel
        ' for the text Delete.
        Return PageForm.Find(sHtml, "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)"">" & sText & "<")
    End Function

    ' A server-control form (rendered without a name) as a browser posts it back.
    Public Function ServerForm(ByVal sHtml As String, ParamArray aChanged As String()) As String
        ' Server forms are rendered as `<form method="post"` with no name. Naming the form
        ' "server" lets PageForm.Fields pick it out by name; aChanged is handed on unchanged.
        Return PageForm.Fields(sHtml.Replace("<form method=""post""", "<form name=""server"" method=""post"""), "server", aChanged)
    End Function

    Public Function Res(ByVal sGroup As String, ByVal sCode As String) As String
        Dim s As String = CType(Site.Host().InSite(GetType(ResProbe)), ResProbe).Res(sGroup, sCode)
        ' An empty text would make every later Assert.Contains on it pass, so a missing resource
        ' has to fail here.
        Assert.NotEqual("", s)
        Return s
    End Function
End Module

' Job 11: plans (plan_add, plan_edit_batch, plan_list, plan_detail, plan_import, plan_add_batch) and
' 003's excelplan.
Public Class Job11_PlanTests

    <Fact>
    Public Sub PlanOfThreeTasksWithOneParentIsEditedInABatchAndListed()
        Dim b As Site = Site.Admin()
        Dim p As String = PageForm.AddProject(b, "J11 Plan")
        ' sType "" makes J11 Phase a directory task; the two tasks below are its children.
        Dim tA As String = AddTask(b, p, "", "J11 Phase", "", "2026-03-02", "2026-03-13", "80")
        Dim tB As String = AddTask(b, p, tA, "J11 Build", "workcate__DEV", "2026-03-02", "2026-03-13", "60")
        ' The check task covers only the second week, 03-09 to 03-13.
        Dim tC As String = AddTask(b, p, tA, "J11 Check", "workcate__TEST", "2026-03-09", "2026-03-13", "20")
        ' The batch form's first view, opened from the plan list, lists the child tasks; its "all tasks" choice is the one the page reads.
        Dim sFirst As String = b.GetPage("pprm/plan_edit_batch.aspx", PageForm.Find(b.GetPage("pprm/plan_list.aspx", "lastpcd=" & p), "href=""plan_edit_batch\.aspx\?([^""]*)""").Replace("&amp;", "&"))
        Assert.Contains("J11 Check", sFirst)
        ' Takes the value of the first option of the sltTGuid list, which is the "all tasks"
        ' choice.
        Dim sAll As String = PageForm.Find(sFirst, "name=""sltTGuid""[^>]*>\s*<option value=['""]?([^'"">]*)")
        Assert.Contains("J11 Check", b.PostPage("pprm/plan_edit_batch.aspx", "sltTGuid=" & sAll, "lastpcd=" & p))
        ' The batch form posts its rows behind one empty row; the build task gets a new name, a later
        ' end, 50 % and 100 h.
        Dim s As String = b.PostPage("pprm/plan_edit_batch.aspx", "issubmit=Y&sltTGuid=all&gguid=&gguid=" & tB & "&task_name=&task_name=J11 Build2" & _
            "&version=&version=&taskphase=&taskphase=TPCODING&tasktype=&tasktype=workcate__DEV&txtdtbegin=&txtdtbegin=2026-03-02" & _
            "&txtdtend=&txtdtend=2026-03-27&progress=&progress=50&pduration=&pduration=100&old_worktime=&old_worktime=0" & _
            "&new_worktime=&new_worktime=0&state=&state=P&testuguid=&testuguid=" & PlanAdmin, "lastpcd=" & p)
        ' TotalUpdateTask filled in with 1: one task was updated.
        Assert.Contains(utils.SFormat1(Res("plan_res", "TotalUpdateTask"), 1), s)
        Dim sList As String = b.GetPage("pprm/plan_list.aspx", "lastpcd=" & p)
        Assert.Contains("J11 Build2", sList)
        Assert.Contains("J11 Check", sList)
        ' The directory task spans its children's dates: it now ends with the build task.
        Assert.Matches("J11 Phase[\s\S]*?26-03-02[\s\S]*?26-03-27[\s\S]*?J11 Build2", sList)
        ' The detail page of the check task also shows its parent, the phase.
        Assert.Contains("J11 Phase", b.GetPage("pprm/plan_detail.aspx", "pguid=" & p & "&tiid=" & tC))
        ' The detail page's delete, followed by a plain user, leaves the task.
        Dim sGuid As String = Nothing
        ' sGuid is passed ByRef to SignIn; the test does not use it.
        Dim u As Site = UserProbe.SignIn("J11USER", "pw11", sGuid)
        u.GetPage("pprm/plan_detail.aspx", "act=del&pguid=" & p & "&tiid=" & tC)
        UserProbe.SignOut(u)
        Assert.Contains("J11 Check", b.GetPage("pprm/plan_list.aspx", "lastpcd=" & p))
        ' The progress bar for the project lists the renamed build task.
        Assert.Contains("J11 Build2", b.GetPage("pprm/progressbar.aspx", "issubmit=Y&selpguid=" & p))
        ' Rows of a second project's tasks posted to this project's batch form leave those tasks as they were.
        Dim p2 As String = PageForm.AddProject(b, "J11 Other")
        Dim tD As String = AddTask(b, p2, "", "J11 Other dir", "", "2026-03-02", "2026-03-13", "8")
        Dim tE As String = AddTask(b, p2, tD, "J11 Other task", "workcate__DEV", "2026-03-02", "2026-03-13", "8")
        ' Directory rows use the DIR_ prefix on their field names. The rows hold p2's tasks but
        ' are posted to project p's form (lastpcd=p).
        b.PostPage("pprm/plan_edit_batch.aspx", "issubmit=Y&sltTGuid=all&DIR_gguid=&DIR_gguid=" & tD & "&DIR_task_name=&DIR_task_name=J11 Dir2&DIR_version=&DIR_version=" & _
            "&DIR_taskphase=&DIR_taskphase=TPCODING&DIR_state=&DIR_state=P&DIR_testuguid=&DIR_testuguid=" & PlanAdmin & "&gguid=&gguid=" & tE & "&task_name=&task_name=J11 Task2" & _
            "&version=&version=&taskphase=&taskphase=TPCODING&tasktype=&tasktype=workcate__DEV&txtdtbegin=&txtdtbegin=2026-03-02" & _
            "&txtdtend=&txtdtend=2026-03-27&progress=&progress=50&pduration=&pduration=100&old_worktime=&old_worktime=0" & _
            "&new_worktime=&new_worktime=0&state=&state=P&testuguid=&testuguid=" & PlanAdmin, "lastpcd=" & p)
        sList = b.GetPage("pprm/plan_list.aspx", "lastpcd=" & p2)
        Assert.Contains("J11 Other task", sList)
        ' p2 still shows its task under its old name, and no directory named J11 Dir2.
        Assert.DoesNotContain("J11 Dir2", sList)
    End Sub

    <Fact>
    Public Sub ExcelPlanRefusesAWrongPasswordAndSavesRowsWithTheRightOne()
        Dim b As Site = Site.Admin()
        Dim p As String = PageForm.AddProject(b, "J11 Excel")
        ' {PWD} in the request is filled in by each post below. The one plan row has no guid, so
        ' it asks for a new task.
        Dim x As String = "<request ucd=""ADMIN"" pwd=""{PWD}"" lang=""res_1250"" action=""excelplan_save"" projguid=""" & p & """ selstate="""" planchangereason=""xls"">" & _
            "<oldplanlist/><planlist><plan gguid="""" level=""1"" starttime=""2026-05-04"" endtime=""2026-05-08"" worktime=""16"" progress=""0"" taskmemo="""" " & _
            "taskname=""J11 From excel"" testuguid=""" & PlanAdmin & """ masteruguid=""" & PlanAdmin & """ checkuguid=""" & PlanAdmin & """ state=""N"" iftrace=""Y"" " & _
            "vguid="""" taskphase=""TPCODING"" tasktp=""workcate__DEV"" caltype="""" priority=""NORMAL"" severity=""AVERAGE"" isdirectory=""N"" ifupdate=""Y""/></planlist></request>"
        ' Nothing is saved after a wrong password, as the next line checks.
        Assert.Contains("type=""LoginError""", b.PostPage("pprm/excelplan.aspx", x.Replace("{PWD}", "wrong")))
        Assert.DoesNotContain("J11 From excel", b.GetPage("pprm/plan_list.aspx", "lastpcd=" & p))
        ' The refused call signs its browser in as no one.
        Dim o As New Site
        ' A fresh browser that has only opened the login page.
        o.GetPage("login.aspx")
        Site.PassLicence()
        Assert.Contains("type=""LoginError""", o.PostPage("pprm/excelplan.aspx", x.Replace("{PWD}", "wrong")))
        o.GetPage("pprm/plan_list.aspx", "lastpcd=" & p)
        ' After the refused call, the plan list sends this browser to the login page.
        Assert.Contains("Location: /prm/login.aspx", o.Headers)
        ' The same request with the right password is saved, and the task shows in the plan list.
        Assert.Contains("type=""UpdateSuccess""", b.PostPage("pprm/excelplan.aspx", x.Replace("{PWD}", "admin")))
        Assert.Contains("J11 From excel", b.GetPage("pprm/plan_list.aspx", "lastpcd=" & p))
    End Sub

    <Fact>
    Public Sub ExcelSavesKeepToTheCallersProjectAndRights()
        Dim b As Site = Site.Admin()
        Dim p As String = PageForm.AddProject(b, "J11 Excel rights")
        ' Requests, test cases and defects are saved by whoever may add them in the project, and by no plain user.
        CType(Site.Host().InSite(GetType(UserProbe)), UserProbe).AddUser("J11XLS", "pw11")
        ' Each pair gives the element name and the attribute prefix for one kind of row:
        ' request/reqr, testcase/chkr and defect/bugr.
        For Each a As String() In New String()() {New String() {"request", "reqr"}, New String() {"testcase", "chkr"}, New String() {"defect", "bugr"}}
            ' For example, the pair "defect" and "bugr" gives action "defect_save" and a row
            ' `<defect bugrcd="" bugrtp="" bugroutline="J11 row" .../>` inside `<defect_list>`.
            Dim x As String = "<request ucd=""{UCD}"" lang=""res_1250"" action=""" & a(0) & "_save"" projguid=""" & p & """><" & a(0) & "_list><" & a(0) & " " & a(1) & "cd="""" " & a(1) & "tp="""" " & _
                a(1) & "outline=""J11 row"" projphase=""TPCODING"" priority=""NORMAL"" severity=""AVERAGE"" version="""" module="""" reqrenv="""" testenv="""" softenv="""" hardenv="""" testlanguage="""" " & _
                "reappear="""" willdate="""" reqrdesigndesc="""" reqrexpectation="""" chkrtestdesc="""" chkrexpectation="""" bugrdesc=""""/></" & a(0) & "_list></request>"
            ' One Replace fills in both attributes: {UCD} becomes `J11XLS" pwd="pw11`. The plain
            ' user's save is refused with SaveError.
            Assert.Contains("type=""SaveError""", b.PostPage("pprm/excelplan.aspx", x.Replace("{UCD}", "J11XLS"" pwd=""pw11")))
            ' The same row sent as ADMIN is saved.
            Assert.Contains("type=""UpdateSuccess""", b.PostPage("pprm/excelplan.aspx", x.Replace("{UCD}", "ADMIN"" pwd=""admin")))
        Next
        ' An old plan list that holds another project's tasks neither deletes nor changes them.
        Dim p2 As String = PageForm.AddProject(b, "J11 Excel other")
        Dim tA As String = AddTask(b, p2, "", "J11 Other kept", "workcate__DEV", "2026-05-04", "2026-05-08", "16")
        Dim tB As String = AddTask(b, p2, "", "J11 Other named", "workcate__DEV", "2026-05-04", "2026-05-08", "16")
        ' The request names project p. Its old list holds both of p2's tasks, and its new list
        ' holds only tB, renamed.
        Assert.Contains("type=""UpdateSuccess""", b.PostPage("pprm/excelplan.aspx", "<request ucd=""ADMIN"" pwd=""admin"" lang=""res_1250"" action=""excelplan_save"" projguid=""" & p & """ selstate="""" planchangereason=""xls"">" & _
            "<oldplanlist><plan gguid=""" & tA & """/><plan gguid=""" & tB & """/></oldplanlist><planlist><plan gguid=""" & tB & """ level=""1"" starttime=""2026-05-04"" endtime=""2026-05-08"" worktime=""16"" progress=""0"" taskmemo="""" " & _
            "taskname=""J11 Renamed"" testuguid=""" & PlanAdmin & """ masteruguid=""" & PlanAdmin & """ checkuguid=""" & PlanAdmin & """ state=""P"" iftrace=""Y"" " & _
            "vguid="""" taskphase=""TPCODING"" tasktp=""workcate__DEV"" caltype="""" priority=""NORMAL"" severity=""AVERAGE"" isdirectory="""" ifupdate=""Y""/></planlist></request>"))
        Dim sOther As String = b.GetPage("pprm/plan_list.aspx", "lastpcd=" & p2)
        ' Both of p2's tasks are still listed under their old names.
        Assert.Contains("J11 Other kept", sOther)
        Assert.Contains("J11 Other named", sOther)
    End Sub

    <Fact>
    Public Sub PlanPagesRefuseHarmlessMistakesWithTheirOwnMessages()
        Dim b As Site = Site.Admin()
        Dim p As String = PageForm.AddProject(b, "J11 Rules")
        Dim v As String = PageForm.AddVersion(b, p, "J11 V1")
        Dim tA As String = AddTask(b, p, "", "J11 Parent", "", "2026-03-02", "2026-03-13", "8")
        AddTask(b, p, tA, "J11 Child", "workcate__DEV", "2026-03-02", "2026-03-13", "8")
        ' A task with children is not deleted.
        Dim s As String = b.GetPage("pprm/plan_list.aspx", "lastpcd=" & p & "&act=del&pguid=" & p & "&tiid=" & tA)
        Assert.Contains(Res("plan_res", "ptTaskDelAlertTask"), s)
        Assert.Contains("J11 Parent", s)
        ' An imported row whose progress lacks "%" stops the import at its line and column.
        Dim sRows As String = "uid,n,summary,type,outline,name,start,finish,progress,owner,memo" & vbCrLf & _
                              "1,1,No,REQR,1,J11 Imported,2026-04-01,2026-04-10,{PROGRESS},ADMIN,m"
        s = b.PostPage("pprm/plan_import.aspx", "lastpcd=" & p & "&selcalendar=CAL_DEFAULT&seltaskphase=TPCODING&selsummaryvalue=Yes&ignoreheader=on" & _
                       "&updateinsert=INSERT&txttaskdata=" & Uri.EscapeDataString(sRows.Replace("{PROGRESS}", "10")))
        Assert.Contains(utils.SFormat2(Res("plan_res", "ErrMsg_planImport"), 2, 9), s)
        ' The failed import adds nothing.
        Assert.DoesNotContain("J11 Imported", b.GetPage("pprm/plan_list.aspx", "lastpcd=" & p))
        ' The same row with "10%" is imported.
        b.PostPage("pprm/plan_import.aspx", "lastpcd=" & p & "&selcalendar=CAL_DEFAULT&seltaskphase=TPCODING&selsummaryvalue=Yes&ignoreheader=on" & _
                   "&updateinsert=INSERT&txttaskdata=" & Uri.EscapeDataString(sRows.Replace("{PROGRESS}", "10%")))
        Assert.Contains("J11 Imported", b.GetPage("pprm/plan_list.aspx", "lastpcd=" & p))
        ' The batch form wants a reason before it adds tasks.
        Dim sForm As String = b.GetPage("pprm/plan_add_batch.aspx", "pguid=" & p)
        Dim sRow As String = "__VIEWSTATE=" & Uri.EscapeDataString(PageForm.Find(sForm, "id=""__VIEWSTATE"" value=""([^""]*)""")) & "&ddlParentTask=&ddlVersion=" & v & _
            "&ddlCalendar=CAL_DEFAULT&ddlMasterUguid=" & PlanAdmin & "&ddlCheckUguid=" & PlanAdmin & "&ddlPriority=NORMAL&ddlSeverity=AVERAGE" & _
            "&dgTask$ctl01$txtTaskName=J11 Batch&dgTask$ctl01$ddlTaskPhase=TPCODING&dgTask$ctl01$ddlTaskType=workcate__DEV&dgTask$ctl01$ddlTestUguid=" & PlanAdmin & _
            "&dgTask$ctl01$txtStartDate=2026-06-01&dgTask$ctl01$txtFinishDate=2026-06-05&dgTask$ctl01$txtPduration=24&dgTask$ctl01$ddlState=P&btnOK=OK&txtAddMemo="
        ' With txtAddMemo empty, the page answers with the task_addcause text, encoded as a script
        ' string.
        Assert.Contains(utils.SJScriptStrEnc(Res("plan_res", "task_addcause")), b.PostPage("pprm/plan_add_batch.aspx", sRow, "pguid=" & p))
        ' No task is added without a reason.
        Assert.DoesNotContain("J11 Batch", b.GetPage("pprm/plan_list.aspx", "lastpcd=" & p))
        ' txtAddMemo= is the last field of the body, so appending "batch" gives it the reason
        ' "batch".
        b.PostPage("pprm/plan_add_batch.aspx", sRow & "batch", "pguid=" & p)
        ' The batch task is listed with version J11 V1, which was picked on the form.
        Assert.Matches("J11 Batch[\s\S]*?J11 V1", b.GetPage("pprm/plan_list.aspx", "lastpcd=" & p))
    End Sub

    ' A batch row whose progress, duration and work time boxes were emptied is saved with 0s.
    <Fact>
    Public Sub BatchRowWithEmptiedNumberBoxesIsSaved()
        Dim b As Site = Site.Admin()
        Dim p As String = PageForm.AddProject(b, "J11 Empty")
        Dim t As String = AddTask(b, p, "", "J11 Emptied", "workcate__DEV", "2026-03-02", "2026-03-13", "60")
        ' The real row's progress, pduration and new_worktime are sent empty.
        Dim s As String = b.PostPage("pprm/plan_edit_batch.aspx", "issubmit=Y&sltTGuid=all&gguid=&gguid=" & t & "&task_name=&task_name=J11 Emptied2" & _
            "&version=&version=&taskphase=&taskphase=TPCODING&tasktype=&tasktype=workcate__DEV&txtdtbegin=&txtdtbegin=2026-03-02" & _
            "&txtdtend=&txtdtend=2026-03-13&progress=&progress=&pduration=&pduration=&old_worktime=&old_worktime=0" & _
            "&new_worktime=&new_worktime=&state=&state=P&testuguid=&testuguid=" & PlanAdmin, "lastpcd=" & p)
        Assert.Equal(200, b.Status)
        ' The page reports one updated task.
        Assert.Contains(utils.SFormat1(Res("plan_res", "TotalUpdateTask"), 1), s)
        Assert.Contains("J11 Emptied2", b.GetPage("pprm/plan_list.aspx", "lastpcd=" & p))
    End Sub

End Class
