Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls


''' <summary>
''' Lists rows of the sys_user table in a DataGrid and lets the user insert, edit and delete them.
''' Cols holds one entry per grid column, and each entry is a six-item string array. Page_Load takes
''' header text from that array and binds the grid on the first request. The insert, update and
''' delete handlers each rebuild Cols with initCols and copy control values into each entry's index
''' 3. They then pass Cols and tableName to GetSQL to build a statement, run it with ExecuteSQL, and
''' rebind through BindGrid. Edit mode is tracked by EditItemIndex together with ShowFooter, which
''' the edit, cancel and update handlers set in pairs.
''' </summary>
Public Class staff_evaluate
	Inherits System.Web.UI.Page

    Protected WithEvents valSum As ValidationSummary = New ValidationSummary()
    Protected WithEvents staff_datagrid As DataGrid = New DataGrid()
    Protected WithEvents err_label As Label = New Label()
    Protected WithEvents form1 As HtmlControls.HtmlForm = New HtmlControls.HtmlForm()

    ''' <summary>
    ''' Six entries, indices 0 to 5. In each entry, index 0 is the column name and the base of the
    ''' "_add"/"_edit" control IDs, index 3 is the value to write, and index 4 is the header text.
    ''' </summary>
    Public Cols(5) As Object
    Private tableName As String
    Public money_exp, id_exp As String

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    err_label.Visible = False

    valSum.HeaderText = CType(seldenix.common.utils.getRes("pub_res", "input_error"), String)
    ' Must be set before initCols and BindGrid, because the SQL helpers receive tableName.
    tableName = "sys_user"
    ' Cols is an instance field and starts empty on every request, so it is rebuilt here before
    ' the header loop reads it.
    Initcols()
    seldenix.common.utils.WriteAspHeader()
    seldenix.common.utils.LoginCheck()
    Dim i As Integer

    For i = 0 To Cols.Length - 1
        staff_datagrid.Columns(i).HeaderText = Cols(i)(4)
        staff_datagrid.Columns(i).HeaderStyle.Wrap = False
        staff_datagrid.Columns(i).HeaderStyle.HorizontalAlign = HorizontalAlign.Center
    Next
    staff_datagrid.Columns(4).ItemStyle.HorizontalAlign = HorizontalAlign.Center
    staff_datagrid.Columns(5).ItemStyle.HorizontalAlign = HorizontalAlign.Center

    ' After the loop above, i equals Cols.Length, which is 6. This therefore casts the seventh
    ' grid column, which must already be an EditCommandColumn or the CType throws.
    Dim cmd_col As EditCommandColumn = CType(staff_datagrid.Columns(i), EditCommandColumn)
    cmd_col.EditText = CType(seldenix.common.utils.getRes("pdaily_res", "msEDIT"), String)
    cmd_col.CancelText = CType(seldenix.common.utils.getRes("pub_res", "gsBTN_CANCEL"), String)
    cmd_col.UpdateText = CType(seldenix.common.utils.getRes("pdaily_res", "ptUpdate"), String)
    cmd_col.HeaderText = CType(seldenix.common.utils.getRes("pdaily_res", "msEDIT"), String)
    cmd_col.ItemStyle.HorizontalAlign = HorizontalAlign.Center
    cmd_col.HeaderStyle.HorizontalAlign = HorizontalAlign.Center 

    
    Dim ddl As DropDownList = New DropDownList()
    ' in case ther different drop down value need to bind to
    '  dropdownlist

    Dim but_col As TemplateColumn = New TemplateColumn()
    ' template column's button never get clicked, therefore 
    ' itemcommand will never fire
    ' Add click event attached before on dynamic generated 
    ' button of Dynamically specified templatecolumn will work
    staff_datagrid.Columns.Add(but_col)

    '  If has not been posted back, so can go to the db to select
    '  records
    If Not IsPostBack Then
        ' On postbacks the grid is restored from view state, and each command handler rebinds
        ' after its own change.
        BindGrid()
    End If
End Sub

    ''' <summary>
    ''' Resets every entry, which discards values that an earlier handler wrote into index 3.
    ''' Because the arrays are String(), the True/False flags and the 0 defaults are stored as
    ''' strings, so teclevel and headshiplevel start at "0" and the others at "".
    ''' </summary>
    Private Sub initCols()
        Cols(0) = New String() {"gguid", "varchar", True, "", CType(seldenix.common.utils.getRes("pdaily_res", "hllevel"), String), True}
        Cols(1) = New String() {"ucd", "nvarchar", False, "", CType(seldenix.common.utils.getRes("sysconfig_res", "strsys_ucd"), String), True}
        Cols(2) = New String() {"uname", "nvarchar", False, "", CType(seldenix.common.utils.getRes("sysconfig_res", "strsys_uname"), String), True}
        Cols(3) = New String() {"seniormember", "varchar", False, "", CType(seldenix.common.utils.getRes("sysconfig_res", "usrHeader"), String), False}
        Cols(4) = New String() {"teclevel", "nvarchar", False, 0, CType(seldenix.common.utils.getRes("pdaily_res", "tllevel"), String), False}
        Cols(5) = New String() {"headshiplevel", "nvarchar", False, 0, CType(seldenix.common.utils.getRes("pdaily_res", "hllevel"), String), False}

    End Sub

    ''' <summary>
    ''' Handles only the "Insert" command. It reads one control per column, named after the column
    ''' with the suffix "_add".
    ''' </summary>
    Protected Sub staff_item_comand(ByVal Sender As Object, ByVal E As DataGridCommandEventArgs) Handles staff_datagrid.ItemCommand
        Dim tmp As System.Web.UI.WebControls.TextBox
        Dim i As Integer
        Dim dropdownlist As DropDownList
        Dim chckbox As CheckBox

        If E.CommandName = "Insert" Then
            Initcols()
            For i = 0 To Cols.Length - 1
                ' The control's kind is found by comparing its full type name. FindControl must
                ' return a control for all six columns, gguid included, or GetType is called on
                ' Nothing.
                If E.Item.FindControl(Cols(i)(0) & "_add").GetType.ToString = "System.Web.UI.WebControls.TextBox" Then
                    tmp = CType(E.Item.FindControl(Cols(i)(0) & "_add"), TextBox)
                    ' A blank box keeps the initCols default, so an empty teclevel is written as
                    ' "0".
                    If tmp.Text.ToString <> "" Then
                        Cols(i)(3) = tmp.Text
                    End If
                ElseIf E.Item.FindControl(Cols(i)(0) & "_add").GetType.ToString = "System.Web.UI.WebControls.CheckBox" Then
                    chckbox = CType(E.Item.FindControl(Cols(i)(0) & "_add"), CheckBox)
                    If chckbox.Checked Then
                        ' Check boxes are stored as "Y" or "N", and "Y" is one of the values
                        ' ischecked treats as true.
                        Cols(i)(3) = "Y"
                    Else
                        Cols(i)(3) = "N"
                    End If
                ElseIf E.Item.FindControl(Cols(i)(0) & "_add").GetType.ToString = "System.Web.UI.WebControls.DropDownList" Then
                    dropdownlist = CType(E.Item.FindControl(Cols(i)(0) & "_add"), DropDownList)

                    ' Stores the selected item's display text, not its Value.
                    Cols(i)(3) = dropdownlist.SelectedItem.ToString()
                End If

            Next
            Dim StrSql, Err
            seldenix.common.utils.GetSQL(StrSql, Cols, tableName, "insert")
            Try
                Err = ""
                seldenix.common.db.ExecuteSQL(Err, StrSql)
            Catch ex As Exception
                ' Any exception from running the statement is shown as the resource message loaded
                ' here.
                err_label.Text = CType(seldenix.common.utils.getRes("pdaily_res", "hllevel_dup"), String)
                err_label.Visible = True
            End Try

            ' Leaves edit mode and rebinds so the inserted row is listed.
            staff_datagrid.EditItemIndex = -1
            BindGrid()
        End If

    End Sub

    ''' <summary>
    ''' Hides the footer while a row is in edit mode and selects the clicked row by its item index.
    ''' </summary>
    Protected Sub staff_edit(ByVal Sender As Object, ByVal E As DataGridCommandEventArgs) Handles staff_datagrid.EditCommand

        staff_datagrid.ShowFooter = False
        staff_datagrid.EditItemIndex = CType(E.Item.ItemIndex, Integer)

        BindGrid()
    End Sub

    ''' <summary>
    ''' Undoes staff_edit: shows the footer again and clears the edited row.
    ''' </summary>
    Protected Sub staff_cancel(ByVal Sender As Object, ByVal E As DataGridCommandEventArgs) Handles staff_datagrid.CancelCommand

        staff_datagrid.ShowFooter = True
        staff_datagrid.EditItemIndex = -1

        BindGrid()
    End Sub

    Protected Sub staff_update(ByVal Sender As Object, ByVal E As DataGridCommandEventArgs) Handles staff_datagrid.UpdateCommand
        Dim tmp As System.Web.UI.WebControls.TextBox
        Dim UpdateValues(8)
        Dim I As Integer = CType(CType(E.Item, TableRow).Cells.Count, Integer)
        Initcols()
        Dim dropdownlist As DropDownList
        Dim cellstr As String
        Dim chckbox As CheckBox
        ' Starts at 3, so only seniormember, teclevel and headshiplevel are read from "_edit"
        ' controls, while ucd and uname keep "" from initCols.
        For I = 3 To Cols.Length - 1
            cellstr = E.Item.FindControl(Cols(i)(0) & "_edit").GetType.ToString()
            If cellstr = "System.Web.UI.WebControls.TextBox" Then
                tmp = CType(E.Item.FindControl(Cols(i)(0) & "_edit"), TextBox)
                If tmp.Text.ToString <> "" Then
                    Cols(i)(3) = tmp.Text
                End If
            ElseIf cellstr = "System.Web.UI.WebControls.CheckBox" Then
                chckbox = CType(E.Item.FindControl(Cols(i)(0) & "_edit"), CheckBox)
                If chckbox.Checked Then
                    Cols(i)(3) = "Y"
                Else
                    Cols(i)(3) = "N"
                End If
            ElseIf cellstr = "System.Web.UI.WebControls.DropDownList" Then
                dropdownlist = CType(E.Item.FindControl(Cols(i)(0) & "_edit"), DropDownList)
                Cols(i)(3) = dropdownlist.SelectedItem.ToString()
            End If

        Next i
        ' The row's key, taken from DataKeys at the same item index, goes into the gguid entry's
        ' value slot before the update statement is built.
        Cols(0)(3) = staff_datagrid.DataKeys(CType(E.Item.ItemIndex, Integer))
        Dim StrSql, Err
        seldenix.common.utils.GetSQL(StrSql, Cols, tableName, "update")
        Err = ""
        seldenix.common.db.ExecuteSQL(Err, StrSql)
        ' Same reset as staff_cancel, applied after the write.
        staff_datagrid.ShowFooter = True
        staff_datagrid.EditItemIndex = -1
        BindGrid()
    End Sub

    Protected Sub staff_delete(ByVal Sender As Object, ByVal E As DataGridCommandEventArgs) Handles staff_datagrid.DeleteCommand
        Initcols()
        ' Only the key is filled in, and every other value keeps its initCols default.
        Cols(0)(3) = staff_datagrid.DataKeys(CType(E.Item.ItemIndex, Integer))
        Dim StrSql, Err
        seldenix.common.utils.GetSQL(StrSql, Cols, tableName, "delete")
        Err = ""
        seldenix.common.db.ExecuteSQL(Err, StrSql)
        BindGrid()

    End Sub
    Protected Sub staff_sort(ByVal Sender As Object, ByVal E As DataGridSortCommandEventArgs) Handles staff_datagrid.SortCommand

    End Sub

    ''' <summary>
    ''' Adds client-side hover highlighting to data rows only, so header, footer and edit rows get
    ''' no handlers.
    ''' </summary>
    Protected Sub item_bound(ByVal Sender As Object, ByVal E As DataGridItemEventArgs) Handles staff_datagrid.ItemDataBound
        'color each line
        If E.Item.ItemType = ListItemType.Item Or E.Item.ItemType = ListItemType.AlternatingItem Then
            CType(E.Item, WebControls.WebControl).Attributes.Add("onmouseover", "this.className='tdhglight'")
        End If

        If E.Item.ItemType = ListItemType.Item Then
            ' On mouse-out, plain rows drop their class while alternating rows return to 'td1'.
            CType(E.Item, WebControls.WebControl).Attributes.Add("onmouseout", "this.className=''")
        ElseIf E.Item.ItemType = ListItemType.AlternatingItem Then
            CType(E.Item, WebControls.WebControl).Attributes.Add("onmouseout", "this.className='td1'")
        End If
    End Sub

    ''' <summary>
    ''' Builds the select statement from the current Cols and tableName and loads the result into a
    ''' DataSet table named tableName. It binds that table's default view, so Cols must already be
    ''' filled by initCols earlier in the request.
    ''' </summary>
    Public Sub BindGrid()
        Dim dst As New System.Data.DataSet()
        Dim StrSql
        seldenix.common.utils.GetSQL(StrSql, Cols, tableName, "select")
        seldenix.common.utils.OpenDbDst("", dst, StrSql, False, tableName)
        staff_datagrid.DataSource = dst.Tables(tableName).DefaultView
        staff_datagrid.DataBind()

    End Sub


    ''' <summary>
    ''' Returns True only when val matches "Y", "1" or "true", so inputs such as "N", "0" or ""
    ''' return False.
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
