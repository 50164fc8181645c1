' Code-behind of pman/proj_report.aspx, the project report that proj_detail_frame's tab and
' proj_report_back link to: it lists the proj_report_data rows that proj_report_back computed for
' the project (its DEFAULT report when no rguid is given).
Imports seldenix.common

Public Class proj_report
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These fields are read by the page markup. sBTime and sRows stay empty when no report is
    ''' found.
    ''' </summary>
    Protected sPGuid, sRGuid, sBTime, sRows

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()
        sPGuid = Request.QueryString("pguid") & ""
        If sPGuid = "" Then sPGuid = utils.getLastPCd()
        ' A user with any of the three global permissions skips the project check. Otherwise
        ' padmin or tadmin in this project is required. With Or instead of OrElse, every getPerm
        ' call still runs.
        If Not (utils.getPerm("", "g_pcheck") Or utils.getPerm("", "sys_pbrow") Or utils.getPerm("", "sys_padmin")) Then
            If Not (utils.getPerm(sPGuid, "padmin") Or utils.getPerm(sPGuid, "tadmin")) Then utils.NoPermEnd(sPGuid, "padmin")
        End If

        Dim rst As Object
        sRGuid = Request.QueryString("rguid") & ""
        If sRGuid = "" Then
            ' Ordering by btime descending makes the first row the newest DEFAULT report of the
            ' project.
            rst = OpenWithParam("select gguid, btime from proj_report where prptcd='DEFAULT' and pguid=? order by btime desc", sPGuid)
        Else
            rst = OpenWithParam("select gguid, btime from proj_report where gguid=?", sRGuid)
        End If
        ' With no report row the page renders with empty rows. sRGuid keeps the query's value in
        ' that case.
        If rst.EOF Then Exit Sub
        ' The guid is taken from the row, so the default report's own gguid replaces the empty
        ' query value.
        sRGuid = rst("gguid").Value.ToString()
        sBTime = rst("btime").Value.ToString()

        rst = OpenWithParam("select prpttp, pvguid, puguid, ptguid, planbegindate, planfinishdate, planworktime, realworktime, finishschedule, realworktimefee, realcontractfee from proj_report_data where prptgguid=? order by prpttp", sRGuid)
        Dim sb As New System.Text.StringBuilder
        Do While Not rst.EOF
            ' Types other than the four below leave the name column empty.
            Dim sType = rst("prpttp").Value.ToString(), sName = ""
            Select Case sType
                Case "PROJ" : sName = utils.getProjValue(sPGuid, "pname") & ""
                Case "PVER" : sName = utils.getProjVerValue(sPGuid, rst("pvguid").Value.ToString(), "pvname") & ""
                Case "PMEM" : sName = utils.getUserValue(rst("puguid").Value.ToString(), "uname") & ""
                Case "PTASK" : sName = utils.getProjTaskValue(sPGuid, rst("ptguid").Value.ToString(), "name") & ""
            End Select
            sb.Append("<tr><td>" & sType & "</td><td>" & utils.HtmlEncode(sName) & "&nbsp;</td>")
            sb.Append("<td align=center>" & utils.FmtTime100(rst("planbegindate").Value.ToString()) & "&nbsp;</td>")
            sb.Append("<td align=center>" & utils.FmtTime100(rst("planfinishdate").Value.ToString()) & "&nbsp;</td>")
            sb.Append("<td align=right>" & utils.WorkTimeConvertFmt(rst("planworktime").Value.ToString(), 1, 2) & "</td>")
            sb.Append("<td align=right>" & utils.WorkTimeConvertFmt(rst("realworktime").Value.ToString(), 1, 2) & "</td>")
            ' finishschedule is kept like prm_task.progress, in hundredths of a percent.
            sb.Append("<td align=right>" & utils.FmtPercent(Val(rst("finishschedule").Value.ToString()) / 10000) & "</td>")
            sb.Append("<td align=right>" & utils.SFormatCurrency(rst("realworktimefee").Value.ToString()) & "</td>")
            sb.Append("<td align=right>" & utils.SFormatCurrency(rst("realcontractfee").Value.ToString()) & "</td></tr>" & vbCrLf)
            rst.MoveNext()
        Loop
        sRows = sb.ToString()
    End Sub

    ''' <summary>
    ''' Runs sSql with sValue bound as the only "?" parameter and returns the recordset. The SQL
    ''' therefore must contain exactly one marker.
    ''' </summary>
    Private Function OpenWithParam(ByVal sSql As String, ByVal sValue As String) As Object
        Dim cmd As Object = CreateObject("ADODB.Command")
        cmd.CommandText = sSql
        cmd.Parameters.Append(cmd.CreateParameter(, 200, 1, 50, sValue))
        cmd.ActiveConnection = db.ConnectDb("")
        ' The third argument, Options 1, tells ADO the command is SQL text.
        Return cmd.Execute(, , 1)
    End Function

End Class
