' Renders a per-menu usage survey for the logged-in user and stores the answers.
' getMenuListTreeHtml walks the menu tree and writes one table row per visible entry straight to
' the response. For each level-3 entry it emits radio choices A to D, a 1–5 satisfaction list and
' the tally of answers from all users, and getUserMenuLevel preselects the user's earlier choice.
' Each such row also emits a hidden menucd input, so on submit Page_Load receives the comma-joined
' list of rendered codes and updates or inserts one _research row per code for this user.
' GetFatherCD and mMenuLeftSpace supply the branch filtering and the indentation.
Imports system.data
Imports system.data.sqlclient
Imports seldenix.common
Imports seldenix.business

Public Class module_research
    Inherits System.Web.UI.Page
#Region " WebForm Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Late-bound fields. sMsg receives the success text after a save, and mshowCD picks the branch
    ''' of the menu tree to render, where an empty value shows every flagged entry.
    ''' </summary>
    Protected msMsg, sMsg, mPguid, strHtml, mshowCD
    ''' <summary>
    ''' When mshowCD equals this code, the name cell is closed without a trailing space; within this
    ''' class that is its only effect.
    ''' </summary>
    Protected Const ShortCutMcd = "HOME_MENU"
    Protected sUguid As String
    ''' <summary>
    ''' Label texts for the survey: Frequently, Commonly, Never and Noperm label choices A, B, C and
    ''' D, and Subtotal heads the totals row.
    ''' </summary>
    Protected title As String = "ALESH功能使用情况调查表"
    Protected Frequently As String = "经常使用"
    Protected Commonly As String = "偶尔使用"
    Protected Never As String = "从不使用"
    Protected Noperm As String = "没权限"
    Protected Score As String = "满意度（5最高，1最低）"
    Protected memo As String = "建议或意见"
    Protected current As String = "当前投票数"
    ''' <summary>
    ''' The \n stays as two literal characters, since VB string literals have no escape sequences.
    ''' </summary>
    Protected Success As String = "投票成功，谢谢您的配合。\n祝您工作顺利。"
    Protected Subtotal As String = "总计"
    Protected Description As String = "* 为了Alesh产品能够有更好的发展，请认真完成本调查，本调查结果不会作为员工评价的依据。"
    ''' <summary>
    ''' Filled ByRef by getUserMenuLevel for each level-3 row, so after rendering it holds the memo
    ''' stored on the last such row for this user.
    ''' </summary>
    Protected thememo As String = ""

    ''' <summary>
    ''' The login check runs before anything else. Saving happens only when the post carries
    ''' issubmit=Y and at least one menucd value.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()

        ' Appending an empty string turns a missing login value into "" rather than Nothing.
        sUguid = utils.getLoginInfo("gguid") & ""


        Dim i, sql, uguid, findone, rs, substr
        If Request.Form("issubmit") & "" = "Y" Then
            If Request.Form("menucd") & "" <> "" Then

                ' Several inputs share the name menucd, so the value arrives comma-joined; "M1,M2"
                ' gives two iterations, one per level-3 row that was rendered.
                substr = Split(Request.Form("menucd") & "", ",")
                For Each i In substr
                    ' Looks up this user's existing answer for the menu, so a resubmission updates
                    ' that row instead of adding another.
                    sql = "select gguid from _research where uguid=" & utils.SqlEncode(sUguid) & " and menucd=" & utils.SqlEncodeUnicode(i)
                    findone = ""
                    ' A nonzero status writes the error text and ends the response, abandoning the
                    ' remaining codes; rows already saved in earlier iterations stay.
                    If db.OpenDbRst(findone, sql, rs, False) <> 0 Then
                        HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
                        HttpContext.Current.Response.End()
                    End If
                    If Not rs.Eof Then
                        uguid = rs("gguid").Value & ""
                        ' The radio group is named by the menu code and the list by code plus
                        ' _satisfaction. Memo comes from one shared field, so every row saved in a
                        ' single submit gets the same memo. With no radio checked, thelevel is
                        ' stored empty.
                        sql = "update _research set thelevel=" & utils.SqlEncodeUnicode(Request.Form(i) & "") & ",satisfaction=" & utils.SqlEncodeUnicode(Request.Form(i & "_satisfaction") & "") & ",memo=" & utils.SqlEncodeUnicode(Request.Form("memo") & "") & " where gguid=" & utils.SqlEncode(uguid)
                    Else
                        ' A new row gets a fresh key from GetGGUID, while uguid holds the user key
                        ' in the inserted values.
                        uguid = utils.GetGGUID()
                        sql = "insert into _research(gguid,uguid,menucd,thelevel,satisfaction,memo) values (" & utils.SqlEncode(uguid) & "," & utils.SqlEncode(sUguid) & "," & utils.SqlEncodeUnicode(i) & "," & utils.SqlEncodeUnicode(Request.Form(i) & "") & "," & utils.SqlEncodeUnicode(Request.Form(i & "_satisfaction") & "") & "," & utils.SqlEncodeUnicode(Request.Form("memo") & "") & ")"
                    End If
                    findone = ""
                    If db.ExecuteSQL(findone, sql) <> 0 Then
                        HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
                        HttpContext.Current.Response.End()
                    End If
                Next
                ' Reached only after every posted code was saved without error.
                sMsg = Success
            End If
        End If
    End Sub

