' Builds HTML table rows for the task tree of one project, one row per task returned by a filtered
' query on prm_task. The query, the display rules and the row numbering all depend on page-level
' state set outside this method: filters such as mstaskstates, chkDate, chkAllPerson, strUserList
' and sSelectedVGuid, plus viewcolnum. Each call also updates shared accumulators:
' strValidProjects, sGuidListString, dStartDate and dEndDate, and the counters iTask and iTrCount.
' This lets repeated calls for several projects share one date range and continue one row
' sequence.
Imports seldenix.common.utils
Imports seldenix.common.db

Partial Class progressbar
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns the concatenated rows for project pguid. It writes a database error and ends the
    ''' response if the query cannot be opened.
    ''' </summary>
    Function getPTaskListTreeHtml(ByVal pguid)
        Dim pactualrate, pplanrate, pcaltype, pcheckperson, pftime, dTaskFinishDate
        Dim sHtml, pprogress, ptaskprogress, pltime, sClass, pprojperson
        Dim ptaskstateshow, ptaskmemo, ptasktpshow, ptaskprefix, dFinishDate
        Dim ptaskdata

        '判断项目是否已经在列表中，如果没有加入
        If InStr(strValidProjects, pguid) <= 0 Then
            '记录选择的项目
            If strValidProjects <> "" Then strValidProjects = strValidProjects & ","
            strValidProjects = strValidProjects & pguid
        End If

        strWhere = ""
        ' The outer query keeps tasks of this project whose gguid appears as parentguid in a
        ' relation whose child task has a non-empty tasktp and passes the filters added below.
        strWhere = strWhere & "where pguid=" & SqlEncode(pguid) & " and gguid in "
        strWhere = strWhere & "(select prm_task_relation.parentguid from prm_task as parent,prm_task as child,prm_task_relation "
        strWhere = strWhere & vbTab & "where prm_task_relation.pguid = " & SqlEncode(pguid) & " "
        strWhere = strWhere & vbTab & "and prm_task_relation.parentguid = parent.gguid "
        strWhere = strWhere & vbTab & "and prm_task_relation.childguid = child.gguid and child.tasktp<>" & SqlEncodeUnicode("") & " "

        '加上版本控制
        If sSelectedVGuid <> "" Then
            strWhere = strWhere & " and child.vguid=" & SqlEncode(sSelectedVGuid)
        End If

        '加上查询条件
        If mstaskstates <> "" Then
            sStateSql = ""
            ' Each character of mstaskstates is one state code, and the codes are ORed together.
            ' For example, a value of "PX" yields "and (child.state='P' or child.state='X')".
            For iStateSql = 1 To Len(mstaskstates)
                If sStateSql = "" Then
                    sStateSql = sStateSql & " and (child.state=" & SqlEncode(Mid(mstaskstates, iStateSql, 1)) & " "
                Else
                    sStateSql = sStateSql & " or child.state=" & SqlEncode(Mid(mstaskstates, iStateSql, 1)) & " "
                End If
            Next
            sStateSql = sStateSql & ")"
        End If

        If chkDate <> "" Then
            ' This is an overlap test. A child is kept when it starts on or before the selected
            ' finish and ends on or after the selected start, so partly overlapping tasks also
            ' match.
            sStateSql = sStateSql _
                        & " and (child.startdate<=" & SDateTimeEnc(strFinishDate) & " and child.finishdate>=" & SDateTimeEnc(strStartDate) & ")"
        End If
        strWhere = strWhere & sStateSql
        '指定责任人时，是查所有该责任人负责的子任务，包括他不是主责任人的子任务
        '但主责任人不能为设置的责任人，设置的责任人为副责任人
        If chkAllPerson <> "" Then
            ' Wrapping testuguid in commas means an id matches only where it appears between
            ' commas in strUserList. The other branch also accepts children with no responsible
            ' person.
            strWhere = strWhere & " and (charindex(','+child.testuguid+','," & SqlEncode(strUserList) & ")>0)"
        Else
            strWhere = strWhere & " and (child.testuguid='' or (charindex(','+child.testuguid+','," & SqlEncode(strUserList) & ")>0))"
        End If

        strWhere = strWhere & sStateSql
        strWhere = strWhere & ")"

        strOrderBy = " order by sortid "

        '生成查询语句
        strSQL = "select tlevel,gguid,tasktp,name,state,masteruguid,testuguid,"
        strSQL = strSQL & "checkuguid,caltype,startdate,finishdate,pduration,pdurationfmt,"
        strSQL = strSQL & "pstartdate,pduration,pdurationfmt,pfinishdate,"
        strSQL = strSQL & "progress,iftrace,taskmemo,vguid,worktime,ptaskoverload "
        strSQL = strSQL & "from prm_task "
        strSQL = strSQL & strWhere & strOrderBy

        ptaskdata = ""

        '打开表完成查询
        If OpenDbRst(ptaskdata, strSQL, objRst, False) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        sHtml = ""
        While Not objRst.Eof
            tlevel = objRst("tlevel").Value.ToString() & ""
            gguid = objRst("gguid").Value.ToString() & ""
            tasktp = objRst("tasktp").Value.ToString() & ""
            name = objRst("name").Value.ToString() & ""
            state = objRst("state").Value.ToString() & ""
            masteruguid = objRst("masteruguid").Value.ToString() & ""
            testuguid = objRst("testuguid").Value.ToString() & ""
            checkuguid = objRst("checkuguid").Value.ToString() & ""
            caltype = objRst("caltype").Value.ToString() & ""
            task_startdate = objRst("startdate").Value.ToString() & ""
            task_finishdate = objRst("finishdate").Value.ToString() & ""
            pduration = objRst("pduration").Value.ToString() & ""
            pdurationfmt = objRst("pdurationfmt").Value.ToString() & ""
            progress = objRst("progress").Value.ToString() & ""
            iftrace = objRst("iftrace").Value.ToString() & ""
            taskmemo = objRst("taskmemo").Value.ToString() & ""
            vguid = objRst("vguid").Value & ""

            worktime = objRst("worktime").Value & ""				''工时(分钟)
            ptaskoverload = objRst("ptaskoverload").Value & ""		''超负荷(分钟)

            '得到GUID
            If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
            ' Each task is recorded as "taskguid|projectguid" in a comma-separated list that is
            ' shared across calls.
            sGuidListString = sGuidListString & gguid & "|" & pguid

            dFinishDate = task_startdate
            pltime = FmtTime2(dFinishDate)
            ' This widens the shared range to the earliest task start. For example, if dStartDate
            ' is the 10th and the task starts on the 5th, DateDiff gives 5, which is greater than
            ' 0, so dStartDate becomes the 5th.
            If DateDiff("d", CDate(dFinishDate), dStartDate) > 0 Then dStartDate = CDate(dFinishDate)
            dFinishDate = task_finishdate
            pftime = FmtTime2(dFinishDate)
            ' Likewise, dEndDate moves later whenever this task finishes after it.
            If DateDiff("d", CDate(dFinishDate), dEndDate) < 0 Then dEndDate = CDate(dFinishDate)

            '当前时间
            dTaskFinishDate = Now.Date

            pprojperson = HtmlEncode(getUserValue(testuguid, "uname"))
            pcheckperson = HtmlEncode(getUserValue(checkuguid, "uname"))

            ' A blank name falls back to the all-project-persons text, so the &nbsp; on the next
            ' line applies only if that text is empty.
            If Trim(pprojperson) = "" Then pprojperson = getRes("plan_res", "ptAllProjPerson")

            If pprojperson = "" Then pprojperson = "&nbsp;"
            If pcheckperson = "" Then pcheckperson = "&nbsp;"
            ' 根据日历计算工期 
            pcaltype = caltype	' 计划任务
            ' The planned rate is computed with the task's calendar type as of today's date. It is
            ' compared below with the actual rate, which is on the same fractional scale.
            pplanrate = getScheduleProcess(pcaltype, CDate(task_startdate), CDate(task_finishdate), dTaskFinishDate)
            ' 实际进度
            pactualrate = CDbl(progress / 10000)
            ptaskprogress = FmtPercent(pplanrate)
            pprogress = FmtPercent(pactualrate)

            sClass = "Style="""
            ' Colour is chosen in order: untracked tasks are black. A tracked task in state P with
            ' a type that is behind plan is red; otherwise it is blue. States X or Y are gray, and
            ' anything else is black.
            If iftrace & "" <> "Y" Then
                ' 不跟踪的任务，不用任何标记
                sClass = sClass & "color:black"
            ElseIf (pactualrate < pplanrate) And (Trim(tasktp) <> "") And (state = "P") And (iftrace = "Y") Then
                sClass = sClass & "color:red"
            ElseIf (Trim(tasktp) <> "") And (state = "P") Then
                sClass = sClass & "color:blue"
            ElseIf (state = "X") Or (state = "Y") Then
                sClass = sClass & "color:gray"
            Else
                sClass = sClass & "color:black"
            End If

            '父任务显示需要加粗
            If Trim(tasktp) = "" Then
                ' 父任务这样显示
                sClass = sClass & ";font-weight:bold"
            End If

            sClass = sClass & """"

            ' Odd row counts get class td1, and mouse-out restores that class. Because iTrCount is
            ' not reset here, the alternation carries on across calls.
            If iTrCount Mod 2 <> 0 Then
                sHtml = sHtml & "<tr " & sClass & " height='" & iTR_HEIGHT & "' class=""td1"" id=td" & iTrCount & " OnMouseOver=""Hightlight_bg('td" & iTrCount & "')"" OnMouseOut=""Restore_bg('td" & iTrCount & "','td1')"">" & vbCrLf
            Else
                sHtml = sHtml & "<tr " & sClass & " height='" & iTR_HEIGHT & "' id=td" & iTrCount & " OnMouseOver=""Hightlight_bg('td" & iTrCount & "')"" OnMouseOut=""Restore_bg('td" & iTrCount & "','')"">" & vbCrLf
            End If

            ' name		工作任务名称
            ptaskprefix = mPTaskLeftPrefix(tlevel + 1, tasktp, state, "")  ' 节点状态的意义,进行分段编码,便于加强排序,从而代替原来的逐个比较排序.
            ' The prefix depends on level, type and state. Parent rows (empty tasktp) also get
            ' their state text in brackets after it.
            ptaskstateshow = getCollInfo("pTASKSTATE", state, "")

            '父任务没有任务图标
            If tasktp = "" Then
                ptasktpshow = getRes("pub_res", "ptDirTask")

                ptaskprefix = ptaskprefix & "[" & ptaskstateshow & "]"

            Else
                ptasktpshow = getCollInfo("pTASKTP", tasktp, "")
            End If

            ptaskmemo = taskmemo

            ' Each column is emitted only when viewcolnum exceeds its position. For example,
            ' viewcolnum = 3 renders only name, version and type.
            If viewcolnum > 0 Then
                sHtml = sHtml & vbTab & "<td nowrap align=""left"" title=""" & HtmlEncode(ptaskmemo) & """>" & vbCrLf
                sHtml = sHtml & vbTab & vbTab & ptaskprefix
                ' When CanMDataInput allows it, the link also gets a right-click menu via
                ' goContext. Its last argument is 'yes' for parent tasks and 'no' otherwise.
                If CanMDataInput() Then
                    If tasktp = "" Then
                        ' showdetailplan and goContext receive a 1-based task index taken from the
                        ' shared iTask counter.
                        sHtml = sHtml & vbTab & "<a " & sClass & " href=""javascript:showdetailplan(" & (iTask + 1) & ", '" & gguid & "',0);"" alt=" & getRes("plan_res", "ptMsgViewDetail") & " onContextMenu=""goContext('" & gguid & "'," & (iTask + 1) & ",186,'yes');return false;"">" & vbCrLf
                    Else
                        sHtml = sHtml & vbTab & "<a " & sClass & " href=""javascript:showdetailplan(" & (iTask + 1) & ", '" & gguid & "',0);"" alt=" & getRes("plan_res", "ptMsgViewDetail") & " onContextMenu=""goContext('" & gguid & "'," & (iTask + 1) & ",166,'no');return false;"">" & vbCrLf
                    End If

                Else

                    sHtml = sHtml & vbTab & "<a " & sClass & " href=""javascript:showdetailplan(" & (iTask + 1) & ", '" & gguid & "',0);"" alt=" & getRes("plan_res", "ptMsgViewDetail") & " >" & vbCrLf

                End If
                ' The name is shortened by GetBrief to 50 before encoding; the same line closes
                ' both the link and the cell.
                sHtml = sHtml & HtmlEncode(GetBrief(name, 50)) & "</a></td>" & vbCrLf
            End If

            ' vguid 任务版本名称
            If viewcolnum > 1 Then
                If (vguid & "") = "" Then
                    sVersion = "&nbsp;"
                Else
                    sVersion = HtmlEncode(getProjVerValue(pguid, vguid, "pvname"))
                End If
                ' A version id with no name found still renders as &nbsp;.
                If (sVersion & "") = "" Then sVersion = "&nbsp;"
                sHtml = sHtml & vbTab & "<td nowrap align=""center"">" & sVersion & "</td>" & vbCrLf
            End If

            ' tasktp	任务类型
            If viewcolnum > 2 Then sHtml = sHtml & vbTab & "<td nowrap align=""center"" title=""" & ptaskstateshow & """>" & ptasktpshow & "</td>" & vbCrLf

            ' stdstartdate  开始日期
            ' stdfinishdate 完成日期
            If ptasktpshow = getRes("pub_res", "ptDirTask") Then
                '父任务项目的进度和子任务做对比！
                If viewcolnum > 3 Then sHtml = sHtml & vbTab & "<td nowrap align=""center"" title=""" & getRes("plan_res", "ptPlanprogress") & ":" & ptaskprogress & """>" & pltime & "</td>" & vbCrLf
                If viewcolnum > 4 Then sHtml = sHtml & vbTab & "<td nowrap align=""center"" title=""" & getRes("plan_res", "ptPlanprogress") & ":" & ptaskprogress & """>" & pftime & "</td>" & vbCrLf
            Else
                If viewcolnum > 3 Then sHtml = sHtml & vbTab & "<td nowrap align=""center"" title=""" & getRes("plan_res", "ptActualProgrss") & ":" & pprogress & " / " & getRes("plan_res", "ptPlanprogress") & ":" & ptaskprogress & """>" & pltime & "</td>" & vbCrLf
                If viewcolnum > 4 Then sHtml = sHtml & vbTab & "<td nowrap align=""center"" title=""" & getRes("plan_res", "ptActualProgrss") & ":" & pprogress & " / " & getRes("plan_res", "ptPlanprogress") & ":" & ptaskprogress & """>" & pftime & "</td>" & vbCrLf
            End If

            ' testuid	责任人
            If viewcolnum > 5 Then sHtml = sHtml & vbTab & "<td nowrap align=""center"" >" & pprojperson & "</td>" & vbCrLf
            ' checkuguid	专业负责人(检查人)
            If viewcolnum > 6 Then sHtml = sHtml & vbTab & "<td nowrap align=""center"" >" & pcheckperson & "</td>" & vbCrLf
            ' Work time, planned duration and overload are each passed through WorkTimeConvert
            ' with the same arguments and shown slash-separated.
            If viewcolnum > 7 Then sHtml = sHtml & vbTab & "<td nowrap align=""center"" >" & WorkTimeConvert(worktime, 1, 2) & " / " & WorkTimeConvert(pduration, 1, 2) & " / " & WorkTimeConvert(ptaskoverload, 1, 2) & "</td>" & vbCrLf

            sHtml = sHtml & vbTab & "</tr>" & vbCrLf

            ' Both counters advance once per row. iTask drives the script index, and iTrCount
            ' drives row ids and striping.
            iTask = iTask + 1
            '记录记录数
            iTrCount = iTrCount + 1

            objRst.MoveNext()
        End While

        ' The recordset reference is released before the built HTML is returned.
        objRst = Nothing
        getPTaskListTreeHtml = sHtml

    End Function


End Class
