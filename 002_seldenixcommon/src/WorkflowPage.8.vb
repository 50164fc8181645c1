' Records and removes work assignments. WKSAssignWork inserts a prm_works row with a new gguid.
' For four task types it then adds a result row whose wguid points to that gguid. WKSUnassignWork
' takes that same gguid and deletes the state history, result, work and file rows that reference
' it.
Imports Microsoft.VisualBasic
Imports system.Web
Imports system.web.ui.Page
Imports system.web.ui
Imports System.Web.UI.WebControls
Imports system.io
Imports System.Text
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports seldenix.license
Imports System.Web.Mail

Partial Public Class WorkflowPage
    Inherits System.Web.UI.Page
    Function WKSAssignWork(ByVal sTaskType, ByVal sTGuid, ByVal sObjGuid)

        ' Nothing & "" gives "", so a missing object guid writes a message naming the task type
        ' and template guid, then ends the response before any insert.
        If sObjGuid & "" = "" Then
            HttpContext.Current.Response.Write("The error is from WKSAssignwork.   sTaskType=" & sTaskType & ";sTGuid=" & sTGuid)
            HttpContext.Current.Response.End()
        End If

        ' Upper-casing first means "bugrr" both matches "BUGRR" below and is stored as "BUGRR".
        sTaskType = UCase(sTaskType)

        Dim sResult, sgguid
        sgguid = GetGGUID()

        sResult = "insert into prm_works(gguid,tasktp,tguid,mainguid,btime) values('" & sgguid & "'," & SqlEncodeUnicode(sTaskType) & ",'" & Replace(sTGuid & "", "'", "''") & "','" & Replace(sObjGuid & "", "'", "''") & "'," & SDateTimeEnc(GetNowTime()) & ")"
        ExecuteSQL("", sResult)

        ' The return value is set here, but the function keeps running. Callers later pass this
        ' gguid to WKSUnassignWork as sWorkGuid.
        WKSAssignWork = sgguid


        ' Any other task type, such as "XYZ", gets only the prm_works row and no result row.
        Select Case sTaskType
            Case "BUGRR"
                sResult = "insert into bugr_resulta (gguid,wguid,tguid,bugrguid) values ('" & GetGGUID() & "','" & sgguid & "','" & Replace(sTGuid & "", "'", "''") & "','" & Replace(sObjGuid & "", "'", "''") & "')"
                ExecuteSQL("", sResult)
                setBugrWillDate(sTGuid, sObjGuid)

            Case "BUGRT"
                sResult = "insert into bugr_resultb (gguid,wguid,tguid,bugrguid) values ('" & GetGGUID() & "','" & sgguid & "','" & Replace(sTGuid & "", "'", "''") & "','" & Replace(sObjGuid & "", "'", "''") & "')"
                ExecuteSQL("", sResult)
                setBugrWillDate(sTGuid, sObjGuid)

            Case "CHKR"
                sResult = "insert into chkr_result (gguid,wguid,tguid,chkrguid) values ('" & GetGGUID() & "','" & sgguid & "','" & Replace(sTGuid & "", "'", "''") & "','" & Replace(sObjGuid & "", "'", "''") & "')"
                ExecuteSQL("", sResult)

            Case "REQR"
                sResult = "insert into reqr_result (gguid,wguid,tguid,reqrguid) values ('" & GetGGUID() & "','" & sgguid & "','" & Replace(sTGuid & "", "'", "''") & "','" & Replace(sObjGuid & "", "'", "''") & "')"
                ExecuteSQL("", sResult)

        End Select

    End Function

    Function WKSUnassignWork(ByVal sResultTable, ByVal sWorkGuid)
        Dim sResult
        ' Every delete is matched on the work guid, so several history or file rows for one work
        ' are all removed.
        sResult = "delete from prm_state_his where mainguid2='" & Replace(sWorkGuid & "", "'", "''") & "'"
        ExecuteSQL("", sResult)

        ' The table name is concatenated unquoted, so it is used only when it holds just letters,
        ' digits and underscores. Otherwise only this delete is skipped.
        If System.Text.RegularExpressions.Regex.IsMatch(sResultTable & "", "^[A-Za-z0-9_]+$") Then
            sResult = "delete from " & sResultTable & " where wguid='" & Replace(sWorkGuid & "", "'", "''") & "'"
            ExecuteSQL("", sResult)
        End If

        sResult = "delete from prm_works where gguid='" & Replace(sWorkGuid & "", "'", "''") & "'"
        ExecuteSQL("", sResult)

        sResult = "delete from prm_files where mainguid='" & Replace(sWorkGuid & "", "'", "''") & "'"
        ExecuteSQL("", sResult)
    End Function

End Class
