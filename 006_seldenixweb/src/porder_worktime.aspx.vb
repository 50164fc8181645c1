Imports System
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI

Imports seldenix.common
Imports seldenix.business

''' <summary>
''' Returns a development work-time total for a project in sDur. The scope (whole project, one
''' version, or a date range) is chosen by the posted caltype value.
''' </summary>
Public Class porder_worktime
    Inherits System.Web.UI.Page

	Protected spguid, svguid
    
    Protected sFormName,sDurName,sCalType,sDateFrom,sDateTo
    Protected sDur
    
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call utils.LoginCheck()
        ' Either the order admin or the order view permission is enough to reach the calculation.
        If Not (utils.getPerm("", "sys_order_admin") Or utils.getPerm("", "sys_order_view")) Then
            Call utils.NoPermEnd("", "sys_order_view")
        End If
        sFormName = Request.Form("formname") & ""
        sDurName = Request.Form("durname") & ""
        sCalType = request.Form("caltype") & ""
        sDateFrom = Request.Form("datefrom") & ""
        sDateTo = Request.Form("dateto") & ""
        
		spguid = Request.Form("pguid") & ""
		svguid = Request.Form("vguid") & ""
        
        ' "P" sums the whole project, "V" limits it to one version, and "D" limits it to a date
        ' range. "N" and an empty type give "0". Any other value leaves sDur unassigned.
        Select Case sCalType
        Case "P"
            sDur = getDevelopWorkTime(spguid, "", "", "")
        Case "V"
            sDur = getDevelopWorkTime(spguid, svguid, "", "")
        Case "D"
            sDur = getDevelopWorkTime(spguid, "", sDateFrom, sDateTo)
        Case "N"
            sDur = "0"
        Case ""
            sDur = "0"
        End Select
    End Sub
    
    ''' <summary>
    ''' Builds extra "and" conditions onto a fixed query. The project is always filtered. The
    ''' version filter applies only when one is given, and the date filter only when both bounds are
    ''' present.
    ''' </summary>
    Private Function getDevelopWorkTime(ByVal pguid, ByVal vguid, ByVal datebegin, ByVal dateend)
        Dim objCmd, totalTime, strSQL, ors
        
        strSQL = ""
        strSQL = strSQL & " and dt.pguid='" & Replace(pguid & "", "'", "''") & "'"
        If vguid <> "" Then 
            strSQL = strSQL & " and pt.vguid='" & Replace(vguid & "", "'", "''") & "'"
        End If
        If datebegin <> "" And dateend <> "" Then
            strSQL = strSQL & " and dt.inputdate>=" & utils.SDateTimeEnc(datebegin) & " and dt.inputdate<=" & utils.SDateTimeEnc(dateend)
        End If
        
        ' Only task content with checkstate 'Y' is summed. The join through prm_task is what makes
        ' the version filter on pt.vguid possible.
        objCmd = "select sum(dw.worktime) as totaltime from (daily_workcontent dw inner join daily_taskcontent dt on dw.tcguid = dt.gguid) inner join prm_task pt on dt.tguid = pt.gguid where dt.checkstate='Y'" & strSQL         
        If db.OpenDbRst("", objCmd, ors, True) <> 0 Then
			HttpContext.Current.Response.Write(utils.getRes("pub_res","gsDataBaseError"))
			HttpContext.Current.Response.End()
        End If
        ' The else branch gives "0" when the recordset is empty. Otherwise the summed hours are
        ' converted with the same WorkTimeConvert arguments used by the order list.
        If Not (ors.bof And ors.eof) Then
            totalTime = utils.WorkTimeConvert(ors("totaltime").value.ToString(),1,2)
        Else
            totalTime = "0"
        End If
        ors.Close()
        ors = Nothing
        
        getDevelopWorkTime = totalTime
    
    End Function

	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()

	End Sub
End Class
