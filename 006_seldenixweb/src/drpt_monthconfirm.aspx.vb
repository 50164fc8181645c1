Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports seldenix.common
Imports seldenix.license
Imports System.Math

''' <summary>
''' Builds the monthly score confirmation table: one row per valid user with evaluation scores,
''' actual and planned work time, editable phone and traffic fees and a confirm checkbox. A posted
''' submit writes each confirmed row's pay figures back to month_score.
''' </summary>
Public Class drpt_monthconfirm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Declared without As, so these fields are Object and late-bound. Arithmetic such as
    ''' sbasebonus * squotiety converts numeric text at run time, and an unassigned accumulator
    ''' starts as Nothing, which counts as zero or an empty string when first added to.
    ''' </summary>
    Protected sdate1, sdate2, sTotalTime, uguid, ucode, uname, sMonth, sYear, sWhere, syearmonth
    Protected str1, strSql, objRst, strhtml, strSqlN, objCount, scount, i, j, k, msMsg, ld, uwork, sbasebonus, stechlevel, stlallowance, shdlevel, shlallowance, smonthfix, sworkbonus, sfinishmoney, sfactpay
    Protected swtfact, swtover, swtweekend, swtspecail, swtaffairrest, swtrest, samount, squality, sdiffi, sactiv, scoor, srespon, screat, sguid, sdirec, squotiety, scheck, sdisci, swtcalculate, swtcalculate2, sTotalTime2, sncheck, sncheckfmt
    Protected objRst1, sum_member, sum_wtcalculate, eval_amount, eval_quality, eval_difficulty, eval_activity, eval_discipline, eval_coordination, eval_responsibility, eval_creativity, eval_guidance, eval_direction, eval_quotiety, ifchecked, stelephone, straffic, sum_stel, sum_stra
    Protected ucheck, ucheck1, sMsg, strGmName
    ''' <summary>
    ''' iTotalPlanWorkTime and lTotalCostTime are never reset inside Page_Load. They hold the sums
    ''' of planned and cost time over all rendered rows.
    ''' </summary>
    Public lOverLoad, iSpanDate, iPlanWorkTime, iTotalPlanWorkTime, lTotalCostTime, lCostTime
