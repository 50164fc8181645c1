' Bulk-creates user accounts from a block of comma-separated text and reports the result for each
' line as HTML. Page_Load first runs the header, login and "sys_uadmin" permission checks. For
' type "addm" it wraps the report from addm in a table stored in sHTML. For type "NT" it lists the
' server's WinNT user objects into sTextArea in the same six-field line format that addm parses.
' addm validates and saves every line inside one transaction on one connection, and commits only
' if no line was flagged.
Imports seldenix.common.utils
Imports seldenix.common.db

Public Class user_addtext
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' sTextArea is filled only by the NT listing; ret holds the last CheckUserData result from
    ''' addm.
    ''' </summary>
    Protected sTextArea, msSQL, msMsg, ret
    ''' <summary>
    ''' Overwritten for each accepted line in addm just before they are passed to CheckUserData and
    ''' UpdateData, so they only ever hold the most recent line.
    ''' </summary>
    Protected msucd, msuname, mspassword, msnt, msdepartment, mslevel, msstate, msicq, msoicq, msemail, mshomepage
    ''' <summary>
    ''' Visual Basic names are case-insensitive, so the shtml assignments in Page_Load write this
    ''' field; it stays unset unless type is "addm".
    ''' </summary>
    Protected sHTML
    Protected oUser As New seldenix.business.UserPage

