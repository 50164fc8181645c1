' Code-behind for a page that builds a breadcrumb of up to three menu levels and the HTML options
' of a project list. Page_Load reads the levels m1, m2 and m3 from the query string and clears any
' level whose parent is missing. It rebuilds an encoded query string in m, gets the user and
' project ids and the project options, and then calls GetMenu. GetMenu walks the menu tree once
' and stores the breadcrumb cells in strMenu, setting the m1project to m3project flags as it goes.
' WriteProjectSelect separately emits a hidden form and a script that posts a chosen project.
Imports System.Data.SqlClient
Imports seldenix.common

Public Class prm_topframe_btn : Inherits System.Web.UI.Page

    ''' <summary>
    ''' Late-bound Protected fields filled during Page_Load. The flags m1project, m2project and
    ''' m3project hold the strings "true" or "false", not Booleans. lastm is "3" when a third level
    ''' is kept and "1" otherwise, so a request with only m1 and one with m1 and m2 both give "1".
    ''' </summary>
    Protected strUProjList, m1, m2, m3, m, bIfOnload, gUguid, gPguid, strMenu, m1project, m2project, m3project, lastm
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This call is required by the ASP.NET Web Form Designer.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Prefixing "" turns the Nothing of a missing query key into an empty string, so the
        ' comparisons below never see Nothing.
        m1 = "" & Request.QueryString("m1")
        m2 = "" & Request.QueryString("m2")
        m3 = "" & Request.QueryString("m3")
        ' A level survives only if every level above it is set. For example, m1="", m2="a", m3="b"
        ' clears all three, and m1="x", m2="", m3="y" clears only m3.
        If m1 = "" Then
            m2 = ""
            m3 = ""
        End If
        If m2 = "" Then
            m3 = ""
        End If
        If m3 <> "" Then
            lastm = "3"
        Else
            lastm = "1"
        End If

        bIfOnload = True
        ' Every part goes through UrlPart, including u, which is passed through unchanged from the
        ' request.
        m = "m1=" & UrlPart(m1) & "&m2=" & UrlPart(m2) & "&m3=" & UrlPart(m3) & "&u=" & UrlPart(Request.QueryString("u"))
        gUguid = utils.getLoginInfo("guid")
        gPguid = utils.getLastPCd()
        strUProjList = utils.getUProjListHtmlOptions(gUguid, gPguid, "", True, bIfOnload)
        strMenu = GetMenu(m1, m2, m3)
    End Sub

    ''' <summary>
    ''' Always starts with cell m0, which links back to the top menu. It then adds one cell per
    ''' selected level whose code equals column 3 of a tree row. Column 4 gives the label resource
    ''' key, column 5 the title key, and a "Y" in column 8 marks the level as a project. If a lower
    ''' level is passed without the levels above it, the function exits with no value. Page_Load's
    ''' clearing of orphan levels prevents this for its own call.
    ''' </summary>
    Public Overloads Function GetMenu(ByVal sMenucdSelected1, ByVal sMenucdSelected2, ByVal sMenucdSelected3)
        Dim i
        m1project = "false"
        m2project = "false"
        m3project = "false"

        Dim sReturn = "", k
        Dim e1 = JsAttr(sMenucdSelected1), e2 = JsAttr(sMenucdSelected2), e3 = JsAttr(sMenucdSelected3)
        sReturn = sReturn & "<td align=""left"" noWrap>" & vbCrLf
        ' All three flags are still "false" here, so clicking the top link resets every flag on
        ' the client.
        sReturn = sReturn & "<span align=""left"" id=""m0"">&nbsp;&nbsp;<font color=""white""><a href=""#"" onclick=""m1project=" & m1project & ";m2project=" & m2project & ";m3project=" & m3project & ";setMenu('','','','prm_menu_btn.aspx',0); return false;"" style='color:white'>" & utils.getRes("login_res", "topmenu") & "</font></a>&nbsp;&nbsp;</span>" & vbCrLf
        sReturn = sReturn & "</td>" & vbCrLf
        ' Each row's onclick text copies the flag values as they stand when that row is written.
        ' The result therefore depends on tree order: if the level-2 row comes before the level-1
        ' row, the a2 link carries m1project=false.
        Dim arrMenuTree = utils.getMenuTree("")
        ' The three level checks are independent Ifs, not ElseIfs, so a row whose code equals
        ' several selected codes writes several cells.
        For Each i In arrMenuTree
            If (sMenucdSelected3 & "") <> "" Then
                'level three selected
                If (sMenucdSelected2 & "" = "") Or (sMenucdSelected1 & "" = "") Then
                    Exit Function
                End If
                ' e1, e2 and e3 are JsAttr-escaped once, above, and reused in both the setMenu
                ' arguments and the URL inside the onclick.
                If (i(3) & "" = sMenucdSelected1 & "") Then
                    If (i(8) & "" = "Y") Then
                        m1project = "true"
                    End If
                    sReturn = sReturn & "<td align=""left"" noWrap>" & vbCrLf
                    sReturn = sReturn & "<span align=""left"" id=""m1"">&nbsp;&nbsp;<font color=""white"">&gt;</font>&nbsp;&nbsp;<font color=""white""><a href=""#"" id=a1 title=" & utils.SJScriptStrEnc(utils.getRes("menu_res", i(5))) & " onclick=""m1project=" & m1project & ";m2project=" & m2project & ";m3project=" & m3project & ";setMenu('" & e1 & "','','','prm_menu_btn.aspx?m1=" & e1 & "',1); return false;"" style='color:white'>" & utils.getRes("menu_res", i(4)) & "</a></font></span>" & vbCrLf
                    sReturn = sReturn & "</td>" & vbCrLf
                End If
                If (i(3) & "") = (sMenucdSelected2 & "") Then
                    If (i(8) & "") = "Y" Then
                        m2project = "true"
                    End If
                    sReturn = sReturn & "<td align=""left"" noWrap>" & vbCrLf
                    sReturn = sReturn & "<span align=""left"" id=""m2"">&nbsp;&nbsp;<font color=""white"">&gt;</font>&nbsp;&nbsp;<font color=""white""><a href=""#"" id=a2 title=" & utils.SJScriptStrEnc(utils.getRes("menu_res", i(5))) & " onclick=""m1project=" & m1project & ";m2project=" & m2project & ";m3project=" & m3project & ";setMenu('" & e1 & "','" & e2 & "','','prm_menu_btn.aspx?m1=" & e1 & "&m2=" & e2 & "',2); return false;"" style='color:white'>" & utils.getRes("menu_res", i(4)) & "</a></font></span>" & vbCrLf
                    sReturn = sReturn & "</td>" & vbCrLf
                End If
                If (i(3) & "") = (sMenucdSelected3 & "") Then
                    If (i(8) & "") = "Y" Then
                        m3project = "true"
                    End If
                    sReturn = sReturn & "<td align=""left"" noWrap>" & vbCrLf
                    sReturn = sReturn & "<span align=""left"" id=""m3"">&nbsp;&nbsp;<font color=""white"">&gt;</font>&nbsp;&nbsp;<font color=""white""><a href=""#"" id=a3 title=" & utils.SJScriptStrEnc(utils.getRes("menu_res", i(5))) & " onclick=""m1project=" & m1project & ";m2project=" & m2project & ";m3project=" & m3project & ";setMenu('" & e1 & "','" & e2 & "','" & e3 & "','prm_menu_btn.aspx?m1=" & e1 & "&m2=" & e2 & "&m3=" & e3 & "',3); return false;"" style='color:white'>" & utils.getRes("menu_res", i(4)) & "</a></font></span>" & vbCrLf
                    sReturn = sReturn & "</td>" & vbCrLf
                End If
            ElseIf (sMenucdSelected2 & "") <> "" Then
                'level two selected
                If (sMenucdSelected1 & "") = "" Then
                    Exit Function
                End If
                ' Level two chosen, so only the m1 and m2 cells can come from the tree; the empty
                ' m3 cell is added after the loop.
                If (i(3) & "") = (sMenucdSelected1 & "") Then
                    If (i(8) & "") = "Y" Then
                        m1project = "true"
                    End If
                    sReturn = sReturn & "<td align=""left"" noWrap>" & vbCrLf
                    sReturn = sReturn & "<span align=""left"" id=""m1"">&nbsp;&nbsp;<font color=""white"">&gt;</font>&nbsp;&nbsp;<font color=""white""><a href=""#"" id=a1  title=" & utils.SJScriptStrEnc(utils.getRes("menu_res", i(5))) & "onclick=""m1project=" & m1project & ";m2project=" & m2project & ";m3project=" & m3project & ";setMenu('" & e1 & "','','','prm_menu_btn.aspx?m1=" & e1 & "',1); return false;"" style='color:white'>" & utils.getRes("menu_res", i(4)) & "</a></font></span>" & vbCrLf
                    sReturn = sReturn & "</td>" & vbCrLf
                End If
                If (i(3) & "") = (sMenucdSelected2 & "") Then
                    If (i(8) & "") = "Y" Then
                        m2project = "true"
                    End If
                    sReturn = sReturn & "<td align=""left"" noWrap>" & vbCrLf
                    sReturn = sReturn & "<span align=""left"" id=""m2"">&nbsp;&nbsp;<font color=""white"">&gt;<font>&nbsp;&nbsp;<font color=""white""><a href=""#"" id=a2  title=" & utils.SJScriptStrEnc(utils.getRes("menu_res", i(5))) & "onclick=""m1project=" & m1project & ";m2project=" & m2project & ";m3project=" & m3project & ";setMenu('" & e1 & "','" & e2 & "','','prm_menu_btn.aspx?m1=" & e1 & "&m2=" & e2 & "',2); return false;"" style='color:white'>" & utils.getRes("menu_res", i(4)) & "</a></font></span>" & vbCrLf
                    sReturn = sReturn & "</td>" & vbCrLf
                End If
            ElseIf (sMenucdSelected1 & "") <> "" Then
                'level one selected
                If (i(3) & "") = (sMenucdSelected1 & "") Then
                    If (i(8) & "") = "Y" Then
                        m1project = "true"
                    End If
                    sReturn = sReturn & "<td align=""left"" noWrap>" & vbCrLf
                    sReturn = sReturn & "<span align=""left"" id=""m1"">&nbsp;&nbsp;<font color=""white"">&gt;</font>&nbsp;&nbsp;<font color=""white""><a href=""#"" id=a1  title=" & utils.SJScriptStrEnc(utils.getRes("menu_res", i(5))) & "onclick=""m1project=" & m1project & ";m2project=" & m2project & ";m3project=" & m3project & ";setMenu('" & e1 & "','','','prm_menu_btn.aspx?m1=" & e1 & "',1); return false;"" style='color:white'>" & utils.getRes("menu_res", i(4)) & "</a></font></span>" & vbCrLf
                    sReturn = sReturn & "</td>" & vbCrLf
                End If
            End If
        Next
        ' Empty placeholder cells are added for the levels below the deepest selected one, with m3
        ' always hidden. Provided each selected code matched a row, the ids m1 to m3 and a1 to a3
        ' then all exist in the output.
        If (sMenucdSelected3 & "") <> "" Then
            'level three selected: all real cells are already written
        ElseIf (sMenucdSelected2 & "") <> "" Then
            sReturn = sReturn & "<td align=""left"" noWrap style='display:none'>" & vbCrLf
            sReturn = sReturn & "<span align=""left"" id=""m3""><a href=""#"" id=a3></a></span>" & vbCrLf
            sReturn = sReturn & "</td>" & vbCrLf
        ElseIf (sMenucdSelected1 & "") <> "" Then
            sReturn = sReturn & "<td align=""left"" noWrap>" & vbCrLf
            sReturn = sReturn & "<span align=""left"" id=""m2""><a href=""#"" id=a2></a></span>" & vbCrLf
            sReturn = sReturn & "</td>" & vbCrLf
            sReturn = sReturn & "<td align=""left"" noWrap style='display:none'>" & vbCrLf
            sReturn = sReturn & "<span align=""left"" id=""m3""><a href=""#"" id=a3></a></span>" & vbCrLf
            sReturn = sReturn & "</td>" & vbCrLf
        Else
            sReturn = sReturn & "<td align=""left"" noWrap>" & vbCrLf
            sReturn = sReturn & "<span align=""left"" id=""m1""><a href=""#"" id=a1></a></span>" & vbCrLf
            sReturn = sReturn & "</td>" & vbCrLf
            sReturn = sReturn & "<td align=""left"" noWrap>" & vbCrLf
            sReturn = sReturn & "<span align=""left"" id=""m2""><a href=""#"" id=a2></a></span>" & vbCrLf
            sReturn = sReturn & "</td>" & vbCrLf
            sReturn = sReturn & "<td align=""left"" noWrap style='display:none'>" & vbCrLf
            sReturn = sReturn & "<span align=""left"" id=""m3""><a href=""#"" id=a3></a></span>" & vbCrLf
            sReturn = sReturn & "</td>" & vbCrLf
        End If
        GetMenu = k & sReturn
    End Function

    ''' <summary>
    ''' Returns the options HTML stored by Page_Load; before Page_Load runs it is Nothing.
    ''' </summary>
    Public Function getUProjectListOptions()
        Return strUProjList
    End Function

    ''' <summary>
    ''' Makes a value safe for a single-quoted JavaScript string that sits inside a double-quoted
    ''' HTML attribute. Backslashes are doubled first so the backslashes added by later replacements
    ''' are not doubled again. Angle brackets become \x3c and \x3e before HtmlEncode sees them. For
    ''' example, a"b becomes a\"b, then a\&amp;quot;b, which the browser decodes back to a\"b inside
    ''' the attribute.
    ''' </summary>
    Private Function JsAttr(ByVal s) As String
        Dim v As String = "" & s
        v = v.Replace("\", "\\").Replace("'", "\'").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace("<", "\x3c").Replace(">", "\x3e")
        Return Server.HtmlEncode(v)
    End Function

    ''' <summary>
    ''' Apostrophes are forced to %27 after encoding, so the result cannot end a single-quoted
    ''' JavaScript string it is placed in.
    ''' </summary>
    Private Function UrlPart(ByVal s) As String
        Return Server.UrlEncode("" & s).Replace("'", "%27")
    End Function

    ''' <summary>
    ''' The arguments are written into markup and script as given. sName must therefore form valid
    ''' form and function names, and sFormName and sProjectSelectName must name an existing form and
    ''' a control within it.
    ''' </summary>
    Public Overloads Function WriteProjectSelect(ByVal sName, ByVal sAction, ByVal sTarget, ByVal sFormName, ByVal sProjectSelectName)
        Dim s = ""
        s = s & "<FORM name=FrmProject" & sName & " id=FrmProject" & sName & " action='" & sAction & "' method=post target='" & sTarget & "'>" & vbCrLf
        s = s & "<input type=hidden name=formname id=formname  value=''>" & vbCrLf
        s = s & "<input type=hidden name=projectcontrol id=projectcontrol value=''>" & vbCrLf
        s = s & "<input type=hidden name=projectguid id=projectguid value=''>" & vbCrLf
        s = s & "</FORM>" & vbCrLf
        s = s & "<SCRIPT language=javascript>" & vbCrLf
        s = s & "function ProjectSelect" & sName & "() {" & vbCrLf
        s = s & vbTab & "try{" & vbCrLf
        s = s & vbTab & vbTab & "FrmProject" & sName & ".formname.value=""" & sFormName & """;" & vbCrLf
        s = s & vbTab & vbTab & "FrmProject" & sName & ".projectcontrol.value=""" & sProjectSelectName & """;" & vbCrLf
        ' The selected project is read from the named control when the function runs, not when the
        ' page is built.
        s = s & vbTab & vbTab & "FrmProject" & sName & ".projectguid.value=document." & sFormName & "." & sProjectSelectName & ".value;" & vbCrLf
        s = s & vbTab & vbTab & "FrmProject" & sName & ".submit();" & vbCrLf
        s = s & vbTab & "}" & vbCrLf
        ' Any script error, such as a missing form or control, is swallowed, and then nothing is
        ' submitted.
        s = s & vbTab & "catch(e){}" & vbCrLf
        s = s & "}" & vbCrLf
        s = s & "</SCRIPT>" & vbCrLf
        Return s
    End Function
End Class
