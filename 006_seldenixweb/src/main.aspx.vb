Option Strict Off
Option Explicit On


Public Class main
    Inherits System.Web.UI.Page

    Protected sUrl, sMain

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
        'Put user code to initialize the page here
        common.utils.WriteAspHeader()
        ' 检查权限
        common.utils.LoginCheck()

        sUrl = Request.QueryString("u") & ""
    End Sub
End Class
