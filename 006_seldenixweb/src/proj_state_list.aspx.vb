' Builds a paged, searchable grid of project status reports, which are proj_state rows joined to
' their project and version, for the logged-in user. Each row's progress, worktime and finish-date
' cells are drawn as small stacked HTML bar tables. Page_Load reads the query-string filters,
' limits projects to those the user administers, builds the count and select SQL, defines the
' columns and binds the recordset to the shared GridPage. getTdFieldValue formats the columns
' added with type "callb" from the grid's current row, and the grid receives Me when the recordset
' is bound. GetForcastFinishDate counts working days forward from a start date, and getNumApply
' counts open reports for one project and version.
Imports System.Web.UI.WebControls
Imports seldenix.common
Imports System.Data.OleDb
Imports seldenix.excelplan
Imports seldenix.business

Public Class proj_state_list
    Inherits EstimateService '项目状况报告综合统计
    ''' <summary>
    ''' These untyped fields are shared across methods. Page_Load fills the filter values, strSQL
    ''' and mlngTotalRds. getNumApply overwrites strSQL and mlngTotalRds. getTdFieldValue appends
    ''' report gguids to sGuidListString while rendering.
    ''' </summary>
    Public msPGuid, msUGuid, sKeyWord, sState, sVGuid, sUGuid, sAct, strSQL, strWhere, strOrderBy, mlngTotalRds, objRst, sGuidListString, sAdminProjListString
    ''' <summary>
    ''' The single grid instance holds the search conditions, the column definitions and the bound
    ''' recordset. getTdFieldValue reads the current row through its goWGRecordSet, the row counter
    ''' through giWGTRCount and the output mode through gsWGShowType.
    ''' </summary>
    Public listlib As New GridPage()
    Public oEdit As New EditPage
    ''' <summary>
    ''' These hold the header HTML for the four two-line columns built in Page_Load. Each header
    ''' stacks two labels to match the two-row cells that getTdFieldValue renders.
    ''' </summary>
    Protected sProcessTable, sFactWorkTable, sFinishDateTable, sForcastWorkTable, i

#Region " Web Form Designer Generated Code "

    'Web 窗体设计器所必需的
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'Web 窗体设计器所必需的占位符声明
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '手动添加
        InitializeComponent()
    End Sub
