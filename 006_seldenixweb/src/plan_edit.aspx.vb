' Edits one planning task in a project: a GET loads the task row into the page fields that the
' markup renders, and a POST with act=edit and upd=1 writes the form back and ends the response.
' Page_Load reads query and form values first, then either saves or loads, and finally runs the
' permission check and derives the re-choose flags and work count. On save it records history,
' updates prm_task, rebuilds the task's relation rows, reschedules the parent, and calls MoveTask
' when the tree position changes. fmtdate formats the child date range, and RefreshTopFrame builds
' a script for reloading the opener's windows.
Imports util = seldenix.common.utils
Imports db = seldenix.common.db
Imports seldenix.business

Public Class plan_edit
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Business helper shared by the save path for sort ids, history, relations, parent scheduling
    ''' and plan messages.
    ''' </summary>
    Protected objTask As New seldenix.business.TaskPage
    Protected addtime, sFlag, nFlag
    Protected sTaskPhase, sCalType, sIniProgress, sProgress, lscheduleprocess, snowdate, sProgressBarColor
    Protected sDur, sTrace, sPriority, sSeverity, sNodeType, iLevel, lmsortid
    Protected ifCanRechooseParent, ifCanRechooseType
    ''' <summary>
    ''' Set from a count of prm_task rows whose gguidp is the current task, so a new task id of ""
    ''' normally gives False.
    ''' </summary>
    Protected ifHasChild As Boolean = False
    Protected allCounts, wkCounts, unwkCounts, cnCounts, uncnCounts, arrParentTask

    ''' <summary>
    ''' Stored planned duration and its format code; on load they are converted to format 2 to fill
    ''' sDur.
    ''' </summary>
    Protected tmpPDuration, tmpPDurationfmt

    Protected sTiid, sTiidp, sTasktp, sVguid, sTaskname, gPguid, sAction, sOldTiidP, iOldLevel
    Protected sDtbegin_actTmp, sDtbeginTmp, sDtend_actTmp, sDtendTmp
    Protected sDtbegin_act, sDtbegin, sDtend_act, sDtend
    Protected sUguid_ms, sUguid_wk, sUguid_cn, sState, sMemo, Old_worktime, New_worktime, sSql_worktime, strSql, objRst, pspandate, ptaskoverload
    Protected sHistoryMemo, changetype, childdatefrom, childdateto
    Protected outIsControl, outMax_Worktime, outWarning_FinishDate, outError_FinishDate, outWarning_Pduration, outError_Pduration
    ''' <summary>
    ''' Only set True on load, when the task has a type and the edit_worktime config value is Y in
    ''' any case.
    ''' </summary>
    Protected bCanEditWorktime As Boolean = False
    Protected sSelectedVersion As String = ""

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        'CODEGEN: これは Web フォーム デザイナで必要です。
        '
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Runs on every request: first it gathers inputs with defaults, then the save branch (which
    ''' never returns normally), then the load branch, and always the permission and flag checks at
    ''' the end.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim IfUpdateTree As Boolean = False
        util.WriteAspHeader()
        util.LoginCheck()

        ' Appending "" turns a missing query or form value into an empty string, so later
        ' comparisons with "" work without null checks.
        sTiid = Request.QueryString("tiid") & ""
        sTiidp = Request.QueryString("tiidp") & ""
        sSelectedVersion = Request.QueryString("sltVguid") & ""

        sTaskname = Request.Form("txt_name") & ""
        sTasktp = Request.Form("sel_tasktp") & ""
        sVguid = Request.Form("sel_ver") & ""

        sAction = Request.QueryString("act") & ""

        sTaskname = Request.Form("txt_name") & ""
        sTasktp = Request.Form("sel_tasktp") & ""
        sVguid = Request.Form("sel_ver") & ""

        sUguid_ms = Request.Form("sel_user_ms") & ""
        sUguid_wk = Request.Form("sel_user_wk") & ""
        sUguid_cn = Request.Form("sel_user_cn") & ""

        ' Slashes become dashes before CDate, so a form value like 2/3 style input is parsed in
        ' the dash form.
        sDtbeginTmp = Replace(Request.Form("txtdtbegin") & "", "/", "-")
        sDtbegin_actTmp = Replace(Request.Form("txtdtbegin_act") & "", "/", "-")
        sDtendTmp = Replace(Request.Form("txtdtend") & "", "/", "-")
        sDtend_actTmp = Replace(Request.Form("txtdtend_act") & "", "/", "-")

        ' Planned begin defaults to today; the actual begin and end below default to the planned
        ' values, so an empty actual date copies the plan.
        If sDtbeginTmp = "" Then
            sDtbegin = Now.Date

        Else
            sDtbegin = CDate(sDtbeginTmp)
        End If

        If sDtbegin_actTmp = "" Then
            sDtbegin_act = sDtbegin
        Else
            sDtbegin_act = CDate(sDtbegin_actTmp)
        End If
        If sDtendTmp = "" Then
            sDtend = DateAdd("w", 30, Now.Date)    '終了日のデフォルト値に現在＋30日を設定
        Else
            sDtend = CDate(sDtendTmp)
        End If

        If sDtend_actTmp = "" Then
            sDtend_act = sDtend
        Else
            sDtend_act = CDate(sDtend_actTmp)
        End If

        sMemo = Request.Form("ta_memo") & ""
        sHistoryMemo = Request.Form("ta_historymemo") & ""
        sState = Request.Form("sel_state") & ""
        ' An empty state is saved as P.
        If sState = "" Then sState = "P"
        gPguid = Request.QueryString("pguid") & ""
        If gPguid = "" Then
            ' Without a pguid in the query the project comes from util.getLastPCd.
            gPguid = util.getLastPCd()
        End If
        nFlag = False
        sFlag = ""

        sDur = Request.Form("txt_dur") & ""

        sTrace = Request.Form("chkTrace") & ""

        ' A checkbox posts a value only when ticked, so any value means Y and absence means N.
        If sTrace = "" Then
            sTrace = "N"
        Else
            sTrace = "Y"
        End If

        Dim tmp

        'work exist?
        ifCanRechooseParent = True
        ifCanRechooseType = True
        tmp = ""

        If db.getSQLCount2(tmp, "select count(*) from prm_task where gguidp=" & util.SqlEncode(sTiid)) > 0 Then
            ifHasChild = True
        Else
            ifHasChild = False
        End If

        snowdate = Now.Date

        sIniProgress = 0

        sTaskPhase = Request.Form("sel_taskphase") & ""
        sCalType = Request.Form("sel_caltype") & ""
        sProgress = Request.Form("txt_progress") & ""
        Old_worktime = Request.Form("old_worktime") & ""
        New_worktime = Request.Form("new_worktime") & ""

        ' The form sends progress as a fraction, which is stored as a whole number: 0.35 becomes
        ' CInt(35) = 35. The load branch divides by 100 to reverse this.
        If Trim(sProgress & "") <> "" Then
            sProgress = CInt(CDbl(sProgress) * 100)
        End If


        ' Save path; everything inside ends with Response.End, so the load code below only runs
        ' for views.
        If (sAction = "edit") And (Request.QueryString("upd") & "" = "1") Then

            ' Old parent and level are kept so MoveTask can compute the level change and the old
            ' parent can be rescheduled afterwards.
            sOldTiidP = util.getProjTaskValue(gPguid, sTiid, "gguidp")
            iOldLevel = util.getProjTaskValue(gPguid, sTiid, "tlevel")

            arrParentTask = util.getTaskArray2(gPguid, sOldTiidP)

            ' Saving needs the task_tadmin permission, or the login gguid must equal element 11 of
            ' the old parent's task array; otherwise NoPermEnd is called.
            If Not util.getPerm(gPguid, "task_tadmin") And Not arrParentTask(11) = util.getLoginInfo("gguid") Then
                util.NoPermEnd(gPguid, "task_tadmin")
            End If


            ' On save the actual dates are overwritten with the planned ones, so both pairs are
            ' written equal.
            sDtbegin_act = sDtbegin
            sDtend_act = sDtend
            sPriority = Request.Form("sel_priority") & ""
            sSeverity = Request.Form("sel_severity") & ""

            sNodeType = Request.Form("optNodeType") & ""


            ' For brother the selected task's own parent becomes the new parent and the sort id
            ' comes from the brother position; otherwise the selected task itself is the new
            ' parent.
            If sNodeType = "brother" Then
                sTiidp = util.getProjTaskValue(gPguid, Request.Form("sltTGuid") & "", "gguidp")
                lmsortid = objTask.getBrotherSortID(gPguid, Request.Form("sltTGuid") & "")
            Else
                sTiidp = Request.Form("sltTGuid") & ""
                lmsortid = objTask.getSonSortID(gPguid, sTiidp)
            End If

            ' Level is the new parent's tlevel plus one, e.g. a parent at level 2 gives 3; an
            ' empty parent level gives 1.
            If util.getProjTaskValue(gPguid, sTiidp, "tlevel") <> "" Then
                iLevel = CLng(util.getProjTaskValue(gPguid, sTiidp, "tlevel")) + 1
            Else
                iLevel = 1
            End If

            'add worktime change history
            If Not IsNumeric(Old_worktime) Or Not IsNumeric(New_worktime) Then
                sSql_worktime = ""
            ElseIf (Old_worktime & "") <> (New_worktime & "") Then
                ' Worktime is written only when both values are numeric and differ; hours are
                ' stored times 60, so 2.5 becomes worktime=150 and worktime2=150.
                sSql_worktime = ",worktime=" & CLng(New_worktime * 60) & ",worktime2=" & CLng(New_worktime * 60)
            Else
                sSql_worktime = ""
            End If

            ' pspandate is passed by reference and filled by this call, then written by the UPDATE
            ' below.
            ptaskoverload = util.CalculateAverageWorkTime(sDur * 60, sDtbegin, sDtend, sCalType, pspandate)

            ' The duration is rounded to one decimal and then multiplied by 60, e.g. 1.5 becomes
            ' 90; "old" is passed when worktime did not change. The returned change type decides
            ' later whether a plan message is sent.
            If (sSql_worktime & "") <> "" Then
                changetype = objTask.AddTaskHistory(gPguid, sTiid, "PLANEDIT", sUguid_wk, Math.Round(CDbl(sDur), 1) * 60, sDtbegin, sDtend, pspandate, sProgress, sState, Math.Round(CDbl(New_worktime), 1) * 60, Math.Round(CDbl(New_worktime), 1) * 60, sHistoryMemo, "")
            Else
                changetype = objTask.AddTaskHistory(gPguid, sTiid, "PLANEDIT", sUguid_wk, Math.Round(CDbl(sDur), 1) * 60, sDtbegin, sDtend, pspandate, sProgress, sState, "old", "old", sHistoryMemo, "")
            End If

            ' An empty progress is written as 0 so the UPDATE text has a value after progress=.
            If sProgress & "" = "" Then sProgress = 0


            If Request.Form("updateTree") & "" = "true" Then
                IfUpdateTree = True
            Else
                IfUpdateTree = False
            End If

            ' A relation row with the task as parent and the new parent as child means the chosen
            ' parent lies under this task; the tree move is then cancelled and the old parent
            ' kept.
            strSql = "select count(*) from prm_task_relation where pguid=" & util.SqlEncode(gPguid) & " and parentguid=" & util.SqlEncode(sTiid) & " and childguid=" & util.SqlEncode(sTiidp) & " "

            tmp = ""
            If db.getSQLCount2(tmp, strSql) > 0 Then
                IfUpdateTree = False
                sTiidp = sOldTiidP
            End If

            ' The two statements match except that only this one writes tlevel and sortid.
            If IfUpdateTree Then
                strSql = "update prm_task set gguidp =" & util.SqlEncode(sTiidp) & ",tasktp =" & util.SqlEncode(sTasktp) & ",taskphase =" & util.SqlEncodeUnicode(sTaskPhase) & ",name =" & util.SqlEncodeUnicode(sTaskname) & ",vguid=" & util.SqlEncode(sVguid) & ",masteruguid=" & util.SqlEncode(sUguid_ms) & ",testuguid=" & util.SqlEncode(sUguid_wk) & ",checkuguid=" & util.SqlEncode(sUguid_cn) & ",caltype=" & util.SqlEncodeUnicode(sCalType) & ",startdate=" & util.SDateTimeEnc(sDtbegin_act) & ",finishdate=" & util.SDateTimeEnc(sDtend_act) & ",pstartdate=" & util.SDateTimeEnc(sDtbegin) & ",pfinishdate=" & util.SDateTimeEnc(sDtend) & ",state=" & util.SqlEncode(sState) & ",taskmemo=" & util.SqlEncodeUnicode(sMemo) & ",progress=" & sProgress & ",mtime=" & util.SDateTimeEnc(util.GetNowTime) & ",pduration=" & Math.Round(CDbl(sDur), 1) & "*60,pdurationfmt=1,iftrace='" & sTrace & "',priority=" & util.SqlEncodeUnicode(sPriority) & ",severity=" & util.SqlEncodeUnicode(sSeverity) & ",tlevel=" & iLevel & ",sortid=" & lmsortid & ",pspandate=" & pspandate & ",ptaskoverload=" & ptaskoverload & sSql_worktime & " where gguid=" & util.SqlEncode(sTiid)
            Else
                strSql = "update prm_task set gguidp =" & util.SqlEncode(sTiidp) & ",tasktp =" & util.SqlEncode(sTasktp) & ",taskphase =" & util.SqlEncodeUnicode(sTaskPhase) & ",name =" & util.SqlEncodeUnicode(sTaskname) & ",vguid=" & util.SqlEncode(sVguid) & ",masteruguid=" & util.SqlEncode(sUguid_ms) & ",testuguid=" & util.SqlEncode(sUguid_wk) & ",checkuguid=" & util.SqlEncode(sUguid_cn) & ",caltype=" & util.SqlEncodeUnicode(sCalType) & ",startdate=" & util.SDateTimeEnc(sDtbegin_act) & ",finishdate=" & util.SDateTimeEnc(sDtend_act) & ",pstartdate=" & util.SDateTimeEnc(sDtbegin) & ",pfinishdate=" & util.SDateTimeEnc(sDtend) & ",state=" & util.SqlEncode(sState) & ",taskmemo=" & util.SqlEncodeUnicode(sMemo) & ",progress=" & sProgress & ",mtime=" & util.SDateTimeEnc(util.GetNowTime) & ",pduration=" & Math.Round(CDbl(sDur), 1) & "*60,pdurationfmt=1,iftrace='" & sTrace & "',priority=" & util.SqlEncodeUnicode(sPriority) & ",severity=" & util.SqlEncodeUnicode(sSeverity) & ",pspandate=" & pspandate & ",ptaskoverload=" & ptaskoverload & sSql_worktime & " where gguid=" & util.SqlEncode(sTiid)
            End If


            tmp = ""
            db.ExecuteSQL(tmp, strSql)

            ' Relation rows for the task are rebuilt before the parent schedule and MoveTask,
            ' which read prm_task_relation.
            objTask.DeleteRelationAndInsertSelf(gPguid, sTiid)


            objTask.updateParentSchedule(gPguid, sTiidp, sDtbegin_act, sDtend_act, sTiid)

            ' Descendants get their level shifted by the difference, e.g. from level 2 to level 4
            ' each child moves down by 2.
            If IfUpdateTree Then
                MoveTask(gPguid, sTiid, (iLevel - iOldLevel), lmsortid, sOldTiidP, sTiidp)
                tmp = ""

                ' If the task no longer sits under the old parent, that parent's schedule is
                ' recalculated as well.
                If db.getSQLCount2(tmp, "select count(*) from prm_task where gguidp=" & util.SqlEncode(sOldTiidP) & " and gguid=" & util.SqlEncode(sTiid)) = 0 Then
                    objTask.updateParentSchedule2(gPguid, sOldTiidP & "")
                End If
            End If

            util.WriteLog2("TASK", util.getRes("plan_res", "ptLOG_TEDIT"), 3, sTiid)

            ' Only worktime, worker and state changes send a plan message, addressed from the
            ' logged-in user.
            If (changetype = "WORKTIME") Or (changetype = "WORKUGUID") Or (changetype = "STATE") Then
                objTask.SendPlanMsg(gPguid, sTiid, util.getLoginInfo("gguid"), False)
            End If

            ' The opener is refreshed by the returned script and the page stops here, so no form
            ' is rendered after a save.
            Response.Write(util.ExpParentRefresh())

            Response.End()

        End If

        ' Load path: fields are filled from the stored row and override the form defaults read
        ' above.
        If Not sTiid = "" Then
            strSql = "select * from prm_task where gguid=" & util.SqlEncode(sTiid)
            tmp = ""
            If db.OpenDbRst(tmp, strSql, objRst, False) <> 0 Then
                Response.Write(util.getRes("pub_res", "gsDataBaseError"))
                Response.End()
            End If

            ' No row sets nFlag, which the page uses to reject access.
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


                ' An empty worktime shows 0; otherwise it is converted from format 1 to format 2
                ' for display.
                If (objRst("worktime").Value.ToString & "") = "" Then
                    Old_worktime = "0"
                Else
                    Old_worktime = util.WorkTimeConvert(objRst("worktime").Value.ToString, 1, 2)
                End If

                If Not sTasktp = "" And UCase(util.getConfigInfo("edit_worktime") & "") = "Y" Then
                    bCanEditWorktime = True
                End If


                ' A missing duration counts as 0 and a missing format as 1 before converting to
                ' format 2 and rounding to two decimals.
                If (objRst("pduration").Value.ToString & "") = "" Then
                    tmpPDuration = 0
                Else
                    tmpPDuration = Math.Round(CLng(objRst("pduration").Value.ToString & ""), 1)
                End If

                If (objRst("pdurationfmt").Value.ToString & "") = "" Then
                    tmpPDurationfmt = 1
                Else
                    tmpPDurationfmt = CLng(objRst("pdurationfmt").Value.ToString & "")
                End If

                sDur = util.WorkTimeConvert(tmpPDuration, tmpPDurationfmt, 2)

                If IsNumeric(sDur) Then sDur = Math.Round(sDur, 2)

                sTrace = objRst("iftrace").Value.ToString & ""
                sPriority = objRst("priority").Value.ToString & ""
                sSeverity = objRst("severity").Value.ToString & ""

                ' Stored whole-number progress becomes a fraction again, e.g. 35 becomes 0.35.
                If Trim(sProgress & "") <> "" Then
                    sProgress = CDbl(sProgress) / 100
                End If

                lscheduleprocess = CDbl(util.getScheduleProcess(sCalType, sDtbegin_act, sDtend_act, snowdate)) * 100

                ' The bar turns red only when the schedule value is above the progress and the
                ' task is traced; an empty progress counts as 0.
                If lscheduleprocess > IIf(Trim(sProgress & "") = "", 0, sProgress) And (objRst("iftrace").Value.ToString & "" = "Y") Then
                    sProgressBarColor = "red"
                Else
                    sProgressBarColor = "blue"
                End If

                ' After the comparison the number is replaced by a formatted percent string for
                ' display.
                lscheduleprocess = util.FmtPercent(lscheduleprocess / 100)

                ' Finds the earliest planned start and latest planned finish among all tasks
                ' related under this one, leaving out its own self row.
                strSql = "select min(child.pstartdate) as minpstartdate,max(child.pfinishdate) as maxpfinishdate   from prm_task as parent,prm_task as child,prm_task_relation  where parent.pguid=prm_task_relation.pguid and child.pguid=prm_task_relation.pguid and   parent.gguid=" & util.SqlEncode(sTiid) & " and prm_task_relation.parentguid=" & util.SqlEncode(sTiid) & "  and prm_task_relation.childguid=child.gguid and parent.gguid<>child.gguid"
                tmp = ""
                If db.OpenDbRst(tmp, strSql, objRst, False) <> 0 Then
                    Response.Write(util.getRes("pub_res", "gsDataBaseError"))
                    Response.End()
                End If


                ' Without a result row the task's own planned dates are used as the range.
                If Not objRst.eof Then
                    childdatefrom = fmtdate(objRst("minpstartdate").Value.ToString)
                    childdateto = fmtdate(objRst("maxpfinishdate").Value.ToString)
                Else
                    childdatefrom = fmtdate(sDtbegin)
                    childdateto = fmtdate(sDtend)
                End If


            Else
                nFlag = True
                'Not found right record,reject access.
            End If

            objRst = Nothing
            ' A task without a version falls back to the project's newest version before the
            ' warning and error limits are looked up.
            If sVguid & "" = "" Then
                sVguid = util.GetNewestVersion(gPguid)
            End If

            ' The out arguments are filled by reference with the control flag, max worktime and
            ' finish date and duration limits.
            util.GetWarningAndError(gPguid, sTiid, sVguid, sCalType, outIsControl, outMax_Worktime, outWarning_FinishDate, outError_FinishDate, outWarning_Pduration, outError_Pduration)

        End If

        ' Checked again for views, using the parent taken from the query or from the stored row.
        arrParentTask = util.getTaskArray2(gPguid, sTiidp)

        If Not util.getPerm(gPguid, "task_tadmin") And Not arrParentTask(11) = util.getLoginInfo("gguid") Then
            util.NoPermEnd(gPguid, "task_tadmin")
        End If

        ' A task with a type cannot change type once prm_works rows point to it; a task without a
        ' type cannot once it has child tasks.
        If Not sTasktp = "" Then
            tmp = ""
            If db.getSQLCount2(tmp, "select count(*) from prm_works where tguid=" & util.SqlEncode(sTiid)) > 0 Then
                ifCanRechooseType = False
            Else
                ifCanRechooseType = True
            End If
        Else
            tmp = ""
            If db.getSQLCount2(tmp, "select count(*) from prm_task where gguidp=" & util.SqlEncode(sTiid)) > 0 Then
                ifCanRechooseType = False
            Else
                ifCanRechooseType = True
            End If
        End If

        ' The query flag ifCanRechooseParent=N forces ifCanRechooseType to False.
        If Request.QueryString("ifCanRechooseParent") = "N" Then
            ifCanRechooseType = False
        End If

        tmp = ""
        allCounts = db.getSQLCount2(tmp, "select count(*) from prm_works where tguid=" & util.SqlEncode(sTiid))
    End Sub

    ''' <summary>
    ''' Builds a script that reloads the opener's parent's opener and the ftitle frame of the
    ''' opener's parent, ignoring any script error such as a closed window.
    ''' </summary>
    Public Function RefreshTopFrame()
        Dim temp
        temp = "<script language=""javascript"">" & vbCrLf
        temp = temp & "try {" & vbCrLf
        temp = temp & "if (window.opener.parent.opener != null)" & vbCrLf
        temp = temp & "window.opener.parent.opener.location.reload();" & vbCrLf
        temp = temp & "if ((window.opener != null)&&(window.opener.parent != null))" & vbCrLf
        temp = temp & "window.opener.parent.frames[""ftitle""].location.reload();" & vbCrLf
        temp = temp & "}" & vbCrLf
        temp = temp & "catch(e)" & vbCrLf
        temp = temp & "{" & vbCrLf
        temp = temp & "//ignore all error" & vbCrLf
        temp = temp & "}" & vbCrLf
        temp = temp & "finally {" & vbCrLf
        temp = temp & "}" & vbCrLf
        temp = temp & "</script>" & vbCrLf

        RefreshTopFrame = temp
    End Function


    ''' <summary>
    ''' Gives year/month/day without zero padding, so month 3 day 5 ends in /3/5; a value that is
    ''' not a date returns Nothing.
    ''' </summary>
    Public Function fmtdate(ByVal sDate)
        Dim temp
        If IsDate(sDate) Then
            temp = Year(CDate(sDate)) & "/" & Month(CDate(sDate)) & "/" & Day(CDate(sDate))
            fmtdate = temp
        End If
    End Function

    ''' <summary>
    ''' Moves the subtree below the moved task: each descendant gets a new level and sort id and
    ''' inherits the moved task's ancestor relations.
    ''' </summary>
    Public Function MoveTask(ByVal sPguid, ByVal sTguid, ByVal iChangedLevel, ByVal iNewSortid, ByVal sOldParentGuid, ByVal sNewParentGuid)
        Dim oRst, tRst, strSQL, tmp, sChildGuid, iChildLevel, sChildGuids
        Dim lNowSortid

        lNowSortid = iNewSortid

        ' The descendants are read for the page fields gPguid and sTiid, ordered by sortid so
        ' their relative order is kept after the move.
        strSQL = "select childguid,prm_task.tlevel from prm_task_relation,prm_task " & _
                 " where prm_task_relation.childguid=prm_task.gguid and prm_task.pguid=" & util.SqlEncode(gPguid) & " " & _
                 " and prm_task_relation.parentguid=" & util.SqlEncode(sTiid) & _
                 " and prm_task_relation.parentguid<>prm_task_relation.childguid " & _
                 " order by prm_task.sortid "

        tmp = ""
        If db.OpenDbRst(tmp, strSQL, oRst, False) <> 0 Then
            Response.Write(util.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        sChildGuids = ""
        ' With no descendants nothing is changed.
        If Not oRst.eof Then
            While Not oRst.eof
                sChildGuid = oRst("childguid").Value.ToString
                If sChildGuids <> "" Then
                    sChildGuids = sChildGuids & ","
                End If
                ' The quoted descendant ids form the IN list that marks which parent relations
                ' stay inside the subtree.
                sChildGuids = sChildGuids & util.SqlEncode(sChildGuid)
                oRst.MoveNext()
            End While
            ' Every relation row whose child is the moved task lists one of its recorded
            ' ancestors; each descendant is linked to all of them below.
            strSQL = "select parentguid from prm_task_relation " & _
                     " where pguid=" & util.SqlEncode(sPguid) & _
                     " and childguid=" & util.SqlEncode(sTguid) & _
                     ""
            tmp = ""
            If db.OpenDbRst(tmp, strSQL, tRst, False) <> 0 Then
                Response.Write(util.getRes("pub_res", "gsDataBaseError"))
                Response.End()
            End If

            ' The recordset is read a second time, so it must allow MoveFirst.
            oRst.MoveFirst()
            While Not oRst.eof
                sChildGuid = oRst("childguid").Value.ToString
                ' A non-numeric level is set to 1; otherwise the level change is added, e.g. level
                ' 3 with a change of 2 becomes 5.
                iChildLevel = (oRst("tlevel").Value.ToString)
                If IsNumeric(iChildLevel) Then
                    iChildLevel = CLng(iChildLevel) + CLng(iChangedLevel)
                Else
                    iChildLevel = 1
                End If
                ' Descendants take consecutive sort ids after the new one, e.g. 10 gives 11, 12
                ' and 13 for three children; every row at or above each id is shifted up first to
                ' make room.
                lNowSortid = lNowSortid + 1
                strSQL = "update prm_task set sortid=sortid + 1 where sortid>=" & lNowSortid
                tmp = ""
                db.ExecuteSQL(tmp, strSQL)
                strSQL = "update prm_task set tlevel=" & iChildLevel & ", sortid=" & lNowSortid & " where gguid=" & util.SqlEncode(sChildGuid)
                tmp = ""
                db.ExecuteSQL(tmp, strSQL)
                'delete the prm_task_relation's parent (which is not the new parent)
                strSQL = "delete from prm_task_relation" & _
                         " where pguid=" & util.SqlEncode(sPguid) & _
                         " and childguid=" & util.SqlEncode(sChildGuid) & _
                         " and parentguid not in (" & sChildGuids & ")" & _
                         " and parentguid<>childguid"
                tmp = ""
                db.ExecuteSQL(tmp, strSQL)
                'change the son's parent guid
                tRst.MoveFirst()
                ' A relation row is inserted only when the pair is missing, so running the move
                ' twice adds no duplicates.
                While Not tRst.Eof
                    strSQL = "select count(*) from prm_task_relation" & _
                             " where pguid=" & util.SqlEncode(sPguid) & _
                             " and parentguid=" & util.SqlEncode(tRst("parentguid").Value.ToString) & _
                             " and childguid=" & util.SqlEncode(sChildGuid) & _
                             ""
                    tmp = ""
                    If db.getSQLCount2(tmp, strSQL) = 0 Then
                        'if parent and child is not exist,then insert it
                        strSQL = _
                                 "insert into prm_task_relation(pguid,parentguid,childguid)values(" & _
                                 util.SqlEncode(sPguid) & "," & _
                                 util.SqlEncode(tRst("parentguid").Value.ToString) & "," & _
                                 util.SqlEncode(sChildGuid) & ")"
                        tmp = ""
                        db.ExecuteSQL(tmp, strSQL)
                    End If


                    tRst.MoveNext()
                End While


                oRst.MoveNext()
            End While
        End If
    End Function
End Class
