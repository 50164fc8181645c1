Imports Xunit
Imports System.Text.RegularExpressions

' Job 7: requirements entered through reqr_edit/reqr_edit_back, listed, confirmed into a task and its
' work, analysed through reqr_analyse_back, linked and searched, as the pages join them.
Public Class Job07_RequirementTests

    ' A requirement through the add form's post; returns its guid.
    Private Shared Function AddReqr(ByVal b As Site, ByVal p As String(), ByVal sAct As String, ByVal sOutline As String, ByVal sDesign As String, ByVal sParent As String) As String
        ' The back page is posted directly with every field it reads named here, not through the
        ' rendered form. sAct sets the starting state: R__Y gives a record already in state Y, as
        ' TransitionFromAnOutdatedStateIsRefused shows. The reqrcd field is left empty, and
        ' sParent goes in txt_reqrid, which later shows on the parent's link page.
        b.PostPage("pprm/reqr_edit_back.aspx", Site.Form("acttype", "SUBMIT", "act", sAct, "rguid", "", "ifcontinue", "Y", "continueadd", "", _
            "reqrcd", "", "chk_reqrcd", "Y", "pguid", p(0), "projphase", "PROJPHASE1", "priority", "HIGH", "severity", "AVERAGE", "vguid", p(1), "mguid", p(2), _
            "requestuser", "Ann", "requestdate", "2026-02-01", "reqrenv", "web", "reqroutline", sOutline, "reqrdesigndesc", sDesign, _
            "reqrexpectation", "done", "uguid", Site.AdminGuid, "reqrtp", "", "weight", "3", "txt_reqrid", sParent), J78.Q(p))
        ' The guid is looked up by project and outline rather than read from the answer. If two
        ' requirements of one project share an outline, whichever row the query gives first is
        ' returned.
        Return J78.Data().Value("select gguid from reqr where pguid=? and reqroutline=?", p(0), sOutline)
    End Function

    ' Confirms a new requirement (R_N_Y) and gives it a new task through the form's task block.
    Private Shared Function Confirm(ByVal b As Site, ByVal p As String(), ByVal r As String, ByVal sState As String) As String
        ' The state field is the state the form believes the record is in, and the back page
        ' refuses the move when the stored state differs. The task block is appended as further
        ' pairs, so the confirm also creates a work in prm_works whose mainguid is r.
        Return b.PostPage("pprm/reqr_edit_back.aspx", Site.Form("acttype", "MODIFY", "act", "R_N_Y", "rguid", r, "state", sState, "ifcontinue", "Y", _
            "projphase", "PROJPHASE1", "priority", "HIGH", "severity", "AVERAGE", "reqrtp", "", "weight", "3", "requestuser", "Ann", "requestdate", "2026-02-01", _
            "checkuguid", Site.AdminGuid, "checkresult", "accepted") & "&" & J78.TaskBlock(p, "J07 develop export", "workcate__DEV"), J78.Q(p))
    End Function

    <Fact>
    Public Sub TwoRequirementsAreListedOneIsConfirmedAnalysedLinkedAndFound()
        Dim b As Site = Site.Admin()
        Dim p As String() = J78.NewProject(b, "J07 project")
        ' The add form must render reqroutline, the field AddReqr posts without reading the form.
        Assert.Contains("name=""reqroutline""", b.GetPage("pprm/reqr_edit.aspx", J78.Q(p) & "&acttype=SUBMIT&act=R__N"))
        Dim r1 As String = AddReqr(b, p, "R__N", "J07 export report", "d1", "")
        ' r2 starts already confirmed (R__Y) and names r1 through txt_reqrid, which reqr_link_reqr
        ' shows further on.
        Dim r2 As String = AddReqr(b, p, "R__Y", "J07 import sheet", "d2", r1)
        Dim sList As String = b.GetPage("pprm/reqr_list_ny.aspx", J78.Q(p))
        Assert.Contains("J07 export report", sList)
        Assert.Contains("J07 import sheet", sList)

        ' The form's state N matches r1's stored state, so the confirm goes through and creates
        ' the develop task.
        Confirm(b, p, r1, "N")
        Dim sFlow As String = b.GetPage("pprm/reqr_workflow.aspx", J78.Q(p) & "&rguid=" & r1)
        Assert.Contains("J07 develop export", sFlow)
        Assert.Contains("reqr_analyse.aspx?", sFlow)
        ' Once confirmed, r1 leaves the new list and shows on the list waiting for analysis
        ' instead.
        Assert.DoesNotContain("J07 export report", b.GetPage("pprm/reqr_list_ny.aspx", J78.Q(p)))
        Assert.Contains("J07 export report", b.GetPage("pprm/reqr_list_analy_ny.aspx", J78.Q(p)))

        Dim d As J78Data = J78.Data()
        ' Confirm created one work for r1, so these single-row lookups give that work and its
        ' task.
        Dim w As String = d.Value("select gguid from prm_works where mainguid=?", r1)
        Dim t As String = d.Value("select tguid from prm_works where mainguid=?", r1)
        ' The analyse form is opened in state P for the W_P_N report. Its rendered resultguid and
        ' state are copied into the post below exactly as shown.
        Dim sForm As String = b.GetPage("pprm/reqr_analyse.aspx", J78.Q(p) & "&rguid=" & r1 & "&wguid=" & w & "&tguid=" & t & "&state=P&acttype=REPORT_SUBMIT&act=W_P_N")
        Assert.Contains("name='designresult'", sForm)
        b.PostPage("pprm/reqr_analyse_back.aspx", Site.Form("acttype", "REPORT_SUBMIT", "act", "W_P_N", "rguid", r1, "wguid", w, "tguid", t, _
            "resultguid", Regex.Match(sForm, "name=""resultguid"" value=""([^""]*)""").Groups(1).Value, "state", Regex.Match(sForm, "name=""state"" value=""([^""]*)""").Groups(1).Value, _
            "ifcontinue", "Y", "vguidchange", p(1), "changesource", "J07 done it", "designresult", "designed", "worktime", "2"), J78.Q(p))
        ' After the report, the work's state is N.
        Assert.Equal("N", d.Value("select state from prm_works where gguid=?", w))
        Assert.Contains("J07 export report", b.GetPage("pprm/reqr_list_anyly_n.aspx", J78.Q(p)))

        ' r2 was added with r1 in txt_reqrid, so r1's link page lists it.
        Assert.Contains("J07 import sheet", b.GetPage("pprm/reqr_link_reqr.aspx", J78.Q(p) & "&rguid=" & r1))
        ' Both outlines contain J07, so keeping r2 and dropping r1 shows that the state filter Y
        ' decides the result.
        Dim sFound As String = b.PostPage("pprm/reqr_search.aspx", Site.Form("keyword", "J07", "state", "Y"), "submit=Y&pguid=" & Uri.EscapeDataString(p(0)))
        Assert.Contains("J07 import sheet", sFound)
        Assert.DoesNotContain("J07 export report", sFound)
        ' reqrcd was left empty at the add, so the header is compared with whatever code the table
        ' now holds.
        Assert.Contains(d.Value("select reqrcd from reqr where gguid=?", r1), b.GetPage("pprm/reqr_detail_top.aspx", J78.Q(p) & "&rguid=" & r1))
    End Sub

    ' The design text goes into the table through the field codec and comes back plain on the form.
    <Fact>
    Public Sub DesignTextIsStoredEncodedAndShownPlain()
        Dim b As Site = Site.Admin()
        Dim p As String() = J78.NewProject(b, "J07 codec")
        Dim r As String = AddReqr(b, p, "R__N", "J07 coded", "J07 secret design", "")
        Dim d As J78Data = J78.Data()
        Dim sStored As String = d.Value("select reqrdesigndesc from reqr where gguid=?", r)
        ' The stored value must differ from the text that was entered, yet Decode must return that
        ' text exactly.
        Assert.NotEqual("J07 secret design", sStored)
        Assert.Equal("J07 secret design", d.Decode(sStored))
        ' The edit form shows the design text decoded.
        Assert.Contains("J07 secret design", b.GetPage("pprm/reqr_edit.aspx", J78.Q(p) & "&rguid=" & r))
    End Sub

    ' An edit writes what it changed into the record's history, shown on the history tab.
    <Fact>
    Public Sub EditWritesTheChangedFieldsIntoTheHistory()
        Dim b As Site = Site.Admin()
        Dim p As String() = J78.NewProject(b, "J07 history")
        Dim r As String = AddReqr(b, p, "R__N", "J07 before", "d", "")
        ' The R_N_N modify keeps state N while changing the outline and lowering the priority from
        ' HIGH to LOW.
        b.PostPage("pprm/reqr_edit_back.aspx", Site.Form("acttype", "MODIFY", "act", "R_N_N", "rguid", r, "state", "N", "ifcontinue", "Y", "reqrcd", "", _
            "projphase", "PROJPHASE1", "priority", "LOW", "severity", "AVERAGE", "vguid", p(1), "mguid", p(2), "reqrtp", "", "weight", "3", "requestuser", "Ann", _
            "requestdate", "2026-02-01", "reqrenv", "web", "reqroutline", "J07 after", "reqrdesigndesc", "d", "reqrexpectation", "done"), J78.Q(p))
        Dim sHis As String = b.GetPage("pprm/pprm_his_list.aspx", J78.Q(p) & "&objtp=REQR&rguid=" & r)
        ' History rows read old=>new with the arrow HTML-escaped. Priority appears by its shown
        ' names High and Low, not by its codes.
        Assert.Contains("J07 before=&gt;J07 after", sHis)
        Assert.Contains("High=&gt;Low", sHis)
    End Sub

    ' A transition posted from a form whose state is out of date is refused with the page's message.
    <Fact>
    Public Sub TransitionFromAnOutdatedStateIsRefused()
        Dim b As Site = Site.Admin()
        Dim p As String() = J78.NewProject(b, "J07 stale")
        ' Created in state Y, so the state N that Confirm sends is out of date.
        Dim r As String = AddReqr(b, p, "R__Y", "J07 already confirmed", "d", "")
        ' The refusal names the state the record is really in.
        Assert.Contains("State changed to Confirmed", Confirm(b, p, r, "N"))
        ' One query returns the state and the work count joined by a bar: "Y|0" means the state is
        ' unchanged and no task was created.
        Assert.Equal("Y|0", J78.Data().Value("select state||'|'||(select count(*) from prm_works where mainguid=reqr.gguid) from reqr where gguid=?", r))
    End Sub
