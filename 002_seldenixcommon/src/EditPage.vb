' Builds a server-side description of an edit form and generates the client-side script for its
' fields. WEInit sets the shared state first, WEResetControlsArray and WEResetActionsArray size
' the tables, and the WEAddControl* and WEAddAction methods then append rows in call order. Each
' control is a fixed-width array stored in garrWEControls and found by name through WEFindControl.
' The getters, setters and script builders all go through that lookup, and together they emit
' JavaScript strings for focusing fields and marking required ones.
Imports System.Web

Partial Public Class EditPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Slot positions inside each three-element action row built by WEAddAction.
    ''' </summary>
    Public Const giWEActionType = 0
    Public Const giWEAction = 1
    Public Const giWEActionField = 2

    ''' <summary>
    ''' Slot positions inside each control row; rows hold 18 slots (0 to 17), and the remaining
    ''' slots are addressed by the giWECanInput, giWEValue and related constants.
    ''' </summary>
    Public Const giWEName = 0
    Public Const giWEFieldName = 1
    Public Const giWEShowType = 2
    Public Const giWEShowType2 = 3
    Public Const giWEFieldType = 4
    Public Const giWECaption = 5
    Public Const giWEMax = 6
    Public Const giWESession = 7
    Public Const giWEValueStyle = 8
    Public Const giWEValueTDStyle = 9
    Public Const giWEMin = 14


    Public giWEControlsCount   ' количество полей в массиве, номер следующего пустого элемента
    Public giWEActionsCount   ' количество полей в массиве, номер следующего пустого элемента
    Public gsWECheckScript
    Public gbWEFormPosted
    Public gsWEFormName, gsWEPathRoot, gsWEPGuid
    Public gbWEAddUDF
    ''' <summary>
    ''' WEInit creates a fresh upload object when the caller passes Nothing; WESetUploadObject can
    ''' replace it later.
    ''' </summary>
    Public goWEUpload As upload
    Public goWEHost
    ''' <summary>
    ''' Defaults to True and is not touched by WEInit, so it keeps any value set before or after
    ''' initialisation.
    ''' </summary>
    Public gbWEShowColonTip As Boolean = True

    ''' <summary>
    ''' The shorter overloads forward Nothing for the upload object and/or host, which makes the
    ''' full overload create its own upload instance.
    ''' </summary>
    Public Function WEInit(ByVal sPguid, ByVal sForm, ByVal sPathRoot)
        WEInit(sPguid, sForm, sPathRoot, Nothing, Nothing)
    End Function
    Public Function WEInit(ByVal sPguid, ByVal sForm, ByVal sPathRoot, ByRef oHost)
        WEInit(sPguid, sForm, sPathRoot, Nothing, oHost)
    End Function

    ''' <summary>
    ''' Resets all per-form state, so it must run before the reset and add methods; calling it again
    ''' discards the form name, flags and counters of the previous form.
    ''' </summary>
    Public Function WEInit(ByVal sPguid, ByVal sForm, ByVal sPathRoot, ByRef oUpload, ByRef oHost)
        ' The counters start at -1 and become 0 only in WEResetControlsArray and
        ' WEResetActionsArray, so those must be called before any add.
        giWEControlsCount = -1
        giWEActionsCount = -1
        gsWECheckScript = ""
        gbWEAdd = False
        gbWEFormPosted = False
        gsWEFormName = sForm
        gsWEPathRoot = sPathRoot
        gsWEPGuid = sPguid
        gsWEAction = ""
        gbWEAddUDF = False
        If (IsNothing(oUpload)) Then
            goWEUpload = New upload
        Else
            goWEUpload = oUpload
        End If
        goWEHost = oHost
    End Function

    Public Function WEResetControlsArray(ByVal lCount)
        ' Capacity is fixed here: lCount 5 gives slots 0 to 4, so a sixth add would index past the
        ' end; earlier rows are discarded because ReDim is used without Preserve.
        ReDim garrWEControls(lCount - 1)
        ' The counter is the index the next add writes to, not the number of rows the array can
        ' hold.
        giWEControlsCount = 0
    End Function

    ''' <summary>
    ''' Creates a display-only row: CanInput is False, CanEmpty is True, values, min, default and
    ''' tag are empty, and the caption cell class is blank.
    ''' </summary>
    Public Function WEAddControl(ByVal sName, ByVal sFieldName, ByVal sShowType, ByVal sShowType2, ByVal sFieldType, ByVal sCaption, ByVal sMax, ByVal bSession, ByVal sValueStyle, ByVal sValueTDStyle)
        Dim arrTmp(17)
        arrTmp(giWEName) = sName
        arrTmp(giWEFieldName) = sFieldName
        arrTmp(giWEShowType) = sShowType
        arrTmp(giWEShowType2) = sShowType2
        arrTmp(giWEFieldType) = sFieldType
        arrTmp(giWECaption) = sCaption
        arrTmp(giWEMax) = sMax
        arrTmp(giWESession) = bSession
        arrTmp(giWEValueStyle) = sValueStyle
        arrTmp(giWEValueTDStyle) = sValueTDStyle
        arrTmp(giWECanInput) = False
        arrTmp(giWECanEmpty) = True
        arrTmp(giWEValue) = ""
        arrTmp(giWEValue2) = ""
        arrTmp(giWEMin) = ""
        arrTmp(giWEDefaultValue) = ""
        arrTmp(giWETag) = ""
        arrTmp(giWECaptionTDClass) = ""
        ' Rows are stored in call order and never checked for duplicate names, so a repeated name
        ' yields two rows of which only the first is found.
        garrWEControls(giWEControlsCount) = arrTmp
        giWEControlsCount += 1
    End Function

    ''' <summary>
    ''' Same as the previous overload except the caption cell class comes from the caller instead of
    ''' being blank.
    ''' </summary>
    Public Function WEAddControl(ByVal sName, ByVal sFieldName, ByVal sShowType, ByVal sShowType2, ByVal sFieldType, ByVal sCaption, ByVal sMax, ByVal bSession, ByVal sValueStyle, ByVal sValueTDStyle, ByVal sCaptionTDClass)
        Dim arrTmp(17)
        arrTmp(giWEName) = sName
        arrTmp(giWEFieldName) = sFieldName
        arrTmp(giWEShowType) = sShowType
        arrTmp(giWEShowType2) = sShowType2
        arrTmp(giWEFieldType) = sFieldType
        arrTmp(giWECaption) = sCaption
        arrTmp(giWEMax) = sMax
        arrTmp(giWESession) = bSession
        arrTmp(giWEValueStyle) = sValueStyle
        arrTmp(giWEValueTDStyle) = sValueTDStyle
        arrTmp(giWECanInput) = False
        arrTmp(giWECanEmpty) = True
        arrTmp(giWEValue) = ""
        arrTmp(giWEValue2) = ""
        arrTmp(giWEMin) = ""
        arrTmp(giWEDefaultValue) = ""
        arrTmp(giWETag) = ""
        arrTmp(giWECaptionTDClass) = sCaptionTDClass
        garrWEControls(giWEControlsCount) = arrTmp
        giWEControlsCount += 1
    End Function

    ''' <summary>
    ''' Unlike WEAddControl, this version lets the caller set input and required flags, values, min,
    ''' default and tag, and the optional parameters fall back to the same defaults.
    ''' </summary>
    Public Function WEAddControlExt(ByVal sName, ByVal sFieldName, ByVal sShowType, ByVal sShowType2, ByVal sFieldType, ByVal sCaption, Optional ByVal sMax = "", Optional ByVal bSession = False, Optional ByVal sValueStyle = "", Optional ByVal sValueTDStyle = "", Optional ByVal bCanInput = False, Optional ByVal bCanEmpty = True, Optional ByVal sValue = "", Optional ByVal sValue2 = "", Optional ByVal sMin = "", Optional ByVal sDefaultValue = "", Optional ByVal sTag = "")
        Dim arrTmp(17)
        arrTmp(giWEName) = sName
        arrTmp(giWEFieldName) = sFieldName
        arrTmp(giWEShowType) = sShowType
        arrTmp(giWEShowType2) = sShowType2
        arrTmp(giWEFieldType) = sFieldType
        arrTmp(giWECaption) = sCaption
        arrTmp(giWEMax) = sMax
        arrTmp(giWESession) = bSession
        arrTmp(giWEValueStyle) = sValueStyle
        arrTmp(giWEValueTDStyle) = sValueTDStyle
        arrTmp(giWECanInput) = bCanInput
        arrTmp(giWECanEmpty) = bCanEmpty
        arrTmp(giWEValue) = sValue
        arrTmp(giWEValue2) = sValue2
        arrTmp(giWEMin) = sMin
        arrTmp(giWEDefaultValue) = sDefaultValue
        arrTmp(giWETag) = sTag
        arrTmp(giWECaptionTDClass) = ""
        garrWEControls(giWEControlsCount) = arrTmp
        giWEControlsCount += 1
    End Function

    ''' <summary>
    ''' Fully explicit variant with no optional parameters; it is the only add that sets both the
    ''' extended fields and the caption cell class.
    ''' </summary>
    Public Function WEAddControlExt(ByVal sName, ByVal sFieldName, ByVal sShowType, ByVal sShowType2, ByVal sFieldType, ByVal sCaption, ByVal sMax, ByVal bSession, ByVal sValueStyle, ByVal sValueTDStyle, ByVal bCanInput, ByVal bCanEmpty, ByVal sValue, ByVal sValue2, ByVal sMin, ByVal sDefaultValue, ByVal sTag, ByVal sCaptionTDClass)
        Dim arrTmp(17)
        arrTmp(giWEName) = sName
        arrTmp(giWEFieldName) = sFieldName
        arrTmp(giWEShowType) = sShowType
        arrTmp(giWEShowType2) = sShowType2
        arrTmp(giWEFieldType) = sFieldType
        arrTmp(giWECaption) = sCaption
        arrTmp(giWEMax) = sMax
        arrTmp(giWESession) = bSession
        arrTmp(giWEValueStyle) = sValueStyle
        arrTmp(giWEValueTDStyle) = sValueTDStyle
        arrTmp(giWECanInput) = bCanInput
        arrTmp(giWECanEmpty) = bCanEmpty
        arrTmp(giWEValue) = sValue
        arrTmp(giWEValue2) = sValue2
        arrTmp(giWEMin) = sMin
        arrTmp(giWEDefaultValue) = sDefaultValue
        arrTmp(giWETag) = sTag
        arrTmp(giWECaptionTDClass) = sCaptionTDClass
        garrWEControls(giWEControlsCount) = arrTmp
        giWEControlsCount += 1
    End Function

    Public Function WEResetActionsArray(ByVal lCount)
        ReDim garrWEActions(lCount - 1)
        giWEActionsCount = 0
    End Function

    ''' <summary>
    ''' Each action row keeps its type, action and field in that order; the same fixed-capacity rule
    ''' as for controls applies.
    ''' </summary>
    Public Function WEAddAction(ByVal sActionType, ByVal sAction, ByVal sActionField)
        Dim arrTmp(2)
        arrTmp(giWEActionType) = sActionType
        arrTmp(giWEAction) = sAction
        arrTmp(giWEActionField) = sActionField
        garrWEActions(giWEActionsCount) = arrTmp
        giWEActionsCount += 1
    End Function

    ''' <summary>
    ''' iIndex is one of the slot constants, e.g. giWECaption returns the caption text of the named
    ''' control.
    ''' </summary>
    Public Function WEGetControlValue(ByVal sName, ByVal iIndex)
        Dim i = WEFindControl(sName)
        If (i >= 0) Then
            WEGetControlValue = garrWEControls(i)(iIndex)
        Else
            WEGetControlValue = ""
        End If
    End Function

    ''' <summary>
    ''' Writes into the stored row in place, so later script builders see the new value.
    ''' </summary>
    Public Function WESetControlValue(ByVal sName, ByVal iIndex, ByVal sValue)
        Dim i = WEFindControl(sName)
        If (i >= 0) Then
            garrWEControls(i)(iIndex) = sValue
        End If
    End Function

    ''' <summary>
    ''' The name comparison ignores case and the first matching row wins; slots never filled are
    ''' skipped by the IsArray test.
    ''' </summary>
    Public Function WEFindControl(ByVal sName)
        Dim i
        WEFindControl = -1
        For i = 0 To UBound(garrWEControls)
            If (IsArray(garrWEControls(i)) AndAlso UCase(sName) = UCase(garrWEControls(i)(0))) Then
                WEFindControl = i
                Exit Function
            End If
        Next
        ' When no row matches, a message is written into the page and the response is ended, so
        ' the caller's page output stops here.
        HttpContext.Current.Response.Write("<BR>The control " & sName & " is not exist<BR>")
        HttpContext.Current.Response.End()
    End Function

    Public Function WESetAddModel(ByVal b)
        gbWEAdd = b
    End Function

    Public Function WESetUploadObject(ByRef oUpload)
        goWEUpload = oUpload
    End Function

    Public Function WESetFormPosted(ByVal b)
        gbWEFormPosted = b
    End Function

    ''' <summary>
    ''' Returns an empty string unless the control accepts input; otherwise it returns a try/catch
    ''' block, so a missing element in the browser does not stop the rest of the script.
    ''' </summary>
    Public Function WESetFocus(ByVal sName)
        Dim r, c, a

        WESetFocus = ""
        ' The lookup ends the response for an unknown name, so this line only continues with a
        ' real row.
        c = garrWEControls(WEFindControl(sName))
        r = UCase(c(giWEShowType2))
        a = c(giWECanInput)
        If (IsArray(c) AndAlso a) Then
            WESetFocus = WESetFocus & "try{" & vbNewLine
            ' MEDIT and MEDIT2 fields are focused through an element named after the control plus
            ' DIV when utils.CanMDataInput allows it; otherwise they are focused as plain form
            ' fields.
            If ((r = "MEDIT") Or (r = "MEDIT2")) Then
                If (utils.CanMDataInput()) Then
                    WESetFocus = WESetFocus & sName & "DIV.focus();" & vbNewLine
                Else
                    WESetFocus = WESetFocus & "document." & gsWEFormName & "." & sName & ".focus();" & vbNewLine
                End If
            Else
                ' Other fields are focused and their text selected, e.g. name Qty on form frm
                ' gives document.frm.Qty.focus(); and document.frm.Qty.select();.
                WESetFocus = WESetFocus & "document." & gsWEFormName & "." & sName & ".focus();" & vbNewLine
                WESetFocus = WESetFocus & "document." & gsWEFormName & "." & sName & ".select();" & vbNewLine
            End If
            WESetFocus = WESetFocus & "}" & vbNewLine
            WESetFocus = WESetFocus & "catch(e){}" & vbNewLine
        End If
    End Function

    ''' <summary>
    ''' Returns one WEExtendFieldSet call per required control, each indented by two tabs for
    ''' embedding in an onload handler; it returns an empty string when no control is required.
    ''' </summary>
    Public Function WEExtendFieldSetScriptWindowOnload()
        Dim i, s, r, a
        WEExtendFieldSetScriptWindowOnload = ""
        For i = 0 To UBound(garrWEControls)
            If (IsArray(garrWEControls(i))) Then
                ' Concatenating an empty string turns a Nothing name or show type into an empty
                ' string before UCase and string building.
                s = garrWEControls(i)(giWEName) & ""
                r = UCase(garrWEControls(i)(giWEShowType2) & "")
                a = garrWEControls(i)(giWECanEmpty)
                ' Only rows whose CanEmpty flag is False, meaning required fields, are emitted.
                If ((a = False)) Then
                    ' The target element is chosen by the same MEDIT and utils.CanMDataInput rule
                    ' as in WESetFocus, so both scripts address the same element.
                    If (r = "MEDIT" Or r = "MEDIT2") Then
                        If (utils.CanMDataInput()) Then
                            WEExtendFieldSetScriptWindowOnload = WEExtendFieldSetScriptWindowOnload & vbTab & vbTab & "WEExtendFieldSet(" & s & "DIV);" & vbNewLine
                        Else
                            WEExtendFieldSetScriptWindowOnload = WEExtendFieldSetScriptWindowOnload & vbTab & vbTab & "WEExtendFieldSet(document." & gsWEFormName & "." & s & ");" & vbNewLine
                        End If
                    Else
                        WEExtendFieldSetScriptWindowOnload = WEExtendFieldSetScriptWindowOnload & vbTab & vbTab & "WEExtendFieldSet(document." & gsWEFormName & "." & s & ");" & vbNewLine
                    End If
                End If
            End If
        Next
    End Function

End Class
