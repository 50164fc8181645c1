' Renders HTML for hidden and checkbox edit controls and sets each control's input and empty flags
' from the first action rule that matches. A control is an array in garrWEControls: slot 0 is its
' name, 3 its type, 5 its caption and 8 its style, and the giWE* constants locate its value,
' input, empty and default slots. WELoadAction writes the CanInput, CanEmpty and DefaultValue
' slots, and WEShowCheckBox reads CanInput. Both render functions pass the same control array to
' WEBuildCheckScript.
Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class EditPage
    Inherits System.Web.UI.Page

    ' pseudo enums w/equates; watch for these in sizes!
    '   can_input         can_empty         value             default_value

    Public Function WEShowHidden(ByRef aControl) As Object
        Dim sReturn As Object
        Dim sControl, sValue, sStyle, sControlCaseless
        sControl = aControl(0)
        sControlCaseless = UCase(aControl(3))
        sValue = aControl(giWEValue)
        sStyle = aControl(8)

        ' The hidden field always carries the raw value. USER and PROJ types also get a readonly
        ' box showing the looked-up name, with "user" or "proj" prefixed to its id so it doesn't
        ' clash: control "owner" of type USER gives hidden "owner" plus box "userowner".
        sReturn = "<input type=hidden id=""" & sControl & """ name=""" & sControl & """"
        sReturn = sReturn & " value=""" & utils.SInputEnc(sValue) & """>"
        ' This width applies only to the readonly display box, since the hidden input never takes
        ' a style.
        If gbWEAddUDF And sStyle = "" Then
            sStyle = "width:120px"
        End If
        Select Case UCase(sControlCaseless)
            Case "USER"
                sReturn = sReturn & "<input class=""read"" readonly value=""" & utils.SInputEnc(utils.getUserValue(sValue, "uname")) _
                            & """ name=""user" & sControl & """ id=""user" & sControl & """"
                If sStyle <> "" Then
                    sReturn = sReturn & " style=""" & sStyle & """"
                End If
                sReturn = sReturn & ">"
            Case "PROJ"
                sReturn = sReturn & "<input class=""read"" readonly value=""" & utils.SInputEnc(utils.getProjValue(sValue, "pname")) _
                            & """ name=""proj" & sControl & """ id=""proj" & sControl & """"
                If sStyle <> "" Then
                    sReturn = sReturn & " style=""" & sStyle & """"
                End If
                sReturn = sReturn & ">"
        End Select
        WEBuildCheckScript(aControl)
        WEShowHidden = sReturn
    End Function

    Public Function WEShowCheckBox(ByRef aControl) As Object
        Dim sChkName, sId, sValue, sCtlName, sCanInput, sReturn, sStyle, sControlCaseless, sCaption

        sChkName = aControl(0)
        sCtlName = UCase(aControl(3))
        sValue = aControl(giWEValue)
        sStyle = aControl(8)
        sCaption = aControl(5)
        sCanInput = aControl(giWECanInput)
        sId = sChkName
        sReturn = ""
        ' A disabled checkbox is not submitted by browsers. So the value travels in a hidden field
        ' under the real name, and the checkbox is renamed: "active" becomes "activeReadOnly".
        If Not sCanInput Then
            ' consider it Readonly if we can't input data
            sReturn = "<input type=hidden id=""" & sId & """ name=""" & sId & """ value=""" & utils.SInputEnc(sValue) & """>"
            sChkName = sChkName & "ReadOnly"
        End If
        sControlCaseless = UCase(sCtlName)
        ' Types other than CHECK return only the hidden field, or an empty string when input is
        ' allowed.
        If sControlCaseless = "CHECK" Then
            sReturn = sReturn & "<input type=checkbox name=""" & sChkName & """ id=""" & sChkName & """ value=""Y"""
            ' Only an exact "Y" ticks the box, and a ticked box posts "Y".
            If sValue = "Y" Then
                sReturn = sReturn & " checked "
            End If
            If Not sCanInput Then
                sReturn = sReturn & " DISABLED "
            End If
            sReturn = sReturn & ">"
        End If
        WEBuildCheckScript(aControl)
        WEShowCheckBox = sReturn
    End Function

    Public Function WELoadAction(ByVal sActionType, ByVal sAction)
        Dim iCount, iControl, colNames, iAction, sCheck, iActionType

        gsWEActionType = UCase(sActionType)
        gsWEAction = UCase(sAction)

        ' Only the first entry whose type and action both match is applied (Exit For). Entry slots
        ' are 0 type, 1 action and 2 the comma list of controls.
        For iCount = 0 To UBound(garrWEActions)
            If IsArray(garrWEActions(iCount)) Then
                iActionType = UCase(garrWEActions(iCount)(0))
                iAction = UCase(garrWEActions(iCount)(1))
                sCheck = UCase(garrWEActions(iCount)(2))
                If iActionType = gsWEActionType And iAction = gsWEAction Then
                    ' Spaces are removed and the list is wrapped in commas, so a name only matches
                    ' whole: "a, [b]" becomes ",a,[b],".
                    sCheck = "," & Replace(sCheck, " ", "") & ","
                    For iControl = 0 To UBound(garrWEControls)
                        If IsArray(garrWEControls(iControl)) Then
                            colNames = UCase(garrWEControls(iControl)(0))
                            ' SODICKUDF controls skip the rules. They are only made read-only,
                            ' with a cleared default, when the action type is empty.
                            If Left(colNames, 9) <> "SODICKUDF" Then
                                ' This test uses the action type as passed, not uppercased. It
                                ' clears the default of every rule-governed control before the
                                ' rules apply.
                                If InStr(sActionType, "EDITP") > 0 Then
                                    garrWEControls(iControl)(giWEDefaultValue) = ""
                                End If
                                ' A bracketed name means required input: editable and never empty.
                                If InStr(sCheck, ",[" & colNames & "],") > 0 Then
                                    garrWEControls(iControl)(giWECanInput) = True
                                    garrWEControls(iControl)(giWECanEmpty) = False
                                ElseIf InStr(sCheck, ",<" & colNames & ">,") > 0 Then
                                    garrWEControls(iControl)(giWECanEmpty) = True
                                    If gbWEFormPosted Then
                                        garrWEControls(iControl)(giWECanInput) = True
                                    Else
                                        garrWEControls(iControl)(giWECanInput) = False
                                    End If
                                Else
                                    ' A plain listed name is editable and optional. Unlisted
                                    ' controls become read-only and lose their default.
                                    garrWEControls(iControl)(giWECanEmpty) = True
                                    If InStr(sCheck, "," & colNames & ",") > 0 Then
                                        garrWEControls(iControl)(giWECanInput) = True
                                    Else
                                        garrWEControls(iControl)(giWECanInput) = False
                                        garrWEControls(iControl)(giWEDefaultValue) = ""
                                    End If
                                End If
                            ElseIf sActionType = "" Then
                                garrWEControls(iControl)(giWECanEmpty) = True
                                garrWEControls(iControl)(giWECanInput) = False
                                garrWEControls(iControl)(giWEDefaultValue) = ""
                            End If
                        End If
                    Next
                    Exit For
                End If
            End If
        Next
    End Function

End Class
