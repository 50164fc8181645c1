' Builds the SQL query for the task history report. BuildSql selects a plan's tasks whose guid is
' the parent of at least one child task passing the page's filters. Each filter comes from a
' protected field or other page state and applies only when that value is non-empty, so the fields
' must be set before calling.
Imports System.Data.SqlClient
Imports seldenix.common.utils

Partial Public Class prm_task_history_report
    Inherits System.Web.UI.Page

    ''mstaskstates，prm_task的状态，如果有设置则只统计所选择的状态
    Protected strStartDate As Object
    Protected strFinishDate As Object
    Protected sDtstart As Object
    Protected sDtend As Object
    ''' <summary>
    ''' chkDate, chkAllPerson and chkNotShowNoChange act only by being non-empty; their contents are
    ''' never read.
    ''' </summary>
    Protected chkDate As Object
    Protected chkAllPerson As Object
    Protected chkNotShowNoChange As Object
    Protected strUserList As Object
    Function BuildSql(pguid) As Object
        strWhere = ""
        ' Single quotes in pguid are doubled before being embedded as a literal.
        strWhere &= "where pguid='" & Replace(CStr(pguid), "'", "''") & "' and gguid in "
        strWhere &= "(select prm_task_relation.parentguid from prm_task as parent,prm_task as child,prm_task_relation "
        strWhere &= vbTab & "where prm_task_relation.pguid = '" & Replace(CStr(pguid), "'", "''") & "' "
        strWhere &= vbTab & "and prm_task_relation.parentguid = parent.gguid "
        strWhere &= vbTab & "and prm_task_relation.childguid = child.gguid and child.tasktp<>" & SqlEncode("") & " "

        If chkNotShowNoChange <> "" Then
            ' The upper bound is one second before the day after sDtend, so history from the whole
            ' end day is counted.
            strWhere &= " and child.gguid in (select tguid from prm_task_history where mtime>=" & SDateTimeEnc(sDtstart) & " and mtime <=" & SDateTimeEnc(DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Day, 1, CDate(sDtend)))) & ") "
        End If
        If sSelectedVGuid <> "" Then
            strWhere &= " and child.vguid=" & SqlEncode(sSelectedVGuid)
        End If
        If mstaskstates <> "" Then
            sStateSql = ""
            ' Each character of mstaskstates is one state code; "ab" gives " and (child.state='a'
            ' or child.state='b' )".
            For iStateSql = 1 To Len(mstaskstates)
                If sStateSql = "" Then
                    sStateSql = sStateSql & " and (child.state='" & Replace(Mid(CStr(mstaskstates), iStateSql, 1), "'", "''") & "' "
                Else
                    sStateSql = sStateSql & " or child.state='" & Replace(Mid(CStr(mstaskstates), iStateSql, 1), "'", "''") & "' "
                End If
            Next
            sStateSql = sStateSql & ")"
        End If
        If chkDate <> "" Then
            ' Keeps tasks whose span overlaps the chosen window.
            sStateSql = sStateSql & " and (child.startdate<=" & SDateTimeEnc(strFinishDate) & " and child.finishdate>=" & SDateTimeEnc(strStartDate) & ")"
        End If
        strWhere &= sStateSql
        '选择相关计划用户的计划
        If chkAllPerson <> "" Then  '所有相关人员

            ' strUserList must be comma-delimited with outer commas, so ",u1,u2," matches
            ' testuguid u1 but not u.
            strWhere &= " and (charindex(','+child.testuguid+',','" & Replace(CStr(strUserList), "'", "''") & "')>0)"

        Else
            ' Here tasks with no testuguid also qualify.
            strWhere &= " and (child.testuguid='' or (charindex(','+child.testuguid+',','" & Replace(CStr(strUserList), "'", "''") & "')>0))"
        End If
        ' The closing parenthesis ends the subquery opened after "gguid in".
        strWhere &= sStateSql & ")"


        strOrderBy = " order by sortid "
        BuildSql = "select tlevel,gguid as tguid,tasktp,name,state,masteruguid,testuguid,"
        BuildSql &= "checkuguid,caltype,startdate,finishdate,pduration,pdurationfmt,"
        BuildSql &= "pstartdate,pduration,pdurationfmt,pfinishdate,"
        BuildSql &= "progress,iftrace,taskmemo,pguid,worktime,vguid "
        BuildSql &= "from prm_task " & strWhere & strOrderBy

    End Function
End Class