#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '注意: 以下代码是 Web 窗体设计器所必需的。
        '不要删除或移动它。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        WriteAspHeader()
        ' The login and permission checks come before any user data or form input is read.
        LoginCheck()
        NoPermEnd("", "sys_mreportview")
        sMsg = ""
        uguid = getLoginInfo("gguid")
        GetUserNm(uguid, ucode, uname)
        ' Three request shapes pick the month: a posted search, a search in the query string, or a
        ' posted submit. Anything else falls back to the current month.
        If Trim(Request.Form("sear")) = "search" Then
            sYear = Request.Form("txtYear")
            sMonth = Request.Form("sel_mon")
            getReportDuration(sYear & "/" & sMonth & "/1", sdate1, sdate2)
            ' The month is padded to two digits before it is appended to the year. Month "3" gives
            ' Right("003", 2) = "03", so the key is the year followed by "03". Both month_score
            ' queries match on this key.
            syearmonth = sYear & Right("00" & sMonth, 2)
            sWhere = " and a.yearmonth=" & SqlEncodeUnicode(syearmonth) & ""
        ElseIf Trim(Request.QueryString("sear")) = "search" Then
            sYear = Request.QueryString("year")
            sMonth = Request.QueryString("month")
            getReportDuration(sYear & "/" & sMonth & "/1", sdate1, sdate2)
            syearmonth = sYear & Right("00" & sMonth, 2)
            sWhere = " and a.yearmonth=" & SqlEncodeUnicode(syearmonth) & ""
        ElseIf Trim(Request.Form("submi")) = "submit" Then
            sYear = Request.Form("txtYear")
            sMonth = Request.Form("sel_mon")
            getReportDuration(sYear & "/" & sMonth & "/1", sdate1, sdate2)
            syearmonth = sYear & Right("00" & sMonth, 2)
            ' The row count comes from the query string. Row k of the loop reads the fields uguid
            ' k, txtTel k, txtTra k and checkbox k, which the rendering loop names with its own
            ' counter i starting at 1.
            i = CInt(Request.QueryString("i"))
            For k = 1 To i
                uguid = Request.Form.Item("uguid" & k & "")
                ' These defaults apply when the user has no valid month_score row for the month.
                ' In that case sgmchecked stays "N" and the update below is skipped.
                Dim sgmchecked As String = "N"
                stechlevel = 0
                shdlevel = 0
                squotiety = 0
                strSql = "select b.teclevel,b.headshiplevel,a.quotiety,a.gm_checked from sys_user as b inner join month_score as a on a.uguid=b.gguid where b.isvalid='Y' and b.gguid='" & Replace(uguid & "", "'", "''") & "' and a.yearmonth=" & SqlEncodeUnicode(syearmonth) & ""
                If OpenDbRst("", strSql, objRst1, True) <> 0 Then
                    Response.Write(getRes("pub_res", "gsDataBaseError"))
                    Response.End()
                End If
                If Not objRst1.Eof Then
                    sgmchecked = objRst1("gm_checked").Value.ToString
                    stechlevel = Replaceintnull(objRst1("teclevel").Value.ToString, 0)
                    shdlevel = Replaceintnull(objRst1("headshiplevel").Value.ToString, 0)
                    ' Passing "" as the second argument makes Replaceintnull return the quotiety
                    ' unrounded. An empty quotiety becomes "0", which zeroes every product below.
                    squotiety = Replaceintnull(objRst1("quotiety").Value.ToString, "")
                End If
                stelephone = Replaceintnull(Request.Form.Item("txtTel" & k & ""), 0)
                straffic = Replaceintnull(Request.Form.Item("txtTra" & k & ""), 0)
                ' The base bonus is the headship level's base bonus plus the tech level's base
                ' bonus. Each lookup is rounded to a whole number, and a missing value counts as
                ' 0.
                sbasebonus = Replaceintnull(getHeadShipValue(shdlevel, "hlbasebonus"), 0)
                sbasebonus = sbasebonus + Replaceintnull(getTechLevelValue(stechlevel, "tlbasebonus"), 0)
                stlallowance = Replaceintnull(getTechLevelValue(stechlevel, "tlallowance"), 0)
                smonthfix = Replaceintnull(getTechLevelValue(stechlevel, "tlmonthfix"), 0)
                shlallowance = Replaceintnull(getHeadShipValue(shdlevel, "hlallowance"), 0)
                sworkbonus = Replaceintnull(sbasebonus * squotiety, 0)
                sfinishmoney = Replaceintnull(smonthfix * squotiety, 0)
                ' Worked example: base bonuses 1000 + 500 = 1500 and quotiety 1.2 give workbonus
                ' 1800. Allowances 200 and 300, minus phone 50 and traffic 30, give factpay 1800 +
                ' 200 + 300 - 50 - 30 = 2220, rounded to a whole number.
                sfactpay = Replaceintnull(sbasebonus * squotiety + stlallowance + shlallowance - stelephone - straffic, 0)

                scheck = "N"
                ' A checkbox that is not ticked, or was rendered disabled, is not posted by the
                ' browser. Both cases read as "N".
                If Request.Form.Item("checkbox" & k & "") = "Y" Then
                    scheck = "Y"
                Else
                    scheck = "N"
                End If
                getUserProjDailyWorkTime(uguid, "", sdate1, sdate2, swtfact, "", swtover, "", swtweekend, "", swtspecail, "", swtcalculate, swtaffairrest, swtrest)
                ' Only rows whose gm_checked is "Y" are written. This matches the rendering, which
                ' enables the checkbox only for those rows. If any update fails, msMsg keeps the
                ' last error text.
                If sgmchecked = "Y" Then
                    Dim sResult = updateCheck(uguid, syearmonth, scheck, sbasebonus, stechlevel, stlallowance, shdlevel, shlallowance, smonthfix, sworkbonus, sfinishmoney, sfactpay, stelephone, straffic)
                    If sResult & "" <> "" Then msMsg = sResult
                End If
            Next
            ' The success message goes into sMsg. A non-empty sMsg skips both the total-time
            ' calculation and the table rendering below.
            If msMsg = "" Then
                sMsg = getRes("pdaily_res", "msMSG_submit_succeed")
            End If
        Else
            ' With no request shape matched, the year is padded to 4 digits and the month to 2,
            ' for example UpStringZero(7, 2) = "07".
            sYear = UpStringZero(Year(Date.Now.Date), 4)
            sMonth = UpStringZero(Month(Date.Now.Date), 2)
            getReportDuration("", sdate1, sdate2)
            getReportDuration(sYear & " /" & sMonth & "/1", sdate1, sdate2)
            syearmonth = sYear & Right("00" & sMonth, 2)
            sWhere = " and a.yearmonth=" & SqlEncodeUnicode(syearmonth) & ""
        End If
        If sMsg = "" Then
            ' This total is calculated for uguid and shown formatted as sTotalTime.
            getUserProjDailyWorkTime(uguid, "", sdate1, sdate2, "", "", "", "", "", "", "", "", swtcalculate, "", "")
            sTotalTime = WorkTimeConvertFmt(swtcalculate, 1, 2)
        End If

        '   取当月员工记录
        If sMsg = "" Then
            ' The left join keeps users that have no month_score row. sWhere then restricts the
            ' result to the chosen month. Rows are ordered by work number, then user code.
            strSql = "select b.gguid,b.ucd,b.uname as buname,b.seniormember,b.headshiplevel as bheadshiplevel,b.teclevel as btechlevel, b.worknumber as sworknumber,b.status,a.* from sys_user as b left join month_score as a on a.uguid=b.gguid  where b.isvalid='Y' " & sWhere & "  order by b.worknumber,b.ucd"
            If OpenDbRst("", strSql, objRst, True) <> 0 Then
                Response.Write(getRes("pub_res", "gsDataBaseError"))
                Response.End()
            End If
            i = 0
            ld = 0
            While (Not objRst.Eof)
                ' An inactive user (status "N") is shown only if a score row exists for the month.
                ' Inactive users without one are skipped, and i is not advanced, so the numbering
                ' of form fields stays dense.
                If (objRst("status").Value.ToString = "N") And (objRst("yearmonth").Value.ToString & "" = "") Then
                    objRst.MoveNext()
                Else
                    i = i + 1
                    ' Odd rows get class td1, so the rows alternate in style.
                    If (i Mod 2) <> 0 Then
                        strhtml = strhtml & "<tr class=""td1"">" & vbCrLf
                    Else
                        strhtml = strhtml & "<tr>" & vbCrLf
                    End If
                    ifchecked = ""
                    If objRst("checked").Value.ToString = "Y" Then
                        ifchecked = "checked"
                    End If
                    ' A stored wtcalculate marks the row as evaluated. Its work-number cell then
                    ' gets a tooltip with the evaluator, input time, confirmer and confirm time,
                    ' separated by &#13; line breaks.
                    If Trim(objRst("wtcalculate").Value.ToString) <> "" Then
                        GetUserNm(objRst("ucheck").Value.ToString, ucheck1, ucheck)
                        GetUserNm(objRst("gm_checkuguid").Value.ToString, ucheck1, strGmName)
                        strhtml = strhtml & "<td heights=""10"" align=""center"" title='" & getRes("pdaily_res", "ptEVALPERSON") & ucheck & "&#13;" & getRes("pdaily_res", "ptEVALINPUTTIME") & objRst("inputtime").Value.ToString & "&#13;" & getRes("pdaily_res", "score_confirmer") & strGmName & "&#13;" & getRes("pdaily_res", "score_confirm_time") & objRst("gm_checktime").Value.ToString & "'>" & Replacenull1(objRst("sworknumber").Value.ToString) & "</td>" & vbCrLf
                    Else
                        strhtml = strhtml & "<td heights=""10"" align=""center""><b>" & Replacenull1(objRst("sworknumber").Value.ToString) & "</td>" & vbCrLf
                    End If
                    strhtml = strhtml & "<td nowrap height=""8"" align=""center"" title=""" & getTechLevelValue(objRst("btechlevel").Value.ToString, "tldesc") & " " & getHeadShipValue(objRst("bheadshiplevel").Value.ToString, "hldesc") & """>"
                    ' An unevaluated row starts a bold tag here and again at the work-time cell.
                    If objRst("wtcalculate").Value.ToString & "" = "" Then
                        strhtml = strhtml & "<b>"
                    End If
                    strhtml = strhtml & "<A href=javascript:openwin800('drpt_search.aspx?txtuguid=" & objRst("gguid").Value.ToString & "&txtdate1=" & sdate1 & "&txtdate2=" & sdate2 & "');>"
                    ' The current user's own name is shown in red.
                    If objRst("gguid").Value.ToString & "" = uguid & "" Then
                        strhtml = strhtml & "<font color=red>"
                    End If
                    strhtml = strhtml & Replacenull1(objRst("buname").Value.ToString) & "</a></td>" & vbCrLf
                    getUserProjDailyWorkTime(objRst("gguid").Value.ToString, "", sdate1, sdate2, "", "", "", "", "", "", "", "", swtcalculate2, "", "")
                    lOverLoad = GetNewOverLoad("", objRst("gguid").Value.ToString, sdate1, sdate2, 0, "", "", "", iSpanDate, "")
                    ' Planned time is the overload value multiplied by the span filled in by
                    ' GetNewOverLoad. For example, 8 × 22 gives 176.
                    iPlanWorkTime = lOverLoad * iSpanDate
                    ' This sums the work time of checked task entries on typed tasks where this
                    ' user is the tester, within the report range. The SQL division by 60 is
                    ' integer division on a bigint, so a sum of 150 yields 2.
                    strSql = "SELECT SUM(cast(daily_taskcontent.worktime as bigint))/60 AS CostTime FROM daily_taskcontent INNER JOIN "
                    strSql = strSql & " prm_task ON daily_taskcontent.tguid = prm_task.gguid  "
                    strSql = strSql & " WHERE (prm_task.tasktp <> '') AND (prm_task.testuguid = '" & objRst("gguid").Value.ToString & "') AND (daily_taskcontent.checkstate = 'Y') "
                    strSql = strSql & " AND (daily_taskcontent.inputdate >=" & SDateTimeEnc(sdate1) & ") AND (daily_taskcontent.inputdate <= " & SDateTimeEnc(sdate2) & ")"
                    lCostTime = getSQLCount2("", strSql)
                    ' The cell shows cost time over planned time and links to the progress bar for
                    ' the same user and range.
                    strhtml = strhtml & "<td align=""center""><b><a href=""../pprm/progressbar.aspx?issubmit=Y&uguid=" & objRst("gguid").Value.ToString & "&viewcolnum=8&chkDate=on&datStartDate=" & sdate1 & "&datFinishDate=" & sdate2 & "&chkAllPerson=on"" target=""_blank"">" & lCostTime & "&nbsp;/&nbsp;" & iPlanWorkTime & "</a></b></td>" & vbCrLf
                    iTotalPlanWorkTime = iTotalPlanWorkTime + iPlanWorkTime
                    lTotalCostTime = lTotalCostTime + lCostTime
                    ' This sums work time on the user's daily entries in the range that are not
                    ' yet checked. A positive sum wraps the actual time in asterisks and adds the
                    ' sum to the tooltip.
                    strSql = "select sum(dw.worktime) as totaltime from daily_workcontent dw inner join daily_taskcontent dt on dw.tcguid = dt.gguid where dt.inputdate>=" & SDateTimeEnc(sdate1) & " and dt.inputdate<=" & SDateTimeEnc(sdate2) & " and dt.checkstate<>'Y' and dt.uguid='" & objRst("gguid").Value.ToString & "'"
                    If OpenDbRst("", strSql, objRst1, True) <> 0 Then
                        Response.Write(getRes("pub_res", "gsDataBaseError"))
                        Response.End()
                    End If
                    sncheck = WorkTimeConvert(objRst1("totaltime").Value.ToString, 1, 2)
                    sncheckfmt = WorkTimeConvertFmt(objRst1("totaltime").Value.ToString, 1, 2)
                    strhtml = strhtml & "<td align=""center"" title='" & getRes("pdaily_res", "ptACTUALWORKTIME") & WorkTimeConvertFmt(swtcalculate2, 1, 2)
                    If objRst("wtcalculate").Value.ToString <> "" Then strhtml = strhtml & " " & getRes("pdaily_res", "ptEVALWORKTIME") & WorkTimeConvertFmt(objRst("wtcalculate").Value.ToString, 1, 2)
                    If sncheck > 0 Then
                        strhtml = strhtml & " " & getRes("pdaily_res", "ptMONTHRPT_UCTOL") & sncheckfmt
                    Else
                        strhtml = strhtml & ""
                    End If
                    strhtml = strhtml & "'><A href=javascript:openwin800('drpt_monthrpt.aspx?seluguid=" & objRst("gguid").Value.ToString & "&datStartDate=" & sdate1 & "&datFinishDate=" & sdate2 & "');>"
                    If objRst("wtcalculate").Value.ToString & "" = "" Then
                        strhtml = strhtml & "<b>"
                    End If
                    ' The actual time turns red when a stored evaluation time exists and differs,
                    ' as text, from the freshly calculated actual time.
                    If objRst("wtcalculate").Value.ToString <> "" And swtcalculate2 <> objRst("wtcalculate").Value.ToString Then
                        strhtml = strhtml & "<font color=red>"
                    End If
                    If sncheck > 0 Then
                        strhtml = strhtml & "* "
                    End If
                    strhtml = strhtml & WorkTimeConvert(swtcalculate2, 1, 2)
                    If sncheck > 0 Then
                        strhtml = strhtml & " *"
                    End If
                    strhtml = strhtml & "</a></td>" & vbCrLf
                    strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("amount").Value.ToString) & "" & vbCrLf
                    ' These hidden inputs carry the row's values under the suffix i. On submit,
                    ' only uguid i, txtTel i, txtTra i and checkbox i are read back.
                    strhtml = strhtml & "<input type=hidden name=uwork" & i & " id=uwork" & i & " value='" & objRst("sworknumber").Value.ToString & "'>" & vbCrLf
                    strhtml = strhtml & "<input type=hidden name=uname" & i & " id=uname" & i & " value='" & objRst("buname").Value.ToString & "'>" & vbCrLf
                    strhtml = strhtml & "<input type=hidden name=toltime" & i & " id=toltime" & i & " value='" & swtcalculate & "'>" & vbCrLf
                    strhtml = strhtml & "<input type=hidden name=uguid" & i & " id=uguid" & i & " value='" & objRst("gguid").Value.ToString & "'>" & vbCrLf
                    strhtml = strhtml & "<input type=hidden name=techlevel" & i & " id=techlevel" & i & " value='" & objRst("btechlevel").Value.ToString & "'>" & vbCrLf
                    strhtml = strhtml & "<input type=hidden name=tlallowance" & i & " id=tlallowance" & i & " value='" & stlallowance & "'>" & vbCrLf
                    strhtml = strhtml & "<input type=hidden name=hdlevel" & i & " id=hdlevel" & i & " value='" & objRst("bheadshiplevel").Value.ToString & "'>" & vbCrLf
                    strhtml = strhtml & "<input type=hidden name=txtQuo" & i & " id=txtQuo" & i & " value='" & objRst("quotiety").Value.ToString & "'>" & vbCrLf

                    strhtml = strhtml & "</td>" & vbCrLf
                    strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("quality").Value.ToString) & "</td>" & vbCrLf
                    strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("difficulty").Value.ToString) & "</td>" & vbCrLf
                    strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("activity").Value.ToString) & "</td>" & vbCrLf
                    strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("discipline").Value.ToString) & "</td>" & vbCrLf
                    strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("coordination").Value.ToString) & "</td>" & vbCrLf
                    strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("responsibility").Value.ToString) & "</td>" & vbCrLf
                    ' A non-manager gets blank creativity, guidance and direction cells, backed by
                    ' hidden zero inputs. Only managers are counted in ld, so those three columns
                    ' are averaged over managers alone.
                    If getHeadShipValue(objRst("bheadshiplevel").Value.ToString, "ismanager") <> "Y" Then
                        strhtml = strhtml & "<td align=""center""><input type=hidden id=txtCr" & i & " name=txtCr" & i & " value=""0"">&nbsp;</td>" & vbCrLf
                        strhtml = strhtml & "<td align=""center""><input type=hidden id=txtGu" & i & " name=txtGu" & i & " value=""0"">&nbsp;</td>" & vbCrLf
                        strhtml = strhtml & "<td align=""center""><input type=hidden id=txtDir" & i & " name=txtDir" & i & " value=""0"">&nbsp;</td>" & vbCrLf
                    Else
                        ld = ld + 1
                        strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("creativity").Value.ToString) & "</td>" & vbCrLf
                        strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("guidance").Value.ToString) & "</td>" & vbCrLf
                        strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("direction").Value.ToString) & "</td>" & vbCrLf
                    End If
                    strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("quotiety").Value.ToString) & "&nbsp;</td>" & vbCrLf
                    ' These editable fee inputs are prefilled with the stored fees. On submit they
                    ' are reread and deducted in factpay.
                    strhtml = strhtml & "<td align=""center""><input class=inputd  maxlength=""8"" id=txtTel" & i & " name=txtTel" & i & " style='WIDTH: 100%' value='" & objRst("telephonefee").Value.ToString & "'></td>" & vbCrLf
                    strhtml = strhtml & "<td align=""center""><input class=inputd  maxlength=""8"" id=txtTra" & i & " name=txtTra" & i & " style='WIDTH: 100%' value='" & objRst("trafficfee").Value.ToString & "'></td>" & vbCrLf
                    ' The checkbox is enabled only after GM confirmation. The hidden txtDisabled
                    ' field records "N" for enabled and "Y" for disabled.
                    If objRst("gm_checked").Value.ToString = "Y" Then
                        strhtml = strhtml & "<td align=""center""><INPUT value=""Y"" type=""checkbox"" " & " id=checkbox" & i & " name=checkbox" & i & " " & ifchecked & "></td></tr>" & vbCrLf
                        strhtml = strhtml & "<INPUT  type=""hidden"" " & " id=txtDisabled" & i & " name=txtDisabled" & i & " value=""N""></td></tr>" & vbCrLf
                    Else
                        strhtml = strhtml & "<td align=""center""><INPUT value=""N"" type=""checkbox"" " & " id=checkbox" & i & " name=checkbox" & i & " " & ifchecked & " disabled ></td></tr>" & vbCrLf
                        strhtml = strhtml & "<INPUT  type=""hidden"" " & " id=txtDisabled" & i & " name=txtDisabled" & i & " value=""Y""></td></tr>" & vbCrLf
                    End If
                    ' The totals and sums collect over every rendered row. FormatToDbl turns empty
                    ' scores into 0, so an unscored user pulls the averages down.
                    sum_wtcalculate = sum_wtcalculate + CDbl(WorkTimeConvert(swtcalculate2, 1, 2))
                    eval_amount = eval_amount + FormatToDbl(objRst("amount").Value.ToString)
                    eval_quality = eval_quality + FormatToDbl(objRst("quality").Value.ToString)
                    eval_difficulty = eval_difficulty + FormatToDbl(objRst("difficulty").Value.ToString)
                    eval_activity = eval_activity + FormatToDbl(objRst("activity").Value.ToString)
                    eval_discipline = eval_discipline + FormatToDbl(objRst("discipline").Value.ToString)
                    eval_coordination = eval_coordination + FormatToDbl(objRst("coordination").Value.ToString)
                    eval_responsibility = eval_responsibility + FormatToDbl(objRst("responsibility").Value.ToString)
                    eval_creativity = eval_creativity + FormatToDbl(objRst("creativity").Value.ToString)
                    eval_guidance = eval_guidance + FormatToDbl(objRst("guidance").Value.ToString)
                    eval_direction = eval_direction + FormatToDbl(objRst("direction").Value.ToString)
                    eval_quotiety = eval_quotiety + FormatToDbl(objRst("quotiety").Value.ToString)
                    sum_stel = sum_stel + FormatToDbl(objRst("telephonefee").Value.ToString)
                    sum_stra = sum_stra + FormatToDbl(objRst("trafficfee").Value.ToString)
                    objRst.MoveNext()
                End If
            End While
            sum_member = i

            ' Averages divide by the rendered row count, and the guard avoids division by zero
            ' when no row was rendered.
            If sum_member <> 0 Then
                eval_amount = eval_amount / sum_member
                eval_quality = eval_quality / sum_member
                eval_difficulty = eval_difficulty / sum_member
                eval_activity = eval_activity / sum_member
                eval_discipline = eval_discipline / sum_member
                eval_coordination = eval_coordination / sum_member
                eval_responsibility = eval_responsibility / sum_member
                eval_quotiety = eval_quotiety / sum_member
            End If
            If ld <> 0 Then
                eval_creativity = eval_creativity / ld
                eval_guidance = eval_guidance / ld
                eval_direction = eval_direction / ld
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds a single UPDATE for the user's row of the given month. It returns "" on success or
    ''' the database error text otherwise. The numeric arguments are concatenated unquoted, so each
    ''' must be numeric text; Replaceintnull supplies "0" for empty values. Quotes in uguid are
    ''' doubled.
    ''' </summary>
    Public Function updateCheck(ByVal uguid, ByVal syearmonth, ByVal scheck, ByVal sbasebonus, ByVal stechlevel, ByVal stlallowance, ByVal shdlevel, ByVal shlallowance, ByVal smonthfix, ByVal sworkbonus, ByVal sfinishmoney, ByVal sfactpay, ByVal stelephone, ByVal straffic)
        strSql = "update month_score set checked=" & SqlEncode(scheck) & _
        ",basebonus=" & sbasebonus & _
        ",techlevel=" & stechlevel & _
        ",tlallowance=" & stlallowance & _
        ",headshiplevel=" & shdlevel & _
        ",hlallowance=" & shlallowance & _
        ",monthfix=" & smonthfix & _
        ",workbonus=" & sworkbonus & _
        ",finishmoney=" & sfinishmoney & _
        ",factpay=" & sfactpay & _
        ",telephonefee=" & stelephone & _
        ",trafficfee=" & straffic & _
        "  where uguid='" & Replace(uguid & "", "'", "''") & "' and yearmonth=" & SqlEncodeUnicode(syearmonth) & ""
        updateCheck = ""
        If ExecuteSQL("", strSql) <> 0 Then
            updateCheck = getRes("pub_res", "gsDataBaseError")
        End If
    End Function
    ''' <summary>
    ''' Empty text gives 0. Any other text is converted implicitly to Double, which throws on text
    ''' that is not numeric.
    ''' </summary>
    Public Function FormatToDbl(ByVal sValue As String) As Double
        If UCase(sValue) = "" Then
            FormatToDbl = 0
        Else
            FormatToDbl = sValue
        End If
    End Function
    ''' <summary>
    ''' Formats a score for display. Empty gives a non-breaking space so the cell still renders. A
    ''' leading dot gets a zero prefix, so ".456" becomes "0.456" and is cut to "0.45". Other values
    ''' are cut to 4 characters, so "12.345" becomes "12.3".
    ''' </summary>
    Public Function Replacenull(ByVal value)
        If (value & "") = "" Then
            Replacenull = "&nbsp;"
        ElseIf Left(CStr(value), 1) = "." Then
            Replacenull = "0" & value
            Replacenull = Left(Replacenull, 4)
        Else
            Replacenull = Left(CStr(value), 4)
        End If
    End Function
    ''' <summary>
    ''' Empty values become a non-breaking space so the table cell keeps its shape. Other values
    ''' pass through unchanged.
    ''' </summary>
    Public Function Replacenull1(ByVal value)
        If (value & "") = "" Then
            Replacenull1 = "&nbsp;"
        Else
            Replacenull1 = value
        End If
    End Function
    ''' <summary>
    ''' Writes the month dropdown straight to the response and preselects the option equal to
    ''' CInt(sMonth), so "03" selects option 3. The option values are padded, which keeps them in
    ''' the form the posted sel_mon is read back in. It uses the page-level j as its loop counter.
    ''' </summary>
    Public Function SelMonth(ByVal sMonth)
        Response.Write("<select name=""sel_mon"" id=""sel_mon"" class=""inputd"" >")
        For j = 1 To 12
            If j = CInt(sMonth) Then
                Response.Write("<option value=""" & UpStringZero(j, 2) & """ selected>" & UpStringZero(j, 2) & getRes("pdaily_res", "pd_month") & "</option>")
            Else
                Response.Write("<option value=""" & UpStringZero(j, 2) & """>" & UpStringZero(j, 2) & getRes("pdaily_res", "pd_month") & "</option>")
            End If
        Next
        Response.Write("</select>")
    End Function
    ''' <summary>
    ''' Left-pads with zeros only when the value is shorter than lmax. Longer values are returned
    ''' unchanged.
    ''' </summary>
    Public Function UpStringZero(ByVal s, ByVal lmax)
        UpStringZero = s
        If Len(s) < lmax Then
            UpStringZero = New String("0"c, lmax - Len(s)) & s
        End If
    End Function
    ''' <summary>
    ''' Empty input returns the string "0". When value2 is given, it is the number of decimals, and
    ''' the tiny offset pushes exact halves upward before Round's default round-to-even: "2.5" with
    ''' 0 decimals gives Round(2.50001, 0) = 3 instead of 2.
    ''' </summary>
    Public Function Replaceintnull(ByVal value1, ByVal value2)
        If value1 & "" = "" Then
            Replaceintnull = "0"
        Else
            If (value2 & "") <> "" Then
                Replaceintnull = Round(value1 + 0.00001, value2)
            Else
                Replaceintnull = (value1)
            End If
        End If
    End Function

    ''' <summary>
    ''' Weighted score. For a non-manager, all seven inputs at 5 give (20 + 5 + 10 + 5 + 5 + 5 + 5)
    ''' / 10 = 5.5. For a manager, all ten inputs at 5 give (4×5 + 5 + 2×5 + 5 + 5 + 5 + 5 + 2×5 +
    ''' 2×5 + 5) / 15 = 80 / 15 ≈ 5.33.
    ''' </summary>
    Public Function getquotiety(ByVal samount, ByVal squality, ByVal sdiffi, ByVal sactiv, ByVal sdisci, ByVal scoor, ByVal srespon, ByVal screat, ByVal sguid, ByVal sdirec, ByVal shdlevel)
        If getHeadShipValue(shdlevel, "ismanager") <> "Y" Then
            getquotiety = ((4 * squality + sdiffi + 2 * srespon + sactiv + sdisci + scoor + samount) / 10)
        Else
            getquotiety = ((4 * squality + sdiffi + 2 * srespon + sactiv + sdisci + scoor + screat + 2 * sguid + 2 * sdirec + samount) / 15)
        End If
    End Function
    Public Function getUncheckedUser() As String
        Dim strhtml As String
        Dim ucheck, ucheck1
        getUncheckedUser = ""
        strhtml = ""
        ' Selects valid, active users that the month query from Page_Load does not return. It
        ' relies on sWhere, which Page_Load has already built for the month. It reuses the
        ' page-level objRst and i, replacing their values.
        strSql = "select gguid,ucd,uname,worknumber,seniormember from sys_user where gguid not in ( select b.gguid from sys_user as b left join month_score as a on a.uguid=b.gguid  where b.isvalid='Y' " & sWhere & ") and isvalid='Y' and status='Y'  order by worknumber"
        If OpenDbRst("", strSql, objRst, True) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        i = 0
        strhtml = "<table width='100%' border=0><tr>"
        While (Not objRst.Eof)
            ' The counter is checked before each cell is added, so every table row holds 11 names
            ' (i from 0 to 10) before a new row starts.
            If i > 10 Then
                i = 0
                strhtml = strhtml & "</tr><tr>"
            End If
            ' The tooltip names the user's senior member, looked up through GetUserNm.
            GetUserNm(objRst("seniormember").Value.ToString, ucheck1, ucheck)
            strhtml = strhtml & "<td title='" & getRes("sysconfig_res", "usrHeader") & getRes("pub_res", "gsColonTip") & ucheck & "'>&nbsp;&nbsp;"
            strhtml = strhtml & "<A href=javascript:openwin800('drpt_search.aspx?txtuguid=" & objRst("gguid").Value.ToString & "&txtdate1=" & sdate1 & "&txtdate2=" & sdate2 & "');>"
            strhtml = strhtml & objRst("uname").Value & "(" & objRst("worknumber").Value & ")&nbsp;</td>"
            objRst.MoveNext()
            i = i + 1
        End While
        strhtml = strhtml & "</tr></table>"
        getUncheckedUser = strhtml
    End Function
End Class
