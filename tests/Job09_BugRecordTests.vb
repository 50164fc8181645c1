Imports System.Text.RegularExpressions
Imports System.Web
Imports Xunit

' A form of a page as a browser sends it: its fields with their shown values, some of them changed.
Public Class J09Form
    ''' <summary>
    ''' The page path is resolved against the page's folder, and any query string from the form's
    ''' action is still included.
    ''' </summary>
    Public Action As String
    ''' <summary>
    ''' True only when the form tag says method="get", in which case Submit sends the fields in the
    ''' query; otherwise they are posted.
    ''' </summary>
    Private mbGet As Boolean
    ''' <summary>
    ''' Each entry is {name, value} in page order, and names may repeat, just as a browser sends
    ''' them.
    ''' </summary>
    Private mFields As New System.Collections.Generic.List(Of String())

    Public Sub New(ByVal sPage As String, ByVal sHtml As String, ByVal sName As String)
        ' The named form is matched case-insensitively, and its body is captured up to the first
        ' closing form tag after it.
        Dim m As Match = Regex.Match(sHtml, "<form\b[^>]*\bname=""" & sName & """[^>]*>(.*?)</form>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        Assert.True(m.Success, "no form " & sName & " in " & sPage)
        Dim sAction As String = HttpUtility.HtmlDecode(Regex.Match(m.Value, "\baction=""([^""]*)""", RegexOptions.IgnoreCase).Groups(1).Value)
        ' For example, an action of "x_back.aspx?a=1" on page "pprm/bugr_edit.aspx" gives
        ' "pprm/x_back.aspx?a=1". HtmlDecode first turns &amp; into &.
        Action = sPage.Substring(0, sPage.LastIndexOf("/"c) + 1) & sAction
        mbGet = Regex.IsMatch(m.Value, "^<form\b[^>]*\bmethod=""get""", RegexOptions.IgnoreCase)
        ' Each field's text runs from its tag to the next field tag or the end of the form, so a
        ' textarea or select carries its own content in group 3.
        For Each f As Match In Regex.Matches(m.Groups(1).Value, "<(input|select|textarea)\b([^>]*)>(.*?)(?=<input\b|<select\b|<textarea\b|</form>|$)", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            Dim sAttr As String = f.Groups(2).Value
            Dim sField As String = Attr(sAttr, "name")
            Dim sType As String = Attr(sAttr, "type").ToLower()
            If sField = "" OrElse sType = "submit" OrElse sType = "button" OrElse sType = "file" Then Continue For
            ' Unchecked boxes and radios are left out, as a browser leaves them out, while a
            ' checked one keeps its value.
            If (sType = "checkbox" OrElse sType = "radio") AndAlso Not Regex.IsMatch(sAttr, "\bchecked\b", RegexOptions.IgnoreCase) Then Continue For
            Select Case f.Groups(1).Value.ToLower()
                Case "input" : mFields.Add(New String() {sField, HttpUtility.HtmlDecode(Attr(sAttr, "value"))})
                ' The textarea's value is its text up to the closing tag, in either case.
                Case "textarea" : mFields.Add(New String() {sField, HttpUtility.HtmlDecode(f.Groups(3).Value.Split(New String() {"</textarea>", "</TEXTAREA>"}, StringSplitOptions.None)(0))})
                Case "select"
                    Dim sOptions As String = f.Groups(3).Value.Split(New String() {"</select>", "</SELECT>"}, StringSplitOptions.None)(0)
                    ' The selected option is sent, otherwise the first option, otherwise "" when
                    ' there are no options. An option without a value attribute gives "", because
                    ' Attr finds nothing.
                    Dim o As Match = Regex.Match(sOptions, "<option\b[^>]*\bselected\b[^>]*>", RegexOptions.IgnoreCase)
                    If Not o.Success Then o = Regex.Match(sOptions, "<option\b[^>]*>", RegexOptions.IgnoreCase)
                    mFields.Add(New String() {sField, If(o.Success, HttpUtility.HtmlDecode(Attr(o.Value, "value")), "")})
            End Select
        Next
    End Sub

    Private Shared Function Attr(ByVal sTag As String, ByVal sName As String) As String
        ' The three alternatives read double-quoted, single-quoted and bare values. Only one group
        ' is non-empty, so joining the three groups gives that value, for example value='x' gives
        ' x.
        Dim m As Match = Regex.Match(sTag, "\b" & sName & "\s*=\s*(""([^""]*)""|'([^']*)'|([^\s>]*))", RegexOptions.IgnoreCase)
        Return If(m.Success, m.Groups(2).Value & m.Groups(3).Value & m.Groups(4).Value, "")
    End Function

    ' Sets a field as a user does (all fields of that name give way to the one value).
    Public Function SetField(ByVal sField As String, ByVal sValue As String) As J09Form
        ' Every entry of the name is removed first, so a repeated checkbox or a multi-select ends
        ' with this one value, placed last.
        mFields.RemoveAll(Function(a) a(0) = sField)
        mFields.Add(New String() {sField, sValue})
        Return Me
    End Function

    Public Function Value(ByVal sField As String) As String
        ' Returns the first entry of the name, or Nothing when the page rendered no such field.
        Dim a As String() = mFields.Find(Function(x) x(0) = sField)
        Return If(a Is Nothing, Nothing, a(1))
    End Function

    ' Sends the form to its action; returns the answer.
    Public Function Submit(ByVal b As Site) As String
        Dim aPairs As New System.Collections.Generic.List(Of String)
        For Each a As String() In mFields
            ' UrlEncode encodes both the name and the value, writing a space as + and other
            ' characters as UTF-8 percent codes.
            aPairs.Add(HttpUtility.UrlEncode(a(0)) & "=" & HttpUtility.UrlEncode(a(1)))
        Next
        ' The query of the action is split off here. For a get, it goes ahead of the fields. For a
        ' post, it stays in the query while the fields go in the body: "pprm/x.aspx?a=1" posts to
        ' "pprm/x.aspx" with query "a=1".
        Dim i As Integer = Action.IndexOf("?"c)
        If mbGet Then Return b.GetPage(If(i < 0, Action, Action.Substring(0, i)), If(i < 0, "", Action.Substring(i + 1) & "&") & String.Join("&", aPairs))
        Return b.PostPage(If(i < 0, Action, Action.Substring(0, i)), String.Join("&", aPairs), If(i < 0, "", Action.Substring(i + 1)))
    End Function
End Class

' The steps the bug and task tests share, each done through the pages a user opens.
Public Class J09Steps
    Public Shared ReadOnly Admin As String = "{00000000-0000-0000-0000-000000000001}"

    Public Shared Function Form(ByVal b As Site, ByVal sPage As String, ByVal sQuery As String, ByVal sName As String) As J09Form
        Dim sHtml As String = b.GetPage(sPage, sQuery)
        ' A page that does not answer 200 stops the test here, before the form is searched for.
        Assert.Equal(200, b.Status)
        Return New J09Form(sPage, sHtml, sName)
    End Function

    ' The first group of a pattern in a text (a guid in a link or a Location header), decoded.
    Public Shared Function Find(ByVal sText As String, ByVal sPattern As String) As String
        Dim m As Match = Regex.Match(sText, sPattern)
        Assert.True(m.Success, "no " & sPattern)
        ' The group is URL-decoded, so a guid escaped in a link, such as %7B…%7D, comes back with
        ' its braces.
        Return HttpUtility.UrlDecode(m.Groups(1).Value)
    End Function

    ' A new project (made the current one), with a version and, if named, a module; returns their guids.
    Public Shared Function NewProject(ByVal b As Site, ByVal sName As String, ByVal sVersion As String, ByVal sModule As String) As String()
        ' Only pname is changed, and the other fields post as rendered. The new guid is then read
        ' from the pguid in the headers, up to & or whitespace.
        Form(b, "pman/proj_edit.aspx", "acttype=SUBMIT&act=ADD", "frmprojadd").SetField("pname", sName).Submit(b)
        Dim sP As String = Find(b.Headers, "pguid=([^&\s]+)")
        ' Opening main2 with lastpcd makes the project current, which later pages opened without a
        ' pguid use.
        b.GetPage("main2.aspx", "lastpcd=" & HttpUtility.UrlEncode(sP))
        Dim sV As String = "", sM As String = ""
        ' An empty version or module name skips its form and leaves "" in that slot of the result.
        If sVersion <> "" Then
            Form(b, "pman/pver_edit.aspx", "acttype=SUBMIT&act=ADD&pguid=" & HttpUtility.UrlEncode(sP), "frmpveradd").SetField("pvname", sVersion).Submit(b)
            sV = Find(b.Headers, "vguid=([^&\s]+)")
        End If
        If sModule <> "" Then
            Form(b, "pman/pmod_edit.aspx", "acttype=SUBMIT&act=ADD&pguid=" & HttpUtility.UrlEncode(sP), "frmpmodadd").SetField("pmname", sModule).Submit(b)
            sM = Find(b.Headers, "mguid=([^&\s]+)")
        End If
        Return New String() {sP, sV, sM}
    End Function

    ' A bug entered on the bug form; returns its guid (from the link the save page goes on to).
    Public Shared Function NewBug(ByVal b As Site, ByVal sVguid As String, ByVal sOutline As String, ByVal sDesc As String) As String
        ' Only the version, phase, language, outline and description are changed, and every other
        ' field posts as rendered.
        Dim sHtml As String = Form(b, "pprm/bugr_edit.aspx", "acttype=SUBMIT&act=B__N", "frmbgadd") _
            .SetField("vguid", sVguid).SetField("projphase", "TPCODING").SetField("testlanguage", "EN") _
            .SetField("bugroutline", sOutline).SetField("bugrdesc", sDesc).Submit(b)
        ' The answer carries a link with bguid, and the pattern stops at &, a quote or an
        ' apostrophe.
        Return Find(sHtml, "bguid=([^&'""]+)")
    End Function

    ''' <summary>
    ''' Encodes a single value, unlike J78.Q, which builds a whole lastpcd pair.
    ''' </summary>
    Public Shared Function Q(ByVal s As String) As String
        Return HttpUtility.UrlEncode(s)
    End Function
End Class

' Job 9: bug records.
Public Class Job09_BugRecordTests
    Inherits J09Steps

    <Fact>
    Public Sub TwoBugsEnteredOneDebuggedTestedClosedOneCopied()
        Dim b As Site = Site.Admin()
        Dim p As String() = NewProject(b, "J09 bugs", "V1.0", "Core")
        Dim sBug As String = NewBug(b, p(1), "Crash on save", "Stack trace 中")
        Dim sBug2 As String = NewBug(b, p(1), "Wrong total", "Sum is off")
        ' Both bugs are new, so the kwd filter alone keeps Crash on save and drops Wrong total.
        Dim sList As String = b.GetPage("pprm/bugr_list.aspx", "sstate=N&kwd=Crash")
        Assert.Contains("Crash on save", sList)
        Assert.DoesNotContain("Wrong total", sList)
        ' The list must also render its hidden context-menu block.
        Assert.Contains("<DIV id=oContext Style=""display:none;"">", sList)
        Assert.Contains("Wrong total", b.GetPage("pprm/bugr_list_ny.aspx"))
        ' The keyword is lower-case "crash", yet "Crash on save" is found.
        Assert.Contains("Crash on save", Form(b, "pprm/bugr_search.aspx", "", "frmbgadd").SetField("keyword", "crash").Submit(b))

        ' Confirmed, and the repair given to a new task: the bug is being fixed.
        Form(b, "pprm/bugr_edit.aspx", "bguid=" & Q(sBug) & "&state=N&acttype=MODIFY&act=B_N_Y", "frmbgadd") _
            .SetField("checkresult", "Confirmed").SetField("bugroccurphase", "TPCODING").SetField("sel_user_wk", Admin).Submit(b)
        Assert.Contains("Crash on save", b.GetPage("pprm/bugr_list_debug_nw.aspx"))
        Dim sFlow As String = b.GetPage("pprm/bugr_workflow.aspx", "bguid=" & Q(sBug))
        ' The work and task guids are read from the debug link on the workflow page. The tguid
        ' pattern also stops at a quote, where the link may end.
        Dim sWork As String = Find(sFlow, "bugr_debug\.aspx\?[^""]*wguid=([^&]+)")
        Dim sTask As String = Find(sFlow, "bugr_debug\.aspx\?[^""]*tguid=([^&""]+)")
        Dim sDebug As String = "bguid=" & Q(sBug) & "&wguid=" & Q(sWork) & "&tguid=" & Q(sTask)
        ' The repair is reported (W_P_N) with a change outline and hours, which puts the bug on
        ' the debugged list.
        Form(b, "pprm/bugr_debug.aspx", sDebug & "&state=P&acttype=REPORT_SUBMIT&act=W_P_N", "frmbgadd") _
            .SetField("changeoutline", "Null check added").SetField("worktime", "3").Submit(b)
        Assert.Contains("Crash on save", b.GetPage("pprm/bugr_list_debug_n.aspx"))
        ' The repair is accepted and the retest given to a new task.
        Form(b, "pprm/bugr_debug.aspx", sDebug & "&state=N&acttype=REPORT_MODIFY&act=W_N_Y", "frmbgadd") _
            .SetField("checkresult", "Fix accepted").SetField("txt_name", "Retest crash").SetField("sel_user_wk", Admin).Submit(b)
        Assert.Contains("Crash on save", b.GetPage("pprm/bugr_list_test_nw.aspx"))
        sFlow = b.GetPage("pprm/bugr_workflow.aspx", "bguid=" & Q(sBug))
        Dim sTest As String = "bguid=" & Q(sBug) & "&wguid=" & Q(Find(sFlow, "bugr_test\.aspx\?[^""]*wguid=([^&]+)")) & "&tguid=" & Q(Find(sFlow, "bugr_test\.aspx\?[^""]*tguid=([^&""]+)"))
        ' The retest is reported as passed (W_P_Y) on the retest's own work and task.
        Form(b, "pprm/bugr_test.aspx", sTest & "&state=P&acttype=REPORT_SUBMIT&act=W_P_Y", "frmbgadd") _
            .SetField("testresult", "Saves fine").SetField("isok", "Y").SetField("checkresult", "ok").Submit(b)
        ' The close is sent with state=V, the state the bug has reached after the passed retest.
        Form(b, "pprm/bugr_edit.aspx", "bguid=" & Q(sBug) & "&state=V&acttype=MODIFY&act=B_Y_O", "frmbgadd").SetField("checkresult", "Closed").Submit(b)

        Assert.Contains("Closed", b.GetPage("pprm/bugr_detail_top.aspx", "bguid=" & Q(sBug)))
        Dim sHistory As String = b.GetPage("pprm/pprm_his_list.aspx", "objtp=BUGR&bguid=" & Q(sBug))
        ' B_Y_M, B_M_R and B_R_V are never posted here, so they must have been written as the work
        ' moved on. The other three are the posted steps.
        For Each sStep As String In New String() {"B_N_Y", "B_Y_M", "W_P_N", "B_M_R", "B_R_V", "B_Y_O"}
            Assert.Contains(sStep, sHistory)
        Next
        Assert.Contains("Crash on save", b.GetPage("pprm/bugr_list.aspx", "sstate=O"))

        ' The other bug copied once, to the module and language picked.
        Dim sCopy As String = Form(b, "pprm/bugr_copy.aspx", "bguid=" & Q(sBug2), "frmCopy") _
            .SetField("version", p(1)).SetField("module", p(2)).SetField("language", "EN").Submit(b)
        Assert.Contains("Bug copy success: 1", sCopy)
        ' A kwd search now gives two rows titled Wrong total: the original and its copy.
        Assert.Equal(2, Regex.Matches(b.GetPage("pprm/bugr_list.aspx", "kwd=Wrong+total"), "title=""Wrong total""").Count)
        ' The copy and its original are both on the "new" list; the copy's code (the original's and A) finds the copy alone.
        Assert.Equal(2, Regex.Matches(b.GetPage("pprm/bugr_list_ny.aspx"), "title=""Wrong total""").Count)
        ' The copy's code is the original's code with A appended, where the original's code is the
        ' first bold text of its header; code X gives XA.
        Dim sCopyCd As String = Find(b.GetPage("pprm/bugr_detail_top.aspx", "bguid=" & Q(sBug2)), "<b>([^<]+)</b>") & "A"
        Dim sFound As String = b.GetPage("pprm/bugr_list_ny.aspx", "kwd=" & Q(sCopyCd))
        Assert.Contains(sCopyCd & "</a>", sFound)
        ' Searching for that code finds only the copy, since the original's code lacks the A.
        Assert.Equal(1, Regex.Matches(sFound, "title=""Wrong total""").Count)
    End Sub

    ' The save page refuses a form opened before someone else moved the bug on.
    <Fact>
    Public Sub FormOpenedBeforeTheBugMovedOnIsRefusedWithStateChanged()
        Dim b As Site = Site.Admin()
        Dim p As String() = NewProject(b, "J09 stale", "V1.0", "")
        Dim sBug As String = NewBug(b, p(1), "Slow start", "Takes a minute")
        ' fLate is rendered with state N before the B_N_W post moves the bug, so what it sends is
        ' out of date.
        Dim fLate As J09Form = Form(b, "pprm/bugr_edit.aspx", "bguid=" & Q(sBug) & "&state=N&acttype=MODIFY&act=B_N_Y", "frmbgadd")
        Form(b, "pprm/bugr_edit.aspx", "bguid=" & Q(sBug) & "&state=N&acttype=MODIFY&act=B_N_W", "frmbgadd").SetField("checkresult", "Need logs").Submit(b)
        ' The refusal names the bug's new state, and the bug then lists as waiting.
        Assert.Contains("State changed to Waiting", fLate.SetField("checkresult", "Confirmed").Submit(b))
        Assert.Contains("Slow start", b.GetPage("pprm/bugr_list_wcy.aspx"))
    End Sub

    ' Copying needs a version picked; a project without versions still opens the copy form.
    <Fact>
    Public Sub CopyWithoutVersionPickedSaysSoAndCopiesNothing()
        Dim b As Site = Site.Admin()
        NewProject(b, "J09 copy", "", "")
        ' With no version made, the bug is entered with an empty vguid.
        Dim sBug As String = NewBug(b, "", "Typo in title", "Titel")
        Dim f As J09Form = Form(b, "pprm/bugr_copy.aspx", "bguid=" & Q(sBug), "frmCopy")
        ' The form is sent as rendered, with no version picked, and the page answers with its
        ' message.
        Assert.Contains("Bug copy version", f.Submit(b))
        ' The list still counts one record, so nothing was copied.
        Assert.Contains("1 records", b.GetPage("pprm/bugr_list.aspx"))
    End Sub

    ' The admin of one project sees its names as written on the copy form, and neither copies a
    ' report of another project nor lists that report's requirements.
    <Fact>
    Public Sub ProjectAdminReachesOnlyHisOwnProjectsReportsAndSeesItsNamesAsWritten()
        Dim sGuid As String = Nothing
        ' SignIn fills sGuid with the new user's guid, which is used below to make that user admin
        ' of one project.
        Dim u As Site = UserProbe.SignIn("J09PADM", "pw", sGuid)
        Dim b As Site = Site.Admin()
        ' The version and module names contain &, so the copy form must show them escaped as
        ' &amp;.
        Dim pMine As String() = NewProject(b, "J09 mine", "R&D", "Q&A")
        ' Only pMine gets the user as padmin, and pTheirs keeps its defaults.
        Form(b, "pman/proj_edit.aspx", "acttype=MODIFY&act=EDIT&pguid=" & Q(pMine(0)), "frmprojadd").SetField("padmin", sGuid).Submit(b)
        Dim sMine As String = NewBug(b, pMine(1), "My crash", "Bang")
        Dim pTheirs As String() = NewProject(b, "J09 theirs", "V1.0", "Core")
        Dim sTheirs As String = NewBug(b, pTheirs(1), "Their crash", "Boom")
        Dim sForm As String = u.GetPage("pprm/bugr_copy.aspx", "pguid=" & Q(pMine(0)) & "&bguid=" & Q(sMine))
        Assert.Contains(">R&amp;D</font>", sForm)
        Assert.Contains(">Q&amp;A</font>", sForm)
        ' The post names pMine in pguid but the other project's bug. The next line shows the bug
        ' still appears once.
        Assert.DoesNotContain("Bug copy success", u.PostPage("pprm/bugr_copy.aspx", Site.Form("iscopy", "Y", "version", pMine(1), "module", pMine(2), "language", "EN"), "pguid=" & Q(pMine(0)) & "&bguid=" & Q(sTheirs)))
        Assert.Equal(1, Regex.Matches(b.GetPage("pprm/bugr_list.aspx", "kwd=Their+crash"), "title=""Their crash""").Count)
        ' Converting as ADMIN gives the other project's bug a linked requirement, so the user's
        ' link page has something to hide.
        Form(b, "pprm/bugr_edit.aspx", "bguid=" & Q(sTheirs) & "&state=N&acttype=CONVERT&act=B_CONVERT_Z", "frmbgadd").SetField("checkresult", "A feature").Submit(b)
        Assert.Matches("showdetailreqr\(\d+", b.GetPage("pprm/bugr_link_reqr.aspx", "bguid=" & Q(sTheirs)))
        ' ADMIN sees the requirement link, while the user, opening the page under pMine, must not.
        Assert.DoesNotMatch("showdetailreqr\(\d+", u.GetPage("pprm/bugr_link_reqr.aspx", "pguid=" & Q(pMine(0)) & "&bguid=" & Q(sTheirs)))
        UserProbe.SignOut(u)
    End Sub

    ' A bug turned into a requirement keeps its description (through the field codec) and its
    ' user-defined field, and the requirement links back to it.
    <Fact>
    Public Sub ConvertedBugBecomesLinkedRequirementWithItsFields()
        Dim b As Site = Site.Admin()
        Dim p As String() = NewProject(b, "J09 convert", "V1.0", "")
        ' Importing fills the project's bug fields, and the first udfguid on the list is then
        ' edited to be valid with length 20.
        b.GetPage("pman/pudf_edit.aspx", "acttype=FUNCTION&act=IMPORT&objtp=BUGR&pguid=" & Q(p(0)))
        Dim sUdf As String = Find(b.GetPage("pman/pudf_list.aspx", "objtp=BUGR&pguid=" & Q(p(0))), "udfguid=([^&""']+)")
        Form(b, "pman/pudf_edit.aspx", "acttype=MODIFY&act=EDIT&objtp=BUGR&pguid=" & Q(p(0)) & "&udfguid=" & Q(sUdf), "frmpfilesadd") _
            .SetField("shortdesc", "Build").SetField("isvalid", "Y").SetField("udflength", "20").Submit(b)
        Dim sHtml As String = Form(b, "pprm/bugr_edit.aspx", "acttype=SUBMIT&act=B__N", "frmbgadd") _
            .SetField("vguid", p(1)).SetField("projphase", "TPCODING").SetField("testlanguage", "EN") _
            .SetField("bugroutline", "Export as PDF").SetField("bugrdesc", "Wanted by 客户").SetField("SODICKudf1", "build 42").Submit(b)
        Dim sBug As String = Find(sHtml, "bguid=([^&'""]+)")
        Assert.Contains("build 42", b.GetPage("pprm/bugr_edit.aspx", "bguid=" & Q(sBug)))
        ' After the convert, the bug's header shows it as Suspended.
        Form(b, "pprm/bugr_edit.aspx", "bguid=" & Q(sBug) & "&state=N&acttype=CONVERT&act=B_CONVERT_Z", "frmbgadd").SetField("checkresult", "A feature").Submit(b)
        Assert.Contains("Suspended", b.GetPage("pprm/bugr_detail_top.aspx", "bguid=" & Q(sBug)))
        ' The requirement guid is the quoted second argument of showdetailreqr on the bug's link
        ' page.
        Dim sRguid As String = Find(b.GetPage("pprm/bugr_link_reqr.aspx", "bguid=" & Q(sBug)), "showdetailreqr\(\d+, *'([^']+)'")
        ' The requirement's form must show the bug's description as it was entered.
        Assert.Contains("Wanted by 客户", b.GetPage("pprm/reqr_edit.aspx", "rguid=" & Q(sRguid)))
    End Sub

    ' With the last version made invalid (listed first on the copy form), every valid version is still offered.
    <Fact>
    Public Sub CopyFormOffersEachValidVersionPastAnInvalidOne()
        Dim b As Site = Site.Admin()
        Dim p As String() = NewProject(b, "J09 versions", "V1", "")
        ' V4 old is added last and made invalid, and the comment above this test says the copy
        ' form lists it first.
        For Each sV As String In New String() {"V2", "V3", "V4 old"}
            Form(b, "pman/pver_edit.aspx", "acttype=SUBMIT&act=ADD&pguid=" & Q(p(0)), "frmpveradd").SetField("pvname", sV) _
                .SetField("isvalid", If(sV = "V4 old", "N", "Y")).Submit(b)
        Next
        Dim sForm As String = b.GetPage("pprm/bugr_copy.aspx", "bguid=" & Q(NewBug(b, p(1), "Copy me", "Anywhere")))
        ' V1 is matched with its guid as the value, and V3 stands for the versions past the
        ' invalid one.
        Assert.Contains("value=""" & p(1) & """>V1</font>", sForm)
        Assert.Contains(">V3</font>", sForm)
        Assert.DoesNotContain("V4 old", sForm)
    End Sub

End Class
