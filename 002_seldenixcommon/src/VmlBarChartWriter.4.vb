' Draws dashed and solid vertical date markers inside one chart block and supplies the output
' helpers they rely on. WriteFinishDateLine places each date by its share of the block's day span,
' rescales that from giVMLWidth units to lTotalWidth, and writes VML straight to the current HTTP
' response. Every fragment goes through FormatForOutput, so gbForJavascript must be set before
' drawing. GetDecimal picks a decimal-place count for a value.
Imports System.Math
Imports seldenix.common.license
Imports System.Drawing
Imports System.Web

Partial Public Class VmlBarChartWriter

#Region "Global Variables"

#End Region

#Region "WriteFinishDateLine - writes finish date for a given block"
    ''' <summary>
    ''' Draws up to three markers: a dashed line for each threshold date and a solid labelled line
    ''' for the finish date. A marker appears only when its date falls strictly between
    ''' BlockStartDate and BlockFinishDate, so a date on a block edge is skipped.
    ''' </summary>
    Private Sub WriteFinishDateLine( _
    ByVal lTotalWidth, _
    ByVal lTextHeight, _
    ByVal lXLabelTextHeight, _
    ByVal lStartY, _
    ByVal lStopY, _
    ByVal BlockStartDate, _
    ByVal BlockFinishDate, _
    ByVal lBlockLeft, _
    ByVal lBlockWidth _
    )
        Dim lFinishDateX1
        Dim lFinishDateX2
        If Me.gsVMLThresholdStartDate <> "" AndAlso (CDate(Me.gsVMLThresholdStartDate) > CDate(BlockStartDate) And CDate(Me.gsVMLThresholdStartDate) < CDate(BlockFinishDate)) Then
            ' Block 1 Jan to 11 Jan (10 days), threshold 6 Jan (5 days), lBlockLeft 100,
            ' lBlockWidth 200 gives 100 + 5*200/10 = 200. With lTotalWidth 1000 and giVMLWidth 500
            ' that becomes 400, less 0.5 before CLng rounds. The strict date test means the
            ' day-count divisor is at least 1.
            lFinishDateX1 = CLng((lBlockLeft + (DateDiff(DateInterval.Day, CDate(BlockStartDate), CDate(Me.gsVMLThresholdStartDate)) * lBlockWidth) / DateDiff(DateInterval.Day, CDate(BlockStartDate), CDate(BlockFinishDate))) * lTotalWidth / Me.giVMLWidth - 0.5)
            lFinishDateX2 = lFinishDateX1
            HttpContext.Current.Response.Write(Me.FormatForOutput("<v:line title=""" & utils.FmtTime100(Me.gsVMLThresholdStartDate) & """ style=""position:absolute;"" strokecolor=""" & gsVMLAxisXColor & """ from=""" & lFinishDateX1 & "," & lStartY & """ to=""" & lFinishDateX2 & "," & lStopY & """ >" & vbCrLf))
            HttpContext.Current.Response.Write(Me.FormatForOutput("<v:stroke dashstyle=""LongDash""/>" & vbCrLf))
            HttpContext.Current.Response.Write(Me.FormatForOutput("</v:line>" & vbCrLf))
        End If

        If Me.gsVMLThresholdFinishDate <> "" AndAlso (CDate(Me.gsVMLThresholdFinishDate) > CDate(BlockStartDate) And CDate(Me.gsVMLThresholdFinishDate) < CDate(BlockFinishDate)) Then
            ' Same mapping for the threshold finish date. The empty-string check short-circuits
            ' before CDate, so an unset threshold draws nothing.
            lFinishDateX1 = CLng((lBlockLeft + (DateDiff(DateInterval.Day, CDate(BlockStartDate), CDate(Me.gsVMLThresholdFinishDate)) * lBlockWidth) / DateDiff(DateInterval.Day, CDate(BlockStartDate), CDate(BlockFinishDate))) * lTotalWidth / Me.giVMLWidth - 0.5)
            lFinishDateX2 = lFinishDateX1
            HttpContext.Current.Response.Write(Me.FormatForOutput("<v:line title=""" & utils.FmtTime100(Me.gsVMLThresholdFinishDate) & """ style=""position:absolute;"" strokecolor=""" & gsVMLAxisXColor & """ from=""" & lFinishDateX1 & "," & lStartY & """ to=""" & lFinishDateX2 & "," & lStopY & """ >" & vbCrLf))
            HttpContext.Current.Response.Write(Me.FormatForOutput("<v:stroke dashstyle=""LongDash""/>" & vbCrLf))
            HttpContext.Current.Response.Write(Me.FormatForOutput("</v:line>" & vbCrLf))
        End If

        ' No empty check here: gsVMLFinishdate is always converted, so it must hold a parsable
        ' date.
        If CDate(Me.gsVMLFinishdate) > CDate(BlockStartDate) And CDate(Me.gsVMLFinishdate) < CDate(BlockFinishDate) Then
            lFinishDateX1 = CLng((lBlockLeft + (DateDiff(DateInterval.Day, CDate(BlockStartDate), CDate(Me.gsVMLFinishdate)) * lBlockWidth) / DateDiff(DateInterval.Day, CDate(BlockStartDate), CDate(BlockFinishDate))) * lTotalWidth / Me.giVMLWidth - 0.5)
            lFinishDateX2 = lFinishDateX1
            HttpContext.Current.Response.Write(Me.FormatForOutput("<v:line style=""position:absolute;"" strokecolor=""" & gsVMLAxisXColor & """ from=""" & lFinishDateX1 & "," & lStartY & """ to=""" & lFinishDateX2 & "," & lStopY & """ >" & vbCrLf))
            HttpContext.Current.Response.Write(Me.FormatForOutput("</v:line>" & vbCrLf))
            ' The label box is 60 scaled units wide with its left edge 30 units before the line,
            ' which centres the text on it. Vertical sizes are scaled by 40000 / giVMLHeight, and
            ' the box starts half a text height above lStopY.
            HttpContext.Current.Response.Write(Me.FormatForOutput("<v:rect filled=""False"" stroked=""False"" align=center style=""position:absolute;left:" & CLng(lFinishDateX1 - (30 * lTotalWidth) / Me.giVMLWidth - 0.5) & ";top:" & CLng(lStopY - (lTextHeight / 2 * 40000) / Me.giVMLHeight - 0.5) & ";width:" & CLng((60 * lTotalWidth) / Me.giVMLWidth - 0.5) & "px;height:" & CLng((lXLabelTextHeight + lTextHeight) * 40000 / Me.giVMLHeight - 0.5) & "px;"">" & vbCrLf))
            HttpContext.Current.Response.Write(Me.FormatForOutput("    <v:textbox style=""FONT-SIZE: " & Me.giVMLTextFontSize & "px; COLOR: #000000; FONT-STYLE: regular; TEXT-ALIGN: center;"" inset=""1,1,1,1"">" & utils.FmtTime100(Me.gsVMLFinishdate) & "</v:textbox>" & vbCrLf))
            HttpContext.Current.Response.Write(Me.FormatForOutput("</v:rect>" & vbCrLf))
        End If
    End Sub
#End Region

#Region "Support functions"

    ''' <summary>
    ''' Fragments are encoded one at a time, so each must be complete on its own when
    ''' gbForJavascript is set.
    ''' </summary>
    Private Function FormatForOutput(ByVal sString As String) As String
        If Me.gbForJavascript Then
            FormatForOutput = utils.SJScriptStrEnc(sString & "")
        Else
            FormatForOutput = sString
        End If
    End Function

    ''' <summary>
    ''' Values of 1 or more get 2 places. Below 1, i grows from 2 until fNumber * 10^i reaches 100.
    ''' For 0.05: 5 at i=2, 50 at i=3, 500 at i=4, so the result is 4.
    ''' </summary>
    Private Function GetDecimal(ByVal fNumber As Double) As Integer
        Dim i As Integer
        If fNumber > 1 Or fNumber = 1 Then
            GetDecimal = 2
            Exit Function
        End If
        i = 2
        While fNumber * CDbl(Math.Pow(10, i)) < 100
            i = i + 1
        End While
        GetDecimal = i
    End Function
#End Region

End Class
