' Renders an HTML table of the project versions the logged-in user may see, one row per version,
' showing that version's latest progress report and latest estimate beside its plan dates and
' administrators. Page_Load must run first. It reads the project, version and administrator
' filters from the posted form and the query string, narrows them against the user's
' administered-project list and permissions, and leaves the WHERE and ORDER BY text in the shared
' strWhere and strOrderBy fields. WriteProjectStatusReport then reads those fields and runs a join
' of versions with projects. For each row it runs two TOP 1 queries on proj_state and writes the
' cells straight to the Response. Helper functions count reports per version and step over working
' days to forecast a finish date.
Imports seldenix.common.utils
Public Class proj_current_state_list
    Inherits seldenix.business.EstimateService

    ''' <summary>
    ''' State shared across the page. Page_Load fills the filter values (msPGuid, sVGuid) and the
    ''' SQL fragments (strWhere, strOrderBy) that WriteProjectStatusReport reads. The counting
    ''' helpers reuse strSQL as scratch space. These are Object, so they can hold either a GUID
    ''' string or the words "all" and "valid".
    ''' </summary>
    Public msPGuid, msUGuid, sVGuid, strSQL, strWhere, strOrderBy, objRst, sAdminProjListString As Object
    ''' <summary>
    ''' Builds the search and ORDER BY fragments for the list. The calls in Page_Load go in a fixed
    ''' order: WGInit, then WGParamParse, then the reset, then WGAddSearch, then the Build calls.
    ''' </summary>
    Public listlib As New common.GridPage
    Public oEdit As New common.EditPage
    ''' <summary>
    ''' sPAdmin is the GUID that must match a project's padmin or sadmin. sFlag is "Y" only when the
    ''' query string asks for the administrator to be taken from the posted form.
    ''' </summary>
    Protected sPAdmin, sFlag As String
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Builds the filter state for the report. It computes the project and version selection, then
    ''' strWhere from fixed clauses plus the listlib search conditions, then strOrderBy. None of
    ''' this runs a query; WriteProjectStatusReport does that later using these fields.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The login check runs before the user GUID is read from the login info, so msUGuid below
        ' belongs to a checked session.
        common.utils.WriteAspHeader()
        common.utils.LoginCheck()

        msUGuid = common.utils.getLoginInfo("gguid")
        ' Concatenating with "" turns a missing form field (Nothing) into an empty string, so the
        ' = "" tests below work for first loads as well as posts.
        sVGuid = "" & Request.Form("cboVersion")
        msPGuid = "" & Request.Form("cboProject")

        ' Only flag=Y lets the form choose the administrator, and a blank padmin then drops that
        ' restriction entirely. Any other value pins sPAdmin to the current user, so by default
        ' only projects the user administers as padmin or sadmin are listed.
        sFlag = "" & Request.QueryString("flag")
        If sFlag = "Y" Then
            sPAdmin = "" & Request.Form("padmin")
        Else
            sPAdmin = msUGuid
        End If


        ' An empty project choice means every project in the user's administered list.
        If msPGuid = "" Then
            msPGuid = "all"
        End If
        ' An empty version choice means "valid", which later limits versions to pvstate D, T or M.
        ' The value "all" skips the version filter entirely.
        If sVGuid = "" Then
            sVGuid = "valid"
        End If
        ' sAdminProjListString is the text returned by getUadminProjList. It is used both as a
        ' whitelist here and as the search value when every project is selected.
        sAdminProjListString = getUadminProjList(msUGuid, "", True)
        ' This is a substring test, not a parse of the list. A chosen project GUID that appears
        ' nowhere in the list text falls back to "all". An empty list also gives InStr 0, so
        ' msPGuid becomes "all".
        If InStr(sAdminProjListString, msPGuid) = 0 Then
            msPGuid = "all"
        End If

        listlib.WGInit()
        listlib.WGParamParse()
        ' Clears any search conditions before the project and version conditions are added below.
        listlib.WGResetSearchArray(2)
        If msPGuid = "all" Then
            ' With "all", the pguid search uses the instrc operator against the whole
            ' administered-project list string. With a single project, it is an exact text match
            ' on that GUID.
            listlib.WGAddSearch("sys_pver.pguid", "instrc", sAdminProjListString, "")
        Else
            listlib.WGAddSearch("sys_pver.pguid", "text", msPGuid, "")
        End If
        ' An empty administered list forces the always-false condition 1<>1, so the query returns
        ' no rows. Otherwise only valid versions of valid projects are kept.
        If (sAdminProjListString & "") = "" Then
            strWhere = "  1<>1 "
        Else
            strWhere = "  sys_pver.isvalid='Y' and sys_project.isvalid='Y' "
        End If

        ' The user matches if they are either the primary or the secondary administrator of the
        ' project. SqlEncode quotes each GUID before it is concatenated into the SQL.
        If sPAdmin <> "" Then
            strWhere = strWhere & "  and (sys_project.padmin=" & common.utils.SqlEncode(sPAdmin) & " or sys_project.sadmin=" & common.utils.SqlEncode(sPAdmin) & ") "
        End If

        ' Users holding none of the three permissions see only projects where they are padmin, the
        ' creator (adduguid) or tadmin, or a member. The pstatus D/T condition sits inside the
        ' last parenthesis, so it limits only the membership branch. A padmin, for example, still
        ' sees a project whatever its status.
        If (Not (getPerm("", "g_pcheck") Or getPerm("", "sys_pbrow") Or getPerm("", "sys_padmin"))) Then
            If strWhere <> "" Then
                strWhere = strWhere & " and "
            End If


            strWhere = strWhere & " ((sys_project.padmin=" & common.utils.SqlEncode(msUGuid) & ") or (sys_project.adduguid=" & common.utils.SqlEncode(msUGuid) & ") or (sys_project.tadmin=" & common.utils.SqlEncode(msUGuid) & ") or (sys_project.gguid"
            strWhere = strWhere & " in (select sys_pmember.pguid from sys_pmember where sys_pmember.uguid=" & common.utils.SqlEncode(msUGuid) & ") "
            strWhere = strWhere & " and  sys_project.pstatus in ('D','T')))"


        End If


        ' "valid" appends the pvstate D/T/M clause to the text. A concrete version GUID becomes an
        ' exact listlib search on sys_pver.gguid. "all" adds nothing.
        If sVGuid = "valid" Then
            If strWhere = "" Then
                strWhere = strWhere & " (pvstate = 'D' OR  pvstate = 'T' OR  pvstate = 'M') "
            ElseIf strWhere <> "" Then
                strWhere = strWhere & " and (pvstate = 'D' OR  pvstate = 'T' OR  pvstate = 'M') "
            End If
        ElseIf sVGuid <> "all" Then
            listlib.WGAddSearch("sys_pver.gguid", "text", sVGuid, "")
        End If
        ' The listlib conditions are merged into strWhere only here, so any WGAddSearch call made
        ' after this line would not reach the query. The default order is project name, then
        ' sortid descending, so the newest-sorted version of each project comes first.
        strWhere = listlib.WGBuildSearchSQL(strWhere)
        strOrderBy = listlib.WGBuildOrderBySQL("sys_project.pname,sys_pver.sortid desc", "")
    End Sub

    '  ※显示项目列表（高级检索模式）
    Public Function WriteProjectStatusReport()
        ' Builds every row of the report from strWhere and strOrderBy, which Page_Load must
        ' already have filled. This local msPGuid shadows the page field of the same name, so
        ' changing it per row leaves the Page_Load filter value untouched. The report variables
        ' are Object so each one can hold either a rounded number or the placeholder "--".
        Dim msVGuid, msPname, msVname, msPGuid, msPiscontrol, msPvstate, msValid As Object
        Dim msUadminName, msSadminName, iPlanStartDate, iPlanFinishDate As Object
        Dim Estimate_finishdate, num_used_worktime, num_finished_worktime, num_finished_worktime_progress, num_finished_worktime_progress_warp, num_forcast_worktime, num_old_estimate_worktime_warp, num_old_estimate_span_warp, num_plan_use_worktime_progress, num_used_span_warp, num_forcast_worktime_warp, num_forcast_span_warp As Object
        Dim str_Report_date, str_Estimate_worktime, str_Estimate_time, old_estimate_span, guid, str_Estimate_uguid, str_Estimate_chance, str_Estimate_Size, str_Estimate_state, str_assigned_worktime, str_used_span, str_state, str_Report_time, str_Report_chance, str_guid As Object
        Dim str_Estimate_worktime_warp, str_Estimate_span_warp As Object
        Dim forcast_span_days As Object, iAssigned_worktime, sEstimate_time1, sEstimate_finishdate1

        ' Row number starting at 1. It sets the odd/even row styling and the row id, for example
        ' tdg3 for the third row.
        Dim counter As Int32 = 0
        Dim msWhere As String
        Dim objRst, objRst1 As Object
        ' One result row per version joined to its project. The version gguid is aliased to vguid
        ' so it does not clash with pguid. Only the listed columns are available from objRst
        ' below.
        msWhere = "SELECT sys_pver.gguid as vguid, pguid, pname, pvname,pver_iscontrol,pvstate,sys_pver.isvalid as isvalid,planstartdate,planfinishdate "
        msWhere = msWhere & " FROM sys_pver INNER JOIN"
        msWhere = msWhere & " sys_project ON sys_pver.pguid = sys_project.gguid"
        If strWhere <> "" Then msWhere = msWhere & " where " & strWhere
        If strOrderBy <> "" Then msWhere = msWhere & " order by " & strOrderBy

        common.db.OpenDbRst("", msWhere, objRst, True)

        ' The loop ends only through the MoveNext at the bottom of the body, so any early exit
        ' added inside the body must still advance the recordset.
        Do While (Not objRst.eof)
            counter = counter + 1
            msPGuid = objRst("pguid").value.tostring
            msVGuid = objRst("vguid").value.tostring
            ' Version and project names are HTML-encoded because they are written into link text.
            msVname = Server.HtmlEncode(objRst("pvname").value.tostring & "")
            msPname = Server.HtmlEncode(objRst("pname").value.tostring & "")

            ' Each administrator name costs two lookups per row: one to read the GUID from the
            ' project, then one to read the user name for that GUID.
            msUadminName = Server.HtmlEncode("" & getUserValue(getProjValue(msPGuid, "padmin"), "uname"))
            msSadminName = Server.HtmlEncode("" & getUserValue(getProjValue(msPGuid, "sadmin"), "uname"))
            iPlanStartDate = common.utils.FmtTime100(objRst("planstartdate").value.tostring)
            iPlanFinishDate = common.utils.FmtTime100(objRst("planfinishdate").value.tostring)
            msPiscontrol = objRst("pver_iscontrol").value.tostring & ""
            msPvstate = objRst("pvstate").value.tostring & ""
            msValid = objRst("isvalid").value.tostring & ""
            ' Fetches the most recent PROJ_STATE report for this project and version by ordering
            ' on report_date descending with TOP 1. An empty result means the version has never
            ' been reported.
            str_guid = "select TOP 1 gguid,estimate_chance,finished_worktime_progress,plan_use_worktime_progress,used_worktime,"
            str_guid = str_guid & "finished_worktime,forcast_span,forcast_worktime,old_estimate_span,"
            str_guid = str_guid & "old_estimate_worktime_warp,old_estimate_span_warp,finished_worktime_progress_warp,"
            str_guid = str_guid & "estimate_uguid,estimate_time,estimate_chance,used_span,assigned_worktime,"
            str_guid = str_guid & "used_worktime_warp,forcast_span_warp,forcast_worktime_warp,report_date,state from proj_state "
            str_guid = str_guid & "where pguid=" & common.utils.SqlEncode(msPGuid) & " and vguid=" & common.utils.SqlEncode(msVGuid)
            str_guid = str_guid & "  and report_type='PROJ_STATE' "
            str_guid = str_guid & "order by report_date desc"


            common.db.OpenDbRst("", str_guid, objRst1, False)
            If (Not objRst1.eof) Then
                ' The stored progress and warp values are divided by 100 and rounded to two
                ' decimals before a "%" is appended on output. For example, 4550 becomes 45.5 and
                ' is shown as 45.5%. The text is converted to a number implicitly, so a NULL
                ' column, which reads as an empty string, cannot be divided.
                num_finished_worktime_progress = Math.Round(objRst1("finished_worktime_progress").value.tostring / 100, 2)
                num_plan_use_worktime_progress = Math.Round(objRst1("plan_use_worktime_progress").value.tostring / 100, 2)
                num_old_estimate_worktime_warp = Math.Round(objRst1("Old_estimate_worktime_warp").value.tostring / 100, 2)
                num_old_estimate_span_warp = Math.Round(objRst1("Old_estimate_span_warp").value.tostring / 100, 2)
                ' Worktime columns are divided by 60 and rounded to two decimals. For example, 150
                ' becomes 2.5, which is then shown next to the worker_time label.
                num_used_worktime = Math.Round(objRst1("used_worktime").value.tostring / 60, 2)
                num_finished_worktime = Math.Round(objRst1("finished_worktime").value.tostring / 60, 2)
                num_finished_worktime_progress_warp = Math.Round(objRst1("Finished_worktime_Progress_warp").value.tostring / 100, 2)
                ' num_used_span_warp is filled from the used_worktime_warp column. The later
                ' red-light tests compare it with the old estimate worktime warp.
                num_used_span_warp = Math.Round(objRst1("used_worktime_warp").value.tostring / 100, 2)
                num_forcast_worktime = Math.Round(objRst1("forcast_worktime").value.tostring / 60, 2)
                forcast_span_days = objRst1("forcast_span").value.tostring
                str_state = objRst1("state").value.tostring
                str_Report_date = common.utils.FmtTime100(objRst1("report_date").value.tostring)
                guid = objRst1("gguid").value.tostring
                num_forcast_worktime_warp = Math.Round(objRst1("forcast_worktime_warp").value.tostring / 100, 2)
                num_forcast_span_warp = Math.Round(objRst1("forcast_span_warp").value.tostring / 100, 2)
                str_Estimate_uguid = Server.HtmlEncode("" & common.utils.getUserValue(objRst1("estimate_uguid").value.tostring, "uname"))
                ' Only the date part of estimate_time is kept for the report-time tooltip line.
                sEstimate_time1 = CDate(objRst1("estimate_time").value.tostring)
                str_Report_time = common.utils.FmtTime100(sEstimate_time1.Date)
                str_Report_chance = objRst1("estimate_chance").value.tostring
                str_used_span = objRst1("used_span").value.tostring
                iAssigned_worktime = Math.Round(objRst1("assigned_worktime").value.tostring / 60, 2)
                old_estimate_span = objRst1("old_estimate_span").value.tostring
            Else
                num_finished_worktime_progress = "--"
                num_plan_use_worktime_progress = "--"
                num_old_estimate_worktime_warp = "--"
                num_old_estimate_span_warp = "--"
                num_used_worktime = "--"
                num_finished_worktime = "--"
                num_finished_worktime_progress_warp = "--"
                num_used_span_warp = "--"
                num_old_estimate_worktime_warp = "--"
                num_forcast_worktime = "--"
                forcast_span_days = "--"
                str_state = "--"
                str_Report_date = "--"
                guid = "--"
                num_forcast_worktime_warp = "--"
                num_forcast_span_warp = "--"
                str_Estimate_uguid = "--"
                str_Report_time = "--"
                str_Report_chance = "--"
                str_used_span = "--"
                iAssigned_worktime = "--"
                old_estimate_span = "--"
            End If
            ' The first recordset is released before objRst1 is reused for the estimate query.
            objRst1 = Nothing
            ' Fetches the latest estimate row, from either an ESTIMATE or a FROM_VER report,
            ' ordered by estimate_time descending. Its values feed the finish-date and
            ' estimated-worktime sub-rows.
            str_guid = "select TOP 1 estimate_finishdate,estimate_worktime,state,estimate_chance,estimate_size,estimate_worktime,"
            str_guid = str_guid & " new_worktime_warp,new_span_warp,estimate_time"
            str_guid = str_guid & " from proj_state "
            str_guid = str_guid & "where pguid=" & common.utils.SqlEncode(msPGuid) & " and vguid=" & common.utils.SqlEncode(msVGuid)
            str_guid = str_guid & "  and (report_type='ESTIMATE' or  report_type='FROM_VER') "
            str_guid = str_guid & "order by estimate_time desc"
            common.db.OpenDbRst("", str_guid, objRst1, False)
            If (Not objRst1.eof) Then
                Estimate_finishdate = common.utils.FmtTime100(objRst1("Estimate_finishdate").value.tostring)
                str_Estimate_worktime = Math.Round(objRst1("Estimate_worktime").value.tostring / 60, 2)
                str_Estimate_state = objRst1("state").value.tostring
                str_Estimate_chance = objRst1("estimate_chance").value.tostring
                str_Estimate_Size = objRst1("estimate_size").value.tostring
                str_Estimate_worktime_warp = Math.Round(objRst1("new_worktime_warp").value.tostring / 100, 2)
                str_Estimate_span_warp = Math.Round(objRst1("new_span_warp").value.tostring / 100, 2)
                sEstimate_finishdate1 = CDate(objRst1("estimate_time").value.tostring)
                str_Estimate_time = common.utils.FmtTime100(sEstimate_finishdate1.Date)
                ' The estimated span in working days is computed only when both the plan start and
                ' the estimated finish parse as dates. Otherwise it stays "--".
                str_assigned_worktime = "--"
                If (IsDate(iPlanStartDate) AndAlso IsDate(Estimate_finishdate)) Then
                    str_assigned_worktime = common.utils.getWorkDaysBetweenDate("", iPlanStartDate, Estimate_finishdate)
                End If
            Else
                ' Without an estimate, str_Estimate_state becomes "--". The estimate sub-rows then
                ' write a plain link with no tooltip.
                Estimate_finishdate = "--"
                str_Estimate_worktime = "--"
                str_Estimate_state = "--"
                str_Estimate_chance = "--"
                str_Estimate_Size = "--"
                str_Estimate_worktime = "--"
                str_assigned_worktime = "--"
                str_Estimate_worktime_warp = "--"
                str_Estimate_span_warp = "--"
                str_Estimate_time = "--"
            End If
            ' Odd rows use the default style and even rows use class td1. Every nested table below
            ' repeats the same choice so its background matches the row.
            If counter Mod 2 <> 0 Then
                Response.Write("<tr align=center height=20 id=tdg" & counter & ">")
            Else
                Response.Write("<tr align=center  class=td1 id=tdg" & counter & ">")
            End If

            Response.Write("<td align=center>")
            ' Status light. It is red if any of four warp magnitudes exceeds its threshold from
            ' the old estimate, and green otherwise. For example, a finished-progress warp of
            ' -12.5 against an old span warp of 10 gives 12.5 > 10, so the light is red. The cell
            ' is blank when the version has no report.
            If str_state <> "--" Then
                If Math.Abs(num_finished_worktime_progress_warp) > num_old_estimate_span_warp Or Math.Abs(num_used_span_warp) > num_old_estimate_worktime_warp Or Math.Abs(num_forcast_span_warp) > num_old_estimate_span_warp Or Math.Abs(num_forcast_worktime_warp) > num_old_estimate_worktime_warp Then
                    Response.Write("<img src='../images/red_circle.gif' align='absmiddle'>")
                Else
                    Response.Write("<img src='../images/green_circle.gif' align='absmiddle'>")
                End If
            Else
                Response.Write("&nbsp;")
            End If

            Response.Write("</td>")

            ' The title attribute builds a multi-line tooltip with vbNewLine between lines. The
            ' str_maohao resource sits between each label and its value.
            Response.Write("<td align=center title=""" & GetRes("pman_res", "pmProjadmin") & GetRes("pman_res", "str_maohao") & msUadminName)
            Response.Write(vbNewLine & GetRes("pman_res", "pmTestadmin") & GetRes("pman_res", "str_maohao") & Server.HtmlEncode("" & getUserValue(getProjValue(msPGuid, "tadmin"), "uname")))
            Response.Write(vbNewLine & GetRes("pman_res", "pmSuperadmin") & GetRes("pman_res", "str_maohao") & msSadminName)
            Response.Write(vbNewLine & GetRes("pman_res", "controlEstimate") & GetRes("pman_res", "str_maohao") & _
            getCollInfo("WHETHER", getProjValue(msPGuid, "iscontrol_esti"), ""))
            Response.Write(vbNewLine & (GetRes("sysconfig_res", "strproj_date")) & (GetRes("pman_res", "str_maohao") & FmtTime100(CDate(getProjValue(msPGuid, "btime")).Date)) & """>")
            ' Opens the project detail page in a new window, passing the raw project GUID in the
            ' query string.
            Response.Write("<a href=../pman/proj_detail_frame.aspx?pguid=" & msPGuid & " target=_blank> " & msPname & "</a> </td>")
            Response.Write("<td align=center title=""" & GetRes("pman_res", "Iscontrol") & GetRes("pman_res", "str_maohao") & getCollInfo("WHETHER", msPiscontrol, "") & vbNewLine & GetRes("pman_res", "proj_ver_state") & GetRes("pman_res", "str_maohao") & getCollInfo("pVERSTATE", msPvstate, "") & vbNewLine & GetRes("pman_res", "version_valid") & GetRes("pman_res", "str_maohao") & getCollInfo("VALID", msValid, "") & """>")
            Response.Write("<a href=../pman/proj_current_state_detail.aspx?pguid=" & msPGuid & "&vguid=" & msVGuid & " target=_blank>" & msVname & "</a> </td>")
            ' A two-line nested cell with the primary administrator over the secondary one. Each
            ' name links to message_send with that administrator's URL-encoded GUID.
            Response.Write("<td align=center cellspacing=0 noWrap>")
            If counter Mod 2 <> 0 Then
                Response.Write("<table border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor='#000080'>")
            Else
                Response.Write("<table class=td1 border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>")
            End If

            Response.Write("<tr>")
            Response.Write(" <td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
            Response.Write("<a href=../personal/message_send.aspx?r=" _
                & common.utils.SUrlEnc(getProjValue(msPGuid, "padmin")) & _
                " target=_blank>" & msUadminName & "</a>")
            Response.Write("</td></tr><tr>")
            Response.Write("<td align=center width=100% style='border:none;' noWrap>")
            Response.Write("<a href=../personal/message_send.aspx?r=" _
                & common.utils.SUrlEnc(getProjValue(msPGuid, "sadmin")) & _
                " target=_blank>" & msSadminName & "</a>")
            Response.Write("</td>	</tr></table></td>")

            Response.Write("<td align=center noWrap>" & iPlanStartDate & "&nbsp;</td> ")
            Response.Write("<td align=center noWrap>" & iPlanFinishDate & "&nbsp;</td> ")

            ' Progress cell with two bars: finished progress on top and planned progress below.
            ' The larger of the two bars gets full width and the other is scaled against it. For
            ' example, finished 30 and planned 60 give a top bar of 50% and a bottom bar of 100%.
            ' Swapping the values gives 100% on top and 50% below.
            Response.Write("<td width=120px align=center noWrap>")
            If counter Mod 2 <> 0 Then
                Response.Write("<table border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>")
            Else
                Response.Write("<table class=td1 border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>")
            End If
            Response.Write("<tr>")

            Response.Write("<td align=left width=70%  style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")

            If str_state <> "--" Then
                ' The planned value is checked for zero before dividing. A zero plan, or finished
                ' progress at or above the plan, gives a full-width top bar.
                If num_plan_use_worktime_progress <> 0 AndAlso num_finished_worktime_progress / num_plan_use_worktime_progress < 1 Then
                    Response.Write("<table border=0 cellpadding=0 width=" & num_finished_worktime_progress * 100 / num_plan_use_worktime_progress & "% cellspacing=0 >")
                Else
                    Response.Write("<table border=0 cellpadding=0 width=100% cellspacing=0 >")
                End If
                Response.Write("<tr>")
                ' The top bar is red when the finished-progress warp exceeds the old span warp,
                ' and blue when progress is non-zero. Zero progress with no red condition writes
                ' an empty row, so no bar is drawn.
                If Math.Abs(num_finished_worktime_progress_warp) > num_old_estimate_span_warp Then
                    Response.Write("<td bgcolor=red width=100% height=8 noWrap></td>")
                ElseIf num_finished_worktime_progress <> 0 Then
                    Response.Write("<td bgcolor=blue width=100% height=8 noWrap></td>	")
                End If
                Response.Write("</tr></table>	")
            End If

            Response.Write("</td><td align=right width=30% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
            ' "--" is written without a "%" sign. A real value is shown in red under the same warp
            ' condition that colours the bar.
            If str_state = "--" Then
                Response.Write(num_finished_worktime_progress)
            Else
                If Math.Abs(num_finished_worktime_progress_warp) > num_old_estimate_span_warp Then
                    Response.Write("<font color=red>" & num_finished_worktime_progress & "%</font>")
                Else
                    Response.Write(num_finished_worktime_progress & "%")
                End If
            End If

            Response.Write("</td></tr><tr>")

            Response.Write("<td align=left width=70% style='border:none' noWrap>")

            If str_state <> "--" Then
                If num_plan_use_worktime_progress <> 0 AndAlso num_finished_worktime_progress / num_plan_use_worktime_progress < 1 Then
                    Response.Write("<table border=0 cellpadding=0 width=100% cellspacing=0 >")
                ElseIf num_finished_worktime_progress = 0 Then
                    Response.Write("<table border=0 cellpadding=0 width=0% cellspacing=0 >")
                Else
                    Response.Write("<table border=0 cellpadding=0 width=" & num_plan_use_worktime_progress * 100 / num_finished_worktime_progress & "% cellspacing=0 >")
                End If

                Response.Write("<tr>")
                Response.Write("<td bgcolor=blue width=100% height=8 noWrap></td>")
                Response.Write("</tr>	</table>")

            End If

            Response.Write("</td>	<td align=right width=30% style='border:none' noWrap>")

            If str_state = "--" Then
                Response.Write(num_plan_use_worktime_progress)
            Else
                Response.Write(num_plan_use_worktime_progress & "%")
            End If
            ' Worktime cell. It uses the same two-bar scheme as the progress cell, with used
            ' worktime on top scaled against finished worktime below. For example, used 20 and
            ' finished 40 give a top bar of 50% and a bottom bar of 100%.
            Response.Write("</td>	</tr></table></td><td align=center width=120px noWrap>")
            If counter Mod 2 <> 0 Then
                Response.Write("<table border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>")
            Else
                Response.Write("<table class=td1 border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>")
            End If
            Response.Write("<tr><td align=left width=70%  style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")

            If str_state <> "--" Then
                If num_finished_worktime <> 0 AndAlso num_used_worktime / num_finished_worktime < 1 Then
                    Response.Write("<table border=0 cellpadding=0 width=" & num_used_worktime * 100 / num_finished_worktime & "% cellspacing=0 >")
                Else
                    Response.Write("<table border=0 cellpadding=0 width=100% cellspacing=0 >")
                End If

                Response.Write("<tr>")
                ' Red is decided by the used warp against the old estimate worktime warp, the same
                ' pair the status light uses for its second test.
                If Math.Abs(num_used_span_warp) > num_old_estimate_worktime_warp Then
                    Response.Write("<td bgcolor=red width=100% height=8 noWrap></td>")
                ElseIf num_used_worktime <> 0 Then
                    Response.Write("<td bgcolor=blue width=100% height=8 noWrap></td>	")
                End If
                Response.Write("</tr></table>")
            End If

            Response.Write("</td>	<td align=right width=30% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
            If str_state = "--" Then
                Response.Write(num_used_worktime)
            Else
                If Math.Abs(num_used_span_warp) > num_old_estimate_worktime_warp Then
                    Response.Write("<font color=red>" & num_used_worktime & "</font>")
                Else
                    Response.Write(num_used_worktime)
                End If
            End If

            Response.Write("</td>	</tr><tr><td align=left width=70% style='border:none'noWrap>")

            If str_state <> "--" Then
                If num_finished_worktime <> 0 AndAlso num_used_worktime / num_finished_worktime < 1 Then
                    Response.Write("<table border=0 cellpadding=0 width=100% cellspacing=0 >")
                ElseIf num_used_worktime = 0 Then
                    Response.Write("<table border=0 cellpadding=0 width=0% cellspacing=0 >")
                Else
                    Response.Write("<table border=0 cellpadding=0 width=" & num_finished_worktime * 100 / num_used_worktime & "% cellspacing=0 >")
                End If
                Response.Write("<tr><td bgcolor=blue width=100% height=8 noWrap></td></tr></table>")
            End If

            ' Finished worktime is written as is, never coloured.
            Response.Write("</td>	<td align=right width=30% style='border:none' noWrap>" & num_finished_worktime & "</td>")
            Response.Write("</tr></table></td><td align=center cellspacing=0 noWrap>")

            If counter Mod 2 <> 0 Then
                Response.Write("<table border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>")
            Else
                Response.Write("<table class=td1 border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>")
            End If
            ' Forecast finish cell. When the forecast span exceeds the old estimated span by more
            ' than 30 days, the cell shows the pmTooMuch text with the excess in the tooltip
            ' instead of a date. For example, 75 against 40 gives 35 days, so pmTooMuch is shown.
            ' 60 against 40 gives 20 days, so a date is computed from the plan start. The three
            ' outer branches differ only in that the first one colours the date red.
            Response.Write("<tr> ")
            '判断进度和正负变化的正负，来决定颜色
            If IsNumeric(num_forcast_span_warp) AndAlso IsNumeric(num_old_estimate_span_warp) Then
                ' Both warp values are numeric here, so this branch is reached only when a report
                ' exists. A larger forecast span warp marks the forecast date in red.
                If Math.Abs(num_forcast_span_warp) > num_old_estimate_span_warp Then
                    ' A "--" span from a missing report fails IsNumeric, so the cell shows "--"
                    ' instead of computing a date.
                    If IsNumeric(forcast_span_days) AndAlso IsNumeric(old_estimate_span) Then
                        If forcast_span_days - old_estimate_span > 30 Then
                            Response.Write("<td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap title=""" & SFormat1(GetRes("pman_res", "pmOverSpan"), forcast_span_days - old_estimate_span) & """>")
                            Response.Write("<font color=red>" & GetRes("pman_res", "pmTooMuch") & "</font>")
                        Else
                            Response.Write("  <td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
                            Response.Write("<font color=red>" & FmtTime100(GetForcastFinishDate(forcast_span_days, iPlanStartDate)) & "</font>")

                        End If

                    Else
                        Response.Write("  <td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
                        Response.Write("--")
                    End If
                Else
                    If IsNumeric(forcast_span_days) AndAlso IsNumeric(old_estimate_span) Then
                        If forcast_span_days - old_estimate_span > 30 Then
                            Response.Write("<td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap title=""" & SFormat1(GetRes("pman_res", "pmOverSpan"), forcast_span_days - old_estimate_span) & """>")
                            Response.Write("<font color=red>" & GetRes("pman_res", "pmTooMuch") & "</font>")
                        Else
                            Response.Write("  <td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
                            Response.Write(FmtTime100(GetForcastFinishDate(forcast_span_days, iPlanStartDate)))
                        End If

                    Else
                        Response.Write("  <td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
                        Response.Write("--")
                    End If
                End If
            Else
                If IsNumeric(forcast_span_days) AndAlso IsNumeric(old_estimate_span) Then
                    If forcast_span_days - old_estimate_span > 30 Then
                        Response.Write("<td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap title=""" & SFormat1(GetRes("pman_res", "pmOverSpan"), forcast_span_days - old_estimate_span) & """>")
                        Response.Write("<font color=red>" & GetRes("pman_res", "pmTooMuch") & "</font>")
                    Else
                        Response.Write("  <td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
                        Response.Write(FmtTime100(GetForcastFinishDate(forcast_span_days, iPlanStartDate)))

                    End If

                Else
                    Response.Write("  <td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
                    Response.Write("--")
                End If

            End If
            Response.Write("</td></tr><tr>")
            ' Estimated-finish sub-row. With no estimate, it is a bare link to the estimate list.
            ' Otherwise the title attribute is opened here and closed by the final tooltip line
            ' that ends in a quote and >, so every branch in between must leave the attribute
            ' open. Estimates in state N or W get a pmNEstimate line at the top and red text.
            If str_Estimate_state = "--" Then '未发起估时
                Response.Write("<td noWrap align=center width=100%>")
                Response.Write("<a href=../pman/estimate_list.aspx?cboProject=" & msPGuid & "&cboVersion=" & msVGuid & " target=_blank>")
            Else
                Response.Write("<td noWrap align=center width=100% style='border:none;'")
                If str_Estimate_state = "N" Or str_Estimate_state = "W" Then
                    Response.Write("title=""" & GetRes("pman_res", "pmNEstimate") & vbNewLine)
                Else
                    Response.Write("title=""")
                End If
                Response.Write(GetRes("pman_res", "pmEstimate_chance") & GetRes("pman_res", "str_maohao") & str_Estimate_chance & vbNewLine & GetRes("pman_res", "pmEstimate_size") & GetRes("pman_res", "str_maohao") & str_Estimate_size)
                ' When the configured daily hours are non-zero, the worktime is also shown in
                ' person-days using CInt, which rounds half to even. For example, 40 / 8 gives 5,
                ' and 20 / 8 = 2.5 gives 2. A zero setting skips the division.
                If getConfigInfo("daily_hpd") <> 0 Then
                    Response.Write(vbNewLine & (GetRes("pman_res", "pmOld_confirm_effort")) & (GetRes("pman_res", "str_maohao") & str_Estimate_worktime) & (GetRes("pman_res", "worker_time") & "/" & CInt(str_Estimate_worktime / getConfigInfo("daily_hpd")) & GetRes("pman_res", "pmPersonDay")))
                Else
                    Response.Write(vbNewLine & (GetRes("pman_res", "pmOld_confirm_effort")) & (GetRes("pman_res", "str_maohao") & str_Estimate_worktime) & (GetRes("pman_res", "worker_time")))
                End If
                Response.Write(vbNewLine & (GetRes("pman_res", "pmOld_estimate_span")) & (GetRes("pman_res", "str_maohao") & str_assigned_worktime) & (GetRes("infolist_res", "WORKFMT_WORKFMT3")))
                Response.Write(vbNewLine & (GetRes("pman_res", "plan_start_time")) & (GetRes("pman_res", "str_maohao") & iPlanStartDate))
                Response.Write(vbNewLine & (GetRes("pman_res", "pmEstimate_finishdate")) & (GetRes("pman_res", "str_maohao") & Estimate_finishdate))
                Response.Write(vbNewLine & (GetRes("pman_res", "pmNew_effort_warp")) & (GetRes("pman_res", "str_maohao") & str_Estimate_worktime_warp) & "%")
                Response.Write(vbNewLine & (GetRes("pman_res", "pmSpanWarpValue")) & (GetRes("pman_res", "str_maohao") & str_Estimate_span_warp) & "%")
                '回复内容
                Response.Write(vbNewLine & (GetRes("pman_res", "pm_apply_time")) & (GetRes("pman_res", "str_maohao") & str_Estimate_time) & """>")
                '回复链接
                Response.Write("<a href=../pman/estimate_list.aspx?cboProject=" & msPGuid & "&cboVersion=" & msVGuid & " target=_blank>")
            End If
            ' The link text is the estimated finish date, in red while the estimate is in state N
            ' or W.
            If str_Estimate_state = "N" Or str_Estimate_state = "W" Then
                Response.Write("<font color=red>" & Estimate_finishdate & "</font>")
            Else
                Response.Write(Estimate_finishdate)
            End If
            Response.Write("</a> </td></tr></table></td><td align=center cellspacing=0 noWrap>")
            If counter Mod 2 <> 0 Then
                Response.Write("<table border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>")
            Else
                Response.Write("<table class=td1 border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>")
            End If
            Response.Write("<tr><td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
            ' IsNumeric keeps "--" out of the Math.Abs comparison. The forecast worktime turns red
            ' when its warp exceeds the old estimate worktime warp.
            If IsNumeric(num_forcast_worktime_warp) Then
                If Math.Abs(num_forcast_worktime_warp) > num_old_estimate_worktime_warp Then
                    Response.Write("<font color=red>" & num_forcast_worktime & "</font>	")
                Else
                    Response.Write(num_forcast_worktime)
                End If
            Else
                Response.Write(num_forcast_worktime)
            End If

            Response.Write("</td></tr><tr>")
            ' Estimated-worktime sub-row. It has the same tooltip and link as the finish-date
            ' sub-row above, but the text is the estimated worktime. A change to the tooltip has
            ' to be made in both places.
            If str_Estimate_state = "--" Then
                Response.Write("<td noWrap align=center width=100%>")
                Response.Write("<a href=../pman/estimate_list.aspx?cboProject=" & msPGuid & "&cboVersion=" & msVGuid & " target=_blank>")
            Else
                Response.Write("<td noWrap align=center width=100% style='border:none;'")
                If str_Estimate_state = "N" Or str_Estimate_state = "W" Then
                    Response.Write("title=""" & GetRes("pman_res", "pmNEstimate") & vbNewLine)
                Else
                    Response.Write("title=""")
                End If
                Response.Write(GetRes("pman_res", "pmEstimate_chance") & GetRes("pman_res", "str_maohao") & str_Estimate_chance & vbNewLine & GetRes("pman_res", "pmEstimate_size") & GetRes("pman_res", "str_maohao") & str_Estimate_size)
                If getConfigInfo("daily_hpd") <> 0 Then
                    Response.Write(vbNewLine & (GetRes("pman_res", "pmOld_confirm_effort")) & (GetRes("pman_res", "str_maohao") & str_Estimate_worktime) & (GetRes("pman_res", "worker_time") & "/" & CInt(str_Estimate_worktime / getConfigInfo("daily_hpd")) & GetRes("pman_res", "pmPersonDay")))
                Else
                    Response.Write(vbNewLine & (GetRes("pman_res", "pmOld_confirm_effort")) & (GetRes("pman_res", "str_maohao") & str_Estimate_worktime) & (GetRes("pman_res", "worker_time")))
                End If
                Response.Write(vbNewLine & (GetRes("pman_res", "pmOld_estimate_span")) & (GetRes("pman_res", "str_maohao") & str_assigned_worktime) & (GetRes("infolist_res", "WORKFMT_WORKFMT3")))
                Response.Write(vbNewLine & (GetRes("pman_res", "plan_start_time")) & (GetRes("pman_res", "str_maohao") & iPlanStartDate))
                Response.Write(vbNewLine & (GetRes("pman_res", "pmEstimate_finishdate")) & (GetRes("pman_res", "str_maohao") & Estimate_finishdate))
                Response.Write(vbNewLine & (GetRes("pman_res", "pmNew_effort_warp")) & (GetRes("pman_res", "str_maohao") & str_Estimate_worktime_warp) & "%")
                Response.Write(vbNewLine & (GetRes("pman_res", "pmSpanWarpValue")) & (GetRes("pman_res", "str_maohao") & str_Estimate_span_warp) & "%")
                '回复内容
                Response.Write(vbNewLine & (GetRes("pman_res", "pm_apply_time")) & (GetRes("pman_res", "str_maohao") & str_Estimate_time) & """>")
                '回复链接
                Response.Write("<a href=../pman/estimate_list.aspx?cboProject=" & msPGuid & "&cboVersion=" & msVGuid & " target=_blank>")
            End If
            If str_Estimate_state = "N" Or str_Estimate_state = "W" Then
                Response.Write("<font color=red>" & str_Estimate_worktime & "</font>")
            Else
                Response.Write(str_Estimate_worktime)
            End If

            Response.Write("</a></td></tr></table></td>")
            ' Report cell. With a report, its tooltip lists the reporter, dates, chance, used
            ' span, worktimes, progress and forecast, and the report date links to the report
            ' detail by the report's gguid. The N and W states add a pmNReport line. The title
            ' attribute stays open until the last tooltip line writes the closing quote and >.
            If str_state = "--" Then
                Response.Write("<td align=center cellspacing=0 noWrap>")
            Else
                Response.Write("<td noWrap align=center cellspacing=0 ")
                If str_state = "N" Or str_state = "W" Then
                    Response.Write("title=""" & GetRes("pman_res", "pmNReport") & vbNewLine)
                Else
                    Response.Write("title=""")
                End If
                Response.Write(GetRes("pman_res", "msVC_BugrUser") & GetRes("pman_res", "str_maohao") & str_Estimate_uguid & vbNewLine & GetRes("pman_res", "msVC_BugrDate") & GetRes("pman_res", "str_maohao") & str_Report_date & vbNewLine & GetRes("cateman_res", "REPORTTIME_name") & GetRes("pman_res", "str_maohao") & str_Report_chance & vbNewLine & GetRes("pman_res", "pmUsed_span") & GetRes("pman_res", "str_maohao") & str_used_span & (GetRes("infolist_res", "WORKFMT_WORKFMT3")))
                If getConfigInfo("daily_hpd") <> 0 Then
                    ' Used and assigned worktime are both converted to person-days with CInt's
                    ' half-to-even rounding. For example, 12 / 8 = 1.5 rounds to 2.
                    Response.Write(vbNewLine & (GetRes("pman_res", "pmWorktime2_a")) & (GetRes("pman_res", "str_maohao") & num_used_worktime) & (GetRes("pman_res", "worker_time") & "/" & CInt(num_used_worktime / getConfigInfo("daily_hpd")) & GetRes("pman_res", "pmPersonDay")) & vbNewLine & GetRes("pman_res", "pmWorktime_a") & GetRes("pman_res", "str_maohao") & iAssigned_worktime & GetRes("pman_res", "worker_time") & "/" & CInt(iAssigned_worktime / getConfigInfo("daily_hpd")) & GetRes("pman_res", "pmPersonDay"))
                Else
                    Response.Write(vbNewLine & (GetRes("pman_res", "pmWorktime2_a")) & (GetRes("pman_res", "str_maohao") & num_used_worktime) & (GetRes("pman_res", "worker_time") & vbNewLine & GetRes("pman_res", "pmWorktime_a") & GetRes("pman_res", "str_maohao") & iAssigned_worktime & GetRes("pman_res", "worker_time")))
                End If
                Response.Write(vbNewLine & (GetRes("pman_res", "pmPlan_use_worktime_progress")) & (GetRes("pman_res", "str_maohao") & num_plan_use_worktime_progress & "%" & vbNewLine & GetRes("pman_res", "pmProgress") & GetRes("pman_res", "str_maohao") & num_finished_worktime_progress) & "%")
                If getConfigInfo("daily_hpd") <> 0 Then
                    Response.Write(vbNewLine & (GetRes("pman_res", "pmForcast_worktime")) & (GetRes("pman_res", "str_maohao") & num_forcast_worktime) & (GetRes("pman_res", "worker_time") & "/" & CInt(num_forcast_worktime / getConfigInfo("daily_hpd")) & GetRes("pman_res", "pmPersonDay")))
                Else
                    Response.Write(vbNewLine & (GetRes("pman_res", "pmForcast_worktime")) & (GetRes("pman_res", "str_maohao") & num_forcast_worktime) & (GetRes("pman_res", "worker_time")))
                End If
                Response.Write(vbNewLine & (GetRes("pman_res", "pmForcast_span")) & (GetRes("pman_res", "str_maohao") & forcast_span_days) & (GetRes("infolist_res", "WORKFMT_WORKFMT3")) & vbNewLine & GetRes("pman_res", "rpt_reportdatetime") & GetRes("pman_res", "str_maohao") & str_Report_time & """>")
                Response.Write("<a href=../pman/proj_state_detail_frame.aspx?eguid=" & guid & " target=_blank>")
            End If

            ' The report count is always shown under the date and links to the report list for
            ' this version. The count is red while any PROJ_STATE report for the version is still
            ' in state N or W.
            Response.Write(str_Report_date)
            Response.Write("<br><a href=../pman/proj_state_list.aspx?cboProject=" & msPGuid & "&cboVersion=" & msVGuid & " target=_blank>")

            ' Each row runs two more count queries, one for pending reports and one for all
            ' reports, on top of the two proj_state lookups made earlier.
            If getNumApply(msPGuid, msVGuid) > 0 Then
                Response.Write("<font color=red>( " & GetReportNumber(msPGuid, msVGuid) & " )</font>")
            Else
                Response.Write("( " & GetReportNumber(msPGuid, msVGuid) & " )")
            End If

            Response.Write("</td>")

            ' Advances to the next version. Without this call the Do While loop never reaches eof.
            objRst.MoveNext()
        Loop
        ' Only the closing table tag is written after the last row. This method writes no opening
        ' tag for it.
        Response.Write("</table>")

    End Function

    ''' <summary>
    ''' Returns the date on which the span-th working day falls, counting the start date itself as
    ''' day 1. It backs up one day, then steps forward a day at a time and counts only days whose
    ''' style is DSNORMAL. For example, with a Monday start, a span of 3 and a normal week, the
    ''' result is Wednesday. A start that is not a date, or a span that is not numeric, returns
    ''' "--".
    ''' </summary>
    Function GetForcastFinishDate(ByVal span, ByVal startdate)
        Dim BeginDate, sReturnValue, icount
        icount = 0
        If (IsDate(startdate)) Then
            BeginDate = DateAdd("d", -1, startdate)
        Else
            sReturnValue = "--"
            Return sReturnValue
        End If
        If IsNumeric(span) Then
            ' CInt rounds, so a span of 0.4 also returns the start date unchanged. A negative span
            ' skips the loop and returns the day before the start.
            If CInt(span) = 0 Then
                sReturnValue = startdate.ToString
                Return sReturnValue
            End If

            ' A fractional span counts up to the next whole working day. For example, 2.5 stops
            ' after the third normal day.
            While icount < span
                BeginDate = DateAdd("d", 1, BeginDate)
                If (getDateStyleForDay("", BeginDate) = "DSNORMAL") Then
                    icount = icount + 1
                End If
            End While
            sReturnValue = BeginDate.ToString
        Else
            sReturnValue = "--"
        End If

        Return sReturnValue
    End Function
    '获得产品/计划/自测报告的数量
    Function GetReportNumber(ByVal pguid, ByVal vguid)
        ' Counts every PROJ_STATE report for the project and version whatever its state. This
        ' total is the number shown in brackets in the report cell.
        Dim ReportNumber

        strSQL = "select count(*) from proj_state"
        strSQL = strSQL & " where report_type='PROJ_STATE' and pguid=" & common.utils.SqlEncode(pguid) & " and vguid=" & common.utils.SqlEncode(vguid)
        ReportNumber = common.db.getSQLCount2("", strSQL)
        GetReportNumber = ReportNumber
    End Function
    '获取预测工时进度
    Function getForcastWorktimeWarp(ByVal forcast_worktime, ByVal estimate_worktime)
        ' Relative deviation of the forecast from the estimate, rounded to two decimals. For
        ' example, a forecast of 120 against an estimate of 100 gives 0.2. Non-numeric inputs or a
        ' zero estimate leave the return value unset.
        If (IsNumeric(forcast_worktime) And IsNumeric(estimate_worktime) AndAlso estimate_worktime <> 0) Then
            getForcastWorktimeWarp = Math.Round(((forcast_worktime - estimate_worktime) / estimate_worktime) * 1.0, 2)
        End If
    End Function
    ''' <summary>
    ''' Counts this version's PROJ_STATE reports that are still in state N or W. A non-zero result
    ''' turns the report count red.
    ''' </summary>
    Function getNumApply(ByVal pguid, ByVal vguid) '已有多少同行反馈进度
        strSQL = "select count(*) from proj_state where (pguid="
        strSQL = strSQL & common.utils.SqlEncode(pguid) & " and vguid=" & SqlEncode(vguid)
        strSQL = strSQL & ") and (state='N' or state='W') and report_type= " & common.utils.SqlEncodeUnicode("PROJ_STATE")
        getNumApply = common.db.getSQLCount2("", strSQL)
    End Function
    ''' <summary>
    ''' The same pending count as getNumApply, but over ESTIMATE and FROM_VER rows instead of
    ''' progress reports.
    ''' </summary>
    Function getEstiNumApply(ByVal pguid, ByVal vguid) '已有多少同行反馈估时
        strSQL = "select count(*) from proj_state where (pguid="
        strSQL = strSQL & common.utils.SqlEncode(pguid) & " and vguid=" & SqlEncode(vguid)
        strSQL = strSQL & ") and (state='N' or state='W') and (report_type= " & common.utils.SqlEncodeUnicode("ESTIMATE") & " or report_type= " & common.utils.SqlEncodeUnicode("FROM_VER") & ")"
        getEstiNumApply = common.db.getSQLCount2("", strSQL)
    End Function
End Class
