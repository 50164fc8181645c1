Imports Microsoft.VisualBasic
Imports seldenix.common
Imports seldenix.license
Imports seldenix.business
Imports System.Web
Imports System.Web.HttpApplication
Imports System.Web.HttpRequest
Imports System.Web.HttpResponse
Imports System.Web.HttpServerUtility
Imports System.Web.HttpApplicationState
Imports System.Web.HttpSessionState
Imports System.Web.mail

    
''' <summary>
''' Views, adds, edits, deletes and saves a sys_user record through the form engine held in
''' oUser.Editor. Page_Load checks login and access and applies the licensed user cap for ADD. It
''' then initializes the editor and loads values from the database row or the session, skipping
''' loading on SUBMIT, and applies defaults. A DELETE request, or a request with submit=Y, is
''' handled next. Saving is an optional insert followed by one update, both bound to the same gguid
''' parameter. Failures are left in sMsg or msLicenseError, while success redirects.
''' </summary>
Public Class user_edit
    Inherits System.Web.UI.Page

    Protected sMsg, msLicenseError
    Protected gUguid
    Protected sActionType, sAction, sUguid, fbDeletePhoto, fsuguid, fsPhoto
    Protected sPhotoGuid, sDeletePhoto, strSql, objRst
    Protected bSubmit, bAutoExtendBugrcd, sLockFlag, bDeleteFlag, sNoRecordMsg, strDelete
    
    Protected oUser As New seldenix.business.UserPage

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
        'Put user code to initialize the page here
        utils.WriteAspHeader()
        utils.LoginCheck()
        gUguid = utils.getLoginInfo("gguid")
        sActionType = UCase(Request.QueryString("acttype") & "")
        sAction = UCase(Request.QueryString("act") & "")
        sUguid = Request.QueryString("uguid") & ""
        ' Every request except an UPDATE of the logged-in user's own record, compared
        ' case-insensitively, goes through NoPermEnd with the sys_ubrow key.
        If sAction <> "UPDATE" Or LCase(sUguid) <> LCase(gUguid & "") Then
            utils.NoPermEnd("", "sys_ubrow")
        End If
        If sAction = "ADD" Then
            ' This counts valid users other than admin. With MaxUser 20 and 20 such users, the
            ' count reaches the cap and the message is set. A MaxUser of "0" skips the check.
            strSql = "select count(*) from sys_user where isvalid='Y' and ucd<>" & utils.SqlEncodeUnicode("admin") & ""
            If utils.getRegInfo("MaxUser") & "" <> "0" Then
                If db.getSQLCount2(utils.dsn, strSql) >= CLng(utils.getRegInfo("MaxUser")) Then
                    msLicenseError = utils.getRes("sysconfig_res", "msg_userfull")
                End If
            End If
        End If
        ' The editor must be initialized before WELoadAction and any of the data loads below use
        ' it.
        oUser.user_edit_init("", "frmbgadd", "../")


        oUser.Editor.WELoadAction(sActionType, sAction)

        If sActionType = "SUBMIT" Then
            oUser.Editor.WESetAddModel(True)
        End If

        If sActionType <> "SUBMIT" Then
            ' An existing record is loaded from its row, including the photo guid that DeleteData
            ' needs, while ADD starts from values held in the session.
            If sAction <> "ADD" Then
                strSql = "select * from sys_user where gguid=" & utils.SqlEncodeUnicode(sUguid)
                If db.OpenDbRst(utils.dsn, strSql, objRst, False) <> 0 Then
                    Response.Write("DataBase Error!")
                    Response.End()
                End If
                If Not objRst.eof Then
                    oUser.Editor.WELoadDataFromRst(objRst)
                    sPhotoGuid = objRst("uphotolink").value.ToString
                Else
                    sNoRecordMsg = utils.getRes("pub_res", "gsMSG_ComNoRecord")
                End If
                objRst.close()
                objRst = Nothing
            Else
                oUser.Editor.WELoadDataFromSession()
            End If
        End If
        ' Defaults are applied after loading, so they only fill what the row or the session left
        ' unset.
        oUser.Editor.WELoadDefaultValue()

        ' This applies only when the loaded code, lowercased, is admin, and it treats the ucd and
        ' isvalid controls the same way.
        If LCase(oUser.Editor.WEGetControlValue("ucd", 12)) = "admin" Then
            oUser.Editor.WESetControlValue("ucd", 10, False)
            oUser.Editor.WESetControlValue("isvalid", 10, False)
        End If

        If sAction = "DELETE" Then
            sMsg = oUser.DeleteData(sUguid, sPhotoGuid)
            ' An empty message means the delete succeeded. Otherwise sMsg keeps the reason and the
            ' page is rendered again.
            If sMsg = "" Then Response.Redirect("user_list.aspx")
        ElseIf UCase(Request.QueryString("submit") & "") = "Y" Then
            ' The posted form values must be parsed into the editor before the duplicate check
            ' reads ucd and ntaccount.
            oUser.Editor.WEParseData()
            Dim conn = db.ConnectDb("")
            With oUser.Editor
                ' A non-zero result from CheckUserData blocks the save and reports the
                ' HTML-encoded code as already in use.
                If oUser.CheckUserData(conn, sUguid, .WEGetControlValue("ucd", 12), .WEGetControlValue("ntaccount", 12)) <> 0 Then
                    sMsg = utils.SFormat(utils.getRes("sysconfig_res", "msUcdrepeat"), New Object() {Server.HtmlEncode(.WEGetControlValue("ucd", 12))})
                ElseIf msLicenseError & "" = "" Then
                    ' A new user's row first, then the fields of the action's list through the form engine.
                    Dim oCmd = Interaction.CreateObject("ADODB.Command")
                    oCmd.ActiveConnection = conn
                    ' This is the single bound parameter: adVarChar (200), input (1), size 50. A
                    ' new record gets a fresh guid here, and both statements below reuse it.
                    oCmd.Parameters.Append(oCmd.CreateParameter(, 200, 1, 50, utils.IIF(sUguid = "", utils.GetGGUID(), sUguid)))
                    If sUguid = "" Then
                        ' The insert creates the row with fixed starting values, so the following
                        ' update can target it by gguid.
                        oCmd.CommandText = "insert into sys_user(gguid,template,hitcount,landcounts,iscustomer,btime,mtime) values(?,1,0,0,'N',getDate(),getDate())"
                        oCmd.Execute()
                    End If
                    ' Only one parameter is bound, so the SQL text from WEBuildUpdateSQL must
                    ' supply its values without extra ? placeholders.
                    oCmd.CommandText = "update sys_user set " & .WEBuildUpdateSQL() & " where gguid=?"
                    oCmd.Execute()
                    utils.resetUserInfo(sUguid)
                    utils.WriteLog2("USERMANAGE", utils.getRes("sysconfig_res", utils.IIF(sUguid = "", "straddtitle", "strmodifytitle")), 3, sUguid)
                    ' A new user returns to the list. An existing one reopens this page in MODIFY
                    ' mode after an UPDATE, or in view mode otherwise.
                    Response.Redirect(utils.IIF(sUguid = "", "user_list.aspx", "user_edit.aspx?acttype=" & utils.IIF(sAction = "UPDATE", "MODIFY&act=UPDATE", "view&act=view") & "&uguid=" & Server.UrlEncode(sUguid)))
                End If
            End With
        End If
    End Sub

End Class
