Imports Xunit
Imports System.Text.RegularExpressions

' Job 6: project versions, the module tree and the tree frames of each record kind.
Public Class Job06_VersionsModulesTests
    ' A module added through its form; gives its guid.
    Private Shared Function AddModule(ByVal b As Site, ByVal sPguid As String, ByVal sName As String, ByVal sParent As String) As String
        ' The add form is fetched first so that Fields can carry its hidden inputs into the post.
        ' Only pmname and mparent are changed, and an empty parent adds the module at the top of
        ' the tree.
        Dim sForm As String = b.GetPage("pman/pmod_edit.aspx", "acttype=SUBMIT&act=ADD&pguid=" & sPguid)
        ' The query repeats pguid with an empty mguid and submit=Y beside acttype and act, as the
        ' form's own post does.
        b.PostPage("pman/pmod_edit.aspx", Fields(sForm, "frmpmodadd", "pmname=" & sName, "mparent=" & sParent), "pguid=" & sPguid & "&mguid=&acttype=SUBMIT&act=ADD&submit=Y")
        ' The new module's guid is read from the response headers after the save, taken from the
        ' first braced mguid there.
        Return PageForm.Find(b.Headers, "mguid=(\{[^}&]*\})")
    End Function

    <Fact>
    Public Sub VersionAndTwoLevelModuleTreeShowInTheTreeFrames()
        Dim b As Site = Site.Admin()
        Dim p As String = AddProject(b, "J6 Tree")
        Dim v As String = AddVersion(b, p, "J6 V1")
        Assert.Contains("J6 V1", b.GetPage("pman/pver_list.aspx", "pguid=" & p))
        Assert.Contains("value=""J6 V1""", b.GetPage("pman/pver_edit.aspx", "pguid=" & p & "&vguid=" & v))

        Dim m1 As String = AddModule(b, p, "J6 Core", "")
        AddModule(b, p, "J6 Engine", m1)
        ' The "|- " before the link marks an indented row of the module list, so this match shows
        ' J6 Engine was saved under J6 Core rather than at the top.
        Assert.Matches("\|- <a href=""pmod_edit.aspx[^""]*"">J6 Engine</a>", b.GetPage("pman/pmod_list.aspx", "pguid=" & p))
        ' Each of the three record kinds has its own tree, and all of them must show the same
        ' two-level module tree.
        For Each sType As String In New String() {"bugr", "chkr", "reqr"}
            Dim sTree As String = b.GetPage("pprm/pmod_treeshow.aspx", "type=" & sType & "&pguid=" & p)
            Assert.Contains(">J6 Core (0)</a>", sTree)
            ' The title holds the path from the root joined by backslashes, \J6 Core\J6 Engine,
            ' which proves the second module sits under the first.
            Assert.Contains("title=""\J6 Core\J6 Engine""", sTree)
            ' Each per-kind frame page must point its tree at pmod_treeshow with its own type.
            Assert.Contains("pmod_treeshow.aspx?type=" & sType, b.GetPage("pprm/pmod_treeframe_" & sType & ".aspx", "pguid=" & p))
        Next
        ' The generic frame takes the kind as a type parameter and must build the same link as
        ' pmod_treeframe_bugr.
        Assert.Contains("pmod_treeshow.aspx?type=bugr", b.GetPage("pprm/pmod_treeframe.aspx", "type=bugr&pguid=" & p))
        b.GetPage("pprm/reqr_list.aspx", "pguid=" & p & "&mguid=" & m1)
        ' Only the Location header is checked: opening the requirement list with a module chosen
        ' redirects to reqr_list_ny.
        Assert.Contains("Location: /prm/pprm/reqr_list_ny.aspx?pguid=", b.Headers)
        ' The per-module survey counts the user's vote for a module of the menu.
        b.PostPage("pprm/module_research.aspx", "issubmit=Y&menucd=HOMEPAGES_A&HOMEPAGES_A=B&HOMEPAGES_A_satisfaction=4&memo=J6")
        ' Option B must come back rendered checked, and the first bracketed figure after it must
        ' be 1, the one vote just posted.
        Assert.Matches("checked id='HOMEPAGES_A_B'[^(]*\(1\)", b.GetPage("pprm/module_research.aspx"))
    End Sub

    <Fact>
    Public Sub TakenVersionNameAndSelfAsPreviousVersionAreRefused()
        Dim b As Site = Site.Admin()
        Dim p As String = AddProject(b, "J6 Versions")
        Dim v As String = AddVersion(b, p, "J6 V1")
        Dim sForm As String = b.GetPage("pman/pver_edit.aspx", "acttype=SUBMIT&act=ADD&pguid=" & p)
        ' A second version with a name already used in the project is refused with the page's
        ' message.
        Assert.Contains("Version exsit", b.PostPage("pman/pver_edit.aspx", Fields(sForm, "frmpveradd", "pvname=J6 V1"), "pguid=" & p & "&vguid=&acttype=SUBMIT&act=ADD&submit=Y"))
        Dim sEdit As String = b.GetPage("pman/pver_edit.aspx", "acttype=MODIFY&act=EDIT&pguid=" & p & "&vguid=" & v)
        ' The edit form of v is posted with v itself as its previous version, which the page
        ' refuses.
        Assert.Contains("Version prevguid", b.PostPage("pman/pver_edit.aspx", Fields(sEdit, "frmpveradd", "prevguid=" & v), "pguid=" & p & "&vguid=" & v & "&acttype=MODIFY&act=EDIT&submit=Y"))
        ' Assert.Single over the list proves that the refused add left exactly one J6 V1 row.
        Assert.Single(Regex.Matches(b.GetPage("pman/pver_list.aspx", "pguid=" & p), ">J6 V1<"))
    End Sub

    <Fact>
    Public Sub ModulesAddedInABatchGoUnderTheParentAndOneWithChildrenIsKept()
        Dim b As Site = Site.Admin()
        Dim p As String = AddProject(b, "J6 Batch")
        Dim m1 As String = AddModule(b, p, "J6 Root", "")
        Dim sBatch As String = b.GetPage("pman/pmod_edit_batch.aspx", "mpguid=" & p)
        ' The batch page posts back to itself, so its __VIEWSTATE is sent back escaped, and the
        ' parent dropdown is set to m1 for the rows.
        Dim sState As String = "__VIEWSTATE=" & Uri.EscapeDataString(PageForm.Find(sBatch, "id=""__VIEWSTATE"" value=""([^""]*)""")) & "&ddlParentModule=" & Uri.EscapeDataString(m1)
        ' With no row named, the post is answered with a script alert instead of a save.
        Assert.Contains("alert('Batch module error')", b.PostPage("pman/pmod_edit_batch.aspx", sState & "&btnOK=OK", "mpguid=" & p))
        ' The grid's rows are addressed by their control names, dgModule$ctl01 and dgModule$ctl02,
        ' and both take the m1 parent chosen above.
        b.PostPage("pman/pmod_edit_batch.aspx", sState & "&dgModule$ctl01$txtModuleName=J6 Left&dgModule$ctl02$txtModuleName=J6 Right&btnOK=OK", "mpguid=" & p)
        Dim sTree As String = b.GetPage("pprm/pmod_treeshow.aspx", "type=bugr&pguid=" & p)
        Assert.Contains("title=""\J6 Root\J6 Left""", sTree)
        Assert.Contains("title=""\J6 Root\J6 Right""", sTree)

        ' Deleting a module that has children is refused with a message, and the next line shows
        ' the module still in the tree.
        Assert.Contains("Module delete child", b.GetPage("pman/pmod_edit.aspx", "acttype=DELETE&act=DELETE&pguid=" & p & "&mguid=" & m1))
        Assert.Contains(">J6 Root (0)</a>", b.GetPage("pprm/pmod_treeshow.aspx", "type=bugr&pguid=" & p))
        ' A delete asked under another project leaves this project's module.
        Dim m2 As String = AddModule(b, p, "J6 Spare", "")
        ' The delete is asked under a freshly made other project's guid, while m2 belongs to p, so
        ' J6 Spare must still show in p's tree.
        b.GetPage("pman/pmod_list.aspx", "type=delete&pguid=" & AddProject(b, "J6 Other") & "&mguid=" & m2)
        Assert.Contains(">J6 Spare (0)</a>", b.GetPage("pprm/pmod_treeshow.aspx", "type=bugr&pguid=" & p))
    End Sub
End Class
