' Builds the HTML for a project Gantt page: it decides which projects a user may see, writes each
' project's summary row and task tree straight to the response, and writes schedule bars for a
' comma-separated project list. Project rows depend on page-level state: viewcolnum sets how many
' columns are emitted, and iTrCount alternates row striping and advances per row. When mPguid is
' set, only that project is considered and the per-user access checks are skipped. Small helpers
' format dates and weekday names from resource strings.
Imports seldenix.common.utils

Partial Public Class progressbar
    Inherits System.Web.UI.Page

    '输出甘特图中系统任务节点列表
    Function getTotalTaskTreeHtml(ByVal uguid, ByVal sUserList, ByVal ovalue, ByVal ocaption, ByVal bonlyvalid, ByVal oselected)

        Dim oRow
        Dim bIsAdmin
        Dim oUserPrjRows As Object
        Dim sHTML As Object = ""
        ' Concatenating with "" turns Nothing into "", so an unset mPguid takes the all-projects
        ' branch.
        If mPguid & "" = "" Then
            oselected = False

            ' The user's project rows are fetched once and reused for every project in the loop.
            oUserPrjRows = getUProjList(uguid)
            For Each oRow In getProjList()
                Dim pguid = oRow(0)
                bIsAdmin = False

                ' A project qualifies if the user guid equals column 4 of its row. Otherwise, when
                ' column 6 is "Y", the user qualifies through the sys_paddnew permission or
                ' through a row of their own whose column 0 matches the project guid. If neither
                ' holds, the project is skipped.
                If oRow(4) = uguid Then
                    bIsAdmin = True
                ElseIf oRow(6) = "Y" Then
                    If getUPerm(uguid, "", "sys_paddnew") Then
                        bIsAdmin = True
                    Else
                        For Each oRowPrj In oUserPrjRows
                            If oRowPrj(0) & "" = pguid Then
                                ' Not binds before And, and And before Or, so this reads (Not
                                ' bonlyvalid) Or (bonlyvalid And flag = "Y"). UCase lets a
                                ' lowercase "y" count as well.
                                If Not bonlyvalid Or bonlyvalid And UCase(oRowPrj(1)) = "Y" Then
                                    bIsAdmin = True
                                End If
                            End If
                        Next
                    End If
                End If

                ' Passing the access check is not enough on its own; the project must also pass
                ' IsValidProject against sUserList.
                If bIsAdmin And IsValidProject(sUserList, pguid) Then
                    sHTML &= GetProjectHTML("Y", pguid, uguid) & getPTaskListTreeHtml(pguid)
                    ' Each project is written as soon as it is built and the buffer is cleared, so
                    ' output streams per project instead of piling up. The function's own return
                    ' value is never set.
                    Response.Write(sHTML)
                    sHTML = ""
                End If
            Next
        Else
            If IsValidProject(sUserList, mPguid) Then
                sHTML &= GetProjectHTML("Y", mPguid, uguid) & getPTaskListTreeHtml(mPguid)
                Response.Write(sHTML)
                sHTML = ""
            End If
        End If
    End Function

    Function getTotalProgressBarHtml(ByVal sValidProjects)

        Dim vProjects As Object
        ' Each comma-separated item, including an empty one from consecutive commas, is passed to
        ' GetSchedule with the page width and date range.
        vProjects = Split(sValidProjects, ",")

        If IsArray(vProjects) Then
            For Each item In vProjects
                Response.Write(GetSchedule(item, iClientWidth, dStartDate, dEndDate, True))
            Next
        End If
    End Function

    Function getSubnameOfWeekDay(ByVal dt)
        ' Weekday counts from Sunday by default, so 1 maps to Sunday and 7 to Saturday.
        Select Case Weekday(dt)
            Case 1
                getSubnameOfWeekDay = getRes("plan_res", "scSunday")
            Case 2
                getSubnameOfWeekDay = getRes("plan_res", "scMonday")
            Case 3
                getSubnameOfWeekDay = getRes("plan_res", "scTuesday")
            Case 4
                getSubnameOfWeekDay = getRes("plan_res", "scWednesday")
            Case 5
                getSubnameOfWeekDay = getRes("plan_res", "scThursday")
            Case 6
                getSubnameOfWeekDay = getRes("plan_res", "scFriday")
            Case 7
                getSubnameOfWeekDay = getRes("plan_res", "scSaturday")
        End Select
    End Function

    ''' <summary>
    ''' On a tie, i2 is returned.
    ''' </summary>
    Function max(ByVal i1, ByVal i2)
        If i1 > i2 Then
            max = i1
        Else
            max = i2
        End If
    End Function

    Function GetMonthDay(ByVal strTime)

        If IsDate(strTime) Then
            ' Right("00" & n, 2) zero-pads each part, so month 3, day 5 gives "03-05". Text that
            ' is not a date is returned unchanged.
            GetMonthDay = Right("00" & Month(strTime), 2) & "-" & Right("00" & Day(strTime), 2)
        Else
            GetMonthDay = strTime
        End If

    End Function

    Function GetYearMonthDay(ByVal strTime)

        If IsDate(strTime) Then
            ' The year comes from the first four characters of the raw text, not the parsed date,
            ' so it is correct only when the input starts with a four-digit year. Month and day
            ' come from the parsed value.
            GetYearMonthDay = Left(strTime, 4) & "-" & Right("00" & Month(strTime), 2) & "-" & Right("00" & Day(strTime), 2)
        Else
            GetYearMonthDay = strTime
        End If

    End Function

    Function GetYear(ByVal strTime)

        If IsDate(strTime) Then
            ' The year is followed by the localized year suffix from plan_res.
            GetYear = Left(strTime, 4) & getRes("plan_res", "scYEAR_CH")
        Else
            GetYear = strTime
        End If

    End Function

    Function GetMonth(ByVal strTime)

        If IsDate(strTime) Then
            GetMonth = Left(strTime, 4) & "-" & Right("00" & Month(strTime), 2)
        Else
            GetMonth = strTime
        End If

    End Function

    '输出项目的甘特图信息
    Function GetProjectHTML(ByVal bProjValid, ByVal projectguid, ByVal uguid)

        Dim sTemp
        Dim sHTML
        Dim data
        sHTML = ""
        data = ""

        ' Any value other than "Y" returns an empty string and leaves iTrCount unchanged.
        If bProjValid = "Y" Then
            If getProjValue(projectguid, "padmin") <> "" Then
                ' The row tooltip joins project manager name(code), test manager name(code) and
                ' the state text looked up in pPROJSTATE. msNONE fills any part that is missing.
                sTemp = getRes("pdaily_res", "msPROJECT_MANAGER") & ":" & getUserValue(getProjValue(projectguid, "padmin"), "uname") & "(" & getUserValue(getProjValue(projectguid, "padmin"), "ucd") & ");"
            Else
                sTemp = getRes("pdaily_res", "msPROJECT_MANAGER") & ":" & getRes("pdaily_res", "msNONE") & ";"
            End If

            If getProjValue(projectguid, "tadmin") <> "" Then
                sTemp = sTemp & getRes("pdaily_res", "msTEST_MANAGER") & ":" & getUserValue(getProjValue(projectguid, "tadmin"), "uname") & "(" & getUserValue(getProjValue(projectguid, "tadmin"), "ucd") & ");"
            Else
                sTemp = sTemp & getRes("pdaily_res", "msTEST_MANAGER") & ":" & getRes("pdaily_res", "msNONE") & ";"
            End If

            If getProjValue(projectguid, "pstatus") <> "" Then
                sTemp = sTemp & getRes("pdaily_res", "msPROJECT_STATE") & ":" & getCollInfo("pPROJSTATE", getProjValue(projectguid, "pstatus"), "") & ""
            Else
                sTemp = sTemp & getRes("pdaily_res", "msPROJECT_STATE") & ":" & getRes("pdaily_res", "msNONE")
            End If

            ' Even rows use the default style and odd rows use class td1. The mouse-out handler
            ' receives the matching class so the stripe is restored.
            If iTrCount Mod 2 = 0 Then
                data = data & "<TR id=td" & iTrCount & " OnMouseOver=""Hightlight_bg('td" & iTrCount & "')"" OnMouseOut=""Restore_bg('td" & iTrCount & "','')"" title=""" & Server.HtmlEncode(sTemp & "") & """ height=""" & iTR_HEIGHT & """>" & vbCrLf
            Else
                data = data & "<TR class=""td1"" id=td" & iTrCount & " OnMouseOver=""Hightlight_bg('td" & iTrCount & "')"" OnMouseOut=""Restore_bg('td" & iTrCount & "','td1')"" title=""" & Server.HtmlEncode(sTemp & "") & """ height=""" & iTR_HEIGHT & """>" & vbCrLf
            End If

            ' Column map by viewcolnum: 1 name, 2–3 blank, 4 start, 5 end, 6 manager name, 7–8
            ' blank. Values above 8 add nothing.
            If viewcolnum > 0 Then
                data = data & "<TD align=left noWrap><img src=""../images/point.gif"" WIDTH=""13"" HEIGHT=""13"">" & vbCrLf
                If getProjValue(projectguid, "pname") = "" Then
                    data = data & "&nbsp;" & vbCrLf
                Else
                    data = data & "<b>" & Server.HtmlEncode(getProjValue(projectguid, "pname") & "") & "</b>" & vbCrLf
                End If
                data = data & "	</TD>" & vbCrLf
            End If
            If viewcolnum > 1 Then data = data & "<TD align=left>&nbsp;</TD>" & vbCrLf
            If viewcolnum > 2 Then data = data & "<TD align=left>&nbsp;</TD>" & vbCrLf
            If viewcolnum > 3 Then
                data = data & "	<TD align=middle noWrap>" & vbCrLf
                data = data & FmtTime2(getProjValue(projectguid, "starttime")) & vbCrLf
                data = data & "	</TD>" & vbCrLf
            End If
            If viewcolnum > 4 Then
                data = data & "	<TD align=middle  noWrap>" & vbCrLf
                data = data & FmtTime2(getProjValue(projectguid, "endtime")) & vbCrLf
                data = data & "	</TD>" & vbCrLf
            End If
            If viewcolnum > 5 Then
                data = data & "	<TD align=middle noWrap>" & vbCrLf
                If getUserValue(getProjValue(projectguid, "padmin"), "uname") = "" Then
                    data = data & "&nbsp;" & vbCrLf
                Else
                    data = data & Server.HtmlEncode(getUserValue(getProjValue(projectguid, "padmin"), "uname") & "") & vbCrLf
                End If
                data = data & "	</TD>" & vbCrLf
            End If
            If viewcolnum > 6 Then data = data & "	<td>&nbsp;</td>" & vbCrLf
            If viewcolnum > 7 Then data = data & "	<td>&nbsp;</td>" & vbCrLf

            data = data & "</TR>" & vbCrLf
            sHTML = data
            ' Advancing the counter makes the next row take the other stripe.
            iTrCount = iTrCount + 1
        End If

        GetProjectHTML = sHTML

    End Function

End Class
