' Fills the value slots of the edit form's control rows, either from the default rules of the
' matching action or from session data. Both methods change the shared garrWEControls rows in
' place, and WELoadDefaultValue writes only into value slots that are still empty.
Option Explicit On
Imports System.Web.UI

Partial Class EditPage
	Inherits Page

    ''' <summary>
    ''' Rows are read by index; entries that are not arrays are skipped by both methods.
    ''' </summary>
    Public garrWEControls As Object()
    Public garrWEActions As Object()
    Public gsWEActionType, gsWEAction, gbWEAdd As Object
    Public Function WELoadDefaultValue()
        Dim i
        For i = 0 To UBound(garrWEActions)
            Dim sAction, sActionType, sCode, j
            sActionType = UCase(garrWEActions(i)(0))
            sAction = UCase(garrWEActions(i)(1))
            ' Wrapping the list in commas and dropping the space after each comma lets InStr match
            ' whole names; e.g. "Qty, [Price],<Note>" becomes ",QTY,[PRICE],<NOTE>,".
            sCode = "," & Replace(UCase(garrWEActions(i)(2)), ", ", ",") & ","
            ' Only the row fields are uppercased here, not gsWEActionType or gsWEAction.
            If sActionType = gsWEActionType And sAction = gsWEAction Then
                For j = 0 To UBound(garrWEControls)
                    If IsArray(garrWEControls(j)) Then
                        Dim bCanInput, sDefaultValue, sName
                        bCanInput = garrWEControls(j)(giWECanInput)
                        sDefaultValue = garrWEControls(j)(giWEDefaultValue)
                        sName = UCase(garrWEControls(j)(0))

                        ' Dropping the first six characters removes the prefix only when the name
                        ' starts with it.
                        If InStr(sName, "SODICK") > 0 Then '过滤SODICK系列机床
                            sName = sName.substring(6)
                        End If

                        ' In add mode, a name listed plain, in brackets or in angle brackets gets
                        ' its default; otherwise only angle-bracketed names do. A slot that
                        ' already holds a value is left as it is.
                        If garrWEControls(j)(giWEValue) & "" = "" And ((gbWEAdd And (InStr(sCode, "," & sName & ",") > 0 Or InStr(sCode, ",[" & sName & "],") > 0 Or InStr(sCode, ",<" & sName & ">,") > 0)) Or (Not gbWEAdd And (InStr(sCode, ",<" & sName & ">,") > 0))) Then
                            Dim t
                            t = sDefaultValue & ""
                            ' The placeholder tokens are compared case-sensitively.
                            If t = "#time#" OrElse t = "#date#" Then
                                garrWEControls(j)(giWEValue) = utils.FmtTime100(Date.Now)
                            ElseIf t = "#ulogin#" Then
                                garrWEControls(j)(giWEValue) = utils.getLoginInfo("gguid")
                            ElseIf IsDate(sDefaultValue) Then
                                garrWEControls(j)(giWEValue) = utils.FmtTime100(sDefaultValue)
                            Else
                                garrWEControls(j)(giWEValue) = sDefaultValue
                            End If
                        End If
                    End If
                Next
                ' Only the first matching action row is applied.
                Exit For
            End If
        Next
    End Function

    Public Function WELoadDataFromSession()
        Dim i
        For i = 0 To UBound(garrWEControls)
            If IsArray(garrWEControls(i)) Then
                Dim bCanInput, bEscape, sAction, sActionType, sSubType
                sActionType = garrWEControls(i)(0)
                sAction = UCase(garrWEControls(i)(2) & "")
                sSubType = UCase(garrWEControls(i)(3) & "")
                bCanInput = garrWEControls(i)(giWECanInput)
                bEscape = garrWEControls(i)(7)

                ' Only controls whose input flag and element 7 are both set are restored.
                If bCanInput And bEscape Then
                    ' The key is element 0, the uppercased elements 2 and 3, then "Session"; e.g.
                    ' "Order", "codeinput", "cust" gives "OrderCODEINPUTCUSTSession".
                    garrWEControls(i)(giWEValue) = utils.getSessionInfo(sActionType & sAction & sSubType & "Session", sActionType)
                    Select Case sAction
                        Case "CODEINPUT"
                            Dim sType
                            sType = sSubType
                            garrWEControls(i)(giWEValue2) = utils.getSessionInfo(sType, "ExtendCode") '是否扩展代码
                    End Select
                End If
            End If
        Next
    End Function
End Class
