' Renders a line chart with one or more data series as VML markup written straight into the
' current HTTP response. A single call does everything in a fixed order. It scans the values to
' find their range and rounds that range outward to pick the y-axis bottom and top. It then draws
' the background, gridlines, y labels and both axes, then each series' segments, markers and value
' labels, then the x ticks and labels, and finally a legend. The caller passes one 2D array: row 0
' holds per-series settings strings, column 0 holds x labels, and the other cells hold plotted
' values.
Imports System.Web
Imports System.Math


Public Class vmllinechart
    ''' <summary>
    ''' Caption placed above the top end of the vertical axis; it is read when the chart is drawn,
    ''' so set it before calling.
    ''' </summary>
    Public gsVMLXcoordinateText As String = "Worktime"
    ''' <summary>
    ''' Caption placed just right of the end of the horizontal axis.
    ''' </summary>
    Public gsVMLYcoordinateText As String = "Months"

    ''' <summary>
    ''' total is indexed (point, series), table_x/table_y are the drawing origin in px,
    ''' all_width/all_height are the plot size, and line_no is the series count, which must not
    ''' exceed the array's second upper bound. Nothing is returned, and it needs an active request
    ''' because output goes to HttpContext.Current.Response.
    ''' </summary>
    Function VMLDrawLineChart(ByVal total, ByVal table_x, ByVal table_y, ByVal all_width, ByVal all_height, ByVal line_no)
        Dim dcs_number As Long
        Dim total_yoffset
        Dim gcs_color As String
        gcs_color = "#69f"
        Dim xoffset As Long
        ' Left margin in px reserved for y labels; every plot x coordinate adds it to table_x.
        xoffset = 70
        Dim firstCell
        Dim jj As Long
        Dim ii As Long
        Dim min_number As Long
        Dim max_number As Long
        Dim x_number As Long
        Dim tx_number As Long
        Dim yoffset As Long
        Dim x_count As Long
        Dim yoff1
        Dim yoff2
        Dim xoff1
        Dim xoff2
        Dim line_style
        Dim dot_type
        Dim text_y_offset


        ' Upper bound of the first dimension, so points are rows 1..x_count and row 0 is never
        ' plotted.
        x_count = UBound(total)
        min_number = 0
        yoffset = 0

        If x_count > 0 Then
            ' Seeds the minimum search; with no rows max_number stays 0.
            max_number = total(1, 1)
        End If

        ' Despite their names, after this scan min_number holds the largest value (never below 0,
        ' since it starts at 0) and max_number holds the smallest.
        For ii = 1 To x_count
            For jj = 1 To line_no

                If min_number < total(ii, jj) Then
                    min_number = total(ii, jj)
                End If

                If max_number > total(ii, jj) Then
                    max_number = total(ii, jj)
                End If

            Next jj
        Next ii


        ' get normalize the min and max
        min_number = Int(min_number)

        ' Rounds the smallest value down to an axis bottom using its leading and second digits.
        ' For example, 37 has second digit 7 > 4, giving (3-1)*10 = 20, while 32 gives (3-0.5)*10
        ' = 25.
        If max_number > 0 Then
            max_number = Int(max_number)

            x_number = Val(Mid(CStr(max_number), 2, 1))
            If x_number > 4 Then
                tx_number = (Int(max_number / 10 ^ (Len(CStr(max_number)) - 1)) - 1) * (10 ^ (Len(CStr(max_number)) - 1))
            Else
                tx_number = (Int(max_number / 10 ^ (Len(CStr(max_number)) - 1)) - 0.5) * (10 ^ (Len(CStr(max_number)) - 1))
            End If
            max_number = tx_number
        Else

            ' Non-positive case: the magnitude is rounded up and then negated. For example, -37
            ' gives (3+1)*10, so -40, and -32 gives 3.5*10, so -35.
            max_number = Int(-max_number)
            x_number = Val(Mid(CStr(max_number), 2, 1))
            If x_number > 4 Then
                tx_number = (Int(max_number / 10 ^ (Len(CStr(max_number)) - 1)) + 1) * (10 ^ (Len(CStr(max_number)) - 1))
            Else
                tx_number = (Int(max_number / 10 ^ (Len(CStr(max_number)) - 1)) + 0.5) * (10 ^ (Len(CStr(max_number)) - 1))
            End If

            max_number = -tx_number
        End If


        ' Rounds the largest value up to the axis top. For example, 87 gives 90, 83 gives 85 and
        ' 850 gives 900; values up to 9 give 10 or 5. This overwrites the tx_number left by the
        ' branch above, so tx_number ends as the axis top.
        If min_number > 9 Then
            x_number = Mid(CStr(min_number), 2, 1)
            If x_number > 4 Then
                tx_number = (Int(min_number / 10 ^ (Len(CStr(min_number)) - 1)) + 1) * (10 ^ (Len(CStr(min_number)) - 1))
            Else
                tx_number = (Int(min_number / 10 ^ (Len(CStr(min_number)) - 1)) + 0.5) * (10 ^ (Len(CStr(min_number)) - 1))
            End If


        Else
            If min_number > 4 Then
                tx_number = 10
            Else
                tx_number = 5
            End If
        End If

        ' Running y label, starting at the axis top and stepping down once per gridline.
        dcs_number = tx_number

        ' draw axis of y and background of chart
        HttpContext.Current.Response.Write("<v:rect id='_x0000_s1027' alt='' style='position:absolute;left:" & table_x + xoffset & "px;top:" & table_y & "px;width:" & all_width & "px;height:" & all_height & "px;z-index:-1' fillcolor='#9cf' stroked='f'>" & "<v:fill rotate='t' angle='-45' focus='100%' type='gradient'/>" & "</v:rect>")

        ' With all_height a multiple of 5 this runs six times; for example, 200 gives ii = 0, 40,
        ' ..., 200. Gridlines are measured up from the bottom while ticks and labels are measured
        ' down from the top, and both land on the same six heights.
        For ii = 0 To all_height Step all_height / 5
            ' draw axis of y and background of chart
            HttpContext.Current.Response.Write("<v:line id='_x0000_s1027' alt='' style='position:absolute;left:0;text-align:left;top:0;flip:y;z-index:-1' from='" & table_x + xoffset + yoffset & "px," & (table_y + all_height - yoffset) - ii & "px' to='" & table_x + all_width + xoffset & "px," & (table_y + all_height - yoffset) - ii & "px' strokecolor='" & gcs_color & "'/>")


            ' 15px tick just left of the vertical axis.
            HttpContext.Current.Response.Write("<v:line id='_x0000_s1027' alt='' style='position:absolute;left:0;text-align:left;top:0;flip:y;z-index:-1' from='" & table_x + (xoffset - 15) & "px," & table_y + ii & "px' to='" & table_x + xoffset & "px," & table_y + ii & "px'/>")

            ' draw coords of y
            HttpContext.Current.Response.Write("")

            ' Label box fills the 70px left margin with its top at the gridline height,
            ' right-aligned toward the axis.
            HttpContext.Current.Response.Write("<v:shape id='_x0000_s1025' type='#_x0000_t202' alt='' style='position:absolute;left:" & table_x & "px;top:" & table_y + ii & "px;width:" & xoffset & "px;height:18px;z-index:1'>")
            HttpContext.Current.Response.Write("<v:textbox inset='0px,0px,0px,0px'>" & _
                                               "<table cellspacing='3' cellpadding='0' width='100%' height='100%'>" & _
                                               "<tr><td align='right'>" & dcs_number & "</td></tr></table></v:textbox></v:shape>")

            ' Steps by a fifth of the axis range, so the sixth label equals the bottom. For
            ' example, top 90 and bottom 25 step by 13: 90, 77, 64, 51, 38, 25. dcs_number is
            ' Long, so an uneven fifth is rounded.
            dcs_number = dcs_number - (tx_number - max_number) / 5
        Next ii

        ' draws axes
        HttpContext.Current.Response.Write("<v:line id='_x0000_s1027' alt='' style='position:absolute;left:0;text-align:left;top:0;flip:y;z-index:-1' from='" & table_x + xoffset & "px," & table_y + all_height & "px' to='" & table_x + all_width + xoffset & "px," & table_y + all_height & "px'>" & "<v:stroke endarrow='block'/>" & "</v:line>")

        ' Vertical axis along the left edge of the plot area.
        HttpContext.Current.Response.Write("<v:line id='_x0000_s1027' alt='' style='position:absolute;left:0;text-align:left;top:0;flip:y;z-index:-1' from='" & table_x + xoffset & "px," & table_y & "px' to='" & table_x + xoffset & "px," & table_y + all_height & "px'>" & "<v:stroke endarrow='block'/>" & "</v:line>")

        ' 100px box centred on the vertical axis (starting 50px left of it), 20px above the plot
        ' top.
        HttpContext.Current.Response.Write("<v:shape id='_x0000_s1025' type='#_x0000_t202' alt='' style='position:absolute;left:" & (table_x + xoffset) - 50 & "px;top:" & table_y - 20 & "px;width:100px;height:18px;z-index:1'>")
        HttpContext.Current.Response.Write("<v:textbox inset='0px,0px,0px,0px'>" & _
                                           "<table cellspacing='3' cellpadding='0' width='100%' height='100%'>" & _
                                           "<tr><td align='center'>" & gsVMLXcoordinateText & "</td></tr></table></v:textbox></v:shape>")

        ' Box starts at the right end of the horizontal axis and is vertically centred on it (9px
        ' up, 18px tall).
        HttpContext.Current.Response.Write("<v:shape id='_x0000_s1025' type='#_x0000_t202' alt='' style='position:absolute;left:" & table_x + xoffset + all_width & "px;top:" & table_y + all_height - 9 & "px;width:100px;height:18px;z-index:1'>")
        HttpContext.Current.Response.Write("<v:textbox inset='0px,0px,0px,0px'>" & _
                                           "<table cellspacing='3' cellpadding='0' width='100%' height='100%'>" & _
                                           "<tr><td align='left'>" & gsVMLYcoordinateText & "</td></tr></table></v:textbox></v:shape>")

        ' Per-series settings indexed (series, field); index 0 in both dimensions stays unused.
        ReDim total_yoffset(line_no, 5)
        For ii = 1 To line_no
            ' Each total(0, series) must be comma-separated with at least five fields: stroke
            ' colour, stroke weight, line style code, marker code, legend text. Fewer fields raise
            ' an index error, and extra ones are ignored.
            firstCell = Split(total(0, ii), ",")
            total_yoffset(ii, 1) = firstCell(0)
            total_yoffset(ii, 2) = firstCell(1)
            total_yoffset(ii, 3) = firstCell(2)
            total_yoffset(ii, 4) = firstCell(3)
            total_yoffset(ii, 5) = firstCell(4)
        Next ii






        ' compute position of text fields
        For jj = 1 To line_no
            ' Each pass draws the segment from point ii to ii+1 and decorates only its start
            ' point, so the final point is handled after this loop.
            For ii = 1 To x_count - 1
                ' Points are spaced all_width/x_count apart from the vertical axis, so the last
                ' one falls one spacing short of the right edge. For example, width 400 with 5
                ' points gives 0, 80, ..., 320 px past the axis.
                xoff1 = table_x + xoffset + (all_width * (ii - 1)) / x_count
                ' Linear map: the axis top lands at table_y and the bottom at table_y+all_height.
                ' For example, top 90, bottom 20 and height 140 give 2px per unit, so 55 maps to
                ' table_y+70.
                yoff1 = table_y + (tx_number - total(ii, jj)) * (all_height / (tx_number - max_number))
                xoff2 = table_x + xoffset + (all_width * ii) / x_count
                yoff2 = table_y + (tx_number - total(ii + 1, jj)) * (all_height / (tx_number - max_number))


                ' Colour and weight are copied from settings fields 1 and 2. The element is left
                ' open so an optional v:stroke child can be nested before it is closed.
                HttpContext.Current.Response.Write("<v:line id=""_x0000_s1025"" alt="""" style='position:absolute;" & _
                                                   "left:0;text-align:left;top:0;z-index:1' from=""" & xoff1 & "px," & _
                                                   yoff1 & "px"" to=""" & xoff2 & "px," & yoff2 & "px"" coordsize=""21600,21600""" & _
                                                   " strokecolor=""" & total_yoffset(jj, 1) & """ strokeweight=""" & total_yoffset(jj, 2) & """>")

                ' some filtration of dot types and line styles
                line_style = total_yoffset(jj, 3)
                ' Code 1 or any unmatched code writes no stroke child, so the segment stays solid.
                Select Case line_style
                    Case 1
                        ' line type = solid, no dash style
                    Case 2
                        ' line type = dot
                        HttpContext.Current.Response.Write("<v:stroke dashstyle='1 1'/>")
                    Case 3
                        ' line type = dash
                        HttpContext.Current.Response.Write("<v:stroke dashstyle='dash'/>")
                    Case 4
                        ' line type = dash dot
                        HttpContext.Current.Response.Write("<v:stroke dashstyle='dashDot'/>")
                    Case 5
                        ' line type = long dash
                        HttpContext.Current.Response.Write("<v:stroke dashstyle='longDash'/>")
                    Case 6
                        ' long dash dot
                        HttpContext.Current.Response.Write("<v:stroke dashstyle='longDashDot'/>")
                    Case 7
                        ' long dash dot dot
                        HttpContext.Current.Response.Write("<v:stroke dashstyle='longDashDotDot'/>")
                End Select

                ' Closes the segment; Chr(13) separates emitted elements.
                HttpContext.Current.Response.Write("</v:line>" & Chr(13))

                ' Marker code from field 4: 1 none, 2 square, 3 circle. Markers are 4px and
                ' centred on the point by the -2 offsets.
                dot_type = total_yoffset(jj, 4)
                Select Case dot_type
                    Case 1
                        ' chart element type = none, do nothing

                    Case 2
                        ' chart element type = square
                        HttpContext.Current.Response.Write("<v:rect id=""_x0000_s1027"" style='position:absolute;left:" & xoff1 - 2 & "px;top:" & yoff1 - 2 & "px;width:4px;height:4px; z-index:2' fillcolor=""" & total_yoffset(jj, 1) & """ strokecolor=""" & total_yoffset(jj, 1) & """/>" & Chr(13))

                    Case 3
                        ' chart element type = circle
                        HttpContext.Current.Response.Write("<v:oval id=""_x0000_s1026"" style='position:absolute;left:" & xoff1 - 2 & "px;top:" & yoff1 - 2 & "px;width:4px;height:4px;z-index:1' fillcolor=""" & total_yoffset(jj, 1) & """ strokecolor=""" & total_yoffset(jj, 1) & """/>" & Chr(13))

                End Select

                ' set text field of value left from element
                HttpContext.Current.Response.Write("<v:shape id='_x0000_s1025' type='#_x0000_t202' alt='' style='position:absolute;left:" & xoff1 & "px;top:" & yoff1 - 15 & "px;width:60px;height:18px;z-index:1'>" & "<v:textbox inset='0px,0px,0px,0px'>" & "<table cellspacing='3' cellpadding='0' width='100%' height='100%'>" & "<tr><td align='left'>" & total(ii, jj) & "</td></tr></table></v:textbox></v:shape>")

            Next ii


            ' draw last text field at chart
            If line_no = 1 Then
                ' After the inner loop ii equals x_count, the last point. With one series it is
                ' recomputed here; otherwise xoff2/yoff2 still hold the last segment's end, which
                ' is the same point when there are at least two points.
                xoff2 = table_x + xoffset + (all_width * (ii - 1)) / x_count
                yoff2 = table_y + (tx_number - total(ii, jj)) * (all_height / (tx_number - max_number))
            End If

            ' Holds the marker code (field 4) here, not a line style.
            line_style = total_yoffset(jj, 4)
            Select Case line_style
                Case 1
                    ' chart element type = none, do nothing

                Case 2
                    ' chart element type = square
                    HttpContext.Current.Response.Write("<v:rect id=""_x0000_s1027"" style='position:absolute;left:" & xoff2 - 2 & "px;top:" & yoff2 - 2 & "px;width:4px;height:4px; z-index:2' fillcolor=""" & total_yoffset(jj, 1) & """ strokecolor=""" & total_yoffset(jj, 1) & """/>" & Chr(13))

                Case 3
                    ' chart element type = circle
                    HttpContext.Current.Response.Write("<v:oval id=""_x0000_s1026"" style='position:absolute;left:" & xoff2 - 2 & "px;top:" & yoff2 - 2 & "px;width:4px;height:4px;z-index:1' fillcolor=""" & total_yoffset(jj, 1) & """ strokecolor=""" & total_yoffset(jj, 1) & """/>" & Chr(13))

            End Select

            ' Value label for the final point, 15px above it, matching the labels drawn inside the
            ' loop.
            HttpContext.Current.Response.Write("<v:shape id='_x0000_s1025' type='#_x0000_t202' alt='' style='position:absolute;left:" & xoff2 & "px;top:" & yoff2 - 15 & "px;width:60px;height:18px;z-index:1'>" & "<v:textbox inset='0px,0px,0px,0px'>" & "<table cellspacing='3' cellpadding='0' width='100%' height='100%'>" & "<tr><td align='left'>" & total(ii, jj) & "</td></tr></table></v:textbox></v:shape>")

        Next jj


        ' One 15px tick below the horizontal axis at each point, plus a label taken from column 0
        ' whose width is one point spacing.
        For ii = 1 To x_count
            ' draw grid for each value of x axes
            HttpContext.Current.Response.Write("<v:line id='_x0000_s1027' alt='' style='position:absolute;left:0;text-align:left;top:0;flip:y;z-index:-1' from='" & table_x + xoffset + (all_width * (ii - 1)) / x_count & "px," & table_y + all_height & "px' to='" & table_x + xoffset + (all_width * (ii - 1)) / x_count & "px," & table_y + all_height + 15 & "px'/>")

            ' draw definition of x axes
            HttpContext.Current.Response.Write("")

            HttpContext.Current.Response.Write("<v:shape id='_x0000_s1025' type='#_x0000_t202' alt='' style='position:absolute;left:" & table_x + xoffset + (all_width * (ii - 1)) / x_count & "px;top:" & table_y + all_height & "px;width:" & all_width / x_count & "px;height:18px;z-index:1'>")
            HttpContext.Current.Response.Write("<v:textbox inset='0px,0px,0px,0px'>" & _
                                               "<table cellspacing='3' cellpadding='0' width='100%' height='100%'>" & _
                                               "<tr><td align='left'>" & total(ii, 0) & "</td></tr></table></v:textbox></v:shape>")

        Next ii

        ' draw legend table
        text_y_offset = 30
        ' Legend frame 20px right of table_x+all_width, 30px tall per series plus 20; three series
        ' give 110px.
        HttpContext.Current.Response.Write("<v:rect id='_x0000_s1025' style='position:absolute;left:" & table_x + all_width + 20 & "px;top:" & table_y & "px;width:100px;height:" & (line_no * text_y_offset) + 20 & "px;z-index:1'/>")

        ' fill legend table with data
        For ii = 1 To line_no
            ' draw legend text
            HttpContext.Current.Response.Write("<v:shape id='_x0000_s1025' type='#_x0000_t202' alt='' style='position:absolute;left:" & table_x + all_width + 25 & "px;top:" & table_y + 10 + (ii - 1) * text_y_offset & "px;width:60px;height:" & text_y_offset & "px;z-index:1'>")
            ' Legend text comes from field 5. The 30x20 swatch beside it, 80px right of
            ' table_x+all_width, is filled with the series colour as both gradient ends.
            HttpContext.Current.Response.Write("<v:textbox inset='0px,0px,0px,0px'>" & _
                                               "<table cellspacing='3' cellpadding='0' width='100%' height='100%'>" & _
                                               "<tr><td align='left'>" & total_yoffset(ii, 5) & "</td></tr></table></v:textbox></v:shape>")
            ' draw legend box
            HttpContext.Current.Response.Write("<v:rect id='_x0000_s1040' alt='' style='" & _
                                               "position:absolute;left:" & table_x + all_width + 80 & _
                                               "px;top:" & table_y + 10 + (ii - 1) * text_y_offset + 4 & _
                                               "px;width:30px;height:20px;z-index:1' fillcolor='" & total_yoffset(ii, 1) & "'>" & _
                                               "<v:fill color2='" & total_yoffset(ii, 1) & "' rotate='t' focus='100%' type='gradient'/>" & _
                                               "</v:rect>")
        Next ii
    End Function
End Class
