' Builds, as one HTML string, a hidden post form plus two JavaScript functions that fill and
' submit it, so a page can post version-loading parameters to another action. The caller places
' the returned markup on the page. A script then calls the no-argument wrapper, which passes
' values to the filling function, which copies them into the form and submits it.
Partial Public Class TaskPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The parameters have no types, so they arrive as Object and are joined into the markup as
    ''' text.
    ''' </summary>
    Public Function WritePlanLoadVersionData(ByVal sName, ByVal sAction, ByVal sTarget, ByVal sFormName, ByVal sPGuid, ByVal sCalType, ByVal sNew_Vguid, ByVal sIsControlName, ByVal sMax_WorktimeName, ByVal sWarning_FinishDateName, ByVal sError_FinishDateName, ByVal sWarning_PdurationName, ByVal sError_PdurationName)
        Dim strResultHTML
        ' Every generated name ends with sName, so several of these blocks can sit on one page;
        ' for example, sName "A" gives FrmLoadVersionA, LoadVersionDataA and LoadVersionData_A.
        strResultHTML = "<FORM name=FrmLoadVersion" & sName & " id=FrmLoadVersion" & sName & " action='" & sAction & "' method=post target='" & sTarget & "'>" & vbCrLf
        ' The hidden fields start empty and get values only from the script just before it
        ' submits.
        strResultHTML &= "<input type=hidden name=formname id=formname value=''>" & vbCrLf
        strResultHTML &= "<input type=hidden name=pguid id=pguid value=''>" & vbCrLf
        strResultHTML &= "<input type=hidden name=caltype id=caltype value=''>" & vbCrLf
        strResultHTML &= "<input type=hidden name=new_vguid id=new_vguid value=''>" & vbCrLf
        strResultHTML &= "<input type=hidden name=IsControlName id=IsControlName value=''>" & vbCrLf
        strResultHTML &= "<input type=hidden name=Max_WorktimeName id=Max_WorktimeName value=''>" & vbCrLf
        strResultHTML &= "<input type=hidden name=Warning_FinishDateName id=Warning_FinishDateName value=''>" & vbCrLf
        strResultHTML &= "<input type=hidden name=Error_FinishDateName id=Error_FinishDateName value=''>" & vbCrLf
        strResultHTML &= "<input type=hidden name=Warning_PdurationName id=Warning_PdurationName value=''>" & vbCrLf
        strResultHTML &= "<input type=hidden name=Error_PdurationName id=Error_PdurationName value=''>" & vbCrLf
        strResultHTML &= "</FORM>" & vbCrLf
        strResultHTML &= "<SCRIPT language=javascript>" & vbCrLf
        ' Copies its ten arguments into the matching hidden fields in order, then posts the form
        ' to sAction in the sTarget window or frame.
        strResultHTML &= "function LoadVersionData" & sName & "(sFormName,sPGuid,sCalType,sNew_Vguid,sIsControlName,sMax_WorktimeName,sWarning_FinishDateName,sError_FinishDateName,sWarning_PdurationName,sError_PdurationName) {" & vbCrLf
        strResultHTML &= "try{" & vbCrLf
        strResultHTML &= vbTab & "FrmLoadVersion" & sName & ".formname.value=sFormName;" & vbCrLf
        strResultHTML &= vbTab & "FrmLoadVersion" & sName & ".pguid.value=sPGuid;" & vbCrLf
        strResultHTML &= vbTab & "FrmLoadVersion" & sName & ".caltype.value=sCalType;" & vbCrLf
        strResultHTML &= vbTab & "FrmLoadVersion" & sName & ".new_vguid.value=sNew_Vguid;" & vbCrLf
        strResultHTML &= vbTab & "FrmLoadVersion" & sName & ".IsControlName.value=sIsControlName;" & vbCrLf
        strResultHTML &= vbTab & "FrmLoadVersion" & sName & ".Max_WorktimeName.value=sMax_WorktimeName;" & vbCrLf
        strResultHTML &= vbTab & "FrmLoadVersion" & sName & ".Warning_FinishDateName.value=sWarning_FinishDateName;" & vbCrLf
        strResultHTML &= vbTab & "FrmLoadVersion" & sName & ".Error_FinishDateName.value=sError_FinishDateName;" & vbCrLf
        strResultHTML &= vbTab & "FrmLoadVersion" & sName & ".Warning_PdurationName.value=sWarning_PdurationName;" & vbCrLf
        strResultHTML &= vbTab & "FrmLoadVersion" & sName & ".Error_PdurationName.value=sError_PdurationName;" & vbCrLf
        strResultHTML &= vbTab & "FrmLoadVersion" & sName & ".submit();" & vbCrLf
        strResultHTML &= "}" & vbCrLf
        ' Any script error, such as the form not being found, is swallowed, and nothing is posted.
        strResultHTML &= "catch(e){}" & vbCrLf
        strResultHTML &= "}" & vbCrLf
        ' This wrapper takes no arguments, so a page event can call it directly.
        strResultHTML &= "function LoadVersionData_" & sName & "(){" & vbCrLf
        strResultHTML &= "try{" & vbCrLf
        ' Server values are written in as quoted literals. Only the calendar type and the new
        ' version id are read live, when the wrapper is called, from the controls named sCalType
        ' and sNew_Vguid in form sFormName.
        strResultHTML &= vbTab & "LoadVersionData" & sName & "('" & sFormName & "','" & sPGuid & "',document." & sFormName & "(""" & sCalType & """).value,document." & sFormName & "(""" & sNew_Vguid & """).value,'" & sIsControlName & "','" & sMax_WorktimeName & "','" & sWarning_FinishDateName & "','" & sError_FinishDateName & "','" & sWarning_PdurationName & "','" & sError_PdurationName & "');" & vbCrLf
        strResultHTML &= "}" & vbCrLf
        strResultHTML &= "catch(e){}" & vbCrLf
        strResultHTML &= "}" & vbCrLf
        strResultHTML &= "</SCRIPT>" & vbCrLf
        ' The method only returns the markup and does not write it to the response.
        WritePlanLoadVersionData = strResultHTML
    End Function
End Class
