' Renders one project task's summary page: Page_Load resolves the project from the request or the
' last one used, stops the response when none is found, runs permission checks, and loads
' localized label strings into page fields. getTaskSummaryHtml then reads prm_task rows and builds
' one HTML table row per task. It passes the per-row worktime figures back to Page_Load through
' ByRef totals. The label fields must be loaded before getTaskSummaryHtml runs, because it reads
' them to build each row's tooltip.
Imports System
Imports seldenix.common
Imports seldenix.common.utils
Imports seldenix.common.db
Imports System.Web
Imports System.Web.UI.Page

public class task_process : inherits System.Web.UI.Page
    ''' <summary>
    ''' The seven worktime totals are filled through getTaskSummaryHtml's ByRef parameters, which
    ''' reset them to 0 before summing the rows.
    ''' </summary>
    Protected fTotalPlanWorktime
    Protected fTotalRealWorktime
    Protected fTotalProcessWorktime
    Protected fTotalPlaningWorktime
    Protected fTotalProcessingWorktime
    Protected fTotalFinishedWorktime
    Protected fTotalCanceledWorktime
    Protected sHtml
    Protected taskTitle
    Protected taskName
    Protected gPguid
    Protected tguid
    Protected arrTask
    ''' <summary>
    ''' This page-level value is overwritten for each row in getTaskSummaryHtml, so after the call
    ''' it holds the last row's value.
    ''' </summary>
    Protected progress
    ''' <summary>
    ''' These label strings are loaded in Page_Load and passed to getTaskTitleByRst2 for every row's
    ''' tooltip.
    ''' </summary>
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

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: The Web Form Designer requires this method call
        '        Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The label fields are assigned before getTaskSummaryHtml is called, because each row's
    ''' tooltip is built from them.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
      Call WriteAspHeader()
      Call LoginCheck()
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


        '==========================================================================
        ' Step 2, Get the projectID, if ProjectID is empty, read the last used one.
        '          If it is still empty, end the response.
        ' --------------------------------------------------------------------------
        gPguid = "" & Request("pguid")
        ' An explicit pguid in the request takes priority. The last-used project is only the
        ' fallback.
        If gPguid = "" Then gPguid = getLastPCd()
        If (gPguid = "") Then
            Response.End()
        End If

        ' Both checks take the resolved project id, so they can only run after the empty case has
        ' ended the response.
        Call NoPermEnd(gPguid, "task_tbrow")
        Call PermEnd(gPguid, "task_noresview")

        '==========================================================================
        ' Step 4, Get the Task ID, read information from project planning
        ' --------------------------------------------------------------------------
        tguid = Request.QueryString("tiid")
        ' When the task cannot be read as an array, the title and name fall back to empty strings
        ' rather than failing.
        arrTask = getTaskArray(gPguid, tguid)
        If IsArray(arrTask) Then
            taskTitle = HtmlAttrEncode(getTaskTitleByArray(arrTask))
            ' Array slots 3, 5 and 0 feed the prefix, and slot 4 is the name. The name is cut by
            ' GetBrief(…, 50) before it is HTML-encoded.
            taskName = mPTaskLeftPrefix(arrTask(3), arrTask(5), arrTask(0), "") & _
                Server.HtmlEncode(GetBrief(arrTask(4), 50) & "")
        Else
            taskTitle = ""
            taskName = ""
        End If

        sHtml = getTaskSummaryHtml(gPguid, tguid, fTotalPlanWorktime, _
            fTotalRealWorktime, _
            fTotalProcessWorktime, _
            fTotalPlaningWorktime, _
            fTotalProcessingWorktime, _
            fTotalFinishedWorktime, _
            fTotalCanceledWorktime)
      End sub

    Private Function HtmlAttrEncode(ByVal s As String) As String
        ' Appending "" turns Nothing into an empty string. Single quotes are encoded because the
        ' rows put this text inside single-quoted title attributes.
        Return Server.HtmlEncode(s & "").Replace("'", "&#39;")
    End Function

    Function getTaskSummaryHtml(ByVal pguid, ByVal tguid, ByRef foTotalPlanWorktime, _
                ByRef foTotalRealWorktime, ByRef foTotalProcessWorktime, _
                ByRef foTotalPlaningWorktime, ByRef foTotalProcessingWorktime, _
                ByRef foTotalFinishedWorktime, ByRef foTotalCanceledWorktime)

      Dim arrTask, foPlaning, foFinished, foProcessing, foPlanWorktime
      Dim foProcessWorktime, foCanceled, a_sWorktime, sHtml2, findex
      Dim sSql, rst, sTaskTitle

      ' The totals are zeroed first, so they come back as 0 when the task is missing or no rows
      ' match.
      foTotalPlanWorktime = 0
      foTotalRealWorktime = 0
      foTotalProcessWorktime = 0
      foTotalPlaningWorktime = 0
      foTotalProcessingWorktime = 0
      foTotalFinishedWorktime = 0
      foTotalCanceledWorktime = 0

      sHtml2 = ""
      findex = 1
      arrTask = getTaskArray(pguid, tguid)
      If IsArray(arrTask) Then
        ' An empty slot 3 selects the task's children by gguidp. Otherwise the query selects only
        ' the task itself by gguid. Quotes in both ids are doubled for the SQL literal.
        If arrTask(3) = "" Then
          '这是个空的record, 父节点
          sSql = "select pguid,gguid as tguid,progress,startdate,pduration," & _
            "finishdate,testuguid,checkuguid,tlevel,gguid,tasktp,state," & _
            "name,worktime,vguid from prm_task where pguid='" & Replace(pguid, "'", "''") & _
            "' and gguidp='" & Replace(tguid, "'", "''") & "'"
        Else
          sSql = "select pguid,gguid as tguid,progress,startdate,pduration," & _
            "finishdate,testuguid,checkuguid,tlevel,gguid,tasktp,state," & _
            "name,worktime,vguid from prm_task where pguid='" & Replace(pguid, "'", "''") & _
            "' and gguid='" & Replace(tguid, "'", "''") & "'"
        End If

        a_sWorktime = ""
        OpenDbRst(a_sWorktime, sSql, rst, False)
        ' findex counts rows from 1 and gives each row its id, for example td1, td2 and so on.
        While Not rst.Eof
            progress = ""
            If Trim(rst("progress").Value.ToString & "") <> "" Then
                ' progress is a page field, so it is cleared for each row and a row with an empty
                ' progress shows no value. A stored 50 becomes 0.5.
                progress = CDbl(rst("progress").Value.ToString & "") / 100
             End If

            '得到任务名后的附加信息
            sTaskTitle = getTaskTitleByRst2(rst, _
                                gsColonTip, msTASK_STATE, ptDirTask, _
                                ptPlanDur, msWork_WorkTime, ptHOUR, _
                                ptMONTHRPT_TIME, _
                                ptTASK_LIST_WORK_MAN, ptTASK_LIST_CONF_MAN, ptTaskProgress) & ""
            ' The tooltip is encoded after it is built, so the labels and the task data are both
            ' escaped.
            sTaskTitle = HtmlAttrEncode(sTaskTitle)

            ' Odd rows get class td1, and their mouse-out restores td1. Row 1 becomes id td1 with
            ' class td1, while row 2 becomes id td2 with no class, restored to ''.
            If (findex Mod 2) = 1 Then
                sHtml2 = sHtml2 & "<tr class=""td1"" title='" & sTaskTitle & "' id=td" & findex & _
                  " OnMouseOver=""Hightlight_bg('td" & findex & "')"" OnMouseOut=""Restore_bg('td" & findex & "','td1')"">" & vbCrLf
            Else
                sHtml2 = sHtml2 & "<tr title='" & sTaskTitle & "' id=td" & findex & _
                  " OnMouseOver=""Hightlight_bg('td" & findex & "')"" OnMouseOut=""Restore_bg('td" & findex & "','')"">" & vbCrLf
            End If

            ' The seven fo locals are not reset between rows, so the totals below add whatever
            ' values this call leaves in them.
            sHtml2 = sHtml2 & getSummaryOfATaskHtml(pguid, _
                    rst("gguid").Value.ToString & "", _
                    mPTaskLeftPrefix(rst("tlevel").Value.ToString, _
                                    rst("tasktp").Value.ToString, _
                                    rst("state").Value.ToString, "") & _
                    Server.HtmlEncode(GetBrief(rst("name").Value.ToString, 50) & ""), _
                    foPlanWorktime, _
                    rst("worktime").Value.ToString, _
                    foProcessWorktime, _
                    foPlaning, _
                    foProcessing, _
                    foFinished, _
                    foCanceled)

            ' The progress cell prints the page field with a % sign, and it stays blank when the
            ' stored progress was empty.
            sHtml2 = sHtml2 & "<td align=""center"" >" & progress & "%</td>" & vbCrLf
            sHtml2 = sHtml2 & "</tr>" & vbCrLf

            foTotalPlanWorktime = foTotalPlanWorktime + foPlanWorktime
            ' A non-numeric worktime adds nothing. A stored 90 adds Math.Round(90 / 60, 2) = 1.5
            ' to the real total.
            If IsNumeric(rst("worktime").Value) Then _
                foTotalRealWorktime = foTotalRealWorktime + Math.Round(CDbl(rst("worktime").Value.ToString) / 60, 2)
            foTotalProcessWorktime = foTotalProcessWorktime + foProcessWorktime
            foTotalPlaningWorktime = foTotalPlaningWorktime + foPlaning
            foTotalProcessingWorktime = foTotalProcessingWorktime + foProcessing
            foTotalFinishedWorktime = foTotalFinishedWorktime + foFinished
            foTotalCanceledWorktime = foTotalCanceledWorktime + foCanceled

            findex = findex + 1
            rst.MoveNext()
        End While

        rst = Nothing
        ' The row HTML is returned only for a parent record. For a single task the string is
        ' empty, but the ByRef totals still hold that task's figures.
        If arrTask(3) = "" Then
            getTaskSummaryHtml = sHtml2
        Else
            getTaskSummaryHtml = ""
        End If
      Else
        getTaskSummaryHtml = ""
      End If

    End Function
End class
