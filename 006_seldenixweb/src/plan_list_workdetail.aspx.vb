Imports System.Configuration.ConfigurationSettings
Imports System.Data.OleDb
Imports seldenix.common
Public Class plan_list_workdetail
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Current project guid, set in Page_Load from utils.getLastPCd.
    ''' </summary>
    Protected mPguid
    Protected sUguid
    ''' <summary>
    ''' Task-state filter from the query string, read as a string of one-character state codes, for
    ''' example "PX".
    ''' </summary>
    Protected mstaskstates
    ''' <summary>
    ''' Comma-separated guids of every rendered row, appended in row order by getPTaskListTreeHtml.
    ''' </summary>
    Protected sGuidListString

    Protected bSelected
    Protected sOut
    Protected strTemp
    Protected strstate
    Protected strtasktp
    Protected strtaskdesc
    Protected sstartdate
    Protected sfinishdate
    Protected snowdate
    Protected stestuname
    Protected scheckuname
    Protected scaltype
    Protected lscheduleprocess
    Protected lprocess
    Protected sscheduleprocess
    Protected sprocess
    Protected allCounts
    Protected wkCounts
    Protected unwkCounts
    Protected cnCounts
    Protected uncnCounts
    Protected sStyle
    Protected tmpType
    Protected tmpGuid
    Protected tmpGuidP
    ''' <summary>
    ''' Version guid filter; empty means every version is listed.
    ''' </summary>
    Protected sSelectedVGuid As String = ""
    Protected tlevel
    Protected gguidp
    Protected gguid
    Protected tasktp
    Protected name
    Protected state
    Protected masteruguid
    Protected testuguid
    Protected checkuguid
    Protected caltype
    Protected startdate
    Protected finishdate
    Protected pduration
    Protected pdurationfmt
    Protected progress
    Protected iftrace
    Protected taskmemo
    Protected vguid
    Protected sVersion
    Protected objList As New seldenix.common.GridPage
#Region " Web 窗体设计器生成的代码 "

    '该调用是Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求该调用。
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' sMsg holds the refusal text from DeleteTask and msMsg the success text, both for the page
    ''' markup.
    ''' </summary>
    Protected sMsg, msMsg
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()
        Server.ScriptTimeout = 300

        ' VB's And does not short-circuit, so the task_tadmin permission check runs even when act
        ' is not "del"; both conditions must hold before any delete happens.
        If Request.QueryString("act") = "del" And utils.getPerm(Request.QueryString("pguid"), "task_tadmin") Then
            sMsg = DeleteTask(Request.QueryString("pguid"), Request.QueryString("tiid"))
            ' DeleteTask returns an empty string on success and a localized reason otherwise.
            If sMsg = "" Then
                msMsg = utils.getRes("pub_res", "ptMsgDelSuccess")
            End If
        End If

        ' Prefixing "" turns a missing query value into an empty string, so the later comparisons
        ' with "" hold.
        sSelectedVGuid = "" & Request.QueryString("sltVguid")
        mstaskstates = "" & Request.QueryString("taskstate")

        utils.WriteLog2("TASK", utils.getRes("menu_res", "plan_list"), 1, "")
        ' A project switch clears the per-session state before the last project is read back.
        If "" & Request.QueryString("projectchanged") = "Y" Then
            utils.ClearNormalSession()
        End If

        mPguid = utils.getLastPCd()
        ' setLastPCd returns whether the project could be selected; when a non-empty project
        ' fails, the value is read and stored a second time.
        bSelected = utils.setLastPCd(mPguid)
        If mPguid <> "" And Not bSelected Then
            '选定的工程已经不存在
            mPguid = utils.getLastPCd()
            utils.setLastPCd(mPguid)
        End If

        ' The user guid defaults to the logged-in user when the query string gives none.
        sUguid = Request.QueryString("uguid")
        If sUguid = "" Then
            sUguid = utils.getLoginInfo("gguid")
        End If

    End Sub
    ''' <summary>
    ''' Writes one table row per parent task of the project to the response as it reads them; it
    ''' returns no value and depends on sSelectedVGuid and mstaskstates from Page_Load.
    ''' </summary>
    Function getPTaskListTreeHtml(ByVal pguid)
        Dim rs
        Dim i As Long = 0
        ' Without task_tbrow no query runs and only the no-result row below is written.
        If utils.getPerm(pguid, "task_tbrow") Then
            Dim sFilter As String = ""
            ' Keeps only tasks that are a parent in prm_task_relation, with the version and state
            ' filters applied to the child side, so a parent appears when at least one matching
            ' child exists.
            sFilter = sFilter & "where pguid='" & pguid & "' and gguid in "
            sFilter = sFilter & "(select prm_task_relation.parentguid from prm_task as parent,prm_task as child,prm_task_relation "
            sFilter = sFilter & vbTab & "where prm_task_relation.pguid = '" & pguid & "' "
            sFilter = sFilter & vbTab & "and prm_task_relation.parentguid = parent.gguid "
            sFilter = sFilter & vbTab & "and prm_task_relation.childguid = child.gguid "
            If sSelectedVGuid <> "" Then
                sFilter = sFilter & " and child.vguid=" & utils.SqlEncode(sSelectedVGuid)
            End If

            ' Each character becomes one OR'ed state test; for "PX" this adds " and
            ' (child.state='P' or child.state='X' )".
            If mstaskstates <> "" Then
                Dim selisql As String = ""
                Dim iPos
                For iPos = 1 To Len(mstaskstates)
                    If selisql = "" Then
                        selisql = selisql & " and (child.state='" & Replace(Mid(mstaskstates, iPos, 1), "'", "''") & "' "
                    Else
                        selisql = selisql & " or child.state='" & Replace(Mid(mstaskstates, iPos, 1), "'", "''") & "' "
                    End If
                Next
                selisql = selisql & ")"
                sFilter = sFilter & selisql
            End If
            sFilter = sFilter & ")"
            ' From, Where
            Dim sOrderClause As String = " order by sortid "
            Dim sSQL As String
            sSQL = "select tlevel,gguidp,gguid,tasktp,name,state,masteruguid,testuguid,"
            sSQL = sSQL & "checkuguid,caltype,startdate,finishdate,pduration,pdurationfmt,"
            sSQL = sSQL & "pstartdate,pduration,pdurationfmt,pfinishdate,"
            sSQL = sSQL & "progress,iftrace,taskmemo, "

            ' Two correlated subqueries count the works of a task's child tasks, split into those
            ' with state 'Y' and all others.
            sSQL = sSQL & "(select count(prm_works.gguid) from prm_works join prm_task_relation on prm_works.tguid=prm_task_relation.childguid where prm_task.gguid=prm_task_relation.parentguid and prm_works.state='Y') wkCounts,"
            sSQL = sSQL & "(select count(prm_works.gguid) from prm_works join prm_task_relation on prm_works.tguid=prm_task_relation.childguid where prm_task.gguid=prm_task_relation.parentguid and prm_works.state<>'Y') unwkCounts,vguid "

            sSQL = sSQL & "from prm_task " & sFilter & sOrderClause

            ' On a query failure the response is ended, so nothing after this point runs.
            If db.OpenDbRst("", sSQL, rs, False) <> 0 Then Response.Write(utils.getRes("pub_res", "gsDataBaseError")) : Response.End()

            Do While Not rs.eof
                tlevel = rs("tlevel").Value.ToString() & ""
                gguid = rs("gguid").Value.ToString() & ""
                gguidp = rs("gguidp").Value.ToString() & ""
                tasktp = rs("tasktp").Value.ToString() & ""
                name = rs("name").Value.ToString() & ""
                vguid = rs("vguid").Value.ToString() & ""
                state = rs("state").Value.ToString() & ""
                masteruguid = rs("masteruguid").Value.ToString() & ""
                testuguid = rs("testuguid").Value.ToString() & ""
                checkuguid = rs("checkuguid").Value.ToString() & ""
                caltype = rs("caltype").Value.ToString() & ""
                startdate = rs("startdate").Value & ""
                finishdate = rs("finishdate").Value & ""

                pduration = rs("pduration").Value.ToString() & ""
                pdurationfmt = rs("pdurationfmt").Value.ToString() & ""
                progress = rs("progress").Value.ToString() & ""

                iftrace = rs("iftrace").Value.ToString() & ""
                taskmemo = rs("taskmemo").Value.ToString() & ""

                wkCounts = rs("wkCounts").Value.ToString() & ""
                ' Prefixing "0" makes an empty count parse as zero; "" becomes "0" and "12"
                ' becomes "012", which is 12.
                wkCounts = CLng("0" & wkCounts)

                unwkCounts = rs("unwkCounts").Value.ToString() & ""
                wkCounts = CLng("0" & wkCounts)

                ' allCounts is the sum of the two counts just read, shown in the first count
                ' column.
                allCounts = CLng(wkCounts) + CLng(unwkCounts)

                ' A comma is added only before the second and later guids, so the list never
                ' starts with one.
                If sGuidListString <> "" Then
                    sGuidListString = sGuidListString & ","
                End If
                sGuidListString = sGuidListString & gguid

                sstartdate = utils.FmtTime2(startdate)
                sfinishdate = utils.FmtTime2(finishdate)
                snowdate = Date.Now.Date
                stestuname = utils.getUserValue(testuguid, "uname")
                scheckuname = utils.getUserValue(checkuguid, "uname")
                ' An empty test user is shown as the localized all-project-persons text; only the
                ' checker name can fall through to the &nbsp; placeholder.
                If Trim(stestuname) = "" Then
                    stestuname = utils.getRes("plan_res", "ptAllProjPerson")
                End If
                If stestuname = "" Then stestuname = "&nbsp;"
                If scheckuname = "" Then scheckuname = "&nbsp;"

                scaltype = caltype

                ' Planned progress comes from the calendar type, the task's dates and today's
                ' date.
                lscheduleprocess = utils.getScheduleProcess(scaltype, CDate(startdate), CDate(finishdate), snowdate)
                ' progress is stored in ten-thousandths, so 4500 gives 0.45 here for comparison
                ' with the planned fraction.
                lprocess = CDbl(Val(progress) / 10000) '值为万分比

                sscheduleprocess = utils.FmtPercent(lscheduleprocess)
                sprocess = utils.FmtPercent(lprocess)

                ' The same stored value is rescaled for display as a whole percentage: 4500 / 100
                ' gives 45, written later with a % sign.
                If Trim(progress & "") <> "" Then
                    progress = CDbl(progress) / 100 ' 转换为整数的百分数
                End If

                ' Colour priority: untracked tasks black; tracked, non-directory tasks in state P
                ' that are behind plan red; other non-directory P tasks blue; states X and Y gray;
                ' the rest black.
                sStyle = "Style=" & chr(34)
                If iftrace <> "Y" Then
                    sStyle = sStyle & "color:black" '跳过的
                ElseIf lprocess < lscheduleprocess And Trim(tasktp) <> "" And state = "P" And iftrace = "Y" Then '计划 title
                    sStyle = sStyle & "color:red" '超期的
                ElseIf Trim(tasktp) <> "" And state = "P" Then ' title
                    sStyle = sStyle & "color:blue" '进行中任务
                ElseIf state = "X" Or state = "Y" Then
                    sStyle = sStyle & "color:gray"
                Else
                    sStyle = sStyle & "color:black"
                End If
                ' An empty tasktp marks a directory task, which is always bold.
                If Trim(tasktp) = "" Then sStyle = sStyle & ";font-weight:bold"
                sStyle = sStyle & chr(34)

                ' Odd rows carry class td1 for striping, and their mouse-out handler restores td1
                ' instead of the empty class.
                If i Mod 2 <> 0 Then
                    sOut = sOut & "<tr " & sStyle & "class=" & chr(34) & "td1" & chr(34) & " id=td" & i & " OnMouseOver=" & chr(34) & "Hightlight_bg('td" & i & "')" & chr(34) & " OnMouseOut=" & chr(34) & "Restore_bg('td" & i & "','td1')" & chr(34) & ">" & vbCrLf
                Else
                    sOut = sOut & "<tr " & sStyle & " id=td" & i & " OnMouseOver=" & chr(34) & "Hightlight_bg('td" & i & "')" & chr(34) & " OnMouseOut=" & chr(34) & "Restore_bg('td" & i & "','')" & chr(34) & ">" & vbCrLf
                End If

                strTemp = utils.mPTaskLeftPrefix(tlevel, tasktp, state, "")
                strstate = utils.getCollInfo("pTASKSTATE", state, "")
                ' Directory tasks show a fixed directory label as the type and get their state
                ' appended in brackets after the tree prefix.
                If tasktp = "" Then
                    strtasktp = utils.getRes("pub_res", "ptDirTask")
                    strTemp = strTemp & "[" & strstate & "]"
                Else
                    strtasktp = utils.getCollInfo("pTASKTP", tasktp, "")
                End If

                strtaskdesc = taskmemo

                sOut = sOut & vbTab & "<td nowrap align=" & chr(34) & "left" & chr(34) & " title=" & chr(34) & utils.HtmlEncode(strtaskdesc) & chr(34) & ">" & vbCrLf
                sOut = sOut & vbTab & vbTab & strTemp

                ' The context menu is attached only for users allowed to input data; directory and
                ' ordinary tasks pass different menu arguments.
                If utils.CanMDataInput() Then
                    If tasktp = "" Then
                        ' showdetailplan receives i + 1, so rows are numbered from 1 on the client
                        ' while the element ids use i from 0.
                        sOut = sOut & vbTab & "<a " & sStyle & " href=" & chr(34) & "javascript:showdetailplan(" & i + 1 & ", '" & gguid & "',0);" & chr(34) & " alt=" & utils.getRes("plan_res", "ptMsgViewDetail") & " onContextMenu=" & chr(34) & "goContext('" & gguid & "'," & i + 1 & ",186,'yes');return false;" & chr(34) & ">" & vbCrLf
                    Else
                        sOut = sOut & vbTab & "<a " & sStyle & " href=" & chr(34) & "javascript:showdetailplan(" & i + 1 & ", '" & gguid & "',0);" & chr(34) & " alt=" & utils.getRes("plan_res", "ptMsgViewDetail") & " onContextMenu=" & chr(34) & "goContext('" & gguid & "'," & i + 1 & ",166,'no');return false;" & chr(34) & ">" & vbCrLf
                    End If
                Else
                    sOut = sOut & vbTab & "<a " & sStyle & " href=" & chr(34) & "javascript:showdetailplan(" & i + 1 & ", '" & gguid & "',0);" & chr(34) & " alt=" & utils.getRes("plan_res", "ptMsgViewDetail") & " >" & vbCrLf
                End If
                ' The task name is shortened by utils.GetBrief with a limit of 50.
                sOut = sOut & utils.GetBrief(name, 50) & "</a></td>" & vbCrLf


                ' Tasks without a version, or whose version has no name, show &nbsp; in the
                ' version column.
                if "" & vguid & "" = "" then
                    sVersion = "&nbsp;"
                else
                    sVersion = utils.getProjVerValue(pguid, vguid, "pvname")
                end if
                if "" & sVersion & "" = "" then sVersion = "&nbsp;"
                sOut = sOut & vbTab & "<td nowrap align=" & chr(34) & "center" & chr(34) & ">" & sVersion & "</td>" & vbCrLf
                
                sOut = sOut & vbTab & "<td nowrap align=" & chr(34) & "center" & chr(34) & " title=" & chr(34) & strstate & chr(34) & ">" & strtasktp & "</td>" & vbCrLf
                ' Directory rows are recognised by the type label set above and show only planned
                ' progress in the date tooltips; other rows show actual and planned progress.
                If strtasktp = utils.getRes("pub_res", "ptDirTask") Then
                    sOut = sOut & vbTab & "<td nowrap align=" & chr(34) & "center" & chr(34) & " title=" & chr(34) & utils.getRes("plan_res", "ptPlanprogress") & ":" & sscheduleprocess & chr(34) & ">" & sstartdate & "</td>" & vbCrLf
                    sOut = sOut & vbTab & "<td nowrap align=" & chr(34) & "center" & chr(34) & " title=" & chr(34) & utils.getRes("plan_res", "ptPlanprogress") & ":" & sscheduleprocess & chr(34) & ">" & sfinishdate & "</td>" & vbCrLf
                Else
                    sOut = sOut & vbTab & "<td nowrap align=" & chr(34) & "center" & chr(34) & " title=" & chr(34) & utils.getRes("plan_res", "ptActualProgrss") & ":" & sprocess & " / " & utils.getRes("plan_res", "ptPlanprogress") & ":" & sscheduleprocess & chr(34) & ">" & sstartdate & "</td>" & vbCrLf

                    sOut = sOut & vbTab & "<td nowrap align=" & chr(34) & "center" & chr(34) & " title=" & chr(34) & utils.getRes("plan_res", "ptActualProgrss") & ":" & sprocess & " / " & utils.getRes("plan_res", "ptPlanprogress") & ":" & sscheduleprocess & chr(34) & ">" & sfinishdate & "</td>" & vbCrLf
                End If
                ' With task_noresview the progress and both user columns show dashes instead of
                ' values.
                If utils.getPerm(pguid, "task_noresview") Then
                    sOut = sOut & vbTab & "<td nowrap align=" & chr(34) & "center" & chr(34) & " >-</td>" & vbCrLf
                    sOut = sOut & vbTab & "<td nowrap align=" & chr(34) & "center" & chr(34) & " >-</td>" & vbCrLf
                    sOut = sOut & vbTab & "<td nowrap align=" & chr(34) & "center" & chr(34) & " >-</td>" & vbCrLf
                Else
                    sOut = sOut & vbTab & "<td nowrap align=" & chr(34) & "center" & chr(34) & " >" & progress & chr(37) & "</td>" & vbCrLf
                    sOut = sOut & vbTab & "<td nowrap align=" & chr(34) & "center" & chr(34) & " ><a href='#' onclick=" & chr(34) & "javascript:SendMsg('" & testuguid & "');" & chr(34) & ">" & stestuname & "</a></td>" & vbCrLf
                    sOut = sOut & vbTab & "<td nowrap align=" & chr(34) & "center" & chr(34) & " ><a href='#' onclick=" & chr(34) & "javascript:SendMsg('" & checkuguid & "');" & chr(34) & ">" & scheckuname & "</a></td>" & vbCrLf
                End If

                sOut = sOut & vbTab & "<td align=" & chr(34) & "middle" & chr(34) & " title=" & chr(34) & utils.getRes("plan_res", "ptTASK_LISTCP1") & chr(34) & ">" & allCounts & "</td>" & vbCrLf
                ' A non-zero unfinished-work count is emphasised in bold.
                If unwkCounts > 0 Then
                    sOut = sOut & vbTab & "<td align=" & chr(34) & "middle" & chr(34) & "><b>" & unwkCounts & "</b></td>" & vbCrLf
                Else
                    sOut = sOut & vbTab & "<td align=" & chr(34) & "middle" & chr(34) & ">" & unwkCounts & "</td>" & vbCrLf
                End If
   
                sOut = sOut & vbTab & "<td align=" & chr(34) & "middle" & chr(34) & ">" & wkCounts & "</td>" & vbCrLf

                sOut = sOut & vbTab & "</tr>" & vbCrLf

                i = i + 1
                ' Each row is flushed to the response and sOut cleared, so the page never holds
                ' the whole table as one string.
                Response.Write(sOut)
                sOut = ""
                rs.MoveNext()

            Loop
        End If
        ' One no-result row is written when no rows were produced or browsing is not permitted.
        If i = 0 Or Not utils.getPerm(pguid, "task_tbrow") Then
            sOut = "<tr height=30 valign=center><td colspan = 12><div align=center >" & vbCrLf
            sOut = sOut & vbTab & "<font color=red>" & vbCrLf
            sOut = sOut & vbTab & vbTab & utils.getRes("pub_res", "ptMsgNoResult") & vbCrLf
            sOut = sOut & vbTab & "</font>" & vbCrLf
            sOut = sOut & "</div></td></tr>" & vbCrLf
            Response.Write(sOut)
        End If
        rs = Nothing
    End Function
    ''' <summary>
    ''' Deletes task tguid of project pguid, returning "" on success or the localized reason for
    ''' refusing.
    ''' </summary>
    Function DeleteTask(ByVal pguid, ByVal tguid)
        Dim objTask As New seldenix.business.TaskPage

        Dim arrTask

        Dim lP, strMsg, sSQL

        Dim iWorkCount

        ' Single quotes are doubled because the guid is spliced into every SQL string below.
        Dim sTguidSql As String = Replace("" & tguid, "'", "''")

        ' lP becomes 1 at the first blocking condition; later checks are skipped, so the message
        ' names only the first reason found.
        lP = 0
        ' A task that is the parent of another task cannot be deleted.
        sSQL = "select count(*) from prm_task where gguidp='" & sTguidSql & "'"
        If db.getSQLCount2("", sSQL) > 0 Then
            lP = 1
            strMsg = utils.getRes("plan_res", "ptTaskDelAlertTask")
        End If

        If lP = 0 Then
            ' A task that still has works recorded against it cannot be deleted.
            sSQL = "select count(*) from prm_works where tguid='" & sTguidSql & "'"
            If db.getSQLCount2("", sSQL) > 0 Then
                lP = 1
                strMsg = utils.getRes("plan_res", "ptTaskDelAlertWork")
            End If
        End If

        If lP = 0 Then
            ' A task referenced by daily task content cannot be deleted.
            sSQL = "select count(gguid) from daily_taskcontent where tguid='" & sTguidSql & "'"
            iWorkCount = db.getSQLCount2("", sSQL)
            If iWorkCount <> 0 Then
                lP = 1
                strMsg = utils.getRes("plan_res", "ptTaskDelAlertDaily")
            End If
        End If

        If lP = 0 Then
            '父Guid 2003.10.10
            arrTask = utils.getTaskArray(pguid, tguid)

            ' Relation rows are removed with the task on either side, so no relation keeps
            ' pointing at it.
            sSQL = "delete from prm_task_relation where pguid='" & Replace("" & pguid, "'", "''") & "' and (parentguid='" & sTguidSql & "' or childguid='" & sTguidSql & "')"
            db.ExecuteSQL("", sSQL)

            ' The delete is limited to the given project as well as the task guid.
            sSQL = "delete from prm_task where gguid='" & sTguidSql & "' and pguid='" & Replace("" & pguid, "'", "''") & "'"
            db.ExecuteSQL("", sSQL)

            ' Element 1 of the array read before deletion is passed so the former parent's
            ' schedule is recomputed.
            If IsArray(arrTask) Then
                objTask.updateParentSchedule2(pguid, arrTask(1) & "")

            End If
            ' Logs the deletion with the deleted task guid.
            utils.WriteLog2("TASK", utils.getRes("plan_res", "ptLOG_TDEL"), 3, tguid)
            DeleteTask = ""
        Else
            DeleteTask = strMsg
        End If

    End Function

End Class
