' Shows and saves the system-wide settings stored in the sys_config table. Each load writes the
' page header and runs the login and permission checks; a request that carries form fields is then
' saved through SaveConfigs, and strmsg is set to a confirmation text. GetConfigValue handles one
' setting per call: it loads the value and fills the shared fields mscode, msvalue, msname and
' msdesc, so a caller must read them before the next call overwrites them. MakeSelectArray formats
' every element of an array with one format.
Imports seldenix.common

Public Class sys_config
    Inherits System.Web.UI.Page
    Protected strSql, objRst, strmsg
    Protected ccd, cname, mmail, email, logo, taglogo, scompanylogo, strtemp, sImgName, sImgPath

    ''' <summary>
    ''' Results of the latest GetConfigValue call: the code, its current value, a ready-made label
    ''' and the localized description.
    ''' </summary>
    Protected mscode, msvalue, msname, msdesc
    ''' <summary>
    ''' Y/N values computed in SaveConfigs for the checkbox settings; sVOP is reused for both
    ''' sys_viewotherproject and edit_worktime.
    ''' </summary>
    Protected sNotiVL, sVOP

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    '''<summary>
    '''Required method for Designer support - do not modify
    '''the contents of this method with the code editor.
    '''</summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub
#End Region

    ''' <summary>
    ''' The header and the login and permission checks run before any save. Saving happens only when
    ''' the request has form fields, so a plain GET leaves strmsg unset.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()
        utils.NoPermEnd("", "sys_config")

        If Request.Form.Count > 0 Then
            SaveConfigs()
            strmsg = utils.getRes("sysconfig_res", "msg_modiok")
        End If
    End Sub

    ''' <summary>
    ''' Builds a new array with the same upper bound as value and fills each slot with
    ''' utils.SFormat1(destype, element). For example, three elements (indices 0 to 2) give three
    ''' formatted elements in the same order. An empty array has an upper bound of -1, so the result
    ''' is empty and the loop never runs.
    ''' </summary>
    Function MakeSelectArray(value, destype)
        Dim KArr(UBound(value))
        Dim Idx
        For Idx = 0 To UBound(value)
            KArr(Idx) = utils.SFormat1(destype, value(Idx))
        Next
        MakeSelectArray = KArr
    End Function

    Function SetConfigValue(scode, svalue)
        ' Both the value and the code go through SqlEncodeUnicode before they are joined into the
        ' statement. This is an UPDATE only: a code with no existing row changes nothing, so every
        ' setting must already exist as a row.
        strSql = "update sys_config set cfgvalue=" & utils.SqlEncodeUnicode(svalue) & " where cfgcd=" & utils.SqlEncodeUnicode(scode) & ""
        Dim ssql As String = ""
        db.ExecuteSQL(ssql, strSql)
    End Function

    ''' <summary>
    ''' Returns nothing; its results are left in the shared fields. The value is read with
    ''' utils.getConfigInfo2, and the display name and description come from sysconfig_res keys
    ''' chosen by the code.
    ''' </summary>
    Function GetConfigValue(ByVal scode As Object)
        Dim sname, sdesc

        mscode = scode
        msvalue = utils.getConfigInfo2(scode)

        ' UCase makes the match case-insensitive, so "sys_mailserver" and "SYS_MAILSERVER" pick
        ' the same keys. A code with no case here, such as msg_notifyself, sys_viewotherproject or
        ' edit_worktime, leaves sname and sdesc empty, which gives a blank label name and
        ' description.
        Select Case UCase(scode)
            Case "MSG_AUTOMAIL"
                sname = utils.getRes("sysconfig_res", "msCFG_MSG_AUTOMAIL_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_MSG_AUTOMAIL_Desc")
            Case "MSG_INTERVAL"
                sname = utils.getRes("sysconfig_res", "msCFG_MSG_INTERVAL_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_MSG_INTERVAL_Desc")
            Case "MSG_SHOWFORM"
                sname = utils.getRes("sysconfig_res", "msCFG_MSG_SHOWFORM_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_MSG_SHOWFORM_Desc")
            Case "PRJ_BUGRNOTIFY"
                sname = utils.getRes("sysconfig_res", "msCFG_PRJ_BUGRNOTIFY_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_PRJ_BUGRNOTIFY_Desc")
            Case "PRJ_CHKRNOTIFY"
                sname = utils.getRes("sysconfig_res", "msCFG_PRJ_CHKRNOTIFY_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_PRJ_CHKRNOTIFY_Desc")
            Case "PRJ_REQRNOTIFY"
                sname = utils.getRes("sysconfig_res", "msCFG_PRJ_REQRNOTIFY_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_PRJ_REQRNOTIFY_Desc")
            Case "SYS_ADMINEMAIL"
                sname = utils.getRes("sysconfig_res", "msCFG_SYS_ADMINEMAIL_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_SYS_ADMINEMAIL_Desc")
            Case "SYS_ALLOWMLOGIN"
                sname = utils.getRes("sysconfig_res", "msCFG_SYS_ALLOWMLOGIN_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_SYS_ALLOWMLOGIN_Desc")
            Case "SYS_COMPANYNAME"
                sname = utils.getRes("sysconfig_res", "msCFG_SYS_COMPANYNAME_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_SYS_COMPANYNAME_Desc")
            Case "SYS_LOGSTATUS"
                sname = utils.getRes("sysconfig_res", "msCFG_SYS_LOGSTATUS_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_SYS_LOGSTATUS_Desc")
            Case "SYS_MAILSERVER"
                sname = utils.getRes("sysconfig_res", "msCFG_SYS_MAILSERVER_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_SYS_MAILSERVER_Desc")
            Case "SYS_PAGERECCOUNT"
                sname = utils.getRes("sysconfig_res", "msCFG_SYS_PAGERECCOUNT_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_SYS_PAGERECCOUNT_Desc")
            Case "SYS_SESSIONTIMEOUT"
                sname = utils.getRes("sysconfig_res", "msCFG_SYS_SESSIONTIMEOUT_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_SYS_SESSIONTIMEOUT_Desc")
            Case "SYS_STATUS"
                sname = utils.getRes("sysconfig_res", "msCFG_SYS_STATUS_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_SYS_STATUS_Desc")
            Case "SYS_TEMPLATE"
                sname = utils.getRes("sysconfig_res", "msCFG_SYS_TEMPLATE_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_SYS_TEMPLATE_Desc")
            Case "DAILY_CANOVERHPD"
                sname = utils.getRes("sysconfig_res", "msCFG_DAILY_CANOVERHPD_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_DAILY_CANOVERHPD_Desc")
            Case "DAILY_HPD"
                sname = utils.getRes("sysconfig_res", "msCFG_DAILY_HPD_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_DAILY_HPD_Desc")
            Case "DAILY_MAXWORKTIME"
                sname = utils.getRes("sysconfig_res", "msCFG_DAILY_MAXWORKTIME_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_DAILY_MAXWORKTIME_Desc")
            Case "DAILY_MINWORKTIME"
                sname = utils.getRes("sysconfig_res", "msCFG_DAILY_MINWORKTIME_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_DAILY_MINWORKTIME_Desc")
            Case "DAILY_MONTHSTARTDAY"
                sname = utils.getRes("sysconfig_res", "msCFG_DAILY_MONTHSTARTDAY_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_DAILY_MONTHSTARTDAY_Desc")
            Case "SYS_MAILBY"
                sname = utils.getRes("sysconfig_res", "msCFG_SYS_MAILBY_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_SYS_MAILBY_Desc")
            ' The resource keys from here on end in lowercase "_name"/"_desc", unlike the keys
            ' above.
            Case "SYS_CONTRACTPRICE"
                sname = utils.getRes("sysconfig_res", "msCFG_SYS_CONTRACTPRICE_name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_SYS_CONTRACTPRICE_desc")
            Case "SYS_WORKTIMEPRICE"
                sname = utils.getRes("sysconfig_res", "msCFG_SYS_WORKTIMEPRICE_name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_SYS_WORKTIMEPRICE_desc")
            Case "PERSON_PROPPOPUP"
                sname = utils.getRes("sysconfig_res", "msCFG_PERSON_PROPPOPUP_name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_PERSON_PROPPOPUP_desc")
            Case "SYS_MONEY"
                sname = utils.getRes("sysconfig_res", "msCFG_SYS_MONEY_name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_SYS_MONEY_desc")
            Case "SYS_MONEYPOSITION"
                sname = utils.getRes("sysconfig_res", "msCFG_SYS_MONEYPOSITION_name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_SYS_MONEYPOSITION_desc")
            ' The codes start with SYS_, but their resource keys use the SYSTEM_ prefix.
            Case "SYS_ALLOWNTLOGIN"
                sname = utils.getRes("sysconfig_res", "msCFG_SYSTEM_ALLOWNTLOGIN_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_SYSTEM_ALLOWNTLOGIN_Desc")
            Case "SYS_ALLOWONLINELIST"
                sname = utils.getRes("sysconfig_res", "msCFG_SYSTEM_ALLOWONLINELIST_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_SYSTEM_ALLOWONLINELIST_Desc")
            Case "SYS_LOGININFO"
                sname = utils.getRes("sysconfig_res", "msCFG_SYSTEM_LOGININFO_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_SYSTEM_LOGININFO_Desc")
            Case "SYS_LOGININFOCOLOR"
                sname = utils.getRes("sysconfig_res", "msCFG_SYSTEM_LOGININFOCOLOR_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_SYSTEM_LOGININFOCOLOR_Desc")
            Case "CSV_FORMAT"
                sname = utils.getRes("sysconfig_res", "msCFG_SYSTEM_CSV_FORMAT_Name")
                sdesc = utils.getRes("sysconfig_res", "msCFG_SYSTEM_CSV_FORMAT_Desc")
        End Select

        ' Unlike the Select Case, this comparison is case-sensitive. Only the exact lowercase
        ' "sys_mailserver" gets a plain label; every other code, including "SYS_MAILSERVER", gets
        ' the red asterisk.
        If scode = "sys_mailserver" Then
            ' The label's onclick calls focus() on a script object named after the code, so the
            ' matching input must be reachable by that exact name.
            msname = "<label id='lbl_" & mscode & "' onclick='" & mscode & ".focus();'>" & sname & utils.getRes("pub_res", "gsColonTip") & "</label>&nbsp;"
        Else
            msname = "<label id='lbl_" & mscode & "' onclick='" & mscode & ".focus();'>" & sname & utils.getRes("pub_res", "gsColonTip") & "</label><font color=red>*</font>"
        End If
        msdesc = sdesc
    End Function

    ''' <summary>
    ''' Repeats the form-count guard from Page_Load, so a call on a request with no fields writes
    ''' nothing.
    ''' </summary>
    Function SaveConfigs()
        Dim bConfig, scfgvalue, toArray()
        If Request.Form.Count = 0 Then
            Exit Function
        End If

        ' Every code in this list is updated on each save, whether or not its field was posted.
        scfgvalue = "sys_companyname,sys_adminemail,sys_mailserver,sys_status"
        scfgvalue = scfgvalue & ",sys_pagereccount,sys_allowmlogin,sys_logstatus,sys_template,msg_interval"
        scfgvalue = scfgvalue & ",msg_showform,msg_automail,prj_reqrnotify,prj_chkrnotify,prj_bugrnotify"
        scfgvalue = scfgvalue & ",daily_canoverhpd,daily_hpd,daily_maxworktime,daily_minworktime,daily_monthstartday"
        scfgvalue = scfgvalue & ",sys_mailby,sys_contractprice,sys_worktimeprice,person_proppopup,sys_money,sys_moneyposition"
        scfgvalue = scfgvalue & ",sys_allowntlogin,sys_allowonlinelist,sys_logininfo,sys_logininfocolor,msg_notifyself,csv_format,sys_viewotherproject,edit_worktime"

        toArray = Split(scfgvalue, ",")
        For Each bConfig In toArray
            If bConfig = "msg_notifyself" Then
                ' A browser posts a checked checkbox that has no value attribute as "on" and
                ' leaves an unchecked one out entirely. So any value other than "on", including a
                ' missing field, is stored as "N".
                If Request.Form.Item(bConfig) = "on" Then
                    sNotiVL = "Y"
                Else
                    sNotiVL = "N"
                End If
                SetConfigValue(bConfig, sNotiVL)
            Else
                If bConfig = "sys_viewotherproject" Then
                    If Request.Form.Item(bConfig) = "on" Then
                        sVOP = "Y"
                    Else
                        sVOP = "N"
                    End If
                    SetConfigValue(bConfig, sVOP)
                ElseIf bConfig = "edit_worktime" Then
                    If Request.Form.Item(bConfig) = "on" Then
                        sVOP = "Y"
                    Else
                        sVOP = "N"
                    End If
                    SetConfigValue(bConfig, sVOP)
                Else
                    ' The raw posted text is stored as-is. A field missing from the post yields
                    ' Nothing from Request.Form.Item, and that is what gets passed to
                    ' SetConfigValue.
                    SetConfigValue(bConfig, Request.Form.Item(bConfig))
                End If
            End If
        Next
        ' One log entry covers the whole save. resetConfigInfo runs only after the loop, so every
        ' row has been updated before it is called.
        utils.WriteLog2("SYSETTING", utils.getRes("sysconfig_res", "LOGTP_CONFIG"), 3, "")
        utils.resetConfigInfo("")
    End Function

End Class
