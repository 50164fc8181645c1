' Code-behind of pman/estimate_edit.aspx, the estimate form that posts to estimate_edit_back (the
' estimate's side of proj_state_edit): a new estimate of a project version with the version's
' current figures, or one estimate shown with its workflow buttons.
Imports seldenix.common

''' <summary>
''' Serves both halves of the estimate form: acttype SUBMIT fills a new estimate from the version's
''' live figures, and any other acttype loads the proj_state row named by eguid. Both branches then
''' end at WELoadDefaultValue.
''' </summary>
Public Class estimate_edit
    Inherits seldenix.business.EstimateService

    ''' <summary>
    ''' These fields are filled in Page_Load for the page markup. sStateChanged and sNoRecordMsg
    ''' stay empty unless their case arises.
    ''' </summary>
    Public sActionType, sAction, gPguid, gUguid, sEstiGuid, sVguid, sState, sPauseState, sPauseUguid, sStateChanged, sNoRecordMsg, objRst

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        WriteAspHeader()
        LoginCheck()
        gUguid = getLoginInfo("gguid")
        ' Appending "" turns a missing query value (Nothing) into an empty string, so the
        ' comparison with "" on the next line works.
        gPguid = Request.QueryString("pguid") & ""
        If gPguid = "" Then gPguid = getLastPCd()
        sActionType = Request.QueryString("acttype") & ""
        sAction = Request.QueryString("act") & ""
        sEstiGuid = Request.QueryString("eguid") & ""
        sVguid = Request.QueryString("vguid") & ""

        esti_edit_init(gPguid, gUguid, "frmbgadd", "../", Me)
        editlib.WELoadAction(sActionType, sAction)
        ' The estimate's own gguid goes into the fileguid control before either branch runs. For
        ' SUBMIT it is whatever eguid the query carried.
        editlib.WESetControlValue("fileguid", 16, sEstiGuid)

        If sActionType = "SUBMIT" Then
            editlib.WESetAddModel(True)
            editlib.WELoadDataFromSession()
            ' The figures of the version as they stand now, scaled as the form shows them (work
            ' time in hours, percentages in percent), as proj_state_edit does for a report.
            Dim oCol As Specialized.NameValueCollection = GetNewProjStateCollection(gPguid, sVguid, "ESTIMATE", "")
            editlib.WESetControlValue("pguid", 12, gPguid)
            editlib.WESetControlValue("vguid", 12, sVguid)
            For Each k As String In New String() {"plan_use_worktime", "finished_worktime", "used_worktime", "assigned_worktime", "old_estimate_worktime", "forcast_worktime", "uncheck_worktime"}
                ' Stored work time is divided by 60 and rounded to two places, so 150 becomes 2.5.
                ' A key absent from the collection gives Nothing, which CDbl turns into 0.
                editlib.WESetControlValue(k, 12, Math.Round(CDbl(oCol(k)) / 60, 2))
            Next
            For Each k As String In New String() {"plan_use_worktime_progress", "finished_worktime_progress", "used_worktime_progress", "old_estimate_worktime_warp", "old_estimate_span_warp"}
                ' Progress and warp values are divided by 100, so a stored 4550 shows as 45.5.
                editlib.WESetControlValue(k, 12, Math.Round(CDbl(oCol(k)) / 100, 2))
            Next
            For Each k As String In New String() {"assigned_span", "startdate", "old_estimate_finishdate", "old_estimate_span", "used_span", "old_estimate_size", "forcast_span", "old_confirm_uguid", "old_confirm_time", _
                    "total_reqr", "todo_reqr", "doing_reqr", "done_reqr", "cancel_reqr", "total_bugr", "todo_bugr", "doing_bugr", "done_bugr", "cancel_bugr"}
                ' These values pass through unscaled, exactly as GetNewProjStateCollection
                ' returned them.
                editlib.WESetControlValue(k, 12, oCol(k))
            Next
        Else
            ' Any nonzero result from OpenDbRst counts as a failure. Response.End stops the page,
            ' so the recordset below is never read.
            If OpenDbRst("", "select * from proj_state where gguid=" & SqlEncode(sEstiGuid), objRst, False) <> 0 Then
                Response.Write(getRes("pub_res", "gsDataBaseError"))
                Response.End()
            End If
            If Not objRst.eof Then
                editlib.WELoadDataFromRst(objRst)
                ' From here on, the version comes from the stored record, replacing any vguid in
                ' the query.
                sVguid = objRst("vguid").Value.ToString()
                sState = objRst("state").Value.ToString()
                sPauseState = objRst("pausestate").Value.ToString()
                sPauseUguid = objRst("pauseuguid").Value.ToString()
                ' The state in the query is the one the caller last saw. If it differs from the
                ' stored state, for example query A against record B, the message names the
                ' current state through PROAPPLYSTATE.
                If Request.QueryString("state") & "" <> "" And sState <> Request.QueryString("state") & "" Then
                    sStateChanged = SFormat1(getRes("pub_res", "gs_State_Changed"), getCollInfo("PROAPPLYSTATE", sState, ""))
                End If
            Else
                sNoRecordMsg = getRes("pub_res", "gsMSG_ComNoRecord")
            End If
        End If
        editlib.WELoadDefaultValue()
    End Sub

    ' Called by EditPage for the user fields' message links.
    Function WEGetMessageContent(ByVal sName, ByRef sTitle, ByRef sContent, ByRef sURL)
        ' Names are compared in lower case. Any other name leaves the ByRef title and URL
        ' unchanged.
        Select Case LCase(sName)
            Case "estimate_uguid", "confirm_uguid", "old_confirm_uguid"
                sTitle = getRes("pman_res", "MSGESTI") & editlib.WEGetControlValue("estimate_chance", 12)
                ' Only the project guid is URL-encoded; the estimate guid is added to the link as
                ' it is.
                sURL = "pman/estimate_detail_frame.aspx?eguid=" & sEstiGuid & "&pguid=" & SUrlEnc(gPguid)
        End Select
    End Function
End Class
