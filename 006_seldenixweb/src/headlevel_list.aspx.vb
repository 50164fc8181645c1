' Maintains the month_headshiplevel table through a DataGrid, listing its rows, adding a row from
' footer controls, and editing and deleting rows in place. Each command handler rebuilds the
' shared Cols descriptors with initCols and overwrites slot 3 of each with values read from
' controls named after the field plus "_add" or "_edit". It then hands Cols to utils.getSQL to
' build the statement, runs it through db, rebinds, and passes the level to
' utils.resetHeadShipInfo. Page_Load must run first on every request, since it sets tableName,
' Cols and the grid headers.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports seldenix.common
Public Class headlevel_list
    Inherits System.web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents valSum As New System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents head_datagrid As New System.Web.UI.WebControls.DataGrid
    Protected WithEvents tlworkfeelv_add As New System.Web.UI.WebControls.TextBox
    Protected WithEvents err_label As New System.Web.UI.WebControls.Label
#End Region

    ''' <summary>
    ''' Six descriptors, indexes 0 to 5, one per grid column in the same order. Each is a string
    ''' array of field name, SQL type, a flag, the value, header text and a second flag. Both flags
    ''' become "True" only for hllevel, and the numeric defaults 0 become "0".
    ''' </summary>
    Public Cols(5) As Object
    Dim tableName As String
    Public money_exp As String
    Public id_exp As String
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i As Integer
        err_label.Visible = False
        ' Money allows one to six digits with an optional point and up to two decimals, so
        ' "123456.78" and "12." match but "1234567" does not; ids allow one to four digits.
        money_exp = "(^\d{1,6}$)|(^\d{1,6}\.\d{0,2}$)"
        id_exp = "^\d{1,4}$"

        valSum.HeaderText = utils.getRes("pub_res", "input_error")
        tableName = "month_headshiplevel"
        initCols()
        Call utils.WriteAspHeader()
        utils.LoginCheck()
        Call utils.NoPermEnd("", "g_admin")

        ' After this loop i equals Cols.Length, which is 6, and the code below relies on that
        ' value.
        For i = 0 To Cols.Length() - 1
            head_datagrid.Columns(i).HeaderText = Cols(i)(4)
            head_datagrid.Columns(i).HeaderStyle.Wrap = False
            head_datagrid.Columns(i).HeaderStyle.HorizontalAlign = HorizontalAlign.Center
        Next
        head_datagrid.Columns(0).ItemStyle.HorizontalAlign = HorizontalAlign.Center
        head_datagrid.Columns(5).ItemStyle.HorizontalAlign = HorizontalAlign.Center
        head_datagrid.Columns(5).FooterStyle.HorizontalAlign = HorizontalAlign.Center

        ' With i at 6, grid column 6 must be an EditCommandColumn and column 7 the delete column,
        ' so the grid needs at least eight columns in this order or the cast fails.
        Dim EditColumn As EditCommandColumn = CType(head_datagrid.Columns(i), EditCommandColumn)
        EditColumn.EditText = utils.getRes("pdaily_res", "msEDIT")
        EditColumn.CancelText = utils.getRes("pub_res", "gsBTN_CANCEL")
        EditColumn.UpdateText = utils.getRes("pdaily_res", "ptUpdate")
        EditColumn.HeaderText = utils.getRes("pdaily_res", "msEDIT")
        EditColumn.ItemStyle.HorizontalAlign = HorizontalAlign.Center
        EditColumn.HeaderStyle.HorizontalAlign = HorizontalAlign.Center
        head_datagrid.Columns(i + 1).HeaderText = utils.getRes("pdaily_res", "msDELETE")
        head_datagrid.Columns(i + 1).HeaderStyle.HorizontalAlign = HorizontalAlign.Center
        head_datagrid.Columns(i + 1).ItemStyle.HorizontalAlign = HorizontalAlign.Center

        ' On postbacks the grid keeps its rows from view state, and handlers rebind only after
        ' they change data.
        If Not IsPostBack Then
            Call BindGrid()
        End If

    End Sub

    Private Sub initCols()
        Cols(0) = New String() {"hllevel", "int", True, "", utils.getRes("pdaily_res", "hllevel"), True}
        Cols(1) = New String() {"hldesc", "nvarchar", False, "", utils.getRes("pdaily_res", "tldesc"), False}
        Cols(2) = New String() {"hldesclong", "nvarchar", False, "", utils.getRes("pdaily_res", "tldesclong"), False}
        Cols(3) = New String() {"hlbasebonus", "money", False, 0, utils.getRes("pdaily_res", "tlbasebonus"), False}
        Cols(4) = New String() {"hlallowance", "money", False, 0, utils.getRes("pdaily_res", "hlallowance"), False}
        Cols(5) = New String() {"ismanager", "varchar", False, "", utils.getRes("pdaily_res", "ismanager"), False}
    End Sub
    ''' <summary>
    ''' ItemCommand fires for every grid command, but only "Insert" is handled here; Edit, Update,
    ''' Cancel and Delete reach their own handlers.
    ''' </summary>
    Protected Sub head_item_comand(ByVal Sender As Object, ByVal E As DataGridCommandEventArgs) Handles head_datagrid.ItemCommand
        Dim i As Integer
        Dim checkbox As checkbox
        Dim dropd As Dropdownlist
        Dim textbox As textbox
        Dim sqlstr, sqlstr2, tempControlType As String
        Dim err As Exception
        Select Case E.CommandName
            Case "Insert"
                ' Reloads the defaults so that empty textboxes leave "" or "0" in slot 3 rather
                ' than stale values.
                Call initCols()
                For i = 0 To Cols.Length() - 1
                    ' The type is compared by its full name, so a control must exist for every
                    ' column, including hllevel.
                    tempControlType = (E.Item.FindControl(Cols(i)(0) & "_add")).GetType().ToString()
                    If (tempControlType = "System.Web.UI.WebControls.TextBox") Then
                        textbox = E.Item.FindControl(Cols(i)(0) & "_add")
                        If textbox.Text.ToString() <> "" Then
                            Cols(i)(3) = textbox.Text
                        End If
                    ElseIf (tempControlType = "System.Web.UI.WebControls.CheckBox") Then
                        checkbox = E.Item.FindControl(Cols(i)(0) & "_add")
                        If (checkbox.Checked = True) Then
                            Cols(i)(3) = "Y"
                        Else
                            Cols(i)(3) = "N"
                        End If
                    ElseIf (tempControlType = "System.Web.UI.WebControls.DropDownList") Then
                        dropd = E.Item.FindControl(Cols(i)(0) & "_add")
                        ' SelectedItem.ToString gives the item's text, not its value.
                        Cols(i)(3) = dropd.SelectedItem.ToString()
                    End If
                Next
                utils.getSQL(sqlstr, Cols, tableName, "insert")
                Try
                    sqlstr2 = ""
                    ' A nonzero result is turned into an exception so that both failure paths show
                    ' the duplicate-level message.
                    If db.ExecuteSQL(sqlstr2, sqlstr) <> 0 Then Throw New Exception(sqlstr)
                Catch err
                    err_label.Text = utils.getRes("pdaily_res", "hllevel_dup")
                    err_label.Visible = True
                End Try

                ' Runs whether or not the insert succeeded, so the grid and resetHeadShipInfo
                ' always see the submitted level.
                head_datagrid.EditItemIndex = -1
                BindGrid()
                utils.resetHeadShipInfo(Cols(0)(3))
        End Select
    End Sub
    Protected Sub head_edit(ByVal Sender As Object, ByVal E As DataGridCommandEventArgs) Handles head_datagrid.EditCommand
        ' Hiding the footer removes the add row while a row is being edited; head_cancel and
        ' head_update show it again.
        head_datagrid.ShowFooter = False
        head_datagrid.EditItemIndex = E.Item.ItemIndex
        BindGrid()
    End Sub
    Protected Sub head_cancel(ByVal Sender As Object, ByVal E As DataGridCommandEventArgs) Handles head_datagrid.CancelCommand
        head_datagrid.ShowFooter = True
        head_datagrid.EditItemIndex = -1
        BindGrid()
    End Sub
    Protected Sub head_update(ByVal Sender As Object, ByVal E As DataGridCommandEventArgs) Handles head_datagrid.UpdateCommand
        Dim textbox As textbox
        Dim dropd As DropDownlist
        Dim checkbox As checkbox
        Dim sqlstr, cnstr, str, tempControlType As String
        Dim cmd As SqlClient.SqlCommand
        Dim i, j, nCells As Integer
        Dim dbParameters(8) As Object

        nCells = CType(E.Item, TableRow).Cells.Count
        Call initCols()
        ' Starts at 1 because the level is not read from an edit control; it comes from the row's
        ' data key below.
        For j = 1 To Cols.Length - 1
            tempControlType = (E.Item.FindControl(Cols(j)(0) & "_edit")).GetType().ToString()
            If (tempControlType = "System.Web.UI.WebControls.TextBox") Then
                textbox = E.Item.FindControl(Cols(j)(0) & "_edit")
                If textbox.Text.ToString() <> "" Then
                    Cols(j)(3) = textbox.Text
                End If
            ElseIf (tempControlType = "System.Web.UI.WebControls.CheckBox") Then
                checkbox = E.Item.FindControl(Cols(j)(0) & "_edit")
                If (checkbox.Checked = True) Then
                    Cols(j)(3) = "Y"
                Else
                    Cols(j)(3) = "N"
                End If
            ElseIf (tempControlType = "System.Web.UI.WebControls.DropDownList") Then
                dropd = E.Item.FindControl(Cols(j)(0) & "_edit")
                Cols(j)(3) = dropd.SelectedItem.ToString()
            End If
        Next
        ' DataKeys is indexed by the edited row's ItemIndex, so the update targets the stored
        ' level even if the displayed level differs.
        Cols(0)(3) = head_datagrid.DataKeys.Item(E.Item.ItemIndex)
        utils.getSQL(sqlstr, Cols, tableName, "update")
        str = ""
        db.ExecuteSQL(str, sqlstr)
        head_datagrid.ShowFooter = True
        head_datagrid.EditItemIndex = -1
        Call BindGrid()
        utils.resetHeadShipInfo(Cols(0)(3))
    End Sub
    Protected Sub head_delete(ByVal Sender As Object, ByVal E As DataGridCommandEventArgs) Handles head_datagrid.DeleteCommand
        Dim i As Integer
        Dim cnstr, sqlstr, sqlstr_userchk, str As String
        Dim cmd As SqlClient.SqlCommand
        Call initCols()
        Cols(0)(3) = head_datagrid.DataKeys.Item(E.Item.ItemIndex)
        ' The level is wrapped by utils.SqlEncodeUnicode before being concatenated into the query,
        ' which counts valid users assigned to it.
        sqlstr_userchk = "select gguid from sys_user where headshiplevel = " + utils.SqlEncodeUnicode(Cols(0)(3)) + " and isvalid=" + "'Y'"
        str = ""
        ' The row is deleted only when no valid user holds the level; otherwise the mslevelDel
        ' message is shown and nothing changes.
        If db.getSQLCount(str, sqlstr_userchk) = 0 Then
            utils.getSQL(sqlstr, Cols, tableName, "delete")
            str = ""
            db.ExecuteSQL(str, sqlstr)
            Call BindGrid()
            utils.resetHeadShipInfo(Cols(0)(3))
        Else
            err_label.Text = utils.getRes("pdaily_res", "mslevelDel")
            err_label.Visible = True
        End If
    End Sub

    Protected Sub head_sort(ByVal Sender As Object, ByVal E As DataGridSortCommandEventArgs) Handles head_datagrid.SortCommand

    End Sub

    Protected Sub item_bound(ByVal Sender As Object, ByVal E As DataGridItemEventArgs) Handles head_datagrid.ItemDataBound
        ' Plain and alternating rows both highlight on hover; on mouse out, plain rows clear the
        ' class and alternating rows return to td1, while header, footer and edit rows get no
        ' handlers.
        If E.Item.ItemType = ListItemType.Item Or E.Item.ItemType = ListItemType.AlternatingItem Then
            E.Item.Attributes.Add("onmouseover", "this.className='tdhglight'")
        End If
        If E.Item.ItemType = ListItemType.Item Then
            E.Item.Attributes.Add("onmouseout", "this.className=''")
        ElseIf E.Item.ItemType = ListItemType.AlternatingItem Then
            E.Item.Attributes.Add("onmouseout", "this.className='td1'")
        End If
    End Sub
    ''' <summary>
    ''' Reads every row of tableName into a DataSet table of the same name and binds its default
    ''' view. It depends on tableName having been set in Page_Load.
    ''' </summary>
    Public Sub BindGrid()
        Dim str As String
        Dim ds as New DataSet
        str = "select * from " + tableName
        utils.OpenDbDst("", ds, str, false, tableName)
        head_datagrid.DataSource = ds.Tables(tableName).DefaultView
        head_datagrid.DataBind()
    End Sub
    ''' <summary>
    ''' Returns True only for "Y", "1" or "true", matching the "Y"/"N" values written for
    ''' checkboxes; "N", "" and any other text give False.
    ''' </summary>
    Public Function ischecked(ByVal val As String) As Boolean
        Select Case val
            Case "Y", "1", "true"
                Return True
            Case Else
                Return False
        End Select
    End Function

End Class
