' On each load the page writes a header and runs the login check, and on a POST it saves the
' posted personal settings into the current user's sys_user row and sets a confirmation message.
' getPersonalCfgHtmlOptions builds the option list for one setting, marks the user's stored value
' as selected, and shows the system default in the first caption. sHomepage is read from the query
' string, but the value that gets saved comes from the posted form.
Imports seldenix.common
Imports seldenix.common.utils
Public Class personal_config
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置初始化页的用户代码
        InitializeComponent()
    End Sub

#End Region
    Private strSql
    Private objRst
    Protected strmsg
    Private ccd
    Private cname
    Private mmail
    Private email
    Private logo
    Private taglogo
    Private scompanylogo
    Private strtemp
    Private sImgName
    Private sImgPath
    Protected sHomepage
    Private mscode, msvalue, msname, msdesc
    Public sMailsiteurl
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        WriteAspHeader()
        LoginCheck()
        sHomepage = Request.querystring("lsthomepage")

        ' SaveConfigs changes nothing on a GET, so a plain visit only displays the page.
        SaveConfigs()

    End Sub
    ''' <summary>
    ''' The parameters bind by position to the ? placeholders, so the append order must match the
    ''' SQL, with the user guid last for the WHERE clause. The sMailsiteurl and sHomepage arguments
    ''' shadow the class fields of the same names.
    ''' </summary>
    Public Function SetConfigValue(ByVal lpagereccount, ByVal ltemplate, ByVal smsgshowform, ByVal smsgautomail, ByVal spersonproppopup, ByVal sdrptdate, ByVal sdeflang, ByVal sMailsiteurl, ByVal sHomepage)
        '1。设定当前配置
        Dim strSql = "update sys_user set pagereccount=?, template=?, msgshowform=?, msgautomail=?, proppopup=?, drptdate=?, deflang=?, mailsiteurl=?, home_files=? where gguid=?"
        '--创建命令对象
        Dim objCmd
        objCmd = CreateObject("ADODB.COMMAND")
        objCmd.CommandText = strSql
        ' In ADO, type 3 is adInteger and 200 is adVarChar, and direction 1 is input. The three
        ' flag fields have size 1, so they hold single-character values.
        objCmd.Parameters.Append(objCmd.CreateParameter(, 3, 1, 4, lpagereccount))
        objCmd.Parameters.Append(objCmd.CreateParameter(, 3, 1, 4, ltemplate))
        objCmd.Parameters.Append(objCmd.CreateParameter(, 200, 1, 1, smsgshowform))
        objCmd.Parameters.Append(objCmd.CreateParameter(, 200, 1, 1, smsgautomail))
        objCmd.Parameters.Append(objCmd.CreateParameter(, 200, 1, 1, spersonproppopup))
        ' The date format, language, mail site URL and home page values are each sized at 50
        ' characters.
        objCmd.Parameters.Append(objCmd.CreateParameter(, getadVarWChar(), 1, 50, sdrptdate))
        objCmd.Parameters.Append(objCmd.CreateParameter(, getadVarWChar(), 1, 50, sdeflang))
        objCmd.Parameters.Append(objCmd.CreateParameter(, getadVarWChar(), 1, 50, sMailsiteurl))
        objCmd.Parameters.Append(objCmd.CreateParameter(, getadVarWChar(), 1, 50, sHomepage))
        objCmd.Parameters.Append(objCmd.CreateParameter(, 200, 1, 50, getLoginInfo("guid")))
        objCmd.ActiveConnection = db.ConnectDb("")
        objCmd.Execute()

        '--更新客户信息
        resetUserInfo(getLoginInfo("guid"))
    End Function
    Public Function SaveConfigs()
        If request.servervariables("REQUEST_METHOD") = "POST" then
            ' The template is always passed as "1", so no posted template value is stored. The
            ' mail site URL field name has no "lst" prefix.
            SetConfigValue(request.form("lstpagereccount"), "1", request.form("lstmsgshowform"), _
            request.form("lstmsgautomail"), request.form("lstpersonproppopup"), request.form("lstdrptdate"), _
            request.form("lstdeflang"), request.form("mailsiteurl"), request.form("lsthomepage"))
            strmsg = getRes("personal_res", "msPERSONAL_CFG_MSGOK")

        End If
    End Function
    ''' <summary>
    ''' scode is matched case-insensitively. Each case gets the system setting via getConfigInfo2,
    ''' the user's stored value, and parallel value and caption arrays.
    ''' </summary>
    Public Function getPersonalCfgHtmlOptions(ByVal scode)
        Dim objPrescomm As New business.prescomm
        Dim sguid = getLoginInfo("guid")
        Dim srptstr, saValue, saCaption, s
        Select Case Ucase(scode)
            Case Ucase("sys_pagereccount")
                srptstr = getConfigInfo2("sys_pagereccount")
                ' Appending "" turns a missing stored value into an empty string before it is
                ' compared for selection.
                s = getUserValue2(sguid, "pagereccount") & ""
                saValue = objPrescomm.msCFG_SYS_PAGERECCOUNT_VALLIST
                saCaption = objPrescomm.msCFG_SYS_PAGERECCOUNT_CAPLIST
            Case Ucase("sys_template")
                srptstr = getConfigInfo2("sys_template")
                s = getUserValue2(sguid, "template") & ""
                saValue = objPrescomm.msCFG_SYS_TEMPLATE_VALLIST
                saCaption = objPrescomm.msCFG_SYS_TEMPLATE_CAPLIST
            Case Ucase("msg_showform")
                srptstr = getConfigInfo2("msg_showform")
                s = getUserValue2(sguid, "msgshowform") & ""
                saValue = objPrescomm.msCFG_YESNO2_VALLIST
                saCaption = objPrescomm.msCFG_MSG_SHOWFORM_CAPLIST
            Case Ucase("msg_automail")
                srptstr = getConfigInfo2("msg_automail")
                s = getUserValue2(sguid, "msgautomail") & ""
                saValue = objPrescomm.msCFG_YESNO2_VALLIST
                saCaption = objPrescomm.msCFG_MSG_AUTOMAIL_CAPLIST
            Case Ucase("person_proppopup")
                srptstr = getConfigInfo2("person_proppopup")
                s = getUserValue2(sguid, "proppopup") & ""
                saValue = objPrescomm.msCFG_YESNO2_VALLIST
                ' The first caption slot is left empty because it is overwritten with the
                ' bracketed default below.
                saCaption = New Object() {"", getRes("sysconfig_res", "msCFG_PERSON_PROPPOPUP_CAPLIST1"), _
                getRes("sysconfig_res", "msCFG_PERSON_PROPPOPUP_CAPLIST2")}
            Case Ucase("person_drptdate")
                srptstr = getConfigInfo2("person_drptdate")
                s = getUserValue2(sguid, "drptdate") & ""
                saValue = objPrescomm.msCFG_SYS_DRPTDATE_VALLIST
                saCaption = objPrescomm.msCFG_SYS_DRPTDATE_CAPLIST
        End Select
        ' Caption slot 0 is replaced with getCaptionInArray's result for the system setting,
        ' wrapped in brackets. A result of X shows as "[X]".
        saCaption(0) = "[" & getCaptionInArray(saValue, saCaption, srptstr) & "]"
        ' s picks which option is rendered as selected.
        getPersonalCfgHtmlOptions = arrayToHtmlOptions(saValue, saCaption, s)
    End Function
End Class
