' Builds the button list for one level of a three-level navigation menu, chosen by the m1, m2 and
' m3 query values. On load the page records the user's login value and may switch the current item
' named by curpguid. GetSubMenu reads the query and either redirects or loads a child list plus
' parent details, which MakeMenu renders as table rows of buttons wired to client-side gotomenu
' and gotoback. A caller-supplied u target is redirected to only when it passes IsLocalUrl and
' names none of the excluded frame pages.
Imports System.Web
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class prm_menu_btn
    Inherits System.Web.UI.Page

    Protected uguid
    ''' <summary>
    ''' Reset to empty on every load and set only when setCurPguid has to fall back to the value
    ''' from getLastPCd.
    ''' </summary>
    Protected newProject


#Region " Web Form Designer Generated Code "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '将用户代码放在此处以初始化页面
        InitializeComponent()


    End Sub

#End Region

    ''' <summary>
    ''' setCurPguid must run after newProject is reset, or a fallback value from a previous
    ''' assignment could not be told apart.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        newProject = ""
        uguid = seldenix.common.utils.getLoginInfo("gguid")

        setCurPguid()


    End Sub

    Function setCurPguid()
        Dim rs, curpguid
        curpguid = Request.QueryString("curpguid")
        If curpguid <> "" Then
            ' The normal session is cleared before the new value is stored, so earlier state never
            ' mixes with the newly chosen curpguid.
            seldenix.common.utils.ClearNormalSession()

            rs = seldenix.common.utils.setLastPCd(curpguid)
            ' When storing the requested value fails, the value from getLastPCd is stored again
            ' instead and exposed through newProject.
            If Not rs Then
                curpguid = seldenix.common.utils.getLastPCd()
                newProject = curpguid

                seldenix.common.utils.setLastPCd(curpguid)

            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the HTML rows for the current level; the level is the first of m1, m2, m3 that is
    ''' empty (m1 empty gives 1, m2 empty gives 2, m3 empty gives 3). When all three are set, it
    ''' redirects instead of returning a menu.
    ''' </summary>
    Function GetSubMenu()

        Dim menuarray
        Dim submenu
        Dim lastm

        Dim m1res, m1desc, hasdown
        m1res = ""
        m1desc = ""
        hasdown = "false"

        Dim m2res, m2desc, m2hasdown
        m2res = ""
        m2desc = ""
        m2hasdown = "false"

        Dim ml
        lastm = 1

        Dim m1
        m1 = "" & Request.QueryString("m1")

        Dim m2
        m2 = "" & Request.QueryString("m2")

        Dim m3
        m3 = "" & Request.QueryString("m3")

        Dim isHaveURL
        If "" & Request.QueryString("u") <> "" Then
            ' Targets naming any of these frame or menu pages are refused even if local, so
            ' redirecting here cannot reload the frameset inside this frame.
            If InStr(Request.QueryString("u"), "prm_topframe.aspx") > 0 _
               Or InStr(Request.QueryString("u"), "main.aspx") > 0 _
               Or InStr(Request.QueryString("u"), "main2.aspx") > 0 _
               Or InStr(Request.QueryString("u"), "prm_menu.aspx") > 0 _
               Or InStr(Request.QueryString("u"), "prm_pullpush.aspx") > 0 Then

                isHaveURL = "false"

            ElseIf IsLocalUrl("" & Request.QueryString("u")) Then
                isHaveURL = "true"

            Else
                isHaveURL = "false"

            End If
        Else
            isHaveURL = "false"
        End If

        '用户定义了URL

        If isHaveURL Then
            ' The string "true" converts to Boolean True here. Redirect ends the response, so no
            ' menu is built when a target is accepted.
            Response.Redirect("" + Request.QueryString("u"))
        End If

        '没有父物件

        If m1 = "" Then
            ' Deeper values are dropped when there is no first level, so a stray m2 or m3 cannot
            ' affect the top-level list.
            m2 = ""
            m3 = ""

            menuarray = seldenix.common.utils.GetSubmenuList("")
            lastm = 1
        Else
            If m2 = "" Then

                '没有第二级物件

                ml = seldenix.common.utils.getMenuInfo("", m1)
                ' Menu records are read by position: 8 is the "Y" has-down flag, 4 and 5 are keys
                ' into menu_res for name and description. The same layout is used in MakeMenu.
                If ("" & ml(8)) = "Y" Then
                    hasdown = "true"
                End If
                m1res = seldenix.common.utils.getRes("menu_res", ml(4))
                m1desc = seldenix.common.utils.getRes("menu_res", ml(5))

                m3 = ""

                ' Lists the children of m1 (level 2), with m1's details passed along so each
                ' button carries its parent.
                menuarray = seldenix.common.utils.GetSubmenuList("" & m1)
                lastm = 2
            Else
                If m3 = "" Then

                    '没有第三级物件

                    '等级1的内容
                    ml = seldenix.common.utils.getMenuInfo("", m1)
                    If ("" & ml(8)) = "Y" Then
                        hasdown = "true"
                    End If
                    m1res = seldenix.common.utils.getRes("menu_res", ml(4))
                    m1desc = seldenix.common.utils.getRes("menu_res", ml(5))

                    '等级2的内容
                    ml = seldenix.common.utils.getMenuInfo("", m2)

                    If ("" & ml(8)) = "Y" Then
                        m2hasdown = "true"
                    End If

                    m2res = seldenix.common.utils.getRes("menu_res", ml(4))
                    m2desc = seldenix.common.utils.getRes("menu_res", ml(5))

                    ' Level 3 lists the children of m2, with both ancestors' details filled in
                    ' above.
                    menuarray = seldenix.common.utils.GetSubmenuList("" & m2)

                    lastm = 3
                Else

                    '定义了第三级物件，那么通过它的父物件定义第一、二级的物件

                    ml = seldenix.common.utils.getMenuInfo("", m1)
                    ' Only the m3 record is kept; its position 11 gives the redirect target for a
                    ' leaf item.
                    ml = seldenix.common.utils.getMenuInfo("", m2)

                    ml = seldenix.common.utils.getMenuInfo("", m3)


                    Response.Redirect(ml(11) & "")
                End If
            End If
        End If


        '生成菜单
        submenu = MakeMenu(menuarray, m1, m1res, m1desc, hasdown, m2, m2res, m2desc, m2hasdown, lastm)


        GetSubMenu = submenu

    End Function

    ''' <summary>
    ''' Each listed entry fills the slot for level lastm with its own id, name, description and
    ''' flag. The other slots pass through from the caller, so every button carries the full path to
    ''' itself.
    ''' </summary>
    Function MakeMenu(ByVal arrValueList, ByVal m1, ByVal m1name, ByVal m1desc, ByVal m1project, ByVal m2, ByVal m2name, ByVal m2desc, ByVal m2project, ByVal lastm)

        Dim menuvalue, str
        Dim parm1, parm2, parm5
        str = ""

        Dim ph1res, ph1desc, phasdown
        phasdown = "false"

        Dim m3
        Dim tempm

        ' A non-array list gives an empty string, so no rows and no back button are produced.
        If IsArray(arrValueList) Then
            For Each menuvalue In arrValueList

                If IsArray(menuvalue) Then
                    ' Entries are shown only when both positions 6 and 2 are "Y". Non-array
                    ' elements are skipped.
                    If ("" & menuvalue(6)) = "Y" And ("" & menuvalue(2)) = "Y" Then

                        ' Values for the back button (parm1, tempm) are overwritten per entry, so
                        ' the back button uses those of the last shown entry. If none is shown,
                        ' they stay unset and concatenate as empty text.
                        If lastm = 1 Then
                            m1 = "" & menuvalue(3)
                            If ("" & menuvalue(8)) = "Y" Then
                                m1project = "true"
                            Else
                                m1project = "false"
                            End If

                            m1name = seldenix.common.utils.getRes("menu_res", menuvalue(4))
                            m1desc = seldenix.common.utils.getRes("menu_res", menuvalue(5))

                            tempm = "prm_menu_btn.aspx"

                            parm1 = ""
                            parm2 = ""
                            parm5 = ""
                        Else
                            If lastm = 2 Then
                                m2 = "" & menuvalue(3)
                                If ("" & menuvalue(8)) = "Y" Then
                                    m2project = "true"
                                Else
                                    m2project = "false"
                                End If

                                m2name = seldenix.common.utils.getRes("menu_res", menuvalue(4))
                                m2desc = seldenix.common.utils.getRes("menu_res", menuvalue(5))


                                tempm = "prm_menu_btn.aspx"

                                parm1 = ""
                                parm2 = ""
                                parm5 = ""
                            Else
                                If lastm = 3 Then

                                    m3 = "" & menuvalue(3)
                                    If ("" & menuvalue(8)) = "Y" Then
                                        phasdown = "true"
                                    Else
                                        phasdown = "false"
                                    End If
                                    ph1res = seldenix.common.utils.getRes("menu_res", menuvalue(4))
                                    ph1desc = seldenix.common.utils.getRes("menu_res", menuvalue(5))

                                    parm1 = seldenix.common.utils.getMenuValue("", menuvalue(1), "menuparent")
                                    parm2 = ""
                                    parm5 = ""

                                    ' At level 3 the back target reopens this page at level 2
                                    ' under the parent of this entry's position 1.
                                    tempm = "prm_menu_btn.aspx?m1=" & seldenix.common.utils.getMenuValue("", menuvalue(1), "menuparent")

                                End If
                            End If

                        End If


                        ' String arguments go through SJScriptStrEnc for the quoted JavaScript
                        ' call. The flags are emitted unquoted as the literals true/false, and the
                        ' label is HTML-encoded for the value attribute.
                        str = str & _
                              "<tr><td><input type=button " & _
                              "onclick=""gotomenu('" & _
                              seldenix.common.utils.SJScriptStrEnc(m1) & "','" & _
                              seldenix.common.utils.SJScriptStrEnc(m1name) & "','" & _
                              seldenix.common.utils.SJScriptStrEnc(m1desc) & "'," & _
                              m1project & _
                              ",'" & _
                              seldenix.common.utils.SJScriptStrEnc(m2) & "','" & _
                              seldenix.common.utils.SJScriptStrEnc(m2name) & "','" & _
                              seldenix.common.utils.SJScriptStrEnc(m2desc) & "'," & _
                              m2project & _
                              ",'" & _
                              seldenix.common.utils.SJScriptStrEnc(m3) & "','" & _
                              seldenix.common.utils.SJScriptStrEnc(ph1res) & "','" & _
                              seldenix.common.utils.SJScriptStrEnc(ph1desc) & "'," & _
                              phasdown & "," & lastm & ")"" " & _
                              "class=menubtn " & _
                              "value=""" & _
                               HttpUtility.HtmlEncode("" & seldenix.common.utils.getRes("menu_res", menuvalue(4))) & _
                              """></input>" & _
                              "</td></tr>" & vbCrLf
                    End If
                End If
            Next

            ' A back button appears from level 2 down, with lastm - 2 as its argument: level 2
            ' gives 0, level 3 gives 1.
            If lastm > 1 Then
                str = str & _
                        "<tr><td><input type=button " & _
                        "onclick=""gotoback('" & _
                        parm1 & "','" & _
                        parm2 & "','" & _
                        parm5 & "','" & _
                        tempm & _
                        "'," & _
                        (lastm - 2) & _
                        ")"" " & _
                        "class=menubtn " & _
                        "value=""" & seldenix.common.utils.getRes("pub_res", "gsBTN_BACK") & _
                        """></input>" & _
                        "</td></tr>" & vbCrLf
            End If
        End If

        MakeMenu = str
    End Function

    ''' <summary>
    ''' Accepts relative paths, and absolute http or https URLs only when their host matches this
    ''' request's host, compared case-insensitively.
    ''' </summary>
    Private Function IsLocalUrl(ByVal url As String) As Boolean
        If url Is Nothing Then Return False
        url = url.Trim()
        If url.Length = 0 Then Return False
        Dim i As Integer
        For i = 0 To url.Length - 1
            ' Any control character below code 32 or any backslash rejects the URL outright.
            If AscW(url.Chars(i)) < 32 OrElse url.Chars(i) = "\"c Then Return False
        Next
        ' A leading "//" is protocol-relative and would point at another host, so it is refused.
        If url.StartsWith("//") Then Return False
        Dim firstSep As Integer = url.IndexOfAny(New Char() {"/"c, "?"c, "#"c})
        Dim colon As Integer = url.IndexOf(":")
        If colon >= 0 AndAlso (firstSep < 0 OrElse colon < firstSep) Then
            Try
                Dim target As New Uri(url)
                If (target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps) _
                   AndAlso String.Compare(target.Host, Request.Url.Host, True) = 0 Then
                    Return True
                End If
            Catch ex As UriFormatException
            End Try
            Return False
        End If
        ' No scheme and no leading "//" leaves a path relative to the current host.
        Return True
    End Function


End Class
