' Records one workflow state change as a row in prm_state_his, stamped with a new id, the current
' login's guid and the database server's time, through a parameterised ADO command.
Option Explicit
Option Strict Off
Imports System.Web
Imports System.Net.Mail

Partial Public Class WorkflowPage
    Inherits System.Web.UI.Page

    Public Function WKSWriteHistory(ByVal sPGuid, ByVal sObjTp, ByVal sObjGuid, ByVal sWorkGuid, ByVal sAction, ByVal sOldState, ByVal sNewState, ByVal sActionMemo)
        ' Any action code starting "E_" overrides the caller's object type with ESTIMATE;
        ' appending "" lets a Nothing action compare as empty.
        If Left(sAction & "", 2) = "E_" Then
            sObjTp = "ESTIMATE"
        End If

        Dim cmd
        Dim s
        cmd = CreateObject("ADODB.Command")
        s = "insert into prm_state_his(gguid,pguid,objtp,mainguid,mainguid2,btime,uguid,actiontype,stateold,statenew,actionmemo) values(?,?,?,?,?,getDate(),?,?,?,?,?)"
        cmd.CommandText = s

        ' Parameters bind by position to the ? markers; 200 and 202 are ADO adVarChar and
        ' adVarWChar inputs.
        cmd.Parameters.Append(cmd.CreateParameter(, 200, 1, 50, utils.GetGGUID))
        cmd.Parameters.Append(cmd.CreateParameter(, 200, 1, 50, sPGuid))
        cmd.Parameters.Append(cmd.CreateParameter(, 202, 1, 50, sObjTp))
        cmd.Parameters.Append(cmd.CreateParameter(, 200, 1, 50, sObjGuid & ""))
        cmd.Parameters.Append(cmd.CreateParameter(, 200, 1, 50, sWorkGuid & ""))
        cmd.Parameters.Append(cmd.CreateParameter(, 200, 1, 50, utils.getLoginInfo("guid")))
        cmd.Parameters.Append(cmd.CreateParameter(, 202, 1, 50, sAction & ""))
        ' Old and new state codes are declared five characters wide.
        cmd.Parameters.Append(cmd.CreateParameter(, 200, 1, 5, sOldState & ""))
        cmd.Parameters.Append(cmd.CreateParameter(, 200, 1, 5, sNewState & ""))
        cmd.Parameters.Append(cmd.CreateParameter(, utils.getadLongVarWChar, 1, 65535, sActionMemo))
        cmd.ActiveConnection = Database.ConnectDb("")
        ' Option 1 tells ADO to run the text as adCmdText.
        cmd.Execute(, , 1)
        cmd = Nothing
    End Function
End Class
