' Code-behind of pdaily/drpt_edit.aspx, the daily-report entry form that drpt_search, drpt_check,
' drpt_checkbydate, drpt_showtask and task_drptlist open: one user's report on one task for one day.
' It only calls the business methods of seldenix.business.daily, like its sibling pages.
Imports seldenix.common

Public Class drpt_edit
    Inherits System.Web.UI.Page

    Protected oDaily As New seldenix.business.daily
    Protected sAction, sDate, uguid, pguid, tguid, tcguid, caltype, fOtherTime, fOtherOverTime
    Protected progress, checker, datecheck, checkstate, checkmemo, arrWork, sMsg
    Protected bCanEdit, bCanCheck, bPosted As Boolean

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()
        utils.PermEnd("", "g_nodrbrow")

        Dim sMe = utils.getLoginInfo("gguid") & ""
        ' The action is lower-cased so that the checks below compare against lower-case names.
        sAction = LCase(Request.QueryString("action") & "")
        ' The lists pass the date with commas (getDateClientString) or dashes.
        sDate = Replace(Request.QueryString("thedate") & "", ",", "-")
        ' Commas become dashes before IsDate. A missing or unparseable date falls back to today.
        If IsDate(sDate) Then sDate = utils.FmtTime100(CDate(sDate).Date) Else sDate = utils.FmtTime100(Now.Date)
        uguid = Request.QueryString("uguid") & ""
        ' Without a uguid, the report is the logged-in user's own.
        If uguid = "" Then uguid = sMe
        pguid = Request.QueryString("pguid") & ""
        tguid = Request.QueryString("tguid") & ""
        tcguid = Request.QueryString("tcguid") & ""
        caltype = Request.QueryString("caltype") & ""
        ' The task's calculation type is used unless one is passed. A stored report's type
        ' overrides both further down.
        If caltype = "" Then caltype = utils.getProjTaskValue(pguid, tguid, "caltype") & ""
        fOtherTime = Val(Request.QueryString("fOtherTime") & "")
        fOtherOverTime = Val(Request.QueryString("fOtherOverTime") & "")
        ' Without a tcguid, the existing report for that task, user and day is looked up. tcguid
        ' stays empty when there is none.
        If tcguid = "" Then tcguid = oDaily.GetTaskContentValue(pguid, tguid, uguid, sDate, "gguid")

        ' A user writes only his own reports; the project manager or the task's checker checks them.
        bCanEdit = (uguid = sMe)
        bCanCheck = (utils.getProjValue(pguid, "padmin") & "" = sMe) Or (utils.getProjTaskValue(pguid, tguid, "checkuguid") & "" = sMe)

        ' The post is handled before the report is read back, so the page shows the result of the
        ' save, delete or check.
        If Request.Form("formact") & "" <> "" Then
            bPosted = True
            DoPost(Request.Form("formact") & "", sMe)
        End If

        Dim sCal = ""
        checkstate = ""
        progress = 0
        If tcguid <> "" Then oDaily.GetTaskContentValue4(tcguid, sCal, progress, checker, datecheck, checkstate, checkmemo)
        If sCal <> "" Then caltype = sCal
        ' Without a report, the task's progress percentage is shown as a fraction: 40 becomes 0.4.
        If tcguid = "" Then progress = Val(utils.getProjTaskValue(pguid, tguid, "progress") & "") / 100
        ' A checked report can no longer be changed by its writer.
        If checkstate = "Y" Then bCanEdit = False
        ' An action the user may not take falls back to browse, and so does an empty one.
        If (sAction = "add" Or sAction = "edit") And Not bCanEdit Then sAction = "browse"
        If (sAction = "check" Or sAction = "uncheck") And Not bCanCheck Then sAction = "browse"
        If sAction = "" Then sAction = "browse"
        arrWork = oDaily.GetWorkContentListByTCGUID(tcguid)
    End Sub

    Private Sub DoPost(ByVal sAct As String, ByVal sMe As String)
        Select Case sAct
            Case "save"
                If Not bCanEdit Then Exit Sub
                Dim i As Integer, n As Integer = CInt(Val(Request.Form("rowcount") & ""))
                ' A day's hours, over all of the user's reports, may not pass daily_maxworktime.
                Dim dDay As Object = 0, dDayOver As Object = 0, dThis As Object = 0, dThisOver As Object = 0
                oDaily.GetTotalWorkTimeByUserDate(uguid, sDate, dDay, dDayOver)
                If tcguid <> "" Then oDaily.GetSumTimeFromWorkContent(tcguid, dThis, dThisOver)
                ' This report's stored hours are taken out so they are not counted twice. Example:
                ' the day holds 6 normal and 1 overtime hours, 3 of them in this report, and the
                ' posted rows total 4: 7-3+4 gives 8, which passes a maximum of 8, while 4.5
                ' posted hours would not.
                Dim dNew As Double = dDay + dDayOver - dThis - dThisOver
                For i = 1 To n
                    dNew = dNew + Val(Request.Form("worktime" & i) & "")
                Next
                If dNew > Val(utils.getConfigInfo("daily_maxworktime") & "") Then
                    sMsg = utils.SFormat1(utils.getRes("pdaily_res", "msNO_TooMuch_Time"), utils.getConfigInfo("daily_maxworktime"))
                    Exit Sub
                End If
                Dim sOld = utils.getProjTaskValue(pguid, tguid, "progress") & ""
                ' When SaveTaskContent returns False, the checked message is shown and the work
                ' rows are left untouched.
                If Not oDaily.SaveTaskContent(tcguid, caltype, sDate, utils.getDateStyleForDay(caltype, sDate), pguid, tguid, uguid, _
                        CStr(Val(Request.Form("progress") & "")), False, sOld) Then
                    sMsg = utils.getRes("pdaily_res", "msCHECKED")
                    Exit Sub
                End If
                ' All rows are deleted and rebuilt from the form. Rows with neither content nor
                ' hours are dropped, and each saved row gets its form index i.
                oDaily.DeleteWorkContentByTCGUID(tcguid)
                For i = 1 To n
                    Dim sContent = Trim(Request.Form("workcontent" & i) & "")
                    Dim dHours As Double = Val(Request.Form("worktime" & i) & "")
                    If sContent <> "" Or dHours > 0 Then
                        Dim wcguid = ""
                        oDaily.SaveWorkContent(wcguid, tcguid, Request.Form("wcate" & i) & "", Request.Form("wsubcate" & i) & "", _
                            Request.Form("insertvalue" & i) & "", Request.Form("updatevalue" & i) & "", Request.Form("deletevalue" & i) & "", dHours, 2, 0, _
                            If(Request.Form("isovertime" & i) & "" = "Y", "Y", "N"), sContent, Request.Form("workmemo" & i) & "", i)
                    End If
                Next
                sMsg = utils.getRes("sysconfig_res", "strUpdateSuccess")
            Case "delete"
                ' A checked report is not deleted. Clearing tcguid makes the rest of Page_Load
                ' treat the day as having no report.
                If bCanEdit And oDaily.GetTaskContentValue2(tcguid, "checkstate") <> "Y" Then
                    oDaily.DeleteTaskContent(tcguid)
                    tcguid = ""
                    sMsg = utils.getRes("sysconfig_res", "strDeleteSuccess")
                End If
            Case "check", "nopass"
                If bCanCheck Then
                    ' sAct = "check" is True only for check and False for nopass. Each checkbox
                    ' counts as ticked whenever it is posted at all.
                    oDaily.CheckTaskContent2(tcguid, Request.Form("chkPercent") & "" <> "", sMe, Request.Form("checkmemo") & "", sAct = "check", Request.Form("chkFinish") & "" <> "")
                    sMsg = utils.getRes("sysconfig_res", "strUpdateSuccess")
                End If
            Case "uncheck"
                If bCanCheck Then
                    ' Uncheck receives the task guid as well as the report guid.
                    oDaily.UncheckTaskContent(tguid, tcguid)
                    sMsg = utils.getRes("sysconfig_res", "strUpdateSuccess")
                End If
        End Select
    End Sub

End Class
