' A progress page that checks login and permissions on load, reads the person, project, version,
' date-range and layout filters from the query string, and loads localized labels into page
' fields. When the date filter is on, no project is chosen and a single person is selected, it
' appends a line to strHtml that compares the person's approved logged hours in the range with
' planned hours. getstrUserList builds the comma-wrapped id list that IsValidProject matches
' project admins and members against. IfHasDataToShow combines per-project access rules with
' IsValidProject to decide whether anything can be listed. IsValidProject reads sAllUProjects, so
' Page_Load must run before it.
#Region "Namespaces"
Imports System.Web.UI
Imports seldenix.common
Imports System.Text
Imports System.Web
#End Region

Partial Public Class progressbar
    Inherits System.Web.UI.Page
#Region "  Variable Declare"
    Protected objList As Object = New common.GridPage

    ''' <summary>
    ''' Late-bound fields that Page_Load fills from the query string or resources; because they are
    ''' Protected, the page's markup can also reach them.
    ''' </summary>
    Protected mPguid, msactiontype, msshowpreview, mstaskstates, viewcolnum, aValueList, avalue, iTrCount, iTask, dStartDate, dEndDate, strProgressTable, strProgressBar, iClientWidth, sGuidListString, strPguidTemp, strValidProjects As Object
    Protected iTR_HEIGHT As Object = 24
    Protected scSUB_CELL_MIN_WIDTH As Object = 45
    Protected scMONTH As Object = 10
    Protected scYEAR As Object = 100
    Protected scDIVIDE_WIDTH As Object = 10
    Protected strSQL, strWhere, strOrderBy, mlngTotalRds, objRst As Object
    Protected sSelectedVGuid As String = ""
    Protected oEdit As New EditPage
    Protected sStateSql, iStateSql, tlevel, gguid, tasktp, name, state, masteruguid, testuguid, vguid, sVersion, worktime, ptaskoverload, checkuguid, caltype, task_startdate, task_finishdate As Object
    Protected pduration, pdurationfmt, progress, iftrace, taskmemo As Object
    Protected strUguid, strStartDate, strFinishDate, chkDate, chkAllPerson As Object
    Protected strUserList, arrProject, issubmit, sAllUProjects As Object
    Protected gsColonTip, msTASK_STATE, ptDirTask, ptPlanDur, msWork_WorkTime, ptHOUR, ptMONTHRPT_TIME, ptTASK_LIST_WORK_MAN As Object
    Protected ptTASK_LIST_CONF_MAN, ptTaskProgress As Object
    ''' <summary>
    ''' Page_Load appends only the work-time summary line here.
    ''' </summary>
    Public strHtml As New StringBuilder

    ''' <summary>
    ''' Logged hours, per-unit load and planned hours feed only the summary, where lOverLoad is
    ''' multiplied by iSpanDate.
    ''' </summary>
    Protected lCostTime, lOverLoad, iPlanWorkTime As Double
    Protected iSpanDate As Integer
#End Region
#Region "  Windows Form Designer generated code "
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: The Web Form Designer requires this method call
        InitializeComponent()
    End Sub
#End Region
    ''' <summary>
    ''' Order matters: the header and login check run before login info is read, and PermEnd runs
    ''' before any query parameter is taken.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call utils.WriteAspHeader()
        Call utils.LoginCheck()
        Server.ScriptTimeout = 600
        'Put user code to initialize the page here
        iTask = 0
        strProgressTable = ""
        strProgressBar = ""
        sGuidListString = ""

        gsColonTip = getRes("pub_res", "gsColonTip")
        msTASK_STATE = getRes("pdaily_res", "msTASK_STATE")
        ptDirTask = getRes("pub_res", "ptDirTask")
        ptPlanDur = getRes("plan_res", "ptPlanDur")
        msWork_WorkTime = getRes("pman_res", "msWork_WorkTime")

        ptHOUR = getRes("plan_res", "ptHOUR")
        ptMONTHRPT_TIME = getRes("pdaily_res", "ptMONTHRPT_TIME")
        ptTASK_LIST_WORK_MAN = getRes("plan_res", "ptTASK_LIST_WORK_MAN")
        ptTASK_LIST_CONF_MAN = getRes("plan_res", "ptTASK_LIST_CONF_MAN")
        ptTaskProgress = getRes("plan_res", "ptTaskProgress")

        utils.WriteLog2("TASK", getRes("menu_res", "ptPersonProgressBar"), 1)
        Call PermEnd("", "g_nodrbrow")

        ' Appending "" turns a missing parameter into an empty string. A caller without
        ' sys_paddnew always gets their own id, whatever uguid was requested.
        strUguid = Request.QueryString("uguid") & ""
        If (strUguid & "" = "") Or Not getPerm("", "sys_paddnew") Then
            strUguid = getLoginInfo("gguid")
        End If
        sSelectedVGuid = Request.QueryString("sltVguid") & ""
        mPguid = Request.QueryString("selpguid") & ""
        strStartDate = Request.QueryString("datstartdate") & ""
        strFinishDate = Request.QueryString("datfinishdate") & ""

        issubmit = Request.QueryString("issubmit") & ""
        ' If either date is missing, both dates are passed to getReportDuration2 together.
        If (strStartDate = "") Or (strFinishDate = "") Then
            Call getReportDuration2("", strStartDate, strFinishDate)
        End If
        ' Any non-empty value, such as "1", counts as checked and becomes "on".
        If (Request.QueryString("chkDate") & "") <> "" Then
            chkDate = "on"
        Else
            chkDate = ""
        End If
        If (Request.QueryString("chkAllPerson") & "") <> "" Then
            chkAllPerson = "on"
        Else
            chkAllPerson = ""
        End If
        ' The start begins far in the future and the end far in the past, so any real date
        ' compared against them is earlier or later respectively.
        dStartDate = CDate("3999-01-01")
        dEndDate = CDate("1900-01-01")
        mstaskstates = Request.QueryString("taskstate") & ""
        msactiontype = Request.QueryString("type") & ""
        msshowpreview = Request.QueryString("show") & ""
        If (Request.QueryString("viewcolnum") & "") <> "" Then
            viewcolnum = CLng(Request.QueryString("viewcolnum") & "")
        Else
            viewcolnum = 1
        End If
        ' The width must be present and numeric; otherwise 650 is used.
        If (Request.QueryString("theclientWidth") & "" <> "") And (IsNumeric(Request.QueryString("theclientWidth") & "")) Then
            iClientWidth = CLng(Request.QueryString("theclientWidth") & "")
        Else
            iClientWidth = 650
        End If

        ' Each column beyond the first takes 61 off the width: viewcolnum 3 with width 1000 leaves
        ' 1000 - 2*61 = 878.
        iClientWidth = iClientWidth - ((viewcolnum - 1) * 61)
        ' The show value read above is discarded here.
        msshowpreview = ""
        strUserList = getstrUserList(True, strUguid)
        ' Built for the logged-in user, not the selected person, and later read by IsValidProject.
        sAllUProjects = utils.getAllUProjList(getLoginInfo("gguid"))
        ' The summary appears only for a single-person view with the date filter on and no project
        ' selected.
        If (chkDate = "on") And (mPguid = "") And (Not (strUguid = "all")) Then
            lOverLoad = GetNewOverLoad("", strUguid, strStartDate, strFinishDate, 0, "", "", "", iSpanDate)
            ' Planned hours are load times span, e.g. 8 * 5 = 40.
            iPlanWorkTime = lOverLoad * iSpanDate
            ' Worktime is cast to bigint before summing so large totals don't overflow int;
            ' dividing a bigint by 60 is integer division, so a sum of 150 yields 2.
            strSQL = "SELECT SUM(cast(daily_taskcontent.worktime as bigint))/60 AS CostTime FROM daily_taskcontent INNER JOIN "
            strSQL = strSQL & " prm_task ON daily_taskcontent.tguid = prm_task.gguid  "
            ' Counts only approved entries (checkstate Y) on tasks with a task type whose
            ' testuguid is this person; quotes in the id are doubled before embedding.
            strSQL = strSQL & " WHERE (prm_task.tasktp <> '') AND (prm_task.testuguid = '" & Replace(CStr(strUguid), "'", "''") & "') AND (daily_taskcontent.checkstate = 'Y') "
            strSQL = strSQL & " AND (daily_taskcontent.inputdate >=" & utils.SDateTimeEnc(strStartDate) & ") AND " & _
                "(daily_taskcontent.inputdate <= " & utils.SDateTimeEnc(strFinishDate) & ")"
            lCostTime = common.db.getSQLCount2("", strSQL)
            strHtml.Append(getRes("plan_res", "ptPlanDurAndWorktime"))
            strHtml.Append(getRes("pman_res", "str_maohao"))
            ' Rendered as cost/plan, e.g. 2/40, each value rounded to two decimals.
            strHtml.Append("&nbsp;&nbsp;" & CStr(Math.Round(lCostTime, 2)) & "/" & CStr(Math.Round(iPlanWorkTime, 2)) & "&nbsp;&nbsp;" & getRes("pdaily_res", "msHOUR"))
            strHtml.Append("<br><br>")
        End If
    End Sub
    ''' <summary>
    ''' Returns ids wrapped in commas, e.g. ",a,b,", so a search for ",id," matches whole ids; an
    ''' empty list gives "". A single requested id is returned as is, without GetUserList or
    ''' bonlyvalid.
    ''' </summary>
    Function getstrUserList(ByVal bonlyvalid, ByVal suguid) '筛选有权限的项目负责人
        Dim arr, rst, rtn, sValidIDList
        If (suguid <> "all") Then
            sValidIDList = suguid
        Else
            rst = GetUserList()
            For Each arr In rst
                ' With bonlyvalid, only users whose fourth column is Y (any case) are kept.
                If (Not bonlyvalid) Or ((bonlyvalid) And (UCase(arr(3)) = "Y")) Then
                    If sValidIDList <> "" Then sValidIDList = sValidIDList & ","
                    sValidIDList = sValidIDList & arr(0)
                End If
            Next
        End If

        If sValidIDList <> "" Then
            rtn = "," & sValidIDList & ","
        Else
            rtn = ""
        End If
        getstrUserList = rtn
    End Function
    ''' <summary>
    ''' True when the project is visible to the logged-in user, is marked valid, and any id in
    ''' sUserList is its admin or one of its members.
    ''' </summary>
    Function IsValidProject(ByVal sUserList, ByVal pguid)
        Dim arrAllUsers, i, rst, brtn, pmem
        ' Splitting the comma-wrapped list gives empty first and last entries, and these are
        ' compared too.
        arrAllUsers = Split(sUserList, ",")
        brtn = False
        If ((utils.getConfigInfo("sys_viewotherproject") = "Y") Or ((utils.getConfigInfo("sys_viewotherproject") <> "Y") And (utils.HasValueInString(sAllUProjects, pguid)))) Then
            If (utils.getProjValue(pguid, "isvalid") = "Y") Then
                If IsArray(arrAllUsers) Then
                    ' An admin match ends the loop and a member match returns at once; the member
                    ' list is fetched again for each id.
                    For Each i In arrAllUsers
                        If i = utils.getProjValue(pguid, "padmin") Then
                            brtn = True
                            Exit For
                        End If
                        rst = getPMemList(pguid)
                        If IsArray(rst) Then
                            For Each pmem In rst
                                If i = pmem(0) Then
                                    brtn = True
                                    Return brtn
                                End If
                            Next
                        End If
                    Next
                End If
            End If
        End If
        IsValidProject = brtn
    End Function
    ''' <summary>
    ''' Returns True as soon as one project passes both the per-user access rules and
    ''' IsValidProject; when a project is selected, only that project is checked.
    ''' </summary>
    Function IfHasDataToShow(ByVal uguid, ByVal sUserList, ByVal ovalue, ByVal ocaption, ByVal bonlyvalid, ByVal oselected)
        Dim arr, rst, rtn, rtn2, rst2, arr2
        If (mPguid & "" = "") Then
            oselected = False
            rst2 = getUProjList(uguid)
            rst = getProjList()
            For Each arr In rst
                rtn = arr(0)
                rtn2 = False
                ' A project whose fifth column equals the user qualifies directly.
                If arr(4) = uguid Then
                    rtn2 = True
                Else
                    ' Otherwise only projects flagged Y in the seventh column qualify: for
                    ' sys_paddnew holders, or when the project is in the user's own list (with Y
                    ' in its second column when bonlyvalid).
                    If arr(6) = "Y" Then

                        If getUPerm(uguid, "", "sys_paddnew") Then
                            rtn2 = True
                        Else
                            For Each arr2 In rst2
                                If (arr2(0) & "" = rtn) Then
                                    If (Not bonlyvalid) Or ((bonlyvalid) And (UCase(arr2(1)) = "Y")) Then
                                        rtn2 = True
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If

                If (rtn2 And IsValidProject(sUserList, rtn)) Then
                    IfHasDataToShow = True
                    Exit Function
                End If
            Next
        ElseIf IsValidProject(sUserList, mPguid) Then
            IfHasDataToShow = True
            Exit Function
        End If
        IfHasDataToShow = False
    End Function


End Class
