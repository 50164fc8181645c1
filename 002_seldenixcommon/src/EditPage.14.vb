Imports System.Web.HttpContext
Imports System.Web.UI.Page

Partial Public Class EditPage
    Inherits System.Web.UI.Page


#Region "Two Date ---- ONLY is Search Control "

    ''' <summary>
    ''' Fills in and persists the from-date, to-date and checkbox values of the two-date search
    ''' controls kept in the shared garrWEControls array. Each method handles only entries whose
    ''' column 2 is "UCONTROL" and whose column 3 is "TWODATE". WEParseTwoDate reads the "From",
    ''' "To" and "chk" fields, each prefixed to the control name, from the request.
    ''' WESaveTwoDateToSession stores those three slots in session, and WELoadTwoDateFromSession
    ''' reads them back under the same keys, so saving must come before loading for values to carry
    ''' over. Parsing and loading both replace an empty from value with the date seven days back and
    ''' an empty to value with the date seven days ahead.
    ''' </summary>
    Function WEParseTwoDate()

        Dim bCheck
        Dim sName, sType, sDBType, I

        ' Slots of the first dimension that are not arrays are skipped.
        For I = 0 To UBound(garrWEControls, 1)
            If IsArray(garrWEControls(i)) Then

                sName = garrWEControls(i)(0) & ""

                bCheck = garrWEControls(i)(giWECanInput)

                sType = UCase(garrWEControls(i)(2) & "")
                sDBType = UCase(garrWEControls(i)(3) & "")

                ' The type strings are upper-cased first, so lower-case values also match. Entries
                ' whose giWECanInput flag is false keep their current values, and no defaults are
                ' applied to them.
                If (sType = "UCONTROL") And (sDBType = "TWODATE") AndAlso bCheck Then

                    ' Non-POST requests read the three fields from the query string. Multipart
                    ' POSTs read them through goWEUpload.getForm instead of Request.Form.
                    If Current.Request.ServerVariables("REQUEST_METHOD") = "POST" Then
                        If InStr(LCase(Current.Request.ServerVariables("HTTP_CONTENT_TYPE")), "multipart/form-data") > 0 Then
                            garrWEControls(i)(giWEValue) = goWEUpload.getForm("From" & sName) & ""
                            garrWEControls(i)(giWEValue2) = goWEUpload.getForm("To" & sName) & ""
                            garrWEControls(i)(giWETag) = goWEUpload.getForm("chk" & sName) & ""
                        Else
                            garrWEControls(i)(giWEValue) = Current.Request.Form.Item("From" & sName) & ""
                            garrWEControls(i)(giWEValue2) = Current.Request.Form.Item("To" & sName) & ""
                            garrWEControls(i)(giWETag) = Current.Request.Form.Item("chk" & sName) & ""

                        End If
                    Else
                        garrWEControls(i)(giWEValue) = Current.Request.QueryString.Item("From" & sName) & ""
                        garrWEControls(i)(giWEValue2) = Current.Request.QueryString.Item("To" & sName) & ""
                        garrWEControls(i)(giWETag) = Current.Request.QueryString.Item("chk" & sName) & ""
                    End If

                    ' Appending "" turns a missing field into an empty string, so absent and blank
                    ' inputs both get the default.
                    If (garrWEControls(i)(giWEValue) & "") = "" Then
                        garrWEControls(i)(giWEValue) = utils.FmtTime100(DateAdd("d", -7, Date.Now()))
                    End If

                    If (garrWEControls(i)(giWEValue2) & "") = "" Then
                        garrWEControls(i)(giWEValue2) = utils.FmtTime100(DateAdd("d", 7, Date.Now()))
                    End If

                    ' Slashes become dashes, so a value entered as a/b/c is stored as a-b-c. This
                    ' applies to typed values and to defaults alike.
                    garrWEControls(i)(giWEValue) = Replace(garrWEControls(i)(giWEValue), "/", "-")
                    garrWEControls(i)(giWEValue2) = Replace(garrWEControls(i)(giWEValue2), "/", "-")
                End If
            End If
        Next
    End Function

    Function WELoadTwoDateFromSession()

        Dim bCheck
        Dim sName, sType, sDBType, I

        For I = 0 To UBound(garrWEControls, 1)
            If IsArray(garrWEControls(i)) Then

                sName = garrWEControls(i)(0)

                sType = garrWEControls(i)(2)
                sDBType = garrWEControls(i)(3)

                If (sType = "UCONTROL") And (sDBType = "TWODATE") Then

                    bCheck = garrWEControls(i)(7)

                    ' Only entries flagged in column 7 are restored from session. The defaults
                    ' below still apply to every two-date entry, restored or not.
                    If bCheck Then

                        ' These keys match the ones WESaveTwoDateToSession writes. The second
                        ' argument is the plain field name used in the request.
                        garrWEControls(i)(giWEValue) = utils.getSessionInfo("TWODATEFrom" & sName & "Session", "From" & sName)
                        garrWEControls(i)(giWEValue2) = utils.getSessionInfo("TWODATETo" & sName & "Session", "To" & sName)
                        garrWEControls(i)(giWETag) = utils.getSessionInfo("TWODATEchk" & sName, "chk" & sName)
                    End If

                    If (garrWEControls(i)(giWEValue) & "") = "" Then
                        garrWEControls(i)(giWEValue) = utils.FmtTime100(DateAdd("d", -7, Date.Now()))
                    End If

                    If (garrWEControls(i)(giWEValue2) & "") = "" Then
                        garrWEControls(i)(giWEValue2) = utils.FmtTime100(DateAdd("d", 7, Date.Now()))
                    End If

                End If
            End If
        Next
    End Function

    Function WESaveTwoDateToSession()

        Dim bCheck
        Dim sName, sType, sDBType, I
        Dim sFrom, sTo, sTag

        For I = 0 To UBound(garrWEControls, 1)
            If IsArray(garrWEControls(i)) Then

                sName = garrWEControls(i)(0) & ""

                sType = UCase(garrWEControls(i)(2) & "")
                sDBType = UCase(garrWEControls(i)(3) & "")

                bCheck = garrWEControls(i)(7)
                sFrom = garrWEControls(i)(giWEValue)
                sTo = garrWEControls(i)(giWEValue2) & ""
                sTag = garrWEControls(i)(giWETag) & ""

                ' Values are read for every entry, but they are stored only for two-date entries
                ' with the column 7 flag set.
                If (sType = "UCONTROL") And (sDBType = "TWODATE") Then
                    If (bCheck) Then
                        utils.setSessionInfo("TWODATEFrom" & sName & "Session", "From" & sName, sFrom)
                        utils.setSessionInfo("TWODATETo" & sName & "Session", "To" & sName, sTo)
                        utils.setSessionInfo("TWODATEchk" & sName, "chk" & sName, sTag)
                    End If
                End If
            End If
        Next
    End Function

#End Region

End Class
