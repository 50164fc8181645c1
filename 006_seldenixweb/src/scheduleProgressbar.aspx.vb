' Builds the HTML table row for one task's bar on a schedule chart by turning day offsets into
' pixel widths. DrawProcessBar works out a left gap, a bar width and a right remainder so the
' three cells together fill theClientWidth. It then picks a background image from the leaf flag,
' trace flag, progress and state, and joins nested table markup into one string. Parent tasks get
' a thin bracket bar with an end image, while leaf tasks get a filled bar, an inner progress strip
' and the user name. HtmlText encodes the text placed inside attributes and cells.
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Xml.XPath
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports seldenix.common
Imports seldenix.business

Partial Class progressbar
    Inherits System.Web.UI.Page

    Function DrawProcessBar(ByVal pguid, ByVal tguid, ByVal widthPerday, ByVal startDate, ByVal endDate, _
                            ByVal tempStartDate, ByVal tempEndDate, ByVal lprocess, ByVal userName, ByVal isLeaf, ByVal daysPersubcell, _
                            ByVal subcellWidth, ByVal theClientWidth, ByVal lscheduleprocess, ByVal tasktp, ByVal state, ByVal iftrace, ByVal title)
        ' Each whole subcell before the task start adds subcellWidth, and each leftover day adds
        ' widthPerday. For example, a start 10 days in with daysPersubcell 7, subcellWidth 70 and
        ' widthPerday 10 gives 1*70 + 3*10 = 100 px.
        Dim strLeftDis As Long = (DateDiff("d", startDate, tempStartDate) \ daysPersubcell) * subcellWidth + _
                                 (DateDiff("d", startDate, tempStartDate) Mod daysPersubcell) * widthPerday
        ' The +1 counts the end day itself, so a task that starts and ends on the same day with
        ' widthPerday 10 is 10 px wide rather than 0.
        Dim strBarWidth As Long = (DateDiff("d", tempStartDate, tempEndDate) \ daysPersubcell) * subcellWidth + _
                                  ((DateDiff("d", tempStartDate, tempEndDate) Mod daysPersubcell) + 1) * widthPerday
        ' The right cell takes whatever width remains so that the row adds up to theClientWidth.
        Dim strRightDis = theClientWidth - strLeftDis - strBarWidth
        Dim pro = utils.FmtPercent(lprocess)
        Dim bgPic = utils.getRes("plan_res", "CHILD_BG")
        ' Only leaf bars change their background here; the parent branch below reads CHILD_BG
        ' directly.
        If (isLeaf) Then
            If iftrace & "" <> "Y" Then
                bgPic = utils.getRes("plan_res", "LEAF_BG")
            Else
                ' Red marks a traced, typed task in state P whose actual progress is behind its
                ' scheduled progress. Blue marks other typed tasks in state P, gray marks states X
                ' and Y, and everything else uses the default leaf image.
                If lprocess < lscheduleprocess And Trim(tasktp) <> "" And state = "P" And iftrace = "Y" Then
                    bgPic = "../images/spacer_red.gif"
                ElseIf Trim(tasktp) <> "" And state = "P" Then
                    bgPic = "../images/spacer_blue.gif"
                ElseIf state = "X" Or state = "Y" Then
                    bgPic = "../images/spacer_gray.gif"
                Else
                    bgPic = utils.getRes("plan_res", "LEAF_BG")
                End If
            End If
        End If
        Dim fulltitle = HtmlText(title & " ")
        Dim bar As String = ""
        bar &= "<tr width='100%' height='" & iTR_HEIGHT & "'>" & vbCrLf
        bar &= vbTab & "<td width='100%' >" & vbCrLf
        bar &= vbTab & vbTab & "<table border=0 cellspacing=0 cellpadding=0 width='100%' style='background-color:transparent'>" & vbCrLf
        bar &= vbTab & vbTab & vbTab & "<tr height=14 width='100%'>" & vbCrLf


        ' The parent bar is widened by scDIVIDE_WIDTH, and the side cells each give up half of
        ' that, so the ends2 marker can overhang the bar's end.
        If Not isLeaf Then
            bar &= vbTab & vbTab & vbTab & vbTab & "<td width='" & strLeftDis - scDIVIDE_WIDTH / 2 & "' title='" & fulltitle & "'></td>" & vbCrLf
            bar &= vbTab & vbTab & vbTab & vbTab & "<td width='" & strBarWidth + scDIVIDE_WIDTH - 10 & "' title='" & fulltitle & "'>" & vbCrLf
            bar &= vbTab & "<table width='100%' border=0 cellspacing=0 cellpadding=0 style='background-color:transparent'><tr width='100%' height='6'>" & vbCrLf
            bar &= vbTab & vbTab & vbTab & "<td height='" & iTR_HEIGHT - 12 & "' width='" & strBarWidth + scDIVIDE_WIDTH - 15 & "'>" & vbCrLf
            bar &= vbTab & vbTab & vbTab & "<td height='" & iTR_HEIGHT - 12 & "' rowspan='2' valign='bottom' width='" & scDIVIDE_WIDTH & "'><img src='../images/ends2.gif' width='" & scDIVIDE_WIDTH & "' height='" & scDIVIDE_WIDTH & "'></td>" & vbCrLf
            bar &= vbTab & vbTab & "</tr><tr width=100% height='6'>" & vbCrLf
            bar &= vbTab & vbTab & vbTab & "<td width='" & strBarWidth + scDIVIDE_WIDTH - 25 & "' background='" & utils.getRes("plan_res", "CHILD_BG") & "'></td>"
            bar &= vbTab & vbTab & "</tr><tr width=100% height='6'>" & vbCrLf
            bar &= vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "<td width='" & strBarWidth - scDIVIDE_WIDTH - 15 & "' colspan='2' ></td>" & vbCrLf
            bar &= vbTab & vbTab & vbTab & vbTab & vbTab & "</tr></table>" & vbCrLf
            bar &= vbTab & vbTab & vbTab & vbTab & "</td>" & vbCrLf
            bar &= vbTab & vbTab & vbTab & vbTab & "<td width='" & strRightDis - scDIVIDE_WIDTH / 2 & "' title='" & fulltitle & "'></td>" & vbCrLf
        Else
            bar &= vbTab & vbTab & vbTab & vbTab & "<td width='" & strLeftDis & "'></td>" & vbCrLf
            bar &= vbTab & vbTab & vbTab & vbTab & "<td background = '" & bgPic & "' width='" & strBarWidth & "' title='" & fulltitle & "'>" & vbCrLf
            ' The progress strip is drawn only above a tiny threshold, and its width is the
            ' formatted percentage, so it fills that share of the bar cell.
            If isLeaf And CDbl(lprocess) > 0.0001 Then
                bar &= vbTab & vbTab & vbTab & vbTab & "<table height='6' border=0 cellspacing=0 cellpading=0 width='" & pro & "' background='" & utils.getRes("plan_res", "scPROCESS_BG") & "' style='background-color:transparent'><tr width='100%'><td></td></tr></table>" & vbCrLf
            End If
            bar &= vbTab & vbTab & vbTab & vbTab & "</td>" & vbCrLf
            If isLeaf Then
                ' The right gap shows the assignee name, kept on one line, after the bar.
                bar &= vbTab & vbTab & vbTab & "<td nowrap width='" & strRightDis & "'><font style='FONT-SIZE: 9pt'>" & HtmlText(userName & "") & "</font></td>" & vbCrLf
            Else
                bar &= vbTab & vbTab & vbTab & "<td width='" & strRightDis & "'></td>" & vbCrLf
            End If
        End If
        bar &= vbTab & vbTab & vbTab & "</tr>" & vbCrLf
        bar &= vbTab & vbTab & "</table>" & vbCrLf
        bar &= vbTab & "</td>" & vbCrLf
        bar &= "</tr>" & vbCrLf
        DrawProcessBar = bar
    End Function

    Private Function HtmlText(ByVal value As String) As String
        ' The apostrophe is replaced as well because these values are written inside single-quoted
        ' HTML attributes.
        Return Server.HtmlEncode(value & "").Replace("'", "&#39;")
    End Function

End Class
