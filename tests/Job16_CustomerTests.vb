Imports System.Text.RegularExpressions
Imports Xunit

' Job 16: customers, their events and contracts, and the provinces they use, kept through the pcrm pages.
Public Class Job16_CustomerTests


    ' cust_edit's add form; the guid comes back in the redirect to the customer's detail frame.
    Private Shared Function AddCustomer(ByVal b As Site, ByVal sName As String, ByVal sRelation As String, ByVal sProvince As String) As String
        ' custcd is posted empty with chk_custcd Y, as the add form posts it. The country is
        ' always country__CN, so sProvince must be a rescode under it, such as country_CN_BJ or
        ' the country_CN_J16 that the first test creates.
        b.PostPage("pcrm/cust_edit.aspx", Site.Form("custcd", "", "chk_custcd", "Y", "custname", sName, "crelation", sRelation, "ctype", "A", _
            "ccountry", "country__CN", "cprovince", sProvince, "ctraceuser", Site.AdminGuid, "state", "Y"), "acttype=SUBMIT&act=ADD&submit=Y&cguid=")
        ' The guid is read, braces included, from the cguid in the redirect headers. The result is
        ' empty when the headers carry no cguid.
        Return Regex.Match(b.Headers, "cguid=(\{[^&]+\})").Groups(1).Value
    End Function

    ''' <summary>
    ''' EscapeDataString turns the guid's braces into %7B and %7D, so the guid goes through the
    ''' query string intact.
    ''' </summary>
    Private Shared Function Q(ByVal sGuid As String) As String
        Return "cguid=" & Uri.EscapeDataString(sGuid)
    End Function

    <Fact>
    Public Sub TwoCustomersInTwoProvincesWithAnEventAndAContractEachAreListedAndCounted()
        Dim b As Site = Site.Admin()
        ' Adding code J16 under country CN gives the province the rescode country_CN_J16, which
        ' Beta and the search below post as cprovince.
        b.PostPage("pcrm/province_edit.aspx", Site.Form("catecode", "J16", "new_res_1250", "Sixteenshire", "sort_id", "3", "isvalid", "on"), "gp=country&catecode=CN&action=add&upd=1")
        ' A successful save redirects to the province list of the same country.
        Assert.Contains("Location: /prm/pcrm/province_list.aspx?gp=country&catecode=CN", b.Headers)
        Assert.Contains("Sixteenshire", b.GetPage("pcrm/province_list.aspx", "gp=country&catecode=CN"))
        ' The customer add form must already offer the new province.
        Assert.Contains("Sixteenshire", b.GetPage("pcrm/cust_edit.aspx", "acttype=SUBMIT&act=ADD"))

        ' Alpha uses country_CN_BJ, whose edit page shows Beijing. Beta uses the new province, so
        ' the search at the end can tell the two apart.
        Dim sA As String = AddCustomer(b, "J16 Alpha", "PARTNER", "country_CN_BJ")
        Dim sB As String = AddCustomer(b, "J16 Beta", "PARTNER", "country_CN_J16")
        ' Each customer gets one visit and one contract, posted with its guid both in the form and
        ' in the query, so each list below shows two rows.
        For Each c As String In New String() {sA, sB}
            b.PostPage("pcrm/cevent_edit.aspx", Site.Form("eventcd", "", "chk_eventcd", "Y", "txtcustid1", c, "eoutline", "J16 visit", "eventtype", "VISIT", _
                "eventdate", "2026-03-02", "custmember", Site.AdminGuid, "custcontact", "Ann", "eventfee", "10"), "acttype=SUBMIT&act=ADD&submit=Y&" & Q(c))
            b.PostPage("pcrm/ccontract_edit.aspx", Site.Form("concd", "", "chk_concd", "Y", "txtcustid2", c, "conname", "J16 deal", "concontact", "Bob", _
                "conmember", Site.AdminGuid, "condate", "2026-03-03", "state", "Y"), "acttype=SUBMIT&act=ADD&submit=Y&" & Q(c))
        Next

        Dim sList As String = b.GetPage("pcrm/cust_list.aspx", "kwd=J16")
        Assert.Contains("J16 Alpha", sList)
        Assert.Contains("J16 Beta", sList)
        ' The list's CSV export is a file of its rows.
        Dim sCsv As String = b.GetPage("pcrm/cust_list.aspx", "kwd=J16&showtype=CSV")
        ' The CSV export answers with a download header whose file name starts with cust_list.
        Assert.Contains("attachment;filename=""cust_list.", b.Headers)
        Assert.Contains("J16 Alpha", sCsv)
        Assert.Contains("J16 Beta", sCsv)
        Assert.Contains("Beijing", b.GetPage("pcrm/cust_edit.aspx", Q(sA)))
        Assert.Contains("Sixteenshire", b.GetPage("pcrm/cust_edit.aspx", Q(sB)))
        ' The link pages are per customer: B's event page and A's contract page each show the one
        ' row added for that customer.
        Assert.Contains("J16 visit", b.GetPage("pcrm/cust_link_event.aspx", Q(sB)))
        Assert.Contains("J16 deal", b.GetPage("pcrm/cust_link_contract.aspx", Q(sA)))
        ' Counting matches rather than using Contains proves each event, and below each contract,
        ' appears once: one per customer.
        Assert.Equal(2, Regex.Matches(b.GetPage("pcrm/cevent_list.aspx", "kwd=J16"), "J16 visit").Count)
        Assert.Equal(2, Regex.Matches(b.GetPage("pcrm/ccontract_list.aspx", "kwd=J16"), "J16 deal").Count)
        ' The detail frame's tabs turn yellow where the customer has events or contracts.
        Assert.Contains("SetStyle('1', '', true)", b.GetPage("pcrm/cust_detail_top.aspx", "m=1&" & Q(sA)))
        ' With guidlist A,B and recnum 1, the frame's script array holds B, the second entry, at
        ' index 1.
        Assert.Contains("aGuidArray[1] = '" & sB & "'", b.PostPage("pcrm/cust_detail_frame.aspx", Site.Form("recnum", "1", "guidlist", sA & "," & sB)))
        ' The statistics count the two partners; the search finds the one in the new province.
        Assert.Matches("Partner\s*</span></td>.*?<b>2</b>", Regex.Replace(b.GetPage("pcrm/cust_stat.aspx", "cate=cust_relation"), "\s+", " "))
        ' Keyword J16 alone would match both customers; the cprovince filter leaves only Beta.
        Dim sFound As String = b.PostPage("pcrm/cust_search.aspx", Site.Form("keyword", "J16", "cprovince", "country_CN_J16"), "submit=Y")
        Assert.Contains("J16 Beta", sFound)
        Assert.DoesNotContain("J16 Alpha", sFound)
    End Sub

    <Fact>
    Public Sub ACustomerWithEventsIsKeptWithTheMessageAndOneWithoutIsDeleted()
        Dim b As Site = Site.Admin()
        Dim sKept As String = AddCustomer(b, "J16 Kept", "CUSTOMER", "country_CN_SH")
        b.PostPage("pcrm/cevent_edit.aspx", Site.Form("txtcustid1", sKept, "eoutline", "J16 call", "eventtype", "PHONE", "eventdate", "2026-04-01", "custmember", Site.AdminGuid), "acttype=SUBMIT&act=ADD&submit=Y&" & Q(sKept))
        ' A user without event rights who is not the event's member neither edits nor deletes it.
        Dim sEvent As String = Uri.EscapeDataString(Regex.Match(b.GetPage("pcrm/cust_link_event.aspx", Q(sKept)), "showdetailcevent\('([^']+)'").Groups(1).Value)
        Dim sGuid As String = Nothing
        Dim u As Site = UserProbe.SignIn("J16U", "pw", sGuid)
        ' J16U names himself as member in this edit, yet the event stays unchanged, as the admin's
        ' read below shows.
        u.PostPage("pcrm/cevent_edit.aspx", Site.Form("txtcustid1", sKept, "eoutline", "J16 changed", "eventtype", "PHONE", "eventdate", "2026-04-01", "custmember", sGuid), "acttype=MODIFY&act=EDIT&submit=Y&eguid=" & sEvent)
        u.GetPage("pcrm/cevent_edit.aspx", "acttype=DELETE&act=DELETE&eguid=" & sEvent)
        UserProbe.SignOut(u)
        ' Read by the admin after J16U signs out: the outline is unchanged, so neither the edit
        ' nor the delete took effect.
        Assert.Contains("J16 call", b.GetPage("pcrm/cevent_edit.aspx", "eguid=" & sEvent))
        Dim sGone As String = AddCustomer(b, "J16 Gone", "CUSTOMER", "country_CN_SH")
        ' Deleting a customer that still has an event answers with this message and keeps the
        ' customer, as the list check confirms.
        Assert.Contains("Cust D error event", b.GetPage("pcrm/cust_edit.aspx", "acttype=DELETE&act=DELETE&" & Q(sKept)))
        ' J16 Gone has no events or contracts, so its delete goes through.
        b.GetPage("pcrm/cust_edit.aspx", "acttype=DELETE&act=DELETE&" & Q(sGone))
        Dim sList As String = b.GetPage("pcrm/cust_list.aspx", "kwd=J16")
        Assert.Contains("J16 Kept", sList)
        Assert.DoesNotContain("J16 Gone", sList)
    End Sub

    <Fact>
    Public Sub AProvinceCodeAddedTwiceGivesTheDatabaseMessage()
        Dim b As Site = Site.Admin()
        Dim sForm As String = Site.Form("catecode", "J16X", "new_res_1250", "Twiceland", "sort_id", "4", "isvalid", "on")
        b.PostPage("pcrm/province_edit.aspx", sForm, "gp=country&catecode=CN&action=add&upd=1")
        ' The same code posted a second time fails in the database, and the page shows its general
        ' message instead of adding a row.
        Assert.Contains("Database error.", b.PostPage("pcrm/province_edit.aspx", sForm, "gp=country&catecode=CN&action=add&upd=1"))
        ' Exactly one Twiceland row means the failed insert left nothing behind.
        Assert.Equal(1, Regex.Matches(b.GetPage("pcrm/province_list.aspx", "gp=country&catecode=CN"), "Twiceland").Count)
        ' Another entry edited to the same code gets the message too; an entry keeps its own code.
        b.PostPage("pcrm/province_edit.aspx", Site.Form("catecode", "J16Y", "new_res_1250", "Onceland", "sort_id", "4", "isvalid", "on"), "gp=country&catecode=CN&action=add&upd=1")
        ' Editing the J16Y entry (rescode country_CN_J16Y) to code J16X collides with the first
        ' entry.
        Assert.Contains("Database error.", b.PostPage("pcrm/province_edit.aspx", Site.Form("catecode", "J16X", "new_res_1250", "Onceland", "sort_id", "4", "isvalid", "on"), "gp=country&catecode=CN&action=edit&upd=1&rescode=country_CN_J16Y"))
        ' Saving J16Y under its own code with a new name succeeds, so the duplicate check does not
        ' count an entry against itself.
        b.PostPage("pcrm/province_edit.aspx", Site.Form("catecode", "J16Y", "new_res_1250", "Onceland2", "sort_id", "4", "isvalid", "on"), "gp=country&catecode=CN&action=edit&upd=1&rescode=country_CN_J16Y")
        Assert.Contains("Onceland2", b.GetPage("pcrm/province_list.aspx", "gp=country&catecode=CN"))
        Assert.Equal(1, Regex.Matches(b.GetPage("pcrm/province_list.aspx", "gp=country&catecode=CN"), "Twiceland").Count)
    End Sub
End Class
