' Builds a quality report of bug weights per project phase for the logged-in user. Page_Load picks
' the project from the posted selProj, falling back first to the last project and then to all
' projects the user administers. It turns that choice and an optional posted version into one
' WHERE fragment, strWhere, which every bugr and prm_task query reuses. From the sums it fills
' five sets of HTML fragment fields: a phase-by-phase matrix with rates and targets, weight per
' worktime, and breakdowns by severity, error type and cause style, each with totals. It also
' loads two bar-chart writers and a 3D pie writer with the computed series, or ends with the
' no-permission page when the user administers no project.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports seldenix.business
Imports seldenix.common
Imports System.Web
Public Class quality_report
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Login guid, used only to fetch the list of projects this user administers.
    ''' </summary>
    Public msUGuid As String
    ''' <summary>
    ''' Selected project guid, or the literal "all" once it is missing or not in the administered
    ''' list.
    ''' </summary>
    Public msPGuid As String
    Public sVGuid As String
    Public strSql As String
    ''' <summary>
    ''' Filter fragment shared by every bugr and prm_task query; an empty value means no filter, and
    ''' each query checks for that before adding " AND ".
    ''' </summary>
    Public strWhere As String
    ''' <summary>
    ''' Untyped, so it may hold Nothing; an empty value hides the whole report.
    ''' </summary>
    Public sAdminProjListString
    Public bShow
    ''' <summary>
    ''' One entry per phase, each an array read by index: (0) the code matched against projphase,
    ''' bugroccurphase and taskphase, (1) the display label, (4) a numeric target.
    ''' </summary>
    Public arrProjPhase As Array
    Public arrPhase As Array
    Public arrInPhase As Array
    ''' <summary>
    ''' Phase count; the matrix and total arrays are indexed 1 to iTaskPhase, leaving slot 0 unused.
    ''' </summary>
    Public iTaskPhase As Integer
    Public iLoop As Integer
    Public iInLoop As Integer
    ''' <summary>
    ''' iTemp, itemp4 and itemp5 count rows while the lookup lists are read; each must be 0 when its
    ''' read starts, which holds because they are fields of a new page instance and nothing earlier
    ''' in Page_Load sets them.
    ''' </summary>
    Public iTemp As Integer
    Public itemp4 As Integer
    Public itemp5 As Integer
    ''' <summary>
    ''' Fragment sets: the unsuffixed set holds the phase matrix, 2 weight per worktime, 3 severity,
    ''' 4 error type, 5 cause style; Items hold the rows and Foot the totals row.
    ''' </summary>
    Public strTblHeaderTds As String
    Public strTblItems As String
    Public strTblFoot As String
    Public strTblItems2 As String
    Public strTblHeaderTds3 As String
    Public strTblItems3 As String
    Public strTblFoot3 As String
    Public strTblItems4 As String
    Public strTblFoot4 As String
    Public strTblItems5 As String
    Public strTblFoot5 As String
    Public lTotalTotal As Long
    ''' <summary>
    ''' Sum of every phase's scaled worktime; it only accumulates and is not reset in Page_Load.
    ''' </summary>
    Public dTotalWorktime As Double
    Public objRst
    Public oProjList As New seldenix.business.EstimateService
    Public oEdit As New seldenix.common.EditPage
    Public listlib As New seldenix.common.GridPage
    ''' <summary>
    ''' objVML receives weight per worktime per phase, objVML2 the severity-within-phase columns,
    ''' and oPie3 the per-severity totals.
    ''' </summary>
    Protected objVML As New seldenix.common.VmlBarChartWriter
    Protected objVML2 As New seldenix.common.VmlBarChartWriter
    Public oPie3 As New seldenix.common.vml3dpie

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Runs every query and builds every fragment in one pass; when any OpenDbRst call fails it
    ''' writes the database error resource and ends the response, so fragments after that point stay
    ''' empty.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Header and login check come before any login info is read.
        utils.WriteAspHeader()

        utils.LoginCheck()

        msUGuid = utils.getLoginInfo("gguid")
        ' Appending "" turns a missing form field into an empty string so the comparisons below
        ' work.
        msPGuid = Request.Form("selProj") & ""
        sVGuid = Request.Form("selVer") & ""
        If msPGuid = "" Then
            msPGuid = utils.getLastPCd()
        End If

        strWhere = ""

        sAdminProjListString = oProjList.getUadminProjList(msUGuid, "", True)
        ' InStr is a plain substring test against the administered list; an empty guid, or one not
        ' found in the list, falls back to "all".
        If msPGuid = "" OrElse InStr(sAdminProjListString, msPGuid) = 0 Then
            msPGuid = "all"
        End If

        listlib.WGInit()
        listlib.WGParamParse()
        listlib.WGResetSearchArray(1)
        ' With "all" the whole administered list becomes the search value in instrc mode;
        ' otherwise the single guid is matched in text mode; either way one term follows the
        ' reset.
        If msPGuid = "all" Then
            listlib.WGAddSearch("pguid", "instrc", sAdminProjListString, "")
        Else
            listlib.WGAddSearch("pguid", "text", msPGuid, "")
        End If

        strWhere = listlib.WGBuildSearchSQL(strWhere)

        ' The version filter is added only when one was posted, joined with "and" if the project
        ' search already produced a clause.
        If sVGuid <> "" Then
            If strWhere <> "" Then strWhere = strWhere & " and "
            strWhere = strWhere & " vguid=" & utils.SqlEncode(sVGuid) & " "
        End If

        ' Concatenating "" makes a Nothing list count as empty.
        If sAdminProjListString & "" = "" Then
            bShow = False
        Else
            bShow = True
        End If
        If bShow = True Then
            arrProjPhase = utils.getCollList("PROJPHASE", "")
            iTaskPhase = UBound(arrProjPhase) + 1
            ' Untyped cells hold the SUM text or stay Nothing; the row index is the projphase
            ' position and the column index the bugroccurphase position.
            Dim arrData(iTaskPhase, iTaskPhase)
            ' arrPhaseTotal holds column totals, arrPhaseEndTotal running column totals,
            ' arrPhaseEndTotal2 running totals of the earlier rows, arrWorktime per-phase
            ' worktime.
            Dim arrPhaseTotal(iTaskPhase) As Long
            Dim arrPhaseEndTotal(iTaskPhase) As Long
            Dim arrPhaseEndTotal2(iTaskPhase) As Long
            Dim arrWorktime(iTaskPhase) As Double
            lTotalTotal = 0
            For iLoop = 1 To iTaskPhase
                arrPhase = arrProjPhase(iLoop - 1)
                For iInLoop = 1 To iTaskPhase
                    arrInPhase = arrProjPhase(iInLoop - 1)
                    ' One SUM per pair of phases, so iTaskPhase squared queries; 5 phases give 25.
                    strSql = "SELECT SUM(CAST(weight AS bigint)) FROM bugr WHERE "
                    strSql &= strWhere
                    If strWhere = "" Then
                        strSql = strSql & " projphase=" & utils.SqlEncode(arrPhase(0)) & " AND  bugroccurphase=" & utils.SqlEncode(arrInPhase(0))
                    Else
                        strSql = strSql & " AND  projphase=" & utils.SqlEncode(arrPhase(0)) & " AND  bugroccurphase=" & utils.SqlEncode(arrInPhase(0))
                    End If
                    If db.OpenDbRst("", strSql, objRst, False) = 0 Then
                        While Not objRst.eof
                            ' SUM over no matching rows is NULL, and DBNull's ToString is empty,
                            ' so such a cell becomes "" and is shown blank and skipped in totals.
                            arrData(iLoop, iInLoop) = objRst(0).value.ToString & ""
                            objRst.movenext()
                        End While
                    Else
                        Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
                        Response.End()
                        Exit Sub
                    End If
                Next
                If strWhere <> "" Then
                    ' Work time is filtered by taskphase on prm_task, using SqlEncodeUnicode rather than
                    ' SqlEncode.
                    strSql = " SELECT SUM(CAST(worktime AS bigint)) FROM prm_task WHERE " & strWhere & " AND taskphase=" & utils.SqlEncodeUnicode(arrPhase(0))
                Else
                    strSql = " SELECT SUM(CAST(worktime AS bigint)) FROM prm_task WHERE taskphase=" & utils.SqlEncodeUnicode(arrPhase(0))
                End If
                ' The summed worktime is scaled by 1/60, so 240 gives 4; getSQLCount2 has no error
                ' branch here.
                arrWorktime(iLoop) = db.getSQLCount2("", strSql) / 60
                dTotalWorktime = dTotalWorktime + arrWorktime(iLoop)
            Next
            ' Never reset, so arrPhaseEndTotal2(i) is the total of rows 1 to i-1 across all
            ' columns; reading row iLoop-1 makes the first phase read the unused row 0 and get 0.
            Dim lPhaseEndTotal2 As Long
            For iLoop = 1 To iTaskPhase
                For iInLoop = 1 To iTaskPhase
                    If arrData(iLoop - 1, iInLoop) <> "" And arrData(iLoop - 1, iInLoop) <> "0" Then lPhaseEndTotal2 = lPhaseEndTotal2 + CLng(arrData(iLoop - 1, iInLoop))
                Next
                arrPhaseEndTotal2(iLoop) = lPhaseEndTotal2
            Next
            Dim lTotalTemp2 As Long
            Dim lTotalTemp As Long
            Dim strTemp As String
            ' Each pass emits one matrix row for phase iLoop plus that phase's header and footer
            ' cells.
            For iLoop = 1 To iTaskPhase
                lTotalTemp2 = 0
                arrPhase = arrProjPhase(iLoop - 1)
                ' Header width splits 60 percent across the phases: 4 phases give 15% each.
                strTblHeaderTds = strTblHeaderTds & "<td align=center width=" & (60 / iTaskPhase) & "%>" & arrPhase(1) & "</td>" & vbCrLf
                ' The first row gets no opening <tr>, while every row closes with </tr>.
                If iLoop = 1 Then
                    strTblItems = strTblItems & "<td align=center nowrap>" & arrPhase(1) & "</td>" & vbCrLf
                Else
                    strTblItems = strTblItems & "<tr><td align=center nowrap>" & arrPhase(1) & "</td>" & vbCrLf
                End If
                For iInLoop = 1 To iTaskPhase
                    arrInPhase = arrProjPhase(iInLoop - 1)
                    ' Cells right of the diagonal, where the column phase comes after the row
                    ' phase, get the shaded background.
                    If iInLoop > iLoop Then
                        strTemp = " bgcolor=#E3ECF8"
                    Else
                        strTemp = ""
                    End If
                    ' In VB a Nothing cell equals "", so unfilled cells take the blank branch.
                    If arrData(iLoop, iInLoop) <> "" And arrData(iLoop, iInLoop) <> "0" Then
                        strTblItems = strTblItems & "<td align=center nowrap" & strTemp & ">" & arrData(iLoop, iInLoop) & "</td>" & vbCrLf
                        lTotalTemp2 = lTotalTemp2 + CLng(arrData(iLoop, iInLoop))
                    Else
                        strTblItems = strTblItems & "<td align=center nowrap" & strTemp & ">&nbsp;</td>" & vbCrLf
                    End If
                Next

                If lTotalTemp2 <> 0 Then
                    strTblItems = strTblItems & "<td align=center nowrap>" & lTotalTemp2 & "</td>" & vbCrLf
                Else
                    strTblItems = strTblItems & "<td align=center nowrap>" & "0" & "</td>" & vbCrLf
                End If
                ' lTotalTemp is the column total for phase iLoop, summed down the rows.
                lTotalTemp = 0
                For iInLoop = 1 To iTaskPhase
                    If arrData(iInLoop, iLoop) <> "" And arrData(iInLoop, iLoop) <> "0" Then lTotalTemp = lTotalTemp + CLng(arrData(iInLoop, iLoop))
                Next
                arrPhaseTotal(iLoop) = lTotalTemp
                ' Running column total; slot 0 is always 0, so phase 1 starts from its own column
                ' total.
                arrPhaseEndTotal(iLoop) = arrPhaseEndTotal(iLoop - 1) + lTotalTemp
                lTotalTotal = lTotalTotal + lTotalTemp
                If lTotalTemp = 0 Then
                    strTblFoot = strTblFoot & "<td align=center nowrap>" & "0" & "</td>" & vbCrLf
                Else
                    strTblFoot = strTblFoot & "<td align=center nowrap>" & lTotalTemp & "</td>" & vbCrLf
                End If
                ' Denominator is weight in columns up to this phase minus rows before it. Example
                ' with two phases, (1,1)=3, (2,1)=2, (2,2)=5: phase 1 gives 5-0=5 and rate
                ' 3/5=60%; phase 2 gives 10-3=7 and rate 7/7=100%.
                If arrPhaseEndTotal(iLoop) - arrPhaseEndTotal2(iLoop) > 0 Then
                    strTblItems = strTblItems & "<td align=center nowrap>" & arrPhaseEndTotal(iLoop) - arrPhaseEndTotal2(iLoop) & "</td>" & vbCrLf
                    strTblItems = strTblItems & "<td align=center nowrap>" & FormatPercent(lTotalTemp2 / (arrPhaseEndTotal(iLoop) - arrPhaseEndTotal2(iLoop))) & "</td>" & vbCrLf
                Else
                    strTblItems = strTblItems & "<td align=center nowrap>" & "0" & "</td>" & vbCrLf
                    strTblItems = strTblItems & "<td align=center nowrap>" & FormatPercent(0) & "</td>" & vbCrLf
                End If
                ' A non-numeric arrPhase(4) counts as no target. It is read as
                ' hundredths of a percent: 8500 / 10000 displays as 85%.
                If IsNumeric(arrPhase(4)) AndAlso CLng(arrPhase(4)) > 0 Then
                    strTblItems = strTblItems & "<td align=center nowrap>" & FormatPercent(CLng(arrPhase(4)) / 10000) & "</td>" & vbCrLf
                Else
                    strTblItems = strTblItems & "<td align=center nowrap>" & FormatPercent(0) & "</td>" & vbCrLf
                End If
                ' Deviation is |target - rate| / target: target 8500 gives 0.85, and rate 0.60
                ' gives 0.25/0.85, about 29.41%; a missing target or zero denominator shows 0%.
                If IsNumeric(arrPhase(4)) AndAlso CLng(arrPhase(4)) > 0 AndAlso arrPhaseEndTotal(iLoop) <> arrPhaseEndTotal2(iLoop) Then
                    strTblItems = strTblItems & "<td align=center nowrap>" & FormatPercent(Math.Abs(CLng(arrPhase(4)) / 10000 - lTotalTemp2 / (arrPhaseEndTotal(iLoop) - arrPhaseEndTotal2(iLoop))) / (CLng(arrPhase(4)) / 10000)) & "</td>" & vbCrLf
                Else
                    strTblItems = strTblItems & "<td align=center nowrap>" & FormatPercent(0) & "</td>" & vbCrLf
                End If
                strTblItems = strTblItems & "</tr>" & vbCrLf
            Next
            ' The grand total sits under the row-total column, and the four blank cells line up
            ' under the remaining, rate, target and deviation columns.
            If lTotalTotal = 0 Then
                strTblFoot = strTblFoot & "<td align=center nowrap>" & "0" & "</td>" & vbCrLf
            Else
                strTblFoot = strTblFoot & "<td align=center nowrap>" & lTotalTotal & "</td>" & vbCrLf
            End If
            strTblFoot = strTblFoot & "<td align=center nowrap>" & "&nbsp;" & "</td>" & vbCrLf
            strTblFoot = strTblFoot & "<td align=center nowrap>" & "&nbsp;" & "</td>" & vbCrLf
            strTblFoot = strTblFoot & "<td align=center nowrap>" & "&nbsp;" & "</td>" & vbCrLf
            strTblFoot = strTblFoot & "<td align=center nowrap>" & "&nbsp;" & "</td>" & vbCrLf
            ' Both arrays have iTaskPhase+1 slots and are filled from 0, so the last slot stays
            ' empty.
            Dim arrPhaseLabel(iTaskPhase)
            Dim arrPhaseData(iTaskPhase)
            For iLoop = 1 To iTaskPhase
                arrPhase = arrProjPhase(iLoop - 1)
                arrPhaseLabel(iLoop - 1) = arrPhase(1)
                If iLoop = 1 Then
                    strTblItems2 = strTblItems2 & "<td align=center nowrap>" & arrPhaseLabel(iLoop - 1) & "</td>" & vbCrLf
                Else
                    strTblItems2 = strTblItems2 & "<tr><td align=center nowrap>" & arrPhaseLabel(iLoop - 1) & "</td>" & vbCrLf
                End If
                ' Uses the column total, that is weight by bugroccurphase, not the row total.
                strTblItems2 = strTblItems2 & "<td align=center nowrap>" & arrPhaseTotal(iLoop) & "</td>" & vbCrLf
                strTblItems2 = strTblItems2 & "<td align=center nowrap>" & arrWorktime(iLoop) & "</td>" & vbCrLf
                ' Weight per worktime to three decimals: 12 over 4 gives 3.000; a zero on either
                ' side gives 0.000 instead of dividing.
                If arrPhaseTotal(iLoop) > 0 And arrWorktime(iLoop) > 0 Then
                    strTblItems2 = strTblItems2 & "<td align=center nowrap>" & Format(arrPhaseTotal(iLoop) / arrWorktime(iLoop), "0.000") & "</td>" & vbCrLf
                    arrPhaseData(iLoop - 1) = Math.Round(arrPhaseTotal(iLoop) / arrWorktime(iLoop), 3)
                Else
                    strTblItems2 = strTblItems2 & "<td align=center nowrap>" & Format(0, "0.000") & "</td>" & vbCrLf
                    arrPhaseData(iLoop - 1) = Math.Round(0, 3)
                End If
                strTblItems2 = strTblItems2 & "</tr>" & vbCrLf
            Next
            '---------------------------------------------------------------------------vml bar
            objVML.gsVMLNormalLegnd = utils.getRes("pman_res", "phase_bugs_importrate")
            objVML.gbVMLShowBarText = True
            objVML.gsVMLNormalColor = "#eeaa11"
            objVML.gsVMLXcoordinateText = ""
            objVML.gsVMLYcoordinateText = ""
            ' The assignments just after replace these resized arrays, so the chart receives
            ' arrPhaseData and arrPhaseLabel with their iTaskPhase+1 slots.
            ReDim objVML.garrVMLLabel(iTaskPhase - 1)
            ReDim objVML.garrVMLData(iTaskPhase - 1)
            ReDim objVML.garrVMLBarLabel(iTaskPhase - 1)
            objVML.garrVMLData = arrPhaseData
            objVML.garrVMLLabel = arrPhaseLabel
            objVML.garrVMLBarLabel = arrPhaseData
            '----------------------------------------------------------by severity / phase
            Dim arrSeverity(0)
            Dim dSeverityTotal As Double
            Dim dTotalSeverityTotal As Double
            Dim lTemp As Long
            Dim lTemp2 As Long
            Dim lTemp3 As Integer
            For iLoop = 1 To iTaskPhase
                lTemp = 0
                arrPhase = arrProjPhase(iLoop - 1)
                strTblHeaderTds3 = strTblHeaderTds3 & "<td align=center>" & arrPhase(1) & "</td>" & vbCrLf
            Next
            ' Severities come in infosort order; iTemp counts them as ReDim Preserve grows the
            ' array one slot per row.
            strSql = "SELECT infovalue FROM sys_infolist WHERE infocode='severity' ORDER BY infosort ASC"
            If db.OpenDbRst("", strSql, objRst, False) = 0 Then
                While Not objRst.eof
                    ReDim Preserve arrSeverity(iTemp)
                    arrSeverity(iTemp) = objRst(0).value.ToString & ""
                    iTemp = iTemp + 1
                    objRst.movenext()
                End While
            Else
                Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
                Response.End()
                Exit Sub
            End If
            ' iTemp now equals the row count, so arrData2 has one row beyond the ones the loops
            ' visit; columns are 0-based phase positions.
            Dim arrData2(iTemp, iTaskPhase - 1)
            Dim arrSeverityDp(UBound(arrSeverity))
            For iTemp = 0 To UBound(arrSeverity)
                dSeverityTotal = 0
                If iTemp > 0 Then
                    strTblItems3 = strTblItems3 & "<tr>" & vbCrLf
                End If
                ' Row label is the resource keyed by "SEVERITY_" plus the stored value.
                strTblItems3 = strTblItems3 & "<td align=center>" & utils.getRes("infolist_res", "SEVERITY_" & arrSeverity(iTemp) & "") & "</td>" & vbCrLf
                For iLoop = 1 To iTaskPhase
                    lTemp2 = 0
                    arrPhase = arrProjPhase(iLoop - 1)
                    If strWhere = "" Then
                        ' These sums filter by bugroccurphase only, not projphase, so each cell
                        ' counts weight by the phase in the bugroccurphase column.
                        strSql = "SELECT SUM(CAST(weight AS bigint)) FROM bugr WHERE " & " severity=" & utils.SqlEncode(arrSeverity(iTemp)) & " AND  bugroccurphase=" & utils.SqlEncode(arrPhase(0))
                    Else
                        strSql = "SELECT SUM(CAST(weight AS bigint)) FROM bugr WHERE " & strWhere & " AND  severity=" & utils.SqlEncode(arrSeverity(iTemp)) & " AND  bugroccurphase=" & utils.SqlEncode(arrPhase(0))
                    End If
                    If db.OpenDbRst("", strSql, objRst, False) = 0 Then
                        While Not objRst.eof
                            arrData2(iTemp, iLoop - 1) = objRst(0).value.ToString & ""
                            objRst.movenext()
                        End While
                    Else
                        Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
                        Response.End()
                        Exit Sub
                    End If
                    If arrData2(iTemp, iLoop - 1) = "" Then
                        strTblItems3 = strTblItems3 & "<td align=center>&nbsp;</td>" & vbCrLf
                    Else
                        strTblItems3 = strTblItems3 & "<td align=center>" & arrData2(iTemp, iLoop - 1) & "</td>" & vbCrLf
                        ' The cell is a string; late binding converts it to Double for the row and
                        ' grand totals.
                        dSeverityTotal = dSeverityTotal + arrData2(iTemp, iLoop - 1)
                        dTotalSeverityTotal = dTotalSeverityTotal + arrData2(iTemp, iLoop - 1)
                    End If
                Next
                ' Per-severity row totals feed the pie.
                arrSeverityDp(iTemp) = dSeverityTotal
                If dSeverityTotal = 0 Then
                    strTblItems3 = strTblItems3 & "<td align=center>&nbsp;</td>" & vbCrLf
                Else
                    strTblItems3 = strTblItems3 & "<td align=center>" & dSeverityTotal & "</td>" & vbCrLf
                End If
                strTblItems3 = strTblItems3 & "</tr>" & vbCrLf
            Next
            ' Footer column sums convert each cell with CInt, so each cell must fit the Integer
            ' range or the conversion throws.
            For iLoop = 1 To iTaskPhase
                lTemp3 = 0
                For iTemp = 0 To UBound(arrSeverity)
                    If arrData2(iTemp, iLoop - 1) <> "" Then
                        lTemp3 = lTemp3 + CInt(arrData2(iTemp, iLoop - 1))
                    End If
                Next
                If lTemp3 = 0 Then
                    strTblFoot3 = strTblFoot3 & "<td align=center>&nbsp;</td>" & vbCrLf
                Else
                    strTblFoot3 = strTblFoot3 & "<td align=center>" & lTemp3 & "</td>" & vbCrLf
                End If
            Next
            If dTotalSeverityTotal = 0 Then
                strTblFoot3 = strTblFoot3 & "<td align=center>&nbsp;</td>" & vbCrLf
            Else
                strTblFoot3 = strTblFoot3 & "<td align=center>" & dTotalSeverityTotal & "</td>" & vbCrLf
            End If
            '--------------------------------------------------------------------------------------by severity / phase  for vml column
            Dim arrSeverityVML((UBound(arrSeverity) + 1) * iTaskPhase)
            Dim arrSeverityVMLLabel((UBound(arrSeverity) + 1) * iTaskPhase)
            lTemp = 0
            For iLoop = 0 To iTaskPhase - 1
                For iTemp = 0 To UBound(arrSeverity)
                    If arrData2(iTemp, iLoop) = "" Then
                        arrSeverityVML(lTemp) = 0
                    Else
                        arrSeverityVML(lTemp) = CInt(arrData2(iTemp, iLoop))
                    End If
                    ' True on the first severity of each phase group, so that bar also carries the
                    ' bold phase label; with a single severity the Mod is always 0 and no phase
                    ' label appears.
                    If (lTemp + 1) Mod (UBound(arrSeverity) + 1) = 1 Then
                        arrSeverityVMLLabel(lTemp) = "<b>" & arrPhaseLabel(iLoop) & "</b><br>" & utils.getRes("infolist_res", "SEVERITY_" & arrSeverity(iTemp) & "")
                    Else
                        arrSeverityVMLLabel(lTemp) = utils.getRes("infolist_res", "SEVERITY_" & arrSeverity(iTemp) & "")
                    End If
                    lTemp = lTemp + 1
                Next
            Next
            objVML2.gsVMLNormalLegnd = utils.getRes("pman_res", "phase_bugs_importrate")
            objVML2.gbVMLShowBarText = True
            objVML2.gsVMLNormalColor = "#eeaa11"
            objVML2.gsVMLXcoordinateText = ""
            objVML2.gsVMLYcoordinateText = ""
            ' As with objVML, the assignments replace these resized arrays with the flattened
            ' ones.
            ReDim objVML2.garrVMLLabel((UBound(arrSeverity) + 1) * iTaskPhase)
            ReDim objVML2.garrVMLData((UBound(arrSeverity) + 1) * iTaskPhase)
            ReDim objVML2.garrVMLBarLabel((UBound(arrSeverity) + 1) * iTaskPhase)
            objVML2.garrVMLData = arrSeverityVML
            objVML2.garrVMLLabel = arrSeverityVMLLabel
            objVML2.garrVMLBarLabel = arrSeverityVML
            '----------------------------------------------------------------------------------------------by severity / phase for pie image
            Dim arrVMLPieLabel(UBound(arrSeverity))
            For iTemp = 0 To UBound(arrSeverity)
                arrVMLPieLabel(iTemp) = utils.getRes("infolist_res", "SEVERITY_" & arrSeverity(iTemp) & "")
            Next
            oPie3.garrVMLLegend = arrVMLPieLabel
            oPie3.garrVMLData = arrSeverityDp
            Dim arrErrType() As Object
            Dim dErrTypeTotal As Double
            Dim dTotalErrTypeTotal As Double
            strSql = "SELECT infovalue FROM sys_infolist WHERE infocode='prm_errtype' ORDER BY infosort ASC"
            ' Sized to one slot before the read so UBound is 0 when the query returns no rows.
            ReDim arrErrType(0)
            If db.OpenDbRst("", strSql, objRst, False) = 0 Then
                While Not objRst.eof
                    ReDim Preserve arrErrType(itemp4)
                    arrErrType(itemp4) = objRst(0).value.ToString & ""
                    itemp4 = itemp4 + 1
                    objRst.movenext()
                End While
            Else
                Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
                Response.End()
                Exit Sub
            End If
            ' The row bound follows arrErrType, which always has row 0 that the loop below
            ' visits.
            Dim arrData4(UBound(arrErrType), iTaskPhase - 1)
            Dim arrErrTypeDp(UBound(arrErrType))
            ' Same layout as the severity table, keyed by bugrtp with resource prefix
            ' "prm_errtype_"; footer sums again use CInt.
            For itemp4 = 0 To UBound(arrErrType)
                dErrTypeTotal = 0
                If itemp4 > 0 Then
                    strTblItems4 = strTblItems4 & "<tr>" & vbCrLf
                End If
                strTblItems4 = strTblItems4 & "<td align=center>" & utils.getRes("infolist_res", "prm_errtype_" & arrErrType(itemp4) & "") & "</td>" & vbCrLf
                For iLoop = 1 To iTaskPhase
                    lTemp2 = 0
                    arrPhase = arrProjPhase(iLoop - 1)
                    If strWhere = "" Then
                        strSql = "SELECT SUM(CAST(weight AS bigint)) FROM bugr WHERE " & " bugrtp=" & utils.SqlEncode(arrErrType(itemp4)) & " AND  bugroccurphase=" & utils.SqlEncode(arrPhase(0))
                    Else
                        strSql = "SELECT SUM(CAST(weight AS bigint)) FROM bugr WHERE " & strWhere & " AND  bugrtp=" & utils.SqlEncode(arrErrType(itemp4)) & " AND  bugroccurphase=" & utils.SqlEncode(arrPhase(0))
                    End If
                    If db.OpenDbRst("", strSql, objRst, False) = 0 Then
                        While Not objRst.eof
                            arrData4(itemp4, iLoop - 1) = objRst(0).value.ToString & ""
                            objRst.movenext()
                        End While
                    Else
                        Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
                        Response.End()
                        Exit Sub
                    End If
                    If arrData4(itemp4, iLoop - 1) = "" Then
                        strTblItems4 = strTblItems4 & "<td align=center>&nbsp;</td>" & vbCrLf
                    Else
                        strTblItems4 = strTblItems4 & "<td align=center>" & arrData4(itemp4, iLoop - 1) & "</td>" & vbCrLf
                        dErrTypeTotal = dErrTypeTotal + arrData4(itemp4, iLoop - 1)
                        dTotalErrTypeTotal = dTotalErrTypeTotal + arrData4(itemp4, iLoop - 1)
                    End If
                Next
                arrErrTypeDp(itemp4) = dErrTypeTotal
                If dErrTypeTotal = 0 Then
                    strTblItems4 = strTblItems4 & "<td align=center>&nbsp;</td>" & vbCrLf
                Else
                    strTblItems4 = strTblItems4 & "<td align=center>" & dErrTypeTotal & "</td>" & vbCrLf
                End If
                strTblItems4 = strTblItems4 & "</tr>" & vbCrLf
            Next
            For iLoop = 1 To iTaskPhase
                lTemp3 = 0
                For itemp4 = 0 To UBound(arrErrType)
                    If arrData4(itemp4, iLoop - 1) <> "" Then
                        lTemp3 = lTemp3 + CInt(arrData4(itemp4, iLoop - 1))
                    End If
                Next
                If lTemp3 = 0 Then
                    strTblFoot4 = strTblFoot4 & "<td align=center>&nbsp;</td>" & vbCrLf
                Else
                    strTblFoot4 = strTblFoot4 & "<td align=center>" & lTemp3 & "</td>" & vbCrLf
                End If
            Next
            If dTotalErrTypeTotal = 0 Then
                strTblFoot4 = strTblFoot4 & "<td align=center>&nbsp;</td>" & vbCrLf
            Else
                strTblFoot4 = strTblFoot4 & "<td align=center>" & dTotalErrTypeTotal & "</td>" & vbCrLf
            End If

            ' Cause-style table repeats the same pattern, keyed by bugrcausestyle with resource
            ' prefix "pBUGSTYLE_".
            Dim arrErrStyle() As Object
            Dim dErrStyleTotal As Double
            Dim dTotalErrStyleTotal As Double
            strSql = "SELECT infovalue FROM sys_infolist WHERE infocode='pBUGSTYLE' ORDER BY infosort ASC"
            ' One slot up front, as for arrErrType, so an empty lookup still yields UBound 0.
            ReDim arrErrStyle(0)
            If db.OpenDbRst("", strSql, objRst, False) = 0 Then
                While Not objRst.eof
                    ReDim Preserve arrErrStyle(itemp5)
                    arrErrStyle(itemp5) = objRst(0).value.ToString & ""
                    itemp5 = itemp5 + 1
                    objRst.movenext()
                End While
            Else
                Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
                Response.End()
                Exit Sub
            End If
            ' The row bound follows arrErrStyle, for the same reason as arrData4.
            Dim arrData5(UBound(arrErrStyle), iTaskPhase - 1)
            Dim arrErrStyleDp(UBound(arrErrStyle))
            For itemp5 = 0 To UBound(arrErrStyle)
                dErrStyleTotal = 0
                If itemp5 > 0 Then
                    strTblItems5 = strTblItems5 & "<tr>" & vbCrLf
                End If
                strTblItems5 = strTblItems5 & "<td align=center>" & utils.getRes("infolist_res", "pBUGSTYLE_" & arrErrStyle(itemp5) & "") & "</td>" & vbCrLf
                For iLoop = 1 To iTaskPhase
                    lTemp2 = 0
                    arrPhase = arrProjPhase(iLoop - 1)
                    If strWhere = "" Then
                        strSql = "SELECT SUM(CAST(weight AS bigint)) FROM bugr WHERE " & " bugrcausestyle=" & utils.SqlEncode(arrErrStyle(itemp5)) & " AND  bugroccurphase=" & utils.SqlEncode(arrPhase(0))
                    Else
                        strSql = "SELECT SUM(CAST(weight AS bigint)) FROM bugr WHERE " & strWhere & " AND  bugrcausestyle=" & utils.SqlEncode(arrErrStyle(itemp5)) & " AND  bugroccurphase=" & utils.SqlEncode(arrPhase(0))
                    End If
                    If db.OpenDbRst("", strSql, objRst, False) = 0 Then
                        While Not objRst.eof
                            arrData5(itemp5, iLoop - 1) = objRst(0).value.ToString & ""
                            objRst.movenext()
                        End While
                    Else
                        Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
                        Response.End()
                        Exit Sub
                    End If
                    If arrData5(itemp5, iLoop - 1) = "" Then
                        strTblItems5 = strTblItems5 & "<td align=center>&nbsp;</td>" & vbCrLf
                    Else
                        strTblItems5 = strTblItems5 & "<td align=center>" & arrData5(itemp5, iLoop - 1) & "</td>" & vbCrLf
                        dErrStyleTotal = dErrStyleTotal + arrData5(itemp5, iLoop - 1)
                        dTotalErrStyleTotal = dTotalErrStyleTotal + arrData5(itemp5, iLoop - 1)
                    End If
                Next
                arrErrStyleDp(itemp5) = dErrStyleTotal
                If dErrStyleTotal = 0 Then
                    strTblItems5 = strTblItems5 & "<td align=center>&nbsp;</td>" & vbCrLf
                Else
                    strTblItems5 = strTblItems5 & "<td align=center>" & dErrStyleTotal & "</td>" & vbCrLf
                End If
                strTblItems5 = strTblItems5 & "</tr>" & vbCrLf
            Next
            For iLoop = 1 To iTaskPhase
                lTemp3 = 0
                For itemp5 = 0 To UBound(arrErrStyle)
                    If arrData5(itemp5, iLoop - 1) <> "" Then
                        lTemp3 = lTemp3 + CInt(arrData5(itemp5, iLoop - 1))
                    End If
                Next
                If lTemp3 = 0 Then
                    strTblFoot5 = strTblFoot5 & "<td align=center>&nbsp;</td>" & vbCrLf
                Else
                    strTblFoot5 = strTblFoot5 & "<td align=center>" & lTemp3 & "</td>" & vbCrLf
                End If
            Next
            If dTotalErrStyleTotal = 0 Then
                strTblFoot5 = strTblFoot5 & "<td align=center>&nbsp;</td>" & vbCrLf
            Else
                strTblFoot5 = strTblFoot5 & "<td align=center>" & dTotalErrStyleTotal & "</td>" & vbCrLf
            End If
        Else
            ' Reached only when the user administers no project; the last project code and
            ' "proj_pstate" go to the no-permission end.
            utils.NoPermEnd(utils.getLastPCd(), "proj_pstate")
        End If

    End Sub
End Class
