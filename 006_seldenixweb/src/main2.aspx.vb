''' <summary>
''' Chooses the three menu levels m1, m2 and m3 for the main page and joins them into the query
''' fragment m. Page_Load writes the header, checks the login and optionally records a last product
''' code before calling setM1M2M3, so m is built from the chosen values. When a target page "u" is
''' given, its file name is matched against the visible menu entries, and the entry's level decides
''' which parents and defaults fill the other two levels. Without "u", each level comes from the
''' query or defaults to the first child of the level above.
''' </summary>
Public Class main2
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' u holds the requested target page, and m holds the combined menu query string.
    ''' </summary>
    Protected m1, m2, m3, u, m, i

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
        'Page Begin Here
        common.utils.WriteAspHeader()

        ' 检查权限
        common.utils.LoginCheck()

        ' 重设当前产品/品类
        If Request.QueryString("lastpcd") & "" <> "" Then
            common.utils.setLastPCd(Request.QueryString("lastpcd") & "")
        End If

        '重设菜单选择
        setM1M2M3()
        ' For example, m1=A, m2=B and m3=C give "m1=A&m2=B&m3=C".
        m = "m1=" & m1 & "&m2=" & m2 & "&m3=" & m3
    End Sub

    '重设菜单选择
    Public Function setM1M2M3()
        ' Here m is a local loop variable that hides the page field m, which Page_Load sets later.
        Dim m, sPage
        u = Request.QueryString("u")
        If u <> "" Then
            ' 载入特定模块
            sPage = UCase(findAspFileName(u))
            For Each m In common.utils.getMenuTree("")
                If m IsNot Nothing Then
                    ' Only entries with both index 2 and index 6 set to "Y" can be matched.
                    If ((UCase(m(2) & "") = "Y") And (UCase(m(6) & "") = "Y")) Then
                        If sPage = UCase(findAspFileName(m(11))) Then
                            ' Index 0 is the menu level. For a level 1 entry, the entry itself
                            ' becomes m1 and its defaults fill the lower levels. For level 2, its
                            ' parent in index 1 becomes m1. For level 3, index 1 becomes m2 and
                            ' that item's menuparent becomes m1. Any other level uses all
                            ' defaults. Exit Function skips the fallback lines below.
                            If m(0) & "" = "1" Then
                                m1 = m(3) : m2 = common.utils.GetDefaultMenu(m1) : m3 = common.utils.GetDefaultMenu(m2)
                                Exit Function
                            ElseIf m(0) & "" = "2" Then
                                m1 = m(1) : m2 = m(3) : m3 = common.utils.GetDefaultMenu(m2)
                                Exit Function
                            ElseIf m(0) & "" = "3" Then
                                m1 = common.utils.getMenuValue("", m(1), "menuparent") : m2 = m(1) : m3 = m(3)
                                Exit Function
                            Else
                                m1 = common.utils.GetDefaultMenu("") : m2 = common.utils.GetDefaultMenu(m1) : m3 = common.utils.GetDefaultMenu(m2)
                                Exit Function
                            End If
                        End If
                    End If
                End If
            Next
        Else
            ' 初次登录时指定第一个菜单项
            m1 = Request.QueryString("m1")
            If m1 = "" Then m1 = common.utils.GetDefaultMenu("")
            m2 = Request.QueryString("m2")
            If m2 = "" Then m2 = common.utils.GetDefaultMenu(m1)
            m3 = Request.QueryString("m3")
            If m3 = "" Then m3 = common.utils.GetDefaultMenu(m2)
        End If

        ' Reached when no entry matched "u", or after the query branch. Empty levels are filled
        ' top-down, each from the level above.
        If m1 = "" Then m1 = common.utils.GetDefaultMenu("")
        If m2 = "" Then m2 = common.utils.GetDefaultMenu(m1)
        If m3 = "" Then m3 = common.utils.GetDefaultMenu(m2)

    End Function

    '找出远程aspx的文件名
    Public Function findAspFileName(ByVal url)
        ' Drops the query, then repeatedly cuts through the first slash until none remain. For
        ' example, "app/sub/x.aspx?id=1" becomes "sub/x.aspx", then "x.aspx". An empty url gives
        ' "".
        Dim s : s = ""
        Dim tmpFileName : tmpFileName = url
        If InStr(tmpFileName, "?") > 0 Then tmpFileName = Left(tmpFileName, InStr(tmpFileName, "?") - 1)
        Do While InStr(tmpFileName, "/") > 0
            tmpFileName = Right(tmpFileName, Len(tmpFileName) - InStr(tmpFileName, "/"))
        Loop
        s = tmpFileName
        findAspFileName = s
    End Function

End Class
