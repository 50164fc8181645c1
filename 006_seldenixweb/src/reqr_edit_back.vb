Imports System.ComponentModel
Imports System.Drawing
Imports System.Globalization
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports seldenix.common
Imports seldenix.business

''' <summary>
''' Handles the postback of a requirement edit form. It reads the multipart request through
''' uploadlib, prepares editlib's state, and then dispatches on the upper-cased "acttype" value to
''' insert, modify, convert to a bug row, delete, change the state of, or unlock a row of reqr; each
''' branch ends in a WorkspaceLibrary state change. Before any branch runs, the state posted with
''' the form is compared with the state now stored, and if they differ nothing is written.
''' getChangeData and GetUdfDataChange build a "label: old=&gt;new" text of field differences
''' between the stored row and the posted values, and the get...cd helpers turn guids into display
''' codes for that text. The page-level strSql and objRst are shared scratch space, so a helper that
''' queries into them replaces what the caller held.
''' </summary>
Public Class reqr_edit_back
	Inherits seldenix.business.RequirementForm
	' Column indexes of editlib's controls: the value, whether the action takes the field, and the
	' tag (the attached files' guid).
	Private Const ENC_String As Integer = EditPage.giWEValue
	Private Const CTL_VALUE As Integer = EditPage.giWECanInput
	Private Const ENC_INPUTFILE As Integer = EditPage.giWETag

	''' <summary>
	''' These fields have no type, so each is an Object. Page_Load fills them from the posted form
	''' and passes them on to the library calls.
	''' </summary>
	Public sActionType, sAction, sContinueAdd, sIfContinue, gPguid, gUguid, sReqrGuid, sWorkGuid
	Public sState, sNewState, sBugrGuid
	Public newTaskGuid, sTiidp, sNodeType, sVguid, sTaskname, sTaskphase, sTasktp
	Public sUguid_ms, sUguid_wk, sUguid_cn, sCalType, sDur, sTrace, sTaskMemo, sPriority, sSeverity
	Public sDtbegin, sDtend, sDtbegin_act, sDtend_act
	''' <summary>
	''' copyAllFiles and getChangeData open their recordsets into objRst, and GetUdfDataChange
	''' reuses strSql. sStateChanged stays empty unless the state check in Page_Load finds a
	''' conflict.
	''' </summary>
	Public strSql, objRst, sLockFlag, sStateChanged
	Public bDeleteFlag, sNoRecordMsg

	''' <summary>
	''' Page_Load calls doRequest before any getForm, so every form value below comes from the
	''' request it parsed.
	''' </summary>
	Public uploadlib As New seldenix.common.upload
	''' <summary>
	''' Used only when a MODIFY with action R_N_Y asks for a new task to be created and linked to
	''' the requirement.
	''' </summary>
	Public tasklib As New seldenix.business.TaskPage

	Public sFromLink, sTasktype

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
	''' The steps run in a fixed order: header and login check, request parsing, editlib setup and
	''' analysis, the state-conflict check, and then exactly one action branch. Only the SUBMIT
	''' branch changes sReqrGuid.
	''' </summary>
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Dim sChangeData As String

		' The header is written and the login is checked before anything else, so no form data is
		' touched for a request that is not logged in.
		Call utils.WriteAspHeader()
		Call utils.LoginCheck()

		' Cleared here so that the guard below blocks the actions only when the state comparison
		' sets a message.
		sStateChanged = ""
		gPguid = utils.getLastPCd()
		gUguid = utils.getLoginInfo("gguid")

		uploadlib.doRequest()

		' Concatenating with "" turns a missing value (Nothing) into an empty string. Upper-casing
		' lets the Select Case labels match "submit" as well as "SUBMIT".
		sActionType = UCase(uploadlib.getForm("acttype") & "")
		sAction = UCase(uploadlib.getForm("act") & "")
		' The posted requirement guid is empty for a new requirement; the SUBMIT branch replaces
		' it with a freshly generated guid.
		sReqrGuid = uploadlib.getForm("rguid") & ""

		sContinueAdd = uploadlib.getForm("continueadd") & ""
		sIfContinue = uploadlib.getForm("ifcontinue") & ""

		sFromLink = uploadlib.getForm("link") & ""

		' Must run before the editlib calls that follow, which depend on the form it sets up: mark
		' as posted, load the action, bind the file guid, parse, optionally save to session,
		' analyse.
		Call reqr_edit_init(gPguid, gUguid, "frmbgadd", "../", Me)

		Call editlib.WESetFormPosted(True)
		Call editlib.WELoadAction(sActionType, sAction)

		' Puts the requirement guid in the tag column of "fileguid" so the attached files are tied
		' to this requirement; SUBMIT sets it again once the new guid exists.
		Call editlib.WESetControlValue("fileguid", ENC_INPUTFILE, sReqrGuid)

		Call editlib.WEParseData()
		' Only a new submission has its parsed data saved to the session; every other action goes
		' straight on to the analysis.
		If sActionType = "SUBMIT" Then
			Call editlib.WESaveDataToSession()
		End If
		Call editlib.WEAnalyseData()

		' sState is the state as posted with the form, while sNewState is what WKSGetState now
		' reports for the stored requirement.
		sState = editlib.WEGetControlValue("state", ENC_String)
		sNewState = WorkspaceLibrary.WKSGetState("reqr", sReqrGuid)
		' Any action type containing "CHANGESTATE" skips this check. For the rest, a difference
		' means the requirement changed state after the form was loaded; for example, a form
		' posted with one state while the store holds another sets the message and no branch below
		' runs.
		If InStr(sActionType, "CHANGESTATE") = 0 And sState <> sNewState Then
			' The message is the "gs_State_Changed" resource with the display name of the current
			' state from the pREQRSTATE collection filled in by SFormat1.
			sStateChanged = SFormat1(getRes("pub_res", "gs_State_Changed"), getCollInfo("pREQRSTATE", sNewState, ""))
		End If
		If sStateChanged = "" Then

			Select Case sActionType

				' With no action type, only the state change is recorded, with an empty change
				' text.
				Case ""
					Call WorkspaceLibrary.WKSChangeState("reqr", gPguid, sReqrGuid, sState, sActionType, sAction, sIfContinue, "", "")

				' The row is inserted with just its guid first, because WEBuildUpdateSQL produces
				' a SET clause that can only update an existing row. Files are saved between the
				' insert and the update, then a log entry and the state change follow.
				Case "SUBMIT"
					sReqrGuid = GetGGUID()
					Call editlib.WESetControlValue("fileguid", ENC_INPUTFILE, sReqrGuid)
					strSql = "insert into reqr(gguid) values('" & sReqrGuid & "')"
					Call db.ExecuteSQL("", strSql)
					Call uploadlib.saveAllFile("REQR", sReqrGuid)
					strSql = "update reqr set " & editlib.WEBuildUpdateSQL() & " where gguid='" & sReqrGuid & "'"
					Call db.ExecuteSQL("", strSql)
					Call utils.WriteLog2("REQR", ptLOG_CADD, 3, sReqrGuid)
					' Unlike the other branches, SUBMIT passes the posted outline as the change
					' text instead of a field-difference list.
					Call WorkspaceLibrary.WKSChangeState("reqr", gPguid, sReqrGuid, sState, sActionType, sAction, sIfContinue, editlib.WEGetControlValue("reqroutline", ENC_String), "")

				Case "MODIFY"
					' The difference text is built before the update runs; afterwards the stored
					' row would already equal the posted values and the text would be empty.
					sChangeData = getChangeData(sReqrGuid)

					Call uploadlib.saveAllFile("REQR", sReqrGuid)
					strSql = "update reqr set " & editlib.WEBuildUpdateSQL() & " where gguid='" & Replace(sReqrGuid & "", "'", "''") & "'"
					Call db.ExecuteSQL("", strSql)

					Call utils.WriteLog2("REQR", ptLOG_CEDIT, 3, sReqrGuid)
					' The sub-action decides what follows the state change. R_N_Y may also create
					' or pick a task, and R_N_W writes an extra log entry.
					Select Case sAction
						Case "R_N_Y"
							Call WorkspaceLibrary.WKSChangeState("reqr", gPguid, sReqrGuid, sState, sActionType, sAction, sIfContinue, sChangeData, "")
							Call utils.WriteLog2("REQR", ptLOG_C3, 3, sReqrGuid)
							' Work is assigned only when the user chose to continue and either
							' asked for a new task or picked an existing one in "sel_task".
							If sIfContinue = "Y" And (uploadlib.getForm("addnewtask") & "" = "Y" Or uploadlib.getForm("sel_task") <> "") Then
								If uploadlib.getForm("addnewtask") & "" = "Y" Then
									sTiidp = uploadlib.getForm("sltTGuid") & ""

									sDur = uploadlib.getForm("txt_dur") & ""
									' An empty duration becomes "0", so addTask always receives a
									' value.
									If sDur = "" Then sDur = "0"

									sTrace = uploadlib.getForm("chkTrace") & ""
									' Any non-empty checkbox value becomes "Y" and an absent one
									' becomes "N"; for example, a browser posting "on" for a
									' ticked box gives "Y".
									If sTrace = "" Then sTrace = "N" Else sTrace = "Y"

									sNodeType = uploadlib.getForm("optNodeType") & ""

									sVguid = uploadlib.getForm("sel_ver") & ""
									sTaskname = uploadlib.getForm("txt_name") & ""
									sTaskphase = uploadlib.getForm("sel_taskphase") & ""
									sUguid_ms = uploadlib.getForm("sel_user_ms") & ""
									sUguid_wk = uploadlib.getForm("sel_user_wk") & ""
									sUguid_cn = uploadlib.getForm("sel_user_cn") & ""
									sCalType = uploadlib.getForm("sel_caltype") & ""

									sDtbegin = uploadlib.getForm("txtdtbegin") & ""
									sDtend = uploadlib.getForm("txtdtend") & ""

									' The actual begin and end dates of the new task start out
									' equal to the planned ones from the form.
									sDtbegin_act = sDtbegin
									sDtend_act = sDtend

									sTaskMemo = uploadlib.getForm("ta_memo") & ""

									sDur = uploadlib.getForm("txt_dur") & ""
									If sDur = "" Then sDur = "0"

									sTrace = uploadlib.getForm("chkTrace") & ""
									If sTrace = "" Then sTrace = "N" Else sTrace = "Y"

									sPriority = uploadlib.getForm("sel_priority") & ""
									sSeverity = uploadlib.getForm("sel_severity") & ""

									sTasktype = uploadlib.getForm("sel_tasktp") & ""

									' addTask returns the new task's guid, which is then used
									' exactly like a guid picked from "sel_task".
									newTaskGuid = tasklib.addTask(gPguid, sTiidp, sNodeType, sVguid, sTaskname, sTaskphase, sUguid_ms, sUguid_wk, sUguid_cn, sDur, sCalType, sDtbegin, sDtend, sTrace, sTaskMemo, sTasktype, sDtbegin_act, sDtend_act, "P", gUguid, "0", sPriority, sSeverity)

								Else
									newTaskGuid = uploadlib.getForm("sel_task") & ""
								End If
								' WKSAssignWork links the requirement to the task and returns the
								' work guid, which the report state change on reqr_result needs.
								sWorkGuid = WorkspaceLibrary.WKSAssignWork("REQR", newTaskGuid, sReqrGuid)
								Call WorkspaceLibrary.WKSChangeReportState("reqr", "reqr_result", gPguid, sReqrGuid, sWorkGuid, "P", "REPORT_SUBMIT", "W__P", sIfContinue, "", "")
							End If
						Case Else
							If sAction = "R_N_W" Or sAction = "R_N_Z" Then
								Call WorkspaceLibrary.WKSChangeState("reqr", gPguid, sReqrGuid, sState, sActionType, sAction, sIfContinue, sChangeData, "")
							Else
								Call WorkspaceLibrary.WKSChangeState("reqr", gPguid, sReqrGuid, sState, sActionType, sAction, sIfContinue, sChangeData, "")
							End If
							' Both branches above make the same state change. Only R_N_W adds the
							' ptLOG_C2 log entry.
							Select Case sAction
								Case "R_N_W"
									Call utils.WriteLog2("REQR", ptLOG_C2, 3, sReqrGuid)
							End Select
					End Select

				Case "CHANGESTATE"
					' Here the tag column of "state" is passed as the change text, not its value
					' column.
					Call WorkspaceLibrary.WKSChangeState("reqr", gPguid, sReqrGuid, sState, sActionType, sAction, sIfContinue, editlib.WEGetControlValue("state", ENC_INPUTFILE), "")

				' Conversion first saves the posted values to the requirement. It then inserts a
				' new bugr row from the same posted values, copies the attachments, and records
				' the state change and log last.
				Case "CONVERT"
					strSql = "update reqr set " & editlib.WEBuildUpdateSQL() & " where gguid='" & Replace(sReqrGuid & "", "'", "''") & "'"
					Call db.ExecuteSQL("", strSql)

					sBugrGuid = GetGGUID()
					' The column list and the value list must stay aligned, with 29 entries each.
					' Counting through, reqrcd fills bugrcd, requestuser fills finduser,
					' requestdate fills finddate, reqrenv fills softenv, the outline and design
					' description fill bugroutline and bugrdesc, state is the literal 'N', btime
					' is now, and assignto is the project's "padmin" value.
					strSql = "insert into bugr(gguid, bugrcd, pguid, vguid, vguidchange, mguid,"
					strSql = strSql & "projphase, priority, severity,"
					strSql = strSql & "finduser,finddate,softenv, custguid, bugroutline,bugrdesc, state,"
					strSql = strSql & "uguid,btime,attachfiles0,weight,assignto,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8) "
					strSql = strSql & "values('" & sBugrGuid & "',"
					' No quotes are added around SqlEncodeUnicode results here, so each call must
					' return a complete SQL literal. The plain guids below are instead wrapped in
					' quotes by hand, with embedded quotes doubled by Replace.
					strSql = strSql & SqlEncodeUnicode(editlib.WEGetControlValue("reqrcd", ENC_String))
					strSql = strSql & ",'" & Replace(gPguid & "", "'", "''") & "','" & Replace(editlib.WEGetControlValue("vguid", ENC_String) & "", "'", "''") & "','" & Replace(editlib.WEGetControlValue("vguidchange", ENC_String) & "", "'", "''") & "','" & Replace(editlib.WEGetControlValue("mguid", ENC_String) & "", "'", "''")
					strSql = strSql & "', " & SqlEncodeUnicode(editlib.WEGetControlValue("projphase", ENC_String))
					strSql = strSql & "," & SqlEncodeUnicode(editlib.WEGetControlValue("priority", ENC_String))
					strSql = strSql & "," & SqlEncodeUnicode(editlib.WEGetControlValue("severity", ENC_String))

					strSql = strSql & "," & SqlEncodeUnicode(editlib.WEGetControlValue("requestuser", ENC_String))
					strSql = strSql & "," & SDateTimeEnc(editlib.WEGetControlValue("requestdate", ENC_String))
					strSql = strSql & ", " & SqlEncodeUnicode(editlib.WEGetControlValue("reqrenv", ENC_String))
					strSql = strSql & ",'" & Replace(editlib.WEGetControlValue("txt_custid", ENC_String) & "", "'", "''") & "', "
					' The design description goes through DordatraEncode before SQL encoding;
					' getChangeData applies DordatraDecode when it reads reqrdesigndesc back.
					strSql = strSql & SqlEncodeUnicode(editlib.WEGetControlValue("reqroutline", ENC_String)) & "," & SqlEncodeUnicode(DordatraEncode(editlib.WEGetControlValue("reqrdesigndesc", ENC_String)))
					strSql = strSql & " ,'N','" & Replace(editlib.WEGetControlValue("uguid", ENC_String) & "", "'", "''") & "', " & SDateTimeEnc(GetNowTime()) & ","
					' attachfiles0 receives the number of REQR files of the requirement. The
					' weight passes through SqlNumber, so a blank or non-numeric weight is stored
					' as 1.
					strSql = strSql & uploadlib.getFileListCount("REQR", sReqrGuid) & "," & SqlNumber(editlib.WEGetControlValue("weight", ENC_String) & "") & ", "
					strSql = strSql & SqlEncode(getProjValue(gPguid, "padmin"))
					' The eight UDF values are read from Request.Form directly, not through
					' uploadlib.getForm, and each passes through SqlEncode.
					strSql = strSql & "," & SqlEncode(Request.Form("sodickudf1"))
					strSql = strSql & "," & SqlEncode(Request.Form("sodickudf2"))
					strSql = strSql & "," & SqlEncode(Request.Form("sodickudf3"))
					strSql = strSql & "," & SqlEncode(Request.Form("sodickudf4"))
					strSql = strSql & "," & SqlEncode(Request.Form("sodickudf5"))
					strSql = strSql & "," & SqlEncode(Request.Form("sodickudf6"))
					strSql = strSql & "," & SqlEncode(Request.Form("sodickudf7"))
					strSql = strSql & "," & SqlEncode(Request.Form("sodickudf8")) & ")"

					Call db.ExecuteSQL("", strSql)

					' Runs after the bugr insert so the copied file rows point at the new bug
					' guid.
					Call copyAllFiles(sReqrGuid, sBugrGuid, "REQR")

					sChangeData = getChangeData(sReqrGuid)
					Call WorkspaceLibrary.WKSChangeState("reqr", gPguid, sReqrGuid, sState, sActionType, sAction, sIfContinue, sChangeData, "")
					Call utils.WriteLog2("REQR", ptLOG_CADD, 3, sReqrGuid)
				' Works like MODIFY without the sub-actions: compute the change text first, save
				' the files, update, then change the state. No edit log entry is written.
				Case "EDITP"
					sChangeData = getChangeData(sReqrGuid)
					Call uploadlib.saveAllFile("REQR", sReqrGuid)
					strSql = "update reqr set " & editlib.WEBuildUpdateSQL() & " where gguid='" & Replace(sReqrGuid & "", "'", "''") & "'"
					Call db.ExecuteSQL("", strSql)
					Call WorkspaceLibrary.WKSChangeState("reqr", gPguid, sReqrGuid, sState, sActionType, sAction, sIfContinue, sChangeData, "")

				Case "DELETE"
					' ReqrDel runs before the state change and the log, and both of those still
					' receive the guid of the row that has just been deleted.
					Call ReqrDel(sReqrGuid)
					Call WorkspaceLibrary.WKSChangeState("reqr", gPguid, sReqrGuid, sState, sActionType, sAction, sIfContinue, "", "")
					Call utils.WriteLog2("REQR", ptLOG_CDEL, 3, sReqrGuid)
				Case "UNLOCK"
					Call WorkspaceLibrary.WKSChangeState("reqr", gPguid, sReqrGuid, sState, sActionType, sAction, sIfContinue, "", "")
			End Select
		End If
	End Sub

	''' <summary>
	''' Parses with the invariant culture, so "2.5" is read as two and a half whatever the server
	''' locale. NumberStyles.Float allows a sign, a decimal point, an exponent and surrounding
	''' spaces, so " 1e2 " gives "100". Thousands separators are not allowed, so "1,000" fails.
	''' Empty, non-numeric or out-of-range input returns "1".
	''' </summary>
	Private Function SqlNumber(ByVal value As String) As String
		Dim number As Decimal
		If Decimal.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then
			Return number.ToString(CultureInfo.InvariantCulture)
		End If
		Return "1"
	End Function

	''' <summary>
	''' An empty guid deletes nothing. Otherwise dependents are removed first: comment files,
	''' comments, state history, REQRA files, results, work rows and attached files. The requirement
	''' row is removed next, and finally links to it from other reqr and chkr rows are cleared.
	''' </summary>
	Function ReqrDel(ByVal strRguid)
		Dim strSql
		If strRguid <> "" Then
			Call DelPtestFile("COMMENT", strRguid)

			strSql = "delete from prm_comments where objguid= '" & Replace(strRguid & "", "'", "''") & "'"
			Call db.ExecuteSQL("", strSql)

			strSql = "delete from prm_state_his where mainguid= '" & Replace(strRguid & "", "'", "''") & "'"
			Call db.ExecuteSQL("", strSql)

			Call DelPtestFile("REQRA", strRguid)

			strSql = "delete from reqr_result where reqrguid= '" & Replace(strRguid & "", "'", "''") & "'"
			Call db.ExecuteSQL("", strSql)
			' Results reached through the requirement's work rows must be deleted before
			' prm_works, since the subquery finds them through those work rows.
			strSql = "delete from reqr_result where wguid in (select gguid from prm_works where mainguid='" & Replace(strRguid & "", "'", "''") & "')"
			Call db.ExecuteSQL("", strSql)

			strSql = "delete from prm_works where mainguid= '" & Replace(strRguid & "", "'", "''") & "'"
			Call db.ExecuteSQL("", strSql)

			Call uploadlib.delAllFile("REQR", strRguid)

			strSql = "delete from reqr where gguid = '" & Replace(strRguid & "", "'", "''") & "'"
			Call db.ExecuteSQL("", strSql)

			' Other requirements that refer to this one keep their rows but have reqrguid set to
			' an empty string.
			strSql = "update reqr set reqrguid='' where reqrguid='" & Replace(strRguid & "", "'", "''") & "'"
			Call db.ExecuteSQL("", strSql)

			strSql = "update chkr set reqrguid='' where reqrguid='" & Replace(strRguid & "", "'", "''") & "'"
			Call db.ExecuteSQL("", strSql)

		End If
	End Function
	''' <summary>
	''' Copies each prm_files row of the old record to the new one. One INSERT ... SELECT per file
	''' gives the copy a new guid and the new main guid, and keeps the caption, names, type, size,
	''' content and times. The file content is copied inside the database and never loaded into the
	''' page. A query error writes the database-error resource and ends the response.
	''' </summary>
	Sub copyAllFiles(ByVal oldmguid, ByVal newmguid, ByVal rpttp)
		Dim fileguid, nguid, nsql, sNewRpttp
		strSql = "select gguid from prm_files "
		strSql = strSql & " where rpttp=" & SqlEncodeUnicode(rpttp)
		strSql = strSql & " and  mainguid=" & SqlEncode(oldmguid)
		If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
			Response.Write(getRes("pub_res", "gsDataBaseError"))
			Response.End()
		End If
		' The copies are always tagged "BUGR"; the rpttp parameter only picks which source rows
		' are copied.
		sNewRpttp = "BUGR"
		While Not objRst.eof
			fileguid = (objRst("gguid").Value).ToString
			nguid = GetGGUID()
			nsql = "insert into prm_files(gguid,rpttp,mainguid, filecaption,oriname,filename,filetp,filesize,filecontent,btime,mtime)"
			nsql = nsql & "select " & SqlEncode(nguid) & "," & SqlEncodeUnicode(sNewRpttp) & "," & SqlEncode(newmguid) & ",filecaption,oriname,filename,filetp,filesize,filecontent,btime,mtime"
			nsql = nsql & " from prm_files " & " where gguid=" & SqlEncode(fileguid)
			Call db.ExecuteSQL("", nsql)
			objRst.movenext()
		End While
	End Sub
	''' <summary>
	''' Returns one line per field whose can-input column is true and whose stored and posted values
	''' differ, formatted as label, colon resource, old=&gt;new, CRLF. For example, a stored
	''' priority 1 posted as 2 gives the priority label followed by the PRIORITY names of 1 and 2
	''' joined by "=&gt;". If no reqr row matches, nothing is appended and the result stays Nothing.
	''' </summary>
	Function getChangeData(ByVal gguid)
		Dim svguid, spguid, dvguid, sstate, dstate As String

		strSql = " Select pguid,vguid,priority,weight,projphase,mguid,severity,reqrenv,reqroutline,reqrdesigndesc,"
		strSql = strSql & " reqrexpectation,reqrtp,udf1, udf2, udf3, udf4, udf5, udf6, udf7, udf8 ,requestuser,"
		strSql = strSql & " requestdate,custguid,reqrguid,bugrguid,resolvetype,vguidchange,checkresult,checkuguid,"
		strSql = strSql & " checktime,resolvedesc,analydesc,analyuguid,analytime,approvaluguid,approvaltime,Designuguid,"
		strSql = strSql & " Designtime,Closeuguid,Closetime,attachfiles0 from reqr where gguid=" & SqlEncode(gguid)
		' On a query error, the database-error resource is written and the response ends, so no
		' partial change text is returned.
		If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
			Response.Write(getRes("pub_res", "gsDataBaseError"))
			Response.End()
		End If

		If Not objRst.eof Then
			' In each block below, sstate holds the stored value, svguid holds the field's
			' can-input flag and dvguid or dstate holds the posted value. CBool raises an
			' exception if the flag column holds something it cannot convert.
			sstate = (objRst("vguid").Value).ToString & ""
			svguid = (editlib.WEGetControlValue("vguid", CTL_VALUE))
			spguid = (objRst("pguid").Value).ToString & ""
			If CBool(svguid) Then
				dvguid = (editlib.WEGetControlValue("vguid", ENC_String)).ToString & ""
				' Versions are compared by guid but shown by name, looked up with the project guid
				' taken from the stored row.
				If (sstate <> dvguid) Then getChangeData = getChangeData & getRes("plan_res", "ptVERSION") & getRes("pman_res", "str_maohao") & getProjVerValue(spguid, sstate, "pvname") & "=>" & getProjVerValue(spguid, dvguid, "pvname") & vbCrLf
			End If
			sstate = (objRst("priority").Value).ToString & ""
			svguid = (editlib.WEGetControlValue("priority", CTL_VALUE))
			If CBool(svguid) Then
				dstate = (editlib.WEGetControlValue("priority", ENC_String)).ToString & ""
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("cateman_res", "PRIORITY_name") & getRes("pman_res", "str_maohao") & getCollInfo("PRIORITY", sstate, "") & "=>" & getCollInfo("PRIORITY", dstate, "") & vbCrLf
			End If
			sstate = (objRst("weight").Value).ToString & ""
			svguid = (editlib.WEGetControlValue("weight", CTL_VALUE))
			If CBool(svguid) Then
				dstate = (editlib.WEGetControlValue("weight", ENC_String)).ToString & ""
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("reqr_res", "ptREQR_WEIGHT") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			sstate = (objRst("projphase").Value).ToString & ""
			svguid = (editlib.WEGetControlValue("projphase", CTL_VALUE))
			If CBool(svguid) Then
				dstate = (editlib.WEGetControlValue("projphase", ENC_String)).ToString & ""
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("ptest_res", "ptC_ProjPhase") & getRes("pman_res", "str_maohao") & getCollInfo("PROJPHASE", sstate, "") & "=>" & getCollInfo("PROJPHASE", dstate, "") & vbCrLf
			End If
			sstate = (objRst("mguid").Value).ToString & ""
			svguid = (editlib.WEGetControlValue("mguid", CTL_VALUE))
			If CBool(svguid) Then
				dstate = (editlib.WEGetControlValue("mguid", ENC_String)).ToString & ""
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("pman_res", "pmMoudlename") & getRes("pman_res", "str_maohao") & getProjModValue(spguid, sstate, "pmname") & "=>" & getProjModValue(spguid, dstate, "pmname") & vbCrLf
			End If
			sstate = (objRst("severity").Value).ToString & ""
			svguid = (editlib.WEGetControlValue("severity", CTL_VALUE))
			If CBool(svguid) Then
				dstate = (editlib.WEGetControlValue("severity", ENC_String)).ToString & ""
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("plan_res", "ptSeverity") & getRes("pman_res", "str_maohao") & getCollInfo("SEVERITY", sstate, "") & "=>" & getCollInfo("SEVERITY", dstate, "") & vbCrLf
			End If
			sstate = (objRst("reqrenv").Value).ToString & ""
			svguid = (editlib.WEGetControlValue("reqrenv", CTL_VALUE))
			If CBool(svguid) Then
				dstate = (editlib.WEGetControlValue("reqrenv", ENC_String)).ToString & ""
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("reqr_res", "ptREQR_ENVI") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			sstate = (objRst("reqroutline").Value).ToString & ""
			svguid = (editlib.WEGetControlValue("reqroutline", CTL_VALUE))
			If CBool(svguid) Then
				dstate = (editlib.WEGetControlValue("reqroutline", ENC_String)).ToString & ""
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("reqr_res", "ptREQR_FUN_DESC") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If

			' The stored description is decoded first so it can be compared with the plain posted
			' text; without this, every edit would show as a change.
			sstate = DordatraDecode((objRst("reqrdesigndesc").Value).ToString & "")
			svguid = (editlib.WEGetControlValue("reqrdesigndesc", CTL_VALUE))
			If CBool(svguid) Then
				dstate = (editlib.WEGetControlValue("reqrdesigndesc", ENC_String)).ToString & ""
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("reqr_res", "ptREQR_OPERATION") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If

			sstate = (objRst("reqrexpectation").Value).ToString & ""
			svguid = (editlib.WEGetControlValue("reqrexpectation", CTL_VALUE))
			If CBool(svguid) Then
				dstate = (editlib.WEGetControlValue("reqrexpectation", ENC_String)).ToString & ""
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("reqr_res", "ptREQR_RESULT") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			sstate = (objRst("reqrtp").Value).ToString & ""
			svguid = (editlib.WEGetControlValue("reqrtp", CTL_VALUE))
			If CBool(svguid) Then
				dstate = (editlib.WEGetControlValue("reqrtp", ENC_String)).ToString & ""
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("reqr_res", "ptREQR_TYPE") & getRes("pman_res", "str_maohao") & getCollInfo("prm_reqtype", sstate, "") & "=>" & getCollInfo("prm_reqtype", dstate, "") & vbCrLf
			End If

			sstate = (objRst("requestuser").Value).ToString & ""
			svguid = (editlib.WEGetControlValue("requestuser", CTL_VALUE))
			If CBool(svguid) Then
				dstate = (editlib.WEGetControlValue("requestuser", ENC_String)).ToString & ""
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("ptest_res", "ptR_RequestUser") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			sstate = (objRst("requestdate").Value).ToString & ""
			svguid = (editlib.WEGetControlValue("requestdate", CTL_VALUE))
			If CBool(svguid) Then
				dstate = (editlib.WEGetControlValue("requestdate", ENC_String)).ToString & ""
				' Both sides go through FmtTime100 before comparing, so only differences that
				' remain after that formatting are logged.
				If FmtTime100(sstate) <> FmtTime100(dstate) Then getChangeData = getChangeData & getRes("ptest_res", "ptR_RequestDate") & getRes("pman_res", "str_maohao") & FmtTime100(sstate) & "=>" & FmtTime100(dstate) & vbCrLf
			End If
			' Customer, related requirement and related bug are compared as display codes, not
			' guids, through lookups that return empty for an empty guid.
			sstate = getCustcd((objRst("custguid").Value).ToString & "")
			svguid = (editlib.WEGetControlValue("txt_custid", CTL_VALUE))
			If CBool(svguid) Then
				dstate = getCustcd((editlib.WEGetControlValue("txt_custid", ENC_String)).ToString & "")
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("bugr_res", "ptBUGR_CUSTOMER") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			sstate = getReqrcd((objRst("reqrguid").Value).ToString & "")
			svguid = (editlib.WEGetControlValue("txt_reqrid", CTL_VALUE))
			If CBool(svguid) Then
				dstate = getReqrcd((editlib.WEGetControlValue("txt_reqrid", ENC_String)).ToString & "")
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("reqr_res", "RELATEREQR") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			sstate = getBugrcd((objRst("bugrguid").Value).ToString & "")
			svguid = (editlib.WEGetControlValue("txt_bugrid", CTL_VALUE))
			If CBool(svguid) Then
				dstate = getBugrcd((editlib.WEGetControlValue("txt_bugrid", ENC_String)).ToString & "")
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("chkr_res", "ptCHKR_BUGID") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			' Resolve types are compared as their PRESOLVETYPE collection names on both sides, not
			' as raw codes.
			sstate = getcollinfo("PRESOLVETYPE", (objRst("resolvetype").Value).ToString & "", "")
			svguid = (editlib.WEGetControlValue("resolvetype", CTL_VALUE))
			If CBool(svguid) Then
				dstate = getcollinfo("PRESOLVETYPE", (editlib.WEGetControlValue("resolvetype", ENC_String)).ToString & "", "")
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("ptest_res", "ptSolveType") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			sstate = getProjVerValue(spguid, (objRst("vguidchange").Value).ToString & "", "pvname")
			svguid = (editlib.WEGetControlValue("vguidchange", CTL_VALUE))
			If CBool(svguid) Then
				dstate = getProjVerValue(spguid, (editlib.WEGetControlValue("vguidchange", ENC_String)).ToString & "", "pvname")
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("ptest_res", "ptCHANGEVER") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			sstate = (objRst("checkresult").Value).ToString & ""
			svguid = (editlib.WEGetControlValue("checkresult", CTL_VALUE))
			If CBool(svguid) Then
				dstate = (editlib.WEGetControlValue("checkresult", ENC_String)).ToString & ""
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("ptest_res", "pt_MEMO_CONF") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			sstate = getUserValue((objRst("checkuguid").Value).ToString & "", "uname")
			svguid = (editlib.WEGetControlValue("checkuguid", CTL_VALUE))
			If CBool(svguid) Then
				dstate = getUserValue((editlib.WEGetControlValue("checkuguid", ENC_String)).ToString & "", "uname")
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("bugr_res", "ptBUGR_CONF_MAN") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			sstate = FmtTime100((objRst("checktime").Value).ToString & "")
			svguid = (editlib.WEGetControlValue("checktime", CTL_VALUE))
			If CBool(svguid) Then
				dstate = FmtTime100((editlib.WEGetControlValue("checktime", ENC_String)).ToString & "")
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("bugr_res", "ptQUE_TIME") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			sstate = (objRst("resolvedesc").Value).ToString & ""
			svguid = (editlib.WEGetControlValue("resolvedesc", CTL_VALUE))
			If CBool(svguid) Then
				dstate = (editlib.WEGetControlValue("resolvedesc", ENC_String)).ToString & ""
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("ptest_res", "ptSolveSchedule") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			sstate = (objRst("analydesc").Value).ToString & ""
			svguid = (editlib.WEGetControlValue("analydesc", CTL_VALUE))
			If CBool(svguid) Then
				dstate = (editlib.WEGetControlValue("analydesc", ENC_String)).ToString & ""
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("reqr_res", "ptREQR_ANA_DESC") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			sstate = getUserValue((objRst("analyuguid").Value).ToString & "", "uname")
			svguid = (editlib.WEGetControlValue("analyuguid", CTL_VALUE))
			If CBool(svguid) Then
				dstate = getUserValue((editlib.WEGetControlValue("analyuguid", ENC_String)).ToString & "", "uname")
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("reqr_res", "ptREQR_ANA_MAN") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			sstate = FmtTime100((objRst("analytime").Value).ToString & "")
			svguid = (editlib.WEGetControlValue("analytime", CTL_VALUE))
			If CBool(svguid) Then
				dstate = FmtTime100((editlib.WEGetControlValue("analytime", ENC_String)).ToString & "")
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("reqr_res", "ptDTTEST") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			sstate = getUserValue((objRst("approvaluguid").Value).ToString & "", "uname")
			svguid = (editlib.WEGetControlValue("approvaluguid", CTL_VALUE))
			If CBool(svguid) Then
				dstate = getUserValue((editlib.WEGetControlValue("approvaluguid", ENC_String)).ToString & "", "uname")
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("pman_res", "pmConfirm_uguid") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			sstate = FmtTime100((objRst("approvaltime").Value).ToString & "")
			svguid = (editlib.WEGetControlValue("approvaltime", CTL_VALUE))
			If CBool(svguid) Then
				dstate = FmtTime100((editlib.WEGetControlValue("approvaltime", ENC_String)).ToString & "")
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("pman_res", "pmConfirm_time") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			sstate = getUserValue((objRst("designuguid").Value).ToString & "", "uname")
			svguid = (editlib.WEGetControlValue("designuguid", CTL_VALUE))
			If CBool(svguid) Then
				dstate = getUserValue((editlib.WEGetControlValue("designuguid", ENC_String)).ToString & "", "uname")
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("pub_res", "gsPROJ_Designer") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			sstate = FmtTime100((objRst("designtime").Value).ToString & "")
			svguid = (editlib.WEGetControlValue("designtime", CTL_VALUE))
			If CBool(svguid) Then
				dstate = FmtTime100((editlib.WEGetControlValue("designtime", ENC_String)).ToString & "")
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("reqr_res", "ptREQR_DesignTime") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			sstate = getUserValue((objRst("closeuguid").Value).ToString & "", "uname")
			svguid = (editlib.WEGetControlValue("closeuguid", CTL_VALUE))
			If CBool(svguid) Then
				dstate = getUserValue((editlib.WEGetControlValue("closeuguid", ENC_String)).ToString & "", "uname")
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("ptest_res", "ptCloser") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			sstate = FmtTime100((objRst("closetime").Value).ToString & "")
			svguid = (editlib.WEGetControlValue("closetime", CTL_VALUE))
			If CBool(svguid) Then
				dstate = FmtTime100((editlib.WEGetControlValue("closetime", ENC_String)).ToString & "")
				If (sstate <> dstate) Then getChangeData = getChangeData & getRes("ptest_res", "ptCloseTime") & getRes("pman_res", "str_maohao") & sstate & "=>" & dstate & vbCrLf
			End If
			' The UDF lines come last, read from the same recordset, which is still positioned on
			' the requirement row.
			getChangeData = getChangeData & GetUdfDataChange(objRst, spguid)

		End If
	End Function
	''' <summary>
	''' For each valid REQR UDF of the project, the last character of fldname is taken as the UDF
	''' number; "udf3" gives 3, which selects stored column udf3 and posted control SODICKUDF3.
	''' Values are compared after a per-type conversion, and every valid UDF is compared whether or
	''' not its control takes input.
	''' </summary>
	Function GetUdfDataChange(Rst, pguid)
		Dim SwUdfNum, CurrentUdf, LastUdf, UdfType, CurrentUdfValue, OldUdfValue As String
		Dim L_LastUdf0 As Integer
		Dim objRst

		L_LastUdf0 = 0
		' This overwrites the page-level strSql, but the query opens into the local objRst, so the
		' caller's recordset, passed in as Rst, is left alone.
		strSql = "select udftype,fldname,shortdesc from proj_udf where objtp=" & SqlEncode("REQR") & " and isvalid='Y' and pguid=" & SqlEncode(pguid)
		If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
			Response.Write(getRes("pub_res", "gsDataBaseError"))
			Response.End()
		End If

		While Not objRst.eof
			SwUdfNum = Right((objRst("fldname").Value).ToString & "", 1)
			UdfType = (objRst("udftype").Value).ToString & ""
			' CInt raises an exception if the last character of fldname is not a digit.
			L_LastUdf0 = CInt(SwUdfNum)
			LastUdf = (Rst("udf" & SwUdfNum).Value).ToString & ""

			CurrentUdf = (editlib.WEGetControlValue("SODICKUDF" & L_LastUdf0, ENC_String)).ToString & ""

			Select Case UdfType
				' CurrentUdfValue is filled from the stored value and OldUdfValue from the posted
				' one, so the line reads stored=>posted, as in getChangeData.
				Case "INPUT_TEXT", "INPUT_DOUBLE"
					CurrentUdfValue = LastUdf
					OldUdfValue = CurrentUdf
				Case "UCONTROL_DATE", "UCONTROL_TIME"
					CurrentUdfValue = FmtTime100(LastUdf)
					OldUdfValue = FmtTime100(CurrentUdf)
				Case "CHECKBOX_CHECK"
					CurrentUdfValue = getcollInfo("WHETHER", LastUdf, "")
					OldUdfValue = getcollInfo("WHETHER", CurrentUdf, "")
				Case "USELECT_REQR"
					CurrentUdfValue = getReqrcd(LastUdf)
					OldUdfValue = getReqrcd(CurrentUdf)
				Case "USELECT_CHKR"
					CurrentUdfValue = getChkrcd(LastUdf)
					OldUdfValue = getChkrcd(CurrentUdf)
				Case "USELECT_BUGR"
					CurrentUdfValue = getBugrcd(LastUdf)
					OldUdfValue = getBugrcd(CurrentUdf)
			End Select

			' When the values are equal nothing is appended, so an unchanged UDF adds no line.
			If CurrentUdfValue <> OldUdfValue Then
				GetUdfDataChange = GetUdfDataChange & (objRst("shortdesc").Value).ToString & "" & _
					getRes("pman_res", "str_maohao") & CurrentUdfValue & "=>" & OldUdfValue & vbCrLf
			End If

			objRst.MoveNext()
		End While
	End Function
	''' <summary>
	''' Returns the customer code, or Nothing when the guid is empty or no row matches; both appear
	''' as an empty string once concatenated. Its local strSql and objRst keep getChangeData's open
	''' recordset intact.
	''' </summary>
	Function getCustcd(ByVal cguid)
		Dim strSql As String, objRst
		If cguid <> "" Then
			strSql = "select custcd from cust where gguid=" & SqlEncode(cguid)
			If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
				Response.Write(getRes("pub_res", "gsDataBaseError"))
				Response.End()
			End If
			If Not objRst.eof Then
				getCustcd = (objRst("custcd").Value).ToString & ""
			End If
		End If
	End Function
	''' <summary>
	''' Same pattern as getCustcd for requirement codes; an empty guid returns Nothing without a
	''' query.
	''' </summary>
	Function getReqrcd(ByVal rguid)
		Dim strSql As String, objRst
		If rguid <> "" Then
			strSql = "select reqrcd from reqr where gguid=" & SqlEncode(rguid)
			If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
				Response.Write(getRes("pub_res", "gsDataBaseError"))
				Response.End()
			End If
			If Not objRst.eof Then
				getReqrcd = (objRst("reqrcd").Value).ToString & ""
			End If
		End If
	End Function
	''' <summary>
	''' Same pattern for bug codes, from the bugr table.
	''' </summary>
	Function getBugrcd(ByVal bguid)
		Dim strSql As String, objRst
		If bguid <> "" Then
			strSql = "select bugrcd from bugr where gguid=" & SqlEncode(bguid)
			If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
				Response.Write(getRes("pub_res", "gsDataBaseError"))
				Response.End()
			End If
			If Not objRst.eof Then
				getBugrcd = (objRst("bugrcd").Value).ToString & ""
			End If
		End If
	End Function
	''' <summary>
	''' Same pattern for chkr codes; GetUdfDataChange uses it for USELECT_CHKR fields.
	''' </summary>
	Function getChkrcd(ByVal cguid)
		Dim strSql As String, objRst
		If cguid <> "" Then
			strSql = "select chkrcd from chkr where gguid=" & SqlEncode(cguid)
			If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
				Response.Write(getRes("pub_res", "gsDataBaseError"))
				Response.End()
			End If
			If Not objRst.eof Then
				getChkrcd = (objRst("chkrcd").Value).ToString & ""
			End If
		End If
	End Function

End Class
