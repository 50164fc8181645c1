Imports Xunit
Imports System.Text.RegularExpressions

' What a browser posts from a page's form: its inputs (checked boxes only), selected options,
' text areas and the date pickers that its script writes, with some fields changed by the user.
Public Module PageForm
    ''' <summary>
    ''' Cuts the named form out of the page, from its tag to the first &lt;/form&gt;. It then
    ''' gathers inputs, selects, text areas and date pickers in that order, followed by the changes.
    ''' A later entry with the same name replaces an earlier one, so the changes always win.
    ''' </summary>
    Public Function Fields(ByVal sHtml As String, ByVal sForm As String, ParamArray aChanged As String()) As String
        Dim s As String = Regex.Match(sHtml, "<form[^>]*name=""" & sForm & """[\s\S]*?</form>", RegexOptions.IgnoreCase).Value
        Dim d As New Specialized.NameValueCollection
        For Each m As Match In Regex.Matches(s, "<input([^>]*)>", RegexOptions.IgnoreCase)
            Dim a As String = m.Groups(1).Value
            Dim n As Match = Regex.Match(a, "name=[""']?([^""' >]+)", RegexOptions.IgnoreCase)
            ' Inputs without a name are not posted, and neither are file inputs or buttons.
            If Not n.Success OrElse Regex.IsMatch(a, "type=[""']?(file|button|submit)", RegexOptions.IgnoreCase) Then Continue For
            ' An unchecked box is left out, as a browser would not send it.
            If Regex.IsMatch(a, "type=[""']?checkbox", RegexOptions.IgnoreCase) AndAlso Not Regex.IsMatch(a, "\schecked", RegexOptions.IgnoreCase) Then Continue For
            ' The value may be in double quotes, single quotes or none. Only one of the three
            ' groups matches, so joining them gives the value, and a tag without a value gives an
            ' empty string.
            Dim v As Match = Regex.Match(a, "value=(""([^""]*)""|'([^']*)'|([^\s>]*))", RegexOptions.IgnoreCase)
            d(n.Groups(1).Value) = System.Web.HttpUtility.HtmlDecode(v.Groups(2).Value & v.Groups(3).Value & v.Groups(4).Value)
        Next
        For Each m As Match In Regex.Matches(s, "<select[^>]*name=[""']?([^""' >]+)[^>]*>([\s\S]*?)</select>", RegexOptions.IgnoreCase)
            ' A select takes the value of the option marked selected, which is found only when
            ' value comes before selected in the tag. With no option marked, the value is empty.
            d(m.Groups(1).Value) = Regex.Match(m.Groups(2).Value, "<option[^>]*value=[""']?([^""'>]*)[""']?[^>]*selected", RegexOptions.IgnoreCase).Groups(1).Value
        Next
        For Each m As Match In Regex.Matches(s, "<textarea[^>]*name=[""']?([^""' >]+)[^>]*>([\s\S]*?)</textarea>", RegexOptions.IgnoreCase)
            d(m.Groups(1).Value) = System.Web.HttpUtility.HtmlDecode(m.Groups(2).Value)
        Next
        ' A picker written as createDatePicker("planstartdate",2026,12,1) is posted as
        ' planstartdate=2026-12-1, without zero padding.
        For Each m As Match In Regex.Matches(s, "createDatePicker\(""([^""]+)"",(\d+),(\d+),(\d+)\)")
            d(m.Groups(1).Value) = m.Groups(2).Value & "-" & m.Groups(3).Value & "-" & m.Groups(4).Value
        Next
        For Each kv As String In aChanged
            ' Each change is a name=value pair split at its first =, so a value may itself contain
            ' =, and every change needs one.
            d(kv.Substring(0, kv.IndexOf("="c))) = kv.Substring(kv.IndexOf("="c) + 1)
        Next
        Dim sb As New Text.StringBuilder
        For Each k As String In d.Keys
            ' Names and values are escaped with EscapeDataString, so a space is sent as %20.
            sb.Append(If(sb.Length > 0, "&", "") & Uri.EscapeDataString(k) & "=" & Uri.EscapeDataString(d(k)))
        Next
        Return sb.ToString()
    End Function

    ' The first group of a pattern in a page or its headers.
    Public Function Find(ByVal sText As String, ByVal sPattern As String) As String
        ' When the pattern does not match, the empty group gives an empty string.
        Return Uri.UnescapeDataString(Regex.Match(sText, sPattern).Groups(1).Value)
    End Function

    ' A project added through its form, as ADMIN (project, second and test administrator); gives its guid.
    Public Function AddProject(ByVal b As Site, ByVal sName As String, Optional ByVal sControlEstimate As String = "N") As String
        ' The form is loaded first so that its other fields, hidden ones included, are posted as
        ' the page wrote them.
        Dim sForm As String = b.GetPage("pman/proj_edit.aspx", "acttype=SUBMIT&act=ADD")
        b.PostPage("pman/proj_edit.aspx", Fields(sForm, "frmprojadd", "pname=" & sName, "sadmin=" & PageForm.AdminGuid, "tadmin=" & PageForm.AdminGuid, "iscontrol_esti=" & sControlEstimate), _
                   "pguid=&acttype=SUBMIT&act=ADD&submit=Y")
        ' The new guid is read from the pguid that appears in the response headers.
        Return PageForm.Find(b.Headers, "pguid=(\{[^}&]*\})")
    End Function

    ' A version added through its form (planned effort 100 h, tolerances 10 %); gives its guid.
    Public Function AddVersion(ByVal b As Site, ByVal sPguid As String, ByVal sName As String) As String
        Dim sForm As String = b.GetPage("pman/pver_edit.aspx", "acttype=SUBMIT&act=ADD&pguid=" & sPguid)
        ' Besides the form's own values, the plan runs from 2026-12-01 to 2027-01-31, and
        ' pver_estimate_size and pver_new_max_worktime get 10 and 120.
        b.PostPage("pman/pver_edit.aspx", Fields(sForm, "frmpveradd", "pvname=" & sName, "planstartdate=2026-12-01", "planfinishdate=2027-01-31", _
                   "planprojworktime=100", "pver_estimate_size=10", "pver_new_worktime_warp=10", "pver_new_span_warp=10", "pver_new_max_worktime=120"), _
                   "pguid=" & sPguid & "&vguid=&acttype=SUBMIT&act=ADD&submit=Y")
        Return PageForm.Find(b.Headers, "vguid=(\{[^}&]*\})")
    End Function

    ''' <summary>
    ''' The user guid posted as ADMIN's in forms and compared with stored uguid values.
    ''' </summary>
    Public Const AdminGuid As String = "{00000000-0000-0000-0000-000000000001}"
