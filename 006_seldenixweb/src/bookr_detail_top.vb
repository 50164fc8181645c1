' Renders the tab header above a book's detail frame. Page_Load finds the book id, fills the
' three-entry tab table and loads the book's label, name, borrow status and borrower, then counts
' its history rows. The page calls DspMenu afterwards; it reads the tab table and that count to
' draw the tab strip, the previous and next record links and the close link. The tab links open in
' the frame named fdown. The links call functions on the parent window to move between records and
' to close it.
Imports seldenix.common
Public Class bookr_detail_top
    Inherits System.Web.UI.Page
    Public defM
    Public defUrl
    Public strSql As String
    Public objRst
    Public arrTempMenu(2)
    Public sBookGuid As String
    Public sBookName As String
    Public sBookLabel As String
    Public sBookborrowstatus As String
    Public sBookborrower As String
    Public eventCount As Long
    Public defbYellow As String
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        utils.WriteAspHeader()
        utils.LoginCheck()
        defbYellow = "false"
        sBookGuid = Request.QueryString("bguid") & ""
        ' The book id comes from the bguid parameter first, then from utils.getLastPCd(), then
        ' from the trimmed curpguid parameter; each later source is used only while the id is
        ' still empty.
        If sBookGuid = "" Then sBookGuid = utils.getLastPCd()
        If sBookGuid = "" Then sBookGuid = Trim(Request.QueryString("curpguid"))
        defM = Request.QueryString("m")
        If defM = "" Then defM = 0
        ' Each entry holds a tab index, a resource caption and a URL prefix that ends in '?' or
        ' '&', so DspMenu can append "bguid=..." directly. defM selects which entry's URL becomes
        ' defUrl.
        arrTempMenu(0) = New Object() {"0", utils.getRes("resource_res", "book_detail"), "bookr_edit.aspx?lastpcd=" & UrlPart(sBookGuid) & "&act=view&"}
        arrTempMenu(1) = New Object() {"1", utils.getRes("resource_res", "book_history"), "bookr_history.aspx?"}
        arrTempMenu(2) = New Object() {"2", utils.getRes("resource_res", "book_management"), "bookr_management.aspx?"}
        defUrl = arrTempMenu(defM)(2)
        strSql = "select bklabel,bkname,borrowstatus,borrower from res_book where gguid=" & utils.SqlEncode(sBookGuid) & ""
        ' A nonzero return from OpenDbRst means the query failed. The localized error text is
        ' written and the response ends, so no part of the page renders.
        If db.OpenDbRst("", strSql, objRst, True) <> 0 Then
            System.Web.HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            System.Web.HttpContext.Current.Response.End()
        End If
        ' If no res_book row matches, all four display fields are set to empty strings rather than
        ' left unset.
        If Not objRst.eof Then
            sBookLabel = objRst("bklabel").Value.ToString()
            sBookName = objRst("bkname").Value.ToString()
            sBookborrowstatus = objRst("borrowstatus").Value.ToString()
            sBookborrower = utils.getUserValue(objRst("borrower").Value.ToString(), "uname")
        Else
            sBookLabel = ""
            sBookName = ""
            sBookborrowstatus = ""
            sBookborrower = ""
        End If
        eventCount = db.getSQLCount2("", "select count(*) from res_history where resguid=" & utils.SqlEncode(sBookGuid) & "")
        ' The flag turns "true" only when the history tab (m=1) is the start tab and the book has
        ' at least one history row.
        If defM & "" = "1" And eventCount > 0 Then
            defbYellow = "true"
        End If
    End Sub

    Protected Function DspMenu()
        Dim i
        Dim sTmp
        sTmp = "<table border=""0"" cellspacing=""0"" cellpadding=""0"" height=20 align=center width=""98%"">" & vbCrLf
        sTmp = sTmp & "<tr>" & vbCrLf
        For i = 0 To 2
            ' Tab 0 is always blue. Tabs 1 and 2 turn yellow together as soon as the book has any
            ' history row, for example when eventCount is 3; with a count of 0 all three tabs are
            ' blue.
            If (i = 1 And eventCount > 0) Or (i = 2 And eventCount > 0) Then
                sTmp = sTmp & "<td width=12>"
                sTmp = sTmp & "<img width=12 id=left" & i & " src='../images/tabyellowleft2.gif'></td>" & vbCrLf
                sTmp = sTmp & "<td id=td" & i & " background='../images/tabyellowcenter2.gif' align=center valign=bottom nowrap>"
                ' The href is the tab's URL prefix plus the encoded book id. The third argument to
                ' SetStyle records whether the tab was drawn yellow.
                sTmp = sTmp & "<A href='" & arrTempMenu(i)(2) & "bguid=" & UrlPart(sBookGuid) & "' target=fdown onclick=""return SetStyle('" & i & "','" & arrTempMenu(i)(2) & "',true);"" id=font" & i & ">" & vbCrLf
                sTmp = sTmp & arrTempMenu(i)(1) & "</a>" & vbCrLf
                sTmp = sTmp & "</td>" & vbCrLf
                sTmp = sTmp & "<td width=12>"
                sTmp = sTmp & "<img width=12 id=right" & i & " src='../images/tabyellowright2.gif'>"
                sTmp = sTmp & "</td>" & vbCrLf
            Else
                sTmp = sTmp & "<td width=12>"
                sTmp = sTmp & "<img width=12 id=left" & i & " src='../images/tabblueleft.gif'></td>" & vbCrLf
                sTmp = sTmp & "<td id=td" & i & " background='../images/tabbluecenter.gif' align=center valign=bottom nowrap>"
                sTmp = sTmp & "<A href='" & arrTempMenu(i)(2) & "bguid=" & UrlPart(sBookGuid) & "' target=fdown onclick=""return SetStyle('" & i & "','" & arrTempMenu(i)(2) & "',false);"" id=font" & i & ">" & vbCrLf
                sTmp = sTmp & arrTempMenu(i)(1) & "</a>" & vbCrLf
                sTmp = sTmp & "</td>" & vbCrLf
                sTmp = sTmp & "<td width=12>"
                sTmp = sTmp & "<img width=12 id=right" & i & " src='../images/tabblueright.gif'>"
                sTmp = sTmp & "</td>" & vbCrLf
            End If
        Next
        sTmp = sTmp & "<td width='100%' background='../images/tabback.gif'>&nbsp;</td>"
        sTmp = sTmp & "<td align=right width=18 background='../images/tabback.gif'>" & vbCrLf
        ' The arrows do not navigate by themselves. They call recGotoPrev and recGotoNext on the
        ' parent window, which holds the record list.
        sTmp = sTmp & "<span style='width:18px'><A id=bprev name=bprev href='javascript:{parent.recGotoPrev();}' title='" & utils.getRes("pub_res", "gsRecGotoPrev") & "'><font color=red><==</font></A></span>" & vbCrLf
        sTmp = sTmp & "</td>" & vbCrLf
        sTmp = sTmp & "<td align=right width=18 background='../images/tabback.gif'>" & vbCrLf
        sTmp = sTmp & "<span style='width:18px'><A id=bnext name=bnext href='javascript:{parent.recGotoNext();}' title='" & utils.getRes("pub_res", "gsRecGotoNext") & "'><font color=red>==></font></A></span>" & vbCrLf
        sTmp = sTmp & "</td>" & vbCrLf
        sTmp = sTmp & "<td align=right width=45 nowrap background='../images/tabback.gif'>"
        sTmp = sTmp & "<a href='' onclick='parent.closeMe();return false;' title='" & utils.getRes("pub_res", "gsCloseWindowTitle") & "'>" & utils.getRes("pub_res", "gsCloseWindowCaption") & "</a></td></tr>"
        sTmp = sTmp & "</table>"
        DspMenu = sTmp
    End Function

    ''' <summary>
    ''' UrlEncode leaves apostrophes as they are. Replacing them with %27 keeps an id from closing
    ''' the single-quoted href or the JavaScript string in which DspMenu places it.
    ''' </summary>
    Private Shared Function UrlPart(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Return System.Web.HttpUtility.UrlEncode(s).Replace("'", "%27")
    End Function

End Class
