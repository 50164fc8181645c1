' Fills, rewrites and stores the per-control values of an edit form held in garrWEControls, whose
' non-array entries are skipped. WEParseData copies request values into each row. WEAnalyseData
' then rewrites CODEINPUT values, and WESaveDataToSession writes rows to the session. Both of
' these read the value slots WEParseData fills, so it is expected to run first.
Imports System.Web

Partial Public Class EditPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Slot indexes into each control row. Slot 0 holds the name, 2 the type, 3 the position and 7
    ''' the save flag, all read without named constants.
    ''' </summary>
    Public Const giWECanInput As Integer = 10
    Public Const giWEValue As Integer = 12
    Public Const giWEValue2 As Integer = 13
    Public Const giWETag As Integer = 16

    ' 分析从客户端提交过来的值 ,要重新修改 si.value,si.value2
    Public Function WEParseData()
        Dim f, ftype, fposion, fname, o2

        For f = 0 To UBound(garrWEControls)
            If IsArray(garrWEControls(f)) Then
                fname = garrWEControls(f)(0) & ""
                ftype = UCase(garrWEControls(f)(2) & "")
                fposion = UCase(garrWEControls(f)(3) & "")

                o2 = garrWEControls(f)(giWECanInput)
                ' A STATE row is read even when its input flag is false.
                If o2 Or ftype = "STATE" Then
                    If HttpContext.Current.Request.ServerVariables("REQUEST_METHOD") = "POST" Then
                        ' Multipart bodies are read through goWEUpload.getForm, other POSTs
                        ' through Request.Form and GETs through the query string. Each branch
                        ' looks up the same three field names.
                        If InStr(LCase(HttpContext.Current.Request.ServerVariables("HTTP_CONTENT_TYPE")), "multipart/form-data") > 0 Then
                            garrWEControls(f)(giWEValue) = goWEUpload.getForm(fname) & ""
                            If ftype = "CODEINPUT" Then
                                ' A CODEINPUT control has a companion field named "chk_" plus its
                                ' name. Browsers omit unchecked boxes, so an empty result becomes
                                ' "N".
                                garrWEControls(f)(giWEValue2) = goWEUpload.getForm("chk_" & fname) & ""
                                If garrWEControls(f)(giWEValue2) = "" Then garrWEControls(f)(giWEValue2) = "N"
                            End If
                            ' A STATE row keeps the field "Memo" plus its name in the tag slot.
                            If ftype = "STATE" Then garrWEControls(f)(giWETag) = goWEUpload.getForm("Memo" & fname) & ""
                        Else
                            garrWEControls(f)(giWEValue) = HttpContext.Current.Request.Form.Item(fname) & ""
                            If ftype = "CODEINPUT" Then
                                garrWEControls(f)(giWEValue2) = HttpContext.Current.Request.Form.Item("chk_" & fname) & ""
                                If garrWEControls(f)(giWEValue2) = "" Then garrWEControls(f)(giWEValue2) = "N"
                            End If
                            If ftype = "STATE" Then garrWEControls(f)(giWETag) = HttpContext.Current.Request.Form.Item("Memo" & fname) & ""
                        End If
                    Else
                        garrWEControls(f)(giWEValue) = HttpContext.Current.Request.QueryString.Item(fname) & ""
                        If ftype = "CODEINPUT" Then
                            garrWEControls(f)(giWEValue2) = HttpContext.Current.Request.QueryString.Item("chk_" & fname) & ""
                            If garrWEControls(f)(giWEValue2) = "" Then garrWEControls(f)(giWEValue2) = "N"
                        End If
                        If ftype = "STATE" Then garrWEControls(f)(giWETag) = HttpContext.Current.Request.QueryString.Item("Memo" & fname) & ""
                    End If
                    ' Only a CHECKBOX at position CHECK is defaulted. An unchecked box gives ""
                    ' and is stored as "N".
                    If ftype = "CHECKBOX" And fposion = "CHECK" Then
                        If garrWEControls(f)(giWEValue) = "" Then garrWEControls(f)(giWEValue) = "N"
                    End If
                End If
            End If
        Next
    End Function

    Function WESaveDataToSession()
        Dim FCanInput, FCanSave, CN, fname, ftype, fposion, fvalue, fvalue2

        For CN = 0 To UBound(garrWEControls)
            If IsArray(garrWEControls(CN)) Then
                fname = garrWEControls(CN)(0) & ""
                ftype = UCase(garrWEControls(CN)(2) & "")
                fposion = UCase(garrWEControls(CN)(3) & "")
                FCanInput = garrWEControls(CN)(giWECanInput)
                FCanSave = garrWEControls(CN)(7)
                fvalue = garrWEControls(CN)(giWEValue)
                fvalue2 = garrWEControls(CN)(giWEValue2) & ""
                ' Both the input and save flags must be truthy. The key joins name, upper-cased
                ' type, position and "Session", so name "Qty", type "text", position "main" gives
                ' "QtyTEXTMAINSession".
                If FCanInput And FCanSave Then
                    Call utils.setSessionInfo(fname & ftype & fposion & "Session", fname, fvalue)
                    Select Case ftype
                        Case "CODEINPUT"
                            Dim fn
                            fn = fposion
                            ' The second value of a CODEINPUT row is stored under its upper-cased
                            ' position string with the item name "ExtendCode".
                            Call utils.setSessionInfo(fn, "ExtendCode", fvalue2)
                    End Select
                End If
            End If
        Next
    End Function

    Function WEAnalyseData()
        Dim f, ftype, fposion, fvalue, fvalue2, fbsname

        For f = 0 To UBound(garrWEControls)
            If IsArray(garrWEControls(f)) Then
                ftype = UCase(garrWEControls(f)(2) & "")
                fposion = UCase(garrWEControls(f)(3) & "")
                fvalue = garrWEControls(f)(giWEValue) & ""
                fvalue2 = garrWEControls(f)(giWEValue2) & ""
                If ftype = "CODEINPUT" Then
                    ' An empty value becomes "None" unless the companion flag is "Y".
                    If fvalue = "" And Not fvalue2 = "Y" Then
                        garrWEControls(f)(giWEValue) = "None"
                    End If
                    ' An empty value with flag "Y" becomes "1", so the call below gets
                    ' GetBSID(gsWEPGuid, position, "1").
                    If fvalue = "" And fvalue2 = "Y" Then
                        garrWEControls(f)(giWEValue) = "1"
                        fvalue = "1"
                    End If
                    fbsname = fposion
                    ' Any value whose flag is "Y" is replaced by the GetBSID result. With any
                    ' other flag the typed value, or "None", stays.
                    If fvalue2 = "Y" Then
                        garrWEControls(f)(giWEValue) = utils.GetBSID(gsWEPGuid, fbsname, fvalue)
                    End If
                End If
            End If
        Next
    End Function
End Class
