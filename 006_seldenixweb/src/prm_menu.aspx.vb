' Records the logged-in user's gguid and switches the current project when curpguid is in the
' query. setCurPguid clears the normal session values and then tries setLastPCd. If that is falsy,
' it falls back to getLastPCd, sets that value and exposes it in newProject.
Option Strict Off
Option Explicit On

Imports seldenix.common.utils

Public Class prm_menu
    Inherits System.Web.UI.Page

    Protected uguid
    Protected newProject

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
        'Put user code to initialize the page here
        newProject = ""

        uguid = getLoginInfo("gguid")


        setCurPguid()

    End Sub

    Function setCurPguid()
        Dim sTmp, curpguid
        curpguid = Request.QueryString("curpguid")
        If curpguid <> "" Then
            Call ClearNormalSession()
            sTmp = setLastPCd(curpguid)
            If Not sTmp Then
                curpguid = getLastPCd()
                newProject = curpguid
                Call setLastPCd(curpguid)
            End If

        End If
    End Function


End Class
