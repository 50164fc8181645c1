' Builds the "my tasks" HTML table for one project and user from the prm_task data. The function
' first writes a header row, then runs one SQL query for parent tasks that have open child tasks
' assigned to the user or to nobody. For each row it looks up user names, version names and
' resource labels, and emits one styled table row. It also resets and fills the shared gCountTR
' and sGuidListString values, which stay readable after the call. When showTp is non-zero, rows
' are written straight to the response instead of being returned.
#Region "Imports"

Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports seldenix.common
Imports seldenix.common.utils
Imports seldenix.common.Database
Imports Microsoft.VisualBasic


#End Region

Partial Class TaskPage
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Returns the table markup as a string, with its content depending on showTp. When showTp is
    ''' 0, every row is kept in the returned string. Otherwise each finished row, together with
    ''' anything still buffered, is written to the response and the buffer is cleared. The header
    ''' then goes out with the first row, and the returned value holds only the closing markup. If
    ''' there are no rows, nothing is flushed, so the header, the no-result row and the closing tag
    ''' are all returned.
    ''' </summary>
    Public Function getProjMyTaskList(ByVal pGuid, ByVal uGuid, ByVal showTp, Optional ByVal sdeflang = "") '我的任务页面tasklist
        Dim x, tmpTlevel, tmpGuid, tmpGguidp, tmpTaskTp, tmpName, tmpTaskState, tmpMasterUguid, tmpTestUguid, tmpGcheckUguid, rs
        Dim tmpWorkPerson, shijiProcress, tmppercent
        Dim tmpFinishDate, tmpStartDate, tmpUname, tmpStockName, starttime, endtime
        Dim currDate, tmpExeUName, tmpcheckName, tmpTaskStateName, tmplft, tmpMemo, tmpTaskTpCode
        Dim iTDcount = 0
        ' These running totals are reset on every call. After the loop, gCountTR counts rows that
        ' have a task type, and sGuidListString lists every row's gguid, separated by commas.
        gCountTR = 0
        sGuidListString = ""
        Dim tmpTaskCaltype, tmppduration, tmppdurationfmt, sjitepTd

        Dim tmpProgress, tmpIfTrace, tmpTaskMemo, tmpTaskTpName, counts, unfinishCount, finishCount
        Dim bgcol As String = "#E3ECF8"
        Dim fcolor As String = "#96BAE6"
        x = ""
        Dim i = 0
        x = x & "<table width=""98%"" border=""1"" borderColorDark=""#ffffff"" bordercolorlight=""navy"" class=""tb1"" cellPadding=""1"" cellSpacing=""0"" style=""FONT-SIZE:9pt"" align=""center"">" & Chr(13) & Chr(10)
        x = x & "<tr bgcolor=""" & fcolor & """ height=""22"">" & Chr(13) & Chr(10)
        x = x & "<td align=""middle""><b>" & getRes("mytask_res", "ptTASK_NAME", sdeflang) & "</b></td>" & Chr(13) & Chr(10)
        x = x & "<td width=""7%"" align=""middle"" nowrap><b>" & getRes("ptest_res", "ptVER_VALID", sdeflang) & "</b></td>" & Chr(13) & Chr(10)

        x = x & "<td width=""9%"" align=""middle"" nowrap><b>" & getRes("mytask_res", "ptTASK_TYPE", sdeflang) & "</b></td>" & Chr(13) & Chr(10)
        x = x & "<td width=""9%"" align=""middle"" nowrap><b>" & getRes("plan_res", "ptDTSTART", sdeflang) & "</b></td>" & Chr(13) & Chr(10)
        x = x & "<td width=""9%"" align=""middle"" nowrap><b>" & getRes("plan_res", "ptDTEND", sdeflang) & "</b></td>" & Chr(13) & Chr(10)

        x = x & "<td width=""7%"" align=""middle"" nowrap><b>" & getRes("mytask_res", "ptMYTSK_WORKMAN", sdeflang) & "</b></td>" & Chr(13) & Chr(10)
        x = x & "<td width=""7%"" align=""middle"" nowrap><b>" & getRes("mytask_res", "ptMYTSK_C_Title6", sdeflang) & "</b></td>" & Chr(13) & Chr(10)

        x = x & "<td width=""7%""  align=""middle"" nowrap><b>" & getRes("mytask_res", "ptTASK_LIST1", sdeflang) & "</b></td>" & Chr(13) & Chr(10)
        x = x & "<td width=""7%""  align=""middle"" nowrap><b>" & getRes("plan_res", "ptWorking", sdeflang) & "</b></td>" & Chr(13) & Chr(10)
        x = x & "<td width=""7%""  align=""middle"" nowrap><b>" & getRes("plan_res", "ptFinish_Works", sdeflang) & "</b></td>" & Chr(13) & Chr(10)

        x = x & "</tr>" & Chr(13) & Chr(10)

        Dim sWhere = ""
        Dim sOrderBy = " order by sortid "
        Dim sCols As String
        ' Selects only tasks of project pGuid that appear as parentguid in prm_task_relation. The
        ' child must be in state P or N, and its testuguid must be either the user or empty.
        ' Parent rows are listed once each, in sortid order.
        sWhere = sWhere & "where pguid=" & seldenix.common.utils.SqlEncodeUnicode(pGuid) & " and gguid in "
        sWhere = sWhere & "(select prm_task_relation.parentguid from prm_task as parent,prm_task as child,prm_task_relation "
        sWhere = sWhere & "	where prm_task_relation.pguid = " & seldenix.common.utils.SqlEncodeUnicode(pGuid) & " "
        sWhere = sWhere & "	and prm_task_relation.parentguid = parent.gguid "
        sWhere = sWhere & "	and prm_task_relation.childguid = child.gguid "
        sWhere = sWhere & "	and child.tasktp<>" & seldenix.common.utils.SqlEncodeUnicode("") & " "
        sWhere = sWhere & "	and (child.state='P' or child.state='N') "
        sWhere = sWhere & "	and (child.testuguid=" & seldenix.common.utils.SqlEncodeUnicode(uGuid) & " or child.testuguid='') "
        sWhere = sWhere & ")"

        sCols = "select tlevel,gguidp,gguid,tasktp,name,state,masteruguid,testuguid,"
        sCols = sCols & "checkuguid,caltype,startdate,finishdate,pduration,pdurationfmt,"
        sCols = sCols & "pstartdate,pduration,pdurationfmt,pfinishdate,"
        sCols = sCols & "progress,iftrace,taskmemo, "
        ' The correlated subqueries count works attached to any child of this task through
        ' prm_task_relation. wkCounts counts works in state 'Y', and unwkCounts counts every other
        ' state.
        sCols = sCols & "(select count(prm_works.gguid) from prm_works join prm_task_relation on prm_works.tguid=prm_task_relation.childguid where prm_task.gguid=prm_task_relation.parentguid and prm_works.state='Y') wkCounts,"
        sCols = sCols & "(select count(prm_works.gguid) from prm_works join prm_task_relation on prm_works.tguid=prm_task_relation.childguid where prm_task.gguid=prm_task_relation.parentguid and prm_works.state<>'Y') unwkCounts,vguid "
        sCols = sCols & "from prm_task " & sWhere & sOrderBy
        Dim unfinishCountUnused
        Dim tracemsg = ""
        ' A non-zero result from OpenDbRst means the query failed. The localized error is written
        ' and the response is ended, so the loop never runs on an unopened recordset.
        If OpenDbRst(tracemsg, sCols, rs, False) <> 0 Then
            HttpContext.Current.Response.Write(getRes("pub_res", "gsDataBaseError", sdeflang))
            HttpContext.Current.Response.End()
        End If
        Dim caltype, tmpAvguid, ProjVname
        Do While Not rs.eof
            ' Appending an empty string turns null column values into empty strings, so the later
            ' comparisons against "" work on null fields.
            tmpTlevel = rs("tlevel").value & ""
            tmpGuid = rs("gguid").value & ""
            tmpGguidp = rs("gguidp").value & ""
            tmpTaskTp = rs("tasktp").value & ""
            tmpName = rs("name").value & ""
            tmpAvguid = rs("vguid").value & ""
            tmpTaskState = rs("state").value & ""
            tmpMasterUguid = rs("masteruguid").value & ""
            tmpTestUguid = rs("testuguid").value & ""
            tmpGcheckUguid = rs("checkuguid").value & ""
            tmpTaskCaltype = rs("caltype").value & ""
            tmpStartDate = rs("startdate").value & ""
            tmpFinishDate = rs("finishdate").value & ""

            tmppduration = rs("pduration").value & ""
            tmppdurationfmt = rs("pdurationfmt").value & ""
            tmpProgress = rs("progress").value & ""
            tmpIfTrace = rs("iftrace").value & ""
            tmpTaskMemo = rs("taskmemo").value & ""

            finishCount = rs("wkCounts").value & ""
            ' Prefixing "0" makes an empty count parse as 0 and leaves real numbers unchanged. For
            ' example, "" becomes "0" (value 0), and "12" becomes "012" (value 12).
            finishCount = CLng("0" & finishCount)
            unfinishCount = rs("unwkCounts").value & ""
            finishCount = CLng("0" & finishCount)
            counts = finishCount + unfinishCount

            tmpTaskTpCode = tmpTaskTp
            starttime = FmtTime2(tmpStartDate)
            endtime = FmtTime2(tmpFinishDate)

            ' Only the date part of now is used, so the planned progress for a day does not depend
            ' on the time of the request.
            currDate = Date.Now.Date
            tmpExeUName = HtmlEncode(getUserValue(tmpTestUguid, "uname"))
            ' When no tester is set, or the tester has no name, the cell shows the localized label
            ' for all project members.
            If Trim(tmpExeUName) = "" Then
                tmpExeUName = getRes("mytask_res", "ptAllProjPerson", sdeflang)
            End If
            tmpcheckName = HtmlEncode(getUserValue(tmpGcheckUguid, "uname"))

            tmpWorkPerson = tmpMasterUguid
            tmpUname = getUserValue(tmpWorkPerson, "uname")


            If tmpcheckName = "" Then
                tmpcheckName = " &nbsp;"
            End If

            caltype = tmpTaskCaltype
            ' Until the second assignment below, tmpTaskStateName holds the planned progress
            ' fraction. If either date is missing, that fraction is 0. Otherwise
            ' getScheduleProcess computes it from the calendar type, the two dates and today.
            If tmpStartDate = "" Or tmpFinishDate = "" Then
                tmpTaskStateName = 0
            Else
                tmpTaskStateName = getScheduleProcess(caltype, CDate(tmpStartDate), CDate(tmpFinishDate), currDate)
            End If

            ' The stored progress is scaled by 10000. For example, 5000 becomes 0.5, which
            ' FmtPercent shows as a percentage alongside the planned fraction.
            shijiProcress = CDbl(tmpProgress / 10000)
            tmppercent = FmtPercent(tmpTaskStateName)
            sjitepTd = FmtPercent(shijiProcress)

            tmpStockName = "Style="""
            ' The colour is chosen in this order. Untracked tasks are black. Tracked, typed tasks
            ' in state P are red if actual progress is below planned (for example 0.3 < 0.5), and
            ' blue otherwise. Tasks in state X or Y are grey, and anything else is black.
            If tmpIfTrace <> "Y" Then      '====跟踪=================================                 
                tmpStockName = tmpStockName & "color:black;"
            ElseIf shijiProcress < tmpTaskStateName And Trim(tmpTaskTp) <> "" And tmpTaskState = "P" And tmpIfTrace = "Y" Then
                tmpStockName = tmpStockName & "color:red;"
            ElseIf Trim(tmpTaskTp) <> "" And tmpTaskState = "P" Then
                tmpStockName = tmpStockName & "color:blue;"
            ElseIf tmpTaskState = "X" Or tmpTaskState = "Y" Then           ' 19100 ====================================里程碑结束的变灰
                tmpStockName = tmpStockName & "color:gray;"
            Else
                tmpStockName = tmpStockName & "color:black;"
            End If

            ' Tasks without a type are directory tasks, and they are also shown in bold.
            If Trim(tmpTaskTp) = "" Then
                tmpStockName = tmpStockName & "font-weight:bold"
            End If

            tmpStockName = tmpStockName & """"

            tmplft = mPTaskLeftPrefix(tmpTlevel, tmpTaskTp, tmpTaskState, sdeflang) '文字字样 19045 ====小里程碑
            ' From here on, tmpTaskStateName holds the localized state label instead of the
            ' planned fraction. The percentage for the title tooltips was already captured in
            ' tmppercent.
            tmpTaskStateName = getCollInfo("pTASKSTATE", tmpTaskState, sdeflang)

            If tmpTaskTp = "" Then                                        ' 19049
                tmpTaskTpName = getRes("pub_res", "ptDirTask", sdeflang)
                tmplft = tmplft & "[" & tmpTaskStateName & "]"           ' 19046                
            Else
                tmpTaskTpName = getCollInfo("pTASKTP", tmpTaskTp, sdeflang)
            End If
            tmpMemo = tmpTaskMemo       ' 19053
            If showTp = 0 Then
                ' Odd row indexes get the band colour. For example, i = 1 gives a shaded row and i
                ' = 2 a plain one. The ids td0, td1, … let the hover scripts find each row.
                If i Mod 2 Then
                    x = x & "<tr " & tmpStockName & " bgcolor=" & bgcol & " id=td" & i & ">" & Chr(13) & Chr(10)
                Else
                    x = x & "<tr " & tmpStockName & " id=td" & i & ">" & Chr(13) & Chr(10)
                End If
            Else
                If (i Mod 2) Then
                    x = x & "<tr " & tmpStockName & " bgcolor=" & bgcol & " id=td" & i & " OnMouseOver=" & Chr(34) & "Hightlight_bg('td" & i & "')" & Chr(34) & " OnMouseOut=" & Chr(34) & "Restore_bg('td" & i & "','td1')" & Chr(34) & ">" & Chr(13) & Chr(10)
                Else
                    x = x & "<tr " & tmpStockName & " id=td" & i & " OnMouseOver=" & Chr(34) & "Hightlight_bg('td" & i & "')" & Chr(34) & " OnMouseOut=" & Chr(34) & "Restore_bg('td" & i & "','')" & Chr(34) & ">" & Chr(13) & Chr(10)
                End If
            End If
            If showTp = 0 Then          '  showStyle       
                ' In this mode the name links to plan_detail_frame.aspx under the root returned by
                ' GetRootHttp2, passing the project and task ids. The link opens in the top frame,
                ' and its state prefix comes from OutputMailTaskState.
                x = x & "	<td nowrap align=""left"" title=""" & HtmlEncode(tmpMemo) & """>" & Chr(13) & Chr(10)
                x = x & "		" & OutputMailTaskState(tmpTlevel, tmpTaskTp, tmpTaskState, sdeflang) & "<a " & tmpStockName & " href=""" & _
                     GetRootHttp2(uGuid) & "pprm/plan_detail_frame.aspx?lastpcd=" & pGuid & "&tiid=" & tmpGuid & """ target=_top>" & HtmlEncode(GetBrief(tmpName, 50)) & "</a></td>" & Chr(13) & Chr(10)



            Else
                x = x & "	<td nowrap align=""left"" title=""" & HtmlEncode(tmpMemo) & """>" & Chr(13) & Chr(10)
                x = x & "		" & tmplft
                ' When CanMDataInput allows it, a context-menu handler is added to the link. It
                ' passes different numeric and yes/no arguments for directory tasks and for typed
                ' tasks.
                If CanMDataInput() Then
                    If tmpTaskTp = "" Then          '列表显示  19029
                        ' iTDcount + 1 gives the script a 1-based row number. It matches i + 1,
                        ' because both counters advance once per row.
                        x = x & "	<a " & tmpStockName & " href=""javascript:showdetailplan(" & iTDcount + 1 & ", '" & tmpGuid & "',0);"" alt=" & getRes("plan_res", "ptMsgViewDetail", sdeflang) & " onContextMenu=""goContext('" & tmpGuid & "'," & iTDcount + 1 & ",186,'yes');return false;"">" & Chr(13) & Chr(10)
                    Else
                        x = x & "	<a " & tmpStockName & " href=""javascript:showdetailplan(" & iTDcount + 1 & ", '" & tmpGuid & "',0);"" alt=" & getRes("plan_res", "ptMsgViewDetail", sdeflang) & " onContextMenu=""goContext('" & tmpGuid & "'," & iTDcount + 1 & ",166,'no');return false;"">" & Chr(13) & Chr(10)
                    End If
                Else
                    x = x & "	<a " & tmpStockName & " href=""javascript:showdetailplan(" & iTDcount + 1 & ", '" & tmpGuid & "',0);"" alt=" & getRes("plan_res", "ptMsgViewDetail", sdeflang) & " >" & Chr(13) & Chr(10)
                End If

                x = x & HtmlEncode(GetBrief(tmpName, 50)) & "</a></td>" & Chr(13) & Chr(10)
            End If


            ' A missing version id or an empty lookup result both fall back to &nbsp;.
            If tmpAvguid & "" = "" Then
                ProjVname = "&nbsp;"
            Else
                ProjVname = HtmlEncode(getProjVerValue(pGuid, tmpAvguid, "pvname"))
            End If
            If ProjVname & "" = "" Then
                ProjVname = "&nbsp;"
            End If
            x = x & "	<td nowrap align=""center"">" & ProjVname & "</td>" & Chr(13) & Chr(10)

            x = x & "	<td nowrap align=""center"" title=""" & tmpTaskStateName & """>" & tmpTaskTpName & "</td>" & Chr(13) & Chr(10)
            ' The check compares the type name with the directory label. Directory rows show only
            ' planned progress in their date tooltips, while typed rows show actual and planned
            ' progress.
            If tmpTaskTpName = getRes("pub_res", "ptDirTask", sdeflang) Then

                x = x & "	<td nowrap align=""center"" title=""" & getRes("mytask_res", "ptPlanprogress", sdeflang) & ":" & tmppercent & """>" & starttime & "</td>" & Chr(13) & Chr(10)
                x = x & "	<td nowrap align=""center"" title=""" & getRes("mytask_res", "ptPlanprogress", sdeflang) & ":" & tmppercent & """>" & endtime & "</td>" & Chr(13) & Chr(10)

            Else
                x = x & "	<td nowrap align=""center"" title=""" & getRes("mytask_res", "ptActualProgrss", sdeflang) & ":" & sjitepTd & " / " & getRes("mytask_res", "ptPlanprogress", sdeflang) & ":" & tmppercent & """>" & starttime & "</td>" & Chr(13) & Chr(10)
                x = x & "	<td nowrap align=""center"" title=""" & getRes("mytask_res", "ptActualProgrss", sdeflang) & ":" & sjitepTd & " / " & getRes("mytask_res", "ptPlanprogress", sdeflang) & ":" & tmppercent & """>" & endtime & "</td>" & Chr(13) & Chr(10)
            End If

            x = x & "	<td nowrap align=""center"" >" & tmpExeUName & "</td>" & Chr(13) & Chr(10)
            x = x & "	<td nowrap align=""center"" >" & tmpcheckName & "</td>" & Chr(13) & Chr(10)
            x = x & "	<td nowrap align=""center"" >" & counts & "</td>" & Chr(13) & Chr(10)
            ' A non-zero unfinished count is shown in bold so outstanding work stands out.
            If unfinishCount > 0 Then
                x = x & "	<td nowrap align=""center"" ><b>" & unfinishCount & "</b></td>" & Chr(13) & Chr(10)
            Else
                x = x & "	<td nowrap align=""center"" >" & unfinishCount & "</td>" & Chr(13) & Chr(10)
            End If

            x = x & "	<td nowrap align=""center"" >" & finishCount & "</td>" & Chr(13) & Chr(10)

            x = x & "</tr>" & Chr(13) & Chr(10)
            If showTp <> 0 Then
                HttpContext.Current.Response.Write(x)
                x = ""
            End If
            i = i + 1
            ' Only typed tasks are counted in gCountTR. Every row's gguid goes into
            ' sGuidListString, and a comma is inserted only between entries.
            If tmpTaskTpCode <> "" Then
                gCountTR = gCountTR + 1
            End If
            If sGuidListString <> "" Then
                sGuidListString = sGuidListString & ","
            End If

            sGuidListString = sGuidListString & tmpGuid
            iTDcount = iTDcount + 1
            rs.MoveNext()
        Loop
        ' When no rows were found, a single red message row spanning the table replaces the data
        ' rows.
        If i = 0 Then
            x = x & "<tr height=30 valign=center><td colspan = 9><div align=center >" & Chr(13) & Chr(10)
            x = x & "	<font color=red>" & Chr(13) & Chr(10)
            x = x & "		" & getRes("pub_res", "ptMsgNoResult", sdeflang) & "" & Chr(13) & Chr(10)
            x = x & "	</font>" & Chr(13) & Chr(10)
            x = x & "</div></td></tr>" & Chr(13) & Chr(10)
        End If
        x = x & "</table>" & Chr(13) & Chr(10)
        getProjMyTaskList = x
    End Function

End Class
