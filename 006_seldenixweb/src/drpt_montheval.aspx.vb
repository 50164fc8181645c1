' Code-behind of pdaily/drpt_montheval.aspx, the monthly evaluation whose rows of month_score the
' month pages read and nothing else writes: a senior scores the staff whose seniormember he is for
' one month; the row (scores, quotient, the month's hours) is then checked by the manager
' (drpt_monthcheck_gm), confirmed (drpt_monthconfirm) and reviewed (drpt_monthreview,
' rpt_mreview_person). The quotient is the siblings' getquotiety.
Imports seldenix.common

Public Class drpt_montheval
    Inherits System.Web.UI.Page

    Protected sYear, sMonth, sdate1, sdate2, syearmonth, sMsg, objRst
    ''' <summary>
    ''' The ten names are in the order v(0) to v(9). They are both the form field prefixes and
    ''' month_score's column names, which keeps the insert's columns and values aligned.
    ''' </summary>
    Protected aScores As String() = {"amount", "quality", "difficulty", "activity", "discipline", "coordination", "responsibility", "creativity", "guidance", "direction"}

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        utils.WriteAspHeader()
        utils.LoginCheck()
        utils.PermEnd("", "g_nodrbrow")
        Dim sMe = utils.getLoginInfo("gguid") & ""
        sYear = Request.Form("txtYear") & ""
        sMonth = Request.Form("sel_mon") & ""
        ' If either year or month is missing, the current month is used.
        If sYear = "" Or sMonth = "" Then
            sYear = Year(Now.Date)
            sMonth = Month(Now.Date)
        End If
        utils.getReportDuration(sYear & "/" & sMonth & "/1", sdate1, sdate2)
        ' The month is padded to two digits, so month 3 becomes 03 after the year.
        syearmonth = sYear & Right("00" & sMonth, 2)

        ' The senior's staff is read with any score row for the month, and read again after saving
        ' so the page shows the stored values.
        objRst = Staff(sMe)
        If Request.Form("submi") & "" = "submit" Then
            ' Only the staff listed for this senior are scored.
            Do While Not objRst.EOF
                Dim k As Integer
                ' A posted row k is saved only when uguidk matches a listed staff member, so a
                ' guid that is not in the list is never written.
                For k = 1 To CInt(Val(Request.Form("count") & ""))
                    If Request.Form("uguid" & k) & "" = objRst("gguid").Value & "" Then
                        SaveScore(objRst("gguid").Value & "", k, sMe, objRst("teclevel").Value & "", objRst("headshiplevel").Value & "")
                    End If
                Next
                objRst.MoveNext()
            Loop
            sMsg = utils.getRes("pdaily_res", "msMSG_submit_succeed")
            objRst = Staff(sMe)
        End If
    End Sub

    Private Function Staff(ByVal sMe As String) As Object
        Dim cmd As Object = CreateObject("ADODB.Command")
        ' The left join keeps staff who have no score row yet. Only valid users whose seniormember
        ' is the logged-in user are listed.
        cmd.CommandText = "select c.gguid, c.ucd, c.uname, c.teclevel, c.headshiplevel, a.* from sys_user as c left join month_score as a" & _
            " on a.uguid = c.gguid and a.yearmonth = ? where c.isvalid = 'Y' and c.seniormember = ? order by c.worknumber, c.ucd"
        cmd.Parameters.Append(cmd.CreateParameter(, 200, 1, 50, syearmonth))
        cmd.Parameters.Append(cmd.CreateParameter(, 200, 1, 50, sMe))
        cmd.ActiveConnection = db.ConnectDb("")
        Return cmd.Execute()
    End Function

    ' A new evaluation of the month replaces the old one, checks included.
    Private Sub SaveScore(ByVal sUguid As String, ByVal k As Integer, ByVal sMe As String, ByVal sTech As String, ByVal sHead As String)
        Dim v(9) As Double, i As Integer
        For i = 0 To 9
            v(i) = Val(Request.Form(aScores(i) & k) & "")
        Next
        Dim dQuotiety As Double
        ' Example: all ten scores of 8 give 88/10 = 8.8 for a non-manager and 128/15, rounded to
        ' 8.53 at the insert, for a manager.
        If utils.getHeadShipValue(sHead, "ismanager") <> "Y" Then
            dQuotiety = (4 * v(1) + v(2) + 2 * v(6) + v(3) + v(4) + v(5) + v(0)) / 10
        Else
            dQuotiety = (4 * v(1) + v(2) + 2 * v(6) + v(3) + v(4) + v(5) + v(7) + 2 * v(8) + 2 * v(9) + v(0)) / 15
        End If
        Dim wtfact, wtover, wtweekend, wtspecail, wtcalculate, wtaffairrest, wtrest
        ' These are the staff member's hour totals between sdate1 and sdate2 from
        ' getReportDuration. Any total that does not read as a number is stored as 0.
        utils.getUserProjDailyWorkTime(sUguid, "", sdate1, sdate2, wtfact, "", wtover, "", wtweekend, "", wtspecail, "", wtcalculate, wtaffairrest, wtrest)

        Dim oConn As Object = db.ConnectDb("")
        Dim cmd As Object = CreateObject("ADODB.Command")
        ' Delete and insert run on one connection. A new evaluation drops the earlier row and its
        ' check flags, and the new row starts with checked and gm_checked set to 'N'.
        cmd.CommandText = "delete from month_score where uguid = ? and yearmonth = ?"
        cmd.Parameters.Append(cmd.CreateParameter(, 200, 1, 50, sUguid))
        cmd.Parameters.Append(cmd.CreateParameter(, 200, 1, 50, syearmonth))
        cmd.ActiveConnection = oConn
        cmd.Execute()
        cmd = CreateObject("ADODB.Command")
        cmd.CommandText = "insert into month_score(uguid, yearmonth, " & String.Join(", ", aScores) & ", quotiety, wtfact, wtover, wtweekend, wtspecail," & _
            " wtcalculate, wtaffairrest, wtrest, techlevel, headshiplevel, ucheck, inputtime, checked, gm_checked)" & _
            " values (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, 'N', 'N')"
        ' Values are bound in column order: the two keys, then 20 doubles (scores, quotient, seven
        ' hour totals, two levels), then the scorer and the current time as inputtime.
        For Each s As String In New String() {sUguid, syearmonth}
            cmd.Parameters.Append(cmd.CreateParameter(, 200, 1, 50, s))
        Next
        For Each d As Double In New Double() {v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8), v(9), Math.Round(dQuotiety, 2), _
                Val(wtfact & ""), Val(wtover & ""), Val(wtweekend & ""), Val(wtspecail & ""), Val(wtcalculate & ""), Val(wtaffairrest & ""), Val(wtrest & ""), _
                Val(sTech), Val(sHead)}
            cmd.Parameters.Append(cmd.CreateParameter(, 5, 1, 8, d))
        Next
        cmd.Parameters.Append(cmd.CreateParameter(, 200, 1, 50, sMe))
        cmd.Parameters.Append(cmd.CreateParameter(, 135, 1, 8, Now))
        cmd.ActiveConnection = oConn
        cmd.Execute()
    End Sub

End Class
