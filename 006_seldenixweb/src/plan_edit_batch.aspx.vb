Option Explicit On
Imports seldenix.common
''' <summary>
''' Web page for editing many tasks of the current project at once. Page_Load resolves the project,
''' checks permissions, handles a single delete and saves a posted batch of edits.
''' getPTaskListTreeHtml writes the editable table rows whose form fields that batch save reads
''' back. DeleteTask removes one task only when nothing else depends on it.
''' </summary>
Public Class plan_edit_batch
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Runs before Page_Load and only calls the empty designer InitializeComponent.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region


    ''' <summary>
    ''' Steps run in a fixed order: login check, read filters, resolve the project, check the
    ''' task_tadmin permission, then handle a delete request, then handle a submitted batch. The
    ''' permission check must come after the project is resolved, since it is made against mPguid.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()
        ' Loose Object locals: i, j, m and n are used as loop counters, split arrays and the
        ' history result, and mrst only ever holds SQL text.
        Dim i, j, m, n, mrst As Object
        Dim spandate, taskoverload As Object
        ' The localized hour label is kept in a field so the duration cells rendered later can
        ' show it in their titles.
        msHOUR = utils.getRes("pdaily_res", "msHOUR")
        utils.WriteLog2("TASK", utils.getRes("menu_res", "plan_list"), 1, "")
        ' Query string wins over the posted form, so a filter in the URL survives a postback that
        ' also posts taskstate. Each character of the value is treated as one state code by
        ' getPTaskListTreeHtml.
        mstaskstates = Request.QueryString("states") & ""
        If mstaskstates = "" Then
            mstaskstates = Request.Form("taskstate") & ""
        End If
        '20101123 Update-begin
        sSelectedVGuid = Request.QueryString("sltVguid") & ""
        If sSelectedVGuid = "" Then
            ' The selected version filter comes from the query string first and falls back to the
            ' posted value. Empty means no version filter.
            sSelectedVGuid = Request.Form("sltVguid") & ""
        End If
        '20101216 Update-begin
        sParentTaskGuid = Request.QueryString("sltTGuid") & ""
        If sParentTaskGuid = "" Then
            ' The value "all" turns off the parent-task filter in getPTaskListTreeHtml. An empty
            ' value still filters, on an empty parent guid.
            sParentTaskGuid = Request.Form("sltTGuid") & ""
        End If
        '20101216 Update-end
        '20101123 Update-end
        sUguid = Request.QueryString("uguid")
        If sUguid = "" Then
            ' With no uguid in the query string the logged-in user's gguid is used.
            sUguid = utils.getLoginInfo("gguid")
        End If
        '20101102 Add-begin 当工程改变时，工程下的版本选择信息cookies应有所作用
        If Request.Form("projectchanged") & "" = "Y" Then
            ' A posted project switch clears the normal session before the last project is read,
            ' so version choices kept for the old project do not carry over.
            utils.ClearNormalSession()
        End If
        '20101102 Add-end
        mPguid = utils.getLastPCd
        ' setLastPCd reports whether the project could be selected. If mPguid is non-empty and
        ' that fails, the last project is read and set a second time before the permission check
        ' uses it.
        bSelected = utils.setLastPCd(mPguid)
        If mPguid <> "" And Not bSelected Then
            mPguid = utils.getLastPCd
            utils.setLastPCd(mPguid)
        End If
        ' Stops the page for users without the task_tadmin right on the resolved project. It runs
        ' before both the delete and the batch save.
        utils.NoPermEnd(mPguid, "task_tadmin")
        ' A delete request is handled before any posted batch. An empty result from DeleteTask
        ' means success, and any other text is the reason it refused, kept in sMsg.
        If Request.QueryString("act") = "del" Then
            sMsg = Me.DeleteTask(mPguid, Request.QueryString("tiid"))
            If sMsg = "" Then
                msMsg = utils.getRes("pub_res", "ptMsgDelSuccess")
            End If
        End If
