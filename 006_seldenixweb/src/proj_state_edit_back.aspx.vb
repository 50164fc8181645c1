Imports System.Data.SqlClient
Imports System.Web.mail
Imports seldenix.common
Imports seldenix.license
Imports seldenix.business
Public Class proj_state_edit_back
    Inherits seldenix.business.EstimateService
    ''' <summary>
    ''' sActionType and sAction are upper-cased when read, so the Select Case in Page_Load and
    ''' getChangeData compare against upper-case literals only.
    ''' </summary>
    Public sActionType, sAction, sContinueAdd, sIfContinue, gPguid, gUguid
    Public sProjsGuid, sState, sNewState, newTaskGuid, sTiidp, sNodeType, sVguid '---增加VGUID，用来判定ONE_PROJ（多个计划）模式下对应的版本
    ''' <summary>
    ''' strSql and objRst are shared by every method here. getChangeData, getSadminChange and
    ''' getPadminChange each overwrite them, so neither keeps its value across those calls.
    ''' sStateChanged stays empty unless the stored state no longer matches the posted one, and a
    ''' non-empty value blocks every write in Page_Load.
    ''' </summary>
    Public strSql, objRst, sLockFlag, sStateChanged, bDeleteFlag, sNoRecordMsg, sFromLink
    Public sTasktype
    '取任务总数
    Public mlngTotalRds
    Public uploadlib As New upload
    Public tasklib As New TaskPage

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Header output and the login check run before any form value is read, so an
        ' unauthenticated request gets no further than this.
        utils.WriteAspHeader()
        utils.LoginCheck()

        '设置标志
        sStateChanged = ""
        '得到供应商GUID和合作伙伴GUID
        gPguid = uploadlib.getForm("pguid") & ""

        '如果我对多个客户(没有指定PGUID),则取出上一次访问的客户
        If gPguid = "" Then
            ' Without a pguid on the form, the last one the user visited is used, so later queries
            ' and workflow calls still have a provider key.
            gPguid = utils.getLastPCd()
        End If
        gUguid = utils.getLoginInfo("gguid")

        '处理Multipart表单(必须首先进行处理) 
        '在barframe.par中放置uploadfile,saveall标志
        '得到来自frmbgAdd的各个参数
        uploadlib.doRequest()
        ' Appending an empty string turns a missing form field into "" rather than Nothing, so the
        ' comparisons below work on a plain string.
        sActionType = UCase(uploadlib.getForm("acttype") & "")
        sAction = UCase(uploadlib.getForm("act") & "")

        '得到ProjsGuid
        sProjsGuid = uploadlib.getForm("eguid") & ""
        sContinueAdd = uploadlib.getForm("continueadd") & "" '是否继续增加
        sIfContinue = uploadlib.getForm("ifcontinue") & ""   '是否递阶建立子项目
        sFromLink = uploadlib.getForm("link") & ""

        '初始化对象
        proj_state_edit_init(gPguid, gUguid, "frmbgadd", "../", Me)
        '设置为已Post值
        editlib.WESetFormPosted(True)
        '装入动作信息
        editlib.WELoadAction(sActionType, sAction)
        '初始化各个控件为预定值

        editlib.WESetControlValue("fileguid", 16, sProjsGuid)
        '解析提交的数据
        editlib.WEParseData()
        ' Only a SUBMIT keeps the parsed data in Session; other action types use it for this
        ' request only.
        If sActionType = "SUBMIT" Then
            '保存提交数据到Session中
            editlib.WESaveDataToSession()
        End If
        '分析数据的合法性
        editlib.WEAnalyseData()


        ' sState is the state the form carried when it was posted, and sNewState is the state
        ' stored now. If they differ and the action type does not contain CHANGESTATE,
        ' sStateChanged gets a formatted message and the Select below is skipped. For example, a
        ' MODIFY posted with state N against a stored state W saves nothing.
        sState = editlib.WEGetControlValue("state", 12)
        sNewState = Workflow.WKSGetState("proj_state", sProjsGuid)
        ' InStr returning 0 means "CHANGESTATE" is not in the action type, so explicit state
        ' changes skip this stale-state check.
        If (InStr(sActionType, "CHANGESTATE") = 0) And (sState <> sNewState) Then
            '标识状态已经被改变了
            sStateChanged = utils.SFormat1(utils.getRes("pub_res", "gs_State_Changed"), utils.getCollInfo("PROJECTSTATE", sNewState, ""))
        End If

        sVguid = uploadlib.getForm("vguid")

        ' Counts open (state 'N') PROJ_STATE reports for the same provider and version. The result
        ' decides whether a P_O_W action may go ahead.
        strSql = "select count(*) from proj_state where pguid="
        strSql = strSql & utils.SqlEncode(gPguid) & " and vguid="
        strSql = strSql & utils.SqlEncode(sVguid)
        strSql = strSql & " and state='N' and report_type= " & utils.SqlEncodeUnicode("PROJ_STATE")

        mlngTotalRds = db.getSQLCount2("", strSql)

        ' If at least one such report exists, a P_O_W request leaves the page here, before any
        ' insert, update or workflow call.
        If mlngTotalRds <> 0 And sAction = "P_O_W" Then
            Exit Sub
        End If

        If (sStateChanged = "") Then

            ' Every branch ends with Workflow.WKSChangeState using the same leading arguments. The
            ' branches differ in the database work done first and in what is passed as the eighth
            ' argument.
            Select Case sActionType
                ' An empty action type is a pure state transition with no row or file changes.
                Case ""
                    ' 是状态间的转换
                    Workflow.WKSChangeState("proj_state", gPguid, sProjsGuid, sState, sActionType, sAction, sIfContinue, "", "")
                Case "SUBMIT"
                    ' A new id is generated and written back into the fileguid control, so the
                    ' saved files, the insert and the update all use the same key.
                    sProjsGuid = utils.GetGGUID()
                    editlib.WESetControlValue("fileguid", 16, sProjsGuid)

                    ' The row is created with only its id and report type. The update below fills
                    ' the other columns from the form, and it needs this row to exist first.
                    strSql = "insert into proj_state(gguid,report_type) values('" & sProjsGuid & "'," & utils.SqlEncodeUnicode("PROJ_STATE") & ")"

                    db.ExecuteSQL("", strSql)

                    ' Uploaded files are stored under the PROJ category with the new id before the
                    ' column update runs.
                    uploadlib.saveAllFile("PROJ", sProjsGuid)
                    strSql = "update proj_state set " & editlib.WEBuildUpdateSQL() & " where gguid='" & sProjsGuid & "'"
                    db.ExecuteSQL("", strSql)
                    Workflow.WKSChangeState("proj_state", gPguid, sProjsGuid, sState, sActionType, sAction, sIfContinue, "", "")

                Case "MODIFY"
                    uploadlib.saveAllFile("PROJ", sProjsGuid)
                    ' The record id is HTML-encoded before being written to the response.
                    Response.Write(Server.HtmlEncode(sProjsGuid & ""))
                    Dim sChangeData
                    ' getChangeData must run before the update, because it compares the stored row
                    ' with the posted values; after the update the differences would be gone. The
                    ' resulting text goes to the workflow as the eighth argument.
                    sChangeData = getChangeData()
                    strSql = "update proj_state set " & editlib.WEBuildUpdateSQL() & " where gguid=" & utils.SqlEncode(sProjsGuid)

                    db.ExecuteSQL("", strSql)
                    Workflow.WKSChangeState("proj_state", gPguid, sProjsGuid, sState, sActionType, sAction, sIfContinue, sChangeData, "")

                Case "CHANGESTATE"
                    ' For an explicit state change, the state control's value is read with code 16
                    ' and passed as the eighth argument.
                    Workflow.WKSChangeState("proj_state", gPguid, sProjsGuid, sState, sActionType, sAction, sIfContinue, editlib.WEGetControlValue("state", 16), "")

                Case "EDITP"
                    ' Same steps as MODIFY but without collecting change text or echoing the id.
                    uploadlib.saveAllFile("PROJ", sProjsGuid)
                    strSql = "update proj_state set " & editlib.WEBuildUpdateSQL() & " where gguid=" & utils.SqlEncode(sProjsGuid)
                    db.ExecuteSQL("", strSql)
                    Workflow.WKSChangeState("proj_state", gPguid, sProjsGuid, sState, sActionType, sAction, sIfContinue, "", "")

                Case "DELETE"
                    ' The rows and files are removed first; the workflow is then told about the
                    ' deletion using the same id.
                    EstiDel(sProjsGuid)
                    Workflow.WKSChangeState("proj_state", gPguid, sProjsGuid, sState, sActionType, sAction, sIfContinue, "", "")

                Case "UNLOCK"
                    Workflow.WKSChangeState("proj_state", gPguid, sProjsGuid, sState, sActionType, sAction, sIfContinue, "", "")
            End Select
        End If  '如果状态没有改变
    End Sub
   

    '实际删除
    Function EstiDel(ByVal strEguid)
        Dim strSql

        If strEguid <> "" Then
            MyBase.DelPtestFile("COMMENT", strEguid)

            strSql = "delete from prm_comments where objguid= " & utils.SqlEncode(strEguid)
            db.ExecuteSQL("", strSql)

            strSql = "delete from prm_state_his where mainguid= " & utils.SqlEncode(strEguid)
            db.ExecuteSQL("", strSql)

            uploadlib.delAllFile("PROJ", strEguid)

            strSql = "delete from proj_state where gguid = " & utils.SqlEncode(strEguid)
            db.ExecuteSQL("", strSql)
        End If

    End Function

    ''' <summary>
    ''' Re-reads the record and picks a comparer by sAction. P__N, P_N_N and P_W_N compare the full
    ''' report fields, while P_N_O, P_N_W and P_O_W compare only confirm_memo. Any other action, or
    ''' a missing row, returns "". A non-zero return from OpenDbRst is treated as failure and ends
    ''' the response.
    ''' </summary>
    Function getChangeData()
        strSql = "select * from proj_state where gguid=" & utils.SqlEncode(sProjsGuid)
        Dim sChange
        sChange = ""
        If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
            Response.Write("DataBase Error!")
            Response.End()
        End If
        If Not objRst.eof Then
            Select Case sAction
                Case "P__N"
                    sChange = getPadminChange()
                Case "P_N_O"
                    sChange = getSadminChange()
                Case "P_N_N"
                    sChange = getPadminChange()
                Case "P_N_W"
                    sChange = getSadminChange()
                Case "P_W_N"
                    sChange = getPadminChange()
                Case "P_O_W"
                    sChange = getSadminChange()
                Case Else
                    sChange = ""
            End Select
            Return sChange
        End If
        Return sChange

    End Function
    '高层领导修改
    Function getSadminChange()
        strSql = "select confirm_memo from proj_state where gguid=" & utils.SqlEncode(sProjsGuid)
        Dim sChange
        sChange = ""
        If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
            Response.Write("DataBase Error!")
            Response.End()
        End If
        If Not objRst.eof Then
            If objRst("confirm_memo").value.ToString() & "" <> editlib.WEGetControlValue("confirm_memo", 12).ToString() & "" Then
                sChange = sChange & utils.getRes("ptest_res", "pt_MEMO_CONF") & ":" & objRst("confirm_memo").value.ToString() & "=>" & editlib.WEGetControlValue("confirm_memo", 12) & "  "
            End If
        End If
        Return sChange

    End Function
    '主管领导修改返回记录
    Function getPadminChange()
        strSql = "select estimate_chance,report_date,production,problem,impact_promise,key_action,resource_state,"
        strSql = strSql & "review_memo,backup_memo,config_manage_memo,risk_memo,comm_memo, cooperate_memo,"
        strSql = strSql & "team_memo,need_support,correct_step from proj_state where gguid=" & utils.SqlEncode(sProjsGuid)
        Dim sChange
        sChange = ""
        If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
            Response.Write("DataBase Error!")
            Response.End()
        End If
        If Not objRst.eof Then
            ' DBNull.ToString yields an empty string, so a NULL column and an empty posted value
            ' compare equal and are not reported.
            If objRst("estimate_chance").value.ToString() & "" <> editlib.WEGetControlValue("estimate_chance", 12).ToString() & "" Then
                sChange = sChange & utils.getRes("cateman_res", "REPORTTIME_name") & ":" & objRst("estimate_chance").value.ToString() & "=>" & editlib.WEGetControlValue("estimate_chance", 12) & "  "
            End If
            If objRst("production").value.ToString() & "" <> editlib.WEGetControlValue("production", 12).ToString() & "" Then
                sChange = sChange & utils.getRes("pman_res", "pmProduction") & ":" & objRst("production").value.ToString() & "=>" & editlib.WEGetControlValue("production", 12) & "  "
            End If
            If objRst("problem").value.ToString() & "" <> editlib.WEGetControlValue("problem", 12) Then
                sChange = sChange & utils.getRes("pman_res", "pmProblem") & ":" & objRst("problem").value.ToString() & "=>" & editlib.WEGetControlValue("problem", 12) & "  "
            End If
            If objRst("impact_promise").value.ToString() & "" <> editlib.WEGetControlValue("impact_promise", 12).ToString() & "" Then
                sChange = sChange & utils.getRes("pman_res", "pmImpact_promise") & ":" & objRst("impact_promise").value.ToString() & "=>" & editlib.WEGetControlValue("impact_promise", 12) & "  "
            End If
            If objRst("key_action").value.ToString() & "" <> editlib.WEGetControlValue("key_action", 12).ToString() & "" Then
                sChange = sChange & utils.getRes("pman_res", "pmKey_action") & ":" & objRst("key_action").value.ToString() & "=>" & editlib.WEGetControlValue("key_action", 12) & "  "
            End If
            If objRst("resource_state").value.ToString() & "" <> editlib.WEGetControlValue("resource_state", 12).ToString() & "" Then
                sChange = sChange & utils.getRes("pman_res", "pmResource_state") & ":" & objRst("resource_state").value.ToString() & "=>" & editlib.WEGetControlValue("resource_state", 12) & "  "
            End If
            ' Both dates go through FmtTime100 before comparing, so only differences that survive
            ' that formatting are reported. The logged old and new values are shown in the same
            ' format.
            If utils.FmtTime100(objRst("report_date").value.ToString() & "") <> utils.FmtTime100(editlib.WEGetControlValue("report_date", 12).ToString() & "") Then
                sChange = sChange & utils.getRes("pman_res", "msVC_BugrDate") & ":" & utils.FmtTime100(objRst("report_date").value.ToString()) & "=>" & utils.FmtTime100(editlib.WEGetControlValue("report_date", 12)) & "  "
            End If
            If objRst("review_memo").value.ToString() & "" <> editlib.WEGetControlValue("review_memo", 12).ToString() & "" Then
                sChange = sChange & utils.getRes("pman_res", "pmReview_memo") & ":" & objRst("review_memo").value.ToString() & "=>" & editlib.WEGetControlValue("review_memo", 12) & "  "
            End If
            If objRst("backup_memo").value.ToString() & "" <> editlib.WEGetControlValue("backup_memo", 12).ToString() & "" Then
                sChange = sChange & utils.getRes("pman_res", "pmBackup_memo") & ":" & objRst("backup_memo").value.ToString() & "=>" & editlib.WEGetControlValue("backup_memo", 12) & "  "
            End If
            If objRst("config_manage_memo").value.ToString() & "" <> editlib.WEGetControlValue("config_manage_memo", 12).ToString() & "" Then
                sChange = sChange & utils.getRes("pman_res", "pmConfig_manage_memo") & ":" & objRst("config_manage_memo").value.ToString() & "=>" & editlib.WEGetControlValue("config_manage_memo", 12) & "  "
            End If
            If objRst("risk_memo").value.ToString() & "" <> editlib.WEGetControlValue("risk_memo", 12).ToString() & "" Then
                sChange = sChange & utils.getRes("pman_res", "pmRisk_memo") & ":" & objRst("risk_memo").value.ToString() & "=>" & editlib.WEGetControlValue("risk_memo", 12) & "  "
            End If
            If objRst("comm_memo").value.ToString() & "" <> editlib.WEGetControlValue("comm_memo", 12).ToString() & "" Then
                sChange = sChange & utils.getRes("pman_res", "pmComm_memo") & ":" & objRst("comm_memo").value.ToString() & "=>" & editlib.WEGetControlValue("comm_memo", 12) & "  "
            End If
            If objRst("cooperate_memo").value.ToString() & "" <> editlib.WEGetControlValue("cooperate_memo", 12).ToString() & "" Then
                sChange = sChange & utils.getRes("pman_res", "pmCooperate_memo") & ":" & objRst("cooperate_memo").value.ToString() & "=>" & editlib.WEGetControlValue("cooperate_memo", 12) & "  "
            End If

            ' The remaining columns follow the same pattern, each adding its resource label and
            ' old and new values only when they differ.
            If objRst("team_memo").value.ToString() & "" <> editlib.WEGetControlValue("team_memo", 12).ToString() & "" Then
                sChange = sChange & utils.getRes("pman_res", "pmTeam_memo") & ":" & objRst("team_memo").value.ToString() & "=>" & editlib.WEGetControlValue("team_memo", 12) & "  "
            End If
            If objRst("need_support").value.ToString() & "" <> editlib.WEGetControlValue("need_support", 12).ToString() & "" Then
                sChange = sChange & utils.getRes("pman_res", "pmNeed_support") & ":" & objRst("need_support").value.ToString() & "=>" & editlib.WEGetControlValue("need_support", 12) & "  "
            End If
            If objRst("correct_step").value.ToString() & "" <> editlib.WEGetControlValue("correct_step", 12).ToString() & "" Then
                sChange = sChange & utils.getRes("pman_res", "pmCorrect_step") & ":" & objRst("correct_step").value.ToString() & "=>" & editlib.WEGetControlValue("correct_step", 12) & "  "
            End If
        End If
        ' The result is empty when the row is missing or nothing changed.
        Return sChange
    End Function

End Class
