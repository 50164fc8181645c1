' Lets a project administrator enter several new modules at once in an editable grid and insert
' them under one chosen parent module. The grid's rows live in ViewState("sys_pmodule") as a list
' of five-item lists (gguid, selected flag "Y"/"N", name, state, description), in the same order
' as the columns of the empty sys_pmodule query used for binding. On first load the page checks
' permission, labels the controls and starts with ten blank rows. On every postback Page_Load
' first copies the grid's current inputs back into that list, so the add, delete, copy and save
' handlers, which run after Load, all see the user's latest edits. Add, delete and copy change the
' list and rebind the grid through ShowDgComponent, while save validates the rows and calls
' AddModule once per named row.
Imports seldenix.common.utils
Imports System.Web.UI.WebControls
Imports seldenix.common.db
Imports seldenix.business

Public Class pmod_edit_batch
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Project id, taken from the "mpguid" query value or the last project, and carried across
    ''' postbacks in ViewState.
    ''' </summary>
    Protected gPguid As String
    ''' <summary>
    ''' Logged-in user's id, stored in ViewState on first load and restored from it on postback.
    ''' </summary>
    Protected gUguid As String
    Private sFieldList As String = ""
    Private sValueList As String = ""
    Private sUpdateSQL As String = ""
    Private ds As DataSet
    Protected oCommlib As New commlib
    Protected arrCustomerInfo
    Protected sScript As String
    Protected sFrom As String

    ''' <summary>
    ''' Validation message and grid control id, filled by VerifyItem or SaveToDatabase when a save
    ''' is refused.
    ''' </summary>
    Protected sInputErrMsg As String
    Protected sInputErrCtl As String

    Protected sInputErrDiv As String
    Protected sHandleType As String
    Protected message_type As String

    Protected imported_sobtotalvalue
    Protected frompage
    Protected returnUrl
    Protected action As String
    Protected subaction As String
    Protected state As String
    Protected bDifferent As Boolean = False
    Protected sExportScript As String = ""
    Protected objModule As New business.TaskPage
    ''' <summary>
    ''' Return address after FilterReturnUrl has checked its scheme; kept in ViewState so postbacks
    ''' reuse the checked value.
    ''' </summary>
    Protected sReturnURL As String
    ''' <summary>
    ''' Script text that SaveToDatabase builds to close the window or go to the return address after
    ''' a successful save.
    ''' </summary>
    Protected sOnLoadScritp As String = ""
#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动下面这一行。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoginCheck()
        If Not IsPostBack Then
            gUguid = getLoginInfo("gguid") & ""
            gPguid = Request.QueryString("mpguid") & ""
            ' With no project in the query string, the last used project is taken instead.
            If gPguid = "" Then
                gPguid = getLastPCd()
            End If
            ' The return URL is HTML-decoded before filtering, so the scheme check sees the real
            ' characters and not entity text.
            sReturnURL = FilterReturnUrl(Server.HtmlDecode(getReturnUrl()) & "")
            ViewState("gUguid") = gUguid
            ViewState("gPguid") = gPguid
            ViewState("sReturnURL") = sReturnURL
            ' Either the "padmin" or the "proj_mod_admin" permission is enough; otherwise
            ' NoPermEnd handles the refusal.
            If Not (getPerm(gPguid, "padmin") Or getPerm(gPguid, "proj_mod_admin")) Then
                NoPermEnd(gPguid, "proj_mod_admin")
            End If
            lblProjectName.Text = getRes("plan_res", "ptProjName") & getRes("pub_res", "gsColonTip") & "&nbsp;&nbsp;"
            ProjectName.Text = getProjValue(gPguid, "pname")
            lblParent.Text = getRes("pman_res", "pmParent") & getRes("pub_res", "gsColonTip") & "&nbsp;&nbsp;"
            btnOK.Text = getRes("pub_res", "gsBTN_CONF")
            btnClose.Text = getRes("pub_res", "gsBTN_Close")
            btnAdd.Text = getRes("pdaily_res", "msADDRow")
            btnDelete.Text = getRes("pdaily_res", "msDELETESel")
            btnCopy.Text = getRes("pub_res", "gs_CopySel")
            btnAddMore.Text = getRes("pub_res", "gsBTN_SUBMIT_ADD")
            dgModule.Columns(1).HeaderText = getRes("chkr_res", "ptSEL")
            dgModule.Columns(2).HeaderText = getRes("ptest_res", "ptMD_NAME")
            dgModule.Columns(3).HeaderText = getRes("plan_res", "ptTASK_STATE")
            dgModule.Columns(4).HeaderText = getRes("chkr_res", "ptDESC")

            ' Fills the parent choice with the project's existing modules; saved rows are all
            ' placed under whatever is selected here.
            oCommlib.BindProjDirModListValue(gPguid, Me.ddlParentModule, "", "", True)
            btnDelete.Attributes("OnClick") = "javascript:return window.confirm('" & getRes("sysconfig_res", "msDelete_confirm") & "');"
            ' Both uses of the return URL go through JsStringEncode because they sit inside
            ' single-quoted script in an attribute. An empty URL closes the window; "return false"
            ' stops the button from posting back.
            btnClose.Attributes("OnClick") = "javascript:if('" & JsStringEncode(sReturnURL) & "'=='')window.close(); else window.location='" & JsStringEncode(sReturnURL) & "';return false;"
            fillArrayFromDataset()
            ShowDgComponent()

        Else
            gUguid = ViewState("gUguid")
            gPguid = ViewState("gPguid")
            sReturnURL = ViewState("sReturnURL")
            ' Runs before any button handler, so the handlers read ViewState that already holds
            ' the grid as the user left it.
            fillArrayFromPageControl()
        End If
    End Sub

    ''' <summary>
    ''' Despite its name, it reads no data: it resets the row list to ten blank rows, each with a
    ''' fresh gguid, unchecked, empty name, state "D" and empty description.
    ''' </summary>
    Private Sub fillArrayFromDataset()

        Dim arrTemp As New ArrayList
        Dim arrTasks As New ArrayList
        Dim lcou As Long
        Dim iRowCount As Long

        Dim sSQL As String = ""

        iRowCount = 7
        For lcou = 0 To 9
            arrTemp.Add(seldenix.common.utils.GetGGUID)
            arrTemp.Add("N")
            arrTemp.Add("")
            arrTemp.Add("D")
            arrTemp.Add("")
            ' A clone is stored because arrTemp is cleared and reused for the next row.
            arrTasks.Add(arrTemp.Clone)
            arrTemp.Clear()
        Next
        ViewState("sys_pmodule") = arrTasks
    End Sub


    '数据绑定创建控件
    Private Sub dgModule_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgModule.ItemDataBound
        Dim objChk As CheckBox
        Dim objTxtModuleName As TextBox
        Dim objDdlModuleState As DropDownList
        Dim objTxtModuleDescript As TextBox

        ' Runs for every item type, header included, before the data rows are filled.
        oCommlib.DGItemCreated(e, "tdtitle")
        Select Case e.Item.ItemType
            Case ListItemType.Item, ListItemType.AlternatingItem
                If Not e.Item.DataItem Is Nothing Then

                    objChk = CType(e.Item.FindControl("chkIsSelect"), System.Web.UI.WebControls.CheckBox)
                    objTxtModuleName = CType(e.Item.FindControl("txtModuleName"), System.Web.UI.WebControls.TextBox)
                    objDdlModuleState = CType(e.Item.FindControl("ddlModuleState"), System.Web.UI.WebControls.DropDownList)
                    objTxtModuleDescript = CType(e.Item.FindControl("txtModuleDescript"), System.Web.UI.WebControls.TextBox)
                    ' The state list must be bound before SetListValue so that the stored state
                    ' value has an entry to select.
                    oCommlib.BindListValue("pMODULESTATE", objDdlModuleState, False, "", True)
                    ' Only the exact text "Y" checks the box; a null or any other value leaves it
                    ' unchecked.
                    If (e.Item.DataItem("isselect") & "") = "Y" Then
                        objChk.Checked = True
                    Else
                        objChk.Checked = False
                    End If

                    objTxtModuleName.Text = e.Item.DataItem("pmname") & ""
                    oCommlib.SetListValue(e.Item.DataItem("pmstate") & "", objDdlModuleState)
                    objTxtModuleDescript.Text = e.Item.DataItem("pmdesc") & ""


                End If
        End Select
    End Sub
    ''' <summary>
    ''' Builds an empty table with the sys_pmodule column layout and adds one row per stored list,
    ''' so each list's item order must match the query's column order. A null entry is skipped, and
    ''' an absent list gives an empty grid.
    ''' </summary>
    Private Sub ShowDgComponent()
        Dim arrTemp As New ArrayList
        Dim arrTasks As New ArrayList
        Dim ds As DataSet
        Dim lcou As Long
        Dim sSQL As String
        ' The "1<>1" condition returns no rows, only the column schema for the rows added below.
        sSQL = "select gguid,'N' as isselect,pmname,pmstate,pmdesc from sys_pmodule where 1<>1"
        ds = oCommlib.GetDataSetFromSQL(sSQL)
        If Not ViewState("sys_pmodule") Is Nothing Then

            arrTasks = ViewState("sys_pmodule")
            For lcou = 0 To arrTasks.Count - 1

                arrTemp = arrTasks(lcou)

                If Not arrTemp Is Nothing Then
                    ds.Tables(0).Rows.Add(arrTemp.ToArray)
                End If
            Next
        End If
        'end fill

        dgModule.DataSource = ds.Tables(0).DefaultView
        dgModule.DataBind()
    End Sub

    ''' <summary>
    ''' Rebuilds the row list from the grid controls in display order. Cells(0).Text supplies each
    ''' row's gguid, which delete matches on. An empty grid stores an empty list.
    ''' </summary>
    Private Sub fillArrayFromPageControl()
        Dim arrTemp As New ArrayList
        Dim arrTasks As New ArrayList
        Dim lcou As Long
        Dim objddlModuleState As DropDownList
        Dim objtxtModuleDescript As TextBox
        Dim objtxtModuleName As TextBox
        Dim objchkIsSelect As System.Web.UI.WebControls.CheckBox
        Dim nItem As Integer
        If dgModule.Items.Count > 0 Then
            For nItem = 0 To dgModule.Items.Count - 1
                objchkIsSelect = CType(dgModule.Items(nItem).FindControl("chkIsSelect"), System.Web.UI.WebControls.CheckBox)
                objtxtModuleName = CType(dgModule.Items(nItem).FindControl("txtModuleName"), System.Web.UI.WebControls.TextBox)

                objddlModuleState = CType(dgModule.Items(nItem).FindControl("ddlModuleState"), System.Web.UI.WebControls.DropDownList)
                objtxtModuleDescript = CType(dgModule.Items(nItem).FindControl("txtModuleDescript"), System.Web.UI.WebControls.TextBox)
                arrTemp.Add(dgModule.Items(nItem).Cells(0).Text.ToString)
                If objchkIsSelect.Checked = True Then
                    arrTemp.Add("Y")
                Else
                    arrTemp.Add("N")
                End If
                arrTemp.Add(objtxtModuleName.Text)
                arrTemp.Add(objddlModuleState.SelectedValue)
                arrTemp.Add(objtxtModuleDescript.Text)
                ' A clone is stored because arrTemp is cleared and reused for the next row.
                arrTasks.Add(arrTemp.Clone)
                arrTemp.Clear()
            Next

        End If
        ViewState("sys_pmodule") = arrTasks
    End Sub


    ''' <summary>
    ''' Appends one blank row, with a fresh gguid and state "D", after the rows already listed, then
    ''' rebinds the grid. The binding loop repeats what ShowDgComponent does.
    ''' </summary>
    Protected Sub btnAdd_OnClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Dim arrTemp As New ArrayList
        Dim arrTasks As New ArrayList
        Dim ds
        Dim lcou
        Dim sSQL
        sSQL = "select gguid,'N' as isselect,pmname,pmstate,pmdesc from sys_pmodule where 1<>1"
        ds = oCommlib.GetDataSetFromSQL(sSQL)
        If Not ViewState("sys_pmodule") Is Nothing Then
            arrTasks = ViewState("sys_pmodule")
        End If
        For lcou = 0 To 0
            arrTemp.Add(seldenix.common.utils.GetGGUID)
            arrTemp.Add("N")
            arrTemp.Add("")
            arrTemp.Add("D")
            arrTemp.Add("")
            arrTasks.Add(arrTemp.Clone)
            arrTemp.Clear()
        Next
        ViewState("sys_pmodule") = arrTasks

        For lcou = 0 To arrTasks.Count - 1

            arrTemp = arrTasks(lcou)

            If Not arrTemp Is Nothing Then
                ds.Tables(0).Rows.Add(arrTemp.ToArray)
            End If
        Next
        'end fill


        dgModule.DataSource = ds.Tables(0).DefaultView
        dgModule.DataBind()
    End Sub
    ''' <summary>
    ''' For each checked grid row, finds the stored row with the same gguid and removes it. At most
    ''' one stored row goes per checked item, and a checked row with no matching gguid is ignored.
    ''' </summary>
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        Dim sProjguid As String = ""
        Dim sSQL As String
        Dim lcou, ltemp As Long
        Dim item As DataGridItem
        Dim chk As CheckBox
        Dim arrTemp As New ArrayList
        Dim arrTasks As New ArrayList
        Dim ChangePos As Long
        ChangePos = -1
        If Not ViewState("sys_pmodule") Is Nothing Then
            arrTasks = ViewState("sys_pmodule")
        End If
        For Each item In dgModule.Items
            chk = CType(item.FindControl("chkIsSelect"), System.Web.UI.WebControls.CheckBox)
            If chk.Checked = True Then
                If Not arrTasks Is Nothing Then
                    ChangePos = -1
                    For lcou = 0 To arrTasks.Count - 1
                        arrTemp = arrTasks(lcou)
                        If Not arrTemp Is Nothing Then
                            ' The grid row's first cell text is compared with the stored gguid, so
                            ' both must be written the same way.
                            If arrTemp(0) & "" = item.Cells(0).Text Then
                                ChangePos = lcou
                                Exit For
                            End If
                        End If
                    Next
                    If ChangePos > -1 Then
                        arrTasks.RemoveAt(ChangePos)
                    End If
                End If
            End If
        Next
        ViewState("sys_pmodule") = arrTasks
        ShowDgComponent()
    End Sub

    ''' <summary>
    ''' Duplicates every checked row with a new gguid and its flag cleared, keeping name, state and
    ''' description. The copies go in as a block at the first row whose name is empty. With no empty
    ''' name they go before the last row, and into position 0 for an empty list.
    ''' </summary>
    Private Sub btnCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy.Click
        Dim sProjguid As String = ""
        Dim sSQL As String
        Dim lcou, ltemp As Long
        Dim item As DataGridItem
        Dim chk As CheckBox
        Dim arrTemp As New ArrayList
        Dim arrTasks As New ArrayList
        Dim arrTasks_temp As New ArrayList
        Dim arrTasks_copy As New ArrayList

        Dim ChangePos As Long
        Dim InsertPos As Long
        ChangePos = -1
        InsertPos = -1
        If Not ViewState("sys_pmodule") Is Nothing Then
            arrTasks = ViewState("sys_pmodule")
        End If

        If Not arrTasks Is Nothing Then

            For lcou = 0 To arrTasks.Count - 1

                arrTemp = arrTasks(lcou)
                If Not arrTemp Is Nothing Then
                    ' Only the first empty-named row sets InsertPos. For example, with rows A
                    ' (checked), B, "", "" it becomes 2, giving A, B, A-copy, "", "".
                    If arrTemp(2) & "" = "" And InsertPos = -1 Then
                        InsertPos = lcou
                    End If
                    ' The "Y" flag here comes from the checkboxes, which Page_Load copied into the
                    ' list on this postback.
                    If arrTemp(1) & "" = "Y" Then
                        arrTasks_temp = arrTemp.Clone
                        arrTasks_temp(0) = seldenix.common.utils.GetGGUID
                        arrTasks_temp(1) = "N"
                        arrTasks_copy.Add(arrTasks_temp.Clone)
                    End If
                End If
            Next
            ' With no empty name, for example rows A (checked) and B, InsertPos becomes 1 and the
            ' result is A, A-copy, B.
            If InsertPos = -1 Then
                InsertPos = arrTasks.Count - 1
            End If
            If InsertPos = -1 Then
                InsertPos = 0
            End If

            For lcou = 0 To arrTasks_copy.Count - 1
                arrTasks_temp = arrTasks_copy(lcou)
                If Not arrTasks_temp Is Nothing Then
                    ' InsertPos moves forward after each insert so the copies keep their original
                    ' relative order.
                    arrTasks.Insert(InsertPos, arrTasks_temp.Clone)
                    InsertPos = InsertPos + 1
                End If
            Next
            ViewState("sys_pmodule") = arrTasks
            ShowDgComponent()
        End If

    End Sub

    ''' <summary>
    ''' Saves, then stays on the page with a fresh set of blank rows.
    ''' </summary>
    Private Sub btnAddMore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddMore.Click
        SaveToDatabase(False)
    End Sub

    ''' <summary>
    ''' Saves, then closes the window or returns to the return address.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        SaveToDatabase(True)
    End Sub

    ''' <summary>
    ''' Checks each grid row and stops at the first row with a message, leaving sInputErrMsg and
    ''' sInputErrCtl set. It then inserts every stored row whose trimmed name is not blank under the
    ''' selected parent. If no row had a name, it sets the "batch_mod_error" message and nothing is
    ''' written.
    ''' </summary>
    Private Sub SaveToDatabase(ByVal bCloseWindow As Boolean)
        Dim arrTemp As New ArrayList
        Dim arrTasks As New ArrayList
        Dim ds As DataSet
        Dim lcou As Long
        Dim ResultSign As Long = 0
        Dim sSQL As String
        Dim error_sql As String = ""
        Dim pTaskGguid
        Dim i, j, k, l
        Dim parent, parent_temp
        Dim ModuleLevel
        Dim pcd
        sSQL = "select gguid,'N' as isselect,pmname,pmstate,pmdesc from sys_pmodule where 1<>1"
        ds = oCommlib.GetDataSetFromSQL(sSQL)
        k = 0
        If dgModule.Items.Count > 0 Then
            For lcou = 0 To dgModule.Items.Count - 1
                ' Validation reads the grid controls, while the insert loop reads ViewState; both
                ' hold the same values because Page_Load refreshed the list from the grid.
                VerifyItem(dgModule.Items(lcou), sInputErrCtl, sInputErrMsg, j)
                If Trim(sInputErrMsg) <> "" Then

                    Exit Sub
                End If
            Next

        End If
        If Not ViewState("sys_pmodule") Is Nothing Then
            arrTasks = ViewState("sys_pmodule")
            parent = Me.ddlParentModule.SelectedValue
            For lcou = 0 To arrTasks.Count - 1
                arrTemp = arrTasks(lcou)
                If Not arrTemp Is Nothing Then
                    If Trim(arrTemp(2)) <> "" Then
                        ResultSign = ResultSign + 1

                        ' Arguments go in AddModule's order: project, name, parent, description
                        ' (item 4), state (item 3).
                        AddModule(gPguid, arrTemp(2), parent, arrTemp(4), arrTemp(3))
                    End If
                End If
            Next
            If ResultSign > 0 Then
                ' The parent list is cleared and rebound so that the modules just inserted can be
                ' chosen as parents.
                Me.ddlParentModule.Items.Clear()
                oCommlib.BindProjDirModListValue(gPguid, Me.ddlParentModule, "", "", True)


                If bCloseWindow Then
                    sOnLoadScritp = "if('" & JsStringEncode(sReturnURL) & "'=='')window.close(); else window.location='" & JsStringEncode(sReturnURL) & "';return false;"
                Else
                    ' After a save without closing, the grid is reset to ten blank rows so the
                    ' saved rows are not entered twice.
                    fillArrayFromDataset()
                    ShowDgComponent()
                End If
            Else
                sInputErrMsg = getRes("pman_res", "batch_mod_error")
                Exit Sub
            End If
        End If
    End Sub

    Private Function FilterReturnUrl(ByVal sUrl As String) As String
        Dim iColon As Integer = sUrl.IndexOf(":"c)
        If iColon < 0 Then Return sUrl
        Dim iOther As Integer = sUrl.IndexOfAny(New Char() {"/"c, "?"c, "#"c})
        If iOther >= 0 AndAlso iOther < iColon Then Return sUrl
        Dim sScheme As String = sUrl.Substring(0, iColon).ToLower()
        If sScheme = "http" OrElse sScheme = "https" Then Return sUrl
        Return ""
    End Function

    Private Function JsStringEncode(ByVal s As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim i As Integer
        Dim c As Char
        If s Is Nothing Then Return ""
        For i = 0 To s.Length - 1
            c = s.Chars(i)
            Select Case c
                Case "\"c
                    sb.Append("\\")
                Case "'"c
                    sb.Append("\'")
                Case """"c
                    sb.Append("\x22")
                Case "<"c
                    sb.Append("\x3c")
                Case ">"c
                    sb.Append("\x3e")
                Case "&"c
                    sb.Append("\x26")
                Case Else
                    If AscW(c) < 32 OrElse AscW(c) = &H2028 OrElse AscW(c) = &H2029 Then
                        sb.Append("\u" & AscW(c).ToString("x4"))
                    Else
                        sb.Append(c)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Resets both ByRef outputs first, so a row that passes leaves them empty. A blank name
    ''' passes, because SaveToDatabase skips such rows. Only names longer than 50 characters are
    ''' refused.
    ''' </summary>
    Private Sub VerifyItem(ByVal item As DataGridItem, ByRef sControlID As String, ByRef sMsg As String, ByVal IsControl As String)
        Dim objChk As CheckBox
        Dim objTxtModuleName As TextBox
        Dim objTxtModuleDescript As TextBox
        sControlID = ""
        sMsg = ""
        objChk = CType(item.FindControl("chkIsSelect"), System.Web.UI.WebControls.CheckBox)

        objTxtModuleName = CType(item.FindControl("txtModuleName"), System.Web.UI.WebControls.TextBox)

        objTxtModuleDescript = CType(item.FindControl("txtModuleDescript"), System.Web.UI.WebControls.TextBox)
        If Trim(objTxtModuleName.Text) = "" Then
            Exit Sub
        End If
        If Len(objTxtModuleName.Text) > 50 Then
            sMsg = getRes("pub_res", "gsMSG_SORRY") & getRes("pub_res", "gsMSG_TOOLONG")
            ' VB evaluates ItemIndex + 2 before the concatenation, so item 0 gives an id ending in
            ' "__ctl2_" plus the textbox id.
            sControlID = dgModule.ID & "__ctl" & item.ItemIndex + 2 & "_" & objTxtModuleName.ID
            Exit Sub
        End If

    End Sub
    ''' <summary>
    ''' Inserts one module and gives it a new gguid, which is also used as the mcd value passed to
    ''' resetProjModInfo. Its sort id is one past the largest sortid in the whole sys_pmodule table,
    ''' not only this project. Its level is 1 with no parent, otherwise the parent's mlevel plus
    ''' one.
    ''' </summary>
    Private Function AddModule(ByVal pguid, ByVal pmname, ByVal sMParent, ByVal pmdesc, ByVal pmstate)
        Dim pMguid
        Dim sSQL As String
        Dim strSQL As String
        Dim SortID, MLevel, MCd

        strSQL = "select max(sortid) from sys_pmodule"

        SortID = getSQLCount2(, strSQL) + 1

        If sMParent = "" Then
            MLevel = 1
        Else
            MLevel = getProjModValue(pguid, sMParent, "mlevel")
            ' A non-numeric parent level falls back to 1, the same as having no parent.
            If IsNumeric(MLevel) Then
                MLevel = MLevel + 1
            Else
                MLevel = 1

            End If
        End If
        MCd = seldenix.common.utils.GetGGUID

        ' Text values go through the SqlEncode helpers, while MLevel and SortID are built here as
        ' numbers; the row starts with mcd 'No Code', childnumber 0 and isvalid 'Y'.
        strSQL = "insert into sys_pmodule(gguid,pguid,mcd,mparent,pmname,pmdesc,mlevel,childnumber,pmstate,btime,mtime,sortid,isvalid) values ('" & MCd & "'," & SqlEncode(pguid) & ",'No Code'," & _
                SqlEncode(sMParent) & "," & SqlEncodeUnicode(pmname) & "," & SqlEncodeUnicode(pmdesc) & "," & MLevel & ",0," & SqlEncodeUnicode(pmstate) & "," & SDateTimeEnc(GetNowTime) & "," & SDateTimeEnc(GetNowTime) & "," & SortID & ",'Y')"


        ExecuteSQL(, strSQL)
        ' A parent gets its child count raised and is reset before the new module itself is reset.
        If sMParent <> "" Then
            strSQL = "update sys_pmodule set childnumber=childnumber+1 where gguid=" & SqlEncode(sMParent) & ""

            ExecuteSQL(, strSQL)
            resetProjModInfo(pguid, sMParent)
        End If
        resetProjModInfo(pguid, MCd)
    End Function


End Class