#Region " 如果是提交数据，先判断是否有修改，再更新 "

        Dim t1, t2, t3, t4, t5, t6, t7, t8, t9, t10, t11, tWbsguid, tRelationguid As Object
        Dim dtmp_worktime, tmplevel As Object
        Dim ix As Object
        Dim jMsHOUR As Object
        If UCase(Request.Form("issubmit") & "") = "Y" Then
            ' ix counts rows actually written across both the directory loop and the task loop.
            ' The final message reports this combined total.
            ix = 0
            '右边目录页面更新数据
            t1 = Split(Request.Form("DIR_gguid") & "", ",")
            ' Directory rows post six parallel DIR_ lists, one value per row in table order. A
            ' row's values are matched only by position, so every list must keep the same count
            ' and order. Element 0 of each split array is not processed.
            t2 = Split(Request.Form("DIR_task_name") & "", ",")
            t8 = Split(Request.Form("DIR_version") & "", ",")
            t3 = Split(Request.Form("DIR_taskphase") & "", ",")
            t4 = Split(Request.Form("DIR_state") & "", ",")
            t9 = Split(Request.Form("DIR_testuguid") & "", ",")
            ' When a DIR_ field was not posted, Split of an empty string gives one element, UBound
            ' is 0 and the loop body never runs.
            For i = 1 To UBound(t1)
                If t1(i) & "" <> "" Then
                    '20101206 add 解决单引号存在数据库导入时出现的一些问题
                    t2(i) = Replace(t2(i), "anihcfocilbuperselpoep", ",")
                    ' Builds a count query that matches the stored row on every editable field. A
                    ' count of zero means at least one posted value differs from the database, so
                    ' only changed rows are written.
                    mrst = "select count(*) from prm_task where gguid=" _
                                    & utils.SqlEncode(t1(i)) & " and name=" & utils.SqlEncodeUnicode(t2(i)) _
                                    & " and vguid=" & utils.SqlEncode(t8(i)) _
                                    & " and taskphase=" & utils.SqlEncodeUnicode(t3(i)) _
                                    & " and state=" & utils.SqlEncode(t4(i)) _
                                    & " and testuguid=" & utils.SqlEncode(t9(i))
                    ' tWbsguid and tRelationguid serve only as the first argument of the db calls
                    ' and are reset to empty before each call.
                    tWbsguid = ""
                    ' Ownership check: a gguid that does not belong to the current project is
                    ' skipped without a message.
                    If db.getSQLCount2(tWbsguid, "select count(*) from prm_task where gguid=" _
                                    & utils.SqlEncode(t1(i)) & " and pguid=" & utils.SqlEncode(mPguid)) > 0 Then
                        tRelationguid = ""
                        If db.getSQLCount2(tRelationguid, mrst) = 0 Then
                            ' Writes back only the fields the directory row can edit. Dates,
                            ' progress and work time of directory tasks are not touched here.
                            mrst = "update prm_task set name=" & utils.SqlEncodeUnicode(t2(i)) & ",vguid=" & utils.SqlEncode(t8(i)) _
                                    & ",taskphase=" & utils.SqlEncodeUnicode(t3(i)) & ",state=" & utils.SqlEncode(t4(i)) _
                                    & ",testuguid=" & utils.SqlEncode(t9(i)) _
                                    & " where gguid=" & utils.SqlEncode(t1(i))
                            tRelationguid = ""
                            db.ExecuteSQL(tRelationguid, mrst)
                            ix = ix + 1
                        End If
                    End If
                End If
            Next
            '左边列表更新数据
            j = Split(Request.Form("gguid") & "", ",")
            ' Ordinary task rows post their own parallel lists under unprefixed names, again
            ' matched by position. txtdtbegin and txtdtend come from the date pickers written for
            ' each row.
            t2 = Split(Request.Form("task_name") & "", ",")
            t9 = Split(Request.Form("version") & "", ",")
            t3 = Split(Request.Form("taskphase") & "", ",")
            t4 = Split(Request.Form("tasktype") & "", ",")
            t10 = Split(Request.Form("txtdtbegin") & "", ",")
            t11 = Split(Request.Form("txtdtend") & "", ",")
            t5 = Split(Request.Form("progress") & "", ",")
            t6 = Split(Request.Form("pduration") & "", ",")
            ' old_worktime is the value the page rendered and new_worktime is what the user left
            ' in the box. Comparing the two decides whether work time is saved.
            dtmp_worktime = Split(Request.Form("old_worktime") & "", ",")
            tmplevel = Split(Request.Form("new_worktime") & "", ",")
            t7 = Split(Request.Form("state") & "", ",")
            t8 = Split(Request.Form("testuguid") & "", ",")
            ' Unlike the directory loop, the scaling and the compare query are built before the
            ' empty-gguid check, but nothing is written for an empty gguid.
            For m = 1 To UBound(j)
                '20101206 add 解决单引号存在数据库导入时出现的一些问题
                t2(m) = Replace(t2(m), "anihcfocilbuperselpoep", ",")
                ' An emptied or non-numeric progress, duration or work time box counts as 0.
                t5(m) = Val(t5(m))
                t6(m) = Val(t6(m))
                tmplevel(m) = Val(tmplevel(m))
                ' Stored values are scaled integers: progress times 100 and duration and work time
                ' times 60. For example, a progress box of 45.5 compares against 4550, and a
                ' duration of 2.5 compares against 150.
                mrst = "select count(*) from prm_task where gguid=" _
                                    & utils.SqlEncode(j(m)) & " and name=" & utils.SqlEncodeUnicode(t2(m)) _
                                    & " and vguid=" & utils.SqlEncode(t9(m)) _
                                    & " and taskphase=" & utils.SqlEncodeUnicode(t3(m)) _
                                    & " and tasktp=" & utils.SqlEncodeUnicode(t4(m)) _
                                    & " and pstartdate=" & utils.SDateTimeEnc(t10(m)) _
                                    & " and pfinishdate=" & utils.SDateTimeEnc(t11(m)) _
                                    & " and progress=" & CLng(t5(m) * 100) _
                                    & " and pduration=" & CLng(t6(m) * 60) _
                                    & " and state=" & utils.SqlEncode(t7(m)) _
                                    & " and testuguid=" & utils.SqlEncode(t8(m)) _
                                    & " and worktime=" & CLng(tmplevel(m) * 60)
                ' A row without a gguid is not saved.
                If j(m) & "" <> "" Then
                    tRelationguid = ""
                    ' Same project-ownership check as the directory loop, made before any history
                    ' is written.
                    If db.getSQLCount2(tRelationguid, "select count(*) from prm_task where gguid=" _
                                 & utils.SqlEncode(j(m)) & " and pguid=" & utils.SqlEncode(mPguid)) > 0 Then
                        tWbsguid = ""
                        If db.getSQLCount2(tWbsguid, mrst) = 0 Then
                            ' Uses the scaled duration and the two posted dates. taskoverload goes
                            ' into ptaskoverload, and spandate, which has no earlier value in this
                            ' method, is later written to pspandate and the history.
                            taskoverload = utils.CalculateAverageWorkTime(t6(m) * 60, t10(m), t11(m), "", spandate)
                            ' Compares as strings: the raw posted old value against the
                            ' Val-converted new value. Any text difference counts as an edited
                            ' work time.
                            If dtmp_worktime(m) & "" <> tmplevel(m) & "" Then
                                ' Holds the SQL fragment that also sets worktime and worktime2 to
                                ' the new value. It is appended to the update below.
                                jMsHOUR = ",worktime=" & CLng(tmplevel(m) * 60) & ",worktime2=" & CLng(tmplevel(m) * 60)
                                n = objTask.AddTaskHistory(mPguid, j(m), "PLANEDIT" _
                                , t8(m), CLng(t6(m) * 60) _
                                , t10(m) _
                                , t11(m) _
                                , spandate _
                                , CLng(t5(m) * 100) _
                                , t7(m) _
                                , CLng(tmplevel(m) * 60) _
                                , CLng(tmplevel(m) * 60) _
                                , "", "")
                            Else
                                ' Work time unchanged: the update gets no work-time columns and
                                ' the history call receives "old" in both work-time slots instead
                                ' of numbers.
                                jMsHOUR = ""
                                n = objTask.AddTaskHistory(mPguid, j(m), "PLANEDIT" _
                                , t8(m), CLng(t6(m) * 60) _
                                , t10(m) _
                                , t11(m) _
                                , spandate _
                                , CLng(t5(m) * 100) _
                                , t7(m) _
                                , "old", "old", "", "")
                            End If
                            ' The posted dates are written to both the actual and the planned
                            ' start and finish columns. The duration is stored with pdurationfmt
                            ' fixed to 1, the same format the list reads back and converts for
                            ' display.
                            mrst = "update prm_task set tasktp =" & utils.SqlEncodeUnicode(t4(m)) _
                            & ",taskphase =" & utils.SqlEncodeUnicode(t3(m)) _
                            & ",name =" & utils.SqlEncodeUnicode(t2(m)) _
                            & ",vguid=" & utils.SqlEncode(t9(m)) _
                            & ",testuguid=" & utils.SqlEncode(t8(m)) _
                            & ",startdate=" & utils.SDateTimeEnc(t10(m)) _
                            & ",finishdate=" & utils.SDateTimeEnc(t11(m)) _
                            & ",pstartdate=" & utils.SDateTimeEnc(t10(m)) _
                            & ",pfinishdate=" & utils.SDateTimeEnc(t11(m)) _
                            & ",state=" & utils.SqlEncode(t7(m)) _
                            & ",progress=" & CLng(t5(m) * 100) _
                            & ",mtime=" & utils.SDateTimeEnc(utils.GetNowTime) _
                            & ",pduration=" & CLng(t6(m) * 60) & ",pdurationfmt=1,pspandate=" & spandate _
                            & ",ptaskoverload=" & taskoverload _
                            & jMsHOUR & " where gguid=" & utils.SqlEncode(j(m)) & ""
                            tRelationguid = ""
                            db.ExecuteSQL(tRelationguid, mrst)
                            '20101102 SR-20101101004 add 任务修改之后重新设置工程任务的父任务工期偏载的值 
                            objTask.DeleteRelationAndInsertSelf(mPguid, j(m))
                            ' After the row is saved, its relation rows are rebuilt and then the
                            ' parent's schedule is recalculated with the new dates. The parent
                            ' guid is read from the task itself after the update.
                            objTask.updateParentSchedule(mPguid, utils.getProjTaskValue(mPguid, j(m), "gguidp"), t10(m), t11(m), j(m))
                            '20101102 SR-20101101004 end
                            utils.WriteLog2("TASK", utils.getRes("plan_res", "ptLOG_TEDIT"), 3, j(m))
                            '如果修改了标准工时，通知已关联执行人  '20090622
                            If n = "WORKTIME" Or n = "WORKUGUID" Or n = "STATE" Then objTask.SendPlanMsg(mPguid, j(m), utils.getLoginInfo("gguid"), False)
                            ' Only changed rows reach this point. Before the counter, the result n
                            ' of AddTaskHistory decides whether assigned users are messaged: that
                            ' happens only when it reports WORKTIME, WORKUGUID or STATE.
                            ix = ix + 1
                        End If
                    End If
                End If
                ' Rewritten on every task-row iteration, so after the loop it holds the running
                ' total including directory updates. When there are no task rows the message is
                ' never set.
                msMsg = utils.SFormat1(utils.getRes("plan_res", "TotalUpdateTask"), ix)
            Next
        End If

