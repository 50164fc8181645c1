' Shows, adds, edits and deletes one project version row in sys_pver, and on add or edit also
' writes an estimate snapshot row to proj_state. Page_Load checks login and permissions, reads
' act, acttype and submit from the query string, and sets up the oedit form helper with its
' actions and controls. It then either loads the stored row for display or parses the posted form.
' On a submit it checks the name and previous version, writes the row, saves attachments, calls
' CheckAndAddEstimate and redirects back to itself with no action. DeleteVersion removes a version
' only when no task, requirement, check, bug or counted estimate row refers to it. On edit,
' CheckAndAddEstimate runs before the update, so it compares the stored values with the posted
' ones.
Option Explicit On

Imports seldenix.common

Public Class pver_edit
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Upper-cased "act" query value; the code acts on "ADD", "EDIT" and "DELETE", and it is reset
    ''' to empty after a delete so the view shows no action.
    ''' </summary>
    Protected sAction
    ''' <summary>
    ''' Upper-cased "acttype" query value, handed to oedit.WELoadAction together with sAction; it is
    ''' cleared whenever sAction is empty.
    ''' </summary>
    Protected sActionType
    ''' <summary>
    ''' Project id, read only from the query string and used in every SQL filter and permission
    ''' check on this page.
    ''' </summary>
    Protected pguid
    ''' <summary>
    ''' Version id. Request(...) also searches form and cookie values. After an ADD submit it is
    ''' replaced by a newly generated id, so the redirect opens the new row.
    ''' </summary>
    Protected vguid

    Protected sPverGuid
    Protected sPguid
    Protected sPverCd
    Protected sPverName
    Protected sPverDesc
    Protected sPverState
    Protected sortid
    Protected sPrevGuid
    Protected sPlanstartdate
    Protected sPlanfinishdate
    Protected sPlanContractFee
    Protected sPlanWorkTimeFee
    Protected sPlanProjWorkTime
    Protected sPverMasterUguid
    Protected sBtime
    Protected sMtime
    Protected sIsValid

    Protected strSql
    Protected objRst

    ''' <summary>
    ''' True only when the "submit" query value is "Y" in any letter case; it separates a form post
    ''' from a plain view.
    ''' </summary>
    Protected bSubmit
    ''' <summary>
    ''' Set to True on every load.
    ''' </summary>
    Protected bAutoExtendBugrcd
    Protected sLockFlag
    ''' <summary>
    ''' Becomes True only after DeleteVersion succeeds and the attachments have been removed.
    ''' </summary>
    Protected bDeleteFlag
    ''' <summary>
    ''' Validation and delete message. Empty means go on; any text stops all writes and the redirect
    ''' for this request.
    ''' </summary>
    Protected sMsg
    ''' <summary>
    ''' True when another version in the same project already uses the posted name.
    ''' </summary>
    Protected bPverExsit
    ''' <summary>
    ''' True when an edit names the version itself as its own previous version.
    ''' </summary>
    Protected bPrevguidEqual
    ''' <summary>
    ''' Filled with the no-record text after a successful delete.
    ''' </summary>
    Protected sNoRecordMsg

    ''' <summary>
    ''' Form helper. It is reconfigured with actions and controls on every request before any data
    ''' is loaded into it.
    ''' </summary>
    Protected oedit As New common.EditPage
    ''' <summary>
    ''' Upload helper. On a submit, doRequest runs before the form is parsed. Files are stored and
    ''' removed under the "PVFILES" key with vguid as owner.
    ''' </summary>
    Protected oupload As New common.upload

    ' new varables
    Public dblEffort_wrap
    Public dblOld_confirm_effort_warp
    Public dblForcast_effort_warp
    Public dblProgress_warp
    Public dblOld_confirm_progress_warp
    Public dblForcast_progress_warp

    ' archived old worktime fee fields ,etc.
    Public used_worktime, finished_worktime
    ''' <summary>
    ''' CheckAndAddEstimate declares locals with several of these names (used_worktime,
    ''' finished_worktime, finished_worktime_progress, plan_use_worktime_progress and others), and
    ''' those locals hide these fields inside that method.
    ''' </summary>
    Public used_worktime_warp
    Public finished_worktime_progress
    Public plan_use_worktime_progress
    Public finished_worktime_progress_warp

    Public used_span, estimate_span, new_used_span_warp
    Public assigned_worktime, estimate_worktime, new_assigned_worktime_warp
    Public new_worktime_warp, assigned_span, new_assigned_span_warp, new_span_warp, new_forcast_worktime
    Public new_forcast_worktime_warp, new_forcast_span, new_forcast_span_warp

    ' statistic fields;
    Public todo_reqr, doing_reqr, done_reqr, cancel_reqr, total_reqr
    ''' <summary>
    ''' The same holds for these counters: CheckAndAddEstimate has its own locals with the same
    ''' names, filled from the proj_state collection.
    ''' </summary>
    Public todo_bugr, doing_bugr, done_bugr, cancel_bugr, total_bugr


    ''' <summary>
    ''' True when the project value "iscontrol_esti" is "Y". It chooses which field lists the ADD
    ''' and EDIT actions save.
    ''' </summary>
    Public bMustEstimate As Boolean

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

    ''' <summary>
    ''' Handles the whole request. The order is: permissions, form setup, then load or parse, then
    ''' validation, then the write and the redirect. A message set at any check step stops all later
    ''' writes.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        utils.WriteAspHeader()
        ' Runs before any query value is read, so an unauthenticated request does no further work
        ' here.
        utils.LoginCheck()

        ' Appending "" turns a missing query value into an empty string, so later comparisons and
        ' SqlEncode calls never get Nothing.
        pguid = Request.QueryString("pguid") & ""
        vguid = Request("vguid") & ""

        ' Any one of the three global permissions is enough. Only without all of them are the
        ' three project-level permissions for pguid tried, and NoPermEnd is called when those fail
        ' too.
        If (Not (utils.getPerm("", "g_pcheck") Or utils.getPerm("", "sys_pbrow") Or utils.getPerm("", "sys_padmin"))) Then
            If (Not (utils.getPerm(pguid, "padmin") Or utils.getPerm(pguid, "tadmin") Or utils.getPerm(pguid, "proj_ver_admin"))) Then
                utils.NoPermEnd("", "sys_pbrow")
            End If
        End If

        sActionType = UCase(Request.QueryString("acttype") & "")
        sAction = UCase(Request.QueryString("act") & "")

        ' An acttype with no act is dropped, so a request without act always means plain viewing.
        If sAction = "" Then
            sActionType = ""
            sAction = ""
        End If

        If UCase(Request.QueryString("submit")) = "Y" Then
            bSubmit = True
        Else
            bSubmit = False
        End If

        ' The "& """ keeps a missing project value from being compared as Nothing; anything other
        ' than exactly "Y" counts as not controlled.
        bMustEstimate = ((utils.getProjValue(pguid, "iscontrol_esti") & "") = "Y")

        oedit.WEInit(pguid, "frmpveradd", "../")

        ' Capacity 4 matches the four WEAddAction calls made in either branch: the empty view
        ' action, SUBMIT/ADD, MODIFY/EDIT and DELETE.
        oedit.WEResetActionsArray(4)
        ' The empty action is the one WELoadAction gets when act is absent, which is plain
        ' viewing.
        oedit.WEAddAction("", "", "")

        ' In estimate-controlled projects the ADD list marks the estimate fields with angle
        ' brackets instead of square ones, and the EDIT list leaves out planfinishdate and every
        ' estimate field.
        If (bMustEstimate) Then
            oedit.WEAddAction("SUBMIT", "ADD", "[pvname],pvdesc,[pvstate],prevguid,[planstartdate],[plancontractfee],[planworktimefee],pvmasteruguid,fileguid,[isvalid]," _
                & "[planfinishdate],<pver_estimate_chance>,<planprojworktime>,<pver_estimate_size>,<pver_iscontrol>,<pver_new_worktime_warp>,<pver_new_span_warp>,<pver_new_max_worktime>")
            oedit.WEAddAction("MODIFY", "EDIT", "[pvname],pvdesc,[pvstate],prevguid,[planstartdate],[plancontractfee],[planworktimefee],pvmasteruguid,fileguid,[isvalid]")
        Else
            ' Without estimate control, ADD and EDIT save the same full list, so estimate values
            ' can be changed on edit too.
            oedit.WEAddAction("SUBMIT", "ADD", "[pvname],pvdesc,[pvstate],prevguid,[planstartdate],[planfinishdate],[pver_estimate_chance],[planprojworktime]," _
                & "[plancontractfee],[planworktimefee],pvmasteruguid,fileguid,[isvalid],[pver_estimate_size],[pver_iscontrol],[pver_new_worktime_warp],[pver_new_span_warp],[pver_new_max_worktime]")
            oedit.WEAddAction("MODIFY", "EDIT", "[pvname],pvdesc,[pvstate],prevguid,[planstartdate],[planfinishdate],[pver_estimate_chance],[planprojworktime]," _
                & "[plancontractfee],[planworktimefee],pvmasteruguid,fileguid,[isvalid],[pver_estimate_size],[pver_iscontrol],[pver_new_worktime_warp],[pver_new_span_warp],[pver_new_max_worktime]")
        End If

        oedit.WEAddAction("DELETE", "DELETE", "")


        ' *******************************************add control****************************************
        oedit.WEResetControlsArray(18)

        ' The 18 controls added below match the capacity given to WEResetControlsArray; adding a
        ' control means raising that number.
        oedit.WEAddControl("pvname", "pvname", "INPUT", "TEXT", "NVARCHAR", utils.getRes("plan_res", "ptVERSION"), "50", True, "width:120px", "")
        oedit.WEAddControlExt("pvstate", "pvstate", "SELECT", "INFO", "VARCHAR", utils.getRes("pman_res", "proj_ver_state"), "", True, "width:120px", "", False, True, "D", "pVERSTATE", "", "", "")
        oedit.WEAddControl("prevguid", "prevguid", "SELECT", "PVER", "VARCHAR", utils.getRes("pman_res", "proj_prev_ver"), "", True, "width:120px", "")
        oedit.WEAddControl("pvmasteruguid", "pvmasteruguid", "SELECT", "PMEM", "VARCHAR", utils.getRes("pman_res", "proj_ver_master"), "", True, "width:120px", "")
        oedit.WEAddControl("plancontractfee", "plancontractfee", "INPUT", "MONEY", "MONEY", utils.getRes("pman_res", "plan_contract_fee"), "922337203685477", True, "width:120px", "")
        oedit.WEAddControl("planworktimefee", "planworktimefee", "INPUT", "MONEY", "MONEY", utils.getRes("pman_res", "plan_worktime_fee"), "922337203685477", True, "width:120px", "")
        oedit.WEAddControl("pvdesc", "pvdesc", "UCONTROL", "MEDIT", "NVARCHAR", utils.getRes("pman_res", "proj_ver_desc"), "200", False, "width:680px;height:50px", "colspan=7")
        oedit.WEAddControlExt("isvalid", "isvalid", "SELECT", "INFO", "VARCHAR", utils.getRes("sysconfig_res", "strproj_valid"), "", True, "width:120px", "", False, True, "", "VALID", "", "", "")

        ' The control name differs from its element name "attachfiles0". Its value is set to vguid
        ' after loading, so attachments are keyed by the version id.
        oedit.WEAddControlExt("fileguid", "attachfiles0", "UCONTROL", "FILES", "VARCHAR", utils.getRes("bugr_res", "ptBUGR_ATTACH"), "", False, "", "colspan=7", False, True, "", "PVFILES", "", "", "")


        oedit.WEAddControl("planstartdate", "planstartdate", "UCONTROL", "DATE", "DATE", utils.getRes("pman_res", "plan_start_time"), "", True, "width:120px", "")
        ' Default finish date is a week after the server's current date, computed when the page
        ' runs.
        oedit.WEAddControlExt("planfinishdate", "planfinishdate", "UCONTROL", "DATE", "DATE", utils.getRes("pman_res", "pmEstimate_finishdate"), "", False, "width:120px", "", True, True, "", "", "", DateAdd(DateInterval.Day, 7, Now.Date), "")

        ' The numeric estimate fields default to "0" and the control flag to "N".
        ' CheckAndAddEstimate converts these values to stored units with CDbl.
        oedit.WEAddControlExt("pver_estimate_size", "pver_estimate_size", "INPUT", "NUMBER", "INT", utils.getRes("pman_res", "pmOld_confirm_size"), "", False, "width:120px", "", True, True, "", "", "", "0", "")

        oedit.WEAddControlExt("planprojworktime", "planprojworktime", "INPUT", "DOUBLE", "INT", utils.getRes("pman_res", "pmOld_confirm_effort"), "", False, "width:120px", "", True, True, "", "Y", "", "0", "")

        oedit.WEAddControlExt("pver_new_worktime_warp", "pver_new_worktime_warp", "INPUT", "DOUBLE", "INT", utils.getRes("pman_res", "pmNew_effort_warp"), "", False, "width:120px", "", True, True, "", "", "", "0", "Y")
        oedit.WEAddControlExt("pver_new_span_warp", "pver_new_span_warp", "INPUT", "DOUBLE", "INT", utils.getRes("pman_res", "pmNew_progress_warp"), "", False, "width:120px", "", True, True, "", "", "", "0", "Y")

        oedit.WEAddControlExt("pver_iscontrol", "pver_iscontrol", "CHECKBOX", "CHECK", "VARCHAR", utils.getRes("pman_res", "pmIscontrol"), "", False, "width:120px", "", True, True, "", "", "", "N", "")
        oedit.WEAddControlExt("pver_new_max_worktime", "pver_new_max_worktime", "INPUT", "DOUBLE", "INT", utils.getRes("pman_res", "pmNew_max_worktime"), "", False, "width:120px", "", True, True, "", "Y", "", "0", "")


        ' The default estimate-chance text comes from a resource string, not from stored data.
        oedit.WEAddControlExt("pver_estimate_chance", "pver_estimate_chance", "INPUT", "TEXT", "NVARCHAR", utils.getRes("pman_res", "pmEstimate_chance"), "50", False, "width:120px", "", False, True, "", "", "", utils.getRes("pman_res", "when_add_version"), "")


        ' The posted flag is set before WELoadAction, so the action is loaded knowing the request
        ' is a post.
        If (CBool(bSubmit)) Then
            oedit.WESetFormPosted(True)
        End If

        oedit.WELoadAction(sActionType, sAction)
        ' Add mode is switched on only for ADD. EDIT and DELETE work on the existing row.
        If (sAction = "ADD") Then
            oedit.WESetAddModel(True)
        End If

        sLockFlag = ""
        bDeleteFlag = False

        bAutoExtendBugrcd = True
        ' Not a post: EDIT and plain view load the stored row for display, and ADD fills defaults
        ' instead.
        If (Not bSubmit) Then
            If (sAction <> "ADD") Then
                ' The row must match both pguid and vguid, so a version id from another project
                ' loads nothing.
                strSql = "select * from sys_pver where pguid=" & utils.SqlEncode(pguid) & " and gguid=" & utils.SqlEncode(vguid)
                ' Any non-zero return from OpenDbRst ends the response with a plain error text.
                If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
                    Response.Write("DataBase Error!")
                    Response.End()
                End If
                If Not objRst.eof Then
                    oedit.WELoadDataFromRst(objRst)
                Else
                    sMsg = utils.getRes("pub_res", "gsMSG_ComNoRecord")
                End If
            End If


            If (sAction = "ADD") Then
                ' Defaults go first, then values kept in the session overwrite them, then the
                ' state is forced to "D" whatever those held.
                oedit.WELoadDefaultValue()
                oedit.WELoadDataFromSession()
                oedit.WESetControlValue("pvstate", 12, "D")
            End If

        Else
            ' The upload request is processed before the stored row is loaded and the posted data
            ' is parsed.
            oupload.doRequest()

            ' On a post the stored row, if any, is loaded before WEParseData, and the parsed
            ' result is then saved to the session and analysed.
            strSql = "select * from sys_pver where pguid=" & utils.SqlEncode(pguid) & " and gguid=" & utils.SqlEncode(vguid)
            If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
                Response.Write("DataBase Error!")
                Response.End()
            End If
            If Not objRst.eof Then
                oedit.WELoadDataFromRst(objRst)
            End If
            oedit.WEParseData()
            oedit.WESaveDataToSession()
            oedit.WEAnalyseData()

        End If

        ' Attachments are bound to the current version id. After an ADD the id changes, so this is
        ' set again once the new id exists.
        oedit.WESetControlValue("fileguid", 16, vguid)

        ' Validation starts from an empty message and cleared flags, whatever the load step set.
        sMsg = ""
        bPverExsit = False
        bPrevguidEqual = False

        ' Duplicate-name and self-reference checks run only on ADD or EDIT posts. The
        ' self-reference check runs only on EDIT and only when the name is free.
        If (sAction = "ADD" Or sAction = "EDIT") And (bSubmit) Then
            If (checkPverNameExsit(pguid, vguid, Request.Form("pvname"), sAction)) Then
                bPverExsit = True
                sMsg = utils.getRes("pman_res", "str_pver_exsit")
            Else
                sMsg = ""
                bPverExsit = False
                If (sAction = "EDIT") Then
                    ' Both sides are trimmed, so the form value " 42 " with vguid "42" still
                    ' counts as equal.
                    If (Trim(Request.Form("prevguid")) = Trim(vguid)) Then
                        bPrevguidEqual = True
                        sMsg = utils.getRes("pman_res", "str_pver_prevguid")
                    Else
                        bPrevguidEqual = False
                        sMsg = ""
                    End If

                End If
            End If
        End If

        ' EDIT posts and any DELETE also need the row to exist in this project. A count below 1
        ' sets the no-record message and stops every write.
        If sMsg = "" And ((sAction = "EDIT" And bSubmit) Or sAction = "DELETE") Then
            strSql = "select count(*) from sys_pver where pguid=" & utils.SqlEncode(pguid) & " and gguid=" & utils.SqlEncode(vguid)
            If db.getSQLCount2("", strSql) < 1 Then
                sMsg = utils.getRes("pub_res", "gsMSG_ComNoRecord")
            End If
        End If

        If sMsg = "" Then
            ' This local hides the class field sortid inside Page_Load.
            Dim sortid
            If (sAction = "ADD") And (bSubmit) Then

                ' The next sortid is one above the highest in the whole table, not per project.
                ' For example, a maximum of 41 gives 42.
                strSql = "select max(sortid) from sys_pver"
                sortid = db.getSQLCount2("", strSql) + 1

                ' A placeholder row with a new id, "No Code", an empty name and isvalid 'Y' is
                ' inserted first. This lets files and the estimate row attach to it and lets the
                ' update fill in the posted values.
                vguid = utils.GetGGUID()
                strSql = "insert into sys_pver(gguid,pguid,vcd,pvname,btime,sortid,isvalid) values (" & utils.SqlEncode(vguid) & "," & utils.SqlEncode(pguid) & ",'No Code','',"
                strSql = strSql & utils.SDateTimeEnc(utils.GetNowTime()) & "," & (sortid) & ",'Y')"
                db.ExecuteSQL("", strSql)
                ' The control value is set again to the new id, so the update below writes the new
                ' id to fileguid.
                oedit.WESetControlValue("fileguid", 16, vguid)
                oupload.saveAllFile("PVFILES", vguid)
                ' On ADD, CheckAndAddEstimate reads the placeholder row but always writes an
                ' estimate row.
                CheckAndAddEstimate(pguid, vguid, sAction)

                ' The update is built from the posted fields chosen by the ADD field list; here
                ' only gguid limits it.
                strSql = "update sys_pver set " & oedit.WEBuildUpdateSQL & " where gguid=" & utils.SqlEncode(vguid)
                db.ExecuteSQL("", strSql)
                utils.resetProjVerInfo(pguid, vguid)

                ' Log type and text come from resource strings, with the new version id as the
                ' logged object.
                utils.WriteLog2(utils.getRes("sysconfig_res", "LOGTP_VERMANAGES"), utils.getRes("pman_res", "LOGTP_PVERADD"), 3, vguid)
            End If

            ' On EDIT the estimate check runs before the update, so it compares the still-stored
            ' values with the posted ones. Moving the update earlier would stop the check from
            ' ever seeing a change.
            If (sAction = "EDIT") And (bSubmit) Then
                oupload.saveAllFile("PVFILES", vguid)
                CheckAndAddEstimate(pguid, vguid, sAction)
                ' The EDIT update limits by both gguid and pguid.
                strSql = "update sys_pver set " & oedit.WEBuildUpdateSQL & " where gguid=" & utils.SqlEncode(vguid) & " and pguid=" & utils.SqlEncode(pguid)
                db.ExecuteSQL("", strSql)
                utils.resetProjVerInfo(pguid, vguid)

                utils.WriteLog2(utils.getRes("sysconfig_res", "LOGTP_VERMANAGES"), utils.getRes("pman_res", "LOGTP_PVERMODI"), 3, vguid)
            End If

            If sAction = "DELETE" Then
                ' DeleteVersion removes the row itself and returns a non-empty message when
                ' something blocks the delete.
                sMsg = DeleteVersion(pguid, vguid)
                If (sMsg = "") Then
                    ' Attachments are removed only when DeleteVersion returned no blocking message.
                    oupload.delAllFile("PVFILES", vguid)
                    bDeleteFlag = True
                    sNoRecordMsg = utils.getRes("pub_res", "gsMSG_ComNoRecord")
                End If
                ' The action is cleared so the page that follows shows no action.
                sActionType = ""
                sAction = ""
            End If

            ' Only posts redirect, passing the current and possibly new vguid with empty act and
            ' acttype. A DELETE without submit renders in the same response.
            If (CBool(bSubmit)) Then
                Response.Redirect("pver_edit.aspx?act=&acttype=&pguid=" & pguid & "&vguid=" & vguid & "&" & utils.getReturnUrlUrl())
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns True when another version in the same project already has the name. For ADD every
    ''' row of the project counts; for EDIT the version's own row is left out, so keeping an
    ''' unchanged name gives a count of 0 and returns False.
    ''' </summary>
    Function checkPverNameExsit(ByVal pguid, ByVal vguid, _
        ByVal vname, ByVal action)
        Dim strCheckpvnameSql

        checkPverNameExsit = False

        If (action = "ADD") Then
            strCheckpvnameSql = "select count(*) from sys_pver where pvname=" & utils.SqlEncodeUnicode(vname) _
                & " and pguid=" & utils.SqlEncode(pguid)
        ElseIf (action = "EDIT") Then
            ' Leaving out gguid lets an edit keep its current name. For example, version v2 named
            ' "R1" edited with "R1" finds no other row.
            strCheckpvnameSql = "select count(*) from sys_pver where gguid<>" & utils.SqlEncode(vguid) & " and pguid=" & utils.SqlEncode(pguid) _
                & " and  pvname=" & utils.SqlEncodeUnicode(vname)
        End If

        ' Any count of at least 1 counts as a duplicate.
        If db.getSQLCount2("", strCheckpvnameSql) >= 1 Then
            checkPverNameExsit = True
        Else
            checkPverNameExsit = False
        End If

    End Function

    ''' <summary>
    ''' Tries to delete the version and returns "" on success, or the resource message for the first
    ''' blocking table found. Tables are checked in this order: tasks, requirements, checks, bugs,
    ''' then proj_state.
    ''' </summary>
    Function DeleteVersion(ByVal pguid, ByVal vguid)
        'check if has any task?
        Dim strSql, sFlag

        ' An empty result is what Page_Load reads as success; each blocking check sets a message
        ' and exits at once.
        DeleteVersion = ""
        strSql = "select count(*) from prm_task where pguid=" & utils.SqlEncode(pguid) & " and vguid=" & utils.SqlEncode(vguid) & ""
        If db.getSQLCount2("", strSql) > 0 Then
            DeleteVersion = utils.getRes("pman_res", "msVerDel_Task")
            Exit Function
        End If

        'check if has any reqr?
        strSql = "select count(*) from reqr where pguid=" & utils.SqlEncode(pguid) & " and vguid=" & utils.SqlEncode(vguid) & ""
        If db.getSQLCount2("", strSql) > 0 Then
            DeleteVersion = utils.getRes("pman_res", "msVerDel_Reqr")
            Exit Function
        End If

        'check if has any chkr?
        strSql = "select count(*) from chkr where pguid=" & utils.SqlEncode(pguid) & " and vguid=" & utils.SqlEncode(vguid) & ""
        If db.getSQLCount2("", strSql) > 0 Then
            DeleteVersion = utils.getRes("pman_res", "msVerDel_Chkr")
            Exit Function
        End If

        'check if has any bugr?
        strSql = "select count(*) from bugr where pguid=" & utils.SqlEncode(pguid) & " and vguid=" & utils.SqlEncode(vguid) & ""
        If db.getSQLCount2("", strSql) > 0 Then
            DeleteVersion = utils.getRes("pman_res", "msVerDel_Bugr")
            Exit Function
        End If

        ' In estimate-controlled projects, estimate rows written when the version was added
        ' ("FROM_VER_ADD") are not counted as blocking; any other proj_state row for the version
        ' blocks.
        sFlag = utils.getProjValue(pguid, "iscontrol_esti") & ""
        If sFlag = "Y" Then
            strSql = "select count(*) from proj_state where pguid=" & utils.SqlEncode(pguid) & " and vguid=" & utils.SqlEncode(vguid) & " and  report_type <> " & utils.SqlEncode("FROM_VER_ADD") & ""
        Else
            strSql = "select count(*) from proj_state where pguid=" & utils.SqlEncode(pguid) & " and vguid=" & utils.SqlEncode(vguid) & ""
        End If
        If db.getSQLCount2("", strSql) > 0 Then
            DeleteVersion = utils.getRes("pman_res", "msVerDel_Proj_state")
            Exit Function
        Else
            ' Those add-time estimate rows are removed only in controlled projects, before the
            ' version row, so no version row is deleted while a counted estimate row remains.
            If utils.getProjValue(pguid, "iscontrol_esti") = "Y" Then
                strSql = "delete from proj_state where  pguid=" & utils.SqlEncode(pguid) & " and vguid=" & utils.SqlEncode(vguid) & " and  report_type = " & utils.SqlEncode("FROM_VER_ADD") & ""
                db.ExecuteSQL("", strSql)
            End If

            ' The version row is deleted only when every check above passed.
            strSql = "delete from sys_pver where gguid=" & utils.SqlEncode(vguid) & " and pguid=" & utils.SqlEncode(pguid)
            db.ExecuteSQL("", strSql)

            'change行lastestver flag
            utils.resetProjVerInfo(pguid, vguid)


            utils.WriteLog2("VERMANAGE", utils.getRes("pman_res", "LOGTP_PVERDEL"), 3, pguid)
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Writes one proj_state estimate row for the version. On ADD it always writes. On EDIT it
    ''' writes only when at least one of eight estimate fields differs from the stored sys_pver row.
    ''' If no stored row is found, nothing is written.
    ''' </summary>
    Function CheckAndAddEstimate(ByVal sPguid As String, ByVal sVguid As String, ByVal sAction As String)
        ' bCreate starts False, so on EDIT the first differing field turns on creation and the
        ' remaining checks are skipped.
        Dim bCreate As Boolean = False
        Dim oCol As New Specialized.NameValueCollection
        Dim stsGguid
        Dim sReportType
        Dim planfinishdate As Object
        Dim planprojworktime As Object
        Dim pver_estimate_chance As Object
        Dim pver_estimate_size As Object
        Dim pver_iscontrol As Object

        Dim pver_new_worktime As Object
        Dim pver_new_span As Object
        Dim pver_new_max_worktime As Object

        Dim pver_new_stateat
        Dim pver_new_finishdate

        ' old worktime old_span old_size
        Dim old_confirm_worktime
        Dim old_confirm_size

        Dim old_confirm_uguid
        Dim old_confirm_time

        Dim old_confirm_finishdate
        Dim old_confirm_worktime_warp
        Dim old_confirm_span_warp

        Dim old_estimate_worktime

        'sys_pver中获取数据
        Dim oRst1
        Dim strSql

        ' From proj_state set（archived fields) 
        Dim new_estimate_chance
        Dim new_estimate_worktime
        Dim new_worktime_warp
        Dim new_span_warp
        Dim new_max_worktime

        Dim estimate_evidence
        Dim apply_memo
        Dim attachfiles0

        Dim confirm_memo
        Dim confirm_uguid
        Dim confirm_time

        Dim state
        Dim mtime
        Dim btime

        Dim plan_use_worktime, plan_use_worktime_progress, finished_worktime, finished_worktime_progress, _
            used_worktime, used_worktime_progress, assigned_worktime, assigned_span, _
            old_estimate_span, _
            used_span, forcast_span, _
            uncheck_worktime, estimate_uguid, estimate_time, _
            new_assigned_worktime_warp, new_assigned_span_warp, _
            forcast_worktime_warp, forcast_span_warp

        Dim finished_progress_warp_, used_span_warp, finished_worktime_warp_
        ' statistic fields;
        Dim total_reqr, todo_reqr, doing_reqr, done_reqr, cancel_reqr
        Dim total_bugr, todo_bugr, doing_bugr, done_bugr, cancel_bugr

        '[pguid] [nvarchar] (30) NULL ,
        '[vguid] [numeric](18, 0) NULL ,
        '[plan_use_worktime] [numeric](18, 2) NULL ,               --1
        '[plan_use_worktime_progress] [numeric](18, 2) NULL ,      --2
        '[finished_worktime] [numeric](18, 2) NULL ,               --3
        '[finished_worktime_progress] [numeric](18, 2) NULL ,      --4
        '[used_worktime] [numeric](18, 2) NULL ,                    --5
        '[used_worktime_progress] [numeric](18, 2) NULL ,          --6
        '[assigned_worktime] [numeric](18, 2) NULL ,               --7
        '[assigned_span] [numeric](18, 2) NULL ,                   --8
        '[used_span] [numeric](18, 2) NULL ,                       --9
        '[forcast_worktime] [numeric](18, 2) NULL ,                --10
        '[forcast_span] [numeric](18, 2) NULL ,                    --11

        Dim sLoginUguid As String = CStr(utils.getLoginInfo("gguid"))

        ' The stored row is read by gguid only; Page_Load has already confirmed that it belongs to
        ' the project.
        strSql = "select planfinishdate,planprojworktime,pver_estimate_chance,pver_estimate_size,pver_new_worktime_warp,pver_new_span_warp, pver_new_max_worktime,pver_iscontrol,pguid " _
            & " from sys_pver where gguid=" & utils.SqlEncode(sVguid)
        If db.OpenDbRst("", strSql, oRst1, False) <> 0 Then
            Response.Write("DataBase Error!")
            Response.End()
        End If
        If Not oRst1.eof Then
            ' The stored finish date is formatted with FmtTime100, the same formatting applied to
            ' the posted value below, so both are compared in one format.
            planfinishdate = oRst1("planfinishdate").Value.ToString()
            If planfinishdate <> "" Then
                planfinishdate = utils.FmtTime100(planfinishdate)
            End If
            planprojworktime = oRst1("planprojworktime").Value.ToString()
            If planprojworktime = "" Then
                planprojworktime = "0"
            Else
                ' Stored work time is divided by 60 to get the form's unit. For example, 450
                ' becomes 7.5, and that is compared with the posted text.
                planprojworktime = planprojworktime / 60
            End If
            pver_estimate_chance = oRst1("pver_estimate_chance").Value.ToString()
            pver_estimate_size = oRst1("pver_estimate_size").Value.ToString()
            If (pver_estimate_size = "") Then
                pver_estimate_size = "0"
            End If

            pver_new_worktime = oRst1("pver_new_worktime_warp").Value.ToString()
            If (pver_new_worktime = "") Then
                pver_new_worktime = "0"
            Else
                ' Stored warp values are divided by 100 to get the form's unit. For example, 500
                ' becomes 5.
                pver_new_worktime = pver_new_worktime / 100
            End If
            pver_new_span = oRst1("pver_new_span_warp").Value.ToString()
            If (pver_new_span = "") Then
                pver_new_span = "0"
            Else
                pver_new_span = pver_new_span / 100
            End If
            pver_new_max_worktime = oRst1("pver_new_max_worktime").Value.ToString()
            If (pver_new_max_worktime = "") Then
                pver_new_max_worktime = "0"
            Else
                pver_new_max_worktime = pver_new_max_worktime / 60
            End If

            ' The control flag is compared as stored text, with no conversion.
            pver_iscontrol = oRst1("pver_iscontrol").Value.ToString()

            If (sAction = "EDIT") Then

                If Not bCreate Then
                    ' An empty posted finish date always counts as a change, even if the stored
                    ' date is empty too.
                    If oedit.WEGetControlValue("planfinishdate", 12).ToString() <> "" Then

                        If planfinishdate & "" <> utils.FmtTime100(oedit.WEGetControlValue("planfinishdate", 12).ToString()) Then
                            bCreate = True
                        End If
                    Else
                        bCreate = True
                    End If
                End If

                If Not bCreate Then
                    ' These are text comparisons, so equal numbers written differently (for
                    ' example "8" and "8.0") count as a change.
                    If planprojworktime & "" <> oedit.WEGetControlValue("planprojworktime", 12).ToString() Then
                        bCreate = True
                    End If
                End If

                If Not bCreate Then
                    If pver_estimate_chance & "" <> oedit.WEGetControlValue("pver_estimate_chance", 12).ToString() Then
                        bCreate = True
                    End If
                End If

                If Not bCreate Then
                    If pver_estimate_size & "" <> oedit.WEGetControlValue("pver_estimate_size", 12).ToString() Then
                        bCreate = True
                    End If
                End If

                If Not bCreate Then
                    If pver_new_worktime & "" <> oedit.WEGetControlValue("pver_new_worktime_warp", 12).ToString() Then
                        bCreate = True
                    End If
                End If

                If Not bCreate Then
                    If pver_new_span & "" <> oedit.WEGetControlValue("pver_new_span_warp", 12).ToString() Then
                        bCreate = True
                    End If
                End If

                If Not bCreate Then
                    If pver_new_max_worktime & "" <> oedit.WEGetControlValue("pver_new_max_worktime", 12).ToString() Then
                        bCreate = True
                    End If
                End If

                If Not bCreate Then
                    If (pver_iscontrol & "") <> oedit.WEGetControlValue("pver_iscontrol", 12).ToString() Then
                        bCreate = True
                    End If
                End If


            Else
                ' Any action other than EDIT, including ADD, always creates the estimate row.
                bCreate = True
            End If

            If (bCreate) Then

                ' The current project metrics and counters for this version come from this
                ' collection, under report kind "ESTIMATE".
                oCol = utils.GetNewProjStateCollection(sPguid, sVguid, "ESTIMATE", "")

                stsGguid = utils.GetGGUID()

                ' "FROM_VER_ADD" marks rows that DeleteVersion ignores and removes in controlled
                ' projects. Every other case is "FROM_VER".
                If sAction = "ADD" AndAlso utils.getProjValue(sPguid, "iscontrol_esti") = "Y" Then
                    sReportType = "FROM_VER_ADD"
                Else
                    sReportType = "FROM_VER"
                End If

                plan_use_worktime = oCol("plan_use_worktime")
                plan_use_worktime_progress = oCol("plan_use_worktime_progress")
                finished_worktime = oCol("finished_worktime")
                finished_worktime_progress = oCol("finished_worktime_progress")
                used_worktime = oCol("used_worktime")
                used_worktime_progress = oCol("used_worktime_progress")
                assigned_worktime = oCol("assigned_worktime")
                assigned_span = oCol("assigned_span")
                old_estimate_span = oCol("old_estimate_span")
                used_span = oCol("used_span")
                ' The collection's forcast_worktime goes into old_estimate_worktime, and its
                ' old_estimate_worktime goes into old_confirm_worktime. The insert writes them
                ' back under those same column names.
                old_estimate_worktime = oCol("forcast_worktime")
                forcast_span = oCol("forcast_span")
                uncheck_worktime = oCol("uncheck_worktime")
                old_confirm_uguid = oCol("old_confirm_uguid")
                old_confirm_time = oCol("old_confirm_time")
                old_confirm_size = oCol("old_estimate_size")
                old_confirm_worktime = oCol("old_estimate_worktime")
                old_confirm_finishdate = oCol("old_estimate_finishdate")
                old_confirm_worktime_warp = oCol("old_estimate_worktime_warp")
                old_confirm_span_warp = oCol("old_estimate_span_warp")

                ' Each warp is the relative difference from its base times 10000, rounded to 2
                ' decimals, and 0 when the base is 0. For example, used 120 against finished 100
                ' gives 20/100*10000 = 2000. This one is stored in used_worktime_warp.
                If finished_worktime <> 0 Then
                    finished_worktime_warp_ = Math.Round(((used_worktime - finished_worktime) * 1.0 / finished_worktime) * 10000, 2)
                Else
                    finished_worktime_warp_ = 0
                End If

                ' For example, finished progress 50 against planned 40 gives 10/40*10000 = 2500,
                ' stored as finished_worktime_progress_warp.
                If plan_use_worktime_progress <> 0 Then
                    finished_progress_warp_ = Math.Round(((finished_worktime_progress - plan_use_worktime_progress) * 1.0 / plan_use_worktime_progress) * 10000, 2)
                Else
                    finished_progress_warp_ = 0
                End If

                ' The used, assigned and forecast span warps all share old_estimate_span as their
                ' base, so a zero base makes all three 0.
                If old_estimate_span <> 0 Then
                    used_span_warp = Math.Round(((used_span - old_estimate_span) * 1.0 / old_estimate_span) * 10000, 2)
                Else
                    used_span_warp = 0
                End If
                ' Assigned and forecast work-time warps share the old confirmed work time as base.
                ' For example, assigned 90 against 100 gives -1000.
                If old_confirm_worktime <> 0 Then
                    new_assigned_worktime_warp = Math.Round(((assigned_worktime - old_confirm_worktime) * 1.0 / old_confirm_worktime) * 10000, 2)
                Else
                    new_assigned_worktime_warp = 0
                End If
                If old_estimate_span <> 0 Then
                    new_assigned_span_warp = Math.Round(((assigned_span - old_estimate_span) * 1.0 / old_estimate_span) * 10000, 2)
                Else
                    new_assigned_span_warp = 0
                End If
                If old_confirm_worktime <> 0 Then
                    forcast_worktime_warp = Math.Round(((old_estimate_worktime - old_confirm_worktime) * 1.0 / old_confirm_worktime) * 10000, 2)
                Else
                    forcast_worktime_warp = 0
                End If

                If old_estimate_span <> 0 Then
                    forcast_span_warp = Math.Round(((forcast_span - old_estimate_span) * 1.0 / old_estimate_span) * 10000, 2)
                Else
                    forcast_span_warp = 0
                End If


                ' Requirement and bug counters are copied unchanged from the collection.
                total_reqr = oCol("total_reqr")
                todo_reqr = oCol("todo_reqr")
                doing_reqr = oCol("doing_reqr")
                done_reqr = oCol("done_reqr")
                cancel_reqr = oCol("cancel_reqr")

                total_bugr = oCol("total_bugr")
                todo_bugr = oCol("todo_bugr")
                doing_bugr = oCol("doing_bugr")
                done_bugr = oCol("done_bugr")
                cancel_bugr = oCol("cancel_bugr")


                ' The new estimate values come from the form, and the estimator is the logged-in
                ' user at the current server time.
                new_estimate_chance = oedit.WEGetControlValue("pver_estimate_chance", 12).ToString()
                estimate_uguid = sLoginUguid
                estimate_time = Now()

                pver_estimate_size = oedit.WEGetControlValue("pver_estimate_size", 12).ToString()

                ' Posted values are converted back to stored units, the reverse of the division
                ' above. For example, 7.5 work time becomes 450 and a warp of 5 becomes 500.
                new_estimate_worktime = CDbl(oedit.WEGetControlValue("planprojworktime", 12).ToString()) * 60


                pver_new_stateat = oedit.WEGetControlValue("planstartdate", 12).ToString()
                pver_new_finishdate = oedit.WEGetControlValue("planfinishdate", 12).ToString()

                new_worktime_warp = CDbl(oedit.WEGetControlValue("pver_new_worktime_warp", 12).ToString()) * 100
                new_span_warp = CDbl(oedit.WEGetControlValue("pver_new_span_warp", 12).ToString()) * 100
                new_max_worktime = CDbl(oedit.WEGetControlValue("pver_new_max_worktime", 12).ToString()) * 60

                ' Evidence, memo and attachment count get fixed values. The same user and time are
                ' recorded as confirmer, so the row is written with state "O".
                estimate_evidence = "none"
                apply_memo = "none"
                attachfiles0 = 0
                pver_iscontrol = oedit.WEGetControlValue("pver_iscontrol", 12).ToString()
                confirm_memo = "none"
                confirm_uguid = sLoginUguid
                confirm_time = Now()

                state = "O"

                btime = Now()
                mtime = Now()

                'change 行strSql,insert一行proj_state
                strSql = "insert into proj_state(gguid,report_type,pguid,vguid,plan_use_worktime,plan_use_worktime_progress,finished_worktime,finished_worktime_progress," _
                    & " used_worktime, used_worktime_progress, assigned_worktime, assigned_span," _
                    & "old_estimate_span, used_span, forcast_worktime, forcast_span, uncheck_worktime, startdate, old_confirm_uguid," _
                    & "old_confirm_time, old_estimate_size, old_estimate_worktime, old_estimate_finishdate, old_estimate_worktime_warp," _
                    & "old_estimate_span_warp, used_worktime_warp, finished_worktime_progress_warp, used_span_warp, assigned_worktime_warp," _
                    & "assigned_span_warp, forcast_worktime_warp, forcast_span_warp, total_reqr, todo_reqr, doing_reqr, done_reqr," _
                    & "cancel_reqr, total_bugr, todo_bugr, doing_bugr, done_bugr, cancel_bugr, estimate_chance, estimate_uguid," _
                    & "estimate_time, estimate_size, estimate_worktime, estimate_finishdate, new_worktime_warp, new_span_warp, new_max_worktime," _
                    & "estimate_evidence, apply_memo, attachfiles0, iscontrol, confirm_memo, confirm_uguid, confirm_time," _
                    & "state, btime, mtime)values("
                ' Values are appended in exactly the order of the column list above. Adding or
                ' moving a column means changing both places. Numbers are appended as text without
                ' quotes.
                strSql = strSql & utils.SqlEncode(stsGguid) & ","
                strSql = strSql & utils.SqlEncodeUnicode(sReportType) & ","
                strSql = strSql & utils.SqlEncode(sPguid) & ","
                strSql = strSql & utils.SqlEncode(sVguid) & ","
                strSql = strSql & plan_use_worktime & ","
                strSql = strSql & plan_use_worktime_progress & ","
                strSql = strSql & finished_worktime & ","
                strSql = strSql & finished_worktime_progress & ","
                strSql = strSql & used_worktime & ","
                strSql = strSql & used_worktime_progress & ","
                strSql = strSql & assigned_worktime & ","
                strSql = strSql & assigned_span & ","
                strSql = strSql & old_estimate_span & ","
                strSql = strSql & used_span & ","
                strSql = strSql & old_estimate_worktime & ","
                strSql = strSql & forcast_span & ","
                strSql = strSql & uncheck_worktime & ","
                ' The row's startdate comes from the posted planstartdate, and an empty value is
                ' written as NULL.
                If pver_new_stateat & "" = "" Then
                    strSql = strSql & "NULL,"
                Else
                    strSql = strSql & utils.SDateTimeEnc(pver_new_stateat) & ","
                End If
                strSql = strSql & utils.SqlEncode(old_confirm_uguid) & ","
                If old_confirm_time & "" = "" Then
                    strSql = strSql & "NULL,"
                Else
                    strSql = strSql & utils.SDateTimeEnc(old_confirm_time) & ","
                End If
                strSql = strSql & old_confirm_size & ","
                strSql = strSql & old_confirm_worktime & ","
                If old_confirm_finishdate & "" = "" Then
                    strSql = strSql & "NULL,"
                Else
                    strSql = strSql & utils.SDateTimeEnc(old_confirm_finishdate) & ","
                End If
                strSql = strSql & old_confirm_worktime_warp & ","
                strSql = strSql & old_confirm_span_warp & ","
                ' The computed warps fill used_worktime_warp, finished_worktime_progress_warp,
                ' used_span_warp, assigned_worktime_warp, assigned_span_warp,
                ' forcast_worktime_warp and forcast_span_warp, in that order.
                strSql = strSql & finished_worktime_warp_ & ","
                strSql = strSql & finished_progress_warp_ & ","
                strSql = strSql & used_span_warp & ","
                strSql = strSql & new_assigned_worktime_warp & ","
                strSql = strSql & new_assigned_span_warp & ","
                strSql = strSql & forcast_worktime_warp & ","
                strSql = strSql & forcast_span_warp & ","
                strSql = strSql & total_reqr & ","
                strSql = strSql & todo_reqr & ","
                strSql = strSql & doing_reqr & ","
                strSql = strSql & done_reqr & ","
                strSql = strSql & cancel_reqr & ","
                strSql = strSql & total_bugr & ","
                strSql = strSql & todo_bugr & ","
                strSql = strSql & doing_bugr & ","
                strSql = strSql & done_bugr & ","
                strSql = strSql & cancel_bugr & ","
                strSql = strSql & utils.SqlEncodeUnicode(new_estimate_chance) & ","
                strSql = strSql & utils.SqlEncode(estimate_uguid) & ","
                strSql = strSql & utils.SDateTimeEnc(estimate_time) & ","
                ' estimate_size and estimate_worktime take the posted size and the converted work
                ' time.
                strSql = strSql & pver_estimate_size & ","
                strSql = strSql & new_estimate_worktime & ","
                ' estimate_finishdate comes from the posted planfinishdate, and an empty value is
                ' written as NULL.
                If pver_new_finishdate & "" = "" Then
                    strSql = strSql & "NULL,"
                Else
                    strSql = strSql & utils.SDateTimeEnc(pver_new_finishdate) & ","
                End If
                strSql = strSql & new_worktime_warp & ","
                strSql = strSql & new_span_warp & ","
                strSql = strSql & new_max_worktime & ","
                strSql = strSql & utils.SqlEncodeUnicode(estimate_evidence) & ","
                strSql = strSql & utils.SqlEncodeUnicode(apply_memo) & ","
                strSql = strSql & attachfiles0 & ","
                strSql = strSql & utils.SqlEncode(pver_iscontrol) & ","
                strSql = strSql & utils.SqlEncodeUnicode(confirm_memo) & ","
                strSql = strSql & utils.SqlEncode(confirm_uguid) & ","
                strSql = strSql & utils.SDateTimeEnc(confirm_time) & ","
                strSql = strSql & utils.SqlEncode(state) & ","
                strSql = strSql & utils.SDateTimeEnc(btime) & ","
                strSql = strSql & utils.SDateTimeEnc(mtime) & ")"

                ' One insert per call. The result of ExecuteSQL is not checked here.
                db.ExecuteSQL("", strSql)

            End If

        End If
    End Function

End Class
