' Builds the edit page for one check record. Page_Load reads the action type, action and record
' guid from the query string, fills task defaults from login and config info, and calls
' chkr_edit_init before the editlib calls. For any request other than SUBMIT it loads the chkr row
' by guid, copies its lock, pause and state fields into the page fields, and decides whether the
' state control can be edited. A SUBMIT reloads values from the session and presets the
' requirement and bug ids instead. WEGetMessageContent supplies a message title and a detail link
' for the uguid control.
Imports System
Imports seldenix.business
Imports seldenix.common

Public Class chkr_edit
    Inherits seldenix.business.CheckFormSetup
    ''' <summary>
    ''' With no As clause these fields are Object, like the typed lines below.
    ''' </summary>
    Public sActionType, sAction, sAddUguid
    Public sStateChanged, sLockFlag, sLockUguid, sLockTime, sPauseState, sPauseUguid, sPauseTime, gPguid, gUguid, sChkrGuid, sState, newTaskGuid As Object
    Public sTiidp, sNodeType, sTaskname, sTaskphase, sTasktp, sUguid_ms, sUguid_wk, sUguid_cn, sCalType, sDur As Object
    Public sTrace, sTaskMemo, sVguid, sDtbegin_act, sDtend_act, strSql, objRst, sNoRecordMsg As Object
    Public tasklib As New TaskPage()
    Public sFrom As Object
    Public mguid As Object
    Protected outIsControl, outMax_Worktime, outWarning_FinishDate, outError_FinishDate, outWarning_Pduration, outError_Pduration As Object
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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        utils.WriteAspHeader()
        utils.LoginCheck()
        sFrom = Me.Request.QueryString("from")

        gPguid = utils.getLastPCd()
        gUguid = utils.getLoginInfo("gguid")

        ' These fields are reset on every load, so sLockFlag and sStateChanged stay empty unless
        ' the loaded row sets them.
        sStateChanged = ""
        sLockFlag = ""
        sLockUguid = ""
        sLockTime = ""

        sTrace = "Y"
        sTasktp = "workcate__TEST"

        sTaskphase = "UT"

        sCalType = "CAL_DEFAULT"
        sDur = utils.getConfigInfo("daily_hpd")
        sUguid_ms = utils.getLoginInfo("gguid")
        sUguid_cn = utils.getLoginInfo("gguid")

        ' Appending "" turns a missing query parameter into an empty string, so comparisons such
        ' as sActionType = "SUBMIT" work on an absent value.
        sActionType = Request.QueryString("acttype") & ""
        sAction = Request.QueryString("act") & ""
        sChkrGuid = Request.QueryString("cguid") & ""

        ' Runs first, passing this page, the form name frmbgadd and the relative path, ahead of
        ' every editlib call below.
        Call chkr_edit_init(gPguid, gUguid, "frmbgadd", "../", Me)
        editlib.WELoadAction(sActionType, sAction)
        editlib.WESetControlValue("fileguid", 16, sChkrGuid)
        If sActionType = "SUBMIT" Then
            editlib.WESetAddModel(True)
        End If

        If sActionType <> "SUBMIT" Then
            strSql = "select gguid, chkrcd, pguid, vguid, mguid, "
            strSql = strSql & " reqrguid, bugrguid, projphase, testenv, "
            strSql = strSql & " addedfiles, chkroutline, chkrtestdesc, chkrexpectation, state,"
            strSql = strSql & " uguid, btime, mtime, vguidchange, priority, "
            strSql = strSql & " severity, testcate, checkuguid, checkresult, checktime, "
            strSql = strSql & " lockuguid, locktime, workuguid, worktime, closeuguid, "
            strSql = strSql & " closetime, pausestate, pauseuguid, pausetime, udf1, "
            strSql = strSql & " udf2, udf3, udf4, udf5, udf6, udf7, udf8, attachfiles0,testtp,weight"
            ' Single quotes in the guid are doubled so the value stays inside the SQL string
            ' literal.
            strSql = strSql & " from chkr where gguid='" & Replace(sChkrGuid, "'", "''") & "'"
            ' A nonzero return from OpenDbRst counts as failure: the page writes an error and
            ' Response.End stops the request.
            If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
                Response.Write( "DataBase Error!" ): Response.End()
            End If

            If Not (objRst.eof) Then
                editlib.WELoadDataFromRst(objRst)

                sTaskname = utils.SFormat1(utils.getRes("ptest_res", "chkrtest"), objRst("chkrcd").Value.ToString)
                sTaskMemo = objRst("chkroutline").Value.ToString & ""
                sAddUguid = objRst("uguid").Value.ToString & ""
                sLockUguid = objRst("lockuguid").Value.ToString & ""
                sLockTime = objRst("locktime").Value.ToString & ""
                sState = objRst("state").Value.ToString & ""
                sVguid = objRst("vguid").Value & ""

                ' The state-changed message is built only when the caller passed a state and it
                ' differs from the stored one. For example, a URL state of A with a stored state
                ' of B gives a message naming B.
                If Me.Request.QueryString("state") & "" <> "" And Not (sState = Me.Request.QueryString("state") & "") Then
                    sStateChanged = utils.SFormat1(utils.getRes("pub_res", "gs_State_Changed"), utils.getCollInfo("pCHKRSTATE", sState, ""))
                End If

                sPauseState = objRst("pausestate").Value.ToString & ""
                sPauseUguid = objRst("pauseuguid").Value.ToString & ""
                sPauseTime = objRst("pausetime").Value.ToString & ""
                mguid = objRst("mguid").value.tostring
                sUguid_wk = utils.getProjModValue(gPguid, mguid, "utestor")
                ' A lock owner on the row produces a notice showing that user's name and the lock
                ' time in red.
                If Not (sLockUguid = "") Then
                    sLockFlag = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;[" & ptPPRM_NOEDITMGS1() & "<font color=red>" & utils.getUserValue(sLockUguid, "uname") & "&lt;" & sLockTime & "&gt;</font>" & ptPPRM_NOEDITMSG2() & "]"
                End If
            Else ' No Record
                sNoRecordMsg = utils.getRes("pub_res", "gsMSG_ComNoRecord")
            End If

            ' The state control gets flag Y only if every condition holds: the user is the project
            ' admin or has chkr_cstatem permission, the project allows state edits, the record is
            ' unlocked or locked by this user, and it is not paused. Otherwise the flag is N.
            If (gUguid = utils.getProjValue(gPguid, "padmin") Or utils.getPerm(gPguid, "chkr_cstatem")) And utils.getProjValue(gPguid, "allowstateedit") = "Y" And (sLockUguid = "" Or sLockUguid = gUguid) _
                And sPauseState = "" Then
                editlib.WESetControlValue("state", 13, "Y")
            Else
                editlib.WESetControlValue("state", 13, "N")
            End If
        Else ' ACTION
            editlib.WELoadDataFromSession()
        End If

        editlib.WELoadDefaultValue()

        ' A SUBMIT, or a row without a vguid, falls back to the project's newest version, so
        ' GetWarningAndError always receives one.
        If sVguid & "" = "" Then
            sVguid = utils.GetNewestVersion(gPguid)
        End If
        utils.GetWarningAndError(gPguid, "", sVguid, "", outIsControl, outMax_Worktime, outWarning_FinishDate, outError_FinishDate, outWarning_Pduration, outError_Pduration)
        If sActionType = "SUBMIT" Then
            editlib.WESetControlValue("txt_reqrid", 12, Request.QueryString("reqrguid"))
            editlib.WESetControlValue("txt_bugid", 12, Request.QueryString("bugrguid"))
        End If
    End Sub

    ''' <summary>
    ''' Only "uguid" (matched case-insensitively through LCase) sets the ByRef outputs. Other names
    ''' leave them unchanged, and sContent is never assigned here.
    ''' </summary>
    Public Function WEGetMessageContent(ByVal sName As Object, ByRef sTitle As Object, ByRef sContent As Object, ByRef sURL As Object)
        Select Case LCase(sName)
            Case "uguid"
                sTitle = utils.getRes("chk_res", "MSGCHK") & editlib.WEGetControlValue("chkrcd", 12)
                sURL = "pprm/chkr_detail_frame.aspx?cguid=" & sChkrGuid & "&lastpcd=" & utils.SUrlEnc(gPguid)
        End Select
    End Function
End Class
