' Resolves which product the page works on, then renders a table of that product's members.
' Page_Load must run first: it checks the login, takes the product id from the pguid query value,
' else the last-used product, else curpguid, and stores it with setLastPCd. GetMemberList reads
' the resolved sPguid and emits one row per flagged member, with links to their tasks and work.
Imports System
Imports System.Web.UI

Imports seldenix.common

Public Class alltasks
    Inherits System.Web.UI.Page

    Protected bSelected As Boolean
    ''' <summary>
    ''' Both are filled in Page_Load; GetMemberList depends on sPguid having been resolved there.
    ''' </summary>
    Protected sPguid, gUguid As String

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求该方法调用。
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        common.utils.WriteAspHeader()
        common.utils.LoginCheck()

        gUguid = common.utils.getLoginInfo("gguid")

        ' 更改当前工作项时，清空会话。
        If (Request.QueryString("projectchanged") & "") = "Y" Then
            common.utils.ClearNormalSession()
        End If

        sPguid = (Request.QueryString("pguid") & "")
        ' 如果Url中没有产品pguid，就使用当前的
        If sPguid = "" Then
            sPguid = common.utils.getLastPCd
        End If

        ' 如果会话中没有当前所选产品，则使用Url中的产品 
        If sPguid = "" Then
            sPguid = Trim(Request.QueryString("curpguid"))
        End If

        bSelected = common.utils.setLastPCd(sPguid)

        ' 如果Url中的产品唯一标识符无效，则使用当前的 
        ' 相应地更新会话的pguid
        If sPguid <> "" And Not bSelected Then
            sPguid = common.utils.getLastPCd
            common.utils.setLastPCd(sPguid)
        End If


    End Sub

    ''' <summary>
    ''' Checks every user against every product member; a row is emitted only where the ids match
    ''' and the member's second field is "Y" in any case. Returns Nothing when no row is emitted.
    ''' </summary>
    Function GetMemberList()

        Dim value, item, psnlist, uname As Object
        Dim ip As Object
        Dim retstr, uguid As Object
        psnlist = common.utils.getPMemList(sPguid) '项目成员列表
        uname = common.utils.getUserList '所有用户列表
        ip = 0
        For Each value In uname
            uguid = value(0)
            For Each item In psnlist
                If item(0) = uguid Then
                    If UCase(item(1)) = "Y" Then
                        ip = ip + 1
                        ' ip counts emitted rows, so rows 2, 4, 6 get class td1 while rows 1, 3, 5
                        ' do not.
                        If ip Mod 2 = 0 Then
                            retstr = retstr & "<tr class=td1>" & vbCrLf
                        Else
                            retstr = retstr & "<tr>" & vbCrLf
                        End If
                        ' The link text is value(2) followed by value(1) in parentheses, both
                        ' HTML-encoded.
                        retstr = retstr & "<td><a href=""javascript:openwin('myworks.aspx?" & common.utils.getLastPCdUrl() & "&t=1&uguid=" & common.utils.HtmlEncode(uguid) & "','','800','600');"" >" & common.utils.HtmlEncode(value(2)) & "(" & common.utils.HtmlEncode(value(1)) & ")</a></td>" & vbCrLf

                        retstr = retstr & "<td align=center><a href=""javascript:openwin('mytasks.aspx?" & common.utils.getLastPCdUrl() & "&t=1&flag=f&uguid=" & common.utils.HtmlEncode(uguid) & "','','800','600');"" >" & common.utils.getRes("mytask_res", "ptLinkViewTask") & "</a></td>"
                        retstr = retstr & "<td align=center><a href=""javascript:openwin('myworks.aspx?" & common.utils.getLastPCdUrl() & "&t=1&uguid=" & common.utils.HtmlEncode(uguid) & "','','800','600');"" >" & common.utils.getRes("mytask_res", "ptLinkViewWork") & "</a></td>"
                        retstr = retstr & "</tr>"
                    End If

                End If
            Next
        Next
        GetMemberList = retstr


    End Function
End Class
