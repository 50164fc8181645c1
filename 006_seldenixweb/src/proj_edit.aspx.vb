Option Strict Off
Imports System.Web

Public Class proj_edit
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Late-bound fields shared by Page_Load, DeleteData and checkProjNameExsit. objRst is reused:
    ''' the record load in Page_Load fills it, and the duplicate-name scan in checkProjNameExsit
    ''' fills it again.
    ''' </summary>
    Protected sAction, sActionType, pguid, sProjGuid, sProjPcd, sProjName, sProjAdmin, sProjTestAdmin, sProjStatus, sProjDesc, sSortId, sProjStartTime, sProjEndTime, sPlanContractFee, sPlanWorkTimeFee, sPlanProjWorkTime, sPlanEventFee, sAllowPowerEdit, sAllowStateEdit, sReqrNotify, sChkrNotify, sBugrNotify, sBtime, sMtime, sIsValid, strSql, objRst, bSubmit, bAutoExtendBugrcd, sLockFlag, bDeleteFlag As Object
    ''' <summary>
    ''' sMsg holds the one message left after processing, and each later step that assigns it
    ''' overwrites the earlier value. bAddSuccess and sNoRecordMsg are set only by the ADD branch
    ''' and by DeleteData respectively.
    ''' </summary>
    Protected sMsg, msMsg, msLicenseError, sPadminGuid, sUguid, bAddSuccess, sNoRecordMsg, bProjExsit As Object
    ''' <summary>
    ''' One EditPage per request. Its actions and controls must all be registered before
    ''' WELoadAction runs, and loading, parsing and SQL building happen only after that.
    ''' </summary>
    Protected oedit As New seldenix.common.EditPage

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '-- CODEGEN: This method call is required by the Web Form Designer
        '-- Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The request passes through these steps in order: login check, permission gates, action
    ''' normalisation, EditPage setup, then either loading or parsing the data, a duplicate-name
    ''' check, the insert, update or delete, and finally a redirect after a successful submit.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '-- 页面初始化（每个页面必须首先调用此方法）
        common.utils.WriteAspHeader()

        '-- 用户登录检测，未登录转至登录页面

        common.utils.LoginCheck()


        '-- 获取参数
        pguid = Request.QueryString("pguid") & ""


        '-- 权限检测
        '-- 仅列表权，无查看权（即管理员），只允许浏览，不允许新建
        '-- 新建权，允许新建
        '-- 用户在此项目中时，允许查看。
        '-- 管理员（padmin,tadmin)在此项目中时，允许修改，删除。
        If Not (common.utils.getPerm("", "g_pcheck") Or common.utils.getPerm("", "sys_pbrow") Or common.utils.getPerm("", "sys_padmin") Or common.utils.getPerm("", "sys_paddnew")) Then
            ' A user holding none of the four global permissions still gets in if they are padmin
            ' or tadmin of this project, or if a sys_pmember row links them to it. Otherwise
            ' NoPermEnd is called with sys_pbrow.
            If Not (common.utils.getPerm(pguid, "padmin") Or common.utils.getPerm(pguid, "tadmin") Or UserInProj(common.utils.getLoginInfo("guid"), pguid)) Then
                common.utils.NoPermEnd("", "sys_pbrow")
            End If
        End If

        '-- 检测action
        sActionType = UCase(Request.QueryString("acttype") & "")
        ' Both values are upper-cased, so the comparisons below ignore case. If either one is
        ' missing, both fall back to VIEW; for example, act=edit with no acttype becomes VIEW/VIEW
        ' and skips the EDIT permission gate.
        sAction = UCase(Request.QueryString("act") & "")
        If sAction = "" Or sActionType = "" Then
            sActionType = "VIEW"
            sAction = "VIEW"
        End If

        '-- 修改、删除需管理员权限；新建需新建权
        If (sAction = "EDIT" Or sAction = "DELETE") And Not (common.utils.getPerm("", "g_pcheck") Or common.utils.getPerm("", "sys_padmin") Or common.utils.getPerm(pguid, "padmin") Or common.utils.getPerm(pguid, "tadmin")) Then
            common.utils.NoPermEnd("", "sys_padmin")
        End If
        ' ADD checks only global permissions, because project-level admin rights apply to an
        ' existing pguid and give no right to create another project.
        If sAction = "ADD" And Not (common.utils.getPerm("", "g_pcheck") Or common.utils.getPerm("", "sys_padmin") Or common.utils.getPerm("", "sys_paddnew")) Then
            common.utils.NoPermEnd("", "sys_paddnew")
        End If

        '-- 检测提交
        If UCase(Request.QueryString("submit")) = "Y" Then
            bSubmit = True
        Else
            bSubmit = False
        End If

        '-- 初始化utils
        oedit.WEInit(pguid, "frmprojadd", "../")

        '-- 定义控件动作
        oedit.WEResetActionsArray(4)
        oedit.WEAddAction("VIEW", "VIEW", "")
        ' The ADD and EDIT field lists are identical except for btime, which only the ADD list
        ' contains.
        oedit.WEAddAction("SUBMIT", "ADD", "[pname],[padmin],[sadmin],btime,tadmin,[pstatus],pdesc,starttime,endtime,[plancontractfee],[planworktimefee],[planprojworktime],[planeventfee],allowpoweredit,allowstateedit,reqrnotify,chkrnotify,bugrnotify,plannotify,ptracenotify,[isvalid],[ifcheckworktime],[iscontrol_esti]")
        oedit.WEAddAction("MODIFY", "EDIT", "[pname],[padmin],[sadmin],tadmin,[pstatus],pdesc,starttime,endtime,[plancontractfee],[planworktimefee],[planprojworktime],[planeventfee],allowpoweredit,allowstateedit,reqrnotify,chkrnotify,bugrnotify,plannotify,ptracenotify,[isvalid],[ifcheckworktime],[iscontrol_esti]")
        oedit.WEAddAction("DELETE", "DELETE", "")

        '-- 定义控件名称及类型
        oedit.WEResetControlsArray(22)
        oedit.WEAddControl("pname", "pname", "INPUT", "TEXT", "NVARCHAR", common.utils.getRes("pman_res", "pmProjname"), "20", True, "width:300px", "colspan=3")
        oedit.WEAddControlExt("pstatus", "pstatus", "SELECT", "INFO", "NVARCHAR", common.utils.getRes("pman_res", "pmProjstate"), "", True, "width:190px", "colspan=3", False, True, "D", "pprojstate", "", "", "")
        oedit.WEAddControlExt("isvalid", "isvalid", "SELECT", "INFO", "VARCHAR", common.utils.getRes("pman_res", "pm_valid"), "", True, "width:190px", "colspan=3", False, True, "Y", "VALID", "", "", "")
        ' The default project admin comes from the gguid value returned by getLoginInfo for the
        ' logged-in user.
        oedit.WEAddControlExt("padmin", "padmin", "SELECT", "USER", "VARCHAR", common.utils.getRes("pman_res", "pmProjadmin"), "", False, "width:190px", "colspan=3", False, True, "", "", "", common.utils.getLoginInfo("gguid"), "")
        oedit.WEAddControl("tadmin", "tadmin", "SELECT", "USER", "VARCHAR", common.utils.getRes("pman_res", "pmTestadmin"), "", True, "width:190px", "colspan=3")
        oedit.WEAddControl("sadmin", "sadmin", "SELECT", "USER", "VARCHAR", common.utils.getRes("pman_res", "pmSuperadmin"), "", True, "width:190px", "colspan=3")
        oedit.WEAddControl("iscontrol_esti", "iscontrol_esti", "CHECKBOX", "CHECK", "VARCHAR", common.utils.getRes("pman_res", "pmcontrolEstimate"), "", False, "width:190px", "")
        oedit.WEAddControl("starttime", "starttime", "UCONTROL", "DATE", "DATE", common.utils.getRes("pman_res", "plan_start_time"), "", True, "", "colspan=3")
        ' The default end date is today plus one month. DateAdd clamps to the end of a shorter
        ' month, so a form opened on 31 January defaults to 28 or 29 February.
        oedit.WEAddControlExt("endtime", "endtime", "UCONTROL", "DATE", "DATE", common.utils.getRes("sysconfig_res", "strproj_enddate"), "", True, "", "colspan=3", True, False, "", "", "", DateAdd(DateInterval.Month, 1, Now().Date), "")
        oedit.WEAddControlExt("plancontractfee", "plancontractfee", "INPUT", "MONEY", "MONEY", common.utils.getRes("pman_res", "plan_contract_fee"), "922337203685477", True, "width:190px", "colspan=3", False, True, "", "", "0", "0", "")
        oedit.WEAddControlExt("planworktimefee", "planworktimefee", "INPUT", "MONEY", "MONEY", common.utils.getRes("pman_res", "plan_worktime_fee"), "922337203685477", True, "width:190px", "colspan=3", False, True, "", "", "0", "0", "")
        oedit.WEAddControl("planprojworktime", "planprojworktime", "INPUT", "NUMBER", "INT", common.utils.getRes("pman_res", "plan_proj_worktime"), "2147483647", True, "width:190px", "colspan=3")
        oedit.WEAddControlExt("planeventfee", "planeventfee", "INPUT", "MONEY", "MONEY", common.utils.getRes("pman_res", "plan_event_fee"), "922337203685477", True, "width:190px", "colspan=3", False, True, "", "", "0", "0", "")
        oedit.WEAddControl("pdesc", "pdesc", "UCONTROL", "MEDIT", "NVARCHAR", common.utils.getRes("pman_res", "pmProjdesc"), "255", False, "width:680px;height:60px", "colspan=7")
        oedit.WEAddControlExt("allowpoweredit", "allowpoweredit", "CHECKBOX", "CHECK", "VARCHAR", common.utils.getRes("pman_res", "allow_power_edit"), "", True, "width:190px", "colspan=3 title=" & common.utils.getRes("pman_res", "allow_power_edit_title"), True, True, "", "", "", "Y", "")
        oedit.WEAddControlExt("allowstateedit", "allowstateedit", "CHECKBOX", "CHECK", "VARCHAR", common.utils.getRes("pman_res", "allow_state_edit"), "", True, "width:190px", "colspan=3 title=" & common.utils.getRes("pman_res", "allow_state_edit_title"), True, True, "", "", "", "Y", "")
        oedit.WEAddControlExt("reqrnotify", "reqrnotify", "SELECT", "INFO", "VARCHAR", common.utils.getRes("pman_res", "reqr_notify"), "", True, "width:190px", "colspan=3", False, True, "", "NOTIFY", "", "", "")
        oedit.WEAddControlExt("chkrnotify", "chkrnotify", "SELECT", "INFO", "VARCHAR", common.utils.getRes("pman_res", "chkr_notify"), "", True, "width:190px", "colspan=3", False, True, "", "NOTIFY", "", "", "")
        oedit.WEAddControlExt("bugrnotify", "bugrnotify", "SELECT", "INFO", "VARCHAR", common.utils.getRes("pman_res", "bugr_notify"), "", True, "width:190px", "colspan=3", False, True, "", "NOTIFY", "", "", "")
        oedit.WEAddControlExt("plannotify", "plannotify", "SELECT", "INFO", "VARCHAR", common.utils.getRes("pman_res", "plan_notify"), "", True, "width:190px", "colspan=3", False, True, "", "NOTIFY", "", "", "")
        oedit.WEAddControlExt("ptracenotify", "ptracenotify", "SELECT", "INFO", "VARCHAR", common.utils.getRes("pman_res", "ptrace_notify"), "", True, "width:190px", "colspan=3", False, True, "", "NOTIFY", "", "", "")
        ' This reuses the same VALID list as isvalid and supplies "Y" as its default value.
        oedit.WEAddControlExt("ifcheckworktime", "ifcheckworktime", "SELECT", "INFO", "VARCHAR", common.utils.getRes("pman_res", "ifcheckworktime"), "", True, "width:190px", "colspan=3", False, True, "Y", "VALID", "", "Y", "")


        '-- 处理动作
        oedit.WELoadAction(sActionType, sAction)

        If sAction = "ADD" Then
            oedit.WESetAddModel(True)
        End If

        ' These flags are reset on every request. DeleteData sets bDeleteFlag to True only after
        ' the row has actually been deleted.
        sLockFlag = ""
        bDeleteFlag = False
        bAutoExtendBugrcd = True
        bAddSuccess = False

        ' Without a submit, VIEW, EDIT and DELETE all load the stored row. Because DELETE is
        ' processed below without a submit, the record is read before it is removed.
        If Not bSubmit Then
            If sAction <> "ADD" Then
                '-- 载入记录
                strSql = "select * from sys_project where gguid=" & common.utils.SqlEncode(pguid)
                ' Any non-zero return from OpenDbRst is treated as failure and ends the response
                ' before the recordset is touched.
                If common.db.OpenDbRst("", strSql, objRst, False) <> 0 Then
                    Response.Write("DataBase Error!")
                    Response.End()
                End If
                ' The stored padmin and adduguid values are kept in sPadminGuid and sUguid,
                ' separately from the form controls.
                If Not objRst.eof Then
                    oedit.WELoadDataFromRst(objRst)
                    sPadminGuid = objRst("padmin").value.ToString() & ""
                    sUguid = objRst("adduguid").value.ToString() & ""
                Else
                    ' An unknown pguid leaves the controls unfilled and puts the no-record message
                    ' in sMsg.
                    sMsg = common.utils.getRes("pub_res", "gsMSG_ComNoRecord")
                End If
            End If
            If sAction = "ADD" Then
                '-- 新建记录
                oedit.WELoadDataFromSession()
                oedit.WESetControlValue("isvalid", 12, "Y")
                oedit.WESetControlValue("pstatus", 12, "D")
                oedit.WESetControlValue("plancontractfee", 12, "0")
                oedit.WESetControlValue("planworktimefee", 12, "0")
                oedit.WESetControlValue("planprojworktime", 12, "0")
                oedit.WESetControlValue("planeventfee", 12, "0")
                oedit.WESetControlValue("reqrnotify", 12, "Y")
                oedit.WESetControlValue("chkrnotify", 12, "Y")
                oedit.WESetControlValue("bugrnotify", 12, "Y")
                oedit.WESetControlValue("plannotify", 12, "Y")
                oedit.WESetControlValue("ptracenotify", 12, "Y")
                oedit.WELoadDefaultValue()
            End If
        Else
            '-- 处理提交内容
            oedit.WEParseData()
            ' Saving the parsed values to the session lets a later ADD page load restore them
            ' through WELoadDataFromSession.
            oedit.WESaveDataToSession()

            ' The analysis runs on the freshly parsed values, so it must follow WEParseData.
            oedit.WEAnalyseData()
        End If


        '=============================================================================
        '-- 数据校验
        '=============================================================================
        bProjExsit = False
        ' Only submitted ADD and EDIT requests are checked. The name comes straight from the
        ' posted pname field rather than from the EditPage controls.
        If (sAction = "ADD" Or sAction = "EDIT") And bSubmit Then
            If checkProjNameExsit(pguid, Request.Form("pname"), sAction) Then
                bProjExsit = True
                sMsg = common.utils.getRes("pman_res", "str_proj_exsit")
            Else
                bProjExsit = False
                sMsg = ""
            End If
        End If

        '=============================================================================
        '-- 数据操作
        '=============================================================================
        If bProjExsit = False Then
            '-- 新建记录
            If sAction = "ADD" And bSubmit Then
                ' A fresh gguid replaces the pguid taken from the query string, and the redirect
                ' below then uses this new key.
                pguid = common.utils.GetGGUID()

                ' A stub row holding only the key, empty pcd and pname, the creation time and the
                ' creator is inserted first. The submitted columns are then filled by the same
                ' WEBuildUpdateSQL update that EDIT uses.
                strSql = "insert into sys_project(gguid,pcd,pname,btime,adduguid) values ('" & pguid & "','','',"
                strSql = strSql & common.utils.SDateTimeEnc(common.utils.GetNowTime()) & ",'" & common.utils.getLoginInfo("guid") & "')"
                common.db.ExecuteSQL("", strSql)

                strSql = "update sys_project set " & oedit.WEBuildUpdateSQL() & " where gguid='" & pguid & "'"
                common.db.ExecuteSQL("", strSql)

                bAddSuccess = True

                ' Each write (add, edit and delete in DeleteData) is followed by resetProjInfo for
                ' the affected pguid.
                common.utils.resetProjInfo(pguid)

                '-- 写入系统日志
                common.utils.WriteLog2(common.utils.getRes("sysconfig_res", "LOGTP_PROJMANAGES"), common.utils.getRes("sysconfig_res", "strproj_addtitle"), 3, pguid)
            End If

            '-- 修改记录
            If sAction = "EDIT" And bSubmit Then
                strSql = "update sys_project set " & oedit.WEBuildUpdateSQL() & " where gguid=" & common.utils.SqlEncode(pguid)
                common.db.ExecuteSQL("", strSql)

                common.utils.resetProjInfo(pguid)

                '-- 写入系统日志
                common.utils.WriteLog2(common.utils.getRes("sysconfig_res", "LOGTP_PROJMANAGES"), common.utils.getRes("sysconfig_res", "strproj_modititle"), 3, pguid)
            End If

            If sAction = "ADD" Or sAction = "EDIT" Then
                ' This runs for both ADD and EDIT, submitted or not, after any write has already
                ' happened.
                oedit.WESetControlValue("padmin", 16, "N")
            End If

            '-- 删除记录
            If sAction = "DELETE" Then
                sMsg = DeleteData(pguid)
                sActionType = "VIEW"
                sAction = "VIEW"
            End If

            '-- 检验license是否允许项目数
            If sAction = "ADD" And Not bSubmit Then
                strSql = "select count(*) from sys_project"
                If common.utils.getRegInfo("MaxProj") & "" <> "0" Then
                    If (common.db.getSQLCount2("", strSql) >= CLng(common.utils.getRegInfo("MaxProj"))) Then
                        msLicenseError = common.utils.getRes("sysconfig_res", "msg_projfull")
                    End If
                End If
                ' While msLicenseError is still Nothing, VB string comparison treats it as equal
                ' to "", so sMsg keeps its earlier value.
                If msLicenseError <> "" Then
                    sMsg = msLicenseError
                End If
            End If

            '-- 相关跳转处理
            If (bSubmit) Then
                ' Response.Redirect ends the response by default, so after a successful ADD the
                ' second redirect is not reached. An EDIT returns to this page in view mode
                ' instead.
                If (sAction = "ADD") Then
                    '-- 转去添加会员
                    Response.Redirect("proj_detail_frame.aspx?pguid=" & pguid & "&" & common.utils.getReturnUrlUrl())
                End If
                '-- 回到项目详情
                Response.Redirect("proj_edit.aspx?act=view&acttype=view&pguid=" & pguid & "&" & common.utils.getReturnUrlUrl())
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletion is refused if the project still has rows in sys_pmodule, sys_pver, sys_pmember,
    ''' chkr or bugr. These are checked in that order, and the resource message for the first table
    ''' found is returned. On success it returns "" after deleting the sys_project row and setting
    ''' bDeleteFlag and sNoRecordMsg.
    ''' </summary>
    Function DeleteData(ByVal pguid) As Object
        Dim strSql, pname

        '-- 检测模块中是否存在版本，存在时不允许删除
        strSql = "select count(*) from sys_pmodule where pguid=" & common.utils.SqlEncode(pguid) & ""
        If common.db.getSQLCount2("", strSql) > 0 Then
            DeleteData = common.utils.getRes("sysconfig_res", "strProj_DErr_Module")
            Return DeleteData
        End If

        '-- 检测是否存在记录，存在时不允许删除项目
        strSql = "select count(*) from sys_pver where pguid=" & common.utils.SqlEncode(pguid) & ""
        If common.db.getSQLCount2("", strSql) > 0 Then
            DeleteData = common.utils.getRes("sysconfig_res", "strProj_DErr_Version")
            Return DeleteData
        End If

        '-- 检测是否存在组员，存在时不允许删除项目
        strSql = "select count(*) from sys_pmember where pguid=" & common.utils.SqlEncode(pguid) & ""
        If common.db.getSQLCount2("", strSql) > 0 Then
            DeleteData = common.utils.getRes("sysconfig_res", "strProj_DErr_Member")
            Return DeleteData
        End If

        '-- 检测是否存在其他记录，存在时不允许删除项目
        strSql = "select count(*) from chkr where pguid=" & common.utils.SqlEncode(pguid) & ""
        If common.db.getSQLCount2("", strSql) > 0 Then
            DeleteData = common.utils.getRes("sysconfig_res", "strProj_DErr_Chkr")
            Return DeleteData
        End If

        '-- 检测是否存在记录，存在时不允许删除项目
        strSql = "select count(*) from bugr where pguid=" & common.utils.SqlEncode(pguid) & ""
        If common.db.getSQLCount2("", strSql) > 0 Then
            DeleteData = common.utils.getRes("sysconfig_res", "strProj_DErr_Bugr")
            Return DeleteData
        End If


        pname = common.utils.getProjValue(pguid, "pname")

        strSql = "delete from sys_project where gguid=" & common.utils.SqlEncode(pguid) & ""
        common.db.ExecuteSQL("", strSql)

        ' Page_Load stores the return value directly in sMsg, so the empty string here also clears
        ' any earlier message.
        DeleteData = ""
        bDeleteFlag = True
        sNoRecordMsg = common.utils.getRes("pub_res", "gsMSG_ComNoRecord")

        ' The cached project information is reset and a log entry is written only after the delete
        ' has been executed, never on the refused paths above.
        common.utils.resetProjInfo(pguid)

        '-- 写入系统日志
        common.utils.WriteLog2(common.utils.getRes("sysconfig_res", "LOGTP_PROJMANAGES"), common.utils.getRes("sysconfig_res", "strproj_modititle"), 3, pguid)
    End Function


    ''' <summary>
    ''' Returns True when at least one sys_pmember row pairs the user with the project. Page_Load
    ''' calls it in the first permission gate, before the action is known.
    ''' </summary>
    Function UserInProj(ByVal uguid, ByVal pguid) As Object
        Dim strSql As Object

        strSql = "select count(*) from sys_pmember where uguid=" & common.utils.SqlEncode(uguid) & " and pguid=" & common.utils.SqlEncode(pguid)
        If common.db.getSQLCount2("", strSql) > 0 Then
            UserInProj = True
        Else
            UserInProj = False
        End If
    End Function

    '-- 检测是否有同名项目存在
    Function checkProjNameExsit(ByVal pguid, ByVal pname, ByVal action)
        Dim ret As Object
        Dim strSql As Object
        ret = False
        If action = "ADD" Then
            strSql = "select count(*) from sys_project where pname=" & common.utils.SqlEncodeUnicode(pname) & ""
            If common.db.getSQLCount2("", strSql) >= 1 Then
                ret = True
            Else
                ret = False
            End If
        ElseIf action = "EDIT" Then
            '-- 检测记录是否存在
            strSql = "select pname from sys_project where gguid<>" & common.utils.SqlEncode(pguid)
            ' This overwrites the shared objRst field that Page_Load filled when the form was
            ' first loaded.
            If common.db.OpenDbRst("", strSql, objRst, False) <> 0 Then
                Response.Write("DataBase Error!")
                Response.End()
            End If
            '-- 记录存在
            If Not (objRst.eof And objRst.Eof) Then
                objRst.movefirst()
                While Not objRst.eof
                    ' Only the submitted name is trimmed. The stored value is compared exactly as
                    ' read, and the loop stops at the first match.
                    If Trim(pname) = objRst("pname").value.ToString() Then
                        ret = True
                        Exit While
                    Else
                        objRst.movenext()
                    End If
                End While
            End If
        End If
        checkProjNameExsit = ret
    End Function


    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

End Class
