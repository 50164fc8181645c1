' Reads project, project-version and project-module records from the sys_project, sys_pver and
' sys_pmodule tables and keeps them in an application-level cache keyed by a category constant
' plus a project GUID or makeKey of project and child GUIDs. Each get function checks the cache
' through getAppInfo first and falls back to the matching Load function, which queries the
' database. The reset functions remove cache entries so the next get reloads them. Single-field
' lookups combine a cached row with CodeToIndex, which maps a column code to a position in that
' row.
Imports System.Security.Cryptography

Partial Public Module utils


  ''' <summary>
  ''' Returns one 8-element string array per project, ordered by pname; callers read fields by
  ''' position, so the Af index order must stay fixed.
  ''' </summary>
  Function LoadProjList()
    Dim Af(7), Bf(), c, rst, strSql
    strSql = "select gguid, pcd, pname, pstatus, padmin, tadmin, isvalid,sadmin from sys_project order by pname"
    Call OpenDbRst("", strSql, rst, False)
    ' An empty result gives ReDim Bf(-1), which is a zero-length array.
    ReDim Bf(rst.RecordCount - 1)
    c = 0
    While Not rst.Eof


      Af(0) = rst.Fields("gguid").Value.ToString
      Af(1) = rst.Fields("pcd").Value.ToString
      Af(2) = rst.Fields("pname").Value.ToString
      Af(3) = rst.Fields("pstatus").Value.ToString
      Af(4) = rst.Fields("padmin").Value.ToString
      Af(5) = rst.Fields("tadmin").Value.ToString
      Af(6) = rst.Fields("isvalid").Value.ToString
      Af(7) = rst.Fields("sadmin").Value.ToString
      ' Af is reused for every row, so it must be cloned; storing Af itself would leave every slot
      ' sharing the last row's values.
      Bf(c) = Af.Clone
      c = c + 1
      rst.MoveNext()
    End While
    rst = Nothing
    LoadProjList = Bf
  End Function

  Function resetProjInfo(ByVal pguid)
    ' Drops both this project's row and the whole project list, so either can reload with fresh
    ' data.
    Call removeAppInfo(CC_PROJINFO, pguid)
    Call removeAppInfo(CC_PROJLIST, "")
  End Function

  Function getProjVerInfo(ByVal pguid, ByVal vguid)

    getProjVerInfo = getAppInfo(CC_PROJVER, makeKey(pguid, vguid))
    If getProjVerInfo Is Nothing Then getProjVerInfo = LoadProjVerInfo(pguid, vguid)

  End Function

  Function getProjVerValue(ByVal pguid, ByVal vguid, ByVal scode)

    Dim info, c

    info = getProjVerInfo(pguid, vguid)
    ' An unknown code (-1) and a missing row both yield an empty string rather than an error.
    c = CodeToIndex(CC_PROJVER, makeKey(pguid, vguid), scode)
    If c = -1 Then
      getProjVerValue = ""
    Else
      If info Is Nothing Then
        getProjVerValue = ""
      Else
        getProjVerValue = info(c)
      End If
    End If

  End Function

  Function LoadProjVerInfo(ByVal pguid, ByVal vguid)

    Dim strSql, rst

    ' Doubling single quotes escapes them inside the SQL literals, and appending "" turns a
    ' Nothing GUID into an empty string.
    strSql = "select * from sys_pver where pguid='" & Replace(pguid & "", "'", "''") & "' and gguid='" & Replace(vguid & "", "'", "''") & "'"
    Call OpenDbRst("", strSql, rst, False)
    If rst.eof Then
      LoadProjVerInfo = Nothing
    Else
      ' RowSaveToApp caches the row under the same key that getProjVerInfo reads, and its result
      ' is returned.
      LoadProjVerInfo = RowSaveToApp(CC_PROJVER, makeKey(pguid, vguid), rst)
    End If
    rst = Nothing

  End Function

  Function getPVerList(ByVal pguid)

    getPVerList = getAppInfo(CC_PVERLIST, pguid)
    If getPVerList Is Nothing Then
      getPVerList = LoadPVerList(pguid)
      ' Here the caller caches the loaded list, whereas the single-row loaders cache their own
      ' result.
      setAppInfo(CC_PVERLIST, pguid, getPVerList)
    End If

  End Function

  Function getPVerListHtmlOptions(ByVal pguid, ByVal ovalue, ByVal ocaption, ByVal bonlyvalid)
    Dim s, roleset, cc, c
    Dim m

    m = vbCrLf
    roleset = getPVerList(pguid)
    For Each cc In roleset
      ' A version is shown if its isvalid flag is "Y", if invalid ones are allowed, or if it
      ' equals the current value.
      If (bonlyvalid And (cc(3) = "Y")) Or (Not bonlyvalid) Or (ovalue = cc(0)) Then
        ' ovalue may list several comma-separated GUIDs, and padding both sides with commas
        ' matches whole entries only; for ovalue "a,b", "b" matches but "ab" does not.
        If InStr("," & ovalue & ",", "," & cc(0) & ",") > 0 Then
          ' Options are prepended, so the output runs in reverse sortid order; selected entries
          ' are wrapped in asterisks.
          m = "<OPTION value='" & HtmlEncode(cc(0)) & "' SELECTED>*" & HtmlEncode(cc(1)) & "*</OPTION>" & vbCrLf & m
        Else
          m = "<OPTION value='" & HtmlEncode(cc(0)) & "'>" & HtmlEncode(cc(1)) & "</OPTION>" & vbCrLf & m
        End If
      End If
    Next
    ' Because these are prepended after the loop, the caption ends up first and the separator
    ' second.
    m = "<OPTION value=''> -------- </OPTION>" & vbCrLf & m
    If Not ocaption = "" Then
      m = "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & vbCrLf & m
    End If
    getPVerListHtmlOptions = m
  End Function

  Function LoadPVerList(ByVal pguid)

    Dim Af(3), Bf(), c, rst, strSql
    strSql = "select gguid, pvname, pvstate, isvalid from sys_pver where pguid='" & Replace(pguid & "", "'", "''") & "' order by sortid"
    Call OpenDbRst("", strSql, rst, False)
    ReDim Bf(rst.RecordCount - 1)
    c = 0
    While Not rst.Eof

      Af(0) = rst.Fields("gguid").Value.ToString
      Af(1) = rst.Fields("pvname").Value.ToString
      Af(2) = rst.Fields("pvstate").Value.ToString
      Af(3) = rst.Fields("isvalid").Value.ToString
      Bf(c) = Af.Clone
      c = c + 1
      rst.MoveNext()
    End While
    rst = Nothing
    LoadPVerList = Bf

  End Function

  Function resetProjVerInfo(ByVal pguid, ByVal vguid)

    Call removeAppInfo(CC_PROJVER, makeKey(pguid, vguid))
    Call removeAppInfo(CC_PVERLIST, pguid)

  End Function

  Function getProjModInfo(ByVal pguid, ByVal mguid)

    getProjModInfo = getAppInfo(CC_PROJMOD, makeKey(pguid, mguid))
    If getProjModInfo Is Nothing Then getProjModInfo = LoadProjModInfo(pguid, mguid)

  End Function

  Function getProjModValue(ByVal pguid, ByVal mguid, ByVal scode)

    Dim info, c

    info = getProjModInfo(pguid, mguid)
    c = CodeToIndex(CC_PROJMOD, makeKey(pguid, mguid), scode)
    If c = -1 Then
      getProjModValue = ""
    Else
      If info Is Nothing Then
        getProjModValue = ""
      Else
        getProjModValue = info(c)
      End If
    End If

  End Function

  Function getProjModFullName(ByVal pguid, ByVal mguid)

    Dim s, m, pm

    s = mguid
    ' Walks up the mparent links and prepends "\" plus each name, so module B under A yields
    ' "\A\B". A missing module returns an empty parent, which ends the loop.
    While Not s = ""
      m = s
      s = ""
      pm = getProjModValue(pguid, m, "pmname")
      s = getProjModValue(pguid, m, "mparent") & ""
      getProjModFullName = "\" & pm & getProjModFullName
    End While

  End Function

  Function LoadProjModInfo(ByVal pguid, ByVal mguid)

    Dim strSql, rst

    strSql = "select * from sys_pmodule where pguid='" & Replace(pguid & "", "'", "''") & "' and gguid='" & Replace(mguid & "", "'", "''") & "'"
    Call OpenDbRst("", strSql, rst, False)
    If rst.eof Then
      LoadProjModInfo = Nothing
    Else
      LoadProjModInfo = RowSaveToApp(CC_PROJMOD, makeKey(pguid, mguid), rst)
    End If
    rst = Nothing

  End Function

  Function getPModTree(ByVal pguid)

    getPModTree = getAppInfo(CC_PMODTREE, pguid)
    ' Uses the same cache-first lookup as the other getters, but this function does not store the
    ' loaded tree itself.
    If getPModTree Is Nothing Then getPModTree = LoadPModTree(pguid)

  End Function

End Module
