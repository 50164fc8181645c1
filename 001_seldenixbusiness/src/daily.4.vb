' Manages the CALTYPE entries of the sys_infolist lookup table, keeping each one's sys_resource
' description row and its daily_workcost rate rows in step with it. Insert adds the value with the
' next sort number, a resource row and four default rate rows. Update rewrites the description in
' both tables. Delete refuses while calendar, task content or prm_task rows still use the value,
' then removes the infolist, rate and resource rows. All three build the resource code as
' "CALTYPE_" plus the value, return 0 or a negative code from the table below, and finish with
' utils.resetCollInfo("CALTYPE") so the cached list is rebuilt.
Imports System.Web
Imports seldenix.common

Partial Public Class daily
    Inherits core

    '在该类中，返回结果值约定
    '   0：操作成功，
    '   -1：存在相同的值，
    '   -2：修改的值已被使用，
    '   -3：修改的值已被使用，
    '   -4：修改的值已被使用。

    '数值的初始化，针对每个工程，增加一些默认的类型值，不允许用户修改已有数值
#Region " 类型 : CALTYPE "
#Region " CALTYPE - 删除值 "
    ''' <summary>
    ''' gguid picks the sys_infolist row to remove, while strValueOld is the value searched for in
    ''' the referencing tables and in daily_workcost.
    ''' </summary>
    Function DeleteCateType(ByVal gguid, ByVal strValueOld)
        Dim rsCurs As Object
        Dim strSQL
        Dim i

        strSQL = "select gguid from sys_infolist where gguid = '" & Replace(CStr(gguid), "'", "''") & "'"
        ExecuteSearch(strSQL, rsCurs)
        ' Returns -1 when gguid matches no row, or more than one.
        If rsCurs.RecordCount <> 1 Then
            DeleteCateType = -1
            Exit Function
        End If

        Dim strCILTYPE As String
        Dim rsCILTYPE As Object
        Dim strSQLCILTYPE
        Dim rsRes As Object
        Dim strSQLRes

        strSQLCILTYPE = "select infovalue from sys_infolist where gguid = '" & Replace(CStr(gguid), "'", "''") & "'"
        call Database.OpenDbRst("", strSQLCILTYPE, rsCILTYPE,false)
        ' The stored infovalue is read before the row is deleted, because the resource code
        ' depends on it. For example, infovalue 3 gives "CALTYPE_3".
        strCILTYPE = "CALTYPE_" & rsCILTYPE("infovalue").value.ToString()

        strSQL = "select caltype from daily_calendar where caltype = " & utils.SqlEncodeUnicode(strValueOld) & ""
        ExecuteSearch(strSQL, rsCurs)
        ' The reference checks run in this order and the first hit wins: -2 for daily_calendar, -3
        ' for daily_taskcontent and -4 for prm_task. Nothing has been deleted yet when any of them
        ' returns.
        If rsCurs.RecordCount <> 0 Then
            DeleteCateType = -2
            Exit Function
        End If

        strSQL = "select caltype from daily_taskcontent where caltype = " & utils.SqlEncodeUnicode(strValueOld) & ""
        ExecuteSearch(strSQL, rsCurs)
        If rsCurs.RecordCount <> 0 Then
            DeleteCateType = -3
            Exit Function
        End If

        strSQL = "select caltype from prm_task where caltype = " & utils.SqlEncodeUnicode(strValueOld) & ""
        ExecuteSearch(strSQL, rsCurs)
        If rsCurs.RecordCount <> 0 Then
            DeleteCateType = -4
            Exit Function
        End If

        call Database.ExecuteSQL("","delete from sys_infolist where gguid='" & Replace(CStr(gguid), "'", "''") & "'")

        ' The work styles are captured before their rows are deleted, so that the closing loop can
        ' pass each removed style to utils.resetWorkCostInfo.
        strSQL = "select dworkstyle from daily_workcost where caltype = " & utils.SqlEncodeUnicode(strValueOld) & ""
        ExecuteSearch(strSQL, rsCurs)
        call Database.ExecuteSQL("","delete from daily_workcost where caltype = " & utils.SqlEncodeUnicode(strValueOld) & "")

        strSQLRes = "select rescode from sys_resource where rescode = " & utils.SqlEncodeUnicode(strCILTYPE)
        call Database.OpenDbRst("", strSQLRes, rsRes,false)
        ' The resource row is deleted only if one exists for the code, so a type without a
        ' description row still deletes.
        If Not rsRes.eof Then
            strSQLRes = "delete from sys_resource where rescode = " & utils.SqlEncodeUnicode(strCILTYPE) & ""
            call Database.ExecuteSQL("", strSQLRes)
        End If

        ' The loop walks the styles captured before the delete. move(0) positions the recordset on
        ' its first record before the first read.
        For i = 0 To rsCurs.recordCount - 1
            If i = 0 Then
                call rsCurs.move(0)
            End If
            utils.resetWorkCostInfo(strValueOld, rsCurs.Fields("dworkstyle").Value.ToString())
            rsCurs.movenext
        Next

        '修改成功，需要重新读取就OK；
        DeleteCateType = 0
        utils.resetCollInfo ("CALTYPE")


    End Function
