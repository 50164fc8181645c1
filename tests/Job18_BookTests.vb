Imports System.Text.RegularExpressions
Imports Xunit

' Job 18: books kept through bookr_edit, lent and returned through bookr_management, their history in bookr_history.
Public Class Job18_BookTests


    ' bookr_edit's add form; the guid comes back in the redirect to the book's detail frame.
    Private Shared Function AddBook(ByVal b As Site, ByVal sName As String) As String
        ' bklabel is posted empty with chk_bklabel Y. There is one copy (totalnumber 1) with disk
        ' code media_BOOK_TECH, which the view page shows as Technical.
        b.PostPage("pother/bookr_edit.aspx", Site.Form("bklabel", "", "chk_bklabel", "Y", "state", "Y", "bkname", sName, "volume", "1", "bklangtype", "EN", _
            "bkcatetype", "media__BOOK", "bkdisk", "media_BOOK_TECH", "bkprice", "20", "totalnumber", "1", "buyer", Site.AdminGuid, "bkplace", "Shelf 1", _
            "uguid", Site.AdminGuid, "btime", "2026-03-01", "mtime", "2026-03-01"), "acttype=SUBMIT&act=ADD&submit=Y&bguid=")
        ' Returned as bguid= plus the escaped guid, ready to append to any bookr page.
        Return "bguid=" & Uri.EscapeDataString(Regex.Match(b.Headers, "bguid=(\{[^&]+\})").Groups(1).Value)
    End Function

    Private Shared Sub Lend(ByVal b As Site, ByVal q As String, ByVal sDay As String)
        ' Borrow time and btime are 10:00 on the given day, and the planned return is always 9
        ' March at 10:00. q names the book, and submit=Y makes the page save.
        b.PostPage("pother/bookr_management.aspx", Site.Form("borrower", Site.AdminGuid, "borrowdate", sDay & " 10:00:00", "preturndate", "2026-03-09 10:00:00", _
            "uguid", Site.AdminGuid, "btime", sDay & " 10:00:00", "borrowdesc", "J18 lent"), q & "&submit=Y")
    End Sub

    <Fact>
    Public Sub ABookLentAndReturnedShowsBothInItsHistory()
        Dim b As Site = Site.Admin()
        Dim q As String = AddBook(b, "J18 Handbook")
        Assert.Contains("Technical", b.GetPage("pother/bookr_edit.aspx", "act=view&acttype=view&" & q))
        ' Substring(6) drops the six characters of bguid=, and unescaping gives back the braced
        ' guid that the frame must contain.
        Assert.Contains(Uri.UnescapeDataString(q.Substring(6)), b.GetPage("pother/bookr_detail_frame.aspx", q))
        ' Before any loan, the management page offers the borrow form.
        Assert.Contains("name=""borrower""", b.GetPage("pother/bookr_management.aspx", q))
        Lend(b, q, "2026-03-02")
        ' Collapsed whitespace lets one regex check the title, state and borrower in row order.
        Assert.Matches("J18 Handbook.*Borrowed.*Administrator", Regex.Replace(b.GetPage("pother/bookr_list.aspx", "sKeyWord=J18+Handbook"), "\s+", " "))
        ' While the book is out, the page offers the return of that loan.
        Dim sOut As String = b.GetPage("pother/bookr_management.aspx", q)
        Assert.Contains("name=""returndate""", sOut)
        Assert.DoesNotContain("No such record.", sOut)
        ' The same page and submit take the return while a loan is open.
        b.PostPage("pother/bookr_management.aspx", Site.Form("returndate", "2026-03-05 11:00:00", "uguid", Site.AdminGuid, "mtime", "2026-03-05 11:00:00", "borrowdesc", "J18 back"), q & "&submit=Y")
        Dim sHistory As String = Regex.Replace(b.GetPage("pother/bookr_history.aspx", q), "<[^>]*>|\s+", " ")
        ' The 0? parts allow month and day with or without a leading zero. The order is borrow,
        ' planned return, actual return, then the return note.
        Assert.Matches("Administrator\s+0?3/0?2/2026 10:00:00.*?0?3/0?9/2026 10:00:00.*?0?3/0?5/2026 11:00:00.*?J18 back", sHistory)
        ' After the return the row reads Available again, followed later by a standalone 1.
        Assert.Matches("J18 Handbook.*Available.*&nbsp;.*\s1\s", Regex.Replace(b.GetPage("pother/bookr_list.aspx", "sKeyWord=J18+Handbook"), "<[^>]*>|\s+", " "))
        Assert.Contains("SetStyle('1', '', true)", b.GetPage("pother/bookr_detail_top.aspx", "m=1&" & q))
    End Sub

    <Fact>
    Public Sub ABookWithHistoryIsKeptWithTheMessageAndOneWithoutIsDeleted()
        Dim b As Site = Site.Admin()
        Dim qKept As String = AddBook(b, "J18 Kept")
        Lend(b, qKept, "2026-04-02")
        Dim qGone As String = AddBook(b, "J18 Gone")
        ' A book with a loan in its history is refused with this message and stays listed.
        Assert.Contains("Book D error histroy", b.GetPage("pother/bookr_edit.aspx", "act=DELETE&acttype=DELETE&" & qKept))
        b.GetPage("pother/bookr_edit.aspx", "act=DELETE&acttype=DELETE&" & qGone)
        Dim sList As String = b.GetPage("pother/bookr_list.aspx", "sKeyWord=J18")
        Assert.Contains("J18 Kept", sList)
        Assert.DoesNotContain("J18 Gone", sList)
    End Sub
End Class
