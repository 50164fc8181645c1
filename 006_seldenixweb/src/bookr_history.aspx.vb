' Shows the borrowing history of one resource from the res_history table, selected by the bguid
' query-string value. Page_Load configures listlib with a single search filter on
' res_history.resguid and builds the WHERE and ORDER BY clauses from it. It counts the matching
' rows, then opens the data query with the same WHERE, so the total handed to the grid matches the
' rows it pages through. Finally it logs the query, declares seven display columns and binds the
' recordset, ending the response early if WGExport returns True.
Imports seldenix.common.utils
Imports seldenix.common.db

Public Class bookr_history
    Inherits System.Web.UI.Page

#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

#End Region

    Public strSQL As String 'SQL语句
    Public strWhere As String 'SQL语句:条件
    Public strOrderBy As String 'SQL语句:排序
    Public mlngTotalRds As Integer
    Public objRst
    Public sBookGuid As String '书目指南
    Public listlib As New common.GridPage

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        listlib.WGInit()
        listlib.WGParamParse()

        ' Appending "" turns a missing bguid (Nothing) into an empty string, so the search value
        ' and later comparisons are always strings.
        sBookGuid = Request.QueryString("bguid") & ""
        ' The argument 1 equals the number of WGAddSearch calls that follow.
        listlib.WGResetSearchArray(1)
        listlib.WGAddSearch("res_history.resguid", "text", sBookGuid, "")

        strWhere = ""
        ' strWhere is cleared before being passed in; if the builder returns an empty string,
        ' neither query below gets a where clause.
        strWhere = listlib.WGBuildSearchSQL(strWhere)

        ' Both arguments give the same ordering, newest btime first.
        strOrderBy = listlib.WGBuildOrderBySQL("res_history.btime desc", "res_history.btime desc")

        '构造SQL
        strSQL = "select count(resguid) from res_history "
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
        ' The count uses the same WHERE as the data query, and mlngTotalRds is later passed to
        ' WGBindRecordSet together with the recordset.
        mlngTotalRds = getSQLCount2("", strSQL)


        strSQL = "SELECT res_history.restype,res_history.resguid,res_history.borrowdate,res_history.borrower,res_history.preturndate,"
        strSQL = strSQL & "res_history.returndate,res_history.borrowdesc,res_history.uguid,res_history.btime,"
        strSQL = strSQL & "res_history.mtime"
        strSQL = strSQL & " FROM res_history"
        If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
        If strOrderBy <> "" Then strSQL = strSQL & " order by " & strOrderBy

        '建立数据库链接取得数据库数据
        If OpenDbRst("", strSQL, objRst, False) <> 0 Then
            ' A nonzero return from OpenDbRst writes the localized error text and ends the
            ' response, so logging and binding never run without a recordset.
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        WriteLog2("BUGR", getRes("resource_res", "book_query_list"), 1, "")

        ' The array size is 7 when gsWGShowType is empty and 70 otherwise, but the same seven
        ' columns are added in both cases.
        If listlib.gsWGShowType = "" Then
            listlib.WGResetColumnArray(7)
        Else
            listlib.WGResetColumnArray(70)
        End If
        listlib.WGAddColumn("borrower", "user", "res_history.borrower", getRes("resource_res", "book_borrower"), "10%", "center", "noWrap")
        listlib.WGAddColumn("borrowdate", "", "res_history.borrowdate", getRes("resource_res", "book_borrowdate"), "12%", "center", "noWrap")
        listlib.WGAddColumn("preturndate", "", "res_history.preturndate", getRes("resource_res", "book_preturndate"), "12%", "center", "noWrap")
        listlib.WGAddColumn("returndate", "", "res_history.returndate", getRes("resource_res", "book_returndate"), "12%", "center", "noWrap")
        listlib.WGAddColumn("borrowdesc", "", "res_history.borrowdesc", getRes("resource_res", "book_borrowdesc"), "30%", "left", "noWrap")
        listlib.WGAddColumn("uguid", "user", "res_history.uguid", getRes("resource_res", "book_uguid"), "12%", "center", "noWrap")
        listlib.WGAddColumn("btime", "", "res_history.btime", getRes("resource_res", "book_btime"), "12%", "center", "noWrap")
        If listlib.gsWGShowType <> "" Then

        End If

        listlib.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)

        If listlib.WGExport(False) Then Response.End()

    End Sub

End Class
