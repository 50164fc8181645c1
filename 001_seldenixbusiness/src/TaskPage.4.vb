' Builds a block of client-side JavaScript, as one string, that validates a task form's duration
' and finish date before the form is submitted. The function refers to form fields by the names it
' is given, so the emitted code only works on a page whose form has those fields and that defines
' the script functions CheckNumber and datecompile. The checks run in a fixed order. Hard errors
' come first: each alerts and returns false. Warnings come next, and the user may confirm past
' them. Because the text contains bare return statements, the caller must place it inside a
' JavaScript function body.
Option Strict Off
Option Explicit On
Imports System.text
Imports System.Runtime.CompilerServices
Imports seldenix.common
Imports System.Web.HttpContext

Partial Public Class TaskPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The parameters are untyped and are concatenated straight into the script, so each name must
    ''' be a valid JavaScript member name. A non-empty sTaskState is baked into the script as a
    ''' string literal.
    ''' </summary>
    Public Function WriteCheckWarpJScript(ByVal sFormName, ByVal sFinishDateName, ByVal sPdurationName, ByVal sTaskTypeName, ByVal sIsControlName, ByVal sMax_WorktimeName, ByVal sWarning_FinishDateName, ByVal sError_FinishDateName, ByVal sWarning_PdurationName, ByVal sError_PdurationName, ByVal sTaskStateName, ByVal sTaskState)

        ' StrJScript starts as Nothing, and concatenating it with & treats it as an empty string.
        Dim StrJScript
        ' Every check sits inside this guard. The checks apply only when the task type field is
        ' non-empty and the control field equals "Y". Otherwise the emitted code does nothing.
        StrJScript = StrJScript & "if(document." & sFormName & "." & sTaskTypeName & ".value!=""" & """ && document." & sFormName & "." & sIsControlName & ".value==""Y"")" & vbCrLf
        StrJScript = StrJScript & "{" & vbCrLf

        'проверка на число в в продолжительности-----------------------------------------
        StrJScript = StrJScript & " if(!CheckNumber(document." & sFormName & "." & sPdurationName & ".value))" & vbCrLf
        StrJScript = StrJScript & " {" & vbCrLf
        StrJScript = StrJScript & "	    alert(""" & utils.getRes("plan_res", "ptNumber") & """);" & vbCrLf
        ' Focusing and then selecting the duration field puts the cursor there with its text
        ' highlighted, ready to be retyped.
        StrJScript = StrJScript & "	    document." & sFormName & "." & sPdurationName & ".focus();" & vbCrLf
        StrJScript = StrJScript & "	    document." & sFormName & "." & sPdurationName & ".select();" & vbCrLf
        StrJScript = StrJScript & "	    return false;" & vbCrLf
        StrJScript = StrJScript & " }" & vbCrLf

        'проверка на максимальный размер трудоемкости-----------------------------------
        If ((sTaskState & "") <> "") Then    'проверка на максимальный размер трудоемкости с учетом статуса ограничения работы(если задана ограничение)
            ' With a state supplied, the state test is fixed when the page is rendered. For
            ' example, "P" emits ("P"=="P"), which is always true, and any other state makes the
            ' check always false. A maximum worktime of "0" turns the check off.
            StrJScript = StrJScript & " if((document." & sFormName & "." & sMax_WorktimeName & ".value!= ""0"") && (""" & sTaskState & """==""P"") &&(document." & sFormName & "." & sTaskTypeName & ".value!= """ & """) && (parseFloat(document." & sFormName & "." & sPdurationName & ".value)>parseFloat(document." & sFormName & "." & sMax_WorktimeName & ".value)))" & vbCrLf
        Else
            ' Without a supplied state, the browser reads whether the second button ([1]) of the
            ' task-state radio group is checked.
            StrJScript = StrJScript & " if((document." & sFormName & "." & sMax_WorktimeName & ".value!= ""0"") && (document." & sFormName & "." & sTaskStateName & "[1].checked) &&(document." & sFormName & "." & sTaskTypeName & ".value!= """ & """) && (parseFloat(document." & sFormName & "." & sPdurationName & ".value)>parseFloat(document." & sFormName & "." & sMax_WorktimeName & ".value)))" & vbCrLf
        End If
        StrJScript = StrJScript & " {" & vbCrLf
        ' The alert appends the maximum worktime in parentheses, e.g. the message followed by
        ' "(8)".
        StrJScript = StrJScript & "	    alert(""" & utils.getRes("plan_res", "error_max_worktime") & "(""+document." & sFormName & "." & sMax_WorktimeName & ".value+"")"");" & vbCrLf
        StrJScript = StrJScript & "	    document." & sFormName & "." & sPdurationName & ".focus();" & vbCrLf
        StrJScript = StrJScript & "	    document." & sFormName & "." & sPdurationName & ".select();" & vbCrLf
        StrJScript = StrJScript & "	    return false;" & vbCrLf
        StrJScript = StrJScript & " }" & vbCrLf
        'проверка на трудоемкость (max Pduration = 1000000)------------------------------
        StrJScript = StrJScript & " if(parseFloat(document." & sFormName & "." & sPdurationName & ".value)>1000000)" & vbCrLf
        StrJScript = StrJScript & " {" & vbCrLf
        StrJScript = StrJScript & "	    alert(""" & utils.getRes("pub_res", "gsMSG_INPUTERROR") & "\n(<=1000000)"");" & vbCrLf
        StrJScript = StrJScript & "	    document." & sFormName & "." & sPdurationName & ".focus();" & vbCrLf
        StrJScript = StrJScript & "	    document." & sFormName & "." & sPdurationName & ".select();" & vbCrLf
        StrJScript = StrJScript & "	    return false;" & vbCrLf
        StrJScript = StrJScript & " }" & vbCrLf
        'проверка на ошибку, если трудоемкость >Поля строки трудоемкости-----------------------
        StrJScript = StrJScript & " if(parseFloat(document." & sFormName & "." & sPdurationName & ".value)>parseFloat(document." & sFormName & "." & sError_PdurationName & ".value))" & vbCrLf
        StrJScript = StrJScript & " {" & vbCrLf
        StrJScript = StrJScript & "	    alert(""" & utils.getRes("plan_res", "error_pduration") & """);" & vbCrLf
        StrJScript = StrJScript & "	    document." & sFormName & "." & sPdurationName & ".focus();" & vbCrLf
        StrJScript = StrJScript & "	    document." & sFormName & "." & sPdurationName & ".select();" & vbCrLf
        StrJScript = StrJScript & "	    return false;" & vbCrLf
        StrJScript = StrJScript & " }" & vbCrLf
        'проверка на ошибку, если Дата окончания > Поля строки Дата окончания-----------------------
        StrJScript = StrJScript & " if(datecompile(document." & sFormName & "." & sFinishDateName & ".value,document." & sFormName & "." & sError_FinishDateName & ".value,""/"")==false)" & vbCrLf
        StrJScript = StrJScript & " {" & vbCrLf
        StrJScript = StrJScript & "	    alert (""" & utils.getRes("plan_res", "error_finishdate") & """);" & vbCrLf
        StrJScript = StrJScript & "	    return false;" & vbCrLf
        StrJScript = StrJScript & " }" & vbCrLf
        'проверка на предупреждение, если трудоемкость>Поля строки трудоемкости------------------------
        StrJScript = StrJScript & " if(parseFloat(document." & sFormName & "." & sPdurationName & ".value)>parseFloat(document." & sFormName & "." & sWarning_PdurationName & ".value))" & vbCrLf
        StrJScript = StrJScript & " {" & vbCrLf
        StrJScript = StrJScript & "	    if(!confirm(""" & utils.getRes("plan_res", "warning_pduration") & """))" & vbCrLf
        StrJScript = StrJScript & "	        return false;" & vbCrLf
        StrJScript = StrJScript & " }" & vbCrLf
        'проверка на предупреждение, если Дата окончания > Поля строки Дата окончания-----------------------
        StrJScript = StrJScript & " if(datecompile(document." & sFormName & "." & sFinishDateName & ".value,document." & sFormName & "." & sWarning_FinishDateName & ".value,""/"")==false)" & vbCrLf
        StrJScript = StrJScript & " {" & vbCrLf
        StrJScript = StrJScript & "	    if(!confirm(""" & utils.getRes("plan_res", "warning_finishdate") & """))" & vbCrLf
        StrJScript = StrJScript & "	        return false;" & vbCrLf
        StrJScript = StrJScript & " }" & vbCrLf

        StrJScript = StrJScript & "}" & vbCrLf
        ' Assigning to the function name sets the returned text.
        WriteCheckWarpJScript = StrJScript
    End Function

End Class
