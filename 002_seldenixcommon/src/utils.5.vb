' Tracks the logged-in user's last chosen project code and the return URL in session and query
' strings, and answers permission checks from comma-separated function-id strings. getLastPCd
' falls back to scanning the project lists when no code is stored, and setLastPCd writes a chosen
' code to both session and the sys_user table. Permission checks go through getPerm or getUPerm to
' getPermInfo, which caches in application state the strings that LoadPermInfo builds from the
' database.
Imports System.Web
Imports System.Web.UI.Page
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Web.Mail
Imports System.Net.Mail
Imports System.Xml.Serialization


Partial Public Module utils

#Region " login info "

  Public Function getLastPCd()
    Dim oProj, oUProjs, oUProj, oUProjRow, b_uproj, s_gguid
    Dim b_ok, b_found
    Dim s_lastpcd

    b_ok = True

    ' A lastpcd query value overrides the session value, but the project scan below still runs
    ' whenever the session value is empty.
    If HttpContext.Current.Request.QueryString("lastpcd") <> "" Then
      s_lastpcd = HttpContext.Current.Request.QueryString("lastpcd")
    Else
      s_lastpcd = getLoginInfo("lastpcd") & ""
    End If
    If s_lastpcd = "" Or getLoginInfo("lastpcd") & "" = "" Then

      s_gguid = getLoginInfo("gguid")
      oUProjs = getUProjList(s_gguid)
      oProj = getProjList()
      If IsArray(oProj) Then
        For Each oUProj In oProj
          b_uproj = oUProj(0)
          b_found = False
          ' Column 0 holds the project code. A project qualifies when column 6 is "Y" and either
          ' column 4 equals the user's gguid, the user holds g_pcheck, or the user's own project
          ' list has the code with flag "Y".
          If oUProj(4) = s_gguid And oUProj(6) = "Y" Then
            b_found = True
          ElseIf oUProj(6) = "Y" Then
            If getUPerm(s_gguid, "", "g_pcheck") Then
              b_found = True
              s_lastpcd = b_uproj
            ElseIf IsArray(oUProjs) Then
              For Each oUProjRow In oUProjs
                If oUProjRow(0) = b_uproj Then
                  If Not b_ok Or (b_ok And UCase(oUProjRow(1)) = "Y") Then
                    b_found = True
                  End If
                End If
              Next
            End If
          End If

          ' The first qualifying project with a non-empty code wins, so list order decides the
          ' default.
          If b_found Then
            s_lastpcd = b_uproj
            If s_lastpcd <> "" Then
              Exit For
            End If
          End If
        Next
      End If
    End If
    getLastPCd = s_lastpcd
  End Function

  Public Function setLastPCd(lastpcd)
    Dim b_ok
    b_ok = False
    ' b_ok stays False unless this call sets it, so an empty code always makes the function return
    ' False.
    If lastpcd <> "" Then
      getUProjListHtmlOptions(getLoginInfo("gguid"), lastpcd, "", True, b_ok)
    End If
    ' An empty code is stored as-is. A rejected code recurses with "" to clear it. An accepted
    ' code is written only when it differs from the session value.
    If lastpcd = "" Then
      setSessionInfo(CC_LOGININFO, "lastpcd", lastpcd)
      Dim s_sql, s_msg
      s_sql = "update sys_user set lastpcd=" & SqlEncodeUnicode(lastpcd) & " where gguid='" & Replace(getLoginInfo("guid") & "", "'", "''") & "'"
      s_msg = ""
      Call Database.ExecuteSQL(s_msg, s_sql)
    ElseIf Not b_ok Then
      Call setLastPCd("")
    ElseIf lastpcd <> getLoginInfo("lastpcd") Then
      setSessionInfo(CC_LOGININFO, "lastpcd", lastpcd)
      Dim s_sql, s_msg
      s_sql = "update sys_user set lastpcd=" & SqlEncodeUnicode(lastpcd) & " where gguid='" & Replace(getLoginInfo("guid") & "", "'", "''") & "'"
      s_msg = ""
      Call Database.ExecuteSQL(s_msg, s_sql)
    End If
    setLastPCd = b_ok
  End Function

  Public Sub ClearNormalSession()
    ' Session names are copied first so the overwrite loop does not run while the collection is
    ' being enumerated. For an empty session the array has no elements and both loops do nothing.
    Dim arrNames(HttpContext.Current.Session.Contents.Count - 1)
    Dim s_name As String
    Dim i
    For Each s_name In HttpContext.Current.Session.Contents
      arrNames(i) = s_name & ""
      i = i + 1
    Next
    For i = 0 To UBound(arrNames)
      ' Login entries (names starting with USERLOGIN) and the stored last project code survive.
      ' Every other entry is blanked, not removed.
      If Not (Left(arrNames(i) & "", Len("USERLOGIN")) = "USERLOGIN") And Not (arrNames(i) & "" = CC_LOGININFO & "_" & "lastpcd") Then
        HttpContext.Current.Session.Contents.Item(arrNames(i) & "") = ""
      End If
    Next
  End Sub

  Public Function getLastPCdUrl()
    Dim s_lastpcd
    s_lastpcd = getLastPCd()
    getLastPCdUrl = "lastpcd=" & SUrlEnc(s_lastpcd)
  End Function

  Public Function getReturnUrl()
    Dim s_url
    If HttpContext.Current.Request.ServerVariables("REQUEST_METHOD") = "POST" Then
      s_url = HttpContext.Current.Request.Form("url") & ""
    Else
      s_url = HttpContext.Current.Request.QueryString("url") & ""
    End If
    ' Removes a delete action from the return URL so that following it does not repeat the delete.
    s_url = Replace(s_url, "&act=del&", "&")
    If Not isLocalReturnUrl(CStr(s_url)) Then
      s_url = ""
    End If
    getReturnUrl = s_url
  End Function

  Private Function isLocalReturnUrl(ByVal s_url As String) As Boolean
    Dim i_colon As Integer, i_sep As Integer, o_uri As Uri = Nothing
    Dim c As Char
    ' An empty URL counts as local. Control characters, "//" and backslash-led forms are rejected
    ' because browsers may read them as another host.
    If s_url = "" Then Return True
    For Each c In s_url
      If AscW(c) < 32 Or AscW(c) = 127 Then Return False
    Next
    s_url = s_url.Trim()
    If s_url.StartsWith("//") Or s_url.StartsWith("/\") Or s_url.StartsWith("\") Then
      Return False
    End If
    i_colon = s_url.IndexOf(":"c)
    ' A colon before any '/', '?', '#' or '\' marks a scheme. For example, "mailto:x" fails the
    ' http/https test, while "list.aspx?t=1:2" has its colon after '?' and is treated as relative.
    If i_colon >= 0 Then
      i_sep = s_url.IndexOfAny(New Char() {"/"c, "?"c, "#"c, "\"c})
      If i_sep < 0 Or i_colon < i_sep Then
        If Uri.TryCreate(s_url, UriKind.Absolute, o_uri) Then
          ' Absolute URLs pass only with an http or https scheme and a host equal, ignoring case,
          ' to the current request's host.
          Return (o_uri.Scheme = Uri.UriSchemeHttp Or o_uri.Scheme = Uri.UriSchemeHttps) _
            And String.Compare(o_uri.Host, HttpContext.Current.Request.Url.Host, True) = 0
        End If
        Return False
      End If
    End If
    Return True
  End Function

  Public Function getReturnUrlUrl()
    getReturnUrlUrl = "url=" & SUrlEnc(getReturnUrl())
  End Function

  Public Function LoadLoginInfo(scode)
    Dim rs, s_sql, s_msg
    Dim v_rtn, x

    s_sql = "select * from sys_user where gguid='" & Replace(getSessionInfo("USERLOGIN", "guid") & "", "'", "''") & "'"
    s_msg = ""
    Database.OpenDbRst(s_msg, s_sql, rs, False)
    ' Every column of the user's row is copied into login session info. The value of the column
    ' named scode is returned, or Empty if there is no row or no such column.
    If Not rs.Eof Then
      For Each x In rs.Fields
        If x.name = scode Then
          v_rtn = x.value
        End If
        setSessionInfo(CC_LOGININFO, x.name, x.value)
      Next
    End If
    rs.Close()
    rs = Nothing
    LoadLoginInfo = v_rtn
  End Function

  Public Function resetLoginInfo(scode)
    If scode = "" Then
      clearSessionInfo(CC_LOGININFO)
    Else
      removeSessionInfo(CC_LOGININFO, scode)
    End If
  End Function

#End Region


  Public Function getPerm(pguid, funcid)
    ' The ADMIN user code bypasses checks only outside a project.
    If UCase(getLoginInfo("ucd")) = "ADMIN" And pguid = "" Then
      getPerm = True
    Else
      getPerm = getUPerm("", pguid, funcid)
    End If
  End Function

  Public Function getUPerm(uguid, pguid, funcid)
    Dim s_perm, b_rtn

    If uguid = "" Then
      uguid = getLoginInfo("guid")
    End If

    s_perm = getPermInfo(uguid, pguid)
    b_rtn = HasValueInString(s_perm, funcid)

    ' padmin, tadmin and sadmin compare the user with the project's stored owner value. sadmin
    ' returns at once, with no fallbacks. Other function ids not containing "_no" are also granted
    ' to the project's padmin.
    If pguid <> "" Then
      If funcid = "padmin" Then
        b_rtn = (uguid = getProjValue(pguid, "padmin"))
      ElseIf funcid = "tadmin" Then
        b_rtn = (uguid = getProjValue(pguid, "tadmin"))
      ElseIf funcid = "sadmin" Then
        b_rtn = (uguid = getProjValue(pguid, "sadmin"))
        getUPerm = b_rtn
        Exit Function
      End If
      If Not b_rtn Then
        If InStr(funcid, "_no") <= 0 Then
          b_rtn = (uguid = getProjValue(pguid, "padmin"))
        End If
      End If
    End If


    ' The fallback reads the logged-in user's global permissions. g_admin grants everything
    ' outside projects, while g_pcheck grants project functions ending in BROW in any case, e.g.
    ' "docbrow" but not "docedit".
    If Not b_rtn Then
      s_perm = getPermInfo("", "")
      If pguid = "" Then
        b_rtn = HasValueInString(s_perm, "g_admin")
      Else
        b_rtn = HasValueInString(s_perm, "g_pcheck")
        If b_rtn And UCase(Right(funcid, 4)) = "BROW" Then
          b_rtn = True
        Else
          b_rtn = False
        End If
      End If
    End If

    getUPerm = b_rtn
  End Function

  Public Sub NoPermEnd(pguid, funcid)
    If Not getPerm(pguid, funcid) Then
      HttpContext.Current.Response.Redirect("/" & getSiteNm() & "/noperm.aspx?pguid=" & SUrlEnc(pguid) & "&funcid=" & SUrlEnc(funcid))
      HttpContext.Current.Response.End()
    End If
  End Sub

  Public Sub PermEnd(pguid, funcid)
    Dim s_perm, b_rtn, s_uguid
    s_uguid = getLoginInfo("guid")

    ' Unlike NoPermEnd, this redirects when the user does hold funcid, and it flags the redirect
    ' with permend=y.
    s_perm = getPermInfo(s_uguid, pguid)
    b_rtn = HasValueInString(s_perm, funcid)

    If b_rtn Then
      HttpContext.Current.Response.Redirect("/" & getSiteNm() & "/noperm.aspx?pguid=" & SUrlEnc(pguid) & "&funcid=" & SUrlEnc(funcid) & "&permend=y")
      HttpContext.Current.Response.End()
    End If
  End Sub

  Public Function getPermInfo(uguid, pguid)
    Dim s_perm, s_uguid
    If uguid = "" Then
      s_uguid = getLoginInfo("gguid")
    Else
      s_uguid = uguid
    End If
    s_perm = getAppInfo(CC_PERM, makeKey(s_uguid, pguid))
    ' A cache miss loads the string from the database and stores it in application state for later
    ' calls.
    If s_perm Is Nothing Then
      s_perm = LoadPermInfo(s_uguid, pguid)
      setAppInfo(CC_PERM, s_uguid & "_" & pguid, s_perm)
    End If
    getPermInfo = s_perm
  End Function

  Public Function LoadPermInfo(uguid, pguid)
    Dim s_val, o_rs, s_sql, s_msec
    s_val = ""
    ' is pmember
    If pguid <> "" Then
      s_sql = "select count(*) from sys_pmember where pguid='" & Replace(pguid & "", "'", "''") & "' and uguid='" & Replace(uguid & "", "'", "''") & "' and isvalid='Y'"
      s_msec = ""
      ' Membership is checked first. A non-member of the project gets an empty string, because the
      ' permission query below then never runs.
      If Database.getSQLCount2(s_msec, s_sql) > 0 Then
        If s_val <> "" Then
          s_val = s_val & ","
        End If
        s_val = s_val & "pmember"
      End If
    End If

    'get permission
    If pguid = "" Or s_val <> "" Then
      s_sql = "select funcid from sys_permission where uguid='" & Replace(uguid & "", "'", "''") & "' and pguid='" & Replace(pguid & "", "'", "''") & "' order by funcid"
      s_msec = ""
      Database.OpenDbRst(s_msec, s_sql, o_rs, False)
      ' Builds "pmember,f1,f2" for a project member or "f1,f2" globally, with the function ids
      ' sorted.
      While Not o_rs.Eof
        If s_val <> "" Then
          s_val = s_val & ","
        End If
        s_val = s_val & CStr(o_rs.Fields("funcid").value & "")
        o_rs.MoveNext()
      End While
      o_rs.Close()
      o_rs = Nothing
    End If

    LoadPermInfo = s_val
  End Function

End Module
