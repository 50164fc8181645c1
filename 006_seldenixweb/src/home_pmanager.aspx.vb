' Writes a project manager's home page. On load, the page writes headers, checks the login and
' checks the sys_paddnew permission. WriteProjectList and WriteProjectStatusReport each select
' projects or versions where the sUGuid field matches padmin or sadmin. They then write HTML table
' rows straight to Response, one row per project or version. The row functions call the small
' query helpers further down (GetNum, GetForcastFinishDate, GetReportNumber, getNumApply). Those
' helpers build SQL text and take one scalar back from common.db. GetReportNumber and getNumApply
' also overwrite the shared strSQL field each time they run.
Imports seldenix.common
Imports System.Math
''' <summary>
''' The fields hold per-request state. Both row writers read sUGuid, and the two report-count
''' helpers overwrite strSQL. Fields declared without a type are Object, so comparisons and
''' arithmetic on them are late-bound.
''' </summary>
Public Class home_pmanager
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Both row writers put this value through SqlEncode and compare it with padmin and sadmin. A
    ''' row is written only for projects where the current value matches one of those two columns.
    ''' </summary>
    Protected sUGuid
    Protected sUserName
    Protected sIp
    Protected sTime
    Protected strWelcome
    Protected olist As New common.GridPage '创建list对象
    ''' <summary>
    ''' Shared query text for GetReportNumber and getNumApply. Each of them replaces the whole
    ''' string before running it. WriteProjectList declares a local strSQL, which hides this field
    ''' inside that function.
    ''' </summary>
    Protected strSQL

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        ' CODEGEN: 该调用是 ASP.NET Web 窗体设计器所必需的。
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Runs on every request before any row writer can be called from the page.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The headers go out first. The login check and the permission check then run in that
        ' order, so the permission test only sees requests that passed the login check.
        common.utils.WriteAspHeader()
        common.utils.LoginCheck()
        common.utils.NoPermEnd("", "sys_paddnew") '如果没有权限将被中止，以下代码会略
    End Sub

    ''' <summary>
    ''' The field, table and condition are concatenated as given. Every value inside sWhere must
    ''' already be passed through SqlEncode, as the callers here do.
    ''' </summary>
    Function GetNum(ByVal sField, ByVal sTable, ByVal sWhere)
        Dim sSQL, nErr
        ' Builds select count(field) from table where condition. For example, GetNum("gguid",
        ' "sys_pver", "pguid=" & SqlEncode(id)) counts the versions of one project. A caller
        ' passing an empty sWhere would leave a bare "where" in the text.
        sSQL = "select count(" & sField & ") from " & sTable & " where " & sWhere & ""
        ' The single count is read back through getSQLCount2, and the result is returned as is,
        ' with no conversion.
        nErr = common.db.getSQLCount2("", sSQL)
        GetNum = nErr
    End Function

    ''' <summary>
    ''' Same shape as GetNum, but builds select sum(field). It still reads the scalar through
    ''' getSQLCount2, so the caller gets whatever single value that helper returns for the sum
    ''' query.
    ''' </summary>
    Function GetSum(ByVal sField, ByVal sTable, ByVal sWhere)
        Dim sSQL, nErr
        sSQL = "select sum(" & sField & ") from " & sTable & " where " & sWhere & ""
        nErr = common.db.getSQLCount2("", sSQL)
        GetSum = nErr
    End Function

    ''' <summary>
    ''' Packs the three values into a zero-based array of three slots (Dim s(2) gives indexes 0 to
    ''' 2) and passes them with the template to SFormat. The values keep their order: value1 fills
    ''' slot 0 and value3 fills slot 2.
    ''' </summary>
    Function SFormat3(ByVal str, ByVal value1, ByVal value2, ByVal value3)
        Dim s1
        s1 = str
        Dim s(2)
        s(0) = value1
        s(1) = value2
        s(2) = value3
        SFormat3 = common.utils.SFormat(s1, s)
    End Function

    '判断附件大小
    Function SFormatSize(ByVal num)
        Dim nSize, sSize
        ' CLng limits num to the Int64 range and rounds it. 1048576 bytes gives 1.
        nSize = CLng(num) / (1024 * 1024) '将文件大小换算成M
        ' A size small enough to format as 0.00 is shown as plain "0" rather than "0.00". For
        ' example, 1000 bytes divided by 1048576 gives about 0.00095, which becomes "0M". 5242880
        ' bytes gives 5, so the result is SFormatDouble's text for 5 followed by M.
        If common.utils.SFormatDouble(nSize) & "" = "0.00" Then
            sSize = "0"
        Else
            sSize = common.utils.SFormatDouble(nSize)
        End If
        sSize = sSize & "M"
        SFormatSize = sSize
    End Function

    ''' <summary>
    ''' Collects eight schedule and effort figures for one project version into a
    ''' NameValueCollection and returns it. The figures are spans in working days, summed task
    ''' durations, the stored warp values of the version, and two relative deviations. Non-numeric
    ''' or missing inputs are stored as 0, so callers can always read every key.
    ''' </summary>
    Function getValue(ByVal pguid, ByVal vguid)
        Dim nn, mm
        Dim oRS
        Dim dateSTime, dateFTime, dateETime, sPuser
        ' Both dates start as a parseable placeholder. The IsDate checks below then fail only when
        ' a lookup actually returns unusable text.
        dateSTime = "1900-01-01"
        dateFTime = "1900-01-01"
        nn = 0
        mm = 0

        Dim doc As New System.Collections.Specialized.NameValueCollection
        ' Takes the latest task finish date of the version. With no tasks the max is null, so
        ' ToString of the DBNull value gives empty text, IsDate fails and assigned_span falls back
        ' to 0.
        Dim sSQL = "select max(pfinishdate)  from prm_task where pguid=" & common.utils.SqlEncode(pguid) & " and vguid=" & common.utils.SqlEncode(vguid)
        ' A nonzero result from OpenDbRst is treated as a database failure. The localized error
        ' text is written and the response ends, so no partial collection is returned.
        If common.db.OpenDbRst("", sSQL, oRS, False) <> 0 Then
            System.Web.HttpContext.Current.Response.Write(common.utils.getRes("pub_res", "gsDataBaseError"))
            System.Web.HttpContext.Current.Response.End()
        End If
        If Not oRS.Eof Then dateFTime = oRS(0).value.ToString() & ""
        dateSTime = common.utils.getProjVerValue(pguid, vguid, "planstartdate") '取项目的计划开始时间
        If IsDate(dateSTime) And IsDate(dateFTime) Then
            ' Working days from the planned start of the version to the latest task finish date,
            ' as computed by getWorkDaysBetweenDate and stored as text.
            doc.Add("assigned_span", CType(common.utils.getWorkDaysBetweenDate("", dateSTime, dateFTime), String))
        Else
            doc.Add("assigned_span", 0)
        End If

        dateETime = common.utils.getProjVerValue(pguid, vguid, "planfinishdate") '取项目的计划完成时间
        If IsDate(dateSTime) And IsDate(dateETime) Then
            ' Working days from the planned start to the planned finish of the version. This is
            ' the baseline against which assigned_span is measured.
            doc.Add("old_estimate_span", CType(common.utils.getWorkDaysBetweenDate("", dateSTime, dateETime), String))
        Else
            doc.Add("old_estimate_span", 0)
        End If
        ' The stored "0" text compares as numeric zero here, which skips the division when the
        ' baseline span is empty. nn then stays 0.
        If doc("old_estimate_span") <> 0 Then
            ' Relative overrun as a fraction, not a percent. For example, an assigned span of 60
            ' against a baseline of 50 gives (60 - 50) / 50 = 0.2, and a span of 40 gives -0.2.
            nn = ((CType(doc("assigned_span"), Double) - CType(doc("old_estimate_span"), Double)) / CType(doc("old_estimate_span"), Double)) * 1.0 '延误的百分数
        End If
        doc.Add("assigned_span_warp", CType(nn, String))
        ''begin!计算工作量
        sSQL = "select sum(cast(pduration as bigint)) from prm_task where pguid=" & common.utils.SqlEncode(pguid) & " and vguid=" & common.utils.SqlEncode(vguid) & " and tasktp<>''"
        doc.Add("assigned_worktime", CType(common.db.getSQLCount2("", sSQL), String))
        sPuser = common.utils.getProjVerValue(pguid, vguid, "planprojworktime") & ""
        ' Empty or non-numeric planned work time is stored as 0. The division guard below then
        ' sees zero and leaves mm at 0.
        If Not IsNumeric(sPuser) Then
            doc.Add("old_estimate_worktime", 0)
        Else
            doc.Add("old_estimate_worktime", CType(sPuser, String))
        End If
        sPuser = common.utils.getProjVerValue(pguid, vguid, "pver_new_worktime_warp") & ""
        If Not IsNumeric(sPuser) Then
            doc.Add("old_estimate_worktime_warp", 0)
        Else
            doc.Add("old_estimate_worktime_warp", CType(sPuser, String))
        End If
        sPuser = common.utils.getProjVerValue(pguid, vguid, "pver_new_span_warp") & ""
        If Not IsNumeric(sPuser) Then
            doc.Add("old_estimate_span_warp", 0)
        Else
            doc.Add("old_estimate_span_warp", CType(sPuser, String))
        End If
        ' Same guard as for the span: a zero planned work time skips the deviation and keeps
        ' assigned_worktime_warp at 0.
        If doc("old_estimate_worktime") <> 0 Then
            ' Relative effort overrun as a fraction. For example, 1200 assigned against 1000
            ' planned gives (1200 - 1000) / 1000 = 0.2.
            mm = ((CType(doc("assigned_worktime"), Double) - CType(doc("old_estimate_worktime"), Double)) / CType(doc("old_estimate_worktime"), Double)) * 1.0 '延误的百分数
        End If
        doc.Add("assigned_worktime_warp", CType(mm, String))
        getValue = doc
    End Function

    ''' <summary>
    ''' Writes one table row per valid project that the user administers as padmin or sadmin, after
    ''' two line breaks. The row holds the project name link, message links to both admins, and six
    ''' counts. Each count links through main2.aspx to a filtered list page. Only row markup is
    ''' written here; the function writes no table tags.
    ''' </summary>
    Function WriteProjectList()
        Dim oRS
        Dim sPguid, sPadmin, sSadmin, sPname, nPstateNum, nNpstateNum, nRepChecknum, nDailyCheckNum
        Dim nAssignedWorktime1, nAssignedWorktime2
        Dim sAdminGuid, sSadminGuid, strSQL
        strSQL = "select p.gguid, p.pname, upadmin.uname as padmin, usadmin.uname as sadmin, "
        strSQL = strSQL & "upadmin.gguid as padminid, usadmin.gguid as sadminid "
        strSQL = strSQL & "from sys_project p "
        ' Left joins keep a project in the list even when an admin guid has no matching sys_user
        ' row. The admin name and id then come back empty.
        strSQL = strSQL & "left join sys_user upadmin on p.padmin=upadmin.gguid "
        strSQL = strSQL & "left join sys_user usadmin on p.sadmin=usadmin.gguid "
        strSQL = strSQL & "where (p.padmin=" & common.utils.SqlEncode(sUGuid) & " or p.sadmin=" & common.utils.SqlEncode(sUGuid) & ") and p.isvalid='Y' "
        Response.Write("<br><br>")

        Call common.db.OpenDbRst("", strSQL, oRS, False)
        Do While Not oRS.eof
            sPguid = oRS("gguid").Value.ToString()
            sSadminGuid = oRS("sadminid").Value.ToString()
            sAdminGuid = oRS("padminid").Value.ToString()
            ' Names are HtmlEncoded before they are written. The guids read here go into URLs and
            ' onclick text without encoding.
            sSadmin = Server.HtmlEncode(oRS("sadmin").Value.ToString())
            sPadmin = Server.HtmlEncode(oRS("padmin").Value.ToString())
            sPname = Server.HtmlEncode(oRS("pname").Value.ToString())
            ' Counts the versions of the project. This number links to the version view of
            ' proj_list (m=2).
            nNpstateNum = GetNum("gguid", "sys_pver", "pguid=" & common.utils.SqlEncode(sPguid))
            nPstateNum = GetNum("gguid", "prm_task", "pguid=" & common.utils.SqlEncode(sPguid) & " and tasktp<>'' and (state='P') ")
            ' Overdue tasks: task rows that are neither Y nor X and whose finishdate is before the
            ' current time, passed through SDateTimeEnc. The count is shown in orange.
            nRepChecknum = GetNum("gguid", "prm_task", "pguid=" & common.utils.SqlEncode(sPguid) & " and tasktp<>'' and (state<>'Y' and state<>'X') and finishdate<" & common.utils.SDateTimeEnc(Now) & " ")
            ' Daily report entries of the project still in checkstate N.
            nDailyCheckNum = GetNum("gguid", "daily_taskcontent", "pguid=" & common.utils.SqlEncode(sPguid) & " and checkstate='N' ")
            ' Works are tied to the project only through their task, hence the join on tguid. This
            ' count covers work states P or X, and the next one covers state N. The two are
            ' written in that order.
            nAssignedWorktime2 = GetNum("prm_works.gguid", "prm_works join prm_task on prm_works.tguid=prm_task.gguid", "(prm_works.state='P' or prm_works.state='X') and prm_task.pguid=" & common.utils.SqlEncode(sPguid))
            nAssignedWorktime1 = GetNum("prm_works.gguid", "prm_works join prm_task on prm_works.tguid=prm_task.gguid", "prm_works.state='N' and prm_task.pguid=" & common.utils.SqlEncode(sPguid))

            Response.Write("<tr align=center height=20>")
            ' The inner page path and its query go through SUrlEnc as one value of main2.aspx's u
            ' parameter, and target=_top replaces the whole frame set.
            Response.Write("<td align=left><a href=../main2.aspx?u=" & common.utils.SUrlEnc("pman/proj_list.aspx?m=0&pguid=" & sPguid) & " target=_top>" & sPname & "</a></td>")
            Response.Write("<td><A href='#' onclick=""openwin('../personal/message_send.aspx?uguid=" & sAdminGuid & "','',640,480);return false;"">" & sPadmin & "</a></td>")
            ' With no sadmin name, the cell gets dealEmptyStr's placeholder and no message link,
            ' because there is no user to message.
            If sSadmin & "" = "" Then
                Response.Write("<td>" & common.utils.dealEmptyStr(sSadmin) & "</td>")
            Else
                Response.Write("<td><A href='#' onclick=""openwin('../personal/message_send.aspx?uguid=" & sSadminGuid & "','',640,480);return false;"">" & common.utils.dealEmptyStr(sSadmin) & "</a></td>")
            End If
            Response.Write("<td><a href=../main2.aspx?u=" & common.utils.SUrlEnc("pman/proj_list.aspx?m=2&pguid=" & sPguid) & " target=_top>" & nNpstateNum & "</a></td>")
            Response.Write("<td><a href=../main2.aspx?u=" & common.utils.SUrlEnc("pprm/plan_list.aspx?taskstate=P&lastpcd=" & sPguid) & " target=_top>" & nPstateNum & "</a></td>")
            Response.Write("<td><a href=../main2.aspx?u=" & common.utils.SUrlEnc("pprm/plan_list.aspx?taskstate=NP&lastpcd=" & sPguid) & " target=_top><font color=orange>" & nRepChecknum & "</font></a></td>")
            Response.Write("<td><a href=../main2.aspx?u=" & common.utils.SUrlEnc("pdaily/drpt_check.aspx?lastpcd=" & sPguid) & " target=_top>" & nDailyCheckNum & "</a></td>")
            ' Only the path is URL-encoded here. lastpcd is appended after the encoded value, so
            ' it reaches main2.aspx as its own parameter instead of inside u. The works links in
            ' this cell and the next have the same target and differ only in the count shown.
            Response.Write("<td><a href=../main2.aspx?u=" & common.utils.SUrlEnc("pprm/myworks.aspx") & "&lastpcd=" & sPguid & " target=_top>" & nAssignedWorktime2 & "</a></td>")
            Response.Write("<td><a href=../main2.aspx?u=" & common.utils.SUrlEnc("pprm/myworks.aspx") & "&lastpcd=" & sPguid & " target=_top>" & nAssignedWorktime1 & "</a></td>")
            Response.Write("</tr>")
            oRS.MoveNext()
        Loop
    End Function

    '写项目进展报告
    Function WriteProjectStatusReport()
        ' Counts the rows written so far, starting from 1 for the first version. Odd counts get a
        ' plain row and even counts get class td1, which gives striped rows. The count also forms
        ' the row id, for example tdg1, tdg2.
        Dim nCount As Object = 0
        Dim pguid, vguid, pverIscontrol, pverState, pverIsValid, assigned_worktime, Old_estimate_span, Old_estimate_worktime_warp, Old_estimate_span_warp, Finished_worktime, Finished_worktime_progress_warp, used_worktime_warp, forcast_worktime_warp, forcast_span_warp, plan_use_worktime_progress, used_worktime, forcast_worktime, state, Estimate_span, report_datetime, pcheck_state, State_chance, Report_time
        Dim sstp7, sspa7, sspa5, sPname, sPvname, sPadminName, sSadminname, sStartTime, sRepTime, strSql
        Dim pver_Finished_worktime_progress
        Dim Estimate_finishdate, Estimate_worktime, StateE, Estimate_uguid, Estimate_chance, Estimate_size, New_worktime_warp, New_span_warp, Estimate_time, Plan_span, Used_span
        ' Selects versions in state D, T or M where both the version and its project are valid and
        ' the user is padmin or sadmin of the project. The rows are ordered by project name, then
        ' by sortid descending, so the highest sortid of each project comes first.
        sstp7 = "SELECT sys_pver.gguid as vguid, pguid, pname, pvname,pver_iscontrol,pvstate,sys_pver.isvalid as isvalid,planstartdate,planfinishdate "
        sstp7 = sstp7 & " FROM sys_pver INNER JOIN"
        sstp7 = sstp7 & " sys_project ON sys_pver.pguid = sys_project.gguid"
        sstp7 = sstp7 & " WHERE (pvstate = 'D' OR  pvstate = 'T' OR  pvstate = 'M')"
        sstp7 = sstp7 & " AND (sys_pver.isvalid = 'Y') and sys_project.isvalid='Y' " & " AND (padmin=" & common.utils.SqlEncode(sUGuid) & " or sadmin=" & common.utils.SqlEncode(sUGuid) & ")"
        sstp7 = sstp7 & " order by pname,sys_pver.sortid desc"
        Call common.db.OpenDbRst("", sstp7, sspa7, False) '运行语句获得最后一个版本
        ' Per version, the loop reads the latest PROJ_STATE report and the latest estimate record.
        ' It then writes one row with a warning icon, names, dates, two pairs of progress bars, a
        ' forecast finish date, effort figures and a report summary cell.
        Do While Not sspa7.eof
            nCount = nCount + 1
            pguid = sspa7("pguid").Value.ToString()
            vguid = sspa7("vguid").Value.ToString()
            sPvname = Server.HtmlEncode(sspa7("pvname").Value.ToString() & "")
            sPname = Server.HtmlEncode(sspa7("pname").Value.ToString() & "")
            ' Admin names are looked up per row through getProjValue and getUserValue rather than
            ' joined in the query. Each row therefore costs extra lookups.
            sPadminName = Server.HtmlEncode(common.utils.getUserValue(common.utils.getProjValue(pguid, "padmin"), "uname") & "")
            sSadminname = Server.HtmlEncode(common.utils.getUserValue(common.utils.getProjValue(pguid, "sadmin"), "uname") & "")
            ' Formatted start and finish dates. Later code feeds sStartTime to IsDate and
            ' GetForcastFinishDate, so its formatted text must still parse as a date for forecasts
            ' to appear.
            sStartTime = common.utils.FmtTime100(sspa7("planstartdate").Value.ToString())
            sRepTime = common.utils.FmtTime100(sspa7("planfinishdate").Value.ToString())
            pverIscontrol = sspa7("pver_iscontrol").Value.ToString() & ""
            pverState = sspa7("pvstate").Value.ToString() & ""
            pverIsValid = sspa7("isvalid").Value.ToString() & ""
            ' TOP 1 with order by report_date desc picks the most recent PROJ_STATE report of this
            ' version.
            strSql = "select TOP 1 gguid,estimate_chance,finished_worktime_progress,plan_use_worktime_progress,used_worktime,"
            strSql = strSql & "finished_worktime,forcast_span,forcast_worktime,old_estimate_span,"
            strSql = strSql & "old_estimate_worktime_warp,old_estimate_span_warp,finished_worktime_progress_warp,"
            strSql = strSql & "estimate_uguid,estimate_time,estimate_chance,used_span,assigned_worktime,"
            strSql = strSql & "used_worktime_warp,forcast_span_warp,forcast_worktime_warp,report_date,state from proj_state "
            strSql = strSql & "where pguid=" & common.utils.SqlEncode(pguid) & " and vguid=" & common.utils.SqlEncode(vguid)
            strSql = strSql & "  and report_type='PROJ_STATE' "
            strSql = strSql & "order by report_date desc"
            Call common.db.OpenDbRst("", strSql, sspa5, False)
            If Not sspa5.eof Then
                ' Percent-like fields are divided by 100 and rounded to two places. For example, a
                ' stored 4550 becomes 45.5, which is later shown as 45.5%. The late-bound division
                ' converts the column text to a number.
                pver_Finished_worktime_progress = Round(sspa5("finished_worktime_progress").Value.ToString() / 100, 2)                 '项目总进度
                plan_use_worktime_progress = Round(sspa5("plan_use_worktime_progress").Value.ToString() / 100, 2)               '计划进度(实际耗时进展)
                Old_estimate_worktime_warp = Round(sspa5("Old_estimate_worktime_warp").Value.ToString() / 100, 2)              '计划耗时
                Old_estimate_span_warp = Round(sspa5("Old_estimate_span_warp").Value.ToString() / 100, 2)               '计划进度(实际历时进展)
                ' Time fields are divided by 60 and rounded to two places. For example, a stored
                ' 150 becomes 2.5.
                used_worktime = Round(sspa5("used_worktime").Value.ToString() / 60, 2)                      '实际耗时(个人日)
                Finished_worktime = Round(sspa5("finished_worktime").Value.ToString() / 60, 2)                     '实际进度(个人日)
                Finished_worktime_progress_warp = Round(sspa5("Finished_worktime_Progress_warp").Value.ToString() / 100, 2) '实际进度(百分比)
                used_worktime_warp = Round(sspa5("used_worktime_warp").Value.ToString() / 100, 2)                         '实际进度(实际历时进展)
                forcast_worktime = Round(sspa5("forcast_worktime").Value.ToString() / 60, 2)                     '预计总耗时(个人日)
                Estimate_span = sspa5("forcast_span").Value.ToString()                                  '预计总历时(日期)
                state = sspa5("state").Value.ToString()
                report_datetime = common.utils.FmtTime100(sspa5("report_date").Value.ToString())                       '上报时间
                pcheck_state = sspa5("gguid").Value.ToString()                                                                 '上报id
                forcast_worktime_warp = Round(sspa5("forcast_worktime_warp").Value.ToString() / 100, 2)               '项目延误度(百分比)
                forcast_span_warp = Round(sspa5("forcast_span_warp").Value.ToString() / 100, 2)                      '历时延误度(百分比)
                Estimate_uguid = Server.HtmlEncode(common.utils.getUserValue(sspa5("estimate_uguid").Value.ToString(), "uname") & "") '上报人
                ' estimate_time is parsed with CDate and only its date part is kept before
                ' formatting. Any time of day is dropped from the display.
                Report_time = common.utils.FmtTime100(CDate(sspa5("estimate_time").Value.ToString()).Date) '上报时间
                State_chance = sspa5("estimate_chance").Value.ToString()                                                         '管理等级
                Used_span = sspa5("used_span").Value.ToString()                                                                         '已用时间（日历天）
                assigned_worktime = Round(sspa5("assigned_worktime").Value.ToString() / 60, 2)                 '实际耗时（个人日）
                Old_estimate_span = sspa5("old_estimate_span").Value.ToString()                                                             '计划历时
            Else
                ' With no report, every figure becomes "--". state equal to "--" is the single
                ' flag the rendering below tests to skip bars, icons and percent signs.
                pver_Finished_worktime_progress = "--"
                plan_use_worktime_progress = "--"
                Old_estimate_worktime_warp = "--"
                Old_estimate_span_warp = "--"
                used_worktime = "--"
                Finished_worktime = "--"
                Finished_worktime_progress_warp = "--"
                used_worktime_warp = "--"
                Old_estimate_worktime_warp = "--"
                forcast_worktime = "--"
                Estimate_span = "--"
                state = "--"
                report_datetime = "--"
                pcheck_state = "--"
                forcast_worktime_warp = "--"
                forcast_span_warp = "--"
                Estimate_uguid = "--"
                Report_time = "--"
                State_chance = "--"
                Used_span = "--"
                assigned_worktime = "--"
                Old_estimate_span = "--"
            End If
            ' Drops the first recordset reference so that sspa5 can be reused for the estimate
            ' query.
            sspa5 = Nothing
            'begin==读取项目评估记录
            strSql = "select TOP 1 estimate_finishdate,estimate_worktime,state,estimate_chance,estimate_size,estimate_worktime,"
            ' Takes the most recent ESTIMATE or FROM_VER record by estimate_time. Its figures fill
            ' the estimate cells and their tooltips.
            strSql = strSql & " new_worktime_warp,new_span_warp,estimate_time"
            strSql = strSql & " from proj_state "
            strSql = strSql & "where pguid=" & common.utils.SqlEncode(pguid) & " and vguid=" & common.utils.SqlEncode(vguid)
            strSql = strSql & "  and (report_type='ESTIMATE' or  report_type='FROM_VER') "
            strSql = strSql & "order by estimate_time desc"
            Call common.db.OpenDbRst("", strSql, sspa5, False)
            If Not sspa5.eof Then
                Estimate_finishdate = common.utils.FmtTime100(sspa5("Estimate_finishdate").Value.ToString())
                Estimate_worktime = Round(sspa5("Estimate_worktime").Value.ToString() / 60, 2)
                StateE = sspa5("state").Value.ToString()
                Estimate_chance = sspa5("estimate_chance").Value.ToString()
                Estimate_size = sspa5("estimate_size").Value.ToString()
                New_worktime_warp = Round(sspa5("new_worktime_warp").Value.ToString() / 100, 2)
                New_span_warp = Round(sspa5("new_span_warp").Value.ToString() / 100, 2)
                Estimate_time = common.utils.FmtTime100(CDate(sspa5("estimate_time").Value.ToString()).Date)
                ' When either date fails IsDate, Plan_span is "--" for this row.
                If IsDate(sStartTime) AndAlso IsDate(Estimate_finishdate) Then
                    ' Working days from the formatted planned start to the estimated finish date,
                    ' as returned by getWorkDaysBetweenDate.
                    Plan_span = common.utils.getWorkDaysBetweenDate("", sStartTime, Estimate_finishdate)
                Else
                    Plan_span = "--"
                End If
            Else
                ' With no estimate record, StateE becomes "--". That value later picks the
                ' tooltip-free link in both estimate cells.
                Estimate_finishdate = "--"
                Estimate_worktime = "--"
                StateE = "--"
                Estimate_chance = "--"
                Estimate_size = "--"
                Estimate_worktime = "--"
                Plan_span = "--"
                New_worktime_warp = "--"
                New_span_warp = "--"
                Estimate_time = "--"
            End If
            ' Odd nCount rows get no class and even rows get class td1. The same test is repeated
            ' for every nested table so that inner tables match the row colour.
            If nCount Mod 2 <> 0 Then
                Response.Write("<tr align=center height=20 id=tdg" & nCount & ">")
            Else
                Response.Write("<tr align=center  class=td1 id=tdg" & nCount & ">")
            End If
            '是否发生预警
            Response.Write("<td align=center>")
            ' The icon is red when any of four deviations exceeds its allowance. Progress and
            ' forecast span deviations are compared with Old_estimate_span_warp; used and forecast
            ' worktime deviations with Old_estimate_worktime_warp. For example, a forecast span
            ' warp of -0.3 against an allowance of 0.2 gives Abs 0.3 > 0.2, so red. Without a
            ' report the cell stays blank.
            If state <> "--" Then
                If (Abs(Finished_worktime_progress_warp) > Old_estimate_span_warp) _
                Or (Abs(used_worktime_warp) > Old_estimate_worktime_warp) _
                Or (Abs(forcast_span_warp) > Old_estimate_span_warp) _
                Or (Abs(forcast_worktime_warp) > Old_estimate_worktime_warp) _
                Then
                    Response.Write("<img src='../images/red_circle.gif' align='absmiddle'>")
                Else
                    Response.Write("<img src='../images/green_circle.gif' align='absmiddle'>")
                End If
            Else
                Response.Write("&nbsp;")
            End If
            Response.Write("</td>")
            '项目管理员&测试经理&专职测试管理员
            Response.Write("<td align=center title=""" & common.utils.getRes("pman_res", "pmProjadmin") & common.utils.getRes("pman_res", "str_maohao") & sPadminName)
            Response.Write(vbCrLf & common.utils.getRes("pman_res", "pmTestadmin") & common.utils.getRes("pman_res", "str_maohao") & Server.HtmlEncode(common.utils.getUserValue(common.utils.getProjValue(pguid, "tadmin"), "uname") & ""))
            Response.Write(vbCrLf & common.utils.getRes("pman_res", "pmSuperadmin") & common.utils.getRes("pman_res", "str_maohao") & sSadminname)

            Response.Write(vbCrLf & common.utils.getRes("pman_res", "controlEstimate") & common.utils.getRes("pman_res", "str_maohao") & common.utils.getCollInfo("WHETHER", common.utils.getProjValue(pguid, "iscontrol_esti"), ""))

            ' btime goes through CDate and keeps only the date part, so a project without a
            ' parseable btime would fail here rather than show a blank.
            Response.Write(vbCrLf & common.utils.getRes("sysconfig_res", "strproj_date") & common.utils.getRes("pman_res", "str_maohao") & common.utils.FmtTime100(CDate(common.utils.getProjValue(pguid, "btime")).Date) & """>")
            Response.Write("<a href=../pman/proj_detail_frame.aspx?pguid=" & pguid & " target=_blank> " & sPname & "</a> </td>")
            '项目状态
            Response.Write("<td align=center title=""" & common.utils.getRes("pman_res", "Iscontrol") & common.utils.getRes("pman_res", "str_maohao") & common.utils.getCollInfo("WHETHER", pverIscontrol, "") & vbCrLf & common.utils.getRes("pman_res", "proj_ver_state") & common.utils.getRes("pman_res", "str_maohao") & common.utils.getCollInfo("pVERSTATE", pverState, "") & vbCrLf & common.utils.getRes("pman_res", "version_valid") & common.utils.getRes("pman_res", "str_maohao") & common.utils.getCollInfo("VALID", pverIsValid, "") & """>")
            Response.Write("<a href=../pman/proj_current_state_detail.aspx?pguid=" & pguid & "&vguid=" & vguid & " target=_blank>" & sPvname & "</a> </td>")
            '项目管理员&测试经理
            Response.Write("<td align=center cellspacing=0 noWrap>")
            If nCount Mod 2 <> 0 Then
                Response.Write("<table border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor='#000080'>")
            Else
                Response.Write("<table class=td1 border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>")
            End If
            Response.Write("<tr>")
            Response.Write(" <td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
            ' The message links pass the admin guid through SUrlEnc. Top and bottom cells hold
            ' padmin and sadmin, split by a bottom border.
            Response.Write("<a href=../personal/message_send.aspx?r=" & common.utils.SUrlEnc(common.utils.getProjValue(pguid, "padmin")) & " target=_blank>" & sPadminName & "</a>")
            Response.Write("</td></tr><tr>")
            Response.Write("<td align=center width=100% style='border:none;' noWrap>")
            Response.Write("<a href=../personal/message_send.aspx?r=" & common.utils.SUrlEnc(common.utils.getProjValue(pguid, "sadmin")) & " target=_blank>" & sSadminname & "</a>")
            Response.Write("</td>	</tr></table></td>")
            '实际开始时间
            Response.Write("<td align=center noWrap>" & sStartTime & "&nbsp;</td> ")
            '实际完成时间
            Response.Write("<td align=center noWrap>" & sRepTime & "&nbsp;</td> ")
            ' Two stacked bars compare actual progress (top) with planned progress (bottom). The
            ' larger value gets the full width and the smaller is scaled to it. Finished 40 and
            ' plan 80 give a ratio of 0.5, so the top bar is 50% and the bottom 100%. Finished 90
            ' and plan 60 give a top bar of 100% and a bottom bar of 60 * 100 / 90, about 66.7%.
            Response.Write("<td width=120px align=center noWrap>")
            If nCount Mod 2 <> 0 Then
                Response.Write("<table border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>")
            Else
                Response.Write("<table class=td1 border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>")
            End If
            Response.Write("<tr>")
            Response.Write("<td align=left width=70%  style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
            If state <> "--" Then
                If plan_use_worktime_progress <> 0 AndAlso pver_Finished_worktime_progress / plan_use_worktime_progress < 1 Then
                    Response.Write("<table border=0 cellpadding=0 width=" & pver_Finished_worktime_progress * 100 / plan_use_worktime_progress & "% cellspacing=0 >")
                Else
                    Response.Write("<table border=0 cellpadding=0 width=100% cellspacing=0 >")
                End If
                Response.Write("<tr>")
                ' The top bar is red when the progress deviation exceeds the span allowance and
                ' blue when progress is nonzero. Otherwise no cell is written, so zero progress
                ' draws an empty bar.
                If (Abs(Finished_worktime_progress_warp) > Old_estimate_span_warp) Then
                    Response.Write("<td bgcolor=red width=100% height=8 noWrap></td>")
                ElseIf pver_Finished_worktime_progress <> 0 Then
                    Response.Write("<td bgcolor=blue width=100% height=8 noWrap></td>	")
                End If
                Response.Write("</tr></table>	")
            End If
            Response.Write("</td><td align=right width=30% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
            ' Without a report, the "--" text is written without a percent sign.
            If state = "--" Then
                Response.Write(pver_Finished_worktime_progress)
            Else
                If (Abs(Finished_worktime_progress_warp) > Old_estimate_span_warp) Then
                    Response.Write("<font color=red>" & pver_Finished_worktime_progress & "%</font>")
                Else
                    Response.Write(pver_Finished_worktime_progress & "%")
                End If
            End If
            Response.Write("</td></tr><tr>")

            Response.Write("<td align=left width=70% style='border:none' noWrap>")
            If state <> "--" Then
                ' The bottom bar uses the same ratio as the top bar but inverted: it is full width
                ' when actual is behind plan, and otherwise scaled to plan * 100 / actual.
                If plan_use_worktime_progress <> 0 AndAlso pver_Finished_worktime_progress / plan_use_worktime_progress < 1 Then
                    Response.Write("<table border=0 cellpadding=0 width=100% cellspacing=0 >")
                Else
                    Response.Write("<table border=0 cellpadding=0 width=" & plan_use_worktime_progress * 100 / pver_Finished_worktime_progress & "% cellspacing=0 >")
                End If
                Response.Write("<tr>")
                Response.Write("<td bgcolor=blue width=100% height=8 noWrap></td>")
                Response.Write("</tr>	</table>")
            End If
            Response.Write("</td>	<td align=right width=30% style='border:none' noWrap>")
            If state = "--" Then
                Response.Write(plan_use_worktime_progress)
            Else
                Response.Write(plan_use_worktime_progress & "%")
            End If
            ' The second pair of bars compares used effort (top) with finished effort (bottom),
            ' using the same larger-is-full scaling. Used 30 and finished 60 give a top bar of 50%
            ' and a bottom bar of 100%.
            Response.Write("</td>	</tr></table></td><td align=center width=120px noWrap>")
            If nCount Mod 2 <> 0 Then
                Response.Write("<table border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>")

            Else
                Response.Write("<table class=td1 border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>")
            End If
            Response.Write("<tr><td align=left width=70%  style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
            If state <> "--" Then
                If Finished_worktime <> 0 AndAlso used_worktime / Finished_worktime < 1 Then
                    Response.Write("<table border=0 cellpadding=0 width=" & used_worktime * 100 / Finished_worktime & "% cellspacing=0 >")
                Else
                    Response.Write("<table border=0 cellpadding=0 width=100% cellspacing=0 >")
                End If
                Response.Write("<tr>")
                ' Used effort turns red when the absolute used-worktime deviation exceeds
                ' Old_estimate_worktime_warp, the same test the warning icon uses.
                If (Abs(used_worktime_warp) > Old_estimate_worktime_warp) Then
                    Response.Write("<td bgcolor=red width=100% height=8 noWrap></td>")
                ElseIf used_worktime <> 0 Then
                    Response.Write("<td bgcolor=blue width=100% height=8 noWrap></td>	")
                End If
                Response.Write("</tr></table>")
            End If
            Response.Write("</td>	<td align=right width=30% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
            If state = "--" Then
                Response.Write(used_worktime)
            Else
                If (Abs(used_worktime_warp) > Old_estimate_worktime_warp) Then
                    Response.Write("<font color=red>" & used_worktime & "</font>")
                Else
                    Response.Write(used_worktime)
                End If
            End If

            Response.Write("</td>	</tr><tr><td align=left width=70% style='border:none'noWrap>")
            If state <> "--" Then
                If Finished_worktime <> 0 AndAlso used_worktime / Finished_worktime < 1 Then
                    Response.Write("<table border=0 cellpadding=0 width=100% cellspacing=0 >")
                Else
                    Response.Write("<table border=0 cellpadding=0 width=" & Finished_worktime * 100 / used_worktime & "% cellspacing=0 >")
                End If
                Response.Write("<tr><td bgcolor=blue width=100% height=8 noWrap></td></tr></table>")
            End If
            ' The finished effort figure is written in every case, so the cell shows "--" when
            ' there is no report.
            Response.Write("</td>	<td align=right width=30% style='border:none' noWrap>" & Finished_worktime & "</td>")
            Response.Write("</tr></table></td>")
            Response.Write("<td align=center cellspacing=0 noWrap>")

            '实际进度百分比
            If nCount Mod 2 <> 0 Then
                Response.Write("<table border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>")
            Else
                Response.Write("<table class=td1 border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>")
            End If
            Response.Write("<tr> ")

            '实际进度百分比和预计完成时间
            If IsNumeric(forcast_span_warp) AndAlso IsNumeric(Old_estimate_span_warp) Then
                If (Abs(forcast_span_warp) > Old_estimate_span_warp) Then
                    If IsNumeric(Estimate_span) AndAlso IsNumeric(Old_estimate_span) Then
                        If Estimate_span - Old_estimate_span > 30 Then
                            Response.Write("<td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap title=""" & common.utils.SFormat1(common.utils.getRes("pman_res", "pmOverSpan"), Estimate_span - Old_estimate_span) & """>")
                            Response.Write("<font color=red>" & common.utils.getRes("pman_res", "pmTooMuch") & "</font>")
                        Else
                            Response.Write("  <td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
                            Response.Write("<font color=red>" & common.utils.FmtTime100(GetForcastFinishDate(Estimate_span, sStartTime)) & "</font>")
                        End If
                    Else
                        Response.Write("  <td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
                        Response.Write("--")
                    End If

                Else
                    If IsNumeric(Estimate_span) AndAlso IsNumeric(Old_estimate_span) Then
                        If Estimate_span - Old_estimate_span > 30 Then
                            Response.Write("<td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap title=""" & common.utils.SFormat1(common.utils.getRes("pman_res", "pmOverSpan"), Estimate_span - Old_estimate_span) & """>")
                            Response.Write("<font color=red>" & common.utils.getRes("pman_res", "pmTooMuch") & "</font>")
                        Else
                            Response.Write("  <td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
                            Response.Write(common.utils.FmtTime100(GetForcastFinishDate(Estimate_span, sStartTime)))
                        End If
                    Else
                        Response.Write("  <td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
                        Response.Write("--")
                    End If

                End If
            ElseIf IsNumeric(Estimate_span) AndAlso IsNumeric(Old_estimate_span) Then
                If Estimate_span - Old_estimate_span > 30 Then
                    Response.Write("<td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap title=""" & common.utils.SFormat1(common.utils.getRes("pman_res", "pmOverSpan"), Estimate_span - Old_estimate_span) & """>")
                    Response.Write("<font color=red>" & common.utils.getRes("pman_res", "pmTooMuch") & "</font>")
                Else
                    Response.Write("  <td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
                    Response.Write(common.utils.FmtTime100(GetForcastFinishDate(Estimate_span, sStartTime)))
                End If
            Else
                Response.Write("  <td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
                Response.Write("--")
            End If

            Response.Write("</td></tr><tr>")
            ' Without an estimate record, the cell is only a link to the estimate list. Otherwise
            ' a tooltip lists chance, size, effort, planned span, start, estimated finish, both
            ' new warps and the apply time. States N and W add the pmNEstimate line first and turn
            ' the date red.
            If StateE = "--" Then
                Response.Write("<td noWrap align=center width=100%>")
                Response.Write("<a href=../pman/estimate_list.aspx?cboProject=" & pguid & "&cboVersion=" & vguid & " target=_blank>")
            Else
                Response.Write("<td noWrap align=center width=100% style='border:none;'")
                If StateE = "N" Or StateE = "W" Then
                    Response.Write("title=""" & common.utils.getRes("pman_res", "pmNEstimate") & vbCrLf)
                Else
                    Response.Write("title=""")
                End If
                Response.Write(common.utils.getRes("pman_res", "pmEstimate_chance") & common.utils.getRes("pman_res", "str_maohao") & Estimate_chance & vbCrLf & common.utils.getRes("pman_res", "pmEstimate_size") & common.utils.getRes("pman_res", "str_maohao") & Estimate_size)
                ' Person-days are shown only when daily_hpd is nonzero, which avoids dividing by
                ' zero. CType to Integer rounds half to even, so 20 hours over 8 hours per day
                ' gives 2.5, shown as 2, and 28 over 8 gives 3.5, shown as 4.
                If common.utils.getConfigInfo("daily_hpd") <> 0 Then
                    Response.Write(vbCrLf & common.utils.getRes("pman_res", "pmOld_confirm_effort") & common.utils.getRes("pman_res", "str_maohao") & Estimate_worktime & common.utils.getRes("pman_res", "worker_time") & "/" & CType(Estimate_worktime / common.utils.getConfigInfo("daily_hpd"), Integer) & common.utils.getRes("pman_res", "pmPersonDay"))
                Else
                    Response.Write(vbCrLf & common.utils.getRes("pman_res", "pmOld_confirm_effort") & common.utils.getRes("pman_res", "str_maohao") & Estimate_worktime & common.utils.getRes("pman_res", "worker_time"))
                End If
                Response.Write(vbCrLf & common.utils.getRes("pman_res", "pmOld_estimate_span") & common.utils.getRes("pman_res", "str_maohao") & Plan_span & common.utils.getRes("infolist_res", "WORKFMT_WORKFMT3"))
                Response.Write(vbCrLf & common.utils.getRes("pman_res", "plan_start_time") & common.utils.getRes("pman_res", "str_maohao") & sStartTime)
                Response.Write(vbCrLf & common.utils.getRes("pman_res", "pmEstimate_finishdate") & common.utils.getRes("pman_res", "str_maohao") & Estimate_finishdate)
                Response.Write(vbCrLf & common.utils.getRes("pman_res", "pmNew_effort_warp") & common.utils.getRes("pman_res", "str_maohao") & New_worktime_warp & "%")
                Response.Write(vbCrLf & common.utils.getRes("pman_res", "pmSpanWarpValue") & common.utils.getRes("pman_res", "str_maohao") & New_span_warp & "%")
                Response.Write(vbCrLf & common.utils.getRes("pman_res", "pm_apply_time") & common.utils.getRes("pman_res", "str_maohao") & Estimate_time & """>")
                Response.Write("<a href=../pman/estimate_list.aspx?cboProject=" & pguid & "&cboVersion=" & vguid & " target=_blank>")
            End If
            If StateE = "N" Or StateE = "W" Then
                Response.Write("<font color=red>" & Estimate_finishdate & "</font>")
            Else
                Response.Write(Estimate_finishdate)
            End If
            Response.Write("</a> </td></tr></table></td><td align=center cellspacing=0 noWrap>")
            If nCount Mod 2 <> 0 Then
                Response.Write("<table border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>")
            Else
                Response.Write("<table class=td1 border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>")
            End If
            Response.Write("<tr><td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>")
            ' Forecast effort is red when the absolute forecast-worktime deviation exceeds the
            ' worktime allowance. A "--" warp fails IsNumeric, so the figure is written plainly
            ' without the comparison.
            If IsNumeric(forcast_worktime_warp) Then
                If (Abs(forcast_worktime_warp) > Old_estimate_worktime_warp) Then
                    Response.Write("<font color=red>" & forcast_worktime & "</font>	")
                Else
                    Response.Write(forcast_worktime)
                End If
            Else
                Response.Write(forcast_worktime)
            End If

            Response.Write("</td></tr><tr>")
            ' Repeats the estimate tooltip and link of the date cell above, this time around the
            ' estimated effort. States N and W again turn the figure red.
            If StateE = "--" Then
                Response.Write("<td noWrap align=center width=100%>")
                Response.Write("<a href=../pman/estimate_list.aspx?cboProject=" & pguid & "&cboVersion=" & vguid & " target=_blank>")
            Else
                Response.Write("<td noWrap align=center width=100% style='border:none;'")
                If StateE = "N" Or StateE = "W" Then
                    Response.Write("title=""" & common.utils.getRes("pman_res", "pmNEstimate") & vbCrLf)
                Else
                    Response.Write("title=""")
                End If
                Response.Write(common.utils.getRes("pman_res", "pmEstimate_chance") & common.utils.getRes("pman_res", "str_maohao") & Estimate_chance & vbCrLf & common.utils.getRes("pman_res", "pmEstimate_size") & common.utils.getRes("pman_res", "str_maohao") & Estimate_size)
                If common.utils.getConfigInfo("daily_hpd") <> 0 Then
                    Response.Write(vbCrLf & common.utils.getRes("pman_res", "pmOld_confirm_effort") & common.utils.getRes("pman_res", "str_maohao") & Estimate_worktime & common.utils.getRes("pman_res", "worker_time") & "/" & CType(Estimate_worktime / common.utils.getConfigInfo("daily_hpd"), Integer) & common.utils.getRes("pman_res", "pmPersonDay"))
                Else
                    Response.Write(vbCrLf & common.utils.getRes("pman_res", "pmOld_confirm_effort") & common.utils.getRes("pman_res", "str_maohao") & Estimate_worktime & common.utils.getRes("pman_res", "worker_time"))
                End If
                Response.Write(vbCrLf & common.utils.getRes("pman_res", "pmOld_estimate_span") & common.utils.getRes("pman_res", "str_maohao") & Plan_span & common.utils.getRes("infolist_res", "WORKFMT_WORKFMT3"))
                Response.Write(vbCrLf & common.utils.getRes("pman_res", "plan_start_time") & common.utils.getRes("pman_res", "str_maohao") & sStartTime)
                Response.Write(vbCrLf & common.utils.getRes("pman_res", "pmEstimate_finishdate") & common.utils.getRes("pman_res", "str_maohao") & Estimate_finishdate)
                Response.Write(vbCrLf & common.utils.getRes("pman_res", "pmNew_effort_warp") & common.utils.getRes("pman_res", "str_maohao") & New_worktime_warp & "%")
                Response.Write(vbCrLf & common.utils.getRes("pman_res", "pmSpanWarpValue") & common.utils.getRes("pman_res", "str_maohao") & New_span_warp & "%")
                Response.Write(vbCrLf & common.utils.getRes("pman_res", "pm_apply_time") & common.utils.getRes("pman_res", "str_maohao") & Estimate_time & """>")
                Response.Write("<a href=../pman/estimate_list.aspx?cboProject=" & pguid & "&cboVersion=" & vguid & " target=_blank>")
            End If
            If StateE = "N" Or StateE = "W" Then
                Response.Write("<font color=red>" & Estimate_worktime & "</font>")
            Else
                Response.Write(Estimate_worktime)
            End If

            Response.Write("</a></td></tr></table></td>")
            ' Report cell. With a report, its tooltip lists reporter, report date, management
            ' level, used span, used and assigned effort, planned and actual progress, forecast
            ' effort and span, and report time. The cell also links to the report detail by the
            ' gguid of the report. States N and W add the pmNReport line first.
            If state = "--" Then
                Response.Write("<td align=center cellspacing=0 noWrap>")
            Else
                Response.Write("<td noWrap align=center cellspacing=0 ")
                If state = "N" Or state = "W" Then
                    Response.Write("title=""" & common.utils.getRes("pman_res", "pmNReport") & vbCrLf)
                Else
                    Response.Write("title=""")
                End If
                Response.Write(common.utils.getRes("pman_res", "msVC_BugrUser") & common.utils.getRes("pman_res", "str_maohao") & Estimate_uguid & vbCrLf & common.utils.getRes("pman_res", "msVC_BugrDate") & common.utils.getRes("pman_res", "str_maohao") & report_datetime & vbCrLf & common.utils.getRes("cateman_res", "REPORTTIME_name") & common.utils.getRes("pman_res", "str_maohao") & State_chance & vbCrLf & common.utils.getRes("pman_res", "pmUsed_span") & common.utils.getRes("pman_res", "str_maohao") & Used_span & common.utils.getRes("infolist_res", "WORKFMT_WORKFMT3"))
                If common.utils.getConfigInfo("daily_hpd") <> 0 Then
                    ' Both effort figures get a person-day conversion with the same half-to-even
                    ' integer rounding and the same nonzero daily_hpd guard as the estimate
                    ' tooltip.
                    Response.Write(vbCrLf & common.utils.getRes("pman_res", "pmWorktime2_a") & common.utils.getRes("pman_res", "str_maohao") & used_worktime & common.utils.getRes("pman_res", "worker_time") & "/" & CType(used_worktime / common.utils.getConfigInfo("daily_hpd"), Integer) & common.utils.getRes("pman_res", "pmPersonDay") & vbCrLf & common.utils.getRes("pman_res", "pmWorktime_a") & common.utils.getRes("pman_res", "str_maohao") & assigned_worktime & common.utils.getRes("pman_res", "worker_time") & "/" & CType(assigned_worktime / common.utils.getConfigInfo("daily_hpd"), Integer) & common.utils.getRes("pman_res", "pmPersonDay"))
                Else
                    Response.Write(vbCrLf & common.utils.getRes("pman_res", "pmWorktime2_a") & common.utils.getRes("pman_res", "str_maohao") & used_worktime & common.utils.getRes("pman_res", "worker_time") & vbCrLf & common.utils.getRes("pman_res", "pmWorktime_a") & common.utils.getRes("pman_res", "str_maohao") & assigned_worktime & common.utils.getRes("pman_res", "worker_time"))
                End If

                Response.Write(vbCrLf & common.utils.getRes("pman_res", "pmPlan_use_worktime_progress") & common.utils.getRes("pman_res", "str_maohao") & plan_use_worktime_progress & "%" & vbCrLf & common.utils.getRes("pman_res", "pmProgress") & common.utils.getRes("pman_res", "str_maohao") & pver_Finished_worktime_progress & "%")
                If common.utils.getConfigInfo("daily_hpd") <> 0 Then
                    Response.Write(vbCrLf & common.utils.getRes("pman_res", "pmForcast_worktime") & common.utils.getRes("pman_res", "str_maohao") & forcast_worktime & common.utils.getRes("pman_res", "worker_time") & "/" & CType(forcast_worktime / common.utils.getConfigInfo("daily_hpd"), Integer) & common.utils.getRes("pman_res", "pmPersonDay"))
                Else
                    Response.Write(vbCrLf & common.utils.getRes("pman_res", "pmForcast_worktime") & common.utils.getRes("pman_res", "str_maohao") & forcast_worktime & common.utils.getRes("pman_res", "worker_time"))
                End If
                Response.Write(vbCrLf & common.utils.getRes("pman_res", "pmForcast_span") & common.utils.getRes("pman_res", "str_maohao") & Estimate_span & common.utils.getRes("infolist_res", "WORKFMT_WORKFMT3") & vbCrLf & common.utils.getRes("pman_res", "rpt_reportdatetime") & common.utils.getRes("pman_res", "str_maohao") & Report_time & """>")
                Response.Write("<a href=../pman/proj_state_detail_frame.aspx?eguid=" & pcheck_state & " target=_blank>")
            End If
            ' The report date is written even without a report, in which case it is "--". The link
            ' below it always goes to the full report list of the version.
            Response.Write(report_datetime)
            Response.Write("<br><a href=../pman/proj_state_list.aspx?cboProject=" & pguid & "&cboVersion=" & vguid & " target=_blank>")

            ' Two extra queries per row. The total PROJ_STATE report count is shown in red when at
            ' least one of those reports is in state N or W.
            If getNumApply(pguid, vguid) > 0 Then
                Response.Write("<font color=red>( " & GetReportNumber(pguid, vguid) & " )</font>")
            Else
                Response.Write("( " & GetReportNumber(pguid, vguid) & " )")
            End If
            Response.Write("</td>")
            sspa7.MoveNext()
        Loop
        ' Written once after every version row, after the loop ends.
        Response.Write("</table>")

    End Function

    '计算预计完成时间
    Function GetForcastFinishDate(ByVal span, ByVal startdate)

        ' Counts forward from startdate and counts only the days that getDateStyleForDay reports
        ' as DSNORMAL, until span of them are counted. It returns the last such day as text. If
        ' weekdays are DSNORMAL, a Monday start with span 3 counts Monday, Tuesday and Wednesday
        ' and returns Wednesday. Non-date starts or non-numeric spans give "--".
        Dim nRow, nSpan, datBegin
        nRow = 0

        If IsDate(startdate) Then
            ' Starting one day before startdate makes the first increment land on the start
            ' itself, so the start day can count as day one.
            datBegin = DateAdd("d", -1, startdate)
        Else
            nSpan = "--"
            GetForcastFinishDate = nSpan
            Exit Function
        End If
        If IsNumeric(span) = False Then
            GetForcastFinishDate = "--"
            Exit Function
        End If
        datBegin = DateAdd("d", -1, startdate)
        ' CInt rounds, so a span that rounds to 0, such as 0.4, returns startdate unchanged. A
        ' negative span skips the loop and returns the day before startdate, because nRow >= span
        ' already holds.
        If CInt(span) = 0 Then
            nSpan = startdate.ToString
            GetForcastFinishDate = nSpan
            Exit Function
        End If
        ' Each pass moves one calendar day and counts only DSNORMAL days. The loop stops when the
        ' count reaches span, compared as a number, so a span of 2.6 needs three counted days.
        Do Until nRow >= span
            datBegin = DateAdd("d", +1, datBegin)
            If common.utils.getDateStyleForDay("", datBegin) = "DSNORMAL" Then
                nRow = nRow + 1
            End If
        Loop
        nSpan = datBegin.ToString
        GetForcastFinishDate = nSpan

    End Function
    'begin!获取上报次数
    Function GetReportNumber(ByVal pguid, ByVal vguid)
        ' Counts every PROJ_STATE report of the version, whatever its state. The query is held in
        ' the shared strSQL field, which this call overwrites.
        strSQL = "select count(*) from proj_state"
        strSQL = strSQL & " where report_type='PROJ_STATE' and pguid=" & common.utils.SqlEncode(pguid) & " and vguid=" & common.utils.SqlEncode(vguid)
        GetReportNumber = common.db.getSQLCount2("", strSQL)
    End Function

    ''' <summary>
    ''' Returns the forecast effort overrun as a fraction rounded to two places. For example, a
    ''' forecast of 120 against an estimate of 100 gives (120 - 100) / 100 = 0.2. If either input is
    ''' not numeric, or the estimate is 0, no value is assigned and the function returns Nothing.
    ''' </summary>
    Function getForcastWorktimeWarp(ByVal forcast_worktime, ByVal estimate_worktime)
        Dim n
        If IsNumeric(forcast_worktime) And IsNumeric(estimate_worktime) Then
            If estimate_worktime <> 0 Then
                n = Math.Round(((forcast_worktime - estimate_worktime) / estimate_worktime) * 1.0, 2) '预计总耗时增长百分比
                getForcastWorktimeWarp = n
            End If
        End If
    End Function
    'begin!判断是否需要显示">("
    Function getNumApply(ByVal pguid, ByVal vguid)
        ' Counts PROJ_STATE reports of the version in state N or W. The report type goes through
        ' SqlEncodeUnicode, unlike the literal form used in GetReportNumber, and the query text
        ' again overwrites the shared strSQL field.
        strSQL = "select count(*) from proj_state where (pguid="
        strSQL = strSQL & common.utils.SqlEncode(pguid) & " and vguid=" & common.utils.SqlEncode(vguid)
        strSQL = strSQL & ") and (state='N' or state='W') and report_type= " & common.utils.SqlEncodeUnicode("PROJ_STATE")
        getNumApply = common.db.getSQLCount2("", strSQL)

    End Function

End Class
