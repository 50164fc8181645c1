' Builds the HTML for one timeline row of a schedule chart, where columns are grouped into super
' cells of whole weeks and each super cell holds a nested table with one cell per day.
' DrawProcessTable walks the super cells in order. It keeps a running total width so that computed
' cell widths stay aligned with the sub-cell grid, then fills each super cell with day cells whose
' backgrounds mark weekends, the first of a month and today. A single today marker is shared
' across all super cells through a flag that lives for the whole call. The result is returned as a
' string for the caller to write into the page.
Imports System



Imports System.Web
Imports System.Web.UI

Imports seldenix.common

Partial Public Class progressbar
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Parameters are untyped and late-bound, so the date and width arithmetic relies on the passed
    ''' values converting at run time. The function-name variable serves as the string accumulator:
    ''' it starts empty and is finally returned. Every nested table uses iTR_HEIGHT multiplied by
    ''' iTrCount as its height.
    ''' </summary>
    Function DrawProcessTable(ByVal startDate, ByVal endDate, ByVal supcells, ByVal weeksPersupcell, ByVal daysPersubcell, ByVal supCellWidth, ByVal subcellWidth, ByVal bBottom, ByVal days, ByVal widthPerday, ByVal temptheClientWidth)
        ' Declared outside the super-cell loop so that at most one cell in the whole row gets the
        ' today marker, even though several branches test for today independently.
        Dim drawTodayline = False
        DrawProcessTable = ""
        DrawProcessTable = DrawProcessTable & "<tr width='100%' height='" & iTR_HEIGHT * iTrCount & "'>" & vbCrLf
        Dim width, dateFrom, dateTo, i
        Dim totalWidth As Object = 0
        For i = 1 To supcells
            ' Each super cell spans weeksPersupcell*7 days counted from startDate. With
            ' weeksPersupcell = 2, cell 1 covers days 0 to 13 and cell 2 covers days 14 to 27.
            dateFrom = DateAdd("d", (i - 1) * weeksPersupcell * 7, startDate)
            dateTo = DateAdd("d", i * weeksPersupcell * 7 - 1, startDate)

            ' The day offset tested here always equals i*weeksPersupcell*7. When it lands on a
            ' sub-cell boundary, the width becomes the boundary position minus the width already
            ' used, which absorbs drift from earlier fallback widths. Example with weeksPersupcell
            ' = 2, daysPersubcell = 5, subcellWidth = 30: cells 1 to 4 (offsets 14, 28, 42, 56)
            ' take supCellWidth, and cell 5 at offset 70 takes 70/5*30 = 420 minus the running
            ' total.
            If DateDiff("d", startDate, DateAdd("d", i * weeksPersupcell * 7, startDate)) Mod daysPersubcell = 0 Then
                width = (DateDiff("d", startDate, DateAdd("d", i * weeksPersupcell * 7, startDate)) / daysPersubcell * subcellWidth) - totalWidth
            Else
                width = supCellWidth
            End If
            ' totalWidth keeps the full computed width while the emitted markup uses two pixels
            ' less, so that reduction never accumulates into the alignment of later cells.
            totalWidth = (totalWidth + width)
            ' The last super cell gets no width attribute, so it takes whatever space remains. Its
            ' end date is clamped to endDate instead of the end of its last whole week.
            If i = supcells Then
                DrawProcessTable = DrawProcessTable & vbTab & "<td  style='border-bottom-color:#000080;border-top-style:none'>" & vbCrLf
                DrawProcessTable = DrawProcessTable & vbTab & vbTab & "<table border=0 cellpadding=0 cellspacing=0 height='" & iTR_HEIGHT * iTrCount & "'>" & _
                                                      "<tr>" & vbCrLf
                dateTo = endDate
            Else
                ' Other super cells open both the outer cell and the nested day table at the
                ' reduced width; the closing tags for either branch are appended together after
                ' the day loop.
                DrawProcessTable = DrawProcessTable _
                    & vbTab & "<td width='" & width - 2 & "'  style='border-bottom-color:#000080;border-top-style:none'>" _
                    & vbCrLf
                DrawProcessTable = DrawProcessTable _
                    & vbTab & "<table border=0 cellpadding=0 width='" & width - 2 & "' cellspacing=0 height='" & _
                                                      iTR_HEIGHT * iTrCount & "'>" & vbCrLf
                DrawProcessTable = DrawProcessTable & VbTab & "<tr>" & vbCrLf
            End If
            ' From here on, width means the width of one day column, rounded to a whole number by
            ' CLng, not the super cell width.
            width = CLng(widthPerday)
            ' Chooses between the detailed layout, which has weekend shading and merged weekends,
            ' and a compact layout used when the client width times scMONTH cannot hold the given
            ' number of days at scSUB_CELL_MIN_WIDTH each.
            If (temptheClientWidth * scMONTH >= days * scSUB_CELL_MIN_WIDTH) Then
                ' Iterates inclusively from dateFrom to dateTo; every branch advances dateFrom by
                ' one or two days, so the loop ends.
                While (DateDiff("d", dateFrom, dateTo) >= 0)
                    ' The final day of the segment is drawn as a flat cell with a single
                    ' background, chosen in the order today, month split, weekend. The today
                    ' marker therefore replaces weekend shading here rather than being layered
                    ' over it.
                    If DateDiff("d", dateFrom, dateTo) = 0 Then
                        If (Weekday(dateFrom) = vbSunday) Or (Weekday(dateFrom) = vbSaturday) Then
                            ' DateDiff in days ignores the time of day, so any moment of the
                            ' current date counts as today.
                            If (Not (drawTodayline) And (DateDiff("d", dateFrom, Now()) = 0)) Then
                                drawTodayline = True
                                DrawProcessTable = DrawProcessTable & "<td background='" & _
                                                                                utils.getRes("plan_res", "scTODAY_BG") & "' width='" & width & "'></td>" & vbCrLf
                            Else
                                If Day(dateFrom) = 1 Then
                                    DrawProcessTable = DrawProcessTable & "<td background='" & _
                                                                                    utils.getRes("plan_res", "scMONTH_SPLIT_BG") & "' width='" & width & "'></td>" _
                                                                                    & vbCrLf
                                Else
                                    DrawProcessTable = DrawProcessTable & "<td background='" & _
                                                                                    utils.getRes("plan_res", "scWEEKEND_BG") & "' width='" & width & "'></td>" _
                                                                                    & vbCrLf
                                End If
                            End If
                        Else
                            If (Not (drawTodayline) And (DateDiff("d", dateFrom, Now()) = 0)) Then
                                drawTodayline = True
                                DrawProcessTable = DrawProcessTable & "<td background='" & _
                                                                                utils.getRes("plan_res", "scTODAY_BG") & "' width='" & width & "'></td>" & vbCrLf
                            Else
                                If Day(dateFrom) = 1 Then
                                    DrawProcessTable = DrawProcessTable & "<td background='" & _
                                                                                    utils.getRes("plan_res", "scMONTH_SPLIT_BG") & "' width='" & width & "'></td>" & _
                                                                                    vbCrLf
                                Else
                                    DrawProcessTable = DrawProcessTable & "<td width='" & width & "'></td>" & VbCrLf
                                End If
                            End If
                        End If
                        dateFrom = DateAdd("d", 1, dateFrom)
                    Else
                        ' A Saturday that has at least one more day in the segment, where neither
                        ' it nor the following Sunday is today, is drawn as one weekend cell of
                        ' double width, and the loop skips both days. Requiring a later day keeps
                        ' the Sunday inside this super cell.
                        If (Weekday(dateFrom) = vbSaturday) And DateDiff("d", dateFrom, dateTo) > 0 And Not DateDiff("d", dateFrom, Now()) = 0 And Not DateDiff("d", DateAdd("d", 1, dateFrom), Now()) = 0 Then
                            DrawProcessTable = DrawProcessTable & "<td background='" & _
                                                                           utils.getRes("plan_res", "scWEEKEND_BG") & "' width='" & 2 * width & "'></td>" & vbCrLf
                            dateFrom = DateAdd("d", 2, dateFrom)
                        Else
                            ' Remaining days are drawn one at a time. For weekends, a today or
                            ' month-split marker is a nested full-height table inside a
                            ' weekend-shaded cell, so both backgrounds show.
                            If (Weekday(dateFrom) = vbSunday) Or (Weekday(dateFrom) = vbSaturday) Then
                                If (Not (drawTodayline) And (DateDiff("d", dateFrom, Now()) = 0)) Then
                                    drawTodayline = True
                                    ' The scTODAY resource text is set as the title on both the
                                    ' outer cell and the nested table.
                                    DrawProcessTable = DrawProcessTable & "<td background='" & _
                                                                                    utils.getRes("plan_res", "scWEEKEND_BG") & "' width='" & _
                                                                                        width & "' title='" & utils.getRes("plan_res", "scTODAY") & _
                                                                                        "'><table height='" & iTR_HEIGHT * iTrCount & _
                                                                                        "' width='100%' cellpadding=0 border=0 cellspacing=0 title='" & _
                                                                                        utils.getRes("plan_res", "scTODAY") & "'><tr width='100%'><td background='" & _
                                                                                                                  utils.getRes("plan_res", "scTODAY_BG") & _
                                                                                                                      "'></td></tr></table></td>" & vbCrLf
                                Else
                                    If Day(dateFrom) = 1 Then
                                        DrawProcessTable = DrawProcessTable & "<td background='" & _
                                                                                        utils.getRes("plan_res", "scWEEKEND_BG") & "' width='" & _
                                                                                        width & "'><table height='" & iTR_HEIGHT * iTrCount & "' width=""100%"" cellpadding=0 border=0 cellspacing=0><tr width='100%'><td background='" & _
                                                                                        utils.getRes("plan_res", "scMONTH_SPLIT_BG") & _
                                                                                        "'></td></tr></table></td>" & vbCrLf
                                    Else
                                        DrawProcessTable = DrawProcessTable & "<td background='" & _
                                                                                        utils.getRes("plan_res", "scWEEKEND_BG") & "' width='" & _
                                                                                            width & "'></td>" & vbCrLf
                                    End If
                                End If

                            Else
                                ' Weekdays use the same nested-table approach without the weekend
                                ' background, and plain weekdays get an empty cell of the day
                                ' width.
                                If (Not (drawTodayline) And (DateDiff("d", dateFrom, Now()) = 0)) Then
                                    drawTodayline = True
                                    DrawProcessTable = DrawProcessTable & "<td width='" & width & "' title='" & _
                                                                                            utils.getRes("plan_res", "scTODAY") & "'><table height='" & iTR_HEIGHT * iTrCount & "' width='100%' cellpadding=0 border=0 cellspacing=0><tr width='100%'><td background='" & _
                                                                                            utils.getRes("plan_res", "scTODAY_BG") & "'></td></tr></table></td>" & _
                                                                                            vbCrLf
                                Else
                                    If Day(dateFrom) = 1 Then
                                        DrawProcessTable = DrawProcessTable & "<td width='" & width & "'><table height='" & iTR_HEIGHT * iTrCount & "' width=""100%"" cellpadding=0 border=0 cellspacing=0><tr width='100%'><td background='" & _
                                                                                            utils.getRes("plan_res", "scMONTH_SPLIT_BG") & "'></td></tr></table></td>" & vbCrLf
                                    Else
                                        DrawProcessTable = DrawProcessTable & "<td width='" & width & "'></td>" & vbCrLf
                                    End If
                                End If
                            End If
                            dateFrom = DateAdd("d", 1, dateFrom)
                        End If
                    End If
                End While
            Else
                ' Compact layout: weekends are neither shaded nor merged, and today and month
                ' starts are shown as a nested table one pixel wide.
                While DateDiff("d", dateFrom, dateTo) >= 0
                    If DateDiff("d", dateFrom, dateTo) = 0 Then
                        ' The final day is emitted without a width, so it fills what is left of
                        ' the nested table.
                        DrawProcessTable = DrawProcessTable & "<td></td>"
                        dateFrom = DateAdd("d", 1, dateFrom)
                    Else
                        If (Not (drawTodayline) And (DateDiff("d", dateFrom, Now()) = 0)) Then
                            drawTodayline = True
                            DrawProcessTable = DrawProcessTable & "<td width='" & _
                                        width & "'><table height='" & iTR_HEIGHT * iTrCount & _
                                        "' width=1 cellpadding=0 border=0 cellspacing=0><tr width='100%'><td background='" & _
                                              utils.getRes("plan_res", "scTODAY_BG") & "'></td></tr></table></td>" & vbCrLf
                        Else
                            If Day(dateFrom) = 1 Then
                                DrawProcessTable = DrawProcessTable & "<td width='" & _
                                                width & "'><table height='" & iTR_HEIGHT * iTrCount & _
                                                "' width=1 cellpadding=0 border=0 cellspacing=0><tr width='100%'><td background='" & _
                                                       utils.getRes("plan_res", "scMONTH_SPLIT_BG") & _
                                                       "'></td></tr></table></td>" & vbCrLf
                            Else
                                DrawProcessTable = DrawProcessTable & "<td width='" & width & "'></td>"
                            End If
                        End If
                        dateFrom = DateAdd("d", 1, dateFrom)
                    End If
                End While
            End If
            ' Closes the row, the nested table and the outer cell opened for this super cell.
            DrawProcessTable = DrawProcessTable & "</tr></table></td>" & vbCrLf
        Next

        ' Closes the outer row opened before the loop, giving one complete tr element.
        DrawProcessTable = DrawProcessTable & "</tr>" & vbCrLf
        Return DrawProcessTable
    End Function


End Class
