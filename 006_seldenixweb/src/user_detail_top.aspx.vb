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
''' Renders the tab bar above a user's detail view and looks up that user's summary fields.
''' Page_Load reads the user guid and tab index m, fills arrTempMenu with seven entries, picks
''' defUrl for the selected tab, and reads the work number, code, name and department from sys_user.
''' Each entry holds an index, a localized caption and a target URL prefix. DspMenu reads
''' arrTempMenu, so it only works after Page_Load has run. It emits one tab per entry, each linking
''' into the fdown frame with the guid appended, then previous, next and close links that call
''' functions on the parent window.
''' </summary>
Public Class user_detail_top
    Inherits System.Web.UI.Page

    Protected defM, defUrl, m_sUguid, sUguid, strSql, objRst
    Protected sWorkid, sUsercd, sUsername, sDepart
    ''' <summary>
    ''' Seven slots, 0 to 6. Each holds {index string, caption, URL prefix}, and every prefix ends
    ''' in ? or &amp; so that DspMenu can append one query parameter directly.
    ''' </summary>
    Protected arrTempMenu(6)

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

        utils.WriteAspHeader()
        utils.LoginCheck()
        sUguid = Request.QueryString("uguid")
        m_sUguid = Request.QueryString("m")
        defM = Request.QueryString("m")
        ' A missing or empty m selects the first tab.
        If defM = "" Then defM = 0
        arrTempMenu(0) = New Object() {"0", UTILS.getRes("plan_res", "ptDETAIL"), "user_edit.aspx?acttype=view&act=view&"}
        arrTempMenu(1) = New Object() {"1", utils.getRes("sysconfig_res", "strpermtitle"), "user_permission.aspx?"}
        arrTempMenu(2) = New Object() {"2", utils.getRes("sysconfig_res", "strproj_list"), "uproj_list.aspx?"}
        arrTempMenu(3) = New Object() {"3", utils.getRes("sysconfig_res", "ptOwnPlan"), "../pprm/progressbar.aspx?taskstate=NP&"}
        arrTempMenu(4) = New Object() {"4", utils.getRes("menu_res", "overload"), "../pprm/prm_task_overload.aspx?"}
        arrTempMenu(5) = New Object() {"5", utils.getRes("menu_res", "drpt_search"), "../pdaily/drpt_search.aspx?"}
        arrTempMenu(6) = New Object() {"6", utils.getRes("menu_res", "drpt_monthrpt"), "../pdaily/drpt_monthrpt.aspx?"}
        ' defM indexes the array, so m must be 0 to 6. For example, m=2 gives defUrl
        ' "uproj_list.aspx?".
        defUrl = arrTempMenu(defM)(2)
        strSql = "select worknumber,ucd,uname,department from sys_user where gguid=" & utils.SqlEncodeUnicode(sUguid & "")
        ' A non-zero return means the query failed: the page writes the localized database error
        ' and ends the response.
        If db.OpenDbRst(utils.dsn, strSql, objRst, True) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If
        ' With no matching user, all four display fields stay blank instead of holding Nothing.
        If objRst.EOF Or objRst.BOF Then
            sWorkid = ""
            sUsercd = ""
            sUsername = ""
            sDepart = ""
        End If
        ' Only the first row is read, since gguid is expected to identify one user.
        If Not objRst.eof Then
            sWorkid = objRst("worknumber").value.ToString
            sUsercd = objRst("ucd").value.ToString
            sUsername = objRst("uname").value.ToString
            sDepart = objRst("department").value.ToString
        End If
    End Sub

    Function DspMenu()
        Dim i
        Dim strMenuDetl
        
        strMenuDetl = "<table border=""0"" cellspacing=""0"" cellpadding=""0"" height=20 align=center width=""98%"">" & vbCrLf
        strMenuDetl = strMenuDetl & "<tr>" & vbCrLf
        ' The bounds are fixed at 0 to 6 and must match the slots filled in arrTempMenu.
        For i = 0 To 6
            strMenuDetl = strMenuDetl & "<td width=12>"
            strMenuDetl = strMenuDetl & "<img width=12 id=left" & i & " src='../images/tabblueleft.gif'></td>" & vbCrLf

            strMenuDetl = strMenuDetl & "<td id=td" & i & " background='../images/tabbluecenter.gif' align=center valign=bottom nowrap>"

            strMenuDetl = strMenuDetl & "<A href='" & arrTempMenu(i)(2)
            ' The daily-report pages take the guid under other parameter names: tab 5 gets
            ' txtuguid=, tab 6 gets seluguid=, and the rest get uguid=. For example, tab 1 links
            ' to user_permission.aspx?uguid=<encoded guid>.
            If i = 5 Then
                strMenuDetl = strMenuDetl & "txtuguid=" & HttpUtility.UrlEncode(sUguid & "")
            ElseIf i = 6 Then
                strMenuDetl = strMenuDetl & "seluguid=" & HttpUtility.UrlEncode(sUguid & "")
            Else
                strMenuDetl = strMenuDetl & "uguid=" & HttpUtility.UrlEncode(sUguid & "")
            End If
            ' SetStyle receives the tab index and the URL prefix without the guid. Its return
            ' value decides whether the browser follows the link. The left, td, font and right ids
            ' carrying the index give the script a handle on each tab's parts.
            strMenuDetl = strMenuDetl & "' target=fdown onclick=""return SetStyle('" & i & "','" & arrTempMenu(i)(2) & "');"" id=font" & i & ">" & vbCrLf

            strMenuDetl = strMenuDetl & arrTempMenu(i)(1) & "</a>" & vbCrLf
            strMenuDetl = strMenuDetl & "</td>" & vbCrLf

            strMenuDetl = strMenuDetl & "<td width=12>"
            strMenuDetl = strMenuDetl & "<img width=12 id=right" & i & " src='../images/tabblueright.gif'>"
            strMenuDetl = strMenuDetl & "</td>" & vbCrLf
        Next

        ' This filler cell takes the remaining width, so the tabs stay left and the navigation
        ' links stay right.
        strMenuDetl = strMenuDetl & "<td width='100%' background='../images/tabback.gif'>&nbsp;</td>"
        strMenuDetl = strMenuDetl & "<td align=right width=18 background='../images/tabback.gif'>" & vbCrLf
        strMenuDetl = strMenuDetl & "<span style='width:18px'><A id=bprev name=bprev href='javascript:{parent.recGotoPrev();}' title='" & utils.getRes("pub_res", "gsRecGotoPrev ") & "'>" & _
                      "<font color=red><==</font></A></span>" & vbCrLf
        strMenuDetl = strMenuDetl & "</td>" & vbCrLf

        strMenuDetl = strMenuDetl & "<td align=right width=18 background='../images/tabback.gif'>" & vbCrLf
        strMenuDetl = strMenuDetl & "<span style='width:18px'><A id=bnext name=bnext href='javascript:{parent.recGotoNext();}' title='" & utils.getRes("pub_res", "gsRecGotoNext") & "'>" & _
                      "<font color=red>==></font></A></span>" & vbCrLf
        strMenuDetl = strMenuDetl & "</td>" & vbCrLf

        strMenuDetl = strMenuDetl & "<td align=right width=45 nowrap background='../images/tabback.gif'>"
        ' The empty href plus return false keeps the click from navigating, so only parent.closeMe
        ' runs.
        strMenuDetl = strMenuDetl & "<a" & " href='' onclick='parent.closeMe();return false;' title='" & utils.getRes("pub_res", "gsCloseWindowTitle") & "'>" & utils.getRes("pub_res", "gsCloseWindowCaption") & "</a></td></tr>"
        strMenuDetl = strMenuDetl & "</table>"

        Return strMenuDetl
    End Function

End Class
