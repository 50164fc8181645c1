''' <summary>
''' Displays, adds, edits and deletes one book record in res_book, picked by the bguid query
''' parameter. Page_Load reads act, acttype and submit from the query string, registers this page's
''' actions and controls on the EditPage helper bkEdit, then either loads the record for display or,
''' on submit, parses the posted form and writes it to the table. Adding first inserts a bare row
''' under a new gguid and then fills it with the SET list bkEdit builds, while editing updates the
''' existing row in one statement. DeleteData refuses to remove a book that res_history still refers
''' to. Every submitted request ends in a redirect, so the page itself only renders when submit is
''' not Y.
''' </summary>
Public Class bookr_edit
    Inherits System.Web.UI.Page
    Public sAction, sActionType As String
    ''' <summary>
    ''' Taken from the bguid query parameter and replaced by a freshly generated gguid when an ADD
    ''' is submitted, so the redirect points at the new row.
    ''' </summary>
    Public sBookGuid As Object
    Public strSql As String
    Public objRst As Object
    ''' <summary>
    ''' True only when the query string carries submit=Y, in any letter case.
    ''' </summary>
    Public bSubmit As Boolean
    Public sLockFlag As Object
    ''' <summary>
    ''' Set only by DeleteData, and only after the delete statement has run.
    ''' </summary>
    Public bDeleteFlag As Boolean
    ''' <summary>
    ''' sMsg receives DeleteData's result, which is empty on success or the history error text;
    ''' sNoRecordMsg is filled when the bguid matches no row or after a successful delete.
    ''' </summary>
    Public sMsg, msMsg, sNoRecordMsg As String
    ''' <summary>
    ''' Holds the stored view count plus one after a record is shown.
    ''' </summary>
    Public iViewTimes As Integer
    Public bkEdit As New seldenix.common.EditPage

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动以下行。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Both calls run before any query value is read or the database is touched.
        seldenix.common.utils.WriteAspHeader()
        seldenix.common.utils.LoginCheck()
        ' Appending "" turns a missing parameter into an empty string rather than Nothing.
        sBookGuid = Request.QueryString("bguid") & ""
        bkEdit.WEInit("", "frmbookadd", "../")
        sActionType = UCase((Request.QueryString("acttype")) & "")
        sAction = UCase((Request.QueryString("act")) & "")
        ' With no act parameter the page falls back to plain viewing, and any acttype that was
        ' sent is overridden.
        If sAction = "" Then
            sActionType = "VIEW"
            sAction = "VIEW"
        End If

        If UCase(Request.QueryString("submit")) = "Y" Then
            bSubmit = True
        Else
            bSubmit = False
        End If

        ' The array sizes match what is registered below: 4 actions and 27 controls.
        bkEdit.WEResetActionsArray(4)
        bkEdit.WEAddAction("VIEW", "VIEW", "")
        ' ADD and EDIT share the same 20-column list; the borrow fields and the view and borrow
        ' counters are not in either list.
        bkEdit.WEAddAction("SUBMIT", "ADD", "[bklabel],[state],[bkname],keyword,subname,bkcdrom,volume,bklangtype,[bkdisk],volnumber,[bkcatetype],[bkprice],totalnumber,bknote,bkdesc,buyer,bkplace,uguid,btime,mtime")
        bkEdit.WEAddAction("MODIFY", "EDIT", "[bklabel],[state],[bkname],keyword,subname,bkcdrom,volume,bklangtype,[bkdisk],volnumber,[bkcatetype],[bkprice],totalnumber,bknote,bkdesc,buyer,bkplace,uguid,btime,mtime")
        bkEdit.WEAddAction("DELETE", "DELETE", "")
        bkEdit.WEResetControlsArray(27)
        bkEdit.WEAddControl("bklabel", "bklabel", "CODEINPUT", "BOOKR", "NVARCHAR", seldenix.common.utils.getRes("resource_res", "book_bklabel"), "10", True, "width:120px", "")
        bkEdit.WEAddControlExt("borrower", "borrower", "SELECT", "USER", "VARCHAR", seldenix.common.utils.getRes("resource_res", "book_borrower"), "", False, "width:120px", "", False, True, "", "", "", "", "")
        bkEdit.WEAddControl("borrowdate", "borrowdate", "UCONTROL", "TIME", "DATE", seldenix.common.utils.getRes("resource_res", "book_borrowdate"), "10", False, "width:120px", "")
        bkEdit.WEAddControl("preturndate", "preturndate", "UCONTROL", "TIME", "DATE", seldenix.common.utils.getRes("resource_res", "book_preturndate"), "10", False, "width:120px", "")
        bkEdit.WEAddControlExt("borrowstatus", "borrowstatus", "SELECT", "INFO", "VARCHAR", seldenix.common.utils.getRes("resource_res", "book_borrowstatus"), "", False, "width:120px", "", False, True, "", "res_borrowtype", "", "", "")
        bkEdit.WEAddControlExt("state", "state", "SELECT", "INFO", "VARCHAR", seldenix.common.utils.getRes("resource_res", "book_state"), "", True, "width:120px", "", False, True, "", "res_statustype", "", "", "")
        bkEdit.WEAddControl("viewtimes", "viewtimes", "INPUT", "TEXT", "NVARCHAR", seldenix.common.utils.getRes("resource_res", "book_viewtimes"), "10", False, "width:120px", "")
        bkEdit.WEAddControl("borrowtimes", "borrowtimes", "INPUT", "TEXT", "NVARCHAR", seldenix.common.utils.getRes("resource_res", "book_borrowtimes"), "10", False, "width:120px", "")
        bkEdit.WEAddControl("borrowdesc", "borrowdesc", "INPUT", "TEXT", "NVARCHAR", seldenix.common.utils.getRes("resource_res", "book_borrowdesc"), "50", False, "width:395px", "colspan=5")
        bkEdit.WEAddControl("bkname", "bkname", "INPUT", "TEXT", "NVARCHAR", seldenix.common.utils.getRes("resource_res", "book_name"), "50", False, "width:335px", "colspan=3")
        bkEdit.WEAddControl("keyword", "keyword", "INPUT", "TEXT", "NVARCHAR", seldenix.common.utils.getRes("resource_res", "book_keyword"), "10", False, "width:120px", "")
        bkEdit.WEAddControl("subname", "subname", "INPUT", "TEXT", "NVARCHAR", seldenix.common.utils.getRes("resource_res", "book_subname"), "50", False, "width:335px", "colspan=3")
        bkEdit.WEAddControl("bkcdrom", "bkcdrom", "INPUT", "TEXT", "NVARCHAR", seldenix.common.utils.getRes("resource_res", "book_bkcdrom"), "10", False, "width:120px", "")
        bkEdit.WEAddControl("volume", "volume", "INPUT", "TEXT", "NVARCHAR", seldenix.common.utils.getRes("resource_res", "book_volume"), "10", False, "width:120px", "")
        bkEdit.WEAddControlExt("bklangtype", "bklangtype", "SELECT", "INFO", "VARCHAR", seldenix.common.utils.getRes("resource_res", "book_bklangtype"), "", False, "width:120px", "", False, True, "", "res_langtype", "", "", "")
        bkEdit.WEAddControl("volnumber", "volnumber", "INPUT", "TEXT", "NVARCHAR", seldenix.common.utils.getRes("resource_res", "book_volnumber"), "10", False, "width:120px", "")
        ' bkcatetype names bkdisk in the slot where the other selects name a resource list, and
        ' both controls end with the same "media" argument.
        bkEdit.WEAddControlExt("bkcatetype", "bkcatetype", "SELECT", "COUNTRY", "VARCHAR", seldenix.common.utils.getRes("pub_res", "strMainCate"), "", True, "width:120px", "", False, True, "", "bkdisk", "", "", "media")
        bkEdit.WEAddControlExt("bkdisk", "bkdisk", "SELECT", "PROVINCE", "VARCHAR", seldenix.common.utils.getRes("pub_res", "strSubCate"), "", True, "width:120px", "", False, True, "", "", "", "", "media")
        bkEdit.WEAddControl("bkprice", "bkprice", "INPUT", "MONEY", "MONEY", seldenix.common.utils.getRes("resource_res", "book_bkprice"), "922337203685477", False, "width:120px", "")
        bkEdit.WEAddControl("totalnumber", "totalnumber", "INPUT", "TEXT", "NVARCHAR", seldenix.common.utils.getRes("resource_res", "book_totalnumber"), "10", False, "width:120px", "")
        bkEdit.WEAddControl("bknote", "bknote", "UCONTROL", "MEDIT", "NVARCHAR", seldenix.common.utils.getRes("resource_res", "book_bknote"), "255", False, "width:600px;height:60px", "colspan=5")
        bkEdit.WEAddControl("bkdesc", "bkdesc", "UCONTROL", "MEDIT", "NVARCHAR", seldenix.common.utils.getRes("resource_res", "book_bkdesc"), "255", False, "width:600px;height:60px", "colspan=5")
        bkEdit.WEAddControlExt("buyer", "buyer", "SELECT", "USER", "VARCHAR", seldenix.common.utils.getRes("resource_res", "book_buyer"), "", True, "width:120px", "", False, True, "", "", "", seldenix.common.utils.getLoginInfo("gguid"), "")
        bkEdit.WEAddControl("bkplace", "bkplace", "INPUT", "TEXT", "NVARCHAR", seldenix.common.utils.getRes("resource_res", "book_bkplace"), "10", True, "width:120px", "")
        bkEdit.WEAddControlExt("uguid", "uguid", "SELECT", "USER", "VARCHAR", seldenix.common.utils.getRes("resource_res", "book_uguid"), "", True, "width:120px", "", False, True, "", "", "", seldenix.common.utils.getLoginInfo("gguid"), "")

        ' btime and mtime pass Now in the argument slot where buyer and uguid pass the login's
        ' gguid.
        bkEdit.WEAddControlExt("btime", "btime", "UCONTROL", "TIME", "DATE", seldenix.common.utils.getRes("resource_res", "book_btime"), "10", False, "width:120px", "", False, True, "", "", "", Now, "")
        bkEdit.WEAddControlExt("mtime", "mtime", "UCONTROL", "TIME", "DATE", seldenix.common.utils.getRes("resource_res", "book_mtime"), "10", False, "width:120px", "", False, True, "", "", "", Now, "")

        ' Must come after all actions and controls are registered, since it selects among them.
        bkEdit.WELoadAction(sActionType, sAction)
        If sAction = "ADD" Then
            bkEdit.WESetAddModel(True)
        End If
        sLockFlag = ""
        bDeleteFlag = False
        ' A request without submit loads data into the controls; a submitted request instead takes
        ' its values from the posted form.
        If bSubmit = False Then

            ' Runs for VIEW, EDIT and DELETE alike, so even a delete request loads the row and
            ' raises its view count before DeleteData runs.
            If sAction <> "ADD" Then
                strSql = "select * from res_book where gguid=" & seldenix.common.utils.SqlEncode(sBookGuid)
                ' Any nonzero return from OpenDbRst is treated as failure, and the response stops
                ' with a plain error text.
                If seldenix.common.db.OpenDbRst("", strSql, objRst, False) <> 0 Then
                    Response.Write("DataBase Error!")
                    Response.End()
                End If
                If Not objRst.eof Then
                    bkEdit.WELoadDataFromRst(objRst)
                    ' For example, a stored viewtimes of 5 gives 6, which is written back at once,
                    ' so every non-submit display of an existing book counts as a view.
                    iViewTimes = objRst("viewtimes").value + 1
                    strSql = "update res_book set viewtimes ='" & iViewTimes & "' WHERE gguid=" & seldenix.common.utils.SqlEncode(sBookGuid)
                    seldenix.common.db.ExecuteSQL("", strSql)
                Else
                    sNoRecordMsg = seldenix.common.utils.getRes("pub_res", "gsMSG_ComNoRecord")
                End If
            End If
            If sAction = "ADD" Then
                bkEdit.WELoadDataFromSession()
                ' These starting values are set after the session data is loaded and before
                ' WELoadDefaultValue runs; a new book starts with price 0, zero view and borrow
                ' counts and a total of 1.
                bkEdit.WESetControlValue("bklabel", 12, "AA")
                bkEdit.WESetControlValue("borrower", 12, "")
                bkEdit.WESetControlValue("borrowstatus", 12, "N")
                bkEdit.WESetControlValue("bkprice", 12, "0")
                bkEdit.WESetControlValue("viewtimes", 12, "0")
                bkEdit.WESetControlValue("borrowtimes", 12, "0")
                bkEdit.WESetControlValue("totalnumber", 12, "1")
                bkEdit.WELoadDefaultValue()
            End If
        Else
            ' The posted values are parsed, kept in the session and then checked, in that order,
            ' before any SQL is built from them.
            bkEdit.WEParseData()
            bkEdit.WESaveDataToSession()
            bkEdit.WEAnalyseData()
        End If
        ' The row is created in two steps: an insert with empty bklabel and bkname and the current
        ' time, then an update that writes the form's columns to that same gguid.
        If sAction = "ADD" And bSubmit = True Then
            sBookGuid = seldenix.common.utils.GetGGUID()
            strSql = "insert into res_book(gguid,bklabel,bkname,btime) values ('" & sBookGuid & "','','',"
            strSql = strSql & seldenix.common.utils.SDateTimeEnc(seldenix.common.utils.GetNowTime()) & ")"
            seldenix.common.db.ExecuteSQL("", strSql)
            strSql = "update res_book set " & bkEdit.WEBuildUpdateSQL() & " where gguid='" & sBookGuid & "'"
            seldenix.common.db.ExecuteSQL("", strSql)
            seldenix.common.utils.WriteLog2(seldenix.common.utils.getRes("sysconfig_res", "LOGTP_BOOKMANAGE"), seldenix.common.utils.getRes("resource_res", "book_add"), 2, "")
        End If

        If sAction = "EDIT" And bSubmit = True Then
            strSql = "update res_book set " & bkEdit.WEBuildUpdateSQL() & " where gguid=" & seldenix.common.utils.SqlEncode(sBookGuid)
            seldenix.common.db.ExecuteSQL("", strSql)
            seldenix.common.utils.WriteLog2(seldenix.common.utils.getRes("sysconfig_res", "LOGTP_BOOKMANAGE"), seldenix.common.utils.getRes("resource_res", "book_edit"), 2, "")
        End If

        ' This branch does not depend on bSubmit. Switching to VIEW afterwards means a submitted
        ' delete is redirected to the view URL, not the detail frame.
        If sAction = "DELETE" Then
            sMsg = DeleteData(sBookGuid)
            sActionType = "VIEW"
            sAction = "VIEW"
        End If
        If bSubmit = True Then
            ' Response.Redirect ends the response by default, so an ADD never reaches the second
            ' redirect, and that one serves EDIT, VIEW and DELETE submits.
            If sAction = "ADD" Then
                Response.Redirect("bookr_detail_frame.aspx?bguid=" & sBookGuid & "&" & seldenix.common.utils.getReturnUrlUrl())
            End If
            Response.Redirect("bookr_edit.aspx?act=view&acttype=view&bguid=" & sBookGuid & "&" & seldenix.common.utils.getReturnUrlUrl())
        End If
    End Sub
    ''' <summary>
    ''' Returns an empty string when the book was deleted, or the localized history error text when
    ''' it was kept. As a side effect it sets bDeleteFlag and sNoRecordMsg and writes a log entry.
    ''' </summary>
    Public Function DeleteData(ByVal bguid As Object) As Object
        Dim strSql As Object

        strSql = "select count(resguid) from res_history where resguid=" & seldenix.common.utils.SqlEncode(bguid) & ""
        ' A single res_history row whose resguid equals this bguid is enough to block the delete,
        ' and then nothing is changed.
        If seldenix.common.db.getSQLCount2("", strSql) > 0 Then
            DeleteData = seldenix.common.utils.getRes("resource_res", "strBook_DErr_Histroy")
        Else
            strSql = "delete from res_book where gguid=" & seldenix.common.utils.SqlEncode(bguid) & ""
            seldenix.common.db.ExecuteSQL("", strSql)
            DeleteData = ""
            bDeleteFlag = True
            strSql = "update res_book set gguid = '' where gguid=" & seldenix.common.utils.SqlEncode(bguid) & ""
            seldenix.common.db.ExecuteSQL("", strSql)
            strSql = "update res_history set resguid = '' where resguid=" & seldenix.common.utils.SqlEncode(bguid) & ""
            seldenix.common.db.ExecuteSQL("", strSql)
            ' The "no record" message is set here because the row the page was showing no longer
            ' exists.
            sNoRecordMsg = seldenix.common.utils.getRes("pub_res", "gsMSG_ComNoRecord")
            seldenix.common.utils.WriteLog2(seldenix.common.utils.getRes("sysconfig_res", "LOGTP_BOOKMANAGE"), seldenix.common.utils.getRes("resource_res", "book_del"), 2, "")
        End If
    End Function

End Class
