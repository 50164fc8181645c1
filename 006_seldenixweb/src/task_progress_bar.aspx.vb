' Builds the server side of a task progress and history report page. Page_Load checks the login
' and permissions, then reads the user, project, date windows and display options from the query
' string, falling back to defaults. It also prepares SQL templates over prm_task_history that hold
' a $GGUID$ placeholder for a task id. The helper functions decide visibility: getstrUserList
' makes a comma-wrapped list of user ids, IsValidProject tests one project against that list and
' sAllUProjects, and IfHasDataToShow applies IsValidProject to the selected project or to every
' project a user may see. IsValidProject reads sAllUProjects, so it relies on Page_Load having
' filled that field first.
Imports seldenix.common

Partial Class prm_task_history_report
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '编码: CODEGEN: Web 窗体设计器要求该方法。
        '使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    Public Sub New()
    End Sub

    Protected mPguid
    Protected msactiontype
    Protected msshowpreview
    Protected mstaskstates
    Protected viewcolnum
    Protected aValueList
    Protected avalue
    ''' <summary>
    ''' The style constants are attribute fragments with a leading and trailing space, so they can
    ''' be joined straight into an HTML tag.
    ''' </summary>
    Protected Const bgcolor = " style='background-color:pink' "
    Protected Const redbgcolor = " style='background-color:red' "
    Protected Const bgcolor1 = " style='background-color:honeydew' "
    Protected Const bgcolor2 = " style='background-color:lavender' "
    Protected Const blank = "&nbsp;" '空格
    Protected Const iMaxBarCount As Integer = 10 '分段数
    Protected pdurationcontrol ' 项目工期调整后发生变更的标记
    Protected changetimecontrol '计划调整后发生变更的标记
    Protected pspandatecontrol ' 需要重新排期的标记
    Protected iTrCount
    Protected iTask
    Protected dStartDate
    Protected dEndDate
    Protected strProgressTable 'HTML表格，显示任务列表以及对应的动态时间条
    Protected strProgressBar '用于显示任务对应的动态条，最后要放入到strProgressTable内
    Protected sGuidListString
    Protected strPguidTemp
    Protected strValidProjects
    Protected strSQL
    Protected strWhere
    Protected strOrderBy
    Protected mlngTotalRds
    Protected objRst
    Protected sStateSql
    Protected iStateSql
    Protected tlevel
    Protected gguid
    Protected tasktp
    Protected name
    Protected state
    Protected masteruguid
    Protected testuguid
    Protected vguid
    Protected sVersion
    Protected checkuguid
    Protected caltype
    Protected task_startdate
    Protected task_finishdate
    Protected pduration
    Protected pdurationfmt
    Protected progress
    Protected iftrace
    Protected taskmemo
    Protected strUguid
    Protected iTR_HEIGHT
    Protected gsColonTip
    Protected msTASK_STATE
    Protected ptDirTask
    Protected ptPlanDur
    Protected msWork_WorkTime
    Protected ptHOUR
    Protected ptMONTHRPT_TIME
    Protected ptTASK_LIST_WORK_MAN
    Protected ptTASK_LIST_CONF_MAN
    Protected ptTaskProgress
    Protected sSqlTemplateCount
    Protected sSqlTemplate1
    Protected sSqlTemplate2

    ''' <summary>
    ''' Each query value is read with &amp; "" so that a missing parameter becomes an empty string,
    ''' and the numeric flags that are missing or not numeric get defaults.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()
        ' Lets the request run for up to 600 seconds before the server aborts it.
        Server.ScriptTimeout = 600

        iTask = 0
        strProgressTable = ""
        strProgressBar = ""
        sGuidListString = ""

        iTR_HEIGHT = 20

        gsColonTip = utils.getRes("pub_res", "gsColonTip")
        msTASK_STATE = utils.getRes("pdaily_res", "msTASK_STATE")
        ptDirTask = utils.getRes("pub_res", "ptDirTask")
        ptPlanDur = utils.getRes("plan_res", "ptPlanDur")
        msWork_WorkTime = utils.getRes("pman_res", "msWork_WorkTime")
        ptHOUR = utils.getRes("plan_res", "ptHOUR")
        ptMONTHRPT_TIME = utils.getRes("pdaily_res", "ptMONTHRPT_TIME")
        ptTASK_LIST_WORK_MAN = utils.getRes("plan_res", "ptTASK_LIST_WORK_MAN")
        ptTASK_LIST_CONF_MAN = utils.getRes("plan_res", "ptTASK_LIST_CONF_MAN")
        ptTaskProgress = utils.getRes("plan_res", "ptTaskProgress")

        utils.WriteLog2("TASK", utils.getRes("menu_res", "ptPersonProgressBar"), 1, "")
        utils.PermEnd("", "g_nodrbrow")

        strUguid = Request.QueryString("uguid") & ""
        ' Uses the logged-in user both when no uguid is given and when the caller lacks
        ' sys_paddnew, so without that permission a uguid in the query string is ignored.
        If strUguid & "" = "" Or Not utils.getPerm("", "sys_paddnew") Then
            strUguid = utils.getLoginInfo("gguid")
        End If

        sSelectedVGuid = Request.QueryString("sltVguid") & ""

        sDtstart = Request.QueryString("txtdtstart") & ""
        sDtend = Request.QueryString("txtdtend") & ""
        ' If either bound is missing, both are replaced, which gives a window from seven days
        ' before today up to today.
        If sDtstart = "" Or sDtend = "" Then
            sDtstart = DateAdd(DateInterval.Day, -7, Now.Date)
            sDtend = Now.Date
        End If

        ' The upper bound is the end date plus one day minus one second, so the whole end day is
        ' included: an end date D gives mtime <= D 23:59:59. Only WORKTIME, WORKUGUID and ADDTASK
        ' changes are counted. $GGUID$ must be replaced with a task id before the query runs.
        sSqlTemplateCount = "select count(*) from prm_task_history where tguid='$GGUID$' and mtime>=" & utils.SDateTimeEnc(sDtstart) & " and mtime <=" & utils.SDateTimeEnc(DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Day, 1, sDtend))) & " and (changetype=" & utils.SqlEncodeUnicode("WORKTIME") & " or changetype=" & utils.SqlEncodeUnicode("WORKUGUID") & " or changetype=" & utils.SqlEncodeUnicode("ADDTASK") & ") "

        ' Ordering newest first over rows strictly before the window start puts the task's last
        ' recorded state before the window in the first row.
        sSqlTemplate1 = "select pstartdate,pfinishdate,pspandate,pduration,progress,state,worktime from prm_task_history where mtime<" & utils.SDateTimeEnc(sDtstart) & " and tguid='$GGUID$' order by mtime desc"

        ' Returns the same columns for rows inside the window, newest first, with the same
        ' inclusive end-of-day bound as the count query.
        sSqlTemplate2 = "select pstartdate,pfinishdate,pspandate,pduration,progress,state,worktime from prm_task_history where tguid='$GGUID$' and mtime<=" & utils.SDateTimeEnc(DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Day, 1, sDtend))) & " and mtime >=" & utils.SDateTimeEnc(sDtstart) & " order by mtime desc"

        pdurationcontrol = Request.QueryString("pdurationcontrol") & ""
        ' A missing or non-numeric value falls back to 3; the two flags below follow the same
        ' rule.
        If Not IsNumeric(pdurationcontrol) Then pdurationcontrol = 3
        changetimecontrol = Request.QueryString("changetimecontrol") & ""
        If Not IsNumeric(changetimecontrol) Then changetimecontrol = 3
        pspandatecontrol = Request.QueryString("pspandatecontrol") & ""
        If Not IsNumeric(pspandatecontrol) Then pspandatecontrol = 3

        ' Only a submitted form (issubmit=Y) takes the project from selpguid; otherwise the
        ' project comes from getLastPCd.
        If Request.QueryString("issubmit") & "" = "Y" Then
            mPguid = Request.QueryString("selpguid") & ""
        Else
            mPguid = utils.getLastPCd()
        End If
        strStartDate = Request.QueryString("datstartdate") & ""
        strFinishDate = Request.QueryString("datfinishdate") & ""
        ' If either report date is missing, both variables are handed to getReportDuration2 for
        ' the default report period.
        If strStartDate = "" Or strFinishDate = "" Then
            Dim strRptDurName = ""
            utils.getReportDuration2(strRptDurName, strStartDate, strFinishDate)
        End If

        If Request.QueryString("chkDate") & "" <> "" Then
            chkDate = "on"
        Else
            chkDate = ""
        End If

        If Request.QueryString("chkAllPerson") & "" <> "" Then
            chkAllPerson = "on"
        Else
            chkAllPerson = ""
        End If

        showmethod = Request.QueryString("showmethod") & ""
        If showmethod = "" Then
            showmethod = "DETAIL"
        End If
        ' On a first load, with no issubmit=Y, the option is on by default; after a submit it
        ' follows the checkbox.
        If Request.QueryString("issubmit") & "" <> "Y" Or Request.QueryString("chkNotShowNoChange") & "" <> "" Then
            chkNotShowNoChange = "on"
        Else
            chkNotShowNoChange = ""
        End If

        ' Sentinels: the start is set far in the future and the end far in the past, so any real
        ' task date is earlier than the start and later than the end.
        dStartDate = CDate("3999-01-01")
        dEndDate = CDate("1900-01-01")
        mstaskstates = Request.QueryString("taskstate") & ""
        msactiontype = Request.QueryString("type") & ""
        msshowpreview = Request.QueryString("show") & ""
        If Request.QueryString("viewcolnum") & "" <> "" Then
            ' Prefixes "0" before converting, so "3" becomes "03" and converts to 3.
            viewcolnum = CLng("0" & Request.QueryString("viewcolnum") & "")
        Else
            viewcolnum = 1
        End If
        msshowpreview = ""

        ' Builds the list of all valid users and the logged-in user's projects, which
        ' IsValidProject checks against.
        strUserList = getstrUserList(True, "all")
        sAllUProjects = utils.getAllUProjList(utils.getLoginInfo("gguid"), "", True)
    End Sub

    ''' <summary>
    ''' Returns the given id as the list unless suguid is "all"; in that case it collects ids from
    ''' utils.getUserList.
    ''' </summary>
    Function getstrUserList(ByVal bonlyvalid, ByVal suguid)
        Dim userlist, uguid, sList
        If suguid <> "all" Then
            sList = suguid
        Else
            userlist = utils.getUserList()
            For Each uguid In userlist
                ' With bonlyvalid set, only rows whose index 3 equals "Y" in any letter case are
                ' kept; index 0 is the id that gets appended.
                If (Not bonlyvalid) Or (bonlyvalid And UCase(uguid(3)) = "Y") Then
                    If sList <> "" Then
                        sList = sList & ","
                    End If
                    sList = sList & uguid(0)
                End If
            Next
        End If

        ' Wraps the list in commas, so users A and B give ",A,B,", while an empty list gives ""
        ' rather than ",,".
        If sList <> "" Then
            getstrUserList = "," & sList & ","
        Else
            getstrUserList = ""
        End If
    End Function

    Function IsValidProject(ByVal sUserList, ByVal pguid)
        Dim arrUserList
        Dim uguid, pm
        Dim pmlist
        ' Splitting a comma-wrapped list gives empty first and last entries, so those empty
        ' strings are also compared against the manager and member ids.
        arrUserList = Split(sUserList, ",")
        IsValidProject = False
        ' If the config value sys_viewotherproject is "Y", any project passes this gate; otherwise
        ' the project must appear in sAllUProjects.
        If (utils.getConfigInfo("sys_viewotherproject") = "Y") Or (utils.getConfigInfo("sys_viewotherproject") <> "Y" And utils.HasValueInString(sAllUProjects, pguid)) Then
            If utils.getProjValue(pguid, "isvalid") = "Y" Then
                If IsArray(arrUserList) Then
                    For Each uguid In arrUserList

                        '把项目经理加进去
                        If uguid = utils.getProjValue(pguid, "padmin") Then
                            IsValidProject = True
                            Exit Function
                        End If

                        ' The member list is fetched again for each user in the loop, and the
                        ' first user matching a member's pm(0) ends the function with True.
                        pmlist = utils.getPMemList(pguid)

                        If IsArray(pmlist) Then
                            For Each pm In pmlist
                                If uguid = pm(0) Then
                                    IsValidProject = True
                                    Exit Function
                                End If
                            Next
                        End If
                    Next
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns True as soon as one visible project passes IsValidProject, and False if none does.
    ''' </summary>
    Function IfHasDataToShow(ByVal uguid, ByVal sUserList, ByVal ovalue, ByVal ocaption, ByVal bonlyvalid, ByVal oselected)
        Dim arrUProject
        Dim projlist, proj, ubProject, uproj
        ' With no project selected, every project is scanned, and the first one the user may see
        ' that also passes IsValidProject returns True.
        If mPguid & "" = "" Then
            oselected = False
            arrUProject = utils.getUProjList(uguid)
            projlist = utils.getProjList()
            For Each proj In projlist
                Dim sPguid
                sPguid = proj(0)
                ubProject = False
                If proj(4) = uguid Then '自己是项目经理，有权限查看
                    ubProject = True
                ElseIf proj(6) = "Y" Then
                    If utils.getUPerm(uguid, "", "sys_paddnew") Then
                        ubProject = True
                    Else
                        For Each uproj In arrUProject
                            If uproj(0) & "" = sPguid Then
                                If (Not bonlyvalid) Or (bonlyvalid And UCase(uproj(1)) = "Y") Then
                                    ubProject = True
                                End If
                            End If
                        Next
                    End If

                End If

                If ubProject And IsValidProject(sUserList, sPguid) Then
                    Return True
                End If
            Next
        ElseIf IsValidProject(sUserList, mPguid) Then
            Return True
        End If
        Return False
    End Function

#Region "内部使用变量定义"
    Protected sAllUProjects
    Protected arrProject
    Protected showmethod

    Protected objList As New seldenix.common.GridPage
    Protected objVML1 As New seldenix.common.VmlBarChartWriter
    Protected objVML2 As New seldenix.common.VmlBarChartWriter
    Protected objVML3 As New seldenix.common.VmlBarChartWriter
    Protected objVML4 As New seldenix.common.VmlBarChartWriter
    Protected objVML5 As New seldenix.common.VmlBarChartWriter
    ''' <summary>
    ''' Starts empty, and Page_Load overwrites it from the sltVguid query value.
    ''' </summary>
    Protected sSelectedVGuid As String = ""
    Protected oEdit As New seldenix.common.EditPage
#End Region
End Class
