Imports System.Web

Partial Public Class EditPage
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Column index within each control row where the default value is read; the DATE branch
    ''' compares that value against "#time#" and "#date#".
    ''' </summary>
    Public Const giWEDefaultValue As Integer = 15


    ''' <summary>
    ''' Builds a comma-separated list of "column=value" assignments from garrWEControls and returns
    ''' it untyped. An empty result is never handed back normally, because the response is ended
    ''' instead.
    ''' </summary>
    Public Function WEBuildUpdateSQL()
        Dim lsSQL As String = ""
        Dim i
        Dim lsType
        Dim lsName
        Dim lsControl
        Dim lsDefaultValue
        Dim lbCanInput
        Dim lsValue
        Dim lsValue2
        Dim lsDataType
        Dim lsTag
        ' Entries that are not arrays are skipped. In each row, index 1 holds the column name, 2
        ' the control type, 3 the control kind and 4 the data type.
        For i = 0 To UBound(garrWEControls)
            If IsArray(garrWEControls(i)) Then
                lsName = garrWEControls(i)(1) & ""
                lsType = UCase(garrWEControls(i)(2) & "")
                lsControl = UCase(garrWEControls(i)(3) & "")
                lsDataType = UCase(garrWEControls(i)(4) & "")
                lsValue = garrWEControls(i)(giWEValue) & ""
                lsValue2 = garrWEControls(i)(giWEValue2) & ""
                lbCanInput = garrWEControls(i)(giWECanInput)
                lsDefaultValue = garrWEControls(i)(giWEDefaultValue)
                lsTag = garrWEControls(i)(giWETag) & ""

                ' Only rows whose can-input flag is true add an assignment; all others are left
                ' out of the list.
                If lbCanInput Then
                    ' File-list controls store the count returned by getFileListCount for the
                    ' row's second value and tag. The count is added unquoted.
                    If lsType = "UCONTROL" And lsControl = "FILES" Then
                        ' A comma is added only when the list already has text, so the result
                        ' never starts with a separator.
                        If lsSQL <> "" Then
                            lsSQL = lsSQL & ","
                        End If
                        lsSQL = lsSQL & lsName & "=" & goWEUpload.getFileListCount(lsValue2, lsTag)
                    Else
                        ' Any data type other than the five handled below adds nothing to the
                        ' list.
                        Select Case UCase(lsDataType)
                            Case "VARCHAR"

                                If lsSQL <> "" Then
                                    lsSQL = lsSQL & ","
                                End If
                                lsSQL = lsSQL & lsName & "="
                                ' And binds tighter than Or, so this reads as (INPUT and PASSWORD)
                                ' or (UCONTROL and MEDIT2). Those values go through DordatraEncode
                                ' before SQL encoding.
                                If lsType = "INPUT" And lsControl = "PASSWORD" Or lsType = "UCONTROL" And lsControl = "MEDIT2" Then
                                    lsSQL = lsSQL & utils.SqlEncode(utils.DordatraEncode(lsValue))
                                Else
                                    lsSQL = lsSQL & utils.SqlEncode(lsValue)
                                End If

                            Case "NVARCHAR"

                                If lsSQL <> "" Then
                                    lsSQL = lsSQL & ","
                                End If
                                lsSQL = lsSQL & lsName & "="
                                If lsType = "INPUT" And lsControl = "PASSWORD" Or lsType = "UCONTROL" And lsControl = "MEDIT2" Then
                                    lsSQL = lsSQL & utils.SqlEncodeUnicode(utils.DordatraEncode(lsValue))
                                Else
                                    lsSQL = lsSQL & utils.SqlEncodeUnicode(lsValue)
                                End If

                            ' MONEY values are written unquoted. An empty value becomes "0" so
                            ' that CDbl cannot fail.
                            Case "MONEY"

                                If lsSQL <> "" Then
                                    lsSQL = lsSQL & ","
                                End If
                                If lsValue = "" Then
                                    lsValue = "0"
                                End If
                                If lsType = "INPUT" And (lsControl = "NUMBER" Or lsControl = "DOUBLE") And UCase(lsValue2) = "Y" Then
                                    lsValue = utils.WorkTimeConvert(lsValue, 2, 1)
                                End If
                                ' When the second value is not "Y" but the tag is "Y", the value
                                ' is scaled by 100 into a Long. For example, "1.5" becomes 150.
                                If lsType = "INPUT" And (lsControl = "NUMBER" Or lsControl = "DOUBLE") And (Not UCase(lsValue2) = "Y" And UCase(lsTag) = "Y") Then
                                    lsValue = CLng(lsValue * 100)
                                End If

                                ' Rounds to two decimals, so "3.14159" is written as 3.14.
                                lsSQL = lsSQL & lsName & "=" & Math.Round(CDbl(lsValue), 2)

                            Case "INT"

                                If lsSQL <> "" Then
                                    lsSQL = lsSQL & ","
                                End If
                                If lsValue = "" Then
                                    lsValue = "0"
                                End If
                                If lsType = "INPUT" And (lsControl = "NUMBER" Or lsControl = "DOUBLE") And UCase(lsValue2) = "Y" Then
                                    lsValue = utils.WorkTimeConvert(lsValue, 2, 1)
                                End If
                                If lsType = "INPUT" And (lsControl = "NUMBER" Or lsControl = "DOUBLE") And (Not UCase(lsValue2) = "Y" And UCase(lsTag) = "Y") Then
                                    lsValue = CLng(lsValue * 100)
                                End If

                                ' Math.Round with no mode rounds half to even, so 2.5 is written
                                ' as 2 and 3.5 as 4.
                                lsSQL = lsSQL & lsName & "=" & Math.Round(CDbl(lsValue), 0)

                            Case "DATE"

                                If lsSQL <> "" Then
                                    lsSQL = lsSQL & ","
                                End If

                                ' A "#time#" or "#date#" default replaces the submitted value with
                                ' the current time. Such columns are stamped on every update.
                                If lsDefaultValue & "" = "#time#" Or lsDefaultValue & "" = "#date#" Then
                                    lsValue = utils.FmtTime100(Now())
                                End If
                                ' An empty date is written as SQL NULL rather than an empty
                                ' string.
                                If lsValue = "" Then
                                    lsSQL = lsSQL & lsName & "=NULL"
                                Else
                                    lsSQL = lsSQL & lsName & "=" & utils.SDateTimeEnc(lsValue)
                                End If
                        End Select
                    End If
                End If
            End If
        Next

        WEBuildUpdateSQL = lsSQL
        ' If no column qualified, a diagnostic is written and Response.End stops the request.
        ' Callers therefore only see a non-empty result.
        If lsSQL = "" Then
            HttpContext.Current.Response.Write("Function WEBuildUpdateSQL() return """",Please check your action type and action.")
            HttpContext.Current.Response.End()
        End If
    End Function



End Class
