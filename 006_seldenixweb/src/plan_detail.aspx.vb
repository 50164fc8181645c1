Imports System.Web.UI
Imports seldenix.common

''' <summary>
''' Shows one project task and deletes a task on request. Page_Load reads the query string, runs
''' DeleteTask when the action is "del" and the user is allowed to delete, then loads the task row
''' into protected fields for the page. While loading, it converts the durations, scales the
''' progress and picks a progress-bar color. DeleteTask refuses to delete while child tasks, work
''' records or daily content point at the task. Otherwise it removes the task's relations and its
''' row, updates the parent schedule and writes a log entry. A browse-permission check ends the
''' load.
''' </summary>
Public Class plan_detail
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Project id, taken from utils.getLastPCd when the query string has no pguid.
    ''' </summary>
    Protected gPguid As String
    Protected addtime
    Protected strSql, objRst, sFlag, nFlag, sAction, sTaskPhase, sCalType, sIniProgress, sProgress, lscheduleprocess, snowdate, sProgressBarColor
    Protected pguid, msMsg, sMsg, strNoResult, sDur, sTrace, sPriority, sSeverity, states, sTiid, sTiidp, sVguid, sTasktp, sTaskname, sUguid_ms, sUguid_wk, sUguid_cn, sDtbegin, sDtend, sDtbegin_act, sDtend_act, sState, sMemo
    Protected pspandate, sHistoryMemo, worktime
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: The Web Form Designer requires this method call
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()
        sTiid = Request.QueryString("tiid")
        sTiidp = Request.QueryString("tiidp")
        sTasktp = Request.QueryString("tasktp")
        sVguid = Request.QueryString("vguid")
        sAction = Request.QueryString("act")
        ' An empty or blank act falls back to "brw".
        If Len(Trim(sAction)) = 0 Then
            sAction = "brw"
        End If
        gPguid = Request.QueryString("pguid")
        If gPguid = "" Then gPguid = utils.getLastPCd()
        nFlag = False
        sFlag = ""
        ' A states value of "ALL" becomes an empty string, a missing one becomes "NP", and any
        ' other value passes through unchanged.
        If Request.QueryString("states") = "ALL" Then
            states = ""
        ElseIf Request.QueryString("states") = "" Then
            states = "NP"
        Else
            states = Request.QueryString("states")
        End If
        snowdate = Date.Now.Date
        ' Deleting needs the task_tadmin permission or a login gguid equal to the checkuguid of
        ' the task's parent, found through the nested gguidp lookup.
        If Request.QueryString("act") = "del" AndAlso (utils.getPerm(gPguid, "task_tadmin") Or utils.getProjTaskValue(gPguid, utils.getProjTaskValue(gPguid, sTiid & "", "gguidp") & "", "checkuguid") = utils.getLoginInfo("gguid")) Then
            sMsg = DeleteTask(Request.QueryString("pguid"), Request.QueryString("tiid"))
            ' An empty result means success; otherwise sMsg keeps the refusal text from
            ' DeleteTask.
            If sMsg = "" Then msMsg = utils.getRes("pub_res", "ptMsgDelSuccess")
        End If


        sIniProgress = 0
        If Trim(sProgress & "") <> "" Then
            sProgress = CInt(CDbl(sProgress) * 100)
        End If
        If sTiid <> "" Then
            ' Single quotes are doubled before the id is put into the SQL text.
            strSql = "select * from prm_task where gguid='" & Replace(CStr(sTiid), "'", "''") & "'"
            Dim ss As Object = ""
            ' A nonzero return counts as failure, so the page writes an error and ends the
            ' response.
            If db.OpenDbRst(ss, strSql, objRst, False) <> 0 Then
                Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
                Response.End()
            End If
            ' No matching row sets nFlag to True and leaves the task fields unset.
            If Not objRst.eof Then
                sTiidp = objRst("gguidp").Value.ToString
                sVguid = objRst("vguid").Value.ToString
                sTasktp = objRst("tasktp").Value.ToString
                sTaskname = objRst("name").Value.ToString
                sUguid_ms = objRst("masteruguid").Value.ToString
                sUguid_wk = objRst("testuguid").Value.ToString
                sUguid_cn = objRst("checkuguid").Value.ToString
                sDtbegin = objRst("pstartdate").Value.ToString
                sDtend = objRst("pfinishdate").Value.ToString
                sDtbegin_act = objRst("startdate").Value.ToString
                sDtend_act = objRst("finishdate").Value.ToString
                sState = objRst("state").Value.ToString
                sMemo = objRst("taskmemo").Value.ToString
                addtime = objRst("btime").Value.ToString
                sProgress = objRst("progress").Value.ToString
                sTaskPhase = objRst("taskphase").Value.ToString
                sCalType = objRst("caltype").Value.ToString
                sProgress = objRst("progress").Value.ToString
                pspandate = objRst("pspandate").Value.ToString
                worktime = objRst("worktime").Value.ToString
                pguid = objRst("pguid").Value.ToString & ""
                Dim ds, du
                ' An empty pduration counts as 0 and an empty pdurationfmt as 1 before
                ' WorkTimeConvert turns them into format 2.
                If (objRst("pduration").Value.ToString & "") = "" Then
                    ds = 0
                Else
                    ds = CLng(objRst("pduration").Value.ToString & "")
                End If
                If (objRst("pdurationfmt").Value.ToString & "") = "" Then
                    du = 1
                Else
                    du = CLng(objRst("pdurationfmt").Value.ToString & "")
                End If
                sDur = utils.WorkTimeConvert(ds, du, 2)

                ' A non-numeric worktime becomes 0 instead of being converted.
                If IsNumeric(worktime) Then
                    worktime = utils.WorkTimeConvert(worktime, 1, 2)
                Else
                    worktime = 0
                End If
                If IsNumeric(sDur) Then sDur = Math.Round(sDur, 2)
                sTrace = objRst("iftrace").Value.ToString & ""
                sPriority = objRst("priority").Value.ToString & ""
                sSeverity = objRst("severity").Value.ToString & ""

                ' Progress is stored on a 0 to 100 scale, so a stored 45 becomes 0.45 here.
                If Trim(sProgress & "") <> "" Then
                    sProgress = CDbl(sProgress) / 100
                End If
                ' The schedule fraction is multiplied by 100, so 0.6 becomes 60.
                lscheduleprocess = CDbl(utils.getScheduleProcess2(pspandate, sCalType, sDtbegin_act, sDtend_act, snowdate)) * 100
                ' Red only when the task is traced ("Y") and the 0 to 100 schedule value is above
                ' the fractional progress. For example, 60 against 0.45 gives red.
                If lscheduleprocess > IIf(Trim(sProgress & "") = "", 0, sProgress) And (objRst("iftrace").Value.ToString & "") = "Y" Then
                    sProgressBarColor = "red"
                Else
                    sProgressBarColor = "blue"
                End If
                ' The value goes back to a fraction before FmtPercent formats it.
                lscheduleprocess = utils.FmtPercent(lscheduleprocess / 100)
            Else
                nFlag = True
            End If
            objRst = Nothing
        End If
        ' Viewing is allowed with task_tbrow, for the task's testuguid user, or when testuguid is
        ' empty, which includes a request with no tiid.
        If Not (utils.getPerm(gPguid, "task_tbrow") Or sUguid_wk = utils.getLoginInfo("gguid") Or sUguid_wk = "") Then
            utils.NoPermEnd(gPguid, "task_tbrow")
        End If

    End Sub
    ''' <summary>
    ''' Returns an empty string after a delete, or the resource message of the first check that
    ''' fails.
    ''' </summary>
    Function DeleteTask(pguid, tguid)
        Dim t As New business.TaskPage
        Dim isExist = 0
        Dim strSql
        Dim delmsg
        Dim vArray
        ' Child tasks point back through gguidp, and any child blocks the delete.
        strSql = "select count(*) from prm_task where gguidp='" & Replace(CStr(tguid), "'", "''") & "'"
        If db.getSQLCount2("", strSql) > 0 Then
            isExist = 1
            delmsg = utils.getRes("plan_res", "ptTaskDelAlertTask")
        End If
        If isExist = 0 Then
            ' The task must exist inside the given project.
            strSql = "select count(*) from prm_task where gguid='" & Replace(CStr(tguid), "'", "''") & "' and pguid='" & Replace(CStr(pguid), "'", "''") & "'"
            If db.getSQLCount2("", strSql) = 0 Then
                isExist = 1
                delmsg = utils.getRes("pub_res", "ptMsgNoResult")
            End If
        End If
        If isExist = 0 Then
            ' Work records that reference the task block the delete.
            strSql = "select count(*) from prm_works where tguid='" & Replace(CStr(tguid), "'", "''") & "'"
            If db.getSQLCount2("", strSql) > 0 Then
                isExist = 1
                delmsg = utils.getRes("plan_res", "ptTaskDelAlertWork")
            End If
        End If
        If isExist = 0 Then
            ' Daily task content that references the task blocks the delete.
            strSql = "select count(gguid) from daily_taskcontent where tguid='" & Replace(CStr(tguid), "'", "''") & "'"
            Dim rs = db.getSQLCount2("", strSql)
            If rs <> 0 Then
                isExist = 1
                delmsg = utils.getRes("plan_res", "ptTaskDelAlertDaily")
            End If
        End If

        If isExist = 0 Then
            ' The task array is read before the row is removed; its second element is later used
            ' to update the parent schedule.
            vArray = utils.getTaskArray(pguid, tguid)
            ' Relation rows where the task is the parent or the child are removed before the task
            ' row itself.
            strSql = "delete from prm_task_relation where pguid='" & Replace(CStr(pguid), "'", "''") & "' and (parentguid='" & Replace(CStr(tguid), "'", "''") & "' or childguid='" & Replace(CStr(tguid), "'", "''") & "')"
            db.ExecuteSQL("", strSql)
            strSql = "delete from prm_task where gguid='" & Replace(CStr(tguid), "'", "''") & "' and pguid='" & Replace(CStr(pguid), "'", "''") & "'"
            db.ExecuteSQL("", strSql)
            If IsArray(vArray) Then
                t.updateParentSchedule2(pguid, vArray(1) & "")
            End If
            ' Each delete is logged under "TASK" with level 3 and the task id.
            utils.WriteLog2("TASK", utils.getRes("plan_res", "ptLOG_TDEL"), 3, tguid)
            DeleteTask = ""
        Else
            DeleteTask = delmsg
        End If
    End Function
End Class
