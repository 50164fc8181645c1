' Handles the posted requirement-analysis report form. It reads the posted fields through an
' upload helper, prepares the edit library with them, and then compares the work item's stored
' state with the state the form was built from. If the two match, it saves uploaded files and
' carries out the requested report action: updating reqr_result from the edited fields, copying
' vguidchange to the parent reqr row, writing log entries and passing the transition to
' WorkspaceLibrary.WKSChangeReportState. If they differ, nothing is saved and sStateChanged holds
' a localized message naming the new state.
Imports seldenix.common
Imports seldenix.business
Imports System.Web
Imports System.Web.Mail
Imports System.Data.OleDb
Imports excelplan.pro.pl

Public Class reqr_analyse_back
    Inherits RequirementForm
    Public sActionType
    Public sAction
    Public sContinueAdd
    Public sIfContinue
    Public gPguid
    Public gUguid
    ''' <summary>
    ''' sState is the state the form was loaded with; sNewState is the state read from prm_works
    ''' when the form is posted.
    ''' </summary>
    Public sReqrGuid, sWorkGuid, sTaskGuid, sResultGuid, sState, sNewState, strSql, objRst, changetoversion, objRst1
    Public sLockFlag
    ''' <summary>
    ''' Empty means the post may be applied; any text here blocks every save and state change below.
    ''' </summary>
    Public sStateChanged
    Public bDeleteFlag
    Public sNoRecordMsg
    Public uploadlib As New seldenix.common.upload

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region " Web Form Import Codes "

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        WriteAspHeader()
        LoginCheck()
        ' Reset on every request so that only a state mismatch found in this request can block the
        ' save.
        sStateChanged = ""
        gPguid = getLastPCd()
        gUguid = getLoginInfo("gguid")
        ' Must run before any getForm call, because all fields below are read through this helper
        ' instead of Request.Form.
        uploadlib.doRequest()

        ' Appending "" turns a missing field into an empty string; UCase makes the Select Case
        ' matches below ignore letter case.
        sActionType = UCase(uploadlib.getForm("acttype") & "")
        sAction = UCase(uploadlib.getForm("act") & "")
        sReqrGuid = uploadlib.getForm("rguid") & ""
        sWorkGuid = uploadlib.getForm("wguid") & ""
        sTaskGuid = uploadlib.getForm("tguid") & ""
        sResultGuid = uploadlib.getForm("resultguid") & ""
        sContinueAdd = uploadlib.getForm("continueadd") & ""
        sIfContinue = uploadlib.getForm("ifcontinue") & ""
        sState = uploadlib.getForm("state") & ""

        ' Called before every editlib call below, with the form name frmbgadd.
        reqr_analyse_init(gPguid, gUguid, "frmbgadd", "../")

        editlib.WESetFormPosted(True)

        editlib.WELoadAction(sActionType, sAction)

        ' The file guid is set to the work guid before WEParseData, so the parsed data carries it.
        editlib.WESetControlValue("fileguid", 16, sWorkGuid)

        editlib.WEParseData()

        ' Only a submit keeps the edited data in the session; the other actions do not.
        If sActionType = "REPORT_SUBMIT" Then
            editlib.WESaveDataToSession()
        End If

        ' Example: if the form was built in state A and prm_works now holds B, sStateChanged gets
        ' the formatted message with B's label and the whole save block is skipped.
        sNewState = WorkspaceLibrary.WKSGetState("prm_works", sWorkGuid)
        If sState <> sNewState Then
            sStateChanged = SFormat1(getRes("pub_res", "gs_State_Changed"), _
                        getCollInfo("pREQRSTATE", _
                                     sNewState, ""))
        End If

        If sStateChanged = "" Then
            ' Uploaded files are stored under REQRA for this work guid before any action is
            ' applied, including delete and unlock.
            uploadlib.saveAllFile("REQRA", sWorkGuid)
            Select Case sActionType
                ' No action type means a state change only, with no field update.
                Case ""

                    WorkspaceLibrary.WKSChangeReportState("reqr", "reqr_result", _
                                    gPguid, sReqrGuid, _
                                    sWorkGuid, sState, sActionType, sAction, sIfContinue, "", "")
                Case "REPORT_SUBMIT"
                    ' WEBuildUpdateSQL supplies the SET clause; the key has its single quotes
                    ' doubled so it stays inside the quoted literal.
                    strSql = "update reqr_result set " & editlib.WEBuildUpdateSQL & " where gguid='" & Replace(sResultGuid & "", "'", "''") & "'"
                    db.ExecuteSQL("", strSql)
                    ' The chosen change version is copied onto the parent requirement row as well
                    ' as the result row.
                    strSql = "update reqr set vguidchange='" & Replace(editlib.WEGetControlValue("vguidchange", 12) & "", "'", "''") & "' where gguid='" & Replace(sReqrGuid & "", "'", "''") & "'"
                    db.ExecuteSQL("", strSql)
                    WriteLog2("REQR", ptLOG_C4, 3, sWorkGuid)
                    ' The changesource field value goes to the state change as an extra argument.
                    WorkspaceLibrary.WKSChangeReportState("reqr", "reqr_result", _
                                    gPguid, sReqrGuid, _
                                    sWorkGuid, sState, sActionType, sAction, sIfContinue, _
                                    editlib.WEGetControlValue("changesource", 12), "")
                Case "REPORT_MODIFY"
                    strSql = "update reqr_result set " & editlib.WEBuildUpdateSQL & " where gguid='" & Replace(sResultGuid & "", "'", "''") & "'"
                    db.ExecuteSQL("", strSql)
                    WriteLog2("REQR", ptLOG_C42, 3, sWorkGuid)
                    Select Case sAction
                        ' W_N_Y passes checkresult to the state change, then copies vguidchange to
                        ' reqr and writes the C6 log.
                        Case "W_N_Y"
                            WorkspaceLibrary.WKSChangeReportState("reqr", "reqr_result", _
                                    gPguid, sReqrGuid, _
                                    sWorkGuid, sState, sActionType, sAction, sIfContinue, _
                                    editlib.WEGetControlValue("checkresult", 12), "")
                            strSql = "update reqr set vguidchange='" & Replace(editlib.WEGetControlValue("vguidchange", 12) & "", "'", "''") & "' where gguid='" & Replace(sReqrGuid & "", "'", "''") & "'"
                            db.ExecuteSQL("", strSql)
                            WriteLog2("REQR", ptLOG_C6, 3, sWorkGuid)
                        Case Else
                            ' W_N_W also passes checkresult; every other action passes an empty
                            ' string.
                            If sAction = "W_N_W" Then
                                WorkspaceLibrary.WKSChangeReportState("reqr", "reqr_result", _
                                        gPguid, sReqrGuid, _
                                        sWorkGuid, sState, sActionType, sAction, sIfContinue, _
                                        editlib.WEGetControlValue("checkresult", 12), "")
                            Else
                                WorkspaceLibrary.WKSChangeReportState("reqr", "reqr_result", _
                                        gPguid, sReqrGuid, _
                                        sWorkGuid, sState, sActionType, sAction, sIfContinue, "", "")
                            End If
                            ' Only W_N_W adds the C5 log entry, after the C42 modify log already
                            ' written above.
                            Select Case sAction
                                Case "W_N_W"
                                    WriteLog2("REQR", ptLOG_C5, 3, sWorkGuid)

                            End Select
                    End Select

                Case "REPORT_DELETE"
                    ' The work is unassigned from reqr_result before the state change runs.
                    WorkspaceLibrary.WKSUnassignWork("reqr_result", sWorkGuid)
                    WorkspaceLibrary.WKSChangeReportState("reqr", "reqr_result", _
                                    gPguid, sReqrGuid, _
                                    sWorkGuid, sState, sActionType, sAction, sIfContinue, "", "")
                ' Saves the edited fields like submit, but writes no log and passes no extra value
                ' to the state change.
                Case "REPORT_EDITP"
                    strSql = "update reqr_result set " & editlib.WEBuildUpdateSQL & " where gguid='" & Replace(sResultGuid & "", "'", "''") & "'"
                    db.ExecuteSQL("", strSql)
                    WorkspaceLibrary.WKSChangeReportState("reqr", "reqr_result", _
                                    gPguid, sReqrGuid, _
                                    sWorkGuid, sState, sActionType, sAction, sIfContinue, "", "")
                ' Only the state changes here. An action type not listed falls through after the
                ' files are saved.
                Case "REPORT_UNLOCK"
                    WorkspaceLibrary.WKSChangeReportState("reqr", "reqr_result", _
                                    gPguid, sReqrGuid, _
                                    sWorkGuid, sState, sActionType, sAction, sIfContinue, "", "")

            End Select
        End If
    End Sub
#End Region


End Class
