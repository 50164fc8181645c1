' Renders confirm-guarded unlock buttons from the shared garrWKSActions table straight into the
' current HTTP response. A click asks for confirmation, copies the row's action guid and button
' name into the form's acttype and act fields, then submits the form named by gsWKSFormName.
Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class WorkflowPage
Inherits System.Web.UI.Page

Public Function WKSWriteUnlockButton(ByVal sURL, ByVal sPguid, ByVal sObjGuid, ByVal sState, ByVal bReport)
    Dim k, sButtonName, sButtonText, bMultiselectButton, sActionGuid, sImage, sURI
    Dim sHTML : sHTML = ""
    For k = 0 to Ubound(garrWKSActions)
        sActionGuid = garrWKSActions(k)(0)
        sButtonName = garrWKSActions(k)(2)
        sButtonText = garrWKSActions(k)(4)
        bMultiselectButton = garrWKSActions(k)(1)
        sImage = garrWKSActions(k)(5)
        sURI = garrWKSActions(k)(6)
        ' Report mode keeps only guids containing "REPORT", normal mode only those without it,
        ' since InStr returns 0 when absent.
        If (bReport And InStr(sActionGuid, "REPORT") > 0) Or (Not bReport And InStr(sActionGuid, "REPORT") = 0) Then
            If InStr(sActionGuid, "UNLOCK") > 0 Then
                sHTML = sHTML & _
                         "<input type=""button"" name=""" & sButtonName & """ value=""" & sButtonText & """ class=""btn"" onclick = 'if(confirm(""" & utils.getRes("pub_res","gs_UNLOCK") & """)){" & _
                            "document." & gsWKSFormName & ".acttype.value=""" & sActionGuid & """;" & _
                            "document." & gsWKSFormName & ".act.value="""& sButtonName & """;" & _
                            "document." & gsWKSFormName & ".submit();}'>" & vbNewLine
            End If
        End If
    Next

    ' Written once after the loop, so when no row matches an empty string is written.
    HttpContext.Current.Response.Write(sHTML)

End Function


End Class
