' Shared helpers for ASP.NET Web Forms pages: they fill DropDownLists from code lists, project
' data or SQL tables, style DataGrid rows and keep their sort state, move values between a page's
' TextBoxes and SQL fragments or a DataSet row, put resource texts on controls, and validate
' inputs against rules stored in their CssClass. Most form helpers walk the control tree
' recursively. Each TextBox's AccessKey works as a field-type tag (M, N, P, D, H) that
' genInsertSQL, genUpdateSQL, FillPageCT, EdittingMoneyCT and FindCT read the same way. Sort state
' passes from DGSortCommand to GetSortColumnText through the grid's Attributes. FillPageCT's
' export script builds up in instance fields across calls.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
''' <summary>
''' Only FillPageCT's export output and ErrorMessage use instance fields. The other members keep
''' nothing between calls, so arrData positions continue across FillPageCT calls made on the same
''' instance.
''' </summary>
Public Class commlib
    Private _errMsg As String
    ''' <summary>
    ''' Builds up JavaScript statements that assign into a page-side array named arrData. Each
    ''' exported control adds one cell holding its ID and a next cell holding its value.
    ''' </summary>
    Private sJavascript As String = ""
    ''' <summary>
    ''' Row index into arrData. It only grows, once per wrap in FillPageCT.
    ''' </summary>
    Private iArrayRow As Long = 0
    ''' <summary>
    ''' Column a new arrData row restarts at. The column moves by two per control and the wrap test
    ''' is an equality with iColPerRow, so this value and iColPerRow must differ by an even number
    ''' or the wrap never fires.
    ''' </summary>
    Private iFirstCollumn As Long = 0
    Private iArrayCol As Long = 0
    ''' <summary>
    ''' With two cells per control, a value of 8 puts four controls on each arrData row.
    ''' </summary>
    Private iColPerRow As Long = 8
    ''' <summary>
    ''' Keys under which DGSortCommand and GetSortColumnText store the current sort column and
    ''' direction in a DataGrid's Attributes.
    ''' </summary>
    Public Const SortName As String = "dg_stringSortExpression"
    Public Const SortFlag As String = "dg_stringSortFlag"

    ''' <summary>
    ''' Runs the SQL through the shared recordset helper and copies every record into one table
    ''' named "temptable". Returns Nothing for null or empty SQL. A query with no records still
    ''' yields the table with its columns.
    ''' </summary>
    Public Function GetDataSetFromSQL(ByVal strSQL As String) As DataSet
        Dim myDataSet As New DataSet
        Dim alCollection As New ArrayList
        Dim oField, rs
        Dim aData
        Dim i, j As Long

        ' Appending "" turns Nothing into "", so a null and an empty string both take the Nothing
        ' branch.
        If strSQL & "" <> "" Then
            Call seldenix.common.db.OpenDbRst("", strSQL, rs, False)
            myDataSet.Tables.Add("temptable")
            ' Columns are added by name only and so are typed as String, and field values are
            ' stored as text.
            For Each oField In rs.Fields
                myDataSet.Tables(0).Columns.Add(oField.Name)
            Next
            If Not (rs.Eof) Then
                ' GetRows returns a 2-D array indexed (field, record), so the outer loop walks
                ' records and the inner loop walks fields. For example, 3 fields and 2 records
                ' give aData(0..2, 0..1), and row j is built from aData(0,j), aData(1,j) and
                ' aData(2,j).
                aData = rs.GetRows
                For j = 0 To UBound(aData, 2)
                    For i = 0 To UBound(aData, 1)
                        alCollection.Add(aData(i, j))
                    Next
                    ' The field values of one record go in as a single row, and the list is
                    ' cleared so the next record starts empty.
                    myDataSet.Tables(0).Rows.Add(alCollection.ToArray())
                    alCollection.Clear()
                Next
            End If

            rs = Nothing
            alCollection = Nothing
            Return myDataSet
        Else
            rs = Nothing
            alCollection = Nothing
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Appends items to the list without clearing existing ones. The caption, if given, is appended
    ''' first, then the code-list entries. Node(0) is the value, Node(1) the text and Node(2) a
    ''' validity flag.
    ''' </summary>
    Public Sub BindListValue(ByVal sCode As String, ByVal ddlInput As DropDownList, ByVal bAllowNull As Boolean, Optional ByVal sCaption As String = "", Optional ByVal bValid As Boolean = True)
        Dim Node, ArrList
        Dim ListItem As System.Web.UI.WebControls.ListItem
        If (sCaption & "") <> "" Then
            ListItem = New System.Web.UI.WebControls.ListItem
            ListItem.Value = ""
            ListItem.Text = sCaption
            ddlInput.Items.Add(ListItem)
        End If
        ArrList = seldenix.common.utils.getCollList(sCode, "")
        For Each Node In ArrList
            ' With bValid set, only entries whose flag upper-cases to "Y" are kept. With it
            ' cleared, every entry is added.
            If (Not bValid) Or (bValid And UCase(Node(2)) = "Y") Then
                ListItem = New System.Web.UI.WebControls.ListItem
                ListItem.Value = Node(0)
                ListItem.Text = Node(1)
                ddlInput.Items.Add(ListItem)
            End If
        Next
        ' The blank item is inserted at index 0, ahead of the caption. A caption "All" with
        ' bAllowNull gives the order "------", "All", then the entries.
        If bAllowNull Then
            ListItem = New System.Web.UI.WebControls.ListItem
            ListItem.Value = ""
            ListItem.Text = "------"
            ddlInput.Items.Insert(0, ListItem)
        End If
    End Sub
    ''' <summary>
    ''' Selects the first item whose Value equals sValue exactly (case-sensitive). If nothing
    ''' matches, SelectedIndex is left as it was.
    ''' </summary>
    Public Sub SetListValue(ByVal sValue As String, ByVal ddlInput As DropDownList)
        Dim i
        For i = 0 To ddlInput.Items.Count - 1
            If ddlInput.Items(i).Value.ToString = sValue Then
                ddlInput.SelectedIndex = i
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Lists users in the order of the full user list. A user shows if they are the project's
    ''' padmin or tadmin, or exactly equal oValue, or appear in the project member list and pass the
    ''' validity filter. oValue may hold comma-separated IDs, and each listed user is marked
    ''' selected and wrapped in asterisks.
    ''' </summary>
    Public Sub BindProjMemListValue(ByVal pguid As String, ByVal ddlInput As DropDownList, ByVal oValue As String, ByVal sOtherOption As String, ByVal bAllowNull As Boolean, Optional ByVal bonlyvalid As Boolean = True)
        Dim node, n, arrPMem, arrUser, strtmp
        ' One ListItem object is filled and added, then replaced with a fresh one after every Add,
        ' so no item is shared between two list positions.
        Dim ListItem As New System.Web.UI.WebControls.ListItem
        If (sOtherOption & "") <> "" Then
            ListItem.Value = ""
            ListItem.Text = sOtherOption
            ddlInput.Items.Add(ListItem)
            ListItem = New System.Web.UI.WebControls.ListItem
        End If
        ' Unlike BindListValue, the blank item is appended here, so it follows the other-option
        ' item rather than preceding it.
        If bAllowNull Then
            ListItem.Value = ""
            ListItem.Text = " -------- "
            ddlInput.Items.Add(ListItem)
            ListItem = New System.Web.UI.WebControls.ListItem
        End If
        arrPMem = seldenix.common.utils.getPMemList(pguid)
        arrUser = seldenix.common.utils.getUserList()
        For Each n In arrUser
            strtmp = n(0)
            ' getProjValue is called twice for each user. Admins and the exact oValue user bypass
            ' the membership and validity checks.
            If seldenix.common.utils.getProjValue(pguid, "padmin") = strtmp Or seldenix.common.utils.getProjValue(pguid, "tadmin") = strtmp Or oValue = strtmp Then
                ' Wrapping both sides in commas matches whole IDs only. oValue "a,b" with user "b"
                ' tests ",a,b," for ",b," and matches, but user "a" is not matched by ",ab,".
                If InStr("," & oValue & ",", "," & strtmp & ",") > 0 Then
                    ListItem.Value = strtmp
                    ListItem.Text = "*" & n(1) & "(" & n(2) & ")*"
                    ListItem.Selected = True
                    ddlInput.Items.Add(ListItem)
                    ListItem = New System.Web.UI.WebControls.ListItem
                Else
                    ListItem.Value = strtmp
                    ListItem.Text = n(1) & "(" & n(2) & ")"
                    ddlInput.Items.Add(ListItem)
                    ListItem = New System.Web.UI.WebControls.ListItem
                End If
            Else
                ' member node(0) is the user ID and node(1) a validity flag. A user who occurs
                ' several times in the member list is added once per occurrence.
                For Each node In arrPMem
                    If node(0) = strtmp Then
                        If (Not bonlyvalid) Or (bonlyvalid And UCase(node(1)) = "Y") Or oValue = strtmp Then
                            If InStr("," & oValue & ",", "," & strtmp & ",") > 0 Then
                                ListItem.Value = strtmp
                                ListItem.Text = "*" & n(1) & "(" & n(2) & ")*"
                                ListItem.Selected = True
                                ddlInput.Items.Add(ListItem)
                                ListItem = New System.Web.UI.WebControls.ListItem
                            Else
                                ListItem.Value = strtmp
                                ListItem.Text = n(1) & "(" & n(2) & ")"
                                ddlInput.Items.Add(ListItem)
                                ListItem = New System.Web.UI.WebControls.ListItem
                            End If
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills the list with tasks of the project that are parents of at least one child task with an
    ''' empty tasktp. When staskstates is non-empty, the child's state must also be one of the codes
    ''' in it. The first item, with an empty value, stands for "no parent".
    ''' </summary>
    Public Sub BindProjDirTaskListValue(ByVal pguid As String, ByVal ddlInput As DropDownList, ByVal oValue As String, ByVal staskstates As String)
        Dim ListItem As New System.Web.UI.WebControls.ListItem
        ListItem.Value = ""
        ListItem.Text = "<" & seldenix.common.utils.getRes("plan_res", "ptNoParent") & ">"
        ddlInput.Items.Add(ListItem)
        ListItem = New System.Web.UI.WebControls.ListItem
        Dim strsql, strwhere, strorder
        Dim rs, strTlevel, strGguid, strTasktp, strName
        Dim strState, strTestUguid, strCheckUguid, strtmp, strstatecond, j
        strwhere = ""
        ' Single quotes in pguid are doubled before it is placed in the SQL literal.
        strwhere = strwhere & "where pguid='" & Replace(pguid & "", "'", "''") & "' and gguid in "
        strwhere = strwhere & "(select prm_task_relation.parentguid from prm_task as parent,prm_task as child,prm_task_relation "
        strwhere = strwhere & vbTab & "where prm_task_relation.pguid = '" & Replace(pguid & "", "'", "''") & "' "
        strwhere = strwhere & vbTab & "and prm_task_relation.parentguid = parent.gguid "
        strwhere = strwhere & vbTab & "and prm_task_relation.childguid = child.gguid and child.tasktp='' "
        ' Each character of staskstates is one state code. "AB" gives " and (child.state='A'  or
        ' child.state='B' )".
        If staskstates <> "" Then
            strstatecond = ""
            For j = 1 To Len(staskstates)
                If strstatecond = "" Then
                    strstatecond = strstatecond & " and (child.state='" & Replace(Mid(staskstates, j, 1), "'", "''") & "' "
                Else
                    strstatecond = strstatecond & " or child.state='" & Replace(Mid(staskstates, j, 1), "'", "''") & "' "
                End If
            Next
            strstatecond = strstatecond & ")"
        End If
        ' When staskstates is empty, strstatecond was never assigned and concatenates as an empty
        ' string, leaving only the closing parenthesis of the subquery.
        strwhere = strwhere & strstatecond & ")"
        strorder = " order by sortid "
        strsql = "select tlevel,gguid,tasktp,name,state,testuguid,checkuguid "
        strsql = strsql & "from prm_task " & strwhere & strorder
        ' A non-zero return code means the query failed. The page writes the resource error text
        ' and Response.End stops the request, so the loop below is not reached.
        If seldenix.common.db.OpenDbRst("", strsql, rs, False) <> 0 Then
            System.Web.HttpContext.Current.Response.Write(seldenix.common.utils.getRes("pub_res", "gsDataBaseError"))
            System.Web.HttpContext.Current.Response.End()
        End If

        While Not rs.eof
            strTlevel = rs("tlevel").Value.ToString() & ""
            strGguid = rs("gguid").Value.ToString() & ""
            strTasktp = rs("tasktp").Value.ToString() & ""
            strName = rs("name").Value.ToString() & ""
            strState = rs("state").Value.ToString() & ""
            strTestUguid = rs("testuguid").Value.ToString() & ""
            strCheckUguid = rs("checkuguid").Value.ToString() & ""
            ' Display text is the tree indent for tlevel, the state caption in brackets, the name,
            ' and the test and check users' names joined by "&" in parentheses.
            strtmp = seldenix.common.utils.PTaskLeftSpace(strTlevel) & "[" & seldenix.common.utils.getCollInfo("pTASKSTATE", strState, "") & "]"
            strtmp = strtmp & strName & " (" & seldenix.common.utils.getUserValue(strTestUguid, "uname") & "&" & seldenix.common.utils.getUserValue(strCheckUguid, "uname") & ")"

            ' Unlike the member and module lists, selection here needs oValue to equal the task ID
            ' exactly, so a comma list selects nothing.
            If oValue = strGguid Then
                ListItem.Value = strGguid
                ListItem.Text = "*" & strtmp & "*"
                ListItem.Selected = True
                ddlInput.Items.Add(ListItem)
                ListItem = New System.Web.UI.WebControls.ListItem
            Else
                ListItem.Value = strGguid
                ListItem.Text = strtmp
                ddlInput.Items.Add(ListItem)
                ListItem = New System.Web.UI.WebControls.ListItem
            End If
            rs.MoveNext()
        End While
        rs = Nothing
    End Sub

    ''' <summary>
    ''' Lists the project's module tree after an optional caption and an always-present "--------"
    ''' item with an empty value. node(0) drives the indent, node(2) is the value, node(4) is the
    ''' HTML-encoded name and node(6) is the validity flag.
    ''' </summary>
    Public Sub BindProjDirModListValue(ByVal pguid As String, ByVal ddlInput As DropDownList, ByVal oValue As String, ByVal ocaption As String, ByVal bonlyvalid As Boolean)
        Dim ArrList1 As Object
        Dim node
        Dim ListItem As New System.Web.UI.WebControls.ListItem
        If ocaption <> "" Then
            ListItem.Value = ""
            ListItem.Text = ocaption
            ddlInput.Items.Add(ListItem)
            ListItem = New System.Web.UI.WebControls.ListItem
        End If
        ListItem.Value = ""
        ListItem.Text = "--------"
        ddlInput.Items.Add(ListItem)
        ListItem = New System.Web.UI.WebControls.ListItem
        ArrList1 = seldenix.common.utils.getPModTree(pguid)
        For Each node In ArrList1
            ' Entries of the tree that are not arrays are skipped.
            If IsArray(node) Then
                ' The validity flag is compared to "Y" without UCase here, so a lowercase "y" does
                ' not count. The exact oValue module is always kept.
                If (bonlyvalid And node(6) = "Y") Or Not bonlyvalid Or oValue = node(2) Then
                    If InStr("," & oValue & ",", "," & node(2) & ",") > 0 Then
                        ListItem.Value = node(2)
                        ListItem.Selected = True
                        ListItem.Text = seldenix.common.utils.PModLeftSpace(node(0)) & seldenix.common.utils.HtmlEncode(node(4))
                        ddlInput.Items.Add(ListItem)
                        ListItem = New System.Web.UI.WebControls.ListItem
                    Else
                        ListItem.Value = node(2)
                        ListItem.Text = seldenix.common.utils.PModLeftSpace(node(0)) & seldenix.common.utils.HtmlEncode(node(4))
                        ddlInput.Items.Add(ListItem)
                        ListItem = New System.Web.UI.WebControls.ListItem
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Binds the list to "select value,text from table" plus sCondition. Then it reduces the two
    ''' field expressions to the column names the recordset returns, so DataValueField and
    ''' DataTextField match the DataTable columns.
    ''' </summary>
    Public Sub BindListValueFromTable(ByVal sTableName As String, ByVal sValueField As String, ByVal sTextField As String, ByVal sCondition As String, ByVal ddlInput As DropDownList, ByVal bAllowNull As Boolean)
        Dim sql As String
        sql = "select " & sValueField & "," & sTextField & " from " & sTableName
        ' sCondition is appended as written, so it must carry its own keyword such as where or
        ' order by.
        If Trim(sCondition) <> "" Then
            sql = sql & " " & sCondition
        End If
        Dim ds As DataSet = GetDataSetFromSQL(sql)
        ddlInput.DataSource = ds
        ' Lower-casing lets " as " match however it was typed. The alias is checked before the
        ' table prefix: "T.Code AS c" becomes "c", and "t.code" becomes "code".
        sValueField = LCase(sValueField)
        If InStr(sValueField, " as ") > 0 Then
            sValueField = Trim(Mid(sValueField, InStr(sValueField, " as ") + 4))
        ElseIf InStr(sValueField, ".") > 0 Then
            sValueField = Trim(Mid(sValueField, InStr(sValueField, ".") + 1))
        End If
        sTextField = LCase(sTextField)
        If InStr(sTextField, " as ") > 0 Then
            sTextField = Trim(Mid(sTextField, InStr(sTextField, " as ") + 4))
        ElseIf InStr(sTextField, ".") > 0 Then
            sTextField = Trim(Mid(sTextField, InStr(sTextField, ".") + 1))
        End If
        ddlInput.DataValueField = sValueField
        ddlInput.DataTextField = sTextField
        ' DataBind replaces the list's items, so anything added before it would be lost. Clearing
        ' DataSource afterwards drops the reference to the DataSet.
        ddlInput.DataBind()
        ddlInput.DataSource = Nothing
        ' The blank item is inserted only after binding, for the reason above, and goes to index
        ' 0.
        If bAllowNull Then
            Dim ListItem As New System.Web.UI.WebControls.ListItem
            ListItem.Value = ""
            ListItem.Text = "------"
            ddlInput.Items.Insert(0, ListItem)
        End If
    End Sub

    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _errMsg
        End Get
    End Property

    ''' <summary>
    ''' Intended for a DataGrid's ItemCreated event. The header gets the given class, and data rows
    ''' alternate between no class and "td1". Other item types are left untouched.
    ''' </summary>
    Public Sub DGItemCreated(ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs, ByVal sCssClass As String)
        Select Case e.Item.ItemType
            Case ListItemType.Header
                e.Item.CssClass = sCssClass
            ' The mouse-out handler gets the row's own class ('' here, 'td1' below) so the stripe
            ' returns after the highlight. Hightlight_bg and Restore_bg must exist in the page
            ' script.
            Case ListItemType.Item
                e.Item.CssClass = ""
                e.Item.Attributes("OnMouseOver") = "javascript:Hightlight_bg(this);"
                e.Item.Attributes("OnMouseOut") = "javascript:Restore_bg(this,'');"
            Case ListItemType.AlternatingItem
                e.Item.CssClass = "td1"
                e.Item.Attributes("OnMouseOver") = "javascript:Hightlight_bg(this);"
                e.Item.Attributes("OnMouseOut") = "javascript:Restore_bg(this,'td1');"
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Clicking the current sort column flips between " ASC" and " DESC". Clicking another column
    ''' stores it and resets to " ASC". The flags keep a leading space, so they can be appended
    ''' directly, as in "name" &amp; " DESC" giving "name DESC".
    ''' </summary>
    Public Sub DGSortCommand(ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs, ByVal dg As System.Web.UI.WebControls.DataGrid)
        If e.SortExpression = dg.Attributes(SortName) Then
            If dg.Attributes(SortFlag) = " ASC" Then
                dg.Attributes(SortFlag) = " DESC"
            Else
                dg.Attributes(SortFlag) = " ASC"
            End If
        Else
            dg.Attributes(SortName) = e.SortExpression
            dg.Attributes(SortFlag) = " ASC"
        End If
    End Sub

    ''' <summary>
    ''' Does nothing until both sort attributes are set. Call it after DGSortCommand so the arrow
    ''' reflects the new state.
    ''' </summary>
    Public Sub GetSortColumnText(ByVal dg As DataGrid)
        If dg.Attributes(SortFlag) <> "" And dg.Attributes(SortName) <> "" Then
            For i As Integer = 0 To dg.Columns.Count - 1
                If dg.Columns(i).Visible Then
                    ' Arrows are stripped from every visible header before one is added, so
                    ' repeated calls do not stack them. Hidden columns are not touched.
                    dg.Columns(i).HeaderText = dg.Columns(i).HeaderText.Replace("↑", "")
                    dg.Columns(i).HeaderText = dg.Columns(i).HeaderText.Replace("↓", "")
                    If dg.Columns(i).SortExpression = dg.Attributes(SortName) Then
                        If dg.Attributes(SortFlag) = " ASC" Then
                            dg.Columns(i).HeaderText = dg.Columns(i).HeaderText & "↑"
                        Else
                            dg.Columns(i).HeaderText = dg.Columns(i).HeaderText & "↓"
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Appends "ID," to sFieldList and the matching SQL literal plus "," to sValueList for each
    ''' TextBox in the tree, so both lists stay in the same order and both end with a comma the
    ''' caller must remove. Each TextBox ID is used as the column name. Results come back only
    ''' through the ByRef arguments.
    ''' </summary>
    Public Function genInsertSQL(ByVal cct As System.Web.UI.ControlCollection, ByRef sFieldList As String, ByRef sValueList As String)
        Dim ctl As System.Web.UI.Control
        For Each ctl In cct
            ' The type name is compared exactly, so subclasses of TextBox are ignored.
            If ctl.GetType().ToString() = "System.Web.UI.WebControls.TextBox" Then
                ' Blank boxes are left out of both lists entirely, so the "null" branches of the
                ' IIf calls below are not reached in this method.
                If Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text) <> "" Then
                    ' AccessKey "H" marks a box that is neither listed as a field nor given a
                    ' value.
                    If CType(ctl, System.Web.UI.WebControls.TextBox).AccessKey & "" <> "H" Then
                        sFieldList = sFieldList & ctl.ID & ","
                    End If
                    Select Case CType(ctl, System.Web.UI.WebControls.TextBox).AccessKey
                        Case "M"
                            ' Val reads only the leading number ("12abc" gives 12). Math.Round
                            ' keeps two decimals and rounds half to even.
                            sValueList = sValueList & seldenix.common.utils.IIf((Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text).ToString() = ""), "null", Math.Round(Val(Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text)), 2)) & ","
                        Case "N"
                            ' N values are formatted with the invariant culture, so the decimal
                            ' separator is always a period whatever the server culture.
                            sValueList = sValueList & seldenix.common.utils.IIf((Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text).ToString() = ""), "null", Val(Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text)).ToString(System.Globalization.CultureInfo.InvariantCulture)) & ","
                        Case "P"
                            sValueList = sValueList & seldenix.common.utils.IIf((Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text).ToString() = ""), "null", Math.Round(Val(Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text)), 2)) & ","
                        Case "D"
                            ' D values go through SDateTimeEnc, and any other tag is treated as
                            ' text and passed through SqlEncodeUnicode.
                            sValueList = sValueList & seldenix.common.utils.IIf((Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text).ToString() = ""), "null", seldenix.common.utils.SDateTimeEnc(Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text)).ToString()) & ","
                        Case "H"
                        Case Else
                            sValueList = sValueList & seldenix.common.utils.SqlEncodeUnicode(Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text)).ToString() & ","
                    End Select
                End If
            End If
            ' Recurses into every control's children, so TextBoxes inside panels, tables or
            ' templates are included.
            genInsertSQL(ctl.Controls, sFieldList, sValueList)
        Next
    End Function

    ''' <summary>
    ''' Builds "ID = value," pairs for every non-H TextBox in the tree, ending with a trailing
    ''' comma. Unlike genInsertSQL, blank boxes are kept. A blank M, N, P or D box writes "ID =
    ''' null,", so a blank "qty" with tag N gives "qty = null,".
    ''' </summary>
    Public Function genUpdateSQL(ByVal cct As System.Web.UI.ControlCollection, ByRef sUpdateSQL As String)
        Dim ctl As System.Web.UI.Control
        For Each ctl In cct
            If ctl.GetType().ToString() = "System.Web.UI.WebControls.TextBox" Then
                Select Case CType(ctl, System.Web.UI.WebControls.TextBox).AccessKey
                    Case "M"
                        ' The utils.IIf arguments are all evaluated before the call, so Val and
                        ' Math.Round run even for blank text, where Val gives 0.
                        sUpdateSQL = sUpdateSQL & ctl.ID & " = " & seldenix.common.utils.IIf((Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text).ToString() = ""), "null", Math.Round(Val(Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text)), 2)) & ","
                    Case "N"
                        sUpdateSQL = sUpdateSQL & ctl.ID & " = " & seldenix.common.utils.IIf((Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text).ToString() = ""), "null", Val(Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text)).ToString(System.Globalization.CultureInfo.InvariantCulture)) & ","
                    Case "P"
                        sUpdateSQL = sUpdateSQL & ctl.ID & " = " & seldenix.common.utils.IIf((Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text).ToString() = ""), "null", Math.Round(Val(Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text)), 2)) & ","
                    Case "D"
                        sUpdateSQL = sUpdateSQL & ctl.ID & " = " & seldenix.common.utils.IIf((Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text).ToString() = ""), "null", seldenix.common.utils.SDateTimeEnc(Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text)).ToString()) & ","
                    Case "H"
                    Case Else
                        sUpdateSQL = sUpdateSQL & ctl.ID & " = " & seldenix.common.utils.SqlEncodeUnicode(Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text)).ToString() & ","
                End Select
            End If
            genUpdateSQL(ctl.Controls, sUpdateSQL)
        Next
    End Function

    ''' <summary>
    ''' Fills the TextBoxes in the tree from row 0 of the first table, reading the column named by
    ''' each TextBox's ID. The table must therefore have at least one row and a column for every
    ''' TextBox ID. When bExport is set, each non-H TextBox and each DropDownList also gets an
    ''' ID/value pair written to the arrData script.
    ''' </summary>
    Public Sub FillPageCT(ByVal c As System.Web.UI.ControlCollection, ByVal ds As DataSet, Optional ByVal bExport As Boolean = False, Optional ByVal bEditting As Boolean = False)  '∵mysql数据库不支持money,hidden类型，所以采用这种方法
        Dim ctl As System.Web.UI.Control
        Dim spvalue As String = ""
        Dim bhidden As Boolean = False
        For Each ctl In c
            If ctl.GetType().ToString() = "System.Web.UI.WebControls.TextBox" Then
                bhidden = False
                Select Case CType(ctl, System.Web.UI.WebControls.TextBox).AccessKey
                    Case "D"
                        ' D values are reformatted by FmtTime200 before display.
                        spvalue = seldenix.common.utils.FmtTime200(ds.Tables(0).Rows(0).Item(ctl.ID).ToString())
                        CType(ctl, System.Web.UI.WebControls.TextBox).Text = spvalue
                    Case "H"
                        bhidden = True
                    Case "P"
                        If ds.Tables(0).Rows(0).Item(ctl.ID).ToString() = "" Then
                            spvalue = ""
                        Else
                            ' P and N values go through CDbl, so a stored "12.50" is shown as
                            ' "12.5", written in the current culture.
                            spvalue = CDbl(ds.Tables(0).Rows(0).Item(ctl.ID).ToString())
                        End If
                        CType(ctl, System.Web.UI.WebControls.TextBox).Text = spvalue
                    Case "N"
                        If ds.Tables(0).Rows(0).Item(ctl.ID).ToString() = "" Then
                            spvalue = ""
                        Else
                            spvalue = CDbl(ds.Tables(0).Rows(0).Item(ctl.ID).ToString())
                        End If
                        CType(ctl, System.Web.UI.WebControls.TextBox).Text = spvalue
                    Case "M"
                        If ds.Tables(0).Rows(0).Item(ctl.ID).ToString() = "" Then
                            spvalue = ""
                        ElseIf bEditting Then
                            ' While editing, M shows the plain CDbl number. Otherwise FmtNumber
                            ' formats it for display.
                            spvalue = CDbl(ds.Tables(0).Rows(0).Item(ctl.ID).ToString())
                        Else
                            spvalue = seldenix.common.utils.FmtNumber(ds.Tables(0).Rows(0).Item(ctl.ID).ToString())
                        End If
                        CType(ctl, System.Web.UI.WebControls.TextBox).Text = spvalue
                    Case Else
                        spvalue = ds.Tables(0).Rows(0).Item(ctl.ID).ToString()
                        CType(ctl, System.Web.UI.WebControls.TextBox).Text = spvalue
                End Select
                ' Writes two script lines for the control, an ID cell then a value cell, with both
                ' strings escaped by JScriptEnc for single-quoted literals.
                If bExport And Not bhidden Then
                    sJavascript = sJavascript & "arrData[" & iArrayRow & "][" & iArrayCol & "]='" & JScriptEnc(ctl.ID) & "';" & vbCrLf
                    iArrayCol += 1
                    sJavascript = sJavascript & "arrData[" & iArrayRow & "][" & iArrayCol & "]='" & JScriptEnc(spvalue) & "';" & vbCrLf
                    iArrayCol += 1
                    ' Example with iColPerRow 8: controls fill columns 0–1, 2–3, 4–5 and 6–7, the
                    ' column reaches 8, the row moves to 1 and the column restarts at
                    ' iFirstCollumn. The guard that creates the new row is written only on a wrap,
                    ' so arrData and its row 0 must already exist in the page script.
                    If iArrayCol = iColPerRow Then
                        iArrayRow += 1
                        sJavascript &= "if(arrData[" & iArrayRow & "]==null || typeof(arrData[" & iArrayRow & "])=='undefined')" & vbCrLf
                        sJavascript &= "   arrData[" & iArrayRow & "]=new Array();" & vbCrLf
                        iArrayCol = iFirstCollumn
                    End If
                End If
            ElseIf ctl.GetType().ToString() = "System.Web.UI.WebControls.DropDownList" Then
                ' DropDownLists are set from the row only when exporting. The value exported is
                ' the selected item's display text, not its Value.
                If bExport Then
                    spvalue = ds.Tables(0).Rows(0).Item(ctl.ID).ToString()
                    SetListValue(spvalue, CType(ctl, DropDownList))
                    sJavascript = sJavascript & "arrData[" & iArrayRow & "][" & iArrayCol & "]='" & JScriptEnc(ctl.ID) & "';" & vbCrLf
                    iArrayCol += 1
                    ' SetListValue keeps the earlier selection when nothing matches, and a
                    ' DropDownList with items always reports one selected. So the empty string is
                    ' written only for an empty list.
                    If Not CType(ctl, DropDownList).SelectedItem Is Nothing Then
                        sJavascript = sJavascript & "arrData[" & iArrayRow & "][" & iArrayCol & "]='" & JScriptEnc(CType(ctl, DropDownList).SelectedItem.Text) & "';" & vbCrLf
                    Else
                        sJavascript = sJavascript & "arrData[" & iArrayRow & "][" & iArrayCol & "]='';" & vbCrLf
                    End If
                    iArrayCol += 1
                    If iArrayCol = iColPerRow Then
                        iArrayRow += 1
                        sJavascript &= "if(arrData[" & iArrayRow & "]==null || typeof(arrData[" & iArrayRow & "])=='undefined')" & vbCrLf
                        sJavascript &= "   arrData[" & iArrayRow & "]=new Array();" & vbCrLf
                        iArrayCol = iFirstCollumn
                    End If
                End If
            End If
            ' Children are filled with the same flags, and the export cursor carries on from where
            ' this level left it.
            FillPageCT(ctl.Controls, ds, bExport, bEditting)
        Next
    End Sub

    ''' <summary>
    ''' Rewrites only M-tagged TextBoxes in the tree with the plain CDbl form of the row-0 value, or
    ''' "" when empty, leaving every other box as it is.
    ''' </summary>
    Public Sub EdittingMoneyCT(ByVal c As System.Web.UI.ControlCollection, ByVal ds As DataSet)
        Dim ctl As System.Web.UI.Control
        Dim spvalue As String = ""
        For Each ctl In c
            If ctl.GetType().ToString() = "System.Web.UI.WebControls.TextBox" Then
                Select Case CType(ctl, System.Web.UI.WebControls.TextBox).AccessKey
                    Case "M"    'editting money
                        If ds.Tables(0).Rows(0).Item(ctl.ID).ToString() = "" Then
                            spvalue = ""
                        Else
                            spvalue = CDbl(ds.Tables(0).Rows(0).Item(ctl.ID).ToString())
                        End If
                        CType(ctl, System.Web.UI.WebControls.TextBox).Text = spvalue
                End Select
            End If
            EdittingMoneyCT(ctl.Controls, ds)
        Next
    End Sub

    ''' <summary>
    ''' Sets texts from resource group sResGroup. Labels, RadioButtons and CheckBoxes use their
    ''' CssClass as the resource key, and Buttons use CommandName. The key stays in CssClass, so it
    ''' is also rendered as the element's class. Numeric TextBoxes are right-aligned and their
    ''' length capped.
    ''' </summary>
    Public Sub FindCT(ByVal c As System.Web.UI.ControlCollection, ByVal sResGroup As String)
        Dim ctl As System.Web.UI.Control
        For Each ctl In c
            Select Case ctl.GetType().ToString()
                Case "System.Web.UI.WebControls.Label"
                    If CType(ctl, System.Web.UI.WebControls.Label).CssClass <> "" Then
                        CType(ctl, System.Web.UI.WebControls.Label).Text = seldenix.common.utils.getRes(sResGroup, CType(ctl, System.Web.UI.WebControls.Label).CssClass)
                    End If
                Case "System.Web.UI.WebControls.Button"
                    If CType(ctl, System.Web.UI.WebControls.Button).CommandName <> "" Then
                        CType(ctl, System.Web.UI.WebControls.Button).Text = seldenix.common.utils.getRes(sResGroup, CType(ctl, System.Web.UI.WebControls.Button).CommandName)
                    End If
                ' RadioButton derives from CheckBox, so casting to CheckBox sets the same Text. It
                ' needs its own case because type names are compared exactly.
                Case "System.Web.UI.WebControls.RadioButton"
                    If CType(ctl, System.Web.UI.WebControls.RadioButton).CssClass <> "" Then
                        CType(ctl, System.Web.UI.WebControls.CheckBox).Text = seldenix.common.utils.getRes(sResGroup, CType(ctl, System.Web.UI.WebControls.RadioButton).CssClass)
                    End If
                Case "System.Web.UI.WebControls.CheckBox"
                    If CType(ctl, System.Web.UI.WebControls.CheckBox).CssClass <> "" Then
                        CType(ctl, System.Web.UI.WebControls.CheckBox).Text = seldenix.common.utils.getRes(sResGroup, CType(ctl, System.Web.UI.WebControls.CheckBox).CssClass)
                    End If
                Case "System.Web.UI.WebControls.TextBox"
                    ' Length caps per tag: M allows 14 characters, P 8 and N 9.
                    If CType(ctl, System.Web.UI.WebControls.TextBox).AccessKey = "M" Then
                        CType(ctl, System.Web.UI.WebControls.TextBox).Style.Add("text-align", "right")
                        CType(ctl, System.Web.UI.WebControls.TextBox).MaxLength = 14
                    ElseIf CType(ctl, System.Web.UI.WebControls.TextBox).AccessKey = "P" Then
                        CType(ctl, System.Web.UI.WebControls.TextBox).Style.Add("text-align", "right")
                        CType(ctl, System.Web.UI.WebControls.TextBox).MaxLength = 8
                    ElseIf CType(ctl, System.Web.UI.WebControls.TextBox).AccessKey = "N" Then
                        CType(ctl, System.Web.UI.WebControls.TextBox).Style.Add("text-align", "right")
                        CType(ctl, System.Web.UI.WebControls.TextBox).MaxLength = 9
                    End If

            End Select
            FindCT(ctl.Controls, sResGroup)
        Next
    End Sub

    ''' <summary>
    ''' Escapes a string for a single- or double-quoted JavaScript literal. Nothing becomes "".
    ''' </summary>
    Public Function JScriptEnc(ByVal str As String)
        Dim strEnc As String
        ' Backslashes are doubled first so the backslashes added for quotes are not doubled again.
        ' a'b\c becomes a\'b\\c, and a CR/LF pair becomes \r\n.
        strEnc = Replace(Replace(Replace(Replace(Replace(str & "", "\", "\\"), "'", "\'"), Chr(34), "\" & Chr(34)), vbCr, "\r"), vbLf, "\n")
        JScriptEnc = strEnc
    End Function

    ''' <summary>
    ''' Replaces each comma with a fixed letter marker so the text can sit inside a comma-separated
    ''' list. CommaDec reverses it, and the round trip is exact unless the text already contained
    ''' the marker.
    ''' </summary>
    Public Function CommaEnc(ByVal str As String)
        Dim strEnc As String
        strEnc = Replace(str & "", ",", "anihcfocilbuperselpoep")
        CommaEnc = strEnc
    End Function

    ''' <summary>
    ''' Comma encoding runs first. The marker is all letters, so the JavaScript escaping leaves it
    ''' intact.
    ''' </summary>
    Public Function JScriptCommaEnc(ByVal str As String)
        Dim strEnc As String
        strEnc = JScriptEnc(CommaEnc(str))
        JScriptCommaEnc = strEnc
    End Function

    Public Function CommaDec(ByVal str As String)
        Dim strEnc As String
        strEnc = Replace(str & "", "anihcfocilbuperselpoep", ",")
        CommaDec = strEnc
    End Function

    ''' <summary>
    ''' Checks every TextBox in the tree whose CssClass has the form "RULES|group;key;div", for
    ''' example "MUST;NUMBER|plan_res;lblCost;divCost". The rules run in the order written. On a
    ''' failure it sets the box's ID, the div name from the third part, and a message headed by the
    ''' field's resource label, then leaves with Exit Sub.
    ''' </summary>
    Public Sub VerifyCT(ByVal c As System.Web.UI.ControlCollection, ByRef sControlID As String, ByRef sMsg As String, ByRef sDiv As String)
        Dim ctl As System.Web.UI.Control
        For Each ctl In c
            Dim strName = ctl.GetType().ToString()
            If strName = "System.Web.UI.WebControls.TextBox" Then
                Dim cssClass = CType(ctl, System.Web.UI.WebControls.TextBox).CssClass
                If Trim(cssClass) <> "" Then
                    Dim cmps = Split(cssClass, "|")
                    ' A CssClass without exactly one "|" is treated as an ordinary style and
                    ' skipped.
                    If cmps.Length = 2 Then
                        Dim cmpMsg = Split(cmps(1), ";")
                        Dim tokens = Split(cmps(0), ";")
                        Dim rp_len = tokens.Length
                        Dim rp As Object
                        For rp = 0 To rp_len - 1
                            If tokens(rp) = "MUST" Then
                                If Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text) = "" Then
                                    sControlID = ctl.ID
                                    ' The message part needs at least three ";" pieces, or reading
                                    ' cmpMsg(2) fails.
                                    sDiv = cmpMsg(2)
                                    ' "\n" here is a literal backslash and n, which becomes a line
                                    ' break once the message is placed inside a JavaScript string.
                                    sMsg = "[" & seldenix.common.utils.getRes(cmpMsg(0), cmpMsg(1)) & "]\n" & seldenix.common.utils.getRes("sysconfig_res", "msg_nonull")
                                    Exit Sub
                                End If
                            ElseIf tokens(rp) = "NUMBER" Then
                                ' NUMBER, DATE and INT pass blank text, so only MUST rejects an
                                ' empty box.
                                If Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text) <> "" Then
                                    If Not IsNumeric(CType(ctl, System.Web.UI.WebControls.TextBox).Text) Then
                                        sControlID = ctl.ID
                                        sDiv = cmpMsg(2)
                                        sMsg = "[" & seldenix.common.utils.getRes(cmpMsg(0), cmpMsg(1)) & "]\n" & seldenix.common.utils.getRes("pdaily_res", "msMSG_num_error")
                                        Exit Sub
                                    End If
                                End If
                            ElseIf tokens(rp) = "DATE" Then
                                If Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text) <> "" Then
                                    If Not IsDate(CType(ctl, System.Web.UI.WebControls.TextBox).Text) Then
                                        sControlID = ctl.ID
                                        sDiv = cmpMsg(2)
                                        sMsg = "[" & seldenix.common.utils.getRes(cmpMsg(0), cmpMsg(1)) & "]\n" & seldenix.common.utils.getRes("personal_res", "msPERSONAL_ALERT_INVALIDDATE")
                                        Exit Sub
                                    End If
                                End If
                            ElseIf tokens(rp) = "INT" Then
                                ' INT first requires IsNumeric and then rejects any period. "12"
                                ' passes, while "12.0" and "abc" fail with the integer message.
                                If Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text) <> "" Then
                                    If Not IsNumeric(CType(ctl, System.Web.UI.WebControls.TextBox).Text) Then
                                        sControlID = ctl.ID
                                        sDiv = cmpMsg(2)
                                        sMsg = "[" & seldenix.common.utils.getRes(cmpMsg(0), cmpMsg(1)) & "]\n" & seldenix.common.utils.getRes("pdaily_res", "msMSG_Int_error")
                                        Exit Sub
                                    Else
                                        Dim textTemp As String = CType(ctl, System.Web.UI.WebControls.TextBox).Text
                                        Dim iTemp As Integer = InStr(textTemp, ".")
                                        If iTemp > 0 Then
                                            sControlID = ctl.ID
                                            sDiv = cmpMsg(2)
                                            sMsg = "[" & seldenix.common.utils.getRes(cmpMsg(0), cmpMsg(1)) & "]\n" & seldenix.common.utils.getRes("pdaily_res", "msMSG_Int_error")
                                            Exit Sub
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If


            VerifyCT(ctl.Controls, sControlID, sMsg, sDiv)
        Next
    End Sub

    ''' <summary>
    ''' Applies the NUMBER, DATE and INT rules of VerifyCT to a flat list without recursing into
    ''' children. There is no MUST rule here, so blank boxes always pass. The first failure sets the
    ''' outputs and ends the whole check.
    ''' </summary>
    Public Sub VerifyControlArray(ByVal arrControls As System.Collections.ArrayList, ByRef sControlID As String, ByRef sMsg As String, ByRef sDiv As String)
        ' Every element of the list must be a Control, or the loop's conversion fails.
        For Each ctl As System.Web.UI.Control In arrControls
            Dim strName = ctl.GetType().ToString()
            If strName = "System.Web.UI.WebControls.TextBox" Then
                Dim cssClass = CType(ctl, System.Web.UI.WebControls.TextBox).CssClass
                If Trim(cssClass) <> "" Then
                    Dim cmps = Split(cssClass, "|")
                    If cmps.Length = 2 Then
                        Dim cmpMsg = Split(cmps(1), ";")
                        Dim tokens = Split(cmps(0), ";")
                        Dim rp_len = tokens.Length
                        Dim rp As Object
                        For rp = 0 To rp_len - 1
                            If tokens(rp) = "NUMBER" Then
                                If Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text) <> "" Then
                                    If Not IsNumeric(CType(ctl, System.Web.UI.WebControls.TextBox).Text) Then
                                        sControlID = ctl.ID
                                        sDiv = cmpMsg(2)
                                        sMsg = "[" & seldenix.common.utils.getRes(cmpMsg(0), cmpMsg(1)) & "]\n" & seldenix.common.utils.getRes("pdaily_res", "msMSG_num_error")
                                        Exit Sub
                                    End If
                                End If
                            ElseIf tokens(rp) = "DATE" Then
                                If Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text) <> "" Then
                                    If Not IsDate(CType(ctl, System.Web.UI.WebControls.TextBox).Text) Then
                                        sControlID = ctl.ID
                                        sDiv = cmpMsg(2)
                                        sMsg = "[" & seldenix.common.utils.getRes(cmpMsg(0), cmpMsg(1)) & "]\n" & seldenix.common.utils.getRes("personal_res", "msPERSONAL_ALERT_INVALIDDATE")
                                        Exit Sub
                                    End If
                                End If
                            ElseIf tokens(rp) = "INT" Then
                                If Trim(CType(ctl, System.Web.UI.WebControls.TextBox).Text) <> "" Then
                                    If Not IsNumeric(CType(ctl, System.Web.UI.WebControls.TextBox).Text) Then
                                        sControlID = ctl.ID
                                        sDiv = cmpMsg(2)
                                        sMsg = "[" & seldenix.common.utils.getRes(cmpMsg(0), cmpMsg(1)) & "]\n" & seldenix.common.utils.getRes("pdaily_res", "msMSG_Int_error")
                                        Exit Sub
                                    Else
                                        Dim textTemp As String = CType(ctl, System.Web.UI.WebControls.TextBox).Text
                                        Dim iTemp As Integer = InStr(textTemp, ".")
                                        If iTemp > 0 Then
                                            sControlID = ctl.ID
                                            sDiv = cmpMsg(2)
                                            sMsg = "[" & seldenix.common.utils.getRes(cmpMsg(0), cmpMsg(1)) & "]\n" & seldenix.common.utils.getRes("pdaily_res", "msMSG_Int_error")
                                            Exit Sub
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Next
    End Sub
End Class
