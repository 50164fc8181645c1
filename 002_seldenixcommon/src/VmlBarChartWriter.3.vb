' Renders a stacked bar chart as VML markup written straight into the current HTTP response,
' driven by shared g-prefixed chart fields that the caller fills beforehand. The data array is
' read as consecutive groups of equal size, one group per x label, and each group is drawn as one
' column of stacked rectangles. Optional estimate, used-worktime and finished-worktime series are
' drawn as stepped lines over the bars, with an optional shaded estimate band and finish-date
' markers. The method first validates the arrays, then derives the value scale and tick step, then
' measures label text with GDI+ to size the label strip, and finally emits the group, axes, grid,
' bars, captions and legend in that order. Pixel positions are converted into a coordinate space
' 40000 units tall, so the whole chart scales with the group's pixel size.
Imports System.Drawing
Imports System.Web
Imports System.Math

Partial Public Class VmlBarChartWriter
    '// || Comment: Only for bar chart in this form.
    Function VMLDrawStackBarChart()
        ' Base margin in pixels; most offsets below are multiples of it, e.g. the plot's left edge
        ' sits two margins (50px) in from the group's left.
        Dim lngWarpPoint As Long
        lngWarpPoint = 25
        Dim lngValueXWidth As Long
        ' Width reserved on the right for the legend; it is recomputed once the legend flag has
        ' been checked.
        lngValueXWidth = 150
        Dim lngx As Long
        Dim lngLabelXHeight As Long
        ' Height of the strip under the x axis that holds the column labels; it is recomputed from
        ' the measured label width, and 25 is its floor.
        lngLabelXHeight = 25
        Dim lngLabelXWidth As Long
        ' Starting width for the widest column label; the measuring loop only ever raises it, so
        ' it never drops below 60.
        lngLabelXWidth = 60
        ' After the grid loop this holds the value one step above the last grid label, i.e. the
        ' top of the value scale; every bar and line height is divided by its distance from the
        ' start value.
        Dim dtmLabelXEnd
        ' GDI+ objects used only to measure label text; they are created and disposed before any
        ' chart markup is written.
        Dim bmpMeasure As System.Drawing.Bitmap = Nothing
        Dim fntLabelX As Font
        Dim gra As System.Drawing.Graphics = Nothing
        Dim szLabel As System.Drawing.SizeF
        Dim VMLShowBarText
        ' Used only for measuring; the rendered labels take their size from giVMLTextFontSize
        ' instead.
        Dim strVMLLabelXFont As String = "Arial"
        Dim intVMLLabelXFontSize As Integer = 9

        If Not gbVMLShowBarText Then
            VMLShowBarText = "display:none;"
        End If
        ' Bar labels, data and column labels are all required; if any one is missing, a localized
        ' no-result message is written in place of a chart and the method returns at once.
        If Not IsArray(garrVMLBarLabel) Or Not IsArray(garrVMLData) Or Not IsArray(garrVMLLabel) Then
            HttpContext.Current.Response.Write("<br><br><font color=red>" & utils.getRes("pub_res", "ptMsgNoResult") & "</font>")
            Exit Function
        End If
        ' Weekend highlighting and per-group colours each need their own arrays, and the same
        ' message and early exit apply when the matching flag is on but its array is absent.
        If gbVMLAlertWeekEnd And Not IsArray(garrVMLWeekEnd) Then
            HttpContext.Current.Response.Write("<br><br><font color=red>" & utils.getRes("pub_res", "ptMsgNoResult") & "</font>")
            Exit Function
        End If
        If gbVMLDiffGroupColor And (Not IsArray(garrVMLGroupColor) Or Not IsArray(garrVMLGroupLegendText)) Then
            HttpContext.Current.Response.Write("<br><br><font color=red>" & utils.getRes("pub_res", "ptMsgNoResult") & "</font>")
            Exit Function
        End If

        ' DimX is the number of columns (one per x label) and DimY is the number of data values
        ' across all stacks.
        Dim DimX As Long
        DimX = UBound(garrVMLLabel) + 1
        Dim DimY As Long
        DimY = UBound(garrVMLData) + 1
        Dim delt As Long
        Dim dblSumStack, dblMax, dblMin, X
        Dim i As Long, k As Long
        ' delt is the number of segments in each stack, so garrVMLData must be laid out column by
        ' column: all segments of the first column, then all of the second. E.g. 12 values with 4
        ' labels give delt = 3, and the second column uses indexes 3 to 5.
        delt = CLng(DimY / DimX)
        dblSumStack = 0.0
        ' Seeds the maximum with the first column's total so the comparison loop has a starting
        ' value.
        For k = 0 To delt - 1
            dblSumStack = dblSumStack + garrVMLData(k)
        Next
        dblMax = dblSumStack
        ' Here i runs 1-based, hence the -1 in the index. Each pass totals one column and keeps
        ' the largest total, because a stack's height is the sum of its segments rather than its
        ' largest one.
        For i = 1 To DimY Step delt
            dblSumStack = 0
            For k = 0 To delt - 1
                dblSumStack = dblSumStack + garrVMLData(i + k - 1)
            Next
            If dblSumStack > dblMax Then
                dblMax = dblSumStack
            End If
        Next

        ' Line series share the value axis with the bars, so their points are folded into the
        ' maximum too. With the band on, an estimate counts at its raised bound
        ' value*(1+threshold), e.g. 50 with threshold 0.2 counts as 60.
        If Not garrVMLEstimateData Is Nothing AndAlso IsArray(garrVMLEstimateData) Then
            For i = 0 To garrVMLEstimateData.Length - 1
                If gbVMLShowEstimateThreshold Then
                    If garrVMLEstimateData(i) * (1 + gdblVMLEstimateThreshold) > dblMax Then
                        dblMax = garrVMLEstimateData(i) * (1 + gdblVMLEstimateThreshold)
                    End If
                Else
                    If garrVMLEstimateData(i) > dblMax Then
                        dblMax = garrVMLEstimateData(i)
                    End If
                End If
            Next
        End If

        ' Used and finished worktime points raise the maximum the same way, without a band.
        If Not garrVMLUsedWorktimeData Is Nothing AndAlso IsArray(garrVMLUsedWorktimeData) Then
            For i = 0 To garrVMLUsedWorktimeData.Length - 1
                If garrVMLUsedWorktimeData(i) > dblMax Then
                    dblMax = garrVMLUsedWorktimeData(i)
                End If
            Next
        End If

        If Not garrVMLFinishedWorktimeData Is Nothing AndAlso IsArray(garrVMLFinishedWorktimeData) Then
            For i = 0 To garrVMLFinishedWorktimeData.Length - 1
                If garrVMLFinishedWorktimeData(i) > dblMax Then
                    dblMax = garrVMLFinishedWorktimeData(i)
                End If
            Next
        End If

        ' A maximum at or under the axis start would give an empty or negative range, so it falls
        ' back to 8.
        If dblMax <= gfVMLStart Then
            dblMax = 8
        End If
        dblMin = dblMax
        ' Widens the label decimal count when the maximum carries more decimals than the current
        ' format, so the rounding below keeps its fraction; the widened value stays in the shared
        ' field after this call.
        If GetDecimal(dblMax) > CLng(giVMLAxisXLabelNumberFormat) Then
            giVMLAxisXLabelNumberFormat = GetDecimal(dblMax)
        End If

        ' Adds 20% headroom above the tallest stack or point, e.g. 100 becomes 120. If the start
        ' is high enough that even the fallback 8 scaled to 9.6 stays at or below it, a localized
        ' too-low message naming the value count and the start is written instead.
        dblMax = Round(dblMax * 1.2, giVMLAxisXLabelNumberFormat)
        If dblMax <= gfVMLStart Then
            HttpContext.Current.Response.Write("<font color=red>" & utils.SFormat2(utils.getRes("plan_res", "alldatatoolow"), DimY, gfVMLStart) & "</font>")
            Exit Function
        End If
        Dim intTemp As Long
        Dim k1
        ' Picks the grid step X so that glVMLXLabelCount steps cover the range above the start.
        ' When one step exceeds 1, the loop counts the divisions by the label count needed to get
        ' under it, and half a power of ten is added before dividing so the step rounds up: a
        ' range of 120 with 5 labels divides twice (24, then 4.8), giving intTemp = 2 and X =
        ' CLng((120 + 5) / 5) = 25.
        If (dblMax - gfVMLStart) / glVMLXLabelCount > 1 Then
            k1 = dblMax - gfVMLStart
            intTemp = 0
            Do While k1 / glVMLXLabelCount > 1
                k1 = k1 / glVMLXLabelCount
                intTemp = intTemp + 1
            Loop
            X = CLng((dblMax - gfVMLStart + 0.5 * (10 ^ (intTemp - 1))) / glVMLXLabelCount)
        Else
            ' For small ranges, k1 is multiplied up until it reaches the label count and then
            ' scaled back down: a range of 0.6 with 5 labels becomes 3, then 15, with intTemp = 3,
            ' giving X = (15 + 5) / 25 / 5 = 0.16 rounded to the label decimals.
            k1 = dblMax - gfVMLStart
            intTemp = 1
            Do While k1 / glVMLXLabelCount < 1
                k1 = k1 * glVMLXLabelCount
                intTemp = intTemp + 1
            Loop
            X = Round(CDbl((k1 + 5) / (glVMLXLabelCount ^ (intTemp - 1))) / glVMLXLabelCount, giVMLAxisXLabelNumberFormat)
        End If
        ' Above 1, the step is made whole and then grown by halves until the labelled steps cover
        ' the maximum; with a maximum of 120 and X = 25, 25 * 5 = 125 already covers it, so X
        ' stays 25.
        If dblMax > 1 Then
            X = Round(X, 0)
            Do While dblMax > X * glVMLXLabelCount
                X = X + 0.5
            Loop
        End If
        ' A step of about zero, e.g. 0.16 rounded to zero decimals, cannot space the grid labels,
        ' so the too-low message is written instead.
        If Abs(X) < 0.0000000000001 Then
            HttpContext.Current.Response.Write("<font color=red>" & utils.SFormat2(utils.getRes("plan_res", "alldatatoolow"), DimY, gfVMLStart) & "</font>")
            Exit Function
        End If
        ' Every stack segment needs a bar label for the legend, so fewer labels than delt stops
        ' the method with a plain-text message.
        If UBound(garrVMLBarLabel) + 1 < delt Then
            HttpContext.Current.Response.Write("Please sure garrVMLBarLabel size larger than " & delt & "!")
            Exit Function
        End If
        ' Measures each column label in 9pt Arial on a scratch bitmap to find the widest one;
        ' column spacing still stays fixed at 60px whatever the result.
        fntLabelX = New Font(strVMLLabelXFont, intVMLLabelXFontSize)
        bmpMeasure = New Bitmap(100, 100)
        gra = Graphics.FromImage(bmpMeasure)
        Dim largeSize As Integer
        For i = 0 To UBound(garrVMLLabel)
            ' Appending "" turns a Nothing label into an empty string before it is measured.
            szLabel = gra.MeasureString(garrVMLLabel(i) & "", fntLabelX)
            largeSize = CInt(szLabel.Width)
            If largeSize > lngLabelXWidth Then
                lngLabelXWidth = largeSize
            End If
        Next
        ' Only the measured width outlives these objects.
        gra.Dispose()
        bmpMeasure.Dispose()
        fntLabelX.Dispose()
        ' The label strip grows by 16px for each full 60px of the widest label, e.g. a 130px label
        ' gives 16 * 2 = 32, and it never falls below 25.
        lngLabelXHeight = 16 * (lngLabelXWidth \ 60)
        If lngLabelXHeight < 25 Then
            lngLabelXHeight = 25
        End If

        ' With the legend on, 150px on the right holds it; without the legend, the right margin
        ' shrinks to three base margins (75px).
        If gbVMLShowLegend Then
            lngValueXWidth = 150
        Else
            lngValueXWidth = lngWarpPoint + lngWarpPoint + lngWarpPoint
        End If

        ' Total width is 50px of left margin for the value labels, plus one 60px column per x
        ' label, plus the right margin. giVMLHeight arrives as the plot area's own height and is
        ' grown here by the margins and label strip, so later expressions that subtract three
        ' margins and the strip get the incoming value back. Because the field is changed in
        ' place, the caller must set it again before each call.
        giVMLWidth = lngWarpPoint + lngWarpPoint + lngValueXWidth + DimX * 60
        giVMLHeight = lngWarpPoint + lngWarpPoint + lngLabelXHeight + lngWarpPoint + giVMLHeight

        ' lngx is the horizontal extent of the coordinate space, chosen so that one unit is
        ' equally long in both directions: a 500 by 400 pixel group gives lngx = 50000, i.e. 100
        ' units per pixel either way. Every position below converts pixels as px * lngx /
        ' giVMLWidth horizontally and px * 40000 / giVMLHeight vertically, subtracting 0.5 before
        ' CLng.
        lngx = 40000 * giVMLWidth / giVMLHeight - 0.5

        ' Every early exit lies before this point, so once this group is opened, the method
        ' reaches the matching close at its end.
        HttpContext.Current.Response.Write(FormatForOutput("<v:group id=""" & gsVMLChartID & """ name=""" & gsVMLChartID & """ style=""WIDTH: " & giVMLWidth & "px; HEIGHT: " & giVMLHeight & "px"" coordsize=""" & lngx & ",40000"">" & vbCrLf))
        'border
        HttpContext.Current.Response.Write(FormatForOutput("<v:rect style=""WIDTH: " & lngx & "px; HEIGHT: 40000px"" strokeweight=""" & giVMLBorderWidth & """ strokecolor=""" & gsVMLBorderColor & """>" & vbCrLf))
        HttpContext.Current.Response.Write(FormatForOutput("<v:fill type=""gradient"" id=""fill1"" color=""" & gsVMLFillColor & """/>" & vbCrLf))
        HttpContext.Current.Response.Write(FormatForOutput("</v:rect>" & vbCrLf))
        Dim dtmPreFinishDate, dtmPostFinishDate, dtmFinishDate, dtmLabelDate, lngLabelWidth
        ' The finish-date band extends half a date span before the first label date and half a
        ' span after the last one; integer division drops an odd day, e.g. a span of 7 gives 3
        ' days on each side.
        If gbVMLShowFinishdateThreshold Then
            dtmPreFinishDate = DateAdd(DateInterval.Day, -1 * giVMLDateSpan \ 2, garrVMLLabelDate(0))
            dtmPostFinishDate = DateAdd(DateInterval.Day, giVMLDateSpan \ 2, garrVMLLabelDate(UBound(garrVMLLabelDate)))
        End If
        ' For each column, writes a 4px tick hanging below the x axis at the column's right edge
        ' (160000 / height units is 4px) and the HTML-encoded column label centred in the 60px
        ' slot under the axis.
        For i = 0 To DimX - 1
            HttpContext.Current.Response.Write(FormatForOutput("<v:rect style=""WIDTH: 0px; HEIGHT: " & CLng(160000 / giVMLHeight - 0.5) & "px; TOP: " & CLng((giVMLHeight - lngLabelXHeight - lngWarpPoint) * 40000 / giVMLHeight - 0.5) & "px; LEFT: " & CLng((lngWarpPoint + lngWarpPoint + 60 * (i + 1)) * lngx / giVMLWidth - 0.5) & "px"" strokecolor=""" & gsVMLAxisYColor & """></v:rect>" & vbCrLf))

            HttpContext.Current.Response.Write(FormatForOutput("<v:rect filled=""False"" stroked=""False"" align=center style=""position:absolute;left:" & CLng((lngWarpPoint + lngWarpPoint + 60 * i) * lngx / giVMLWidth - 0.5) & ";top:" & CLng((giVMLHeight - lngLabelXHeight - lngWarpPoint) * 40000 / giVMLHeight - 0.5) & ";width:" & CLng(60 * lngx / giVMLWidth - 0.5) & "px;height:" & CLng((lngLabelXHeight + lngWarpPoint) * 40000 / giVMLHeight - 0.5) & "px;"">" & vbCrLf))
            HttpContext.Current.Response.Write(FormatForOutput("    <v:textbox style=""FONT-SIZE: " & giVMLTextFontSize & "px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: center;"" inset=""1,1,1,1"">" & HttpUtility.HtmlEncode(garrVMLLabel(i) & "") & "</v:textbox>" & vbCrLf))
            HttpContext.Current.Response.Write(FormatForOutput("</v:rect>" & vbCrLf))
        Next
        ' The x axis runs from the plot's left edge to 20px past the last column and ends in an
        ' arrow head.
        HttpContext.Current.Response.Write(FormatForOutput("<v:line style=""position:absolute;"" strokecolor=""" & gsVMLAxisXColor & """ from=""" & CLng((lngWarpPoint + lngWarpPoint) * lngx / giVMLWidth - 0.5) & "," & CLng((giVMLHeight - lngLabelXHeight - lngWarpPoint) * 40000 / giVMLHeight - 0.5) & """ to=""" & CLng((lngWarpPoint + lngWarpPoint + DimX * 60 + 20) * lngx / giVMLWidth - 0.5) & "," & CLng((giVMLHeight - lngLabelXHeight - lngWarpPoint) * 40000 / giVMLHeight - 0.5) & """ >" & vbCrLf))
        HttpContext.Current.Response.Write(FormatForOutput("<v:stroke EndArrow=""Classic""/>" & vbCrLf))
        HttpContext.Current.Response.Write(FormatForOutput("</v:line>" & vbCrLf))

        ' Writes horizontal grid lines and their value labels, one per step up from the baseline.
        ' The count drops by start / X, so a start of 50 with X = 25 and 5 labels draws 3 lines,
        ' each plotHeight / glVMLXLabelCount above the last, where plotHeight is the incoming
        ' giVMLHeight.
        For i = 0 To glVMLXLabelCount - 1 - gfVMLStart / X
            HttpContext.Current.Response.Write(FormatForOutput("<v:rect style=""WIDTH: " & CLng((giVMLWidth - lngWarpPoint - lngWarpPoint - lngValueXWidth) * lngx / giVMLWidth - 0.5) & "px; HEIGHT:0px; TOP: " & CLng((giVMLHeight - lngLabelXHeight - lngWarpPoint - i * (giVMLHeight - lngWarpPoint - lngWarpPoint - lngLabelXHeight - lngWarpPoint) / glVMLXLabelCount) * 40000 / giVMLHeight - 0.5) & "px; LEFT: " & CLng((lngWarpPoint + lngWarpPoint) * lngx / giVMLWidth - 0.5) & "px"" strokecolor=""" & gsVMLAxisXColor & """></v:rect>" & vbCrLf))

            ' Each label box sits in the 50px left margin, one step tall, with its top a quarter
            ' step above its grid line; the text is right-aligned toward the axis.
            HttpContext.Current.Response.Write(FormatForOutput("<v:rect filled=""False"" stroked=""False"" align=center style=""position:absolute;left:" & CLng(0) & ";top:" & CLng((giVMLHeight - lngLabelXHeight - lngWarpPoint - (i + 0.25) * (giVMLHeight - lngWarpPoint - lngWarpPoint - lngLabelXHeight - lngWarpPoint) / glVMLXLabelCount) * 40000 / giVMLHeight - 0.5) & ";width:" & CLng((lngWarpPoint + lngWarpPoint) * 40000 / giVMLHeight - 0.5) & "px;height:" & CLng((giVMLHeight - lngWarpPoint - lngWarpPoint - lngLabelXHeight - lngWarpPoint) / glVMLXLabelCount * 40000 / giVMLHeight - 0.5) & "px;"">" & vbCrLf))
            HttpContext.Current.Response.Write(FormatForOutput("    <v:textbox style=""FONT-SIZE: " & giVMLTextFontSize & "px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: right;"" inset=""1,1,1,1"">" & Round(i * X + gfVMLStart, giVMLAxisXLabelNumberFormat) & "&nbsp;</v:textbox>" & vbCrLf))
            HttpContext.Current.Response.Write(FormatForOutput("</v:rect>" & vbCrLf))
            ' Overwritten on every pass, so after the loop it holds the value one step above the
            ' last label, e.g. 125 for labels 0 to 100 with X = 25.
            dtmLabelXEnd = Round((i + 1) * X + gfVMLStart, giVMLAxisXLabelNumberFormat)
        Next
        HttpContext.Current.Response.Write(FormatForOutput("<!--Data-->"))
        'write data
        Dim lngEstimate1 As Long, lngEstimate2 As Long, lngEstimateTipX1 As Long, lngEstimateTipY1 As Long
        ' The shaded estimate band is written before the bars, which therefore paint over it; it
        ' is drawn only when the band flag is on, estimates exist and the threshold is positive.
        If gbVMLShowEstimateThreshold AndAlso Not garrVMLEstimateData Is Nothing AndAlso IsArray(garrVMLEstimateData) AndAlso gdblVMLEstimateThreshold > 0 Then
            Dim arrEstimatePointLeft(), arrEstimatePointRight()
            ' Each edge gets two points per estimate: the left and right sides of that column's
            ' bar.
            ReDim arrEstimatePointLeft(2 * (UBound(garrVMLEstimateData) + 1) - 1)
            ReDim arrEstimatePointRight(2 * (UBound(garrVMLEstimateData) + 1) - 1)
            k = 0
            For i = 0 To garrVMLEstimateData.Length - 1
                lngEstimate1 = CLng((lngWarpPoint + lngWarpPoint + 18 + 60 * i) * lngx / giVMLWidth - 0.5)
                ' The upper edge is the estimate raised by the threshold and scaled against
                ' dtmLabelXEnd; e.g. estimate 50 with threshold 0.2 plots at 60.
                lngEstimate2 = CLng((giVMLHeight - lngLabelXHeight - lngWarpPoint - (garrVMLEstimateData(i) * (1 + gdblVMLEstimateThreshold) - gfVMLStart) / (dtmLabelXEnd - gfVMLStart) * (giVMLHeight - lngWarpPoint - lngWarpPoint - lngLabelXHeight - lngWarpPoint)) * 40000 / giVMLHeight - 0.5)
                arrEstimatePointLeft(k) = lngEstimate1 & "," & lngEstimate2
                lngEstimateTipX1 = CLng((lngWarpPoint + lngWarpPoint + 18 + 24 + 60 * i) * lngx / giVMLWidth - 0.5)
                lngEstimateTipY1 = lngEstimate2
                arrEstimatePointLeft(k + 1) = lngEstimateTipX1 & "," & lngEstimateTipY1
                lngEstimate1 = CLng((lngWarpPoint + lngWarpPoint + 18 + 60 * i) * lngx / giVMLWidth - 0.5)
                ' The lower edge is the estimate lowered by the threshold, clamped to the baseline
                ' when it would fall at or below the start value, so the band never dips under the
                ' axis.
                If garrVMLEstimateData(i) * (1 - gdblVMLEstimateThreshold) - gfVMLStart <= 0 Then
                    lngEstimate2 = CLng((giVMLHeight - lngLabelXHeight - lngWarpPoint - 0 / (dtmLabelXEnd - gfVMLStart) * (giVMLHeight - lngWarpPoint - lngWarpPoint - lngLabelXHeight - lngWarpPoint)) * 40000 / giVMLHeight - 0.5)
                Else
                    lngEstimate2 = CLng((giVMLHeight - lngLabelXHeight - lngWarpPoint - (garrVMLEstimateData(i) * (1 - gdblVMLEstimateThreshold) - gfVMLStart) / (dtmLabelXEnd - gfVMLStart) * (giVMLHeight - lngWarpPoint - lngWarpPoint - lngLabelXHeight - lngWarpPoint)) * 40000 / giVMLHeight - 0.5)
                End If
                arrEstimatePointRight(k) = lngEstimate1 & "," & lngEstimate2
                lngEstimateTipX1 = CLng((lngWarpPoint + lngWarpPoint + 18 + 24 + 60 * i) * lngx / giVMLWidth - 0.5)
                lngEstimateTipY1 = lngEstimate2
                arrEstimatePointRight(k + 1) = lngEstimateTipX1 & "," & lngEstimateTipY1
                k = k + 2
            Next
            Dim strEstimate1
            strEstimate1 = "<v:PolyLine filled=""true"" fillcolor=""" & gsVMLEstimateThresholdColor & """ Points="""
            ' Writes the upper points left to right, then the lower points right to left, then the
            ' first point again, giving one closed outline; three estimates give 6 + 6 + 1 = 13
            ' points. The outline is filled in the threshold colour at 50% opacity.
            For i = 0 To arrEstimatePointLeft.Length - 1
                strEstimate1 = strEstimate1 & arrEstimatePointLeft(i) & " "
            Next
            For i = arrEstimatePointRight.Length - 1 To 0 Step -1
                strEstimate1 = strEstimate1 & arrEstimatePointRight(i) & " "
            Next
            strEstimate1 = strEstimate1 & arrEstimatePointLeft(0)
            strEstimate1 = Trim(strEstimate1) & """ style=""position:absolute;filter:progid:DXImageTransform.Microsoft.Alpha(opacity=50);""/>" & vbCrLf
            HttpContext.Current.Response.Write(FormatForOutput(strEstimate1))
            strEstimate1 = ""
        End If
        Dim lngX1 As Long, lngY1 As Long, lngX2 As Long, lngY2 As Long
        ' Draws the finish-date markers per column, only when the flag is on. Each vertical runs
        ' from the baseline up to 62.5px from the top, at the column centre (50 + 60i + 30).
        For i = 0 To DimX - 1
            If gbVMLShowFinishdateThreshold Then
                lngY1 = CLng((giVMLHeight - lngLabelXHeight - lngWarpPoint) * 40000 / giVMLHeight - 0.5)
                lngY2 = CLng((lngWarpPoint + lngWarpPoint + lngWarpPoint - lngWarpPoint / 2) * 40000 / giVMLHeight - 0.5)
                lngX1 = CLng((lngWarpPoint + lngWarpPoint - 30 + 60 * (i + 1)) * lngx / giVMLWidth - 0.5)
                lngX2 = lngX1
                ' Dashed lines mark the threshold start and finish dates when one of them equals
                ' this column's date; an empty string skips the comparison.
                If gsVMLThresholdStartDate <> "" AndAlso CDate(gsVMLThresholdStartDate) = CDate(garrVMLLabelDate(i)) Then
                    HttpContext.Current.Response.Write(FormatForOutput("<v:line title=""" & utils.FmtTime100(gsVMLThresholdStartDate) & """ style=""position:absolute;"" strokecolor=""" & gsVMLAxisXColor & """ from=""" & lngX1 & "," & lngY1 & """ to=""" & lngX2 & "," & lngY2 & """ >" & vbCrLf))
                    HttpContext.Current.Response.Write(FormatForOutput("<v:stroke dashstyle=""LongDash""/>" & vbCrLf))
                    HttpContext.Current.Response.Write(FormatForOutput("</v:line>" & vbCrLf))
                End If
                If gsVMLThresholdFinishDate <> "" AndAlso CDate(gsVMLThresholdFinishDate) = CDate(garrVMLLabelDate(i)) Then
                    HttpContext.Current.Response.Write(FormatForOutput("<v:line title=""" & utils.FmtTime100(gsVMLThresholdFinishDate) & """ style=""position:absolute;"" strokecolor=""" & gsVMLAxisXColor & """ from=""" & lngX1 & "," & lngY1 & """ to=""" & lngX2 & "," & lngY2 & """ >" & vbCrLf))
                    HttpContext.Current.Response.Write(FormatForOutput("<v:stroke dashstyle=""LongDash""/>" & vbCrLf))
                    HttpContext.Current.Response.Write(FormatForOutput("</v:line>" & vbCrLf))
                End If
                ' The finish date gets a solid line with its formatted date above it.
                ' gsVMLFinishdate is compared without an empty check, so it must hold a date that
                ' CDate can parse, or the conversion throws.
                If CDate(gsVMLFinishdate) = CDate(garrVMLLabelDate(i)) Then
                    HttpContext.Current.Response.Write(FormatForOutput("<v:line style=""position:absolute;"" strokecolor=""" & gsVMLAxisXColor & """ from=""" & lngX1 & "," & lngY1 & """ to=""" & lngX2 & "," & lngY2 & """ >" & vbCrLf))
                    HttpContext.Current.Response.Write(FormatForOutput("</v:line>" & vbCrLf))
                    HttpContext.Current.Response.Write(FormatForOutput("<v:rect filled=""False"" stroked=""False"" align=center style=""position:absolute;left:" & CLng(lngX1 - 30 * lngx / giVMLWidth - 0.5) & ";top:" & CLng(lngY2 - lngWarpPoint / 2 * 40000 / giVMLHeight - 0.5) & ";width:" & CLng(60 * lngx / giVMLWidth - 0.5) & "px;height:" & CLng((lngLabelXHeight + lngWarpPoint) * 40000 / giVMLHeight - 0.5) & "px;"">" & vbCrLf))
                    HttpContext.Current.Response.Write(FormatForOutput("    <v:textbox style=""FONT-SIZE: " & giVMLTextFontSize & "px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: center;"" inset=""1,1,1,1"">" & utils.FmtTime100(gsVMLFinishdate) & "</v:textbox>" & vbCrLf))
                    HttpContext.Current.Response.Write(FormatForOutput("</v:rect>" & vbCrLf))
                End If
                ' WriteFinishDateLine is passed the gaps between bars. The first gap spans the
                ' 18px from the plot's left edge to the first bar and is paired with the pre-span
                ' date and the first label date.
                If i = 0 Then
                    dtmFinishDate = dtmPreFinishDate
                    dtmLabelDate = garrVMLLabelDate(0)
                    lngLabelWidth = lngWarpPoint + lngWarpPoint
                    Call WriteFinishDateLine(lngx, lngWarpPoint, lngLabelXHeight, lngY1, lngY2, dtmFinishDate, dtmLabelDate, lngLabelWidth, 18)
                End If
                ' The last gap starts at the last bar's right edge (column start + 18 + 24 = 42)
                ' and runs 18px to the column's end, paired with the last label date and the
                ' post-span date. With a single column, both this call and the first one happen
                ' for i = 0.
                If i = DimX - 1 Then
                    dtmFinishDate = garrVMLLabelDate(i)
                    dtmLabelDate = dtmPostFinishDate
                    lngLabelWidth = lngWarpPoint + lngWarpPoint + 60 * i + 42
                    Call WriteFinishDateLine(lngx, lngWarpPoint, lngLabelXHeight, lngY1, lngY2, dtmFinishDate, dtmLabelDate, lngLabelWidth, 18)
                End If
                ' Between columns, the gap runs 36px (60 - 24) from the previous bar's right edge
                ' to this bar's left edge and is paired with the two neighbouring label dates.
                If i > 0 Then
                    dtmFinishDate = garrVMLLabelDate(i - 1)
                    dtmLabelDate = garrVMLLabelDate(i)
                    lngLabelWidth = lngWarpPoint + lngWarpPoint + 60 * (i - 1) + 42
                    Call WriteFinishDateLine(lngx, lngWarpPoint, lngLabelXHeight, lngY1, lngY2, dtmFinishDate, dtmLabelDate, lngLabelWidth, 36)
                End If
            End If
        Next

        ' Draws the stacks. Here i steps through the first index of each column, 0-based, and
        ' dblSumStack is the running total of the segments so far. Each segment is 24px wide,
        ' starts 18px into its column, is as tall as its own value and has its top at the running
        ' total, so it sits on the segment below; e.g. a column of 2, 3, 4 gives segment tops at
        ' 2, 5 and 9.
        For i = 0 To DimY - 1 Step delt
            dblSumStack = 0
            For k = 0 To delt - 1
                dblSumStack = dblSumStack + garrVMLData(i + k)
                ' Segment colour is garrVMLGroupColor(k), the same index the legend uses for bar
                ' label k, so that array needs delt entries. The tooltip is the matching encoded
                ' tip when the tips array reaches this index, and otherwise the value rounded to
                ' the label decimals.
                If IsArray(garrVMLDataTips) AndAlso UBound(garrVMLDataTips) >= i + k Then
                    HttpContext.Current.Response.Write(FormatForOutput("<v:rect style=""WIDTH: " & CLng(24 * lngx / giVMLWidth - 0.5) & "px; HEIGHT: " & CLng((garrVMLData(i + k) - gfVMLStart) / (dtmLabelXEnd - gfVMLStart) * (giVMLHeight - lngWarpPoint - lngWarpPoint - lngLabelXHeight - lngWarpPoint) * 40000 / giVMLHeight - 0.5) & "px; TOP: " & CLng((giVMLHeight - lngLabelXHeight - lngWarpPoint - (dblSumStack - gfVMLStart) / (dtmLabelXEnd - gfVMLStart) * (giVMLHeight - lngWarpPoint - lngWarpPoint - lngLabelXHeight - lngWarpPoint)) * 40000 / giVMLHeight - 0.5) & "px; LEFT: " & CLng((lngWarpPoint + lngWarpPoint + 18 + 60 * ((i + k) \ delt)) * lngx / giVMLWidth - 0.5) & "px"" fillcolor=""" & garrVMLGroupColor(k) & """ strokeweight=""1"" strokecolor=""#000000"" title=""" & HttpUtility.HtmlEncode(garrVMLDataTips(i + k) & "") & """></v:rect>" & vbCrLf))
                Else
                    HttpContext.Current.Response.Write(FormatForOutput("<v:rect style=""WIDTH: " & CLng(24 * lngx / giVMLWidth - 0.5) & "px; HEIGHT: " & CLng((garrVMLData(i + k) - gfVMLStart) / (dtmLabelXEnd - gfVMLStart) * (giVMLHeight - lngWarpPoint - lngWarpPoint - lngLabelXHeight - lngWarpPoint) * 40000 / giVMLHeight - 0.5) & "px; TOP: " & CLng((giVMLHeight - lngLabelXHeight - lngWarpPoint - (dblSumStack - gfVMLStart) / (dtmLabelXEnd - gfVMLStart) * (giVMLHeight - lngWarpPoint - lngWarpPoint - lngLabelXHeight - lngWarpPoint)) * 40000 / giVMLHeight - 0.5) & "px; LEFT: " & CLng((lngWarpPoint + lngWarpPoint + 18 + 60 * ((i + k) \ delt)) * lngx / giVMLWidth - 0.5) & "px"" fillcolor=""" & garrVMLGroupColor(k) & """ strokeweight=""1"" strokecolor=""#000000"" title=""" & Round(garrVMLData(i + k), giVMLAxisXLabelNumberFormat) & """></v:rect>" & vbCrLf))
                End If
            Next
        Next

        ' The y axis runs from the baseline up to 46px from the top (two margins minus 4) and ends
        ' in an arrow head.
        HttpContext.Current.Response.Write(FormatForOutput("<v:line style=""position:absolute"" strokecolor=""" & gsVMLAxisYColor & """ from=""" & CLng((lngWarpPoint + lngWarpPoint) * lngx / giVMLWidth - 0.5) & "," & CLng((giVMLHeight - lngLabelXHeight - lngWarpPoint) * 40000 / giVMLHeight - 0.5) & """ to=""" & CLng((lngWarpPoint + lngWarpPoint) * lngx / giVMLWidth - 0.5) & "," & CLng((lngWarpPoint + lngWarpPoint - 4) * 40000 / giVMLHeight - 0.5) & """ >" & vbCrLf))
        HttpContext.Current.Response.Write(FormatForOutput("<v:stroke EndArrow=""Classic""/>" & vbCrLf))
        HttpContext.Current.Response.Write(FormatForOutput("</v:line>" & vbCrLf))
        'x coordinate text
        HttpContext.Current.Response.Write(FormatForOutput("<v:rect filled=""False"" stroked=""False"" align=center style=""position:absolute;left:" & CLng((giVMLWidth - lngValueXWidth + 30) * lngx / giVMLWidth - 0.5) & ";top:" & CLng((giVMLHeight - lngLabelXHeight - lngWarpPoint - 5) * 40000 / giVMLHeight - 0.5) & ";width:" & CLng((lngValueXWidth - 4) * lngx / giVMLWidth - 0.5) & "px;height:" & CLng(lngWarpPoint * 40000 / giVMLHeight - 0.5) & "px;"">" & vbCrLf))
        ' The x caption box starts 30px past the plot's right edge, with its top 5px above the
        ' axis line.
        HttpContext.Current.Response.Write(FormatForOutput("    <v:textbox style=""FONT-SIZE: " & giVMLXYLabelFontSize & "px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: left;"" inset=""1,1,1,1"">" & gsVMLXcoordinateText & "</v:textbox>" & vbCrLf))
        HttpContext.Current.Response.Write(FormatForOutput("</v:rect>" & vbCrLf))
        'y coordinate text
        HttpContext.Current.Response.Write(FormatForOutput("<v:rect filled=""False"" stroked=""False"" align=center style=""position:absolute;left:" & CLng(1.5 * lngWarpPoint * lngx / giVMLWidth - 0.5) & ";top:" & CLng((lngWarpPoint + lngWarpPoint - 20) * 40000 / giVMLHeight - 0.5) & ";width:" & CLng((giVMLWidth - lngValueXWidth) * lngx / giVMLWidth - 0.5) & "px;height:" & CLng(lngWarpPoint * 40000 / giVMLHeight - 0.5) & "px;"">" & vbCrLf))
        ' The y caption starts one and a half margins from the left, 30px from the top, beside the
        ' y-axis arrow.
        HttpContext.Current.Response.Write(FormatForOutput("    <v:textbox style=""FONT-SIZE: " & giVMLXYLabelFontSize & "px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: left;"" inset=""1,1,1,1"">" & gsVMLYcoordinateText & "</v:textbox>" & vbCrLf))
        HttpContext.Current.Response.Write(FormatForOutput("</v:rect>" & vbCrLf))
        'legend in right
        If gbVMLShowLegend Then
            ' dblSumStack is reused here as the number of line series present, 0 to 3. The legend
            ' frame gets one row per bar label, one per line series and half a row of padding, so
            ' 3 bar labels and 2 series give 5.5 margins.
            dblSumStack = 0
            If Not garrVMLEstimateData Is Nothing AndAlso IsArray(garrVMLEstimateData) Then
                dblSumStack = dblSumStack + 1
            End If
            If Not garrVMLUsedWorktimeData Is Nothing AndAlso IsArray(garrVMLUsedWorktimeData) Then
                dblSumStack = dblSumStack + 1
            End If
            If Not garrVMLFinishedWorktimeData Is Nothing AndAlso IsArray(garrVMLFinishedWorktimeData) Then
                dblSumStack = dblSumStack + 1
            End If
            HttpContext.Current.Response.Write(FormatForOutput("<v:rect filled=false stroked=""true"" align=center style=""position:absolute;left:" & CLng((giVMLWidth - lngValueXWidth + 10) * lngx / giVMLWidth - 0.5) & ";top:" & CLng((lngWarpPoint + 0.5 * lngWarpPoint) * 40000 / giVMLHeight - 0.5) & ";width:" & CLng((lngValueXWidth - 10 - 10) * lngx / giVMLWidth - 0.5) & "px;height:" & CLng((lngWarpPoint * garrVMLBarLabel.Length + (dblSumStack + 0.5) * lngWarpPoint) * 40000 / giVMLHeight - 0.5) & "px;""></v:rect>" & vbCrLf))
            ' Legend rows run from the last bar label down to the first, so bar label i lands on
            ' row Length - 1 - i and the top row matches the top segment of each stack. Each row
            ' is a half-margin colour swatch with a label box beside it.
            For i = garrVMLBarLabel.Length - 1 To 0 Step -1
                HttpContext.Current.Response.Write(FormatForOutput("<v:rect filled=""true"" stroked=""true"" align=center fillcolor=""" & garrVMLGroupColor(i) & """ style=""position:absolute;left:" & CLng((giVMLWidth - lngValueXWidth + 20) * lngx / giVMLWidth - 0.5) & ";top:" & CLng((lngWarpPoint + lngWarpPoint + (garrVMLBarLabel.Length - 1 - i) * lngWarpPoint) * 40000 / giVMLHeight - 0.5) & ";width:" & CLng(lngWarpPoint / 2 * lngx / giVMLWidth - 0.5) & "px;height:" & CLng(lngWarpPoint / 2 * 40000 / giVMLHeight - 0.5) & "px;""></v:rect>" & vbCrLf))
                HttpContext.Current.Response.Write(FormatForOutput("<v:rect filled=""false"" stroked=""False"" align=center style=""position:absolute;left:" & CLng((giVMLWidth - lngValueXWidth + 20 + lngWarpPoint) * lngx / giVMLWidth - 0.5) & ";top:" & CLng((lngWarpPoint + lngWarpPoint + (garrVMLBarLabel.Length - 1 - i) * lngWarpPoint) * 40000 / giVMLHeight - 0.5) & ";width:" & CLng((lngValueXWidth - 20 - 20) * lngx / giVMLWidth - 0.5) & "px;height:" & CLng(lngWarpPoint * 40000 / giVMLHeight - 0.5) & "px;"">" & vbCrLf))
                HttpContext.Current.Response.Write(FormatForOutput("    <v:textbox style=""FONT-SIZE: " & giVMLXYLabelFontSize & "px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: left;"" inset=""1,1,1,1"">" & HttpUtility.HtmlEncode(garrVMLBarLabel(i) & "") & "</v:textbox>" & vbCrLf))
                HttpContext.Current.Response.Write(FormatForOutput("</v:rect>" & vbCrLf))
            Next
        End If

        ' Reset and reused as the count of line-series legend rows already drawn; this places each
        ' series' entry below the bar labels, in the order estimate, used, finished.
        dblSumStack = 0
        'write estimate
        If Not garrVMLEstimateData Is Nothing AndAlso IsArray(garrVMLEstimateData) Then
            ' Each estimate is a 2px horizontal stroke across its column's bar at the scaled value
            ' height. Its tooltip is the encoded tip when one exists for the index, and otherwise
            ' the raw value.
            For i = 0 To garrVMLEstimateData.Length - 1
                lngEstimate1 = CLng((lngWarpPoint + lngWarpPoint + 18 + 60 * i) * lngx / giVMLWidth - 0.5)
                lngEstimate2 = CLng((giVMLHeight - lngLabelXHeight - lngWarpPoint - (garrVMLEstimateData(i) - gfVMLStart) / (dtmLabelXEnd - gfVMLStart) * (giVMLHeight - lngWarpPoint - lngWarpPoint - lngLabelXHeight - lngWarpPoint)) * 40000 / giVMLHeight - 0.5)
                lngEstimateTipX1 = CLng((lngWarpPoint + lngWarpPoint + 18 + 24 + 60 * i) * lngx / giVMLWidth - 0.5)
                lngEstimateTipY1 = lngEstimate2
                If IsArray(garrVMLEstimateDataTips) AndAlso UBound(garrVMLEstimateDataTips) >= i Then
                    HttpContext.Current.Response.Write(FormatForOutput("<v:line stroked=true strokeweight=2 style=""position:absolute"" title=""" & HttpUtility.HtmlEncode(garrVMLEstimateDataTips(i) & "") & """ strokecolor=""" & gsVMLEstimateColor & """ from=""" & lngEstimate1 & "," & lngEstimate2 & """ to=""" & lngEstimateTipX1 & "," & lngEstimateTipY1 & """></v:line>" & vbCrLf))
                Else
                    HttpContext.Current.Response.Write(FormatForOutput("<v:line stroked=true strokeweight=2 style=""position:absolute"" title=""" & garrVMLEstimateData(i) & """ strokecolor=""" & gsVMLEstimateColor & """ from=""" & lngEstimate1 & "," & lngEstimate2 & """ to=""" & lngEstimateTipX1 & "," & lngEstimateTipY1 & """></v:line>" & vbCrLf))
                End If
                ' Except after the last column, a connecting stroke joins this bar's right edge at
                ' this value to the next bar's left edge at the next value, so the series forms
                ' one stepped line.
                If i <> garrVMLEstimateData.Length - 1 Then
                    lngEstimate1 = lngEstimateTipX1
                    lngEstimate2 = lngEstimateTipY1
                    lngEstimateTipX1 = CLng((lngWarpPoint + lngWarpPoint + 18 + 60 * (i + 1)) * lngx / giVMLWidth - 0.5)
                    lngEstimateTipY1 = CLng((giVMLHeight - lngLabelXHeight - lngWarpPoint - (garrVMLEstimateData(i + 1) - gfVMLStart) / (dtmLabelXEnd - gfVMLStart) * (giVMLHeight - lngWarpPoint - lngWarpPoint - lngLabelXHeight - lngWarpPoint)) * 40000 / giVMLHeight - 0.5)
                    HttpContext.Current.Response.Write(FormatForOutput("<v:line stroked=true strokeweight=2 style=""position:absolute"" strokecolor=""" & gsVMLEstimateColor & """ from=""" & lngEstimate1 & "," & lngEstimate2 & """ to=""" & lngEstimateTipX1 & "," & lngEstimateTipY1 & """></v:line>" & vbCrLf))
                End If
            Next
            ' The estimate's legend entry goes on the row right after the bar labels: a
            ' half-margin stroke a quarter margin down the row, followed by the legend text.
            If gbVMLShowLegend Then
                lngEstimate1 = CLng((giVMLWidth - lngValueXWidth + 20) * lngx / giVMLWidth - 0.5)
                lngEstimate2 = CLng((lngWarpPoint + lngWarpPoint + 0.25 * lngWarpPoint + garrVMLBarLabel.Length * lngWarpPoint) * 40000 / giVMLHeight - 0.5)
                lngEstimateTipX1 = lngEstimate1 + CLng(lngWarpPoint / 2 * lngx / giVMLWidth - 0.5)
                lngEstimateTipY1 = lngEstimate2
                HttpContext.Current.Response.Write(FormatForOutput("<v:line stroked=true strokeweight=2 style=""position:absolute"" strokecolor=""" & gsVMLEstimateColor & """ from=""" & lngEstimate1 & "," & lngEstimate2 & """ to=""" & lngEstimateTipX1 & "," & lngEstimateTipY1 & """></v:line>" & vbCrLf))
                HttpContext.Current.Response.Write(FormatForOutput("<v:rect filled=""false"" stroked=""False"" align=center style=""position:absolute;left:" & CLng((giVMLWidth - lngValueXWidth + 20 + lngWarpPoint) * lngx / giVMLWidth - 0.5) & ";top:" & CLng((lngWarpPoint + lngWarpPoint + garrVMLBarLabel.Length * lngWarpPoint) * 40000 / giVMLHeight - 0.5) & ";width:" & CLng((lngValueXWidth - 20 - 20) * lngx / giVMLWidth - 0.5) & "px;height:" & CLng(lngWarpPoint * 40000 / giVMLHeight - 0.5) & "px;"">" & vbCrLf))
                HttpContext.Current.Response.Write(FormatForOutput("    <v:textbox style=""FONT-SIZE: " & giVMLXYLabelFontSize & "px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: left;"" inset=""1,1,1,1"">" & gsVMLEstimateLegend & "</v:textbox>" & vbCrLf))
                HttpContext.Current.Response.Write(FormatForOutput("</v:rect>" & vbCrLf))
                dblSumStack = dblSumStack + 1
            End If
        End If
        'write used worktime
        If Not garrVMLUsedWorktimeData Is Nothing AndAlso IsArray(garrVMLUsedWorktimeData) Then
            ' Used worktime is drawn exactly like the estimate line, with its own colour and tips.
            For i = 0 To garrVMLUsedWorktimeData.Length - 1
                lngEstimate1 = CLng((lngWarpPoint + lngWarpPoint + 18 + 60 * i) * lngx / giVMLWidth - 0.5)
                lngEstimate2 = CLng((giVMLHeight - lngLabelXHeight - lngWarpPoint - (garrVMLUsedWorktimeData(i) - gfVMLStart) / (dtmLabelXEnd - gfVMLStart) * (giVMLHeight - lngWarpPoint - lngWarpPoint - lngLabelXHeight - lngWarpPoint)) * 40000 / giVMLHeight - 0.5)
                lngEstimateTipX1 = CLng((lngWarpPoint + lngWarpPoint + 18 + 24 + 60 * i) * lngx / giVMLWidth - 0.5)
                lngEstimateTipY1 = lngEstimate2
                If IsArray(garrVMLUsedWorktimeDataTips) AndAlso UBound(garrVMLUsedWorktimeDataTips) >= i Then
                    HttpContext.Current.Response.Write(FormatForOutput("<v:line stroked=true strokeweight=2 style=""position:absolute"" title=""" & HttpUtility.HtmlEncode(garrVMLUsedWorktimeDataTips(i) & "") & """ strokecolor=""" & gsVMLUsedWorktimeColor & """ from=""" & lngEstimate1 & "," & lngEstimate2 & """ to=""" & lngEstimateTipX1 & "," & lngEstimateTipY1 & """></v:line>" & vbCrLf))
                Else
                    HttpContext.Current.Response.Write(FormatForOutput("<v:line stroked=true strokeweight=2 style=""position:absolute"" title=""" & garrVMLUsedWorktimeData(i) & """ strokecolor=""" & gsVMLUsedWorktimeColor & """ from=""" & lngEstimate1 & "," & lngEstimate2 & """ to=""" & lngEstimateTipX1 & "," & lngEstimateTipY1 & """></v:line>" & vbCrLf))
                End If
                If i <> garrVMLUsedWorktimeData.Length - 1 Then
                    lngEstimate1 = lngEstimateTipX1
                    lngEstimate2 = lngEstimateTipY1
                    lngEstimateTipX1 = CLng((lngWarpPoint + lngWarpPoint + 18 + 60 * (i + 1)) * lngx / giVMLWidth - 0.5)
                    lngEstimateTipY1 = CLng((giVMLHeight - lngLabelXHeight - lngWarpPoint - (garrVMLUsedWorktimeData(i + 1) - gfVMLStart) / (dtmLabelXEnd - gfVMLStart) * (giVMLHeight - lngWarpPoint - lngWarpPoint - lngLabelXHeight - lngWarpPoint)) * 40000 / giVMLHeight - 0.5)
                    HttpContext.Current.Response.Write(FormatForOutput("<v:line stroked=true strokeweight=2 style=""position:absolute"" strokecolor=""" & gsVMLUsedWorktimeColor & """ from=""" & lngEstimate1 & "," & lngEstimate2 & """ to=""" & lngEstimateTipX1 & "," & lngEstimateTipY1 & """></v:line>" & vbCrLf))
                End If
            Next
            ' This legend row is offset by the rows already taken, so without estimates it moves
            ' up into the estimate's place.
            If gbVMLShowLegend Then
                lngEstimate1 = CLng((giVMLWidth - lngValueXWidth + 20) * lngx / giVMLWidth - 0.5)
                lngEstimate2 = CLng((lngWarpPoint + lngWarpPoint + 0.25 * lngWarpPoint + (garrVMLBarLabel.Length + dblSumStack) * lngWarpPoint) * 40000 / giVMLHeight - 0.5)
                lngEstimateTipX1 = lngEstimate1 + CLng(lngWarpPoint / 2 * lngx / giVMLWidth - 0.5)
                lngEstimateTipY1 = lngEstimate2
                HttpContext.Current.Response.Write(FormatForOutput("<v:line stroked=true strokeweight=2 style=""position:absolute"" strokecolor=""" & gsVMLUsedWorktimeColor & """ from=""" & lngEstimate1 & "," & lngEstimate2 & """ to=""" & lngEstimateTipX1 & "," & lngEstimateTipY1 & """></v:line>" & vbCrLf))
                HttpContext.Current.Response.Write(FormatForOutput("<v:rect filled=""false"" stroked=""False"" align=center style=""position:absolute;left:" & CLng((giVMLWidth - lngValueXWidth + 20 + lngWarpPoint) * lngx / giVMLWidth - 0.5) & ";top:" & CLng((lngWarpPoint + lngWarpPoint + (garrVMLBarLabel.Length + dblSumStack) * lngWarpPoint) * 40000 / giVMLHeight - 0.5) & ";width:" & CLng((lngValueXWidth - 20 - 20) * lngx / giVMLWidth - 0.5) & "px;height:" & CLng(lngWarpPoint * 40000 / giVMLHeight - 0.5) & "px;"">" & vbCrLf))
                HttpContext.Current.Response.Write(FormatForOutput("    <v:textbox style=""FONT-SIZE: " & giVMLXYLabelFontSize & "px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: left;"" inset=""1,1,1,1"">" & gsVMLUsedWorktimeLegend & "</v:textbox>" & vbCrLf))
                HttpContext.Current.Response.Write(FormatForOutput("</v:rect>" & vbCrLf))
                dblSumStack = dblSumStack + 1
            End If
        End If
        'write Finished worktime
        If Not garrVMLFinishedWorktimeData Is Nothing AndAlso IsArray(garrVMLFinishedWorktimeData) Then
            ' Finished worktime follows the same pattern, with its own colour, tips and legend
            ' text.
            For i = 0 To garrVMLFinishedWorktimeData.Length - 1
                lngEstimate1 = CLng((lngWarpPoint + lngWarpPoint + 18 + 60 * i) * lngx / giVMLWidth - 0.5)
                lngEstimate2 = CLng((giVMLHeight - lngLabelXHeight - lngWarpPoint - (garrVMLFinishedWorktimeData(i) - gfVMLStart) / (dtmLabelXEnd - gfVMLStart) * (giVMLHeight - lngWarpPoint - lngWarpPoint - lngLabelXHeight - lngWarpPoint)) * 40000 / giVMLHeight - 0.5)
                lngEstimateTipX1 = CLng((lngWarpPoint + lngWarpPoint + 18 + 24 + 60 * i) * lngx / giVMLWidth - 0.5)
                lngEstimateTipY1 = lngEstimate2
                If IsArray(garrVMLFinishedWorktimeDataTips) AndAlso UBound(garrVMLFinishedWorktimeDataTips) >= i Then
                    HttpContext.Current.Response.Write(FormatForOutput("<v:line stroked=true strokeweight=2 style=""position:absolute"" title=""" & HttpUtility.HtmlEncode(garrVMLFinishedWorktimeDataTips(i) & "") & """ strokecolor=""" & gsVMLFinishedWorktimeColor & """ from=""" & lngEstimate1 & "," & lngEstimate2 & """ to=""" & lngEstimateTipX1 & "," & lngEstimateTipY1 & """></v:line>" & vbCrLf))
                Else
                    HttpContext.Current.Response.Write(FormatForOutput("<v:line stroked=true strokeweight=2 style=""position:absolute"" title=""" & garrVMLFinishedWorktimeData(i) & """ strokecolor=""" & gsVMLFinishedWorktimeColor & """ from=""" & lngEstimate1 & "," & lngEstimate2 & """ to=""" & lngEstimateTipX1 & "," & lngEstimateTipY1 & """></v:line>" & vbCrLf))
                End If
                If i <> garrVMLFinishedWorktimeData.Length - 1 Then
                    lngEstimate1 = lngEstimateTipX1
                    lngEstimate2 = lngEstimateTipY1
                    lngEstimateTipX1 = CLng((lngWarpPoint + lngWarpPoint + 18 + 60 * (i + 1)) * lngx / giVMLWidth - 0.5)
                    lngEstimateTipY1 = CLng((giVMLHeight - lngLabelXHeight - lngWarpPoint - (garrVMLFinishedWorktimeData(i + 1) - gfVMLStart) / (dtmLabelXEnd - gfVMLStart) * (giVMLHeight - lngWarpPoint - lngWarpPoint - lngLabelXHeight - lngWarpPoint)) * 40000 / giVMLHeight - 0.5)
                    HttpContext.Current.Response.Write(FormatForOutput("<v:line stroked=true strokeweight=2 style=""position:absolute"" strokecolor=""" & gsVMLFinishedWorktimeColor & """ from=""" & lngEstimate1 & "," & lngEstimate2 & """ to=""" & lngEstimateTipX1 & "," & lngEstimateTipY1 & """></v:line>" & vbCrLf))
                End If
            Next
            ' This is the last possible legend row, so the row count isn't advanced afterwards.
            If gbVMLShowLegend Then
                lngEstimate1 = CLng((giVMLWidth - lngValueXWidth + 20) * lngx / giVMLWidth - 0.5)
                lngEstimate2 = CLng((lngWarpPoint + lngWarpPoint + 0.25 * lngWarpPoint + (garrVMLBarLabel.Length + dblSumStack) * lngWarpPoint) * 40000 / giVMLHeight - 0.5)
                lngEstimateTipX1 = lngEstimate1 + CLng(lngWarpPoint / 2 * lngx / giVMLWidth - 0.5)
                lngEstimateTipY1 = lngEstimate2
                HttpContext.Current.Response.Write(FormatForOutput("<v:line stroked=true strokeweight=2 style=""position:absolute"" strokecolor=""" & gsVMLFinishedWorktimeColor & """ from=""" & lngEstimate1 & "," & lngEstimate2 & """ to=""" & lngEstimateTipX1 & "," & lngEstimateTipY1 & """></v:line>" & vbCrLf))
                HttpContext.Current.Response.Write(FormatForOutput("<v:rect filled=""false"" stroked=""False"" align=center style=""position:absolute;left:" & CLng((giVMLWidth - lngValueXWidth + 20 + lngWarpPoint) * lngx / giVMLWidth - 0.5) & ";top:" & CLng((lngWarpPoint + lngWarpPoint + (garrVMLBarLabel.Length + dblSumStack) * lngWarpPoint) * 40000 / giVMLHeight - 0.5) & ";width:" & CLng((lngValueXWidth - 20 - 20) * lngx / giVMLWidth - 0.5) & "px;height:" & CLng(lngWarpPoint * 40000 / giVMLHeight - 0.5) & "px;"">" & vbCrLf))
                HttpContext.Current.Response.Write(FormatForOutput("    <v:textbox style=""FONT-SIZE: " & giVMLXYLabelFontSize & "px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: left;"" inset=""1,1,1,1"">" & gsVMLFinishedWorktimeLegend & "</v:textbox>" & vbCrLf))
                HttpContext.Current.Response.Write(FormatForOutput("</v:rect>" & vbCrLf))
            End If
        End If

        ' Closes the group that holds every element written above.
        HttpContext.Current.Response.Write(FormatForOutput("</v:group>" & vbCrLf))
    End Function

End Class
