' Reads category data from the sys_catetree and sys_cate tables and turns it into HTML OPTION
' lists for select boxes. LoadCateTreeList returns one tree level for a group and parent as an
' array of eight-string rows. getCateTreeInfoHtmlOptions (top level, empty parent) and
' getSubCateTreeInfoHtmlOptions (children of a given parent) filter those rows by the isvalid
' column and label them through getRes with the catetree_res resource. ResetCateTreeList and
' resetCateInfo remove cached application entries so that later reads reload them. LoadCateInfo
' returns the valid cvalue strings of one category, and getCateInfoHtmlOptions builds its options
' from getCateInfo.
Partial Public Module utils

  Public Function LoadCateTreeList(ByVal cgroup, ByVal cateparent)
    Dim rs = Nothing
    Dim arow(7)
    Dim acatetree()
    Dim sqlwc
    Dim ctr

    sqlwc = "select catecode,rescode,sortid,wcunit,isworktime,isrest,isvalid,tasktypegroup" & _
            " from sys_catetree" & _
            " where cgroup=" & SqlEncodeUnicode(cgroup) & " and cateparent=" & SqlEncodeUnicode(cateparent) & " order by sortid"
    Database.OpenDbRst("", sqlwc, rs, False)
    ' RecordCount sizes the outer array, and arow is resized to the field count, which is eight
    ' for this select list.
    ReDim acatetree(rs.RecordCount - 1)
    ReDim arow(rs.Fields.Count - 1)

    ctr = 0
    ' An empty result returns Nothing rather than an empty array, which is why callers test
    ' IsArray before looping.
    If rs.eof Then
      acatetree = Nothing
      GoTo endproc
    End If
    While Not rs.Eof
      arow(0) = rs.Fields("catecode").Value.ToString
      arow(1) = rs.Fields("rescode").Value.ToString
      arow(2) = rs.Fields("sortid").Value.ToString
      arow(3) = rs.Fields("wcunit").Value.ToString
      arow(4) = rs.Fields("isworktime").Value.ToString
      arow(5) = rs.Fields("isrest").Value.ToString
      arow(6) = rs.Fields("isvalid").Value.ToString
      arow(7) = rs.Fields("tasktypegroup").Value.ToString

      ' arow is reused for every record, so each stored row must be a copy.
      acatetree(ctr) = arow.Clone()
      ctr = ctr + 1
      rs.MoveNext()
    End While
