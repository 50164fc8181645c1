' Copies the current row of a recordset into the shared garrWEControls table, which holds one
' array entry per edit control. Each entry is matched to a column by comparing its element 1 with
' the column name, ignoring case. The column text is stored in the entry's giWEValue slot. That
' value is then adjusted according to the entry's type strings in elements 2 and 3 and its
' giWEValue2 and giWETag flags.
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HTMLControls


Partial Public Class EditPage
    Inherits System.Web.UI.Page

#Region "WE Definitions"

    '   Values Constants

    '   Tag Values Constants

    '   Коллекция описаний полей

#End Region


#Region "WE Data Binding"

    ''' <summary>
    ''' Reads only the row the recordset is positioned on and never moves it. Nothing changes when
    ''' the recordset is Nothing or at EOF. Results are left in garrWEControls rather than returned.
    ''' </summary>
    Public Function WELoadDataFromRst(ByRef oRst As Object) As Object

        Dim i As Object, j As Object, sControlName As Object, sControlType As Object
        Dim sFieldName As Object, sFieldValue As Object

        '   Обходим все описание полей (предполагаем, что все связанные контролы идут подряд
        '       и все контролы без поля представления свойств вынесены в отдельную группу)
        If Not (oRst Is Nothing) Then
            If (Not (oRst.EOF)) Then
                ' Every control entry is compared against every column, so any control with no
                ' matching column keeps its previous value. Entries that are not arrays are
                ' skipped.
                For j = 0 To UBound(garrWEControls)

                    '   Обходим все поля в текущем наборе
                    If IsArray(garrWEControls(j)) Then
                        For i = 0 To (oRst.fields.count() - 1)

                            sControlName = garrWEControls(j)(1) & ""
                            sControlType = UCase(garrWEControls(j)(2) & "")
                            sFieldName = UCase(garrWEControls(j)(3) & "")
                            ' A giWEValue2 of "Y" in any case selects the work-time conversion
                            ' below.
                            sFieldValue = garrWEControls(j)(giWEValue2) & ""

                            '   Проверяем, что текущему полю соответствует текущий элемент управления
                            If UCase(oRst.fields(i).name) = UCase(sControlName) Then

                                '   Грузим bound value
                                garrWEControls(j)(giWEValue) = oRst.fields(i).Value.ToString() & ""

                                ' The value is reformatted only when IsDate accepts the text;
                                ' otherwise the raw column string is kept.
                                If (sFieldName = "DATE") Or (sFieldName = "TIME") Then
                                    If IsDate(garrWEControls(j)(giWEValue)) Then
                                        garrWEControls(j)(giWEValue) = _
                                            utils.FmtTime100(garrWEControls(j)(giWEValue))
                                    End If
                                End If

                                If (sControlType = "INPUT" And sFieldName = "PASSWORD") _
                                   Or (sControlType = "UCONTROL" And sFieldName = "MEDIT2") Then
                                    garrWEControls(j)(giWEValue) = _
                                        utils.DordatraDecode(garrWEControls(j)(giWEValue))
                                End If

                                If sControlType = "INPUT" And _
                                   (sFieldName = "NUMBER" Or sFieldName = "DOUBLE") _
                                      And UCase(sFieldValue) = "Y" Then
                                    ' A null column yields an empty string through ToString, so it
                                    ' is replaced with "0" before conversion.
                                    If garrWEControls(j)(giWEValue) = "" Then
                                        garrWEControls(j)(giWEValue) = "0"
                                    End If
                                    garrWEControls(j)(giWEValue) = _
                                        utils.WorkTimeConvert(garrWEControls(j)(giWEValue), 1, 2)
                                End If
                                ' This cannot overlap the branch above, because it requires
                                ' giWEValue2 not to be "Y". A giWETag of "Y" means the column
                                ' stores hundredths, for example 12345 becomes 123.45.
                                If sControlType = "INPUT" And _
                                   (sFieldName = "NUMBER" Or sFieldName = "DOUBLE") _
                                      And (Not (UCase(sFieldValue) = "Y") _
                                      And UCase(garrWEControls(j)(giWETag) & "") = "Y") Then
                                    If garrWEControls(j)(giWEValue) = "" Then
                                        garrWEControls(j)(giWEValue) = "0"
                                    End If
                                    garrWEControls(j)(giWEValue) = _
                                        Math.Round(garrWEControls(j)(giWEValue) / 100, 2)
                                End If

                            End If
                        Next
                    End If
                Next
            End If
        End If

    End Function
#End Region


End Class
