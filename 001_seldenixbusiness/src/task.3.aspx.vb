Imports System
Imports seldenix.common
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing.Color
Imports System.Drawing

Partial Public Class TaskPage : Inherits System.Web.UI.Page

    ''' <summary>
    ''' Works out where a new child task goes in the project's sortid order and opens a gap there.
    ''' Every task whose sortid is at or after that position moves down by one. The returned
    ''' position is therefore free for the caller's insert, and the shift must happen before that
    ''' insert.
    ''' </summary>
    Public Function getSonSortID(ByVal pguid, ByVal sParentTGuid)
        Dim SQL, nMaxSortid
        Dim sTaskGuid1

        ' With no parent, the child goes after the last task: max(sortid)+1. A result of 0, as
        ' when the project has no tasks yet, becomes position 1.
        If sParentTGuid = "" Then
            sTaskGuid1 = ""
            nMaxSortid = Database.getSQLCount2(sTaskGuid1, "select max(sortid+1) as thesortid from prm_task where pguid='" & Replace(pguid, "'", "''") & "'")
            If nMaxSortid = 0 Then
                nMaxSortid = 1
            End If
        Else
            '1.在同一根节点中
            '2.在当前节点之后
            '3.在当前节点的兄弟节点之前
            '4.小于当前节点父的层次
            SQL = "select min(sortid) from prm_task  where pguid='" & Replace(pguid, "'", "''") & "' and  sortid > (select sortid from prm_task where gguid = '" & Replace(sParentTGuid, "'", "''") & "'and pguid='" & Replace(pguid, "'", "''") & "') and tlevel<(select (tlevel+1) from prm_task where gguid='" & Replace(sParentTGuid, "'", "''") & "' and pguid='" & Replace(pguid, "'", "''") & "')"
            ' The query above finds the first task after the parent whose tlevel is not deeper
            ' than the parent's, which is where the parent's subtree ends. Example: parent at
            ' sortid 5 and tlevel 2, followed by sortid 6 and 7 at tlevel 3 and sortid 8 at tlevel
            ' 2. The result is 8, so the child lands after the parent's last descendant.
            sTaskGuid1 = ""
            nMaxSortid = Database.getSQLCount2(sTaskGuid1, SQL)
            ' A result of 0 means no later task sits at or above the parent's level, so the
            ' subtree runs to the end of the project and the child is appended at max(sortid)+1.
            If nMaxSortid = 0 Then
                SQL = "select max(sortid+1) as thesortid from prm_task  where pguid='" & Replace(pguid, "'", "''") & "'"
                sTaskGuid1 = ""
                nMaxSortid = Database.getSQLCount2(sTaskGuid1, SQL)
                If nMaxSortid = 0 Then
                    nMaxSortid = 1
                End If
            End If
        End If
        ' This opens the slot. In the example, old sortids 8 and beyond become 9 and beyond, so
        ' position 8 is free for the new row.
        SQL = "update prm_task set sortid = sortid +1 where sortid >= " & nMaxSortid & " and pguid='" & Replace(pguid, "'", "''") & "'"
        sTaskGuid1 = ""
        Database.ExecuteSQL(sTaskGuid1, SQL)
        getSonSortID = nMaxSortid
    End Function

    ''' <summary>
    ''' Returns one hidden input per parent task listed in prm_task_relation for the project, in
    ''' sortid order, each holding that task's tasktp. The list can be limited to parents that have
    ''' a child in one of the given states.
    ''' </summary>
    Public Function getHiddenTaskList(ByVal pguid, ByVal staskstates)
        Dim i, j, rst, SQL
        Dim stateinclude

        SQL = ""
        ' The outer condition keeps only rows of prm_task whose gguid is a parentguid in the
        ' relation table for the same project.
        SQL = SQL & "where pguid='" & Replace(pguid, "'", "''") & "' and gguid in "
        SQL = SQL & "(select prm_task_relation.parentguid from prm_task as parent,prm_task as child,prm_task_relation "
        SQL = SQL & "	where prm_task_relation.pguid = '" & Replace(pguid, "'", "''") & "' "
        SQL = SQL & "	and prm_task_relation.parentguid = parent.gguid "
        SQL = SQL & "	and prm_task_relation.childguid = child.gguid "

        ' Each single character of staskstates is one state code. "AB" adds " and (child.state='A'
        ' or child.state='B')". When staskstates is empty, stateinclude is never assigned and
        ' joins in as an empty string, so no state filter applies.
        If staskstates <> "" Then
            stateinclude = ""
            For j = 1 To Len(staskstates)
                If stateinclude = "" Then
                    stateinclude = stateinclude & " and (child.state='" & Replace(Mid(staskstates, j, 1), "'", "''") & "' "
                Else
                    stateinclude = stateinclude & " or child.state='" & Replace(Mid(staskstates, j, 1), "'", "''") & "' "
                End If
            Next
            stateinclude = stateinclude & ")"
        End If

        ' This closing bracket ends the "gguid in (" subquery opened above.
        SQL = SQL & stateinclude & ")"

        'order by
        Dim strOrder
        strOrder = " order by sortid "

        Dim strQuery
        strQuery = "select tasktp "
        strQuery = strQuery & "from prm_task " & SQL & strOrder

        Dim sTmpErrorInfo
        sTmpErrorInfo = ""

        ' If the query fails, a localized database error is written and the response ends, so the
        ' loop below never runs on a missing recordset.
        If Database.OpenDbRst(sTmpErrorInfo, strQuery, rst, False) <> 0 Then
            HttpContext.Current.Response.Write(seldenix.common.utils.getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If


        Dim strtab

        strtab = ""
        ' task0 is always emitted with an empty value. Rows from the query are numbered from task1
        ' upward in sortid order.
        strtab = strtab & "<input type=""hidden"" name=""task0"" id=""task0"" value="""">" & vbCrLf

        i = 1
        Do While Not rst.eof
            strtab = strtab & "<input type=""hidden"" name=""task" & i & """ id=""task" & i & """ value='" & HttpUtility.HtmlEncode(rst("tasktp").Value.ToString) & "'>" & vbCrLf
            i = i + 1
            rst.MoveNext()
        Loop
        getHiddenTaskList = strtab

    End Function

    ''' <summary>
    ''' Inserts a new task as a sibling ("brother") or child of strTaskGuid and returns the new
    ''' task's gguid. Sort position and level come first, and working out the position already
    ''' shifts existing rows. Then history is recorded and the row is inserted. Work time, relations
    ''' and the parent schedule are refreshed only after the row exists.
    ''' </summary>
    Public Function addTask(ByVal strPguid, ByVal strTaskGuid, ByVal strNodetype, ByVal strVguid, ByVal strTaskName, ByVal strTaskphase, ByVal strUguid_ms, ByVal strUguid_wk, ByVal strUguid_cn, ByVal strDur, ByVal strCalType, ByVal strDtbegin, ByVal strDtend, ByVal strTrace, ByVal strMemo, ByVal strTasktp, ByVal strDtbegin_act, ByVal strDtend_act, ByVal strState, ByVal strUguid, ByVal strIniProgress, ByVal strPriority, ByVal strSeverity)
        Dim SQL, sTGuid, sSortID, sTGuidP
        Dim sTlevel, sAveragework
        Dim sTaskGuid1
        Dim sTaskGuid2

        sTGuidP = strTaskGuid
        sSortID = 1
        sTlevel = 1
        sTGuid = ""

        ' An empty progress becomes 0 so CDbl in the insert does not fail.
        If strIniProgress & "" = "" Then
            strIniProgress = 0
        End If

        ' For a sibling, the parent is the reference task's own parent (gguidp) and the position
        ' comes from getBrotherSortID. Otherwise the reference task itself becomes the parent.
        If strNodetype = "brother" Then
            sTGuidP = seldenix.common.utils.getProjTaskValue(strPguid, sTGuidP, "gguidp")
            sSortID = getBrotherSortID(strPguid, strTaskGuid)
        Else
            sSortID = getSonSortID(strPguid, sTGuidP)
        End If
        ' The level is one deeper than the parent's tlevel. If the parent has no tlevel, as for a
        ' top-level task with no parent row, the level is 1.
        If seldenix.common.utils.getProjTaskValue(strPguid, sTGuidP, "tlevel") <> "" Then
            sTlevel = CLng(seldenix.common.utils.getProjTaskValue(strPguid, sTGuidP, "tlevel")) + 1
        Else
            sTlevel = 1
        End If

        sTGuid = seldenix.common.utils.GetGGUID
        ' The duration is passed multiplied by 60. sTaskGuid2 starts unset, and its value after
        ' this call is what goes to AddTaskHistory and into the pspandate column.
        sAveragework = seldenix.common.utils.CalculateAverageWorkTime(strDur * 60, strDtbegin, strDtend, strCalType, sTaskGuid2)
        ' History is written under the new gguid before the task row itself is inserted.
        AddTaskHistory(strPguid, sTGuid, "PLANEDIT", strUguid_wk, strDur * 60, strDtbegin, strDtend, sTaskGuid2, strIniProgress, strState, "old", "old", strMemo, "")


        ' Numbers use InvariantCulture so the decimal separator is a point whatever the server
        ' culture. pduration is sent as an expression like "1.5*60", so the database stores 90.
        ' The actual dates fill startdate and finishdate, and the planned dates fill pstartdate
        ' and pfinishdate. worktime and worktime2 start at 0 and are recomputed right after the
        ' insert.
        SQL = "insert into prm_task(" & _
              "gguid," & _
              "gguidp," & _
              "taskphase," & _
              " tasktp," & _
              "name," & _
              "pguid," & _
              "vguid," & _
              "masteruguid," & _
              "testuguid," & _
              "checkuguid," & _
              "caltype," & _
              " startdate," & _
              " finishdate," & _
              "pstartdate," & _
              "pfinishdate," & _
              "state," & _
              "taskmemo," & _
              "uguid," & _
              " progress," & _
              " sortid," & _
              "btime," & _
              "mtime," & _
              "tlevel," & _
              "pduration," & _
              "pdurationfmt," & _
              "iftrace," & _
              "priority," & _
              "severity," & _
              "pspandate," & _
              "pspandatefmt," & _
              "ptaskoverload," & _
              "worktime," & _
        "worktime2)" & _
              " values (" & _
                     "'" & sTGuid & "'," & _
                     "'" & sTGuidP & "'," & _
                     seldenix.common.utils.SqlEncodeUnicode(strTaskphase) & "," & _
                     seldenix.common.utils.SqlEncodeUnicode(strTasktp) & "," & _
                     seldenix.common.utils.SqlEncodeUnicode(strTaskName) & "," & _
                     "'" & Replace(strPguid, "'", "''") & "'," & _
                     "'" & Replace(strVguid, "'", "''") & "'," & _
                     "'" & Replace(strUguid_ms, "'", "''") & "'," & _
                     "'" & Replace(strUguid_wk, "'", "''") & "'," & _
                     "'" & Replace(strUguid_cn, "'", "''") & "'," & _
                     seldenix.common.utils.SqlEncodeUnicode(strCalType) & "," & _
                     seldenix.common.utils.SDateTimeEnc(strDtbegin_act) & "," & _
                     seldenix.common.utils.SDateTimeEnc(strDtend_act) & "," & _
                     seldenix.common.utils.SDateTimeEnc(strDtbegin) & "," & _
                     seldenix.common.utils.SDateTimeEnc(strDtend) & "," & _
                     "'" & Replace(strState, "'", "''") & "'," & _
                     seldenix.common.utils.SqlEncodeUnicode(strMemo) & "," & _
                     "'" & Replace(strUguid, "'", "''") & "'," & _
                     CDbl(strIniProgress).ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & _
                     sSortID & "," & _
                     seldenix.common.utils.SDateTimeEnc(seldenix.common.utils.GetNowTime) & "," & _
                     seldenix.common.utils.SDateTimeEnc(seldenix.common.utils.GetNowTime) & "," & _
                     sTlevel & "," & _
                     CDbl(strDur).ToString(System.Globalization.CultureInfo.InvariantCulture) & "*60" & "," & _
                     "1," & _
                     "'" & Replace(strTrace, "'", "''") & "'," & _
                     seldenix.common.utils.SqlEncodeUnicode(strPriority) & "," & _
                     seldenix.common.utils.SqlEncodeUnicode(strSeverity) & "," & _
                     sTaskGuid2 & "," & _
                     "3" & "," & _
                     sAveragework & "," & _
                     "0" & "," & _
                     "0" & _
                     ")"

        sTaskGuid1 = ""
        Database.ExecuteSQL(sTaskGuid1, SQL)

        ' These follow-up steps read or link the inserted row, so they must stay after ExecuteSQL.
        UpdateTaskRealWorkTime(sTGuid)
        DeleteRelationAndInsertSelf(strPguid, sTGuid)
        updateParentSchedule(strPguid, sTGuidP, strDtbegin_act, strDtend_act, sTGuid)

        seldenix.common.utils.WriteLog2("TASK", seldenix.common.utils.getRes("plan_res", "ptLOG_TADD"), 3, sTGuid)

        ' The plan message is sent for the new task on behalf of the logged-in user.
        Call SendPlanMsg(strPguid, sTGuid, seldenix.common.utils.getLoginInfo("gguid"), True)

        addTask = sTGuid
    End Function

#Region " UpdateTaskRealWorkTime 更新任务实际工时 "
    ''' <summary>
    ''' Copies into prm_task the totals of worktime and worktime2 from the task's daily_taskcontent
    ''' entries whose checkstate is 'Y'.
    ''' </summary>
    Public Function UpdateTaskRealWorkTime(ByVal sTguid)
        Dim dbsTmpErrorInfo
        Dim dbsQuery
        Dim rst1

        dbsQuery = "select sum(worktime) worktimesum,sum(worktime2) as worktime2sum from daily_taskcontent where tguid='" & Replace(sTguid, "'", "''") & "'and checkstate='Y'"
        Dim nWorkTime2Sum, nWorkTimeSum
        dbsTmpErrorInfo = ""
        If Database.OpenDbRst(dbsTmpErrorInfo, dbsQuery, rst1, False) <> 0 Then
            HttpContext.Current.Response.Write(seldenix.common.utils.getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If
        ' With no approved entries, SUM returns NULL, so the values come out empty. An empty
        ' result set leaves them unset; both cases fall through to the zero defaults below.
        If Not rst1.Eof Then
            nWorkTimeSum = rst1("worktimesum").Value.ToString
            nWorkTime2Sum = rst1("worktime2sum").Value.ToString
        End If
        '有些装过改过的,为空.直接做0处理.
        If nWorkTimeSum & "" = "" Then
            nWorkTimeSum = "0"
        End If
        If nWorkTime2Sum & "" = "" Then
            nWorkTime2Sum = "0"
        End If

        ' Both totals are written with InvariantCulture formatting so fractional hours keep a
        ' point as decimal separator in the SQL text.
        dbsQuery = "update prm_task set worktime= " & CDbl(nWorkTimeSum).ToString(System.Globalization.CultureInfo.InvariantCulture) & " ,worktime2=" & CDbl(nWorkTime2Sum).ToString(System.Globalization.CultureInfo.InvariantCulture) & " where gguid='" & Replace(sTguid, "'", "''") & "'"
        dbsTmpErrorInfo = ""
        Database.ExecuteSQL(dbsTmpErrorInfo, dbsQuery)

    End Function
#End Region

End Class
