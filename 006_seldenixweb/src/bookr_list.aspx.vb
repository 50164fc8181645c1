' Lists books from res_book with six optional filters and builds per-cell HTML for the grid.
' Page_Load returns at once unless the logged-in user's status is "Y". Otherwise it reads the
' filters from the query string, has listlib build the WHERE and ORDER BY clauses, counts and
' queries res_book, logs the query, declares eleven columns and binds the recordset.
' getTdFieldValue covers exactly the six columns declared with type "callb", and
' WGGetMessageContent covers the one "msguser" column. Both read the current row through
' listlib.goWGRecordSet, and sGuidListString collects a gguid each time getTdFieldValue renders a
' label link.
Imports seldenix.common.utils
Imports seldenix.common.db

Public Class bookr_list
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set from the login info "gguid" only after the status check passes.
    ''' </summary>
    Protected msUGuid
#Region " Web Form 设计器生成的代码 "


    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub
#End Region

    Public sKeyWord As String '关键字
    Public sCatalog As String '学科分类号
    Public sLanguage As String
    Public sStatus As String '状态
    Public sBorrower As String '借阅者
    Public sBorrowstatus As String '借阅者状态
    Public strSQL As String 'SQL语句
    Public strWhere As String 'SQL语句:条件
    Public strOrderBy As String 'SQL语句:排序
    Public mlngTotalRds As Integer
    Public objRst
    Public listlib As New common.GridPage

    ''' <summary>
    ''' Comma-separated gguids of the rows whose bklabel was rendered as a link. For example, after
    ''' rows with gguids a and b it holds "a,b".
    ''' </summary>
    Public sGuidListString As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Appending "" makes a null status compare as empty, which fails the check. The early exit
        ' leaves every field unset and runs no query.
        If getUserValue(getLoginInfo("guid"), "status") & "" <> "Y" Then
            Exit Sub
        End If

        '在此处放置用户代码以初始化页面
        msUGuid = getLoginInfo("gguid")

        ' Each missing parameter becomes "" through & "".
        sKeyWord = Request.QueryString("sKeyWord") & ""
        sCatalog = Request.QueryString("sCatalog") & ""
        sLanguage = Request.QueryString("sLanguage") & ""
        sStatus = Request.QueryString("sStatus") & ""
        sBorrower = Request.QueryString("sBorrower") & ""
        sBorrowstatus = Request.QueryString("sBorrowstatus") & ""
        listlib.WGInit()
        listlib.WGParamParse()

        ' The size 6 matches the six filters added below. The first filter covers both bklabel and
        ' bkname with the "nkeyword" type.
        listlib.WGResetSearchArray(6)
        listlib.WGAddSearch("bklabel,bkname", "nkeyword", sKeyWord, "")
        listlib.WGAddSearch("bkcatetype", "text", sCatalog, "")
        listlib.WGAddSearch("bklangtype", "text", sLanguage, "")
        listlib.WGAddSearch("state", "text", sStatus, "")
        listlib.WGAddSearch("borrower", "text", sBorrower, "")
        listlib.WGAddSearch("borrowstatus", "text", sBorrowstatus, "")

        strWhere = ""
        strWhere = listlib.WGBuildSearchSQL(strWhere)

        strOrderBy = listlib.WGBuildOrderBySQL("res_book.btime desc", "res_book.btime desc")
        '构造SQL
        strSQL = "select count(gguid) from res_book "
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
        ' The count shares strWhere with the data query, so the total matches the rows that are
        ' bound.
        mlngTotalRds = getSQLCount2("", strSQL)

        strSQL = "SELECT res_book.gguid,res_book.bklabel,res_book.bkname,res_book.volume,"
        strSQL = strSQL & "res_book.volnumber,res_book.subname,res_book.totalnumber,res_book.keyword,"
        strSQL = strSQL & "res_book.bkdisk,res_book.bkcdrom,res_book.bkprice,res_book.bkplace,"
        strSQL = strSQL & "res_book.bklangtype,res_book.bkcatetype,res_book.buyer,res_book.bkdesc,"
        strSQL = strSQL & "res_book.bknote,res_book.bkimageguid,res_book.state,res_book.viewtimes,"
        strSQL = strSQL & "res_book.borrowtimes,res_book.borrowstatus,res_book.borrowdate,res_book.preturndate,"
        strSQL = strSQL & "res_book.borrower,res_book.borrowdesc,res_book.uguid,res_book.btime,"
        strSQL = strSQL & "res_book.mtime"
        strSQL = strSQL & " FROM res_book"
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
        If strOrderBy <> "" Then strSQL = strSQL & " order by " & strOrderBy

        '建立数据库链接取得数据库数据
        If OpenDbRst("", strSQL, objRst, False) <> 0 Then
            ' On a nonzero return, the error text is written and the response ends before logging
            ' or binding.
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        ' The log type is read from the sysconfig_res resource rather than given as a literal.
        WriteLog2(getRes("sysconfig_res", "LOGTP_BOOKMANAGE"), getRes("resource_res", "book_query_list"), 1, "")

        ' Eleven columns follow. Columns typed "info:..." use a named lookup list, and the
        ' "msguser" column is the one WGGetMessageContent handles.
        listlib.WGResetColumnArray(11)
        listlib.WGAddColumn("bklabel", "callb", "res_book.bklabel", getRes("resource_res", "book_bklabel"), "8%", "center", "noWrap")
        listlib.WGAddColumn("bkname", "callb", "res_book.bkname", getRes("resource_res", "book_name"), "27%", "left", "noWrap")
        listlib.WGAddColumn("bkcatetype", "callb", "res_book.bkcatetype", getRes("pub_res", "strMainCate"), "12%", "center", "noWrap")
        listlib.WGAddColumn("bkdisk", "callb", "res_book.bkdisk", getRes("pub_res", "strSubCate"), "12%", "center", "noWrap")
        listlib.WGAddColumn("bklangtype", "info:res_langtype", "res_book.bklangtype", getRes("resource_res", "book_bklangtype"), "10%", "center", "noWrap")
        listlib.WGAddColumn("state", "callb", "res_book.state", getRes("resource_res", "book_state"), "8%", "center", "noWrap")
        listlib.WGAddColumn("borrowstatus", "info:res_borrowtype", "res_book.borrowstatus", getRes("resource_res", "book_borrowstatus"), "5%", "center", "noWrap")
        listlib.WGAddColumn("borrower", "msguser", "res_book.borrower", getRes("resource_res", "book_borrower"), "10%", "center", "noWrap")
        listlib.WGAddColumn("preturndate", "callb", "res_book.preturndate", getRes("resource_res", "book_preturndate"), "10%", "center", "noWrap")
        listlib.WGAddColumn("borrowtimes", "", "res_book.borrowtimes", getRes("resource_res", "book_borrowtimes"), "5%", "center", "noWrap")
        listlib.WGAddColumn("viewtimes", "", "res_book.viewtimes", getRes("resource_res", "book_viewtimes"), "5%", "center", "noWrap")

        listlib.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)

        ' The recordset reference is cleared after binding, before the export check.
        objRst = Nothing

        If listlib.WGExport(False) Then Response.End()
    End Sub

    ''' <summary>
    ''' aField(0) is the column name. Returns HTML for that cell, and unknown names return "". The
    ''' function has no declared type, so a preturndate value that is not a date leaves the result
    ''' as Nothing.
    ''' </summary>
    Function getTdFieldValue(ByVal aField)
        With listlib
            Dim sTmp
            sTmp = aField(0)
            Select Case sTmp
                Case "state"
                    ' The tooltip shows the row's btime. The label comes from infolist_res under
                    ' "res_statustype_" plus the state value, so state 1 reads key
                    ' res_statustype_1.
                    getTdFieldValue = "<font title=""" & HtmlEncode(.goWGRecordSet!btime.Value) & """>" & _
                        getRes("infolist_res", "res_statustype_" & .goWGRecordSet(sTmp).Value.ToString) & _
                                                        "</font>"
                Case "bkname"
                    ' Both the tooltip (bknote) and the book name are HTML-encoded.
                    getTdFieldValue = "<font title=""" & HtmlEncode(.goWGRecordSet!bknote.Value) & """>" & _
                            HtmlEncode(.goWGRecordSet(sTmp).Value.ToString) & _
                                                            "</font>"
                Case "preturndate"
                    If IsDate(.goWGRecordSet(sTmp).Value.ToString) Then
                        Dim sDate As Date
                        sDate = .goWGRecordSet(sTmp).Value
                        ' Only the date part is passed to FmtTime100, so any time of day is
                        ' dropped.
                        getTdFieldValue = FmtTime100(sDate.Date)
                    End If
                Case "bkcatetype"
                    ' The category code itself is the key in catetree_res, and bkdisk below is
                    ' looked up the same way.
                    getTdFieldValue = getRes("catetree_res", .goWGRecordSet("bkcatetype").Value.ToString)
                Case "bkdisk"
                    getTdFieldValue = getRes("catetree_res", .goWGRecordSet("bkdisk").Value.ToString)
                Case "bklabel"
                    ' When gsWGShowType is set, the raw label is returned without a link and no
                    ' gguid is recorded.
                    If .gsWGShowType <> "" Then
                        getTdFieldValue = .goWGRecordSet(sTmp).Value
                    Else
                        ' The link passes the grid's giWGTRCount and the row's gguid to
                        ' showdetailbookr, and the label text is HTML-encoded.
                        getTdFieldValue = "<a href=""javascript:showdetailbookr(" & .giWGTRCount & ", '" & .goWGRecordSet("gguid").Value.ToString & "');""  " & "alt=""" & getRes("resource_res", "book_detail") & """ > " & HtmlEncode(.goWGRecordSet(sTmp).Value.ToString) & "</a>"
                        ' A comma is added only before the second and later entries.
                        If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
                        sGuidListString = sGuidListString & .goWGRecordSet("gguid").Value.ToString & ""
                    End If
                Case Else
                    getTdFieldValue = ""
            End Select
        End With
    End Function
    ''' <summary>
    ''' Fills the ByRef outputs only for the borrower column. sUguid gets the borrower, sTitle gets
    ''' the MSGBOOK text followed by the book name, and sURL gets the detail page with bguid set to
    ''' the row's gguid. sContent is never set, and any other field leaves every output unchanged.
    ''' </summary>
    Function WGGetMessageContent(ByVal aField, ByRef sUguid, ByRef sTitle, ByRef sContent, ByRef sURL)
        With listlib
            Select Case aField(0)
                Case "borrower"
                    sUguid = .goWGRecordSet("borrower").Value.ToString
                    sTitle = getRes("resource_res", "MSGBOOK") & .goWGRecordSet("bkname").Value.ToString
                    sURL = "pother/bookr_detail_frame.aspx?bguid=" & .goWGRecordSet("gguid").Value

            End Select
        End With
    End Function
End Class
