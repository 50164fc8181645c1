' Builds a project status snapshot for one report date from a posted project id, version and date.
' Page_Load reads those values first, because getValue uses them to load the stored state
' collection. getValue converts minute counts to hours and stored hundredths to plain numbers. It
' then works out each deviation as a percentage against the old estimate. The results sit in
' Protected fields. Page_Load finally passes arrDate and arrTaskValue to getArrWorktime for the 28
' days ending on the report date.
Imports System.Data.SqlClient
Imports seldenix.business
Imports seldenix.common

Public Class proj_state_date
    Inherits EstimateService

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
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
    ''' The three posted strings are set before getValue runs, and every lookup in it is keyed on
    ''' them.
    ''' </summary>
    Protected sPguid, sVguid, sReportdate, sUrl As String
    ''' <summary>
    ''' This starts empty but is replaced by the collection that getValue loads.
    ''' </summary>
    Protected arrNewProjStateCollection As New System.Collections.Specialized.NameValueCollection
    Protected arrOldProjStateCollection As New System.Collections.Specialized.NameValueCollection

    Protected used_worktime, finished_worktime, used_worktime_warp, finished_worktime_progress, plan_use_worktime_progress As Object
    Protected finished_worktime_progress_warp As Object
    Protected used_span, old_estimate_span, used_span_warp As Object
    Protected assigned_worktime, old_estimate_worktime, assigned_worktime_warp, old_estimate_worktime_warp As Object
    Protected assigned_span, assigned_span_warp, old_estimate_span_warp, forcast_worktime, forcast_worktime_warp, forcast_span, forcast_span_warp As Object
    Protected todo_reqr, doing_reqr, done_reqr, cancel_reqr, total_reqr, todo_bugr, doing_bugr, done_bugr, cancel_bugr, total_bugr As Object
    Protected plan_use_worktime, used_worktime_progress, startdate, old_estimate_finishdate, old_estimate_size, uncheck_worktime, old_confirm_uguid, old_confirm_time, iscontrol, new_max_worktime As Object

    ''' <summary>
    ''' These arrays are only handed to getArrWorktime in Page_Load.
    ''' </summary>
    Protected arrDate(), arrTaskValue() As Object
    Protected sSource As Object

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        WriteAspHeader()
        LoginCheck()
        sPguid = Request.Form("hidPguid") & ""
        sVguid = Request.Form("hidVersion") & ""
        sReportdate = Request.Form("hidReportDate") & ""
        sSource = Request.QueryString("source")

        getValue()
        ' The window starts 28 days before the report date, so the report date must convert to a
        ' date for DateAdd.
        getArrWorktime(sPguid, sVguid, DateAdd("d", -28, sReportdate), sReportdate, 7, arrDate, arrTaskValue)
    End Sub

    ''' <summary>
    ''' Values come back as strings and rely on late-bound conversion for the arithmetic below.
    ''' </summary>
    Sub getValue()


        arrNewProjStateCollection = GetNewProjStateCollection(sPguid, sVguid, "PROJ_STATE", sReportdate)

        ',考虑到计算的精度，都化为以小时为单位，如果用小时来做单位，工时会大于24小时
        '这里统一乘100
        plan_use_worktime = Math.Round(arrNewProjStateCollection("plan_use_worktime") / 60, 2)
        ' Progress values are stored as hundredths, so a stored 4567 becomes 45.67.
        used_worktime_progress = Math.Round(arrNewProjStateCollection("used_worktime_progress") / 100, 2)
        startdate = FmtTime100(arrNewProjStateCollection("startdate"))
        old_estimate_finishdate = FmtTime100(arrNewProjStateCollection("old_estimate_finishdate"))
        old_estimate_size = arrNewProjStateCollection("old_estimate_size")
        uncheck_worktime = Math.Round(arrNewProjStateCollection("uncheck_worktime") / 60, 2)
        old_confirm_uguid = arrNewProjStateCollection("old_confirm_uguid")
        old_confirm_time = arrNewProjStateCollection("old_confirm_time")

        used_worktime = Math.Round(arrNewProjStateCollection("used_worktime") / 60, 2)
        finished_worktime = Math.Round(arrNewProjStateCollection("finished_worktime") / 60, 2)
        ' A zero denominator would divide by zero, so the deviation falls back to 0. For example,
        ' 150 used minutes give 2.5 h and 120 finished minutes give 2 h, so the deviation is (2.5
        ' - 2) / 2 * 100 = 25.
        If Not finished_worktime = 0 Then
            '得到按时间的工作进度
            used_worktime_warp = Math.Round((((used_worktime - finished_worktime) * 1.0) / finished_worktime) * 100, 2)
        Else
            used_worktime_warp = 0
        End If
        finished_worktime_progress = Math.Round(arrNewProjStateCollection("finished_worktime_progress") / 100, 2)
        plan_use_worktime_progress = Math.Round(arrNewProjStateCollection("plan_use_worktime_progress") / 100, 2)

        ' This is the same relative deviation, measured against planned progress.
        If Not plan_use_worktime_progress = 0 Then
            '得到比例的实际进度

            finished_worktime_progress_warp = Math.Round((((finished_worktime_progress - plan_use_worktime_progress) * 1.0) / plan_use_worktime_progress) * 100, 2)
        Else
            finished_worktime_progress_warp = 0
        End If
        ' Spans are taken as stored, without the division by 60 that worktimes get.
        used_span = arrNewProjStateCollection("used_span")
        old_estimate_span = arrNewProjStateCollection("old_estimate_span")
        If Not old_estimate_span = 0 Then
            used_span_warp = Math.Round((((used_span - old_estimate_span) * 1.0) / old_estimate_span) * 100, 2)
        Else
            used_span_warp = 0
        End If
        '以下没算度量
        assigned_worktime = Math.Round(arrNewProjStateCollection("assigned_worktime") / 60, 2)
        old_estimate_worktime = Math.Round(arrNewProjStateCollection("old_estimate_worktime") / 60, 2)
        If Not old_estimate_worktime = 0 Then
            assigned_worktime_warp = Math.Round((((assigned_worktime - old_estimate_worktime) * 1.0) / old_estimate_worktime) * 100, 2)
        Else
            assigned_worktime_warp = 0
        End If
        ' Unlike the neighbouring deviations, this one is read ready-made, not computed, and only
        ' rescaled from hundredths.
        old_estimate_worktime_warp = Math.Round(arrNewProjStateCollection("old_estimate_worktime_warp") / 100, 2)

        assigned_span = arrNewProjStateCollection("assigned_span")
        ' The assigned span and, further down, the forecast span are both compared to the same old
        ' estimated span, so a zero estimate zeroes both deviations.
        If Not old_estimate_span = 0 Then
            assigned_span_warp = Math.Round((((assigned_span - old_estimate_span) * 1.0) / old_estimate_span) * 100, 2)
        Else
            assigned_span_warp = 0
        End If
        old_estimate_span_warp = Math.Round(arrNewProjStateCollection("old_estimate_span_warp") / 100, 2)

        forcast_worktime = Math.Round(arrNewProjStateCollection("forcast_worktime") / 60, 2)
        ' This is measured against the same old estimated worktime as the assigned worktime above.
        If Not old_estimate_worktime = 0 Then
            forcast_worktime_warp = Math.Round((((forcast_worktime - old_estimate_worktime) * 1.0) / old_estimate_worktime) * 100, 2)
        Else
            forcast_worktime_warp = 0
        End If
        forcast_span = arrNewProjStateCollection("forcast_span")
        If Not old_estimate_span = 0 Then
            forcast_span_warp = Math.Round((((forcast_span - old_estimate_span) * 1.0) / old_estimate_span) * 100, 2)
        Else
            forcast_span_warp = 0
        End If

        ' Requirement and bug counts are copied as stored strings with no conversion.
        todo_reqr = arrNewProjStateCollection("todo_reqr")
        doing_reqr = arrNewProjStateCollection("doing_reqr")
        done_reqr = arrNewProjStateCollection("done_reqr")
        cancel_reqr = arrNewProjStateCollection("cancel_reqr")
        total_reqr = arrNewProjStateCollection("total_reqr")
        todo_bugr = arrNewProjStateCollection("todo_bugr")
        doing_bugr = arrNewProjStateCollection("doing_bugr")
        done_bugr = arrNewProjStateCollection("done_bugr")
        cancel_bugr = arrNewProjStateCollection("cancel_bugr")
        total_bugr = arrNewProjStateCollection("total_bugr")
        ' The last confirmed estimate values are loaded into their own collection, separate from
        ' the current state.
        arrOldProjStateCollection = getarrLastConfirmEstiValue(sPguid, sVguid)
        iscontrol = arrNewProjStateCollection("iscontrol")
        new_max_worktime = Math.Round(arrNewProjStateCollection("new_max_worktime") / 60, 2)

    End Sub
End Class
