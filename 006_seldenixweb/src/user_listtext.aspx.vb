' Opens every valid user from sys_user, ordered by ucd, into oRst after the header, login and
' sys_ubrow permission calls; the page markup can read the protected oRst and msSQL fields.
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports seldenix.common.utils
Imports seldenix.common.db

Public Class user_listtext : Inherits System.Web.UI.Page

    Protected oRst
    Protected msSQL, sRow

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: 不要删除或移动下面的语句，否则一旦它被修

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要将代码放入此点的编辑器中。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        WriteAspHeader()
        LoginCheck()
        NoPermEnd("", "sys_ubrow")


        msSQL = "select * from sys_user where isvalid='Y' order by ucd"
        ' The last argument is True here, while the address list page passes False.
        OpenDbRst(, msSQL, oRst, True)

    End Sub

End Class
