' Builds HTML OPTION lists for a project's module tree and its members, using application-level
' caches keyed by project guid. LoadPModTree counts the project's sys_pmodule rows, sizes an array
' to fit, and SubLoadPMod fills it depth-first so each module is followed by its descendants. The
' tree is cached under CC_PMODTREE, and resetProjModInfo evicts it so it is rebuilt on next use.
' Both option builders emit an optional caption and a separator, then one entry per visible item;
' ids found in the comma-separated ovalue are marked SELECTED and wrapped in asterisks.
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Web.UI
Imports aleshaReports
Imports System.IO.Compression


Partial Public Module utils

#Region " Common Functions"

    Public Function getPModTreeHtmlOptions(ByVal pguid, ByVal ovalue, ByVal ocaption, ByVal bonlyvalid)
        Dim obj, arr, rslt
        rslt = vbCrLf
        If ocaption <> "" Then
            rslt = rslt & "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        End If
        rslt = rslt & "<OPTION value=''> -------- </OPTION>" & vbCrLf
        arr = getPModTree(pguid)
        For Each obj In arr
            ' Slots that SubLoadPMod never filled stay Nothing, for example rows whose parent
            ' chain does not reach the root, so they are skipped.
            If IsArray(obj) Then
                ' Indexes follow SubLoadPMod's column order: 0 mlevel, 2 gguid, 4 pmname, 6
                ' isvalid. An item exactly equal to ovalue is kept even when invalid.
                If (bonlyvalid And obj(6) = "Y") Or Not bonlyvalid Or ovalue = obj(2) Then
                    ' Padding both sides with commas matches whole ids only, so ovalue "a,bc"
                    ' selects "bc" but not "b".
                    If InStr("," & ovalue & ",", "," & obj(2) & ",") > 0 Then
                        rslt = rslt & "<OPTION value='" & HtmlEncode(obj(2)) & "' SELECTED>*" & PModLeftSpace(obj(0)) & HtmlEncode(obj(4)) & "*</OPTION>" & vbCrLf
                    Else
                        rslt = rslt & "<OPTION value='" & HtmlEncode(obj(2)) & "'>" & PModLeftSpace(obj(0)) & HtmlEncode(obj(4)) & "</OPTION>" & vbCrLf
                    End If
                End If
            End If
        Next
        getPModTreeHtmlOptions = rslt
    End Function

    Public Function PModLeftSpace(ByVal lcount As Integer)
        ' Level 1 gets only the start marker. Deeper levels prepend level-1 copies of the first
        ' character of gsLeftHLine, so level 3 gives two line characters and then the marker.
        If lcount = 1 Then
            PModLeftSpace = getRes("pub_res", "gsLeftStart")
        Else
            Dim stmp As String = New String(CChar(getRes("pub_res", "gsLeftHLine")), lcount - 1)
            PModLeftSpace = stmp & getRes("pub_res", "gsLeftStart")
            stmp = Nothing
        End If
    End Function

    Public Function LoadPModTree(ByVal pguid)
        Dim sTxt, dbrst
        sTxt = "select count(*) from sys_pmodule where pguid='" & Replace(pguid, "'", "''") & "'"
        Database.OpenDbRst("", sTxt, dbrst, False)
        ' The upper bound is count-1, which gives one slot per row. A count of zero gives an empty
        ' array.
        Dim arr(dbrst.Fields(0).value.ToString - 1)
        ' Top-level modules have mparent "", so filling starts with them at index 0.
        SubLoadPMod(arr, 0, pguid, "")
        setAppInfo(CC_PMODTREE, pguid, arr)
        LoadPModTree = arr
    End Function

    Public Function SubLoadPMod(ByVal aModuleTree, ByVal lIndex, ByVal pguid, ByVal mparent)
        Dim sTxt, lCnt, arr(), fld
        sTxt = "select mlevel, mparent, gguid, mcd, pmname, pmstate, isvalid " & _
                "from sys_pmodule where pguid='" & Replace(pguid, "'", "''") & "' and mparent='" & Replace(mparent, "'", "''") & "' order by mlevel, sortid"
        Dim dbrst
        Database.OpenDbRst("", sTxt, dbrst, False)
        While Not dbrst.Eof
            lCnt = 0
            ' ReDim without Preserve allocates a new array for each row, so each stored entry is
            ' distinct.
            ReDim arr(dbrst.Fields.Count - 1)
            For Each fld In dbrst.Fields
                arr(lCnt) = fld.value
                lCnt = lCnt + 1
            Next
            aModuleTree(lIndex) = arr
            ' Children are placed right after their parent, and the call returns the next free
            ' index. For example, root A with child A1, followed by root B, fills A at 0, A1 at 1
            ' and B at 2, then returns 3.
            lIndex = SubLoadPMod(aModuleTree, lIndex + 1, pguid, dbrst.Fields("gguid").Value.ToString)
            dbrst.MoveNext()
        End While
        SubLoadPMod = lIndex
    End Function
    Public Function resetProjModInfo(ByVal pguid, ByVal mguid)
        removeAppInfo(CC_PROJMOD, makeKey(pguid, mguid))
        removeAppInfo(CC_PMODTREE, pguid)
    End Function
