' Creates the login business object on load and builds the page's client script from sMsg and
' bUserError. getLoadScript writes JavaScript straight to the response and writes nothing when
' sMsg is empty.
Option Strict Off
Option Explicit On 

Imports seldenix.common.utils

Public Class ntlogin
    Inherits System.Web.UI.Page

    Protected msMsg
    Protected sguid
    Protected sNTAccount
    Protected sMsg, bUserError, sUrl

    Protected login As business.login

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    'Do not delete
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求使用此调用。
        'Don't use modify follow code
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If IsNothing(login) Then
            login = New business.login
        End If

    End Sub

    Function getLoadScript()
        If sMsg <> "" Then
            If bUserError = True Then
                ' Backslashes are doubled so the message stays intact inside the single-quoted
                ' script string. The u value is URL-encoded before it goes back into the login
                ' link.
                Response.Write("alert('" & Replace(sMsg, "\", "\\") & "');")
                Response.Write("window.top.location = 'login.aspx?u=" & Server.UrlEncode(Request.QueryString("u")) & "';")
            Else
                ' In this branch, confirming the message opens the registration help page for the
                ' current language code.
                Response.Write("if(window.confirm('" & sMsg & "')) {")
                Response.Write("openwin640('help_" & common.utils.gLangCode() & "/register.htm', ''); }")

            End If
        End If

    End Function


End Class
