' Turns one control's descriptor array into the SQL value text for that column in an update
' statement. Fixed slots give the field name, control kind, subtype and column type, and the giWE
' index constants locate the other slots. Upload controls take their value from goWEUpload, other
' controls are encoded by column type, and an empty result stops the HTTP response.
Imports System.Web

Partial Public Class EditPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns lsSQLField, so a non-array aControl skips every check and yields an empty string.
    ''' </summary>
    Public Function WEBuildOneControlUpdateSQL(ByVal aControl)
        Dim lsSQLField As Object = ""
        Dim lsType As Object
        Dim lsControlType As Object
        Dim lsField As Object
        Dim lsFieldType As Object
        Dim lsValue As Object
        Dim lsValue2 As Object
        Dim lsCanInput As Object
        Dim lsDefaultValue As Object
        Dim lsFileTag As Object
        If IsArray(aControl) Then
            lsField = aControl(1) & ""
            lsType = UCase(aControl(2) & "")
            lsControlType = UCase(aControl(3) & "")
            lsFieldType = UCase(aControl(4) & "")
            lsValue = aControl(giWEValue) & ""
            lsValue2 = aControl(giWEValue2) & ""
            lsCanInput = aControl(giWECanInput)
            lsDefaultValue = aControl(giWEDefaultValue)
            lsFileTag = aControl(giWETag) & ""
            ' Upload lists bypass the column-type switch, so lsFieldType is ignored for them.
            If lsType = "UCONTROL" And lsControlType = "FILES" Then
                lsSQLField = goWEUpload.getFileListCount(lsValue2, lsFileTag)
            Else
                Select Case UCase(lsFieldType)
                    Case "VARCHAR"
                        ' Password inputs and MEDIT2 controls go through utils.DordatraEncode
                        ' before SQL escaping, while other text goes straight to utils.SqlEncode.
                        If (lsType = "INPUT" And lsControlType = "PASSWORD") Or (lsType = "UCONTROL" And lsControlType = "MEDIT2") Then
                            lsSQLField = utils.SqlEncode(utils.DordatraEncode(lsValue))

                        Else
                            lsSQLField = utils.SqlEncode(lsValue)

                        End If

                    Case "NVARCHAR"
                        If (lsType = "INPUT" And lsControlType = "PASSWORD") Or (lsType = "UCONTROL" And lsControlType = "MEDIT2") Then
                            lsSQLField = utils.SqlEncodeUnicode(utils.DordatraEncode(lsValue))

                        Else
                            lsSQLField = utils.SqlEncodeUnicode(lsValue)

                        End If

                    Case "MONEY"
                        ' An empty numeric input becomes zero so CDbl below never sees an empty
                        ' string.
                        If lsValue = "" Then lsValue = "0"
                        ' When the value2 slot holds "Y", the number passes through
                        ' utils.WorkTimeConvert with arguments 2 and 1.
                        If (lsType = "INPUT") And (lsControlType = "NUMBER" Or lsControlType = "DOUBLE") And (UCase(lsValue2) = "Y") Then
                            lsValue = utils.WorkTimeConvert(lsValue, 2, 1)
                        End If
                        ' Without that flag but with tag "Y", the value is scaled by 100, so
                        ' "12.5" becomes 1250.
                        If (lsType = "INPUT") And (lsControlType = "NUMBER" Or lsControlType = "DOUBLE") _
                            And (Not (UCase(lsValue2) = "Y") And (UCase(lsFileTag) = "Y")) Then
                            lsValue = CLng(lsValue * 100)
                        End If

                        ' Appending to the empty start string makes the result text, and
                        ' Math.Round rounds ties to even.
                        lsSQLField &= Math.Round(CDbl(lsValue), 2)

                    Case "INT"
                        If lsValue = "" Then lsValue = "0"
                        If (lsType = "INPUT") And (lsControlType = "NUMBER" Or lsControlType = "DOUBLE") And (UCase(lsValue2) = "Y") Then
                            lsValue = utils.WorkTimeConvert(lsValue, 2, 1)
                        End If
                        If (lsType = "INPUT") And (lsControlType = "NUMBER" Or lsControlType = "DOUBLE") _
                            And (Not (UCase(lsValue2) = "Y") And (UCase(lsFileTag) = "Y")) Then
                            lsValue = CLng(lsValue * 100)
                        End If
                        ' Rounding to a whole number ties to even, so "2.5" gives 2 and "3.5"
                        ' gives 4.
                        lsSQLField = Math.Round(CDbl(lsValue), 0)

                    Case "DATE"
                        ' The #time# and #date# defaults replace any submitted value with the
                        ' current time from utils.FmtTime100.
                        If (lsDefaultValue & "" = "#time#") Or (lsDefaultValue & "" = "#date#") Then
                            lsValue = utils.FmtTime100(DateTime.Now)
                        End If
                        If lsValue = "" Then
                            ' The bare word NULL clears the column instead of writing a date.
                            lsSQLField = "NULL"

                        Else
                            lsSQLField = utils.SDateTimeEnc(lsValue)

                        End If

                End Select


            End If

            ' A column type not matched above leaves the result empty, which writes this message
            ' and ends the response.
            If CStr(lsSQLField) = "" Then
                HttpContext.Current.Response.Write("Function WEBuildOneControlUpdateSQL() return """",Please check your action type and action.")
                HttpContext.Current.Response.End()
            End If

        End If

        WEBuildOneControlUpdateSQL = lsSQLField

    End Function

End Class