endproc:
    rs = Nothing
    LoadCateTreeList = acatetree
  End Function

  Public Function ResetCateTreeList(ByVal cgroup, ByVal cateparent, ByVal catecode)
    ' Removes two cache keys. For cgroup "A", cateparent "B" and catecode "C", it removes
    ' ("A","B") and then ("A_B","C").
    removeAppInfo(cgroup, cateparent)
    removeAppInfo(cgroup & "_" & cateparent, catecode)
    ' Resets the catetree_res resources for each language whose third column is Y.
    For Each u In getCollList("LANGUAGE", "")
      If UCase(u(2)) = "Y" Then
        ' res
        Call resetResourceInfo("catetree_res", u(0))
      End If
    Next
  End Function

  Public Function getCateTreeInfoHtmlOptions(ByVal cgroup, ByVal ovalue, ByVal ocaption, ByVal bonlyvalid)
    Dim rtn, u

    rtn = Chr(13) & Chr(10)
    If ocaption <> "" Then
      rtn = rtn & "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & Chr(13) & Chr(10)
    End If
    rtn = rtn & "<OPTION value=''> -------- </OPTION>" & Chr(13) & Chr(10)
    Dim acatetree
    acatetree = LoadCateTreeList(cgroup, "")
    If IsArray(acatetree) Then
      For Each u In acatetree
        If IsArray(u) Then
          ' A row is shown when the valid-only filter is off, when its isvalid is Y, or when its
          ' rescode equals ovalue, so a current value stays listed.
          If (bonlyvalid And (UCase(u(6)) = "Y")) Or (Not bonlyvalid) Or (ovalue = u(1)) Then
            ' ovalue may be comma-separated, and the added commas match whole codes only. For
            ' example, "A1,B2" selects B2 but not B.
            If InStr(("," & ovalue & ","), ("," & u(1) & ",")) > 0 Then
              rtn = rtn & "<OPTION value='" & HtmlEncode(u(1)) & "' SELECTED>*" & _
                    getRes("catetree_res", u(1)) & "*</OPTION>" & Chr(13) & Chr(10)
            Else
              rtn = rtn & "<OPTION value='" & HtmlEncode(u(1)) & "'>" & _
                    getRes("catetree_res", u(1)) & "</OPTION>" & Chr(13) & Chr(10)
            End If
          End If
        End If
      Next
    End If
    getCateTreeInfoHtmlOptions = rtn
  End Function

  Public Function getSubCateTreeInfoHtmlOptions(ByVal cgroup, ByVal cateparent, ByVal ovalue, ByVal ocaption, ByVal bonlyvalid)
    Dim rtn, u

    rtn = Chr(13) & Chr(10)
    If ocaption <> "" Then
      rtn = rtn & "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & Chr(13) & Chr(10)
    End If
    rtn = rtn & "<OPTION value=''> -------- </OPTION>" & Chr(13) & Chr(10)
    Dim acatetree
    ' Appending "" turns Nothing into an empty string. With no parent, only the caption and
    ' separator lines are returned.
    If cateparent & "" <> "" Then
      acatetree = LoadCateTreeList(cgroup, cateparent)
      If IsArray(acatetree) Then
        For Each u In acatetree
          If IsArray(u) Then
            If (bonlyvalid And (UCase(u(6)) = "Y")) Or (Not bonlyvalid) Or (ovalue = u(1)) Then
              If InStr(("," & ovalue & ","), ("," & u(1) & ",")) > 0 Then
                rtn = rtn & "<OPTION value='" & HtmlEncode(u(1)) & "' SELECTED>*" & _
                      getRes("catetree_res", u(1)) & "*</OPTION>" & Chr(13) & Chr(10)
              Else
                rtn = rtn & "<OPTION value='" & HtmlEncode(u(1)) & "'>" & _
                      getRes("catetree_res", u(1)) & "</OPTION>" & Chr(13) & Chr(10)
              End If
            End If
          End If
        Next
      End If
    End If
    getSubCateTreeInfoHtmlOptions = rtn
  End Function

  '======================== [catecode] ========================

  Public Function LoadCateInfo(ByVal scate)
    Dim rdr = Nothing, sqlwc, d(), u
    sqlwc = "select cvalue from sys_cate" & _
            " where cate=" & SqlEncodeUnicode(scate) & " and isvalid='Y' order by sortid, cvalue"
    Database.OpenDbRst("", sqlwc, rdr, False)
    ' With zero rows this gives an empty array, so the loop is skipped.
    ReDim d(rdr.RecordCount - 1)

    u = 0
    While Not rdr.EOF
      d(u) = rdr.Fields("cvalue").Value.ToString
      u = u + 1
      rdr.MoveNext()
    End While
    LoadCateInfo = d
  End Function

  Public Function getCateInfoHtmlOptions(ByVal scate, ByVal ovalue, ByVal ocaption)
    Dim rtn, r
    rtn = ""
    If ocaption <> "" Then
      rtn = rtn & "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & Chr(13) & Chr(10)
    End If
    ' The current value comes first, selected and starred, even when it is not in the category's
    ' list.
    If ovalue <> "" Then
      rtn = rtn & "<OPTION value='" & _
        HtmlEncode(ovalue) & "' selected>*" & HtmlEncode(ovalue) & "*</OPTION>" & Chr(13) & Chr(10)
    End If
    For Each r In getCateInfo(scate)
      rtn = rtn & "<OPTION value='" & _
        HtmlEncode(r) & "'>" & HtmlEncode(r) & "</OPTION>" & Chr(13) & Chr(10)
    Next
    getCateInfoHtmlOptions = rtn
  End Function

  Public Function resetCateInfo(ByVal scate)
    ' An empty scate clears the whole CC_CATE cache. Any other value removes only that category's
    ' entry.
    If scate = "" Then
      clearAppInfo(CC_CATE)
    Else
      removeAppInfo(CC_CATE, scate)
    End If
  End Function

End Module
