''' <summary>
''' Copies the incoming query string into the protected qs field as key=value pairs joined by
''' "&amp;". Each key and value is URL-encoded, and any apostrophe, which the encoding leaves in
''' place, is replaced with %27. A missing key or value becomes an empty string, and a request with
''' no query values leaves qs empty; for example, ?a=x y gives "a=x+y".
''' </summary>
Public Class pmod_treeframe_reqr
    Inherits System.Web.UI.Page
    Protected qs

#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '注意: 以下代码是 Web 窗体设计器所必需的。
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面

        qs = ""
        Dim i
        For i = 0 To Request.QueryString.Count - 1
            If qs <> "" Then
                qs = qs & "&"
            End If

            qs = qs & Replace(Server.UrlEncode(Request.QueryString.GetKey(i) & ""), "'", "%27") & "=" & Replace(Server.UrlEncode(Request.QueryString.Item(i) & ""), "'", "%27")
        Next
    End Sub

End Class
