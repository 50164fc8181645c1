' Renders a workflow page's action buttons straight into the HTTP response. WKSWriteActionButton
' walks the rows of garrWKSActions and filters them by report mode, action type, current state and
' pause owner. For each row that passes, WKSCheckPerm decides whether its button is enabled or
' disabled. Rows whose script flag is "Y", and all rows in report mode, go into the main button
' strip; other rows go into a hidden span that a generated ">>"/"<<" link toggles. WKSAttr and
' WKSJsAttr encode every row value placed inside button attributes.
Imports System.Web

Partial Public Class WorkflowPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Concatenating with "" turns Nothing into an empty string before the value is
    ''' HTML-attribute-encoded for a double-quoted attribute.
    ''' </summary>
    Private Function WKSAttr(ByVal s As Object) As String
        Return HttpUtility.HtmlAttributeEncode(CStr("" & s))
    End Function

    ''' <summary>
    ''' Makes a value safe inside a single-quoted JavaScript string that sits inside a double-quoted
    ''' onclick attribute, so JS escaping comes first and attribute encoding last.
    ''' </summary>
    Private Function WKSJsAttr(ByVal s As Object) As String
        Dim t As String = CStr("" & s)
        ' Backslashes must be doubled before quotes are escaped, or the added backslashes would be
        ' doubled too; for example O'Neil becomes O\'Neil, and a double quote becomes \x22 so it
        ' cannot end the attribute.
        t = t.Replace("\", "\\").Replace("'", "\'").Replace("""", "\x22")
        ' Hex escapes for < and > keep the string from forming markup such as a closing script
        ' tag.
        t = t.Replace(vbCr, "\r").Replace(vbLf, "\n").Replace("<", "\x3c").Replace(">", "\x3e")
        Return HttpUtility.HtmlAttributeEncode(t)
    End Function

    ''' <summary>
    ''' Nothing is returned explicitly; the output goes only through Response.Write. bShown records
    ''' whether any button reached the main strip, so a fallback can be added.
    ''' </summary>
    Function WKSWriteActionButton(ByVal sURL As Object, ByVal sPguid As Object, ByVal sTaskGuid As Object, ByVal sObjGuid As Object, ByVal sState As Object, ByVal sPauseState As Object, ByVal sPauseUguid As Object, ByVal bReport As Object)
        Dim bShown As Boolean = False

        Dim i, sActType, nAuthType, sActions
        Dim sExtendName As Object = "ExtendButton"
        Dim sAuthorID, sAuthorNAME
        Dim sHTML As Object = ""
        ' Opens the toggle link and the hidden span that collects buttons whose script flag is not
        ' "Y".
        Dim sHTML_extended As Object = "<a href=""#"" align=center id=" & sExtendName & "A name=" & sExtendName & "A onclick=""ExtendButtonDIV" & sExtendName & "();return false;"" title=""" & utils.getRes("pub_res", "gsMore") & """>&gt;&gt;</a>&nbsp;<span align=left style=""display:none"" name=""" & sExtendName & "SPAN"" id=""" & sExtendName & "SPAN"">"
        Dim ptActionGNAME, ptActionSTATE, ptActionSCRIPT

        ' Each row is read by position: 0 action code, 1 state name, 2 action type, 3 id compared
        ' with the pause state, 4 caption, 5 and 6 passed to the permission check, 9 script flag;
        ' rows that are not arrays are skipped.
        For i = 0 To UBound(garrWKSActions)
            If IsArray(garrWKSActions(i)) Then

                sActions = garrWKSActions(i)(0)
                sActType = garrWKSActions(i)(2)
                nAuthType = garrWKSActions(i)(4)
                sAuthorNAME = garrWKSActions(i)(1)
                sAuthorID = garrWKSActions(i)(3)
                ptActionSTATE = garrWKSActions(i)(5)
                ptActionGNAME = garrWKSActions(i)(6)
                ptActionSCRIPT = garrWKSActions(i)(9)

                ' InStr returns 0 when "REPORT" is absent, so report mode keeps only rows whose
                ' action code contains it and normal mode keeps only rows whose code lacks it.
                If (bReport And InStr(sActions, "REPORT") > 0) Or (Not bReport And InStr(sActions, "REPORT") = 0) Then
                    ' Rows with an empty type, or with any of these listed type codes, never
                    ' produce a button.
                    If sActType <> "" _
                        And sActType <> "B_Y_M" _
                        And sActType <> "B_Y_R" _
                        And sActType <> "B_M_V" _
                        And sActType <> "B_R_V" _
                        And sActType <> "B_M_Y" _
                        And sActType <> "B_R_Y" _
                        And sActType <> "B_M_R" _
                        And sActType <> "B_R_M" _
                        And sActType <> "C_T_Y" _
                        And sActType <> "C_Y_T" _
                        And sActType <> "C_T_V" _
                        And sActType <> "R_A_Y" _
                        And sActType <> "R_A_V" _
                        And sActType <> "R_Y_A" Then
                        ' The row must belong to the current state. With no pause, any user
                        ' passes; with sPauseState "X", the row's id must be "X" and sPauseUguid
                        ' must equal the logged-in gguid.
                        If sActions <> "" And sAuthorNAME = sState And _
                        (sPauseState = "" Or (sPauseState = sAuthorID And sPauseUguid = utils.getLoginInfo("gguid"))) Then
                            ' Failing the permission check still renders the button, but with the
                            ' disabled attribute.
                            If WKSCheckPerm(sPguid, utils.getLoginInfo("gguid"), sTaskGuid, sObjGuid, ptActionSTATE, ptActionGNAME) Then
                                ' In normal mode, script flag "Y" puts the button in the main
                                ' strip and any other flag puts it in the collapsible span; in
                                ' report mode, buttons always go to the main strip.
                                If Not bReport And (InStr(sActions, "REPORT") = 0) Then
                                    If ptActionSCRIPT = "Y" Then
                                        bShown = True
                                        sHTML = sHTML & "<input type=""button"" name=""" & WKSAttr(sActType) & """ value=""" & WKSAttr(nAuthType) & """ class=""btn"" onclick = ""window.location='" & WKSJsAttr(sURL & "&acttype=" & sActions & "&act=" & sActType) & "';"">" & vbCrLf
                                    Else
                                        sHTML_extended = sHTML_extended & "<input type=""button"" name=""" & WKSAttr(sActType) & """ value=""" & WKSAttr(nAuthType) & """ class=""btn"" onclick = ""window.location='" & WKSJsAttr(sURL & "&acttype=" & sActions & "&act=" & sActType) & "';"">" & vbCrLf
                                    End If
                                Else
                                    bShown = True
                                    sHTML = sHTML & "<input type=""button"" name=""" & WKSAttr(sActType) & """ value=""" & WKSAttr(nAuthType) & """ class=""btn"" onclick = ""window.location='" & WKSJsAttr(sURL & "&acttype=" & sActions & "&act=" & sActType) & "';"">" & vbCrLf
                                End If
                            Else
                                ' This uses the same placement as the enabled branch, but every
                                ' button written here is disabled.
                                If Not bReport And (InStr(sActions, "REPORT") = 0) Then
                                    If ptActionSCRIPT = "Y" Then
                                        bShown = True
                                        sHTML = sHTML & "<input type=""button"" disabled name=""" & WKSAttr(sActType) & """ value=""" & WKSAttr(nAuthType) & """ class=""btn"" onclick = ""window.location='" & WKSJsAttr(sURL & "&acttype=" & sActions & "&act=" & sActType) & "';"">" & vbCrLf
                                    Else
                                        sHTML_extended = sHTML_extended & "<input type=""button"" disabled name=""" & WKSAttr(sActType) & """ value=""" & WKSAttr(nAuthType) & """ class=""btn"" onclick = ""window.location='" & WKSJsAttr(sURL & "&acttype=" & sActions & "&act=" & sActType) & "';"">" & vbCrLf
                                    End If
                                Else
                                    bShown = True
                                    sHTML = sHTML & "<input type=""button"" disabled name=""" & WKSAttr(sActType) & """ value=""" & WKSAttr(nAuthType) & """ class=""btn"" onclick = ""window.location='" & WKSJsAttr(sURL & "&acttype=" & sActions & "&act=" & sActType) & "';"">" & vbCrLf
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' When no button reached the main strip in normal mode, a fallback clicks font1 in the
        ' parent's ftitle frame; try/catch makes the click do nothing if that frame is missing.
        If Not bShown And (Not bReport And (InStr(sActions, "REPORT") = 0)) Then
            sHTML = sHTML & "<input type=""button"" name=""schedule"" value=""" & utils.getRes("ptest_res", "ptWorkFlow_TITLE") & """ class=""btn"" onclick = ""try{parent.frames['ftitle'].window." & "font1.click();}catch(e){}"">" & vbCrLf
        End If

        ' The script keeps an open/closed flag and a toggle function that shows or hides the span,
        ' swaps the link text between >> and <<, and switches the title between the "more" and
        ' "less" resources.
        sHTML_extended = sHTML_extended & "<script language=""javascript"">" & vbCrLf
        sHTML_extended = sHTML_extended & "try{" & vbCrLf
        ' The flag starts false, matching the span's initial display:none.
        sHTML_extended = sHTML_extended & "var " & sExtendName & "DIVextended=false;" & vbCrLf
        sHTML_extended = sHTML_extended & "}catch(e){}" & vbCrLf
        sHTML_extended = sHTML_extended & "function ExtendButtonDIV" & sExtendName & "()" & vbCrLf
        sHTML_extended = sHTML_extended & "{" & vbCrLf
        sHTML_extended = sHTML_extended & vbTab & "try{" & vbCrLf
        sHTML_extended = sHTML_extended & vbTab & vbTab & "if (" & sExtendName & "DIVextended)" & vbCrLf
        sHTML_extended = sHTML_extended & vbTab & vbTab & "{" & vbCrLf
        sHTML_extended = sHTML_extended & vbTab & vbTab & vbTab & sExtendName & "A.innerText="">>"";" & vbCrLf
        sHTML_extended = sHTML_extended & vbTab & vbTab & vbTab & sExtendName & "A.title=""" & utils.getRes("pub_res", "gsMore") & """;" & vbCrLf
        sHTML_extended = sHTML_extended & vbTab & vbTab & vbTab & sExtendName & "DIVextended=false;" & vbCrLf
        sHTML_extended = sHTML_extended & vbTab & vbTab & vbTab & sExtendName & "SPAN.style.display=""none"";" & vbCrLf
        sHTML_extended = sHTML_extended & vbTab & vbTab & vbTab & "return false;" & vbCrLf
        sHTML_extended = sHTML_extended & vbTab & vbTab & "}" & vbCrLf
        sHTML_extended = sHTML_extended & vbTab & vbTab & "else" & vbCrLf
        sHTML_extended = sHTML_extended & vbTab & vbTab & "{" & vbCrLf
        sHTML_extended = sHTML_extended & vbTab & vbTab & vbTab & sExtendName & "A.innerText=""<<"";" & vbCrLf
        sHTML_extended = sHTML_extended & vbTab & vbTab & vbTab & sExtendName & "A.title=""" & utils.getRes("pub_res", "gsLess") & """;" & vbCrLf
        sHTML_extended = sHTML_extended & vbTab & vbTab & vbTab & sExtendName & "DIVextended=true;" & vbCrLf
        sHTML_extended = sHTML_extended & vbTab & vbTab & vbTab & sExtendName & "SPAN.style.display="""";" & vbCrLf
        sHTML_extended = sHTML_extended & vbTab & vbTab & "}" & vbCrLf
        sHTML_extended = sHTML_extended & vbTab & "}catch(e){}" & vbCrLf
        sHTML_extended = sHTML_extended & "}" & vbCrLf
        sHTML_extended = sHTML_extended & "</script>" & vbCrLf

        ' The link, span and script are emitted only in normal mode, since report mode sends every
        ' button to the main strip.
        If Not bReport Then
            sHTML = sHTML & sHTML_extended
        End If

        ' Writing to HttpContext.Current requires a request in progress.
        HttpContext.Current.Response.Write(sHTML)

    End Function

End Class
