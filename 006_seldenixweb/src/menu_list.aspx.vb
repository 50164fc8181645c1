' Renders an administrative list of menu entries, and reorders or deletes entries based on the
' query string. Page_Load checks login and permissions, stores the pguid and showcd parameters,
' then acts on type: up and down swap a menu's sortid with its neighbouring sibling through
' movevent and findmenudir, and delete runs DeleteModule against project modules. All menu helpers
' scan the flat array from getMenuTree, where each entry is an array holding the level at index 0,
' the parent code at 1 and the menu code at 3. mshowCD, read from showcd, limits which entries the
' listing and GetMenuTree2 include, so it must be set before they run.
Imports seldenix.common.utils
Imports seldenix.common.db

Public Class menu_list
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Success text, set only after a delete that DeleteModule reports as clean.
    ''' </summary>
    Protected msMsg
    ''' <summary>
    ''' Message returned by DeleteModule; empty means the delete went ahead.
    ''' </summary>
    Protected sMsg
    Protected mPguid
    Protected strHtml
    ''' <summary>
    ''' Value of the showcd query parameter; the listing, findmenudir and GetMenuTree2 all filter or
    ''' decide relative to this code.
    ''' </summary>
    Protected mshowCD
    ''' <summary>
    ''' When showcd equals this code, the listing leaves out the bracketed menu code and the column
    ''' built from index 8.
    ''' </summary>
    Protected Const ShortCutMcd = "HOME_MENU"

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
    ''' Login and the global permission check run before any move or delete, so an unauthorised
    ''' request stops before touching the database.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        WriteAspHeader()
        LoginCheck()
        ' Appending "" turns a missing query value (Nothing) into an empty string, so later
        ' comparisons with "" work.
        mPguid = Request.QueryString("pguid") & ""

        mshowCD = Request.QueryString("showcd") & ""
        NoPermEnd("", "g_admin")

        Response.Write(getMenuValue(Request.QueryString("pguid"), Request.QueryString("menucd"), "sortid"))


        ' Only one action runs per request; any other or missing type value just falls through
        ' after the header output.
        If Request.QueryString("type") = "up" Then
            movevent(Request.QueryString("pguid"), Request.QueryString("menucd"), "up")
        ElseIf Request.QueryString("type") = "down" Then
            movevent(Request.QueryString("pguid"), Request.QueryString("menucd"), "down")
        ElseIf Request.QueryString("type") = "delete" Then
            ' Deleting also requires the project-level padmin permission for the given pguid, on
            ' top of the global check above.
            NoPermEnd(Request.QueryString("pguid"), "padmin")
            sMsg = DeleteModule(Request.QueryString("pguid"), Request.QueryString("mguid"))
            ' DeleteModule returns an empty string only when none of its blocking checks matched
            ' and the row was removed.
            If sMsg = "" Then
                msMsg = getRes("pman_res", "msModDel_Success")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the code of the nearest sibling in the given direction ("up" searches backwards,
    ''' anything else forwards), or "" when there is none. The scan stops at the first entry with a
    ''' lower level, which marks the parent's boundary. Example with the order A(1), A1(2), A2(2),
    ''' B(1): up from A2 finds A1; up from A1 hits A at level 1 and returns ""; down from A2 hits B
    ''' and returns "". Deeper entries between siblings are skipped, because their level is neither
    ''' equal nor lower.
    ''' </summary>
    Function findmenudir(pguid, menucd, direction)
        Dim mMenuTree
        Dim curmenu
        Dim nextmenu
        Dim ftmenu
        Dim i, j, k
        Dim m_getNextCD
        Dim mCurrentCD
        mCurrentCD = GetFatherCD(mshowCD)

        findmenudir = ""
        mMenuTree = getMenuTree("")
        for i = lbound(mMenuTree) to ubound(mMenuTree)
            curmenu = mMenuTree(i)
            if isarray(curmenu) then
                if curmenu(3) = menucd then
                    if direction = "up" then
                        for j = i - 1 to lbound(mMenuTree) step -1
                            nextmenu = mMenuTree(j)
                            if isarray(nextmenu) then
                                if nextmenu(0) = curmenu(0) then
                                    findmenudir = nextmenu(3)
                                    exit for
                                else
                                    if nextmenu(0) < curmenu(0) then exit for
                                end if
                            end if 
                        next
                    else
                        For j = i + 1 to ubound(mMenuTree)
                            nextmenu = mMenuTree(j)
                            if isarray(nextmenu) then 
                                if nextmenu(0) = curmenu(0) then
                                    findmenudir = nextmenu(3)
                                    exit for
                                else
                                    if nextmenu(0) < curmenu(0) then exit for
                                end if
                            end if 
                        next
                    end if
                    ' Only the first entry whose code matches is examined; the outer scan ends
                    ' there whether or not a sibling was found.
                    exit for
                end if
            end if
        next

    End Function

    ''' <summary>
    ''' Reads the sortid of one menu code from sys_menu as a string; if no row matches, the return
    ''' value is never assigned.
    ''' </summary>
    Function getMenuValue2(pguid, menucd, sID)
        Dim lSql, lrst
        lSql = "select sortid from sys_menu where menucd=" & SqlEncode(menucd) & " "
        OpenDbRst("", lSql, lrst, False)
        if not lrst.eof then
            getMenuValue2 = lrst("sortid").value.tostring
        end if
    End Function
    ''' <summary>
    ''' Swaps the sortid values of a menu and its neighbouring sibling, so the two change places in
    ''' sort order. For example, X with sortid 5 and neighbour Y with sortid 3 end up as X=3 and
    ''' Y=5. resetMenuInfo is then called for both codes.
    ''' </summary>
    Function movevent(pguid, menucd, direction)
        Dim mcd, sSql, mval, mval2
        mcd = findmenudir(pguid, menucd, direction)
        If mcd <> "" Then
            mval = getMenuValue2(pguid, menucd, "sortid")
            mval2 = getMenuValue2(pguid, mcd, "sortid")
            ' Both values are read before either update, so the second update still uses the
            ' original value of the first row.
            if  mval<>"" and  mval2<>"" then
            sSql = "update sys_menu set sortid=" & mval2 & " where menucd=" & SqlEncode(menucd) & ""
            ExecuteSQL("", sSql)
            sSql = "update sys_menu set sortid=" & mval & " where menucd=" & SqlEncode(mcd) & ""
            ExecuteSQL("", sSql)
            resetMenuInfo("", menucd)
            resetMenuInfo("", mcd)
            else
                ' With no sortid on either row, or no neighbour at all, the response ends without
                ' changing anything.
                response.end
            end if
        Else
            response.end
        End If   

    End Function

 ''' <summary>
 ''' Refuses the delete when the module still has child modules, or is referenced in chkr or bugr,
 ''' checked in that order. The first hit returns its resource message. Otherwise it decrements the
 ''' parent's childnumber, deletes the row, refreshes project module info and writes a log entry,
 ''' and returns "".
 ''' </summary>
 Function DeleteModule(pguid, mguid)
        ' This local sMsg hides the page field of the same name; Page_Load copies the return value
        ' into the field.
        Dim sMsg, lSql
        Dim sMcd

        sMsg = ""
        lSql = "select count(*) from sys_pmodule where pguid=" & SqlEncode(pguid) & " and mparent=" & SqlEncode(mguid) & ""
        if GetSQLCount2("", lSql) > 0 Then
            sMsg = getRes("pman_res", "msModDel_Child")
        Else
            lSql = "select count(*) from chkr where pguid=" & SqlEncode(pguid) & " and mguid=" & SqlEncode(mguid) & ""
            if GetSQLCount2("", lSql) > 0 then
                sMsg = getRes("pman_res", "msModDel_Chkr")
            else
                lSql = "select count(*) from bugr where pguid=" & SqlEncode(pguid) & " and mguid=" & SqlEncode(mguid) & ""
                if GetSQLCount2("", lSql) > 0 then
                    sMsg = getRes("pman_res", "msModDel_Bugr")
                else
                    'find parent info
                    Dim pvalue
                    ' The parent reference is fetched before the delete statement runs, so the
                    ' parent's child count can be adjusted. A top-level module gives "" and no
                    ' count changes.
                    pvalue = getProjModValue(pguid, mguid, "mparent")
                    If pvalue <> "" Then
                        lSql = "update sys_pmodule set childnumber=childnumber-1 where gguid=" & SqlEncode(pvalue) & ""
                        ExecuteSql("", lSql)
                    End If

                    ' The row is matched on gguid, while the checks above matched the same value
                    ' through mparent and mguid.
                    lSql = "delete from sys_pmodule where pguid=" & SqlEncode(pguid) & " and gguid=" & SqlEncode(mguid) & ""
                    ExecuteSql("", lSql)
                    resetProjModInfo(pguid, mguid)
                    writeLog2("MODMANAGE", getRes("pman_res", "LOGTP_PMODDEL"), 3, pguid)
                End If
            End If
        End If
        DeleteModule = sMsg
    End Function
    ''' <summary>
    ''' Writes one table row per visible menu entry directly to the response and resets the
    ''' accumulated string after each row, so the function's own result ends up empty. An entry is
    ''' visible when no showcd is given, when it is the showcd entry, when it is a direct child of
    ''' it, or when it is a level-3 entry whose grandparent is showcd.
    ''' </summary>
    Function getMenuListTreeHtml(pguid)
        Dim mtemp
        Dim curmenu
        Dim i, j, k
        Dim m_getNextCD
        Dim mCurrentCD, mMenuTree, mlevel
        mCurrentCD = GetFatherCD(mshowCD)
        Response.Write("")
        Dim mUserType
        Dim m_admin

        mUserType = getPerm(pguid, "padmin") Or getPerm(pguid, "proj_mod_admin")

        mMenuTree = getMenuTree(pguid)
        Dim mt
        k = 0
        If IsArray(mMenuTree) Then
            For i = LBound(mMenuTree) To UBound(mMenuTree)
                curmenu = mMenuTree(i)
                If IsArray(curmenu) Then
                    mt = false
                    If mshowCD = "" Or curmenu(3) = mshowCD Then
                        mt = true
                    ElseIf curmenu(1) = mshowCD Then
                        mt = true
                    ElseIf GetFatherCD(curmenu(1)) = mshowCD And curmenu(0) = 3 Then
                        mt = true
                    End If


                    If mt Then
                        ' Striping follows the entry's position in the full tree, not the count of
                        ' rows shown, so filtered lists can have neighbouring rows with the same
                        ' background.
                        If i Mod 2 <> 0 Then
                            getMenuListTreeHtml = getMenuListTreeHtml & "<tr class=""td1"" id=td" & i & " OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','td1')"">" & vbcrlf
                        Else
                            getMenuListTreeHtml = getMenuListTreeHtml & "<tr id=td" & i & " OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','')"">" & vbcrlf
                        End If
                        mlevel = ""
                        If curmenu(0) = 1 Then
                            mlevel = "<img src=""../images/point.gif"" WIDTH=""13"" HEIGHT=""13"">&nbsp;"
                        Else
                            mlevel = mMenuLeftSpace(curmenu(0))
                        End If

                        getMenuListTreeHtml = getMenuListTreeHtml & vbTab & "<td nowrap align=""left"" title=" & curmenu(3) & ">" & vbCrLf

                        ' show name and cd
                        If mshowCD <> ShortCutMcd Then
                            getMenuListTreeHtml = getMenuListTreeHtml & vbtab & vbtab & mlevel & getbrief(getres("menu_res", curmenu(4)), 20) & " <font color=blue>[" & curmenu(3) & "]</font></td>" & vbCrLf
                        Else
                            getMenuListTreeHtml = getMenuListTreeHtml & vbTab & vbTab & mlevel & getbrief(getres("menu_res", curmenu(4)), 20) & "</td>" & vbCrLf
                        End If

                        getMenuListTreeHtml = getMenuListTreeHtml & vbTab & "<td nowrap align=""center"" >" & DealEmptyStr(curmenu(10)) & "</td>" & vbCrLf
                        getMenuListTreeHtml = getMenuListTreeHtml & vbTab & "<td nowrap align=""center"" >" & DealEmptyStr(curmenu(11)) & "</td>" & vbCrLf
                        getMenuListTreeHtml = getMenuListTreeHtml & vbTab & "<td nowrap align=""center"" >" & DealEmptyStr(curmenu(9)) & "</td>" & vbCrLf
                        If mshowCD <> ShortCutMcd Then
                            getMenuListTreeHtml = getMenuListTreeHtml & vbTab & "<td nowrap align=""center"">" & DealEmptyStr(curmenu(8)) & "</td>" & vbCrLf
                        End If
                        getMenuListTreeHtml = getMenuListTreeHtml & vbTab & "<td nowrap align=""center"">" & curmenu(2) & "</td>" & vbCrLf
                        ' Level-3 entries get no add link, so new entries can only be created
                        ' beneath levels 1 and 2.
                        If curmenu(0) = "3" Then
                            getMenuListTreeHtml = getMenuListTreeHtml & vbTab & "<td nowrap align=""center"">&nbsp;</td>" & vbcrlf
                        Else
                            getMenuListTreeHtml = getMenuListTreeHtml & vbTab & "<td nowrap align=""center""><a href=""menu_edit.aspx?admin=" & Server.UrlEncode(Request.QueryString("admin") & "") & "&action=add&fl=Y&showcd=" & _
                                    Server.UrlEncode(mshowCD & "") & "&lmenucd=" & curmenu(3) & """>" & getRes("pdaily_res", "ptCATE_ADD") & "</a></td>" & vbcrlf
                        End If
                        Dim b_notperm
                        b_notperm = false
                        ' The showcd entry itself is shown with greyed edit and delete labels
                        ' instead of links.
                        if curmenu(3) = mshowCD then b_notperm = true
                        If b_notperm = true Then
                            getMenuListTreeHtml = getMenuListTreeHtml & vbTab & "<td nowrap align=""center""><font color=gray>" & getRes("pdaily_res", "msEDIT") & "</font></td>" & vbCrLf
                            getMenuListTreeHtml = getMenuListTreeHtml & vbTab & "<td nowrap align=""center""><font color=gray>" & getRes("pdaily_res", "msDELETE") & "</font></td>" & vbCrLf
                        Else
                            getMenuListTreeHtml = getMenuListTreeHtml & vbTab & "<td nowrap align=""center""><a href=""menu_edit.aspx?admin=" & Server.UrlEncode(Request.QueryString("admin") & "") & "&action=edit&fl=Y&showcd=" & _
                                    Server.UrlEncode(mshowCD & "") & "&lmenucd=" & curmenu(1) & "&menucd=" & curmenu(3) & """>" & getRes("pdaily_res", "msEDIT") & "</a></td>" & vbCrLf
                            getMenuListTreeHtml = getMenuListTreeHtml & vbTab & "<td nowrap align=""center""><a href=""menu_edit.aspx?admin=" & Server.UrlEncode(Request.QueryString("admin") & "") & "&action=delete&showcd=" & _
                                    Server.UrlEncode(mshowCD & "") & "&menucd=" & curmenu(3) & """ onclick=""return confirm('" & getRes("pub_res", "gsMSG_DELCONF") & "');"">" & getRes("pdaily_res", "msDELETE") & "</a></td>" & vbCrLf
                        End If
                        'admin control
                        If findmenudir("", curmenu(3), "up") = "" Or (mshowCD <> "" And curmenu(0) = "1") Or (GetCurLevel(mshowCD) = "2" And curmenu(0) = 2) Then
                            getMenuListTreeHtml = getMenuListTreeHtml & vbTab & "<td nowrap align=""center""><font color=gray>" & getRes("pman_res", "pm_up") & "</font></td>" & vbCrLf
                        Else
                            getMenuListTreeHtml = getMenuListTreeHtml & vbTab & "<td nowrap align=""center""><a href=""menu_list.aspx?" & getLastPCdUrl() & "&admin=" & Server.UrlEncode(Request.QueryString("admin") & "") & _
                                    "&type=up&pguid=" & Server.UrlEncode(pguid & "") & "&menucd=" & curmenu(3) & """ target=""freload"">" & getRes("pman_res", "pm_up") & "</a></td>" & vbCrLf
                        End If

                        ' Same rule as for up, but it checks for a sibling below and sends
                        ' type=down.
                        If findmenudir("", curmenu(3), "down") = "" Or (mshowCD <> "" And curmenu(0) = "1") Or (GetCurLevel(mshowCD) = "2" And curmenu(0) = 2) Then
                            getMenuListTreeHtml = getMenuListTreeHtml & vbTab & "<td nowrap align=""center""><font color=gray>" & getRes("pman_res", "pm_down") & "</font></td>" & vbCrLf
                        Else
                            getMenuListTreeHtml = getMenuListTreeHtml & vbTab & "<td nowrap align=""center""><a href=""menu_list.aspx?" & getLastPCdUrl() & "&admin=" & Server.UrlEncode(Request.QueryString("admin") & "") & "&type=down&pguid=" & _
                                    Server.UrlEncode(pguid & "") & "&menucd=" & curmenu(3) & """ target=""freload"">" & getRes("pman_res", "pm_down") & "</a></td>" & vbCrLf
                        End If

                        getMenuListTreeHtml = getMenuListTreeHtml & vbTab & "</tr>" & vbCrLf
                        Response.Write(getMenuListTreeHtml)
                        getMenuListTreeHtml = ""
                        k = k + 1
                    End If
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Builds the indent for a level. Level n gets n-1 copies of gsWSpace followed by gsLeftStart;
    ''' for level 3 that is two spaces and then the start marker. A level of 0 or less also yields
    ''' gsLeftStart alone.
    ''' </summary>
    Function mMenuLeftSpace(lcount)
        Dim msLeft, i
        If lcount = 1 Then
            msLeft = getres("pub_res", "gsLeftStart")
        Else
            For i = 1 To lcount - 1
                msLeft = msLeft & getres("pub_res", "gsWSpace")
            Next
            msLeft = msLeft & getres("pub_res", "gsLeftStart")
        End If
        mMenuLeftSpace = msLeft
    End Function

    '*************************************************
    '**        Find the parent menu code of a menu
    'sMenuCD menu code
    '*************************************************
    Function GetFatherCD(sMenuCD)
        ' Returns the parent code of the first entry matching sMenuCD. A top-level entry with an
        ' empty parent returns its own code, and an unknown code returns "". So applying it twice
        ' to a level-3 code gives its level-1 ancestor.
        Dim curmenu
        Dim mMenuTree, i, k
        GetFatherCD = ""
        mMenuTree = getMenuTree("")
        k = 0
        If IsArray(mMenuTree) Then
            For i = LBound(mMenuTree) To UBound(mMenuTree)
                curmenu = mMenuTree(i)
                If IsArray(curmenu) Then
                    If curmenu(3) = sMenuCD Then
                        If curmenu(1) <> "" Then
                            GetFatherCD = curmenu(1)
                            Exit For
                        Else
                            GetFatherCD = sMenuCD
                            Exit For
                        End If
                    End If
                End If
            Next
        End If

    End Function

    '*************************************************
    '**        Find the level of a menu
    'sMenuCD menu code
    '*************************************************
    Function GetCurLevel(sMenuCD)
        ' Returns the level stored at index 0 of the first matching entry, or "" when the code is
        ' not in the tree.
        Dim curmenu
        Dim mMenuTree, i
        mMenuTree = getMenuTree("")
        GetCurLevel = ""
        If IsArray(mMenuTree) Then
            For i = LBound(mMenuTree) To UBound(mMenuTree)
                curmenu = mMenuTree(i)
                If IsArray(curmenu) Then
                    If curmenu(3) = sMenuCD Then
                        GetCurLevel = curmenu(0)
                        Exit For
                    End If
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Returns copies of the tree entries that belong to the showcd branch, or all entries when
    ''' showcd is empty. c_f_cd is showcd's parent, or showcd itself at the top level. Included are
    ''' showcd, its children, and the level-1 entry c_f_cd with the level-2 and level-3 entries
    ''' beneath it. If nothing matches, the dynamic array is never sized and the result is an
    ''' uninitialised array.
    ''' </summary>
    Function GetMenuTree2()
        Dim m_menu_tree(), tmp_menu_tree
        Dim curmenu
        Dim ii, kk, ctf
        Dim c_f_cd
        ii = 0
        ctf = false
        c_f_cd = GetFatherCD(mshowCD)
        tmp_menu_tree = getMenuTree("")
        For kk = LBound(tmp_menu_tree) To UBound(tmp_menu_tree)
            curmenu = tmp_menu_tree(kk)
            If IsArray(curmenu) Then
                ctf = False
                If mshowCD <> "" Then
                    If mshowCD = "" Or curmenu(3) = mshowCD Or curmenu(1) = mshowCD _
                        Then
                        ctf = true
                    ElseIf curmenu(3) = c_f_cd And curmenu(0) = 1 Then
                        ctf = True
                    ElseIf curmenu(1) = c_f_cd And curmenu(0) = 2 Then
                        ctf = True
                    ElseIf GetFatherCD(GetFatherCD(curmenu(3))) = c_f_cd And curmenu(0) = 3 Then
                        ctf = True
                    End If
                Else
                    ctf = True
                End If
                If ctf = True Then
                    ReDim Preserve m_menu_tree(ii)
                    ' Clone gives a shallow copy of each entry array, so changes to the result's
                    ' slots do not reach the array returned by getMenuTree.
                    m_menu_tree(ii) = curmenu.Clone
                    ii = ii + 1
                End If
            End If
        Next
        GetMenuTree2 = m_menu_tree
    End Function
End Class
