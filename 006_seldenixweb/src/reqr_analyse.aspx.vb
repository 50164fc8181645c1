' Loads the analysis record for one work item and one requirement and prepares the edit form and
' status banners for display. Page_Load reads the ids from the query string, initialises the form,
' then runs one query. The query joins the work to its result row and attaches the requirement's
' columns. When a row comes back, its values fill the form and build the lock, pause and
' state-change notices; otherwise a no-record message is set. Session data and defaults are
' applied last.
Imports seldenix.business
Imports seldenix.common

Public Class reqr_analyse
    Inherits RequirementForm

    ''' <summary>
    ''' Late-bound Object fields, so appending "" below turns missing or null values into empty
    ''' strings before they are compared.
    ''' </summary>
    Public sActionType, sAction, sAddUguid, sStateChanged, sLockFlag, sLockUguid, sLockTime, sPauseState, sPauseUguid, sPauseTime, gPguid, gUguid, sReqrGuid, sWorkGuid, sTaskGuid As Object
    Public sResultGuid, sState, strSql, objRst, bDeleteFlag, sNoRecordMsg As Object
    Public listlib As New GridPage
#Region " Web Form Designer Generated Code "

    '该调用是 Web Form 设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web Form Designer 要求该方法调用。
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()

        gPguid = utils.getLastPCd
        gUguid = utils.getLoginInfo("gguid")
        ' Start empty so the state and lock notices stay blank when no row is found or the row has
        ' no lock.
        sStateChanged = ""
        sLockUguid = ""
        sLockTime = ""

        ' Appending "" makes an absent query key yield "" rather than Nothing.
        sActionType = Me.Request.QueryString("acttype") & ""
        sAction = Me.Request.QueryString("act") & ""

        sReqrGuid = Me.Request.QueryString("rguid") & ""
        sWorkGuid = Me.Request.QueryString("wguid") & ""
        sTaskGuid = Me.Request.QueryString("tguid") & ""
        reqr_analyse_init(gPguid, gUguid, "frmbgadd", "../")
        editlib.WELoadAction(sActionType, sAction)
        editlib.WESetControlValue("fileguid", 16, sWorkGuid)

        strSql = "select reqr_result.gguid, reqr_result.wguid,reqr_result.tguid,reqr_result.reqrguid,"
        strSql = strSql & "reqr_result.designresult,"
        strSql = strSql & "reqr_result.uguid,"
        strSql = strSql & "reqr_result.btime,reqr_result.mtime,reqr_result.checkuguid,"
        strSql = strSql & "reqr_result.checkresult,reqr_result.checktime,reqr_result.lockuguid,reqr_result.locktime,"
        strSql = strSql & "reqr_result.pausestate,reqr_result.pauseuguid,reqr_result.pausetime,reqr_result.attachfiles0,reqr_result.changesource,reqr_result.worktime,"
        strSql = strSql & "reqr.reqrcd,reqr.vguid,reqr.mguid,reqr.reqroutline,"
        strSql = strSql & "reqr_result.vguidchange,reqr.uguid as adduguid,"
        strSql = strSql & "prm_works.state "
        strSql = strSql & "FROM prm_works LEFT OUTER JOIN "
        ' With the LEFT OUTER JOIN, a work that has no result row still returns a row, with its
        ' reqr_result columns null. The CROSS JOIN, filtered to one reqr.gguid, adds that
        ' requirement's columns to the row.
        strSql = strSql & "reqr_result ON prm_works.gguid = reqr_result.wguid CROSS JOIN "
        strSql = strSql & "reqr "
        ' Single quotes in the ids are doubled, so each value stays inside its SQL string literal.
        strSql = strSql & "WHERE (prm_works.gguid = '" & Replace(sWorkGuid, "'", "''") & "') AND  "
        strSql = strSql & "(reqr.gguid = '" & Replace(sReqrGuid, "'", "''") & "') "

        ' A nonzero return counts as failure, and Response.End stops the page before the recordset
        ' is read.
        If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
            Me.Response.Write("DataBase Error!")
            Me.Response.End()
        End If
        ' Only the current (first) row is used.
        If Not objRst.eof Then
            editlib.WELoadDataFromRst(objRst)
            sResultGuid = objRst("gguid").Value.ToString & ""
            sAddUguid = objRst("uguid").Value.ToString & ""
            sLockUguid = objRst("lockuguid").Value.ToString & ""
            sLockTime = objRst("locktime").Value.ToString & ""
            sState = objRst("state").Value.ToString & ""
            ' The notice appears only when the caller passed a state and it differs from the
            ' stored one. For example, a caller passing state=1 against a stored 2 gets the
            ' message with state 2's label.
            If Me.Request.QueryString("state") & "" <> "" And sState <> Me.Request.QueryString("state") & "" Then
                sStateChanged = utils.SFormat1(utils.getRes("pub_res", "gs_State_Changed"), utils.getCollInfo("pREQRSTATE", sState, ""))
            End If

            sPauseState = objRst("pausestate").Value.ToString & ""
            sPauseUguid = objRst("pauseuguid").Value.ToString & ""
            sPauseTime = objRst("pausetime").Value.ToString & ""

            If sLockUguid <> "" Then
                sLockFlag = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;[" & ptPPRM_NOEDITMGS1() & "<font color=red>" & utils.getUserValue(sLockUguid, "uname") & "&lt;" & sLockTime & "&gt;</font>" & ptPPRM_NOEDITMSG2() & "]"
            End If
            ' The pause notice is appended after any lock notice, so both can appear in one banner
            ' string.
            If sPauseState <> "" Then
                sLockFlag = sLockFlag & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;["
                sLockFlag = sLockFlag & utils.SFormat1(utils.getRes("pub_res", "gs_PAUSING"), "<font color=red>" & utils.getUserValue(sPauseUguid, "uname") & "&lt;" & sPauseTime & "&gt;</font>")
                sLockFlag = sLockFlag & utils.getRes("pub_res", "PauseState") & utils.getRes("pub_res", "gsColonTip") & utils.getCollInfo("PREQRSTATE", sPauseState, "")
                sLockFlag = sLockFlag & "]"
            End If

        Else
            sNoRecordMsg = utils.getRes("pub_res", "gsMSG_ComNoRecord")
        End If

        ' On REPORT_SUBMIT the session load runs after the database load, and WELoadDefaultValue
        ' always runs last.
        If sActionType = "REPORT_SUBMIT" Then
            editlib.WELoadDataFromSession()
        End If
        editlib.WELoadDefaultValue()
    End Sub

End Class
