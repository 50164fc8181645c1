Imports System.Web
Imports System.Web.UI
Imports seldenix.common

Public Class login
Inherits Page

    ''' <summary>
    ''' Returns an empty string on success and sets sguid to the user's gguid; any non-empty return
    ''' is a failure message, and sguid is left unchanged on that path.
    ''' </summary>
    Public Function checkUser(ByRef suser As String, ByRef spwd As String, ByRef sguid As String) As Object
        Dim rst
        Dim tmsg As Object = ""
        Dim sql
        ' The marker user name "__NTLOGIN__" makes spwd carry an account name that is matched
        ' against ntaccount, and this path skips the password comparison below.
        If suser = "__NTLOGIN__" Then
            sql = "select gguid, ucd, pwd, isvalid from sys_user where ntaccount=" & SqlEncodeUnicode(spwd) & ""
        Else
            sql = "select gguid, ucd, pwd, isvalid from sys_user where ucd=" & SqlEncodeUnicode(suser) & ""
        End If
        Database.OpenDbRst("", sql, rst, False)
        If rst.Eof Then
            If suser = "__NTLOGIN__" Then
                tmsg = getRes("login_res", "msLOGIN_FAIL3") & ":" & spwd
            Else
                tmsg = getRes("login_res", "msLOGIN_FAIL1") & ":" & suser
            End If
            rst = Nothing
            Return tmsg
        End If
        If suser <> "__NTLOGIN__" Then
            ' The stored pwd is compared as a string with DordatraEncode of the entered password;
            ' the appended "" makes each side a string before comparing.
            If rst.fields("pwd").Value.ToString & "" <> DordatraEncode(spwd) & "" Then
                tmsg = getRes("login_res", "msLOGIN_FAIL2")
                rst = Nothing
                Return tmsg
            End If
        End If
        If rst.fields("isvalid").Value.ToString & "" <> "Y" Then
            tmsg = getRes("login_res", "msLOGIN_FAILLVALID")
            rst = Nothing
            Return tmsg
        End If
        ' This runs when sys_allowmlogin is not "Y" or TimeOut is true; it rejects the login only
        ' if a different session holds an ONLINE entry whose element 1 equals this user's gguid.
        If Not getConfigInfo("sys_allowmlogin") = "Y" _
        Or CBool(getRegInfo("TimeOut")) Then
            Dim ols
            Dim o
            Dim m
            ols = getOnlineList()
            For Each m In ols
                o = getAppInfo("ONLINE", m)
                If o IsNot Nothing Then
                    If o(1) = rst.fields("gguid").value.ToString & "" Then
                        If m = HttpContext.Current.Session.SessionID Then
                            Exit For
                        Else
                            o = Nothing
                            tmsg = getRes("login_res", "msLOGIN_FAIL_MLOGIN")
                            rst = Nothing
                            Return tmsg

                        End If
                    End If
                End If
            Next

        End If
        ' While sys_status is not "Y", only the user code ADMIN (any case) or holders of g_admin
        ' may log in.
        If getConfigInfo("sys_status") <> "Y" Then
            If UCase(rst.fields("ucd").value.ToString & "") <> "ADMIN" Then
                If Not getUPerm(rst.fields("gguid").value.ToString & "", "", "g_admin") Then
                    tmsg = getRes("login_res", "msLOGIN_FAIL_SYSSTATUS")
                    rst = Nothing
                    Return tmsg
                End If
            End If
        End If
        sguid = rst.fields("gguid").value.ToString & ""
        rst = Nothing
        Return tmsg
    End Function

    Public Function checkOnline() As Object
        Dim tmsg As Object = ""
        Dim m = CLng(getRegInfo("MaxOnline"))
        Dim ols
        Dim vCount
        ' A MaxOnline of 0 turns the limit off.
        If m & "" <> "0" Then
            ols = getOnlineList()
            ' With three sessions listed, UBound is 2 and vCount is 3, so a MaxOnline of 3 already
            ' refuses the next login.
            vCount = UBound(ols) + 1
            If vCount >= m Then
                tmsg = SFormat1(getRes("login_res", "msLOGIN_FAIL_MAXONLINE"), vCount)
            End If
        End If
        Return tmsg
    End Function
    Public Function checkRegister() As Object
        Dim tmsg As Object = ""
        Dim m = getRegInfo("Expired")

        ' The warning is returned when Expired converts to False.
        If Not CBool(m) Then
            tmsg = getRes("login_res", "msLOGIN_WARN_REGISTER")
        End If
        Return tmsg
    End Function
End Class
