Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports seldenix.business
Imports seldenix.common

''' <summary>
''' Handles the post of an estimate edit form. It reads the request through the upload helper and
''' lets the inherited edit library parse and analyse the posted controls. It then writes the
''' estimate row in proj_state, for some actions copies figures onto the version row in sys_pver,
''' and passes the record to the workflow state change. Page_Load drives the whole path, and
''' EstiDel, getChangeData and its two helpers are called from its action branches. They share the
''' page fields sEstiGuid, sAction, strSql and objRst, so getChangeData has to run after sEstiGuid
''' is set and before the update overwrites the row it compares against.
''' </summary>
Public Class estimate_edit_back  
	Inherits seldenix.business.EstimateService
       
	'public objects defined in this page
	Public sActionType ,sAction, sContinueAdd, sIfContinue, gPguid, gUguid, sEstiGuid
	Public sState, sNewState
	Public newTaskGuid, sTiidp
	Public sNodeType
	Public sVguid, strSql, objRst
	Public sLockFlag, sStateChanged
	Public bDeleteFlag
	Public sNoRecordMsg
	Public sFromLink
       Public sTasktype
	''' <summary>
	''' Count of state 'N' estimate rows for the posted project and version; a nonzero count stops
	''' an E_O_W request before anything is written.
	''' </summary>
	Public mlngTotalRds
       

	'page lib
	Public uploadlib As New seldenix.common.upload
	Public tasklib As New seldenix.business.TaskPage

#Region " Web Form Designer Generated Code "

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	Private designerPlaceholderDeclaration As System.Object

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		InitializeComponent()
	End Sub

#End Region
       
	'desc: event when page load
	Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Call WriteAspHeader()
		Call LoginCheck()

		sStateChanged = ""
		'get page common para
		gPguid = "" & uploadlib.getForm("pguid")

		' With no pguid posted, getLastPCd() supplies the project, and every later query is keyed
		' to it.
		If gPguid = "" Then
			gPguid = getLastPCd()
		End If

		gUguid = getLoginInfo("gguid")

		'init upload lib
		uploadlib.doRequest()

		'get page para

		sActionType = UCase("" & uploadlib.getForm("acttype"))
		sAction = UCase("" & uploadlib.getForm("act"))
		sEstiGuid = "" & uploadlib.getForm("eguid")
		sContinueAdd = "" & uploadlib.getForm("continueadd")
		sIfContinue = "" & uploadlib.getForm("ifcontinue")

		sFromLink = "" & uploadlib.getForm("link")
		' Sets up the inherited editlib for form "frmbgadd" on this page; the editlib calls below
		' come after it.
		esti_edit_init(gPguid, gUguid, "frmbgadd", "../", Me)

           editlib.WESetFormPosted(True)
		editlib.WELoadAction(sActionType, sAction)

           ' The posted eguid is put into the fileguid control before parsing, so the parsed data
           ' belongs to the existing estimate; the SUBMIT branch later replaces it with a fresh
           ' guid.
           editlib.WESetControlValue("fileguid", 16, sEstiGuid)
		editlib.WEParseData()

		If sActionType = "SUBMIT" Then

			' Only a SUBMIT saves the parsed data to the session.
			editlib.WESaveDataToSession()

		End If

		editlib.WEAnalyseData()

		' sState is the state the form was loaded with, and sNewState is the state stored now; if
		' they differ, the record moved on while the form was open.
		sState = editlib.WEGetControlValue("state", 12)

		sNewState = Workflow.WKSGetState("proj_state", sEstiGuid)
		' InStr returns 0 when the text is absent, so any action type containing CHANGESTATE skips
		' this check. Otherwise a mismatch, for example form state "A" against stored "B", sets a
		' localized message, and the test before the Select then skips every write and state
		' change.
		If (InStr(sActionType, "CHANGESTATE") = 0) And Not (sState = sNewState) Then
			sStateChanged = SFormat1(getRes("pub_res", "gs_State_Changed"), getCollInfo("PROAPPLYSTATE", sNewState, ""))

		End If
		sVguid = uploadlib.getForm("vguid")
		strSql = "select count(*) from proj_state where pguid="

		' Counts only rows of this project and version in state 'N' whose report_type is ESTIMATE
		' or FROM_VER.
		strSql = strSql & SqlEncode(gPguid) & " and vguid=" & SqlEncode(sVguid)
           strSql = strSql & " and state='N' and (report_type= " & SqlEncodeUnicode("ESTIMATE") & " or report_type=" & SqlEncodeUnicode("FROM_VER") & ")"
           mlngTotalRds = getSQLCount2("", strSql)

		' VB's And evaluates both sides, but the sub only returns when at least one such row
		' exists and the action is E_O_W.
		If (Not (mlngTotalRds = 0)) _
			And (sAction = "E_O_W") Then
			Exit Sub
		End If

		If sStateChanged = "" Then

			Select Case sActionType

				' An empty action type only runs the workflow state change, with no data write.
				Case ""
					Workflow.WKSChangeState("proj_state", gPguid, sEstiGuid, sState, sActionType, sAction, sIfContinue, "", "")

				Case "SUBMIT"
					'create a new empty estimation guid
					sEstiGuid = GetGGUID()
					editlib.WESetControlValue("fileguid", 16, sEstiGuid)
					strSql = "insert into proj_state(gguid,report_type) values('"
                       strSql = strSql & sEstiGuid & "'," & SqlEncodeUnicode("ESTIMATE") & ")"
					ExecuteSQL("", strSql)

                       uploadlib.saveAllFile("ESTI", sEstiGuid)
					strSql = "update proj_state set " & editlib.WEBuildUpdateSQL() & " where gguid='" & sEstiGuid & "'"

					ExecuteSQL("", strSql)

					' The posted apply_memo goes to the workflow as its text.
					Workflow.WKSChangeState("proj_state", gPguid, sEstiGuid, sState, sActionType, sAction, sIfContinue, editlib.WEGetControlValue("apply_memo", 12), "")
				Case "MODIFY"
                       uploadlib.saveAllFile("ESTI", sEstiGuid)
					' The change text is built from the stored row before the update below, so the
					' comparison sees the values as they were before this post.
					Dim chnagestr
					chnagestr = getChangeData()

					strSql = "update proj_state set " & editlib.WEBuildUpdateSQL() & " where gguid=" & SqlEncode(sEstiGuid)
					ExecuteSQL("", strSql)
					Workflow.WKSChangeState("proj_state", gPguid, sEstiGuid, sState, sActionType, sAction, sIfContinue, chnagestr, "")

					Select Case sAction

						' E_N_W needs nothing beyond the shared modify steps above.
						Case "E_N_W"

						Case "E_O_W"
							' Takes the newest (by estimate_time) state 'O' estimate or FROM_VER
							' row of the version and copies its figures onto sys_pver, then calls
							' resetProjVerInfo. With no such row, the version is left as it is.
							' Numeric columns are written unquoted from ToString, and text columns
							' go through SqlEncode or SqlEncodeUnicode.
							strSql = "select TOP 1 iscontrol,new_max_worktime,new_worktime_warp,new_span_warp,estimate_finishdate,estimate_worktime,estimate_size,estimate_chance"
							strSql = strSql & " from proj_state where  vguid=" & SqlEncode(uploadlib.getForm("vguid"))
                               strSql = strSql & " and state='O' and (report_type='ESTIMATE' or  report_type=" & SqlEncodeUnicode("FROM_VER") & ")"
							strSql = strSql & "  order by estimate_time desc"
							If OpenDbRst("", strSql, objRst, False) <> 0 Then
								Response.Write(getRes("pub_res", "gsDataBaseError"))
								Response.End()
							Else


								If Not objRst.eof Then
									strSql = "update sys_pver set "
									strSql = strSql & " pver_estimate_size=" & objRst("estimate_size").value.ToString() & ""
									strSql = strSql & " ,  pver_new_worktime_warp=" & objRst("new_worktime_warp").value.ToString() & ""
									strSql = strSql & " ,  pver_new_span_warp=" & objRst("new_span_warp").value.ToString() & ""
									strSql = strSql & " ,  pver_new_max_worktime=" & objRst("new_max_worktime").value.ToString() & ""
									strSql = strSql & " ,  pver_iscontrol=" & SqlEncode("" & objRst("iscontrol").value.ToString() & "")
									strSql = strSql & " ,  planfinishdate=" & SqlEncode("" & objRst("estimate_finishdate").value.ToString() & "")
									strSql = strSql & " ,  pver_estimate_chance=" & SqlEncodeUnicode("" & objRst("estimate_chance").value.ToString() & "")
									strSql = strSql & " , planprojworktime=" & objRst("estimate_worktime").value.ToString() & ""
									strSql = strSql & " where gguid=" & SqlEncode(uploadlib.getForm("vguid"))
									ExecuteSQL("", strSql)
									resetProjVerInfo(gPguid, sVguid)
								End If
							End If
						' Unlike E_O_W, the version figures come straight from the posted form,
						' with BuildUpdateSQL given a type and a unit hint for each field.
						Case "E_N_O" 'update Vinfo 
							strSql = "update sys_pver set "
							strSql = strSql & " pver_estimate_size=" & SqlEncode(uploadlib.getForm("estimate_size"))
							strSql = strSql & " ,  pver_new_worktime_warp=" & BuildUpdateSQL(uploadlib.getForm("new_worktime_warp"), "INT", "PERCENT")
							strSql = strSql & " ,  pver_new_span_warp=" & BuildUpdateSQL(uploadlib.getForm("new_span_warp"), "INT", "PERCENT")
							strSql = strSql & " ,  pver_new_max_worktime=" & BuildUpdateSQL(uploadlib.getForm("new_max_worktime"), "INT", "WORKTIME")
							strSql = strSql & " ,  pver_iscontrol=" & SqlEncode(uploadlib.getForm("iscontrol"))
							strSql = strSql & " ,  planfinishdate=" & BuildUpdateSQL(uploadlib.getForm("estimate_finishdate"), "DATE", "")
							strSql = strSql & " , planprojworktime=" & BuildUpdateSQL(uploadlib.getForm("estimate_worktime"), "INT", "WORKTIME")
							strSql = strSql & " , pver_estimate_chance=" & SqlEncodeUnicode(uploadlib.getForm("estimate_chance"))
							strSql = strSql & " where gguid=" & SqlEncode(uploadlib.getForm("vguid"))
							ExecuteSQL("", strSql)
							resetProjVerInfo(gPguid, sVguid)
					End Select
				Case "CHANGESTATE"
					' The state control's value is passed as the workflow text.
					Workflow.WKSChangeState("proj_state", gPguid, sEstiGuid, sState, sActionType, sAction, sIfContinue, editlib.WEGetControlValue("state", 16), "")
				Case "EDITP"
                       uploadlib.saveAllFile("ESTI", sEstiGuid)
                       strSql = "update proj_state set " & editlib.WEBuildUpdateSQL() & " where gguid=" & SqlEncode(sEstiGuid)
                       ExecuteSQL("", strSql)
					Workflow.WKSChangeState("proj_state", gPguid, sEstiGuid, sState, sActionType, sAction, sIfContinue, "", "")

                   Case "DELETE"

                       ' The estimate is deleted before the query, so the version takes its
                       ' figures from the newest remaining state 'O' row. Unlike the E_O_W copy,
                       ' estimate_chance is neither selected nor written here.
                       EstiDel(sEstiGuid)
                       strSql = "select TOP 1 iscontrol,new_max_worktime,new_worktime_warp,new_span_warp,estimate_finishdate,estimate_worktime,estimate_size"
                       strSql = strSql & " from proj_state where  vguid=" & SqlEncode(uploadlib.getForm("vguid"))
                       strSql = strSql & " and state='O' and (report_type='ESTIMATE'  or  report_type=" & SqlEncodeUnicode("FROM_VER") & ")"
                       strSql = strSql & " order by estimate_time desc"
                       If OpenDbRst("", strSql, objRst, False) <> 0 Then
                           Response.Write(getRes("pub_res", "gsDataBaseError"))
                           Response.End()
                       Else
                           If Not objRst.eof Then
                               strSql = "update sys_pver set "
                               strSql = strSql & " pver_estimate_size=" & objRst("estimate_size").value.ToString() & ""
                               strSql = strSql & " ,  pver_new_worktime_warp=" & objRst("new_worktime_warp").value.ToString() & ""
                               strSql = strSql & " ,  pver_new_span_warp=" & objRst("new_span_warp").value.ToString() & ""
                               strSql = strSql & " ,  pver_new_max_worktime=" & objRst("new_max_worktime").value.ToString() & ""
                               strSql = strSql & " ,  pver_iscontrol=" & SqlEncode("" & objRst("iscontrol").value.ToString() & "")
                               strSql = strSql & " ,  planfinishdate=" & SqlEncode("" & objRst("estimate_finishdate").value.ToString() & "")
                               strSql = strSql & " , planprojworktime=" & objRst("estimate_worktime").value.ToString() & ""
                               strSql = strSql & " where gguid=" & SqlEncode(uploadlib.getForm("vguid"))
                               ExecuteSQL("", strSql)
                               resetProjVerInfo(gPguid, sVguid)
                           End If
                       End If

                       ' The workflow call still gets the deleted estimate's guid and the form
                       ' state.
                       Workflow.WKSChangeState("proj_state", gPguid, sEstiGuid, sState, sActionType, sAction, sIfContinue, "", "")

                   Case "UNLOCK"

                       Workflow.WKSChangeState("proj_state", gPguid, sEstiGuid, sState, sActionType, sAction, sIfContinue, "", "")

               End Select
           End If
       End Sub
	Function isnull()

	End Function
	''' <summary>
	''' Does nothing for an empty guid. Otherwise it removes comment files, comment rows, state
	''' history and uploaded files, and deletes the proj_state row last.
	''' </summary>
	Function EstiDel(ByVal strEguid)
		Dim strSql
		If (Not strEguid = "") Then

			DelPtestFile("COMMENT", strEguid)
			strSql = "delete from prm_comments where objguid= " & SqlEncode(strEguid)
			ExecuteSQL("", strSql)
			strSql = "delete from prm_state_his where mainguid= " & SqlEncode(strEguid)
			ExecuteSQL("", strSql)
               uploadlib.delAllFile("ESTI", strEguid)
			strSql = "delete from proj_state where gguid = " & SqlEncode(strEguid)
			ExecuteSQL("", strSql)

               
		End If
	End Function


	''' <summary>
	''' Picks the change text by sAction: E__N, E_N_N and E_W_N use getPadminChange; E_N_O, E_N_W
	''' and E_O_W use getSadminChange; any other action, or a missing row, gives "". Each helper
	''' reopens objRst with its own query.
	''' </summary>
	Function getChangeData()
		strSql = "select * from proj_state where gguid=" & SqlEncode(sEstiGuid)
		getChangeData = ""
		' On a database error the message is written and the response ended, so nothing after this
		' runs for the request.
		If OpenDbRst("", strSql, objRst, False) <> 0 Then
			Response.Write("DataBase Error!")
               Response.End()
           
		End If
		If (Not objRst.eof) Then

			Select Case sAction
				Case "E__N"
					getChangeData = getPadminChange()
				Case "E_N_O"
					getChangeData = getSadminChange()
				Case "E_N_N"
					getChangeData = getPadminChange()
				Case "E_N_W"
					getChangeData = getSadminChange()
				Case "E_W_N"
					getChangeData = getPadminChange()
				Case "E_O_W"
					getChangeData = getSadminChange()
				Case Else
					getChangeData = ""
			End Select
		Else
			getChangeData = ""
		End If
	End Function

	''' <summary>
	''' Builds one "label:old=&gt;new  " entry for each field whose stored value differs from the
	''' control's text. Stored warps are divided by 100 and the max worktime by 60 before comparing.
	''' For example, stored new_worktime_warp 1500 becomes "15": a control value "15" adds nothing,
	''' while "20" adds "label:15=&gt;20  ".
	''' </summary>
	Function getSadminChange()
		strSql = "select new_worktime_warp,new_span_warp,new_max_worktime,iscontrol,confirm_memo from proj_state where gguid=" & SqlEncode(sEstiGuid)
		getSadminChange = ""
		If OpenDbRst("", strSql, objRst, False) <> 0 Then
			Response.Write("DataBase Error!")
               Response.End()
           
		End If

		If (Not objRst.eof) Then

			' The comparison is between strings, so "15" and "15.0" count as a change.
			If "" & objRst("new_worktime_warp").value / 100 <> "" & editlib.WEGetControlValue("new_worktime_warp", 12) Then

				getSadminChange = getSadminChange & getRes("pman_res", "pmNew_effort_warp") & ":" & objRst("new_worktime_warp").value / 100 & "=>" & editlib.WEGetControlValue("new_worktime_warp", 12) & "  "
			End If
			If "" & objRst("new_span_warp").value / 100 <> "" & editlib.WEGetControlValue("new_span_warp", 12) Then

				getSadminChange = getSadminChange & getRes("pman_res", "pmNew_progress_warp") & ":" & objRst("new_span_warp").value / 100 & "=>" & editlib.WEGetControlValue("new_span_warp", 12) & "  "
			End If
			If "" & objRst("new_max_worktime").value / 60 <> "" & editlib.WEGetControlValue("new_max_worktime", 12) Then

				getSadminChange = getSadminChange & getRes("pman_res", "pmNew_max_worktime") & ":" & objRst("new_max_worktime").value / 60 & "=>" & editlib.WEGetControlValue("new_max_worktime", 12) & "  "
			End If
			If "" & objRst("iscontrol").value <> "" & editlib.WEGetControlValue("iscontrol", 12) Then

				getSadminChange = getSadminChange & getRes("pman_res", "pmIscontrol") & ":" & "" & objRst("iscontrol").value & "=>" & editlib.WEGetControlValue("iscontrol", 12) & "  "
			End If
			If "" & objRst("confirm_memo").value <> "" & editlib.WEGetControlValue("confirm_memo", 12) Then


				getSadminChange = getSadminChange & getRes("pman_res", "pmConfirm_memo") & ":" & "" & objRst("confirm_memo").value & "=>" & editlib.WEGetControlValue("confirm_memo", 12) & "  "
			End If
		End If
	End Function
	''' <summary>
	''' Same pattern as getSadminChange over the applicant-side fields. Both worktime fields are
	''' divided by 60 and both warps by 100, and the warp entries append "%" to each side.
	''' </summary>
	Function getPadminChange()
		strSql = "select estimate_chance,estimate_size,estimate_evidence,apply_memo,estimate_worktime,new_worktime_warp,estimate_finishdate,new_span_warp,new_max_worktime from proj_state where gguid=" & SqlEncode(sEstiGuid)
		getPadminChange = ""

		If OpenDbRst("", strSql, objRst, False) <> 0 Then
			Response.Write("DataBase Error!")
               Response.End()

		End If
		If (Not objRst.eof) Then

			If "" & objRst("estimate_chance").value <> "" & editlib.WEGetControlValue("estimate_chance", 12) Then

				getPadminChange = getPadminChange & getRes("pman_res", "pmEstimate_chance") & ":" & "" & objRst("estimate_chance").value & "=>" & editlib.WEGetControlValue("estimate_chance", 12) & "  "
			End If
			If "" & objRst("estimate_size").value <> "" & editlib.WEGetControlValue("estimate_size", 12) Then

				getPadminChange = getPadminChange & getRes("pman_res", "pmEstimate_size") & ":" & "" & objRst("estimate_size").value & "=>" & editlib.WEGetControlValue("estimate_size", 12) & "  "
			End If
			If "" & objRst("estimate_evidence").value <> "" & editlib.WEGetControlValue("estimate_evidence", 12) Then


				getPadminChange = getPadminChange & getRes("pman_res", "pmEstimate_evidence") & ":" & "" & objRst("estimate_evidence").value & "=>" & editlib.WEGetControlValue("estimate_evidence", 12) & "  "
			End If
			If "" & objRst("apply_memo").value <> "" & editlib.WEGetControlValue("apply_memo", 12) Then


				getPadminChange = getPadminChange & getRes("pman_res", "pmApply_memo") & ":" & "" & objRst("apply_memo").value & "=>" & editlib.WEGetControlValue("apply_memo", 12) & "  "
			End If
			' The old value shown is the divided figure, for example stored 480 displays as 8.
			If "" & objRst("estimate_worktime").value / 60 <> "" & editlib.WEGetControlValue("estimate_worktime", 12) Then


				getPadminChange = getPadminChange & getRes("pman_res", "pmOld_confirm_effort") & ":" & "" & objRst("estimate_worktime").value / 60 & "=>" & editlib.WEGetControlValue("estimate_worktime", 12) & "  "
			End If
			If "" & objRst("new_worktime_warp").value / 100 <> "" & editlib.WEGetControlValue("new_worktime_warp", 12) Then

				getPadminChange = getPadminChange & getRes("pman_res", "pmNew_effort_warp") & ":" & objRst("new_worktime_warp").value / 100 & "%=>" & editlib.WEGetControlValue("new_worktime_warp", 12) & "%  "
			End If
			' The dates are compared only after passing both through FmtTime100, but the new value
			' is shown as posted and not formatted.
			If FmtTime100("" & objRst("estimate_finishdate").value) <> FmtTime100("" & editlib.WEGetControlValue("estimate_finishdate", 12)) Then
				getPadminChange = getPadminChange & getRes("pman_res", "pmEstimate_finishdate") & ":" & FmtTime100("" & objRst("estimate_finishdate").value) & "=>" & editlib.WEGetControlValue("estimate_finishdate", 12) & "  "
			End If
               If "" & objRst("new_span_warp").value / 100 <> "" & editlib.WEGetControlValue("new_span_warp", 12) Then

                   getPadminChange = getPadminChange & getRes("pman_res", "pmNew_progress_warp") & ":" & objRst("new_span_warp").value / 100 & "%=>" & editlib.WEGetControlValue("new_span_warp", 12) & "%  "
               End If
			If "" & objRst("new_max_worktime").value / 60 <> "" & editlib.WEGetControlValue("new_max_worktime", 12) Then

				getPadminChange = getPadminChange & getRes("pman_res", "pmNew_max_worktime") & ":" & "" & objRst("new_max_worktime").value / 60 & "=>" & editlib.WEGetControlValue("new_max_worktime", 12) & "  "
			End If
		End If
	End Function
End Class
