Option Strict Off
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text
Imports seldenix.common
Imports seldenix.business

''' <summary>
''' Renders, for one user and one date, an HTML table of projects and their tasks, with each task's
''' planned and actual progress, that day's reported hours and a link to view, write, edit or check
''' the daily report entry. Page_Load must run first: it loads the localized labels into the
''' protected fields, settles the hide-all-members flag, checks permissions and may bulk-check task
''' contents and redirect. It then fixes the target user, the selected project, the date and that
''' day's total normal and overtime hours. GetTaskListByUserDateHtml reads those fields, picks the
''' projects to show and passes each to GetTaskListOfProjectHTML, which builds a project header row
''' and hands it to GetTaskListByProjectHtml. That function queries the tasks and writes the header
''' just before the first task row, which GetARow builds. Rows go straight to Response.Write as they
''' are built, while the shared counter td drives alternating row styles and ids, and iDetail,
''' sGuidListString and tclist accumulate across all rows.
''' </summary>
Public Class drpt_showtask
	Inherits System.Web.UI.Page

	''' <summary>
	''' dtmDate is the selected date as a client date string, set in Page_Load; uguid, ucode and
	''' uname describe the user whose report is shown, taken from the query string when a uguid is
	''' given, else from the login.
	''' </summary>
	Protected dtmDate, ucode, uname, uguid
	''' <summary>
	''' fTotalTime and fTotalOverTime are the user's total normal and overtime hours for dtmDate,
	''' rounded to two decimals; GetARow subtracts each task content's own hours from them to get
	''' the hours reported on other tasks. fMustTime comes from the daily_hpd config value.
	''' </summary>
	Protected fTotalTime, fTotalOverTime, fMustTime
	''' <summary>
	''' action picks the link mode ("add" by default, "check", or anything else for browse-only); a
	''' non-empty curpguid limits the table to that one project; td is the running row number used
	''' for ids and striping; tclist gathers the guids of unchecked task contents in check mode; atc
	''' and arrtclist walk a submitted tclist in Page_Load.
	''' </summary>
	Protected action, curpguid, td, tclist, atc, arrtclist
	''' <summary>
	''' isCheck and chkFinish are True when the chkPercent or chkFinish query values are present and
	''' are passed to CheckTaskContent2; iDetail counts the task rows rendered and numbers their
	''' detail links.
	''' </summary>
	Protected isCheck, chkFinish, iDetail
	''' <summary>
	''' Collects one "taskguid|projectguid" pair per rendered task row, comma-separated, e.g.
	''' "t1|p1,t2|p1".
	''' </summary>
	Protected sGuidListString As New StringBuilder
	Protected objDaily As New seldenix.business.daily()
    ''' <summary>
    ''' "Y" or "N". With "N", outside check and browse modes, the task query also matches tasks in
    ''' state P that have no tester assigned, not only those assigned to this user.
    ''' </summary>
    Protected bHideAllMember As String
#Region   "language resource define"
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
	Protected msPROJECT_MANAGER
	Protected msNONE
	Protected msTEST_MANAGER
	Protected msPROJECT_STATE
	Protected msTRUE_PROCESS
	Protected msPRECAST_PROCESS
	Protected ptMEMO
	Protected pd_MsgViewDetail
    Protected msBROWSE, msEDIT, gs_WRITE, msNO_DAILY_REPORT, msUNCHECK, msCHECK
    Protected msNORMAL_WORK, msHOUR, msOVERTIME_WORK, msFINISH_PERCENT, msCHECKED, msUNCHECKED, gsNOPASS, ptDirTaskRes
#End Region
	''' <summary>
	''' Project list of the logged-in user; when the sys_viewotherproject config value is not "Y", a
	''' project is shown only if HasValueInString finds its guid here.
	''' </summary>
	Protected sAllProjects As String

#Region   " Web 窗体设计器生成的代码 "

    '将组建初始化器放置于此点
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: Web 窗体设计器要求该调用。
		'不要使用代码编辑器修改它。
		InitializeComponent()
	End Sub

