' Page class of pprm/bugr_edit_back.aspx, the save target of the bug form (bugr_edit.aspx) and of the
' list's unlock menu: it stores the posted record and moves it through the workflow, as
' reqr_edit_back and chkr_edit_back do for their records.
Imports seldenix.common
Imports seldenix.business

Public Class bugr_edit_back
    Inherits seldenix.business.bugr

    Public uploadlib As New upload
    Public tasklib As New seldenix.business.TaskPage

    ''' <summary>
    ''' These page-level fields are shared by Page_Load and the helper subs. ChangeState reads
    ''' sBugrGuid, sState, sActionType, sAction and sIfContinue, so Page_Load sets them before the
    ''' first call.
    ''' </summary>
    Public sActionType, sAction, sContinueAdd, sIfContinue, sFromLink As Object
    Public gPguid, gUguid, sBugrGuid, sReqrGuid, sWorkGuid, newTaskGuid As Object
    Public sState, sNewState, sStateChanged As Object

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()
        ' It is cleared first, so no state-change message appears unless the check below sets one.
        sStateChanged = ""
        gPguid = utils.getLastPCd()
        gUguid = utils.getLoginInfo("gguid")
        ' The posted values are read through uploadlib, not Request.Form. doRequest runs before
        ' the first getForm.
        uploadlib.doRequest()

        ' Action type and action are upper-cased, so the Select Case branches match whatever case
        ' the form posts.
        sActionType = UCase(uploadlib.getForm("acttype") & "")
        sAction = UCase(uploadlib.getForm("act") & "")
        sBugrGuid = uploadlib.getForm("bguid") & ""
        sContinueAdd = uploadlib.getForm("continueadd") & ""
        sIfContinue = uploadlib.getForm("ifcontinue") & ""
        sFromLink = uploadlib.getForm("link") & ""

        bugr_edit_init(gPguid, gUguid, "frmbgadd", "../", Me)
        editlib.WESetFormPosted(True)
        editlib.WELoadAction(sActionType, sAction)
        ' fileguid carries the record's guid into the editor. SUBMIT sets it again once the new
        ' guid exists.
        editlib.WESetControlValue("fileguid", EditPage.giWETag, sBugrGuid)
        editlib.WEParseData()
        ' Only a new record keeps its posted values in the session, and this happens before
        ' WEAnalyseData.
        If sActionType = "SUBMIT" Then editlib.WESaveDataToSession()
        editlib.WEAnalyseData()

        ' Someone else moved the record on since the form was opened: nothing is saved.
        sState = editlib.WEGetControlValue("state", EditPage.giWEValue)
        sNewState = wkslib.WKSGetState("bugr", sBugrGuid)
        ' InStr gives 0 when CHANGESTATE is absent, so any other action is compared. Example: the
        ' form was shown at state A, the record is now at B, and the post is MODIFY; the message
        ' names B and nothing is saved.
        If InStr(sActionType, "CHANGESTATE") = 0 And sState <> sNewState Then
            sStateChanged = utils.SFormat1(utils.getRes("pub_res", "gs_State_Changed"), utils.getCollInfo("pBUGRSTATE", sNewState, ""))
            Exit Sub
        End If

        Select Case sActionType
            Case ""
                ' An empty action type only moves the workflow, with no memo.
                ChangeState("")
            Case "SUBMIT"
                ' The order matters: a new guid, then an empty row inserted so that SaveFields'
                ' update has a row to hit, then files, fields, log, and finally the workflow step
                ' with the outline as memo.
                sBugrGuid = utils.GetGGUID()
                editlib.WESetControlValue("fileguid", EditPage.giWETag, sBugrGuid)
                RunSql("insert into bugr(gguid) values(?)", sBugrGuid)
                uploadlib.saveAllFile("BUGR", sBugrGuid)
                SaveFields()
                utils.WriteLog2("BUGR", ptLOG_B1(), 3, sBugrGuid)
                ChangeState(editlib.WEGetControlValue("bugroutline", EditPage.giWEValue))
            Case "MODIFY"
                uploadlib.saveAllFile("BUGR", sBugrGuid)
                SaveFields()
                utils.WriteLog2("BUGR", ptLOG_B2(), 3, sBugrGuid)
                Select Case sAction
                    ' B_N_Y passes the check result as memo and then hands out repair work. B_N_W,
                    ' B_N_Z and B_N_C pass the same memo without assigning. Any other action
                    ' passes no memo.
                    Case "B_N_Y"
                        ChangeState(editlib.WEGetControlValue("checkresult", EditPage.giWEValue))
                        utils.WriteLog2("BUGR", ptLOG_B3(), 3, sBugrGuid)
                        AssignRepair()
                    Case "B_N_W", "B_N_Z", "B_N_C"
                        ChangeState(editlib.WEGetControlValue("checkresult", EditPage.giWEValue))
                    Case Else
                        ChangeState("")
                End Select
            Case "CHANGESTATE"
                ' The target state is read with EditPage.giWETag, unlike the giWEValue reads
                ' elsewhere.
                ChangeState(editlib.WEGetControlValue("state", EditPage.giWETag))
            Case "CONVERT"
                ' The fields are saved first. ConvertToReqr then builds the requirement from the
                ' editor's values and from the bug's stored files.
                SaveFields()
                ConvertToReqr()
                ChangeState("")
                utils.WriteLog2("BUGR", ptLOG_B2(), 3, sBugrGuid)
            Case "EDITP"
                uploadlib.saveAllFile("BUGR", sBugrGuid)
                SaveFields()
                ChangeState("")
            Case "DELETE"
                ' The rows are removed first, and ChangeState is still called afterwards with the
                ' same guid.
                BugrDel(sBugrGuid)
                ChangeState("")
                utils.WriteLog2("BUGR", ptLOG_BDEL(), 3, sBugrGuid)
            Case "UNLOCK"
                ChangeState("")
        End Select
    End Sub

    Private Sub ChangeState(ByVal sMemo As Object)
        ' Every workflow move passes the state that was posted with the form, the page's action
        ' type and action, and the continue flag; only the memo differs between calls.
        wkslib.WKSChangeState("bugr", gPguid, sBugrGuid, sState, sActionType, sAction, sIfContinue, sMemo, "")
    End Sub

    ' Writes the fields of the current action into the record.
    Private Sub SaveFields()
        ' WEBuildUpdateSQL supplies the SET list. Appending "" turns Nothing into an empty string,
        ' and an empty list writes nothing.
        Dim sSet As String = editlib.WEBuildUpdateSQL() & ""
        If sSet <> "" Then RunSql("update bugr set " & sSet & " where gguid=?", sBugrGuid)
    End Sub

    ' On confirmation the repair work is given to a new or chosen task (as bugr_workflow's CONF).
    Private Sub AssignRepair()
        If sIfContinue <> "Y" Then Exit Sub
        If uploadlib.getForm("addnewtask") & "" = "Y" Then
            Dim sDur As String = uploadlib.getForm("txt_dur") & ""
            ' An empty duration is sent as 0. chkTrace counts as Y whenever it is posted with any
            ' value.
            If sDur = "" Then sDur = "0"
            Dim sTrace As String = If(uploadlib.getForm("chkTrace") & "" = "", "N", "Y")
            Dim sBegin As String = uploadlib.getForm("txtdtbegin") & ""
            Dim sEnd As String = uploadlib.getForm("txtdtend") & ""
            ' sBegin and sEnd are each passed in two argument positions.
            newTaskGuid = tasklib.addTask(gPguid, uploadlib.getForm("sltTGuid") & "", uploadlib.getForm("optNodeType") & "", _
                uploadlib.getForm("sel_ver") & "", uploadlib.getForm("txt_name") & "", uploadlib.getForm("sel_taskphase") & "", _
                uploadlib.getForm("sel_user_ms") & "", uploadlib.getForm("sel_user_wk") & "", uploadlib.getForm("sel_user_cn") & "", _
                sDur, uploadlib.getForm("sel_caltype") & "", sBegin, sEnd, sTrace, uploadlib.getForm("ta_memo") & "", _
                uploadlib.getForm("sel_tasktp") & "", sBegin, sEnd, "P", gUguid, "0", _
                uploadlib.getForm("sel_priority") & "", uploadlib.getForm("sel_severity") & "")
        ElseIf uploadlib.getForm("sel_task") & "" <> "" Then
            ' A task chosen in sel_task is used instead. With neither choice, no work is assigned
            ' and the report state is not touched.
            newTaskGuid = uploadlib.getForm("sel_task") & ""
        Else
            Exit Sub
        End If
        ' The work item of type ptObjBgRepTp links the task to the bug. Its report state then
        ' starts as REPORT_SUBMIT in bugr_resulta.
        sWorkGuid = wkslib.WKSAssignWork(ptObjBgRepTp, newTaskGuid, sBugrGuid)
        wkslib.WKSChangeReportState("bugr", "bugr_resulta", gPguid, sBugrGuid, sWorkGuid, "P", "REPORT_SUBMIT", "W__P", sIfContinue, "", "")
    End Sub

    ' A bug turned into a requirement: the new requirement points back to the bug and gets its files.
    Private Sub ConvertToReqr()
        Dim sFind As String = editlib.WEGetControlValue("finddate", EditPage.giWEValue) & ""
        Dim sWeight As String = editlib.WEGetControlValue("weight", EditPage.giWEValue) & ""
        sReqrGuid = utils.GetGGUID()
        ' There are thirty columns and 29 bound values, because state is fixed to 'N' in the SQL.
        ' finddate becomes a Date or DBNull. A non-numeric weight becomes 1.0, so "2.5" gives 2.5
        ' and "abc" gives 1.0. assignto is the project's padmin, attachfiles0 is the bug's file
        ' count, and bugrguid points back to the bug.
        RunSql("insert into reqr(gguid,reqrcd,pguid,vguid,vguidchange,mguid,projphase,priority,severity,requestuser,requestdate," & _
               "reqrenv,custguid,reqroutline,reqrdesigndesc,state,uguid,btime,attachfiles0,weight,assignto,bugrguid," & _
               "udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,'N',?,?,?,?,?,?,?,?,?,?,?,?,?,?)", _
               sReqrGuid, Ctl("bugrcd"), gPguid, Ctl("vguid"), Ctl("vguidchange"), Ctl("mguid"), Ctl("projphase"), _
               Ctl("priority"), Ctl("severity"), Ctl("finduser"), If(IsDate(sFind), CObj(CDate(sFind)), DBNull.Value), _
               Ctl("softenv"), Ctl("txt_custid"), Ctl("bugroutline"), utils.DordatraEncode(Ctl("bugrdesc")), _
               Ctl("uguid"), Now, uploadlib.getFileListCount("BUGR", sBugrGuid), If(IsNumeric(sWeight), CDbl(Val(sWeight)), 1.0), _
               utils.getProjValue(gPguid, "padmin") & "", sBugrGuid, _
               Udf(1), Udf(2), Udf(3), Udf(4), Udf(5), Udf(6), Udf(7), Udf(8))
        ' Each file row of the bug is copied under REQR with a new guid and the requirement's
        ' guid; the bug keeps its own rows. RunSql returns the select's recordset for this loop.
        Dim rs As Object = RunSql("select gguid from prm_files where rpttp=? and mainguid=?", "BUGR", sBugrGuid)
        Do While Not rs.EOF
            RunSql("insert into prm_files(gguid,rpttp,mainguid,filecaption,oriname,filename,filetp,filesize,filecontent,btime,mtime) " & _
                   "select ?,?,?,filecaption,oriname,filename,filetp,filesize,filecontent,btime,mtime from prm_files where gguid=?", _
                   utils.GetGGUID(), "REQR", sReqrGuid, rs("gguid").Value.ToString())
            rs.MoveNext()
        Loop
    End Sub

    Private Function Ctl(ByVal sName As String) As String
        Return editlib.WEGetControlValue(sName, EditPage.giWEValue) & ""
    End Function

    Private Function Udf(ByVal n As Integer) As String
        ' The custom fields are taken straight from the posted form, SODICKudf1 to SODICKudf8.
        Return uploadlib.getForm("SODICKudf" & n) & ""
    End Function

    ' Removes a bug with its comments, history, repair and retest work, and files.
    Private Sub BugrDel(ByVal sGuid As Object)
        ' An empty guid stops here, so no delete runs against an empty key.
        If sGuid & "" = "" Then Exit Sub
        ' Child rows go before the bug row. Result rows are deleted before prm_works because their
        ' subquery finds the bug's works through it.
        DelPtestFile("COMMENT", sGuid)
        RunSql("delete from prm_comments where objguid=?", sGuid)
        RunSql("delete from prm_state_his where mainguid=?", sGuid)
        DelPtestFile(ptObjBgRepTp, sGuid)
        DelPtestFile(ptObjBgTstTp, sGuid)
        RunSql("delete from bugr_resulta where bugrguid=? or wguid in (select gguid from prm_works where mainguid=?)", sGuid, sGuid)
        RunSql("delete from bugr_resultb where bugrguid=? or wguid in (select gguid from prm_works where mainguid=?)", sGuid, sGuid)
        RunSql("delete from prm_works where mainguid=?", sGuid)
        uploadlib.delAllFile("BUGR", sGuid)
        RunSql("delete from bugr where gguid=?", sGuid)
        ' Check and requirement records that pointed at the bug are cleared, not deleted.
        RunSql("update chkr set bugrguid='' where bugrguid=?", sGuid)
        RunSql("update reqr set bugrguid='' where bugrguid=?", sGuid)
    End Sub

    ' Runs one statement with its values bound to the ? markers in order.
    Private Function RunSql(ByVal sSql As String, ByVal ParamArray aValues() As Object) As Object
        Dim cmd As Object = CreateObject("ADODB.Command")
        Dim v As Object
        cmd.CommandText = sSql
        For Each v In aValues
            ' Each value is bound by its runtime type as an ADO input (1): a Date or DBNull as a
            ' timestamp (135), a Double, Integer or Long as a double (5), and anything else as a
            ' string of up to 4000 characters (202). The ? markers are filled in order.
            If TypeOf v Is Date Then
                cmd.Parameters.Append(cmd.CreateParameter(, 135, 1, 8, v))
            ElseIf TypeOf v Is Double Or TypeOf v Is Integer Or TypeOf v Is Long Then
                cmd.Parameters.Append(cmd.CreateParameter(, 5, 1, 8, v))
            ElseIf IsDBNull(v) Then
                cmd.Parameters.Append(cmd.CreateParameter(, 135, 1, 8, v))
            Else
                cmd.Parameters.Append(cmd.CreateParameter(, 202, 1, 4000, v & ""))
            End If
        Next
        ' Every statement opens its own connection. The Execute result is returned so that selects
        ' can be read as recordsets.
        cmd.ActiveConnection = db.ConnectDb("")
        Return cmd.Execute()
    End Function

End Class
