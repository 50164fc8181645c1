Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.io
Imports Microsoft.VisualBasic

Imports seldenix.license
Imports seldenix.common
Imports seldenix.excelplan
Imports seldenix.business
Partial Public Class prm_task_history_report
    Inherits System.Web.UI.Page

#Region "报表函数"

    ''' <summary>
    ''' Builds the HTML table rows for every task returned by BuildSql(pguid). Each row carries the
    ''' task's name, version, type, dates, people and a change count, followed by before/after
    ''' column pairs read through two templated queries and colored by how much they differ. Besides
    ''' returning the markup, it updates page-level state: strValidProjects, sGuidListString,
    ''' dStartDate, dEndDate, iTask and iTrCount. iTask and iTrCount are never reset here, so row
    ''' ids, striping and link indexes carry on from any earlier call.
    ''' </summary>
    Function getPTaskListTreeHtml(ByVal pguid)

        Dim objRstPRE, objRstPOST
        Dim ss1, ss2
        Dim pspandate, pfinishdate
        Dim duration, pre_duration
        Dim pre_progress, task_progress
        Dim pstartdate
        Dim pre_state, task_state
        Dim PlanWorkTime, ActualWorkTime
        Dim post_startdate, post_finishdate, task_spandate
        Dim tempBgColor
        Dim sqlGuid

        ' Adds pguid to the comma-separated strValidProjects only when InStr does not already find
        ' it, so repeated calls for the same project do not append it twice. The empty-list branch
        ' keeps the list from starting with a comma.
        If InStr(strValidProjects, pguid) <= 0 Then
            If strValidProjects = "" Then
            Else
                strValidProjects = strValidProjects & ","
            End If
            strValidProjects = strValidProjects & pguid

        End If
        ' strSQL and objRst are page-level fields shared with the rest of the page; BuildSql picks
        ' the task query for this project.
        strSQL = BuildSql(pguid)

        Dim blnPre, blnPost
        ' A nonzero return from OpenDbRst is treated as failure: the localized error text is
        ' written and Response.End stops the request, so no partial table is returned.
        If db.OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        Dim strTIMEPROGRESS, strTitle
        Dim strStartTime, strFinishTime, tmpDate
        strTIMEPROGRESS = ""

        ' Each record's columns are copied into page-level variables as strings; later helpers
        ' such as getTaskTitleByRst2 read the recordset directly, so the cursor must stay on this
        ' record until MoveNext at the bottom.
        Do While Not objRst.Eof
            tlevel = objRst("tlevel").Value.ToString() + ""
            gguid = objRst("tguid").Value.ToString + ""
            tasktp = objRst("tasktp").Value.ToString + ""
            name = objRst("name").Value.ToString() + ""
            state = objRst("state").Value.ToString() + ""
            masteruguid = objRst("masteruguid").Value.ToString() + ""
            testuguid = objRst("testuguid").Value.ToString() + ""
            checkuguid = objRst("checkuguid").Value.ToString() + ""
            caltype = objRst("caltype").Value.ToString() + ""
            task_startdate = objRst("startdate").Value.ToString() + ""
            task_finishdate = objRst("finishdate").Value.ToString() + ""
            pduration = objRst("pduration").Value.ToString() + ""
            pdurationfmt = objRst("pdurationfmt").Value.ToString() + ""
            progress = objRst("progress").Value.ToString() + ""
            iftrace = objRst("iftrace").Value.ToString() + ""
            taskmemo = objRst("taskmemo").Value.ToString() + ""
            vguid = objRst("vguid").Value & ""

            ' sGuidListString collects "taskguid|projectguid" pairs separated by commas across all
            ' calls; for example, tasks T1 and T2 of project P give "T1|P,T2|P".
            If sGuidListString <> "" Then
                sGuidListString = sGuidListString & ","
            End If
            sGuidListString = sGuidListString & gguid & "|" & pguid

            tmpDate = task_startdate
            strStartTime = utils.FmtTime2(tmpDate)

            ' DateDiff("d", a, b) is b minus a in days, so a positive result means this task
            ' starts earlier than dStartDate. For example, with dStartDate 10 March and a start of
            ' 5 March the result is 5, and dStartDate moves to 5 March. CDate needs a parsable
            ' date here.
            If DateDiff("d", CDate(tmpDate), dStartDate) > 0 Then
                dStartDate = CDate(tmpDate)
            End If

            tmpDate = task_finishdate
            strFinishTime = utils.FmtTime2(tmpDate)

            ' A negative result means this task finishes after dEndDate, so dEndDate widens to the
            ' latest finish seen across all rows and calls.
            If DateDiff("d", CDate(tmpDate), dEndDate) < 0 Then
                dEndDate = CDate(tmpDate)
            End If

            ' The tooltip text for the whole row is built from the current record plus the
            ' localized labels passed in; it is placed in the title attribute below.
            strTitle = utils.getTaskTitleByRst2(objRst, gsColonTip, msTASK_STATE, ptDirTask, ptPlanDur, msWork_WorkTime, _
                           ptHOUR, ptMONTHRPT_TIME, ptTASK_LIST_WORK_MAN, ptTASK_LIST_CONF_MAN, ptTaskProgress) & ""

            Dim str_today
            ' Holds today's date with the time dropped; it is the reference point for the
            ' planned-progress figure below.
            str_today = DateTime.Now.Date

            Dim str_workman, str_confman
            str_workman = utils.getUserValue(testuguid, "uname")
            str_confman = utils.getUserValue(checkuguid, "uname")
            ' A blank worker name is replaced by the ptAllProjPerson resource text. The empty
            ' checks that follow fall back to blank so that cells are never left without content.
            If Trim(str_workman) = "" Then
                str_workman = utils.getRes("plan_res", "ptAllProjPerson")
            End If

            If str_workman = "" Then
                str_workman = blank
            End If

            If str_confman = "" Then
                str_confman = blank
            End If

            Dim caltp
            Dim pProgrss_pl, pProgrss_re, sPProgrssRE, sPProgrssPL

            caltp = caltype     '------任务日历
            ' Planned progress as of today is worked out from the task's calendar type and its
            ' planned start and finish, then compared with the actual figure to choose the row
            ' color.
            pProgrss_pl = utils.getScheduleProcess(caltp, CDate(task_startdate), CDate(task_finishdate), str_today)
            ' Progress is stored scaled by 10000. Division binds tighter than &, so a stored 7500
            ' gives 0.75, which becomes "00.75" and parses back to 0.75, shown as 75%.
            pProgrss_re = CDbl("0" & progress / 10000)

            sPProgrssPL = utils.FmtPercent(pProgrss_pl)
            sPProgrssRE = utils.FmtPercent(pProgrss_re)
            Dim strColor
            ' Builds a Style="..." attribute used on both the row and the name link. Untracked
            ' tasks (iftrace not "Y") are black. A tracked task with a type, in state "P", whose
            ' actual progress is below plan is red; for example, plan 0.6 against actual 0.4 gives
            ' red. Other typed tasks in state "P" are blue, states "X" and "Y" are gray, and the
            ' rest are black.
            strColor = "Style=" & Chr(34)
            If iftrace & "" <> "Y" Then
                strColor = strColor & "color:black"
            Else
                If pProgrss_re < pProgrss_pl And _
                        Trim(tasktp) <> "" And _
                        state = "P" And _
                        iftrace = "Y" Then
                    strColor = strColor & "color:red"
                Else
                    If Trim(tasktp) <> "" And state = "P" Then
                        strColor = strColor & "color:blue"
                    Else
                        If state = "X" Or state = "Y" Then
                            strColor = strColor & "color:gray"
                        Else
                            strColor = strColor & "color:black"
                        End If
                    End If
                End If
            End If

            ' Tasks with an empty tasktp, the ones labeled with the ptDirTask resource below, are
            ' also shown in bold whatever their color.
            If Trim(tasktp) = "" Then
                strColor = strColor & ";font-weight:bold"
            End If
            ' Closes the quoted style attribute; strColor is reused unchanged inside the anchor
            ' tag.
            strColor = strColor & Chr(34)
            '显示每个任务的信息

            If iTrCount Mod 2 <> 0 Then
                ' Odd iTrCount rows get class td1 and restore to td1 on mouse-out; even rows have
                ' no class and restore to an empty class, giving alternating stripes. The id "td"
                ' & iTrCount is what Hightlight_bg and Restore_bg receive, so it must stay unique
                ' across calls.
                strTIMEPROGRESS = strTIMEPROGRESS & "<tr " & strColor & " title=" & Chr(34) & strTitle & Chr(34) & " height='" & iTR_HEIGHT & "' class=" & Chr(34) & "td1" & Chr(34) & " id=td" & iTrCount _
                & " OnMouseOver=" & Chr(34) & "Hightlight_bg('td" & iTrCount & "')" & Chr(34) _
                & " OnMouseOut=" & Chr(34) & "Restore_bg('td" & iTrCount & "','td1')" & Chr(34) _
                & ">" & vbCrLf
            Else
                strTIMEPROGRESS = strTIMEPROGRESS & "<tr " & strColor & " title=" & Chr(34) & strTitle & Chr(34) & " height='" & iTR_HEIGHT & "' id=td" & iTrCount _
              & " OnMouseOver=" & Chr(34) & "Hightlight_bg('td" & iTrCount & "')" & Chr(34) _
              & " OnMouseOut=" & Chr(34) & "Restore_bg('td" & iTrCount & "','')" & Chr(34) _
              & ">" & vbCrLf
            End If

            Dim grade
            Dim sTaskState, sTaskTP, sTaskMemo
            ' The indent or level prefix is built from tlevel + 1 together with the type and
            ' state. Empty-type tasks also get their localized state name appended in brackets and
            ' use the ptDirTask text as their type label.
            grade = utils.mPTaskLeftPrefix(tlevel + 1, tasktp, state, "") '----任务等级
            sTaskState = utils.getCollInfo("pTASKSTATE", state, "") '----任务状态
            If tasktp = "" Then
                sTaskTP = utils.getRes("pub_res", "ptDirTask")
                grade = grade & "[" & sTaskState & "]"
            Else
                sTaskTP = utils.getCollInfo("pTASKTP", tasktp, "") '----任务类型
            End If

            sTaskMemo = taskmemo  '任务附注

            '#################每行输出处理
            If viewcolnum > 0 Then
                ' The leading columns are gated by viewcolnum: column k appears only when
                ' viewcolnum > k - 1. For example, viewcolnum = 3 shows name, version and type
                ' only. The change-count cell and the fourteen before/after cells further down are
                ' written for every row regardless.
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap align=""left"">" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & vbTab & grade

                ' When CanMDataInput allows it, the link also gets a right-click handler
                ' goContext. It receives the task guid, the 1-based index iTask + 1, and a number
                ' and flag that differ between empty-type tasks (186, 'yes') and typed tasks (166,
                ' 'no').
                If utils.CanMDataInput() Then
                    If tasktp = "" Then
                        strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<a " & strColor & " href=""javascript:showdetailplan(" & (iTask + 1) & ", '" & gguid & "',0);"" alt=" & utils.getRes("plan_res", "ptMsgViewDetail") & " onContextMenu=""goContext('" & gguid & "'," & iTask + 1 & ",186,'yes'); return false;"">" & vbCrLf
                    Else
                        strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<a " & strColor & " href=""javascript:showdetailplan(" & (iTask + 1) & ", '" & gguid & "',0);"" alt=" & utils.getRes("plan_res", "ptMsgViewDetail") & " onContextMenu=""goContext('" & gguid & "'," & iTask + 1 & ",166,'no'); return false;"">" & vbCrLf
                    End If
                Else
                    strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<a " & strColor & " href=""javascript:showdetailplan(" & (iTask + 1) & ", '" & gguid & "',0);"" alt=" & utils.getRes("plan_res", "ptMsgViewDetail") & " return false;"">" & vbCrLf

                End If
                ' The task name is cut to 50 characters by GetBrief and HTML-encoded before it
                ' goes inside the link.
                strTIMEPROGRESS = strTIMEPROGRESS & Server.HtmlEncode(utils.GetBrief(name, 50)) & "</a></td>" & vbCrLf
            End If
            '-----------显示版本信息
            If viewcolnum > 1 Then
                ' The version cell shows blank when the task has no vguid or the lookup returns
                ' nothing. Otherwise it shows the project version name, HTML-encoded.
                If vguid & "" = "" Then
                    sVersion = blank
                Else
                    sVersion = Server.HtmlEncode(utils.getProjVerValue(pguid, vguid, "pvname") & "")
                End If
                If sVersion & "" = "" Then
                    sVersion = blank
                End If
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap align=""center"">" & sVersion & "</td>" & vbCrLf
            End If
            If viewcolnum > 2 Then
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap align=""center"">" & sTaskTP & "</td>" & vbCrLf
            End If
            ' Empty-type tasks get start and finish tooltips with planned progress only. Other
            ' tasks show "actual / planned" progress, for example 40% / 60%.
            If sTaskTP = utils.getRes("pub_res", "ptDirTask") Then
                If viewcolnum > 3 Then
                    strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap align=""center"" title=""" & _
                utils.getRes("plan_res", "ptPlanprogress") & ":" & sPProgrssPL & """>" & _
                strStartTime & "</td>" & vbCrLf
                End If
                If viewcolnum > 4 Then
                    strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap align=""center"" title=""" & _
                 utils.getRes("plan_res", "ptPlanprogress") & ":" & sPProgrssPL & """>" & _
                 strFinishTime & "</td>" & vbCrLf
                End If
            Else
                If viewcolnum > 3 Then
                    strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap align=""center"" title=""" & _
                                    utils.getRes("plan_res", "ptActualProgrss") & ":" & _
                                    sPProgrssRE & " / " & utils.getRes("plan_res", "ptPlanprogress") & ":" & sPProgrssPL & """>" & _
                                    strStartTime & "</td>" & vbCrLf
                End If
                If viewcolnum > 4 Then
                    strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap align=""center"" title=""" & _
       utils.getRes("plan_res", "ptActualProgrss") & ":" & _
       sPProgrssRE & " / " & utils.getRes("plan_res", "ptPlanprogress") & ":" & sPProgrssPL & """>" & _
       strFinishTime & "</td>" & vbCrLf
                End If
            End If

            ' The worker and confirmer cells use the names resolved above, so they show the
            ' fallback text or blank rather than an empty cell.
            If viewcolnum > 5 Then
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap align=""center"" >" & str_workman & "</td>" & vbCrLf
            End If

            If viewcolnum > 6 Then
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap align=""center"" >" & str_confman & "</td>" & vbCrLf
            End If

            ' Single quotes are doubled so the guid can sit inside a quoted SQL literal. The same
            ' escaped value replaces $GGUID$ in the count template and in both snapshot templates.
            sqlGuid = Replace(gguid, "'", "''")
            Dim rstCount
            ' The number of change records for this task is shown right-aligned. When it reaches
            ' changetimecontrol the cell turns red with white text; for example, a limit of 3 and
            ' a count of 3 gives red. A count of zero gives an empty cell.
            rstCount = db.getSQLCount2("", Replace(sSqlTemplateCount, "$GGUID$", sqlGuid))
            If rstCount > 0 Then
                If CLng(rstCount) >= CLng(changetimecontrol) Then
                    strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td  style='background-color:red'  align=right><font color='white'>" & rstCount & "</font></td>" & vbCrLf
                Else
                    strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td align=right>" & rstCount & "</td>" & vbCrLf
                End If
            Else
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td>&nbsp;</td>" & vbCrLf
            End If


            ' sSqlTemplate1 supplies the "before" values, and only its first record is read. When
            ' it returns no rows, blnPre is False and every before value becomes blank.
            ss1 = Replace(sSqlTemplate1, "$GGUID$", sqlGuid)
            If db.OpenDbRst("", ss1, objRstPRE, False) <> 0 Then
                Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
                Response.End()
            End If
            If Not objRstPRE.Eof Then
                blnPre = True
                pstartdate = objRstPRE("pstartdate").Value.ToString()
                pfinishdate = objRstPRE("pfinishdate").Value.ToString()
                ' Prefixing "0" lets an empty value parse as 0: "" becomes "0", which gives 0, and
                ' "125" becomes "0125", which gives 125.
                pspandate = CLng("0" + objRstPRE("pspandate").Value.ToString())
                pre_duration = CLng("0" + objRstPRE("pduration").Value.ToString())
                pre_progress = CLng("0" + objRstPRE("progress").Value.ToString())
                pre_state = objRstPRE("state").Value.ToString()
                PlanWorkTime = CLng("0" + objRstPRE("worktime").Value.ToString())
            Else
                blnPre = False
                pstartdate = blank
                pfinishdate = blank
                pspandate = blank
                pre_duration = blank
                pre_progress = blank
                pre_state = blank
                PlanWorkTime = blank
            End If
            ' sSqlTemplate2 supplies the "after" values in the same way, filling the post_* and
            ' current-task variables or blanking them when no row comes back.
            ss2 = Replace(sSqlTemplate2, "$GGUID$", sqlGuid)
            If db.OpenDbRst("", ss2, objRstPOST, False) <> 0 Then
                Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
                Response.End()
            End If
            If Not objRstPOST.Eof Then
                blnPost = True
                post_startdate = objRstPOST("pstartdate").Value.ToString()
                post_finishdate = objRstPOST("pfinishdate").Value.ToString()
                task_spandate = CLng("0" + objRstPOST("pspandate").Value.ToString())
                duration = CLng("0" + objRstPOST("pduration").Value.ToString())
                task_progress = CLng("0" + objRstPOST("progress").Value.ToString())
                task_state = objRstPOST("state").Value.ToString()
                ActualWorkTime = CLng("0" + objRstPOST("worktime").Value.ToString())
            Else
                blnPost = False
                post_startdate = blank
                post_finishdate = blank
                task_spandate = blank
                duration = blank
                task_progress = blank
                task_state = blank
                ActualWorkTime = blank
            End If

            ' Every branch below writes exactly fourteen cells, as seven before/after pairs:
            ' duration, work time, start, finish, span, progress and state. This keeps the columns
            ' aligned whichever snapshots exist. The tempBgColor values are appended right after
            ' "<td nowrap", so each holds attribute text that starts with a space.
            If blnPre And blnPost Then
                ' A changed duration gets bgcolor, or redbgcolor when the converted absolute
                ' difference reaches |pdurationcontrol|. An unchanged duration gets bgcolor1. Red
                ' cells also get white text so the numbers stay readable.
                If pre_duration <> duration Then
                    tempBgColor = bgcolor
                    If utils.WorkTimeConvert(System.Math.Abs(CDbl("0" & pre_duration) - CDbl("0" & duration)), 1, 2) >= System.Math.Abs(CDbl("0" & pdurationcontrol)) Then
                        tempBgColor = redbgcolor
                    End If
                Else
                    tempBgColor = bgcolor1
                End If
                If tempBgColor = redbgcolor Then
                    strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap" & tempBgColor & " align=right><font color='white'>" & utils.WorkTimeConvert(pre_duration, 1, 2) & "</font></td>" & vbCrLf
                    strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap" & tempBgColor & " align=right><font color='white'>" & utils.WorkTimeConvert(duration, 1, 2) & "</font></td>" & vbCrLf
                Else
                    strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap" & tempBgColor & " align=right>" & utils.WorkTimeConvert(pre_duration, 1, 2) & "</td>" & vbCrLf
                    strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap" & tempBgColor & " align=right>" & utils.WorkTimeConvert(duration, 1, 2) & "</td>" & vbCrLf
                End If

                ' Work time is compared exactly, with no threshold, so any difference gets
                ' bgcolor. Equal values use bgcolor2, alternating with bgcolor1 across the pairs.
                If PlanWorkTime <> ActualWorkTime Then
                    tempBgColor = bgcolor
                Else
                    tempBgColor = bgcolor2
                End If
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap" & tempBgColor & " align=right>" & utils.WorkTimeConvert(PlanWorkTime, 1, 2) & "</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap" & tempBgColor & " align=right>" & utils.WorkTimeConvert(ActualWorkTime, 1, 2) & "</td>" & vbCrLf

                ' Both dates go through CDate before comparing, so differently formatted strings
                ' for the same moment count as equal. When both snapshots exist, both values must
                ' parse as dates.
                If CDate(pstartdate) <> CDate(post_startdate) Then
                    tempBgColor = bgcolor
                Else
                    tempBgColor = bgcolor1
                End If

                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap" & tempBgColor & ">" & utils.FmtTime100(pstartdate) & "</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap" & tempBgColor & ">" & utils.FmtTime100(post_startdate) & "</td>" & vbCrLf
                If CDate(pfinishdate) <> CDate(post_finishdate) Then
                    tempBgColor = bgcolor
                Else
                    tempBgColor = bgcolor2
                End If

                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap" & tempBgColor & ">" & utils.FmtTime100(pfinishdate) & "</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap" & tempBgColor & ">" & utils.FmtTime100(post_finishdate) & "</td>" & vbCrLf
                ' The span difference is checked against pspandatecontrol. For example, spans of
                ' 10 and 7 with a control of 3 give |3| >= 3, which is red; spans of 10 and 8 give
                ' only bgcolor.
                If pspandate <> task_spandate Then
                    tempBgColor = bgcolor
                    If System.Math.Abs(CLng(pspandate - task_spandate)) >= CLng(pspandatecontrol) Then
                        tempBgColor = redbgcolor
                    End If
                Else
                    tempBgColor = bgcolor1
                End If
                If tempBgColor = redbgcolor Then
                    strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap" & tempBgColor & " align=right><font color='white'>" & pspandate & "</font></td>" & vbCrLf
                    strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap" & tempBgColor & " align=right><font color='white'>" & task_spandate & "</font></td>" & vbCrLf
                Else
                    strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap" & tempBgColor & " align=right>" & pspandate & "</td>" & vbCrLf
                    strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap" & tempBgColor & " align=right>" & task_spandate & "</td>" & vbCrLf
                End If

                ' Progress values are compared as stored integers and shown divided by 10000, so
                ' 5000 is shown as 50%.
                If pre_progress <> task_progress Then
                    tempBgColor = bgcolor
                Else
                    tempBgColor = bgcolor2
                End If

                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap" & tempBgColor & " align=right>" & utils.FmtPercent(pre_progress / 10000) & "</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap" & tempBgColor & " align=right>" & utils.FmtPercent(task_progress / 10000) & "</td>" & vbCrLf

                ' States are compared as raw codes and shown through the pTASKSTATE lookup, so the
                ' change color depends on the code and not on its label.
                If pre_state <> task_state Then
                    tempBgColor = bgcolor
                Else
                    tempBgColor = bgcolor1
                End If

                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap" & tempBgColor & ">" & utils.getCollInfo("pTASKSTATE", pre_state, "") & "</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap" & tempBgColor & ">" & utils.getCollInfo("pTASKSTATE", task_state, "") & "</td>" & vbCrLf

            ElseIf blnPre Then
                ' With only the before snapshot, each pair shows the before value followed by an
                ' empty after cell. Backgrounds alternate honeydew and lavender per pair instead
                ' of using the bgcolor fields. The "0" & prefix on progress guards against blank.
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap style='background-color:honeydew'  align=right>" & utils.WorkTimeConvert(pre_duration, 1, 2) & "</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:honeydew' >&nbsp;</td>" & vbCrLf

                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap style='background-color:lavender'  align=right>" & utils.WorkTimeConvert(PlanWorkTime, 1, 2) & "</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:lavender' >&nbsp;</td>" & vbCrLf

                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap style='background-color:honeydew' >" & utils.FmtTime100(pstartdate) & "</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:honeydew' >&nbsp;</td>" & vbCrLf

                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap style='background-color:lavender' >" & utils.FmtTime100(pfinishdate) & "</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td  style='background-color:lavender' >&nbsp;</td>" & vbCrLf

                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap style='background-color:honeydew'  align=right>" & pspandate & "</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:honeydew' >&nbsp;</td>" & vbCrLf

                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap style='background-color:lavender'  align=right>" & utils.FmtPercent(CLng("0" & pre_progress) / 10000) & "</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:lavender' >&nbsp;</td>" & vbCrLf

                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap style='background-color:honeydew' >" & utils.getCollInfo("pTASKSTATE", pre_state, "") & "</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:honeydew' >&nbsp;</td>" & vbCrLf
            ElseIf blnPost Then
                ' With only the after snapshot, the order is mirrored: an empty before cell, then
                ' the after value, with the same honeydew and lavender pattern.
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:honeydew' >&nbsp;</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap style='background-color:honeydew'  align=right>" & utils.WorkTimeConvert(duration, 1, 2) & "</td>" & vbCrLf

                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:lavender' >&nbsp;</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap style='background-color:lavender'  align=right>" & utils.WorkTimeConvert(ActualWorkTime, 1, 2) & "</td>" & vbCrLf

                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td  style='background-color:honeydew' >&nbsp;</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap  style='background-color:honeydew' >" & utils.FmtTime100(post_startdate) & "</td>" & vbCrLf

                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:lavender' >&nbsp;</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap style='background-color:lavender' >" & utils.FmtTime100(post_finishdate) & "</td>" & vbCrLf

                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:honeydew' >&nbsp;</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap style='background-color:honeydew'  align=right>" & task_spandate & "</td>" & vbCrLf

                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:lavender' >&nbsp;</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap style='background-color:lavender'  align=right>" & utils.FmtPercent(CLng("0" & task_progress) / 10000) & "</td>" & vbCrLf

                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:honeydew' >&nbsp;</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td nowrap style='background-color:honeydew' >" & utils.getCollInfo("pTASKSTATE", task_state, "") & "</td>" & vbCrLf
            Else
                ' With neither snapshot, fourteen empty cells keep the row as wide as the others.
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td  style='background-color:honeydew' >&nbsp;</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td  style='background-color:honeydew' >&nbsp;</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:lavender' >&nbsp;</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:lavender' >&nbsp;</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:honeydew' >&nbsp;</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:honeydew' >&nbsp;</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:lavender' >&nbsp;</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:lavender' >&nbsp;</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:honeydew' >&nbsp;</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:honeydew' >&nbsp;</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:lavender' >&nbsp;</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:lavender' >&nbsp;</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:honeydew' >&nbsp;</td>" & vbCrLf
                strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "<td style='background-color:honeydew' >&nbsp;</td>" & vbCrLf

            End If

            ' After the row is closed, both counters advance. iTask + 1 is the index the next row
            ' passes to showdetailplan and goContext, and iTrCount drives the next row's id and
            ' stripe.
            strTIMEPROGRESS = strTIMEPROGRESS & vbTab & "</tr>" & vbCrLf

            iTask = iTask + 1
            iTrCount = iTrCount + 1
            objRst.MoveNext()
        Loop


        ' The shared recordset field is cleared once all records are rendered. The returned string
        ' is empty when the query produced no records.
        objRst = Nothing '释放记录集
        Return strTIMEPROGRESS

    End Function

#End Region

End Class
