Imports System.Web
Imports System.Configuration

Public Class login
    Inherits System.Web.UI.Page

    Protected Action, sUrl
    Protected sMsg As String
    Protected objLogin, bRetVal, aUserInfo
    Protected sIPAddr As String
    Protected ucd, pwd, sguid As String

    Protected i As Integer
    Protected bUserError As Boolean
    Protected arrErrorMsg(5, 2) As Array

    Protected bReload As Boolean

    Protected login_lib As seldenix.business.login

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

    ''' <summary>
    ''' Runs on every request, login or logout. The registration info is loaded only on the first,
    ''' non-postback request. The action is then taken from the "action" query value, and
    ''' resetRegInfo runs at the end whenever the request gets that far.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here

        If Not Page.IsPostBack Then
            'Initialize global variables
            common.utils.LoadRegInfo()
        End If

        ' Creates the business login object before either branch calls checkUser or checkOnline.
        If IsNothing(login_lib) Then
            login_lib = New seldenix.business.login
        End If

        ' Appending an empty string turns a missing "u" parameter from Nothing into "", so the
        ' later comparisons and InStr calls work on a string.
        Action = common.utils.DealNull(HttpContext.Current.Request.QueryString("action"))
        sUrl = HttpContext.Current.Request.QueryString("u") & ""

        ' A return page that is one of the frame or menu pages is dropped. For example,
        ' u=main.aspx would otherwise redirect to main.aspx?u=main.aspx, so the user goes to plain
        ' main.aspx instead.
        If InStr(sUrl, "prm_topframe.aspx") > 0 Or InStr(sUrl, "main.aspx") > 0 _
        Or InStr(sUrl, "prm_menu.aspx") > 0 Or InStr(sUrl, "prm_pullpush.aspx") > 0 Then
            sUrl = ""
        End If

        If Action = "login" Then
            '登录时检查
            If HttpContext.Current.Request.QueryString("bReload") <> "Y" Then
                bReload = False

                ' A posted "blang" field marks a language switch, not a sign-in. The chosen
                ' language is stored in the USERLANG cookie, the session and a glang cookie kept
                ' for 30 days. bReload is then set so the credential check below is skipped.
                If HttpContext.Current.Request.Form("blang") & "" <> "" Then
                    HttpContext.Current.Response.Cookies("USERLANG")("lang") = HttpContext.Current.Request.Form("sellang") & ""
                    common.utils.setSessionInfo("USERLANG", "lang", HttpContext.Current.Request.Form("sellang"))

                    HttpContext.Current.Response.Cookies("glang").Value = HttpContext.Current.Request.Form("sellang") & ""
                    HttpContext.Current.Response.Cookies("glang").Expires = Now.AddDays(30)

                    bReload = True
                End If

                If Not bReload Then
                    ' 检查用户名密码,限制登录IP,记录前台登录菜单
                    ucd = HttpContext.Current.Request.Form("usercode")
                    pwd = HttpContext.Current.Request.Form("userpwd")

                    ' An empty message means the user code and password were accepted. Any other
                    ' text is kept in sMsg, and getLoadScript later shows it in the browser.
                    sMsg = login_lib.checkUser(ucd, pwd, sguid)
                    If sMsg = "" Then
                        ' 重设所有无效登录用户
                        common.utils.resetOnlineList()

                        ' 检查是否已在线,限制多人同时登录
                        sMsg = login_lib.checkOnline()
                        ' A message from checkOnline is not treated as a user error. With
                        ' bUserError False, getLoadScript shows a confirm box that opens the
                        ' register help page instead of an alert.
                        If sMsg = "" Then
                            ' 设置login cookie
                            HttpContext.Current.Response.Cookies("USERLOGIN")("guid") = sguid
                            common.utils.setSessionInfo("USERLOGIN", "guid", sguid)
                            HttpContext.Current.Response.Cookies("USERLOGIN")("logtime") = Now
                            common.utils.setSessionInfo("USERLOGIN", "logtime", Now)

                            ' 设置会话超时时间
                            If IsNumeric(common.utils.getConfigInfo("sys_sessiontimeout")) Then
                                HttpContext.Current.Session.Timeout = common.utils.getConfigInfo("sys_sessiontimeout")
                            End If
                            ' 记录登录日志
                            common.utils.WriteLog2("LOGIN", common.utils.getRes("login_res", "msLOGTP_LOGIN"), 2, sguid)

                            ' The return page is URL-encoded so its own query survives inside "u".
                            ' For example, order.aspx?id=5 becomes
                            ' main.aspx?u=order.aspx%3fid%3d5. Response.Redirect ends the response
                            ' here.
                            If sUrl <> "" Then
                                HttpContext.Current.Response.Redirect("main.aspx?u=" & Server.UrlEncode(sUrl))
                            Else
                                HttpContext.Current.Response.Redirect("main.aspx")
                            End If
                        Else
                            bUserError = False
                        End If
                    Else
                        ' Wrong credentials get an alert in getLoadScript, and focus returns to
                        ' the usercode field.
                        bUserError = True
                    End If
                End If
            End If

        ElseIf Action = "logout" Then
            ' Logout acts only when the session still holds a login guid. It writes the log entry
            ' first, then blanks the guid in both the cookie and the session before abandoning the
            ' session.
            If common.utils.getSessionInfo("USERLOGIN", "guid") <> "" Then
                common.utils.WriteLog2("LOGOUT", common.utils.getRes("login_res", "msLOGTP_LOGOUT"), 2, common.utils.getLoginInfo("guid"))

                '重设login cookie
                HttpContext.Current.Response.Cookies("USERLOGIN")("guid") = ""
                common.utils.setSessionInfo("USERLOGIN", "guid", "")
                HttpContext.Current.Session.Abandon()
            End If
        End If

        common.utils.resetRegInfo()
    End Sub
    ''' <summary>
    ''' True when the configured dbversion equals the WebVersion app setting. A missing app setting
    ''' compares as "".
    ''' </summary>
    Public Function CheckVersion() As Boolean
        Return common.utils.getConfigInfo("dbversion") = ConfigurationSettings.AppSettings("WebVersion") & ""
    End Function

    ''' <summary>
    ''' Writes bare JavaScript statements into the response and returns nothing. There are three
    ''' outcomes: an alert plus focus for a credential error, a confirm that opens the register help
    ''' in the user's language, or just focus when there is no message.
    ''' </summary>
    Public Function getLoadScript()
        If sMsg <> "" Then
            If bUserError Then
                HttpContext.Current.Response.Write("alert('" & sMsg & "');")
                HttpContext.Current.Response.Write("document.forms[0].usercode.focus();")
            Else
                HttpContext.Current.Response.Write("if(window.confirm('" & sMsg & "')) {")
                HttpContext.Current.Response.Write("openwin640('help_" & common.utils.gLangCode() & "/register.htm', '');}")
            End If
        Else
            HttpContext.Current.Response.Write("document.forms[0].usercode.focus();")
        End If
    End Function

    ''' <summary>
    ''' Writes one table row per menu entry whose index 1 equals sMenuCD and index 2 is "Y", and
    ''' returns "". In each entry, index 5 and index 4 are resource keys for the tooltip and the
    ''' caption. Index 10 is an optional icon file, index 11 is the link, and index 9 set to "Y"
    ''' opens that link in a new window.
    ''' </summary>
    Public Function ShowShortCutMenu(ByVal sMenuCD)
        Dim i, sMenuItem, sMenu

        sMenuItem = common.utils.getMenuTree("")
        ShowShortCutMenu = ""

        'Search short cut key and show it, A - Z functon
        If IsArray(sMenuItem) Then
            For i = LBound(sMenuItem) To UBound(sMenuItem)
                sMenu = sMenuItem(i)
                ' Entries that are not arrays are skipped, so gaps in the menu tree do not raise
                ' errors.
                If IsArray(sMenu) Then
                    If (sMenu(1) = sMenuCD) And (sMenu(2) = "Y") Then
                        Response.Write("<tr height=25><td class=td1 valign=middle title=" & common.utils.getRes("menu_res", sMenu(5)) & ">")
                        If sMenu(10) <> "" Then
                            Response.Write("<img src=images/" & sMenu(10) & " height=16 width=16>&nbsp;")
                        End If
                        If sMenu(9) = "Y" Then
                            Response.Write("<a href=" & sMenu(11) & " target=_blank>")
                        Else
                            Response.Write("<a href=" & sMenu(11) & ">")
                        End If
                        Response.Write(common.utils.getRes("menu_res", sMenu(4)) & "</a>")
                        Response.Write("</td></tr>" + vbNewLine)
                    End If
                End If
            Next
        End If

    End Function

End Class
