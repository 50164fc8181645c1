' Code-behind of pprm/chkr_test.aspx, the test report of one check-record work item (linked from
' chkr_workflow), written after bugr_test / bugr_test_back: a GET shows the report form, the form
' posts back to this page, which saves it and moves the work's workflow state.
Imports seldenix.common

Public Class chkr_test
    Inherits seldenix.business.CheckFormSetup

    Public sActionType, sAction, sIfContinue As String
    Public gPguid, gUguid As String
    Public sChkrGuid, sWorkGuid, sTaskGuid, sResultGuid As String
    Public sState, sNewState, sStateChanged, sLockFlag, sPauseState, sPauseUguid, sNoRecordMsg As String
    Public bSaved As Boolean = False
    Public uploadlib As New upload

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()
        gPguid = utils.getLastPCd() & ""
        gUguid = utils.getLoginInfo("gguid") & ""
        ' Only the request method decides the path, so every POST is handled as a report save.
        If Request.HttpMethod = "POST" Then
            SaveReport()
        Else
            LoadReport()
        End If
    End Sub

    ' The form of one report: the record, the work item and its chkr_result row.
    Private Sub LoadReport()
        ' On a GET the keys come from the query string. SaveReport reads the same keys from the
        ' posted form.
        sActionType = Request.QueryString("acttype") & ""
        sAction = Request.QueryString("act") & ""
        sChkrGuid = Request.QueryString("cguid") & ""
        sWorkGuid = Request.QueryString("wguid") & ""
        sTaskGuid = Request.QueryString("tguid") & ""

        chkr_test_init(gPguid, gUguid, "frmbgadd", "../", Me)
        editlib.WELoadAction(sActionType, sAction)
        editlib.WESetControlValue("fileguid", 16, sWorkGuid)

        Dim cmd As Object = CreateObject("ADODB.Command")
        ' prm_works drives the query and is left-joined, so a work with no chkr_result row still
        ' yields one row with null result columns. chkr is cross-joined but filtered to one guid,
        ' so EOF means the work or the check record was not found.
        cmd.CommandText = "select chkr_result.gguid, chkr_result.wguid, chkr_result.tguid, chkr_result.chkrguid, chkr_result.testresult," & _
            " chkr_result.uguid, chkr_result.btime, chkr_result.mtime, chkr_result.checkuguid, chkr_result.checkresult, chkr_result.checktime," & _
            " chkr_result.lockuguid, chkr_result.locktime, chkr_result.pausestate, chkr_result.pauseuguid, chkr_result.attachfiles0, chkr_result.isok," & _
            " chkr.chkrcd, chkr.vguid, chkr.mguid, chkr.chkroutline, chkr.uguid as adduguid, prm_works.state" & _
            " from prm_works left join chkr_result on prm_works.gguid = chkr_result.wguid cross join chkr" & _
            " where prm_works.gguid = ? and chkr.gguid = ?"
        ' Both guids are bound as varchar(50) inputs, in the order of the ? markers.
        cmd.Parameters.Append(cmd.CreateParameter(, 200, 1, 50, sWorkGuid))
        cmd.Parameters.Append(cmd.CreateParameter(, 200, 1, 50, sChkrGuid))
        cmd.ActiveConnection = db.ConnectDb("")
        ' The options value 1 tells ADO that CommandText is SQL text.
        Dim rst As Object = cmd.Execute(, , 1)

        If rst.EOF Then
            sNoRecordMsg = utils.getRes("pub_res", "gsMSG_ComNoRecord")
        Else
            editlib.WELoadDataFromRst(rst)
            editlib.WESetControlValue("wguid", 12, sWorkGuid)
            editlib.WESetControlValue("tguid", 12, sTaskGuid)
            editlib.WESetControlValue("chkrguid", 12, sChkrGuid)
            ' This is chkr_result's gguid. It is empty when the work has no result row yet.
            sResultGuid = rst("gguid").Value & ""
            sState = rst("state").Value & ""
            sPauseState = rst("pausestate").Value & ""
            sPauseUguid = rst("pauseuguid").Value & ""
            ' This applies only when the link passed a state. A different current state sets the
            ' warning, but the form still loads.
            If Request.QueryString("state") & "" <> "" And sState <> Request.QueryString("state") & "" Then
                sStateChanged = utils.SFormat1(utils.getRes("pub_res", "gs_State_Changed"), utils.getCollInfo("pWORKSTATE", sState, ""))
            End If
            Dim sLockUguid As String = rst("lockuguid").Value & ""
            ' A locked result shows who locked it and when, as HTML with the name in red.
            If sLockUguid <> "" Then
                sLockFlag = "&nbsp;[" & ptPPRM_NOEDITMGS1() & "<font color=red>" & utils.getUserValue(sLockUguid, "uname") & _
                    "&lt;" & rst("locktime").Value & "&gt;</font>" & ptPPRM_NOEDITMSG2() & "]"
            End If
        End If
        ' After REPORT_SUBMIT, the values saved to the session are loaded over the database
        ' values. Defaults are applied last.
        If sActionType = "REPORT_SUBMIT" Then editlib.WELoadDataFromSession()
        editlib.WELoadDefaultValue()
    End Sub

    ' The posted report: saved only while the work is still in the state the form was shown in.
    Private Sub SaveReport()
        uploadlib.doRequest()
        sActionType = UCase(uploadlib.getForm("acttype") & "")
        sAction = UCase(uploadlib.getForm("act") & "")
        sChkrGuid = uploadlib.getForm("cguid") & ""
        sWorkGuid = uploadlib.getForm("wguid") & ""
        sTaskGuid = uploadlib.getForm("tguid") & ""
        sResultGuid = uploadlib.getForm("resultguid") & ""
        sIfContinue = uploadlib.getForm("ifcontinue") & ""
        sState = uploadlib.getForm("state") & ""

        chkr_test_init(gPguid, gUguid, "frmbgadd", "../", Me)
        editlib.WESetFormPosted(True)
        editlib.WELoadAction(sActionType, sAction)
        editlib.WESetControlValue("fileguid", 16, sWorkGuid)
        editlib.WEParseData()
        ' Only REPORT_SUBMIT keeps its posted values in the session.
        If sActionType = "REPORT_SUBMIT" Then editlib.WESaveDataToSession()

        sNewState = WorkflowLibrary.WKSGetState("prm_works", sWorkGuid) & ""
        ' Every action is compared with the work's current state. A later post on a work that has
        ' already moved saves nothing and only gets the message.
        If sState <> sNewState Then
            sStateChanged = utils.SFormat1(utils.getRes("pub_res", "gs_State_Changed"), utils.getCollInfo("pWORKSTATE", sNewState, ""))
            Exit Sub
        End If

        ' Files are saved, keyed by the work guid, for every action that passes the state check,
        ' REPORT_DELETE included.
        uploadlib.saveAllFile("CHKRT", sWorkGuid)
        Dim sMemo As String = ""
        Select Case sActionType
            Case "REPORT_SUBMIT", "REPORT_MODIFY", "REPORT_EDITP"
                Dim cmd As Object = CreateObject("ADODB.Command")
                cmd.CommandText = "update chkr_result set " & editlib.WEBuildUpdateSQL() & " where gguid = ?"
                cmd.Parameters.Append(cmd.CreateParameter(, 200, 1, 50, sResultGuid))
                cmd.ActiveConnection = db.ConnectDb("")
                cmd.Execute(, , 1)
                ' The workflow memo is the test result on submit and the check result on W_N_Y or
                ' W_N_W. Only submit and W_N_Y are logged.
                If sActionType = "REPORT_SUBMIT" Then
                    sMemo = editlib.WEGetControlValue("testresult", 12) & ""
                    utils.WriteLog2("CHKR", ptLOG_C4(), 3, sWorkGuid)
                ElseIf sAction = "W_N_Y" Or sAction = "W_N_W" Then
                    sMemo = editlib.WEGetControlValue("checkresult", 12) & ""
                    If sAction = "W_N_Y" Then utils.WriteLog2("CHKR", ptLOG_C6(), 3, sWorkGuid)
                End If
            Case "REPORT_DELETE"
                ' Delete unassigns the work, and the log entry goes against the check record, not
                ' the work.
                WorkflowLibrary.WKSUnassignWork("chkr_result", sWorkGuid)
                utils.WriteLog2("CHKR", ptLOG_CDEL(), 3, sChkrGuid)
        End Select
        ' Every action that passes the state check moves the report state and sets bSaved,
        ' including actions that match no case.
        WorkflowLibrary.WKSChangeReportState("chkr", "chkr_result", gPguid, sChkrGuid, sWorkGuid, sState, sActionType, sAction, sIfContinue, sMemo, "")
        bSaved = True
    End Sub

    ' The message link of the tester and confirmer fields (editlib asks its host for it).
    Public Function WEGetMessageContent(ByVal sName, ByRef sTitle, ByRef sContent, ByRef sURL)
        ' Only the tester and confirmer fields get a title and a link to the check's detail frame.
        ' For any other name, and for sContent always, the ByRef values stay as they came in.
        Select Case LCase(sName)
            Case "uguid", "checkuguid"
                sTitle = utils.getRes("chk_res", "MSGCHK") & editlib.WEGetControlValue("chkrcd", 12)
                sURL = "pprm/chkr_detail_frame.aspx?cguid=" & utils.SUrlEnc(sChkrGuid) & "&lastpcd=" & utils.SUrlEnc(gPguid)
        End Select
    End Function
End Class