#End Region

#Region " CALTYPE - 修改值 "
    ''' <summary>
    ''' Only the description can change. strValueNew identifies the existing CALTYPE row and is not
    ''' renamed. Returns -1 unless exactly one CALTYPE row has that value.
    ''' </summary>
    Function UpdateCateType(ByVal strValueNew, ByVal strDesNew)
        Dim rsCurs As Object
        Dim strSQL
        strSQL = "select gguid from sys_infolist where infocode =" & utils.SqlEncodeUnicode("CALTYPE") & " and infovalue = " & utils.SqlEncodeUnicode(strValueNew) & ""
        ExecuteSearch(strSQL, rsCurs)
        If rsCurs.RecordCount <> 1 Then
            UpdateCateType = -1
            Exit Function
        End If
        rsCurs.move(0)
        '这已经是用户自定义的，可以修改
        Dim dtmToDay As Date
        Dim strCILTYPE As String
        Dim rsCILTYPE As Object
        Dim strSQLCILTYPE
        dtmToDay = Date.Now
        ' Sets infodesc and the modification time on the matched gguid. infovalue stays as it is.
        strSQL = "update sys_infolist set " _
        & "infodesc = " & utils.SqlEncodeUnicode(strDesNew) & "," _
        & "mtime = " & utils.SDateTimeEnc(dtmToDay) & " where gguid = '" _
        & rsCurs("gguid").value.ToString() & "'"
        call Database.ExecuteSQL("", strSQL)


        strCILTYPE = "CALTYPE_" & strValueNew
        dtmToDay = Date.Now
        strSQLCILTYPE = "select * from sys_resource" _
            & " where rescode = " & utils.SqlEncodeUnicode(strCILTYPE) & ""
        call Database.OpenDbRst("", strSQLCILTYPE, rsCILTYPE,false)
        ' Upserts the resource row: it is inserted if missing and overwritten otherwise. The same
        ' description goes into res_932, res_936 and res_950, and the md_ columns get the current
        ' time.
        If rsCILTYPE.eof Then
            strSQL = "insert into sys_resource(resgroup, rescode, res_932, res_936, res_950, md_932, md_936, md_950) " _
            & "values('infolist_res'," & utils.SqlEncodeUnicode(strCILTYPE) & "," _
            & utils.SqlEncodeUnicode(strDesNew) & "," _
            & utils.SqlEncodeUnicode(strDesNew) & "," _
            & utils.SqlEncodeUnicode(strDesNew) & "," _
            & utils.SDateTimeEnc(dtmToDay) & "," _
            & utils.SDateTimeEnc(dtmToDay) & "," _
            & utils.SDateTimeEnc(dtmToDay) & ")"

            call Database.ExecuteSQL("", strSQL)
        Else
            strSQL = "update sys_resource set " _
            & "resgroup = 'infolist_res'," _
            & " rescode = " & utils.SqlEncodeUnicode(strCILTYPE) & "," _
            & " res_932 = " & utils.SqlEncodeUnicode(strDesNew) & "," _
            & " res_936 = " & utils.SqlEncodeUnicode(strDesNew) & "," _
            & " res_950 = " & utils.SqlEncodeUnicode(strDesNew) & "," _
            & " md_932 = " & utils.SDateTimeEnc(dtmToDay) & "," _
            & " md_936 = " & utils.SDateTimeEnc(dtmToDay) & "," _
            & " md_950 = " & utils.SDateTimeEnc(dtmToDay) & " where rescode = " & utils.SqlEncodeUnicode(strCILTYPE) & ""
            call Database.ExecuteSQL("", strSQL)
        End If
        '修改成功，需要重新读取就OK；
        UpdateCateType = 0
        utils.resetCollInfo ("CALTYPE")
    End Function
#End Region

