' Code-behind for a bug-record edit page built on the bugr business class. On load it checks the
' login and sets defaults for a rework task tied to the record. Outside SUBMIT mode it reads the
' bug row by its guid and works out lock, pause and state-change notices and whether the state
' field may be edited. In SUBMIT mode it restores form data from the session instead. Both paths
' then apply default values and look up warning and error limits for the record's version, and
' WEGetMessageContent gives a message title and link for user fields.
Imports seldenix.common

Public Class bugr_edit
    Inherits seldenix.business.bugr

    Public sActionType As Object
    Public sAction As Object
    Public sAddUguid As Object
    Public sStateChanged As Object
    Public sLockFlag As Object
    Public sLockUguid As Object
    Public sLockTime As Object
    Public sPauseState As Object
    Public sPauseUguid As Object
    Public sPauseTime As Object
    Public gPguid As Object
    Public gUguid As Object
    Public sBugrGuid As Object
    Public sState As Object

    Public newTaskGuid As Object
    Public sTiidp As Object
    Public sNodeType As Object
    Public sTaskname As Object
    Public sTaskphase As Object
    Public sTasktp As Object
    Public sUguid_ms As Object
    Public sUguid_wk As Object
    Public sUguid_cn As Object
    Public sCalType As Object
    Public sDur As Object
    Public sTrace As Object
    Public sTaskMemo As Object
    Public sVguid As Object
    Public sDtbegin_act As Object
    Public sDtend_act As Object

    Public strSql As Object
    Public objRst As Object
    Public sNoRecordMsg As Object
    Public sFrom As Object
    Protected outIsControl As Object
    Protected outMax_Worktime As Object
    Protected outWarning_FinishDate As Object
    Protected outError_FinishDate As Object
    Protected outWarning_Pduration As Object
    Protected outError_Pduration As Object

    Public tasklib As New seldenix.business.TaskPage
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        ' InitializeComponent
        InitializeComponent()
    End Sub


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The header and login check run before any query-string value is read.
        Call utils.WriteAspHeader()
        Call utils.LoginCheck()
        '取form的值
        sFrom = Request.QueryString("from")
        gPguid = utils.getLastPCd()
        gUguid = utils.getLoginInfo("gguid")
        sStateChanged = ""
        sLockFlag = ""
        sLockUguid = ""
        sLockTime = ""
        sTrace = "Y"
        ' Task defaults: a rework task type, the default calendar, a duration from the daily_hpd
        ' setting, and the logged-in user in two of the user fields.
        sTasktp = "workcate__REWORK"
        sTaskphase = ""
        sCalType = "CAL_DEFAULT"
        sDur = utils.getConfigInfo("daily_hpd")
        sUguid_ms = utils.getLoginInfo("gguid")
        sUguid_cn = utils.getLoginInfo("gguid")
        sActionType = Request.QueryString("acttype") & ""
        sAction = Request.QueryString("act") & ""
        sBugrGuid = Request.QueryString("bguid") & ""
        ' Sets up the form "frmbgadd" with "../" as the relative root; it runs before every
        ' editlib call below.
        Call Me.bugr_edit_init(gPguid, gUguid, "frmbgadd", "../", Me)
        Call editlib.WELoadAction(sActionType, sAction)
        Call editlib.WESetControlValue("fileguid", 16, sBugrGuid)
        If sActionType = "SUBMIT" Then
            Call editlib.WESetAddModel(True)
        End If
        If sActionType <> "SUBMIT" Then
            ' Read mode: the record is loaded from the bugr table by the guid from the query
            ' string, with single quotes in the guid doubled.
            strSql = "select gguid,pguid,bugrcd,mguid,vguid,chkrguid,custguid,projphase,vguidchange,priority,severity,severity, " _
                & "finduser,finddate,bugrcauseuser,testlanguage,reshow,hardenv,softenv, " _
                & "willdate,bugroutline,bugrdesc,state,uguid,btime,bugrtp,checkuguid,checkresult,checktime,bugrcausestyle,resolvetype,resolvedesc,testcate, " _
                & "workuguid,worktime,closeuguid,closetime,lockuguid,pausestate,pauseuguid,pausetime,locktime,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,attachfiles0,bugroccurphase,weight " _
                & "from bugr where gguid='" & Replace(sBugrGuid, "'", "''") & "'"
            ' A non-zero result from OpenDbRst is treated as failure, and the response stops.
            If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
                Response.Write("DataBase Error!")
                Response.End()
            End If
            If Not objRst.eof Then
                Call editlib.WELoadDataFromRst(objRst)
                sTaskname = utils.SFormat1(utils.getRes("ptest_res", "bugrmodify"), objRst("bugrcd").Value.ToString())
                sTaskMemo = objRst("bugroutline").Value.ToString() & ""
                sAddUguid = objRst("uguid").Value.ToString() & ""
                sLockUguid = objRst("lockuguid").Value.ToString() & ""
                sLockTime = objRst("locktime").Value.ToString() & ""
                sState = objRst("state").Value.ToString() & ""

                sVguid = objRst("vguid").Value & ""
                ' The worker is the module's "uprogrammer" value, looked up by the record's
                ' project and module.
                sUguid_wk = utils.getProjModValue(objRst("pguid").Value.ToString() & "", objRst("mguid").Value.ToString() & "", "uprogrammer") & ""

                ' Only when the caller passes a state and it differs from the stored one, for
                ' example query state "2" against stored "3", is the notice built, showing the
                ' label of state "3" from the pBUGRSTATE collection.
                If CBool(Request.QueryString("state") & "" <> "") And CBool(sState <> Request.QueryString("state") & "") Then
                    sStateChanged = utils.SFormat1(utils.getRes("pub_res", "gs_State_Changed"), utils.getCollInfo("pBUGRSTATE", CType(sState, String), ""))
                End If
                sPauseState = objRst("pausestate").Value.ToString() & ""
                sPauseUguid = objRst("pauseuguid").Value.ToString() & ""
                sPauseTime = objRst("pausetime").Value.ToString() & ""
                If sLockUguid <> "" Then
                    ' The lock notice shows the locking user's name and lock time in red.
                    sLockFlag = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;[" & ptPPRM_NOEDITMGS1() & "<font color=red>" & utils.getUserValue(sLockUguid, "uname") & "&lt;" & sLockTime & "&gt;</font>" & ptPPRM_NOEDITMSG2() & "]"
                End If
            Else
                ' If no row matches, only the no-record message is set and the lock and pause
                ' fields keep their blank defaults.
                sNoRecordMsg = utils.getRes("pub_res", "gsMSG_ComNoRecord")
            End If
            ' The state control gets "Y" only when every condition holds: the user is the project
            ' admin or has bugr_bstatem permission, the project's allowstateedit is "Y", the
            ' record is unlocked or locked by this user, and it is not paused.
            If (CBool(gUguid = utils.getProjValue(gPguid, "padmin")) Or CBool(utils.getPerm(gPguid, "bugr_bstatem"))) And CBool(utils.getProjValue(gPguid, "allowstateedit") = "Y") And (sLockUguid = "" Or CBool(sLockUguid = gUguid)) And CBool(sPauseState = "") Then
                Call editlib.WESetControlValue("state", 13, "Y")
            Else
                Call editlib.WESetControlValue("state", 13, "N")
            End If
        Else
            Call editlib.WELoadDataFromSession()

        End If
        Call editlib.WELoadDefaultValue()
        ' On the SUBMIT path, or when the record has no version, sVguid is blank here, so the
        ' project's newest version is used.
        If sVguid & "" = "" Then
            sVguid = utils.GetNewestVersion(gPguid)
        End If
        ' The six out fields are passed in to receive the warning and error settings for this
        ' project and version.
        Call utils.GetWarningAndError(gPguid, "", sVguid, "", outIsControl, outMax_Worktime, outWarning_FinishDate, outError_FinishDate, outWarning_Pduration, outError_Pduration)
        If sActionType = "SUBMIT" Then
            ' On submit, the checker and customer controls are set from the query string.
            Call editlib.WESetControlValue("txt_chid", 12, Request.QueryString("chkrguid"))
            Call editlib.WESetControlValue("txt_custid", 12, Request.QueryString("custguid"))
        End If
    End Sub


    ''' <summary>
    ''' Only the listed user fields get a title (bug message text plus the bug code) and a link to
    ''' the detail frame; for any other name, sTitle and sURL are left unchanged.
    ''' </summary>
    Function WEGetMessageContent(ByVal sName, ByRef sTitle, ByRef sContent, ByRef sURL)
        Select Case LCase(sName)
            Case "uguid", "checkuguid", "bugrcauseuser", "workuguid", "closeuguid"
                sTitle = utils.getRes("bug_res", "MSGBUG") & editlib.WEGetControlValue("bugrcd", 12)
                sURL = "pprm/bugr_detail_frame.aspx?bguid=" & sBugrGuid & "&lastpcd=" & utils.SUrlEnc(gPguid)
        End Select
    End Function

End Class
