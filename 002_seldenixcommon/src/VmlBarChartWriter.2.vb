' Renders a horizontal bar chart as VML markup and writes it straight into the current HTTP
' response. All input comes from shared gVML/garrVML settings and arrays, which must be filled
' before the call. The input is checked and optionally reversed in place, then turned into a
' scale: an axis maximum with 20% headroom, a tick step, and a vertical shift that places the plot
' inside a coordinate space 40000 units wide. Each data value becomes a bar in its label's row,
' with its fill chosen by weekend, overload, too-low or group-color rules; axes, titles and a
' stacked legend follow, and the group is closed last. The call can leave lVMLAdjustTop,
' giVMLHeight, giVMLAxisYTickspacing, giVMLAxisXLabelNumberFormat and the reversed arrays changed
' afterwards.
Imports System.Web
Partial Public Class VmlBarChartWriter

    ''' <summary>
    ''' Every position below is in chart units, not pixels. X runs from 0 to 40000 and Y runs from 0
    ''' to chartHeight, and the v:group maps both onto giVMLWidth by giVMLHeight pixels. The plot
    ''' body starts at x=4300, with 30200 units spanning gfVMLStart to maxValue, and at
    ''' y=5000+lVMLAdjustTop, with 16591 units of height.
    ''' </summary>
    Private Function VMLDrawBarChart()
        Dim isWeekEnd As Object
        Dim maxValue As Object
        Dim dataMax As Object
        Dim stepValue As Object
        Dim scaledRange As Object
        Dim idx As Long
        Dim barIdx As Long
        Dim barHeight As Object
        Dim dataCount As Object
        Dim labelCount As Object
        Dim chartHeight As Object
        Dim rowHeight As Object
        Dim legendHeight As Object
        Dim overloadWidth As Object
        Dim barOffset As Object
        Dim groupSize As Object
        Dim textTop As Object
        Dim barTop As Object
        Dim tickLength As Object
        Dim barTextStyle As Object

        ' When bar text is shown, barTextStyle stays unset and adds nothing when it is
        ' concatenated into the textbox style later.
        If Not gbVMLShowBarText Then barTextStyle = "display:none;"

        Dim textStyle As Object
        Dim swapTemp As Object

        ' Each validation failure writes a red no-result message and returns before any VML is
        ' emitted, so the page gets either the message or a chart, never half a chart from these
        ' checks.
        If Not IsArray(garrVMLBarLabel) Or Not IsArray(garrVMLData) Or Not IsArray(garrVMLLabel) Then
            HttpContext.Current.Response.Write("<br><br><font color=red>" & utils.getRes("pub_res", "ptMsgNoResult") & "</font>")
            Exit Function
        End If

        If gbVMLAlertWeekEnd And Not IsArray(garrVMLWeekEnd) Then
            HttpContext.Current.Response.Write("<br><br><font color=red>" & utils.getRes("pub_res", "ptMsgNoResult") & "</font>")
            Exit Function
        End If

        If gbVMLDiffGroupColor And (Not IsArray(garrVMLGroupColor) Or Not IsArray(garrVMLGroupLegendText)) Then
            HttpContext.Current.Response.Write("<br><br><font color=red>" & utils.getRes("pub_res", "ptMsgNoResult") & "</font>")
            Exit Function
        End If

        ' groupSize is the number of bars per label row. For example, 12 values over 4 labels
        ' gives 3. CLng rounds, so 10 values over 4 labels gives 2, and the bar loops guard
        ' against running past dataCount.
        labelCount = UBound(garrVMLLabel) + 1
        dataCount = UBound(garrVMLData) + 1
        groupSize = CLng(dataCount / labelCount)

        ' The reversal swaps the shared arrays in place, so they stay reversed after the call, and
        ' a second call with the flag still set flips them back.
        If gbVMLYReverse Then
            For idx = 0 To labelCount \ 2 - 1
                swapTemp = garrVMLLabel(idx)
                garrVMLLabel(idx) = garrVMLLabel(labelCount - idx - 1)
                garrVMLLabel(labelCount - idx - 1) = swapTemp
            Next
            For idx = 0 To dataCount \ 2 - 1
                swapTemp = garrVMLData(idx)
                garrVMLData(idx) = garrVMLData(dataCount - idx - 1)
                garrVMLData(dataCount - idx - 1) = swapTemp
                ' Weekend flags are swapped in the same loop as the data, so flag i keeps
                ' describing value i after the reversal.
                If gbVMLAlertWeekEnd Then
                    swapTemp = garrVMLWeekEnd(idx)
                    garrVMLWeekEnd(idx) = garrVMLWeekEnd(dataCount - idx - 1)
                    garrVMLWeekEnd(dataCount - idx - 1) = swapTemp
                End If
            Next
            ' Only the first groupSize bar labels are reversed, because those are the only entries
            ' the bar loops read, indexed by position within a group.
            If UBound(garrVMLBarLabel) + 1 >= groupSize Then
                For idx = 0 To groupSize \ 2 - 1
                    swapTemp = garrVMLBarLabel(idx)
                    garrVMLBarLabel(idx) = garrVMLBarLabel(groupSize - idx - 1)
                    garrVMLBarLabel(groupSize - idx - 1) = swapTemp
                Next
            End If
        End If

        If gbVMLAdjustHeight Then
            ' The height grows by 25 px per label plus value. For example, 4 labels and 12 values
            ' give CLng(399.5) = 400, and anything under 300 is raised to 300.
            giVMLHeight = CLng((labelCount + dataCount) * 800 / 32 - 0.5)
            If giVMLHeight < 300 Then giVMLHeight = 300
        End If

        ' The shift is first moved by 5000 - 36000/n, where n = labelCount + dataCount. The two
        ' loops then step it so that the Y-title top (5000 + lVMLAdjustTop - 36000/n) ends at or
        ' just below 21600/n. It moves up in 21600/n steps until it reaches that threshold, then
        ' down in 7200/n steps until it is no higher. For example, with n=16 and a start of 0, the
        ' shift becomes 2750, ten down-steps of 450 take it to -1750, and the title top lands at
        ' 1000.
        lVMLAdjustTop = CLng(5000 + lVMLAdjustTop - 36000 / (labelCount + dataCount) - 0.5)

        Do Until CLng(5000 + lVMLAdjustTop - 36000 / (labelCount + dataCount) - 0.5) >= CLng(21600 / (labelCount + dataCount) + 0.5)
            lVMLAdjustTop = lVMLAdjustTop + CLng(21600 / (labelCount + dataCount) + 0.5)
        Loop

        Do Until CLng(5000 + lVMLAdjustTop - 36000 / (labelCount + dataCount) - 0.5) <= CLng(21600 / (labelCount + dataCount) + 0.5)
            lVMLAdjustTop = lVMLAdjustTop - CLng(7200 / (labelCount + dataCount) + 0.5)
        Loop

        ' rowHeight is one label's share of the 16591-unit plot height. For example, 4 labels give
        ' CLng(4147.25) = 4147.
        rowHeight = CLng(16591 / labelCount - 0.5)
        ' X-axis ticks are vertical, so their length is the 300-unit Y tick scaled by width/height
        ' and by 245/400. For example, 600x400 px gives CLng(275.1) = 275.
        tickLength = CLng(300 * giVMLWidth * 245 / 400 / giVMLHeight - 0.5)

        maxValue = garrVMLData(0)
        For idx = 1 To dataCount - 1
            If garrVMLData(idx) > maxValue Then
                maxValue = garrVMLData(idx)
            End If
        Next

        ' If no value exceeds the axis start, the range would be zero or negative, so the overload
        ' limit, or 8, or the start plus 8 when the start is 8 or more, is used as the maximum
        ' instead.
        If maxValue <= gfVMLStart Then
            If gfVMLOverLoad > gfVMLStart Then
                maxValue = gfVMLOverLoad
            ElseIf gfVMLStart < 8 Then
                maxValue = 8
            Else
                maxValue = gfVMLStart + 8
            End If
        End If

        dataMax = maxValue

        ' The axis label precision widens to at least the number of decimals in the largest value,
        ' so tick labels and titles never show fewer digits than the data.
        If GetDecimal(CDbl(maxValue)) > CLng(giVMLAxisXLabelNumberFormat) Then
            giVMLAxisXLabelNumberFormat = GetDecimal(CDbl(maxValue))
        End If
        ' The maximum gets 20% headroom, so the longest bar stops at about five sixths of the
        ' axis. The splittoolarge message later divides by 1.2 to get the data maximum back.
        maxValue = Math.Round(maxValue * 1.2, giVMLAxisXLabelNumberFormat)

        ' The large-range branch counts how often the range can be divided by the tick count while
        ' staying above 1, and uses that count to pick a rounding bias before the integer step.
        ' For example, a data maximum of 50 gives 60, start 0 and 10 ticks, which gives idx 1 and
        ' CLng(60.5/10) = 6.
        If (maxValue - gfVMLStart) / glVMLXLabelCount > 1 Then
            scaledRange = maxValue - gfVMLStart
            idx = 0
            Do While scaledRange / glVMLXLabelCount > 1
                scaledRange = scaledRange / glVMLXLabelCount
                idx = idx + 1
            Loop
            stepValue = CLng((maxValue - gfVMLStart + 0.5 * 10 ^ (idx - 1)) / glVMLXLabelCount)
        Else
            ' The small-range branch multiplies the range up by the tick count until it reaches 1
            ' or more, then divides back and rounds to the label decimals. For example, a range of
            ' 6 with 10 ticks becomes 60 with idx 2, and Round(65/10/10, 0) = 1.
            scaledRange = maxValue - gfVMLStart
            idx = 1
            Do While scaledRange / glVMLXLabelCount < 1
                scaledRange = scaledRange * glVMLXLabelCount
                idx = idx + 1
            Loop
            stepValue = Math.Round(CDbl((scaledRange + 5) / glVMLXLabelCount ^ (idx - 1)) / glVMLXLabelCount, giVMLAxisXLabelNumberFormat)
        End If

        ' Rounding to the label decimals can turn a tiny range into a step of 0. The step is used
        ' as a divisor below, so the function reports that the data is too low and stops.
        If Math.Abs(stepValue) < 0.000001 Then
            HttpContext.Current.Response.Write("<font color=red>" & utils.SFormat2(utils.getRes("plan_res", "alldatatoolow"), dataCount, gfVMLStart) & "</font>")
            Exit Function
        End If

        ' The total height is the plot bottom (21591) plus the shift plus 36000/n of room above.
        ' Placement elsewhere, such as row tops (16584*idx/labelCount) and the axis, assumes this
        ' height.
        chartHeight = CLng(21591 + 36000 / (labelCount + dataCount) + lVMLAdjustTop - 0.5)
        ' legendHeight converts 1000 horizontal units into vertical units using both the pixel
        ' ratio and the coordinate ratio, so the 1000-wide legend swatches appear square on
        ' screen.
        legendHeight = CLng(1000 * chartHeight * giVMLWidth / (giVMLHeight * 40000) - 0.5)

        ' This check runs before the v:group tag is written, so a short bar-label array gives only
        ' the plain message and no unclosed group.
        If UBound(garrVMLBarLabel) + 1 < groupSize Then
            HttpContext.Current.Response.Write("Please sure garrVMLBarLabel size larger than " & groupSize & "!")
            Exit Function
        End If

        ' The group's coordsize fixes the 40000 x chartHeight unit space that every later shape
        ' uses, and the full-size rect under it draws the bordered gradient background.
        HttpContext.Current.Response.Write("<v:group id=""" & gsVMLChartID & """ name=""" & gsVMLChartID & """ style=""WIDTH: " & giVMLWidth & "px; HEIGHT: " & giVMLHeight & "px"" coordsize=""40000," & chartHeight & """>" & vbCrLf)
        HttpContext.Current.Response.Write("<v:rect style=""WIDTH: 40000px; HEIGHT: " & chartHeight & "px"" strokeweight=""" & giVMLBorderWidth & """ strokecolor=""" & gsVMLBorderColor & """>" & vbCrLf)
        HttpContext.Current.Response.Write("<v:fill type='gradient' id='fill1' color=""" & gsVMLFillColor & """/>" & vbCrLf)
        HttpContext.Current.Response.Write("</v:rect>" & vbCrLf)

        ' Each label gets a 300-unit tick at the left of the plot, with its row top spaced
        ' 16584/labelCount apart. Its right-aligned text box sits half a row down minus 6000/n and
        ' stretches to the chart bottom so long text has room.
        For idx = 0 To labelCount - 1
            HttpContext.Current.Response.Write("<v:rect style=""WIDTH: 300px; HEIGHT: 0px; TOP: " & CLng(5000 + lVMLAdjustTop + 16584 * idx / labelCount - 0.5) & "px; LEFT: 4000px"" strokecolor=""" & gsVMLAxisYColor & """></v:rect>" & vbCrLf)
            HttpContext.Current.Response.Write("<v:rect filled=""False"" stroked=""False"" align=center style=""position:absolute;left:0;top:" & CLng(5000 + rowHeight / 2 - 6000 / (labelCount + dataCount) + lVMLAdjustTop + 16584 * idx / labelCount - 0.5) & ";width:4000px;height:" & chartHeight - CLng(5000 + rowHeight / 2 - 6000 / (labelCount + dataCount) + lVMLAdjustTop + 16584 * idx / labelCount - 0.5) & "px;"">" & vbCrLf)
            HttpContext.Current.Response.Write("    <v:textbox style=""FONT-SIZE: " & giVMLTextFontSize & "px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: Right;"" inset=""1,1,1,1"">" & garrVMLLabel(idx) & "</v:textbox>" & vbCrLf)
            HttpContext.Current.Response.Write("</v:rect>" & vbCrLf)
        Next

        ' The X axis runs along the plot bottom from x=4000 to 34100 and ends in an arrow. Ticks
        ' and labels that would pass 34100 are cut off below.
        HttpContext.Current.Response.Write("<v:line style=""position:absolute;"" strokecolor=""" & gsVMLAxisXColor & """ from=""" & 4000 & "," & 21591 + lVMLAdjustTop & """ to=""34100," & 21591 + lVMLAdjustTop & """ >" & vbCrLf)
        HttpContext.Current.Response.Write("<v:stroke EndArrow=""Classic""/>" & vbCrLf)
        HttpContext.Current.Response.Write("</v:line>" & vbCrLf)

        ' Tick idx sits at 4300 + 30200*idx*step/range and is labelled idx*step + start. For
        ' example, with step 6 and range 60, ticks fall every 3020 units and are labelled 0, 6 …
        ' 54. A positive start shortens the loop by start/step ticks.
        For idx = 0 To glVMLXLabelCount - 1 - gfVMLStart / stepValue
            If 4300 + CLng(30200 * idx * stepValue / (maxValue - gfVMLStart) - 0.5) > 34100 Then Exit For
            HttpContext.Current.Response.Write("<v:rect style=""WIDTH: 0px; HEIGHT: " & tickLength & "px; TOP: " & 21591 + lVMLAdjustTop & "px; LEFT: " & 4300 + CLng(30200 * idx * stepValue / (maxValue - gfVMLStart) - 0.5) & "px"" strokecolor=""" & gsVMLAxisXColor & """></v:rect>" & vbCrLf)

            HttpContext.Current.Response.Write("<v:rect filled=""False"" stroked=""False"" align=center style=""position:absolute;left:" & CLng(4300 - 120000 / giVMLWidth + CLng(30200 * idx * stepValue / (maxValue - gfVMLStart) - 0.5) - 0.5) & ";top:" & CLng(21591 + 12000 / (labelCount + dataCount) + lVMLAdjustTop - 0.5) & ";width:2000px;height:" & chartHeight - CLng(21591 + 12000 / (labelCount + dataCount) + lVMLAdjustTop - 0.5) & "px;"">" & vbCrLf)
            HttpContext.Current.Response.Write("    <v:textbox style=""FONT-SIZE: " & giVMLTextFontSize & "px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: left;"" inset=""1,1,1,1"">" & Math.Round(idx * stepValue + gfVMLStart, giVMLAxisXLabelNumberFormat) & "</v:textbox>" & vbCrLf)
            HttpContext.Current.Response.Write("</v:rect>" & vbCrLf)
        Next

        ' The dashed overload marker is drawn only when the overload value lies strictly inside
        ' the axis range, running from the plot top down to the X axis.
        If gbVMLSplitOverload And (CDbl(gfVMLOverLoad) > CDbl(gfVMLStart) And CDbl(gfVMLOverLoad) < CDbl(maxValue)) Then
            HttpContext.Current.Response.Write("<v:line style=""position:absolute"" from=""" & 4300 + CLng(30200 * (gfVMLOverLoad - gfVMLStart) / (maxValue - gfVMLStart) - 0.5) & "," & 5000 + lVMLAdjustTop & """ to=""" & 4300 + CLng(30200 * (gfVMLOverLoad - gfVMLStart) / (maxValue - gfVMLStart) - 0.5) & "," & 21591 + lVMLAdjustTop & """ >" & vbCrLf)
            HttpContext.Current.Response.Write("<v:stroke dashstyle=""ShortDot""/>" & vbCrLf)
            HttpContext.Current.Response.Write("</v:line>" & vbCrLf)
        End If

        ' overloadWidth is the bar length from the axis start up to the overload value. Overloaded
        ' bars reuse it for their normal-colored first part.
        overloadWidth = CLng(30200 * (gfVMLOverLoad - gfVMLStart) / (maxValue - gfVMLStart) - 0.5)

        HttpContext.Current.Response.Write("<!--Data-->")
        ' Bars are drawn unless splitting is on and the overload value is not above the axis
        ' start. In that case the else branch shows a message instead.
        If Not gbVMLSplitOverload Or (gbVMLSplitOverload And CDbl(gfVMLOverLoad) > CDbl(gfVMLStart)) Then

            ' Each row holds groupSize bars plus one bar's worth of spare height. The loop cuts
            ' the gap by 4 until barOffset, where an unset value compares as zero, reaches four
            ' gaps. For example, with barHeight 1036, 3 bars and a gap of 100, the gap drops to
            ' 72, where the offset of 302 first reaches 288.
            barHeight = CLng(rowHeight / (groupSize + 1) - 0.5)
            Do While giVMLAxisYTickspacing >= 4 And barOffset < 4 * giVMLAxisYTickspacing
                giVMLAxisYTickspacing = giVMLAxisYTickspacing - 4
                barOffset = CLng(barHeight / 2 - groupSize * giVMLAxisYTickspacing - 0.5)
            Loop
            If barOffset < 0 Then barOffset = 0
            If giVMLAxisYTickspacing < 0 Then giVMLAxisYTickspacing = 0
            ' A gap that would be as large as the leading offset is dropped to 0, and the offset
            ' is recomputed from the final gap so both stay consistent.
            If giVMLAxisYTickspacing >= barOffset Then giVMLAxisYTickspacing = 0
            barOffset = CLng(barHeight / 2 - groupSize * giVMLAxisYTickspacing - 0.5)

            ' idx walks the start of each group, so idx/groupSize is an exact row number. barIdx
            ' picks the position inside the row, which also selects the bar label and group color.
            For idx = 0 To dataCount - 1 Step groupSize
                If gbVMLSplitOverload Then
                    For barIdx = 0 To groupSize - 1
                        ' This guard stops the last group when dataCount is not a multiple of
                        ' groupSize.
                        If idx + barIdx >= dataCount Then Exit For
                        textStyle = ""
                        '柱形的上边界的y坐标
                        barTop = CLng(5000 + lVMLAdjustTop + 16584 * CLng(idx / groupSize) / labelCount + barOffset + (barHeight + giVMLAxisYTickspacing) * barIdx - 0.5)
                        ' The value text is placed 80000/giVMLHeight units below the bar top,
                        ' which is a fixed pixel-based nudge whatever the coordinate height is.
                        textTop = CLng(barTop + 80000 / giVMLHeight - 0.5)

                        ' Weekend highlighting applies only when the flag is on. The flag array is
                        ' then known to be an array from the validation above.
                        If gbVMLAlertWeekEnd Then
                            If garrVMLWeekEnd(idx + barIdx) Then
                                isWeekEnd = True
                            Else
                                isWeekEnd = False
                            End If
                        Else
                            isWeekEnd = False
                        End If

                        ' The weekend test comes first, so a weekend bar is drawn whole in the
                        ' overtime color even if it exceeds the overload value.
                        If isWeekEnd Then
                            '需要显示节假日的时候
                            HttpContext.Current.Response.Write("<v:rect style=""WIDTH: " & CLng(30200 * (garrVMLData(idx + barIdx) - gfVMLStart) / (maxValue - gfVMLStart) - 0.5) & "px; HEIGHT: " & barHeight & "px; TOP: " & barTop & "px; LEFT: 4300px"" fillcolor=""" & gsVMLOverTimeColor & """ strokeweight=""1"" strokecolor=""#ffffff"" title=""" & garrVMLData(idx + barIdx) & """></v:rect>" & vbCrLf)
                        ElseIf CDbl(garrVMLData(idx + barIdx)) > CDbl(gfVMLOverLoad) Then
                            ' An overloaded value is split into two rects: a normal-colored part
                            ' up to the overload value, and an overtime-colored part starting
                            ' there. For example, a value of 50 with overload 40 and range 60
                            ' gives 20133 + 5033 units, and the second part's tooltip is 10.
                            HttpContext.Current.Response.Write("<v:rect style=""WIDTH: " & overloadWidth & "px; HEIGHT: " & barHeight & "px; TOP: " & barTop & "px; LEFT: 4300px"" fillcolor=""" & gsVMLNormalColor & """ strokeweight=""1"" strokecolor=""#ffffff"" title=""" & gfVMLOverLoad & """></v:rect>" & vbCrLf)
                            HttpContext.Current.Response.Write("<v:rect style=""WIDTH: " & CLng(30200 * (garrVMLData(idx + barIdx) - gfVMLOverLoad) / (maxValue - gfVMLStart) - 0.5) & "px; HEIGHT: " & barHeight & "px; TOP: " & barTop & "px; LEFT: " & 4300 + CLng(30200 * (gfVMLOverLoad - gfVMLStart) / (maxValue - gfVMLStart) - 0.5) & "px"" fillcolor=""" & gsVMLOverTimeColor & """ strokeweight=""1"" strokecolor=""#ffffff"" title=""" & Math.Round(garrVMLData(idx + barIdx) - gfVMLOverLoad, giVMLAxisXLabelNumberFormat) & """></v:rect>" & vbCrLf)
                        ElseIf gbVMLAlertTooLow And CDbl(TooLowThreshold) >= CDbl(garrVMLData(idx + barIdx)) Then
                            ' The too-low fill compares against TooLowThreshold, while the text
                            ' color further down compares against gfVMLStart. A bar can therefore
                            ' match one test and not the other.
                            HttpContext.Current.Response.Write("<v:rect style=""WIDTH: " & CLng(30200 * (garrVMLData(idx + barIdx) - gfVMLStart) / (maxValue - gfVMLStart) - 0.5) & "px; HEIGHT: " & barHeight & "px; TOP: " & barTop & "px; LEFT: 4300px"" fillcolor=""" & gsVMLTooLowColor & """ strokeweight=""1"" strokecolor=""#ffffff"" title=""" & Math.Round(garrVMLData(idx + barIdx), giVMLAxisXLabelNumberFormat) & """></v:rect>" & vbCrLf)
                        Else
                            HttpContext.Current.Response.Write("<v:rect style=""WIDTH: " & CLng(30200 * (garrVMLData(idx + barIdx) - gfVMLStart) / (maxValue - gfVMLStart) - 0.5) & "px; HEIGHT: " & barHeight & "px; TOP: " & barTop & "px; LEFT: 4300px"" fillcolor=""" & gsVMLNormalColor & """ strokeweight=""1"" strokecolor=""#ffffff"" title=""" & Math.Round(garrVMLData(idx + barIdx), giVMLAxisXLabelNumberFormat) & """></v:rect>" & vbCrLf)
                        End If

                        ' Text color only changes when the value is at or below the axis start.
                        ' The hidden style from barTextStyle is kept in both cases.
                        If gbVMLAlertTooLow And CDbl(gfVMLStart) >= CDbl(garrVMLData(idx + barIdx)) Then
                            textStyle = barTextStyle & "color:" & gsVMLTooLowColor & ";"
                        Else
                            textStyle = barTextStyle
                        End If
                        ' The text box starts at x=5300, just right of the plot's left edge, and
                        ' extends to the chart bottom. The text is the group-position bar label
                        ' followed by the rounded value in brackets.
                        HttpContext.Current.Response.Write("<v:rect filled=""False"" stroked=""False"" align=center style=""position:absolute;left:5300;top:" & textTop & ";width:" & 34000 & "px;height:" & chartHeight - textTop & "px;"">" & vbCrLf)
                        HttpContext.Current.Response.Write("    <v:textbox id=bartext style=""FONT-SIZE: " & giVMLTextFontSize & "px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: left;" & textStyle & """ inset=""1,1,1,1"">" & garrVMLBarLabel(barIdx) & "(" & Math.Round(garrVMLData(idx + barIdx), giVMLAxisXLabelNumberFormat) & ")</v:textbox>" & vbCrLf)
                        HttpContext.Current.Response.Write("</v:rect>" & vbCrLf)
                    Next

                Else
                    ' Without splitting, there is no overload branch, and group colors by bar
                    ' position become possible. Weekend and too-low still take precedence over
                    ' them.
                    For barIdx = 0 To groupSize - 1
                        If idx + barIdx >= dataCount Then Exit For
                        textStyle = ""
                        '柱形的上边界的y坐标
                        barTop = CLng(5000 + lVMLAdjustTop + 16584 * CLng(idx / groupSize) / labelCount + barOffset + (barHeight + giVMLAxisYTickspacing) * barIdx - 0.5)
                        textTop = CLng(barTop + 80000 / giVMLHeight - 0.5)

                        If gbVMLAlertWeekEnd Then
                            If garrVMLWeekEnd(idx + barIdx) Then
                                isWeekEnd = True
                            Else
                                isWeekEnd = False
                            End If
                        Else
                            isWeekEnd = False
                        End If

                        If isWeekEnd Then
                            '需要显示节假日的时候
                            HttpContext.Current.Response.Write("<v:rect style=""WIDTH: " & CLng(30200 * (garrVMLData(idx + barIdx) - gfVMLStart) / (maxValue - gfVMLStart) - 0.5) & "px; HEIGHT: " & barHeight & "px; TOP: " & barTop & "px; LEFT: 4300px"" fillcolor=""" & gsVMLOverTimeColor & """ strokeweight=""1"" strokecolor=""#ffffff"" title=""" & Math.Round(garrVMLData(idx + barIdx), giVMLAxisXLabelNumberFormat) & """></v:rect>" & vbCrLf)
                        ElseIf gbVMLAlertTooLow And CDbl(TooLowThreshold) >= CDbl(garrVMLData(idx + barIdx)) Then
                            HttpContext.Current.Response.Write("<v:rect style=""WIDTH: " & CLng(30200 * (garrVMLData(idx + barIdx) - gfVMLStart) / (maxValue - gfVMLStart) - 0.5) & "px; HEIGHT: " & barHeight & "px; TOP: " & barTop & "px; LEFT: 4300px"" fillcolor=""" & gsVMLTooLowColor & """ strokeweight=""1"" strokecolor=""#ffffff"" title=""" & Math.Round(garrVMLData(idx + barIdx), giVMLAxisXLabelNumberFormat) & """></v:rect>" & vbCrLf)
                        ElseIf gbVMLDiffGroupColor Then
                            ' garrVMLGroupColor is indexed by position within the group, so it
                            ' needs at least groupSize entries.
                            HttpContext.Current.Response.Write("<v:rect style=""WIDTH: " & CLng(30200 * (garrVMLData(idx + barIdx) - gfVMLStart) / (maxValue - gfVMLStart) - 0.5) & "px; HEIGHT: " & barHeight & "px; TOP: " & barTop & "px; LEFT: 4300px"" fillcolor=""" & garrVMLGroupColor(barIdx) & """ strokeweight=""1"" strokecolor=""#ffffff"" title=""" & Math.Round(garrVMLData(idx + barIdx), giVMLAxisXLabelNumberFormat) & """></v:rect>" & vbCrLf)
                        Else
                            HttpContext.Current.Response.Write("<v:rect style=""WIDTH: " & CLng(30200 * (garrVMLData(idx + barIdx) - gfVMLStart) / (maxValue - gfVMLStart) - 0.5) & "px; HEIGHT: " & barHeight & "px; TOP: " & barTop & "px; LEFT: 4300px"" fillcolor=""" & gsVMLNormalColor & """ strokeweight=""1"" strokecolor=""#ffffff"" title=""" & Math.Round(garrVMLData(idx + barIdx), giVMLAxisXLabelNumberFormat) & """></v:rect>" & vbCrLf)
                        End If

                        If gbVMLAlertTooLow And CDbl(gfVMLStart) >= CDbl(garrVMLData(idx + barIdx)) Then
                            textStyle = barTextStyle & "color:" & gsVMLTooLowColor & ";"
                        Else
                            textStyle = barTextStyle
                        End If
                        HttpContext.Current.Response.Write("<v:rect filled=""False"" stroked=""False"" align=center style=""position:absolute;left:5300;top:" & textTop & ";width:" & 34000 & "px;height:" & chartHeight - textTop & "px;"">" & vbCrLf)
                        HttpContext.Current.Response.Write("    <v:textbox id=bartext style=""FONT-SIZE: " & giVMLTextFontSize & "px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: left;" & textStyle & """ inset=""1,1,1,1"">" & garrVMLBarLabel(barIdx) & "(" & Math.Round(garrVMLData(idx + barIdx), giVMLAxisXLabelNumberFormat) & ")</v:textbox>" & vbCrLf)
                        HttpContext.Current.Response.Write("</v:rect>" & vbCrLf)
                    Next
                End If
            Next

        Else

            ' No bars are drawn here. A single message near the top of the plot says that the
            ' overload value is not above the axis start.
            barTop = CLng(5000 + lVMLAdjustTop + barOffset + (barHeight - 0.5))
            textTop = CLng(barTop + 80000 / giVMLHeight - 0.5)
            HttpContext.Current.Response.Write("<v:rect filled=""False"" stroked=""False"" align=center style=""position:absolute;left:5300;top:" & textTop & ";width:" & 34000 & "px;height:" & chartHeight - textTop & "px;"">" & vbCrLf)
            HttpContext.Current.Response.Write("    <v:textbox id=bartext style=""FONT-SIZE: " & giVMLTextFontSize & "px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: left;" & barTextStyle & """ inset=""1,1,1,1"">" & utils.SFormat2(utils.getRes("plan_res", "splittoolow"), gfVMLOverLoad, Math.Round(gfVMLStart, giVMLAxisXLabelNumberFormat)) & "</v:textbox>" & vbCrLf)
            HttpContext.Current.Response.Write("</v:rect>" & vbCrLf)

        End If
        ' The Y axis is drawn from the plot bottom upward to 24000/n above the plot top, with the
        ' arrow at the upper end.
        HttpContext.Current.Response.Write("<v:line style=""position:absolute"" strokecolor=""" & gsVMLAxisYColor & """ from=""" & 4300 & "," & 5000 + lVMLAdjustTop + 16591 & """ to=""" & 4300 & "," & CLng(5000 + lVMLAdjustTop - 24000 / (labelCount + dataCount) - 0.5) & """ >" & vbCrLf)
        HttpContext.Current.Response.Write("<v:stroke EndArrow=""Classic""/>" & vbCrLf)
        HttpContext.Current.Response.Write("</v:line>" & vbCrLf)
        ' The X-axis title sits just past the axis arrow at x=34500, lifted 7200/n above the axis
        ' line.
        HttpContext.Current.Response.Write("<v:rect filled=""False"" stroked=""False"" align=center style=""position:absolute;left:" & 34500 & ";top:" & CLng(21591 + lVMLAdjustTop - 7200 / (labelCount + dataCount) - 0.5) & ";width:5500px;height:" & chartHeight - CLng(21591 + lVMLAdjustTop - 7200 / (labelCount + dataCount) - 0.5) & "px;"">" & vbCrLf)
        HttpContext.Current.Response.Write("    <v:textbox style=""FONT-SIZE: " & giVMLXYLabelFontSize & "px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: left;"" inset=""1,1,1,1"">" & gsVMLXcoordinateText & "</v:textbox>" & vbCrLf)
        HttpContext.Current.Response.Write("</v:rect>" & vbCrLf)

        ' The Y-axis title top is the same expression that the adjustment loops moved into place,
        ' so it ends just below 21600/n from the chart top.
        HttpContext.Current.Response.Write("<v:rect filled=""False"" stroked=""False"" align=center style=""position:absolute;left:3300;top:" & CLng(5000 + lVMLAdjustTop - 36000 / (labelCount + dataCount) - 0.5) & ";width:8000px;height:" & chartHeight - CLng(5000 + lVMLAdjustTop - 36000 / (labelCount + dataCount) - 0.5) & "px;"">" & vbCrLf)
        HttpContext.Current.Response.Write("    <v:textbox style=""FONT-SIZE: " & giVMLXYLabelFontSize & "px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: left;"" inset=""1,1,1,1"">" & gsVMLYcoordinateText & "</v:textbox>" & vbCrLf)
        HttpContext.Current.Response.Write("</v:rect>" & vbCrLf)

        ' Legend entries stack in slots legendHeight tall, starting two slots above the plot top,
        ' and idx counts the slot. For example, with splitting and too-low on and no group colors,
        ' normal uses slot -2, overtime -1, too-low 0 and the split message 1.
        idx = -2
        If Not gbVMLDiffGroupColor Then
            HttpContext.Current.Response.Write("<v:rect style=""WIDTH: 1000px; HEIGHT: " & legendHeight & "px; TOP: " & CLng(5000 + lVMLAdjustTop + legendHeight * idx + 5 - 0.5) & "px; LEFT: 31000px"" fillcolor=""" & gsVMLNormalColor & """ strokeweight=""1"" strokecolor=""white""></v:rect>" & vbCrLf)
            HttpContext.Current.Response.Write("<v:rect filled=""False"" stroked=""False"" align=center style=""position:absolute;left:33000;top:" & CLng(5000 + lVMLAdjustTop + legendHeight * idx + 5 - 0.5) & ";width:8000px;height:" & chartHeight - CLng(5000 + lVMLAdjustTop - 0.5) & "px;"">" & vbCrLf)
            HttpContext.Current.Response.Write("    <v:textbox style=""FONT-SIZE: " & giVMLLegendFontSize & "px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: left;"" inset=""1,1,1,1"">" & gsVMLNormalLegnd & "</v:textbox>" & vbCrLf)
            HttpContext.Current.Response.Write("</v:rect>" & vbCrLf)
        End If

        ' A single overtime swatch covers both overloaded parts and weekend bars, since both use
        ' gsVMLOverTimeColor.
        If gbVMLSplitOverload Or gbVMLAlertWeekEnd Then
            idx = idx + 1
            HttpContext.Current.Response.Write("<v:rect style=""WIDTH: 1000px; HEIGHT: " & legendHeight & "px; TOP: " & CLng(5000 + lVMLAdjustTop + legendHeight * idx + 5 - 0.5) & "px; LEFT: 31000px"" fillcolor=""" & gsVMLOverTimeColor & """ strokeweight=""1"" strokecolor=""white""></v:rect>" & vbCrLf)
            HttpContext.Current.Response.Write("<v:rect filled=""False"" stroked=""False"" align=center style=""position:absolute;left:33000;top:" & CLng(5000 + lVMLAdjustTop + legendHeight * idx + 5 - 0.5) & ";width:8000px;height:" & chartHeight - CLng(5000 + lVMLAdjustTop + legendHeight * idx + 5 - 0.5) & "px;"">" & vbCrLf)
            HttpContext.Current.Response.Write("    <v:textbox style=""FONT-SIZE: " & giVMLLegendFontSize & "px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: left;"" inset=""1,1,1,1"">" & gsVMLOverTimeLegend & "</v:textbox>" & vbCrLf)
            HttpContext.Current.Response.Write("</v:rect>" & vbCrLf)
        End If

        ' This slot advance is unconditional, so the too-low entry, when shown, always takes the
        ' slot after the overtime position.
        idx = idx + 1
        If gbVMLAlertTooLow Then
            HttpContext.Current.Response.Write("<v:rect style=""WIDTH: 1000px; HEIGHT: " & legendHeight & "px; TOP: " & CLng(5000 + lVMLAdjustTop + legendHeight * idx + 5 - 0.5) & "px; LEFT: 31000px"" fillcolor=""" & gsVMLTooLowColor & """ strokeweight=""1"" strokecolor=""white""></v:rect>" & vbCrLf)
            HttpContext.Current.Response.Write("<v:rect filled=""False"" stroked=""False"" align=center style=""position:absolute;left:33000;top:" & CLng(5000 + lVMLAdjustTop + legendHeight * idx + 5 - 0.5) & ";width:8000px;height:" & chartHeight - CLng(5000 + lVMLAdjustTop + legendHeight * idx + 5 - 0.5) & "px;"">" & vbCrLf)
            HttpContext.Current.Response.Write("    <v:textbox style=""FONT-SIZE: 11px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: left;"" inset=""1,1,1,1"">" & gsVMLTooLowSeries & "</v:textbox>" & vbCrLf)
            HttpContext.Current.Response.Write("</v:rect>" & vbCrLf)
        End If

        If gbVMLDiffGroupColor Then
            ' Group-color swatches take one slot each, from the next free slot onward. They start
            ' one further down when a too-low entry was drawn.
            If gbVMLAlertTooLow Then idx = idx + 1
            For barIdx = 0 To UBound(garrVMLGroupColor)
                HttpContext.Current.Response.Write("<v:rect style=""WIDTH: 1000px; HEIGHT: " & legendHeight & "px; TOP: " & CLng(5000 + lVMLAdjustTop + legendHeight * idx + 5 - 0.5) & "px; LEFT: 31000px"" fillcolor=""" & garrVMLGroupColor(barIdx) & """ strokeweight=""1"" strokecolor=""white""></v:rect>" & vbCrLf)
                HttpContext.Current.Response.Write("<v:rect filled=""False"" stroked=""False"" align=center style=""position:absolute;left:33000;top:" & CLng(5000 + lVMLAdjustTop + legendHeight * idx + 5 - 0.5) & ";width:8000px;height:" & chartHeight - CLng(5000 + lVMLAdjustTop + legendHeight * idx + 5 - 0.5) & "px;"">" & vbCrLf)
                HttpContext.Current.Response.Write("    <v:textbox style=""FONT-SIZE: 11px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: left;"" inset=""1,1,1,1"">" & garrVMLGroupLegendText(barIdx) & "</v:textbox>" & vbCrLf)
                HttpContext.Current.Response.Write("</v:rect>" & vbCrLf)
                idx = idx + 1
            Next
        End If

        ' The split message, if any, goes one slot below the last legend entry.
        idx = idx + 1
        ' When the overload value is at or above the axis maximum, no bar can exceed it. The
        ' message reports the data maximum by undoing the 1.2 headroom and rounding to the label
        ' decimals.
        If gbVMLSplitOverload And CDbl(gfVMLOverLoad) >= CDbl(maxValue) Then
            HttpContext.Current.Response.Write("<v:rect filled=""False"" stroked=""False"" align=center style=""position:absolute;left:31000;top:" & CLng(5000 + lVMLAdjustTop + legendHeight * idx + 5 - 0.5) & ";width:8000px;height:" & chartHeight - CLng(5000 + lVMLAdjustTop + legendHeight * idx + 5 - 0.5) & "px;"">" & vbCrLf)
            HttpContext.Current.Response.Write("    <v:textbox style=""FONT-SIZE: 11px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: left;"" inset=""1,1,1,1"">" & utils.SFormat2(utils.getRes("plan_res", "splittoolarge"), gfVMLOverLoad, Math.Round(maxValue / 1.2, giVMLAxisXLabelNumberFormat)) & "</v:textbox>" & vbCrLf)
            HttpContext.Current.Response.Write("</v:rect>" & vbCrLf)
        ElseIf gbVMLSplitOverload And CDbl(gfVMLOverLoad) <= CDbl(gfVMLStart) Then
            HttpContext.Current.Response.Write("<v:rect filled=""False"" stroked=""False"" align=center style=""position:absolute;left:31000;top:" & CLng(5000 + lVMLAdjustTop + legendHeight * idx + 5 - 0.5) & ";width:8000px;height:" & chartHeight - CLng(5000 + lVMLAdjustTop + legendHeight * idx + 5 - 0.5) & "px;"">" & vbCrLf)
            HttpContext.Current.Response.Write("    <v:textbox style=""FONT-SIZE: 11px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: left;"" inset=""1,1,1,1"">" & utils.SFormat2(utils.getRes("plan_res", "splittoolow"), gfVMLOverLoad, Math.Round(gfVMLStart, giVMLAxisXLabelNumberFormat)) & "</v:textbox>" & vbCrLf)
            HttpContext.Current.Response.Write("</v:rect>" & vbCrLf)
        End If

        ' Only paths that reach this line close the v:group opened at the start, because every
        ' early exit returns before that tag is written.
        HttpContext.Current.Response.Write("</v:group>" & vbCrLf)

    End Function

End Class
