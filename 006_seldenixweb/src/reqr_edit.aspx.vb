' Loads the edit form for a requirement: after the login check, it sets defaults for a development
' task, and it initialises the edit helper with reqr_edit_init. For SUBMIT it switches the form to
' add mode and takes values from the session. Any other action type reads the reqr row named by
' the rguid query value, and also works out the lock notice and whether the state field may be
' edited. Both paths then apply the default values, pick a version and fetch the warning and error
' limits. WEGetMessageContent supplies a notification title and a detail link for the user fields.
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports seldenix.business
Imports seldenix.common.utils
Imports seldenix.common.db

Public Class reqr_edit
	Inherits RequirementForm
	Public sActionType, sAction, sAddUguid, sStateChanged, sLockFlag, sLockUguid, sLockTime, sPauseState, sPauseUguid, sPauseTime, gPguid, gUguid, sReqrGuid, sState, newTaskGuid, sTiidp, sNodeType As Object
	Public sTaskname, sTaskphase, sTasktp, sUguid_ms, sUguid_wk, sUguid_cn, sCalType, sDur, sTrace, sTaskMemo, sVguid, sDtbegin_act, sDtend_act As Object
	Public strSql, objRst, sNoRecordMsg As Object
	Public tasklib As New TaskPage
	Public sFrom, sUguid_ds As Object
	''' <summary>
	''' Filled by reference through GetWarningAndError near the end of Page_Load.
	''' </summary>
	Protected outIsControl, outMax_Worktime, outWarning_FinishDate, outError_FinishDate, outWarning_Pduration, outError_Pduration As Object

	#Region "Web Form Designer Generated Code"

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
		WriteAspHeader()
		LoginCheck()
		'取得操作类型
		REM valid action type: new/edit/submit
		REM valid action: rns/rn/r
		sFrom = Request.QueryString("from")
		REM 工程传递
		gPguid = getLastPCd()
		gUguid = getLoginInfo("gguid")
		REM 初始化
		sStateChanged = ""
		' Cleared so that the lock test in the state check sees an unlocked record when no row is
		' found.
		sLockUguid = ""
		sLockTime = ""
		REM 任务, reqr
		sTrace = "Y"
		REM 默认workcate
		sTasktp = "workcate__DEV"
		sTaskphase = "DE"
		REM CAL_DEFAULT
		sCalType = "CAL_DEFAULT"
		' The default duration comes from the daily_hpd configuration value.
		sDur = getConfigInfo("daily_hpd")
		REM 设置登录人为默认人员
		sUguid_ms = getLoginInfo("gguid")
		sUguid_cn = getLoginInfo("gguid")
		' Appending "" turns a missing query value into an empty string, so later comparisons such
		' as the SUBMIT and R_N_S tests still work.
		sActionType = Request.QueryString("acttype") & ""
		sAction = Request.QueryString("act") & ""
		sReqrGuid = Request.QueryString("rguid") & ""
		' The editlib calls below come after this initialisation call.
		reqr_edit_init(gPguid, gUguid, "frmbgadd", "../", Me)
		editlib.WELoadAction(sActionType, sAction)
		' The requirement guid from the query goes into the fileguid control.
		editlib.WESetControlValue("fileguid", 16, sReqrGuid)
		REM check action type
		If sActionType = "SUBMIT" Then
			editlib.WESetAddModel(True)
		End If
		REM for editing: load db value
		If sActionType <> "SUBMIT" Then
			strSql = "select gguid,reqrcd,pguid,vguid,mguid,custguid,reqrguid,bugrguid,projphase,requestuser,requestdate,reqrtp,reqrenv,addedfiles,reqroutline,reqrdesigndesc,reqrexpectation,state,uguid,btime,mtime,vguidchange,priority,severity,resolvetype,resolvedesc,testcate,analyuguid,analytime,analydesc,approvaluguid,approvaltime,designuguid,designtime,checkuguid,checkresult,checktime,lockuguid,locktime,workuguid,worktime,closeuguid,closetime,pausestate,pauseuguid,pausetime,udf1,udf2,udf3,udf4,udf5,udf6,udf7,udf8,attachfiles0,weight"
			' Doubling single quotes keeps the guid inside the SQL string literal.
			strSql = strSql & " from reqr where gguid='" & Replace(sReqrGuid, "'", "''") & "'"
			' A nonzero result is treated as failure, and Response.End stops the page there.
			If OpenDbRst("", strSql, objRst, False) <> 0 Then Response.Write("DataBase Error!") : Response.End()
			If Not objRst.eof Then
				editlib.WELoadDataFromRst(objRst)
				' The task name is a resource template filled with the requirement code.
				sTaskname = SFormat1(getres("ptest_res", "reqrdevelop"), objRst("reqrcd").Value.ToString())
				sTaskMemo = objRst("reqroutline").Value & ""
				sAddUguid = objRst("uguid").Value & ""
				sLockUguid = objRst("lockuguid").Value & ""
				sLockTime = objRst("locktime").Value & ""
				sState = objRst("state").Value & ""
				sVguid = objRst("vguid").Value & ""
				' The message appears only when the caller passes a non-empty state that differs
				' from the stored one: for example, a query state of A against a stored B gives a
				' message that names B.
				If Request.QueryString("state") & "" <> "" And sState <> Request.QueryString("state") & "" Then
					sStateChanged = SFormat1(getres("pub_res", "gs_State_Changed"), getCollInfo("pREQRSTATE", sState, ""))
				End If
				sPauseState = objRst("pausestate").Value & ""
				sPauseUguid = objRst("pauseuguid").Value & ""
				sPauseTime = objRst("pausetime").Value & ""
				REM lock attention
				If sLockUguid <> "" Then
					' The notice shows who holds the lock and when, in red, between the two
					' resource texts.
					sLockFlag = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;[" & ptPPRM_NOEDITMGS1() & "<font color=red>" & getUserValue(sLockUguid, "uname") & "&lt;" & sLockTime & "&gt;</font>" & ptPPRM_NOEDITMSG2() & "]"
				End If
				REM priv
				sUguid_wk = getProjModValue(gPguid, objRst("mguid").Value.ToString(), "uprogrammer")
				' The module's designer is proposed only on the R_N_S action and only while the
				' row has no designer.
				If sAction = "R_N_S" And objRst("designuguid").value & "" = "" Then
					sUguid_ds = getProjModValue(gPguid, objRst("mguid").Value.ToString(), "udesigner")
					editlib.WESetControlValue("designuguid", 12, sUguid_ds)
				End If
			Else
				sNoRecordMsg = getres("pub_res", "gsMSG_ComNoRecord")
			End If
			' State is editable only for the project admin or a user with reqr_rstatem permission,
			' only when the project allows state edits, only when the record is unlocked or locked
			' by the current user, and only when it is not paused.
			If (gUguid = getProjValue(gPguid, "padmin") Or getPerm(gPguid, "reqr_rstatem")) And getProjValue(gPguid, "allowstateedit") = "Y" And (sLockUguid = "" Or sLockUguid = gUguid) And sPauseState = "" Then
				editlib.WESetControlValue("state", 13, "Y")
			Else
				editlib.WESetControlValue("state", 13, "N")
			End If
		Else
			REM load data from session or Form
			editlib.WELoadDataFromSession()
		End If
		editlib.WELoadDefaultValue()
		' The SUBMIT path, or a row with no version, falls back to the project's newest version.
		If sVguid & "" = "" Then
			sVguid = GetNewestVersion(gPguid)
		End If
		GetWarningAndError(gPguid, "", sVguid, "", outIsControl, outMax_Worktime, outWarning_FinishDate, outError_FinishDate, outWarning_Pduration, outError_Pduration)
		If sActionType = "SUBMIT" Then
			' These values come from the reqrguid and bugrguid query keys, not from rguid.
			editlib.WESetControlValue("txt_reqrid", 12, Request.QueryString("reqrguid"))
			editlib.WESetControlValue("txt_bugrid", 12, Request.QueryString("bugrguid"))
		End If

	End Sub

	''' <summary>
	''' Names are matched case-insensitively. For the listed user fields it sets a title and a
	''' detail-frame URL and leaves sContent untouched. Any other name leaves all three outputs
	''' unchanged.
	''' </summary>
	Public Function WEGetMessageContent(ByVal sName As Object, ByRef sTitle As Object, ByRef sContent As Object, ByRef sURL As Object)
		Select Case LCase(sName)
			Case "uguid", "closeuguid", "analyuguid", "approvaluguid", "designuguid", "checkuguid"
				sTitle = getRes("req_res", "MSGREQ") & editlib.WEGetControlValue("reqrcd", 12)
				sURL = "pprm/reqr_detail_frame.aspx?rguid=" & sReqrGuid & "&lastpcd=" & SUrlEnc(gPguid)

		End Select
	End Function
End Class
