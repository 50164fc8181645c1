' Builds a paged grid of estimate requests stored in proj_state, joined to their project and
' version, and limited to projects the logged-in user administers. Page_Load settles the project
' filter, registers search conditions on listlib, counts the matching rows, opens the recordset,
' then defines the columns and binds it with Me. getTdFieldValue and WGGetMessageContent read the
' current row from listlib.goWGRecordSet, so they only give row data once that recordset is bound.
' getNumApply is separate: it counts pending requests for one project and version, reusing the
' shared strSQL and mlngTotalRds fields.
Imports System.Web.UI

Public Class estimate_list : Inherits business.EstimateService
    ''' <summary>
    ''' Untyped, late-bound fields shared by Page_Load and the row methods; strSQL is reused for
    ''' each query, so its value only holds until the next one is built.
    ''' </summary>
    Public msPGuid, msUGuid, sKeyWord, sState, sVGuid, sUGuid, strSQL, strWhere, strOrderBy
    Public mlngTotalRds, objRst
    ''' <summary>
    ''' sGuidListString is a comma-separated list of row gguids built up by getTdFieldValue;
    ''' sAdminProjListString holds the user's administered projects and is searched as plain text.
    ''' </summary>
    Public sGuidListString, sAdminProjListString
    Public sAct

    ''' <summary>
    ''' Holds the grid's search conditions, columns and bound recordset for the whole request.
    ''' </summary>
    Public listlib As New common.GridPage
    Public oEdit As New common.EditPage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        common.utils.WriteAspHeader()
        ' The login check runs before getLoginInfo is read below.
        common.utils.LoginCheck()

        msUGuid = common.utils.getLoginInfo("gguid")
        ' Appending "" turns a missing query value (Nothing) into an empty string, so the "" tests
        ' work. The project then falls back to the last project, then to curpguid.
        msPGuid = Me.Request.QueryString("cboProject") & ""
        If msPGuid = "" Then
            msPGuid = common.utils.getLastPCd()
        End If
        If msPGuid = "" Then
            msPGuid = Trim(Me.Request.QueryString("curpguid"))
        End If

        sAdminProjListString = getUadminProjList(msUGuid, "", True)
        ' InStr is a substring test: any guid found in the admin list text passes. An empty or
        ' unlisted guid becomes "all", which filters on the whole admin list.
        If msPGuid = "" OrElse InStr(sAdminProjListString, msPGuid) = 0 Then
            msPGuid = "all"
        End If

        sKeyWord = Me.Request.QueryString("txtKwd") & ""
        sVGuid = Me.Request.QueryString("cboVersion") & ""
        sState = Me.Request.QueryString("cboState") & ""
        sUGuid = Me.Request.QueryString("cboUser") & ""
        sAct = Me.Request.QueryString("hidAct") & ""

        With listlib
            .WGInit()
            .WGParamParse()
            ' Either branch below adds exactly six conditions, matching the 6 passed here.
            .WGResetSearchArray(6)
            .WGAddSearch("estimate_chance", "nkeyword", sKeyWord, "")
            If msPGuid = "all" Then '搜索所有用户管理员下项目
                .WGAddSearch("proj_state.pguid", "instrc", sAdminProjListString, "")
            Else
                .WGAddSearch("proj_state.pguid", "text", msPGuid, "")
            End If
            .WGAddSearch("proj_state.vguid", "text", sVGuid, "")
            .WGAddSearch("proj_state.state", "text", sState, "")
            .WGAddSearch("estimate_uguid", "text", sUGuid, "")
            .WGAddSearch("report_type", "ninstrc", "ESTIMATE,FROM_VER", "")

            ' With no administered projects the "1<>1" term makes the base clause false, so no
            ' rows come back even though the "all" filter would carry an empty list.
            If sAdminProjListString & "" = "" Then
                strWhere = " state <>'' and 1<>1 "
            Else
                strWhere = " state <>'' "
            End If
            ' The base state clause goes in, and the registered search conditions are built onto
            ' it.
            strWhere = .WGBuildSearchSQL(strWhere)

            strOrderBy = .WGBuildOrderBySQL("estimate_time desc,sys_project.pname,sys_pver.sortid desc", "")
        End With

        ' UNCONFIRM ignores every search filter. It counts only ESTIMATE or FROM_VER rows in state
        ' 'N' whose sadmin is the current user. The SELECT below repeats the same condition, so
        ' the total matches the rows listed.
        If sAct = "UNCONFIRM" Then
            strSQL = "select count(proj_state.gguid) from proj_state"
            strSQL = strSQL & " LEFT JOIN sys_project on proj_state.pguid=sys_project.gguid "
            strSQL = strSQL & "where (report_type=" & common.utils.SqlEncodeUnicode("ESTIMATE") & _
                " or report_type=" & common.utils.SqlEncodeUnicode("FROM_VER") & ")" & _
                " and state ='N' and sadmin= " & common.utils.SqlEncode(msUGuid)

        Else
            strSQL = "select count(gguid) from proj_state "
            If strWhere <> "" Then
                strSQL = strSQL & " where " & strWhere
            End If
        End If
        ' This total is later handed to WGBindRecordSet for paging.
        mlngTotalRds = common.db.getSQLCount2("", strSQL)

        strSQL = "SELECT proj_state.gguid,state,proj_state.pguid ,proj_state.vguid ,estimate_chance,confirm_uguid,"
        strSQL = strSQL & " estimate_size,estimate_worktime,"
        strSQL = strSQL & " estimate_finishdate ,lockuguid,locktime,pausestate,pauseuguid,pausetime,estimate_uguid,estimate_time"
        strSQL = strSQL & "   from proj_state LEFT JOIN sys_project on proj_state.pguid=sys_project.gguid "
        strSQL = strSQL & "  LEFT JOIN sys_pver on proj_state.vguid=sys_pver.gguid"
        If sAct = "UNCONFIRM" Then
            strSQL = strSQL & " where (report_type=" & common.utils.SqlEncodeUnicode("ESTIMATE") & _
                " or report_type=" & common.utils.SqlEncodeUnicode("FROM_VER") & ")" & _
                " and state ='N' and sadmin= " & common.utils.SqlEncode(msUGuid)
        ElseIf strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If

        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If
        ' Any nonzero return counts as failure: a localized error is written and the response
        ' stops before the grid is built.
        If common.db.OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Response.Write(common.utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        With listlib
            ' Columns typed callb are exactly those that getTdFieldValue renders. Those typed
            ' msguser (confirm_uguid, estimate_uguid) are the ones WGGetMessageContent fills.
            .WGResetColumnArray(12)
            .WGAddColumn("state", "callb", "state", common.utils.getRes("bugr_res", "ptSTATUS"), "5%", "center", "noWrap")
            .WGAddColumn("estimate_chance", "callb", "estimate_chance", common.utils.getRes("cateman_res", "EVALUATETIME_name"), "10%", "center", "noWrap")
            .WGAddColumn("pguid", "proj", "sys_project.pname", common.utils.getRes("plan_res", "ptProjName"), "10%", "center", "noWrap")
            .WGAddColumn("vguid", "pver", "sys_pver.pvname", common.utils.getRes("plan_res", "ptVERSION"), "5%", "center", "noWrap")
            .WGAddColumn("estimate_size", "", "estimate_size", common.utils.getRes("pman_res", "pmEstimate_size"), "5%", "center", "noWrap")
            .WGAddColumn("estimate_worktime", "callb", "estimate_worktime", common.utils.getRes("pman_res", "pmOld_confirm_effort"), "10%", "center", "noWrap")

            .WGAddColumn("estimate_finishdate", "callb", "estimate_finishdate", common.utils.getRes("pman_res", "pmEstimate_finishdate"), "10%", "center", "noWrap")
            .WGAddColumn("confirm_uguid", "msguser", "confirm_uguid", common.utils.getRes("reqr_res", "ptREQR_Approval"), "10%", "center", "noWrap")
            .WGAddColumn("estimate_uguid", "msguser", "estimate_uguid", common.utils.getRes("pman_res", "pmPROPOSER"), "10%", "center", "noWrap")

            .WGAddColumn("estimate_time", "callb", "estimate_time", common.utils.getRes("pman_res", "pm_apply_time"), "10%", "center", "noWrap")
            ' Me is passed so the grid can reach this page's row methods; objRst is released once
            ' bound.
            .WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)
            objRst = Nothing

            ' When WGExport returns True, the response ends so no page markup follows the export.
            If .WGExport(False) Then
                Response.End()
            End If

        End With
    End Sub

    ''' <summary>
    ''' aField(0) is the column key. A non-empty gsWGShowType selects plain-text output; otherwise
    ''' HTML is returned. Unhandled keys give "".
    ''' </summary>
    Function getTdFieldValue(ByVal aField)
        Dim sRtn, sFieldValue
        Dim sState As String
        With listlib
            sFieldValue = aField(0)
            Select Case sFieldValue
                Case "estimate_finishdate"
                    If .gsWGShowType <> "" Then
                        sRtn = sRtn & common.utils.FmtTime100(.goWGRecordSet("estimate_finishdate").Value.ToString)
                    Else
                        sRtn = sRtn & common.utils.FmtTime2(.goWGRecordSet("estimate_finishdate").Value.ToString)
                    End If
                Case "estimate_time"
                    If .gsWGShowType <> "" Then
                        sRtn = sRtn & common.utils.FmtTime100(.goWGRecordSet("estimate_time").Value.ToString)
                    Else
                        sRtn = sRtn & common.utils.FmtTime2(.goWGRecordSet("estimate_time").Value.ToString)
                    End If

                Case "estimate_worktime"
                    If .gsWGShowType <> "" Then
                        ' The stored value is divided by 60 and rounded to two places, e.g. 90
                        ' gives 1.5; both branches are the same.
                        sRtn = sRtn & Math.Round((.goWGRecordSet("estimate_worktime").Value.ToString) / 60, 2)
                    Else
                        sRtn = sRtn & Math.Round((.goWGRecordSet("estimate_worktime").Value.ToString) / 60, 2)
                    End If
                Case "state"
                    If (.gsWGShowType <> "") Then
                        sRtn = common.utils.getCollInfo("PROAPPLYSTATE", .goWGRecordSet(sFieldValue).Value.ToString, "")
                    Else
                        sRtn = "<img src='../images/state_" & LCase(.goWGRecordSet(sFieldValue).Value.ToString) & ".gif' title=""" & common.utils.HtmlEncode(common.utils.getCollInfo("PROAPPLYSTATE", .goWGRecordSet(sFieldValue).Value.ToString, "")) & """>"
                        ' The state image HTML is built from the state code plus the row's lock
                        ' and pause columns.
                        sRtn = common.utils.getStateImgHtml("PROAPPLYSTATE", .goWGRecordSet(sFieldValue).Value.ToString, .goWGRecordSet("lockuguid").Value.ToString, .goWGRecordSet("locktime").Value.ToString, .goWGRecordSet("pausestate").Value.ToString, .goWGRecordSet("pauseuguid").Value.ToString, .goWGRecordSet("pausetime").Value.ToString)
                    End If
                Case "estimate_chance"
                    If (.gsWGShowType <> "") Then
                        ' In plain-text mode the raw value is returned.
                        sRtn = .goWGRecordSet(sFieldValue).Value
                    Else
                        ' An empty value is shown as "None".
                        If .goWGRecordSet(sFieldValue).Value.ToString & "" = "" Then
                            sState = "None"
                        Else
                            sState = .goWGRecordSet(sFieldValue).Value.ToString
                        End If
                        ' The tooltip shows the apply time, formatted with FmtTime100 whatever the
                        ' mode.
                        sRtn = "<span title=""" & common.utils.getRes("pman_res", "pm_apply_time") & common.utils.getRes("pman_res", "str_maohao") & _
                           common.utils.FmtTime100(.goWGRecordSet("estimate_time").Value.ToString) & """>"
                        ' The link calls client-side showdetailesti with the grid's row counter
                        ' and this row's gguid.
                        sRtn = sRtn & "<a href=""javascript:showdetailesti(" & _
                        .giWGTRCount & ", '" & .goWGRecordSet("gguid").Value.ToString & _
                        "');""> " & _
                        common.utils.HtmlEncode(sState) & "</a></span>"

                        ' A comma goes in only between entries, so rows "a" then "b" give "a,b".
                        ' Only rows rendered as HTML are added.
                        If sGuidListString <> "" Then
                            sGuidListString = sGuidListString & ","
                        End If
                        sGuidListString = sGuidListString & .goWGRecordSet("gguid").Value.ToString & ""
                    End If
                Case Else
                    sRtn = ""
            End Select
        End With
        getTdFieldValue = sRtn
    End Function

    ''' <summary>
    ''' Results come back through the ByRef arguments, and only for the two user columns; any other
    ''' key leaves all of them untouched.
    ''' </summary>
    Function WGGetMessageContent(ByVal aField, ByRef sUguid, ByRef sTitle, ByRef sContent, ByRef sURL)
        Dim sFieldValue
        sFieldValue = aField(0)
        Select Case sFieldValue
            Case "confirm_uguid", "estimate_uguid"
                sUguid = listlib.goWGRecordSet(sFieldValue).Value.ToString
                sTitle = common.utils.getRes("pman_res", "MSGESTI") & listlib.goWGRecordSet("estimate_chance").Value.ToString
                ' The link carries the current msPGuid, which may be "all".
                sURL = "pman/proj_state_detail_frame.aspx?eguid=" & listlib.goWGRecordSet("gguid").Value & _
                 "&pguid=" & common.utils.SUrlEnc(msPGuid)
        End Select
    End Function

    ''' <summary>
    ''' Counts ESTIMATE or FROM_VER requests for one project and version in state 'N' or 'W'.
    ''' Calling it overwrites strSQL and the page's mlngTotalRds.
    ''' </summary>
    Function getNumApply(ByVal pguid, ByVal vguid)
        strSQL = "select count(*) from proj_state where (pguid="
        strSQL = strSQL & common.utils.SqlEncode(pguid) & " and vguid="
        strSQL = strSQL & common.utils.SqlEncode(vguid) & ") and (state='N' or state='W') " & _
        "and (report_type= " & common.utils.SqlEncodeUnicode("ESTIMATE") & " or report_type=" & _
        common.utils.SqlEncodeUnicode("FROM_VER") & ")"

        mlngTotalRds = common.db.getSQLCount2("", strSQL)
        getNumApply = mlngTotalRds
    End Function
End Class
