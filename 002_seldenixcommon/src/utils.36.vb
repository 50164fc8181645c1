' Computes schedule and effort thresholds for a project version, and draws a worktime bar chart
' from per-period task data. GetWarningAndError reads the last confirmed estimate and derives
' warning and error finish dates and effort margins. It returns the effort already recorded in the
' version. getArrWorktime builds a date axis and then a task array with eight values per date,
' which draw unpacks into the series of a VmlBarChartWriter. draw adds threshold lines only when a
' version is given and GetLastThreshod returns one. GetNewestVersion picks the latest flagged
' entry from the project's version list.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI.Page
Imports System.Data.OleDb
Imports System.Web.HttpContext
Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Partial Public Module utils


    ''' <summary>
    ''' All results except one come back through the ByRef out parameters. The return value is the
    ''' summed duration of the version's typed tasks, converted with WorkTimeConvert(…, 1, 2) like
    ''' the effort outputs.
    ''' </summary>
    Public Function GetWarningAndError(ByVal sPguid, ByVal sTguid, ByVal sNewVguid, ByVal sCalType, ByRef outIsControl, ByRef outMax_Worktime, ByRef outWarning_FinishDate, ByRef outError_FinishDate, ByRef outWarning_Pduration, ByRef outError_Pduration)
        Dim iDate As Long
        Dim NameVcoll As New Collections.Specialized.NameValueCollection
        Dim iEst_Wtime As Object
        Dim iWtime_Rang As Object
        Dim sVguid As Object
        Dim iFnow_Wtime As Object
        Dim iFnow_Rate As Object

        ''现在的版本
        If sTguid & "" <> "" Then
            sVguid = getProjTaskValue(sPguid, sTguid, "vguid") & ""
        Else
            sVguid = ""
        End If
        '读取最新存储的数据
        NameVcoll = getarrLastConfirmEstiValue(sPguid, sNewVguid)
        outIsControl = NameVcoll.Item("iscontrol")

        ''控制标杆-能使用的最大工时-即可使用的最大时间
        outMax_Worktime = NameVcoll.Item("new_max_worktime")

        '预计完成时间
        outWarning_FinishDate = NameVcoll.Item("estimate_finishdate")
        ' The error date starts at the estimated finish and moves forward until
        ' new_span_warp/10000 × estimate_span working days have passed. For example, a warp of
        ' 1500 and a span of 20 give 3 days, so the loop stops on the third DSNORMAL day, however
        ' many other days lie between.
        If IsDate(outWarning_FinishDate) And IsDate(NameVcoll.Item("planstartdate")) Then
            outWarning_FinishDate = FmtTime100(CDate(outWarning_FinishDate).Date)
            iDate = 0
            iFnow_Rate = NameVcoll.Item("new_span_warp") '最大预计弯曲度（正数，四位小数）
            If IsNumeric(iFnow_Rate) Then
                outError_FinishDate = outWarning_FinishDate
                Do While iDate < iFnow_Rate / 10000 * NameVcoll.Item("estimate_span")
                    outError_FinishDate = DateAdd(DateInterval.Day, 1, outError_FinishDate)
                    ' Only days that the default calendar marks DSNORMAL are counted. Other days
                    ' still move the date forward.
                    If getDateStyleForDay("CAL_DEFAULT", outError_FinishDate) & "" = "DSNORMAL" Then
                        iDate = iDate + 1
                    End If
                Loop
            Else
                ' If the warp is not numeric, the error date equals the warning date.
                outError_FinishDate = outWarning_FinishDate
            End If
            outError_FinishDate = FmtTime100(CDate(outError_FinishDate).Date)
        Else
            ' Both dates are blanked when either the estimated finish or the planned start is not
            ' a date.
            outWarning_FinishDate = ""
            outError_FinishDate = ""
        End If

        '预计完成工时
        If sVguid = sNewVguid And (sNewVguid <> "") Then
            iFnow_Wtime = Database.getSQLCount2("", "select sum(cast(pduration as bigint)) from prm_task where tasktp<>'' and vguid=" & SqlEncode(sNewVguid) & " and gguid<>" & SqlEncode(sTguid))
        Else
            iFnow_Wtime = Database.getSQLCount2("", "select sum(cast(pduration as bigint)) from prm_task where tasktp<>'' and vguid=" & SqlEncode(sNewVguid))
        End If
        iEst_Wtime = NameVcoll.Item("estimate_worktime")

        '偏差工时
        If IsNumeric(iEst_Wtime) Then
            ' The warning margin is the estimate minus the recorded effort, e.g. 1000 − 700 = 300.
            ' A non-numeric estimate gives 0.
            outWarning_Pduration = CLng(iEst_Wtime) - iFnow_Wtime
        Else
            outWarning_Pduration = 0
        End If

        iWtime_Rang = NameVcoll.Item("new_worktime_warp")

        ''EndErrorWorktime=预计结束次限定值*预计结束工时
        If IsNumeric(iWtime_Rang) Then
            ' The error margin widens the estimate by new_worktime_warp/10000 before subtracting.
            ' For example, warp 2000, estimate 1000 and recorded 700 give 1.2 × 1000 − 700 = 500.
            outError_Pduration = (1 + iWtime_Rang / 10000) * iEst_Wtime - iFnow_Wtime
        Else
            outError_Pduration = outWarning_Pduration
        End If

        ' Every effort output goes through the same conversion as the return value, so the caller
        ' gets them all in one unit.
        outMax_Worktime = WorkTimeConvert(outMax_Worktime, 1, 2)
        outWarning_Pduration = WorkTimeConvert(outWarning_Pduration, 1, 2)
        outError_Pduration = WorkTimeConvert(outError_Pduration, 1, 2)
        ' Dates are rebuilt as year/month/day, with month and day written without leading zeros.
        If IsDate(outWarning_FinishDate) Then outWarning_FinishDate = Year(CDate(outWarning_FinishDate)) & "/" & Month(CDate(outWarning_FinishDate)) & "/" & Day(CDate(outWarning_FinishDate))
        If IsDate(outError_FinishDate) Then outError_FinishDate = Year(CDate(outError_FinishDate)) & "/" & Month(CDate(outError_FinishDate)) & "/" & Day(CDate(outError_FinishDate))

        Return WorkTimeConvert(iFnow_Wtime, 1, 2)
    End Function

    ''' <summary>
    ''' Scans the version list from the last entry backwards and returns item 0 of the first entry
    ''' whose item 3 is "Y". Returns an empty string when no entry is flagged.
    ''' </summary>
    Function GetNewestVersion(ByVal pguid)
        Dim i As Object
        Dim sReturn As Object = ""
        Dim arrV As Object
        Dim arrVList As Object = getPVerList(pguid) '获取项目最新版本
        For i = UBound(arrVList) To 0 Step -1
            arrV = arrVList(i)
            If arrV(3) = "Y" Then
                sReturn = arrV(0)
                Exit For
            End If
        Next

        Return sReturn
    End Function

    Function getArrWorktime(ByVal pguid As Object, vguid As Object, Dtstart As Object, Dtend As Object, Period As Object, ByRef arrDate() As Object, ByRef arrTaskValue() As Object)
        ' The date axis must be filled first, because getFinshedWorktime receives it to build the
        ' task values.
        getArrayDate(Dtstart, Dtend, Period, arrDate)   '獲取每個時間刻度

        getFinshedWorktime(pguid, vguid, arrDate, arrTaskValue)

    End Function

    ''' <summary>
    ''' arrTaskValue holds eight values per date point. Arrays are passed by reference, so the
    ''' rounding below and the MMDD formatting of arrDate also change the caller's arrays.
    ''' </summary>
    Function draw(ByVal lngHeight, lngWidth, ByVal pguid, vguid, Period, ByVal arrDate, ByVal arrTaskValue, _
                Optional ByVal bShowLegend = True, Optional ByVal bForJavascript = False, _
                Optional ByVal iSplitCount = 10)
        '使用图表组件Chart
        Dim arrFinishedWorktime()
        Dim arrFinishedWorktimeDataTips()
        Dim arrUsedWordlometime()
        Dim arrUsedWorktimeDataTips()
        Dim arrTaskValueTips()
        Dim arrLabel()
        Dim arrEstimateData()
        Dim arrEstimateDataTips()
        Dim arrLegend(8) As String
        Dim i As Integer
        Dim iDataIndex As Object
        Dim thresholdFinishDate2, thresholdEstimateWorktime
        Dim strlastthreshold As String
        Dim vml As New VmlBarChartWriter
        Dim startdate, icountdate

        ' With eight slots per point, 24 values give 3 points.
        iDataIndex = (UBound(arrTaskValue) + 1) / 8

        ' The estimate series holds two stacked values per point (slots 0 and 1), so it is twice
        ' as long as the other series.
        ReDim arrEstimateData(iDataIndex * 2 - 1)
        ReDim arrUsedWordlometime(iDataIndex - 1)
        ReDim arrLabel(iDataIndex - 1)
        ReDim arrFinishedWorktime(iDataIndex - 1)
        ReDim arrFinishedWorktimeDataTips(iDataIndex - 1)
        ReDim arrEstimateDataTips(iDataIndex * 2 - 1)

        ReDim arrUsedWorktimeDataTips(iDataIndex - 1)
        ReDim arrTaskValueTips(iDataIndex - 1)

        vml.glVMLXLabelCount = iSplitCount

        vml.gbVMLShowLegend = bShowLegend
        vml.gbForJavascript = bForJavascript

        For i = 0 To iDataIndex - 1
            ' Slots 0 to 5 are divided by 60 and rounded to two decimals, matching the "(h)" label
            ' on the y axis. Slots 6 and 7 are percentages shown only in the tooltips.
            arrTaskValue(i * 8) = Math.Round(arrTaskValue(i * 8) / 60, 2)
            arrTaskValue(i * 8 + 1) = Math.Round(arrTaskValue(i * 8 + 1) / 60, 2)
            arrTaskValue(i * 8 + 2) = Math.Round(arrTaskValue(i * 8 + 2) / 60, 2)
            arrTaskValue(i * 8 + 3) = Math.Round(arrTaskValue(i * 8 + 3) / 60, 2)
            arrTaskValue(i * 8 + 4) = Math.Round(arrTaskValue(i * 8 + 4) / 60, 2)
            arrTaskValue(i * 8 + 5) = Math.Round(arrTaskValue(i * 8 + 5) / 60, 2)
            arrEstimateData(i * 2) = arrTaskValue(i * 8)
            arrEstimateData(i * 2 + 1) = arrTaskValue(i * 8 + 1)
            arrUsedWordlometime(i) = arrTaskValue(i * 8 + 2)
            arrLabel(i) = arrTaskValue(i * 8 + 3)
            arrFinishedWorktime(i) = arrTaskValue(i * 8 + 4)
            arrFinishedWorktimeDataTips(i) = getRes("pman_res", "pmFnished_worktime") & getRes("pub_res", "gsColonTip") & arrTaskValue(i * 8 + 4).ToString() & "(" & arrTaskValue(i * 8 + 6).ToString() & "%)"
            arrEstimateDataTips(i * 2) = getRes("pman_res", "pmPan_use_worktime") & getRes("pub_res", "gsColonTip") & arrTaskValue(i * 8).ToString() & "(" & arrTaskValue(i * 8 + 7).ToString() & "%)"
            arrEstimateDataTips(i * 2 + 1) = getRes("pman_res", "pmPlanUndoWorktime") & getRes("pub_res", "gsColonTip") & arrTaskValue(i * 8 + 1)
            arrUsedWorktimeDataTips(i) = getRes("pman_res", "pmOld_confirm_effort") & getRes("pub_res", "gsColonTip") & arrUsedWordlometime(i)
            arrTaskValueTips(i) = getRes("pman_res", "pmWorktime2_a") & getRes("pub_res", "gsColonTip") & arrLabel(i)
        Next
        ' The unformatted dates are kept on the writer before arrDate is rewritten as MMDD,
        ' because the threshold lookup below needs the full last date.
        vml.garrVMLLabelDate = arrDate.Clone()
        For i = 0 To UBound(arrDate)
            arrDate(i) = FmtDateToMMDD(arrDate(i))
        Next
        vml.garrVMLLabel = arrDate     '日期
        vml.garrVMLBarLabel = New String() {getRes("pman_res", "pmPlan_use"), getRes("pman_res", "pmPlanUndoWorktime")}
        vml.garrVMLDataTips = arrEstimateDataTips
        vml.garrVMLData = arrEstimateData
        vml.garrVMLEstimateData = arrUsedWordlometime
        vml.garrVMLEstimateDataTips = arrUsedWorktimeDataTips
        vml.gsVMLEstimateLegend = getRes("pman_res", "pmEstimate")
        vml.garrVMLUsedWorktimeData = arrLabel
        vml.garrVMLUsedWorktimeDataTips = arrTaskValueTips
        vml.gsVMLUsedWorktimeLegend = getRes("pman_res", "pmUsed")
        vml.garrVMLFinishedWorktimeData = arrFinishedWorktime
        vml.garrVMLFinishedWorktimeDataTips = arrFinishedWorktimeDataTips
        vml.gsVMLFinishedWorktimeLegend = getRes("pman_res", "pmFinished")
        vml.gsVMLXcoordinateText = getRes("bugr_res", "ptDATE")
        vml.gsVMLYcoordinateText = getRes("pman_res", "pmEffort") & "(h)"
        vml.giVMLHeight = lngHeight
        vml.giVMLWidth = lngWidth
        vml.gsVMLFillColor = "#6B9DF8"
        ' With no version, no threshold lines are drawn. Otherwise a "none" result from
        ' GetLastThreshod turns them off as well.
        If vguid = "" Then
            vml.gbVMLShowEstimateThreshold = False '不显示阈值
            vml.gbVMLShowFinishdateThreshold = False
        Else
            ' GetLastThreshod fills the threshold values through its ByRef arguments, for the
            ' period that ends at the last axis date.
            strlastthreshold = GetLastThreshod(pguid, vguid, vml.garrVMLLabelDate(UBound(arrDate)), thresholdEstimateWorktime, icountdate, thresholdFinishDate2, startdate)

            If strlastthreshold <> "none" Then
                vml.gbVMLShowEstimateThreshold = True '显示阈值
                vml.gdblVMLEstimateThreshold = thresholdEstimateWorktime '最后的预计工时
                vml.giVMLDateSpan = Period '（日，周，旬，月，季，年）

                vml.gbVMLShowFinishdateThreshold = True '显示完成日期阈值
                vml.gsVMLFinishdate = icountdate.ToString '该阶段的完成时间
                vml.gsVMLThresholdStartDate = startdate.ToString '阶段第一天
                vml.gsVMLThresholdFinishDate = thresholdFinishDate2.ToString '阶段完成日期
            Else
                vml.gbVMLShowEstimateThreshold = False '不显示阈值
                vml.gbVMLShowFinishdateThreshold = False
            End If
        End If
        ' All series and threshold settings must be set before this call renders the chart.
        vml.VMLDrawStackBarChart()

    End Function



End Module
