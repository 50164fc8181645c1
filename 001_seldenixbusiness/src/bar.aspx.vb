Imports System.Web
Imports seldenix.common.utils

''' <summary>
''' Writes bar charts straight into the current response as nested HTML tables. Bars are spacer
''' images stretched to a height scaled so the largest value fills GRAPH_HEIGHT. The Grid variants
''' also build a data table in bb and write it below the chart.
''' </summary>
Public Class ChartPage
    Inherits System.Web.UI.Page
    Private GRAPH_WIDTH As Integer = 450
    Private GRAPH_HEIGHT As Integer = 250
    Private GRAPH_BORDER As Integer = 5  'Side and bottom border
    ''' <summary>
    ''' No method changes this field; the Grid methods use a local spacer when they cap the bar width at 54.
    ''' </summary>
    Private GRAPH_SPACER As Integer = 2  'Space between bars
    Private TABLE_BORDER As Integer = 0

    ''' <summary>
    ''' HtmlEncode here leaves single quotes unchanged. Replacing them stops text from ending the
    ''' single-quoted attributes this page writes.
    ''' </summary>
    Private Function HtmlText(ByVal value As Object) As String
        Return HttpUtility.HtmlEncode(Convert.ToString(value)).Replace("'", "&#39;")
    End Function

    'Show Chart with a baseline at ZERO
    Function ShowChart(ByRef aValues, ByRef aLabels, ByRef strTitle, ByRef strXAxisLabel, ByRef strYAxisLabel)
        Dim iMaxValue As Integer
        Dim iStarHeight As Integer
        Dim i, iWidth As Integer
        ' UBound of an empty array is -1, so only an empty array reaches the "No Data" branch.
        If UBound(aValues) >= 0 Then
            iMaxValue = 0
            'Find the Maximum value in the Values() array
            For i = 0 To UBound(aValues)
                ' Integer.Parse throws on text that is not an integer or is outside the Integer
                ' range. Because the maximum starts at 0, negative values never raise it.
                If iMaxValue < Integer.Parse(aValues(i)) Then iMaxValue = Integer.Parse(aValues(i))
            Next
            ' If every value is 0 or negative, nothing at all is written, not even the title. The
            ' bar width is the Double result of the division, rounded when stored: 7 values give
            ' 450 / 7 - 2 = 62.29, stored as 62.
            If (iMaxValue <> 0) Then
                'Width of each bar
                iWidth = (GRAPH_WIDTH) / (UBound(aValues) + 1) - GRAPH_SPACER
                'Begin Graph Table
                HttpContext.Current.Response.Write("<TABLE BORDER='" & TABLE_BORDER & "' CELLSPACING='0' CELLPADDING='0'> ")
                HttpContext.Current.Response.Write("<TR>")
                HttpContext.Current.Response.Write("<TD COLSPAN='3' ALIGN='center'><H2> " & HtmlText(strTitle) & "</H2></TD> ")
                HttpContext.Current.Response.Write("</TR>")
                'Y Axis Label
                HttpContext.Current.Response.Write("<TR>")
                'Place Axis Label in its own table cell for styling
                HttpContext.Current.Response.Write("<TD VALIGN='center'><B>" & HtmlText(strYAxisLabel) & "</B></TD>")
                'Begin the Graph
                HttpContext.Current.Response.Write("<TD VALIGN='top'>")
                'Create a Separate "Table within a Table" to hold the Y Axis label
                HttpContext.Current.Response.Write("	<TABLE BORDER='" & TABLE_BORDER & "' CELLSPACING='0' CELLPADDING='0'>")
                'Max Value - Top Edge of the Graph
                HttpContext.Current.Response.Write("        <TR>")
                ' The spacer spans both rows and fixes the axis column at GRAPH_HEIGHT, so the
                ' maximum label sits at the top and 0 at the bottom.
                HttpContext.Current.Response.Write("			<TD ROWSPAN='2'><IMG SRC='../images/spacer.gif' BORDER='0' WIDTH='1' HEIGHT='" & GRAPH_HEIGHT & "'></TD>")
                HttpContext.Current.Response.Write("			<TD VALIGN='top' ALIGN='right'>" & iMaxValue & "&nbsp;</TD>")
                HttpContext.Current.Response.Write("		</TR>")
                'Zero Base Line - Lower edge of the graph
                HttpContext.Current.Response.Write("		<TR>")
                HttpContext.Current.Response.Write("			<TD VALIGN='bottom' ALIGN='right'>0&nbsp;</TD>")
                HttpContext.Current.Response.Write("		</TR>")
                'End Graph Y Axis Table
                HttpContext.Current.Response.Write("	</TABLE>")
                HttpContext.Current.Response.Write("</TD>")
                'The Graph Cell
                HttpContext.Current.Response.Write("<TD>")
                HttpContext.Current.Response.Write("	<TABLE BORDER='" & TABLE_BORDER & "' CELLSPACING='0' CELLPADDING='0'>")
                HttpContext.Current.Response.Write("		<TR>")
                'Black left border
                HttpContext.Current.Response.Write("			<TD VALIGN='bottom'><IMG SRC='../images/spacer_black.gif' BORDER='0' WIDTH='" & GRAPH_BORDER & "' HEIGHT='" & GRAPH_HEIGHT & "'></TD>")
                For i = 0 To UBound(aValues)
                    'Now iMaxValue corresponds to the height of GRAPH_HEIGHT
                    iStarHeight = Int((aValues(i) / iMaxValue) * GRAPH_HEIGHT)
                    ' The height is floored, so a value of 37 with a maximum of 80 gives 0.4625 ×
                    ' 250 = 115.6 and is drawn as 115. A result of 0 is raised to 1 pixel so the
                    ' column stays visible.
                    If iStarHeight = 0 Then iStarHeight = 1 'Always show at least 1 pixel
                    HttpContext.Current.Response.Write("<TD VALIGN='bottom'><IMG SRC='../images/spacer.gif' BORDER='0' WIDTH='" & GRAPH_SPACER & "' HEIGHT='1'></TD>")
                    HttpContext.Current.Response.Write("<TD VALIGN='bottom'><IMG SRC='../images/spacer_red.gif' BORDER='0' WIDTH='" & iWidth & "' HEIGHT='" & iStarHeight & "' ALT='" & aValues(i) & "'></TD>")
                Next
                HttpContext.Current.Response.Write("</TR>")
                'Graph base (X Axis)
                HttpContext.Current.Response.Write("<TR>")
                ' The column span 2n + 1 covers the left border plus a spacer and a bar per value.
                ' With 4 values of width 110, the axis is 5 + 4 × 112 = 453 pixels wide.
                HttpContext.Current.Response.Write("<TD COLSPAN='" & 2 * (UBound(aValues) + 1) + 1 & "'><IMG SRC='../images/spacer_black.gif' BORDER='0' WIDTH='" & GRAPH_BORDER + (UBound(aValues) + 1) * (iWidth + GRAPH_SPACER) & "' HEIGHT='" & GRAPH_BORDER & "'></TD>")
                HttpContext.Current.Response.Write("</TR>")
                'Display X Axis Category Labels
                If IsArray(aLabels) Then
                    HttpContext.Current.Response.Write("<TR>")
                    ' These empty cells keep the label row in step with the bar row: one cell for
                    ' the border, then a spacer and a label for each value. aLabels needs at least
                    ' as many entries as aValues.
                    HttpContext.Current.Response.Write("		<TD><!-- Spacing for Left Border Column --></TD>")
                    For i = 0 To UBound(aValues)
                        HttpContext.Current.Response.Write("<TD><!-- Spacing for Spacer Column --></TD>")
                        HttpContext.Current.Response.Write("	<TD ALIGN='center'>" & HtmlText(aLabels(i)) & "</TD>")
                    Next
                    HttpContext.Current.Response.Write("</TR>")
                End If
                'End Graph Table
                HttpContext.Current.Response.Write("</TABLE>")
                'End Graph Cell
                HttpContext.Current.Response.Write("</TD>")
                HttpContext.Current.Response.Write("</TR>")
                HttpContext.Current.Response.Write("<TR>")
                HttpContext.Current.Response.Write("<TD COLSPAN='2'><!-- Place holder for X Axis label centering--></TD>")
                HttpContext.Current.Response.Write("<TD ALIGN='center'><BR><B>" & HtmlText(strXAxisLabel) & "</B></TD>")
                HttpContext.Current.Response.Write("</TR>")
                HttpContext.Current.Response.Write("</TABLE>")

            End If
        Else
            ' Only the title and "No Data" are written, so the page still shows which chart is
            ' empty.
            HttpContext.Current.Response.Write("<h2>" & HtmlText(strTitle) & "</h2>" & vbCrLf)
            HttpContext.Current.Response.Write("No Data" & vbCrLf)
        End If
    End Function

    ''' <summary>
    ''' Same chart as ShowChart but with an arrowed axis, bars capped at 54 pixels wide, and a data
    ''' table of each label and value plus the overall total below it.
    ''' </summary>
    Function ShowChartGrid(ByRef aValues, ByRef aLabels, ByRef strTitle, ByRef strXAxisLabel, ByRef strYAxisLabel)
        Dim iMaxValue As Integer
        Dim iStarHeight As Integer
        Dim i, iWidth As Integer
        Dim aa
        Dim iSpacer As Integer = GRAPH_SPACER

        Dim bb As Object
        Dim xx As Integer
        If UBound(aValues) >= 0 Then
            xx = 0

            iMaxValue = 0
            'Find the Maximum value in the Values() array
            For i = 0 To UBound(aValues)
                ' This is a late-bound addition of each value for the total in the footer row.
                ' Values 3, 5 and 2 give 10.
                xx += aValues(i)
                If iMaxValue < Integer.Parse(aValues(i)) Then iMaxValue = Integer.Parse(aValues(i))

                ' Even-indexed rows get class td1 and odd rows an empty class, so the rows
                ' alternate.
                If i Mod 2 = 0 Then
                    aa = "td1"
                Else
                    aa = ""
                End If

                ' The header row is started only on the first pass, so bb always begins with it.
                ' The totals row is appended after the last value.
                If i = 0 Then
                    bb = "<tr class=""tdtitle"" valign=""bottom"">" & vbCrLf
                    bb &= "	<td  align=middle>" & HtmlText(strXAxisLabel) & "</td>" & vbCrLf
                    bb &= "	<td  align=middle>" & HtmlText(strYAxisLabel) & "</td>" & vbCrLf
                    bb &= "</tr>"
                End If
                bb &= "<tr class='" & aa & "' id='td')"">" & vbCrLf
                bb &= "	<td  align=middle>" & dealEmptyStr(HtmlText(aLabels(i))) & "</td>" & vbCrLf
                bb &= "	<td  align=middle>" & dealEmptyStr(aValues(i)) & "</td>" & vbCrLf
                bb &= "</tr>"

                If i = UBound(aValues) Then
                    bb &= "	<tr class=""tdtitle"" valign=""bottom"">" & vbCrLf
                    bb &= "	<td  align=middle> " & getRes("preport", "label_count_sum") & "</td>" & vbCrLf
                    bb &= "	<td  align=middle>" & xx & "</td>" & vbCrLf
                    bb &= "</tr>"
                End If
            Next
            If (iMaxValue <> 0) Then
                'Width of each bar
                If (UBound(aValues) + 1) = 0 Then
                Else
                    iWidth = (GRAPH_WIDTH) / (UBound(aValues) + 1) - GRAPH_SPACER
                End If
                If iWidth > 54 Then
                    ' This sets the spacing for this chart only; the field keeps its value for
                    ' later charts. With 3 values each slot is 450 / 3 = 150, so the bar
                    ' becomes 54 and the spacer 150 - 58 = 92.
                    iSpacer = (GRAPH_WIDTH) / (UBound(aValues) + 1) - 58
                    iWidth = 54
                End If
                'Begin Graph Table
                HttpContext.Current.Response.Write("<link rel='stylesheet' type='text/css' href='../main.css'>")
                HttpContext.Current.Response.Write("<TABLE BORDER='" & TABLE_BORDER & "' CELLSPACING='0' CELLPADDING='0'>")
                HttpContext.Current.Response.Write("<TR>")
                HttpContext.Current.Response.Write("	<TD COLSPAN='3' ALIGN='center'><H2>" & HtmlText(strTitle) & "</H2></TD>")
                HttpContext.Current.Response.Write("</TR>")
                'Y Axis Label
                HttpContext.Current.Response.Write("<TR>")
                'Place Axis Label in its own table cell for styling
                HttpContext.Current.Response.Write("<TD VALIGN='center'><B>" & HtmlText(strYAxisLabel) & "</B></TD>")
                'Begin the Graph
                HttpContext.Current.Response.Write("<TD VALIGN='top'>")
                'Create a Separate "Table within a Table" to hold the Y Axis label
                HttpContext.Current.Response.Write("	<TABLE BORDER='" & TABLE_BORDER & "' CELLSPACING='0' CELLPADDING='0'>")
                'Max Value - Top Edge of the Graph
                HttpContext.Current.Response.Write("		<TR>")
                HttpContext.Current.Response.Write("			<TD ROWSPAN='2'><IMG SRC='../images/spacer.gif' BORDER='0' WIDTH='1' HEIGHT='" & GRAPH_HEIGHT & "'>")
                HttpContext.Current.Response.Write("			</TD>")
                HttpContext.Current.Response.Write("			<TD VALIGN='top' ALIGN='right'>" & iMaxValue & "&nbsp;</TD>")
                HttpContext.Current.Response.Write("		</TR>")
                'Zero Base Line - Lower edge of the graph
                HttpContext.Current.Response.Write("		<TR>")
                HttpContext.Current.Response.Write("			<TD VALIGN='bottom' ALIGN='right'>0&nbsp;</TD>")
                HttpContext.Current.Response.Write("		</TR>")
                'End Graph Y Axis Table
                HttpContext.Current.Response.Write("	</TABLE>")
                HttpContext.Current.Response.Write("</TD>")

                'The Graph Cell
                HttpContext.Current.Response.Write("<TD>")
                HttpContext.Current.Response.Write("	<TABLE BORDER='" & TABLE_BORDER & "' CELLSPACING='0' CELLPADDING='0'>")
                ' This single-cell row puts the arrow above the left border column, at the top of
                ' the y axis.
                HttpContext.Current.Response.Write("		<TR><TD><IMG SRC='../images/triangle_topward.gif' BORDER='0' ></TD></TR>")
                HttpContext.Current.Response.Write("		<TR>")
                'Black left border
                HttpContext.Current.Response.Write("			<TD ALIGN='center' VALIGN='bottom'><IMG SRC='../images/spacer_black.gif' BORDER='0' WIDTH='" & GRAPH_BORDER & "' HEIGHT='" & GRAPH_HEIGHT & "'></TD>")
                ' Here the bar comes before its spacer, the reverse of ShowChart. The label loop
                ' below uses the same order so each label stays under its bar.
                For i = 0 To UBound(aValues)
                    'Now iMaxValue corresponds to the height of GRAPH_HEIGHT
                    iStarHeight = Int((aValues(i) / iMaxValue) * GRAPH_HEIGHT)
                    If iStarHeight = 0 Then iStarHeight = 1 'Always show at least 1 pixel
                    HttpContext.Current.Response.Write("<TD VALIGN='bottom'><IMG SRC='../images/spacer_hardred.gif' BORDER='0' WIDTH='" & iWidth & "' HEIGHT='" & iStarHeight & "' ALT='" & aValues(i) & "'></TD>")

                    HttpContext.Current.Response.Write("<TD VALIGN='bottom'><IMG SRC='../images/spacer.gif' BORDER='0' WIDTH='" & iSpacer & "' HEIGHT='1'></TD>")
                Next
                HttpContext.Current.Response.Write("</TR>")
                'Graph base (X Axis) 
                HttpContext.Current.Response.Write("<TR>")
                ' The span covers the border column and a bar and spacer per value, and 100%
                ' stretches the axis across them. The extra cell after it holds the arrow at the
                ' end of the axis.
                HttpContext.Current.Response.Write("<TD COLSPAN='" & 2 * (UBound(aValues) + 1) + 1 & "'><IMG SRC='../images/spacer_black.gif' BORDER='0' WIDTH='100%' HEIGHT='" & GRAPH_BORDER & "'></TD>")
                HttpContext.Current.Response.Write("<TD><IMG SRC='../images/triangle_rightward.gif' BORDER='0' ></TD>")
                HttpContext.Current.Response.Write("</TR>")

                'Display X Axis Category Labels
                If IsArray(aLabels) Then
                    HttpContext.Current.Response.Write("<TR>")
                    HttpContext.Current.Response.Write("		<TD><!-- Spacing for Left Border Column --></TD>")
                    For i = 0 To UBound(aValues)
                        HttpContext.Current.Response.Write("<TD ALIGN='center'>" & HtmlText(aLabels(i)) & "</TD>")
                        HttpContext.Current.Response.Write("<TD><!-- Spacing for Spacer Column --></TD>")
                    Next
                    HttpContext.Current.Response.Write("</TR>")
                End If
                'End Graph Table
                HttpContext.Current.Response.Write("</TABLE>")

                'End Graph Cell
                HttpContext.Current.Response.Write("</TD>")
                HttpContext.Current.Response.Write("</TR>")
                HttpContext.Current.Response.Write("<TR>")
                HttpContext.Current.Response.Write("<TD COLSPAN='2'><!-- Place holder for X Axis label centering--></TD>")
                HttpContext.Current.Response.Write("<TD ALIGN='center'><BR><B>" & HtmlText(strXAxisLabel) & "</B></TD>")
                HttpContext.Current.Response.Write("</TR>")
                HttpContext.Current.Response.Write("</TABLE>")
                HttpContext.Current.Response.Write("<br>")
                HttpContext.Current.Response.Write("<TABLE width='80%' border='1' borderColorDark='#ffffff' bordercolorlight='Navy' class='tb1' cellPadding='1' cellSpacing='0' align='center'>")
                ' The data table is written only when the chart is drawn. With a zero maximum,
                ' neither appears.
                HttpContext.Current.Response.Write(bb)
                HttpContext.Current.Response.Write("</TABLE>")
            End If
        Else
            HttpContext.Current.Response.Write("<h2>" & HtmlText(strTitle) & "</h2>" & vbCrLf)
            HttpContext.Current.Response.Write("No Data" & vbCrLf)
        End If
    End Function

    ''' <summary>
    ''' Draws stacked bars. aValues holds each category's total and sets the scale and the maximum
    ''' label. aBars(series, category) holds the parts, drawn with images named spacer_ plus the
    ''' matching aColors entry.
    ''' </summary>
    Function ShowStackedBarChart(ByRef aValues, ByRef aLabels, ByRef strTitle, ByRef strXAxisLabel, ByRef strYAxisLabel, ByRef aColors, ByRef aToolTip, ByRef aBars)
        Dim iMaxValue As Integer
        Dim iBarHeight()
        Dim i, j, k, iWidth, iBlackBarHeight, iLabelWidth As Integer

        If UBound(aValues) >= 0 Then
            iMaxValue = 0
            'Find the Maximum value in the Values() array
            For i = 0 To UBound(aValues)
                If iMaxValue < Integer.Parse(aValues(i)) Then iMaxValue = Integer.Parse(aValues(i))
            Next

            ' This gives iBarHeight one slot per color. Slots are filled per series and reused for
            ' every category.
            If iMaxValue <> 0 Then
                'Size iBarHeight array to size of Colors array
                ReDim Preserve iBarHeight(UBound(aColors))
                'Width of each bar
                iWidth = (GRAPH_WIDTH) / (UBound(aValues) + 1) - GRAPH_SPACER

                HttpContext.Current.Response.Write("<TABLE BORDER='" & TABLE_BORDER & "' CELLSPACING='0' CELLPADDING='0'>")
                HttpContext.Current.Response.Write("  <TR>")
                HttpContext.Current.Response.Write("     <TD COLSPAN='3' ALIGN='center'><H2>" & HtmlText(strTitle) & "</H2></TD>")
                HttpContext.Current.Response.Write("  </TR>")
                HttpContext.Current.Response.Write("<TR>")
                'Place Axis Label in its own table cell for styling
                HttpContext.Current.Response.Write("<TD VALIGN='center'><B>" & HtmlText(strYAxisLabel) & "</B></TD>")
                'Begin the Graph
                HttpContext.Current.Response.Write("<TD VALIGN='top'>")
                'Create a Separate "Table within a Table" to hold the Y Axis label
                HttpContext.Current.Response.Write("<TABLE BORDER='" & TABLE_BORDER & "' CELLSPACING='0' CELLPADDING='0'>")
                'Max Value - Top Edge of the Graph
                HttpContext.Current.Response.Write("   <TR>")
                HttpContext.Current.Response.Write("      <TD ROWSPAN='2'><IMG SRC='../images/spacer.gif' BORDER='0'")
                HttpContext.Current.Response.Write("         WIDTH='1' HEIGHT='" & GRAPH_HEIGHT & "'></TD>")
                HttpContext.Current.Response.Write("      <TD VALIGN='top' ALIGN='right'>" & iMaxValue & "&nbsp;</TD>")
                HttpContext.Current.Response.Write("   </TR>")
                'Zero Base Line - Lower edge of the graph
                HttpContext.Current.Response.Write("   <TR>")
                HttpContext.Current.Response.Write("      <TD VALIGN='bottom' ALIGN='right'>0&nbsp;</TD>")
                HttpContext.Current.Response.Write("   </TR>")
                'End Graph Y Axis Table
                HttpContext.Current.Response.Write("</TABLE>")
                HttpContext.Current.Response.Write("</TD>")

                'The Graph Cell
                HttpContext.Current.Response.Write("<TD>")
                'Place the graph on a relatively positioned div tag so the bars
                'can have absolute coordinates within the div.
                HttpContext.Current.Response.Write("<DIV STYLE='position:relative;left:0;top:0'>")
                HttpContext.Current.Response.Write("<TABLE BORDER='" & TABLE_BORDER & "' CELLSPACING='0' CELLPADDING='0'")
                HttpContext.Current.Response.Write("   STYLE='position:relative;left:0;top:0'>")
                'Draw the Graph
                HttpContext.Current.Response.Write("   <TR>")
                'Draw Black left border
                HttpContext.Current.Response.Write("      <TD VALIGN='bottom'><IMG SRC='../images/spacer_black.gif'")
                HttpContext.Current.Response.Write("         BORDER='0' WIDTH='" & GRAPH_BORDER & "'")
                HttpContext.Current.Response.Write("         HEIGHT='" & GRAPH_HEIGHT & "'></TD>")
                ' Each category gets a spacer cell and an empty bottom-aligned cell. The visible
                ' bars are the absolutely positioned images written inside it.
                For i = 0 To UBound(aValues)
                    'Now iMaxValue corresponds to the height of GRAPH_HEIGHT
                    iBlackBarHeight = Int((aValues(i) / iMaxValue) * GRAPH_HEIGHT)
                    'Always show at least 1 pixel
                    If iBlackBarHeight = 0 Then iBlackBarHeight = 1
                    'Draw Spacer
                    HttpContext.Current.Response.Write("<TD VALIGN='bottom'><IMG SRC='../images/spacer.gif' BORDER='0'")
                    HttpContext.Current.Response.Write("     WIDTH='" & GRAPH_SPACER & "' HEIGHT='1'></TD>")
                    HttpContext.Current.Response.Write("  <TD VALIGN='bottom'>")
                    'Add together all the stacked values to determine the difference
                    'between the bars.

                    'The bars need to be placed on absolutely positioned img tags
                    'so that they lay on top of each other.  z-index is used to
                    'Control the layering, so we need to make sure to draw the 
                    'smallest bar last and make the z-index increase sequentially
                    'for the sequence of bars being stacked.
                    k = 0
                    ' Only colors 0 to UBound(aColors) - 1 are drawn, and series j reads aBars(j +
                    ' 1, i). So the first upper bound of aBars must be at least UBound(aColors),
                    ' and aToolTip needs an entry for every j drawn.
                    For j = 0 To UBound(aColors) - 1
                        'Figure the bar height in pixels so bars will be 
                        'stacked on top of each other.
                        iBarHeight(j) = k + Int((aBars(j + 1, i) / iMaxValue) * GRAPH_HEIGHT)
                        ' Heights are cumulative. Each image starts at the bottom and is as tall
                        ' as this series plus all earlier ones, so later images are taller and
                        ' only their upper part shows. With a maximum of 100 and series values 20
                        ' and 30, the heights are 50 and 50 + 75 = 125 pixels.
                        HttpContext.Current.Response.Write("<IMG SRC='../images/spacer_" & aColors(j) & ".gif'")
                        ' The offset uses the literals 2 and 6, not GRAPH_SPACER and GRAPH_BORDER,
                        ' so changing those fields does not move the stacked images. With iWidth
                        ' 110, the third bar (i = 2) is placed at 112 × 2 + 6 = 230.
                        HttpContext.Current.Response.Write("STYLE = 'position:absolute; Left:" & ((iWidth + 2) * i + 6) & ";")
                        ' z-index falls as j rises, so the first and shortest image sits on top
                        ' and each taller one shows only above it. With UBound(aColors) = 2, the
                        ' two images get z-index 2 and 1.
                        HttpContext.Current.Response.Write(" bottom:-1; z-index:" & (UBound(aColors) - j) & " BORDER='0'")
                        HttpContext.Current.Response.Write(" WIDTH='" & iWidth & "' HEIGHT='" & iBarHeight(j) & "'")
                        HttpContext.Current.Response.Write(" ALT='" & aBars(j + 1, i) & vbTab & HtmlText(aToolTip(j)) & "'>")
                        k = iBarHeight(j)
                    Next
                Next
                HttpContext.Current.Response.Write("</TR>")
                HttpContext.Current.Response.Write("</TABLE>")
                HttpContext.Current.Response.Write("</DIV>")
                'Graph base (X Axis)
                HttpContext.Current.Response.Write("   <TABLE BORDER='" & TABLE_BORDER & "' CELLSPACING='0' CELLPADDING='0'>")
                HttpContext.Current.Response.Write("   <TR>")
                ' A single cell spans all categories, so the axis is one image as wide as the
                ' border plus every bar and spacer.
                HttpContext.Current.Response.Write("      <TD COLSPAN='" & (UBound(aValues) + 1) & "'><IMG SRC='../images/spacer_black.gif'")
                HttpContext.Current.Response.Write("WIDTH = '" & GRAPH_BORDER + ((UBound(aValues) + 1) * (iWidth + GRAPH_SPACER)) & "'")
                HttpContext.Current.Response.Write("         HEIGHT='" & GRAPH_BORDER & "' BORDER='0'></TD>")
                HttpContext.Current.Response.Write("   </TR>")

                'Display X Axis Category Labels
                If IsArray(aLabels) Then
                    HttpContext.Current.Response.Write("<TR>")
                    'Figure out how wide each X Axis Label is so they 
                    'will align with the bars on the chart
                    For i = 0 To UBound(aValues)
                        ' Each label gets an equal share of the axis width so the labels line up
                        ' with the bars. With 4 bars of 110: (5 + 4 × 112) / 4 = 113.25, stored as
                        ' 113.
                        iLabelWidth = (GRAPH_BORDER + ((UBound(aValues) + 1) * (iWidth + GRAPH_SPACER))) / (UBound(aValues) + 1)
                        iLabelWidth = Int(Math.Round(CDec(iLabelWidth)))
                        HttpContext.Current.Response.Write("<TD WIDTH='" & iLabelWidth & "' ALIGN='center'>" & HtmlText(aLabels(i)) & "</TD>")
                    Next
                    HttpContext.Current.Response.Write("</TR>")
                End If

                'End Graph Table
                HttpContext.Current.Response.Write("</TABLE>")
                'End Graph Cell
                HttpContext.Current.Response.Write("</TD>")
                HttpContext.Current.Response.Write("</TR>")
                HttpContext.Current.Response.Write("</TABLE>")
            End If
        Else
            HttpContext.Current.Response.Write("<h2>" & HtmlText(strTitle) & "</h2>" & vbCrLf)
            HttpContext.Current.Response.Write("No Data" & vbCrLf)
        End If
    End Function

    ''' <summary>
    ''' Stacked chart with arrowed axes, bars capped at 54 pixels, and a data table below. The table
    ''' shows a swatch and a column per series, per-category totals, per-series totals and a grand
    ''' total.
    ''' </summary>
    Function ShowStackedBarChartGrid(ByRef aValues, ByRef aLabels, ByRef strTitle, ByRef strXAxisLabel, ByRef strYAxisLabel, ByRef aColors, ByRef aToolTip, ByRef aBars)
        Dim iMaxValue As Integer
        Dim iBarHeight()
        Dim i, j, k, iWidth, iBlackBarHeight, ii, iLabelWidth As Integer
        Dim bb As Object
        Dim aa As Object
        Dim xx As Integer
        Dim yy() As Integer
        Dim iSpacer As Integer = GRAPH_SPACER
        If UBound(aValues) >= 0 Then

            iMaxValue = 0

            xx = 0
            ' yy(i) is the total of series i over every category. Integer.Parse runs on every
            ' cell, including row 0, so each cell must hold integer text or the call throws before
            ' anything is written.
            ReDim yy(UBound(aBars))
            For i = 0 To UBound(aBars)
                For j = 0 To UBound(aBars, 2)
                    yy(i) += Integer.Parse(aBars(i, j))
                Next
            Next

            'Find the Maximum value in the Values() array
            For i = 0 To UBound(aBars, 2)
                ' The loop runs over the second dimension of aBars, but it also reads aValues(i)
                ' and adds the footer row only when i = UBound(aValues). Both therefore need the
                ' same upper bound, or the totals row is never written.
                j = 0
                ii = 0

                If iMaxValue < Integer.Parse(aValues(i)) Then iMaxValue = Integer.Parse(aValues(i))
                If i Mod 2 = 0 Then
                    aa = "td1"
                Else
                    aa = ""
                End If
                If i = 0 Then
                    bb = "<tr class=""tdtitle"" valign=""bottom"">" & vbCrLf
                    bb &= "	<td  align=middle>" & HtmlText(strXAxisLabel) & "</td>" & vbCrLf
                    ' Header columns come from aToolTip(1) onward and data columns from aBars(1)
                    ' onward, so UBound(aToolTip) must equal UBound(aBars) for the columns to line
                    ' up. Column j shows aColors(j - 1), the same color the chart uses for series
                    ' j.
                    For j = 1 To UBound(aToolTip)
                        bb &= "	<td  align=middle>" & HtmlText(aToolTip(j)) & "</td>" & vbCrLf
                    Next
                    bb &= "	<td  align=middle>" & getRes("preport", "label_count_sum") & "</td>" & vbCrLf
                    bb &= "</tr>"
                    bb &= "<tr class=""td"" valign=""bottom"">" & vbCrLf
                    bb &= "	<td  align=middle> &nbsp; </td>" & vbCrLf
                    For j = 1 To UBound(aToolTip)
                        bb &= "	<td  align=middle><IMG SRC=""../images/spacer_" & aColors(j - 1) & ".gif"" WIDTH=54 HEIGHT=16 ></td>" & vbCrLf
                    Next
                    bb &= "	<td  align=middle> &nbsp;  </td>" & vbCrLf
                    bb &= "</tr>"
                End If
                bb &= "<tr class='" & aa & "' id='td')"">" & vbCrLf
                bb &= "	<td  align=middle>" & dealEmptyStr(HtmlText(aLabels(i))) & "</td>" & vbCrLf
                ' ii is this category's total over series 1 to UBound(aBars). Row 0 of aBars is
                ' not shown or added here, although it is parsed into yy above. xx collects these
                ' totals for the grand total cell.
                For j = 1 To UBound(aBars)
                    ii += aBars(j, i)
                    bb &= "	<td  align=middle>" & aBars(j, i) & "</td>" & vbCrLf
                Next
                bb &= "	<td  align=middle>" & ii & "</td>" & vbCrLf
                bb &= "</tr>"
                xx += ii

                If i = UBound(aValues) Then
                    bb &= "	<tr class=""tdtitle"" valign=""bottom"">" & vbCrLf
                    bb &= "	<td  align=middle>" & getRes("preport", "label_count_sum") & "</td>" & vbCrLf
                    For j = 1 To UBound(aBars)
                        bb &= "	<td  align=middle>" & yy(j) & "</td>" & vbCrLf
                    Next
                    bb &= "	<td  align=middle>" & xx & "</td>" & vbCrLf
                    bb &= "</tr>"
                End If


            Next
            If (iMaxValue <> 0) Then
                'Size iBarHeight array to size of Colors array
                ReDim Preserve iBarHeight(UBound(aColors))
                'Width of each bar
                iWidth = (GRAPH_WIDTH) / (UBound(aValues) + 1) - GRAPH_SPACER
                If iWidth > 54 Then
                    ' Bars wider than 54 pixels are capped and the rest of each slot goes to the
                    ' spacer of this chart only; the field keeps its value for later calls.
                    ' With 3 values the spacer becomes 150 - 54 = 96.
                    iSpacer = (GRAPH_WIDTH) / (UBound(aValues) + 1) - 54
                    iWidth = 54
                End If

                HttpContext.Current.Response.Write("<link rel='stylesheet' type='text/css' href='../main.css'>")
                HttpContext.Current.Response.Write("<TABLE BORDER='" & TABLE_BORDER & "' CELLSPACING='0' CELLPADDING='0'>")
                HttpContext.Current.Response.Write("<TR>")
                HttpContext.Current.Response.Write("<TD COLSPAN='3' ALIGN='center'><H2>" & HtmlText(strTitle) & "</H2></TD>")
                HttpContext.Current.Response.Write("</TR>")
                HttpContext.Current.Response.Write("<TR>")
                'Place Axis Label in its own table cell for styling
                HttpContext.Current.Response.Write("<TD VALIGN='center'><B>" & HtmlText(strYAxisLabel) & "</B></TD>")
                'Begin the Graph
                HttpContext.Current.Response.Write("<TD VALIGN='top'>")
                'Create a Separate "Table within a Table" to hold the Y Axis label
                HttpContext.Current.Response.Write("<TABLE BORDER='" & TABLE_BORDER & "' CELLSPACING='0' CELLPADDING='0'>")
                'Max Value - Top Edge of the Graph
                HttpContext.Current.Response.Write("   <TR>")
                HttpContext.Current.Response.Write("      <TD ROWSPAN='2'><IMG SRC='../images/spacer.gif' BORDER='0'")
                HttpContext.Current.Response.Write("         WIDTH='1' HEIGHT='" & GRAPH_HEIGHT & "'></TD>")
                HttpContext.Current.Response.Write("      <TD VALIGN='top' ALIGN='right'>" & iMaxValue & "&nbsp;</TD>")
                HttpContext.Current.Response.Write("   </TR>")
                'Zero Base Line - Lower edge of the graph
                HttpContext.Current.Response.Write("   <TR>")
                HttpContext.Current.Response.Write("      <TD VALIGN='bottom' ALIGN='right'>0&nbsp;</TD>")
                HttpContext.Current.Response.Write("   </TR>")
                'End Graph Y Axis Table
                HttpContext.Current.Response.Write("</TABLE>")
                HttpContext.Current.Response.Write("</TD>")

                'The Graph Cell
                HttpContext.Current.Response.Write("<TD>")
                'Place the graph on a relatively positioned div tag so the bars
                'can have absolute coordinates within the div.
                HttpContext.Current.Response.Write("<DIV STYLE='position:relative;left:0;top:0'>")
                HttpContext.Current.Response.Write(" <TABLE BORDER='" & TABLE_BORDER & "' CELLSPACING='0' CELLPADDING='0'")
                HttpContext.Current.Response.Write("   STYLE='position:relative;left:0;top:0'>")
                HttpContext.Current.Response.Write("   <TR><TD><IMG SRC='../images/triangle_topward.gif' BORDER='0' ></TD></TR>")
                HttpContext.Current.Response.Write("   <TR>")
                'Draw Black left border
                HttpContext.Current.Response.Write("      <TD ALIGN='center' VALIGN='bottom'><IMG SRC='../images/spacer_black.gif'")
                HttpContext.Current.Response.Write("         BORDER='0' WIDTH='" & GRAPH_BORDER & "'")
                HttpContext.Current.Response.Write("         HEIGHT='" & GRAPH_HEIGHT & "'></TD>")
                For i = 0 To UBound(aValues)
                    'Now iMaxValue corresponds to the height of GRAPH_HEIGHT
                    iBlackBarHeight = Int((aValues(i) / iMaxValue) * GRAPH_HEIGHT)
                    'Always show at least 1 pixel
                    If iBlackBarHeight = 0 Then iBlackBarHeight = 1
                    'Draw Spacer
                    HttpContext.Current.Response.Write(" <TD VALIGN='bottom'><IMG SRC='../images/spacer.gif' BORDER='0'")
                    HttpContext.Current.Response.Write("    WIDTH='" & iSpacer & "' HEIGHT='1'></TD>")
                    HttpContext.Current.Response.Write("  <TD VALIGN='bottom'>")
                    'Add together all the stacked values to determine the difference
                    'between the bars.

                    'The bars need to be placed on absolutely positioned img tags
                    'so that they lay on top of each other.  z-index is used to
                    'Control the layering, so we need to make sure to draw the 
                    'smallest bar last and make the z-index increase sequentially
                    'for the sequence of bars being stacked.
                    k = 0
                    For j = 0 To UBound(aColors) - 1
                        'Figure the bar height in pixels so bars will be 
                        'stacked on top of each other.
                        iBarHeight(j) = k + Int((aBars(j + 1, i) / iMaxValue) * GRAPH_HEIGHT)
                        HttpContext.Current.Response.Write(" <IMG SRC='../images/spacer_" & aColors(j) & ".gif'")
                        HttpContext.Current.Response.Write(" STYLE = 'position:absolute; Left:" & ((iWidth + 2) * i + 6) & ";")
                        HttpContext.Current.Response.Write(" bottom:-1; z-index:" & (UBound(aColors) - j) & " BORDER='0'")
                        HttpContext.Current.Response.Write(" WIDTH='" & iWidth & "' HEIGHT='" & iBarHeight(j) & "'")
                        ' The tooltip index j + 1 matches the header column of the same series in
                        ' the data table.
                        HttpContext.Current.Response.Write(" ALT='" & aBars(j + 1, i) & vbTab & HtmlText(aToolTip(j + 1)) & "'>" & vbCrLf)
                        k = iBarHeight(j)
                    Next
                Next
                HttpContext.Current.Response.Write("   </TR>")
                HttpContext.Current.Response.Write("   </TABLE>")
                HttpContext.Current.Response.Write("</DIV>")
                'Graph base (X Axis)
                HttpContext.Current.Response.Write("   <TABLE BORDER='" & TABLE_BORDER & "' CELLSPACING='0' CELLPADDING='0'>")
                HttpContext.Current.Response.Write("   <TR>")
                HttpContext.Current.Response.Write("      <TD COLSPAN='" & (UBound(aValues) + 1) & "'><IMG SRC='../images/spacer_black.gif'")
                HttpContext.Current.Response.Write("WIDTH = '" & GRAPH_BORDER + ((UBound(aValues) + 1) * (iWidth + iSpacer)) & "'")
                HttpContext.Current.Response.Write("         HEIGHT='" & GRAPH_BORDER & "' BORDER='0'></TD>")
                HttpContext.Current.Response.Write("      <TD><IMG SRC='../images/triangle_rightward.gif' BORDER='0' ></TD>   ")
                HttpContext.Current.Response.Write("   </TR>")
                HttpContext.Current.Response.Write("   </TABLE>")

                'Display X Axis Category Labels
                HttpContext.Current.Response.Write("<TABLE BORDER='" & TABLE_BORDER & "' CELLSPACING='0' CELLPADDING='0'>")
                If IsArray(aLabels) Then
                    HttpContext.Current.Response.Write(" <TR WIDTH='" & (UBound(aValues) + 1) * (iWidth + iSpacer) & "'>")
                    'Figure out how wide each X Axis Label is so they 
                    'will align with the bars on the chart
                    For i = 0 To UBound(aValues)
                        iLabelWidth = (GRAPH_BORDER + ((UBound(aValues) + 1) * (iWidth + iSpacer))) / (UBound(aValues) + 1)
                        iLabelWidth = Int(Math.Round(CDec(iLabelWidth)))
                        ' Cells are iWidth + 2 wide, the same step used between the bar offsets,
                        ' so each label sits under its bar.
                        HttpContext.Current.Response.Write(" <TD WIDTH='" & iWidth + 2 & "' ALIGN='center'>" & HtmlText(aLabels(i)) & "</TD>")
                    Next
                    HttpContext.Current.Response.Write(" </TR>")
                End If

                'End Graph Table
                HttpContext.Current.Response.Write(" </TABLE>")
                'End Graph Cell
                HttpContext.Current.Response.Write(" </TD>")
                HttpContext.Current.Response.Write(" </TR>")

                HttpContext.Current.Response.Write(" <TR>")
                HttpContext.Current.Response.Write(" <TD COLSPAN='2'><!-- Place holder for X Axis label centering--></TD>")
                HttpContext.Current.Response.Write(" <TD ALIGN='center'><BR><B>" & HtmlText(strXAxisLabel) & "</B></TD>")
                HttpContext.Current.Response.Write(" </TR>")
                HttpContext.Current.Response.Write(" </TABLE>")
                HttpContext.Current.Response.Write(" <br>")

                HttpContext.Current.Response.Write(" <TABLE width='80%' border='1' borderColorDark='#ffffff' bordercolorlight='Navy' class='tb1' cellPadding='1' cellSpacing='0' align='center'>")
                HttpContext.Current.Response.Write(bb)
                HttpContext.Current.Response.Write(" </TABLE>")
            End If
        Else
            HttpContext.Current.Response.Write("<h2>" & HtmlText(strTitle) & "</h2>" & vbCrLf)
            HttpContext.Current.Response.Write("No Data" & vbCrLf)
        End If
    End Function

End Class
