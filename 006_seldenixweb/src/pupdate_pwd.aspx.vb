' Changes the logged-in user's password. When action=update, the posted current and new passwords
' feed one ADO update on sys_user, and the row count picks the localized message left in sMsg
' before a log entry is written.
Imports seldenix.common.utils
Imports seldenix.common
Imports System.Web

Public Class pupdate_pwd
    Inherits System.Web.UI.Page

    Protected Action, sSql, objConn, sPwd, nAffected, sCurpwd, sLogDesc, sMsg

#Region " Web 窗体设计器生成的代码 "

	'该调用是 Web 窗体设计器所必需的。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		WriteAspHeader()
		LoginCheck()

		Action = Request.QueryString("action")
		sCurpwd = Request.Form("curpwd") & ""
		sPwd = Request.Form("txtpwd1") & ""

		If Action = "update" Then
			' Both passwords pass through DordatraEncode, and the row must match the login's guid
			' and the encoded current password, so a wrong current password changes no row.
			sSql = "update sys_user set pwd = " & SqlEncodeUnicode(DordatraEncode(sPwd)) & " where gguid = " & SqlEncodeUnicode(getLoginInfo("guid")) & " and pwd = " & SqlEncodeUnicode(DordatraEncode(sCurpwd)) & ""
            objConn = CreateObject("Adodb.Connection")
            objConn.Open(db.getDbDsn())
            objConn.Execute(sSql, nAffected)
			' Zero rows means the current password didn't match; the log entry below is written
			' either way.
			If nAffected = 0 Then
				sMsg = getRes("personal_res", "msPERSONAL_ALERT_WRONGPWD")
			Else
				sMsg = getRes("personal_res", "msPERSONAL_CHANPWD_SUCCEED")
			End If
			objConn.Close()
			objConn = Nothing

			'记录日志
			WriteLog2("PERSONAL", getRes("personal_res", "msPERSONAL_LOGDESC_CHANPWD"), 0, "")
		Else
			sMsg = ""
		End If

    End Sub

End Class
