Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports System.ComponentModel
Imports Microsoft.VisualBasic
Imports System.Math
Imports System.Drawing
Imports System.Data
Imports System.Collections

Imports seldenix.license
Imports seldenix.common
Imports seldenix.excella
Imports seldenix.commlib.comm
Imports seldenix.common.encrypt
Imports seldenix.common.http

''' <summary>
''' Code-behind for a page that adds several members to one project in one batch: each grid row
''' picks a user, a position and an entry date, and confirming writes all the rows to the database.
''' The rows live in ViewState under "ProjMen" as a list of four-item ArrayLists in the order select
''' flag, user id, position, entry date. On every postback, Page_Load first copies the grid's
''' current control values into that list, so the add, delete and save handlers that run afterwards
''' work on what the user has typed. ShowDgComponent and btnAdd_OnClick rebuild a DataTable from the
''' list and bind it, and dgProjMem_ItemDataBound fills each row's controls. Saving first checks
''' every row with VerifyItem and stops at the first error, then inserts the members and their role
''' permissions and rebuilds the cached member, project and permission data.
''' </summary>
Public Class pmember_add_batch
    Inherits System.Web.UI.Page

    Protected WithEvents lblProjectNameTitle As System.Web.UI.WebControls.Label
    Protected WithEvents btnClose As System.Web.UI.WebControls.Button
    Protected WithEvents btnOK As System.Web.UI.WebControls.Button
    Protected WithEvents lblProjectName As System.Web.UI.WebControls.Label
    Protected WithEvents dgProjMem As System.Web.UI.WebControls.DataGrid
    Protected WithEvents btnDelete As System.Web.UI.WebControls.Button
    Protected WithEvents btnAdd As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Page-level list; the methods below work with a per-row list of the same name that they find
    ''' inside each grid item.
    ''' </summary>
    Protected WithEvents ddlSysUser As System.Web.UI.WebControls.DropDownList

    ''' <summary>
    ''' The login user id, project id and return URL are set on the first load and then kept in
    ''' ViewState, because page fields do not survive a postback.
    ''' </summary>
    Protected gUguid As String
    Public gPguid As String
    Protected sReturnURL As String
    Protected sOnLoadScritp As String = ""
    ''' <summary>
    ''' VerifyItem fills these two with the message and client control ID of the first row that
    ''' fails validation.
    ''' </summary>
    Protected sInputErrMsg As String
    Protected sInputErrCtl As String
    Protected oCommlib As New commlib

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
        ' Runs before any other work, so every request to this page, postbacks included, goes
        ' through the login check.
        utils.LoginCheck()

        If Page.IsPostBack = False Then
            gUguid = utils.getLoginInfo("gguid") & ""
            gPguid = Request.QueryString("pguid") & ""
            ' If the query string has no project id, the user's last project is used.
            If gPguid = "" Then gPguid = utils.getLastPCd()
            sReturnURL = Server.HtmlDecode(utils.getReturnUrl())

            ViewState("gUguid") = gUguid
            ViewState("gPguid") = gPguid
            ViewState("sReturnURL") = sReturnURL

            '设置语言字符串
            lblProjectNameTitle.Text = utils.getRes("plan_res", "ptProjName") & utils.getRes("pub_res", "gsColonTip") & "&nbsp;&nbsp;"
            lblProjectName.Text = utils.getProjValue(gPguid, "pname")
            btnAdd.Text = utils.getRes("pdaily_res", "msADDRow")
            btnDelete.Text = utils.getRes("pdaily_res", "msDELETESel")
            btnClose.Text = utils.getRes("pub_res", "gsBTN_Close")
            btnOK.Text = utils.getRes("pub_res", "gsBTN_CONF")

            ' The client-side confirm returns false when the user cancels, so no postback happens
            ' and no rows are removed.
            btnDelete.Attributes.Item("OnClick") = "javascript:return window.confirm('" & utils.getRes("sysconfig_res", "msDelete_confirm") & "');"
            ' Returning false stops the postback: with no return URL the window closes, otherwise
            ' the browser goes to that URL.
            btnClose.Attributes.Item("OnClick") = "javascript:" & _
                                                    "if('" & sReturnURL & "'=='')" & _
                                                    "window.close(); " & _
                                                    "else " & _
                                                    "window.location='" & sReturnURL & "';" & _
                                                    "return false;"

            dgProjMem.Columns(0).HeaderText = utils.getRes("chkr_res", "ptSEL")
            dgProjMem.Columns(1).HeaderText = utils.getRes("pman_res", "pmProjmember")
            dgProjMem.Columns(2).HeaderText = utils.getRes("sysconfig_res", "cPMem_Position")
            dgProjMem.Columns(3).HeaderText = utils.getRes("sysconfig_res", "cPMem_EnterDate")

            ' The first view starts with one blank row, which is unselected, has no user or
            ' position, and is dated today as month-day.
            fillArrayFromDataset()
            ShowDgComponent()
        Else
            gUguid = ViewState("gUguid")
            gPguid = ViewState("gPguid")
            sReturnURL = ViewState("sReturnURL")

            ' Page_Load runs before the button click handlers, so this keeps ViewState in step
            ' with the grid before any handler reads it.
            fillArrayFromPageControl()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the ViewState row list without changing the list.
    ''' </summary>
    Private Sub ShowDgComponent()
        Dim arrData As New ArrayList
        Dim arrDatas As New ArrayList
        dim l as Long
        Dim oDs As DataSet
        Dim sSql As String

        ' The condition 1<>1 returns no rows, so the query only supplies the column layout. The
        ' column order must match the four-item order of each stored row, because Rows.Add fills
        ' columns by position.
        sSql = "SELECT 'N' AS isselect,uguid,memberposition,enterdate FROM sys_pmember WHERE 1<>1"
        oDs = oCommlib.GetDataSetFromSQL(sSql)

        '根据存在得ViewState，创建数据绑定
        If ViewState("ProjMen") IsNot Nothing Then
            arrDatas = ViewState("ProjMen")
            For l = 0 To arrDatas.Count - 1
                arrData = arrDatas.Item(l)
                If arrData IsNot Nothing Then
                    ' Entries that are Nothing are skipped, so the grid can have fewer rows than
                    ' the list has entries.
                    oDs.Tables(0).Rows.Add(arrData.ToArray())
                End If
            Next
        End If
        '最后绑定数据
        dgProjMem.DataSource = oDs.Tables(0).DefaultView
        dgProjMem.DataBind()
    End Sub

    ''' <summary>
    ''' Reads each grid row's controls into a four-item list and replaces the stored "ProjMen" list
    ''' with them, in grid order. If the grid is empty, an empty list is stored.
    ''' </summary>
    Private Sub fillArrayFromPageControl()
        Dim arrData As New ArrayList
        Dim arrDatas As New ArrayList
        Dim chkIsSelect As CheckBox
        Dim ddlSysUser As DropDownList
        Dim ddlRole As DropDownList
        Dim txtAddDate As TextBox
        dim l as Long

        '从页面获取数据成两个数组
        If dgProjMem.Items.Count > 0 Then
            For l = 0 To dgProjMem.Items.Count - 1
                chkIsSelect = CType(dgProjMem.Items(l).FindControl("chkIsSelect"), CheckBox)
                ddlSysUser = CType(dgProjMem.Items(l).FindControl("ddlSysUser"), DropDownList)
                ddlRole = CType(dgProjMem.Items(l).FindControl("ddlRole"), DropDownList)
                txtAddDate = CType(dgProjMem.Items(l).FindControl("txtAddDate"), TextBox)

                If chkIsSelect.Checked = True Then
                    arrData.Add("Y")
                Else
                    arrData.Add("N")
                End If
                arrData.Add(ddlSysUser.SelectedValue)
                arrData.Add(ddlRole.SelectedValue)
                arrData.Add(txtAddDate.Text)
                ' Clone is needed because arrData is cleared and reused for the next row; without
                ' it, every stored entry would point to the same list.
                arrDatas.Add(arrData.Clone())
                arrData.Clear()
            Next
        End If
        ViewState("ProjMen") = arrDatas
    End Sub

    Private Sub fillArrayFromDataset()
        Dim arrData As New ArrayList
        Dim arrDatas As New ArrayList
        dim l as Long

        ' The loop runs exactly once and creates one blank row.
        For l = 0 To 0
            arrData.Add("N")
            arrData.Add("")
            arrData.Add("")
            ' The date is stored without a year, for example "3-15"; the year is added when the
            ' row is validated and saved.
            arrData.Add(Month(Now()) & "-" & Day(Now()))
            arrDatas.Add(arrData.Clone())
            arrData.Clear()
        Next
        ViewState("ProjMen") = arrDatas
    End Sub

    Private Sub dgProjMem_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgProjMem.ItemDataBound
        ' Runs for every item type, including header rows; the row-specific work below is limited
        ' to data items.
        oCommlib.DGItemCreated(e, "tdtitle")

        Select Case e.Item.ItemType
            Case ListItemType.AlternatingItem, ListItemType.Item
                If Not e.Item.DataItem Is Nothing Then
                    Dim chkIsSelect As CheckBox
                    Dim ddlRole As DropDownList
                    Dim ddlSysUser As DropDownList
                    Dim txtAddDate As TextBox

                    chkIsSelect = CType(e.Item.FindControl("chkIsSelect"), CheckBox)
                    ddlSysUser = CType(e.Item.FindControl("ddlSysUser"), DropDownList)
                    ddlRole = CType(e.Item.FindControl("ddlRole"), DropDownList)
                    txtAddDate = CType(e.Item.FindControl("txtAddDate"), TextBox)

                    ' Both lists are filled before the stored values are selected, because
                    ' SetListValue can only select an entry that already exists. The user list
                    ' holds only users with isvalid='Y'.
                    oCommlib.BindListValue("user_pposition", ddlRole, False, "", True)
                    oCommlib.BindListValueFromTable("sys_user", "gguid", "uname", "where isvalid='Y'", ddlSysUser, False)

                    If e.Item.DataItem("isselect") & "" = "Y" Then
                        chkIsSelect.Checked = True
                    Else
                        chkIsSelect.Checked = False
                    End If
                    oCommlib.SetListValue(e.Item.DataItem("memberposition") & "", ddlRole)
                    oCommlib.SetListValue(e.Item.DataItem("uguid") & "", ddlSysUser)

                    txtAddDate.Text = e.Item.DataItem("enterdate") & ""
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Adds one blank row with today's month-day to the end of the stored list and rebinds. Because
    ''' Page_Load already saved the grid's current values, edits made to the existing rows are kept.
    ''' </summary>
    Protected Sub btnAdd_OnClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Dim arrData As New ArrayList
        Dim arrDatas As New ArrayList
        Dim sSql, oDs
        Dim l

        sSql = "SELECT 'N' AS isselect,uguid,memberposition,enterdate FROM sys_pmember where 1<>1"
        oDs = oCommlib.GetDataSetFromSQL(sSql)

        '从Viewstate中读取数据，如果自生不存在，补充数据
        If Not ViewState("ProjMen") Is Nothing Then
            arrDatas = ViewState("ProjMen")
        End If
        For l = 0 To 0
            ' The list is cleared at the start of each pass and cloned when added, so each stored
            ' row is an independent list.
            arrData.Clear()
            arrData.Add("N")
            arrData.Add("")
            arrData.Add("")
            arrData.Add(Month(Now()) & "-" & Day(Now()))
            arrDatas.Add(arrData.Clone())
        Next
        ViewState("ProjMen") = arrDatas

        '合并数据
        For l = 0 To arrDatas.Count - 1
            arrData = arrDatas.Item(l)
            If Not arrData Is Nothing Then
                oDs.Tables(0).Rows.Add(arrData.ToArray())
            End If
        Next

        '绑定数据
        dgProjMem.DataSource = oDs.Tables(0).DefaultView
        dgProjMem.DataBind()
    End Sub

    ''' <summary>
    ''' Removes as many stored rows as there are checked grid rows. Each pass removes the first
    ''' remaining entry flagged "Y". The flags were copied from these same checkboxes in Page_Load,
    ''' so the checked rows are the ones removed. For example, if rows 1 and 3 are checked, the
    ''' first pass removes row 1 and the second removes what was row 3, now at index 1.
    ''' </summary>
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        Dim sKeyFields As String = ""
        Dim arrData As New ArrayList
        Dim arrDatas As New ArrayList
        Dim l As Long
        Dim iRow As Long = -1
        Dim dgItem As DataGridItem

        If ViewState("ProjMen") IsNot Nothing Then
            arrDatas = ViewState("ProjMen")
        End If

        '删除行
        For Each dgItem In dgProjMem.Items
            If CType(dgItem.FindControl("chkIsSelect"), CheckBox).Checked = True Then
                If arrDatas IsNot Nothing Then
                    iRow = -1
                    For l = 0 To arrDatas.Count - 1
                        arrData = arrDatas.Item(l)
                        If arrData IsNot Nothing Then
                            If arrData(0) & "" = "Y" Then
                                iRow = l
                                Exit For
                            End If
                        End If
                    Next
                    If iRow > -1 Then
                        arrDatas.RemoveAt(iRow)
                    End If
                End If
            End If
        Next

        ViewState("ProjMen") = arrDatas
        ' Rebinding from the shortened list makes the grid drop the removed rows.
        ShowDgComponent()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        SaveToDatabase(True)
    End Sub

    ''' <summary>
    ''' bCloseWindow only controls whether the close/redirect script is set after saving; the
    ''' database work is the same either way.
    ''' </summary>
    Private Sub SaveToDatabase(ByVal bCloseWindow As Boolean)
        Dim arrData As New ArrayList
        Dim arrDatas As New ArrayList
        Dim iRowIndex As Integer
        Dim l As Long = 0
        Dim sEnterDate As String
        Dim sDate As String

        ' Every grid row is validated before anything is written, so one invalid row means no rows
        ' are inserted. sInputErrCtl and sInputErrMsg keep the values from the failing row.
        If dgProjMem.Items.Count > 0 Then
            For iRowIndex = 0 To dgProjMem.Items.Count - 1
                VerifyItem(dgProjMem.Items(iRowIndex), iRowIndex, sInputErrCtl, sInputErrMsg)
                If Trim(sInputErrMsg) <> "" Then
                    Exit Sub
                End If
            Next
        End If

        If ViewState("ProjMen") IsNot Nothing Then
            arrDatas = ViewState("ProjMen")
            For iRowIndex = 0 To arrDatas.Count - 1
                arrData = arrDatas.Item(iRowIndex)
                If arrData IsNot Nothing Then
                    l = l + 1
                    ' The stored month-day text gets the current year added, first with "-" and
                    ' then with "/". For example, "3-15" becomes the current year followed by
                    ' "-3-15". Text that fails both forms is tried on its own, so a full date
                    ' typed by the user is also accepted.
                    If IsDate(Year(Now) & "-" & arrData(3)) Then
                        sEnterDate = Year(Now) & "-" & arrData(3)
                    ElseIf IsDate(Year(Now) & "/" & arrData(3)) Then
                        sEnterDate = Year(Now) & "/" & arrData(3)
                    Else
                        sEnterDate = arrData(3)
                    End If

                    If IsDate(sEnterDate) Then
                        ' Drops any time part, so only the calendar date is stored.
                        sEnterDate = CDate(sEnterDate).Date
                        sDate = "INSERT INTO sys_pmember(pguid,uguid,enterdate,memberposition,isvalid) " & _
                            "VALUES(" & utils.SqlEncode(gPguid) & "," & utils.SqlEncode(arrData(1)) & "," & utils.SDateTimeEnc(sEnterDate) & "," & utils.SqlEncodeUnicode(arrData(2)) & ",'Y')"
                        db.ExecuteSQL("", sDate)

                        ' The user's existing permissions for this project are deleted before
                        ' being copied again from role_permission for the chosen position code.
                        ' This way saving the same user twice does not leave duplicate rights.
                        sDate = "DELETE FROM sys_permission WHERE uguid=" & utils.SqlEncode(arrData(1)) & " AND pguid=" & utils.SqlEncode(gPguid) & ""
                        db.ExecuteSQL("", sDate)

                        sDate = "INSERT INTO sys_permission(pguid,uguid,funcid) SELECT " & utils.SqlEncode(gPguid) & "," & utils.SqlEncode(arrData(1)) & ",permission FROM role_permission WHERE role_code=" & utils.SqlEncodeUnicode(arrData(2))
                        db.ExecuteSQL("", sDate)
                    End If
                End If

                '重置成员列表
                utils.resetPMemList(gPguid)
                utils.resetUProj(arrData(1))
                utils.resetPermInfo(arrData(1), gPguid)
            Next
        End If

        If bCloseWindow = True Then
            ' Uses the same close-or-redirect logic as the Close button, run through sOnLoadScritp
            ' after the postback.
            sOnLoadScritp = "if('" & sReturnURL & _
               "'=='')window.close(); else window.location='" & sReturnURL & "';return false;"
        End If

    End Sub

    ''' <summary>
    ''' Checks one grid row and returns on the first problem, leaving sMsg and sControlID empty when
    ''' the row passes. It checks three things in order: the date parses, the user appears in no
    ''' other stored row, and the user is not already a member of the project in the database.
    ''' </summary>
    Private Sub VerifyItem(ByVal item As DataGridItem, ByVal iRowIndex As Integer, ByRef sControlID As String, ByRef sMsg As String)
        Dim arrData As New ArrayList
        Dim arrDatas As New ArrayList
        Dim l As Long
        Dim sSql As String
        Dim oRst
        Dim sEnterDate As String

        sControlID = ""
        sMsg = ""

        Dim chkIsSelect As CheckBox
        Dim txtAddDate As TextBox
        Dim ddlSysUser As DropDownList

        chkIsSelect = CType(item.FindControl("chkIsSelect"), CheckBox)
        txtAddDate = CType(item.FindControl("txtAddDate"), TextBox)
        ddlSysUser = CType(item.FindControl("ddlSysUser"), DropDownList)

        ' Uses the same year-prefix rule as SaveToDatabase, so a date that passes here also
        ' resolves the same way when it is saved.
        If IsDate(Year(Now) & "-" & txtAddDate.Text) Then
            sEnterDate = Year(Now) & "-" & txtAddDate.Text
        ElseIf IsDate(Year(Now) & "/" & txtAddDate.Text) Then
            sEnterDate = Year(Now) & "/" & txtAddDate.Text
        Else
            sEnterDate = txtAddDate.Text
        End If

        If Not IsDate(sEnterDate) Then
            sMsg = "[" & utils.getRes("sysconfig_res", "cPMem_EnterDate") & "]\n" & _
                    utils.getRes("personal_res", "msPERSONAL_ALERT_INVALIDDATE")
            ' In VB + binds tighter than &, so the index is added first: ItemIndex 0 gives
            ' dgProjMem__ctl2_txtAddDate.
            sControlID = dgProjMem.ID & "__ctl" & item.ItemIndex + 2 & "_" & txtAddDate.ID
            Exit Sub
        End If

        '从Viewstate中读取数据，如果自生不存在，补充数据
        If Not ViewState("ProjMen") Is Nothing Then
            arrDatas = ViewState("ProjMen")
        End If

        '验证是否已经在列表中
        For l = 0 To arrDatas.Count - 1
            arrData = arrDatas.Item(l)
            If Not arrData Is Nothing Then
                ' Row l of the stored list matches grid row l because both were built in grid
                ' order. Skipping the row's own index stops a row from matching itself.
                If (Not (l = iRowIndex)) And (arrData(1) & "" = ddlSysUser.SelectedValue & "") Then
                    sMsg = "[" & utils.getRes("pman_res", "notSelectAgain") & "]\n"
                    sControlID = dgProjMem.ID & "__ctl" & item.ItemIndex + 2 & "_" & ddlSysUser.ID
                    Exit Sub
                End If
            End If
        Next

        ' A row already in sys_pmember for this project and user is rejected whatever its isvalid
        ' value. That value is turned into display text for the message.
        sSql = "SELECT isvalid FROM sys_pmember WHERE pguid=" & utils.SqlEncode(gPguid) & " AND uguid=" & utils.SqlEncode(ddlSysUser.SelectedValue)
        db.OpenDbRst("", sSql, oRst, False)
        If Not oRst.eof Then
            sMsg = utils.SFormat(utils.getRes("sysconfig_res", "msPmemRepeat"), _
                    New Object() {utils.getUserValue(ddlSysUser.SelectedValue, "uname"), _
                        lblProjectName.Text, _
                        utils.getCollInfo("VALID", oRst("isvalid").value.ToString, "")})

            sControlID = dgProjMem.ID & "__ctl" & item.ItemIndex + 2 & "_" & ddlSysUser.ID
            Exit Sub
        End If

    End Sub

End Class