#Region "菜单操作员工的权限"
    ''' <summary>
    ''' Writes its rows directly with Response.Write and returns an empty string, so callers must
    ''' call it where the rows belong rather than use its result. pguid selects the menu tree and
    ''' the permission lookups.
    ''' </summary>
    Function getMenuListTreeHtml(ByVal pguid) As Object
        Dim k, j, i, bShow, menu
        Dim fatherCD = Me.GetFatherCD(mshowCD)
        Response.Write("")
        Dim innum = 0
        '2.做权限菜单数
        Dim adminProj
        adminProj = utils.getPerm(pguid, "padmin") Or utils.getPerm(pguid, "proj_mod_admin")
        ' Each entry is an array: index 0 is the level, 1 the parent code, 2 a Y flag, 3 the menu
        ' code and 4 the resource key of its name.
        menu = utils.getMenuTree(pguid)
        Dim s, findone
        If IsArray(menu) Then
            For i = LBound(menu, 1) To UBound(menu, 1)
                j = menu(i)
                If IsArray(j) Then
                    bShow = False
                    ' Only entries flagged Y appear. They show when no branch is selected, when
                    ' the entry is the selected code or its direct child, or when it is a level-3
                    ' entry whose parent's parent is the selected code.
                    If j(2) & "" = "Y" Then
                        If mshowCD = "" Or j(3) = mshowCD Then
                            bShow = True
                        ElseIf j(1) = mshowCD Then
                            bShow = True
                        ElseIf Me.GetFatherCD(j(1)) = mshowCD And j(0) = 3 Then
                            bShow = True
                        End If
                    End If
                    If bShow Then
                        ' Odd indexes get the td1 stripe class, and the row id carries the index
                        ' for the highlight handlers.
                        If i Mod 2 <> 0 Then
                            s = s & "<tr class=""td1"" id=td" & i & " OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','td1')"">" & vbCrLf
                        Else
                            s = s & "<tr id=td" & i & " OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','')"">" & vbCrLf
                        End If
                        k = ""
                        ' Level 1 gets a bullet image; deeper levels get indentation from
                        ' mMenuLeftSpace.
                        If j(0) = 1 Then
                            k = "<img src=""../images/point.gif"" WIDTH=""13"" HEIGHT=""13"">&nbsp;"
                        Else
                            k = mMenuLeftSpace(j(0))
                        End If
                        s = s & vbTab & "<td nowrap align=""left"" title=" & j(3) & ">" & vbCrLf
                        If mshowCD <> ShortCutMcd Then
                            ' The name is the resource text shortened to 20 by GetBrief, with the
                            ' menu code as tooltip.
                            s = s & vbTab & vbTab & k & utils.GetBrief(utils.getRes("menu_res", j(4)), 20) & " </td>" & vbCrLf
                        Else
                            s = s & vbTab & vbTab & k & utils.GetBrief(utils.getRes("menu_res", j(4)), 20) & "</td>" & vbCrLf
                        End If
                        ' Only level-3 entries can be voted on. Other entries get five blank cells
                        ' so the columns stay aligned.
                        If j(0) & "" = "3" Then
                            Dim satisfaction As String
                            ' Returns the user's earlier level, defaulting to D, and sets
                            ' satisfaction and the thememo field through ByRef.
                            Dim Myvote As String = Me.getUserMenuLevel(sUguid, j(3) & "", satisfaction, thememo)
                            ' This hidden menucd input is what puts the code into the posted list
                            ' that Page_Load saves.
                            s = s & "<td nowrap align=""center""><input type=hidden id=menucd name=menucd value=""" & j(3) & """><input type=radio "
                            If Myvote = "A" Then
                                s = s & " checked "
                            End If
                            s = s & "id='" & j(3) & "_A' name='" & j(3) & "' value='A'></input>" & Frequently & "("
                            findone = ""
                            ' Each count covers all users for this menu code and choice, one query
                            ' per choice.
                            s = s & db.getSQLCount2(findone, "select count(*) from _research where menucd=" & utils.SqlEncodeUnicode(j(3) & "") & " and thelevel=" & utils.SqlEncodeUnicode("A")) & ")"
                            s = s & "</td>" & vbCrLf
                            s = s & "<td nowrap align=""center""><input type=radio "
                            If Myvote = "B" Then
                                s = s & " checked "
                            End If
                            s = s & "id='" & j(3) & "_B' name='" & j(3) & "' value='B'></input>" & Commonly & "("
                            findone = ""
                            s = s & db.getSQLCount2(findone, "select count(*) from _research where menucd=" & utils.SqlEncodeUnicode(j(3) & "") & " and thelevel=" & utils.SqlEncodeUnicode("B")) & ")"
                            s = s & "</td>" & vbCrLf
                            s = s & "<td nowrap align=""center""><input type=radio "
                            If Myvote = "C" Then
                                s = s & " checked "
                            End If
                            s = s & "id='" & j(3) & "_C' name='" & j(3) & "' value='C'></input>" & Never & "("
                            findone = ""
                            s = s & db.getSQLCount2(findone, "select count(*) from _research where menucd=" & utils.SqlEncodeUnicode(j(3) & "") & " and thelevel=" & utils.SqlEncodeUnicode("C")) & ")"
                            s = s & "</td>" & vbCrLf
                            s = s & "<td nowrap align=""center""><input type=radio "
                            If Myvote = "D" Then
                                s = s & " checked "
                            End If
                            s = s & "id='" & j(3) & "_D' name='" & j(3) & "' value='D'></input>" & Noperm & "("
                            findone = ""
                            s = s & db.getSQLCount2(findone, "select count(*) from _research where menucd=" & utils.SqlEncodeUnicode(j(3) & "") & " and thelevel=" & utils.SqlEncodeUnicode("D")) & ")"
                            s = s & "</td>" & vbCrLf
                            s = s & "<td nowrap align=""center""><select  "
                            ' Named code_satisfaction to match what Page_Load reads. The option
                            ' equal to the stored score, 5 by default, is preselected.
                            s = s & "id='" & j(3) & "_1_5' name='" & j(3) & "_satisfaction'></input>"
                            If satisfaction = "5" Then
                                s = s & "<option value=5 selected>5</option>"
                            Else
                                s = s & "<option value=5>5</option>"
                            End If
                            If satisfaction = "4" Then
                                s = s & "<option value=4 selected>4</option>"
                            Else
                                s = s & "<option value=4>4</option>"
                            End If
                            If satisfaction = "3" Then
                                s = s & "<option value=3 selected>3</option>"
                            Else
                                s = s & "<option value=3>3</option>"
                            End If
                            If satisfaction = "2" Then
                                s = s & "<option value=2 selected>2</option>"
                            Else
                                s = s & "<option value=2>2</option>"
                            End If
                            If satisfaction = "1" Then
                                s = s & "<option value=1 selected>1</option>"
                            Else
                                s = s & "<option value=1>1</option>"
                            End If
                            s = s & "</select>"
                            s = s & "</td>" & vbCrLf
                        Else
                            s = s & vbTab & "<td nowrap align=""center"" >&nbsp;</td>" & vbCrLf
                            s = s & vbTab & "<td nowrap align=""center"" >&nbsp;</td>" & vbCrLf
                            s = s & vbTab & "<td nowrap align=""center"" >&nbsp;</td>" & vbCrLf
                            s = s & vbTab & "<td nowrap align=""center"" >&nbsp;</td>" & vbCrLf
                            s = s & vbTab & "<td nowrap align=""center"" >&nbsp;</td>" & vbCrLf
                        End If

                        s = s & "</tr>" & vbCrLf
                        ' Each row is flushed at once and s is cleared, so s never holds more than
                        ' one row.
                        Response.Write(s)
                        s = ""
                        innum = (innum + 1)
                    End If
                End If
            Next
        End If

        ' After the loop i is one past the last index; indexes 0 to 9 leave i at 10, giving a
        ' plain totals row. If no array came back, i is still empty and Mod yields 0.
        If (i Mod 2) <> 0 Then
            s = s & "<tr class=""td1"" id=td" & i & " OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','td1')"">" & vbCrLf
        Else
            s = s & "<tr id=td" & i & " OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','')"">" & vbCrLf
        End If
        s = s & "<td nowrap align=""center""><b>" & Subtotal & "</b></td>"
        s = s & "<td nowrap align=""center""><b>" & Frequently & "("
        findone = ""
        ' Totals count every _research row with that level across all menus and users.
        s = s & db.getSQLCount2(findone, "select count(*) from _research where thelevel=" & utils.SqlEncodeUnicode("A")) & ")</b></td>"
        s = s & "<td nowrap align=""center""><b>" & Commonly & "("
        findone = ""
        s = s & db.getSQLCount2(findone, "select count(*) from _research where thelevel=" & utils.SqlEncodeUnicode("B")) & ")</b></td>"
        s = s & "<td nowrap align=""center""><b>" & Never & "("
        findone = ""
        s = s & db.getSQLCount2(findone, "select count(*) from _research where thelevel=" & utils.SqlEncodeUnicode("C")) & ")</b></td>"
        s = s & "<td nowrap align=""center""><b>" & Noperm & "("
        findone = ""
        s = s & db.getSQLCount2(findone, "select count(*) from _research where thelevel=" & utils.SqlEncodeUnicode("D")) & ")</b></td>"
        s = s & vbTab & "<td nowrap align=""center"" >&nbsp;</td>" & vbCrLf
        s = s & "</tr> "
        Response.Write(s)
        s = ""
        ' s was cleared above, so the function always returns an empty string.
        getMenuListTreeHtml = s
    End Function

    ''' <summary>
    ''' Reads this user's stored answer for one menu code. It returns the level and passes
    ''' satisfaction and memo out through the ByRef arguments.
    ''' </summary>
    Public Function getUserMenuLevel(ByVal uguid As String, ByVal menucd As String, ByRef satisfaction As String, ByRef thememo As String) As String
        Dim sql, rs, findone
        getUserMenuLevel = ""
        sql = "select thelevel ,satisfaction,memo from _research where uguid=" & utils.SqlEncode(uguid) & " and menucd=" & utils.SqlEncodeUnicode(menucd)
        findone = ""
        ' A database error ends the whole response, not just this lookup.
        If db.OpenDbRst(findone, sql, rs, False) <> 0 Then
            HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            HttpContext.Current.Response.End()
        End If
        If Not rs.Eof Then

            getUserMenuLevel = rs("thelevel").Value & ""
            satisfaction = rs("satisfaction").Value & ""
            thememo = rs("memo").Value & ""
        Else
            ' With no row yet, choice D and satisfaction 5 are what the form preselects.
            getUserMenuLevel = "D"
            satisfaction = "5"
            thememo = ""
        End If

        ' A stored empty level, as from a submit with no radio checked, also falls back to D, and
        ' an empty satisfaction falls back to 5.
        If getUserMenuLevel & "" = "" Then
            getUserMenuLevel = "D"
        End If

        If satisfaction & "" = "" Then
            satisfaction = "5"
        End If
    End Function

    ''' <summary>
    ''' Builds indentation from resource texts: lcount 3 gives two gsWSpace pieces and then
    ''' gsLeftStart, while 1 or less gives gsLeftStart alone.
    ''' </summary>
    Function mMenuLeftSpace(ByVal lcount)
        Dim i, str
        If lcount = 1 Then
            str = utils.getRes("pub_res", "gsLeftStart")
        Else
            For i = 1 To (lcount - 1)
                str = str & utils.getRes("pub_res", "gsWSpace")
            Next
            str = str & utils.getRes("pub_res", "gsLeftStart")
        End If
        mMenuLeftSpace = str
    End Function

    ''' <summary>
    ''' Scans the menu tree for the first entry whose code equals sMenuCD. It returns that entry's
    ''' parent code, the code itself when the parent is empty, or an empty string when nothing
    ''' matches.
    ''' </summary>
    Function GetFatherCD(ByVal sMenuCD)
        Dim i, j, TmpCD
        GetFatherCD = ""
        ' Called with an empty argument, unlike the pguid used when rendering the rows.
        j = utils.getMenuTree("")
        Dim k = 0
        If IsArray(j) Then
            For i = LBound(j, 1) To UBound(j, 1)
                TmpCD = j(i)
                If IsArray(TmpCD) Then
                    If TmpCD(3) = sMenuCD Then
                        If TmpCD(1) <> "" Then
                            GetFatherCD = TmpCD(1)
                        Else
                            GetFatherCD = sMenuCD
                        End If
                        Exit For
                    End If
                End If
            Next
        End If
    End Function
#End Region


End Class
