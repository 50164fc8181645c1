' Loads a bug rework/retest record into an edit form and sets up the page values used to show it.
' Page_Load checks the login and sets fixed rework task defaults. It then reads identifiers from
' the query string and queries the work item together with its bug result row and the bug record.
' Field values go both to the edit library and to page-level variables. Lock and state-change
' messages, the tester, the version and the warning thresholds are then worked out. On a report
' submission, session data is loaded after the record data, and defaults are applied last.
Option Strict Off
Imports seldenix.common

Imports seldenix.business


Public Class bugr_debug
    Inherits seldenix.business.bugr
    ''' <summary>
    ''' Fields declared without As are Object, which Option Strict Off permits; Page_Load fills all
    ''' of them.
    ''' </summary>
    Public sActionType
    Public sAction
    Public sAddUguid
    Public sStateChanged
    Public sLockFlag
    Public sLockUguid
    Public sLockTime
    Public sPauseState
    Public sPauseUguid
    Public sPauseTime
    Public gPguid
    Public gUguid
    Public mguid
    Public sBugrGuid
    Public sWorkGuid
    Public sTaskGuid
    Public sResultGuid
    Public newTaskGuid
    Public sTiidp
    Public sNodeType
    Public sTaskname
    Public sTaskphase
    Public sTasktp
    Public sUguid_ms
    Public sUguid_wk
    Public sUguid_cn
    Public sCalType
    Public sDur
    Public sTrace
    Public sTaskMemo
    Public sVguid
    Public sDtbegin_act
    Public sDtend_act
    Public sState
    Public strSql
    Public objRst As Object
    Public bDeleteFlag
    Public sNoRecordMsg
    ''' <summary>
    ''' These six receive their values only through the GetWarningAndError call at the end of
    ''' Page_Load.
    ''' </summary>
    Protected outIsControl
    Protected outMax_Worktime
    Protected outWarning_FinishDate
    Protected outError_FinishDate
    Protected outWarning_Pduration
    Protected outError_Pduration

    Public tasklib As New seldenix.business.TaskPage

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        ' CODEGEN: This method call is required by the Web Form Designer
        ' Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        utils.WriteASPHeader()
        utils.LoginCheck()
        gPguid = utils.getlastPcd
        gUguid = utils.getLoginInfo("gguid")
        sStateChanged = ""
        sLockUguid = ""
        sLockTime = ""
        sTrace = "Y"
        ' These task defaults are fixed values and do not come from the record or the query
        ' string.
        sTasktp = "workcate__REWORK"
        sTaskphase = "UT"
        sCalType = "CAL_DEFAULT"
        sDur = utils.getConfigInfo("daily_hpd")

        sUguid_ms = utils.getLoginInfo("gguid")
        sUguid_cn = utils.getLoginInfo("gguid")

        ' Concatenating "" turns a missing query parameter (Nothing) into an empty string, so
        ' later comparisons with "" work.
        sActionType = Request.QueryString("acttype") & ""
        sAction = Request.QueryString("act") & ""
        sBugrGuid = Request.QueryString("bguid") & ""
        sWorkGuid = Request.QueryString("wguid") & ""
        sTaskGuid = Request.QueryString("tguid") & ""

        ' Runs before any editlib call in this method, with the form name and a relative path.
        Call bugr_debug_init(gPguid, gUguid, "frmbgadd", "../")

        editlib.WELoadAction(sActionType, sAction)
        editlib.WESetControlValue("fileguid", 16, sWorkGuid)

        strSql = "select bugr_resulta.gguid, bugr_resulta.wguid,bugr_resulta.tguid,bugr_resulta.bugrguid,"
        strSql = strSql & "bugr_resulta.changeoutline,bugr_resulta.changetoversion,"
        strSql = strSql & "bugr_resulta.changesource,bugr_resulta.changedoc,bugr_resulta.changedb,"
        strSql = strSql & "bugr_resulta.changememo,bugr_resulta.uguid,"
        strSql = strSql & "bugr_resulta.btime,bugr_resulta.mtime,bugr_resulta.checkuguid,"
        strSql = strSql & "bugr_resulta.checkresult,bugr_resulta.checktime,bugr_resulta.lockuguid,bugr_resulta.locktime,"
        strSql = strSql & "bugr_resulta.pausestate,bugr_resulta.pauseuguid,bugr_resulta.pausetime,bugr_resulta.attachfiles0,bugr_resulta.worktime,"
        strSql = strSql & "bugr.bugrcd,bugr.vguid,bugr.mguid,bugr.bugroutline,bugr.btime as bugraddtime,"
        strSql = strSql & "bugr.bugrtp,bugr.bugrlevel,bugr.bugrcausestyle,bugr.uguid as bugradduguid,"
        strSql = strSql & "prm_works.state "
        strSql = strSql & "FROM prm_works LEFT OUTER JOIN "
        strSql = strSql & "bugr_resulta ON prm_works.gguid = bugr_resulta.wguid CROSS JOIN "
        strSql = strSql & "bugr "
        ' Single quotes are doubled so the value stays inside the SQL literal, e.g. a'b becomes
        ' a''b. The left join keeps the work row even when it has no result row. The cross join
        ' adds the single bug row selected by its guid.
        strSql = strSql & "WHERE (prm_works.gguid = '" & Replace(sWorkGuid, "'", "''") & "') AND  "
        strSql = strSql & "(bugr.gguid = '" & Replace(sBugrGuid, "'", "''") & "') "

        ' Any nonzero return is treated as failure, and Response.End stops the page from rendering
        ' further.
        If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
            Response.Write("DataBase Error!")
            Response.End()
        End If

        ' Only the current (first) row is read even if the work has several result rows.
        If Not objRst.eof Then
            Call editlib.WELoadDataFromRst(objRst)
            ' The task name comes from a resource template filled with the bug code.
            sTaskname = utils.SFormat1(utils.getRes("ptest_res", "bugrretest"), objRst("bugrcd").value.ToString)
            sTaskMemo = objRst("bugroutline").value.ToString & ""
            sResultGuid = objRst("gguid").value.ToString & ""
            sAddUguid = objRst("uguid").value.ToString & ""
            sLockUguid = objRst("lockuguid").value.ToString & ""
            sLockTime = objRst("locktime").value.ToString & ""
            sState = objRst("state").value.ToString & ""
            sVguid = objRst("vguid").value & ""

            ' A message appears only when the caller passed a state and it differs from the stored
            ' one. For example, if the caller passed A and the record holds B, the message shows
            ' the display name of B.
            If Request.QueryString("state") & "" <> "" _
            And sState <> Request.QueryString("state") & "" Then
                sStateChanged = utils.SFormat1(utils.getRes("pub_res", "gs_State_Changed"), utils.getCollInfo("pBUGRSTATE", sState, ""))
            End If

            sPauseState = objRst("pausestate").value.ToString & ""
            sPauseUguid = objRst("pauseuguid").value.ToString & ""
            sPauseTime = objRst("pausetime").value.ToString & ""


            ' A non-empty lock user produces an HTML notice showing that user's name and lock time
            ' in red.
            If sLockUguid <> "" Then
                sLockFlag = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;["
                sLockFlag = sLockFlag & utils.getRes("ptest_res", "ptPPRM_NOEDITMGS1")
                sLockFlag = sLockFlag & "<font color=red>" & utils.getUserValue(sLockUguid, "uname") & "&lt;" & sLockTime & "&gt;</font>"
                sLockFlag = sLockFlag & utils.getRes("ptest_res", "ptPPRM_NOEDITMSG2")
                sLockFlag = sLockFlag & "]"
            End If
        Else
            sNoRecordMsg = utils.getRes("pub_res", "gsMSG_ComNoRecord")
        End If

        ' With no row, mguid keeps its previous value, which is empty on a fresh page, and that
        ' value is passed to the tester lookup.
        If Not objRst.eof Then mguid = objRst("mguid").value.ToString

        sUguid_wk = utils.getProjModValue(gPguid, mguid, "utestor")

        ' If the bug has no version, the project's newest version is used for the threshold
        ' lookup.
        If sVguid & "" = "" Then
            sVguid = utils.GetNewestVersion(gPguid)
        End If

        Call utils.GetWarningAndError(gPguid, "", sVguid, "", _
                                                 outIsControl, outMax_Worktime, _
                                                 outWarning_FinishDate, outError_FinishDate, _
                                                 outWarning_Pduration, outError_Pduration)



        ' On a report submit, session data is loaded after the record data, before defaults are
        ' applied.
        If sActionType = "REPORT_SUBMIT" Then
            Call editlib.WELoadDataFromSession()
        End If
        Call editlib.WELoadDefaultValue()
    End Sub


End Class
