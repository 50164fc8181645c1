' Code-behind for the top frame page: it resolves three menu levels from the query string, filling
' any empty level from a default derived from its parent, then renders a row of top-menu tabs and
' a project option list into protected fields that the page markup reads. Page_Load sets the state
' in order, and GetMenu both returns the tab HTML and sets bProject as a side effect.
' WriteProjectSelect separately emits a hidden post form plus a script function that copies a
' chosen project value into it and submits.
Imports seldenix.common.utils
Partial Public Class prm_topframe
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Option HTML built in Page_Load; getUProjectListOptions returns it unchanged.
    ''' </summary>
    Protected strUProjList
    Protected bProject
    ''' <summary>
    ''' Menu codes for levels one to three, taken from the query string or filled by GetDefaultMenu
    ''' in Page_Load.
    ''' </summary>
    Protected m1
    Protected m2
    Protected m3
    ''' <summary>
    ''' Query string carrying all three menu codes and the incoming u value, each URL-encoded.
    ''' </summary>
    Protected m
    Protected bIfOnload
    Protected gUguid
    Protected gPguid
	''' <summary>
	''' Tab-row HTML produced by GetMenu for the level-one code.
	''' </summary>
	Protected strMenu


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
    ''' Order matters: m1 must be settled before m2's default is looked up, and gUguid and gPguid
    ''' must be set before the project options are built.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m1 = Request.QueryString("m1")
		m2 = Request.QueryString("m2")
        m3 = Request.QueryString("m3")
        ' The defaults cascade, so with no query values m1 comes from GetDefaultMenu(""), m2 from
        ' that m1, and m3 from that m2.
        If m1 = "" Then
            m1 = GetDefaultMenu("")
        End If
        If m2 = "" Then
            m2 = GetDefaultMenu(m1)
        End If
        If m3 = "" Then
            m3 = GetDefaultMenu(m2)
        End If
        ' Passed to getUProjListHtmlOptions below.
        bIfOnload = True
        m = "m1=" & EncodeQueryValue(m1) & "&m2=" & EncodeQueryValue(m2) & "&m3=" & EncodeQueryValue(m3) & "&u=" & EncodeQueryValue(Request.QueryString("u"))
        ' Reset here so GetMenu can overwrite it only when a tab matches m1.
        bProject = False
        gUguid = getLoginInfo("guid")
        gPguid = getLastPCd()
        strUProjList = getUProjListHtmlOptions(gUguid, gPguid, "", True, bIfOnload)
        strMenu = GetMenu(m1)
    End Sub

    '获取顶部菜单
    Function GetMenu(ByVal sMenucdSelected)
        Dim strMenuList
        Dim arrSubMenus
        Dim strSubmenu
        Dim strMenuItem
        Dim sSubmenuId, sSubmenuname, sSubmenuCode
        Dim sWorkTarget
        strMenuList = ""
        ' The same four mouse handlers are attached to every tab cell so client script can restyle
        ' tabs on hover and press.
        sWorkTarget = " onmouseover='prmTopMenu_onMouseOver(this)' onmousedown='prmTopMenu_onMouseDown(this)' onmouseup='prmTopMenu_onMouseUp(this)' onmouseout='prmTopMenu_onMouseOut(this)' "
        arrSubMenus = GetSubmenuList("")
        For Each strSubmenu In arrSubMenus
            If Not strSubmenu Is Nothing Then
                ' Only entries whose slot 2 and slot 6 are both "Y" (any case) become tabs; & ""
                ' turns a Nothing slot into an empty string so UCase never sees Nothing.
                If UCase(strSubmenu(2) & "") = "Y" And UCase(strSubmenu(6) & "") = "Y" Then
                    sSubmenuId = getRes("menu_res", strSubmenu(5))		'菜单中文名称
                    sSubmenuname = getRes("menu_res", strSubmenu(4))	'菜单名称“进入XXX”
                    sSubmenuCode = strSubmenu(3)						'菜单代码
                    ' The tab whose code equals the selected code is drawn with yellow images and
                    ' black text; every other tab uses blue images and white text.
                    If (strSubmenu(3) = sMenucdSelected) Then
                        ' Assigned only on a match, so if no tab matches, strMenuItem stays
                        ' Nothing and the result is just the tab cells.
                        strMenuItem = "<SCRIPT language=JavaScript>var sDownTopMenu = '" & sSubmenuCode & "';</SCRIPT>"
                        ' Slot 8 picks the _Y or _N suffix on the element ids and, for the
                        ' selected tab, the value of bProject both server-side and in the emitted
                        ' script.
                        If UCase(strSubmenu(8) & "") = "Y" Then
                            ' if project
                            bProject = True
                            strMenuItem = strMenuItem & "<SCRIPT language=JavaScript>var bProject = true;</SCRIPT>"
                            strMenuList = strMenuList & "<td title='" & sSubmenuId & "'><img id=l" & sSubmenuCode & "_Y src='images/yellowleft.gif' " & sWorkTarget & "></td><td id=c" & sSubmenuCode & "_Y background='images/yellowcenter.gif' valign=middle norwap " & sWorkTarget & " title='" & sSubmenuId & "'>"
                            strMenuList = strMenuList & "<font id=f" & sSubmenuCode & "_Y color=black style=""size:9pt"">" & sSubmenuname & "</font>"
                            strMenuList = strMenuList & "</td><td title='" & sSubmenuId & "'><img id=r" & sSubmenuCode & "_Y src='images/yellowright.gif'></td>"
                        Else
                            ' if not project
                            bProject = False
                            strMenuItem = strMenuItem & "<SCRIPT language=JavaScript>var bProject = false;</SCRIPT>"
                            strMenuList = strMenuList & "<td title='" & sSubmenuId & "'><img id=l" & sSubmenuCode & "_N src='images/yellowleft.gif' " & sWorkTarget & "></td><td id=c" & sSubmenuCode & "_N background='images/yellowcenter.gif' valign=middle norwap " & sWorkTarget & " title='" & sSubmenuId & "'>"
                            strMenuList = strMenuList & "<font id=f" & sSubmenuCode & "_N color=black style=""size:9pt"">" & sSubmenuname & "</font>"
                            strMenuList = strMenuList & "</td><td title='" & sSubmenuId & "'><img id=r" & sSubmenuCode & "_N src='images/yellowright.gif'></td>"
                        End If
                    Else
                        ' Unlike the selected tab, these tabs also put the mouse handlers on the
                        ' right-hand image.
                        If UCase(strSubmenu(8) & "") = "Y" Then
                            strMenuList = strMenuList & "<td title='" & sSubmenuId & "'><img id=l" & sSubmenuCode & "_Y src='images/blueleft.gif '" & sWorkTarget & "></td><td id=c" & sSubmenuCode & "_Y background='images/bluecenter.gif' valign=middle norwap " & sWorkTarget & " title='" & sSubmenuId & "'>"
                            strMenuList = strMenuList & "<font id=f" & sSubmenuCode & "_Y color=white style=""size:9pt"">" & sSubmenuname & "</font>"
                            strMenuList = strMenuList & "</td><td title='" & sSubmenuId & "'><img id=r" & sSubmenuCode & "_Y src='images/blueright.gif '" & sWorkTarget & "></td>"
                        Else
                            strMenuList = strMenuList & "<td title='" & sSubmenuId & "'><img id=l" & sSubmenuCode & "_N src='images/blueleft.gif '" & sWorkTarget & "></td><td id=c" & sSubmenuCode & "_N background='images/bluecenter.gif' valign=middle norwap " & sWorkTarget & " title='" & sSubmenuId & "'>"
                            strMenuList = strMenuList & "<font id=f" & sSubmenuCode & "_N color=white style=""size:9pt"">" & sSubmenuname & "</font>"
                            strMenuList = strMenuList & "</td><td title='" & sSubmenuId & "'><img id=r" & sSubmenuCode & "_N src='images/blueright.gif '" & sWorkTarget & "></td>"
                        End If
                    End If
                    strMenuList = strMenuList & vbCrLf
                End If
            End If
        Next
        ' The script variables for the selected tab are placed ahead of all the tab cells.
        GetMenu = strMenuItem & strMenuList
    End Function
	
    Function getUProjectListOptions()
        getUProjectListOptions = strUProjList
    End Function

    ''' <summary>
    ''' Appending "" turns Nothing into an empty string before encoding; any apostrophe left by
    ''' UrlEncode becomes %27 so the value can sit inside single-quoted markup.
    ''' </summary>
    Private Function EncodeQueryValue(ByVal sValue) As String
        Return Server.UrlEncode(sValue & "").Replace("'", "%27")
    End Function
	
	'生成包含projectList的表单。
	Function WriteProjectSelect(ByVal sName,ByVal sAction,ByVal sTarget,ByVal sFormName,ByVal sProjectSelectName)
		' sName suffixes both the form and the script function, so with sName "A" the output holds
		' FrmProjectA and ProjectSelectA(), letting several pickers share one page.
		Dim strTotalSelect
		strTotalSelect = "<FORM name=FrmProject" & sName & " id=FrmProject" & sName & " action='" & sAction & "' method=post target='" & sTarget & "'>" & vbCrLf
		strTotalSelect = strTotalSelect & "<input type=hidden name=formname id=formname  value=''>" & vbCrLf
		strTotalSelect = strTotalSelect & "<input type=hidden name=projectcontrol id=projectcontrol value=''>" & vbCrLf
		strTotalSelect = strTotalSelect & "<input type=hidden name=projectguid id=projectguid value=''>" & vbCrLf
		strTotalSelect = strTotalSelect & "</FORM>" & vbCrLf
        strTotalSelect = strTotalSelect & "<SCRIPT language=javascript>" & vbCrLf
        strTotalSelect = strTotalSelect & "function ProjectSelect" & sName & "() {" & vbCrLf
        strTotalSelect = strTotalSelect & "	try{" & vbCrLf
        strTotalSelect = strTotalSelect & "		FrmProject" & sName & ".formname.value=""" & sFormName & """;" & vbCrLf
        strTotalSelect = strTotalSelect & "		FrmProject" & sName & ".projectcontrol.value=""" & sProjectSelectName & """;" & vbCrLf
        ' The project value is read from document.sFormName.sProjectSelectName when the function
        ' runs, not when the HTML is built.
        strTotalSelect = strTotalSelect & "		FrmProject" & sName & ".projectguid.value=document." & sFormName & "." & sProjectSelectName & ".value;" & vbCrLf
        strTotalSelect = strTotalSelect & "		FrmProject" & sName & ".submit();" & vbCrLf
        strTotalSelect = strTotalSelect & "	}" & vbCrLf
        ' Any script error, such as a missing form or control, is caught and ignored, so nothing
        ' is submitted.
        strTotalSelect = strTotalSelect & "	catch(e){}" & vbCrLf
        strTotalSelect = strTotalSelect & "}" & vbCrLf
        strTotalSelect = strTotalSelect & "</SCRIPT>" & vbCrLf
        WriteProjectSelect = strTotalSelect
    End Function
End Class
