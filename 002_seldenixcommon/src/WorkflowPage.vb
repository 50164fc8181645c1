' Holds a page-level table of workflow actions and answers lookups and permission checks against
' it. WKSInit stores the form, path root and project guid and marks the table as unsized.
' WKSResetActionsArray must then size the table before WKSAddAction fills it row by row. Each row
' is a ten-element array whose positions are named by the giWKS constants, and WKSFindActionArray
' and WKSFindAction search those rows case-insensitively. WKSCheckPerm decides whether a user
' passes an action's permission rule by testing comma-separated type/code pairs against
' utils.getUPerm or against owner columns read from the database.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web

Partial Public Class WorkflowPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Positions inside each row built by WKSAddAction. The find methods use the literals 0, 1, 2
    ''' and 3, which equal giWKSActionType, giWKSOldState, giWKSAction and giWKSNewState.
    ''' </summary>
    Const giWKSActionType As Integer = 0
    Const giWKSOldState As Integer = 1
    Const giWKSAction As Integer = 2
    Const giWKSNewState As Integer = 3
    Const giWKSActionCap As Integer = 4
    Const giWKSPermType As Integer = 5
    Const giWKSPermCode As Integer = 6
    Const giWKSNotifyType As Integer = 7
    Const giWKSNotifyCode As Integer = 8
    Const giWKSTag As Integer = 9

    Dim garrWKSActions() As Object
    ''' <summary>
    ''' Is -1 after WKSInit and 0 after a reset. It is both the number of rows added so far and the
    ''' index where the next row is written.
    ''' </summary>
    Dim giWKSActionsCount As Object
    Dim gsWKSActionType As Object
    Dim gsWKSAction As Object
    Dim _addPending As Object
    Dim gsWKSFormName As Object
    Dim gsWKSPathRoot As Object
    Dim gsWKSPGuid As Object

    ''' <summary>
    ''' Has 27 slots, indices 0 to 26, and the constructor fills every one of them.
    ''' </summary>
    Dim garrOwner(26) As Object


    Public Sub New()
        MyBase.New()


        ' Each entry holds four strings: a type code, a one-letter state, a table name and a
        ' column name. The table is sys_project, prm_task or the type code's own table, which are
        ' the same cases WKSCheckPerm distinguishes.
        garrOwner(0) = New String() {"chkr", "N", "sys_project", "padmin"}
        garrOwner(1) = New String() {"chkr", "Y", "sys_project", "padmin"}
        garrOwner(2) = New String() {"chkr", "Z", "sys_project", "padmin"}
        garrOwner(3) = New String() {"chkr", "W", "chkr", "uguid"}
        garrOwner(4) = New String() {"chkr", "T", "prm_task", "testuguid"}
        garrOwner(5) = New String() {"chkr", "V", "sys_project", "padmin"}
        garrOwner(6) = New String() {"chkr", "O", "sys_project", "padmin"}


        'OWNER BUG
        garrOwner(7) = New String() {"bugr", "N", "sys_project", "padmin"}
        garrOwner(8) = New String() {"bugr", "Z", "sys_project", "padmin"}
        garrOwner(9) = New String() {"bugr", "W", "bugr", "uguid"}
        garrOwner(10) = New String() {"bugr", "C", "bugr", "workuguid"}
        garrOwner(11) = New String() {"bugr", "Y", "sys_project", "padmin"}
        garrOwner(12) = New String() {"bugr", "M", "prm_task", "testuguid"}
        garrOwner(13) = New String() {"bugr", "R", "prm_task", "testuguid"}
        garrOwner(14) = New String() {"bugr", "V", "sys_project", "padmin"}
        garrOwner(15) = New String() {"bugr", "O", "sys_project", "padmin"}

        'OWNER REQ
        garrOwner(16) = New String() {"reqr", "N", "sys_project", "padmin"}
        garrOwner(17) = New String() {"reqr", "Z", "sys_project", "padmin"}
        garrOwner(18) = New String() {"reqr", "W", "reqr", "uguid"}
        garrOwner(19) = New String() {"reqr", "L", "reqr", "analyuguid"}
        garrOwner(20) = New String() {"reqr", "G", "reqr", "approvaluguid"}
        garrOwner(21) = New String() {"reqr", "F", "sys_project", "padmin"}
        garrOwner(22) = New String() {"reqr", "S", "reqr", "designuguid"}
        garrOwner(23) = New String() {"reqr", "Y", "sys_project", "padmin"}
        garrOwner(24) = New String() {"reqr", "A", "prm_task", "testuguid"}
        garrOwner(25) = New String() {"reqr", "V", "sys_project", "padmin"}
        garrOwner(26) = New String() {"reqr", "O", "sys_project", "padmin"}

    End Sub


    Public Function WKSInit(ByVal sPguid, ByVal sForm, ByVal sPathRoot)
        ' -1 marks the table as unsized, so WKSAddAction would write to index -1 and fail until
        ' WKSResetActionsArray runs.
        giWKSActionsCount = -1
        _addPending = False
        gsWKSFormName = sForm
        gsWKSPathRoot = sPathRoot
        gsWKSPGuid = sPguid
        gsWKSAction = ""
    End Function
    Public Function WKSResetActionsArray(ByVal lCount)

        'reset workflow
        ReDim garrWKSActions(lCount - 1)
        giWKSActionsCount = 0
    End Function


    Public Function WKSAddAction(ByVal sActionType, ByVal sOldState, ByVal sAction, _
            ByVal sNewState, ByVal sActionCap, ByVal sPermType, _
            ByVal sPermCode, ByVal sNotifyType, ByVal sNotifyCode, _
            ByVal sTag)

        ' Arguments are stored in call order, so the parameter order must match the giWKS index
        ' constants.
        garrWKSActions(giWKSActionsCount) = New Object() {sActionType, sOldState, sAction, sNewState, sActionCap, sPermType, sPermCode, sNotifyType, sNotifyCode, sTag}


        giWKSActionsCount = giWKSActionsCount + 1
    End Function

    Public Function WKSLoadAction(ByVal sActionType, ByVal sAction)
        gsWKSActionType = sActionType
        gsWKSAction = sAction
    End Function

    Public Function WKSFindActionArray(ByVal sActionType, ByVal sAction)
        Dim lCount, sA, sB
        ' The loop reads every reserved slot, so all of them must have been filled first. If no
        ' row matches, the function returns Nothing.
        For lCount = 0 To UBound(garrWKSActions)
            If UCase(sActionType) = UCase(garrWKSActions(lCount)(0)) And UCase(sAction) = UCase(garrWKSActions(lCount)(2)) Then
                WKSFindActionArray = garrWKSActions(lCount)
                Exit Function
            End If
        Next
    End Function

    Public Function WKSFindAction(ByVal sActionType, ByVal sOldState, ByVal sNewState)
        Dim lCount
        ' An empty string is the no-match result. For example, a row with type "bugr", old "N" and
        ' new "W" is found by WKSFindAction("BUGR", "n", "w"), which returns that row's position-2
        ' action.
        WKSFindAction = ""
        For lCount = 0 To UBound(garrWKSActions)
            If UCase(sActionType) = UCase(garrWKSActions(lCount)(0)) And UCase(sOldState) = UCase(garrWKSActions(lCount)(1)) And UCase(sNewState) = UCase(garrWKSActions(lCount)(3)) Then
                WKSFindAction = garrWKSActions(lCount)(2)
                Exit Function
            End If
        Next
    End Function
    Public Function WKSCheckPerm(ByVal sPGuid, ByVal sUGuid, ByVal sTGuid, ByVal sObjGuid, ByVal sPermType, ByVal sPermCode)
        Dim lCount, asTypes, asCodes, sFieldName, sFieldValue, rsData, sQuery
        ' An empty type or code list means there is no restriction, so the check passes.
        If sPermType = "" Or sPermCode = "" Then
            WKSCheckPerm = True
            Exit Function
        End If

        ' Types and codes are paired by position, and the codes list needs at least as many
        ' entries as the types list. For example, "[project],sys_project" with "X,padmin" first
        ' tests project permission X, then whether sys_project.padmin for the project equals the
        ' user.
        asTypes = Split(sPermType, ",")
        asCodes = Split(sPermCode, ",")
        For lCount = 0 To UBound(asTypes)
            sFieldName = asTypes(lCount)
            sFieldValue = asCodes(lCount)

            Select Case sFieldName
                ' Passing an empty project guid makes getUPerm check a system-wide permission.
                Case "[system]"

                    If utils.getUPerm(sUGuid, "", sFieldValue) Then
                        WKSCheckPerm = True
                        Exit Function
                    End If
                Case "[project]"
                    If utils.getUPerm(sUGuid, sPGuid, sFieldValue) Then
                        WKSCheckPerm = True
                        Exit Function
                    End If
                Case "sys_project"
                    ' The column is sFieldValue and the row is chosen by project guid. Quotes in
                    ' the guid are doubled, and & "" turns Nothing into an empty string.
                    sQuery = "select " & sFieldValue & " from " & sFieldName & " where gguid='" & Replace(sPGuid & "", "'", "''") & "'"
                    Database.OpenDbRst("", sQuery, rsData, False)
                    If Not rsData.Eof Then
                        ' & "" turns a null column value into an empty string before the exact
                        ' comparison with the user guid.
                        If rsData(sFieldValue).Value & "" = sUGuid Then
                            WKSCheckPerm = True
                            rsData = Nothing
                            Exit Function
                        End If
                    End If
                Case "prm_task"
                    ' Runs the same owner test as sys_project, but keyed by the task guid.
                    sQuery = "select " & sFieldValue & " from " & sFieldName & " where gguid='" & Replace(sTGuid & "", "'", "''") & "'"
                    Database.OpenDbRst("", sQuery, rsData, False)
                    If Not rsData.Eof Then
                        If rsData(sFieldValue).Value & "" = sUGuid Then
                            WKSCheckPerm = True
                            rsData = Nothing
                            Exit Function
                        End If
                    End If
                Case Else
                    ' Any other type is used as the table name and keyed by the object guid, e.g.
                    ' type "bugr" with code "uguid".
                    sQuery = "select " & sFieldValue & " from " & sFieldName & " where gguid='" & Replace(sObjGuid & "", "'", "''") & "'"
                    Database.OpenDbRst("", sQuery, rsData, False)
                    If Not rsData.Eof Then
                        If rsData(sFieldValue).Value & "" = sUGuid Then
                            WKSCheckPerm = True
                            rsData = Nothing
                            Exit Function
                        End If
                    End If

            End Select


        Next
        ' Reached only after every pair has failed.
        WKSCheckPerm = False
    End Function


End Class
