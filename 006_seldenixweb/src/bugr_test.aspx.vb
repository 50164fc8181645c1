Imports seldenix.common.db
Imports seldenix.common.utils
Imports seldenix.business.wks

''' <summary>
''' Display side of the pair: it reads the bugr and work identifiers from the query string, loads
''' one joined row into editlib, and exposes lock, pause and state text through public fields for
''' the page markup to show.
''' </summary>
Public Class bugr_test
    Inherits seldenix.business.bugr

    Public sActionType
    Public sAction
    Public sAddUguid
    ''' <summary>
    ''' Stays empty unless the caller passes a state in the query string that differs from the state
    ''' now stored on the work row.
    ''' </summary>
    Public sStateChanged

    ''' <summary>
    ''' Holds an HTML fragment naming the locking user and lock time; it is set only when the row
    ''' has a lock user.
    ''' </summary>
    Public sLockFlag

    Public sLockUguid
    Public sLockTime
    Public sPauseState
    Public sPauseUguid
    Public sPauseTime

    Public gPguid
    Public gUguid

    Public sBugrGuid
    Public sWorkGuid
    Public sTaskGuid

    Public sResultGuid

    Public sState
    Public strSql, objRst
    Public bDeleteFlag
    Public sNoRecordMsg
#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动下面的代码。
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The order matters: login is checked before any data is read, and bugr_test_init runs before
    ''' every editlib call below.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        WriteAspHeader()
        LoginCheck()
        gPguid = getLastPCd()
        gUguid = getLoginInfo("gguid")

        sStateChanged = ""


        sLockUguid = ""
        sLockTime = ""


        ' Appending "" turns a missing query value into an empty string, so the later comparisons
        ' never see Nothing.
        sActionType = Me.Request.QueryString("acttype") & ""
        sAction = Me.Request.QueryString("act") & ""

        sBugrGuid = Me.Request.QueryString("bguid") & ""
        sWorkGuid = Me.Request.QueryString("wguid") & ""
        sTaskGuid = Me.Request.QueryString("tguid") & ""

        bugr_test_init(gPguid, gUguid, "frmbgadd", "../")

        editlib.WELoadAction(sActionType, sAction)
        editlib.WESetControlValue("fileguid", 16, sWorkGuid)
        '临时选择主表的某些字段

        strSql = "select bugr_resultb.gguid, bugr_resultb.wguid,bugr_resultb.tguid,bugr_resultb.bugrguid,"
        strSql &= "bugr_resultb.testresult,"
        strSql &= "bugr_resultb.uguid,"
        strSql &= "bugr_resultb.btime,bugr_resultb.mtime,bugr_resultb.checkuguid,"
        strSql &= "bugr_resultb.checkresult,bugr_resultb.checktime,bugr_resultb.lockuguid,bugr_resultb.locktime,"
        strSql &= "bugr_resultb.pausestate,bugr_resultb.pauseuguid,bugr_resultb.pausetime,bugr_resultb.attachfiles0,"
        strSql &= "bugr.bugrcd,bugr.vguid,bugr.mguid,bugr.bugroutline,bugr.btime as bugraddtime,"
        strSql &= "bugr.bugrtp,bugr.bugrlevel,bugr.bugrcausestyle,bugr.vguidchange,bugr.uguid as bugradduguid,"
        strSql &= "prm_works.state, bugr_resultb.isok "
        ' The left join keeps the work row even when it has no result row, and those result
        ' columns then come back null; the cross join pairs it with the single bugr row chosen by
        ' guid.
        strSql &= "FROM prm_works LEFT OUTER JOIN "
        strSql &= "bugr_resultb ON prm_works.gguid = bugr_resultb.wguid CROSS JOIN "
        strSql &= "bugr "
        ' Quotes are doubled so that the value stays inside the SQL string literal; for example
        ' a'b is sent as 'a''b'.
        strSql &= "WHERE (prm_works.gguid = '" & Replace(sWorkGuid, "'", "''") & "') AND  "
        strSql &= "(bugr.gguid = '" & Replace(sBugrGuid, "'", "''") & "') "


        ' A nonzero return from OpenDbRst is treated as failure, and the response ends before any
        ' field is filled.
        If OpenDbRst("", strSql, objRst, False) <> 0 Then
            Me.Response.Write("DataBase Error!")
            Me.Response.End()
        End If

        ' An empty result means no work and bugr pair matched both guids, so only sNoRecordMsg is
        ' set.
        If Not objRst.eof Then
            editlib.WELoadDataFromRst(objRst)
            sResultGuid = objRst("gguid").Value & ""
            sAddUguid = objRst("uguid").Value & ""
            sLockUguid = objRst("lockuguid").Value & ""
            sLockTime = objRst("locktime").Value & ""
            sState = objRst("state").Value & ""
            ' The check runs only when a state was passed; for example, a passed state of 2
            ' against a stored state of 3 produces the message built from the pBUGRSTATE entry for
            ' 3.
            If Not (Me.Request.QueryString("state") & "" = "") And _
               Not (sState = Me.Request.QueryString("state") & "") Then
                sStateChanged = SFormat1(getRes("pub_res", "gs_State_Changed"), getCollInfo("pBUGRSTATE", sState, ""))
            End If
            sPauseState = objRst("pausestate").Value & ""
            sPauseUguid = objRst("pauseuguid").Value & ""
            sPauseTime = objRst("pausetime").Value & ""



            If Not sLockUguid = "" Then
                ' The lock time is wrapped in &lt; and &gt; so that the browser shows it in angle
                ' brackets inside the red text.
                sLockFlag = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;[" & _
                            CType(Me, seldenix.business.ProjectParamsPage).ptPPRM_NOEDITMGS1() & _
                            "<font color=red>" & _
                            getUserValue(sLockUguid, "uname") & _
                            "&lt;" & sLockTime & _
                   "&gt;</font>" & CType(Me, seldenix.business.ProjectParamsPage).ptPPRM_NOEDITMSG2() & "]"
            End If
        Else
            sNoRecordMsg = getRes("pub_res", "gsMSG_ComNoRecord")
        End If
        ' On REPORT_SUBMIT the values that the back page saved to the session replace the ones
        ' just loaded from the database; the defaults are then applied last.
        If sActionType = "REPORT_SUBMIT" Then
            editlib.WELoadDataFromSession()
        End If
        editlib.WELoadDefaultValue()
    End Sub
End Class

''' <summary>
''' Post side of the pair: it reads the multipart form, checks that the work state has not moved on
''' since the form was shown, saves uploaded files and applies the chosen report action.
''' </summary>
Public Class bugr_test_back
    Inherits seldenix.business.bugr

    Public sActionType
    Public sAction
    Public sContinueAdd
    Public sIfContinue
    Public gPguid
    Public gUguid
    Public sBugrGuid
    Public sWorkGuid
    Public sTaskGuid

    Public sResultGuid

    Public sState
    Public sNewState
    Public strSql, objRst
    Public changetoversion
    Public objRst1

    Public sLockFlag
    Public sStateChanged
    Public bDeleteFlag
    Public sNoRecordMsg

    Public tasklib As New seldenix.business.TaskPage
    Public uploadlib As New seldenix.common.upload


#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动下面的代码。
        InitializeComponent()
    End Sub


#End Region

    ''' <summary>
    ''' The action fields are read only after uploadlib.doRequest has parsed the post, because
    ''' getForm reads from that parsed request.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        WriteAspHeader()
        LoginCheck()
        sStateChanged = ""
        gPguid = getLastPCd()
        gUguid = getLoginInfo("gguid")

        uploadlib.doRequest()

        ' The action values are upper-cased, so the Select Case branches below match upper-case
        ' literals whatever case the form sends.
        sActionType = UCase(uploadlib.getForm("acttype") & "")
        sAction = UCase(uploadlib.getForm("act") & "")

        sBugrGuid = uploadlib.getForm("bguid") & ""
        sWorkGuid = uploadlib.getForm("wguid") & ""
        sTaskGuid = uploadlib.getForm("tguid") & ""
        sResultGuid = uploadlib.getForm("resultguid") & ""
        sContinueAdd = uploadlib.getForm("continueadd") & ""
        sIfContinue = uploadlib.getForm("ifcontinue") & ""
        ' The state the form was showing, which is compared with the current stored state before
        ' anything is written.
        sState = uploadlib.getForm("state") & ""

        bugr_test_init(gPguid, gUguid, "frmbgadd", "../")

        editlib.WESetFormPosted(True)

        editlib.WELoadAction(sActionType, sAction)
        editlib.WESetControlValue("fileguid", 16, sWorkGuid)

        ' WEParseData runs after the action is loaded, and WEBuildUpdateSQL and WEGetControlValue
        ' below use the parsed values.
        editlib.WEParseData()

        ' Saving to the session lets the display page restore the user's input on REPORT_SUBMIT.
        If sActionType = "REPORT_SUBMIT" Then
            editlib.WESaveDataToSession()
        End If

        '检查记录状态是否改变

        sNewState = wkslib.WKSGetState("prm_works", sWorkGuid)
        ' If another change moved the work to a new state, sStateChanged is set and nothing is
        ' saved: no files, no update and no state change.
        If sState <> sNewState Then
            sStateChanged = SFormat1(getRes("pub_res", "gs_State_Changed"), getCollInfo("pBUGRSTATE", sNewState, ""))
        End If
        If sStateChanged = "" Then
            ' Files are saved before the action runs, so they are stored for any action type,
            ' including ones that no branch below handles.
            uploadlib.saveAllFile("BUGRT", sWorkGuid)

            Select Case sActionType
                ' An empty action type changes only the report state; the result row is not
                ' updated.
                Case ""
                    wkslib.WKSChangeReportState("bugr", "bugr_resultb", gPguid, sBugrGuid, sWorkGuid, sState, sActionType, sAction, sIfContinue, "", "")

                Case "REPORT_SUBMIT"

                    ' The result row is updated before the state change, and the testresult value
                    ' is passed on to WKSChangeReportState.
                    strSql = "update bugr_resultb set " & editlib.WEBuildUpdateSQL() & " where gguid='" & Replace(sResultGuid, "'", "''") & "'"
                    ExecuteSQL("", strSql)
                    WriteLog2("BUGR", ptLOG_B4(), 3, sWorkGuid)

                    wkslib.WKSChangeReportState("bugr", "bugr_resultb", gPguid, sBugrGuid, sWorkGuid, sState, sActionType, sAction, sIfContinue, editlib.WEGetControlValue("testresult", 12), "")

                Case "REPORT_MODIFY"

                    strSql = "update bugr_resultb set " & editlib.WEBuildUpdateSQL() & " where gguid='" & Replace(sResultGuid, "'", "''") & "'"
                    ExecuteSQL("", strSql)

                    ' W_N_Y and W_N_W pass the checkresult value on, and any other act passes an
                    ' empty string; W_N_Y logs with ptLOG_B6 here, while W_N_W logs with ptLOG_B5
                    ' in the second Select below.
                    Select Case sAction
                        Case "W_N_Y"
                            wkslib.WKSChangeReportState("bugr", "bugr_resultb", gPguid, sBugrGuid, sWorkGuid, sState, sActionType, sAction, sIfContinue, editlib.WEGetControlValue("checkresult", 12), "")

                            WriteLog2("BUGR", ptLOG_B6(), 3, sWorkGuid)
                        Case "W_N_W"
                            wkslib.WKSChangeReportState("bugr", "bugr_resultb", gPguid, sBugrGuid, sWorkGuid, sState, sActionType, sAction, sIfContinue, editlib.WEGetControlValue("checkresult", 12), "")
                        Case Else
                            wkslib.WKSChangeReportState("bugr", "bugr_resultb", gPguid, sBugrGuid, sWorkGuid, sState, sActionType, sAction, sIfContinue, "", "")

                    End Select

                    Select Case sAction
                        Case "W_N_W"
                            WriteLog2("BUGR", ptLOG_B5(), 3, sWorkGuid)
                    End Select


                Case "REPORT_DELETE"

                    ' The work is unassigned before the state change, and the log entry is keyed
                    ' by the bugr guid instead of the work guid.
                    wkslib.WKSUnassignWork("bugr_resultb", sWorkGuid)

                    wkslib.WKSChangeReportState("bugr", "bugr_resultb", gPguid, sBugrGuid, sWorkGuid, sState, sActionType, sAction, sIfContinue, "", "")

                    WriteLog2("BUGR", ptLOG_BDEL(), 3, sBugrGuid)

                Case "REPORT_EDITP"


                    ' The result row is updated as in REPORT_SUBMIT, but no field value is passed
                    ' on with the state change.
                    strSql = "update bugr_resultb set " & editlib.WEBuildUpdateSQL() & " where gguid='" & Replace(sResultGuid, "'", "''") & "'"
                    ExecuteSQL("", strSql)

                    wkslib.WKSChangeReportState("bugr", "bugr_resultb", gPguid, sBugrGuid, sWorkGuid, sState, sActionType, sAction, sIfContinue, "", "")


                Case "REPORT_UNLOCK"

                    ' Unlocking writes no row data and only calls the state change.
                    wkslib.WKSChangeReportState("bugr", "bugr_resultb", gPguid, sBugrGuid, sWorkGuid, sState, sActionType, sAction, sIfContinue, "", "")


            End Select
        End If
    End Sub
End Class
