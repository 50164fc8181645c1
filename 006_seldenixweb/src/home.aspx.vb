Public Class home
    Inherits System.Web.UI.Page
	Private designerPlaceholderDeclaration as System.Object

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: 此為 Web Form Designer 所需的方法呼叫
		'請勿使用程式碼編輯器進行修改。
		InitializeComponent()
	End Sub

	'注意: 以下預留位置宣告是 Web Form 設計工具所必須的。
	'請勿刪除或移動它。

#Region " Web Form 設計工具所產生的程式碼 "

	'該呼叫是 Web Form 設計工具所必須的。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

#End Region

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		'將使用者控制項放入此頁面的程式碼，以立刻顯示。

	End Sub

End Class
