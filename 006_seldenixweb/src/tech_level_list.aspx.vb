' Maintains the month_techlevel table through a DataGrid that lists every row, adds rows from its
' footer, edits rows in place and deletes them. Each command handler rebuilds the Cols descriptor
' array and writes the row's values into it from the grid's text boxes. It then hands the array to
' getSQL to build the statement, runs it, rebinds the grid from a fresh query and calls
' resetTechLevelInfo with the level key. Page_Load requires the g_admin permission and labels the
' grid's columns before the first bind.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports seldenix.common.utils
Imports seldenix.common.db

Public Class techlevel_list
    Inherits System.Web.UI.Page
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents valSum As New System.Web.UI.WebControls.ValidationSummary

    ''' <summary>
    ''' Nine column descriptors, indexes 0 to 8, each a string array: column name, SQL type, a flag,
    ''' the value slot at index 3 that handlers overwrite, the localized header at index 4, and a
    ''' last flag; both flags are True only for tllevel.
    ''' </summary>
    Public Cols(8)
    Dim tableName As String
    Public money_exp As String
    Public id_exp As String


#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: 以下过程是 Web 窗体设计器所必需的
    '可以使用 Web 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置初始化页的用户代码
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents tech_datagrid As New System.Web.UI.WebControls.DataGrid
    Protected WithEvents tlworkfeelv_add As New System.Web.UI.WebControls.TextBox
    Protected WithEvents err_label As New System.Web.UI.WebControls.Label

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        err_label.Visible = False
        ' Accepts one to six digits, optionally followed by a dot and up to two decimals:
        ' "123456.78" and "12." match, "1234567" does not; id_exp accepts one to four digits.
        money_exp = "(^\d{1,6}$)|(^\d{1,6}\.\d{0,2}$)"
        id_exp = "^\d{1,4}$"
        valSum.HeaderText = getRes("pub_res", "input_error")
        tableName = "month_techlevel"
        ' Must run before the header loop, which reads each header text from Cols(i)(4).
        initCols()
        WriteAspHeader()
        LoginCheck()
        NoPermEnd("", "g_admin") '需要系统管理员权限
        Dim i As Integer
        ' After this loop i equals Cols.Length, 9, so column 9 is taken as the edit column and
        ' column 10 as the delete column; the grid must define at least eleven columns, with
        ' column 9 being an EditCommandColumn.
        For i = 0 To Cols.Length - 1
            tech_datagrid.Columns(i).HeaderText = Cols(i)(4)
            tech_datagrid.Columns(i).HeaderStyle.Wrap = False
            tech_datagrid.Columns(i).HeaderStyle.HorizontalAlign = HorizontalAlign.Center
        Next
        tech_datagrid.Columns(0).ItemStyle.HorizontalAlign = HorizontalAlign.Center
        Dim editColumn As EditCommandColumn = tech_datagrid.Columns(i)
        editColumn.EditText = getRes("pdaily_res", "msEDIT")
        editColumn.CancelText = getRes("pub_res", "gsBTN_CANCEL")
        editColumn.UpdateText = getRes("pdaily_res", "ptUpdate")
        editColumn.HeaderText = getRes("pdaily_res", "msEDIT")
        editColumn.ItemStyle.HorizontalAlign = HorizontalAlign.Center
        editColumn.HeaderStyle.HorizontalAlign = HorizontalAlign.Center
        tech_datagrid.Columns(i + 1).HeaderText = getRes("pdaily_res", "msDELETE")
        tech_datagrid.Columns(i + 1).HeaderStyle.HorizontalAlign = HorizontalAlign.Center
        tech_datagrid.Columns(i + 1).ItemStyle.HorizontalAlign = HorizontalAlign.Center
        ' Only the first request binds here; on postbacks each command handler rebinds after
        ' changing data.
        If Not IsPostBack Then
            BindGrid()
        End If
    End Sub

    Private Sub initCols()
        ' Money columns default to 0 and text columns to "", so a blank input keeps these defaults
        ' when the SQL is built.
        Cols(0) = New String() {"tllevel", "int", True, "", getRes("pdaily_res", "tllevel"), True} '''技术等级
        Cols(1) = New String() {"tldesc", "nvarchar", False, "", getRes("pdaily_res", "tldesc"), False} '''级别名称
        Cols(2) = New String() {"tldesclong", "nvarchar", False, "", getRes("pdaily_res", "tldesclong"), False} '''加长级别名称
        Cols(3) = New String() {"tlworkfeelv", "money", False, 0, getRes("pdaily_res", "tlworkfeelv"), False} '''工作费预估值
        Cols(4) = New String() {"tlworkbase", "money", False, 0, getRes("pdaily_res", "tlworkbase"), False} '''辅导底薪
        Cols(5) = New String() {"tlmonthfix", "money", False, 0, getRes("pdaily_res", "tlmonthfix"), False} '''固定月薪
        Cols(6) = New String() {"tldevelopfee", "money", False, 0, getRes("pdaily_res", "tldevelopfee"), False} '''开发费用
        Cols(7) = New String() {"tlbasebonus", "money", False, 0, getRes("pdaily_res", "tlbasebonus"), False} '''计提基数生活工资
        Cols(8) = New String() {"tlallowance", "money", False, 0, getRes("pdaily_res", "tlallowance"), False} '''岗位津贴
    End Sub

    Protected Sub tech_item_comand(ByVal Sender As Object, ByVal E As DataGridCommandEventArgs) Handles tech_datagrid.ItemCommand
        Select Case E.CommandName
            Case "Insert"
                ' Re-running initCols restores the default value slots before they are filled from
                ' the footer inputs.
                initCols()
                Dim i As Integer
                Dim addctrl As TextBox
                For i = 0 To Cols.Length - 1
                    ' Each column needs a TextBox named after it with the suffix "_add" in the
                    ' footer row.
                    addctrl = E.Item.FindControl(Cols(i)(0) & "_add")
                    If addctrl.Text.ToString() <> "" Then
                        Cols(i)(3) = addctrl.Text
                    End If
                Next
                Dim sql, re
                getSQL(sql, Cols, tableName, "insert")
                re = sql
                Try
                    ' A nonzero result from ExecuteSQL becomes an exception, so any failed insert
                    ' shows the duplicate-level message.
                    If ExecuteSQL("", re) <> 0 Then Throw New Exception(re)
                Catch ex As Exception
                    err_label.Text = getRes("pdaily_res", "tllevel_dup")
                    err_label.Visible = True
                End Try
                tech_datagrid.EditItemIndex = -1
                BindGrid()
                resetTechLevelInfo(Cols(0)(3))
            Case Else
        End Select
    End Sub

    Protected Sub tech_edit(ByVal Sender As Object, ByVal E As DataGridCommandEventArgs) Handles tech_datagrid.EditCommand
        ' Hides the footer's insert row while a row is in edit mode; cancel and update show it
        ' again.
        tech_datagrid.ShowFooter = False
        tech_datagrid.EditItemIndex = E.Item.ItemIndex
        BindGrid()
    End Sub

    Protected Sub tech_cancel(ByVal Sender As Object, ByVal E As DataGridCommandEventArgs) Handles tech_datagrid.CancelCommand
        tech_datagrid.ShowFooter = True
        tech_datagrid.EditItemIndex = -1
        BindGrid()
    End Sub

    Protected Sub tech_update(ByVal Sender As Object, ByVal E As DataGridCommandEventArgs) Handles tech_datagrid.UpdateCommand
        Dim numCol
        Dim objInfo(8)
        numCol = E.Item.Cells.Count


        Dim i As Integer
        Dim upd_ctrl As TextBox
        initCols()
        ' Starts at 1 because the key column is not read from an edit box; its value comes from
        ' the row's DataKeys entry, so editing cannot change a level number.
        For i = 1 To Cols.Length - 1
            upd_ctrl = E.Item.FindControl(Cols(i)(0) & "_edit")
            If upd_ctrl.Text.ToString() <> "" Then
                Cols(i)(3) = upd_ctrl.Text
            End If
        Next
        Cols(0)(3) = tech_datagrid.DataKeys(E.Item.ItemIndex)
        Dim sql, re
        getSQL(sql, Cols, tableName, "update")
        re = sql
        ExecuteSQL("", re)
        tech_datagrid.ShowFooter = True
        tech_datagrid.EditItemIndex = -1
        BindGrid()
        resetTechLevelInfo(Cols(0)(3))
    End Sub

    Protected Sub tech_delete(ByVal Sender As Object, ByVal E As DataGridCommandEventArgs) Handles tech_datagrid.DeleteCommand
        initCols()
        Dim sql, cnt
        Cols(0)(3) = tech_datagrid.DataKeys(E.Item.ItemIndex)
        ' Deletion goes ahead only when no user with isvalid='Y' has this level in teclevel;
        ' otherwise the error label explains why.
        sql = "select gguid from sys_user where teclevel = " & SqlEncodeUnicode(Cols(0)(3)) & " and isvalid='Y'"
        cnt = 0
        cnt = getSQLCount("", sql)
        If cnt = 0 Then
            getSQL(sql, Cols, tableName, "delete")
            ExecuteSQL("", sql)
            BindGrid()
            resetTechLevelInfo(Cols(0)(3))
        Else
            err_label.Text = getRes("pdaily_res", "mslevelDel")
            err_label.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Sorting is handled but leaves the grid order unchanged.
    ''' </summary>
    Protected Sub tech_sort(ByVal Sender As Object, ByVal E As DataGridSortCommandEventArgs) Handles tech_datagrid.SortCommand

    End Sub

    Protected Sub item_bound(ByVal Sender As Object, ByVal E As DataGridItemEventArgs) Handles tech_datagrid.ItemDataBound
        ' Data rows highlight on hover. On mouse-out, plain rows return to no class and
        ' alternating rows to 'td1', which keeps the striping. Header, footer and edit rows get no
        ' handlers.
        If E.Item.ItemType = ListItemType.AlternatingItem Or E.Item.ItemType = ListItemType.Item Then
            E.Item.Attributes.Add("onmouseover", "this.className='tdhglight'")
        End If
        If (E.Item.ItemType = ListItemType.Item) Then
            E.Item.Attributes.Add("onmouseout", "this.className=''")
        ElseIf E.Item.ItemType = ListItemType.AlternatingItem Then
            E.Item.Attributes.Add("onmouseout", "this.className='td1'")
        End If
    End Sub

    Sub BindGrid()
        Dim mydst As New DataSet
        Dim sql
        ' No ORDER BY, so rows appear in whatever order the database returns them. The DataSet
        ' table shares the database table's name, which the next line relies on.
        sql = "select * from " & tableName
        OpenDbDst("", mydst, sql, False, tableName)
        tech_datagrid.DataSource = mydst.Tables(tableName).DefaultView
        tech_datagrid.DataBind()
    End Sub

End Class
