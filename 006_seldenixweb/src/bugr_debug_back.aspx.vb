' Processes the posted bug debug/result form. Every posted field is read through the upload helper
' and loaded into editlib. The form's state is compared with the work item's current state in
' prm_works. If the two match, the page saves any uploaded files and runs the branch for the
' action type. A branch may update bugr_resulta and bugr, change the report state through wkslib
' and write a log entry. All values pass between these steps through page-level public fields, and
' a modify with action W_N_Y can also create or pick a task and assign new work to it.
Imports System
Imports System.Web
Imports seldenix.common
Imports seldenix.business

Public Class bugr_debug_back
Inherits seldenix.business.bugr

    ''' <summary>
    ''' Fields declared without As are late-bound Object values, so the string comparisons below
    ''' rely on the &amp; "" conversions made when they are filled.
    ''' </summary>
    Public sActionType, sAction, sContinueAdd, sIfContinue
    Public gPguid, gUguid
    Public sBugrGuid, sWorkGuid, sNewWorkGuid, sTaskGuid, sResultGuid
    Public sState, sNewState, newTaskGuid

    Public sTiidp, sNodeType, sVguid, sTaskname, sTaskphase, sTasktp, sUguid_ms, sUguid_wk, sUguid_cn
    Public sCalType, sDur, sTrace, sTaskMemo, sPriority, sSeverity, sDtbegin, sDtend, sDtbegin_act, sDtend_act

    Public strSql, objRst, changetoversion
    Public objRst1
    Public sLockFlag, sStateChanged, bDeleteFlag, sNoRecordMsg
    ''' <summary>
    ''' Every posted value in Page_Load is read through this helper, and only after doRequest has
    ''' been called on it.
    ''' </summary>
    Public uploadlib As New seldenix.common.upload
    Public tasklib As New seldenix.business.TaskPage

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        common.utils.WriteAspHeader()
        ' The login check comes before getLoginInfo reads the user guid.
        common.utils.LoginCheck()

        ' The state check sets this to a message when the state has changed; it stays empty
        ' otherwise, and only when it is empty does any action run.
        sStateChanged = ""
        gPguid = common.utils.getLastPCd()
        gUguid = common.utils.getLoginInfo("gguid")

        uploadlib.doRequest()
        ' UCase lets posted values match the upper-case Case labels whatever their case; & ""
        ' turns a missing field into an empty string.
        sActionType = UCase(uploadlib.getForm("acttype") & "")
        sAction = UCase(uploadlib.getForm("act") & "")

        sBugrGuid = uploadlib.getForm("bguid") & ""
        sWorkGuid = uploadlib.getForm("wguid") & ""
        sTaskGuid = uploadlib.getForm("tguid") & ""
        sResultGuid = uploadlib.getForm("resultguid") & ""
        sContinueAdd = uploadlib.getForm("continueadd") & ""
        sIfContinue = uploadlib.getForm("ifcontinue") & ""
        sState = uploadlib.getForm("state") & ""

        Call bugr_debug_init(gPguid, gUguid, "frmbgadd", "../")

        editlib.WESetFormPosted(True)
        editlib.WELoadAction(sActionType, sAction)
        ' The work guid is forced into the fileguid control before WEParseData runs, so the parsed
        ' data carries it.
        editlib.WESetControlValue("fileguid", 16, sWorkGuid)
        editlib.WEParseData()

        ' Saving to session happens before the state check, so it runs even when the action is
        ' later skipped.
        If sActionType = "REPORT_SUBMIT" Then
            editlib.WESaveDataToSession()
        End If

        ' Posted state "A" against stored state "B" builds a localized message naming "B", and the
        ' whole Select below is skipped.
        sNewState = wkslib.WKSGetState("prm_works", sWorkGuid)
        If sState <> sNewState Then
            sStateChanged = common.utils.SFormat1(common.utils.getRes("pub_res", "gs_State_Changed"), common.utils.getCollInfo("pBUGRSTATE", sNewState, ""))
        End If

        editlib.WESetControlValue("bugrcausestyle", 10, False)

        If sStateChanged = "" Then
            ' Uploaded files are saved under BUGRR for every non-empty action except a delete, and
            ' before any table update.
            If (sActionType <> "") And (sActionType <> "REPORT_DELETE") Then
                Call uploadlib.saveAllFile("BUGRR", sWorkGuid)

            End If
            Select Case sActionType
                ' With no action type, only the report state changes; no table is updated.
                Case ""
                    Call wkslib.WKSChangeReportState("bugr", "bugr_resulta", gPguid, _
                     sBugrGuid, sWorkGuid, sState, sActionType, sAction, sIfContinue, "", "")

                Case "REPORT_SUBMIT"
                    ' The SET list comes from the parsed form data, and quotes in the guid are
                    ' doubled, so a'b becomes a''b inside the literal.
                    strSql = "update bugr_resulta set " & editlib.WEBuildUpdateSQL() & " where gguid='" & Replace(sResultGuid, "'", "''") & "'"
                    Call common.db.ExecuteSQL("", strSql)

                    strSql = "update bugr set bugrcausestyle=" & common.utils.SqlEncodeUnicode(editlib.WEGetControlValue("bugrcausestyle", 12)) & _
                       ", vguidchange='" & Replace(editlib.WEGetControlValue("changetoversion", 12), "'", "''") & "'" & _
                       " where gguid='" & Replace(sBugrGuid, "'", "''") & "'"
                    Call common.db.ExecuteSQL("", strSql)

                    ' The log is written before the state change, and it is keyed by the work
                    ' guid.
                    Call common.utils.WriteLog2("BUGR", ptLOG_B4(), 3, sWorkGuid)
                    Call wkslib.WKSChangeReportState("bugr", "bugr_resulta", gPguid, _
                     sBugrGuid, sWorkGuid, sState, sActionType, sAction, sIfContinue, _
                     editlib.WEGetControlValue("changeoutline", 12), "")

                Case "REPORT_MODIFY"
                    strSql = "update bugr_resulta set " & editlib.WEBuildUpdateSQL() & " where gguid='" & Replace(sResultGuid, "'", "''") & "'"
                    Call common.db.ExecuteSQL("", strSql)

                    Select Case sAction
                        Case "W_N_Y"
                            ' A task step runs only when continuing is "Y" and either a new task
                            ' is requested or an existing task is selected.
                            If sIfContinue = "Y" And ((uploadlib.getForm("addnewtask") & "") = "Y" Or uploadlib.getForm("sel_task") <> "") Then
                                If (uploadlib.getForm("addnewtask") & "") = "Y" Then

                                    sTiidp = uploadlib.getForm("sltTGuid") & ""
                                    sDur = uploadlib.getForm("txt_dur") & ""
                                    ' An empty duration defaults to "0".
                                    If sDur = "" Then
                                        sDur = "0"
                                    End If
                                    sTrace = uploadlib.getForm("chkTrace") & ""
                                    ' Any non-empty checkbox value becomes "Y", and an absent one
                                    ' becomes "N".
                                    If sTrace = "" Then
                                        sTrace = "N"
                                    Else
                                        sTrace = "Y"
                                    End If
                                    sNodeType = uploadlib.getForm("optNodeType") & ""
                                    sVguid = uploadlib.getForm("sel_ver") & ""
                                    sTaskname = uploadlib.getForm("txt_name") & ""
                                    sTaskphase = uploadlib.getForm("sel_taskphase") & ""
                                    sTasktp = uploadlib.getForm("sel_tasktp") & ""
                                    sUguid_ms = uploadlib.getForm("sel_user_ms") & ""
                                    sUguid_wk = uploadlib.getForm("sel_user_wk") & ""
                                    sUguid_cn = uploadlib.getForm("sel_user_cn") & ""
                                    sCalType = uploadlib.getForm("sel_caltype") & ""
                                    sDtbegin = uploadlib.getForm("txtdtbegin") & ""
                                    sDtend = uploadlib.getForm("txtdtend") & ""
                                    ' The actual begin and end dates are taken from the planned
                                    ' dates.
                                    sDtbegin_act = sDtbegin
                                    sDtend_act = sDtend
                                    sTaskMemo = uploadlib.getForm("ta_memo") & ""

                                    ' txt_dur and chkTrace are read again with the same defaults,
                                    ' so sDur and sTrace end as above.
                                    sDur = uploadlib.getForm("txt_dur") & ""
                                    If sDur = "" Then
                                        sDur = "0"
                                    End If

                                    sTrace = uploadlib.getForm("chkTrace") & ""
                                    If sTrace = "" Then
                                        sTrace = "N"
                                    Else
                                        sTrace = "Y"
                                    End If

                                    sPriority = uploadlib.getForm("sel_priority") & ""
                                    sSeverity = uploadlib.getForm("sel_severity") & ""

                                    ' addTask returns the guid of the new task, which then
                                    ' receives the assigned work.
                                    newTaskGuid = tasklib.addTask( _
                                    gPguid, sTiidp, sNodeType, sVguid, sTaskname, sTaskphase, sUguid_ms, sUguid_wk, sUguid_cn, sDur, sCalType, sDtbegin, sDtend, sTrace, _
                                    sTaskMemo, sTasktp, sDtbegin_act, sDtend_act, "P", gUguid, "0", sPriority, sSeverity)

                                Else
                                    ' Without a new task, the guid of the selected existing task
                                    ' is used.
                                    newTaskGuid = uploadlib.getForm("sel_task") & ""
                                End If

                                ' The returned work guid for the task is submitted on bugr_resultb
                                ' with state "P" and action "W__P", separately from the current
                                ' work.
                                sNewWorkGuid = wkslib.WKSAssignWork("BUGRT", newTaskGuid, sBugrGuid)
                                Call wkslib.WKSChangeReportState("bugr", "bugr_resultb", gPguid, _
                                sBugrGuid, sNewWorkGuid, "P", "REPORT_SUBMIT", "W__P", sIfContinue, "", "")

                            End If

                            ' The current work's state changes whether or not a task was handled,
                            ' and the checkresult value goes into the outline argument.
                            Call wkslib.WKSChangeReportState("bugr", "bugr_resulta", gPguid, _
                            sBugrGuid, sWorkGuid, sState, sActionType, sAction, sIfContinue, _
                            editlib.WEGetControlValue("checkresult", 12), "")

                            ' Only the version change is written here; the cause style is left
                            ' unchanged.
                            strSql = "update bugr set vguidchange='" & Replace(editlib.WEGetControlValue("changetoversion", 12), "'", "''") & _
                                "' where gguid='" & Replace(sBugrGuid, "'", "''") & "'"
                            Call common.db.ExecuteSQL("", strSql)

                            Call common.utils.WriteLog2("BUGR", ptLOG_B6(), 3, sWorkGuid)

                        Case Else
                            ' Only W_N_W passes the checkresult value and writes a log; every
                            ' other action passes empty text and writes no log.
                            If sAction = "W_N_W" Then
                                Call wkslib.WKSChangeReportState("bugr", "bugr_resulta", gPguid, _
                                sBugrGuid, sWorkGuid, sState, sActionType, sAction, sIfContinue, _
                                editlib.WEGetControlValue("checkresult", 12), "")
                            Else
                                Call wkslib.WKSChangeReportState("bugr", "bugr_resulta", gPguid, _
                                sBugrGuid, sWorkGuid, sState, sActionType, sAction, sIfContinue, "", "")
                            End If

                            Select Case sAction
                                Case "W_N_W"
                                    Call common.utils.WriteLog2("BUGR", ptLOG_B5(), 3, sWorkGuid)
                            End Select
                    End Select

                Case "REPORT_DELETE"
                    ' The work is unassigned before its state changes, and the log is keyed by the
                    ' bug guid, not the work guid.
                    Call wkslib.WKSUnassignWork("bugr_resulta", sWorkGuid)

                    Call wkslib.WKSChangeReportState("bugr", "bugr_resulta", gPguid, _
                    sBugrGuid, sWorkGuid, sState, sActionType, sAction, sIfContinue, "", "")
                    Call common.utils.WriteLog2("BUGR", ptLOG_BDEL(), 3, sBugrGuid)

                Case "REPORT_EDITP"
                    ' This does the same result and cause-style updates as a submit, but leaves
                    ' vguidchange unchanged and writes no log.
                    strSql = "update bugr_resulta set " & editlib.WEBuildUpdateSQL() & " where gguid='" & Replace(sResultGuid, "'", "''") & "'"
                    Call common.db.ExecuteSQL("", strSql)

                    strSql = "update bugr set bugrcausestyle=" & common.utils.SqlEncodeUnicode(editlib.WEGetControlValue("bugrcausestyle", 12)) & _
                    " where gguid='" & Replace(sBugrGuid, "'", "''") & "'"
                    Call common.db.ExecuteSQL("", strSql)

                    Call wkslib.WKSChangeReportState("bugr", "bugr_resulta", gPguid, _
                    sBugrGuid, sWorkGuid, sState, sActionType, sAction, sIfContinue, "", "")

                ' Unlocking only changes the report state through wkslib.
                Case "REPORT_UNLOCK"
                    Call wkslib.WKSChangeReportState("bugr", "bugr_resulta", gPguid, _
                    sBugrGuid, sWorkGuid, sState, sActionType, sAction, sIfContinue, "", "")

            End Select
        End If ' If sStateChanged = "" Then

    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

End Class