#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动该行。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objMember, objUser
        Dim ntpath

        ' These run before either branch, so both actions need a logged-in user with the
        ' "sys_uadmin" permission.
        Call seldenix.common.utils.WriteAspHeader()
        Call seldenix.common.utils.LoginCheck()
        Call seldenix.common.utils.NoPermEnd("", "sys_uadmin")

        ' Request("type") is read from any request collection, so the value may come from the
        ' query string or the posted form.
        If Request("type") = "addm" Then
            shtml = ""
            shtml = shtml & "<table width=""85%"" align=""center"" cellPadding=""0"" cellSpacing=""0"" borderColorDark=""#ffffff"" borderColorLight=""#ffffff"" class=tb1>" & vbcrlf
            shtml = shtml & "<tr height=30><td width=""80%"" class=tdtitle>>>" & getRes("sysconfig_res", "strtextadd_result") & vbcrlf
            shtml = shtml & "</td></tr><tr><td width=""80%"" align=left valign=top>" & vbcrlf
            shtml = shtml & "<font color=red>" & vbcrlf
            ' addm does all the database work here; its report is placed inside the red font
            ' block, and it HTML-encodes the user codes it echoes.
            shtml = shtml & addm(Request.Form("tainfor")) & vbcrlf
            shtml = shtml & "</font></td></tr>" & vbcrlf
            shtml = shtml & "<tr><td width=""80%"" align=center><br><INPUT type=""button"" value=""" & getRes("pub_res", "gsBTN_BACK") & """ name=btnback class=btn onclick=""history.back()"">"
            shtml = shtml & "</td></tr><tr><td>&nbsp;</td></tr></table></BODY>" & vbcrlf
        End If

        If Request("type") = "NT" Then
            ' ADSI path for the local machine named by the SERVER_NAME variable of the request.
            ntpath = "WinNT://" & Request.ServerVariables("SERVER_NAME")

            objUser = GetObject(ntpath)
            ' Restricts the enumeration to objects of class "user".
            objUser.filter = New Object() {"user"}
            sTextArea = ""
            For Each objMember In objUser
                ' Repeats the account name in all six fields (code, password, name, NT account,
                ' department, email) so the text can be posted back to addm; a name with no "@"
                ' will fail addm's email check.
                sTextArea = sTextArea & objMember.name & "," & objMember.name & "," & objMember.name & "," & objMember.name & "," & objMember.name & "," & objMember.name & vbcrlf
            Next
        End If
    End Sub

    ''' <summary>
    ''' Weighted length: each character whose Asc value is outside 0–255 counts twice. For example,
    ''' "ab" followed by two such characters gives Len 4 plus 2, so 6; the 50 limits in addm apply
    ''' to this count.
    ''' </summary>
    Public Function strlength(ByVal str)
        Dim k, slen
        slen = Len(str)
        strlength = slen
        For k = 1 To slen
            If Asc(Mid(str, k, 1)) < 0 Or Asc(Mid(str, k, 1)) > 255 Then
                strlength = strlength + 1
            End If
        Next
    End Function

    Public Function addm(ByVal sUserList)
        Dim i, j, sFlag, nb, conn, sMsgConfirm2, ErrFlag2
        Dim aCase, line
        ' Splits on CRLF only, with no limit and a binary compare, so a line ending in a bare LF
        ' is not split.
        aCase = Split(sUserList, vbcrlf, -1, 0)
        sMsgConfirm2 = ""
        ' One connection and one transaction cover the whole batch; the outer Finally closes the
        ' connection on every path.
        conn = ConnectDb("")
        Try
        conn.BeginTrans()
        Try
        errflag2 = False
        For i = 0 To UBound(aCase)
            line = aCase(i)
            ' Skips blank lines by advancing i itself, so i + 1 still gives the line's position in
            ' the input; if the blank run reaches the last line, Exit For ends the whole loop.
            Do While Len(Trim(line)) = 0
                If i >= UBound(aCase) Then Exit For
                i = i + 1
                line = aCase(i)
            Loop

            nb = Split(line, ",", -1, 0)

            For j = 0 To UBound(nb)
                nb(j) = Trim(nb(j))
            Next

            sFlag = False

            ' Prior to add new user check if registered user count exceeds policy during registration
            msSQL = "select count(*) from sys_user where isvalid='Y' and ucd<>" & SqlEncodeUnicode("admin") & ""
            If getRegInfo("MaxUser") & "" <> "0" Then
                If oUser.getSQLCount3(conn, msSQL) >= CLng(getRegInfo("MaxUser")) Then
                    sMsgConfirm2 = sMsgConfirm2 & getRes("sysconfig_res", "msg_userfull") & ":" & getRes("sysconfig_res", "strtextadd_number") & (i + 1) & getRes("sysconfig_res", "strtextadd_row")
                    sMsgConfirm2 = sMsgConfirm2 & Server.HtmlEncode(nb(0)) & getRes("sysconfig_res", "strtextadd_erformat") & getRes("sysconfig_res", "strtextadd_counterr") & "<BR>" & vbCrLf
                    sFlag = True
                End If
            End If

            If sFlag = False Then
                ' Exactly six fields are required: "a,b,c" gives UBound 2 and a count error. A
                ' line with no commas echoes its whole text as nb(0).
                If UBound(nb) <> 5 Then
                    sMsgConfirm2 = sMsgConfirm2 & getRes("sysconfig_res", "strtextadd_number") & (i + 1) & getRes("sysconfig_res", "strtextadd_row")
                    sMsgConfirm2 = sMsgConfirm2 & Server.HtmlEncode(nb(0)) & getRes("sysconfig_res", "strtextadd_erformat") & getRes("sysconfig_res", "strtextadd_counterr") & "<BR>" & vbCrLf
                    sFlag = True
                Else
                    'Check ucd
                    If Len(nb(0)) = 0 Then
                        sMsgConfirm2 = sMsgConfirm2 & getRes("sysconfig_res", "strtextadd_number") & (i + 1) & getRes("sysconfig_res", "strtextadd_row")
                        sMsgConfirm2 = sMsgConfirm2 & Server.HtmlEncode(nb(0)) & getRes("sysconfig_res", "strtextadd_erformat") & getRes("sysconfig_res", "strsys_ucd") & getRes("sysconfig_res", "msg_nonull") & "<BR>" & vbCrLf
                        sFlag = True
                    End If

                    If strlength(nb(0)) > 50 Then
                        sMsgConfirm2 = sMsgConfirm2 & getRes("sysconfig_res", "strtextadd_number") & (i + 1) & getRes("sysconfig_res", "strtextadd_row")
                        sMsgConfirm2 = sMsgConfirm2 & Server.HtmlEncode(nb(0)) & getRes("sysconfig_res", "strtextadd_erformat") & getRes("sysconfig_res", "strsys_ucd") & getRes("pub_res", "gsMSG_TOOLONG") & "<BR>" & vbCrLf
                        sFlag = True
                    End If
                    ' The password may be empty and is only length-checked when present.
                    If Len(nb(1)) <> 0 Then
                        If strlength(nb(1)) > 50 Then
                            sMsgConfirm2 = sMsgConfirm2 & getRes("sysconfig_res", "strtextadd_number") & (i + 1) & getRes("sysconfig_res", "strtextadd_row")
                            sMsgConfirm2 = sMsgConfirm2 & Server.HtmlEncode(nb(0)) & getRes("sysconfig_res", "strtextadd_erformat") & getRes("sysconfig_res", "strpassword2") & getRes("pub_res", "gsMSG_TOOLONG") & "<BR>" & vbCrLf
                            sFlag = True
                        End If
                    End If
                    If Len(nb(2)) = 0 Then
                        sMsgConfirm2 = sMsgConfirm2 & getRes("sysconfig_res", "strtextadd_number") & (i + 1) & getRes("sysconfig_res", "strtextadd_row")
                        sMsgConfirm2 = sMsgConfirm2 & Server.HtmlEncode(nb(0)) & getRes("sysconfig_res", "strtextadd_erformat") & getRes("sysconfig_res", "strsys_uname") & getRes("sysconfig_res", "msg_nonull") & "<BR>" & vbCrLf
                        sFlag = True
                    End If
                    If strlength(nb(2)) > 50 Then
                        sMsgConfirm2 = sMsgConfirm2 & getRes("sysconfig_res", "strtextadd_number") & (i + 1) & getRes("sysconfig_res", "strtextadd_row")
                        sMsgConfirm2 = sMsgConfirm2 & Server.HtmlEncode(nb(0)) & getRes("sysconfig_res", "strtextadd_erformat") & getRes("sysconfig_res", "strsys_uname") & getRes("pub_res", "gsMSG_TOOLONG") & "<BR>" & vbCrLf
                        sFlag = True
                    End If
                    ' The NT account may be empty; only its length is checked.
                    If strlength(nb(3)) > 50 Then
                        sMsgConfirm2 = sMsgConfirm2 & getRes("sysconfig_res", "strtextadd_number") & (i + 1) & getRes("sysconfig_res", "strtextadd_row")
                        sMsgConfirm2 = sMsgConfirm2 & Server.HtmlEncode(nb(0)) & getRes("sysconfig_res", "strtextadd_erformat") & getRes("sysconfig_res", "strsys_ntaccount") & getRes("pub_res", "gsMSG_TOOLONG") & "<BR>" & vbCrLf
                        sFlag = True
                    End If
                    If Len(nb(4)) <> 0 Then
                        If strlength(nb(4)) > 50 Then
                            sMsgConfirm2 = sMsgConfirm2 & getRes("sysconfig_res", "strtextadd_number") & (i + 1) & getRes("sysconfig_res", "strtextadd_row")
                            sMsgConfirm2 = sMsgConfirm2 & Server.HtmlEncode(nb(0)) & getRes("sysconfig_res", "strtextadd_erformat") & getRes("sysconfig_res", "strsys_department") & getRes("pub_res", "gsMSG_TOOLONG") & "<BR>" & vbCrLf
                            sFlag = True
                        End If
                    End If
                    ' The email is optional, but when present it must contain "@" and stay within
                    ' 50.
                    If Len(nb(5)) <> 0 Then
                        If Instr(nb(5), "@") = 0 Then
                            sMsgConfirm2 = sMsgConfirm2 & getRes("sysconfig_res", "strtextadd_number") & (i + 1) & getRes("sysconfig_res", "strtextadd_row")
                            sMsgConfirm2 = sMsgConfirm2 & Server.HtmlEncode(nb(0)) & getRes("sysconfig_res", "strtextadd_erformat") & getRes("sysconfig_res", "strsys_uemail") & "<BR>" & vbCrLf
                            sFlag = True
                        End If
                        If strlength(nb(5)) > 50 Then
                            sMsgConfirm2 = sMsgConfirm2 & getRes("sysconfig_res", "strtextadd_number") & (i + 1) & getRes("sysconfig_res", "strtextadd_row")
                            sMsgConfirm2 = sMsgConfirm2 & Server.HtmlEncode(nb(0)) & getRes("sysconfig_res", "strtextadd_erformat") & getRes("sysconfig_res", "strsys_uemail") & getRes("pub_res", "gsMSG_TOOLONG") & "<BR>" & vbCrLf
                            sFlag = True
                        End If
                    End If

                End If
                ' Only lines that passed every format check reach the database.
                If sFlag = False Then
                    msucd = nb(0)
                    msuname = nb(2)
                    mspassword = nb(1)
                    msnt = nb(3)
                    msdepartment = nb(4)
                    mslevel = ""
                    msstate = "Y"
                    msicq = ""
                    msoicq = ""
                    msemail = nb(5)
                    mshomepage = ""

                    ' A result of -1 reports a duplicate user code, -2 a duplicate NT account, and
                    ' any other value goes on to UpdateData.
                    ret = oUser.CheckUserData(conn, "", msucd, msnt)
                    If ret = -1 Then
                        sMsgConfirm2 = sMsgConfirm2 & getRes("sysconfig_res", "strtextadd_number") & (i + 1) & getRes("sysconfig_res", "strtextadd_row")
                        sMsgConfirm2 = sMsgConfirm2 & Server.HtmlEncode(nb(0)) & getRes("sysconfig_res", "strtextadd_error")
                        ' SFormat fills the resource placeholders, and the literal two-character
                        ' "\n" sequences are removed before the text is written into the HTML
                        ' report.
                        sMsgConfirm2 = sMsgConfirm2 & replace(SFormat(getRes("sysconfig_res", "msUcdrepeat"), New Object() {Server.HtmlEncode(msucd), Server.HtmlEncode(msuname & ""), msstate & "", "Y"}), "\n", "") & "<BR>" & vbCrLf
                        sFlag = True
                    ElseIf ret = -2 Then
                        sMsgConfirm2 = sMsgConfirm2 & getRes("sysconfig_res", "strtextadd_number") & (i + 1) & getRes("sysconfig_res", "strtextadd_row")
                        sMsgConfirm2 = sMsgConfirm2 & Server.HtmlEncode(nb(0)) & getRes("sysconfig_res", "strtextadd_error")
                        sMsgConfirm2 = sMsgConfirm2 & replace(SFormat(getRes("sysconfig_res", "msNtrepeat"), New Object() {Server.HtmlEncode(msnt), Server.HtmlEncode(msuname & ""), msstate & "", "Y"}), "\n", "") & "<BR>" & vbCrLf
                        sFlag = True
                    Else
                        ' Level, ICQ fields and homepage are always empty and the state is "Y";
                        ' any non-empty return is treated as a failure for this line.
                        msMsg = oUser.UpdateData("", msucd, msuname, mspassword, msnt, msdepartment, mslevel, msstate, msicq, msoicq, msemail, mshomepage, conn)
                        If msMsg <> "" Then
                            sMsgConfirm2 = sMsgConfirm2 & getRes("sysconfig_res", "strtextadd_number") & (i + 1) & getRes("sysconfig_res", "strtextadd_row")
                            sMsgConfirm2 = sMsgConfirm2 & Server.HtmlEncode(nb(0)) & getRes("sysconfig_res", "strtextadd_error") & "<BR>" & vbCrLf
                            sFlag = True
                        End If

                    End If

                    If sFlag = False Then
                        sMsgConfirm2 = sMsgConfirm2 & getRes("sysconfig_res", "strtextadd_number") & (i + 1) & getRes("sysconfig_res", "strtextadd_row")
                        sMsgConfirm2 = sMsgConfirm2 & Server.HtmlEncode(nb(0)) & getRes("sysconfig_res", "strtextadd_addok") & "<BR>" & vbCrLf
                    End If
                End If
            End If
            ' One flagged line marks the whole batch, but the loop goes on so that every line is
            ' still reported.
            If sFlag Then
                ErrFlag2 = True
            End If
        Next
        If errflag2 Then
            ' Lines already written are rolled back, so every "added" message is replaced with the
            ' syntax-ok text to avoid claiming a save that was undone.
            sMsgConfirm2 = Replace(sMsgConfirm2, getRes("sysconfig_res", "strtextadd_addok"), getRes("sysconfig_res", "strtextadd_syntaxok"))
            conn.RollbackTrans()
        Else
            conn.CommitTrans()
        End If
        Catch
            ' Any exception rolls back everything this batch wrote and is rethrown unchanged;
            ' Finally still closes the connection.
            conn.RollbackTrans()
            Throw
        End Try
        Finally
            conn.Close()
        End Try

        ' The result is a chain of HTML fragments separated by <BR>, one or more per processed
        ' line.
        addm = sMsgConfirm2
    End Function

End Class
