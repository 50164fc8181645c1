' Writes the hidden HTML context menu of workflow actions for a record page, as part of the shared
' WorkflowPage class. The menu starts with three fixed entries for details, workflow and
' discussion. Then comes a separator and one entry for each row of garrWKSActions whose view code
' fits the record type and whose status agrees with that code. Every entry calls
' parent.doContextAction in the browser, so the page is expected to sit inside a frame whose
' parent window defines that script function. The markup is written straight to the current HTTP
' response.
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient
Imports System.Web.HttpUtility
Imports System.Web

Partial Public Class WorkflowPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' sType selects the record family ("bugr", "reqr", "chkr", "estimate" or "proj_state"), and
    ''' bReport set to True drops every action row from the menu. The result is never assigned, so
    ''' callers get Nothing back, and the menu only reaches the client through Response.Write at the
    ''' end.
    ''' </summary>
    Public Function WKSWriteActionContext(ByVal sType, ByVal bReport)
        ' эта функция выводит контекстное меню для действий
        Dim strRes, i
        ' These locals hold the fields of the garrWKSActions row being examined in the loop below.
        Dim sCurrName, sCurrStatus, sCurrView, sCurrAction, sKeyName
        Dim sCurrExtra1, sCurrExtra2

        ' The wrapper carries id oContext and starts with display:none, so the menu stays
        ' invisible until client script shows it.
        strRes = "<DIV id=oContext Style=""display:none;"">" & vbNewLine
        strRes = strRes & "<TABLE border=0 cellpadding=0 cellspacing=0 STYLE=""position:relative; top:0; left:0; border:1px solid black;  border-top:1px solid #cccccc; border-left:1px solid #cccccc;"" >" & vbNewLine
        strRes = strRes & "<tr>" & vbNewLine
        ' The left cell is an 18px coloured strip, and the right cell holds every menu entry as a
        ' stacked DIV.
        strRes = strRes & "<td bgcolor=#0072BC width=18 valign=bottom align=center  bgcolor=buttonface>" & vbNewLine
        strRes = strRes & "</td>" & vbNewLine
        strRes = strRes & "<td bgcolor=buttonface width=120px>" & vbNewLine

        ' текущее состояние
        strRes = strRes & "<DIV name=""showDetail"" id=""showDetail""" & vbNewLine
        ' Only this first entry adds font:bold to the otherwise shared item style, marking it as
        ' the default choice.
        strRes = strRes & " style = ""position:relative; top:0; left:0; background:ButtonFace; border:1px solid black; border-Bottom:0px solid #cccccc; border-top: 0px solid;  border-left:0px solid white; height:20px; color:black; font-family:verdana; padding:2px; padding-left:10px; font:bold; font-size:8pt; cursor:hand """ & vbNewLine
        strRes = strRes & " onmouseover = ""this.style.background='HighLight'; this.style.color='white';""" & vbNewLine
        strRes = strRes & " onmouseout = ""this.style.background='ButtonFace'; this.style.color='black';""" & vbNewLine
        ' The fixed entries pass 'show' plus a numeric code to the client handler, and this one
        ' sends code 0.
        strRes = strRes & " onmousedown = ""parent.doContextAction('show', '0')"" >" & vbNewLine
        strRes = strRes & utils.getRes("bugr_res", "ptBUGR_DETAIL") & "</DIV>" & vbNewLine

        ' рабочий процесс
        strRes = strRes & "<DIV name=""showWks"" id=""showWks""" & vbNewLine
        strRes = strRes & " style = ""position:relative; top:0; left:0; background:ButtonFace; border:1px solid black; border-Bottom:0px solid #cccccc; border-top: 0px solid;  border-left:0px solid white; height:20px; color:black; font-family:verdana; padding:2px; padding-left:10px; font-size:8pt; cursor:hand """ & vbNewLine
        strRes = strRes & " onmouseover = ""this.style.background='HighLight'; this.style.color='white';""" & vbNewLine
        strRes = strRes & " onmouseout = ""this.style.background='ButtonFace'; this.style.color='black';""" & vbNewLine
        ' The workflow entry sends code 1 to the same handler.
        strRes = strRes & " onmousedown = ""parent.doContextAction('show', '1')"" >" & vbNewLine
        strRes = strRes & utils.getRes("ptest_res", "ptWorkFlow_TITLE") & "</DIV>" & vbNewLine

        ' текст сообщения
        strRes = strRes & "<DIV name=""showMemo"" id=""showMemo""" & vbNewLine
        strRes = strRes & " style = ""position:relative; top:0; left:0; background:ButtonFace; border:1px solid black; border-Bottom:0px solid #cccccc; border-top: 0px solid;  border-left:0px solid white; height:20px; color:black; font-family:verdana; padding:2px; padding-left:10px; font-size:8pt; cursor:hand """ & vbNewLine
        strRes = strRes & " onmouseover = ""this.style.background='HighLight'; this.style.color='white';""" & vbNewLine
        strRes = strRes & " onmouseout = ""this.style.background='ButtonFace'; this.style.color='black';""" & vbNewLine
        ' The discussion entry sends code 4 only for "chkr". Every other sType, including an
        ' unrecognised one, sends code 5.
        If sType = "chkr" Then
            strRes = strRes & " onmousedown = ""parent.doContextAction('show', '4')"" >" & vbNewLine
        Else
            strRes = strRes & " onmousedown = ""parent.doContextAction('show', '5')"" >" & vbNewLine
        End If
        strRes = strRes & utils.getRes("ptest_res", "ptDiscuss") & "</DIV>" & vbNewLine

        ' A 4px-high empty table draws the divider between the fixed entries and the action
        ' entries.
        strRes = strRes & "<table border=1 cellpadding=0 cellspacing=0 STYLE=""position:relative; top:0; left:0; border:1px solid black; border-Bottom:0px solid black; border-top:2px solid #a9a9a9; border-left:1px solid #cccccc;""><tr height=4><td width=200></td></tr></table>" & vbNewLine

        ' UBound raises an error if garrWKSActions is Nothing, so it must be filled before this
        ' call. A zero-length array gives an upper bound of -1, and the loop then adds no entries.
        For i = 0 To UBound(garrWKSActions)
            ' Each row is indexed by position: 0 is the key passed to the client, 1 the current
            ' status letter, 2 the view code used for matching and as element id, and 4 the
            ' visible label.
            sKeyName = garrWKSActions(i)(0)
            sCurrView = garrWKSActions(i)(2)
            sCurrName = garrWKSActions(i)(4)
            sCurrStatus = garrWKSActions(i)(1)
            sCurrAction = garrWKSActions(i)(3)
            sCurrExtra1 = garrWKSActions(i)(5)
            sCurrExtra2 = garrWKSActions(i)(6)

            ' With bReport True this condition is always False, so no action rows appear. With
            ' bReport False, any key containing "REPORT" is still skipped, because InStr returns 0
            ' only when the substring is absent.
            If Not bReport And InStr(sKeyName, "REPORT") = 0 Then
                ' An sType outside the five cases matches nothing, so the menu then holds only the
                ' fixed entries.
                Select Case sType
                    Case "bugr"
                        ' The middle letter of a view code must equal the status. For example,
                        ' view "B_W_N" appears with status "W" but not with "N", and "B_N_Y"
                        ' appears only with status "N". "B_UNLOCK" ignores the status and is shown
                        ' whenever the row exists.
                        If (sCurrView = "B_N_N" And sCurrStatus = "N") Or (sCurrView = "B_N_Y" And sCurrStatus = "N") Or (sCurrView = "B_N_W" And sCurrStatus = "N") Or (sCurrView = "B_W_N" And sCurrStatus = "W") Or (sCurrView = "B_Y_O" And sCurrStatus = "Y") Or (sCurrView = "B_N_Z" And sCurrStatus = "N") Or (sCurrView = "B_Z_N" And sCurrStatus = "Z") Or (sCurrView = "B_UNLOCK") Then
                            ' The view code serves as both name and id, so two shown rows with the
                            ' same view code produce duplicate ids.
                            strRes = strRes & "<DIV name=""" & sCurrView & """ id=""" & sCurrView & """" & vbNewLine
                            strRes = strRes & " style = ""position:relative; top:0; left:0; background:ButtonFace; border:1px solid black; border-Bottom:0px solid #cccccc; border-top: 0px solid;  border-left:0px solid white; height:20px; color:black; font-family:verdana; padding:2px; padding-left:10px; font-size:8pt; cursor:hand """ & vbNewLine
                            strRes = strRes & " onmouseover = ""this.style.background='HighLight'; this.style.color='white';""" & vbNewLine
                            strRes = strRes & " onmouseout = ""this.style.background='ButtonFace'; this.style.color='black';""" & vbNewLine
                            ' The click passes the row key and the view code so the client handler
                            ' can tell which transition was chosen.
                            strRes = strRes & " onmousedown = ""parent.doContextAction('" & sKeyName & "', '" & sCurrView & "')"" >" & vbNewLine
                            ' The label is concatenated as stored, with no HTML encoding applied
                            ' here.
                            strRes = strRes & sCurrName & "</DIV>" & vbNewLine
                        End If
                    Case "reqr"
                        ' This applies the same status-matching rule as for "bugr", but on view
                        ' codes prefixed "R_".
                        If (sCurrView = "R_N_N" And sCurrStatus = "N") Or (sCurrView = "R_N_Y" And sCurrStatus = "N") Or (sCurrView = "R_N_W" And sCurrStatus = "N") Or (sCurrView = "R_W_N" And sCurrStatus = "W") Or (sCurrView = "R_Y_O" And sCurrStatus = "Y") Or (sCurrView = "R_N_Z" And sCurrStatus = "N") Or (sCurrView = "R_Z_N" And sCurrStatus = "Z") Or (sCurrView = "R_UNLOCK") Then
                            strRes = strRes & "<DIV name=""" & sCurrView & """ id=""" & sCurrView & """" & vbNewLine
                            strRes = strRes & " style = ""position:relative; top:0; left:0; background:ButtonFace; border:1px solid black; border-Bottom:0px solid #cccccc; border-top: 0px solid;  border-left:0px solid white; height:20px; color:black; font-family:verdana; padding:2px; padding-left:10px; font-size:8pt; cursor:hand """ & vbNewLine
                            strRes = strRes & " onmouseover = ""this.style.background='HighLight'; this.style.color='white';""" & vbNewLine
                            strRes = strRes & " onmouseout = ""this.style.background='ButtonFace'; this.style.color='black';""" & vbNewLine
                            strRes = strRes & " onmousedown = ""parent.doContextAction('" & sKeyName & "', '" & sCurrView & "')"" >" & vbNewLine
                            strRes = strRes & sCurrName & "</DIV>" & vbNewLine
                        End If
                    Case "chkr"
                        ' Here the rule applies to view codes prefixed "C_", and "C_UNLOCK" is
                        ' always shown.
                        If (sCurrView = "C_N_N" And sCurrStatus = "N") Or (sCurrView = "C_N_Y" And sCurrStatus = "N") Or (sCurrView = "C_N_W" And sCurrStatus = "N") Or (sCurrView = "C_W_N" And sCurrStatus = "W") Or (sCurrView = "C_Y_O" And sCurrStatus = "Y") Or (sCurrView = "C_N_Z" And sCurrStatus = "N") Or (sCurrView = "C_Z_N" And sCurrStatus = "Z") Or (sCurrView = "C_UNLOCK") Then
                            strRes = strRes & "<DIV name=""" & sCurrView & """ id=""" & sCurrView & """" & vbNewLine
                            strRes = strRes & " style = ""position:relative; top:0; left:0; background:ButtonFace; border:1px solid black; border-Bottom:0px solid #cccccc; border-top: 0px solid;  border-left:0px solid white; height:20px; color:black; font-family:verdana; padding:2px; padding-left:10px; font-size:8pt; cursor:hand """ & vbNewLine
                            strRes = strRes & " onmouseover = ""this.style.background='HighLight'; this.style.color='white';""" & vbNewLine
                            strRes = strRes & " onmouseout = ""this.style.background='ButtonFace'; this.style.color='black';""" & vbNewLine
                            strRes = strRes & " onmousedown = ""parent.doContextAction('" & sKeyName & "', '" & sCurrView & "')"" >" & vbNewLine
                            strRes = strRes & sCurrName & "</DIV>" & vbNewLine
                        End If
                    Case "estimate"
                        ' For estimates the rule applies to codes prefixed "E_". For example,
                        ' "E_Z_N" is shown only while the status is "Z".
                        If (sCurrView = "E_N_N" And sCurrStatus = "N") Or (sCurrView = "E_N_Y" And sCurrStatus = "N") Or (sCurrView = "E_N_W" And sCurrStatus = "N") Or (sCurrView = "E_W_N" And sCurrStatus = "W") Or (sCurrView = "E_Y_O" And sCurrStatus = "Y") Or (sCurrView = "E_N_Z" And sCurrStatus = "N") Or (sCurrView = "E_Z_N" And sCurrStatus = "Z") Or (sCurrView = "E_UNLOCK") Then
                            strRes = strRes & "<DIV name=""" & sCurrView & """ id=""" & sCurrView & """" & vbNewLine
                            strRes = strRes & " style = ""position:relative; top:0; left:0; background:ButtonFace; border:1px solid black; border-Bottom:0px solid #cccccc; border-top: 0px solid;  border-left:0px solid white; height:20px; color:black; font-family:verdana; padding:2px; padding-left:10px; font-size:8pt; cursor:hand """ & vbNewLine
                            strRes = strRes & " onmouseover = ""this.style.background='HighLight'; this.style.color='white';""" & vbNewLine
                            strRes = strRes & " onmouseout = ""this.style.background='ButtonFace'; this.style.color='black';""" & vbNewLine
                            strRes = strRes & " onmousedown = ""parent.doContextAction('" & sKeyName & "', '" & sCurrView & "')"" >" & vbNewLine
                            strRes = strRes & sCurrName & "</DIV>" & vbNewLine
                        End If
                    Case "proj_state"
                        ' For project states the rule applies to codes prefixed "P_", and "P_Y_O"
                        ' requires status "Y".
                        If (sCurrView = "P_N_N" And sCurrStatus = "N") Or (sCurrView = "P_N_Y" And sCurrStatus = "N") Or (sCurrView = "P_N_W" And sCurrStatus = "N") Or (sCurrView = "P_W_N" And sCurrStatus = "W") Or (sCurrView = "P_Y_O" And sCurrStatus = "Y") Or (sCurrView = "P_N_Z" And sCurrStatus = "N") Or (sCurrView = "P_Z_N" And sCurrStatus = "Z") Or (sCurrView = "P_UNLOCK") Then
                            strRes = strRes & "<DIV name=""" & sCurrView & """ id=""" & sCurrView & """" & vbNewLine
                            strRes = strRes & " style = ""position:relative; top:0; left:0; background:ButtonFace; border:1px solid black; border-Bottom:0px solid #cccccc; border-top: 0px solid;  border-left:0px solid white; height:20px; color:black; font-family:verdana; padding:2px; padding-left:10px; font-size:8pt; cursor:hand """ & vbNewLine
                            strRes = strRes & " onmouseover = ""this.style.background='HighLight'; this.style.color='white';""" & vbNewLine
                            strRes = strRes & " onmouseout = ""this.style.background='ButtonFace'; this.style.color='black';""" & vbNewLine
                            strRes = strRes & " onmousedown = ""parent.doContextAction('" & sKeyName & "', '" & sCurrView & "')"" >" & vbNewLine
                            strRes = strRes & sCurrName & "</DIV>" & vbNewLine
                        End If
                End Select
            End If
        Next

        ' These closing tags must match the cell, row and table opened before the fixed entries,
        ' or the page layout breaks.
        strRes = strRes & "</td>" & vbNewLine
        strRes = strRes & "</tr>" & vbNewLine
        strRes = strRes & "</TABLE>" & vbNewLine

        ' This closes the hidden oContext wrapper.
        strRes = strRes & "</DIV>" & vbNewLine

        ' The whole menu is sent in one write at the current position of the response, so the
        ' caller decides where in the page it lands by when it calls this method.
        HttpContext.Current.Response.Write(strRes)
    End Function

End Class
