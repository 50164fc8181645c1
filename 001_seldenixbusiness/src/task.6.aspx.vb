' Builds, as one HTML string, a hidden post form and two client-side JavaScript functions that let
' a page submit calendar-overload parameters to another target. The generated cal_overload_
' function reads values from a form already on the page and checks them, showing an alert on
' failure. It then calls the generated CalOverLoad function, which copies the values into the
' hidden form and submits it. The sName suffix keeps form and function names distinct, so several
' copies can be written on one page. The caller must write the returned string into the page, and
' the page must also define isFloat and datecompile.
Partial Public Class TaskPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Parameters ending in Name are field names inside the page form sFormName, not values. They
    ''' are pasted into script text, so each must be usable there as a field name. The result is
    ''' built by repeated concatenation onto the function name.
    ''' </summary>
    Public Function WritePlanCalOverload(ByVal sName, ByVal sAction, ByVal sTarget, ByVal sFormName, ByVal sCalTypeName, ByVal sDurName, ByVal sDateFromName, ByVal sDateToName, ByVal sWorkUguidName, ByVal sTaskTypeName, ByVal sStateName, ByVal bHasState)
        ' Form name and id both become FrmCalOverLoad plus sName. With sName "A" the script refers
        ' to FrmCalOverLoadA, so the same suffix must be used in every generated line.
        WritePlanCalOverload = "<FORM name=FrmCalOverLoad" & sName & " id=FrmCalOverLoad" & sName & " action='" & sAction & "' method=post target='" & sTarget & "'>" & vbCrLf
        ' Hidden fields start empty. Their names are the post keys the action page receives, and
        ' only the CalOverLoad function fills them before submit.
        WritePlanCalOverload = WritePlanCalOverload & "<input type=hidden name=formname value=''>" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "<input type=hidden name=caltype value=''>" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "<input type=hidden name=dur value=''>" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "<input type=hidden name=datefrom value=''>" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "<input type=hidden name=dateto value=''>" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "<input type=hidden name=workuguid value=''>" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "<input type=hidden name=tasktype value=''>" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "<input type=hidden name=state value=''>" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "</FORM>" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "<SCRIPT language=javascript>" & vbCrLf
        ' Submitter: takes values that have already passed the checks, writes them into the hidden
        ' fields in order, then posts the form to sAction in window sTarget.
        WritePlanCalOverload = WritePlanCalOverload & "function CalOverLoad" & sName & "(sFormName,sCalType,sDur,sDateFrom,sDateTo,sWorkUguid,sTaskType,sState) {" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "try{" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "	FrmCalOverLoad" & sName & ".formname.value=sFormName;" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "	FrmCalOverLoad" & sName & ".caltype.value=sCalType;" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "	FrmCalOverLoad" & sName & ".dur.value=sDur;" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "	FrmCalOverLoad" & sName & ".datefrom.value=sDateFrom;" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "	FrmCalOverLoad" & sName & ".dateto.value=sDateTo;" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "	FrmCalOverLoad" & sName & ".workuguid.value=sWorkUguid;" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "	FrmCalOverLoad" & sName & ".tasktype.value=sTaskType;" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "	FrmCalOverLoad" & sName & ".state.value=sState;" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "	FrmCalOverLoad" & sName & ".submit();" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "}" & vbCrLf
        ' Any script error here, such as a missing form, is swallowed, so nothing is posted and no
        ' message appears.
        WritePlanCalOverload = WritePlanCalOverload & "catch(e){}" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "}" & vbCrLf
        ' Validator the page runs to start the request. Checks run in a fixed order, and the first
        ' failure alerts and returns false without submitting.
        WritePlanCalOverload = WritePlanCalOverload & "function cal_overload_" & sName & "(){" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "try{" & vbCrLf
        ' An empty work-uguid field stops the request first, before duration is even checked.
        WritePlanCalOverload = WritePlanCalOverload & " if (document." & sFormName & "(""" & sWorkUguidName & """).value=="""")" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "	{" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "		alert(""" & seldenix.common.utils.getRes("plan_res", "overloaderror") & """);" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "		return false;" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "	}" & vbCrLf
        ' Duration must pass isFloat and then be at least zero. For example, "-2" passes isFloat
        ' but fails the next test, while "0" passes both.
        WritePlanCalOverload = WritePlanCalOverload & " if (!isFloat(document." & sFormName & "(""" & sDurName & """).value))" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "	{" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "		alert(""" & seldenix.common.utils.getRes("plan_res", "durerror") & """);" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "     document." & sFormName & "(""" & sDurName & """).focus();"
        WritePlanCalOverload = WritePlanCalOverload & "		return false;" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "	}" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & " if (parseFloat(document." & sFormName & "(""" & sDurName & """).value)<0)" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "	{" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "		alert(""" & seldenix.common.utils.getRes("plan_res", "durerror") & """);" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "     document." & sFormName & "(""" & sDurName & """).focus();"
        WritePlanCalOverload = WritePlanCalOverload & "		return false;" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "	}" & vbCrLf
        ' A calendar type must be chosen. Focus moves to that field so the user can correct it.
        WritePlanCalOverload = WritePlanCalOverload & "	if (document." & sFormName & "(""" & sCalTypeName & """).value=="""")" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "	{" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "		alert(""" & seldenix.common.utils.getRes("plan_res", "ptMsg_Assign_Caltype") & """);" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "		document." & sFormName & "(""" & sCalTypeName & """).focus();" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "		return false;" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "	}" & vbCrLf
        ' Dates are read by dot access on the form, unlike the other fields, which use the
        ' call-style lookup by quoted name.
        WritePlanCalOverload = WritePlanCalOverload & "	var dtbegin = document." & sFormName & "." & sDateFromName & ".value;" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "	var dtend = document." & sFormName & "." & sDateToName & ".value;" & vbCrLf
        ' datecompile receives both dates with "/" as separator. A false result blocks submission
        ' with the shared date error text.
        WritePlanCalOverload = WritePlanCalOverload & "	if (datecompile(dtbegin,dtend,""/"")==false)" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "	{" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "		alert(""" & seldenix.common.utils.getRes("pub_res", "ptMsgDateErr") & """);" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "		return false;" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "	}" & vbCrLf
        ' bHasState decides at render time which call is written, so the branch is fixed into the
        ' script rather than tested in the browser.
        If (bHasState) Then
            ' The state field is treated as a radio group. When its second option (index 1) is
            ' checked, the state sent is "P"; otherwise it is empty.
            WritePlanCalOverload = WritePlanCalOverload & " if(document." & sFormName & "." & sStateName & "[1].checked)" & vbCrLf
            WritePlanCalOverload = WritePlanCalOverload & "	    CalOverLoad" & sName & "('" & sFormName & "',document." & sFormName & "(""" & sCalTypeName & """).value,document." & sFormName & "(""" & sDurName & """).value,dtbegin,dtend,document." & sFormName & "(""" & sWorkUguidName & """).value,document." & sFormName & "(""" & sTaskTypeName & """).value,""P"");" & vbCrLf
            WritePlanCalOverload = WritePlanCalOverload & " else " & vbCrLf
            WritePlanCalOverload = WritePlanCalOverload & "	    CalOverLoad" & sName & "('" & sFormName & "',document." & sFormName & "(""" & sCalTypeName & """).value,document." & sFormName & "(""" & sDurName & """).value,dtbegin,dtend,document." & sFormName & "(""" & sWorkUguidName & """).value,document." & sFormName & "(""" & sTaskTypeName & """).value,"""");" & vbCrLf
        Else
            ' Without a state control, task type is always sent as the literal "REQR" and state as
            ' "P", and sTaskTypeName and sStateName go unused.
            WritePlanCalOverload = WritePlanCalOverload & "	    CalOverLoad" & sName & "('" & sFormName & "',document." & sFormName & "(""" & sCalTypeName & """).value,document." & sFormName & "(""" & sDurName & """).value,dtbegin,dtend,document." & sFormName & "(""" & sWorkUguidName & """).value,""REQR"",""P"");" & vbCrLf
        End If
        WritePlanCalOverload = WritePlanCalOverload & "}" & vbCrLf
        ' Errors during checking, such as a field name that does not exist, are caught silently,
        ' so the action appears to do nothing.
        WritePlanCalOverload = WritePlanCalOverload & "catch(e){}" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "}" & vbCrLf
        WritePlanCalOverload = WritePlanCalOverload & "</SCRIPT>" & vbCrLf
    End Function
End Class
