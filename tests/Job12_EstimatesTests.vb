Imports Xunit

' Job 12: estimates of a project version, entered on the estimate form, saved by estimate_edit_back
' and moved along their workflow.
Public Class Job12_EstimatesTests
    ' An estimate entered on the form of a version; gives its guid.
    Private Shared Function AddEstimate(ByVal b As Site, ByVal p As String, ByVal v As String, ByVal sChance As String, ByVal sHours As String, ByVal sFinish As String) As String
        ' The new-estimate form is fetched first, and its frmbgadd fields are posted to the back
        ' page with this estimate's chance, hours and finish date.
        Dim sForm As String = b.GetPage("pman/estimate_edit.aspx", "acttype=SUBMIT&act=E__N&pguid=" & p & "&vguid=" & v)
        Dim sBack As String = b.PostPage("pman/estimate_edit_back.aspx", Fields(sForm, "frmbgadd", "estimate_chance=" & sChance, "estimate_size=20", _
                        "estimate_worktime=" & sHours, "estimate_finishdate=" & sFinish, "new_worktime_warp=15", "new_span_warp=5", "new_max_worktime=200"))
        ' Checking the save here stops a failed save from showing up later as an empty guid.
        Assert.Contains("Update success", sBack)
        ' The guid is read from the back page's links with its braces still URL-encoded
        ' (%7b...%7d), which is the form later query strings pass it in.
        Return PageForm.Find(sBack, "eguid=(%7b[^&']*%7d)")
    End Function

    ' Moves an estimate along its workflow from its own form.
    Private Shared Function Move(ByVal b As Site, ByVal p As String, ByVal e As String, ByVal sState As String, ByVal sAction As String) As String
        ' The state and act in the query choose the workflow step, and the back page saves it with
        ' the action name as confirm_memo.
        Dim sForm As String = b.GetPage("pman/estimate_edit.aspx", "pguid=" & p & "&eguid=" & e & "&state=" & sState & "&acttype=MODIFY&act=" & sAction)
        Return b.PostPage("pman/estimate_edit_back.aspx", Fields(sForm, "frmbgadd", "confirm_memo=" & sAction))
    End Function

    <Fact>
    Public Sub LaterOfTwoEstimatesIsShownAsCurrent()
        Dim b As Site = Site.Admin()
        Dim p As String = AddProject(b, "J12 Estimated", "Y")
        Dim v As String = AddVersion(b, p, "J12 V1")
        AddEstimate(b, p, v, "J12 first", "150", "2027-02-15")
        ' Waiting over a second keeps the two entries apart in time, because the later one must be
        ' shown first and as current.
        Threading.Thread.Sleep(1100)
        AddEstimate(b, p, v, "J12 second", "180", "2027-02-28")

        Dim sList As String = b.GetPage("pman/estimate_list.aspx", "cboProject=" & p & "&cboVersion=" & v)
        ' IndexOf gives -1 when the text is missing, so the "> 0" check also proves "J12 second"
        ' is listed before "J12 first" is compared.
        Assert.True(sList.IndexOf("J12 second") < sList.IndexOf("J12 first") AndAlso sList.IndexOf("J12 second") > 0)
        Assert.Contains(">180</TD>", sList)
        ' The current-state list must show only the newer of the two estimates.
        Dim sCurrent As String = b.PostPage("pman/proj_current_state_list.aspx", "cboProject=" & p & "&cboVersion=" & v & "&padmin=", "flag=Y")
        Assert.Contains("J12 second", sCurrent)
        Assert.DoesNotContain("J12 first", sCurrent)
    End Sub

    <Fact>
    Public Sub ApprovalCopiesTheEstimateOntoTheVersion()
        Dim b As Site = Site.Admin()
        Dim p As String = AddProject(b, "J12 Approved", "Y")
        Dim v As String = AddVersion(b, p, "J12 V1")
        Dim e As String = AddEstimate(b, p, v, "J12 agreed", "240", "2027-03-10")
        ' The approve button E_N_O must be on the new estimate's form before the move from state N
        ' is tried.
        Assert.Contains("name=""E_N_O""", b.GetPage("pman/estimate_edit.aspx", "pguid=" & p & "&eguid=" & e))
        Assert.Contains("Update success", Move(b, p, e, "N", "E_N_O"))

        ' After approval, the version's form carries the estimate's chance, finish date and hours.
        Dim sVersion As String = b.GetPage("pman/pver_edit.aspx", "pguid=" & p & "&vguid=" & v)
        Assert.Contains("value=""J12 agreed""", sVersion)
        Assert.Contains("value=""2027-03-10""", sVersion)
        Assert.Contains("value=""240""", sVersion)
    End Sub

    <Fact>
    Public Sub ApprovedEstimateIsNotReopenedWhileANewerOneWaits()
        Dim b As Site = Site.Admin()
        Dim p As String = AddProject(b, "J12 Waiting", "Y")
        Dim v As String = AddVersion(b, p, "J12 V1")
        Dim e As String = AddEstimate(b, p, v, "J12 old", "100", "2027-02-01")
        ' The old estimate is approved (N to O) before a newer one waits in N.
        Move(b, p, e, "N", "E_N_O")
        AddEstimate(b, p, v, "J12 new", "120", "2027-02-10")

        ' Reopening the approved estimate is refused with a count of one waiting N estimate, and
        ' it stays listed in state O.
        Assert.Contains("N estimate (1)", Move(b, p, e, "O", "E_O_W"))
        Assert.Contains("J12 old", b.GetPage("pman/estimate_list.aspx", "cboProject=" & p & "&cboVersion=" & v & "&cboState=O"))
        Dim sWaiting As String = b.GetPage("pman/estimate_list.aspx", "hidAct=UNCONFIRM")
        Assert.Contains("J12 new", sWaiting)
        Assert.DoesNotContain("J12 old", sWaiting)
    End Sub
End Class
