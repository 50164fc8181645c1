' Reads, deletes and inserts the work-content rows that belong to one task-content id, and inserts
' or updates that parent task-content row. Every statement is an SQL string built by concatenating
' values passed through the utils encoders and run through Database. Work times go through
' utils.WorkTimeConvert with arguments 1,2 when read and 2,1 when written. SaveTaskContent hands
' back a new task-content id through its ByRef tcguid, and that id is the tcguid the work-content
' methods take.
Imports seldenix.common

Partial Public Class daily


#Region "工作内容"
    ''' <summary>
    ''' 获取指定任务内容的工作内容
    ''' </summary>
    Public Function GetWorkContentListByTCGUID(ByVal tcguid)
        ' The thirteen slots, 0 to 12, follow the column order of the SELECT, so callers read each
        ' field by its index.
        Dim tempInfo(12)
        Dim i, sysRst
        Dim re()
        Dim sql
        sql = "SELECT gguid, tcguid, wcate, wsubcate, insertvalue, updatevalue, deletevalue, worktime, " _
            & " worktimefmt, worktime2, isovertime, workcontent, workmemo " _
            & " FROM daily_workcontent where tcguid=" & utils.SqlEncode(tcguid) & " order by rownum"
        Database.OpenDbRst("", sql, sysRst, False)
        ' With no rows this becomes ReDim re(-1), which gives an empty array, and the loop body
        ' never runs.
        ReDim re(sysRst.RecordCount - 1)
        i = 0
        Do While Not sysRst.Eof
            tempInfo(0) = (sysRst.Fields("gguid").Value).ToString
            tempInfo(1) = (sysRst.Fields("tcguid").Value).ToString
            tempInfo(2) = (sysRst.Fields("wcate").Value).ToString
            tempInfo(3) = (sysRst.Fields("wsubcate").Value).ToString
            tempInfo(4) = (sysRst.Fields("insertvalue").Value).ToString
            tempInfo(5) = (sysRst.Fields("updatevalue").Value).ToString
            tempInfo(6) = (sysRst.Fields("deletevalue").Value).ToString
            tempInfo(7) = (sysRst.Fields("worktime").Value).ToString
            If tempInfo(7) Is Nothing Then
                tempInfo(7) = 0
            Else
                ' Converts the stored time with arguments 1,2, the reverse of the 2,1 conversion
                ' SaveWorkContent applies before writing.
                tempInfo(7) = utils.WorkTimeConvert(tempInfo(7), 1, 2)
            End If
            tempInfo(8) = (sysRst.Fields("worktimefmt").Value).ToString
            tempInfo(9) = (sysRst.Fields("worktime2").Value).ToString
            If tempInfo(9) Is Nothing Then
                tempInfo(9) = 0
            Else
                tempInfo(9) = utils.WorkTimeConvert(tempInfo(9), 1, 2)
            End If

            tempInfo(10) = (sysRst.Fields("isovertime").Value).ToString
            tempInfo(11) = (sysRst.Fields("workcontent").Value).ToString
            tempInfo(12) = (sysRst.Fields("workmemo").Value).ToString

            ' tempInfo is reused for every row, so it is cloned here; storing the array itself
            ' would leave every element pointing at one array holding the last row's values.
            re(i) = tempInfo.Clone
            i = i + 1
            sysRst.MoveNext()
        Loop
        sysRst = Nothing
        Return re

    End Function

    ''' <summary>
    ''' 删除指定任务内容的工作内容
    ''' </summary>
    Public Function DeleteWorkContentByTCGUID(ByVal tcguid)
        Dim sql
        sql = "delete from daily_workcontent where tcguid=" & utils.SqlEncode(tcguid)
        Database.ExecuteSQL("", sql)
    End Function

    ''' <summary>
    ''' 保存工作内容
    ''' </summary>
    Public Function SaveWorkContent(ByRef gguid, ByVal tcguid, ByVal wcate, ByVal wsubcate, _
    ByVal insertvalue, ByVal updatevalue, ByVal deletevalue, _
    ByVal worktime, ByVal worktimefmt, ByVal worktime2, _
    ByVal isovertime, ByVal workcontent, ByVal workmemo, _
    ByVal rownum)
        Dim tempInfo(12)
        Dim rst
        ' A new id is always generated, so whatever gguid held on entry is replaced, and the
        ' caller receives the new id through ByRef.
        gguid = utils.GetGGUID
        rst = "insert into daily_workcontent" _
        & "(gguid, tcguid, wcate, wsubcate, insertvalue, updatevalue, deletevalue, worktime, " _
        & " worktimefmt, worktime2, isovertime, workcontent, workmemo,rownum)" _
        & " values(" _
        & utils.SqlEncode(gguid) & "," _
        & utils.SqlEncode(tcguid) & "," _
        & utils.SqlEncodeUnicode(wcate) & "," _
        & utils.SqlEncodeUnicode(fmtTaskMemoForSaveDB(wsubcate)) & "," _
        & CLng("0" & insertvalue) & "," _
        & CLng("0" & updatevalue) & "," _
        & CLng("0" & deletevalue) & "," _
        & CLng("0" & utils.WorkTimeConvert(Math.Round(worktime, 2), 2, 1)) & "," _
        & CLng(worktimefmt) & "," _
        & CLng("0" & utils.WorkTimeConvert(Math.Round(worktime2, 2), 2, 1)) & "," _
        & utils.SqlEncode(isovertime) & "," _
        & utils.SqlEncodeUnicode(Left(workcontent, 200)) & "," _
        & utils.SqlEncodeUnicode(Left(workmemo, 200)) & "," _
        & CLng("0" & rownum) _
        & ") "
        Database.ExecuteSQL("", rst)
    End Function

    ''' <summary>
    ''' 保存任务
    ''' </summary>
    Public Function SaveTaskContent(ByRef tcguid, ByVal caltype, ByVal inputdate, ByVal datestyle, ByVal pguid, ByVal tguid, ByVal uguid, _
ByVal progress, ByVal isCheck, ByVal progressold)
        Dim re, rst
        re = False
        ' An empty id means a new task row is inserted; any other id updates the existing row.
        If tcguid = "" Then
            tcguid = utils.GetGGUID()
            rst = "insert into daily_taskcontent" _
            & "(gguid, caltype, inputdate,datestyle,pguid,tguid, uguid, progress,inputtime,progressold,checkstate)" _
            & " values(" _
            & utils.SqlEncode(tcguid) & "," _
            & utils.SqlEncodeUnicode(caltype) & "," _
            & utils.SDateTimeEnc(inputdate) & "," _
            & utils.SqlEncodeUnicode(datestyle) & "," _
            & utils.SqlEncode(pguid) & "," _
            & utils.SqlEncode(tguid) & "," _
            & utils.SqlEncode(uguid) & "," _
            & CStr(CLng("0" & progress) * 100) & "," _
            & utils.SDateTimeEnc(Date.Now()) & "," _
            & CLng("0" & progressold) & "," _
            & utils.SqlEncode("N") & ")"
        Else
            ' A row whose checkstate is "Y" is left untouched and the method returns False.
            If GetTaskContentValue2(tcguid, "checkstate") = "Y" Then
                Return re
            End If
            ' Only caltype and progress change here, and checkstate is reset to "N"; the date,
            ' project, task and user arguments are not written on update.
            rst = "update daily_taskcontent set caltype=" & utils.SqlEncodeUnicode(caltype) & " ,progress=" & CLng("0" & progress) * 100 & ",checkstate=" & utils.SqlEncode("N") & " where gguid=" & utils.SqlEncode(tcguid)

        End If
        Database.ExecuteSQL("", rst)
        re = True
        Return re
    End Function
#End Region


End Class