#End Region

    End Sub


    ''' <summary>
    ''' Writes the table rows straight to the response and returns no value. The field names emitted
    ''' here are the ones Page_Load reads back on submit. Without the task_tbrow right nothing is
    ''' listed and only the empty-result row is written.
    ''' </summary>
    Public Function getPTaskListTreeHtml(ByVal pguid As Object) As Object
        Dim rst, i, sCriteria, sSort, sSQL, itotal As Object
        Dim parguid, pname, ptasktp As Object
        Dim pstartdate, pfinishdate, pprogress, ptlevel, pdoccnt As Object
        Dim sdurationTemp, strpduration, strpdurationfmt As Object
        Dim iCnt As Integer = 0
        If utils.getPerm(mPguid, "task_tbrow") Then
            sCriteria = ""
            ' Selects tasks of the project that appear as a parent in prm_task_relation of some
            ' child task that passes the version, parent and state filters. So the rows listed are
            ' parents of matching tasks, not the matching children themselves.
            sCriteria = sCriteria & "where pguid='" & Replace(pguid & "", "'", "''") & "' and gguid in "
            sCriteria = sCriteria & "(select prm_task_relation.parentguid from prm_task as parent,prm_task as child,prm_task_relation "
            sCriteria = sCriteria & "	where prm_task_relation.pguid = '" & Replace(pguid & "", "'", "''") & "' "
            sCriteria = sCriteria & "	and prm_task_relation.parentguid = parent.gguid "
            sCriteria = sCriteria & "	and prm_task_relation.childguid = child.gguid "
            '20101123 Update-begin
            If sSelectedVGuid <> "" Then
                ' The version filter applies to the child side of the relation.
                sCriteria = sCriteria & " and child.vguid=" & utils.SqlEncode(sSelectedVGuid)
            End If
            '20101123 Update-end
            '20101216 Update-begin 未选择全部任务才有父子关系过滤
            If sParentTaskGuid & "" <> "all" Then
                ' Skipped only for the literal "all". Any other value, including empty, restricts
                ' children to that parent guid.
                sCriteria = sCriteria & " and child.gguidp=" & utils.SqlEncode(sParentTaskGuid)
            End If
            '20101216 Update-end
            If mstaskstates <> "" Then
                itotal = ""
                ' Each character is one state code joined with OR. For example, "PX" gives " and
                ' (child.state='P' or child.state='X' )". With no states, itotal stays unassigned
                ' and concatenates as nothing.
                For i = 1 To Len(mstaskstates)
                    If itotal = "" Then
                        itotal = itotal & " and (child.state='" & Replace(Mid(mstaskstates, i, 1), "'", "''") & "' "
                    Else
                        itotal = itotal & " or child.state='" & Replace(Mid(mstaskstates, i, 1), "'", "''") & "' "
                    End If
                Next
                itotal = itotal & ")"
            End If
            sCriteria = sCriteria & itotal
            sCriteria = sCriteria & ")"
            ' Rows come out in stored sortid order, which is also the order the posted arrays
            ' follow.
            sSort = " order by sortid "
            sSQL = "select tlevel,gguid,tasktp,name,vguid,state,masteruguid,testuguid,"
            sSQL = sSQL & "checkuguid,caltype,startdate,finishdate,pduration,pdurationfmt,"
            sSQL = sSQL & "pstartdate,pduration,pdurationfmt,pfinishdate,"
            sSQL = sSQL & "progress,iftrace,taskmemo,sortid,taskphase,worktime "
            sSQL = sSQL & "from prm_task " & sCriteria & sSort
            ' On a query failure the page writes a database error text and ends the response at
            ' once.
            If db.OpenDbRst("", sSQL, rst, False) <> 0 Then
                Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
                Response.End()
            End If
            ' itotal is reused here as the count of version entries collected.
            itotal = 0
            '20070122 开始获取所有材料任务列表的 版本信息
            pdoccnt = utils.getPVerList(pguid)
            ' For each version that comes back as an array, GetWarningAndError fills dates and
            ' other values by reference. Five of them are packed into arrVersion: the guid, start,
            ' parguid, ptasktp and finish.
            If IsArray(pdoccnt) Then
                For Each ptlevel In pdoccnt
                    If IsArray(ptlevel) Then
                        utils.GetWarningAndError(pguid, "", ptlevel(0), "", pstartdate, pfinishdate, pname, parguid, pprogress, ptasktp)
                        arrVersion(0) = ptlevel(0)
                        arrVersion(1) = pstartdate
                        arrVersion(2) = parguid
                        arrVersion(3) = ptasktp
                        arrVersion(4) = pfinishdate

                        ReDim Preserve arrVersionList(itotal)
                        ' arrVersion is one shared array field that is refilled on each pass.
                        ' Clone gives each list entry its own copy; storing the field itself would
                        ' leave every entry pointing at the last version.
                        arrVersionList(itotal) = arrVersion.Clone
                        itotal = itotal + 1
                    End If
                Next
            End If
            ' One pass per listed task. Each column value is copied into page fields that the rest
            ' of the loop body reads.
            Do While Not rst.eof
                tlevel = rst("tlevel").value & ""
                gguid = rst("gguid").value & ""
                tasktp = rst("tasktp").value & ""
                name = rst("name").value & ""
                vguid = rst("vguid").value & ""
                state = rst("state").value & ""
                masteruguid = rst("masteruguid").value & ""
                testuguid = rst("testuguid").value & ""
                checkuguid = rst("checkuguid").value & ""
                caltype = rst("caltype").value & ""
                startdate = rst("startdate").value & ""
                finishdate = rst("finishdate").value & ""
                pduration = rst("pduration").value & ""
                pdurationfmt = rst("pdurationfmt").value & ""
                progress = rst("progress").value & ""
                iftrace = rst("iftrace").value & ""
                taskmemo = rst("taskmemo").value & ""
                taskphase = rst("taskphase").value & ""
                worktime = rst("worktime").value & ""
                ' Reuses the arrVersion field as the loop variable. For each non-directory task
                ' with a numeric duration, the converted duration is added to element 3 of its
                ' version's entry.
                For Each arrVersion In arrVersionList
                    If IsNumeric(pduration) And IsArray(arrVersion) Then
                        If tasktp <> "" And vguid = arrVersion(0) Then
                            arrVersion(3) = arrVersion(3) + utils.WorkTimeConvert(pduration, 1, 2)
                        End If
                    End If
                Next
                ' Builds a comma-separated list of every rendered gguid in display order.
                If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
                sGuidListString = sGuidListString & gguid

                sstartdate = utils.FmtTime2(startdate)
                sfinishdate = utils.FmtTime2(finishdate)
                snowdate = Date.Now.Date
                stestuname = utils.getUserValue(testuguid, "uname")
                ' A task with no test user, or one without a name, shows the all-project-members
                ' label instead.
                If Trim(stestuname) = "" Then
                    stestuname = utils.getRes("mytask_res", "ptAllProjPerson")
                End If
                scheckuname = utils.getUserValue(checkuguid, "uname")
                sMaster = masteruguid
                If stestuname = "" Then stestuname = " &nbsp;"
                If scheckuname = "" Then scheckuname = " &nbsp;"
                scaltype = caltype
                ' Planned progress for today comes from the calculation type and the task's start
                ' and finish dates.
                lscheduleprocess = utils.getScheduleProcess(scaltype, CDate(startdate), CDate(finishdate), snowdate)
                If Trim(progress & "") = "" Then
                    lprocess = 0
                Else
                    ' Stored progress is percent times 100, so dividing by 10000 gives a fraction.
                    ' For example, 4550 becomes 0.455 and is formatted as a percentage.
                    lprocess = CDbl(progress) / 10000
                End If
                sscheduleprocess = utils.FmtPercent(lscheduleprocess)
                sprocess = utils.FmtPercent(lprocess)
                If Trim(progress & "") <> "" Then
                    ' For the edit box the same stored value is divided by 100, so 4550 shows as
                    ' 45.5, matching the times-100 scaling on save.
                    progress = CDbl(progress) / 100
                End If
                ' Colour rules in order: untraced tasks are black; traced, in-progress ordinary
                ' tasks behind plan are red, otherwise blue; states X and Y are grey; anything
                ' else is black.
                sStyle = "Style="""
                If iftrace <> "Y" Then
                    sStyle = sStyle & "color:black"
                ElseIf lprocess < lscheduleprocess And Trim(tasktp) <> "" And state = "P" And iftrace = "Y" Then
                    sStyle = sStyle & "color:red"	'behind schedule
                ElseIf Trim(tasktp) <> "" And state = "P" Then
                    sStyle = sStyle & "color:blue"	'in progress
                ElseIf state = "X" Or state = "Y" Then
                    sStyle = sStyle & "color:gray"
                Else
                    sStyle = sStyle & "color:black"
                End If

                If Trim(tasktp & "") = "" Then
                    ' Directory tasks, those with an empty tasktp, are shown bold.
                    sStyle = sStyle & ";font-weight:bold"
                End If
                sStyle = sStyle & """"
                ' Odd rows get class td1, and each row's mouse-out restores the class it started
                ' with.
                If iCnt Mod 2 <> 0 Then
                    sOut = sOut & "<tr " & sStyle & " class=""td1"" id=td" & iCnt & " OnMouseOver=""Hightlight_bg('td" & iCnt & "')"" OnMouseOut=""Restore_bg('td" & iCnt & "','td1')"">" & vbNewLine
                Else
                    sOut = sOut & "<tr " & sStyle & " id=td" & iCnt & " OnMouseOver=""Hightlight_bg('td" & iCnt & "')"" OnMouseOut=""Restore_bg('td" & iCnt & "','')"">" & vbNewLine
                End If

                '得到任务图标以及任务前缀
                strTemp = utils.mPTaskLeftPrefix(tlevel, tasktp, state, "")
                ' Looked up once and reused for the directory label and the task-type cell title.
                strstate = utils.getCollInfo("pTASKSTATE", state, "")
                If tasktp = "" Then
                    strtasktp = utils.getRes("pub_res", "ptDirTask")
                    ' Directory rows show their state in brackets after the name, since they have
                    ' no state-bearing task-type select.
                    strTemp = strTemp & "[" & strstate & "]"
                Else
                    strtasktp = utils.getCollInfo("pTASKTP", tasktp, "")
                End If
                strtaskdesc = taskmemo
                sOut = sOut & vbTab & "<td nowrap align=""left"" title=""" & utils.HtmlEncode(strtaskdesc) & """>" & vbNewLine
                ' When CanMDataInput allows it, the link also opens a context menu. The numeric
                ' and yes/no arguments differ between directory and ordinary tasks.
                If utils.CanMDataInput() Then
                    If tasktp = "" Then
                        sOut = sOut & vbTab & "<a " & sStyle & " href=""javascript:showdetailplan(" & iCnt + 1 _
                        & ", '" & gguid & "',0);"" alt=" & utils.getRes("plan_res", "ptMsgViewDetail") _
                        & " onContextMenu=""goContext('" & gguid & "'," & iCnt + 1 & _
                            ",186,'yes');return false;"">" & vbNewLine
                    Else
                        sOut = sOut & vbTab & "<a " & sStyle & " href=""javascript:showdetailplan(" & iCnt + 1 _
                        & ", '" & gguid & "',0);"" alt=" & utils.getRes("plan_res", "ptMsgViewDetail") _
                        & " onContextMenu=""goContext('" & gguid & "'," & iCnt + 1 & _
                            ",166,'no');return false;"">" & vbNewLine
                    End If
                Else
                    sOut = sOut & vbTab & "<a " & sStyle & " href=""javascript:showdetailplan(" & iCnt + 1 _
                        & ", '" & gguid & "',0);"" alt=" & utils.getRes("plan_res", "ptMsgViewDetail") & " >" & vbNewLine
                End If
                sOut = sOut & vbTab & vbTab & strTemp
                sOut = sOut & "</a>"
                If tasktp <> "" Then
                    ' Ordinary rows post gguid, iftrace and the hidden task_name. Page_Load reads
                    ' task_name, not the visible show_task_name box.
                    bHasTask = True
                    sOut = sOut & "<input type=hidden id=gguid name=gguid value=" & """" & gguid & """" _
                   & "><input type=hidden id=iftrace name=iftrace value=" & """" & utils.SInputEnc(iftrace) _
                   & """><input type=hidden id=task_name name=task_name value=" & """" & utils.SInputEnc(name) _
                   & """><input type=text id=show_task_name name=show_task_name style=""width:120px"" value=" & """" & utils.SInputEnc(name) & """"
                Else
                    bHasDirTask = True
                    ' Directory rows post only the DIR_ prefixed fields, keeping the two parallel
                    ' lists apart on submit.
                    sOut = sOut & "<input type=hidden id=DIR_gguid name=DIR_gguid value=" & """" & gguid & """" _
                    & "><input type=hidden id=DIR_task_name name=DIR_task_name value=" & """" & utils.SInputEnc(name) _
                    & """><input type=text id=show_DIR_task_name name=show_DIR_task_name style=""width:120px"" value=" & """" & utils.SInputEnc(name) & """"
                End If
                ' Closes the text input begun in either branch above.
                sOut = sOut & "></label></td>" & vbNewLine

                'version
                If tasktp <> "" Then
                    ' The version select carries the row's current vguid so an untouched row posts
                    ' its stored value back.
                    sOut = sOut & vbTab & "<td nowrap><select id=version name=version>" & utils.getPVerListHtmlOptions(pguid, vguid, "", True) & "</select></td>" & vbNewLine
                Else
                    sOut = sOut & vbTab & "<td nowrap><select id=DIR_version name=DIR_version>" & utils.getPVerListHtmlOptions(pguid, vguid, "", True) & "</select></td>" & vbNewLine
                End If

                'phase
                If tasktp <> "" Then
                    sOut = sOut & vbTab & "<td nowrap><select id=taskphase name=taskphase>" & utils.getCollListHtmlOptions("PROJPHASE", taskphase, "", True) & "</select></td>" & vbNewLine
                Else
                    sOut = sOut & vbTab & "<td nowrap><select id=DIR_taskphase name=DIR_taskphase>" & utils.getCollListHtmlOptions("PROJPHASE", taskphase, "", True) & "</select></td>" & vbNewLine
                End If

                'task_type
                If tasktp <> "" Then
                    sOut = sOut & vbTab & "<td nowrap title=" & """" & strstate & """><select id=tasktype name=tasktype>" & utils.getCollListHtmlOptions("pTASKTP", tasktp, "", True) & "</select></td>" & vbNewLine
                Else
                    sOut = sOut & vbTab & "<td nowrap align=""center"" title=" & """" & strstate & """>" & strtasktp & "</td>" & vbNewLine
                End If

                If tasktp <> "" Then
                    ' Only ordinary tasks get date pickers, whose posted names txtdtbegin and
                    ' txtdtend feed the save loop. Directory tasks show read-only dates.
                    sOut = sOut & vbTab & "<td nowrap align=""center"" title=""" & utils.getRes("plan_res", "ptPlanprogress") & ":" & sscheduleprocess & """><script LANGUAGE=""JAVASCRIPT"">createDatePicker(""txtdtbegin""," & utils.getDateClientString(startdate) & ");</script></td>" & vbNewLine
                    sOut = sOut & vbTab & "<td nowrap align=""center"" title=""" & utils.getRes("plan_res", "ptPlanprogress") & ":" & sscheduleprocess & """><script LANGUAGE=""JAVASCRIPT"">createDatePicker(""txtdtend""," & utils.getDateClientString(finishdate) & ");</script></td>" & vbNewLine
                ElseIf strtasktp = utils.getRes("pub_res", "ptDirTask") Then
                    'dir task
                    sOut = sOut & vbTab & "<td nowrap align=""center"" title=""" & utils.getRes("plan_res", "ptPlanprogress") & ":" & sscheduleprocess & """>" & sstartdate & "</td>" & vbNewLine
                    sOut = sOut & vbTab & "<td nowrap align=""center"" title=""" & utils.getRes("plan_res", "ptPlanprogress") & ":" & sscheduleprocess & """>" & sfinishdate & "</td>" & vbNewLine
                Else
                    '任务计划时间：实际进度：  计划进度：  开始日期
                    '                              任务计划 
                    sOut = sOut & vbTab & "<td nowrap align=""center"" title=""" & utils.getRes("plan_res", "ptActualProgrss") & ":" & sprocess & " / " & utils.getRes("plan_res", "ptPlanprogress") & ":" & sscheduleprocess & """>" & sstartdate & "</td>" & vbNewLine
                    sOut = sOut & vbTab & "<td nowrap align=""center"" title=""" & utils.getRes("plan_res", "ptActualProgrss") & ":" & sprocess & " / " & utils.getRes("plan_res", "ptPlanprogress") & ":" & sscheduleprocess & """>" & sfinishdate & "</td>" & vbNewLine
                End If

                '计划时间
                '20100910 pduration有可能是小时，也有可能是天，取决于pdurationfmt
                '20101203 Update 非研究所项目都可以修改任务的工期
                '20101213 update 工程任务允许修改
                If pduration = "" Then
                    ' An empty duration counts as 0 and an empty format as 1 before conversion.
                    strpduration = 0
                Else
                    strpduration = CLng(pduration)
                End If
                If pdurationfmt = "" Then
                    strpdurationfmt = 1
                Else
                    strpdurationfmt = CLng(pdurationfmt)
                End If
                ' Duration is converted from its stored format to format 2 and rounded to two
                ' decimals. Work time is always treated as format 1 and becomes 0 when the
                ' conversion is not numeric.
                sdurationTemp = utils.WorkTimeConvert(strpduration, strpdurationfmt, 2)
                If IsNumeric(sdurationTemp) Then sdurationTemp = Math.Round(sdurationTemp, 2)
                worktime = utils.WorkTimeConvert(worktime, 1, 2)
                If IsNumeric(worktime) Then
                    worktime = Math.Round(worktime, 2)
                Else
                    worktime = 0
                End If

                If tasktp <> "" Then
                    ' Only ordinary tasks get an editable progress box. Directory rows show the
                    ' value as text.
                    sOut = sOut & vbTab & "<td nowrap align=""center""><input type=text id=progress name=progress value=" & progress & " style=""width:30px"">%</td>" & vbNewLine
                Else
                    sOut = sOut & vbTab & "<td nowrap align=""center"">" & progress & "%</td>" & vbNewLine
                End If
                If tasktp <> "" Then
                    ' Work time above the planned duration is shown in red, otherwise in blue.
                    If CDbl(worktime) > CDbl(sdurationTemp) Then
                        ' With edit_worktime set to Y, new_worktime is an editable box. Otherwise
                        ' it is hidden with the same value as old_worktime, so the save loop never
                        ' sees a work-time change.
                        If UCase(utils.getConfigInfo("edit_worktime") & "") = "Y" Then
                            sOut = sOut & vbTab & "<td nowrap align=""right"" title=""" & utils.getRes("plan_res", "ptPlanDur") & "(" & msHOUR & ")""><font color=red><input type=hidden name=old_worktime id=old_worktime style=""width:35px"" value=""" & utils.SFormatNumber(worktime) & """><input type=text name=new_worktime id=new_worktime style=""width:35px"" value=""" & utils.SFormatNumber(worktime) & """>  / <input type=text name=pduration id=pduration style=""width:35px"" value=""" & utils.SFormatNumber(sdurationTemp) & """></font></td>" & vbNewLine
                        Else
                            sOut = sOut & vbTab & "<td nowrap align=""right"" title=""" & utils.getRes("plan_res", "ptPlanDur") & "(" & msHOUR & ")""><font color=red><input type=hidden name=old_worktime id=old_worktime style=""width:35px"" value=""" & utils.SFormatNumber(worktime) & """><input type=hidden name=new_worktime id=new_worktime style=""width:35px"" value=""" & utils.SFormatNumber(worktime) & """>" & utils.SFormatNumber(worktime) & " / <input type=text name=pduration id=pduration style=""width:35px"" value=""" & utils.SFormatNumber(sdurationTemp) & """></font></td>" & vbNewLine
                        End If
                    Else
                        If UCase(utils.getConfigInfo("edit_worktime") & "") = "Y" Then
                            sOut = sOut & vbTab & "<td nowrap align=""right"" title=""" & utils.getRes("plan_res", "ptPlanDur") & "(" & msHOUR & ")""><font color=blue><input type=hidden name=old_worktime id=old_worktime style=""width:35px"" value=""" & utils.SFormatNumber(worktime) & """><input type=text name=new_worktime id=new_worktime style=""width:35px"" value=""" & utils.SFormatNumber(worktime) & """> / <input type=text name=pduration id=pduration style=""width:35px"" value=""" & utils.SFormatNumber(sdurationTemp) & """></font></td>" & vbNewLine
                        Else
                            sOut = sOut & vbTab & "<td nowrap align=""right"" title=""" & utils.getRes("plan_res", "ptPlanDur") & "(" & msHOUR & ")""><font color=blue><input type=hidden name=old_worktime id=old_worktime style=""width:35px"" value=""" & utils.SFormatNumber(worktime) & """><input type=hidden name=new_worktime id=new_worktime style=""width:35px"" value=""" & utils.SFormatNumber(worktime) & """>" & utils.SFormatNumber(worktime) & " / <input type=text name=pduration id=pduration style=""width:35px"" value=""" & utils.SFormatNumber(sdurationTemp) & """></font></td>" & vbNewLine
                        End If
                    End If
                Else
                    ' Directory rows show work time and duration as plain text and post neither.
                    If CDbl(worktime) > CDbl(sdurationTemp) Then
                        sOut = sOut & vbTab & "<td nowrap align=""right"" title=""" & utils.getRes("plan_res", "ptPlanDur") & "(" & msHOUR & ")""><font color=red>" & utils.SFormatNumber(worktime) & " / " & utils.SFormatNumber(sdurationTemp) & "</font></td>" & vbNewLine
                    Else
                        sOut = sOut & vbTab & "<td nowrap align=""right"" title=""" & utils.getRes("plan_res", "ptPlanDur") & "(" & msHOUR & ")""><font color=blue>" & utils.SFormatNumber(worktime) & " / " & utils.SFormatNumber(sdurationTemp) & "</font></td>" & vbNewLine
                    End If
                End If

                'state
                If tasktp <> "" Then
                    ' Ordinary and directory rows post state under different names so their lists
                    ' stay separate.
                    sOut = sOut & vbTab & "<td nowrap><select id=state name=state>" & utils.getCollListHtmlOptions("pTASKSTATE", state, "", True) & "</select></td>" & vbNewLine
                Else
                    sOut = sOut & vbTab & "<td nowrap><select id=DIR_state name=DIR_state>" & utils.getCollListHtmlOptions("pTASKSTATE", state, "", True) & "</select></td>" & vbNewLine
                End If

                'testuname
                If tasktp <> "" Then
                    ' Lists project members, with the all-project-members label as the blank
                    ' choice.
                    sOut = sOut & vbTab & "<td nowrap><select id=testuguid name=testuguid>" & utils.getPMemListHTMLOptions(mPguid, testuguid, utils.getRes("plan_res", "ptAllProjPerson"), True) & "</select></td>" & vbNewLine
                Else
                    sOut = sOut & vbTab & "<td nowrap><select id=DIR_testuguid name=DIR_testuguid>" & utils.getPMemListHTMLOptions(mPguid, testuguid, utils.getRes("plan_res", "ptAllProjPerson"), True) & "</select></td>" & vbNewLine
                End If

                sOut = sOut & vbTab & "</tr>" & vbNewLine

                iCnt = iCnt + 1
                ' Each row is written as soon as it is built and sOut is cleared, so the page
                ' never holds the whole table at once.
                Response.Write(sOut)
                sOut = ""
                rst.MoveNext()
            Loop
        End If
        ' Also reached when the permission check fails, since no rows were counted.
        If iCnt = 0 Then
            sOut = sOut & "<tr height=30 valign=center><td colspan = 12><div align=center >" & vbNewLine
            sOut = sOut & vbTab & "<font color=red>" & vbNewLine
            sOut = sOut & vbTab & vbTab & utils.getRes("pub_res", "ptMsgNoResult") & vbNewLine
            sOut = sOut & vbTab & "</font>" & vbNewLine
            sOut = sOut & "</div></td></tr>" & vbNewLine
            Response.Write(sOut)
        End If
        rst = Nothing
    End Function


    ''' <summary>
    ''' Returns an empty string after deleting, or a localized reason when it refuses. The checks
    ''' run in order and stop at the first one that fails: the task must exist in the project and
    ''' have no child tasks, no prm_works rows and no daily_taskcontent rows. Its local sMsg hides
    ''' the page field of the same name.
    ''' </summary>
    Public Function DeleteTask(ByVal pguid As Object, ByVal tguid As Object) As Object
        Dim arrStr, sSQL, sMsg, ichildcnt, iTotalWork As Object
        ' A separate TaskPage instance from the page field objTask.
        Dim objTask As New business.TaskPage
        ichildcnt = 0
        sSQL = "select count(*) from prm_task where gguid='" & Replace(tguid & "", "'", "''") & "' and pguid='" & Replace(pguid & "", "'", "''") & "'"
        If db.getSQLCount2("", sSQL) = 0 Then
            ' ichildcnt works as a blocking flag. Once set to 1, the later checks and the delete
            ' are skipped.
            ichildcnt = 1
            sMsg = utils.getRes("pub_res", "ptMsgNoResult")
        End If
        If ichildcnt = 0 Then
            sSQL = "select count(*) from prm_task where gguidp='" & Replace(tguid & "", "'", "''") & "'"
            If db.getSQLCount2("", sSQL) > 0 Then
                ichildcnt = 1
                sMsg = utils.getRes("plan_res", "ptTaskDelAlertTask")
            End If
        End If
        If ichildcnt = 0 Then
            sSQL = "select count(*) from prm_works where tguid='" & Replace(tguid & "", "'", "''") & "'"
            If db.getSQLCount2("", sSQL) > 0 Then
                ichildcnt = 1
                sMsg = utils.getRes("plan_res", "ptTaskDelAlertWork")
            End If
        End If
        If ichildcnt = 0 Then
            sSQL = "select count(gguid) from daily_taskcontent where tguid='" & Replace(tguid & "", "'", "''") & "'"
            iTotalWork = db.getSQLCount2("", sSQL)
            If iTotalWork <> 0 Then
                ichildcnt = 1
                sMsg = utils.getRes("plan_res", "ptTaskDelAlertDaily")
            End If
        End If
        If ichildcnt = 0 Then
            ' Read before the rows are removed, because afterwards the task can no longer be
            ' looked up. Element 1 is later passed to updateParentSchedule2.
            arrStr = utils.getTaskArray(pguid, tguid)
            ' Relations are removed whichever side the task is on, before the task row itself is
            ' deleted.
            sSQL = "delete from prm_task_relation where parentguid='" & Replace(tguid & "", "'", "''") & "' or childguid='" & Replace(tguid & "", "'", "''") & "'"
            db.ExecuteSQL("", sSQL)
            sSQL = "delete from prm_task where gguid='" & Replace(tguid & "", "'", "''") & "' and pguid='" & Replace(pguid & "", "'", "''") & "'"
            db.ExecuteSQL("", sSQL)
            If IsArray(arrStr) Then
                ' Runs only when the array was read, so a schedule update needs that earlier
                ' lookup to have succeeded.
                objTask.updateParentSchedule2(pguid, arrStr(1) & "")
            End If
            utils.WriteLog2("TASK", utils.getRes("plan_res", "ptLOG_TDEL"), 3, tguid)
            ' The empty result is what Page_Load checks for to show the success message.
            DeleteTask = ""
        Else
            DeleteTask = sMsg
        End If
    End Function


    Protected objList As Object = New common.GridPage
    '任务数组
    Protected sVersionList As String = ""
    ''' <summary>
    ''' Starts as an empty array so the For Each in the row loop simply does nothing when the
    ''' project has no versions.
    ''' </summary>
    Protected arrVersionList() As Object = New Object() {}
    ''' <summary>
    ''' Five slots for a version's guid, start date, parguid, ptasktp and finish date. It doubles as
    ''' the loop variable over arrVersionList.
    ''' </summary>
    Protected arrVersion(4) As Object
    ''' <summary>
    ''' Set once any ordinary or directory row has been written, respectively.
    ''' </summary>
    Protected bHasTask As Boolean = False
    Protected bHasDirTask As Boolean = False
    ''' <summary>
    ''' Shared by the save loop for history entries, relation rebuilds, parent schedule updates and
    ''' user messages.
    ''' </summary>
    Protected objTask As New business.TaskPage
    ''' <summary>
    ''' msMsg holds the text shown to the user, while sMsg holds a refusal returned by DeleteTask.
    ''' </summary>
    Protected sVersion, sMsg, msMsg As Object
    Private msHOUR As Object
    '20101123 Add-begin
    Protected sSelectedVGuid As String = ""
    '20101123 Add-end
    '20101216 Add-begin
    Protected sParentTaskGuid As String = ""
    '20101216 Add-end

#Region " 任务字段临时变量 "

    ''' <summary>
    ''' The resolved project guid that every query and permission check on the page uses.
    ''' </summary>
    Protected mPguid, sUguid As Object
    Protected mstaskstates, sGuidListString, bSelected, sOut, strTemp, avalue As Object
    Protected strstate, strtasktp, strtaskdesc As Object
    Protected sstartdate, sfinishdate, snowdate, stestuname, scheckuname, sMaster, scaltype, lscheduleprocess As Object
    Protected lprocess, sscheduleprocess, sprocess, sStyle As Object

    ''' <summary>
    ''' Page-level row variables, overwritten for each row in getPTaskListTreeHtml. They hold only
    ''' the last row's values once the table is written.
    ''' </summary>
    Protected tlevel, gguid, tasktp, name, state, masteruguid, testuguid As Object
    Protected checkuguid, caltype, startdate, finishdate, pduration, pdurationfmt, progress, iftrace As Object
    Protected taskmemo, taskphase, worktime As Object
    Protected vguid As Object

#End Region

End Class
