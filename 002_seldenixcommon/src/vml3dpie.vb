' Renders a pie chart with a 3D look as VML markup and a small script, written straight into the
' current HTTP response. The caller fills garrVMLData and garrVMLLegend, may adjust the size,
' border and fill fields, then calls VMLDraw3DPie. That method checks the data, writes the click
' script from VMLBuildScript, and emits for each slice its top face, its side walls, a legend
' swatch and a legend text box. Clicking a slice or swatch calls the script, which moves that
' slice's shapes out by a precomputed offset and shows a cross on its swatch, or moves them back.
Imports Microsoft.VisualBasic
Imports System.Web

Public Class vml3dpie
    ''' <summary>
    ''' Slice values, one per slice, read by index; any negative entry aborts drawing with an error
    ''' message.
    ''' </summary>
    Public garrVMLData() As Object = Nothing
    ''' <summary>
    ''' Fill colours for the top faces and legend swatches, matched to garrVMLData by index. When
    ''' there are more than 16 slices, VMLDraw3DPie grows this array and garrVMLShadowColor with
    ''' random colours.
    ''' </summary>
    Private garrVMLColor() As Object = New Object(15) {"#FF0000", "#33CC00", "#3399FF", "#FFFF00", "#F0FFFF", "#FAEBD7", "#00FFFF", "#8A2BE2", "#7FFF00", "#BDB76B", "#FFD700", "#CD5C5C", "#ADD8E6", "#FFFACD", "#FFA07A", "#FF00FF"}
    Private garrVMLShadowColor() As Object = New Object(15) {"#990000", "#1F7A00", "#1F5C99", "#999900", "#909999", "#B09E87", "#179C9C", "#63239F", "#60B60B", "#8B8752", "#B89B02", "#944646", "#7C9BA5", "#CDC9A8", "#BE785C", "#B003B0"}
    ''' <summary>
    ''' Legend labels, indexed like garrVMLData, so it needs at least as many entries. Each label is
    ''' HTML-encoded into slice tooltips and legend text.
    ''' </summary>
    Public garrVMLLegend() As Object = Nothing
    ''' <summary>
    ''' Width and height of the whole chart in points; the drawing inside uses a 26000-wide logical
    ''' coordinate space.
    ''' </summary>
    Public giVMLWidth = 260
    Public giVMLHeight = 170
    ''' <summary>
    ''' Vertical spacing of legend rows in coordinate units, which also stretches the chart's
    ''' logical height when there are many rows.
    ''' </summary>
    Public giVMLLegendDistance = 1240
    Public gsVMLChartID = "vml3dpie"
    Public gsVMLFillColor = "#6B9DF8"
    Public giVMLBorderWidth = 1
    Public gsVMLBorderColor = "#000000"
    ''' <summary>
    ''' Prefix for every shape id and for the script function name, so several charts on one page
    ''' don't share ids.
    ''' </summary>
    Public gsIDFrefixName = ""

    ''' <summary>
    ''' Seeds the generator from the current ticks, then appends six random digits to "ID", each
    ''' formatted with the hex format string "x".
    ''' </summary>
    Sub New()
        Dim iLoop As Object, iNowTimer As Date
        iNowTimer = Now
        Randomize(iNowTimer.Ticks)
        If gsIDFrefixName = "" Then
            gsIDFrefixName = "ID"
            For iLoop = 0 To 5
                gsIDFrefixName = gsIDFrefixName & Format(CInt(Int(16 * Rnd())), "x")
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds a random "#RRGGBB" string from six draws. CLng rounds 16*Rnd() to 0..16, so 10..15
    ''' become A..F, 16 becomes "F" and 0..9 stay digits; for example, a draw of 12 gives Chr(67),
    ''' "C". Rnd must already be seeded.
    ''' </summary>
    Private Function GetAColor() As String
        Dim Loop1, sTemp
        Dim sVMLColor
        Dim sAColor As String = "#"
        For Loop1 = 0 To 2 * 3 - 1
            sVMLColor = CLng(16 * Rnd())
            '获取一个16进制的任意颜色形如FFFFFF
            If (sVMLColor > 9 And sVMLColor < 16) Then
                sTemp = Chr(65 + sVMLColor - 10)
            ElseIf sVMLColor > 15 Then
                sTemp = "F"
            Else
                sTemp = CStr(sVMLColor)
            End If
            sAColor &= sTemp
        Next
        Return sAColor
    End Function

    ''' <summary>
    ''' Writes the whole chart to the response and returns no useful value; every failure is
    ''' reported as a red message in the page. Angles are in whole degrees and increase clockwise on
    ''' screen from the 3 o'clock point of an ellipse centred at (8500,8000) with semi-axes 6200 and
    ''' 3700. The side walls hang 1240 units below the top face.
    ''' </summary>
    Public Function VMLDraw3DPie()
        Dim iLoop, iRatio, iRadian, iCenterX, iCenterY, iOutX, iOutY, iLastNumber
        Dim iOutCenterX, iOutCenterY, iLastOutX, iLastOutY, iLastCenterX, iLastCenterY, iMinRadian
        Dim sAngleTmp As Object = -1
        Dim iTotal, iLoop1, iTemp, iBorderHeight
        Dim iTotalText As Object = 0
        ' Uses Or, so all four arrays are tested; a missing one writes the no-result message and
        ' stops.
        If IsNothing(garrVMLData) Or IsNothing(garrVMLColor) Or IsNothing(garrVMLShadowColor) Or IsNothing(garrVMLLegend) Then
            HttpContext.Current.Response.Write("<br><br><font color=red>" & utils.getRes("pub_res", "ptMsgNoResult") & "</font>")
            Exit Function
        End If
        iTotal = 0
        For iLoop = 0 To UBound(garrVMLData)
            If garrVMLData(iLoop) < 0 Then
                HttpContext.Current.Response.Write("<br><br><font color=red>" & utils.getRes("pub_res", "data_error") & "</font>")
                Exit Function
            End If
            ' Ends as the last index with a positive value; its legend percentage later absorbs
            ' the rounding error.
            If garrVMLData(iLoop) > 0 Then sAngleTmp = iLoop
            iTotal = iTotal + garrVMLData(iLoop)
        Next
        ' Only the new upper slots get random colours; the existing 16 are kept by ReDim Preserve.
        If UBound(garrVMLData) > UBound(garrVMLColor) Then
            Randomize()
            iTemp = UBound(garrVMLColor)
            ReDim Preserve garrVMLColor(UBound(garrVMLData)), garrVMLShadowColor(UBound(garrVMLData))
            For iLoop1 = iTemp + 1 To UBound(garrVMLData)
                garrVMLColor(iLoop1) = GetAColor()
                garrVMLShadowColor(iLoop1) = GetAColor()
            Next
        End If
        ' After the For loop, iLoop equals the slice count, so these z-index bases are count*8 and
        ' count*4.
        Dim iPiesNumber As Object = iLoop * 8
        Dim iShadowOfPiesNumber As Object = iLoop * 4
        ' The frame is at least 17000 units tall and grows so every legend row fits; for example,
        ' 12 slices at 1240 give 3600+14880=18480.
        If 3600 + iLoop * giVMLLegendDistance > 17000 Then
            iBorderHeight = 3600 + iLoop * giVMLLegendDistance
        Else
            iBorderHeight = 17000
        End If
        ' Checked after the colour arrays are extended, so an all-zero data set still grows them
        ' before being rejected.
        If CDbl(iTotal) = 0 Then
            HttpContext.Current.Response.Write("<br><br><font color=red>" & utils.getRes("pub_res", "ptMsgNoResult") & "</font>")
            Exit Function
        End If
        HttpContext.Current.Response.Write(VMLBuildScript())
        HttpContext.Current.Response.Write("<v:group id=""" & gsVMLChartID & """ name=""" & gsVMLChartID & """ style=""WIDTH: " & giVMLWidth & "pt; HEIGHT: " & giVMLHeight & "pt"" coordsize=""26000," & iBorderHeight & """>" & vbCrLf)
        HttpContext.Current.Response.Write("<v:rect style=""WIDTH: 26000px; HEIGHT: " & iBorderHeight & "px"" strokeweight=""" & giVMLBorderWidth & """ strokecolor=""" & gsVMLBorderColor & """>" & vbCrLf)
        HttpContext.Current.Response.Write("<v:fill type='gradient' id='fill1' color=""" & gsVMLFillColor & """/>" & vbCrLf)
        HttpContext.Current.Response.Write("</v:rect>" & vbCrLf) '输出边框背景
        iLastNumber = 0
        For iLoop = 0 To UBound(garrVMLData)
            ' Start and end angles come from running sums rounded to whole degrees. For data
            ' {1,3}, slice 0 spans 0 to 90 and slice 1 spans 90 to 360.
            iMinRadian = CLng(iLastNumber * 360 / iTotal)
            iLastNumber = iLastNumber + garrVMLData(iLoop)
            iRadian = CLng(iLastNumber * 360 / iTotal)
            ' A slice whose rounded span is zero gets no visible faces; only a hidden top face and
            ' its legend entry are written.
            If iRadian > iMinRadian Then
                ' The tangent is unbounded at 90 and 270 degrees, so those rim points are set
                ' directly: the bottom and top of the ellipse.
                If iMinRadian = 90 Then
                    iLastCenterX = 8500
                    iLastCenterY = 11700
                ElseIf iMinRadian = 270 Then
                    iLastCenterX = 8500
                    iLastCenterY = 4300
                Else
                    iRatio = Math.Tan(2 * Math.PI - iMinRadian * 2 * Math.PI / 360)
                    ' Intersects the line through the centre at this angle with the ellipse. Since
                    ' 5262436 = (37*62)^2, this gives x = 37*62/sqrt(37^2+62^2*t^2) scaled by 100,
                    ' which is 6200 at 0 degrees. The sign is then set by the quadrant.
                    iLastCenterX = CLng(Math.Sqrt(5262436 / (1369 + 3844 * iRatio ^ 2)) * 100)
                    If iMinRadian > 90 And iMinRadian < 270 Then
                        iLastCenterX = -iLastCenterX
                    Else
                        iLastCenterX = (iLastCenterX)
                    End If
                    ' The ratio is -tan(angle), so subtracting moves y downward for angles below
                    ' 180, the visually lower half.
                    iLastCenterY = 8000 - CLng(iLastCenterX * iRatio)
                    iLastCenterX = 8500 + iLastCenterX
                End If
                If iRadian = 90 Then
                    iLastOutX = 8500
                    iLastOutY = 11700
                ElseIf iRadian = 270 Then
                    iLastOutX = 8500
                    iLastOutY = 4300
                Else
                    iRatio = Math.Tan(2 * Math.PI - iRadian * 2 * Math.PI / 360)
                    iLastOutX = CLng(Math.Sqrt(5262436 / (1369 + 3844 * iRatio ^ 2)) * 100)
                    If iRadian > 90 And iRadian < 270 Then
                        iLastOutX = -iLastOutX
                    Else
                        iLastOutX = (iLastOutX)
                    End If
                    iLastOutY = 8000 - CLng(iLastOutX * iRatio)
                    iLastOutX = 8500 + iLastOutX
                End If
                ' The same two rim points, shifted down by the wall depth, form the bottom edge of
                ' the slice.
                iOutCenterX = iLastCenterX
                iOutCenterY = iLastCenterY + 1240
                iOutX = iLastOutX
                iOutY = iLastOutY + 1240
                ' Offset used when the slice is pulled out: the rim point at the slice's mid angle
                ' scaled by 1/5, with the 90 and 270 mid angles set directly to avoid the tangent.
                If (iMinRadian + iRadian) / 2 = 90 Then
                    iCenterX = 0
                    iCenterY = -740
                ElseIf (iMinRadian + iRadian) / 2 = 270 Then
                    iCenterX = 0
                    iCenterY = 740
                Else
                    iRatio = Math.Tan(2 * Math.PI - (iMinRadian + iRadian) * Math.PI / 360)
                    iCenterX = CLng(Math.Sqrt(5262436 / (1369 + 3844 * iRatio ^ 2)) * 100)
                    If (iMinRadian + iRadian) / 2 > 90 And (iMinRadian + iRadian) / 2 < 270 Then
                        iCenterX = -iCenterX
                    Else
                        iCenterX = (iCenterX)
                    End If
                    iCenterY = CLng(-CLng(iCenterX * iRatio) / 5)
                    iCenterX = CLng(+iCenterX / 5)
                End If
                ' Radial wall z-indexes start at count*4 and fall by one per drawn slice, so later
                ' walls sit under earlier ones; drawing the end wall raises the counter back by
                ' one.
                iShadowOfPiesNumber = iShadowOfPiesNumber - 1
                ' The wall along the start edge is drawn only when that edge points toward the
                ' viewer's left half (start between 90 and 270).
                If iMinRadian > 90 And iMinRadian < 270 Then
                    HttpContext.Current.Response.Write("<v:shape id='" & gsIDFrefixName & "_3_" & iLoop & "' onclick='Seldenix" & gsIDFrefixName & "(" & iLoop & ", """ & iCenterX & "px"", """ & iCenterY & "px"");' style='z-index:" & iShadowOfPiesNumber & ";width:26000px;height:" & iBorderHeight & "px;' path='m8500,8000 l" & iLastCenterX & "," & iLastCenterY & " l" & iOutCenterX & "," & iOutCenterY & " l8500,9240, x e' fillcolor='" & garrVMLShadowColor(iLoop) & "' strokeweight='1px'/>" & vbCrLf)
                End If
                ' The wall along the end edge is drawn only when the end angle is outside 90..270.
                If Not (iRadian >= 90 And iRadian <= 270) Then
                    iShadowOfPiesNumber = iShadowOfPiesNumber + 1
                    HttpContext.Current.Response.Write("<v:shape id='" & gsIDFrefixName & "_4_" & iLoop & "' onclick='Seldenix" & gsIDFrefixName & "(" & iLoop & ", """ & iCenterX & "px"", """ & iCenterY & "px"");' style='z-index:" & iShadowOfPiesNumber & ";width:26000px;height:" & iBorderHeight & "px;' path='m8500,8000 l" & iLastOutX & "," & iLastOutY & " l" & iOutX & "," & iOutY & " l8500,9240, x e' fillcolor='" & garrVMLShadowColor(iLoop) & "' strokeweight='1px'/>" & vbCrLf)
                End If
                ' The curved outer side shows only on the front (lower) half, so it is drawn only
                ' for slices starting below 180 degrees.
                If iMinRadian < 180 Then
                    If iRadian < 180 Then
                        HttpContext.Current.Response.Write("<v:shape id='" & gsIDFrefixName & "_2_" & iLoop & "' onclick='Seldenix" & gsIDFrefixName & "(" & iLoop & ", """ & iCenterX & "px"", """ & iCenterY & "px"");' style='z-index:" & (iPiesNumber - iLoop) & ";width:26000px;height:" & iBorderHeight & "px;' path='wr2300,5540,14700,12940," & iOutCenterX & "," & iOutCenterY & "," & iOutX & "," & iOutY & " at2300,4300,14700,11700," & iLastOutX & "," & iLastOutY & "," & iLastCenterX & "," & iLastCenterY & " x e' fillcolor='" & garrVMLShadowColor(iLoop) & "' strokeweight='1px'/>" & vbCrLf)
                    Else
                        ' A slice crossing 180 has its curved side clipped at the leftmost rim
                        ' point (2300,8000) and its lowered twin (2300,9240).
                        HttpContext.Current.Response.Write("<v:shape id='" & gsIDFrefixName & "_2_" & iLoop & "' onclick='Seldenix" & gsIDFrefixName & "(" & iLoop & ", """ & iCenterX & "px"", """ & iCenterY & "px"");' style='z-index:" & (iPiesNumber - iLoop) & ";width:26000px;height:" & iBorderHeight & "px;' path='wr2300,5540,14700,12940," & iOutCenterX & "," & iOutCenterY & "," & 2300 & "," & 9240 & " at2300,4300,14700,11700," & 2300 & "," & 8000 & "," & iLastCenterX & "," & iLastCenterY & " x e' fillcolor='" & garrVMLShadowColor(iLoop) & "' strokeweight='1px'/>" & vbCrLf)
                    End If
                End If
                ' The top face is a wedge from the centre along a clockwise arc on the upper
                ' ellipse. Its z-index is above every wall, and its title shows the label and raw
                ' value.
                HttpContext.Current.Response.Write("<v:shape title='" & utils.HtmlEncode(garrVMLLegend(iLoop)) & utils.getRes("pub_res", "gsColonTip") & garrVMLData(iLoop) & "' id='" & gsIDFrefixName & "_1_" & iLoop & "' onclick='Seldenix" & gsIDFrefixName & "(" & iLoop & ", """ & iCenterX & "px"", """ & iCenterY & "px"");' style='z-index:" & (iPiesNumber + 100) & ";width:26000px;height:" & iBorderHeight & "px;' path='m8500,8000 wa2300,4300,14700,11700," & iLastCenterX & "," & iLastCenterY & "," & iLastOutX & "," & iLastOutY & " x e' fillcolor='" & garrVMLColor(iLoop) & "' strokeweight='1px'/>" & vbCrLf)
            Else
                ' Written hidden so the script's lookups for this slice's top face still find an
                ' element.
                HttpContext.Current.Response.Write("<v:shape title='" & utils.HtmlEncode(garrVMLLegend(iLoop)) & utils.getRes("pub_res", "gsColonTip") & garrVMLData(iLoop) & "' id='" & gsIDFrefixName & "_1_" & iLoop & "' onclick='Seldenix" & gsIDFrefixName & "(" & iLoop & ", """ & iCenterX & "px"", """ & iCenterY & "px"");' style='z-index:" & (iPiesNumber + 100) & ";width:26000px;height:" & iBorderHeight & "px;display:none' path='m8500,8000 wa2300,4300,14700,11700," & iLastCenterX & "," & iLastCenterY & "," & iLastOutX & "," & iLastOutY & " x e' fillcolor='" & garrVMLColor(iLoop) & "' strokeweight='1px'/>" & vbCrLf)
            End If
            ' Square legend swatch, 620 units on a side, placed in row iLoop.
            HttpContext.Current.Response.Write("<v:shape id='" & gsIDFrefixName & "_c1_" & iLoop & "' onclick='Seldenix" & gsIDFrefixName & "(" & iLoop & ", """ & iCenterX & "px"", """ & iCenterY & "px"");' style='z-index:" & (iPiesNumber + 100) & ";width:26000px;height:" & iBorderHeight & "px;' path='m" & (16500) & "," & (2980 + iLoop * giVMLLegendDistance) & " l17120," & (2980 + iLoop * giVMLLegendDistance) & " l17120," & (3600 + iLoop * giVMLLegendDistance) & " l16500," & (3600 + iLoop * giVMLLegendDistance) & " x e' fillcolor='" & garrVMLColor(iLoop) & "' strokeweight='1px'/>" & vbCrLf)
            ' Two crossed diagonals over the swatch, hidden at first; the script makes them
            ' visible while the slice is pulled out.
            HttpContext.Current.Response.Write("<v:shape id='" & gsIDFrefixName & "_c2_" & iLoop & "' onclick='Seldenix" & gsIDFrefixName & "(" & iLoop & ",  """ & iCenterX & "px"", """ & iCenterY & "px"");' style='visibility:hidden;z-index:" & (iPiesNumber + 100) & ";width:26000px;height:" & iBorderHeight & "px;' path='m16500," & (2980 + iLoop * giVMLLegendDistance) & " l17120," & (3600 + iLoop * giVMLLegendDistance) & " e m17120," & (2980 + iLoop * giVMLLegendDistance) & " l16500," & (3600 + iLoop * giVMLLegendDistance) & " e' fillcolor='#33CC00' strokeweight='1px'/>" & vbCrLf)
            ' Text area to the right of the swatch, reaching from this row down to the bottom of
            ' the frame.
            HttpContext.Current.Response.Write("<v:rect filled=""False"" stroked=""False"" align=center style=""position:absolute;left:" & CStr(17500) & ";top:" & (2900 + iLoop * giVMLLegendDistance) & ";width:" & (8500) & "px;height:" & (iBorderHeight - (2900 + iLoop * giVMLLegendDistance)) & "px;"">" & vbCrLf)
            ' For {1,1,1}, the first two rows show 33% each and the last positive slice shows
            ' 100-66=34%, so the printed shares add to 100.
            If iLoop = sAngleTmp Then
                HttpContext.Current.Response.Write("    <v:textbox style=""FONT-SIZE: 11px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: left;"" inset=""1,1,1,1"">" & utils.HtmlEncode(garrVMLLegend(iLoop)) & utils.getRes("pub_res", "gsColonTip") & "(" & CLng(100 - iTotalText) & "%)</v:textbox>" & vbCrLf)
            Else
                ' Running total of the rounded percentages shown so far; it feeds the remainder
                ' printed for the last positive slice.
                iTotalText = iTotalText + CLng(garrVMLData(iLoop) * 100 / iTotal)
                HttpContext.Current.Response.Write("    <v:textbox style=""FONT-SIZE: 11px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: left;"" inset=""1,1,1,1"">" & utils.HtmlEncode(garrVMLLegend(iLoop)) & utils.getRes("pub_res", "gsColonTip") & "(" & CLng(garrVMLData(iLoop) * 100 / iTotal) & "%)</v:textbox>" & vbCrLf)
            End If
            HttpContext.Current.Response.Write("</v:rect>" & vbCrLf)
        Next
        HttpContext.Current.Response.Write("</v:group>" & vbCrLf)
    End Function
    ''' <summary>
    ''' Builds a per-chart script function named after the id prefix. Given a slice index and pixel
    ''' offsets, it toggles that slice between its pulled-out and resting positions.
    ''' </summary>
    Private Function VMLBuildScript()
        Dim sTemp
        sTemp = ""
        sTemp = sTemp & "<script>" & vbCrLf
        sTemp = sTemp & "function Seldenix" & gsIDFrefixName & "(id, dx, dy){" & vbCrLf
        sTemp = sTemp & "try{" & vbCrLf
        ' If the top face already sits at the requested offset, the click is a second click:
        ' offsets reset to 0 and the swatch cross is hidden.
        sTemp = sTemp & "if (document.getElementById('" & gsIDFrefixName & "_1_' + id).style.left == dx){dx=0;dy=0;" & vbCrLf
        sTemp = sTemp & "document.getElementById('" & gsIDFrefixName & "_c2_' + id).style.visibility = 'hidden';" & vbCrLf
        sTemp = sTemp & "}else{" & vbCrLf
        sTemp = sTemp & "document.getElementById('" & gsIDFrefixName & "_c2_' + id).style.visibility = 'visible';" & vbCrLf
        sTemp = sTemp & "}" & vbCrLf
        ' Moves the top face, the curved side and both radial walls (ids _1_ to _4_); walls that
        ' were not drawn for this slice are skipped by the null check.
        sTemp = sTemp & "for (i=1;i<=4;i++){" & vbCrLf
        sTemp = sTemp & "if (document.getElementById('" & gsIDFrefixName & "_' + i + '_' + id)!=null){" & vbCrLf
        sTemp = sTemp & "document.getElementById('" & gsIDFrefixName & "_' + i + '_' + id).style.left = dx;" & vbCrLf
        sTemp = sTemp & "document.getElementById('" & gsIDFrefixName & "_' + i + '_' + id).style.top = dy;" & vbCrLf
        sTemp = sTemp & "}}" & vbCrLf
        ' Any script error is silently swallowed, leaving the chart as it was.
        sTemp = sTemp & "}catch(e){}" & vbCrLf
        sTemp = sTemp & "}" & vbCrLf
        sTemp = sTemp & "</script>" & vbCrLf
        VMLBuildScript = sTemp
        Exit Function
    End Function
End Class
