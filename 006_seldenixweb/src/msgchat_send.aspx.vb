' Runs the header and login helpers on load, then keeps the uguid query value, and builds HTML
' option rows from the project list returned by getProjList.
Imports seldenix.common.consts
Imports seldenix.common.utils
Imports seldenix.excelplan.utils

Public Class msgchat_send
	Inherits System.Web.UI.Page
    Protected sSql,Action, objRst, nAffected, sGuid, sUname, sTitle, sContent
    Protected sOriginTitle, sOriginContent, sOriginUcd, sOriginUname, sOriginSender
    Protected uMsgValue, bOnline
#Region " Web 窗体设计器生成的代码 "

	'该调用是 Web 窗体设计器所必需的。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: Web 窗体设计器要求该调用。
		'不要使用代码编辑器修改它。
		InitializeComponent()
	End Sub

#End Region
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        common.utils.WriteAspHeader()
        common.utils.LoginCheck()

        sOriginSender = Request.QueryString("uguid")
    End Sub
    Function getProjListHtmlOptions2(ByVal ocaption, ByVal bonlyvalid)
        Dim row, rst, sResult

        sResult = vbCrLf
        ' An empty caption adds no leading empty-value option.
        If ocaption <> "" Then
            sResult &= "<OPTION value=''>" & common.utils.HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        End If

        rst = common.utils.getProjList()
        For Each row In rst
            ' And binds tighter than Or, so with bonlyvalid false every row is listed, otherwise
            ' only rows whose seventh column is "Y" in any case.
            If Not bonlyvalid Or bonlyvalid And UCase(row(6) & "") = "Y" Then
                ' Row 12/"A" gives value '<12>' and the label built from "<A>".
                sResult &= "<OPTION value='<" & common.utils.HtmlEncode(row(0)) & ">'>" & common.utils.HtmlEncode("<" & row(2) & ">") & "</OPTION>" & vbCrLf
            End If
        Next

        getProjListHtmlOptions2 = sResult
    End Function

End Class
