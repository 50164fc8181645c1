' Writes the body rows of a project history report straight into the response.
' getTotalTaskTreeHtmlTable picks the projects to show: all eligible projects when mPguid is
' empty, otherwise just mPguid, and each one must also pass IsValidProject. GetProjectOutTable
' then builds one table row per project. A row counter, passed ByRef between the two methods,
' drives the alternating row style and the element ids, and it advances only when a row is
' actually produced. The page fields viewcolnum, changetimecontrol, pdurationcontrol and
' pspandatecontrol shape the columns and the red highlighting.
Imports seldenix.common
Partial Public Class prm_task_history_report
    Inherits System.Web.UI.Page
   
    Public Function getTotalTaskTreeHtmlTable(ByVal uguid, ByVal sUserList, ByVal ovalue, ByVal ocaption, ByVal bonlyvalid, ByVal oselected)
        Dim iTr = 0
        ' An empty mPguid means every project from getProjList is checked against the user's
        ' rights; otherwise only mPguid is reported.
        If mPguid & "" = "" Then
            oselected = False
            Dim rs, rs1
            rs = utils.getUProjList(uguid)
            rs1 = utils.getProjList()
            Dim tmppguid
            Dim bCanAdd As Boolean
            For Each a As Object In rs1
                tmppguid = a(0)
                bCanAdd = False
                ' A project is admitted at once when its column 4 equals the user guid. Failing
                ' that, its column 6 must be "Y", and the user needs either the sys_paddnew
                ' permission or an entry for the project in getUProjList.
                If a(4) = uguid Then
                    bCanAdd = True
                ElseIf a(6) = "Y" Then
                    If utils.getUPerm(uguid, "", "sys_paddnew") Then
                        bCanAdd = True
                    Else
                        For Each r0 As Object In rs
                            If r0(0) & "" = tmppguid Then
                                ' With bonlyvalid set, the matching entry also needs "Y" (in any
                                ' case) in its second column; with bonlyvalid clear, any match
                                ' counts.
                                If Not bonlyvalid Or (bonlyvalid And UCase(r0(1)) = "Y") Then
                                    bCanAdd = True
                                End If
                            End If
                        Next
                    End If
                End If
                ' Both checks must pass, since IsValidProject adds a further filter by sUserList.
                If bCanAdd And IsValidProject(sUserList, tmppguid) Then
                    Response.Write(GetProjectOutTable(tmppguid, iTr))
                End If
            Next
        Else
            If IsValidProject(sUserList, mPguid) Then
                Response.Write(GetProjectOutTable(mPguid, iTr))
            End If
        End If
    End Function
    Public Function GetProjectOutTable(ByVal pguidTemp, ByRef iTr)
        Dim sOut As String = ""
        Dim pdurationTotal, pdurationCRDiffer, pdurationCPDiffer, ptsDiffer, ftimestrOut
        ' GetProjectDiffValue fills the five ByRef values for the sDtstart to sDtend range.
        GetProjectDiffValue(pguidTemp, sDtstart, sDtend, ftimestrOut, ptsDiffer, pdurationCPDiffer, pdurationCRDiffer, pdurationTotal)
        ' Not applies only to the string comparison. So when chkNotShowNoChange is non-empty and
        ' all five values are zero, the function returns Nothing. No row is written, and iTr stays
        ' unchanged, so the striping is not broken.
        If Not chkNotShowNoChange & "" = "" And ftimestrOut = 0 And ptsDiffer = 0 And pdurationCPDiffer = 0 And pdurationCRDiffer = 0 And pdurationTotal = 0 Then
            Exit Function
        End If
        Dim oTmp, ptmpdiff
        If Not utils.getProjValue(pguidTemp, "padmin") = "" Then
            oTmp = utils.getRes("pdaily_res", "msPROJECT_MANAGER") & ":" & utils.getUserValue(utils.getProjValue(pguidTemp, "padmin"), "uname") & "(" & utils.getUserValue(utils.getProjValue(pguidTemp, "padmin"), "ucd") & ");"
        Else
            oTmp = utils.getRes("pdaily_res", "msPROJECT_MANAGER") & ":" & utils.getRes("pdaily_res", "msNONE") & ";"
        End If

        If Not utils.getProjValue(pguidTemp, "tadmin") = "" Then
            oTmp = oTmp & utils.getRes("pdaily_res", "msTEST_MANAGER") & ":" & utils.getUserValue(utils.getProjValue(pguidTemp, "tadmin"), "uname") & "(" & utils.getUserValue(utils.getProjValue(pguidTemp, "tadmin"), "ucd") & ");"
        Else
            oTmp = oTmp & utils.getRes("pdaily_res", "msTEST_MANAGER") & ":" & utils.getRes("pdaily_res", "msNONE") & ";"
        End If

        If Not utils.getProjValue(pguidTemp, "pstatus") = "" Then
            oTmp = oTmp & utils.getRes("pdaily_res", "msPROJECT_STATE") & ":" & utils.getCollInfo("pPROJSTATE", utils.getProjValue(pguidTemp, "pstatus"), "") & ""
        Else
            oTmp = oTmp & utils.getRes("pdaily_res", "msPROJECT_STATE") & ":" & utils.getRes("pdaily_res", "msNONE")
        End If

        ' Odd counts get class td1, so iTr 0 is plain, 1 is td1 and 2 is plain. The id tdN lets
        ' the mouse handlers highlight the row and then restore its own class.
        If (iTr Mod 2) <> 0 Then
            sOut = sOut & "<tr height='" & iTR_HEIGHT & "' class=""td1"" id=td" & iTr & " OnMouseOver=""Hightlight_bg('td" & iTr & "')"" OnMouseOut=""Restore_bg('td" & iTr & "','td1')"">" & vbCrLf
        Else
            sOut = sOut & "<tr height='" & iTR_HEIGHT & "' id=td" & iTr & " OnMouseOver=""Hightlight_bg('td" & iTr & "')"" OnMouseOut=""Restore_bg('td" & iTr & "','')"">" & vbCrLf
        End If
        ' viewcolnum sets how many leading descriptive columns appear, in this order: name, start
        ' time, end time, project manager. For example, a value of 2 shows only the name and the
        ' start time.
        If viewcolnum > 0 Then
            sOut = sOut & "<TD align=left noWrap><img src=""../images/point.gif"" WIDTH=""13"" HEIGHT=""13"">" & vbCrLf
            If (utils.getProjValue(pguidTemp, "pname") = "") Then
                sOut = sOut & "&nbsp;" & vbCrLf
            Else
                sOut = sOut & "<b>" & Server.HtmlEncode(utils.getProjValue(pguidTemp, "pname") & "") & "</b>" & vbCrLf
            End If
            sOut = sOut & vbTab & "</TD>" & vbCrLf
        End If

        If viewcolnum > 1 Then
            sOut = sOut & vbTab & "<TD align=middle noWrap>" & vbCrLf
            sOut = sOut & utils.FmtTime2(utils.getProjValue(pguidTemp, "starttime")) & vbCrLf
            sOut = sOut & vbTab & "</TD>" & vbCrLf
        End If

        If viewcolnum > 2 Then
            sOut = sOut & vbTab & "<TD align=middle  noWrap>" & vbCrLf
            sOut = sOut & utils.FmtTime2(utils.getProjValue(pguidTemp, "endtime")) & vbCrLf
            sOut = sOut & vbTab & "</TD>" & vbCrLf
        End If
        If viewcolnum > 3 Then
            sOut = sOut & vbTab & "<TD align=middle noWrap>" & vbCrLf
            If utils.getUserValue(utils.getProjValue(pguidTemp, "padmin"), "uname") = "" Then
                sOut = sOut & "&nbsp;" & vbCrLf
            Else
                sOut = sOut & Server.HtmlEncode(utils.getUserValue(utils.getProjValue(pguidTemp, "padmin"), "uname") & "") & vbCrLf
            End If
            sOut = sOut & vbTab & "</TD>" & vbCrLf
        End If
        ptmpdiff = ""
        ' Zero gives a blank cell. A value at or above changetimecontrol gets the redbgcolor
        ' attribute and white text, so with a threshold of 5, a value of 7 shows red and 3 shows
        ' plain. Negative values also fall through to the plain cell.
        If pdurationCRDiffer = 0 Then
            sOut = sOut & "<td>&nbsp;</td>"
        ElseIf pdurationCRDiffer >= changetimecontrol Then
            ptmpdiff = redbgcolor
        End If
        If ptmpdiff & "" = redbgcolor Then
            sOut = sOut & "<td " & ptmpdiff & "><font color=white>" & pdurationCRDiffer & "</font></td>"
        ElseIf Not pdurationCRDiffer = 0 Then
            sOut = sOut & "<td " & ptmpdiff & ">" & pdurationCRDiffer & "</td>"
        End If
        ptmpdiff = ""
        ' Same rule as the column above, tested against pdurationcontrol.
        If pdurationCPDiffer = 0 Then
            sOut = sOut & "<td>&nbsp;</td>"
        ElseIf pdurationCPDiffer >= pdurationcontrol Then
            ptmpdiff = redbgcolor
        End If
        If ptmpdiff & "" = redbgcolor Then
            sOut = sOut & "<td " & ptmpdiff & "><font color=white>" & pdurationCPDiffer & "</font></td>"
        ElseIf Not pdurationCPDiffer = 0 Then
            sOut = sOut & "<td " & ptmpdiff & ">" & pdurationCPDiffer & "</td>"
        End If
        ptmpdiff = ""
        ' The total and ftimestrOut columns are never highlighted; they are only blanked when
        ' zero.
        If pdurationTotal = 0 Then
            sOut = sOut & "<td>&nbsp;</td>"
        Else
            sOut = sOut & "<td>" & pdurationTotal & "</td>" & vbCrLf
        End If
        ptmpdiff = ""
        If Not ftimestrOut = 0 Then
            sOut = sOut & "<td>" & ftimestrOut & "</td>"
        Else
            sOut = sOut & "<td>&nbsp;</td>"
        End If
        ' Reset so the red test below depends only on ptsDiffer compared against pspandatecontrol.
        ptmpdiff = ""
        If ptsDiffer = 0 Then
            sOut = sOut & "<td>&nbsp;</td>"
        ElseIf (ptsDiffer >= pspandatecontrol) Then
            ptmpdiff = redbgcolor
        End If
        If ptmpdiff & "" = redbgcolor Then
            sOut = sOut & "<td " & ptmpdiff & "><font color=white>" & ptsDiffer & "</font></td>" & vbCrLf
        ElseIf Not ptsDiffer = 0 Then
            sOut = sOut & "<td " & ptmpdiff & ">" & ptsDiffer & "</td>" & vbCrLf
        End If
        sOut = sOut & "</tr>" & vbCrLf
        ' Advances the shared counter for the caller's next row.
        iTr = iTr + 1
        Return sOut
    End Function
End Class
