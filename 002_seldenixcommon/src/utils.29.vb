' Reads function and menu definitions and turns them into arrays and HTML for building menus.
' Function rows come from the sys_function table through LoadSysFunc and LoadProjFunc as six-field
' string arrays. GetProjFunc caches the project rows under CC_PROJFUNC, and ResetProjFunc clears
' that entry. The menu helpers all read the array returned by getMenuTree, which checks the
' application cache under CC_MENUTREE and falls back to LoadMenuTree. Menu entries are matched by
' position: 0 is the depth used for indentation, 1 the parent, 3 the code, 4 the resource key, 6
' the valid flag and 9 the style.
Option Strict Off
Option Explicit On

Partial Public Module utils


#Region "APPINFO"
#End Region

#Region "MODULEs"
    ' системные модули 
    Function LoadSysFunc() As Object
        Dim aReturn() As Object
        Dim fldArray(5) As Object
        Dim ss As Object
        Dim i As Object
        Dim rst As Object

        ' The column order sets the slot order in each row array (0 funccd through 5 funcstyle),
        ' and the sortid ordering is what lets GetProjFunc attach children to the parent just
        ' before them.
        ss = "select funccd,treelevel,funcparent,rescd,descrescd,funcstyle from sys_function where sysobjtp = " & SqlEncode(CC_SYSFUNC) & " order by sortid"
        Database.OpenDbRst("", ss, rst, False)
        ' With zero rows this becomes ReDim to -1, which gives an empty array, so the loop never
        ' runs.
        ReDim aReturn(CInt(rst.RecordCount - 1))
        i = 0
        Do While Not rst.Eof
            fldArray(0) = rst.Fields("funccd").Value.ToString
            fldArray(1) = rst.Fields("treelevel").Value.ToString
            fldArray(2) = rst.Fields("funcparent").Value.ToString
            fldArray(3) = rst.Fields("rescd").Value.ToString
            fldArray(4) = rst.Fields("descrescd").Value.ToString
            fldArray(5) = rst.Fields("funcstyle").Value.ToString
            ' fldArray is reused for every row, so each row is cloned; storing fldArray itself
            ' would leave every slot pointing at one array holding the last row.
            aReturn(i) = fldArray.Clone
            i = i + 1
            rst.MoveNext()
        Loop
        rst = Nothing

        Return aReturn
    End Function

    Sub ResetSysFunc()
        removeAppInfo(CC_SYSFUNC, "")
    End Sub

    ' проектные модули 
    Function GetProjFunc() As Object
        Dim aRec, aReturn, func_array As Object
        Dim cnt As Integer = -1
        ' On a cache miss the rows are loaded once and stored, so later calls skip the database
        ' until ResetProjFunc clears the entry.
        func_array = getAppInfo(CC_PROJFUNC, "")
        If (func_array Is Nothing) Then
            func_array = LoadProjFunc()
            setAppInfo(CC_PROJFUNC, "", func_array)
        End If
        If Not IsArray(func_array) Then
            GetProjFunc = Nothing
            Exit Function
        End If
        ' Each top-level row adds three slots: its code, its resource text, and a comma list of
        ' children. For example, rows A, A1(A), A2(A), B give ["A", resA, "A1,resA1,A2,resA2",
        ' "B", resB, Nothing].
        For Each aRec In func_array
            If IsArray(aRec) Then
                If aRec(2) & "" = "" Then
                    cnt = cnt + 3
                    ReDim Preserve aReturn(cnt)
                    aReturn(cnt - 2) = aRec(0)
                    aReturn(cnt - 1) = getRes("marray_res", aRec(3))
                Else
                    ' A child is added only when its parent is the most recent top-level row, so a
                    ' child sorted after a different parent is dropped.
                    If aReturn(cnt - 2) = aRec(2) Then
                        If aReturn(cnt) & "" <> "" Then
                            aReturn(cnt) = aReturn(cnt) & ","
                        End If
                        aReturn(cnt) = aReturn(cnt) & aRec(0) & "," & getRes("marray_res", aRec(3))
                    End If

                End If
            End If
        Next

        Return aReturn
    End Function

    Function LoadProjFunc() As Object
        Dim aReturn() As Object
        Dim fldArray(5) As Object
        Dim ss As Object
        Dim i As Object
        Dim rst As Object

        ss = "select funccd,treelevel,funcparent,rescd,descrescd,funcstyle from sys_function where sysobjtp = " & SqlEncode(CC_PROJFUNC) & " order by sortid"
        Database.OpenDbRst("", ss, rst, False)
        ' Same row layout and sizing as LoadSysFunc, filtered on CC_PROJFUNC instead.
        ReDim aReturn(CInt(rst.RecordCount - 1))
        i = 0
        Do While Not rst.Eof
            fldArray(0) = rst.Fields("funccd").Value.ToString
            fldArray(1) = rst.Fields("treelevel").Value.ToString
            fldArray(2) = rst.Fields("funcparent").Value.ToString
            fldArray(3) = rst.Fields("rescd").Value.ToString
            fldArray(4) = rst.Fields("descrescd").Value.ToString
            fldArray(5) = rst.Fields("funcstyle").Value.ToString
            aReturn(i) = fldArray.Clone
            i = i + 1
            rst.MoveNext()
        Loop
        rst = Nothing

        Return aReturn
    End Function

    Sub ResetProjFunc()
        removeAppInfo(CC_PROJFUNC, "")
    End Sub

    Function GetSubmenuList(ByVal sParentMenu As Object) As Object
        Dim aRec, aMenu As Object
        Dim aReturn() As Object
        Dim iCount As Object
        iCount = 0
        aRec = getMenuTree("")
        If IsArray(aRec) Then
            For Each aMenu In aRec
                If IsArray(aMenu) Then
                    ' Appending "" turns Nothing into an empty string, so passing "" as the parent
                    ' matches entries whose parent field is empty or Nothing.
                    If aMenu(1) & "" = sParentMenu & "" Then
                        ReDim Preserve aReturn(CInt(iCount))
                        aReturn(iCount) = aMenu.clone
                        iCount = iCount + 1
                    End If
                End If
            Next
            ' If no entry matched, aReturn was never allocated and Nothing is returned.
            Return aReturn
        Else
            Return Nothing
        End If
    End Function

    Function GetDefaultMenu(ByVal sParentMenu As Object) As Object
        Dim aMenu, amenus, rc As Object
        Dim sdef As String
        sdef = ""
        amenus = getMenuTree("")
        If IsArray(amenus) Then
            For Each aMenu In amenus
                If IsArray(aMenu) Then
                    ' Entries qualify only when they are children of sParentMenu and both slot 2
                    ' and slot 6 are "Y", in any case.
                    If ((aMenu(1) & "" = sParentMenu & "") And (UCase(aMenu(2) & "") = "Y") And (UCase(aMenu(6) & "") = "Y")) Then
                        If sdef = "" Then
                            sdef = aMenu(3) & ""
                        End If
                        If aMenu(9) & "" = "DEFAULTMENU" Then
                            rc = aMenu(3) & ""
                            Return rc
                        End If
                    End If
                End If
            Next
            ' With no DEFAULTMENU entry, the first qualifying code is used; for example, X then Y
            ' with neither marked returns X.
            rc = sdef
        Else
            rc = ""
        End If
        Return rc
    End Function

    Function getMenuTree(Optional ByVal pguid As Object = "") As Object
        ' The cache is keyed per pguid, and a miss is not written back here.
        Dim oReturn As Object = getAppInfo(CC_MENUTREE, pguid)
        If oReturn Is Nothing Then
            oReturn = LoadMenuTree(pguid)
        End If
        Return oReturn
    End Function


    Function getMenuTreeHtmlOptions(ByVal pguid As Object, ByVal ovalue As Object, ByVal ocaption As Object, ByVal bonlyvalid As Object) As Object
        Dim aMenu, amenus, rtcd As Object
        rtcd = vbCrLf
        If ocaption <> "" Then
            rtcd = rtcd & "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        End If
        ' The output starts with a line break, the optional caption option and a separator, all
        ' with empty values.
        rtcd = rtcd & "<OPTION value=''> -------- </OPTION>" & vbCrLf
        amenus = getMenuTree(pguid)
        For Each aMenu In amenus
            If IsArray(aMenu) Then
                ' Entries named in ovalue stay listed even when bonlyvalid hides invalid
                ' entries.
                If ((bonlyvalid And (aMenu(6) & "" = "Y")) Or (Not bonlyvalid)) Or (InStr("," & ovalue & ",", "," & aMenu(3) & ",") > 0) Then
                    ' Depth-3 entries are never emitted, even when selected.
                    If aMenu(0) <> 3 Then
                        ' Wrapping both sides in commas matches whole codes only: ovalue "A,BC"
                        ' matches BC but not B.
                        If InStr("," & ovalue & ",", "," & aMenu(3) & ",") > 0 Then
                            ' Selected entries get SELECTED and are wrapped in asterisks, so they
                            ' also stand out in the text.
                            rtcd = rtcd & "<OPTION value='" & HtmlEncode(aMenu(3)) & "' SELECTED>*" & MenuLeftSpace(aMenu(0)) & HtmlEncode(getRes("menu_res", aMenu(4))) & "*</OPTION>" & vbCrLf
                        Else
                            rtcd = rtcd & "<OPTION value='" & HtmlEncode(aMenu(3)) & "'>" & MenuLeftSpace(aMenu(0)) & HtmlEncode(getRes("menu_res", aMenu(4))) & "</OPTION>" & vbCrLf
                        End If
                    End If
                End If
            End If
        Next
        Return rtcd
    End Function
    Function MenuLeftSpace(ByVal lcount As Integer) As Object
        Dim oReturn As Object
        If lcount = 1 Then
            oReturn = getRes("pub_res", "gsLeftStart")
        Else
            ' CChar keeps only the first character of gsLeftHLine, repeated lcount-1 times; depth
            ' 3 gives two copies followed by gsLeftStart. A depth below 1 gives a negative count,
            ' which the String constructor rejects.
            Dim s As String = New String(CChar(getRes("pub_res", "gsLeftHLine")), lcount - 1)
            oReturn = s & getRes("pub_res", "gsLeftStart")
            s = Nothing
        End If
        Return oReturn
    End Function


#End Region

End Module
