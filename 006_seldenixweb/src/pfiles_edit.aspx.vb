Imports System.Drawing
Imports System.Web.UI

Imports seldenix.common

''' <summary>
''' Code-behind for a page that shows, adds, edits or deletes one row of proj_files together with
''' its uploaded attachments. Page_Load checks login and permissions, then registers the page's
''' actions and form controls on oedit. On a first display it loads either the stored row or, for
''' ADD, session data and defaults. On a submit it parses the posted form and writes the row, and
''' every submit ends with a redirect back to this page in view mode. userInProj scans a project's
''' member list for a matching first column.
''' </summary>
Public Class pfiles_edit
	Inherits System.Web.UI.Page

	Protected sAction
	Protected sActionType
	Protected sFileGuid
	Protected sDeleteFile
	Protected fbDeleteFile
	Protected pguid
	Protected vguid
	Protected fguid
	Protected sGguid
	Protected sProjGuid
	Protected sPvguid
	Protected sPfType
	Protected sPfCaption
	Protected sPfFileguid
	Protected sMakeuser
	Protected sMakedate
	Protected sCheckuser
	Protected sCheckdate
	Protected sState
	Protected sUguid
	Protected sBtime
	Protected sMtime
	Protected strSql
	Protected objRst
	Protected bSubmit
	Protected bAutoExtendBugrcd
	Protected sLockFlag
	Protected bDeleteFlag
	Protected sMsg
	Protected sNoRecordMsg
	''' <summary>
	''' oedit carries the action and control definitions built in Page_Load, and the parse, session
	''' and update-SQL steps later in Page_Load all read them.
	''' </summary>
	Protected oedit As New seldenix.common.EditPage
	Protected oupload As New seldenix.common.upload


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
		utils.WriteAspHeader()
		utils.LoginCheck()

		pguid = Request.QueryString("pguid") + ""
		fguid = Request("fguid") + ""

		' Access needs at least one global permission or at least one project permission for
		' pguid. NoPermEnd runs only when both groups fail.
		If (Not (utils.getPerm("", "g_pcheck") Or utils.getPerm("", "sys_pbrow") Or utils.getPerm("", "sys_padmin"))) _
			AndAlso (Not (utils.getPerm(pguid, "padmin") Or utils.getPerm(pguid, "tadmin") Or utils.getPerm(pguid, "proj_files_admin") Or utils.getPerm(pguid, "proj_files_view"))) Then
			utils.NoPermEnd("", "sys_pbrow")
		End If

		' Action Type
		sActionType = UCase(Request.QueryString("acttype") + "")
		' Action
		sAction = UCase(Request.QueryString("act") + "")
		' A missing act forces both action and action type to VIEW, so any acttype passed alone is
		' overwritten.
		If sAction = "" Then
			sActionType = "VIEW"
			sAction = "VIEW"
		End If
		' Every action other than VIEW needs an admin-level permission, so proj_files_view alone
		' only allows viewing.
		If sAction <> "VIEW" AndAlso Not (utils.getPerm("", "sys_padmin") Or utils.getPerm(pguid, "padmin") Or utils.getPerm(pguid, "tadmin") Or utils.getPerm(pguid, "proj_files_admin")) Then
			utils.NoPermEnd("", "sys_padmin")
		End If
		' Because of UCase, submit=y and submit=Y both mark a posted form. Any other value is
		' treated as a first display.
		If UCase(Request.QueryString("submit")) = "Y" Then
			bSubmit = True
		Else
			bSubmit = False
		End If

		bDeleteFlag = False

		oedit.WEInit(pguid, "frmpfilesadd", "../")

		' The count of 4 matches the four WEAddAction calls that follow.
		oedit.WEResetActionsArray(4)
		oedit.WEAddAction("VIEW", "VIEW", "")
		oedit.WEAddAction("SUBMIT", "ADD", "pvguid,pftype,[pfcaption],makeuser,makedate,checkuser,checkdate,uguid,filememo,fileguid,[state]")
		oedit.WEAddAction("MODIFY", "EDIT", "pvguid,pftype,[pfcaption],makeuser,makedate,checkuser,checkdate,uguid,filememo,fileguid,[state]")
		oedit.WEAddAction("DELETE", "DELETE", "")

		' The count of 11 matches the eleven control registrations below, and fileguid is the last
		' of them.
		oedit.WEResetControlsArray(11)
		oedit.WEAddControl("pvguid", "pvguid", "SELECT", "PVER", "VARCHAR", _
		  utils.getRes("pman_res", "Proj_Version_Title"), "", True, "width:190px", "colspan=3")
		oedit.WEAddControlExt("pftype", "pftype", "SELECT", "INFO", "NVARCHAR", utils.getRes("pman_res", "Proj_File_Type"), "", True, "width:190px", "colspan=3", False, True, "Y", "pfiles_cate", "", "", "")
		oedit.WEAddControl("pfcaption", "pfcaption", "INPUT", "TEXT", "NVARCHAR", _
		  utils.getRes("pman_res", "Proj_File_Caption"), "200", True, "width:570px", "colspan=7")
		oedit.WEAddControl("makeuser", "makeuser", "SELECT", "USER", "VARCHAR", _
		  utils.getRes("pman_res", "Proj_File_Makeuser"), "", True, "width:190px", "colspan=3")
		oedit.WEAddControl("makedate", "makedate", "UCONTROL", "DATE", "DATE", _
		  utils.getRes("pman_res", "Proj_File_MakeTime"), "", True, "width:190px", "colspan=3")
		oedit.WEAddControl("checkuser", "checkuser", "SELECT", "USER", "VARCHAR", _
		  utils.getRes("pman_res", "Proj_File_Checkuser"), "", True, "width:190px", "colspan=3")
		oedit.WEAddControl("checkdate", "checkdate", "UCONTROL", "DATE", "DATE", _
		  utils.getRes("pman_res", "Proj_File_ConfirmTime"), "", True, "width:190px", "colspan=3")
		oedit.WEAddControl("uguid", "uguid", "SELECT", "USER", "VARCHAR", _
		  utils.getRes("pman_res", "Proj_File_Adduser"), "", True, "width:190px", "colspan=3")
		oedit.WEAddControl("filememo", "filememo", "UCONTROL", "MEDIT", "VARCHAR", _
		  utils.getRes("pman_res", "Proj_File_Filememo"), "65535", False, "width:570px;height:90px", "colspan=7")
		oedit.WEAddControlExt("state", "state", "SELECT", "INFO", "NVARCHAR", _
		  utils.getRes("sysconfig_res", "strproj_valid"), "", True, "width:190px", "colspan=3", False, True, "Y", "VALID", "", "", "")
		' The fileguid column is bound to the attachfiles0 form field.
		oedit.WEAddControlExt("fileguid", "attachfiles0", "UCONTROL", "FILES", "VARCHAR", _
		  utils.getRes("bugr_res", "ptBUGR_ATTACH"), "", False, "", "colspan=7", False, True, "", "PFILES", "", "", "")

		oedit.WELoadAction(sActionType, sAction)

		If sAction = "ADD" Then
			oedit.WESetAddModel(True)
		End If

		sLockFlag = ""
		bDeleteFlag = False
		bAutoExtendBugrcd = True

		' When the page is not submitted, only fields are filled for display and nothing is
		' written.
		If Not bSubmit Then
			If sAction <> "ADD" Then
				strSql = "select * from proj_files where gguid='" & Replace(fguid, "'", "''") & "'"
				If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
					Response.Write("DataBase Error!")
					Response.End()
				End If
				' If no row matches fguid, sMsg is set and the form stays empty.
				If Not objRst.eof Then
					oedit.WELoadDataFromRst(objRst)
				Else
					sMsg = utils.getRes("pub_res", "gsMSG_ComNoRecord")
				End If
			End If
			If sAction = "ADD" Then
				oedit.WELoadDataFromSession()
				' A new record starts with state Y, and both the add user and the make user are
				' set to the logged-in user's gguid.
				oedit.WESetControlValue("state", 12, "Y")
				oedit.WESetControlValue("uguid", 12, utils.getLoginInfo("gguid"))
				oedit.WESetControlValue("makeuser", 12, utils.getLoginInfo("gguid"))
			End If
		Else
			' On submit the upload request is handled first, then the form is parsed, kept in
			' session and analysed, in that order.
			oupload.doRequest()
			oedit.WEParseData()
			oedit.WESaveDataToSession()
			oedit.WEAnalyseData()
		End If

		' The fileguid control gets fguid on every path. For ADD it is set again after a new gguid
		' replaces fguid.
		oedit.WESetControlValue("fileguid", 16, fguid)

		' A minimal row is inserted first so the later update can address it by gguid. Uploads are
		' saved under the new id before the update SQL is built from the form.
		If sAction = "ADD" And bSubmit Then
			fguid = utils.GetGGUID()
			strSql = "insert into proj_files (gguid,pguid,btime) values ('" & _
			  fguid & "','" & _
			  Replace(pguid, "'", "''") & "',"
			strSql = strSql & utils.SDateTimeEnc(utils.GetNowTime())
			strSql = strSql & ")"
			db.ExecuteSQL("", strSql)
			oedit.WESetControlValue("fileguid", 16, fguid)

			oupload.saveAllFile("PFILES", fguid)

			strSql = "update proj_files set " & oedit.WEBuildUpdateSQL() & " where gguid='" & Replace(fguid, "'", "''") & "'"
			db.ExecuteSQL("", strSql)
			utils.WriteLog2(utils.getRes("pman_res", "LOGTP_PROJFILES"), utils.getRes("pman_res", "straddprojfile"), 3, fguid)
		End If

		' The fguid row must belong to project pguid; otherwise NoPermEnd runs. This ensures admin
		' rights on one project cannot change or delete another project's file.
		If (sAction = "EDIT" And bSubmit) Or sAction = "DELETE" Then
			strSql = "select gguid from proj_files where gguid='" & Replace(fguid, "'", "''") & "' and pguid='" & Replace(pguid, "'", "''") & "'"
			If db.OpenDbRst("", strSql, objRst, False) <> 0 Then
				Response.Write("DataBase Error!")
				Response.End()
			End If
			If objRst.eof Then
				utils.NoPermEnd("", "sys_padmin")
			End If
		End If

		If sAction = "EDIT" And bSubmit Then
			oupload.saveAllFile("PFILES", fguid)

			strSql = "update proj_files set " & oedit.WEBuildUpdateSQL() & " where gguid='" & Replace(fguid, "'", "''") & "'"
			db.ExecuteSQL("", strSql)
			utils.WriteLog2(utils.getRes("pman_res", "LOGTP_PROJFILES"), utils.getRes("pman_res", "streditprojfile"), 3, fguid)
		End If

		' DELETE runs without the submit flag. The row goes first, then its stored files, and the
		' page switches to VIEW with bDeleteFlag and sNoRecordMsg set for rendering.
		If sAction = "DELETE" Then
			strSql = "delete proj_files where gguid='" & Replace(fguid, "'", "''") & "'"
			db.ExecuteSQL("", strSql)
			oupload.delAllFile("PFILES", fguid)
			sActionType = "VIEW"
			sAction = "VIEW"
			utils.WriteLog2(utils.getRes("pman_res", "LOGTP_PROJFILES"), utils.getRes("pman_res", "strdeleteprojfile"), 3, fguid)
			bDeleteFlag = True
			sNoRecordMsg = utils.getRes("pub_res", "gsMSG_ComNoRecord")
		End If

		' After ADD, fguid holds the generated id, so the redirect opens the new record.
		If bSubmit Then
			Response.Redirect("pfiles_edit.aspx?act=view&acttype=view&pguid=" & pguid & "&fguid=" & fguid & "&" & utils.getReturnUrlUrl())
		End If

	End Sub
	''' <summary>
	''' Returns True on the first member whose element 0 equals svalue and False when the list has
	''' no match.
	''' </summary>
	Function userInProj(ByVal svalue, ByVal pguid)
		Dim MemList
		Dim Mem
		MemList = utils.getPMemList(pguid)
		For Each Mem In MemList
			If Mem(0) = svalue Then
				userInProj = True
				Exit Function
			End If
		Next
		userInProj = False
	End Function

End Class
