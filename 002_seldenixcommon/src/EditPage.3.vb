' Builds client-side JavaScript validation for one form field per call and appends it to the
' shared string gsWECheckScript, so repeated calls pile up one check block per field in call
' order. Each call reads a field descriptor array for the name, form type, data type, label and
' limits, then picks one branch: a date-range check, a time-format check, or a
' required/number/length check. Each failing generated check calls WEExtendFieldSet, shows an
' alert built from the label and a utils.getRes message, usually focuses the field, and returns
' false. Because of that bare return, the string must end up inside a JavaScript function body,
' and the first failing field stops the checks after it. gsWEFormName must be set before the first
' call, since every element reference is built as document.<form>.<field>.
Imports O2Server2
Imports System.Web.UI
Imports System.Data.SqlClient

Partial Public Class EditPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The result is passed only through gsWECheckScript: the function's return value is never
    ''' assigned. Calling it twice for the same descriptor emits the same block twice.
    ''' </summary>
    Function WEBuildCheckScript(ByRef aControl) As Object
        ' aTemp refers to the same array as aControl, so reading the name through aTemp gives the
        ' same value as aControl(0).
        Dim aTemp = aControl
        Dim asName, asType, asFormType, asLabel, asCanInput, asCanEmpty, asMax, asMin
        asName = aTemp(0)
        ' Form type and data type are upper-cased so that every later comparison ignores case; for
        ' example "input" matches "INPUT".
        asFormType = UCase(aControl(2))
        asType = UCase(aControl(3))
        asLabel = aControl(5)
        asMax = aControl(6)
        ' The three giWE indices select the editable flag, the may-be-empty flag and the minimum.
        ' The two flags are used as Booleans in the And and Not tests below.
        asCanInput = aControl(giWECanInput)
        asCanEmpty = aControl(giWECanEmpty)
        asMin = aControl(giWEMin)
        ' A label holding markup is cut down to its inner text. For example, "<label
        ' for=x>Name</label>" becomes "Name</label>" after the first ">" and then "Name" before
        ' the next "<".
        If InStr(LCase(asLabel), "<label") > 0 Then
            asLabel = Mid(asLabel, InStr(asLabel, ">") + 1)
            asLabel = Left(asLabel, InStr(asLabel, "<") - 1)
        End If
        ' Double quotes are escaped because the label is placed inside a double-quoted JavaScript
        ' string in alert("..."). For example, Size "L" becomes Size \"L\".
        asLabel = Replace(asLabel, """", "\""")
        ' A CHECKBOX field whose type is CHECK gets no validation script at all.
        If asFormType = "CHECKBOX" And asType = "CHECK" Then
            Exit Function
        End If
        ' When gbWEAdd is false, a CODEINPUT field's maximum is forced to "50", replacing any
        ' configured value. Its text-length check below then limits it to 50.
        If asFormType = "CODEINPUT" AndAlso Not gbWEAdd Then
            asMax = "50"
        End If
        ' This branch is taken only when the field is editable. It emits only the date-range check
        ' and skips the required and length checks in the Else branch. A non-editable TWODATE
        ' field falls through to that Else branch instead.
        If asCanInput And asType = "TWODATE" Then
            gsWECheckScript = gsWECheckScript & "try{" & vbCrLf
            ' The comparison runs only while the companion chk<name> element holds "Y". The
            ' From<name> and To<name> elements are passed to datecompile with "/" as the
            ' separator, and this branch does not move focus.
            gsWECheckScript = gsWECheckScript & vbTab & "if (document." & gsWEFormName & ".chk" & asName & ".value == ""Y"")" & vbCrLf
            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "if (datecompile(document." & gsWEFormName & ".From" & asName & ".value,document." & gsWEFormName & ".To" & asName & ".value,""/"")==false)" & vbCrLf
            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "{" & vbCrLf
            gsWECheckScript = gsWECheckScript & vbTab & vbTab & vbTab & "WEExtendFieldSet(document." & gsWEFormName & "." & asName & ");" & vbCrLf
            gsWECheckScript = gsWECheckScript & vbTab & vbTab & vbTab & "alert(""[" & asLabel & "]\n" & utils.getRes("pub_res", "ptMsgDateErr") & """);" & vbCrLf
            gsWECheckScript = gsWECheckScript & vbTab & vbTab & vbTab & "return false;" & vbCrLf
            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "}" & vbCrLf
            gsWECheckScript = gsWECheckScript & "}catch(e){}" & vbCrLf
        ElseIf asCanInput And asType = "TIME" Then
            gsWECheckScript = gsWECheckScript & "try{" & vbCrLf
            gsWECheckScript = gsWECheckScript & vbTab & "var " & asName & "Value;" & vbCrLf
            gsWECheckScript = gsWECheckScript & vbTab & asName & "Value = document." & gsWEFormName & "." & asName & ".value;" & vbCrLf
            gsWECheckScript = gsWECheckScript & vbTab & "if (" & asName & "Value != """" && !isDateFormat(" & asName & "Value) && !isDateFormat1(" & asName & "Value))" & vbCrLf
            gsWECheckScript = gsWECheckScript & vbTab & "{" & vbCrLf
            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "WEExtendFieldSet(document." & gsWEFormName & "." & asName & ");" & vbCrLf
            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "alert(""[" & asLabel & "]\n" & utils.getRes("pub_res", "gs_ENTERDATETIME") & """);" & vbCrLf
            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "document." & gsWEFormName & "." & asName & ".focus();" & vbCrLf
            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "return false;" & vbCrLf
            gsWECheckScript = gsWECheckScript & vbTab & "}" & vbCrLf
            gsWECheckScript = gsWECheckScript & "}catch(e){}" & vbCrLf
        Else
            ' A block is emitted when the field is not FILES and either it is required, or it is
            ' editable and has a max, a min or a numeric type. Example: an optional editable
            ' NUMBER field with no limits still gets a block for the integer test. An optional
            ' read-only field with a max gets nothing.
            If asType <> "FILES" And (Not asCanEmpty Or (asCanInput And (asMax <> "" Or asMin <> "" Or asType = "NUMBER" Or asType = "DOUBLE" Or asType = "MONEY"))) Then
                ' Each emitted block is wrapped in try/catch, so a script error inside it, such as
                ' a missing element, is swallowed and the checks after it still run.
                gsWECheckScript = gsWECheckScript & "try{" & vbCrLf
                gsWECheckScript = gsWECheckScript & vbTab & "var " & asName & "Value;" & vbCrLf
                If asType = "MEDIT" Or asType = "MEDIT2" Then
                    ' For MEDIT and MEDIT2, the value comes from getMDataValue when
                    ' utils.CanMDataInput() is true, and from the element's value otherwise. The
                    ' same test decides which element is highlighted and focused further down.
                    If utils.CanMDataInput() Then
                        gsWECheckScript = gsWECheckScript & vbTab & asName & "Value = getMDataValue(""" & gsWEFormName & """, """ & asName & """);" & vbCrLf
                    Else
                        gsWECheckScript = gsWECheckScript & vbTab & asName & "Value = document." & gsWEFormName & "." & asName & ".value;" & vbCrLf
                    End If
                Else
                    gsWECheckScript = gsWECheckScript & vbTab & asName & "Value = document." & gsWEFormName & "." & asName & ".value;" & vbCrLf
                End If
                ' The blank test comes before the format and limit tests. A required field that is
                ' blank therefore shows only the msg_nonull message.
                If Not asCanEmpty Then
                    gsWECheckScript = gsWECheckScript & vbTab & "if(isWhitespace(" & asName & "Value))" & vbCrLf
                    gsWECheckScript = gsWECheckScript & vbTab & "{" & vbCrLf
                    If asType = "MEDIT" Or asType = "MEDIT2" Then
                        If utils.CanMDataInput() Then
                            ' In this mode the field is represented by the <name>DIV element, so
                            ' highlighting and focus go to that element rather than a form input.
                            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "WEExtendFieldSet(" & asName & "DIV);" & vbCrLf
                            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "alert(""[" & asLabel & "]\n" & utils.getRes("pman_res", "msg_nonull") & """);" & vbCrLf
                            gsWECheckScript = gsWECheckScript & vbTab & vbTab & asName & "DIV.focus();" & vbCrLf
                        Else
                            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "WEExtendFieldSet(document." & gsWEFormName & "." & asName & ");" & vbCrLf
                            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "alert(""[" & asLabel & "]\n" & utils.getRes("pman_res", "msg_nonull") & """);" & vbCrLf
                            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "document." & gsWEFormName & "." & asName & ".focus();" & vbCrLf
                        End If
                    Else
                        gsWECheckScript = gsWECheckScript & vbTab & vbTab & "WEExtendFieldSet(document." & gsWEFormName & "." & asName & ");" & vbCrLf
                        gsWECheckScript = gsWECheckScript & vbTab & vbTab & "alert(""[" & asLabel & "]\n" & utils.getRes("pman_res", "msg_nonull") & """);" & vbCrLf
                        ' USELECT and HIDDEN fields are highlighted and alerted but not focused; a
                        ' hidden input cannot take focus.
                        If asFormType <> "USELECT" And asFormType <> "HIDDEN" Then
                            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "document." & gsWEFormName & "." & asName & ".focus();" & vbCrLf
                        End If
                    End If
                    gsWECheckScript = gsWECheckScript & vbTab & vbTab & "return false;" & vbCrLf
                    gsWECheckScript = gsWECheckScript & vbTab & "}" & vbCrLf
                End If
                ' Number ranges and length limits apply only to editable fields. A required
                ' read-only field gets just the blank test.
                If asCanInput Then
                    ' Numeric rules apply only when the form type is INPUT. Any other form type
                    ' with a NUMBER, DOUBLE or MONEY type goes to the text-length branch below and
                    ' is checked by strlength.
                    If asFormType = "INPUT" And (asType = "NUMBER" Or asType = "DOUBLE" Or asType = "MONEY") Then
                        If asType = "NUMBER" Then
                            ' The integer test comes before the range tests, so parseInt is only
                            ' compared once the text is known to be an integer. asMax and asMin
                            ' are pasted into the script as bare literals and must be numeric
                            ' text.
                            gsWECheckScript = gsWECheckScript & vbTab & "if(!isInteger(" & asName & "Value))" & vbCrLf
                            gsWECheckScript = gsWECheckScript & vbTab & "{" & vbCrLf
                            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "WEExtendFieldSet(document." & gsWEFormName & "." & asName & ");" & vbCrLf
                            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "alert(""[" & asLabel & "]\n" & utils.getRes("sysconfig_res", "msg_interror") & """);" & vbCrLf
                            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "document." & gsWEFormName & "." & asName & ".focus();" & vbCrLf
                            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "return false;" & vbCrLf
                            gsWECheckScript = gsWECheckScript & vbTab & "}" & vbCrLf
                            If asMax <> "" Then
                                ' Example: with asMax "100" and a value of "150", parseInt gives
                                ' 150 > 100. The alert then shows the gs_Number_LT text followed
                                ' by 100, and the check returns false.
                                gsWECheckScript = gsWECheckScript & vbTab & "if (parseInt(" & asName & "Value) > " & asMax & ")" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & "{" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & vbTab & "WEExtendFieldSet(document." & gsWEFormName & "." & asName & ");" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & vbTab & "alert(""[" & asLabel & "]\n" & utils.getRes("pub_res", "gs_Number_LT") & asMax & """);" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & vbTab & "document." & gsWEFormName & "." & asName & ".focus();" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & vbTab & "return false;" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & "}" & vbCrLf
                            End If
                            If asMin <> "" Then
                                ' The minimum is inclusive. With asMin "1", a value of 1 passes
                                ' and 0 fails with gs_Number_GT followed by 1.
                                gsWECheckScript = gsWECheckScript & vbTab & "if (parseInt(" & asName & "Value) < " & asMin & ")" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & "{" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & vbTab & "WEExtendFieldSet(document." & gsWEFormName & "." & asName & ");" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & vbTab & "alert(""[" & asLabel & "]\n" & utils.getRes("pub_res", "gs_Number_GT") & asMin & """);" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & vbTab & "document." & gsWEFormName & "." & asName & ".focus();" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & vbTab & "return false;" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & "}" & vbCrLf
                            End If
                        ElseIf asType = "DOUBLE" Or asType = "MONEY" Then
                            ' DOUBLE and MONEY share the same rules: isFloat for the format, then
                            ' parseFloat for the same inclusive max and min comparisons used for
                            ' integers.
                            gsWECheckScript = gsWECheckScript & vbTab & "if(!isFloat(" & asName & "Value))" & vbCrLf
                            gsWECheckScript = gsWECheckScript & vbTab & "{" & vbCrLf
                            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "WEExtendFieldSet(document." & gsWEFormName & "." & asName & ");" & vbCrLf
                            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "alert(""[" & asLabel & "]\n" & utils.getRes("pdaily_res", "msMSG_num_error") & """);" & vbCrLf
                            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "document." & gsWEFormName & "." & asName & ".focus();" & vbCrLf
                            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "return false;" & vbCrLf
                            gsWECheckScript = gsWECheckScript & vbTab & "}" & vbCrLf
                            If asMax <> "" Then
                                gsWECheckScript = gsWECheckScript & vbTab & "if (parseFloat(" & asName & "Value) > " & asMax & ")" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & "{" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & vbTab & "WEExtendFieldSet(document." & gsWEFormName & "." & asName & ");" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & vbTab & "alert(""[" & asLabel & "]\n" & utils.getRes("pub_res", "gs_Number_LT") & asMax & """);" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & vbTab & "document." & gsWEFormName & "." & asName & ".focus();" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & vbTab & "return false;" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & "}" & vbCrLf
                            End If
                            If asMin <> "" Then
                                gsWECheckScript = gsWECheckScript & vbTab & "if (parseFloat(" & asName & "Value) < " & asMin & ")" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & "{" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & vbTab & "WEExtendFieldSet(document." & gsWEFormName & "." & asName & ");" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & vbTab & "alert(""[" & asLabel & "]\n" & utils.getRes("pub_res", "gs_Number_GT") & asMin & """);" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & vbTab & "document." & gsWEFormName & "." & asName & ".focus();" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & vbTab & "return false;" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & "}" & vbCrLf
                            End If
                        End If
                    Else
                        ' For non-numeric fields, asMax and asMin limit the text length as
                        ' measured by the page's strlength function, not the value. For example,
                        ' an edited CODEINPUT with 51 characters fails against the forced max of
                        ' 50.
                        If asMax <> "" Then
                            gsWECheckScript = gsWECheckScript & vbTab & "if (strlength(" & asName & "Value) > " & asMax & ")" & vbCrLf
                            gsWECheckScript = gsWECheckScript & vbTab & "{" & vbCrLf
                            ' The MEDIT highlight and focus choice is repeated here for the length
                            ' messages, so a multi-data editor still points at its <name>DIV
                            ' element.
                            If asType = "MEDIT" Or asType = "MEDIT2" Then
                                If utils.CanMDataInput() Then
                                    gsWECheckScript = gsWECheckScript & vbTab & vbTab & "WEExtendFieldSet(" & asName & "DIV);" & vbCrLf
                                    gsWECheckScript = gsWECheckScript & vbTab & vbTab & "alert(""[" & asLabel & "]\n" & utils.getRes("pub_res", "gs_Length_LT") & asMax & """);" & vbCrLf
                                    gsWECheckScript = gsWECheckScript & vbTab & vbTab & asName & "DIV.focus();" & vbCrLf
                                Else
                                    gsWECheckScript = gsWECheckScript & vbTab & vbTab & "WEExtendFieldSet(document." & gsWEFormName & "." & asName & ");" & vbCrLf
                                    gsWECheckScript = gsWECheckScript & vbTab & vbTab & "alert(""[" & asLabel & "]\n" & utils.getRes("pub_res", "gs_Length_LT") & asMax & """);" & vbCrLf
                                    gsWECheckScript = gsWECheckScript & vbTab & vbTab & "document." & gsWEFormName & "." & asName & ".focus();" & vbCrLf
                                End If
                            Else
                                gsWECheckScript = gsWECheckScript & vbTab & vbTab & "WEExtendFieldSet(document." & gsWEFormName & "." & asName & ");" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & vbTab & "alert(""[" & asLabel & "]\n" & utils.getRes("pub_res", "gs_Length_LT") & asMax & """);" & vbCrLf
                                If asFormType <> "USELECT" And asFormType <> "HIDDEN" Then
                                    gsWECheckScript = gsWECheckScript & vbTab & vbTab & "document." & gsWEFormName & "." & asName & ".focus();" & vbCrLf
                                End If
                            End If
                            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "return false;" & vbCrLf
                            gsWECheckScript = gsWECheckScript & vbTab & "}" & vbCrLf
                        End If
                        ' The minimum-length check comes after the maximum check. When both are
                        ' set, an over-long value reports gs_Length_LT and never reaches this
                        ' test.
                        If asMin <> "" Then
                            gsWECheckScript = gsWECheckScript & vbTab & "if (strlength(" & asName & "Value) < " & asMin & ")" & vbCrLf
                            gsWECheckScript = gsWECheckScript & vbTab & "{" & vbCrLf
                            If asType = "MEDIT" Or asType = "MEDIT2" Then
                                If utils.CanMDataInput() Then
                                    gsWECheckScript = gsWECheckScript & vbTab & vbTab & "WEExtendFieldSet(" & asName & "DIV);" & vbCrLf
                                    gsWECheckScript = gsWECheckScript & vbTab & vbTab & "alert(""[" & asLabel & "]\n" & utils.getRes("pub_res", "gs_Length_GT") & asMin & """);" & vbCrLf
                                    gsWECheckScript = gsWECheckScript & vbTab & vbTab & asName & "DIV.focus();" & vbCrLf
                                Else
                                    gsWECheckScript = gsWECheckScript & vbTab & vbTab & "WEExtendFieldSet(document." & gsWEFormName & "." & asName & ");" & vbCrLf
                                    gsWECheckScript = gsWECheckScript & vbTab & vbTab & "alert(""[" & asLabel & "]\n" & utils.getRes("pub_res", "gs_Length_GT") & asMin & """);" & vbCrLf
                                    gsWECheckScript = gsWECheckScript & vbTab & vbTab & "document." & gsWEFormName & "." & asName & ".focus();" & vbCrLf
                                End If
                            Else
                                gsWECheckScript = gsWECheckScript & vbTab & vbTab & "WEExtendFieldSet(document." & gsWEFormName & "." & asName & ");" & vbCrLf
                                gsWECheckScript = gsWECheckScript & vbTab & vbTab & "alert(""[" & asLabel & "]\n" & utils.getRes("pub_res", "gs_Length_GT") & asMin & """);" & vbCrLf
                                If asFormType <> "USELECT" And asFormType <> "HIDDEN" Then
                                    gsWECheckScript = gsWECheckScript & vbTab & vbTab & "document." & gsWEFormName & "." & asName & ".focus();" & vbCrLf
                                End If
                            End If
                            gsWECheckScript = gsWECheckScript & vbTab & vbTab & "return false;" & vbCrLf
                            gsWECheckScript = gsWECheckScript & vbTab & "}" & vbCrLf
                        End If
                    End If
                End If
                ' This closes the try opened at the start of the block, so the whole field check
                ' fails silently on a script error rather than stopping validation.
                gsWECheckScript = gsWECheckScript & "}catch(e){}" & vbCrLf
            End If
        End If
    End Function
End Class
