' Code-behind of sysconfig/user_permission.aspx, the permission tab of the user detail frame
' (user_detail_top links user_permission.aspx?uguid=...): the user's system permissions, the
' sys_permission rows with an empty pguid, shown as check boxes and saved as uproj_edit saves
' a project's (a posted chk_<funcid> box is a granted permission).
Imports seldenix.common

Public Class user_permission
    Inherits System.Web.UI.Page

    Protected muguid, maPerm, strMsg
    Protected marray As marray_res

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()
        utils.NoPermEnd("", "sys_ubrow")

        muguid = Request.QueryString("uguid") & ""
        If UCase(Request.QueryString("submit") & "") = "Y" Then
            utils.NoPermEnd("", "sys_uadmin")
            SavePermission()
            strMsg = utils.getRes("sysconfig_res", "strUpdateSuccess")
        End If

        marray = New marray_res
        maPerm = Split(utils.getPermInfo(muguid, "") & "", ",")
    End Sub

    Function SavePermission()
        Dim oConn, sName
        oConn = db.ConnectDb("")
        RunCommand(oConn, "delete from sys_permission where uguid=? and pguid=''", "")
        For Each sName In Request.Form
            If Left(sName, 4) = "chk_" Then
                RunCommand(oConn, "insert into sys_permission(uguid,pguid,funcid) values(?,'',?)", Mid(sName, 5))
            End If
        Next
        utils.resetPermInfo(muguid, "")
        utils.resetUserPermInfo(muguid)
    End Function

    Private Sub RunCommand(ByVal oConn, ByVal sSql, ByVal sFuncId)
        Dim oCmd
        oCmd = CreateObject("ADODB.Command")
        oCmd.CommandText = sSql
        oCmd.Parameters.Append(oCmd.CreateParameter(, 200, 1, 50, muguid))
        If sFuncId <> "" Then oCmd.Parameters.Append(oCmd.CreateParameter(, utils.getadVarWChar(), 1, 50, sFuncId))
        oCmd.ActiveConnection = oConn
        oCmd.Execute()
    End Sub

    ' The check boxes of one group of marray.gSysPerm: "code,caption,code,caption..." under the
    ' group's prefix; a box is checked when prefix_code is among the user's permissions.
    Function WritePermArray(ByVal sPre, ByVal sPerm)
        Dim arrParas, i, sId, sOut
        sOut = ""
        arrParas = Split(sPerm & "", ",")
        For i = 0 To UBound(arrParas) - 1 Step 2
            sId = "chk_" & sPre & "_" & arrParas(i)
            sOut = sOut & "<INPUT type=checkbox name='" & sId & "' id='" & sId & "'"
            If utils.HasValueInArray(maPerm, sPre & "_" & arrParas(i)) Then sOut = sOut & " checked"
            sOut = sOut & "><LABEL for='" & sId & "'>" & arrParas(i + 1) & "</LABEL>&nbsp;&nbsp;" & vbCrLf
        Next
        WritePermArray = sOut
    End Function

End Class
