' Reads the type and pguid query values for the tree frame page. When pguid is missing it falls
' back to utils.getLastPCd(). It then passes a permission key built from the type to
' utils.NoPermEnd. sType and msPGuid stay protected so the page markup can use them.
Imports System
Imports System.Data.SqlClient
Imports seldenix.common

Public Class pmod_treeframe
    Inherits System.Web.UI.Page
    Protected sType, msPGuid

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
        sType = Request.QueryString("type")
        msPGuid = Request.QueryString("pguid") & ""
        '添加对无效pguid的处理
        If msPGuid = "" Then
            msPGuid = utils.getLastPCd()
        End If

        ' The key is type, underscore, the type's first letter, then "brow"; for example, type
        ' "bugr" gives "bugr_bbrow".
        utils.NoPermEnd(msPGuid, sType & "_" & Left(sType, 1) & "brow")
    End Sub

End Class
