' Holds the settings and data for one VML bar chart as public instance fields: colours, legend
' texts, fonts, sizes, thresholds, display flags and parallel data arrays. Each public entry
' method may first set some display flags and then calls VMLDrawBarChart. Callers can change any
' field before calling an entry method. Flags an entry method sets are never reset, so they stay
' in effect for later calls on the same instance.
Imports System
Imports System.Web

Partial Public Class VmlBarChartWriter

    ''' <summary>
    ''' Fields declared without an As clause are Object-typed, and array fields like this one stay
    ''' Nothing until a caller assigns an array.
    ''' </summary>
    Public garrVMLLabel()
    Public gsVMLNormalColor = "#eeaa11"
    Public gsVMLOverTimeColor = "#ee0000"
    Public gsVMLNormalLegnd = "Normal"
    Public gsVMLOverTimeLegend = "OverLoad"
    Public garrVMLBarLabel()
    Public garrVMLData()
    Public garrVMLDataTips()
    Public garrVMLWeekEnd()
    ''' <summary>
    ''' Twelve default colours; any other group count goes beyond this list.
    ''' </summary>
    Public garrVMLGroupColor() = {"#33CC00", "#3399FF", "#FAEBD7", "#8A2BE2", "#7FFF00", "#BDB76B", _
        "#FFD700", "#CD5C5C", "#ADD8E6", "#FFFACD", "#FFA07A", "#FF00FF"}
    Public garrVMLGroupLegendText()
    Public garrVMLEstimateData()
    Public gsVMLEstimateColor As String = "#FF0000"
    Public gsVMLEstimateLegend As String = "Estimate"
    Public garrVMLUsedWorktimeData()
    Public gbVMLShowEstimateThreshold As Boolean = False
    Public gdblVMLEstimateThreshold As Double = 0
    Public gsVMLEstimateThresholdColor As String = "#0000FF"
    Public garrVMLLabelDate()
    Public giVMLDateSpan As Long = 7
    Public gsVMLFinishdate As String = ""
    Public gsVMLThresholdStartDate As String = ""
    Public gsVMLThresholdFinishDate As String = ""
    Public gbVMLShowFinishdateThreshold As Boolean = False
    Public gdblVMLFinishdateThreshold As Double = 0
    Public gsVMLUsedWorktimeColor As String = "#FFFF00"
    Public gsVMLUsedWorktimeLegend As String = "Used Worktime"
    Public garrVMLFinishedWorktimeData()
    Public gsVMLFinishedWorktimeColor As String = "#00FFFF"
    Public gsVMLFinishedWorktimeLegend As String = "Finished Worktime"
    Public garrVMLEstimateDataTips()
    Public garrVMLUsedWorktimeDataTips()
    Public garrVMLFinishedWorktimeDataTips()
    Public gbForJavascript As Boolean = False
    Public gbVMLShowLegend As Boolean = True
    Public gsVMLChartID = "chart1"
    Public giVMLWidth = 600
    Public giVMLHeight = 800
    Public gbVMLAdjustHeight = True
    Public gbVMLSplitOverload = False
    Public gbVMLAlertTooLow = False
    Public gbVMLAlertWeekEnd = False
    Public gbVMLShowBarText = False
    Public gbVMLDiffGroupColor = False
    Public gbVMLYReverse = False
    Public gsVMLFillColor = "#FFEABA"
    Public giVMLBorderWidth = 1
    Public gsVMLBorderColor = "#000000"
    Public gsVMLAxisXColor = "#000000"
    Public giVMLAxisXLabelNumberFormat = 3
    Public gsVMLAxisYColor = "#000000"
    Public giVMLAxisYTickspacing = 20
    Public gsVMLTitle = "OverLoad"
    Public gsVMLTextFontColor = "white"
    Public gsVMLTitleFontFamily = "Arial"
    Public giVMLTitleFontSize = 20
    Public giVMLTextFontSize = 11
    Public giVMLXYLabelFontSize = 12
    Public giVMLLegendFontSize = 11
    Public gsVMLXcoordinateText = "Worktime"
    Public gsVMLYcoordinateText = "Months"
    Public gsVMLLegendFontColor = "white"
    Public gfVMLStart = 0
    Public glVMLXLabelCount = 10
    Public gfVMLOverLoad = 8
    ''' <summary>
    ''' The R suffix makes this a Double literal, although the field has no declared type.
    ''' </summary>
    Public TooLowThreshold = 4.0R
    Public gsVMLTooLowColor = "#00BFFF"
    Public gsVMLTooLowSeries

    Private lVMLAdjustTop = -2000

    ''' <summary>
    ''' Draws with whatever flags are currently set; as a Function with no assignment to its result,
    ''' it returns Nothing.
    ''' </summary>
    Public Function VMLWriteBarChart()
        VMLDrawBarChart()
    End Function

    ''' <summary>
    ''' Leaves gbVMLAlertTooLow True afterwards, so a later VMLWriteBarChart on the same instance
    ''' also gets it.
    ''' </summary>
    Public Function VMLWriteBarChartShowTooLow()

        gbVMLAlertTooLow = True
        VMLDrawBarChart()

    End Function

    ''' <summary>
    ''' Matches VMLWriteOverLoadBarChart except that it sets gbVMLAlertTooLow False.
    ''' </summary>
    Public Function VMLWriteOverLoadBarChartNotShowTooLow()

        gbVMLAdjustHeight = True
        gbVMLSplitOverload = True

        gbVMLAlertTooLow = False
        gbVMLAlertWeekEnd = True

        VMLDrawBarChart()

    End Function

    ''' <summary>
    ''' Sets all four display flags True before drawing, overriding any earlier values.
    ''' </summary>
    Public Function VMLWriteOverLoadBarChart()

        gbVMLAdjustHeight = True
        gbVMLSplitOverload = True
        gbVMLAlertTooLow = True
        gbVMLAlertWeekEnd = True

        VMLDrawBarChart()

    End Function


End Class
