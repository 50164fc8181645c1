Option Strict Off
Option Explicit On

Imports System.web
Imports seldenix.common.utils
Imports seldenix.common.db


''' <summary>
''' Shows the form for adding a project plan task and, when that form is posted back, inserts the
''' task. A request with act=add and upd=1 is a submission. It reads the posted fields and saves
''' them in the PROJPLAN session group so the next form starts with the same choices. It then places
''' the task as a child or sibling and writes a history row and the prm_task row. After that it
''' calls TaskPage methods in order to update work time, relations, the parent schedule, the log and
''' messages, and redirects. Any other request fills the protected fields, which the page markup
''' reads, either from an existing task (single=ON) or from those saved session values.
''' </summary>
Public Class plan_add
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared TaskPage helper that supplies sort IDs, history rows and all post-insert bookkeeping.
    ''' </summary>
    Protected objTask As New seldenix.business.TaskPage()
    Protected gPguid As String    '--Parent gguid
    ''' <summary>
    ''' Set only from the ifCanRechooseParent query value; "N" turns both flags off and anything
    ''' else turns them on.
    ''' </summary>
    Protected ifCanRechooseParent, ifCanRechooseType, addtime
    Protected sFlag, sAction, sTaskPhase, sCalType, sIniProgress, lmsortid, sNewGuid, sNodeType, iLevel
    ''' <summary>
    ''' The *Tmp fields hold raw form text; the matching fields without the suffix hold the parsed
    ''' Date or its default.
    ''' </summary>
    Protected sDur, sTrace, sPriority, sSeverity, sDtbegin_actTmp, sDtbeginTmp, sDtend_actTmp, sDtendTmp, sDtbegin_act, sDtbegin, sDtend_act, sDtend, sTiidp, sVguid, sTasktp, sUguid_ms, sUguid_cn, sTiid, pspandate, ptaskoverload
    Protected sUguid_wk, sState, getBrotherSortID, getSonSortID  'var for task table'
    Protected sTaskname, sMemo, sHistoryMemo
    Protected strSql, objRst
    ''' <summary>
    ''' Read from the login info on every load and stored as the creator (uguid) of the inserted
    ''' task.
    ''' </summary>
    Protected gUguid As String    ' Logged user gguid
    '-- warning and error result --'
    Protected outIsControl, outMax_Worktime, outWarning_FinishDate, outError_FinishDate, outWarning_Pduration, outError_Pduration

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置初始化页的用户代码
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        WriteAspHeader()
        ' Runs before any field is read, so an unauthenticated request never reaches the insert.
        LoginCheck()
        gUguid = getLoginInfo("gguid") & ""

        sTiid = Request.QueryString("tiid") & ""  '--gguid
        sTiidp = Request.QueryString("tiidp") & ""  '--gguidp
        sTaskname = Request.Form("txt_name") & ""
        sTasktp = Request.Form("sel_tasktp") & ""
        sVguid = Request.Form("sel_ver") & ""

        sUguid_ms = Request.Form("sel_user_ms") & ""
        sUguid_wk = Request.Form("sel_user_wk") & ""
        sUguid_cn = Request.Form("sel_user_cn") & ""

        ' Slashes are turned into dashes before CDate parses the text; an empty field stays empty
        ' so the defaults below apply.
        sDtbeginTmp = Replace(Request.Form("txtdtbegin") & "", "/", "-")
        sDtbegin_actTmp = Replace(Request.Form("txtdtbegin_act") & "", "/", "-")
        sDtendTmp = Replace(Request.Form("txtdtend") & "", "/", "-")
        sDtend_actTmp = Replace(Request.Form("txtdtend_act") & "", "/", "-")
        ' The planned dates default to today and to 30 "w" intervals after today, and each actual
        ' date defaults to its planned date.
        If sDtbeginTmp = "" Then sDtbegin = Date.Now.Date Else sDtbegin = CDate(sDtbeginTmp)
        If sDtbegin_actTmp = "" Then sDtbegin_act = sDtbegin Else sDtbegin_act = CDate(sDtbegin_actTmp)
        If sDtendTmp = "" Then sDtend = DateAdd("w", 30, Date.Now.Date) Else sDtend = CDate(sDtendTmp)
        If sDtend_actTmp = "" Then sDtend_act = sDtend Else sDtend_act = CDate(sDtend_actTmp)

        sMemo = Request.Form("ta_memo") & ""
        sHistoryMemo = Request.Form("ta_historymemo") & ""
        sState = Request.Form("sel_state") & ""
        ' An empty state defaults to "P", the same default the display branch uses.
        If sState = "" Then sState = "P"

        sAction = Request.QueryString("act") & ""


        '--look up where to add --'
        gPguid = Request.QueryString("pguid") & ""

        ' With no pguid in the query, the last project the user opened is used.
        If gPguid = "" Then gPguid = getLastPCd()
        If Request.QueryString("ifCanRechooseParent") & "" = "N" Then
            ifCanRechooseParent = False
            ifCanRechooseType = False
        Else
            ifCanRechooseParent = True
            ifCanRechooseType = True
        End If

        sFlag = ""
        sDur = "0"  '--  工期
        sTrace = "Y"
        sIniProgress = 0  '--0 percent
        sTaskPhase = Request.Form("sel_taskphase") & ""
        sCalType = Request.Form("sel_caltype") & ""


        ' The submit branch. Any other combination, including act=add without upd=1, only prepares
        ' the form.
        If sAction = "add" And Request.QueryString("upd") & "" = "1" Then

            ' The actual dates are overwritten with the planned ones, so posted actual dates are
            ' ignored on insert.
            sDtbegin_act = sDtbegin
            sDtend_act = sDtend
            ' The posted pguid replaces the query value; an empty one falls back to the login's
            ' lastpcd.
            gPguid = Request.Form("pguid") & ""
            If gPguid = "" Then ' Use passed variable for curmonth or pguid redefine
                gPguid = getLoginInfo("lastpcd")
            End If
            sNewGuid = GetGGUID()
            ' sltTGuid is the task the user picked as the anchor; its meaning depends on
            ' optNodeType below.
            sTiidp = Request.Form("sltTGuid") & ""

            sDur = Request.Form("txt_dur") & ""
            If sDur = "" Then sDur = "0"

            sTrace = Request.Form("chkTrace") & ""
            ' Any non-empty checkbox value counts as tracked, so an unchecked box gives "N" and a
            ' checked one gives "Y".
            If sTrace = "" Then sTrace = "N" Else sTrace = "Y"
            sPriority = Request.Form("sel_priority") & ""
            sSeverity = Request.Form("sel_severity") & ""
            sNodeType = Request.Form("optNodeType") & ""
            ' These values are restored by the display branch on the next request, so "add more"
            ' keeps the previous choices.
            setSessionInfo("PROJPLAN", "sTiidp", sTiidp)
            setSessionInfo("PROJPLAN", "sNodeType", sNodeType)
            setSessionInfo("PROJPLAN", "sVguid", sVguid)
            setSessionInfo("PROJPLAN", "sTasktp", sTasktp)
            setSessionInfo("PROJPLAN", "sTaskphase", sTaskPhase)
            setSessionInfo("PROJPLAN", "taskmguid", sUguid_ms)
            setSessionInfo("PROJPLAN", "taskcguid", sUguid_cn)
            setSessionInfo("PROJPLAN", "taskdguid", sUguid_wk)
            setSessionInfo("PROJPLAN", "sState", sState)
            setSessionInfo("PROJPLAN", "sCalType", sCalType)
            setSessionInfo("PROJPLAN", "taskPriority", sPriority)
            setSessionInfo("PROJPLAN", "taskSeverity", sSeverity)
            setSessionInfo("PROJPLAN", "taskBeginDate", sDtbegin)
            setSessionInfo("PROJPLAN", "taskEndDate", sDtend)
            setSessionInfo("PROJPLAN", "sTrace", sTrace)
            setSessionInfo("PROJPLAN", "sTasktp", sTasktp)

            ' For "brother" the new task takes the picked task's parent as its own parent. The
            ' sort ID is still computed from the picked task itself, which is why the raw form
            ' value is reused instead of the reassigned sTiidp.
            If sNodeType = "brother" Then
                sTiidp = getProjTaskValue(gPguid, sTiidp, "gguidp")
                lmsortid = objTask.getBrotherSortID(gPguid, Request.Form("sltTGuid") & "")
            Else
                lmsortid = objTask.getSonSortID(gPguid, sTiidp)
            End If


            ' The level is one below the parent: a parent with tlevel "2" gives 3, and no parent
            ' row (an empty value) gives 1.
            If getProjTaskValue(gPguid, sTiidp, "tlevel") <> "" Then
                iLevel = CLng(getProjTaskValue(gPguid, sTiidp, "tlevel")) + 1
            Else
                iLevel = 1
            End If

            If sIniProgress & "" = "" Then sIniProgress = 0

            ' The user must hold task_tadmin or be the check user of the chosen parent task.
            ' Otherwise NoPermEnd stops the request before anything is written.
            If Not getPerm(gPguid, "task_tadmin") And Not getProjTaskValue(gPguid, sTiidp, "checkuguid") = getLoginInfo("gguid") Then
                NoPermEnd(gPguid, "task_tadmin")
            End If

            '--------- Variable for TaskHistory table -------------'
            ptaskoverload = CalculateAverageWorkTime(sDur * 60, sDtbegin, sDtend, sCalType, pspandate)

            ' The history row is written before the task row, with the same new GUID and the
            ' duration times 60; the sDur text "2.5" gives 150.
            Call objTask.AddTaskHistory( _
              gPguid, _
              sNewGuid, _
              "PLANEDIT", _
              sUguid_wk, _
              sDur * 60, _
              sDtbegin, _
              sDtend, _
              pspandate, _
              sIniProgress, _
              sState, _
              "0", _
              "0", _
              sHistoryMemo, _
              "" _
              )



            ' Most text columns go through SqlEncodeUnicode or have their quotes doubled. The
            ' dates go through SDateTimeEnc, and btime and mtime both get the current time.
            ' pduration is written as an expression, so a duration of "2.5" becomes 2.5*60 in SQL.
            ' worktime and worktime2 start at 0 and are filled by the calls that follow.
            strSql = "insert into prm_task(gguid,gguidp,taskphase, tasktp,name,pguid,vguid,masteruguid,testuguid,checkuguid,caltype, startdate, finishdate,pstartdate,pfinishdate,state,taskmemo,uguid, progress, sortid,btime,mtime,tlevel,pduration,pdurationfmt,iftrace,priority,severity,pspandate,pspandatefmt,ptaskoverload,worktime,worktime2) values ('" & _
            sNewGuid & "','" & _
            Replace(sTiidp & "", "'", "''") & "'," & _
            SqlEncodeUnicode(sTaskPhase) & "," & _
            SqlEncodeUnicode(sTasktp) & "," & _
            SqlEncodeUnicode(sTaskname) & ",'" & _
            Replace(gPguid & "", "'", "''") & "','" & _
            Replace(sVguid & "", "'", "''") & "','" & _
            Replace(sUguid_ms & "", "'", "''") & "','" & _
            Replace(sUguid_wk & "", "'", "''") & "','" & _
            Replace(sUguid_cn & "", "'", "''") & "'," & _
            SqlEncodeUnicode(sCalType) & "," & _
            SDateTimeEnc(sDtbegin_act) & "," & _
            SDateTimeEnc(sDtend_act) & "," & _
            SDateTimeEnc(sDtbegin) & "," & _
            SDateTimeEnc(sDtend) & ",'" & _
            Replace(sState & "", "'", "''") & "'," & _
            SqlEncodeUnicode(sMemo) & ",'" & _
            gUguid & "'," & _
            sIniProgress & "," & _
            lmsortid & "," & _
            SDateTimeEnc(GetNowTime()) & "," & _
            SDateTimeEnc(GetNowTime()) & "," & _
            iLevel & "," & _
            CDbl(sDur) & "*60,1,'" & _
            sTrace & "'," & _
            SqlEncodeUnicode(sPriority) & "," & _
            SqlEncodeUnicode(sSeverity) & "," & _
            pspandate & ",3," & _
            ptaskoverload & ",0,0)"

            ' A non-zero result from ExecuteSQL means failure; the page writes the database error
            ' text and ends, so none of the follow-up updates run.
            If ExecuteSQL("", strSql) <> 0 Then
                Response.Write(getRes("pub_res", "gsDataBaseError"))
                Response.End()
            End If

            ' Order matters: the new row must exist before its work time, relations and parent
            ' schedule are derived from it.
            Call objTask.UpdateTaskRealWorkTime(sNewGuid)
            Call objTask.DeleteRelationAndInsertSelf(gPguid, sNewGuid)

            '-- Update Parent Schedule --'
            Call objTask.updateParentSchedule(gPguid, sTiidp, sDtbegin_act, sDtend_act, sNewGuid)

            ' The log entry is keyed by the new task GUID.
            WriteLog2("TASK", getRes("plan_res", "ptLOG_TADD"), 3, sNewGuid)

            '-- SendPlanMsg --'
            Call objTask.SendPlanMsg(gPguid, sNewGuid, getLoginInfo("gguid"), True)

            ' "addmore" reopens this page empty for another task, and the session values saved
            ' above prefill it. Otherwise the user goes to the new task's detail frame.
            If (Request.Form("addmore") & "") = "Y" Then
                Response.Redirect("plan_add.aspx?" & getLastPCdUrl & "&act=add&states=NP")
            Else
                Response.Redirect("plan_detail_frame.aspx?" & getLastPCdUrl & "&" & getReturnUrlUrl & "&tiid=" & sNewGuid & "&pguid=" & gPguid)
            End If

        Else
            ' Display branch. The parent comes from the query here, not from the posted form.
            sTiidp = Request.QueryString("tiidp")
            ' single=ON copies every field of the task identified by tiidp into the form. If no
            ' row matches, the values from the request and the defaults above remain.
            If sAction = "add" And Request.QueryString("single") = "ON" Then
                strSql = "select * from prm_task where gguid='" & Replace(sTiidp & "", "'", "''") & "'"
                If OpenDbRst("", strSql, objRst, False) <> 0 Then
                    Response.Write(getRes("pub_res", "gsDataBaseError"))
                    Response.End()
                End If
                If Not objRst.eof Then
                    sVguid = objRst("vguid").Value.ToString
                    sTasktp = objRst("tasktp").Value.ToString
                    sTaskPhase = objRst("taskphase").Value.ToString

                    sUguid_ms = objRst("masteruguid").Value.ToString
                    sUguid_wk = objRst("testuguid").Value.ToString
                    sUguid_cn = objRst("checkuguid").Value.ToString

                    sState = objRst("state").Value.ToString
                    sCalType = objRst("caltype").Value.ToString
                    sPriority = objRst("priority").Value.ToString
                    sSeverity = objRst("severity").Value.ToString
                    sTrace = objRst("iftrace").Value.ToString
                    ' The planned dates come back as strings from ToString; they are passed on as
                    ' is to the duration calculation below.
                    sDtbegin = objRst("pstartdate").Value.ToString
                    sDtend = objRst("pfinishdate").Value.ToString
                    sMemo = objRst("taskmemo").Value.ToString
                End If
                ' The recordset is closed whether or not a row was found.
                objRst.Close()
            Else
                ' With no tiidp in the query, the parent saved at the last submission is reused.
                If sTiidp = "" Then sTiidp = getSessionInfo("PROJPLAN", "sTiidp")
                sTiid = Request.QueryString("tiid")
                sVguid = getSessionInfo("PROJPLAN", "sVguid")
                sTasktp = getSessionInfo("PROJPLAN", "sTasktp")
                sTaskPhase = getSessionInfo("PROJPLAN", "sTaskphase")
                sUguid_ms = getSessionInfo("PROJPLAN", "taskmguid")
                sUguid_cn = getSessionInfo("PROJPLAN", "taskcguid")
                sUguid_wk = getSessionInfo("PROJPLAN", "taskdguid")

                sState = getSessionInfo("PROJPLAN", "sState")
                sCalType = getSessionInfo("PROJPLAN", "sCalType")
                sPriority = getSessionInfo("PROJPLAN", "taskPriority")
                sSeverity = getSessionInfo("PROJPLAN", "taskSeverity")
                ' Saved dates are parsed only when present, so the defaults computed at the start
                ' of the load stay in place when nothing was saved.
                If getSessionInfo("PROJPLAN", "taskBeginDate") & "" <> "" Then sDtbegin = CDate(getSessionInfo("PROJPLAN", "taskBeginDate"))
                If getSessionInfo("PROJPLAN", "taskEndDate") & "" <> "" Then sDtend = CDate(getSessionInfo("PROJPLAN", "taskEndDate"))
                sNodeType = getSessionInfo("PROJPLAN", "sNodeType")

                sTrace = getSessionInfo("PROJPLAN", "sTrace")
                sTasktp = getSessionInfo("PROJPLAN", "sTasktp")

                ' This is a fallback for values that are still unset. Most are already set at the
                ' start of the load.
                If sDtbegin Is Nothing Then sDtbegin = Date.Now.Date
                If sDtbegin_act Is Nothing Then sDtbegin_act = sDtbegin
                If sDtend Is Nothing Then sDtend = DateAdd("w", 30, Date.Now.Date)
                If sDtend_act Is Nothing Then sDtend_act = sDtend

                If sState = "" Then sState = "P"
                If sTrace = "" Then sTrace = "Y"

                ' The master and check users default to the logged-in user; the worker (testuguid)
                ' has no default.
                If sUguid_ms = "" Then sUguid_ms = getLoginInfo("gguid")
                If sUguid_cn = "" Then sUguid_cn = getLoginInfo("gguid")


                ' Fixed codes fill any setting that was not saved in the session, so the form's
                ' selects always have a choice.
                If sCalType = "" Then sCalType = "CAL_DEFAULT"
                If sTaskPhase = "" Then sTaskPhase = "TPCODING"
                If sPriority = "" Then sPriority = "NORMAL"
                If sSeverity = "" Then sSeverity = "AVERAGE"

            End If
            ' The default duration comes from the work days between the planned dates under the
            ' calendar type. It is rounded to one decimal (4.26 gives 4.3), and a non-numeric
            ' result becomes "0".
            sDur = WorkTimeConvert(getWorkDaysBetweenDate(sCalType, sDtbegin, sDtend), 3, 2)
            '-- round the workdur to nearest 1 digit no --'
            If IsNumeric(sDur) Then sDur = Math.Round(sDur, 1) Else sDur = "0"

            ' Version lookup order: task or session value, then the sltVguid query value, then the
            ' project's newest version.
            If sVguid & "" = "" Then
                sVguid = Request.QueryString("sltVguid") & ""
                If sVguid = "" Then
                    sVguid = GetNewestVersion(gPguid)
                End If
            End If

            ' Fills the out* fields with the project's control limits for the version; the form
            ' reads them.
            GetWarningAndError(gPguid, "", sVguid, "", outIsControl, outMax_Worktime, outWarning_FinishDate, outError_FinishDate, outWarning_Pduration, outError_Pduration)
        End If

        ' Repeats the check for the display path. A submission has already redirected or ended the
        ' response before reaching here.
        If Not getPerm(gPguid, "task_tadmin") And Not getProjTaskValue(gPguid, sTiidp, "checkuguid") = getLoginInfo("gguid") Then
            NoPermEnd(gPguid, "task_tadmin")
        End If

    End Sub
    ''' <summary>
    ''' Builds a script block that reloads the window two levels up the opener chain when it exists;
    ''' the catch swallows any access error.
    ''' </summary>
    Public Function RefreshTopFrame()
        Dim sTmp
        sTmp = "<script language=""javascript"">" & vbCrLf
        sTmp = sTmp & "try {" & vbCrLf
        sTmp = sTmp & "if (window.opener.parent.opener != null)" & vbCrLf
        sTmp = sTmp & "window.opener.parent.opener.location.reload();" & vbCrLf
        sTmp = sTmp & "}" & vbCrLf
        sTmp = sTmp & "catch(e)" & vbCrLf
        sTmp = sTmp & "{" & vbCrLf
        sTmp = sTmp & "//ignore all error" & vbCrLf
        sTmp = sTmp & "}" & vbCrLf
        sTmp = sTmp & "finally {" & vbCrLf
        sTmp = sTmp & "}" & vbCrLf
        sTmp = sTmp & "</script>" & vbCrLf
        RefreshTopFrame = sTmp
    End Function

End Class
