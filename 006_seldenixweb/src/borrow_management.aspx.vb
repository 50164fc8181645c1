Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic
Imports System.Web

''' <summary>
''' Page that lends a book out or takes it back, choosing which from the book's stored borrow status
''' rather than from the request. Page_Load reads the book's row in res_book, picks the lend
''' (SUBMIT/ADD) or return (MODIFY/EDIT) action, and registers both actions and all eight controls
''' on bkEdit. On a plain view it fills the form, from the open res_history row when returning or
''' from session and defaults when lending. On submit it parses the posted form, writes the
''' res_history row, then rewrites the borrow columns of res_book. The open loan's history row is
''' found by the book guid plus a btime equal to res_book's mtime, so both tables must be written in
''' the same request to stay linked.
''' </summary>
Public Class bookr_management
    Inherits System.Web.UI.Page

    Public sAction, sActionType As String
    Public sBookGuid
    Public strSql As String
    Public objRst
    Public bSubmit As Boolean
    Public bAutoExtendBugrcd, bDeleteFlag As Boolean
    ''' <summary>
    ''' sBorrowStatusOfBook holds res_book.borrowstatus, where "Y" means the book is currently lent
    ''' out.
    ''' </summary>
    Public sMsg, msMsg, sNoRecordMsg, sBorrowStatusOfBook As String

    ''' <summary>
    ''' These values are copied from the posted form into res_book when a loan is submitted.
    ''' </summary>
    Protected sBorrower, tBorrowerDate As Object
    Protected sBorrowerDesc As String
    Protected tPreturnDate, tMTime As Object
    Protected iLendTimes As Integer

    ''' <summary>
    ''' bkEdit must be set up in this order: WEInit, then the actions, then the controls, then
    ''' WELoadAction.
    ''' </summary>
    Protected bkEdit As New seldenix.common.EditPage()

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call common.utils.NoPermEnd("", "g_pcheck")
        Call common.utils.WriteAspHeader()
        Call common.utils.LoginCheck()

        ' Single quotes are doubled so the guid can sit inside a quoted SQL literal, so O'Neil
        ' becomes O''Neil; a missing bguid becomes an empty string through the & "".
        sBookGuid = Replace(Request.QueryString("bguid") & "", "'", "''")

        bkEdit.WEInit("", "frmbookmanage", "../")

        ' Both values are overwritten below from the book's status, so whatever the query string
        ' holds is not used to pick the action.
        sActionType = UCase(Request.QueryString("acttype") & "")
        sAction = UCase(Request.QueryString("act") & "")

        strSql = "select borrowstatus,mtime,borrowtimes,viewtimes from res_book where gguid='" & sBookGuid & "'"

        ' A True result is handled as a database failure, and the response ends there.
        If common.db.OpenDbRst("", strSql, objRst, True) Then
            HttpContext.Current.Response.Write(common.utils.getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If

        ' With no matching book, sBorrowStatusOfBook stays Nothing and tMTime stays empty, so the
        ' page falls through to the lend action.
        If Not objRst.eof Then
            sBorrowStatusOfBook = objRst("borrowstatus").Value.ToString()
            tMTime = objRst("mtime").Value
            iLendTimes = CType(objRst("borrowtimes").Value, Integer)
        End If

        ' "Y" gives the return form; any other value, including an empty one, gives the lend form.
        If (sBorrowStatusOfBook = "Y") Then
            sActionType = "MODIFY" : sAction = "EDIT"
        Else
            sActionType = "SUBMIT" : sAction = "ADD"
        End If

        ' Only "Y", in any case, counts as a submitted form; anything else shows the form.
        If UCase(Request.QueryString("submit")) = "Y" Then
            bSubmit = True
        Else
            bSubmit = False
        End If

        ' The array sizes match the calls that follow: three actions and eight controls.
        bkEdit.WEResetActionsArray(3)
        ' The lend action lists the loan fields and btime, while the return action lists
        ' returndate and mtime.
        bkEdit.WEAddAction("SUBMIT", "ADD", "[borrower],[borrowdate],[preturndate],[uguid],[btime],borrowdesc")
        bkEdit.WEAddAction("MODIFY", "EDIT", "[returndate],uguid,[mtime],borrowdesc")
        bkEdit.WEAddAction("DELETE", "DELETE", "")

        bkEdit.WEResetControlsArray(8)
        bkEdit.WEAddControlExt("borrower", "borrower", "SELECT", "USER", "VARCHAR", common.utils.getRes("resource_res", "book_borrower"), "", False, "width:120px", "", False, True, "", "", "", "", "")
        bkEdit.WEAddControlExt("borrowdate", "borrowdate", "UCONTROL", "TIME", "DATE", common.utils.getRes("resource_res", "book_borrowdate"), "", False, "width:120px", "", False, True, "", "", "", Now, "")
        bkEdit.WEAddControlExt("preturndate", "preturndate", "UCONTROL", "TIME", "DATE", common.utils.getRes("resource_res", "book_preturndate"), "", False, "width:120px", "", False, True, "", "", "", Now, "")
        bkEdit.WEAddControlExt("returndate", "returndate", "UCONTROL", "TIME", "DATE", common.utils.getRes("resource_res", "book_returndate"), "", False, "width:120px", "", False, True, "", "", "", Now, "")
        bkEdit.WEAddControl("borrowdesc", "borrowdesc", "UCONTROL", "MEDIT", "NVARCHAR", common.utils.getRes("resource_res", "book_borrowdesc"), "255", False, "width:550px;height:60px", "colspan=6")
        ' The operator control defaults to the logged-in user's gguid.
        bkEdit.WEAddControlExt("uguid", "uguid", "SELECT", "USER", "VARCHAR", common.utils.getRes("resource_res", "book_uguid"), "", True, "width:120px", "", False, True, "", "", "", common.utils.getLoginInfo("gguid"), "")

        bkEdit.WEAddControlExt("btime", "btime", "UCONTROL", "TIME", "DATE", common.utils.getRes("resource_res", "book_btime"), "10", False, "width:120px", "", False, True, "", "", "", Now, "")
        bkEdit.WEAddControlExt("mtime", "mtime", "UCONTROL", "TIME", "DATE", common.utils.getRes("resource_res", "book_mtime"), "10", False, "width:120px", "", False, True, "", "", "", Now, "")

        bkEdit.WELoadAction(sActionType, sAction)

        bDeleteFlag = False

        If sAction = "ADD" Then bkEdit.WESetAddModel(True)
        If sAction = "EDIT" Then bkEdit.WESetAddModel(True)

        If Not bSubmit Then

            If sAction <> "ADD" Then
                ' When a loan is made, res_book.mtime is set to the btime posted for the new
                ' history row, so this pair selects the open loan.
                strSql = "select * from res_history where resguid='" & sBookGuid & "' and btime='" & tMTime & "'"

                If common.db.OpenDbRst("", strSql, objRst, False) Then
                    Response.Write("DataBase Error!")
                    Response.End()
                End If

                If Not objRst.eof Then
                    bkEdit.WELoadDataFromRst(objRst)
                Else
                    sNoRecordMsg = common.utils.getRes("pub_res", "gsMSG_ComNoRecord")
                End If

            End If

            If sAction = "ADD" Then
                bkEdit.WELoadDataFromSession()
                ' returndate and mtime are cleared so the lend form does not show return values
                ' left in the session.
                bkEdit.WESetControlValue("returndate", 12, "")
                bkEdit.WESetControlValue("mtime", 12, "")
                bkEdit.WELoadDefaultValue()
            End If

            If sAction = "EDIT" Then
                bkEdit.WELoadDataFromSession()
                bkEdit.WELoadDefaultValue()
            End If

        Else
            ' The posted values are parsed first, then kept in session for redisplay, and only
            ' then analysed.
            bkEdit.WEParseData()
            bkEdit.WESaveDataToSession()
            bkEdit.WEAnalyseData()
        End If


        If sAction = "ADD" And bSubmit Then

            ' The same tGetDate both inserts the history row and finds it again for the update, so
            ' both statements must use this one value.
            Dim tGetDate As Object = common.utils.GetNowTime()

            strSql = "insert into res_history(resguid,restype,btime) values ('" & sBookGuid & "','BK',"
            strSql = strSql & common.utils.SDateTimeEnc(tGetDate) & ")"

            common.db.ExecuteSQL("", strSql)

            strSql = "update res_history set " & bkEdit.WEBuildUpdateSQL()
            strSql = strSql & " where resguid='" & sBookGuid & "' and btime=" & common.utils.SDateTimeEnc(tGetDate) & ""

            common.db.ExecuteSQL("", strSql)

            sBorrower = bkEdit.WEGetControlValue("borrower", 12)
            tBorrowerDate = bkEdit.WEGetControlValue("borrowdate", 12)
            sBorrowerDesc = bkEdit.WEGetControlValue("borrowdesc", 12)
            tPreturnDate = bkEdit.WEGetControlValue("preturndate", 12)
            tMTime = bkEdit.WEGetControlValue("btime", 12)
            sBorrowStatusOfBook = "Y"

            ' Each loan adds one to borrowtimes, so 3 becomes 4.
            iLendTimes = iLendTimes + 1

            strSql = "update res_book set borrowstatus ='" & sBorrowStatusOfBook & "', " & _
                "borrower='" & Replace(sBorrower & "", "'", "''") & "'," & _
                "preturndate ='" & Replace(tPreturnDate & "", "'", "''") & "'," & _
                "borrowtimes ='" & iLendTimes & "', " & _
                "borrowdesc ='" & Replace(sBorrowerDesc, "'", "''") & "'," & _
                "borrowdate ='" & Replace(tBorrowerDate & "", "'", "''") & "', " & _
                "mtime ='" & Replace(tMTime & "", "'", "''") & "' " & _
                "WHERE gguid='" & sBookGuid & "'"

            common.db.ExecuteSQL("", strSql)

            common.utils.WriteLog2(common.utils.getRes("sysconfig_res", "LOGTP_BOOKMANAGE"), common.utils.getRes("resource_res", "book_borrow"), 2, "")

        End If

        If sAction = "EDIT" And bSubmit Then

            ' tMTime is still the mtime read at load, which points to the open loan's history row.
            strSql = "update res_history set " & bkEdit.WEBuildUpdateSQL()
            strSql = strSql & " where resguid='" & sBookGuid & "' And btime = "
            strSql = strSql & common.utils.SDateTimeEnc(tMTime) & ""

            common.db.ExecuteSQL("", strSql)


            sBorrower = ""
            sBorrowStatusOfBook = "N"
            sBorrowerDesc = ""
            ' The new mtime comes from the posted return form, and the borrower, dates and
            ' description on the book are cleared.
            tMTime = bkEdit.WEGetControlValue("mtime", 12)

            strSql = "update res_book set borrowstatus ='" & sBorrowStatusOfBook & "', " & _
                "borrower ='" & sBorrower & "'," & _
                "preturndate =null, " & _
                "borrowdesc ='" & sBorrowerDesc & "'," & _
                "borrowdate =null, " & _
                "mtime ='" & Replace(tMTime & "", "'", "''") & "' where gguid='" & sBookGuid & "'"

            common.db.ExecuteSQL("", strSql)

            common.utils.WriteLog2(common.utils.getRes("sysconfig_res", "LOGTP_BOOKMANAGE"), common.utils.getRes("resource_res", "book_edit"), 2, "")

        End If

        ' After either write, the parent's ftitle frame is reloaded so it shows the new status.
        If bSubmit Then
            Response.Write("<script language='javascript'>parent.ftitle.location.reload();</script>")
        End If
    End Sub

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

End Class
