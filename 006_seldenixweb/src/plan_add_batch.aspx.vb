' Lets a project member add several child tasks at once beneath a chosen directory task. A grid of
' editable rows shares common header settings: version, calendar, executor, checker, priority,
' severity and the reason for adding. The rows live in ViewState under "prm_task" as an ArrayList
' of twelve-item ArrayLists whose order matches the column list of the empty prm_task query, so
' every method that builds rows, and the grid binding, must keep that order. A first visit seeds
' ten blank rows; each postback first rebuilds that list from the grid controls in Page_Load, so
' the add, copy, delete and save handlers that run afterwards see the user's current edits. Saving
' checks every grid row with VerifyItem, then creates one task per named row through the business
' task object, and either closes or returns, or resets the grid for another batch.
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic
Imports seldenix.common
Imports seldenix.business

Public Class plan_add_batch
    Inherits System.Web.UI.Page

#Region "变量定义"
    ''' <summary>
    ''' Project id and current user id; they are restored from ViewState on every postback because
    ''' page fields do not survive between requests.
    ''' </summary>
    Protected gPguid, gUguid As String

    '公用的可修改的数据库字段串及值
    Private sFieldList As String = ""
    Private sValueList As String = ""
    Private sUpdateSQL As String = ""
    Private ds As DataSet
    Protected oCommlib As New commlib
    Protected arrCustomerInfo As Object
    Protected sScript As String
    ''' <summary>
    ''' sInputErrMsg and sInputErrCtl receive the message and the client control id when
    ''' SaveToDatabase or VerifyItem refuses a save; an empty message means the save went ahead.
    ''' </summary>
    Protected sFrom, sInputErrMsg, sInputErrCtl, sInputErrDiv As String

    '带入页面的参数
    Protected sHandleType, message_type As String
    Protected imported_sobtotalvalue, frompage As Object
    Protected returnUrl As Object
    Protected action As String
    Protected subaction As String
    Protected state As String
    Protected bDifferent As Boolean = False
    Protected sExportScript As String = ""

    ''' <summary>
    ''' Business object whose addTask call creates one task for each named grid row in
    ''' SaveToDatabase.
    ''' </summary>
    Protected objTask As New seldenix.business.TaskPage
    ''' <summary>
    ''' Page to go back to after closing; it is kept only when IsNavigableUrl accepts it, otherwise
    ''' it is blank, which makes the close scripts shut the window instead.
    ''' </summary>
    Protected sReturnURL As String
    ''' <summary>
    ''' Client script set by SaveToDatabase after a successful save-and-close; it holds the same
    ''' close-or-navigate logic as the Close button.
    ''' </summary>
    Protected sOnLoadScritp As String = ""

#End Region

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents lblParent As System.Web.UI.WebControls.Label
    Protected WithEvents btnDelete As System.Web.UI.WebControls.Button
    Protected WithEvents btnAdd As System.Web.UI.WebControls.Button
    Protected WithEvents dgTask As System.Web.UI.WebControls.DataGrid
    Protected WithEvents btnOK As System.Web.UI.WebControls.Button
    Protected WithEvents ddlVersion As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlCalendar As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlMasterUguid As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlParentTask As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblVersion As System.Web.UI.WebControls.Label
    Protected WithEvents lblCalendar As System.Web.UI.WebControls.Label
    Protected WithEvents lblChangeMemo As System.Web.UI.WebControls.Label
    Protected WithEvents lblMaster As System.Web.UI.WebControls.Label
    Protected WithEvents lblChecker As System.Web.UI.WebControls.Label
    Protected WithEvents ddlCheckUguid As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblPriority As System.Web.UI.WebControls.Label
    Protected WithEvents ddlPriority As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblSeverity As System.Web.UI.WebControls.Label
    Protected WithEvents ddlSeverity As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ProjectName As System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectName As System.Web.UI.WebControls.Label
    Protected WithEvents lblNote As System.Web.UI.WebControls.Label
    Protected WithEvents btnClose As System.Web.UI.WebControls.Button
    Protected WithEvents txtAddMemo As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblUnit As System.Web.UI.WebControls.Label
    Protected WithEvents lblEstimate_worktime As System.Web.UI.WebControls.Label
    Protected WithEvents Estimate_worktime As System.Web.UI.WebControls.Label
    Protected WithEvents lblAssigned_worktime As System.Web.UI.WebControls.Label
    Protected WithEvents Assigned_worktime As System.Web.UI.WebControls.Label
    Protected WithEvents lblEstimate_finishdate As System.Web.UI.WebControls.Label
    Protected WithEvents Estimate_finishdate As System.Web.UI.WebControls.Label
    Protected WithEvents lblNote2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblNoteTip As System.Web.UI.WebControls.Label
    Protected WithEvents lblNew_max_worktime As System.Web.UI.WebControls.Label
    Protected WithEvents New_max_worktime As System.Web.UI.WebControls.Label
    Protected WithEvents lblIsControl As System.Web.UI.WebControls.Label
    Protected WithEvents chkIsControl As System.Web.UI.WebControls.CheckBox
    Protected WithEvents btnCopy As System.Web.UI.WebControls.Button
    Protected WithEvents lnkTaskType As System.Web.UI.WebControls.HyperLink
    Protected WithEvents btnAddMore As System.Web.UI.WebControls.Button

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '请勿删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '使用 ASP.NET Web 窗体设计器所必需的 InitializeComponent() 调用。
        InitializeComponent()
    End Sub

#End Region