End Module

' Job 5: projects, members, per-user projects, project state reports and the monitor.
Public Class Job05_ProjectsTests
    <Fact>
    Public Sub TwoProjectsWithMembersAndAStateReportShowInTheListsAndTheMonitor()
        Dim b As Site = Site.Admin()
        Dim p1 As String = AddProject(b, "J5 Alpha")
        Dim p2 As String = AddProject(b, "J5 Beta")
        Assert.Contains("J5 Beta", b.GetPage("pman/proj_list.aspx", "kwd=J5"))
        Assert.Contains("J5 Alpha", b.GetPage("pman/proj_detail_top.aspx", "pguid=" & p1))

        ' ADMIN joins Alpha as project manager (batch form) and Beta as developer (user's project form).
        Dim sBatch As String = b.GetPage("pman/pmember_add_batch.aspx", "pguid=" & p1)
        ' The batch page's grid is posted by hand. The page's __VIEWSTATE goes back escaped,
        ' together with row ctl01's user, the PM role, the date and btnOK.
        b.PostPage("pman/pmember_add_batch.aspx", "__VIEWSTATE=" & Uri.EscapeDataString(PageForm.Find(sBatch, "id=""__VIEWSTATE"" value=""([^""]*)""")) & _
                   "&dgProjMem$ctl01$ddlSysUser=" & PageForm.AdminGuid & "&dgProjMem$ctl01$ddlRole=PM&dgProjMem$ctl01$txtAddDate=12-01&btnOK=OK", "pguid=" & p1)
        Dim sEnter As String = b.GetPage("sysconfig/uproj_edit.aspx", "caller=uproj&type=ENTER&uguid=" & PageForm.AdminGuid)
        ' Here the project is chosen in the form rather than in the query, whose pguid stays
        ' empty.
        Assert.Contains("Insert success", b.PostPage("sysconfig/uproj_edit.aspx", Fields(sEnter, "frmModify", "pguid=" & p2, "memberposition=DEV", "type=ENTER"), _
                   "submit=Y&caller=UPROJ&type=ENTER&uguid=" & PageForm.AdminGuid & "&pguid=&url="))
        Assert.Contains("Project manager", b.GetPage("pman/pmem_list.aspx", "pguid=" & p1))
        Dim sMine As String = b.GetPage("sysconfig/uproj_list.aspx", "uguid=" & PageForm.AdminGuid & "&kwd=J5")
        Assert.Contains("J5 Alpha", sMine)
        Assert.Contains("Developer", sMine)

        ' A state report of Alpha's version, shown in the report list, the current state list and the monitor.
        Dim v1 As String = AddVersion(b, p1, "J5 V1")
        Dim sForm As String = b.GetPage("pman/proj_state_edit.aspx", "acttype=SUBMIT&act=P__N&pguid=" & p1 & "&vguid=" & v1)
        ' The report is posted to the _back page with the edit form's fields plus the changed text
        ' and date.
        Assert.Contains("Update success", b.PostPage("pman/proj_state_edit_back.aspx", Fields(sForm, "frmbgadd", "estimate_chance=J5 week 50", "production=core built", "report_date=2026-12-10")))
        Assert.Contains("J5 week 50", b.GetPage("pman/proj_state_list.aspx", "cboProject=" & p1 & "&cboVersion=" & v1))
        Assert.Contains("J5 week 50", b.PostPage("pman/proj_current_state_list.aspx", "cboProject=" & p1 & "&cboVersion=" & v1 & "&padmin=", "flag=Y"))
        Dim sMonitor As String = b.GetPage("pman/proj_monitor.aspx", "flag=Y&lastpcd=" & p1 & "&cboVersion=" & v1 & "&txtdtstart=2026-11-01&txtdtend=2026-12-31")
        Assert.Contains("J5 V1*", sMonitor)
        ' threshold1 must hold 10, the tolerance that AddVersion set.
        Assert.Matches("name=threshold1 [^>]*value=10>", sMonitor)
        ' Body and headers are searched together, so the report link counts whether the page shows
        ' it or sends it in a header.
        Assert.Contains("proj_report.aspx?rguid=", b.GetPage("pman/proj_report_back.aspx", "pguid=" & p1) & b.Headers)
        ' The report's header keeps its creator; a version-member report lists Alpha's version with its member.
        Dim d As J78Data = J78.Data()
        b.GetPage("pman/proj_report_back.aspx", "rpttp=PROJ&pguid=" & p1)
        Assert.Equal(PageForm.AdminGuid, d.Value("select uguid from proj_report where pguid=?", p1))
        Assert.Contains("proj_report.aspx?rguid=", b.GetPage("pman/proj_report_back.aspx", "rpttp=PVMEM&pguid=" & p1) & b.Headers)
        ' The PVMEM report's data row for ADMIN must hold Alpha's version guid.
        Assert.Equal(v1, d.Value("select pvguid from proj_report_data where prpttp='PVMEM' and puguid=?", PageForm.AdminGuid))
    End Sub

    <Fact>
    Public Sub EmptyNameIsRefusedByTheFormAndATakenNameByThePage()
        Dim b As Site = Site.Admin()
        Dim sForm As String = b.GetPage("pman/proj_edit.aspx", "acttype=SUBMIT&act=ADD")
        Assert.Contains("src=""../check.js""", sForm)
        ' Every page whose markup writes a check script takes the helpers from check.js, which defines each one they call.
        For Each f As String In IO.Directory.GetFiles(Environment.GetEnvironmentVariable("PRM_SITE"), "*.aspx", IO.SearchOption.AllDirectories)
            If Regex.IsMatch(IO.File.ReadAllText(f), "gsWECheckScript|WriteCheckWarpJScript") Then Assert.Contains("src=""../check.js""", IO.File.ReadAllText(f))
        Next
        Dim sJs As String = b.GetPage("check.js")
        For Each sName As String In "isWhitespace isInteger isFloat CheckNumber strlength isDateFormat isDateFormat1 datecompile getMDataValue".Split(" "c)
            Assert.Contains("function " & sName & "(", sJs)
        Next
        ' The add form's own script alerts on a blank name before anything is posted.
        Assert.Matches("if\(isWhitespace\(pnameValue\)\)\s*\{[^}]*alert\(""\[Projname\]\\nMessage nonull""\)", sForm)

        AddProject(b, "J5 Twice")
        ' The post reuses the form fetched before the first add.
        Dim sAgain As String = b.PostPage("pman/proj_edit.aspx", Fields(sForm, "frmprojadd", "pname=J5 Twice"), "pguid=&acttype=SUBMIT&act=ADD&submit=Y")
        ' A taken name is refused with a normal 200 page, and the list still holds exactly one
        ' project of that name.
        Assert.Equal(200, b.Status)
        Assert.Contains("Project exsit", sAgain)
        Assert.Equal(1, Regex.Matches(b.GetPage("pman/proj_list.aspx", "kwd=J5 Twice"), ">J5 Twice</a>").Count)
    End Sub

    <Fact>
    Public Sub LicenceProjectLimitClosesTheAddForm()
        Dim b As Site = Site.Admin()
        AddProject(b, "J5 Limit")
        Dim oLimit As New Hashtable
        ' The encrypted limit of one project is registered while one project already exists, so
        ' the add form reports itself full and offers no submit button.
        oLimit("MaxProj") = New seldenix.license.encrypt().Encrypting("1")
        Site.Host().SetRegister(oLimit)
        Try
            Dim sForm As String = b.GetPage("pman/proj_edit.aspx", "acttype=SUBMIT&act=ADD")
            Assert.Contains("Message projfull", sForm)
            Assert.DoesNotContain("type=""submit""", sForm)
        Finally
            ' PassLicence is called in Finally so it runs even when an assertion fails.
            Site.PassLicence()
        End Try
    End Sub

    <Fact>
    Public Sub MemberCannotJoinTwiceAndKeepsTheProjectFromBeingDeleted()
        Dim b As Site = Site.Admin()
        Dim p As String = AddProject(b, "J5 Kept")
        Dim sEnter As String = b.GetPage("sysconfig/uproj_edit.aspx", "type=ENTER&caller=proj&pguid=" & p)
        ' ADMIN is entered as a TEST member. The same body and query are reused for the EDIT
        ' attempt and both inserts.
        Dim sBody As String = Fields(sEnter, "frmModify", "uguid=" & PageForm.AdminGuid, "memberposition=TEST", "type=ENTER")
        Dim sQuery As String = "submit=Y&caller=PROJ&type=ENTER&uguid=&pguid=" & p & "&url="
        ' Editing a user who is not yet a member changes nothing and says no success.
        Assert.DoesNotContain("success", b.PostPage("sysconfig/uproj_edit.aspx", sBody.Replace("type=ENTER", "type=EDIT"), sQuery.Replace("type=ENTER", "type=EDIT")))
        Assert.Equal(200, b.Status)
        Assert.Contains("Insert success", b.PostPage("sysconfig/uproj_edit.aspx", sBody, sQuery))
        ' Posting the same insert again is refused, because ADMIN is already a member.
        Assert.Contains("Member Administrator exists", b.PostPage("sysconfig/uproj_edit.aspx", sBody, sQuery))

        ' Deleting is refused while the project has a member, and the list still shows the
        ' project.
        Assert.Contains("Project D error member", b.GetPage("pman/proj_edit.aspx", "acttype=DELETE&act=DELETE&pguid=" & p))
        Assert.Contains("J5 Kept", b.GetPage("pman/proj_list.aspx", "kwd=J5 Kept"))
    End Sub

    <Fact>
    Public Sub ApprovedStateReportIsRecordedInItsHistory()
        Dim b As Site = Site.Admin()
        Dim p As String = AddProject(b, "J5 Approved")
        Dim v As String = AddVersion(b, p, "J5 V1")
        Dim sForm As String = b.GetPage("pman/proj_state_edit.aspx", "acttype=SUBMIT&act=P__N&pguid=" & p & "&vguid=" & v)
        ' The eguid appears escaped in the response, from %7b to %7d, and Find hands it back
        ' unescaped.
        Dim e As String = PageForm.Find(b.PostPage("pman/proj_state_edit_back.aspx", Fields(sForm, "frmbgadd", "estimate_chance=J5 approved", "report_date=2026-12-11")), "eguid=(%7b[^&']*%7d)")
        ' The approval form opens the new report in state N with act P_N_O.
        Dim sApprove As String = b.GetPage("pman/proj_state_edit.aspx", "pguid=" & p & "&eguid=" & e & "&state=N&acttype=MODIFY&act=P_N_O")
        Assert.Contains("Update success", b.PostPage("pman/proj_state_edit_back.aspx", Fields(sApprove, "frmbgadd", "confirm_memo=fine")))

        Assert.Contains("J5 approved", b.GetPage("pman/proj_state_list.aspx", "cboProject=" & p & "&cboVersion=" & v & "&cboState=O"))
        Assert.Contains("pprm_his_list.aspx", b.GetPage("pman/proj_state_detail_top.aspx", "pguid=" & p & "&eguid=" & e & "&m=1"))
        ' The history must list the P_N_O step going from New to Approved.
        Assert.Matches("P_N_O</td>\s*<td nowrap>New</td>\s*<td nowrap>Approved</td>", b.GetPage("pprm/pprm_his_list.aspx", "objtp=PROJ_STATE&eguid=" & e))
    End Sub
End Class
