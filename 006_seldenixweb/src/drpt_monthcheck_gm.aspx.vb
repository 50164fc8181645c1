Imports System.Data.SqlClient
Imports seldenix.common.db
Imports seldenix.common.utils

''' <summary>
''' Lists one month's month_score rows for the users below the logged-in user as an HTML table, and
''' on submit writes each row's supervisor confirmation checkbox back to month_score. Page_Load
''' takes the year and month from a posted search, a query-string search or the current date. On
''' submit it reads fields numbered 1..i from the previous render and calls updateCheck for each
''' row. It then queries the users in scope and builds strhtml row by row, adding up scores so their
''' averages are left in the protected fields. The row counter i gives the suffix of every rendered
''' field, and the submit loop reads those fields back by the same suffix, so the two must stay in
''' step.
''' </summary>
Public Class drpt_monthcheck_gm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Untyped Object fields set by Page_Load and read by the helpers; being Protected, a page
    ''' deriving from this class can also reach them.
    ''' </summary>
    Protected sdate1, sdate2, sTotalTime, uguid, ucode, uname
    Protected sMonth, sYear, sWhere, syearmonth
    Protected strWhere, str1, strSql, objRst, strhtml, strSqlN, objCount, scount
    Protected i, j, k, msMsg, ld, uwork
    Protected sbasebonus, stechlevel, stlallowance
    Protected shdlevel, shlallowance, smonthfix, sworkbonus, sfinishmoney, sfactpay
    Protected swtfact, swtover, swtweekend, swtspecail, swtaffairrest, swtrest
    Protected samount, squality, sdiffi, sactiv, scoor, srespon, screat, sguid
    Protected sdirec, squotiety
    Protected scheck, sdisci, swtcalculate, swtcalculate2, sTotalTime2, sncheck, sncheckfmt

    Protected objRst1, sum_member, sum_wtcalculate
    Protected eval_amount, eval_quality, eval_difficulty, eval_activity
    Protected eval_discipline, eval_coordination, eval_responsibility, eval_creativity
    Protected eval_guidance, eval_direction, eval_quotiety
    Protected ifchecked, ucheck, ucheck1 '考评者  
    Protected sMsg, strChecked

    '临时变量
    Protected bHasHeader

    ''' <summary>
    ''' iTotalPlanWorkTime and lTotalCostTime start as Nothing and grow by one row's figures per
    ''' rendered row; VB treats Nothing plus a number as that number.
    ''' </summary>
    Public lOverLoad, iSpanDate, iPlanWorkTime, iTotalPlanWorkTime, lTotalCostTime, lCostTime

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    'Web 窗体设计器要求此代码。
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The header is written first, then login and permission are checked, all before any data
        ' is read or written.
        WriteAspHeader()

        LoginCheck()

        NoPermEnd("", "sys_paddnew")

        Dim result, strtime

        sMsg = ""

        '设置默认登录者
        uguid = getLoginInfo("gguid")
        ' Fills ucode and uname for the logged-in user, from the login's gguid.
        GetUserNm(uguid, ucode, uname)

        'debug 用二级审核改造，20070410
        strSql = "SELECT COUNT(*) FROM sys_user WHERE seniormember<>''AND  gguid=" & SqlEncode(uguid)
        result = ""
        ' A non-zero count means the login's own sys_user row has a non-empty seniormember. In
        ' that case the scope covers only users two levels below the login; otherwise it also
        ' covers the login's direct reports.
        If (getSQLCount2(result, strSql) > 0) Then
            bHasHeader = True
        Else
            bHasHeader = False
        End If

        '输入输出参数,传问前的默认值(获取前一天)
        If Trim(Request.Form("sear")) = "search" Then
            sYear = Request.Form("txtYear")
            sMonth = Request.Form("sel_mon")
            strtime = sYear & "/" & sMonth & "/1"
            getReportDuration(strtime, sdate1, sdate2)
            ' Pads the month to two digits: month "3" becomes Right("003", 2) = "03", so
            ' syearmonth is the year followed by "03".
            syearmonth = sYear & Right("00" & sMonth, 2)
            sWhere = " AND a.yearmonth=" & SqlEncodeUnicode(syearmonth) & ""

        ElseIf Trim(Request.QueryString("sear")) = "search" Then
            sYear = Request.QueryString("year")
            sMonth = Request.QueryString("month")
            strtime = sYear & "/" & sMonth & "/1"
            getReportDuration(strtime, sdate1, sdate2)
            syearmonth = sYear & Right("00" & sMonth, 2)
            sWhere = " AND a.yearmonth=" & SqlEncodeUnicode(syearmonth) & ""

        ElseIf Trim(Request.Form("submi")) = "submit" Then
            sYear = Request.Form("txtYear")
            sMonth = Request.Form("sel_mon")
            strtime = sYear & "/" & sMonth & "/1"
            getReportDuration(strtime, sdate1, sdate2)
            syearmonth = sYear & Right("00" & sMonth, 2)

            ' The row count comes from the query string, not the form, and each pass reads the
            ' form fields that carry suffix k from the render.
            i = CInt(Request.QueryString("i"))
            For k = 1 To i
                ' uguid is overwritten on every pass, so after the loop it holds the last
                ' submitted user; the work-time total below and the red highlight in the table use
                ' that value.
                uguid = Request.Form.Item("uguid" & k & "")
                stechlevel = Replaceintnull(Request.Form.Item("techlevel" & k & ""), 0) '技术等级
                shdlevel = Replaceintnull(Request.Form.Item("hdlevel" & k & ""), 0) '头衔等级

                ' Base bonus is the headship level's base bonus plus the technical level's base
                ' bonus. Replaceintnull with 0 rounds each part to a whole number, and an empty
                ' lookup becomes "0".
                sbasebonus = Replaceintnull(getHeadShipValue(shdlevel, "hlbasebonus"), 0) '职务基本奖
                sbasebonus = sbasebonus + Replaceintnull(getTechLevelValue(stechlevel, "tlbasebonus"), 0) '每月技术津贴
                stlallowance = Replaceintnull(getTechLevelValue(stechlevel, "tlallowance"), 0)

                smonthfix = Replaceintnull(getTechLevelValue(stechlevel, "tlmonthfix"), 0) '每月固定系数金额
                shlallowance = Replaceintnull(getHeadShipValue(shdlevel, "hlallowance"), 0) '每月头衔津贴

                ' With "" as the second argument Replaceintnull returns the posted coefficient
                ' unrounded, and "0" when it is empty.
                squotiety = Replaceintnull(Request.Form.Item("txtQuo" & k & ""), "")

                ' The coefficient scales both amounts; for example a base bonus of 300 with
                ' coefficient 1.2 gives a work bonus of 360.
                sworkbonus = Replaceintnull(sbasebonus * squotiety, 0) '每月工作奖
                sfinishmoney = Replaceintnull(smonthfix * squotiety, 0) '每月完成金额

                scheck = "N"
                ' Browsers do not post an unchecked checkbox, so any value other than "Y",
                ' including a missing one, gives "N".
                If Request.Form.Item("gmcheckbox" & k & "") = "Y" Then
                    scheck = "Y"
                Else
                    scheck = "N"
                End If

                getUserProjDailyWorkTime(uguid, "", sdate1, sdate2, swtfact, "", swtover, "", swtweekend, "", swtspecail, "", swtcalculate, swtaffairrest, swtrest)

                ' Rows rendered with a disabled checkbox carry txtDisabled = "Y". A disabled
                ' checkbox is never posted, so updating those rows would reset gm_checked to "N";
                ' skipping them keeps the stored confirmation.
                If Request.Form.Item("txtDisabled" & k) <> "Y" Then
                    result = updateCheck(uguid, syearmonth, scheck, getLoginInfo("gguid"), Date.Now())
                    ' Only the last failing row's message is kept. The success text is shown only
                    ' when no row failed.
                    If result & "" <> "" Then msMsg = result
                End If

            Next

            If msMsg = "" Then
                sMsg = getRes("pdaily_res", "msMSG_submit_succeed")
            End If

        Else
            ' Default when there is no search or submit: the current year and month, padded to
            ' four and two digits.
            sYear = UpStringZero(Year(Date.Now.Date), 4)
            sMonth = UpStringZero(Month(Date.Now.Date), 2)
            result = ""
            getReportDuration(result, sdate1, sdate2)
            result = sYear & " /" & sMonth & "/1"
            ' The second call sets sdate1 and sdate2 from the first day of the current month;
            ' these bound every work-time query below.
            getReportDuration(result, sdate1, sdate2)
            syearmonth = sYear & Right("00" & sMonth, 2)
            sWhere = " AND a.yearmonth=" & SqlEncodeUnicode(syearmonth) & ""
        End If

        '计算工作日
        If sMsg = "" Then
            getUserProjDailyWorkTime(uguid, "", sdate1, sdate2, "", "", "", "", "", "", "", "", swtcalculate, "", "")
            sTotalTime = WorkTimeConvertFmt(swtcalculate, 1, 2)
        End If

        '制订查询语句
        If bHasHeader Then
            ' Scope with a senior above the login: users whose senior reports to the login. The
            ' else branch also adds users who report to the login directly.
            strWhere = " (  c.seniormember IN(  SELECT b.gguid  FROM sys_user AS b WHERE  b.seniormember=" & SqlEncode(getLoginInfo("gguid")) & " ) ) AND "
        Else
            strWhere = " (  c.seniormember IN(  SELECT b.gguid  FROM sys_user AS b WHERE  b.seniormember=" & SqlEncode(getLoginInfo("gguid")) & " ) or c.seniormember=" & SqlEncode(getLoginInfo("gguid")) & " ) AND "
        End If

        If sMsg = "" Then
            ' The yearmonth test in WHERE drops any user without a month_score row for that month,
            ' despite the LEFT JOIN. Rows are ordered by work number, then user code.
            strSql = "SELECT c.gguid,c.ucd,c.uname AS buname,c.seniormember,c.headshiplevel AS bheadshiplevel," & _
                    "c.teclevel AS btechlevel, c.worknumber AS sworknumber,c.status," & _
                    "a.* " & _
                    "FROM sys_user AS c LEFT JOIN month_score AS a ON a.uguid=c.gguid  WHERE " & _
                    strWhere & " c.isvalid='Y' AND a.yearmonth=" & SqlEncodeUnicode(syearmonth) & "  ORDER BY c.worknumber,c.ucd"

            If OpenDbRst("", strSql, objRst, True) <> 0 Then
                Response.Write(getRes("pub_res", "gsDataBaseError"))
                Response.End()
            End If

            i = 0
            ld = 0
            While Not objRst.Eof
                ' A skipped row does not raise i, so the field suffixes stay 1..i with no gaps for
                ' the submit loop.
                If objRst("status").Value.ToString() = "N" And objRst("yearmonth").Value.ToString() = "" Then
                    objRst.MoveNext()
                Else

                    i = i + 1
                    ' Odd rows get class td1, so shading alternates.
                    If i Mod 2 <> 0 Then
                        strhtml = strhtml & "<tr class=""td1"">" & vbCrLf
                    Else
                        strhtml = strhtml & "<tr>" & vbCrLf
                    End If

                    ifchecked = ""
                    If objRst("checked").Value.ToString() = "Y" Then
                        ifchecked = "checked"
                    End If

                    '2、姓名单元格
                    If Trim(objRst("wtcalculate").Value.ToString()) <> "" Then
                        GetUserNm(objRst("gm_checkuguid").Value.ToString(), ucheck1, ucheck)
                        strhtml = strhtml & "<td heights=""10"" align=""center"" title='" & getRes("pdaily_res", "score_confirmer") & ucheck & "&nbsp;&nbsp;" & getRes("pdaily_res", "score_confirm_time") & objRst("gm_checktime").Value.ToString() & "'>" & Replacenull1(objRst("sworknumber").Value.ToString()) & "</td>" & vbCrLf
                    Else
                        strhtml = strhtml & "<td heights=""10"" align=""center""><b>" & Replacenull1(objRst("sworknumber").Value.ToString()) & "</td>" & vbCrLf
                    End If

                    ' The name cell's tooltip joins the technical level and headship descriptions
                    ' for this user.
                    strhtml = strhtml & "<td nowrap height=""8"" align=""center"" title=""" & getTechLevelValue(objRst("btechlevel").Value.ToString(), "tldesc") & " " & getHeadShipValue(objRst("bheadshiplevel").Value.ToString(), "hldesc") & """>"


                    ' Bold marks users whose month_score row has no stored evaluated work time.
                    If objRst("wtcalculate").Value.ToString() = "" Then
                        strhtml = strhtml & "<b>"
                    End If

                    strhtml = strhtml & "<A href=javascript:openwin800('drpt_search.aspx?txtuguid=" & objRst("gguid").Value.ToString() & "&txtdate1=" & sdate1 & "&txtdate2=" & sdate2 & "');>"
                    ' The row whose user matches uguid (the login, or after a submit the last
                    ' submitted user) is shown in red.
                    If objRst("gguid").Value.ToString() & "" = uguid & "" Then
                        strhtml = strhtml & "<font color=red>"
                    End If
                    strhtml = strhtml & Replacenull1(objRst("buname").Value.ToString()) & "</a></td>" & vbCrLf

                    getUserProjDailyWorkTime(objRst("gguid").Value.ToString(), "", sdate1, sdate2, "", "", "", "", "", "", "", "", swtcalculate2, "", "")

                    ' Planned hours are the overload figure times the span in days; for example 8
                    ' over a 22-day span gives 176.
                    lOverLoad = GetNewOverLoad("", objRst("gguid").Value.ToString(), sdate1, sdate2, 0, "", "", "", iSpanDate, "")
                    iPlanWorkTime = lOverLoad * iSpanDate

                    '计算发生工时

                    strSql = "SELECT SUM(CAST(daily_taskcontent.worktime AS bigint))/60 AS CostTime FROM daily_taskcontent INNER JOIN "
                    strSql &= " prm_task ON daily_taskcontent.tguid = prm_task.gguid  "
                    strSql = strSql & " WHERE (prm_task.tasktp <> '') AND (prm_task.testuguid = " & SqlEncode(objRst("gguid").Value.ToString()) & ") AND (daily_taskcontent.checkstate = 'Y') "
                    strSql = strSql & " AND (daily_taskcontent.inputdate >=" & SDateTimeEnc(sdate1) & ") AND (daily_taskcontent.inputdate <= " & SDateTimeEnc(sdate2) & ")"
                    lCostTime = getSQLCount2("", strSql)
                    strhtml = strhtml & "<td align=""center""><b><a href=""../pprm/progressbar.aspx?issubmit=Y&uguid=" & objRst("gguid").Value.ToString() & "&viewcolnum=8&chkDate=on&datStartDate=" & sdate1 & "&datFinishDate=" & sdate2 & "&chkAllPerson=on"" target=""_blank"">" & lCostTime & "&nbsp;/&nbsp;" & iPlanWorkTime & "</a></b></td>" & vbCrLf
                    iTotalPlanWorkTime = iTotalPlanWorkTime + iPlanWorkTime
                    lTotalCostTime = lTotalCostTime + lCostTime

                    ' Adds up daily work whose task content is not yet checked, for this user and
                    ' range. A positive result adds an unchecked-time note to the tooltip and
                    ' stars around the work days.
                    strSql = "SELECT SUM(dw.worktime) AS totaltime FROM daily_workcontent dw INNER JOIN daily_taskcontent dt ON dw.tcguid = dt.gguid WHERE dt.inputdate>=" & SDateTimeEnc(sdate1) & " AND dt.inputdate<=" & SDateTimeEnc(sdate2) & " AND dt.checkstate<>'Y' AND dt.uguid=" & SqlEncode(objRst("gguid").Value.ToString())
                    If OpenDbRst("", strSql, objRst1, True) <> 0 Then
                        Response.Write(getRes("pub_res", "gsDataBaseError"))
                        Response.End()
                    End If
                    sncheck = WorkTimeConvert(objRst1("totaltime").Value.ToString(), 1, 2)
                    sncheckfmt = WorkTimeConvertFmt(objRst1("totaltime").Value.ToString(), 1, 2)

                    '工作日
                    strhtml = strhtml & "<td align=""center"" title='" & getRes("pdaily_res", "ptACTUALWORKTIME") & WorkTimeConvertFmt(swtcalculate2, 1, 2)

                    If objRst("wtcalculate").Value.ToString() <> "" Then
                        strhtml = strhtml & " " & getRes("pdaily_res", "ptEVALWORKTIME") & WorkTimeConvertFmt(objRst("wtcalculate").Value.ToString(), 1, 2)
                    End If

                    If sncheck > 0 Then
                        strhtml = strhtml & " " & getRes("pdaily_res", "ptMONTHRPT_UCTOL") & sncheckfmt
                    Else
                        strhtml = strhtml & ""
                    End If

                    strhtml = strhtml & "'><A href=javascript:openwin800('drpt_monthrpt.aspx?seluguid=" & objRst("gguid").Value.ToString() & "&datStartDate=" & sdate1 & "&datFinishDate=" & sdate2 & "');>"
                    If objRst("wtcalculate").Value.ToString() = "" Then
                        strhtml = strhtml & "<b>"
                    End If

                    ' Red means a stored evaluated time differs from the work time computed now,
                    ' so the figures changed after scoring.
                    If Not objRst("wtcalculate").Value.ToString() = "" And Not (swtcalculate2 = objRst("wtcalculate").Value.ToString()) Then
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

                    strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("amount").Value.ToString()) & vbCrLf
                    ' Hidden fields carry this row's values back on submit under suffix i. The
                    ' submit loop reads uguid, techlevel, hdlevel and txtQuo. tlallowance holds
                    ' whatever stlallowance was left from the submit loop, not a value for this
                    ' row.
                    strhtml = strhtml & "<input type=hidden name=uwork" & i & " id=uwork" & i & " value='" & objRst("sworknumber").Value.ToString() & "'>" & vbCrLf
                    strhtml = strhtml & "<input type=hidden name=uname" & i & " id=uname" & i & " value='" & objRst("buname").Value.ToString() & "'>" & vbCrLf
                    strhtml = strhtml & "<input type=hidden name=toltime" & i & " id=toltime" & i & " value='" & swtcalculate & "'>" & vbCrLf
                    strhtml = strhtml & "<input type=hidden name=uguid" & i & " id=uguid" & i & " value='" & objRst("gguid").Value.ToString() & "'>" & vbCrLf
                    strhtml = strhtml & "<input type=hidden name=techlevel" & i & " id=techlevel" & i & " value='" & objRst("btechlevel").Value.ToString() & "'>" & vbCrLf
                    strhtml = strhtml & "<input type=hidden name=tlallowance" & i & " id=tlallowance" & i & " value='" & stlallowance & "'>" & vbCrLf
                    strhtml = strhtml & "<input type=hidden name=hdlevel" & i & " id=hdlevel" & i & " value='" & objRst("bheadshiplevel").Value.ToString() & "'>" & vbCrLf
                    strhtml = strhtml & "<input type=hidden name=txtQuo" & i & " id=txtQuo" & i & " value='" & objRst("quotiety").Value.ToString() & "'>" & vbCrLf
                    strhtml = strhtml & "</td>" & vbCrLf

                    '质量
                    strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("quality").Value.ToString()) & "</td>" & vbCrLf

                    '难度
                    strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("difficulty").Value.ToString()) & "</td>" & vbCrLf

                    '活跃程度
                    strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("activity").Value.ToString()) & "</td>" & vbCrLf

                    '自律性
                    strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("discipline").Value.ToString()) & "</td>" & vbCrLf

                    '协作性
                    strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("coordination").Value.ToString()) & "</td>" & vbCrLf

                    '负责任
                    strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("responsibility").Value.ToString()) & "</td>" & vbCrLf

                    ' Non-managers get blank cells with hidden zero fields for the three
                    ' manager-only scores. Managers show those scores and are counted in ld, the
                    ' divisor for their averages.
                    If getHeadShipValue(objRst("bheadshiplevel").Value.ToString(), "ismanager") <> "Y" Then
                        strhtml = strhtml & "<td align=""center""><input type=hidden id=txtCr" & i & " name=txtCr" & i & " value=""0"">&nbsp;</td>" & vbCrLf
                        strhtml = strhtml & "<td align=""center""><input type=hidden id=txtGu" & i & " name=txtGu" & i & " value=""0"">&nbsp;</td>" & vbCrLf
                        strhtml = strhtml & "<td align=""center""><input type=hidden id=txtDir" & i & " name=txtDir" & i & " value=""0"">&nbsp;</td>" & vbCrLf
                    Else
                        ld = ld + 1
                        '创造性
                        strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("creativity").Value.ToString()) & "</td>" & vbCrLf

                        '指导
                        strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("guidance").Value.ToString()) & "</td>" & vbCrLf

                        '方向
                        strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("direction").Value.ToString()) & "</td>" & vbCrLf
                    End If

                    strhtml = strhtml & "<td align=""center"">" & Replacenull(objRst("quotiety").Value.ToString()) & "&nbsp;</td>" & vbCrLf

                    ' The checkbox starts from gm_checked. When the row's own checked flag is "Y",
                    ' the box is disabled and txtDisabled "Y" tells the submit loop to skip the
                    ' row.
                    If objRst("gm_checked").Value.ToString() = "Y" Then
                        strChecked = " checked "
                    Else
                        strChecked = " "
                    End If

                    If objRst("checked").Value.ToString() = "Y" Then
                        strhtml = strhtml & "<td align=""center""><INPUT value=""Y"" type=""checkbox"" " & _
                                            " id=gmcheckbox" & i & " name=gmcheckbox" & i & strChecked & " disabled></td></tr>" & vbCrLf
                        strhtml = strhtml & "<INPUT  type=""hidden""  id=txtDisabled" & i & " name=txtDisabled" & i & " value=""Y""></td></tr>" & vbCrLf
                    Else
                        strhtml = strhtml & "<td align=""center""><INPUT value=""Y"" type=""checkbox"" " & _
                                            " id=gmcheckbox" & i & " name=gmcheckbox" & i & strChecked & " ></td></tr>" & vbCrLf
                        strhtml = strhtml & "<INPUT  type=""hidden""  id=txtDisabled" & i & " name=txtDisabled" & i & " value=""N""></td></tr>" & vbCrLf
                    End If


                    ' CDbl throws if WorkTimeConvert returns text that is not numeric.
                    sum_wtcalculate = sum_wtcalculate + CDbl(WorkTimeConvert(swtcalculate2, 1, 2))

                    '累加
                    eval_amount = eval_amount + FormatToDbl(objRst("amount").Value.ToString())
                    eval_quality = eval_quality + FormatToDbl(objRst("quality").Value.ToString())
                    eval_difficulty = eval_difficulty + FormatToDbl(objRst("difficulty").Value.ToString())
                    eval_activity = eval_activity + FormatToDbl(objRst("activity").Value.ToString())
                    eval_discipline = eval_discipline + FormatToDbl(objRst("discipline").Value.ToString())
                    eval_coordination = eval_coordination + FormatToDbl(objRst("coordination").Value.ToString())
                    eval_responsibility = eval_responsibility + FormatToDbl(objRst("responsibility").Value.ToString())

                    eval_creativity = eval_creativity + FormatToDbl(objRst("creativity").Value.ToString())
                    eval_guidance = eval_guidance + FormatToDbl(objRst("guidance").Value.ToString())
                    eval_direction = eval_direction + FormatToDbl(objRst("direction").Value.ToString())
                    eval_quotiety = eval_quotiety + FormatToDbl(objRst("quotiety").Value.ToString())

                    objRst.MoveNext()
                End If

            End While
            ' Number of rendered rows; this is also the largest field suffix in the page.
            sum_member = i

            '求平均值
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

            ' Creativity, guidance and direction are averaged over manager rows only, counted by
            ' ld.
            If ld <> 0 Then
                eval_creativity = eval_creativity / ld
                eval_guidance = eval_guidance / ld
                eval_direction = eval_direction / ld
            End If
        End If

    End Sub

    '=================================更新确认标记==================================
    Function updateCheck(ByVal uguid, ByVal syearmonth, ByVal scheck, ByVal gm_checkuguid, ByVal gm_checktime)
        Dim sScope

        ' Rebuilds the listing's scope from the confirming user. The UPDATE therefore changes only
        ' a row for a user the listing would show, and for any other uguid it matches nothing.
        If bHasHeader Then
            sScope = " c.seniormember IN (SELECT b.gguid FROM sys_user AS b WHERE b.seniormember=" & SqlEncode(gm_checkuguid) & ") "
        Else
            sScope = " (c.seniormember IN (SELECT b.gguid FROM sys_user AS b WHERE b.seniormember=" & SqlEncode(gm_checkuguid) & ") OR c.seniormember=" & SqlEncode(gm_checkuguid) & ") "
        End If

        strSql = "UPDATE month_score SET gm_checked=" & _
                 SqlEncode(scheck) & ",gm_checkuguid=" & SqlEncode(gm_checkuguid) & ",gm_checktime=" & SDateTimeEnc(gm_checktime) & "  WHERE uguid=" & _
                 SqlEncode(uguid) & " AND yearmonth=" & SqlEncodeUnicode(syearmonth) & "" & _
                 " AND uguid IN (SELECT c.gguid FROM sys_user AS c WHERE " & sScope & ")"

        ' Returns "" on success and the database error text when ExecuteSQL reports failure.
        updateCheck = ""
        If ExecuteSQL("", strSql) <> 0 Then
            updateCheck = getRes("pub_res", "gsDataBaseError")
        End If
    End Function

    Function FormatToDbl(ByVal sValue As String) As Double
        ' Empty text becomes 0; any other text goes to CDbl, which throws if it is not numeric.
        ' UCase does not change whether the text is empty.
        If UCase(sValue) = "" Then
            FormatToDbl = 0
        Else
            FormatToDbl = CDbl(sValue)
        End If

    End Function

    '2英文小写替换
    Function Replacenull(ByVal value)
        ' Empty becomes &nbsp; so the table cell still renders. A leading dot gets a 0 in front,
        ' and the result is cut to four characters, not rounded: ".756" becomes "0.75" and
        ' "12.345" becomes "12.3".
        If value & "" = "" Then
            Replacenull = "&nbsp;"
        Else
            If Left(value, 1) = "." Then
                Replacenull = "0" & value
                Replacenull = Left(Replacenull, 4)
            Else
                Replacenull = Left(value, 4)
            End If
        End If
    End Function

    ''' <summary>
    ''' Empty or Nothing becomes &amp;nbsp;; any other value passes through unchanged.
    ''' </summary>
    Function Replacenull1(ByVal value)
        If value & "" = "" Then
            Replacenull1 = "&nbsp;"
        Else
            Replacenull1 = value
        End If
    End Function

    '3、选择月份
    Function SelMonth(ByVal sMonth)
        ' Writes the month list straight to the response with values "01" to "12". CInt lets "03"
        ' select the option whose number is 3.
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

    '2前补0到固定长度
    Function UpStringZero(ByVal s, ByVal lmax)
        UpStringZero = s
        ' Pads on the left with zeros up to lmax: 7 with 2 becomes "07". Longer values come back
        ' unchanged, not cut.
        If Len(s) < lmax Then
            UpStringZero = New String("0", lmax - Len(s)) & s
        End If
    End Function

    '1如果字符串空则替换成现定的数值，否则不替换
    Function Replaceintnull(ByVal value1, ByVal value2)
        ' Empty input gives "0" whatever value2 is. Otherwise a non-empty value2 is the number of
        ' decimals to round to. Adding 0.00001 first pushes exact halves up past Math.Round's
        ' default round-to-even, so 2.5 becomes 3, not 2.
        If value1 & "" = "" Then
            Replaceintnull = "0"
        Else
            If value2 & "" <> "" Then
                Replaceintnull = Math.Round(value1 + 0.00001, value2)
            Else
                Replaceintnull = value1
            End If
        End If
    End Function


    Function getquotiety(ByVal samount, ByVal squality, ByVal sdiffi, ByVal sactiv, ByVal sdisci, ByVal scoor, ByVal srespon, ByVal screat, ByVal sguid, ByVal sdirec, ByVal shdlevel)
        ' A weighted score: quality counts four times, responsibility twice, and difficulty,
        ' activity, discipline, coordination and amount once each, divided by 10. Managers also
        ' get creativity once, guidance and direction twice each, all divided by 15. With every
        ' score 5, that gives 5.5 for a non-manager and about 5.33 for a manager.
        If getHeadShipValue(shdlevel, "ismanager") <> "Y" Then
            getquotiety = (4 * squality + sdiffi + 2 * srespon + sactiv + sdisci + scoor + samount) / 10

        Else
            getquotiety = (4 * squality + sdiffi + 2 * srespon + sactiv + sdisci + scoor + screat + 2 * sguid + 2 * sdirec + samount) / 15
        End If
    End Function
End Class