#End Region

    ''' <summary>
    ''' Order matters here: the login check and user id come first, then the filters and SQL, then
    ''' the column setup, and the recordset is bound last. An export then ends the response before
    ''' any page HTML is written.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '定义参数
        WriteAspHeader()
        LoginCheck()
        msUGuid = getLoginInfo("gguid")
        sKeyWord = Request.QueryString("txtKwd") & ""
        sVGuid = Request.QueryString("cboVersion") & ""
        sState = Request.QueryString("cboState") & ""
        sUGuid = Request.QueryString("cboUser") & ""
        msPGuid = Request.QueryString("cboProject") & ""
        sAct = Request.QueryString("hidAct") & ""
        ' The project filter falls back in a fixed order: the cboProject parameter first, then
        ' getLastPCd, then the curpguid parameter.
        If msPGuid = "" Then msPGuid = getLastPCd()
        If msPGuid = "" Then msPGuid = Trim(Request.QueryString("curpguid"))
        ' The list of administered projects is matched with InStr, so a project guid counts as
        ' administered when it appears anywhere in this string. The same string is passed to the
        ' "instrc" search when all projects are shown.
        sAdminProjListString = getUadminProjList(msUGuid, "", True)

        ' A project the user does not administer is replaced by "all", which limits the list to
        ' the administered projects below. An empty msPGuid is also replaced by "all", because
        ' InStr of an empty search string returns 1.
        If msPGuid = "" OrElse InStr(sAdminProjListString, msPGuid) = 0 Then msPGuid = "all"

        listlib.WGInit()
        listlib.WGParamParse()
        ' Six search slots are reserved, one for each WGAddSearch call below; only one of the two
        ' project filters runs.
        listlib.WGResetSearchArray(6)
        ' The keyword is searched across the three free-text columns at once.
        listlib.WGAddSearch("production,problem,impact_promise", "nkeyword", sKeyWord, "")
        If msPGuid = "all" Then
            listlib.WGAddSearch("proj_state.pguid", "instrc", sAdminProjListString, "")
        Else
            listlib.WGAddSearch("proj_state.pguid", "text", msPGuid, "")
        End If
        listlib.WGAddSearch("proj_state.vguid", "text", sVGuid, "")
        listlib.WGAddSearch("state", "text", sState, "")
        listlib.WGAddSearch("estimate_uguid", "text", sUGuid, "")
        ' A fixed filter keeps the list to reports of type PROJ_STATE.
        listlib.WGAddSearch("report_type", "text", "PROJ_STATE", "")
        ' When the user administers no project, 1<>1 makes the base condition always false, so the
        ' list and the count both come out empty.
        If sAdminProjListString & "" = "" Then
            strWhere = " state <>'' and 1<>1 "
        Else
            strWhere = " state <>'' "
        End If
        ' WGBuildSearchSQL appends the conditions of the non-empty search values to the base
        ' condition.
        strWhere = listlib.WGBuildSearchSQL(strWhere)
        ' The default order is newest estimate first, then project name, then version sortid
        ' descending. The count queries below do not use this order.
        strOrderBy = listlib.WGBuildOrderBySQL("estimate_time desc,sys_project.pname,sys_pver.sortid desc", "")

        ' In UNCONFIRM mode every search filter is ignored. The list shows only reports in state N
        ' for projects whose sadmin is the current user, and the count and the select use the same
        ' condition so the paging total matches the rows.
        If sAct = "UNCONFIRM" Then ' 一般管理的元素过滤
            ' The count joins sys_project only so that the sadmin column can be tested.
            strSQL = "select count(proj_state.gguid) from proj_state"
            strSQL = strSQL & " LEFT JOIN sys_project on proj_state.pguid=sys_project.gguid "
            strSQL = strSQL & "where  report_type='PROJ_STATE' and state ='N' and sadmin= " & SqlEncode(msUGuid)
        Else
            ' The normal count has no joins, so every column named in strWhere must resolve
            ' against proj_state alone, or this count fails while the select still works.
            strSQL = "select count(gguid) from proj_state "
            If strWhere <> "" Then
                strSQL = strSQL & " where " & strWhere
            End If
        End If
        ' The total is handed to WGBindRecordSet for paging, so it must agree with the rows the
        ' select returns.
        mlngTotalRds = getSQLCount2("", strSQL)
        ' This select lists the fields that the cell formatters read for the columns defined
        ' below; a new computed cell needs its fields added here.
        strSQL = "SELECT proj_state.gguid,state,proj_state.pguid ,proj_state.vguid,used_worktime_warp,assigned_worktime,startdate,"
        strSQL = strSQL & " finished_worktime_progress,plan_use_worktime_progress,finished_worktime_progress_warp,used_worktime,finished_worktime,forcast_span,forcast_worktime,old_estimate_span,"
        strSQL = strSQL & "old_estimate_finishdate,old_estimate_worktime,forcast_span_warp,forcast_worktime_warp,old_estimate_worktime_warp,old_estimate_span_warp,"
        strSQL = strSQL & " confirm_uguid,estimate_uguid,estimate_chance,report_date ,lockuguid,locktime,pausestate,pauseuguid,pausetime"
        ' The LEFT JOINs keep reports whose project or version row is missing. sys_project.pname
        ' and sys_pver.pvname feed the ordering and the project and version columns.
        strSQL = strSQL & "   from proj_state LEFT JOIN sys_project on proj_state.pguid=sys_project.gguid "
        strSQL = strSQL & "  LEFT JOIN sys_pver on proj_state.vguid=sys_pver.gguid"

        If sAct = "UNCONFIRM" Then ' 一般管理的元素过滤
            strSQL = strSQL & " where report_type='PROJ_STATE' and state ='N' and sadmin= " & SqlEncode(msUGuid)
        Else
            If strWhere <> "" Then
                strSQL = strSQL & " where " & strWhere
            End If
        End If

        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If
        ' A non-zero result from OpenDbRst is treated as failure: the localized database error is
        ' written and the response ends, so nothing below runs.
        If OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If
        ' The progress header has actual progress on the top row and planned progress on the
        ' bottom row, separated by a bottom border. This matches the two rows that getTdFieldValue
        ' draws in each progress cell.
        sProcessTable = "<table border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>"
        sProcessTable = sProcessTable & _
                        vbTab & "<tr  class='tdtitle'><td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;'>" & _
                        getRes("pman_res", "pmProgress") & "</td></tr>"
        sProcessTable = sProcessTable & _
                        "<tr  class='tdtitle'><td align=center width=100% style='border:none;'>" & _
                        getRes("pman_res", "pmPlan_use_worktime_progress") & _
                        "</td></tr></table>"
        ' The worktime header places used worktime above finished worktime, in the same order as
        ' the rows drawn for the used_worktime cell.
        sFactWorkTable = "<table border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>"
        sFactWorkTable = sFactWorkTable & _
                            vbTab & "<tr  class='tdtitle'><td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;'>" & _
                            getRes("pman_res", "pmWorktime2_a") & "</td></tr>"
        sFactWorkTable = sFactWorkTable & _
                            "<tr  class='tdtitle'><td align=center width=100% style='border:none;'>" & _
                            getRes("pman_res", "pmFnished_worktime") & _
                            "</td></tr></table>"
        ' The finish-date header places the forecast finish date above the earlier estimated
        ' finish date.
        sFinishDateTable = "<table border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>"
        sFinishDateTable = sFinishDateTable & _
                            vbTab & "<tr  class='tdtitle'><td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;'>" & _
                            getRes("pman_res", "pmForcastFinishDate") & "</td></tr>"
        sFinishDateTable = sFinishDateTable & _
                            "<tr  class='tdtitle'><td align=center width=100% style='border:none;'>" & _
                            getRes("pman_res", "pmEstimate_finishdate") & _
                            "</td></tr></table>"
        ' The forecast worktime header places the forecast hours above the earlier confirmed
        ' effort.
        sForcastWorkTable = "<table border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>"
        sForcastWorkTable = sForcastWorkTable & _
                            vbTab & "<tr  class='tdtitle'><td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;'>" & _
                            getRes("pman_res", "pmForcast_worktime") & "</td></tr>"
        sForcastWorkTable = sForcastWorkTable & _
                            "<tr  class='tdtitle'><td align=center width=100% style='border:none;'>" & _
                            getRes("pman_res", "pmOld_confirm_effort") & _
                            "</td></tr></table>"
        listlib.gbWGHighLight = False    '不要亮条了
        ' Ten column slots are reserved, matching the ten WGAddColumn calls below.
        listlib.WGResetColumnArray(10)

        ' The first argument of each column is the name that getTdFieldValue switches on, and its
        ' third argument is a sort field. The four bar columns pass an empty sort field and one of
        ' the header tables built above.
        listlib.WGAddColumn("state", "callb", "state", getRes("bugr_res", "ptSTATUS"), "5%", "center", "noWrap")
        listlib.WGAddColumn("estimate_chance", "callb", "estimate_chance", getRes("cateman_res", "REPORTTIME_name"), "10%", "center", "noWrap")
        listlib.WGAddColumn("report_date", "callb", "report_date", getRes("pman_res", "msVC_BugrDate"), "10%", "center", "noWrap")
        listlib.WGAddColumn("pguid", "proj", "sys_project.pname", getRes("plan_res", "ptProjName"), "10%", "center", "noWrap")
        listlib.WGAddColumn("vguid", "pver", "sys_pver.pvname", getRes("plan_res", "ptVERSION"), "5%", "center", "noWrap")
        listlib.WGAddColumn("finished_worktime_progress", "callb", "", sProcessTable, "15%", "", "")
        listlib.WGAddColumn("used_worktime", "callb", "", sFactWorkTable, "15%", "", "")
        listlib.WGAddColumn("old_estimate_finishdate", "callb", "", sFinishDateTable, "10%", "center", "noWrap")
        listlib.WGAddColumn("forcast_worktime", "callb", "", sForcastWorkTable, "10%", "center", "noWrap")
        listlib.WGAddColumn("assigned_worktime", "callb", "", getRes("pman_res", "pmDispensabilityWorktime"), "10%", "center", "noWrap")
        ' Binding hands over the recordset, the total count, the search form name and Me, so the
        ' grid can reach the cell callbacks of this page.
        listlib.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)
        objRst = Nothing

        ' When WGExport reports that it produced an export, the response ends so that no page
        ' markup follows the exported data.
        If listlib.WGExport(False) Then Response.End()
    End Sub

    ''' <summary>
    ''' aField(0) is the column name. strTemp starts out Empty, so the "strTemp &amp; value" forms
    ''' below yield just the value, and a column with no matching case returns an empty string. When
    ''' gsWGShowType is non-empty, the branches emit plain values instead of HTML.
    ''' </summary>
    Public Function getTdFieldValue(ByVal aField) As Object
        Dim sFieldName, strTemp
        sFieldName = aField(0)
        i = i + 1
        Select Case sFieldName
            Case "estimate_chance"
                If listlib.gsWGShowType <> "" Then
                    strTemp = FmtTime(listlib.goWGRecordSet("estimate_chance").Value.ToString()) '项目状况再评估在报告时再评估
                Else
                    ' The HTML form shows the report date as a tooltip, and a link passes the grid
                    ' row counter and the report gguid to showdetailproj.
                    strTemp = "<span title=""" & getRes("pman_res", "msVC_BugrDate") & getRes("pman_res", "str_maohao") & FmtTime(listlib.goWGRecordSet("report_date").Value.ToString()) & """>"
                    strTemp = strTemp & "<a href=""javascript:showdetailproj(" & listlib.giWGTRCount & ", '" & listlib.goWGRecordSet("gguid").Value.ToString() & "');""> " & listlib.goWGRecordSet("estimate_chance").Value.ToString() & "</a></span>"
                    ' The comma is added only when the list already holds an entry, so the list
                    ' grows from "a" to "a,b". Only rows rendered as HTML are added.
                    If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
                    sGuidListString = sGuidListString & listlib.goWGRecordSet("gguid").Value.ToString() & ""
                End If
            Case "report_date"
                If listlib.gsWGShowType <> "" Then
                    ' Export mode formats the date with FmtTime100, while the HTML view uses
                    ' FmtTime2.
                    strTemp = strTemp & FmtTime100(listlib.goWGRecordSet(sFieldName).Value.ToString())
                Else
                    strTemp = strTemp & FmtTime2(listlib.goWGRecordSet(sFieldName).Value.ToString())
                End If
            Case "state"
                If listlib.gsWGShowType <> "" Then
                    ' Export mode writes the state's text from the PROJECTSTATE collection, and
                    ' the HTML view below shows an image instead.
                    strTemp = getCollInfo("PROJECTSTATE", listlib.goWGRecordSet(sFieldName).Value.ToString(), "")
                Else
                    strTemp = "<img src='../images/state_" & _
                                LCase(listlib.goWGRecordSet(sFieldName).Value.ToString()) & _
                                ".gif' title=""" & _
                                HtmlEncode(getCollInfo("PROJECTSTATE", listlib.goWGRecordSet(sFieldName).Value.ToString(), "")) & """>"
                    ' The image HTML also takes the lock and pause columns, so locked or paused
                    ' reports can be marked in the state cell.
                    strTemp = getStateImgHtml("PROJECTSTATE", listlib.goWGRecordSet(sFieldName).Value.ToString(), listlib.goWGRecordSet("lockuguid").Value.ToString(), listlib.goWGRecordSet("locktime").Value.ToString(), listlib.goWGRecordSet("pausestate").Value.ToString(), listlib.goWGRecordSet("pauseuguid").Value.ToString(), listlib.goWGRecordSet("pausetime").Value.ToString())
                End If
            Case "assigned_worktime_warp"
                ' Stored values are hundredths of a percent and are shown with two decimals, so
                ' 1234 becomes 12.34%. A non-numeric value gives an empty cell.
                If IsNumeric(listlib.goWGRecordSet(sFieldName).Value) Then
                    strTemp = strTemp & Math.Round(listlib.goWGRecordSet(sFieldName).Value / 100, 2) & "%"
                Else
                    strTemp = strTemp
                End If
            Case "assigned_span_warp"
                If IsNumeric(listlib.goWGRecordSet(sFieldName).Value) Then
                    strTemp = strTemp & Math.Round(listlib.goWGRecordSet(sFieldName).Value / 100, 2) & "%"
                Else
                    strTemp = strTemp
                End If
            Case "old_estimate_worktime" ' 需求工时
                ' Both branches compute the same value, minutes divided by 60 and rounded, so 90
                ' becomes 1.5.
                If listlib.gsWGShowType <> "" Then
                    If IsNumeric(listlib.goWGRecordSet(sFieldName).Value) _
                    Then
                        strTemp = strTemp & Math.Round(CDbl(listlib.goWGRecordSet(sFieldName).Value.ToString()) / 60, 2) '加上小时单位给excel导出不便，所以只加了单位的显示转化，让小时变成分钟，在excel中再转换
                    Else
                        strTemp = strTemp
                    End If
                Else
                    '用户不能看到估算欄位
                    If IsNumeric(listlib.goWGRecordSet(sFieldName).Value) Then
                        strTemp = strTemp & Math.Round(CDbl(listlib.goWGRecordSet(sFieldName).Value.ToString()) / 60, 2) '加上小时单位给excel导出不便，所以只加了单位的显示转化，让小时变成分钟，在excel中再转换
                    Else
                        strTemp = strTemp
                    End If
                End If
            Case "finished_worktime_progress"
                ' Rows are banded by giWGTRCount parity: odd rows use a plain outer table and even
                ' rows add class td1.
                If listlib.giWGTRCount Mod 2 <> 0 Then
                    strTemp = "<table border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>"
                Else
                    strTemp = strTemp & "<table class=td1 border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>"
                End If
                strTemp = strTemp & "<tr>" & _
                        vbTab & "<td align=left width=65%  style='border:none;border-bottom:solid windowtext .5pt;' noWrap>"
                ' The top bar is finished progress as a share of planned progress when finished is
                ' the smaller, else it fills the cell. The bottom bar at 245 does the reverse, so
                ' the larger value always spans the full width. Example: finished 3000, planned
                ' 6000 gives a top bar at 50% and a bottom bar at 100%. AndAlso skips the
                ' division when the planned value is zero.
                If listlib.goWGRecordSet("Plan_use_worktime_progress").Value <> 0 AndAlso (listlib.goWGRecordSet("Finished_worktime_progress").Value / listlib.goWGRecordSet("Plan_use_worktime_progress").Value) < 1 Then
                    strTemp = strTemp & "<table border=0 cellpadding=0 width=" & (listlib.goWGRecordSet("Finished_worktime_progress").Value * 100) / listlib.goWGRecordSet("Plan_use_worktime_progress").Value & "% cellspacing=0 ><tr>" & vbTab
                Else
                    strTemp = strTemp & "<table border=0 cellpadding=0 width=100% cellspacing=0 ><tr>" & vbTab
                End If
                ' The top bar turns red when the absolute finished-progress deviation exceeds
                ' old_estimate_span_warp. Otherwise it is drawn blue only when progress is
                ' non-zero, so zero progress leaves an empty bar.
                If Math.Abs(listlib.goWGRecordSet("Finished_worktime_Progress_warp").Value) > listlib.goWGRecordSet("Old_estimate_span_warp").Value Then
                    '超出计划时间情况 bgcolor=red
                    strTemp = strTemp & "<td bgcolor=red width=100% height=8 noWrap></td>"
                Else
                    If listlib.goWGRecordSet("Finished_worktime_progress").Value <> 0 Then
                        strTemp = strTemp & "<td bgcolor=blue width=100% height=8 noWrap></td>" & vbTab
                    End If
                End If
                strTemp = strTemp & "</tr></table></td>"
                strTemp = strTemp & "<td align=right width=35% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>"
                ' The same deviation test colours the percentage text red. Progress is stored in
                ' hundredths, so 4550 shows as 45.5%.
                If Math.Abs(listlib.goWGRecordSet("Finished_worktime_Progress_warp").Value) > listlib.goWGRecordSet("Old_estimate_span_warp").Value Then
                    strTemp = strTemp & "<font color=red>" & Math.Round(listlib.goWGRecordSet("Finished_worktime_Progress").Value / 100, 2) & "%</font>"
                Else
                    strTemp = strTemp & Math.Round(listlib.goWGRecordSet("Finished_worktime_progress").Value / 100, 2) & "%"
                End If
                strTemp = strTemp & "</td></tr>"
                strTemp = strTemp & "<tr><td align=left width=65% style='border:none' noWrap>"
                If listlib.goWGRecordSet("Plan_use_worktime_progress").Value <> 0 AndAlso (listlib.goWGRecordSet("Finished_worktime_progress").Value / listlib.goWGRecordSet("Plan_use_worktime_progress").Value) < 1 Then
                    strTemp = strTemp & "<table border=0 cellpadding=0 width=100% cellspacing=0 >" & vbTab
                ElseIf listlib.goWGRecordSet("Finished_worktime_progress").Value = 0 Then
                    strTemp = strTemp & "<table border=0 cellpadding=0 width=0% cellspacing=0 >"
                Else
                    ' This scales the bottom bar as planned over finished: finished 8000 and
                    ' planned 6000 give 75%. A zero planned value with non-zero progress gives 0%.
                    strTemp = strTemp & "<table border=0 cellpadding=0 width=" & (listlib.goWGRecordSet("Plan_use_worktime_progress").Value * 100) / listlib.goWGRecordSet("Finished_worktime_progress").Value & "% cellspacing=0 >"
                End If
                strTemp = strTemp & "<tr><td bgcolor=blue width=100% height=8 noWrap></td></tr></table>"
                strTemp = strTemp & "</td> <td align=right width=35% style='border:none' noWrap>" '补齐边
                strTemp = strTemp & Math.Round(listlib.goWGRecordSet("Plan_use_worktime_progress").Value / 100, 2) & "%"
                strTemp = strTemp & "</td></tr></table>"
            ' Used worktime is drawn against finished worktime with the same two-bar layout as the
            ' progress cell, and the minutes are shown as hours. For example, used 120 and
            ' finished 240 give a top bar at 50% labelled 2 and a full bottom bar labelled 4.
            Case "used_worktime"
                If listlib.giWGTRCount Mod 2 <> 0 Then
                    strTemp = "<table border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>"
                Else
                    strTemp = "<table class=td1 border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>"
                End If
                strTemp = strTemp & "<tr>" & _
                        vbTab & "<td noWrap align=left width=65%  style='border:none;border-bottom:solid windowtext .5pt;'>"
                If listlib.goWGRecordSet("Finished_worktime").Value <> 0 AndAlso (listlib.goWGRecordSet("Used_worktime").Value / listlib.goWGRecordSet("Finished_worktime").Value) < 1 Then
                    strTemp = strTemp & vbTab & "<table border=0 cellpadding=0 width=" & (listlib.goWGRecordSet("Used_worktime").Value * 100) / listlib.goWGRecordSet("Finished_worktime").Value & "% cellspacing=0 ><tr>" & vbTab
                Else
                    strTemp = strTemp & "<table border=0 cellpadding=0 width=100% cellspacing=0 ><tr>"
                End If

                ' Red marks an absolute used-worktime deviation above old_estimate_worktime_warp,
                ' both in the bar and in the hours text below.
                If Math.Abs(listlib.goWGRecordSet("used_worktime_warp").Value) > listlib.goWGRecordSet("old_estimate_worktime_warp").Value Then
                    strTemp = strTemp & vbTab & "<td bgcolor=red width=100% height=8 noWrap></td>"  '       超出计划时间情况
                Else
                    If listlib.goWGRecordSet("Used_worktime").Value <> 0 Then
                        strTemp = strTemp & "<td bgcolor=blue width=100% height=8 noWrap></td>" & vbTab
                    End If
                End If
                strTemp = strTemp & "</tr></table></td>"
                strTemp = strTemp & "<td align=right width=35% style='border:none;border-bottom:solid windowtext .5pt;'noWrap>"
                If Math.Abs(listlib.goWGRecordSet("used_worktime_warp").Value) > listlib.goWGRecordSet("old_estimate_worktime_warp").Value Then
                    strTemp = strTemp & "<font color=red>" & Math.Round(listlib.goWGRecordSet("Used_worktime").Value / 60, 2) & "</font>" & vbTab
                Else
                    strTemp = strTemp & Math.Round(listlib.goWGRecordSet("Used_worktime").Value / 60, 2)
                End If
                strTemp = strTemp & "</td></tr>"
                strTemp = strTemp & "<tr>" & vbTab & "<td align=left width=65% style='border:none' noWrap>"
                If listlib.goWGRecordSet("Finished_worktime").Value <> 0 AndAlso (listlib.goWGRecordSet("Used_worktime").Value / listlib.goWGRecordSet("Finished_worktime").Value) < 1 Then
                    strTemp = strTemp & "<table border=0 cellpadding=0 width=100% cellspacing=0 >"
                ElseIf listlib.goWGRecordSet("Used_worktime").Value = 0 Then
                    strTemp = strTemp & "<table border=0 cellpadding=0 width=0% cellspacing=0 >"
                Else
                    ' For example, used 300 and finished 240 give a bottom bar at 80% under a full
                    ' top bar.
                    strTemp = strTemp & "<table border=0 cellpadding=0 width=" & (listlib.goWGRecordSet("Finished_worktime").Value * 100) / listlib.goWGRecordSet("Used_worktime").Value & "% cellspacing=0 >"
                End If
                strTemp = strTemp & "<tr><td bgcolor=blue width=100% height=8 noWrap></td></tr></table></td>" & vbTab
                strTemp = strTemp & vbTab & " <td align=right width=35% style='border:none' noWrap>" & vbTab
                strTemp = strTemp & Math.Round(listlib.goWGRecordSet("finished_worktime").Value / 60, 2)
                strTemp = strTemp & vbTab & "</td></tr></table>"
            ' The top row holds the forecast finish date, or an overrun marker, and the bottom row
            ' always holds the earlier estimated finish date.
            Case "old_estimate_finishdate"
                If listlib.giWGTRCount Mod 2 <> 0 Then
                    strTemp = "<table border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>"
                Else
                    strTemp = "<table class=td1 border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>"
                End If
                'forcast_span_warp
                strTemp = strTemp & vbTab & "<tr>"
                ' The red branch applies when the absolute forecast span deviation exceeds
                ' old_estimate_span_warp.
                If Math.Abs(listlib.goWGRecordSet("forcast_span_warp").Value) > listlib.goWGRecordSet("old_estimate_span_warp").Value Then
                    If IsNumeric(listlib.goWGRecordSet("forcast_span").Value) Then
                        If IsNumeric(listlib.goWGRecordSet("old_estimate_span").Value) Then
                            ' An overrun of more than 30 in span replaces the date with the
                            ' pmTooMuch label. Its tooltip is built by SFormat1 from the
                            ' difference, so forecast 50 against old 15 gives 35 and shows the
                            ' label.
                            If listlib.goWGRecordSet("forcast_span").Value - listlib.goWGRecordSet("old_estimate_span").Value > 30 Then
                                strTemp = strTemp & "<td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap title=""" & _
                                                    SFormat1(getRes("pman_res", "pmOverSpan"), listlib.goWGRecordSet("forcast_span").Value - listlib.goWGRecordSet("old_estimate_span").Value) & """>"
                                strTemp = strTemp & "<font color=red>" & getRes("pman_res", "pmTooMuch") & "</font>"
                                ' GoTo leap skips the fallback below, so only one top row is
                                ' written before the bottom row.
                                GoTo leap
                            Else
                                strTemp = strTemp & "<td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>"
                                strTemp = strTemp & "<font color=red>" & FmtTime100(GetForcastFinishDate(listlib.goWGRecordSet("forcast_span").Value, listlib.goWGRecordSet("startdate").Value)) & "</font>&nbsp;</td></tr>"
                                GoTo leap
                            End If
                        End If
                    End If
                    ' This fallback runs when either span is not numeric. GetForcastFinishDate
                    ' then returns "" for a non-numeric span or a non-date start.
                    strTemp = strTemp & "<td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>"
                    strTemp = strTemp & "<font color=red>" & FmtTime100(GetForcastFinishDate(listlib.goWGRecordSet("forcast_span").Value, listlib.goWGRecordSet("startdate").Value)) & "</font>&nbsp;</td></tr>"
                Else
                    ' The non-red branch uses the same 30 threshold but shows the computed date in
                    ' the normal colour.
                    If listlib.goWGRecordSet("forcast_span").Value - listlib.goWGRecordSet("old_estimate_span").Value > 30 Then
                        strTemp = strTemp & "<td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap title=""" & SFormat1(getRes("pman_res", "pmOverSpan"), listlib.goWGRecordSet("forcast_span").Value - listlib.goWGRecordSet("old_estimate_span").Value) & """>"
                        strTemp = strTemp & "<font color=red>" & getRes("pman_res", "pmTooMuch") & "</font>"
                    Else
                        strTemp = strTemp & "<td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>"
                        strTemp = strTemp & FmtTime100(GetForcastFinishDate(listlib.goWGRecordSet("forcast_span").Value, listlib.goWGRecordSet("startdate").Value)) & "&nbsp;</td></tr>"
                    End If
                End If
' The leap label is the shared point where every top-row branch joins to write the old estimated
' finish date.
leap:           strTemp = strTemp & "<tr><td align=center width=100% style='border:none;' noWrap>"
                strTemp = strTemp & FmtTime100(listlib.goWGRecordSet("old_estimate_finishdate").Value) & "&nbsp;</td></tr></table>"
            Case "forcast_worktime"
                If listlib.giWGTRCount Mod 2 <> 0 Then
                    strTemp = "<table border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>"
                Else
                    strTemp = "<table class=td1 border=0 align=center cellspacing=0 width=100% height=100% cellpadding=0 style='border-collapse:collapse;' borderColor=#000080>"
                End If
                strTemp = strTemp & vbTab & "<tr><td align=center width=100% style='border:none;border-bottom:solid windowtext .5pt;' noWrap>"
                ' Forecast and old-estimate worktime are stored in minutes and shown as hours, so
                ' 600 shows as 10. The top value turns red when its deviation exceeds
                ' old_estimate_worktime_warp.
                If Math.Abs(listlib.goWGRecordSet("forcast_worktime_warp").Value) > listlib.goWGRecordSet("old_estimate_worktime_warp").Value Then
                    strTemp = strTemp & "<font color=red>" & Math.Round(listlib.goWGRecordSet("forcast_worktime").Value / 60, 2) & "</font></td></tr>"
                Else
                    strTemp = strTemp & Math.Round(listlib.goWGRecordSet("forcast_worktime").Value / 60, 2) & "</td></tr>"
                End If
                strTemp = strTemp & "<tr><td align=center width=100% style='border:none;' noWrap>"
                strTemp = strTemp & Math.Round(listlib.goWGRecordSet("old_estimate_worktime").Value / 60, 2) & "</td></tr></table>"
            Case "assigned_worktime"
                ' The cell shows remaining hours as the old estimate minus the assigned worktime,
                ' so 960 minus 480 shows 8. It stays empty unless both values are numeric.
                If IsNumeric(listlib.goWGRecordSet(sFieldName).Value) And IsNumeric(listlib.goWGRecordSet("old_estimate_worktime").Value) Then
                    strTemp = strTemp & Math.Round((listlib.goWGRecordSet("old_estimate_worktime").Value - listlib.goWGRecordSet(sFieldName).Value) / 60, 2)
                Else
                    strTemp = strTemp
                End If
            Case Else
                strTemp = ""
        End Select
        getTdFieldValue = strTemp
    End Function
    '消息发送
    Public Function WGGetMessageContent(ByVal aField, ByRef sUguid, ByRef sTitle, ByRef sContent, ByRef sURL)
        Dim sFieldName
        sFieldName = aField(0)
        ' Only the confirmer and estimator columns supply a recipient. The title joins a localized
        ' prefix with the production text converted from HTML, and the URL carries the report
        ' gguid and the URL-encoded project filter, which may be "all". Other field names leave
        ' the ByRef arguments untouched.
        Select Case sFieldName
            Case "confirm_uguid", "estimate_uguid"
                sUguid = listlib.goWGRecordSet(sFieldName).Value.ToString()
                sTitle = getRes("pman_res", "MSGPROJ_STATE") & ConvertHTML2Text(listlib.goWGRecordSet("production").Value.ToString())
                sURL = "pman/proj_state_detail_frame.aspx?eguid=" & listlib.goWGRecordSet("gguid").Value & "&pguid=" & SUrlEnc(msPGuid)
        End Select
    End Function

    ''' <summary>
    ''' Counts PROJ_STATE reports in state N or W for one project and version. It overwrites the
    ''' shared strSQL and mlngTotalRds, so calling it after Page_Load changes the stored total.
    ''' </summary>
    Function getNumApply(ByVal pguid, ByVal vguid)
        strSQL = "select count(*) from proj_state where (pguid="
        strSQL = strSQL & SqlEncode(pguid) & " and vguid=" & SqlEncode(vguid)
        strSQL = strSQL & ") and (state='N' or state='W') and report_type= " & SqlEncodeUnicode("PROJ_STATE")
        mlngTotalRds = getSQLCount2("", strSQL)
        Return mlngTotalRds
    End Function
    '获得一般的预期完成时间 预计开始时间+span工作日
    Function GetForcastFinishDate(ByVal span, ByVal startdate)
        ' The walk starts the day before startdate and steps one day at a time, counting only days
        ' that getDateStyleForDay marks DSNORMAL, until the count reaches span; it returns the day
        ' that reaches it. If the start day and the next two days are all DSNORMAL, span 3 returns
        ' the second day after the start.
        Dim iCount, tmpDate
        iCount = 0
        If IsDate(startdate) Then
            tmpDate = DateAdd("d", -1, startdate)
        Else
            Return ""
        End If
        GetForcastFinishDate = ""
        tmpDate = DateAdd("d", -1, startdate)
        If IsNumeric(span) Then
            ' CInt rounds, so a span that rounds to 0 returns startdate unchanged. A negative span
            ' skips the loop and returns the day before startdate.
            If CInt(span) = 0 Then
                GetForcastFinishDate = startdate.ToString()
                Exit Function
            End If
            Do While iCount < span
                tmpDate = DateAdd("d", 1, tmpDate)
                ' Days that are not DSNORMAL are passed over without counting, which pushes the
                ' finish date later by one day for each such day.
                If getDateStyleForDay("", tmpDate) = "DSNORMAL" Then iCount = iCount + 1
            Loop
            GetForcastFinishDate = tmpDate.ToString()
        Else
            Return ""
        End If
    End Function
End Class