End Class

' The set-up shared by the tests of jobs 7 and 8: a project made through proj_edit, with a version, a
' module and ADMIN as member, chosen as the current project the way the menu does.
Friend Class J78


    ''' <summary>
    ''' Site.Admin() is called and its result dropped before the host makes J78Data through InSite.
    ''' Because J78Data is a MarshalByRefObject, calls on the returned object run in the domain that
    ''' made it.
    ''' </summary>
    Public Shared Function Data() As J78Data
        Site.Admin()
        Return CType(Site.Host().InSite(GetType(J78Data)), J78Data)
    End Function

    ' The query part naming the project.
    Public Shared Function Q(ByVal p As String()) As String
        ' The project guid is escaped because of its braces, for example {AB…} becomes %7BAB…%7D.
        Return "lastpcd=" & Uri.EscapeDataString(p(0))
    End Function

    ' Returns project, version and module guids.
    Public Shared Function NewProject(ByVal b As Site, ByVal sName As String) As String()
        ' Six hex characters of a fresh guid keep names apart across runs, for example "J07
        ' project 3fa2c1".
        sName = sName & " " & Guid.NewGuid().ToString("N").Substring(0, 6)
        b.PostPage("pman/proj_edit.aspx", Site.Form("pname", sName, "padmin", Site.AdminGuid, "sadmin", Site.AdminGuid, "tadmin", Site.AdminGuid, "pstatus", "D", "isvalid", "Y", _
            "starttime", "2026-01-01", "endtime", "2026-12-31", "plancontractfee", "0", "planworktimefee", "0", "planprojworktime", "0", "planeventfee", "0", _
            "allowpoweredit", "Y", "allowstateedit", "Y", "ifcheckworktime", "Y"), "acttype=SUBMIT&act=ADD&submit=Y")
        ' The project guid comes from the pguid the save leaves in the headers. The version and
        ' module guids are made here in the same braced upper-case form.
        Dim p As String() = {Regex.Match(b.Headers, "pguid=(\{[^&]+\})").Groups(1).Value, "{" & Guid.NewGuid().ToString().ToUpper() & "}", "{" & Guid.NewGuid().ToString().ToUpper() & "}"}
        Dim d As J78Data = Data()
        ' The version, module and membership go straight into their tables. The module is
        ' top-level (empty mparent, mlevel 1), with ADMIN in all three user columns. Each insert
        ' passes through Value, which returns "" because no rows come back.
        d.Value("insert into sys_pver(gguid,pguid,pvname,pvstate,isvalid,sortid) values(?,?,'V1','D','Y',1)", p(1), p(0))
        d.Value("insert into sys_pmodule(gguid,pguid,pmname,mcd,pmstate,mparent,mlevel,sortid,isvalid,uprogrammer,udesigner,utestor) values(?,?,'Core','M1','D','',1,1,'Y',?,?,?)", p(2), p(0), Site.AdminGuid, Site.AdminGuid, Site.AdminGuid)
        d.Value("insert into sys_pmember(pguid,uguid,isvalid,enterdate) values(?,?,'Y','2026-01-01')", p(0), Site.AdminGuid)
        ' Opening the menu with curpguid makes the project the current one before any record page
        ' is used.
        b.GetPage("prm_menu.aspx", "curpguid=" & Uri.EscapeDataString(p(0)))
        Return p
    End Function

    ' The "add to a new task" block of the confirm forms, ADMIN doing and checking the work.
    Public Shared Function TaskBlock(ByVal p As String(), ByVal sTask As String, ByVal sKind As String) As String
        ' sKind picks the task type, for example workcate__DEV, and the task is put on the
        ' project's version p(1) with ADMIN in each user field.
        Return Site.Form("addnewtask", "Y", "sltTGuid", "", "optNodeType", "son", "txt_name", sTask, "sel_ver", p(1), "sel_taskphase", "PROJPHASE2", _
            "sel_tasktp", sKind, "sel_user_ms", Site.AdminGuid, "sel_user_wk", Site.AdminGuid, "sel_user_cn", Site.AdminGuid, "txtdtbegin", "2026-03-02", "txtdtend", "2026-03-06", _
            "txt_dur", "8", "sel_caltype", "CAL_DEFAULT", "chkTrace", "Y", "sel_priority", "NORMAL", "sel_severity", "AVERAGE", "ta_memo", "m")
    End Function
End Class

' Runs in the site's domain: parameterised statements on the site's database, and the field codec.
Public Class J78Data
    Inherits MarshalByRefObject

    ' The first column of the first row, "" when there is none.
    Public Function Value(ByVal sSql As String, ByVal ParamArray aArgs As String()) As String
        ' The site's database code is called here outside a request, so a stand-alone HttpContext
        ' is made when none is current.
        If HttpContext.Current Is Nothing Then HttpContext.Current = New HttpContext(New System.Web.Hosting.SimpleWorkerRequest("login.aspx", "", New IO.StringWriter))
        Dim cmd As Object = CreateObject("ADODB.Command")
        cmd.CommandText = sSql
        For Each s As String In aArgs
            ' Each argument is bound in order to the next ? of the statement as a string
            ' parameter.
            cmd.Parameters.Append(cmd.CreateParameter(, 200, 1, 255, s))
        Next
        cmd.ActiveConnection = seldenix.common.db.ConnectDb("")
        Dim rst As Object = cmd.Execute()
        ' A statement that returns no rows, such as an insert, gives a closed recordset (State 0).
        ' Inserts and empty results therefore both answer "".
        If rst Is Nothing OrElse rst.State = 0 OrElse rst.EOF Then Return ""
        ' Appending "" turns the late-bound field value into a String, so count(*) comes back as,
        ' for example, "1".
        Return rst(0).Value & ""
    End Function

    Public Function Decode(ByVal s As String) As String
        ' Forwards to the site's DordatraDecode, and the tests compare its result with the text
        ' that was entered.
        Return seldenix.common.utils.DordatraDecode(s)
    End Function
End Class
