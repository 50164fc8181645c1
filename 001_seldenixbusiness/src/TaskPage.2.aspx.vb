' Generates the markup for a work-time calculation: a hidden POST form plus two client functions,
' each suffixed with sName so several instances can share one page. check_worktime_<sName> reads
' the calendar type and date range from the page form sFormName and validates them. It then calls
' CalculateWorkTime<sName>, which copies the values into the hidden form and submits it to sAction
' in the window or frame sTarget.
Imports System.Web.UI.WebControls
Imports seldenix.common

Partial Class TaskPage
  Inherits System.Web.UI.Page


#Region "Worktime控件代码"
  ''' <summary>
  ''' Returns the markup as a string for the caller to write into the page, and the parameters are
  ''' untyped.
  ''' </summary>
  Function WritePlanWorkTime(ByVal sName, ByVal sAction, ByVal sTarget, ByVal sFormName, ByVal sCalTypeName, ByVal sDurName, ByVal sDateFromName, ByVal sDateToName)
    Dim str
    ' The form's name and id both carry sName, which the generated script uses to reach the form
    ' by name.
    str = "<FORM name=FrmWorktime" & sName & " id=FrmWorktime" & sName & " action='" & sAction & "' method=post target='" & sTarget & "'>" & vbCrLf
    str &= "<input type=hidden name=formname value=''>" & vbCrLf
    str &= "<input type=hidden name=caltype value=''>" & vbCrLf
    str &= "<input type=hidden name=durname value=''>" & vbCrLf
    str &= "<input type=hidden name=datefrom value=''>" & vbCrLf
    str &= "<input type=hidden name=dateto value=''>" & vbCrLf
    str &= "</FORM>" & vbCrLf
    str &= "<SCRIPT language=javascript>" & vbCrLf
    str &= "function CalculateWorkTime" & sName & "(sFormName,sCalType,sDurName,sDateFrom,sDateTo) {" & vbCrLf
    str &= "try{" & vbCrLf
    str &= vbTab & "FrmWorktime" & sName & ".formname.value=sFormName;" & vbCrLf
    str &= vbTab & "FrmWorktime" & sName & ".caltype.value=sCalType;" & vbCrLf
    str &= vbTab & "FrmWorktime" & sName & ".durname.value=sDurName;" & vbCrLf
    str &= vbTab & "FrmWorktime" & sName & ".datefrom.value=sDateFrom;" & vbCrLf
    str &= vbTab & "FrmWorktime" & sName & ".dateto.value=sDateTo;" & vbCrLf
    str &= vbTab & "FrmWorktime" & sName & ".submit();" & vbCrLf
    str &= "}" & vbCrLf
    ' Any script error is swallowed, so a missing field makes the call do nothing, with no
    ' message.
    str &= "catch(e){}" & vbCrLf
    str &= "}" & vbCrLf

    str &= "function check_worktime_" & sName & "(){" & vbCrLf
    str &= "try{" & vbCrLf
    ' An empty calendar type shows a message from the plan_res resource, moves focus to that field
    ' and stops.
    str &= vbTab & "if (document." & sFormName & "(""" & sCalTypeName & """).value=="""")" & vbCrLf
    str &= vbTab & "{" & vbCrLf
    str &= vbTab & vbTab & "alert(""" & utils.getRes("plan_res", "ptMsg_Assign_Caltype") & """);" & vbCrLf
    str &= vbTab & vbTab & "document." & sFormName & "(""" & sCalTypeName & """).focus();" & vbCrLf
    str &= vbTab & vbTab & "return false;" & vbCrLf
    str &= vbTab & "}" & vbCrLf
    str &= vbTab & "var dtbegin = document." & sFormName & "." & sDateFromName & ".value;" & vbCrLf
    str &= vbTab & "var dtend = document." & sFormName & "." & sDateToName & ".value;" & vbCrLf
    ' If datecompile returns false for the two dates, using "/" as the separator, a pub_res
    ' message is shown and nothing is submitted.
    str &= vbTab & "if (datecompile(dtbegin,dtend,""/"")==false)" & vbCrLf
    str &= vbTab & "{" & vbCrLf
    str &= vbTab & vbTab & "alert(""" & utils.getRes("pub_res", "ptMsgDateErr") & """);" & vbCrLf
    str &= vbTab & vbTab & "return false;" & vbCrLf
    str &= vbTab & "}" & vbCrLf
    ' The form name and duration field name are written in as literals, while the calendar type
    ' and dates are read when the function runs.
    str &= vbTab & "CalculateWorkTime" & sName & "('" & sFormName & "',document." & sFormName & "(""" & sCalTypeName & """).value,'" & sDurName & "',dtbegin,dtend);" & vbCrLf
    str &= "}" & vbCrLf
    str &= "catch(e){}" & vbCrLf
    str &= "}" & vbCrLf
    str &= "</SCRIPT>" & vbCrLf
    Return str
  End Function
#End Region
End Class 'TaskPage
