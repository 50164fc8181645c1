Imports System.Web.UI
Imports System.Data.OleDb
Imports seldenix.common

Public Class message_detail
	Inherits System.Web.UI.Page
	''' <summary>
	''' Fields shared by Page_Load and DeleteMessage: DeleteMessage sets bDeleted, and Page_Load
	''' checks it before loading the message into objRst.
	''' </summary>
	Protected sSQL, objRst, Action, sGuid, sHref, sLink, sTemp, bDeleted

#Region " Web 窗体设计器生成的代码 "

	'该调用是 Web 窗体设计器所必需的。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'不要删除或移动以下行。
		InitializeComponent()
	End Sub

#End Region

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		'在此处放置用户代码以初始化页面
		utils.WriteAspHeader()
		utils.LoginCheck()

		sGuid = Request.QueryString("guid")
		bDeleted = False
		' The action value is compared case-insensitively, so "delete" also works; a delete is
		' only tried when a guid is given.
		If sGuid <> "" And UCase(Request.QueryString("action") & "") = "DELETE" Then
			DeleteMessage(sGuid)
		End If

		' With no guid given, the first row of the logged-in user's unread messages, ordered by
		' createtime, is chosen; if there is none, sGuid stays empty and the no-row query below
		' runs.
		If sGuid = "" Then
			sSQL = "select gguid from user_message where receiver='" & Replace(utils.getLoginInfo("guid") & "", "'", "''") & "' and status='N' order by createtime"
			db.OpenDbRst("", sSQL, objRst, False)
			If Not objRst.eof Then
				sGuid = objRst.Fields("gguid").Value
			End If
			objRst = Nothing
		End If

		If Not bDeleted And sGuid <> "" Then
			' The message is found only if the logged-in user is its receiver or its sender, so
			' other users' guids return no row; single quotes are doubled before being put into
			' the SQL text.
			sSQL = "select * from user_message where gguid = '" & Replace(sGuid & "", "'", "''") & "' and (receiver='" & Replace(utils.getLoginInfo("guid") & "", "'", "''") & "' or sender='" & Replace(utils.getLoginInfo("guid") & "", "'", "''") & "')"
			db.OpenDbRst("", sSQL, objRst, False)
			If Not objRst.eof Then
				' Only the receiver marks a message read, and only while its status is still N; a
				' sender viewing it leaves the status alone, and the online count is refreshed
				' only after a change.
				If objRst("receiver").Value.ToString = utils.getLoginInfo("guid") And objRst("status").Value.ToString = "N" Then
					sSQL = "update user_message set status = 'Y' where gguid='" & Replace(sGuid & "", "'", "''") & "' and status='N'"
					db.ExecuteSQL("", sSQL)
					utils.refreshOnlineMsgCount()
				End If
			End If
		Else
			' The 1<>1 condition can never match, so objRst is opened with no rows and shows eof.
			sSQL = "select * from user_message where 1<>1"
			db.OpenDbRst("", sSQL, objRst, False)
		End If
	End Sub

	Function DeleteMessage(ByVal smguid)
		Dim sSQL
		sSQL = "select count(*) from user_message where gguid='" & Replace(smguid & "", "'", "''") & "' and receiver='" & Replace(utils.getLoginInfo("guid") & "", "'", "''") & "'"
		' A message the user did not receive is left in place and bDeleted stays False, so
		' Page_Load still loads it if the user sent it.
		If db.getSQLCount2("", sSQL) = 0 Then Return ""
		sSQL = "delete from user_message where gguid='" & Replace(smguid & "", "'", "''") & "' and receiver='" & Replace(utils.getLoginInfo("guid") & "", "'", "''") & "'"
		db.ExecuteSQL("", sSQL)
		' Attached file rows are removed by the message guid with rpttp set to MESSAGE.
		sSQL = "delete from prm_files where mainguid='" & Replace(smguid & "", "'", "''") & "' and rpttp=" & utils.SqlEncodeUnicode("MESSAGE")
		db.ExecuteSQL("", sSQL)
		bDeleted = True
		DeleteMessage = ""
	End Function
End Class
