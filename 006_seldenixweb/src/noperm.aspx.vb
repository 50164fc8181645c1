' Resolves a readable name for the permission a user lacks, from the pguid and funcid query
' values, and HTML-encodes it for the page. Page_Load asks getPermName for a label, then falls
' back to a "perm_" resource entry and finally to the raw code. getPermName loads the menu arrays
' on first use and picks the system or project permission table.
Option Strict Off
Option Explicit On 

Imports seldenix.common.utils

Public Class noperm
    Inherits System.Web.UI.Page

    Protected mspguid
    Protected msfuncid
    Protected msfuncname

    Protected gsBTN_DEF
    Protected NoPerm_Action 'external set
    Protected button_type
    Protected marray As common.marray_res  'define res

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    'Do not delete
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求使用此调用。
        'Don't use modify follow code
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If IsNothing(marray) Then
            marray = New common.marray_res
        End If

        mspguid = Request.QueryString("pguid") & ""
        msfuncid = Request.QueryString("funcid") & ""


        msfuncname = getPermName(mspguid, msfuncid)

        ' getPermName returns the code itself when no table entry matched, so an unchanged value
        ' means the resource lookup is tried next.
        If msfuncname & "" = msfuncid & "" Then

            msfuncname = getRes("marray_res", "perm_" & msfuncid) & ""
        End If

        If msfuncname & "" = "" Then
            msfuncname = msfuncid
        End If

        ' Encoding comes after every fallback, so all three sources are escaped alike.
        msfuncname = Server.HtmlEncode(msfuncname & "")

    End Sub

    Function getPermName(ByVal pguid, ByVal scode)
        ' Both arrays are reloaded if either is missing.
        If IsNothing(marray.gSysPerm) Or IsNothing(marray.gPrjPerm) Then
            marray.init_menu()
        End If

        Dim arr, iCount, arr1, iCount1, P

        ' An empty pguid means a system-level check.
        If pguid = "" Then
            P = marray.gSysPerm
        Else
            P = marray.gPrjPerm
        End If

        'if systemadmin project admin is ok
        getPermName = scode
        If scode = "padmin" Then
            getPermName = getRes("login_res", "msNOPERM_PADMIN")
            Exit Function
        End If
        If scode = "pmember" Then
            getPermName = getRes("login_res", "msNOPERM_PMEMBER")
            Exit Function
        End If

        ' P is read in groups of three: element 0 is a code prefix and element 2 holds
        ' "suffix,name" pairs. For example, prefix "doc" with "add,Add,del,Delete" turns scode
        ' "doc_del" into "Delete". The first prefix matching the start of scode ends the scan,
        ' even when none of its pairs match.
        For iCount = LBound(P) To UBound(P) Step 1
            If iCount Mod 3 = 0 Then
                If P(iCount) <> "" Then
                    arr = P(iCount)
                    If arr = Left$(scode, Len(arr)) Then
                        arr1 = Split(P(iCount + 2), ",")
                        For iCount1 = LBound(arr1) To UBound(arr1) Step 1
                            If iCount1 Mod 2 = 0 Then
                                If arr & "_" & arr1(iCount1) = scode Then
                                    getPermName = arr1(iCount1 + 1)
                                    Exit Function
                                End If
                            End If
                        Next
                        Exit For
                    End If
                End If
            End If
        Next
    End Function
End Class