#End Region


    ''' <summary>
    ''' Emits the project and task rows for uguid on dseldate. With no curpguid it makes three
    ''' passes: projects from getProjList that match the user in column 4 or 5 with column 6 "Y" but
    ''' are absent from the user's own project list; then the user's own projects; then projects
    ''' where the user has task content that day but that are not in that list. The return value is
    ''' always "", because every fragment is written and cleared at once.
    ''' </summary>
    Function GetTaskListByUserDateHtml(ByVal uguid, ByVal dseldate)
        Dim arrProjList, bProjHasTC
        Dim aProjRel, aTaskList, tc, aProj, bProjValid
        Dim s
        Dim aPNam As Object = ""
        ' Restarts the row counter so the first project header gets id td0 and the even-row style.
        td = 0
        s = ""

        ' aPNam starts empty and grows as ",p1,p2"; wrapping it in commas makes InStr match whole
        ' guids only, so ",,p1,p2," contains ",p2," and each project is rendered at most once
        ' across all three passes.
        If curpguid = "" Then
            arrProjList = utils.getUProjList(uguid)
            aTaskList = objDaily.GetExistTaskContentProjectList(uguid, dseldate)
            aProjRel = utils.getProjList()
            If Not aProjRel Is Nothing Then
                For Each tc In aProjRel
                    bProjHasTC = False
                    ' Only relation rows where the user appears in column 4 or 5 and column 6 is
                    ' "Y" are considered here.
                    If (tc(4) = uguid Or tc(5) = uguid) And tc(6) = "Y" Then
                        If Not arrProjList Is Nothing Then
                            For Each aProj In arrProjList
                                If aProj(0) = tc(0) Then
                                    bProjHasTC = True
                                    Exit For
                                End If
                            Next
                        End If
                        ' Projects already in the user's own list are skipped here and handled in
                        ' the next pass with their real validity; the ones rendered here are
                        ' always passed validity "Y".
                        If Not bProjHasTC Then
                            If InStr("," & aPNam & ",", "," & tc(0) & ",") = 0 Then
                                ' Visibility rule shared by every pass: either the system lets
                                ' everyone view other projects, or the project is among the
                                ' logged-in user's projects in sAllProjects.
                                If utils.getConfigInfo("sys_viewotherproject") = "Y" Or (utils.getConfigInfo("sys_viewotherproject") <> "Y" And utils.HasValueInString(sAllProjects, tc(0))) Then
                                    s = s & GetTaskListOfProjectHTML("Y", tc(0), uguid, dseldate)
                                    ' Writing and clearing s right away streams each project's
                                    ' output, so s is empty again before the next project.
                                    Response.Write(s)
                                    s = ""
                                    aPNam = aPNam & "," & tc(0)
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            If Not arrProjList Is Nothing Then
                For Each aProj In arrProjList
                    ' A project counts as valid only when its list flag is "Y" and its isvalid
                    ' value is "Y"; an invalid project renders nothing but is still added to
                    ' aPNam, so the third pass will not reconsider it.
                    If aProj(1) = "Y" And utils.getProjValue(aProj(0), "isvalid") & "" = "Y" Then
                        bProjValid = "Y"
                    Else
                        bProjValid = "N"
                    End If
                    If InStr("," & aPNam & ",", "," & aProj(0) & ",") = 0 Then
                        If utils.getConfigInfo("sys_viewotherproject") = "Y" Or (utils.getConfigInfo("sys_viewotherproject") <> "Y" And utils.HasValueInString(sAllProjects, aProj(0))) Then
                            s = s & GetTaskListOfProjectHTML(bProjValid, aProj(0), uguid, dseldate)
                            Response.Write(s)
                            s = ""
                            aPNam = aPNam & "," & aProj(0)
                        End If
                    End If
                Next
            End If
            ' Third pass: projects the user filed task content for on dseldate, with tc(0) the
            ' project guid and tc(1) its flag, skipped when already in the user's project list.
            If Not aTaskList Is Nothing Then
                For Each tc In aTaskList
                    bProjHasTC = False
                    If Not arrProjList Is Nothing Then
                        For Each aProj In arrProjList
                            If tc(0) = aProj(0) Then
                                bProjHasTC = True
                                Exit For
                            End If
                        Next
                    End If
                    If Not bProjHasTC Then
                        ' Same validity test as the second pass, using the flag from the
                        ' task-content row instead.
                        If tc(1) = "Y" And utils.getProjValue(tc(0), "isvalid") & "" = "Y" Then
                            bProjValid = "Y"
                        Else
                            bProjValid = "N"
                        End If
                        If InStr("," & aPNam & ",", "," & tc(0) & ",") = 0 Then
                            If utils.getConfigInfo("sys_viewotherproject") = "Y" Or (utils.getConfigInfo("sys_viewotherproject") <> "Y" And utils.HasValueInString(sAllProjects, tc(0))) Then
                                s = s & GetTaskListOfProjectHTML(bProjValid, tc(0), uguid, dseldate)
                                Response.Write(s)
                                s = ""
                                aPNam = aPNam & "," & tc(0)
                            End If
                        End If
                    End If
                Next
            End If
        Else
            ' With a selected project, only the visibility rule applies; the project's isvalid
            ' value is passed straight through, so rows appear only when it equals "Y".
            If utils.getConfigInfo("sys_viewotherproject") = "Y" Or (utils.getConfigInfo("sys_viewotherproject") <> "Y" And utils.HasValueInString(sAllProjects, curpguid)) Then
                s = s & GetTaskListOfProjectHTML(utils.getProjValue(curpguid, "isvalid"), curpguid, uguid, dseldate)
                Response.Write(s)
                s = ""
            End If
        End If
        ' s is always "" at this point; the output has already gone to Response.Write.
        GetTaskListByUserDateHtml = s
    End Function


    ''' <summary>
    ''' Builds the header row for one project and passes it to GetTaskListByProjectHtml, which
    ''' writes it only before the first task row, so a project with no matching tasks produces no
    ''' output at all. Nothing is built when bProjValid is not "Y". The result is whatever
    ''' GetTaskListByProjectHtml returns, which is always "".
    ''' </summary>
    Function GetTaskListOfProjectHTML(ByVal bProjValid, ByVal projectguid, ByVal uguid, ByVal dseldate)
        Dim s_prj, t_content
        s_prj = ""
        t_content = ""
        If bProjValid = "Y" Then
            Dim pTitle
            ' The row tooltip lists project manager name and code, test manager, and project
            ' state, one per line; each missing value shows msNONE.
            If utils.getProjValue(projectguid, "padmin") <> "" Then
                pTitle = msPROJECT_MANAGER & ":" & utils.HtmlEncode(utils.getUserValue(utils.getProjValue(projectguid, "padmin"), "uname")) & "(" & utils.HtmlEncode(utils.getUserValue(utils.getProjValue(projectguid, "padmin"), "ucd")) & ");" & vbCrLf
            Else
                pTitle = msPROJECT_MANAGER & ":" & msNONE & ";" & vbCrLf
            End If
            If utils.getProjValue(projectguid, "tadmin") <> "" Then
                pTitle = pTitle & msTEST_MANAGER & ":" & utils.HtmlEncode(utils.getUserValue(utils.getProjValue(projectguid, "tadmin"), "uname")) & "(" & utils.HtmlEncode(utils.getUserValue(utils.getProjValue(projectguid, "tadmin"), "ucd")) & ");" & vbCrLf
            Else
                pTitle = pTitle & msTEST_MANAGER & ":" & msNONE & ";" & vbCrLf
            End If
            If utils.getProjValue(projectguid, "pstatus") <> "" Then
                pTitle = pTitle & msPROJECT_STATE & ":" & utils.getCollInfo("pPROJSTATE", utils.getProjValue(projectguid, "pstatus"), "") & vbCrLf
            Else
                pTitle = pTitle & msPROJECT_STATE & ":" & msNONE & vbCrLf
            End If
            ' Even td values get the plain row and odd ones class td1; Restore_bg is told which
            ' class to restore, which keeps the striping after hover. td is not advanced here;
            ' GetTaskListByProjectHtml does that when it writes the header.
            If td Mod 2 = 0 Then
                t_content = t_content & "<TR id=td" & td & " OnMouseOver=""Hightlight_bg('td" & td & "')"" OnMouseOut=""Restore_bg('td" & td & "','')"" title=""" & pTitle & """>" & vbCrLf
            Else
                t_content = t_content & "<TR class=""td1"" id=td" & td & " OnMouseOver=""Hightlight_bg('td" & td & "')"" OnMouseOut=""Restore_bg('td" & td & "','td1')"" title=""" & pTitle & """>" & vbCrLf
            End If
            t_content = t_content & "<TD align=left noWrap><img src=""../images/point.gif"" WIDTH=""13"" HEIGHT=""13"">" & vbCrLf
            If utils.getProjValue(projectguid, "pname") = "" Then
                t_content = t_content & "&nbsp;" & vbCrLf
            Else
                t_content = t_content & "<b>" & utils.HtmlEncode(utils.getProjValue(projectguid, "pname")) & "</b>" & vbCrLf
            End If
            t_content = t_content & "	</TD>" & vbCrLf
            ' Blank version and type cells keep the header aligned with the nine columns of a task
            ' row.
            t_content = t_content & "<TD align=left>&nbsp;</TD>" & vbCrLf
            t_content = t_content & "<TD align=left>&nbsp;</TD>" & vbCrLf
            t_content = t_content & "	<TD align=middle noWrap>" & vbCrLf
            ' Manager column shows the project admin's name, or a non-breaking space when the
            ' admin has no name.
            If utils.getUserValue(utils.getProjValue(projectguid, "padmin"), "uname") = "" Then
                t_content = t_content & "&nbsp;" & vbCrLf
            Else
                t_content = t_content & utils.HtmlEncode(utils.getUserValue(utils.getProjValue(projectguid, "padmin"), "uname")) & vbCrLf
            End If
            t_content = t_content & "	</TD>" & vbCrLf
            t_content = t_content & "	<TD align=middle noWrap>" & vbCrLf
            t_content = t_content & utils.FmtTime2(utils.getProjValue(projectguid, "starttime")) & vbCrLf
            t_content = t_content & "	</TD>" & vbCrLf
            t_content = t_content & "	<TD align=middle  noWrap>" & vbCrLf
            t_content = t_content & utils.FmtTime2(utils.getProjValue(projectguid, "endtime")) & vbCrLf
            t_content = t_content & "	</TD>" & vbCrLf
            ' Blank progress, action and hours cells complete the nine columns.
            t_content = t_content & "	<td>&nbsp;</td>" & vbCrLf
            t_content = t_content & "	<td>&nbsp;</td>" & vbCrLf
            t_content = t_content & "	<td>&nbsp;</td>" & vbCrLf
            t_content = t_content & "</TR>" & vbCrLf
            ' The task-content guid list for the user on the page-level dtmDate decides which
            ' tasks appear; td goes ByRef so the row numbers advanced inside carry on to the next
            ' project.
            s_prj = s_prj & GetTaskListByProjectHtml(projectguid, uguid, objDaily.GetExistTaskContentTCGUIDList(uguid, dtmDate), t_content, td)
        End If
        GetTaskListOfProjectHTML = s_prj
    End Function

    ''' <summary>
    ''' Queries prm_task for tasks of project pguid that appear as parentguid in prm_task_relation
    ''' for a child task that either has a guid in tguidlist or is in state P and assigned to uguid
    ''' (or unassigned, when bHideAllMember is "N" outside check and browse). Rows come in sortid
    ''' order, each is rendered with GetARow and written at once, and the project header sProject is
    ''' written only before the first row. Returns "".
    ''' </summary>
    Function GetTaskListByProjectHtml(ByVal pguid, ByVal uguid, ByVal tguidlist, ByVal sProject, ByRef td)
        Dim t_uguid, tc_uguid, tcguid, tc_id, tc, tc_state, tc_iftrace
        Dim t_caltype, t_startdate, t_finishdate, t_memberm, taskProgress, t_pstatus, act
        Dim tc_pspandate, show, t_content, tc_checkuguid, tc_worktime, tc_vguid, taskLevel, tasktp
        Dim ft As Object
        Dim rs As Object
        Dim pTitle
        Dim sSQL, sOrderField
        Dim sTaskWhere
        ft = True
        ' Wrapping the list in commas lets charindex match whole guids only: "a,b" becomes ",a,b,"
        ' and child "a" matches ",a," without hitting a longer guid that starts with "a".
        tguidlist = "," & tguidlist & ","
        t_content = ""
        sTaskWhere = ""
        ' Single quotes are doubled so each value stays inside its SQL string literal.
        sTaskWhere = sTaskWhere & "where pguid='" & Replace(pguid & "", "'", "''") & "' and gguid in "
        sTaskWhere = sTaskWhere & "(select prm_task_relation.parentguid from prm_task as parent,prm_task as child,prm_task_relation "
        sTaskWhere = sTaskWhere & "	where prm_task_relation.pguid = '" & Replace(pguid & "", "'", "''") & "' "
        sTaskWhere = sTaskWhere & "	and prm_task_relation.parentguid = parent.gguid "
        sTaskWhere = sTaskWhere & "	and prm_task_relation.childguid = child.gguid "
        sTaskWhere = sTaskWhere & "	and child.tasktp<>" & utils.SqlEncodeUnicode("") & " "
        sTaskWhere = sTaskWhere & "	and ( "
        sTaskWhere = sTaskWhere & "			(charindex(','+child.gguid+',','" & Replace(tguidlist & "", "'", "''") & "')>0)"
        sTaskWhere = sTaskWhere & "		or ( "
        sTaskWhere = sTaskWhere & "			child.state='P' "
		' bHideAllMember and action are compared as literals inside the SQL, so this branch is on
		' or off for the whole request rather than per row.
		sTaskWhere = sTaskWhere & "			and (child.testuguid='" & Replace(uguid & "", "'", "''") & "' or (child.testuguid='' and '" & Replace(bHideAllMember, "'", "''") & "'='N' and '" & Replace(action & "", "'", "''") & "'<>'check' and '" & Replace(action & "", "'", "''") & "'<>'browse')) "
        sTaskWhere = sTaskWhere & "		) "
        sTaskWhere = sTaskWhere & "	) "
        sTaskWhere = sTaskWhere & ")"

        sOrderField = " order by sortid "
        sSQL = "select tlevel,gguidp,gguid,tasktp,name,state,masteruguid,testuguid,"
        sSQL = sSQL & "checkuguid,caltype,startdate,finishdate,pduration,pdurationfmt,"
        sSQL = sSQL & "pstartdate,pduration,pdurationfmt,pfinishdate,"
        sSQL = sSQL & "progress,iftrace,taskmemo,pguid,gguid as tguid,pspandate,worktime,vguid "
        sSQL = sSQL & "from prm_task " & sTaskWhere & sOrderField
        ' A non-zero return from OpenDbRst is treated as failure: the database error text is
        ' written and the response ends before the recordset is used.
        If db.OpenDbRst("", sSQL, rs, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If
        While Not rs.eof
            taskLevel = rs("tlevel").Value.ToString() & ""
            tcguid = rs("gguid").Value.ToString() & ""
            tc_id = rs("gguidp").Value.ToString() & ""
            tasktp = rs("tasktp").Value.ToString() & ""
            tc = rs("name").Value.ToString() & ""
            tc_vguid = rs("vguid").value & ""
            tc_state = rs("state").Value.ToString() & ""
            t_uguid = rs("masteruguid").Value.ToString() & ""
            tc_uguid = rs("testuguid").Value.ToString() & ""
            tc_checkuguid = rs("checkuguid").Value.ToString() & ""
            t_caltype = rs("caltype").Value.ToString() & ""
            t_startdate = rs("startdate").Value.ToString() & ""
            t_finishdate = rs("finishdate").Value.ToString() & ""
            t_pstatus = rs("pduration").Value.ToString() & ""
            act = rs("pdurationfmt").Value.ToString() & ""
            tc_worktime = rs("worktime").Value.ToString() & ""
            taskProgress = rs("progress").Value.ToString() & ""
            tc_iftrace = rs("iftrace").Value.ToString() & ""
            t_memberm = rs("taskmemo").Value.ToString() & ""
            tc_pspandate = rs("pspandate").Value.ToString() & ""

            ' An empty span becomes 0 before it reaches getScheduleProcess2 in GetARow.
            If tc_pspandate = "" Then tc_pspandate = 0

            ' ft is True only for the first row: the header is prepended once and td moves past
            ' the header's id, so a header td0 is followed by a first task row td1.
            If ft Then
                t_content = t_content + sProject
                ft = False
                td = td + 1
            End If

            ' Version column shows the project version name, or a non-breaking space when the task
            ' has no version or the name is empty.
            If tc_vguid & "" = "" Then
                show = "&nbsp;"
            Else
                show = utils.HtmlEncode(utils.getProjVerValue(pguid, tc_vguid, "pvname"))
            End If

            If show & "" = "" Then
                show = "&nbsp;"
            End If

            ' Tooltip for the whole row, built by getTaskTitle from the task's state, dates,
            ' people, progress and work time with the localized labels.
            pTitle = utils.getTaskTitle(pguid, tcguid, tc_state, t_startdate, t_finishdate, tc_uguid, tc_checkuguid, taskProgress, t_pstatus, tc_worktime, tc_vguid, gsColonTip, msTASK_STATE, ptDirTask, ptPlanDur, msWork_WorkTime, ptHOUR, ptMONTHRPT_TIME, ptTASK_LIST_WORK_MAN, ptTASK_LIST_CONF_MAN, ptTaskProgress)
            t_content = t_content & GetARow(pguid, taskLevel, tcguid, tc, t_startdate, t_finishdate, t_caltype, taskProgress, tc_iftrace, t_memberm, tasktp, tc_state, tc_id, pTitle, tc_checkuguid, tc_pspandate, show)

            ' iDetail is raised after GetARow, whose link uses iDetail + 1, so the first task's
            ' link gets 1 and the counter then equals the number of rows written.
            iDetail = iDetail + 1
            ' A comma goes in only once the builder holds something, so the list never starts with
            ' a separator.
            If sGuidListString.ToString & "" <> "" Then
                sGuidListString.Append(",")
            End If
            sGuidListString.Append(tcguid & "|" & pguid)
            td = td + 1
            ' Each row is written and cleared at once, so t_content is empty when the loop ends
            ' and the function returns "".
            Response.Write(t_content)
            t_content = ""
            rs.MoveNext()
        End While
        rs.Close()
        GetTaskListByProjectHtml = t_content
    End Function


	''' <summary>
	''' Builds one nine-cell table row: task name with a detail link, version, type, project
	''' manager, start and finish dates, two progress bars, a daily report action link and the day's
	''' hours. Actual progress is compared with planned progress at dtmDate to colour tracked tasks.
	''' The user's task content for that day, from objDaily, decides the link, the hours shown and
	''' whether the content guid joins tclist.
	''' </summary>
	Function GetARow(ByVal spguid, ByVal TaskLevel, ByVal TaskGUID, ByVal TaskName, ByVal sStartDate, _
                   ByVal sFinishDate, ByVal sCalType, ByVal fFinishedPercent, ByVal iftrace, _
                   ByVal taskmemo, ByVal tasktp, ByVal state, ByVal gguidp, ByVal title, _
                   ByVal checkuguid, ByVal pspandate, ByVal sVersion)
        Dim tc_caltype, tc_worktime, tcname, checkstate, tc_checkresult, speccode
        Dim sScheduleProcess, otherotime, otherttime, t_totalo, t_totalh
        Dim content, bIsTask, pguid
        Dim sSatus, sDetailTaskRes
        Dim sTotalProcess, pFga

		pguid = spguid
        ' An empty tasktp marks a row shown with the ptDirTaskRes label: bold, with no progress
        ' bars, no action link and no hours.
        If tasktp = "" Then
            bIsTask = False
        Else
            bIsTask = True
        End If

        Dim sTitle As Object = ""
        ' The title is escaped by objDaily.fmtQuotForJs before it goes into the row's title
        ' attribute.
        sTitle = objDaily.fmtQuotForJs(title)

        ' Stored progress is scaled by 10000; dividing puts it on the scale of the planned
        ' progress it is compared with, e.g. 5000 becomes 0.5. Empty progress counts as 0.
        If fFinishedPercent & "" = "" Then
            fFinishedPercent = 0
        Else
            fFinishedPercent = fFinishedPercent / 10000
        End If
        ' Planned progress at dtmDate from the calendar type, span and start and finish dates;
        ' CDate needs both dates and dtmDate to be parseable.
        sScheduleProcess = utils.getScheduleProcess2(pspandate, sCalType, CDate(sStartDate), CDate(sFinishDate), CDate(dtmDate))
        sTotalProcess = msTRUE_PROCESS & ":" & utils.FmtPercent(fFinishedPercent)
        pFga = msPRECAST_PROCESS & ":" & utils.FmtPercent(sScheduleProcess)
        If bIsTask Then
            ' Tracked tasks behind plan turn the row red, untracked tasks stay plain, and tracked
            ' tasks on or ahead of plan turn blue; e.g. actual 0.3 against planned 0.5 with
            ' iftrace "Y" gives red.
            If CDbl(fFinishedPercent) < CDbl(sScheduleProcess) And iftrace = "Y" Then
                If td Mod 2 = 0 Then
                    content = content & "<TR style=""color: red"" id=td" & td & " OnMouseOver=""Hightlight_bg('td" & td & "')"" OnMouseOut=""Restore_bg('td" & td & "','')"" title=""" & sTitle & """>" & vbCrLf
                Else
                    content = content & "<TR style=""color: red"" class=""td1"" id=td" & td & " OnMouseOver=""Hightlight_bg('td" & td & "')"" OnMouseOut=""Restore_bg('td" & td & "','td1')"" title=""" & sTitle & """>" & vbCrLf
                End If
            ElseIf iftrace <> "Y" Then
                If td Mod 2 = 0 Then
                    content = content & "<TR id=td" & td & " OnMouseOver=""Hightlight_bg('td" & td & "')"" OnMouseOut=""Restore_bg('td" & td & "','')"" title=""" & sTitle & """>" & vbCrLf
                Else
                    content = content & "<TR class=""td1"" id=td" & td & " OnMouseOver=""Hightlight_bg('td" & td & "')"" OnMouseOut=""Restore_bg('td" & td & "','td1')"" title=""" & sTitle & """>" & vbCrLf
                End If
            Else
                If td Mod 2 = 0 Then
                    content = content & "<TR style=""color: blue"" id=td" & td & " OnMouseOver=""Hightlight_bg('td" & td & "')"" OnMouseOut=""Restore_bg('td" & td & "','')"" title=""" & sTitle & """>" & vbCrLf
                Else
                    content = content & "<TR style=""color: blue"" class=""td1"" id=td" & td & " OnMouseOver=""Hightlight_bg('td" & td & "')"" OnMouseOut=""Restore_bg('td" & td & "','td1')"" title=""" & sTitle & """>" & vbCrLf
                End If
            End If

        Else

            ' Rows with an empty task type are always bold and never coloured.
            If td Mod 2 = 0 Then
                content = content & "<TR style=""font: bold"" id=td" & td & " OnMouseOver=""Hightlight_bg('td" & td & "')"" OnMouseOut=""Restore_bg('td" & td & "','')"" title=""" & sTitle & """>" & vbCrLf
            Else
                content = content & "<TR style=""font: bold"" class=""td1"" id=td" & td & " OnMouseOver=""Hightlight_bg('td" & td & "')"" OnMouseOut=""Restore_bg('td" & td & "','td1')"" title=""" & sTitle & """>" & vbCrLf
            End If
        End If
        ' The name cell's tooltip shows the task memo.
        content = content & "	<TD align=left noWrap title=""" & ptMEMO & gsColonTip & utils.HtmlEncode(taskmemo) & """>" & vbCrLf
        '**************** 根据任务状态，进度确定任务的颜色 ****************
        sSatus = "Style="""
        ' Link colour: black for untracked or typeless rows; for tracked tasks red when behind
        ' plan, blue in state P, gray in state X or Y, otherwise black. Typeless rows also get
        ' bold text.
        If (iftrace <> "Y") Or (Not bIsTask) Then
            sSatus = sSatus & "color:black"
        Else
            If CDbl(fFinishedPercent) < CDbl(sScheduleProcess) And iftrace = "Y" Then
                sSatus = sSatus & "color:red"
            ElseIf Not (Trim(tasktp) = "") And state = "P" Then
                sSatus = sSatus & "color:blue"
            ElseIf state = "X" Or state = "Y" Then
                sSatus = sSatus & "color:gray"
            Else
                sSatus = sSatus & "color:black"
            End If
        End If
        If Trim(tasktp) = "" Then
            sSatus = sSatus & ";font-weight:bold"
        End If
        sSatus = sSatus & """"
        ' The name cell is left blank for an empty name; with a non-numeric TaskLevel the cell is
        ' opened and closed with no link.
        If utils.HtmlEncode(TaskName) = "" Then
            content = content & "&nbsp;" & vbCrLf
        Else
            If IsNumeric(TaskLevel) Then
                ' Indentation comes from mPTaskLeftPrefix at level + 1, and the link calls
                ' showdetailplan with this row's detail number and task guid.
                content = content & "	&nbsp;" & utils.mPTaskLeftPrefix(TaskLevel + 1, tasktp, state, "") & "<a " & sSatus & " href=""javascript:showdetailplan(" & iDetail + 1 & ", '" & TaskGUID & "');"" alt=" & pd_MsgViewDetail & ">" & vbCrLf
                ' Names longer than 50 characters are cut by GetBrief before encoding.
                content = content & utils.HtmlEncode(utils.GetBrief(TaskName, 50)) & "</a></td>" & vbCrLf
            End If
        End If
        content = content & "	</TD>" & vbCrLf
        content = content & "<td nowrap align=""center"">" & sVersion & "</td>" & vbCrLf
        content = content & "	<TD align=middle noWrap>" & vbCrLf
        ' Type column shows the ptDirTaskRes label for an empty type, else the pTASKTP collection
        ' text for the type code.
        If tasktp = "" Then
            content = content & ptDirTaskRes & vbCrLf
        Else
            content = content & utils.getCollInfo("pTASKTP", tasktp, "") & vbCrLf
        End If
        content = content & "	</TD>" & vbCrLf
        content = content & "	<TD align=middle noWrap>" & vbCrLf
        If utils.getUserValue(utils.getProjValue(pguid, "padmin"), "uname") = "" Then
            content = content & "&nbsp;" & vbCrLf
        Else
            content = content & utils.HtmlEncode(utils.getUserValue(utils.getProjValue(pguid, "padmin"), "uname")) & vbCrLf
        End If
        content = content & "	</TD>" & vbCrLf
        content = content & "	<TD align=middle noWrap>" & vbCrLf
        content = content & utils.FmtTime2(sStartDate) & vbCrLf
        content = content & "	</TD>" & vbCrLf
        content = content & "	<TD align=middle  noWrap>" & utils.FmtTime2(sFinishDate) & "</TD>" & vbCrLf
        content = content & "	<TD>" & vbCrLf
        If bIsTask Then
            ' Two stacked bars: the first is as wide as actual progress, the second as wide as
            ' planned progress, e.g. 0.3 and 0.5. Both are red when a tracked task is behind plan,
            ' otherwise blue.
            content = content & "	<table border=0 cellpadding=0 width=" & utils.FmtPercent(fFinishedPercent) & " cellspacing=0 >" & vbCrLf
            If fFinishedPercent < sScheduleProcess And iftrace = "Y" Then
                content = content & "<tr><td bgcolor=red width=""100%"" height=8 title=""" & sTotalProcess & """></td></tr>" & vbCrLf
            Else
                content = content & "<tr><td bgcolor=blue width=""100%"" height=8 title=""" & sTotalProcess & """></td></tr>" & vbCrLf
            End If

            content = content & "	</table>" & vbCrLf
            content = content & "	<table border=0 cellpadding=0 width=" & utils.FmtPercent(sScheduleProcess) & " cellspacing=0 >" & vbCrLf
            If fFinishedPercent < sScheduleProcess And iftrace = "Y" Then
                content = content & "		<tr><td bgcolor=red width=""100%"" height=8 title=""" & pFga & """></td></tr>" & vbCrLf
            Else
                content = content & "<tr><td bgcolor=blue width=""100%"" height=8 title=""" & pFga & """></td></tr>" & vbCrLf
            End If
            content = content & "	</table>" & vbCrLf
        Else
            content = content & "&nbsp;"
        End If
        content = content & "</TD>" & vbCrLf
        content = content & "	<TD noWrap align=middle>" & vbCrLf
        Dim tcguid
        Dim filldteam
        filldteam = gguidp
        ' Looks up the user's task content for this task on dtmDate through output arguments;
        ' tcguid stays empty when none exists, which selects the "no daily report" branches below.
        Call objDaily.GetTaskContentValue3(pguid, TaskGUID, uguid, dtmDate, tcguid, tc_caltype, speccode, tc_worktime, tc_checkresult, checkstate, tcname)
        Call objDaily.GetSumTimeFromWorkContent(tcguid, t_totalh, t_totalo)
        t_totalh = Math.Round(t_totalh, 2)
        t_totalo = Math.Round(t_totalo, 2)
        ' Hours reported on other tasks that day: a total of 8 with 3 on this task leaves 5. Both
        ' values go to drpt_edit.aspx as fOtherTime and fOtherOverTime.
        otherttime = fTotalTime - t_totalh
        otherotime = fTotalOverTime - t_totalo

        otherttime = Math.Round(otherttime, 2)
        otherotime = Math.Round(otherotime, 2)


        ' Query string shared by every link the edit page opens with; only the action parameter
        ' differs between links.
        sDetailTaskRes = "uguid=" & Server.UrlEncode(uguid & "") & "&pguid=" & pguid & "&tguid=" & TaskGUID & "&parenttguid=" & filldteam & "&tcguid=" & tcguid & "&thedate=" & dtmDate & "&fOtherTime=" & utils.SFormatNumber(otherttime) & "&fOtherOverTime=" & utils.SFormatNumber(otherotime) & "&caltype=" & tc_caltype
        ' In add mode a checked content can only be browsed, an existing one is editable by its
        ' owner and browsable by others, and a missing one offers Write to its owner and the
        ' no-report text to others. In check mode only the project admin or the task's checker
        ' gets check or uncheck links. Any other action allows browse only.
        If bIsTask Then
            If action = "add" Then
                If checkstate = "Y" Then
                    content = content & "	<A href=""javascript:openwin800('drpt_edit.aspx?" & sDetailTaskRes & "&action=browse');"">" & msBROWSE & "</A>" & vbCrLf
                ElseIf tcguid <> "" Then
                    If uguid = utils.getLoginInfo("gguid") Then
                        content = content & "	<A href=""javascript:openwin800('drpt_edit.aspx?" & sDetailTaskRes & "&action=edit');"">" & msEDIT & "</A>" & vbCrLf
                    Else
                        content = content & "	<A href=""javascript:openwin800('drpt_edit.aspx?" & sDetailTaskRes & "&action=browse');"">" & msBROWSE & "</A>" & vbCrLf
                    End If
                Else
                    If uguid = utils.getLoginInfo("gguid") Then
                        content = content & "	<A href=""javascript:openwin800('drpt_edit.aspx?" & sDetailTaskRes & "&action=add');"">" & gs_WRITE & "</A>" & vbCrLf
                    Else
                        content = content & msNO_DAILY_REPORT & vbCrLf
                    End If
                End If

            ElseIf action = "check" Then
                If tcguid <> "" Then
                    If utils.getProjValue(pguid, "padmin") = utils.getLoginInfo("gguid") Or checkuguid = utils.getLoginInfo("gguid") Then
                        If checkstate = "Y" Or checkstate = "X" Then
                            content = content & "	<A href=""javascript:openwin800('drpt_edit.aspx?" & sDetailTaskRes & "&action=uncheck');"">" & msUNCHECK & "</A>" & vbCrLf
                        ElseIf checkstate = "N" Then
                            content = content & "	<A href=""javascript:openwin800('drpt_edit.aspx?" & sDetailTaskRes & "&action=check');"">" & msCHECK & "</A>" & vbCrLf
                            ' Each content still to be checked is appended, e.g. "c1,c2";
                            ' Page_Load's checktc branch splits a list of this form from the query
                            ' string.
                            If tclist = "" Then
                                tclist = tcguid
                            Else
                                tclist = tclist & "," & tcguid
                            End If
                        End If
                    Else
                        content = content & "	<A href=""javascript:openwin800('drpt_edit.aspx?" & sDetailTaskRes & "&action=browse');"">" & msBROWSE & "</A>" & vbCrLf
                    End If
                Else
                    content = content & msNO_DAILY_REPORT & vbCrLf
                End If
            Else
                If tcguid <> "" Then
                    content = content & "	<A href=""javascript:openwin800('drpt_edit.aspx?" & sDetailTaskRes & "&action=browse');"">" & msBROWSE & "</A>" & vbCrLf
                Else
                    content = content & msNO_DAILY_REPORT & vbCrLf
                End If
            End If
        Else
            content = content & "&nbsp;"
        End If
        content = content & "	</TD>" & vbCrLf
        ' Hours-cell tooltip for checked (Y), unchecked (N) and rejected (X) contents; any other
        ' state leaves sTitle holding the escaped task title set above.
        If checkstate = "Y" Then
            sTitle = msNORMAL_WORK & ":" & utils.SFormatNumber(t_totalh) & msHOUR & ";" & _
                     msOVERTIME_WORK & ":" & utils.SFormatNumber(t_totalo) & msHOUR & ";" & _
                     msFINISH_PERCENT & ":" & utils.FmtPercent(speccode / 100) & "(" & msCHECKED & ")"
        ElseIf checkstate = "N" Then
            sTitle = msNORMAL_WORK & ":" & utils.SFormatNumber(t_totalh) & msHOUR & ";" & _
                     msOVERTIME_WORK & ":" & utils.SFormatNumber(t_totalo) & msHOUR & ";" & _
                     msFINISH_PERCENT & ":" & utils.FmtPercent(speccode / 100) & "(" & msUNCHECKED & ")"
        ElseIf checkstate = "X" Then
            sTitle = msNORMAL_WORK & ":" & utils.SFormatNumber(t_totalh) & msHOUR & ";" & _
                     msOVERTIME_WORK & ":" & utils.SFormatNumber(t_totalo) & msHOUR & ";" & _
                     msFINISH_PERCENT & ":" & utils.FmtPercent(speccode / 100) & "(" & gsNOPASS & ")"
        End If
        content = content & "	<TD align=middle  noWrap title=""" & sTitle & """>" & vbCrLf
        ' Shows normal/overtime hours with the finish percentage, in blue when checked and red
        ' when rejected.
        If bIsTask Then
            If checkstate = "Y" Then
                content = content & "<font color=blue>" & utils.SFormatNumber(t_totalh) & "/" & utils.SFormatNumber(t_totalo) & "(" + utils.FmtPercent(speccode / 100) + ")" & "</font>" & vbCrLf
            ElseIf checkstate = "X" Then
                content = content & "<font color=red>" & utils.SFormatNumber(t_totalh) & "/" & utils.SFormatNumber(t_totalo) & "(" + utils.FmtPercent(speccode / 100) + ")" & "</font>" & vbCrLf
            Else
                content = content & utils.SFormatNumber(t_totalh) & "/" & utils.SFormatNumber(t_totalo) & "(" + utils.FmtPercent(speccode / 100) + ")" & vbCrLf
            End If
        Else
            content = content & "&nbsp;"
        End If
        content = content & "	</TD>" & vbCrLf
        content = content & "</TR>" & vbCrLf
        GetARow = content
    End Function


    ''' <summary>
    ''' Sets every field the rendering functions read, so it must finish before
    ''' GetTaskListByUserDateHtml runs.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()
        ' Localized labels are loaded once per request into the protected fields used in the row
        ' HTML and tooltips.
        gsColonTip = utils.getRes("pub_res", "gsColonTip")
#Region   "language resource assign"
        msTASK_STATE = utils.getRes("pdaily_res", "msTASK_STATE")
        ptDirTask = utils.getRes("pub_res", "ptDirTask")
        ptPlanDur = utils.getRes("plan_res", "ptPlanDur")
        msWork_WorkTime = utils.getRes("pman_res", "msWork_WorkTime")
        ptHOUR = utils.getRes("plan_res", "ptHOUR")
        ptMONTHRPT_TIME = utils.getRes("pdaily_res", "ptMONTHRPT_TIME")
        ptTASK_LIST_WORK_MAN = utils.getRes("plan_res", "ptTASK_LIST_WORK_MAN")
        ptTASK_LIST_CONF_MAN = utils.getRes("plan_res", "ptTASK_LIST_CONF_MAN")
        ptTaskProgress = utils.getRes("plan_res", "ptTaskProgress")

        msPROJECT_MANAGER = utils.getRes("pdaily_res", "msPROJECT_MANAGER")
        msNONE = utils.getRes("pdaily_res", "msNONE")
        msTEST_MANAGER = utils.getRes("pdaily_res", "msTEST_MANAGER")
        msPROJECT_STATE = utils.getRes("pdaily_res", "msPROJECT_STATE")
        msTRUE_PROCESS = utils.getRes("pdaily_res", "msTRUE_PROCESS")
        msPRECAST_PROCESS = utils.getRes("pdaily_res", "msPRECAST_PROCESS")

        ptMEMO = utils.getRes("ptest_res", "ptMEMO")
        pd_MsgViewDetail = utils.getRes("pdaily_res", "pd_MsgViewDetail")
        msBROWSE = utils.getRes("pdaily_res", "msBROWSE")
        msEDIT = utils.getRes("pdaily_res", "msEDIT")
        gs_WRITE = utils.getRes("pub_res", "gs_WRITE")
        msNO_DAILY_REPORT = utils.getRes("pdaily_res", "msNO_DAILY_REPORT")
        msUNCHECK = utils.getRes("pdaily_res", "msUNCHECK")
        msCHECK = utils.getRes("pdaily_res", "msCHECK")
        msNORMAL_WORK = utils.getRes("pdaily_res", "msNORMAL_WORK")
        msHOUR = utils.getRes("pdaily_res", "msHOUR")
        msOVERTIME_WORK = utils.getRes("pdaily_res", "msOVERTIME_WORK")
        msFINISH_PERCENT = utils.getRes("pdaily_res", "msFINISH_PERCENT")
        msCHECKED = utils.getRes("pdaily_res", "msCHECKED")
        msUNCHECKED = utils.getRes("pdaily_res", "msUNCHECKED")
		gsNOPASS = utils.getRes("pub_res", "gsNOPASS")
		ptDirTaskRes = utils.getRes("pub_res", "ptDirTask")
#End Region

        ' On a submitted form, the presence of chkAllPerson sets the flag to "Y". Otherwise the
        ' cookie value is used, and a missing or empty cookie falls back to "Y", including when
        ' reading the absent cookie throws.
        If Request.QueryString("issubmit") & "" = "Y" Then
            If Request.QueryString("chkAllPerson") & "" <> "" Then
                bHideAllMember = "Y"
            Else
                bHideAllMember = "N"
            End If
        Else
            Try
                If Request.Cookies("isHideAllMember").Value & "" = "" Then
                    bHideAllMember = "Y"
                Else
                    bHideAllMember = Request.Cookies("isHideAllMember").Value & ""
                End If
            Catch
                bHideAllMember = "Y"
            End Try
        End If
        ' The chosen value is written back so it persists for 30 days.
        Response.Cookies("isHideAllMember").Value = bHideAllMember
        Response.Cookies("isHideAllMember").Expires = Date.Now.AddDays(30)

		' The detail counter restarts so the first task row's link gets number 1.
		iDetail = 0
		utils.WriteLog2("DRPT", utils.getRes("menu_res", "pdaily_left"), 1, "")
		' Both flags depend only on whether the query values are present, not on what they
		' contain.
		If Not Request.QueryString("chkPercent") = "" Then
			isCheck = True
		Else
			isCheck = False
		End If
		If Not Request.QueryString("chkFinish") & "" = "" Then
			chkFinish = True
		Else
			chkFinish = False
		End If
		tclist = ""
		atc = ""

		utils.PermEnd("", "g_nodrbrow")
		' Viewing another user's report, with a non-empty uguid different from the login, needs
		' the sys_paddnew permission; without it NoPermEnd is called for that permission.
		If Not (CStr(utils.getLoginInfo("gguid")) = Request.QueryString("uguid")) And (Not Request.QueryString("uguid") = "") And Not (utils.getPerm("", "sys_paddnew")) Then
			utils.NoPermEnd("", "sys_paddnew")
		End If

		action = Request.QueryString("action")
		' Without an action the page runs in add mode.
		If action = "" Then
			action = "add"
		End If

		' Check mode calls NoPermEnd for sys_paddnew on every request, before any rows are built.
		If action = "check" Then
			Call utils.NoPermEnd("", "sys_paddnew")
		End If

		' Bulk check: each guid in the submitted tclist is checked as the logged-in user with the
		' isCheck and chkFinish options, then the browser is sent to drpt_check.aspx, so none of
		' the following steps run.
		If Request.QueryString("checktc") & "" = "check" Then
			tclist = Request.QueryString("tclist") & ""
			If Not tclist = "" Then
				arrtclist = Split(tclist, ",")
				For Each atc In arrtclist
					objDaily.CheckTaskContent2(atc, isCheck, utils.getLoginInfo("gguid"), "", True, chkFinish)
				Next
			End If
			tclist = ""
			Response.Redirect("drpt_check.aspx")
		End If

		' The target user comes from the query string when given, else from the login.
		If Not Request.QueryString("uguid") = "" Then
			uguid = Request.QueryString("uguid")
			utils.GetUserNm(uguid, ucode, uname)
		Else
			uguid = utils.getLoginInfo("gguid")
			ucode = utils.getLoginInfo("ucd")
			uname = utils.getLoginInfo("uname")
		End If

		curpguid = Request.QueryString("curpguid")

		' A submitted date is normalized to the client date format; without one, the last work
		' date from objDaily is used.
		fMustTime = utils.getConfigInfo("daily_hpd")
		dtmDate = Request.QueryString("txtdatesel")
		If Not dtmDate = "" Then
			dtmDate = utils.getDateClientString(dtmDate)
		Else
			dtmDate = utils.getDateClientString(objDaily.GetLastDateOfWork())
		End If

		' Day totals are fetched once here and used by every row in GetARow to work out the hours
		' on other tasks.
		Call objDaily.GetTotalWorkTimeByUserDate(uguid, dtmDate, fTotalTime, fTotalOverTime)
		fTotalOverTime = Math.Round(fTotalOverTime, 2)
		fTotalTime = Math.Round(fTotalTime, 2)

		' sAllProjects drives the project visibility rule in GetTaskListByUserDateHtml.
		sAllProjects = utils.getAllUProjList(utils.getLoginInfo("gguid"), "", True)
	End Sub
End Class
