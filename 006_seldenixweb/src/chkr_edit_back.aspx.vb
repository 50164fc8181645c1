Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports seldenix.business
Imports seldenix.common

''' <summary>
''' Handles the posted edit form for one chkr record. It reads every field through the upload
''' helper, prepares the inherited edit setup and loads and parses the posted values into editlib.
''' It then compares the state posted with the form against the workflow's current state for the
''' record. If they differ, it only builds a warning and stops. Otherwise it inserts, updates,
''' deletes or changes the state of the record according to the action type, usually ending in
''' WorkflowLibrary.WKSChangeState. For MODIFY with action C_N_Y it can also create or pick a task
''' and link it to the record as work.
''' </summary>
Public Class chkr_edit_back
    Inherits business.CheckFormSetup
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Runs on Init, before Page_Load; the designer method it calls has an empty body, so nothing
    ''' is set up here.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    '=========================================================================================
    Public uploadlib As New upload
    ''' <summary>
    ''' Used only in the C_N_Y branch to create a new task, whose returned key then becomes
    ''' newTaskGuid.
    ''' </summary>
    Public tasklib As New business.TaskPage
    '=========================================================================================
    '表单对象定义
    '-----------------------------------------------------------------------------------------
    Public sActionType, sAction, sContinueAdd, sIfContinue, gPguid, gUguid, sChkrGuid, sWorkGuid, sState, sNewState As Object
    Public sBugrGuid As Object
    ''' <summary>
    ''' Holds either the key returned by tasklib.addTask or the existing task key posted in
    ''' sel_task; either way it is passed to WKSAssignWork.
    ''' </summary>
    Public newTaskGuid As Object
    '计划工作信息
    Public sTiidp, sNodeType, sVguid, sTaskname, sTaskphase, sTasktp, sUguid_ms, sUguid_wk, sUguid_cn, sCalType, sDur, sTrace As Object
    ''' <summary>
    ''' These task fields are filled only when the form asks for a new task, and they go straight
    ''' into tasklib.addTask.
    ''' </summary>
    Public sTaskMemo, sPriority, sSeverity, sDtbegin, sDtend, sDtbegin_act, sDtend_act As Object


    '页面变量
    Public strSql, objRst, sLockFlag, sStateChanged, bDeleteFlag, sNoRecordMsg As Object
    Public bNeedReload As Object

    '------------------------------------------------------------------------------------
    '当前页面所在的菜单链接
    Public sFromLink As Object

    ''' <summary>
    ''' Filled from sel_tasktp and passed to addTask as the task type.
    ''' </summary>
    Public sTasktype As Object
    ''' <summary>
    ''' Order matters here: header and login check, then reading input, then edit setup and parsing,
    ''' then the state comparison, then the action that saves data.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()
        ' Cleared on every request so the warning branch runs only when this request finds a state
        ' mismatch.
        sStateChanged = ""
        '---------------------------------------------------------------------------------------

        gPguid = utils.getLastPCd()
        ' Login user key, later passed to addTask.
        gUguid = utils.getLoginInfo("gguid")
        ' Every field below is read through uploadlib, so the request must be processed before the
        ' first getForm call.
        uploadlib.doRequest()

        ' Both values are uppercased, with & "" turning a missing field into an empty string. So
        ' the Case labels compared against them, such as "SUBMIT" and "C_N_Y", must be written in
        ' capitals.
        sActionType = UCase(uploadlib.getForm("acttype") & "")
        sAction = UCase(uploadlib.getForm("act") & "")
        ' Empty when a new record is submitted; the SUBMIT branch replaces it with a generated
        ' key.
        sChkrGuid = uploadlib.getForm("cguid") & ""
        sContinueAdd = uploadlib.getForm("continueadd") & ""
        sIfContinue = uploadlib.getForm("ifcontinue") & ""
        sFromLink = uploadlib.getForm("link") & ""

        ' Must run before any editlib call below; it receives the form name and the relative path
        ' prefix.
        chkr_edit_init(gPguid, gUguid, "frmbgadd", "../", Me)

        '---------------------------------------------------------------------------------------
        editlib.WESetFormPosted(True)
        ' The action is loaded and the record key is set before WEParseData, so parsing sees both.
        editlib.WELoadAction(sActionType, sAction)
        editlib.WESetControlValue("fileguid", 16, sChkrGuid)
        editlib.WEParseData()
        If sActionType = "DELETE" Then
        Else
            If sActionType = "SUBMIT" Then
                ' Only a SUBMIT stores the parsed values in session; DELETE and the other action
                ' types skip this step.
                editlib.WESaveDataToSession()
            End If
        End If
        '下面进行状态检查
        editlib.WEAnalyseData()

        '发现並捕捉示警資訊:
        sState = editlib.WEGetControlValue("state", 12)
        ' Reads the record's current state from the workflow store, to compare it with the state
        ' posted when the form was rendered.
        sNewState = WorkflowLibrary.WKSGetState("chkr", sChkrGuid)
        ' Example: a MODIFY posted with state A while the store now holds B builds a warning
        ' naming B. InStr matches any action type containing CHANGESTATE, so those never raise
        ' this warning.
        If (InStr(sActionType, "CHANGESTATE") = 0) And Not (sState = sNewState) Then sStateChanged = utils.SFormat1(utils.getRes("pub_res", "gs_State_Changed"), utils.getCollInfo("pCHKRSTATE", sNewState, ""))

        ' When the state has changed, nothing is saved; sStateChanged keeps the warning text.
        If sStateChanged <> "" Then
            '程式被同時操作，資料狀態已改變，需重新傳回狀態改變示警及
            '最新狀態代碼，否則無法找到作業選項；不可將作業代碼清空，
            '否則程式無法判斷是否因為重複送出表單，程式會誤以為已狀
            '態改變不可更動
        Else
            Select Case sActionType
                ' No action type: nothing is written, and only the workflow state call runs, with
                ' an empty extra value.
                Case ""
                    '请示基本信息
                    WorkflowLibrary.WKSChangeState("chkr", gPguid, sChkrGuid, sState, sActionType, sAction, sIfContinue, "", "")

                Case "SUBMIT"
                    ' A new key is generated and first inserted as a bare row, so the update below
                    ' and saveAllFile can address it.
                    sChkrGuid = utils.GetGGUID()
                    ' Puts the new key into the editor in place of the empty one that was posted.
                    editlib.WESetControlValue("fileguid", 16, sChkrGuid)
                    ' Doubling single quotes keeps the key a valid SQL string literal.
                    strSql = "insert into chkr(gguid) values('" & Replace(sChkrGuid & "", "'", "''") & "')"
                    db.ExecuteSQL("", strSql)
                    '保存上传的附件              
                    uploadlib.saveAllFile("CHKR", sChkrGuid)
                    ' WEBuildUpdateSQL supplies the column assignments from the parsed form.
                    strSql = "update chkr set " & editlib.WEBuildUpdateSQL() & " where gguid='" & Replace(sChkrGuid & "", "'", "''") & "'"
                    db.ExecuteSQL("", strSql)

                    utils.WriteLog2("CHKR", ptLOG_CADD(), 3, sChkrGuid)
                    ' For a submit, the chkroutline value is passed to the workflow as its extra
                    ' argument.
                    WorkflowLibrary.WKSChangeState("chkr", gPguid, sChkrGuid, sState, sActionType, sAction, sIfContinue, editlib.WEGetControlValue("chkroutline", 12), "")
                ' Attachments and field updates are saved before the workflow state changes.
                Case "MODIFY"
                    '保存上传的附件
                    uploadlib.saveAllFile("CHKR", sChkrGuid)

                    strSql = "update chkr set " & editlib.WEBuildUpdateSQL() & " where gguid='" & Replace(sChkrGuid & "", "'", "''") & "'"
                    db.ExecuteSQL("", strSql)
                    Select Case sAction
                        ' Passes the checkresult value to the state change, writes a log entry,
                        ' and then may link a task.
                        Case "C_N_Y"
                            WorkflowLibrary.WKSChangeState("chkr", gPguid, sChkrGuid, sState, sActionType, sAction, sIfContinue, editlib.WEGetControlValue("checkresult", 12), "")
                            utils.WriteLog2("CHKR", ptLOG_C3(), 3, sChkrGuid)
                            ' A task is linked only when ifcontinue is Y and the form either asks
                            ' for a new task or names an existing one.
                            If sIfContinue = "Y" And (uploadlib.getForm("addnewtask") & "" = "Y" Or uploadlib.getForm("sel_task") <> "") Then
                                If uploadlib.getForm("addnewtask") & "" = "Y" Then
                                    sTiidp = uploadlib.getForm("sltTGuid") & ""
                                    sDur = uploadlib.getForm("txt_dur") & ""
                                    ' An empty duration becomes "0" before it reaches addTask.
                                    If sDur = "" Then sDur = "0"
                                    ' Any non-empty chkTrace value is stored as Y; a missing one
                                    ' becomes N.
                                    sTrace = uploadlib.getForm("chkTrace") & ""
                                    If sTrace = "" Then
                                        sTrace = "N"
                                    Else
                                        sTrace = "Y"
                                    End If
                                    sNodeType = uploadlib.getForm("optNodeType") & ""
                                    sVguid = uploadlib.getForm("sel_ver") & ""
                                    sTaskname = uploadlib.getForm("txt_name") & ""
                                    sTaskphase = uploadlib.getForm("sel_taskphase") & ""
                                    sUguid_ms = uploadlib.getForm("sel_user_ms") & ""
                                    sUguid_wk = uploadlib.getForm("sel_user_wk") & ""
                                    sUguid_cn = uploadlib.getForm("sel_user_cn") & ""
                                    sCalType = uploadlib.getForm("sel_caltype") & ""

                                    sDtbegin = uploadlib.getForm("txtdtbegin") & ""
                                    sDtend = uploadlib.getForm("txtdtend") & ""

                                    ' The actual begin and end dates start out equal to the
                                    ' planned ones.
                                    sDtbegin_act = sDtbegin
                                    sDtend_act = sDtend
                                    sTaskMemo = uploadlib.getForm("ta_memo") & ""
                                    sDur = uploadlib.getForm("txt_dur") & ""
                                    If sDur = "" Then sDur = "0"
                                    sTrace = uploadlib.getForm("chkTrace") & ""
                                    If sTrace = "" Then
                                        sTrace = "N"
                                    Else
                                        sTrace = "Y"
                                    End If
                                    sPriority = uploadlib.getForm("sel_priority") & ""
                                    sSeverity = uploadlib.getForm("sel_severity") & ""
                                    sTasktype = uploadlib.getForm("sel_tasktp") & ""

                                    newTaskGuid = tasklib.addTask(gPguid, sTiidp, sNodeType, sVguid, sTaskname, sTaskphase, sUguid_ms, sUguid_wk, sUguid_cn, sDur, sCalType, sDtbegin, sDtend, sTrace, sTaskMemo, sTasktype, sDtbegin_act, sDtend_act, "P", gUguid, "0", sPriority, sSeverity)
                                Else
                                    ' An existing task was chosen, so its key is used as is.
                                    newTaskGuid = uploadlib.getForm("sel_task") & ""
                                End If

                                ' The work key returned here ties the chosen task to this record
                                ' and drives the report state change that follows.
                                sWorkGuid = WorkflowLibrary.WKSAssignWork("CHKR", newTaskGuid, sChkrGuid)
                                WorkflowLibrary.WKSChangeReportState("chkr", "chkr_result", gPguid, sChkrGuid, sWorkGuid, "P", "REPORT_SUBMIT", ("W__P"), sIfContinue, "", "")
                            End If
                        ' These actions also pass checkresult but skip the log entry and task
                        ' linking done for C_N_Y.
                        Case "C_N_W", "C_N_Z"
                            WorkflowLibrary.WKSChangeState("chkr", gPguid, sChkrGuid, sState, sActionType, sAction, sIfContinue, editlib.WEGetControlValue("checkresult", 12), "")
                        Case Else
                            WorkflowLibrary.WKSChangeState("chkr", gPguid, sChkrGuid, sState, sActionType, sAction, sIfContinue, "", "")
                    End Select
                    ' Only C_N_W gets a log entry here; C_N_Y was logged above.
                    Select Case sAction
                        Case "C_N_W"
                            utils.WriteLog2("CHKR", ptLOG_C2(), 3, sChkrGuid)
                    End Select
                Case "CHANGESTATE"
                    ' Passes the state value read with type 16, not the type 12 read earlier.
                    WorkflowLibrary.WKSChangeState("chkr", gPguid, sChkrGuid, sState, sActionType, sAction, sIfContinue, editlib.WEGetControlValue("state", 16), "")
                ' Saves attachments and fields like MODIFY, without any action-specific handling.
                Case "EDITP"
                    '保存上传的附件
                    uploadlib.saveAllFile("CHKR", sChkrGuid)
                    strSql = "update chkr set " & editlib.WEBuildUpdateSQL() & " where gguid='" & Replace(sChkrGuid & "", "'", "''") & "'"
                    db.ExecuteSQL("", strSql)
                    WorkflowLibrary.WKSChangeState("chkr", gPguid, sChkrGuid, sState, sActionType, sAction, sIfContinue, "", "")
                Case "DELETE"
                    ' Child rows and the record are removed before the state call and the delete
                    ' log entry.
                    ChkrDel(sChkrGuid)
                    WorkflowLibrary.WKSChangeState("chkr", gPguid, sChkrGuid, sState, sActionType, sAction, sIfContinue, "", "")
                    utils.WriteLog2("CHKR", ptLOG_CDEL(), 3, sChkrGuid)
                Case "UNLOCK"
                    WorkflowLibrary.WKSChangeState("chkr", gPguid, sChkrGuid, sState, sActionType, sAction, sIfContinue, "", "")
            End Select

        End If
    End Sub
    ''' <summary>
    ''' Removes a chkr record and what depends on it: comments and their files, state history,
    ''' result files and rows, work rows and attachments. It then deletes the record itself and
    ''' blanks any bugr reference to it. An empty key does nothing.
    ''' </summary>
    Function ChkrDel(ByVal strBguid)
        If strBguid <> "" Then
            '删除评论及状态变迁
            DelPtestFile("COMMENT", strBguid)
            strSql = "delete from prm_comments where objguid= '" & Replace(strBguid & "", "'", "''") & "'"
            db.ExecuteSQL("", strSql)
            strSql = "delete from prm_state_his where mainguid= '" & Replace(strBguid & "", "'", "''") & "'"
            db.ExecuteSQL("", strSql)

            DelPtestFile("CHKRT", strBguid)

            '删除检查结果表
            strSql = "delete from chkr_result where chkrguid= '" & Replace(strBguid & "", "'", "''") & "'"
            db.ExecuteSQL("", strSql)
            ' Must run before prm_works is cleared, because the subquery finds results through the
            ' work rows.
            strSql = "delete from chkr_result where wguid in (select gguid from prm_works where mainguid='" & Replace(strBguid & "", "'", "''") & "')"
            db.ExecuteSQL("", strSql)

            '删除检查工作表
            strSql = "delete from prm_works where mainguid= '" & Replace(strBguid & "", "'", "''") & "'"
            db.ExecuteSQL("", strSql)

            '删除附件
            uploadlib.delAllFile("CHKR", strBguid)
            '删除检查单本身的信息
            strSql = "delete from chkr where gguid = '" & Replace(strBguid & "", "'", "''") & "'"
            db.ExecuteSQL("", strSql)
            '将变更请求中对应的检查单赋空
            strSql = "update bugr set chkrguid='' where chkrguid='" & Replace(strBguid & "", "'", "''") & "'"
            db.ExecuteSQL("", strSql)
        End If
    End Function
End Class
