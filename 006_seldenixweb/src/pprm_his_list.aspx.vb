' Page class of pprm/pprm_his_list.aspx, the history tab of the bug, requirement and check record
' detail frames: the state changes of one record, oldest first.
Imports seldenix.common

Public Class pprm_his_list
    Inherits System.Web.UI.Page

    Public sObjTp, sObjGuid, sStateCode As String
    Public objRst As Object

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sPerm As String = ""
        utils.WriteAspHeader()
        utils.LoginCheck()

        ' Upper-casing makes objtp case-insensitive, so bugr and BUGR both select the bug branch.
        sObjTp = UCase(Request.QueryString("objtp") & "")
        Select Case sObjTp
            Case "BUGR"
                sObjGuid = Request.QueryString("bguid") & ""
                sStateCode = "pBUGRSTATE"
                sPerm = "bugr_bbrow"
            Case "REQR"
                sObjGuid = Request.QueryString("rguid") & ""
                sStateCode = "pREQRSTATE"
                sPerm = "reqr_rbrow"
            Case "CHKR"
                sObjGuid = Request.QueryString("cguid") & ""
                sStateCode = "pCHKRSTATE"
                sPerm = "chkr_cbrow"
            ' PROJ_STATE sets no permission, so the NoPermEnd check below is skipped for it.
            Case "PROJ_STATE"
                sObjGuid = Request.QueryString("eguid") & ""
                sStateCode = "PROJECTSTATE"
            Case Else
                ' An unknown objtp leaves the guid empty, so the query matches only rows whose
                ' mainguid is empty.
                sObjGuid = ""
        End Select
        ' The permission is checked against the user's last project from getLastPCd, not against a
        ' project read from the record.
        If sPerm <> "" Then utils.NoPermEnd(utils.getLastPCd(), sPerm)

        Dim cmd As Object = CreateObject("ADODB.Command")
        cmd.CommandText = "select btime, uguid, actiontype, stateold, statenew, actionmemo from prm_state_his where mainguid=? order by btime"
        ' The single guid binds to the one "?" as an input varchar (ADO type 200, direction 1) of
        ' up to 50 characters.
        cmd.Parameters.Append(cmd.CreateParameter(, 200, 1, 50, sObjGuid))
        cmd.ActiveConnection = Database.ConnectDb("")
        objRst = cmd.Execute()
    End Sub

End Class