#Region " CALTYPE - 插入值 "
    ''' <summary>
    ''' Returns -1 if the value already exists. Otherwise it writes the infolist row, the resource
    ''' row and the default workcost rows, and returns 0.
    ''' </summary>
    Function InsertCateType(ByVal strValueNew, ByVal strDesNew)
        '需要插入的值没有被用过，可以插入，但是要检查是否已经插入，新的值不能和以前的相同。

        '检查新的值是否在原有库中重复多次，如果重复多次，则信息不准确，需要进行整理；
        Dim rsCurs As Object
        Dim strSQL
        Dim i
        Dim intSortID
        strSQL = "select * from sys_infolist where infocode = " & utils.SqlEncodeUnicode("CALTYPE")
        ExecuteSearch(strSQL, rsCurs)

        intSortID = 1
        ' One pass both rejects duplicates by exact string match and finds the highest infosort,
        ' starting from 1. For example, sorts 1, 4 and 2 give 4, so the new row gets 5. With no
        ' existing rows the new row gets 2.
        For i = 0 To rsCurs.recordCount - 1
            If rsCurs("infovalue").value.ToString() = strValueNew Then
                '这已经是一个用户自定义的类型，不能再次添加这个数值
                InsertCateType = -1
                Exit Function
            End If
            If CLng(rsCurs("infosort").value.ToString()) > intSortID Then
                intSortID = rsCurs("infosort").value.ToString()
            End If
            rsCurs.movenext
        Next

        '这是一个新的数值，需要进行添加数据库；同时更新资源库信息
        Dim dtmToDay As Date
        Dim strCILTYPE As String
        Dim strSQLCILTYPE
        dtmToDay = Date.Now
        ' The new row gets a fresh GUID from utils.GetGGUID, is marked valid with 'Y' and is
        ' stamped with the current time in btime.
        strSQL = "insert into sys_infolist (gguid,infocode, infovalue,infodesc, infosort,isvalid,btime) " _
        & "values('" & utils.GetGGUID() & "'," & utils.SqlEncodeUnicode("CALTYPE") & "," _
        & utils.SqlEncodeUnicode(strValueNew) & "," & utils.SqlEncodeUnicode(strDesNew) & "," & intSortID + 1 & ",'Y'," & utils.SDateTimeEnc(dtmToDay) & ")"
        call Database.ExecuteSQL("", strSQL)

        '向系统资源库中插入这新的情况
        InsertCateType = 0
        strCILTYPE = "CALTYPE_" & strValueNew
        dtmToDay = Date.Now
        strSQLCILTYPE = "insert into sys_resource(resgroup, rescode, res_932, res_936, res_950, md_932, md_936, md_950) " _
        & "values('infolist_res'," & utils.SqlEncodeUnicode(strCILTYPE) & "," _
        & utils.SqlEncodeUnicode(strDesNew) & "," _
        & utils.SqlEncodeUnicode(strDesNew) & "," _
        & utils.SqlEncodeUnicode(strDesNew) & "," _
        & utils.SDateTimeEnc(dtmToDay) & "," _
        & utils.SDateTimeEnc(dtmToDay) & "," _
        & utils.SDateTimeEnc(dtmToDay) & ")"
        call Database.ExecuteSQL("", strSQLCILTYPE)

        '加班情况表daily_workcost的初始化
        strSQL = "select dworkstyle from daily_workcost where caltype = " & utils.SqlEncodeUnicode(strValueNew) & ""
        ExecuteSearch(strSQL, rsCurs)
        If rsCurs.RecordCount <> 0 Then
            call Database.ExecuteSQL("","delete from daily_workcost where caltype = " & utils.SqlEncodeUnicode(strValueNew) & "")
        End If

        ' Default multipliers are DWSNORMAL 1.0, DWSOVER 1.5, DWSSPECIAL 2.0 and DWSWEEKEND 3.0,
        ' each tagged with the logged-in user's gguid.
        strSQL = "insert into daily_workcost(caltype,dworkstyle, changevalue, uguid) values(" & utils.SqlEncodeUnicode(strValueNew) & "," & utils.SqlEncodeUnicode("DWSNORMAL") & ",1.0,'" & utils.getLoginInfo("gguid") & "')"
        call Database.ExecuteSQL("", strSQL)
        strSQL = "insert into daily_workcost(caltype,dworkstyle, changevalue, uguid) values(" & utils.SqlEncodeUnicode(strValueNew) & "," & utils.SqlEncodeUnicode("DWSOVER") & ",1.5,'" & utils.getLoginInfo("gguid") & "')"
        call Database.ExecuteSQL("", strSQL)
        strSQL = "insert into daily_workcost(caltype,dworkstyle, changevalue, uguid) values(" & utils.SqlEncodeUnicode(strValueNew) & "," & utils.SqlEncodeUnicode("DWSSPECIAL") & ",2.0,'" & utils.getLoginInfo("gguid") & "')"
        call Database.ExecuteSQL("", strSQL)
        strSQL = "insert into daily_workcost(caltype,dworkstyle, changevalue, uguid) values(" & utils.SqlEncodeUnicode(strValueNew) & "," & utils.SqlEncodeUnicode("DWSWEEKEND") & ",3.0,'" & utils.getLoginInfo("gguid") & "')"
        call Database.ExecuteSQL("", strSQL)

        ' Clears the cached CALTYPE collection so the new value is read back on next use.
        utils.resetCollInfo ("CALTYPE")
    End Function
#End Region

#End Region


End Class