#End Region

#Region " ProjMembers "
    Public Function getPMemList(ByVal pguid)
        ' Members are loaded once per project and then served from application state.
        Dim lst = getAppInfo(CC_PMEMLIST, pguid)
        If lst Is Nothing Then
            lst = LoadPMemList(pguid)
            setAppInfo(CC_PMEMLIST, pguid, lst)
        End If
        getPMemList = lst
    End Function

    Public Function getPMemListHTMLOptions(ByVal pguid, ByVal ovalue, ByVal ocaption, ByVal bonlyvalid)
        Dim rslt, obj, pmem, usr, userval, pmobj
        rslt = vbCrLf
        If ocaption <> "" Then
            rslt = rslt & "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        End If
        rslt = rslt & "<OPTION value=''> -------- </OPTION>" & vbCrLf
        pmem = getPMemList(pguid)
        usr = getUserList() ' User Collection
        For Each obj In usr
            userval = obj(0)
            ' Project admins, and a user exactly equal to ovalue, are listed whether or not they
            ' are members.
            If getProjValue(pguid, "padmin") = userval Or getProjValue(pguid, "tadmin") = userval Or (ovalue = userval) Then
                If InStr("," & ovalue & ",", "," & userval & ",") > 0 Then
                    rslt = rslt & "<OPTION value='" & HtmlEncode(userval) & "' SELECTED>*" & HtmlEncode(obj(1)) & "(" & HtmlEncode(obj(2)) & ")*</OPTION>" & vbCrLf
                Else
                    rslt = rslt & "<OPTION value='" & HtmlEncode(userval) & "'>" & HtmlEncode(obj(1)) & "(" & HtmlEncode(obj(2)) & ")</OPTION>" & vbCrLf
                End If
            Else
                ' Other users are listed only if they appear in the member list. With bonlyvalid,
                ' field 1 must also be "Y" in any case. A user listed twice yields two options.
                For Each pmobj In pmem
                    If pmobj(0) = userval Then
                        If (Not bonlyvalid) Or (bonlyvalid And UCase(pmobj(1)) = "Y") Or ovalue = userval Then 'project member or right not specified
                            If InStr("," & ovalue & ",", "," & userval & ",") > 0 Then
                                rslt = rslt & "<OPTION value='" & HtmlEncode(userval) & "' SELECTED>*" & HtmlEncode(obj(1)) & "(" & HtmlEncode(obj(2)) & ")*</OPTION>" & vbCrLf
                            Else
                                rslt = rslt & "<OPTION value='" & HtmlEncode(userval) & "'>" & HtmlEncode(obj(1)) & "(" & HtmlEncode(obj(2)) & ")</OPTION>" & vbCrLf
                            End If
                        End If
                    End If
                Next
            End If
        Next

        getPMemListHTMLOptions = rslt
    End Function

#End Region

End Module
