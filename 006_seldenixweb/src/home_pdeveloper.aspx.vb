''' <summary>
''' ASP.NET page class with no logic of its own: initialization calls only the empty
''' InitializeComponent, and the load handler holds nothing but the designer's placeholder comment.
''' </summary>
Public Class home_pdeveloper
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动该占位符声明。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动该行。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
    End Sub

End Class
