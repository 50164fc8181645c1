' Renders an HTML task history report straight into the page response, one project header row
' followed by that project's task tree rows. getTotalTaskTreeHtml chooses the projects: when
' mPguid is empty it walks every project and checks whether the user may see it, otherwise it
' renders only mPguid. GetProjectHTML builds each header row. It shares the page-level counter
' iTrCount with the task rows for row ids and alternating styles, and reads viewcolnum to decide
' how many leading columns to emit.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports seldenix.common.utils

Partial Public Class prm_task_history_report : Inherits Page	
    '显示任务树
    Function getTotalTaskTreeHtml(uguid, sUserList, ovalue, ocaption, bonlyvalid, oselected)
        ' sHtml is written to Response and reset after each project, so it holds at most one
        ' project's markup; the function itself returns no value.
        Dim sHtml As Object = "", sT, arrProject
        dim bAdd,arrUser,pRow,pRowUser
        ' Appending "" turns Nothing into an empty string, so an unset and an empty mPguid both
        ' select the all-projects path.
        If mPguid & "" = "" Then
            oselected = False
            arrUser = getUProjList(uguid)
            arrProject = getProjList()
            For Each pRow In arrProject
                sT = pRow(0)
                bAdd = False
                ' A project qualifies when the user matches pRow(4); otherwise it qualifies only
                ' if pRow(6) is "Y" and the user either has sys_paddnew permission or appears in
                ' arrUser for this project id.
                If pRow(4) = uguid Then
                    bAdd = True
                ElseIf pRow(6) = "Y" Then
                    If getUPerm(uguid, "", "sys_paddnew") Then
                        bAdd = true
                    Else
                        For Each pRowUser In arrUser
                            '判断用户信息
                            If pRowUser(0)&"" = sT Then
                                ' With bonlyvalid False any membership row for the project
                                ' matches; with True the row's second column must be "Y", compared
                                ' case-insensitively.
                                If Not bonlyvalid Or (bonlyvalid And UCase(pRowUser(1)) = "Y") Then
                                    bAdd = True
                                End If
                            End If
                        Next
                    End If
                End If
                ' A qualifying project is still skipped unless IsValidProject accepts it for
                ' sUserList; the single-project branch applies only this check.
                If bAdd And IsValidProject(sUserList ,sT)   Then
                    ' The header row is emitted before the task tree of the same project, so each
                    ' project's rows stay together in the table.
                    sHtml = sHtml & GetProjectHTML("Y", sT, uguid) & getPTaskListTreeHtml(sT)
                    Response.Write(sHtml)
                    sHtml = ""
                End If
            Next

        Else
            If IsValidProject(sUserList, mPguid) Then
                sHtml = sHtml & GetProjectHTML("Y", mPguid, uguid) & getPTaskListTreeHtml(mPguid)
                Response.Write(sHtml)
                sHtml = ""
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns an empty string unless bProjValid is exactly "Y", and iTrCount advances only in that
    ''' case.
    ''' </summary>
    Function GetProjectHTML(bProjValid, projectguid, uguid)
        Dim sT:sT = ""
        Dim sHtml : sHtml = ""
        Dim projecttips
        If bprojvalid = "Y" Then
            ' The tooltip lists the project manager's name and code, then the test manager and
            ' then the project state, with the msNONE text standing in for any missing value; the
            ' whole tooltip is HTML-encoded.
            If getProjValue(projectguid, "padmin") <> "" Then
                projecttips = getRes("pdaily_res", "msPROJECT_MANAGER") & ":" & getUserValue(getProjValue(projectguid, "padmin") , "uname") & "(" & getUserValue(getProjValue(projectguid, "padmin"),"ucd") & ");"

            Else
                projecttips = getRes("pdaily_res", "msPROJECT_MANAGER") & ":" & getRes("pdaily_res", "msNONE") & ";"
            End If
            If getProjValue(projectguid, "tadmin") <> "" Then
                projecttips = projecttips & getRes("pdaily_res", "msTEST_MANAGER") & ":" & getUserValue(getProjValue(projectguid, "tadmin") , "uname") & "(" & getUserValue(getProjValue(projectguid, "tadmin"),"ucd") & ");"
            Else
                projecttips = projecttips & getRes("pdaily_res", "msTEST_MANAGER") & ":" & getRes("pdaily_res", "msNONE") & ";"
            End If
            If getProjValue(projectguid, "pstatus") <> "" Then
                projecttips = projecttips & getRes("pdaily_res", "msPROJECT_STATE") & ":" & getCollInfo("pPROJSTATE",getProjValue(projectguid, "pstatus"),"") & ""
            Else
                projecttips = projecttips & getRes("pdaily_res", "msPROJECT_STATE") & ":" & getRes("pdaily_res", "msNONE")
            End If
            ' Rows with an even iTrCount keep the default background, and odd rows use class td1,
            ' which mouse-out restores; for example, iTrCount 3 gives id td3 and
            ' Restore_bg('td3','td1').
            If iTrCount Mod 2 = 0 Then
				sT = sT & "<TR id=td" & iTrCount & " OnMouseOver=""Hightlight_bg('td" & iTrCount & "')"" OnMouseOut=""Restore_bg('td" & iTrCount & "','')"" title=""" & Server.HtmlEncode(projecttips & "") & """ height=""" & iTR_HEIGHT & """>" & vbNewLine
            Else
				sT = sT & "<TR class=""td1"" id=td" & iTrCount & " OnMouseOver=""Hightlight_bg('td" & iTrCount & "')"" OnMouseOut=""Restore_bg('td" & iTrCount & "','td1')"" title=""" & Server.HtmlEncode(projecttips & "") & """ height=""" & iTR_HEIGHT & """>" & vbNewLine
            End If
            ' The viewcolnum checks are cumulative: a value of 5 emits name, two blanks, start and
            ' end, but not the manager or the seventh blank cell.
            If viewcolnum > 0 Then
                sT = sT & "<TD align=left noWrap><img src=""../images/point.gif"" WIDTH=""13"" HEIGHT=""13"">" & vbNewLine
                ' An empty name still gets &nbsp; so the cell isn't empty.
                If getProjValue(projectguid, "pname") = "" Then
                    sT = sT & "&nbsp;" & VbNewLine
                Else
                    sT = sT & "<b>" & Server.HtmlEncode(getProjValue(projectguid, "pname") & "") & "</b>" & vbNewLine
                End If
                sT = sT & "	</TD>" & vbNewLine
            End If

            If viewcolnum > 1 Then
                sT = sT & "<TD align=left>&nbsp;</TD>" & vbNewLine
            End If
            If viewcolnum > 2 Then
                sT = sT & "<TD align=left>&nbsp;</TD>" & vbNewLine
            End If

            If viewcolnum > 3 Then
                sT = sT & "	<TD align=middle noWrap>" & vbNewLine
                sT = sT & FmtTime2(getProjValue(projectguid, "starttime")) & vbNewLine
                sT = sT & "	</TD>" & vbNewLine
            End If

            If viewcolnum > 4 Then
                sT = sT & "	<TD align=middle  noWrap>" & vbNewLine
                sT = sT & FmtTime2(getProjValue(projectguid, "endtime")) & vbNewLine
                sT = sT & "	</TD>" & vbNewLine
            End If

            If viewcolnum > 5 Then
                sT = sT & "	<TD align=middle noWrap>" & vbNewLine
                If getUserValue(getProjValue(projectguid, "padmin"),"uname") = "" Then
                    sT = sT & "&nbsp;" & vbNewLine
                Else
                    sT = sT & Server.HtmlEncode(getUserValue(getProjValue(projectguid, "padmin"),"uname") & "") & vbNewLine
                End If
                sT = sT & "	</TD>" & vbNewLine
            End If

            If viewcolnum > 6 Then
                sT = sT & "	<td>&nbsp;</td>" & vbNewLine
            End If


            ' After the optional columns, every header row gets one blank cell plus fourteen
            ' shaded blank cells in honeydew/lavender pairs, whatever viewcolnum is.
            sT = sT & "	<td>&nbsp;</td>" & VbNewLine

            sT = sT & "	<td style='background-color:honeydew' >&nbsp;</td>" & VbNewLine
            sT = sT & "	<td style='background-color:honeydew' >&nbsp;</td>" & VbNewLine

            sT = sT & "	<td style='background-color:lavender' >&nbsp;</td>" & VbNewLine
            sT = sT & "	<td style='background-color:lavender' >&nbsp;</td>" & VbNewLine

            sT = sT & "	<td style='background-color:honeydew' >&nbsp;</td>" & VbNewLine
            sT = sT & "	<td style='background-color:honeydew' >&nbsp;</td>" & VbNewLine

            sT = sT & "	<td style='background-color:lavender' >&nbsp;</td>" & VbNewLine
            sT = sT & "	<td style='background-color:lavender' >&nbsp;</td>" & VbNewLine

            sT = sT & "	<td style='background-color:honeydew' >&nbsp;</td>" & VbNewLine
            sT = sT & "	<td style='background-color:honeydew' >&nbsp;</td>" & VbNewLine

            sT = sT & "	<td style='background-color:lavender' >&nbsp;</td>" & VbNewLine
            sT = sT & "	<td style='background-color:lavender' >&nbsp;</td>" & VbNewLine

            sT = sT & "	<td style='background-color:honeydew' >&nbsp;</td>" & VbNewLine
            sT = sT & "	<td style='background-color:honeydew' >&nbsp;</td>" & VbNewLine


            sT = sT & "</TR>" & vbNewLine
            sHtml = sT
            ' The counter is incremented only after the row is built, so the next row, project or
            ' task, takes the opposite style.
            iTrCount = iTrCount + 1
        End If
        GetProjectHTML = sHtml
    End Function
End Class
