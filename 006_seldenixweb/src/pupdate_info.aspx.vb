' Code-behind whose only runtime work is calling utils.WriteAspHeader and then utils.LoginCheck on
' each page load; the designer region does nothing.
Imports seldenix.common
Imports System.Web.UI
Imports System.Web.UI.WebControls


Public Class pupdate_info
	Inherits System.Web.UI.Page

#Region " Web 窗体设计器生成的代码 "

	'该调用是 Web 窗体设计器所必需的。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: Web 窗体设计器要求此方法调用
		'不要使用代码编辑器修改它。
		InitializeComponent()
	End Sub

#End Region

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		utils.WriteAspHeader()
		utils.LoginCheck()
	End Sub


End Class
