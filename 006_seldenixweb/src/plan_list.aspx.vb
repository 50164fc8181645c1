Imports seldenix.common.utils
Imports seldenix.common.db

Public Class plan_list
    Inherits System.Web.UI.Page

    Protected objList As Object = New seldenix.common.GridPage()

    ''' <summary>
    ''' Project gguid for the page, taken from getLastPCd in Page_Load; getPTaskListTreeHtml checks
    ''' the task_tbrow permission against it. sUguid is the uguid from the query string, or the
    ''' logged-in user's gguid when that is empty.
    ''' </summary>
    Protected mPguid, sUguid
    ''' <summary>
    ''' Task-state filter from the taskstate query parameter. Each character is one state code,
    ''' which getPTaskListTreeHtml matches against child.state.
    ''' </summary>
    Protected mstaskstates
    ''' <summary>
    ''' sGuidListString collects the gguid of every rendered row, joined by commas. bSelected holds
    ''' the return value of setLastPCd from Page_Load.
    ''' </summary>
    Protected sGuidListString, bSelected
    ''' <summary>
    ''' Scratch values for one row, rebuilt for each record. sOut holds a single row's HTML until it
    ''' is written to the response.
    ''' </summary>
    Protected sOut, strTemp, avalue, strstate, strtasktp, strtaskdesc
    Protected sstartdate, sfinishdate, snowdate, stestuname, scheckuname, sMaster, scaltype
    ''' <summary>
    ''' Schedule and actual progress as fractions (l prefix) and their FmtPercent strings (s
    ''' prefix), used in the date-cell tooltips.
    ''' </summary>
    Protected lscheduleprocess, lprocess, sscheduleprocess, sprocess
    Protected sStyle

    ''' <summary>
    ''' Raw column values of the current prm_task record. They are overwritten on every loop pass,
    ''' so after rendering they hold the last row's values.
    ''' </summary>
    Protected tlevel, gguid, tasktp, name, state, masteruguid, testuguid, checkuguid
    Protected caltype, startdate, finishdate, pduration, pdurationfmt, progress
    Protected iftrace, taskmemo, taskphase, worktime, vguid
    Protected sVersion

    ''' <summary>
    ''' sMsg receives DeleteTask's error text, which is empty on success. msMsg gets the localized
    ''' success message only when sMsg is empty.
    ''' </summary>
    Protected sMsg, msMsg

    ''' <summary>
    ''' Version filter from the sltVguid query parameter. When it is non-empty, it limits the listed
    ''' tasks to those with a child of that vguid.
    ''' </summary>
    Protected sSelectedVGuid As String = ""
    ''' <summary>
    ''' Localized hour-unit label from pdaily_res, shown in the tooltip of the planned-duration
    ''' cell.
    ''' </summary>
    Private msHOUR
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs in a fixed order: header and login check first, then any delete request, then logging,
    ''' reading the filters and resolving the current project. The filter fields must be set here
    ''' before getPTaskListTreeHtml reads them.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Call WriteAspHeader()
        Call LoginCheck()
        msHOUR = getRes("pdaily_res", "msHOUR")
        ' VB's And does not short-circuit, so getPerm is called on every load, even when act is
        ' not del. The delete runs only when both parts are true.
        If Request.QueryString("act") = "del" And getPerm(Request.QueryString("pguid"), "task_tadmin") Then
            ' DeleteTask returns "" when the task was removed, or a localized reason when a check
            ' blocked the delete.
            sMsg = DeleteTask(Request.QueryString("pguid"), Request.QueryString("tiid"))
            If sMsg = "" Then
                '提示变更成功
                msMsg = getRes("pub_res", "ptMsgDelSuccess")
            End If
        End If
        Call WriteLog2("TASK", getRes("menu_res", "plan_list"), 1, "")
        ' Appending "" turns a missing query value into an empty string, so the <> "" tests in
        ' getPTaskListTreeHtml behave the same for absent and empty parameters.
        sSelectedVGuid = Request.QueryString("sltVguid") & ""
        mstaskstates = Request.QueryString("taskstate") & ""
        sUguid = Request.QueryString("uguid")
        If sUguid = "" Then
            sUguid = getLoginInfo("gguid")
        End If
        ' Only the literal value Y clears the session, which happens when the project has just
        ' been switched.
        If Request.QueryString("projectchanged") & "" = "Y" Then
            Call ClearNormalSession()
        End If
        mPguid = getLastPCd()

        '判断刷新问题
        bSelected = setLastPCd(mPguid)
        If mPguid <> "" And Not bSelected Then
            mPguid = getLastPCd()
            Call setLastPCd(mPguid)
        End If

    End Sub

    ''' <summary>
    ''' Writes the table rows straight to Response and returns no value. Rows come from the pguid
    ''' argument, while the permission check uses mPguid. Without task_tbrow, RecCou stays 0 and
    ''' only the no-result row is written.
    ''' </summary>
    Public Function getPTaskListTreeHtml(pguid)
        Dim RS

        Dim RecCou As Integer

        RecCou = 0

        If getPerm(mPguid, "task_tbrow") Then
            'Table 表示
            Dim sWhere, sSQL, sOrderBy

            sWhere = ""
            ' A task is listed only if its gguid appears as parentguid in a prm_task_relation row
            ' of this project whose child passes the version and state filters below. The filters
            ' therefore select parents through their children.
            sWhere = sWhere & "where pguid='" & Replace(pguid & "", "'", "''") & "' and gguid in "
            '所在任务中添加条件限制
            sWhere = sWhere & "(select prm_task_relation.parentguid from prm_task as parent,prm_task as child,prm_task_relation "
            sWhere = sWhere & vbTab & "where prm_task_relation.pguid = '" & Replace(pguid & "", "'", "''") & "' "
            sWhere = sWhere & vbTab & "and prm_task_relation.parentguid = parent.gguid "
            sWhere = sWhere & vbTab & "and prm_task_relation.childguid = child.gguid "
            '模块限制相应任务
            If sSelectedVGuid <> "" Then
                sWhere = sWhere & " and child.vguid=" & SqlEncode(sSelectedVGuid)
            End If
            '任务状态限制
            If mstaskstates <> "" Then
                Dim sstate, istate
                sstate = ""
                ' Builds an OR group over the state characters. For example, "PX" yields " and
                ' (child.state='P' or child.state='X' )".
                For istate = 1 To Len(mstaskstates)
                    If sstate = "" Then
                        sstate = sstate & " and (child.state='" & Replace(Mid(mstaskstates, istate, 1), "'", "''") & "' "
                    Else
                        sstate = sstate & " or child.state='" & Replace(Mid(mstaskstates, istate, 1), "'", "''") & "' "
                    End If
                Next
                sstate = sstate & ")"
                sWhere = sWhere & sstate
            End If
            ' Closes the subquery opened with "(select prm_task_relation.parentguid".
            sWhere = sWhere & ")"
            ' sortid fixes the row order, and the row numbers RecCou+1 passed to the client
            ' scripts follow that order.
            sOrderBy = " order by sortid "

            sSQL = "select tlevel,gguid,tasktp,name,vguid,state,masteruguid,testuguid,"
            sSQL = sSQL & "checkuguid,caltype,startdate,finishdate,pduration,pdurationfmt,"
            sSQL = sSQL & "pstartdate,pduration,pdurationfmt,pfinishdate,"
            sSQL = sSQL & "progress,iftrace,taskmemo,sortid,taskphase,worktime "
            sSQL = sSQL & "from prm_task " & sWhere & sOrderBy
            Dim sstaffduration, lpduration, lpdurationfmt
            ' A non-zero return from OpenDbRst means the query failed. The page writes the
            ' database error text and ends the response without rendering rows.
            If OpenDbRst("", sSQL, RS, False) <> 0 Then
                Response.Write(getRes("pub_res", "gsDataBaseError"))
                Response.End()
            End If

            Do While Not RS.eof
                tlevel = (RS("tlevel").value & "")
                gguid = (RS("gguid").value & "")
                tasktp = (RS("tasktp").value & "")
                name = (RS("name").value & "")
                vguid = (RS("vguid").value & "")
                state = (RS("state").value & "")
                masteruguid = (RS("masteruguid").value & "")
                testuguid = (RS("testuguid").value & "")
                checkuguid = (RS("checkuguid").value & "")
                caltype = (RS("caltype").value & "")
                startdate = (RS("startdate").value & "")
                finishdate = (RS("finishdate").value & "")
                pduration = (RS("pduration").value & "")
                pdurationfmt = (RS("pdurationfmt").value & "")
                progress = (RS("progress").value & "")
                iftrace = (RS("iftrace").value & "")
                taskmemo = (RS("taskmemo").value & "")
                taskphase = (RS("taskphase").value & "")
                worktime = (RS("worktime").value & "")

                If sGuidListString <> "" Then
                    sGuidListString = sGuidListString & ","
                End If
                sGuidListString = sGuidListString & gguid

                sstartdate = FmtTime2(startdate)
                sfinishdate = FmtTime2(finishdate)
                ' Today's date without the time part, passed to getScheduleProcess as the
                ' reference date for planned progress.
                snowdate = Now.Date
                stestuname = getUserValue(testuguid, "uname")
                ' A blank test-person name is replaced by the all-staff label.
                If Trim(stestuname) = "" Then
                    '检察人ID非空 包括0
                    stestuname = getRes("mytask_res", "ptAllProjPerson")     '所有人员
                End If

                scheckuname = getUserValue(checkuguid, "uname")

                sMaster = masteruguid
                ' Empty names become &nbsp; so their table cells are not empty.
                If stestuname = "" Then
                    stestuname = " &nbsp;"
                End If
                If scheckuname = "" Then
                    scheckuname = " &nbsp;"
                End If

                scaltype = caltype
                ' Expected progress for today from caltype and the start and finish dates. It is
                ' compared below with the actual progress.
                lscheduleprocess = getScheduleProcess(scaltype, CDate(startdate), CDate(finishdate), snowdate)
                ' progress is stored scaled by 10000 for a fraction. For example, 5000 gives
                ' lprocess 0.5 for FmtPercent and the comparison, and 5000/100 gives the 50 shown
                ' in the "%" cell.
                If Trim(progress & "") = "" Then
                    lprocess = 0
                Else
                    lprocess = CDbl(progress) / 10000
                End If
                sscheduleprocess = FmtPercent(lscheduleprocess)
                sprocess = FmtPercent(lprocess)
                If Trim(progress & "") <> "" Then
                    progress = CDbl(progress) / 100.0
                End If
                sStyle = "Style=" & Chr(34)

                ' Color precedence: untraced tasks are black. Traced typed tasks in state P that
                ' are behind schedule are red. Other typed tasks in state P are blue. States X or
                ' Y are gray, and everything else is black. A blank tasktp (directory task) also
                ' gets bold text.
                If iftrace <> "Y" Then
                    sStyle = sStyle & "color:black"
                ElseIf lprocess < lscheduleprocess And _
                    Not Trim(tasktp) = "" And _
                    state = "P" And _
                    iftrace = "Y" Then
                    '红色（底线任务该计划未开始）
                    sStyle = sStyle & "color:red"
                ElseIf Not Trim(tasktp) = "" And _
                    state = "P" Then
                    sStyle = sStyle & "color:blue"
                ElseIf state = "X" Or state = "Y" Then
                    sStyle = sStyle & "color:gray"
                Else
                    sStyle = sStyle & "color:black"
                End If
                If Trim(tasktp & "") = "" Then
                    sStyle = sStyle & ";font-weight:bold"
                End If
                sStyle = sStyle & Chr(34)


                ' Odd rows get class td1 and restore to td1 on mouse-out, while even rows have no
                ' class. The id td<RecCou> ties each row to Hightlight_bg and Restore_bg.
                If RecCou Mod 2 <> 0 Then
                    sOut = sOut & "<tr " & sStyle & " class=" & Chr(34) & "td1" & Chr(34) & " id=td" & RecCou & " OnMouseOver=" & Chr(34) & "Hightlight_bg('td" & RecCou & "')" & Chr(34) & " OnMouseOut=" & Chr(34) & "Restore_bg('td" & RecCou & "','td1')" & Chr(34) & ">" & vbCrLf
                Else
                    sOut = sOut & "<tr " & sStyle & " id=td" & RecCou & " OnMouseOver=" & Chr(34) & "Hightlight_bg('td" & RecCou & "')" & Chr(34) & " OnMouseOut=" & Chr(34) & "Restore_bg('td" & RecCou & "','')" & Chr(34) & ">" & vbCrLf
                End If
                ' Directory tasks (blank tasktp) get their state label appended in brackets to the
                ' level prefix. Typed tasks show the state only as the tooltip of the type cell.
                strTemp = mPTaskLeftPrefix(tlevel, tasktp, state, "")
                strstate = getCollInfo("pTASKSTATE", state, "")
                If tasktp = "" Then
                    strtasktp = getRes("pub_res", "ptDirTask")
                    strTemp = strTemp & "[" & strstate & "]"
                Else
                    strtasktp = getCollInfo("pTASKTP", tasktp, "")
                End If
                strtaskdesc = taskmemo
                sOut = sOut & vbTab & "<td nowrap align=" & Chr(34) & "left" & Chr(34) & " title=" & Chr(34) & HtmlEncode(strtaskdesc) & Chr(34) & ">" & vbCrLf
                sOut = sOut & vbTab & vbTab & strTemp
                ' When CanMDataInput is true, a right-click calls goContext. Directory tasks pass
                ' 186 and 'yes', and typed tasks pass 166 and 'no'. Every row's link calls
                ' showdetailplan with the 1-based row number.
                If CanMDataInput() Then
                    If tasktp = "" Then
                        sOut = sOut & vbTab & "<a " & sStyle & " href=" & Chr(34) & "javascript:showdetailplan(" & (RecCou + 1) & ", '" & gguid & "',0);" & Chr(34) & " alt=" & getRes("plan_res", "ptMsgViewDetail") & " onContextMenu=" & Chr(34) & "goContext('" & gguid & "'," & (RecCou + 1) & ",186,'yes');return false;" & Chr(34) & ">" & vbCrLf
                    Else
                        sOut = sOut & vbTab & "<a " & sStyle & " href=" & Chr(34) & "javascript:showdetailplan(" & (RecCou + 1) & ", '" & gguid & "',0);" & Chr(34) & " alt=" & getRes("plan_res", "ptMsgViewDetail") & " onContextMenu=" & Chr(34) & "goContext('" & gguid & "'," & (RecCou + 1) & ",166,'no');return false;" & Chr(34) & ">" & vbCrLf
                    End If
                Else
                    sOut = sOut & vbTab & "<a " & sStyle & " href=" & Chr(34) & "javascript:showdetailplan(" & (RecCou + 1) & ", '" & gguid & "',0);" & Chr(34) & " alt=" & getRes("plan_res", "ptMsgViewDetail") & " >" & vbCrLf
                End If

                ' The task name is shortened by GetBrief with 50 before output. The full memo
                ' appears only in the cell's title.
                sOut = sOut & GetBrief(name, 50) & "</a></td>" & vbCrLf


                '取得版本名称
                If vguid & "" = "" Then
                    sVersion = "&nbsp;"
                Else
                    sVersion = getProjVerValue(pguid, vguid, "pvname")
                End If
                If sVersion & "" = "" Then
                    sVersion = "&nbsp;"
                End If
                sOut = sOut & vbTab & "<td nowrap align=" & Chr(34) & "center" & Chr(34) & ">" & sVersion & "</td>" & vbCrLf
                '取得任务阶段
                If taskphase & "" = "" Then
                    taskphase = "&nbsp;"
                Else
                    taskphase = getCollInfo("PROJPHASE", taskphase, "")
                End If
                If taskphase & "" = "" Then
                    taskphase = "&nbsp;"
                End If

                sOut = sOut & vbTab & "<td nowrap align=" & Chr(34) & "center" & Chr(34) & ">" & taskphase & "</td>" & vbCrLf


                '任务状态说明文字
                sOut = sOut & vbTab & "<td nowrap align=" & Chr(34) & "center" & Chr(34) & " title=" & Chr(34) & strstate & Chr(34) & ">" & strtasktp & "</td>" & vbCrLf

                '计画

                If strtasktp = getRes("pub_res", "ptDirTask") Then
                    sOut = sOut & vbTab & "<td nowrap align=" & Chr(34) & "center" & Chr(34) & " title=" & Chr(34) & getRes("plan_res", "ptPlanprogress") & ":" & sscheduleprocess & Chr(34) & ">" & sstartdate & "</td>" & vbCrLf
                    sOut = sOut & vbTab & "<td nowrap align=" & Chr(34) & "center" & Chr(34) & " title=" & Chr(34) & getRes("plan_res", "ptPlanprogress") & ":" & sscheduleprocess & Chr(34) & ">" & sfinishdate & "</td>" & vbCrLf
                Else
                    sOut = sOut & vbTab & "<td nowrap align=" & Chr(34) & "center" & Chr(34) & " title=" & Chr(34) & getRes("plan_res", "ptActualProgrss") & ":" & sprocess & " / " & getRes("plan_res", "ptPlanprogress") & ":" & sscheduleprocess & Chr(34) & ">" & sstartdate & "</td>" & vbCrLf
                    sOut = sOut & vbTab & "<td nowrap align=" & Chr(34) & "center" & Chr(34) & " title=" & Chr(34) & getRes("plan_res", "ptActualProgrss") & ":" & sprocess & " / " & getRes("plan_res", "ptPlanprogress") & ":" & sscheduleprocess & Chr(34) & ">" & sfinishdate & "</td>" & vbCrLf
                End If

                ' A missing duration counts as 0, and a missing format as 1, before conversion.
                If pduration = "" Then
                    lpduration = 0
                Else
                    lpduration = CLng(pduration)
                End If
                If pdurationfmt = "" Then
                    lpdurationfmt = 1
                Else
                    lpdurationfmt = CLng(pdurationfmt)
                End If

                ' Planned duration and worktime are both converted to format 2, so they can be
                ' compared and shown as "worked / planned", rounded to two decimals.
                sstaffduration = WorkTimeConvert(lpduration, lpdurationfmt, 2)
                If IsNumeric(sstaffduration) Then
                    sstaffduration = Math.Round(sstaffduration, 2)
                End If

                ' worktime is treated as format 1. A non-numeric result becomes 0 so the CDbl
                ' comparison below has a number.
                worktime = WorkTimeConvert(worktime, 1, 2)
                If IsNumeric(worktime) Then
                    worktime = Math.Round(worktime, 2)
                Else
                    worktime = 0
                End If
                ' Users with task_noresview get dashes in the progress, hours and two person
                ' columns. Both branches write four cells, so the column count does not change.
                If (getPerm(pguid, "task_noresview")) Then
                    sOut = sOut & vbTab & "<td nowrap align=" & Chr(34) & "center" & Chr(34) & ">-</td>" & vbCrLf
                    sOut = sOut & vbTab & "<td nowrap align=" & Chr(34) & "center" & Chr(34) & " title=" & Chr(34) & getRes("plan_res", "ptPlanDur") & "(" & msHOUR & ")" & Chr(34) & ">" & "-</td>" & vbCrLf
                    sOut = sOut & vbTab & "<td nowrap align=" & Chr(34) & "center" & Chr(34) & " >" & "-</td>" & vbCrLf
                    sOut = sOut & vbTab & "<td nowrap align=" & Chr(34) & "center" & Chr(34) & " >" & "-</td>" & vbCrLf
                Else
                    sOut = sOut & vbTab & "<td nowrap align=" & Chr(34) & "center" & Chr(34) & ">" & progress & "%</td>" & vbCrLf
                    ' Worked hours above planned hours are shown in red, for example 12 / 8. Equal
                    ' or lower values, such as 8 / 8, are blue.
                    If CDbl(worktime) > CDbl(sstaffduration) Then
                        sOut = sOut & vbTab & "<td nowrap align=" & Chr(34) & "center" & Chr(34) & " title=" & Chr(34) & getRes("plan_res", "ptPlanDur") & "(" & msHOUR & ")" & Chr(34) & "><font color=red>" & SFormatNumber(worktime) & " / " & SFormatNumber(sstaffduration) & "</font></td>" & vbCrLf
                    Else
                        sOut = sOut & vbTab & "<td nowrap align=" & Chr(34) & "center" & Chr(34) & " title=" & Chr(34) & getRes("plan_res", "ptPlanDur") & "(" & msHOUR & ")" & Chr(34) & "><font color=blue>" & SFormatNumber(worktime) & " / " & SFormatNumber(sstaffduration) & "</font></td>" & vbCrLf
                    End If
                    sOut = sOut & vbTab & "<td nowrap align=" & Chr(34) & "center" & Chr(34) & " >" & stestuname & "</td>" & vbCrLf
                    sOut = sOut & vbTab & "<td nowrap align=" & Chr(34) & "center" & Chr(34) & " >" & scheckuname & "</td>" & vbCrLf
                End If

                sOut = sOut & vbTab & "</tr>" & vbCrLf

                RecCou = RecCou + 1
                ' Each row is written as soon as it is built and sOut is cleared, so the buffer
                ' never holds more than one row.
                Response.Write(sOut)
                sOut = ""

                RS.MoveNext()
            Loop

        End If

        ' RecCou is 0 either when task_tbrow is missing or when the query matched nothing. Both
        ' cases show the single no-result row.
        If RecCou = 0 Then
            sOut = sOut & "<tr height=30 valign=center><td colspan = 12><div align=center >" & vbCrLf
            sOut = sOut & vbTab & "<font color=red>" & vbCrLf
            sOut = sOut & vbTab & vbTab & getRes("pub_res", "ptMsgNoResult") & vbCrLf
            sOut = sOut & vbTab & "</font>" & vbCrLf
            sOut = sOut & "</div></td></tr>" & vbCrLf
            Response.Write(sOut)
        End If
        RS = Nothing

    End Function

    ''' <summary>
    ''' Runs its checks in order. The first one that fails sets rMsg and raises iChldCount, which
    ''' skips all later checks and the delete itself. It returns "" only after the rows are deleted.
    ''' </summary>
    Function DeleteTask(pguid, tguid)
        Dim objTask As seldenix.business.TaskPage
        Dim rMsg

        objTask = New seldenix.business.TaskPage()
        '检查任务是否未被使用
        Dim iChldCount
        Dim aResult
        Dim sSQL
        '检查有没有下层

        iChldCount = 0
        ' Blocks the delete when any prm_task row names this task in gguidp.
        sSQL = "select count(*) from prm_task where gguidp='" & Replace(tguid & "", "'", "''") & "'"
        If getSQLCount2("", sSQL) > 0 Then
            iChldCount = 1
            rMsg = getRes("plan_res", "ptTaskDelAlertTask")
        End If

        If iChldCount = 0 Then
            ' The task must exist in the given project. Otherwise the no-result message is
            ' returned.
            sSQL = "select count(*) from prm_task where gguid='" & Replace(tguid & "", "'", "''") & "' and pguid='" & Replace(pguid & "", "'", "''") & "'"
            If getSQLCount2("", sSQL) = 0 Then
                iChldCount = 1
                rMsg = getRes("pub_res", "ptMsgNoResult")
            End If
        End If

        If iChldCount = 0 Then
            ' Blocks the delete when prm_works rows reference the task.
            sSQL = "select count(*) from prm_works where tguid='" & Replace(tguid & "", "'", "''") & "'"
            If getSQLCount2("", sSQL) > 0 Then
                iChldCount = 1
                rMsg = getRes("plan_res", "ptTaskDelAlertWork")
            End If
        End If

        If iChldCount = 0 Then
            ' Blocks the delete when daily_taskcontent rows reference the task.
            sSQL = "select count(gguid) from daily_taskcontent where tguid='" & Replace(tguid & "", "'", "''") & "'"
            aResult = getSQLCount2("", sSQL)
            If (aResult <> 0) Then
                iChldCount = 1
                rMsg = getRes("plan_res", "ptTaskDelAlertDaily")
            End If
        End If

        If iChldCount = 0 Then
            Dim aa
            ' getTaskArray is read before the rows are deleted, so its element 1 reflects the task
            ' as it was. That value is then passed to updateParentSchedule2.
            aa = getTaskArray(pguid, tguid)
            'Remove prm_task
            sSQL = "delete from prm_task_relation where parentguid='" & Replace(tguid & "", "'", "''") & "' or childguid='" & Replace(tguid & "", "'", "''") & "'"
            Call ExecuteSQL("", sSQL)
            sSQL = "delete from prm_task where gguid='" & Replace(tguid & "", "'", "''") & "'"
            Call ExecuteSQL("", sSQL)

            If IsArray(aa) Then
                Call objTask.updateParentSchedule2(pguid, aa(1) & "")
            End If
            ' Logs the delete with the task gguid, using level 3 versus level 1 for the page-view
            ' log in Page_Load.
            Call WriteLog2("TASK", getRes("plan_res", "ptLOG_TDEL"), 3, tguid)
            DeleteTask = ""
        Else
            DeleteTask = rMsg
        End If

    End Function

End Class