#Region "页面初始化"
    ''' <summary>
    ''' LoginCheck runs first on every request. On the first visit the page settles project, user
    ''' and return address, checks the task_tadmin permission, fills captions and dropdowns, seeds
    ''' the row list and binds it; on a postback it only restores the ids from ViewState and
    ''' re-reads the grid into the row list.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Call LoginCheck()
        If Not IsPostBack Then
            '第一次进入该页面时，初始化参数
            gUguid = getLoginInfo("gguid") & ""
            gPguid = Request.QueryString("pguid") & ""
            If gPguid = "" Then
                ' Without a pguid in the query string, the project falls back to whatever
                ' getLastPCd returns.
                gPguid = getLastPCd()
            End If
            sReturnURL = Server.HtmlDecode(getReturnUrl())
            ' A rejected address becomes blank here, so both the Close button and the post-save
            ' script fall back to window.close().
            If Not IsNavigableUrl(sReturnURL) Then
                sReturnURL = ""
            End If
            ' These three values are read back from ViewState in the postback branch below;
            ' without them every button handler would run with an empty project and user.
            ViewState("gUguid") = gUguid
            ViewState("gPguid") = gPguid
            ViewState("sReturnURL") = sReturnURL

            '用户权限判断
            Call NoPermEnd(gPguid, "task_tadmin")

            '描述方面的初始化
            lblProjectName.Text = getRes("plan_res", "ptProjName") & getRes("pub_res", "gsColonTip") & "&nbsp;&nbsp;"
            ProjectName.Text = getProjValue(gPguid, "pname")
            lblParent.Text = getRes("plan_res", "ptTASK_PARENT") & getRes("pub_res", "gsColonTip") & "&nbsp;&nbsp;"
            ' Captions with a red asterisk mark the header values that VerifyItem insists on:
            ' version, calendar, executor, checker and the add reason.
            lblVersion.Text = getRes("ptest_res", "ptVER_VALID") & getRes("pub_res", "gsColonTip") & "<font color=red>*</font>"
            lblCalendar.Text = getRes("plan_res", "ptCALTYPE") & getRes("pub_res", "gsColonTip") & "<font color=red>*</font>"
            lblMaster.Text = getRes("plan_res", "ptTASK_ACT_MAN") & getRes("pub_res", "gsColonTip") & "<font color=red>*</font>"
            lblChecker.Text = getRes("plan_res", "ptTASK_CONF_MAN") & getRes("pub_res", "gsColonTip") & "<font color=red>*</font>"

            lblPriority.Text = getRes("plan_res", "ptPriority") & getRes("pub_res", "gsColonTip") & "&nbsp;&nbsp;"
            lblSeverity.Text = getRes("plan_res", "ptSeverity") & getRes("pub_res", "gsColonTip") & "&nbsp;&nbsp;"
            lblChangeMemo.Text = getRes("plan_res", "task_addcause") & getRes("pub_res", "gsColonTip") & "<font color=red>*</font>"
            lblNoteTip.Text = getRes("pdaily_res", "ptCATE_HINTTITLE")
            lblNote.Text = getRes("plan_res", "plan_add_batch_note") & "&nbsp;&nbsp;"
            lblNote2.Text = getRes("plan_res", "plan_add_batch_note2") & "&nbsp;&nbsp;"
            lnkTaskType.Text = getRes("plan_res", "ptTASK_TYPE_Help") & "&nbsp;&nbsp;"
            lblIsControl.Text = getRes("pman_res", "pmIscontrol") & getRes("pub_res", "gsColonTip") & "&nbsp;&nbsp;"
            lblEstimate_worktime.Text = getRes("pman_res", "pmOld_confirm_effort") & getRes("pub_res", "gsColonTip") & "&nbsp;&nbsp;"
            lblAssigned_worktime.Text = getRes("pman_res", "pmWorktime") & getRes("pub_res", "gsColonTip") & "&nbsp;&nbsp;"
            lblEstimate_finishdate.Text = getRes("pman_res", "pmEstimate_finishdate_ver") & getRes("pub_res", "gsColonTip") & "&nbsp;&nbsp;"
            lblNew_max_worktime.Text = getRes("pman_res", "pmNew_max_worktime") & getRes("pub_res", "gsColonTip") & "&nbsp;&nbsp;"
            lblUnit.Text = getRes("pman_res", "plan_worktime_unit")

            '描述方面的初始化
            btnOK.Text = getRes("pub_res", "gsBTN_CONF")
            btnClose.Text = getRes("pub_res", "gsBTN_Close")
            btnAdd.Text = getRes("pdaily_res", "msADDRow")
            btnDelete.Text = getRes("pdaily_res", "msDELETESel")
            btnCopy.Text = getRes("pub_res", "gs_CopySel")
            btnAddMore.Text = getRes("pub_res", "gsBTN_SUBMIT_ADD")

            ' Column 0 gets no caption; its cell text is used as the row gguid by btnDelete_Click
            ' and fillArrayFromPageControl.
            dgTask.Columns(1).HeaderText = getRes("chkr_res", "ptSELShort")
            dgTask.Columns(2).HeaderText = getRes("pdaily_res", "ptAssignName")
            dgTask.Columns(3).HeaderText = getRes("plan_res", "ptTaskPhase")
            dgTask.Columns(4).HeaderText = getRes("plan_res", "ptTASK_TYPE")
            dgTask.Columns(5).HeaderText = getRes("plan_res", "ptTASK_WORK_MAN")
            dgTask.Columns(6).HeaderText = getRes("plan_res", "ptPlanStartDT")
            dgTask.Columns(7).HeaderText = getRes("plan_res", "ptPlanEndDT")
            dgTask.Columns(8).HeaderText = getRes("plan_res", "ptPlanDurShort")
            dgTask.Columns(9).HeaderText = getRes("plan_res", "ptTASK_STATE")
            dgTask.Columns(10).HeaderText = getRes("plan_res", "ptIfTraceShort")
            dgTask.Columns(11).HeaderText = getRes("ptest_res", "ptMEMO")

            '初始化列表中的值
            Call oCommlib.BindProjDirTaskListValue(gPguid, ddlParentTask, "", Request.QueryString("states") & "")

            ' Only valid versions of this project are listed, highest sort id first; the project
            ' id has its single quotes doubled before it goes into the SQL literal.
            Call oCommlib.BindListValueFromTable("sys_pver", "gguid", "pvname", "where isvalid='Y' and pguid='" & Replace(gPguid, "'", "''") & "' order by sortid desc ", ddlVersion, False)
            ' A sltVguid in the query string preselects that version if it is in the list.
            If (Request.QueryString("sltVguid") & "") <> "" Then
                Call oCommlib.SetListValue(Request.QueryString("sltVguid") & "", ddlVersion)
            End If
            ' Calendar, priority and severity default to CAL_DEFAULT, NORMAL and AVERAGE, the
            ' values set right after each list is bound.
            Call oCommlib.BindListValue("CALTYPE", ddlCalendar, False, "", True)
            Call oCommlib.SetListValue("CAL_DEFAULT", ddlCalendar)
            Call oCommlib.BindProjMemListValue(gPguid, ddlMasterUguid, gUguid, "", False, True)
            Call oCommlib.BindProjMemListValue(gPguid, ddlCheckUguid, gUguid, "", False, True)
            Call oCommlib.BindListValue("PRIORITY", ddlPriority, False, "", True)
            Call oCommlib.SetListValue("NORMAL", ddlPriority)
            Call oCommlib.BindListValue("SEVERITY", ddlSeverity, False, "", True)
            Call oCommlib.SetListValue("AVERAGE", ddlSeverity)

            '按钮事件声明
            btnDelete.Attributes("OnClick") = "javascript:return window.confirm('" & getRes("sysconfig_res", "msDelete_confirm") & "');"
            ' The return address passes through ScriptStringContent before being placed inside the
            ' single-quoted script literal, and return false keeps the button from posting back.
            btnClose.Attributes("OnClick") = "javascript:if('" & ScriptStringContent(sReturnURL) & "'=='')window.close(); else window.location='" & ScriptStringContent(sReturnURL) & "';return false;"

            '填充仟务数组变量
            Call fillArrayFromDataset()

            '展示数据网格中的方法 
            Call ShowDgComponent()

            ' Called directly with no sender to fill the work-time summary labels and the
            ' controlled checkbox for whichever version ended up selected.
            ddlVersion_SelectedIndexChanged(Nothing, Nothing)
        Else
            gUguid = ViewState("gUguid")
            gPguid = ViewState("gPguid")
            sReturnURL = ViewState("sReturnURL")

            ' This runs during Load, before any button Click handler, so those handlers work on
            ' the rows as the user has just edited them rather than on the last bound state.
            Call fillArrayFromPageControl()
        End If
    End Sub
#End Region

#Region "dgTask_ItemDataBound"
    'Purpose:控制数据网格中的列表框的显示
    'Input:sender,e
    'Output:None
    Private Sub dgTask_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgTask.ItemDataBound

        '初始化小标题
        Call oCommlib.DGItemCreated(e, "tdtitle")

        Select Case e.Item.ItemType
            Case ListItemType.Item, ListItemType.AlternatingItem

                ' DataItem is the bound DataRowView; the checks below read its columns by the
                ' names of the empty prm_task query.
                If Not e.Item.DataItem Is Nothing Then
                    Dim cbIsSelect As CheckBox = e.Item.FindControl("chkIsSelect")
                    Dim txtTaskName As TextBox = e.Item.FindControl("txtTaskName")
                    Dim ddlTaskPhase As DropDownList = e.Item.FindControl("ddlTaskPhase")
                    Dim ddlTaskType As DropDownList = e.Item.FindControl("ddlTaskType")
                    Dim ddlTestUguid As DropDownList = e.Item.FindControl("ddlTestUguid")
                    Dim txtStartDate As TextBox = e.Item.FindControl("txtStartDate")
                    Dim txtFinishDate As TextBox = e.Item.FindControl("txtFinishDate")
                    Dim txtPduration As TextBox = e.Item.FindControl("txtPduration")
                    Dim ddlState As DropDownList = e.Item.FindControl("ddlState")
                    Dim cbIfTrace As CheckBox = e.Item.FindControl("chkIfTrace")
                    Dim txtMemo As TextBox = e.Item.FindControl("txtMemo")

                    ' Each row's four dropdowns are filled before a stored value is picked,
                    ' because SetListValue can only pick an item that already exists; the task
                    ' type and member lists are also passed resource captions for a directory task
                    ' and for all project staff.
                    Call oCommlib.BindListValue("PROJPHASE", ddlTaskPhase, False, "", True)
                    Call oCommlib.BindListValue("pTASKTP", ddlTaskType, False, getRes("pub_res", "ptDirTask"), True)
                    Call oCommlib.BindProjMemListValue(gPguid, ddlTestUguid, gUguid, getRes("plan_res", "ptAllProjPerson"), False, True)
                    Call oCommlib.BindListValue("pTASKSTATE", ddlState, False, "", True)

                    ' Appending "" turns the DBNull fields of blank rows into empty strings, so a
                    ' new row shows empty dates and duration; both flags are stored as "Y" or "N".
                    If e.Item.DataItem("isselect") & "" = "Y" Then
                        cbIsSelect.Checked = True
                    Else
                        cbIsSelect.Checked = False
                    End If
                    txtTaskName.Text = e.Item.DataItem("name") & ""
                    Call oCommlib.SetListValue(e.Item.DataItem("taskphase") & "", ddlTaskPhase)
                    Call oCommlib.SetListValue(e.Item.DataItem("tasktp") & "", ddlTaskType)
                    Call oCommlib.SetListValue(e.Item.DataItem("testuguid") & "", ddlTestUguid)
                    txtStartDate.Text = e.Item.DataItem("pstartdate") & ""
                    txtFinishDate.Text = e.Item.DataItem("pfinishdate") & ""
                    txtPduration.Text = e.Item.DataItem("pduration") & ""
                    Call oCommlib.SetListValue(e.Item.DataItem("state") & "", ddlState)
                    If e.Item.DataItem("iftrace") & "" = "Y" Then
                        cbIfTrace.Checked = True
                    Else
                        cbIfTrace.Checked = False
                    End If
                    txtMemo.Text = e.Item.DataItem("taskmemo") & ""
                End If

        End Select
    End Sub
#End Region

#Region "初始化datagrid成员"
    'Purpose:初始化datagrid成员
    'Input: None
    'Output:None
    Private Sub ShowDgComponent()

        Dim aryRowData As New ArrayList()
        Dim aryTotalData As New ArrayList()

        Dim sSQL As String
        Dim oDs As DataSet
        Dim i As Long
        ' The 1<>1 condition returns no rows; the query is only used for its twelve-column schema,
        ' into which the ViewState rows are added by position through ToArray.
        sSQL = "select gguid,'N' as isselect,name,taskphase,tasktp,testuguid,pstartdate,pfinishdate,pduration,state,iftrace,taskmemo from prm_task where 1<>1"
        oDs = oCommlib.GetDataSetFromSQL(sSQL)

        If Not ViewState("prm_task") Is Nothing Then
            aryTotalData = ViewState("prm_task")
            For i = 0 To aryTotalData.Count - 1
                aryRowData = aryTotalData(i)
                ' Nothing entries are skipped rather than added as empty grid rows.
                If Not aryRowData Is Nothing Then
                    oDs.Tables(0).Rows.Add(aryRowData.ToArray)
                End If
            Next
        End If

        ' Binding raises dgTask_ItemDataBound once per row, which fills that row's controls.
        dgTask.DataSource = oDs.Tables(0).DefaultView
        dgTask.DataBind()
    End Sub
#End Region

#Region "btnDelete_Click"
    'Purpose:删除选中的数据
    'Input: None
    'Output:None
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        Dim tempArray, aryTotalData As New ArrayList
        Dim i, j As Long
        Dim oItem As DataGridItem
        Dim ifExists As String = ""
        Dim tmpID As Long = -1

        aryTotalData = New ArrayList
        tempArray = New ArrayList
        tmpID = -1

        If Not ViewState("prm_task") Is Nothing Then
            aryTotalData = ViewState("prm_task")
        End If

        ' Rows are matched by gguid (cell 0 text against item 0) rather than by position, because
        ' each RemoveAt shifts the later indexes; with positional indexes the second checked row
        ' would remove the wrong entry.
        For Each oItem In dgTask.Items
            If DirectCast(oItem.FindControl("chkIsSelect"), System.Web.UI.WebControls.CheckBox).Checked Then
                If Not aryTotalData Is Nothing Then
                    tmpID = -1
                    For j = 0 To aryTotalData.Count - 1
                        tempArray = aryTotalData(j)
                        If Not tempArray Is Nothing Then
                            If tempArray(0) & "" = CType(oItem, TableRow).Cells(0).Text Then
                                tmpID = j
                                Exit For
                            End If
                        End If
                    Next

                    ' A checked row with no matching gguid leaves the list unchanged.
                    If tmpID > -1 Then
                        aryTotalData.RemoveAt(tmpID)
                    End If
                End If
            End If
        Next

        '将修改过的新数据放入viewstate
        ViewState("prm_task") = aryTotalData

        '更新数据网格
        Call ShowDgComponent()
    End Sub
#End Region

#Region "从数据库中取数据放入变量"
    'Purpose:从数据库中取数据放入变量
    'Input: None
    'Output:None
    Private Sub fillArrayFromDataset()
        Dim aryRowData As New ArrayList()
        Dim aryTotalData As New ArrayList
        Dim i As Long
        Dim tmpString As String = ""

        ' Seeds ten blank rows, each with a fresh GetGGUID id, unselected, empty name and phase,
        ' task type workcate__DEV, the current user as worker, DBNull dates and duration, state P,
        ' trace Y and an empty memo; the result replaces whatever list was in ViewState.
        For i = 0 To 9
            aryRowData.Add(GetGGUID)
            aryRowData.Add("N")
            aryRowData.Add("")
            aryRowData.Add("")
            aryRowData.Add("workcate__DEV")
            aryRowData.Add(gUguid)
            aryRowData.Add(DBNull.Value)
            aryRowData.Add(DBNull.Value)
            aryRowData.Add(DBNull.Value)
            aryRowData.Add("P")
            aryRowData.Add("Y")
            aryRowData.Add("")
            ' Clone comes before Clear: the same row list is reused on each pass, so adding it
            ' without cloning would leave all ten entries pointing at one list that Clear empties.
            aryTotalData.Add(aryRowData.Clone)
            aryRowData.Clear()
        Next
        ViewState("prm_task") = aryTotalData
    End Sub
#End Region

#Region "将数据存入数据库"
    '存入数据库 
    '=================
    'Purpose:将数据存入数据库 
    'Input: None
    'Output:None
    '=================
    Private Sub SaveToDatabase(ByVal bCloseWindow As Boolean)
        Dim tempArray, aryTotalData As New ArrayList
        Dim i As Long
        Dim MaxPduration As Long = 0
        Dim currenttotalpduration As Long = 0
        Dim res As String = ""
        Dim bHasDetailTask As Boolean = False
        Dim sStartdate As String
        Dim sFinishdate As String
        Dim sTaskGguid As String
        Dim errFinishDate As String = ""

        Dim sSQL As String = "select gguid,'N' as isselect,name,taskphase,tasktp,testuguid,pstartdate,pfinishdate,pduration,state,iftrace,taskmemo from prm_task where 1<>1"
        Dim rsTemp As DataSet = oCommlib.GetDataSetFromSQL(sSQL)
        Dim mi_New_Max_Worktime As Object                    '新最大任务工时
        Dim m_ProjWD As Object                    '设置的工作日
        Dim kyWorkTime As Object
        Dim sNewProjFinishDate As Object
        Dim mbIscontrol As Object   '是否受控
        Dim m_Old_confirm_effort As Object

        ' The version's control settings come back through the output arguments: the fifth is the
        ' controlled flag ("Y" turns on the work-time checks), the sixth is the per-task maximum
        ' passed to VerifyItem, and the last is the available time that the batch total is checked
        ' against.
        Call GetWarningAndError(gPguid, "", ddlVersion.SelectedValue, "", mbIscontrol, mi_New_Max_Worktime, sNewProjFinishDate, m_ProjWD, m_Old_confirm_effort, kyWorkTime)
        ' Starts at 0 and, through VerifyItem's ByRef total_Pduration, collects the summed
        ' durations of controlled rows.
        Dim sCheckFinishDate As Object = 0

        ' Check前面的数据是否正确 
        If dgTask.Items.Count > 0 Then
            ' Rows are checked in grid order, and the first error leaves this method before any
            ' task is created, so nothing is written while any named row fails.
            For i = 0 To dgTask.Items.Count - 1
                Call VerifyItem(dgTask.Items(i), sInputErrCtl, sInputErrMsg, mbIscontrol, mi_New_Max_Worktime, sCheckFinishDate, m_ProjWD, bHasDetailTask)
                If Trim(sInputErrMsg) <> "" Then
                    Exit Sub
                End If
            Next
        End If

        ' Example: in a controlled version, rows with durations 8 and 6 and an available time of
        ' 12 give a total of 14, which is over 12, so the batch is refused with Error_Pduration.
        If bHasDetailTask And CStr(mbIscontrol & "") = "Y" Then
            If sCheckFinishDate > kyWorkTime Then
                sInputErrMsg = getRes("plan_res", "Error_Pduration")                 '设置的工时超过可用工时点
                Exit Sub
            End If
        End If

        ' Saving reads the ViewState list, not the controls; the two agree because Page_Load
        ' rebuilt the list from the grid on this postback.
        If Not ViewState("prm_task") Is Nothing Then
            aryTotalData = ViewState("prm_task")
            For i = 0 To aryTotalData.Count - 1
                tempArray = aryTotalData(i)
                '当任务名称为空时，不插入此条数据
                If Not tempArray Is Nothing Then
                    ' Rows with a blank name are skipped, as in VerifyItem; MaxPduration counts
                    ' the named rows, not durations, and zero of them means nothing was entered.
                    If Trim(tempArray(2)) <> "" Then
                        MaxPduration = MaxPduration + 1

                        ' Same year completion as VerifyItem: an entry such as 3-15 or 3/15 is
                        ' tried with the current year and a dash or slash in front, and anything
                        ' that still does not parse is used as typed.
                        If IsDate(Year(Now) & "-" & tempArray(6)) Then
                            sStartdate = Year(Now) & "-" & tempArray(6)
                        ElseIf IsDate(Year(Now) & "/" & tempArray(6)) Then
                            sStartdate = Year(Now) & "/" & tempArray(6)
                        Else
                            sStartdate = tempArray(6)
                        End If

                        If IsDate(Year(Now) & "-" & tempArray(7)) Then
                            sFinishdate = Year(Now) & "-" & tempArray(7)
                        ElseIf IsDate(Year(Now) & "/" & tempArray(7)) Then
                            sFinishdate = Year(Now) & "/" & tempArray(7)
                        Else
                            sFinishdate = tempArray(7)
                        End If

                        ' Once both dates parse, each is cut to its date part with .Date and
                        ' stored back as a string for addTask; a row whose dates still do not
                        ' parse is passed over without an error.
                        If IsDate(sStartdate) And IsDate(sFinishdate) Then
                            Dim dStartDate As Date = CDate(sStartdate)
                            sStartdate = dStartDate.Date
                            dStartDate = CDate(sFinishdate)
                            sFinishdate = dStartDate.Date
                            ' The same start and finish strings fill two parameter pairs of
                            ' addTask. The header dropdowns supply parent, version, executor,
                            ' checker, calendar, priority and severity; the row supplies name,
                            ' phase, worker, duration, trace, memo, type and state.
                            sTaskGguid = objTask.addTask(gPguid, ddlParentTask.SelectedValue, "son", ddlVersion.SelectedValue, tempArray(2), tempArray(3), ddlMasterUguid.SelectedValue, tempArray(5), ddlCheckUguid.SelectedValue, tempArray(8), ddlCalendar.SelectedValue, sStartdate, sFinishdate, tempArray(10), tempArray(11), tempArray(4), sStartdate, sFinishdate, tempArray(9), gUguid, "0", ddlPriority.SelectedValue, ddlSeverity.SelectedValue)
                        End If
                    End If
                End If
            Next

            If MaxPduration > 0 Then
                ' True comes from btnOK and sets the close-or-return script; False comes from
                ' btnAddMore and keeps the user on the page.
                If bCloseWindow Then
                    sOnLoadScritp = "if('" & ScriptStringContent(sReturnURL) & "'=='')window.close(); else window.location='" & ScriptStringContent(sReturnURL) & "';return false;"
                Else
                    ' Staying on the page: the parent list is rebound while the current parent
                    ' choice is carried over through tmpDir, and the grid is reset to ten fresh
                    ' blank rows.
                    Dim tmpDir As String = ddlParentTask.SelectedValue
                    ddlParentTask.Items.Clear()
                    Call oCommlib.BindProjDirTaskListValue(gPguid, ddlParentTask, "", Request.QueryString("states") & "")
                    Call oCommlib.SetListValue(tmpDir, ddlParentTask)
                    Call fillArrayFromDataset()
                    Call ShowDgComponent()
                End If
            Else
                ' No row had a name, so no task was created.
                sInputErrMsg = getRes("plan_res", "error_plan_num_0")
            End If
        End If
    End Sub
#End Region

#Region "VerifyItem"
    'Purpose:Verify item data
    'Input:item,return error control's uniqueID, return error message
    'Output:None
    Private Sub VerifyItem(ByVal item As DataGridItem, ByRef sControlID As String, _
          ByRef sMsg As String, ByVal IsControl As String, ByVal Max_Worktime As Long, ByRef total_Pduration As Long, _
          ByVal errFinishDate As String, ByRef bHasDetailTask As Boolean)

        ' Outputs are cleared first, so a row that passes, or has a blank name, reports no error;
        ' the caller stops at the first non-empty sMsg.
        sControlID = ""
        sMsg = ""
        Dim cbIsSelect As CheckBox = item.FindControl("chkIsSelect")
        Dim txtTaskName As TextBox = item.FindControl("txtTaskName")
        Dim ddlTaskPhase As DropDownList = item.FindControl("ddlTaskPhase")
        Dim ddlTaskType As DropDownList = item.FindControl("ddlTaskType")
        Dim txtStartDate As TextBox = item.FindControl("txtStartDate")
        Dim txtFinishDate As TextBox = item.FindControl("txtFinishDate")
        Dim txtPduration As TextBox = item.FindControl("txtPduration")
        Dim sFinishDt As String
        Dim sStartDt As String
        Dim ddlState As DropDownList = item.FindControl("ddlState")

        ' A start date typed as month-day is completed with the current year joined by a dash,
        ' then by a slash; if neither form parses, the text is checked as typed.
        If IsDate(Year(Now) & "-" & txtStartDate.Text) Then
            sStartDt = Year(Now) & "-" & txtStartDate.Text
        ElseIf IsDate(Year(Now) & "/" & txtStartDate.Text) Then
            sStartDt = Year(Now) & "/" & txtStartDate.Text
        Else
            sStartDt = txtStartDate.Text
        End If

        If IsDate(Year(Now) & "-" & txtFinishDate.Text) Then
            sFinishDt = Year(Now) & "-" & txtFinishDate.Text
        ElseIf IsDate(Year(Now) & "/" & txtFinishDate.Text) Then
            sFinishDt = Year(Now) & "/" & txtFinishDate.Text
        Else
            sFinishDt = txtFinishDate.Text
        End If

        ' A row without a name is ignored, so the header checks below only apply when at least one
        ' row is filled in; an all-blank grid passes here and SaveToDatabase refuses it later.
        If Trim(txtTaskName.Text) = "" Then
            Exit Sub
        End If

        ' Header values are checked once per named row, and the failing control id is the
        ' dropdown's or textbox's own ID.
        If ddlVersion.SelectedValue = "" Then
            sMsg = getRes("plan_res", "select_version")
            sControlID = ddlVersion.ID
            Exit Sub
        End If
        If ddlCalendar.SelectedValue = "" Then
            sMsg = getRes("plan_res", "ptMsg_Assign_Caltype")
            sControlID = ddlCalendar.ID
            Exit Sub
        End If
        If ddlMasterUguid.SelectedValue = "" Then
            sMsg = getRes("plan_res", "ptMsg_Assign_Master")
            sControlID = ddlMasterUguid.ID
            Exit Sub
        End If
        If ddlCheckUguid.SelectedValue = "" Then
            sMsg = getRes("plan_res", "ptMsg_Assign_Confimer")
            sControlID = ddlCheckUguid.ID
            Exit Sub
        End If

        If Trim(txtAddMemo.Text) = "" Then
            sMsg = getRes("plan_res", "task_addcause") & "\n" & getRes("pman_res", "msg_nonull")
            sControlID = txtAddMemo.ID
            Exit Sub
        End If

        ' Row checks build the client id of the failing control from the grid id, "__ctl",
        ' ItemIndex + 2 and the control id. + binds tighter than &, so the first row (ItemIndex 0)
        ' gives dgTask__ctl2_txtTaskName.
        If Len(txtTaskName.Text) > 50 Then
            sMsg = getRes("pub_res", "gsMSG_SORRY") & getRes("pub_res", "gsMSG_TOOLONG")
            sControlID = dgTask.ID & "__ctl" & item.ItemIndex + 2 & "_" & txtTaskName.ID
            Exit Sub
        ElseIf Not IsDate(sStartDt) Then
            sMsg = "[" & getRes("plan_res", "ptPlanStartDT") & "]\n" & getRes("personal_res", "msPERSONAL_ALERT_INVALIDDATE")
            sControlID = dgTask.ID & "__ctl" & item.ItemIndex + 2 & "_" & txtStartDate.ID
            Exit Sub
        ElseIf Not IsDate(sFinishDt) Then
            sMsg = "[" & getRes("plan_res", "ptPlanEndDT") & "]\n" & getRes("personal_res", "msPERSONAL_ALERT_INVALIDDATE")
            sControlID = dgTask.ID & "__ctl" & item.ItemIndex + 2 & "_" & txtFinishDate.ID
            Exit Sub
        ElseIf DateDiff("d", CDate(sStartDt), CDate(sFinishDt)) < 0 Then
            sMsg = getRes("pub_res", "ptMsgDateErr")
            sControlID = dgTask.ID & "__ctl" & item.ItemIndex + 2 & "_" & txtStartDate.ID
            Exit Sub
        ElseIf Not IsNumeric(txtPduration.Text) Then
            sMsg = "[" & getRes("plan_res", "ptPlanDur") & "]\n" & getRes("plan_res", "ptNumber")
            sControlID = dgTask.ID & "__ctl" & item.ItemIndex + 2 & "_" & txtPduration.ID
            Exit Sub
        ElseIf CDbl(txtPduration.Text) < 0 Then
            sMsg = getRes("plan_res", "error_pduration_lt_0")
            sControlID = dgTask.ID & "__ctl" & item.ItemIndex + 2 & "_" & txtPduration.ID
            Exit Sub
        ElseIf CDbl(txtPduration.Text) > 1000000 Then
            sMsg = getRes("pub_res", "gsMSG_INPUTERROR") & "(<=1000000)"
            sControlID = dgTask.ID & "__ctl" & item.ItemIndex + 2 & "_" & txtPduration.ID
            Exit Sub
        ElseIf ddlTaskPhase.SelectedValue = "" Then
            sMsg = getRes("plan_res", "select_taskphase")
            sControlID = dgTask.ID & "__ctl" & item.ItemIndex + 2 & "_" & ddlTaskPhase.ID
            Exit Sub
        Else
            ' Work-time limits apply only in a controlled version and only to rows with a task
            ' type chosen; such a row marks the batch as holding detail tasks for the total check
            ' in SaveToDatabase.
            If IsControl & "" = "Y" And Not ddlTaskType.SelectedValue = "" Then
                bHasDetailTask = True   '表示有详细任务存在
                ' A maximum of 0 turns off the per-task limit, and the limit only applies to rows
                ' in state P; for example, a maximum of 40 refuses a P row of 41 but accepts one
                ' of 40.
                If Not (Max_Worktime & "" = "0") And ddlState.SelectedValue = "P" Then
                    If CDbl(txtPduration.Text) > Max_Worktime Then
                        sMsg = getRes("plan_res", "error_max_worktime") & "(" & Max_Worktime & ")"
                        sControlID = dgTask.ID & "__ctl" & item.ItemIndex + 2 & "_" & txtPduration.ID
                        Exit Sub
                    End If
                End If
                ' The Double sum is stored back into the ByRef Long, so it is rounded to a whole
                ' number on each step; 2.5 added to 0 is kept as 2.
                total_Pduration = total_Pduration + CDbl(txtPduration.Text)
                ' The finish date may not fall after errFinishDate; the same day passes.
                If DateDiff("d", CDate(errFinishDate), CDate(sFinishDt)) > 0 Then
                    sMsg = getRes("plan_res", "error_finishdate")
                    sControlID = dgTask.ID & "__ctl" & item.ItemIndex + 2 & "_" & txtFinishDate.ID
                    Exit Sub
                End If
            End If
        End If
    End Sub
#End Region

#Region "btnAdd_OnClick"
    'Purpose:新增加空记录
    Protected Sub btnAdd_OnClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Dim aryRowData As New ArrayList()
        Dim aryTotalData As New ArrayList()
        Dim rsTemp As Object
        Dim sSQL As String
        Dim i As Object
        Dim j As Object

        sSQL = "select gguid,'N' as isselect,name,taskphase,tasktp,testuguid,pstartdate,pfinishdate,pduration,state,iftrace,taskmemo from prm_task where 1<>1"
        rsTemp = oCommlib.GetDataSetFromSQL(sSQL)

        ' Appends two blank rows with the same defaults as fillArrayFromDataset to the current
        ' list, then rebinds directly with the same row-to-table copy that ShowDgComponent uses.
        If Not ViewState("prm_task") Is Nothing Then
            aryTotalData = ViewState("prm_task")
        End If
        ' Clear at the top of each pass plus Clone on each add keeps the two rows independent;
        ' each gets its own GetGGUID id, so delete and copy can tell them apart.
        For i = 0 To 1
            aryRowData.Clear()
            aryRowData.Add(GetGGUID)
            aryRowData.Add("N")
            aryRowData.Add("")
            aryRowData.Add("")
            aryRowData.Add("workcate__DEV")
            aryRowData.Add(gUguid)
            aryRowData.Add(DBNull.Value)
            aryRowData.Add(DBNull.Value)
            aryRowData.Add(DBNull.Value)
            aryRowData.Add("P")
            aryRowData.Add("Y")
            aryRowData.Add("")
            aryTotalData.Add(aryRowData.Clone)
        Next

        ViewState("prm_task") = aryTotalData

        ' Rows are added to the empty schema by position, so their item order must match the
        ' query's column list.
        For j = 0 To aryTotalData.Count - 1
            aryRowData = aryTotalData(j)
            If Not aryRowData Is Nothing Then
                rsTemp.Tables(0).Rows.Add(aryRowData.ToArray())
            End If
        Next

        dgTask.DataSource = rsTemp.Tables(0).DefaultView
        dgTask.DataBind()
    End Sub
#End Region

#Region "填充数组变量"
    'Purpose:从页面控件中填充数组变量
    '=================
    'Input:None
    'Output:None
    '=================
    Private Sub fillArrayFromPageControl()
        Dim aryRowData As New ArrayList()
        Dim aryTotalData As New ArrayList

        ' With no grid items the list becomes empty rather than keeping its old contents.
        If dgTask.Items.Count > 0 Then
            Dim cbIsSelect As CheckBox
            Dim txtTaskName As TextBox
            Dim ddlTaskPhase As DropDownList
            Dim ddlTaskType As DropDownList
            Dim ddlTestUguid As DropDownList
            Dim txtStartDate As TextBox
            Dim txtFinishDate As TextBox
            Dim txtPduration As TextBox
            Dim ddlState As DropDownList
            Dim cbIfTrace As CheckBox
            Dim txtMemo As TextBox
            Dim i As Long

            For i = 0 To dgTask.Items.Count - 1
                cbIsSelect = dgTask.Items(i).FindControl("chkIsSelect")
                txtTaskName = dgTask.Items(i).FindControl("txtTaskName")
                ddlTaskPhase = dgTask.Items(i).FindControl("ddlTaskPhase")
                ddlTaskType = dgTask.Items(i).FindControl("ddlTaskType")
                ddlTestUguid = dgTask.Items(i).FindControl("ddlTestUguid")
                txtStartDate = dgTask.Items(i).FindControl("txtStartDate")
                txtFinishDate = dgTask.Items(i).FindControl("txtFinishDate")
                txtPduration = dgTask.Items(i).FindControl("txtPduration")
                ddlState = dgTask.Items(i).FindControl("ddlState")
                cbIfTrace = dgTask.Items(i).FindControl("chkIfTrace")
                txtMemo = dgTask.Items(i).FindControl("txtMemo")

                ' The order of these Add calls must match the query columns: gguid, isselect,
                ' name, taskphase, tasktp, testuguid, pstartdate, pfinishdate, pduration, state,
                ' iftrace, taskmemo.
                aryRowData.Add(dgTask.Items(i).Cells(0).Text.ToString)

                If cbIsSelect.Checked Then
                    aryRowData.Add("Y")
                Else
                    aryRowData.Add("N")
                End If
                aryRowData.Add(txtTaskName.Text)
                aryRowData.Add(ddlTaskPhase.SelectedValue)
                aryRowData.Add(ddlTaskType.SelectedValue)
                aryRowData.Add(ddlTestUguid.SelectedValue)
                ' Dates and duration are kept as typed text rather than DBNull, so the later year
                ' completion and numeric checks work on the raw input.
                aryRowData.Add(txtStartDate.Text)
                aryRowData.Add(txtFinishDate.Text)
                aryRowData.Add(txtPduration.Text)
                aryRowData.Add(ddlState.SelectedValue)
                If cbIfTrace.Checked Then
                    aryRowData.Add("Y")
                Else
                    aryRowData.Add("N")
                End If
                aryRowData.Add(txtMemo.Text)
                aryTotalData.Add(aryRowData.Clone)
                aryRowData.Clear()
            Next
        End If

        ViewState("prm_task") = aryTotalData
    End Sub
#End Region

#Region "btnOK_Click"
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        ' Passing True makes a successful save close the window or go to the return address.
        Call SaveToDatabase(True)

    End Sub
#End Region

#Region "ddlVersion_SelectedIndexChanged"
    '"Purpose:版本号改变的方法
    '=================
    'Input:sender,e
    'Output:None
    '=================
    Private Sub ddlVersion_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlVersion.SelectedIndexChanged

        Dim oNode As Collections.Specialized.NameValueCollection = New Collections.Specialized.NameValueCollection
        Dim total_Pduration As Double
        Dim From_Finishdate, To_Finishdate As Object
        Dim From_worktime As Double
        Dim mNew_Worktime As Double
        Dim sTmpNewFinishDate As Object
        Dim sDefaultPhase As Object
        Dim kyWorkTime As Double

        ' Fills the summary labels from GetWarningAndError. Its return value is shown as assigned
        ' work, and the estimate adds From_worktime to it; for example, 12 returned and a
        ' From_worktime of 8 show 20 as the estimate and 12 as assigned.
        If CStr(ddlVersion.SelectedValue & "") <> "" Then
            total_Pduration = GetWarningAndError(gPguid, "", ddlVersion.SelectedValue, "", sDefaultPhase, kyWorkTime, To_Finishdate, From_Finishdate, From_worktime, mNew_Worktime)
            Estimate_worktime.Text = total_Pduration + From_worktime
            Assigned_worktime.Text = total_Pduration
            Estimate_finishdate.Text = To_Finishdate
            ' Available time is shown rounded to two decimals.
            New_max_worktime.Text = Math.Round(kyWorkTime, 2)
            ' A fifth output of "Y" ticks the controlled checkbox; any other value clears it.
            If sDefaultPhase & "" = "Y" Then
                chkIsControl.Checked = True
            Else
                chkIsControl.Checked = False
            End If
        Else
            ' With no version the labels are cleared, but the checkbox keeps its state.
            Estimate_worktime.Text = ""
            Assigned_worktime.Text = ""
            Estimate_finishdate.Text = ""
            New_max_worktime.Text = ""
        End If 

    End Sub
#End Region

#Region "btnCopy_Click"
    Private Sub btnCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy.Click

        Dim tempArray, aryTotalData, aryData, aryNewData As New ArrayList
        Dim i, j As Long
        Dim oItem As DataGridItem
        Dim ifExists As String = ""
        Dim tmpID As Long = -1
        Dim nID As Long = -1

        aryTotalData = New ArrayList
        tempArray = New ArrayList
        aryData = New ArrayList
        aryNewData = New ArrayList
        tmpID = -1
        nID = -1

        If Not ViewState("prm_task") Is Nothing Then
            aryTotalData = ViewState("prm_task")
        End If

        If Not aryTotalData Is Nothing Then
            ' Reads the isselect flags that Page_Load just took from the checkboxes. The first row
            ' with an empty name becomes the insertion point, and every selected row is cloned
            ' with a fresh gguid.
            For i = 0 To aryTotalData.Count - 1
                tempArray = aryTotalData(i)
                If Not tempArray Is Nothing Then
                    If tempArray(2) & "" = "" And nID = -1 Then
                        nID = i
                    End If

                    If tempArray(1) & "" = "Y" Then
                        aryNewData = tempArray.Clone

                        '重新设置ID值
                        aryNewData(0) = GetGGUID()
                        ' The copy starts unchecked while the original keeps its tick, so pressing
                        ' Copy again copies only the originals.
                        aryNewData(1) = "N"

                        '将数据放入Vi
                        aryData.Add(aryNewData.Clone)
                    End If
                End If
            Next

            ' Without a blank row the copies go before the last row, so A (selected), B gives A,
            ' A', B; an empty list leaves nID at -1, which becomes 0.
            If nID = -1 Then
                nID = aryTotalData.Count - 1
            End If
            If nID = -1 Then
                nID = 0
            End If

            For i = 0 To aryData.Count - 1
                aryNewData = aryData(i)
                If Not aryNewData Is Nothing Then
                    ' Each copy is inserted at nID and nID then moves on, so copies keep their
                    ' original order ahead of the first blank row; for example, A (selected), B,
                    ' blank, blank gives A, B, A', blank, blank.
                    aryTotalData.Insert(nID, aryNewData.Clone)
                    nID = nID + 1
                End If
            Next

            '将修改过的新数据放入viewstate
            ViewState("prm_task") = aryTotalData

            '更新数据网格
            Call ShowDgComponent()
        End If
    End Sub
#End Region

#Region "ddlParentTask_SelectedIndexChanged"
    'Purpose:ParentTask下拉列表改变时，改变列表中的值导至与其相同
    'Input:sender,e
    'Output:none
    Private Sub ddlParentTask_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlParentTask.SelectedIndexChanged
        Dim arrParentTask As Object
        Dim tmpParentVguid As String = ""
        Dim tmpCalType As String = ""
        Dim tmpMasterUguid As String = ""
        Dim tmpCheckUguid As String = ""
        Dim tmpPriority As String = ""
        Dim tmpSeverity As String = ""

        tmpParentVguid = ""
        tmpCalType = ""
        tmpMasterUguid = ""
        tmpCheckUguid = ""
        tmpPriority = ""
        tmpSeverity = ""

        ' The parent task's settings are read by position, as used below: 8 version, 9 executor,
        ' 11 checker, 12 calendar, 23 priority, 24 severity.
        arrParentTask = getTaskArray2(gPguid, ddlParentTask.SelectedValue)
        ' If the lookup returns no array, the header is left unchanged.
        If IsArray(arrParentTask) Then
            tmpParentVguid = arrParentTask(8) & ""
            tmpCalType = arrParentTask(12) & ""
            tmpMasterUguid = arrParentTask(9) & ""
            tmpCheckUguid = arrParentTask(11) & ""
            tmpPriority = arrParentTask(23) & ""
            tmpSeverity = arrParentTask(24) & ""

            ' Only non-empty values that differ from the current choice are applied; a version
            ' change also reruns the version handler so the work-time labels follow it.
            If Not tmpParentVguid = "" Then
                If Not tmpParentVguid = ddlVersion.SelectedValue Then
                    Call oCommlib.SetListValue(tmpParentVguid, ddlVersion)
                    Call ddlVersion_SelectedIndexChanged(Nothing, Nothing)
                End If
            End If

            If Not tmpCalType = "" Then
                If Not tmpCalType = ddlCalendar.SelectedValue Then
                    Call oCommlib.SetListValue(tmpCalType, ddlCalendar)
                End If
            End If
            If Not tmpMasterUguid = "" Then
                If Not tmpMasterUguid = ddlMasterUguid.SelectedValue Then
                    Call oCommlib.SetListValue(tmpMasterUguid, ddlMasterUguid)
                End If
            End If

            If Not tmpCheckUguid = "" Then
                If Not tmpCheckUguid = ddlCheckUguid.SelectedValue Then
                    Call oCommlib.SetListValue(tmpCheckUguid, ddlCheckUguid)
                End If
            End If
            If Not tmpPriority = "" Then
                If Not tmpPriority = ddlPriority.SelectedValue Then
                    Call oCommlib.SetListValue(tmpPriority, ddlPriority)
                End If
            End If
            If Not tmpSeverity = "" Then
                If Not tmpSeverity = ddlSeverity.SelectedValue Then
                    Call oCommlib.SetListValue(tmpSeverity, ddlSeverity)
                End If
            End If
        End If
    End Sub
#End Region

    Private Sub btnAddMore_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddMore.Click
        ' Saves without closing, which resets the grid on success, then recomputes the version
        ' labels after the save.
        Call SaveToDatabase(False)
        ddlVersion_SelectedIndexChanged(Nothing, e)
    End Sub

    'Purpose:判断返回地址是否为相对地址或 http/https 地址
    Private Function IsNavigableUrl(ByVal sUrl As String) As Boolean
        ' An empty address counts as acceptable; callers treat it as "close the window".
        If sUrl Is Nothing OrElse sUrl = "" Then
            Return True
        End If
        Dim iColon As Integer = sUrl.IndexOf(":")
        ' No colon at all means a relative address such as list.aspx, which is accepted.
        If iColon < 0 Then
            Return True
        End If
        Dim iDelim As Integer = sUrl.IndexOfAny(New Char() {"/"c, "?"c, "#"c})
        ' A slash, question mark or hash before the first colon puts the colon inside a path or
        ' query, so the address is relative; for example, list.aspx?t=a:b is accepted.
        If iDelim >= 0 AndAlso iDelim < iColon Then
            Return True
        End If
        Dim sScheme As String = sUrl.Substring(0, iColon).ToLower()
        Return sScheme = "http" OrElse sScheme = "https"
    End Function

    'Purpose:将文本转换为可放入 JavaScript 单引号字符串中的内容
    Private Function ScriptStringContent(ByVal sText As String) As String
        If sText Is Nothing Then
            Return ""
        End If
        Dim sb As New System.Text.StringBuilder
        Dim c As Char
        For Each c In sText
            ' Char.IsLetterOrDigit also accepts non-ASCII letters and digits, and those are copied
            ' without escaping.
            If Char.IsLetterOrDigit(c) OrElse "/.-_?=&:%#~+,;@!*()$".IndexOf(c) >= 0 Then
                sb.Append(c)
            Else
                sb.Append("\u")
                sb.Append(AscW(c).ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function
End Class
