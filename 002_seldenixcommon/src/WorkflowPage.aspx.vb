' Builds a comma-separated list of workflow actions for a task object, marking each one as allowed
' or not for the current login. WKSGetActionList walks the shared garrWKSActions table and filters
' each entry by action code, required state and pause state. It then asks WKSCheckPerm,
' getLoginInfo and getProjValue whether to tag the code with $Y or $N.
Imports System.web, seldenix.base
Imports System.web.UI
Imports System.drawing
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports System.Web.HttpApplicationState
Imports System.io
Imports System.math
Partial Class WorkflowPage
    Inherits Page
    ''' <summary>
    ''' Returns entries such as "B_N_Y$Y,B_UNLOCK$N". The result is empty when bReport is True,
    ''' since every entry is then skipped, or when no entry qualifies.
    ''' </summary>
    Function WKSGetActionList(ByVal sPguid, ByVal sTaskGuid, ByVal sObjGuid, ByVal sState, ByVal sPauseState, ByVal sPauseUguid, ByVal sLockUguid, ByVal bReport)
        Dim i, sb, sc, sd, se, sf, sg, sh
        Dim sResult As String = ""
        For i = 0 To UBound(garrWKSActions)
            sb = garrWKSActions(i)(0)
            sc = garrWKSActions(i)(2)
            sd = garrWKSActions(i)(4)
            se = garrWKSActions(i)(1)
            sf = garrWKSActions(i)(3)
            sg = garrWKSActions(i)(5)
            sh = garrWKSActions(i)(6)
            If Not bReport And InStr(sb, "REPORT") = 0 Then
                ' Each listed code is accepted only with its required state, which is the code's
                ' middle letter (B_W_N needs W). Codes ending _Y_O accept Y or V. Codes that are
                ' neither listed here nor unlock codes add nothing to the result.
                If (sc = "B_N_N" And se = "N") Or _
                (sc = "B_N_Y" And se = "N") Or (sc = "B_N_W" And se = "N") Or _
                (sc = "B_W_N" And se = "W") Or (sc = "B_Y_O" And se = "Y") Or _
                (sc = "B_Y_O" And se = "V") Or (sc = "B_N_Z" And se = "N") Or (sc = "B_Z_N" And se = "Z") Or _
                (sc = "R_N_N" And se = "N") Or (sc = "R_N_Y" And se = "N") Or (sc = "R_N_W" And se = "N") Or _
                (sc = "R_W_N" And se = "W") Or (sc = "R_Y_O" And se = "Y") Or _
                (sc = "R_Y_O" And se = "V") Or (sc = "R_N_Z" And se = "N") Or (sc = "R_Z_N" And se = "Z") Or _
                (sc = "C_N_N" And se = "N") Or (sc = "C_N_Y" And se = "N") Or (sc = "C_N_W" And se = "N") Or _
                (sc = "C_W_N" And se = "W") Or (sc = "C_Y_O" And se = "Y") Or _
                (sc = "C_Y_O" And se = "V") Or (sc = "C_N_Z" And se = "N") Or (sc = "C_Z_N" And se = "Z") Or _
                (sc = "E_N_N" And se = "N") Or (sc = "E_N_Y" And se = "N") Or (sc = "E_N_W" And se = "N") Or _
                (sc = "E_W_N" And se = "W") Or (sc = "E_Y_O" And se = "Y") Or _
                (sc = "E_Y_O" And se = "V") Or (sc = "E_N_Z" And se = "N") Or (sc = "E_Z_N" And se = "Z") Or _
                (sc = "P_N_N" And se = "N") Or (sc = "P_N_Y" And se = "N") Or (sc = "P_N_W" And se = "N") Or _
                (sc = "P_W_N" And se = "W") Or (sc = "P_Y_O" And se = "Y") Or _
                (sc = "P_Y_O" And se = "V") Or (sc = "P_N_Z" And se = "N") Or (sc = "P_Z_N" And se = "Z") Then
                    ' The entry is enabled only when its state matches sState and the item is
                    ' either not paused or paused in this entry's pause state by the current
                    ' login. For example, sState "N" with no pause lets B_N_Y (state N) reach the
                    ' permission check.
                    If Not sb = "" And se = sState And _
                    (sPauseState = "" Or (sPauseState = sf And sPauseUguid = getLoginInfo("gguid"))) Then
                        If WKSCheckPerm(sPguid, getLoginInfo("gguid"), sTaskGuid, sObjGuid, sg, sh) Then
                            sResult &= sc & "$Y,"
                        Else
                            sResult &= sc & "$N,"
                        End If
                    Else
                        sResult &= sc & "$N,"
                    End If
                ElseIf sc = "B_UNLOCK" Or sc = "R_UNLOCK" Or sc = "C_UNLOCK" Or sc = "E_UNLOCK" Or sc = "P_UNLOCK" Then
                    ' Unlock is offered only for a paused or locked item, and only to the project
                    ' admin or the lock holder.
                    If sPauseState <> "" Or sLockUguid <> "" Then
                        If getLoginInfo("gguid") = getProjValue(sPguid, "padmin") Or getLoginInfo("gguid") = sLockUguid Then
                            sResult &= sc & "$Y,"
                        Else
                            sResult &= sc & "$N,"
                        End If
                    Else
                        sResult &= sc & "$N,"
                    End If
                End If
            End If
        Next
        ' Drops the comma left by the last appended entry.
        If sResult.EndsWith(",") Then
            sResult = sResult.Substring(0, sResult.Length - 1)
        End If
        Return sResult

    End Function
End Class
