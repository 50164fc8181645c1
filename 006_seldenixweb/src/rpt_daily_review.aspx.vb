Imports seldenix.common

''' <summary>
''' Web page that lists, per user and per day in a date range, the summed hours of several work-time
''' categories and colours each day by whether its total meets the configured daily hours. Page_Load
''' sets up the ordering, range, user list and paging state. GetList then writes one table row per
''' user-day straight to the response.
''' </summary>
Public Class rpt_daily_review
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Loop counters shared across methods: GetList uses i as the count of rows actually written
    ''' and j as the day index.
    ''' </summary>
    Protected i, j
    ''' <summary>
    ''' Request-derived settings: sDate1 and sDate2 bound the report range, uguid selects whose rows
    ''' are listed, and sCDate holds the formatted date of the row being written.
    ''' </summary>
    Protected iUser, sGuidListString, sCDate, sCaltype, sDate1, sDate2, nowDate, uguid, ucode, uname, strClassNm
    ''' <summary>
    ''' The seven oWt fields are filled ByRef by getUserDailyWorkTime for the current user. Each is
    ''' an array of [date, hours] pairs, one per day of the range.
    ''' </summary>
    Protected oWtNormalPure, oWtOverPure, oWtWeekEndPure, oWtSpecialPure, oWtAffairRest, oWtRest, oWtUncheck, disuname
    Protected strPguid, chkRed
    ''' <summary>
    ''' arrUserList holds the 4-element rows from getUserList2: gguid, ucd, uname, isvalid. arrUser
    ''' is the row being rendered.
    ''' </summary>
    Protected arrUserList, arrUser
    ''' <summary>
    ''' Paging counters. mlngTotalCount is users times days. iTrCount is the running index of the
    ''' user-day cell while GetList walks the grid.
    ''' </summary>
    Protected iTrCount, mlngUguidCount, mlngDateCount, dtTmpDate, mlngTotalCount
    ''' <summary>
    ''' mlngTotalPgs and mlngTotalRds are set in Page_Load, and GetList rewrites them when only red
    ''' rows are shown. sStyle, sTitle and sTime carry the colour, tooltip and hours text for one
    ''' row.
    ''' </summary>
    Protected arrCalList, sStyle, sTitle, sAllProjects, sTime, mlngTotalPgs, mlngTotalRds, iCurPage, sOrderBy, strOrder

    Protected objDaily As New seldenix.business.daily
        

#Region " Web   "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Prepares everything GetList relies on. The login and permission checks run first, then the
    ''' sort order, date range and user list are read, and finally the page count and a clamped
    ''' current page are derived.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        utils.WriteAspHeader()
        utils.LoginCheck()
        ' Allows a long run, because GetList issues eight queries per listed user.
        Server.ScriptTimeout = 300

        Call utils.PermEnd("", "g_nodrbrow")

        ' A positive "odr" sorts ascending and its negative sorts descending. Any value outside
        ' ±1..±5 falls through to the uguid order set just below.
        If Request.QueryString("odr") <> "" Then
            sOrderBy = CLng(Request.QueryString("odr"))
        Else
            sOrderBy = 2
        End If

        strOrder = ""
        Select Case sOrderBy
            Case 1
                strOrder = " order by daily_taskcontent.uguid"
            Case -1
                strOrder = " order by daily_taskcontent.uguid desc"

            Case 2
                strOrder = " order by daily_taskcontent.inputdate"
            Case -2
                strOrder = " order by daily_taskcontent.inputdate desc"

            Case 3
                strOrder = " order by daily_taskcontent.pguid"
            Case -3
                strOrder = " order by daily_taskcontent.pguid desc"

            Case 4
                strOrder = " order by daily_taskcontent.caltype"
            Case -4
                strOrder = " order by daily_taskcontent.caltype desc"

            Case 5
                strOrder = " order by daily_taskcontent.tguid"
            Case -5
                strOrder = " order by daily_taskcontent.tguid desc"
        End Select
        If strOrder = "" Then strOrder = " order by daily_taskcontent.uguid"

        chkRed = Request.QueryString("chkRed")

        sDate1 = Request.QueryString("txtdate1")
        sDate2 = Request.QueryString("txtdate2")
        nowDate = System.DateTime.Now.Date
        ' If either bound is blank, both come from utils.getReportDuration relative to today.
        If Trim(sDate1 & "") = "" Or Trim(sDate2 & "") = "" Then
            Call utils.getReportDuration(nowDate, sDate1, sDate2)
        End If

        strPguid = Request.QueryString("selpguid")

        ' An empty txtuguid means the report covers only the logged-in user.
        uguid = Request.QueryString("txtuguid") & ""
        If uguid = "" Then
            uguid = utils.getLoginInfo("gguid")
        End If

        ' The third argument keeps only users whose isvalid is "Y", so an inactive user produces
        ' an empty list and zero rows.
        arrUserList = getUserList2(uguid, "", True)

        If IsArray(arrUserList) Then
            mlngUguidCount = UBound(arrUserList) + 1
        Else
            mlngUguidCount = 0
        End If

        ' The +1 makes the range inclusive, before the absolute value is taken. For example,
        ' txtdate1 = the 1st and txtdate2 = the 7th give a diff of 6 and 7 days. A reversed range
        ' of 6 days gives |−6+1| = 5, but GetList renders nothing when the diff is negative.
        mlngDateCount = Math.Abs(DateDiff("d", CDate(sDate1), CDate(sDate2)) + 1)
        ' Every user contributes one row per day, so the grid has users × days cells. For example,
        ' 2 users over 7 days gives 14.
        mlngTotalCount = mlngUguidCount * mlngDateCount
        mlngTotalPgs = mlngTotalCount

        ' This is a ceiling division. With 14 cells and PageRecCount 10, Int((14+9)/10) = 2 pages.
        If mlngTotalPgs <> 0 Then
            mlngTotalRds = mlngTotalPgs
            mlngTotalPgs = Int((mlngTotalPgs + utils.PageRecCount - 1) / utils.PageRecCount)
        Else
            mlngTotalRds = mlngTotalPgs
        End If

        ' A non-numeric "cpg" becomes page 1. A numeric value is clamped to 1..mlngTotalPgs, and
        ' that clamp yields 0 when there are no pages.
        iCurPage = Request.QueryString("cpg")
        If IsNumeric(iCurPage) Then
            iCurPage = CLng(iCurPage)
            If iCurPage < 1 Then
                iCurPage = 1
            ElseIf iCurPage > mlngTotalPgs Then
                iCurPage = mlngTotalPgs
            End If
        Else
            iCurPage = 1
        End If

        ' Comma-separated list of the login user's projects, kept for the page markup.
        sAllProjects = utils.getAllUProjList(utils.getLoginInfo("gguid"), "", True)

    End Sub

    ''' <summary>
    ''' Streams table rows with Response.Write and clears its own return value after each row, so
    ''' callers rely on the written output rather than the result. When chkRed is set, every
    ''' user-day of the range is scanned and only red-styled rows are written. Otherwise only the
    ''' current page's slice of the users × days grid is written.
    ''' </summary>
    Function GetList()

        ' Nothing is written for a reversed range. Red-only mode is refused for ranges longer than
        ' 60 days because it has to scan every user.
        If DateDiff("d", CDate(sDate1), CDate(sDate2)) >= 0 And ((chkRed & "" = "") Or ((chkRed & "" <> "") And (mlngDateCount <= 60))) Then
            If mlngTotalPgs <> 0 Then
                If chkRed & "" <> "" Then
                    iTrCount = 0
                Else
                    ' Starts at the first cell of the user whose block contains the page's first
                    ' row. With PageRecCount 10, 7 days and page 2: (10 \ 7) × 7 = 7, so user
                    ' index 1 is the first loaded. Cells 8 to 10 are then counted but skipped.
                    iTrCount = ((iCurPage - 1) * utils.PageRecCount \ mlngDateCount) * mlngDateCount
                End If
                i = 0
                For iUser = (iTrCount \ mlngDateCount) To UBound(arrUserList)
                    arrUser = arrUserList(iUser)
                    ' Stops before loading another user once the page is full. The test uses the
                    ' overall cell index, not the count of written rows.
                    If (chkRed & "" = "") And CLng(iTrCount - ((iCurPage - 1) * utils.PageRecCount)) > CLng(utils.PageRecCount) Then
                        Exit For
                    End If

                    ' Refills the seven oWt arrays for this user across the whole range. The
                    ' current project filter is applied.
                    Call getUserDailyWorkTime(arrUser(0), strPguid, sDate1, sDate2, mlngDateCount, oWtNormalPure, oWtOverPure, oWtWeekEndPure, oWtSpecialPure, oWtAffairRest, oWtRest, oWtUncheck)
                    arrCalList = getCaltypeList(arrUser(0))

                    ' Cells are numbered cumulatively. A cell is written only once iTrCount passes
                    ' (page−1) × PageRecCount. The loop leaves when the cell is more than
                    ' PageRecCount past that point, so page 2 with size 10 writes cells 11 to 20.
                    For j = 0 To (mlngDateCount - 1)
                        sCDate = utils.FmtTime2(oWtNormalPure(j)(0))
                        iTrCount = iTrCount + 1
                        If chkRed & "" <> "" Or (chkRed & "" = "" And CLng(iTrCount) > CLng((iCurPage - 1) * utils.PageRecCount)) Then
                            If (chkRed & "" = "") And CLng(iTrCount - ((iCurPage - 1) * utils.PageRecCount)) > CLng(utils.PageRecCount) Then
                                Exit For
                            End If
                            ' A day with no hours in any category is red, marked "no report", when
                            ' the default calendar treats it as a normal working day. Otherwise it
                            ' is labelled as rest.
                            If oWtNormalPure(j)(1) = 0 And oWtOverPure(j)(1) = 0 And oWtWeekEndPure(j)(1) = 0 And oWtSpecialPure(j)(1) = 0 And oWtAffairRest(j)(1) = 0 And oWtRest(j)(1) = 0 And oWtUncheck(j)(1) = 0 Then
                                If utils.getDateStyleForDay("CAL_DEFAULT", oWtNormalPure(j)(0)) = "DSNORMAL" Then
                                    sStyle = "style=""color:red;"""
                                    sTitle = utils.getRes("pdaily_res", "msNO_Daily_Report")
                                    sTime = utils.getRes("pdaily_res", "msNO_Daily_Report")

                                Else
                                    sStyle = ""
                                    sTitle = utils.getRes("pdaily_res", "DATESTYLE_DSREST")
                                    sTime = utils.getRes("pdaily_res", "DATESTYLE_DSREST")

                                End If
                            Else
                                ' Only normal hours appear in the time cell. The colour test,
                                ' however, adds affair, rest and unchecked hours to them.
                                sTime = utils.SFormatNumber(oWtNormalPure(j)(1))
                                If IsNumeric(utils.getConfigInfo("daily_hpd")) Then
                                    ' The sum is compared with the configured daily hours. Less is
                                    ' red with a not-enough tooltip, and exactly equal is blue.
                                    ' For example, with daily_hpd 8, 6 normal plus 2 rest gives 8,
                                    ' which is blue. More than 8 is red with a too-much tooltip.
                                    If CDbl(oWtNormalPure(j)(1) + oWtAffairRest(j)(1) + oWtRest(j)(1) + oWtUncheck(j)(1)) < CDbl(utils.getConfigInfo("daily_hpd")) Then
                                        sStyle = "style=""color:red;"""
                                        sTitle = utils.SFormat1(utils.getRes("pdaily_res", "msNO_Enough_Time"), utils.getConfigInfo("daily_hpd"))
                                    Else
                                        If CDbl(oWtNormalPure(j)(1) + oWtAffairRest(j)(1) + oWtRest(j)(1) + oWtUncheck(j)(1)) = CDbl(utils.getConfigInfo("daily_hpd")) Then
                                            sStyle = "style=""color:blue;"""
                                            sTitle = ""
                                        Else
                                            sStyle = "style=""color:red;"""
                                            sTitle = utils.SFormat1(utils.getRes("pdaily_res", "msNO_TooMuch_Time"), utils.getConfigInfo("daily_hpd"))
                                        End If
                                    End If

                                Else
                                    ' A missing or non-numeric daily_hpd setting turns every day
                                    ' that has hours red.
                                    sStyle = "style=""color:red;"""
                                    sTitle = utils.getRes("pdaily_res", "msNO_Daily_HPD")
                                End If
                            End If

                            ' Red-only mode filters on the style string itself, so any change to
                            ' how red is written in sStyle must still contain "red".
                            If chkRed & "" = "" Or (chkRed & "" <> "" And InStr(sStyle, "red") > 0) Then
                                i = i + 1
                                '-----改变颜色
                                If (i Mod 2) = 0 Then
                                    strClassNm = "td1"
                                Else
                                    strClassNm = ""
                                End If


                                disuname = arrUser(2) & ""
                                If disuname = "" Then
                                    disuname = "&nbsp;"
                                End If
                                ' The row id "td" & i is passed to the mouse-over handlers, and
                                ' the row's class is passed back so it can be restored on
                                ' mouse-out.
                                GetList = GetList & "<tr title=""" & sTitle & """ class='" & strClassNm & "' id='td" & i & "' OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','" & strClassNm & "')"">" & vbNewLine
                                GetList = GetList & vbTab & "<td align=middle>" & disuname & "</td>" & vbNewLine

                                GetList = GetList & vbTab & "<td align=middle>" & sCDate & "</td>" & vbNewLine
                                GetList = GetList & vbTab & "<td " & sStyle & " align=middle>" & sTime & "</td>" & vbNewLine
                                GetList = GetList & vbTab & "<td align=middle>" & SFormatNumber2(oWtOverPure(j)(1)) & "</td>" & vbNewLine
                                GetList = GetList & vbTab & "<td align=middle>" & SFormatNumber2(oWtWeekEndPure(j)(1)) & "</td>" & vbNewLine
                                GetList = GetList & vbTab & "<td align=middle>" & SFormatNumber2(oWtSpecialPure(j)(1)) & "</td>" & vbNewLine
                                GetList = GetList & vbTab & "<td align=middle>" & SFormatNumber2(oWtAffairRest(j)(1)) & "</td>" & vbNewLine
                                GetList = GetList & vbTab & "<td align=middle>" & SFormatNumber2(oWtRest(j)(1)) & "</td>" & vbNewLine
                                GetList = GetList & vbTab & "<td align=middle>" & SFormatNumber2(oWtUncheck(j)(1)) & "</td>" & vbNewLine

                                ' The browse link is greyed out when the query string's "uguid"
                                ' (not txtuguid) differs from the login user and the user lacks
                                ' the sys_paddnew permission.
                                If (utils.getLoginInfo("gguid") <> Request.QueryString("uguid")) And Not utils.getPerm("", "sys_paddnew") Then
                                    GetList = GetList & vbTab & "<td align=middle ><font color = ""gray"">" & utils.getRes("pdaily_res", "ptDRPT_BROWSE") & "</font></td>" & vbNewLine
                                Else
                                    GetList = GetList & vbTab & "<td align=middle><a href = ""drpt_showtask.aspx?action=browse&txtdatesel=" & oWtNormalPure(j)(0) & "&uguid=" & arrUser(0) & """>" & utils.getRes("pdaily_res", "ptDRPT_BROWSE") & "</a></td>" & vbNewLine
                                End If

                                ' A modify link is offered only on the logged-in user's own rows.
                                If arrUser(0) = utils.getLoginInfo("gguid") Then
                                    GetList = GetList & vbTab & "<td align=middle><a href = ""drpt_showtask.aspx?action=add&txtdatesel=" & oWtNormalPure(j)(0) & "&uguid=" & arrUser(0) & """>" & utils.getRes("pdaily_res", "ptDRPT_MODIFY") & "</a></td>" & vbNewLine
                                Else
                                    GetList = GetList & vbTab & "<td align=middle ><font color = ""gray"">" & utils.getRes("pdaily_res", "ptDRPT_MODIFY") & "</font></td>" & vbNewLine
                                End If
                                GetList = GetList & "</tr>" & vbNewLine
                                Response.Write(GetList)
                                GetList = ""
                            End If
                        End If
                    Next j
                Next iUser
            End If
        End If

        ' In red-only mode the earlier paging no longer fits. The result is shown as one page
        ' holding i rows, or as zero pages when none matched.
        If chkRed & "" <> "" Then
            If i > 0 Then
                iCurPage = 1
                mlngTotalPgs = 1
            Else
                iCurPage = 0
                mlngTotalPgs = 0
            End If
            mlngTotalRds = i
        End If
    End Function

    ''' <summary>
    ''' Returns an array of 4-element rows (gguid, ucd, uname, isvalid) sorted by name. A specific
    ''' gguid yields at most the matching rows, while "all" yields every user with status "Y". When
    ''' bonlyvalid is true, rows whose isvalid is not "Y" are dropped.
    ''' </summary>
    Function getUserList2(ByVal ovalue, ByVal ocaption, ByVal bonlyvalid)
        Dim RstUser
        Dim tempArr(), iCount
        Dim arrTep(3)

        If (ovalue <> "all") Then
            RstUser = "select gguid, ucd, uname, isvalid from sys_user where gguid='" & Replace(ovalue & "", "'", "''") & "' order by uname"
        Else
            RstUser = "select gguid, ucd, uname, isvalid from sys_user where status='Y'  order by uname"
        End If

        Dim Rst
        Call db.OpenDbRst("", RstUser, Rst, False)

        ' The array is sized to the full record count first and trimmed afterwards, once the
        ' validity filter has decided how many rows remain.
        ReDim tempArr(Rst.RecordCount() - 1)

        iCount = 0
        Do While Not Rst.Eof
            If Not bonlyvalid Or (bonlyvalid And Rst.Fields("isvalid").Value.ToString() & "" = "Y") Then
                arrTep(0) = Rst.Fields("gguid").Value.ToString()
                arrTep(1) = Rst.Fields("ucd").Value.ToString()
                arrTep(2) = Rst.Fields("uname").Value.ToString()
                arrTep(3) = Rst.Fields("isvalid").Value.ToString()
                ' arrTep is reused for every record, so each stored row must be a clone. Otherwise
                ' all entries would share one array and show the last user.
                tempArr(CInt(iCount)) = arrTep.Clone()
                iCount = iCount + 1
            End If
            Rst.MoveNext()
        Loop

        Rst = Nothing
        ' Shrinks the array to the kept rows. When none are kept it becomes empty with UBound −1,
        ' which Page_Load counts as zero users.
        ReDim Preserve tempArr(0 To iCount - 1)
        getUserList2 = tempArr
    End Function

    ''' <summary>
    ''' Returns the distinct calendar types of this user's tasks that are in state "P" and have a
    ''' non-empty tasktp. A query failure writes a database-error message and ends the response.
    ''' </summary>
    Function getCaltypeList(ByVal uguid)

        Dim tempArr, Rst, i
        Dim strSql
        strSql = "select distinct caltype from prm_task where state = 'P' AND tasktp<>'' AND testuguid='" & Replace(uguid & "", "'", "''") & "'"
        If db.OpenDbRst("", strSql, Rst, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If
        ReDim tempArr(Rst.RecordCount() - 1)
        i = 0
        Do While Not Rst.Eof
            tempArr(i) = Rst.Fields("caltype").Value.ToString()
            i = i + 1
            Rst.MoveNext()
        Loop
        Rst = Nothing
        getCaltypeList = tempArr
    End Function

    ''' <summary>
    ''' True as soon as any calendar type in the list classes the date as DSNORMAL. A non-array list
    ''' yields False.
    ''' </summary>
    Function isNormalWorkDate(ByVal caltypelist, ByVal thedate) 'thedate数据类型应为date

        Dim iTep, bINormal
        bINormal = False
        If IsArray(caltypelist) = True Then
            For Each iTep In caltypelist
                If utils.getDateStyleForDay(iTep, thedate) = "DSNORMAL" Then
                    bINormal = True
                    Exit For
                End If
            Next iTep
        End If

        isNormalWorkDate = bINormal
    End Function

    ''' <summary>
    ''' Fills the seven ByRef arrays with one [date, hours] pair per day of the range, starting at
    ''' datebegin. It runs seven grouped queries, one per category, and merges each into its array
    ''' by date. datecount must match the range, because query rows dated past the last slot are not
    ''' stored.
    ''' </summary>
    Function getUserDailyWorkTime(ByVal uguid, ByVal pguid, ByVal datebegin, ByVal dateend, ByVal datecount, ByRef oWtNormalPure, ByRef oWtOverPure, ByRef oWtWeekEndPure, ByRef oWtSpecialPure, ByRef oWtAffairRest, ByRef oWtRest, ByRef oWtUncheck)
        Dim tempArr(1)
        Dim i, j, dtThedate, strSql, strQuery, arrProjList, strProjWhere, temPos

        Dim rst
        strSql = ""

        ' A blank uguid or "all" drops the user filter, so entries from every user are summed.
        If Not (uguid & "" = "" Or uguid = "all") Then
            strSql = strSql & " and dt.uguid='" & Replace(uguid & "", "'", "''") & "'"
        Else
            strSql = strSql & ""
        End If

        If (pguid & "") <> "" Then
            strSql = strSql & " and dt.pguid='" & Replace(pguid & "", "'", "''") & "'"
        End If

        ' Unless viewing other projects is enabled, entries are restricted with an OR list to the
        ' projects of the logged-in user. The filter does not use the projects of the user being
        ' reported.
        If utils.getConfigInfo("sys_viewotherproject") <> "Y" Then
            strProjWhere = utils.getAllUProjList(utils.getLoginInfo("gguid"), "", True)

            arrProjList = Split(strProjWhere, ",")
            If IsArray(arrProjList) Then
                If UBound(arrProjList) >= 0 Then
                    strSql = strSql & " and ("
                    For j = 0 To UBound(arrProjList)
                        If j <> 0 Then strSql = strSql & " or "
                        strSql = strSql & " dt.pguid=" & utils.SqlEncode(arrProjList(j))
                    Next j
                    strSql = strSql & " )"
                End If
            End If
        End If


        ' The arrays are redimensioned here, so earlier contents from the previous user are
        ' discarded.
        ReDim oWtNormalPure(datecount - 1)
        ReDim oWtOverPure(datecount - 1)
        ReDim oWtWeekEndPure(datecount - 1)
        ReDim oWtSpecialPure(datecount - 1)
        ReDim oWtAffairRest(datecount - 1)
        ReDim oWtRest(datecount - 1)
        ReDim oWtUncheck(datecount - 1)

        For i = 0 To datecount - 1
            dtThedate = DateAdd("d", i, CDate(datebegin))
            tempArr(0) = dtThedate
            tempArr(1) = 0
            ' Each category gets its own clone of the [date, 0] pair, so later writes to one
            ' category's hours do not alter another's.
            oWtNormalPure(i) = tempArr.Clone()
            oWtOverPure(i) = tempArr.Clone()
            oWtWeekEndPure(i) = tempArr.Clone()
            oWtSpecialPure(i) = tempArr.Clone()
            oWtAffairRest(i) = tempArr.Clone()
            oWtRest(i) = tempArr.Clone()
            oWtUncheck(i) = tempArr.Clone()

        Next i

        ' Normal hours are checked entries on DSNORMAL days that are not overtime. Entries count
        ' when their category is work time or has no category row.
        strQuery = "select dt.inputdate,sum(dw.worktime) as totaltime " & "from (daily_workcontent dw inner join daily_taskcontent dt " & "on dw.tcguid = dt.gguid) left join sys_catetree dc " & "on dw.wcate = dc.rescode " & "where dt.inputdate>=" & utils.SDateTimeEnc(datebegin) & " and dt.inputdate<=" & utils.SDateTimeEnc(dateend) & " and dt.checkstate='Y'" & "and (dc.isworktime = '1' or dc.isworktime is null) " & "and dt.datestyle = " & utils.SqlEncodeUnicode("DSNORMAL") & " and dw.isovertime = 'N'" & strSql & " group by dt.inputdate order by dt.inputdate"
        If db.OpenDbRst("", strQuery, rst, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If
        i = 0
        temPos = 0
        ' Result rows come ordered by date, so the search for a matching slot resumes at the last
        ' matched index instead of index 0. A date with no entries keeps 0 hours.
        Do While Not rst.Eof
            For i = temPos To datecount - 1
                If CDate(rst("inputdate").Value.ToString() & "") = CDate(oWtNormalPure(i)(0)) Then
                    oWtNormalPure(i)(1) = utils.WorkTimeConvert(utils.dealNulltoZeroGlobal(rst("totaltime").Value.ToString()), 1, 2)
                    temPos = i
                    Exit For
                End If
            Next i
            rst.MoveNext()
        Loop
        rst = Nothing
        ' Same as above but only overtime entries, which fill the overtime column.
        strQuery = "select dt.inputdate,sum(dw.worktime) as totaltime " & "from (daily_workcontent dw inner join daily_taskcontent dt " & "on dw.tcguid = dt.gguid) left join sys_catetree dc " & "on dw.wcate = dc.rescode " & "where dt.inputdate>=" & utils.SDateTimeEnc(datebegin) & " and dt.inputdate<=" & utils.SDateTimeEnc(dateend) & " and dt.checkstate='Y'" & "and (dc.isworktime = '1' or dc.isworktime is null) " & "and dt.datestyle = " & utils.SqlEncodeUnicode("DSNORMAL") & " and dw.isovertime = 'Y'" & strSql & " group by dt.inputdate order by dt.inputdate"
        If db.OpenDbRst("", strQuery, rst, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If
        i = 0
        temPos = 0
        Do While Not rst.Eof
            For i = temPos To datecount - 1
                If CDate(rst("inputdate").Value.ToString() & "") = CDate(oWtOverPure(i)(0)) Then
                    oWtOverPure(i)(1) = utils.WorkTimeConvert(utils.dealNulltoZeroGlobal(rst("totaltime").Value.ToString()), 1, 2)
                    temPos = i
                    Exit For
                End If
            Next i
            rst.MoveNext()
        Loop
        rst = Nothing
        ' Weekend hours include all checked work-time entries on DSWEEKEND days, whether or not
        ' they are overtime.
        strQuery = "select dt.inputdate,sum(dw.worktime) as totaltime " & "from (daily_workcontent dw inner join daily_taskcontent dt " & "on dw.tcguid = dt.gguid) left join sys_catetree dc " & "on dw.wcate = dc.rescode " & "where dt.inputdate>=" & utils.SDateTimeEnc(datebegin) & " and dt.inputdate<=" & utils.SDateTimeEnc(dateend) & " and dt.checkstate='Y'" & "and (dc.isworktime = '1' or dc.isworktime is null) " & "and dt.datestyle = " & utils.SqlEncodeUnicode("DSWEEKEND") & strSql & " group by dt.inputdate order by dt.inputdate"
        If db.OpenDbRst("", strQuery, rst, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If
        i = 0
        temPos = 0
        Do While Not rst.Eof
            For i = temPos To datecount - 1
                If CDate(rst("inputdate").Value.ToString() & "") = CDate(oWtWeekEndPure(i)(0)) Then
                    oWtWeekEndPure(i)(1) = utils.WorkTimeConvert(utils.dealNulltoZeroGlobal(rst("totaltime").Value.ToString()), 1, 2)
                    temPos = i
                    Exit For
                End If
            Next i
            rst.MoveNext()
        Loop
        rst = Nothing

        ' Special-day hours are the checked work-time entries on DSSPECIAL days.
        strQuery = "select dt.inputdate,sum(dw.worktime) as totaltime " & "from (daily_workcontent dw inner join daily_taskcontent dt " & "on dw.tcguid = dt.gguid) left join sys_catetree dc " & "on dw.wcate = dc.rescode " & "where dt.inputdate>=" & utils.SDateTimeEnc(datebegin) & " and dt.inputdate<=" & utils.SDateTimeEnc(dateend) & " and dt.checkstate='Y'" & "and (dc.isworktime = '1' or dc.isworktime is null) " & "and dt.datestyle = " & utils.SqlEncodeUnicode("DSSPECIAL") & strSql & " group by dt.inputdate order by dt.inputdate"
        If db.OpenDbRst("", strQuery, rst, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If
        i = 0
        temPos = 0
        Do While Not rst.Eof
            For i = temPos To datecount - 1
                If CDate(rst("inputdate").Value.ToString() & "") = CDate(oWtSpecialPure(i)(0)) Then
                    oWtSpecialPure(i)(1) = utils.WorkTimeConvert(utils.dealNulltoZeroGlobal(rst("totaltime").Value.ToString()), 1, 2)
                    temPos = i
                    Exit For
                End If
            Next i
            rst.MoveNext()
        Loop
        rst = Nothing


        ' Affair hours come from categories that are neither work time nor rest. Entries with no
        ' category row also match these null tests, as they do in the work-time queries.
        strQuery = "select dt.inputdate,sum(dw.worktime) as totaltime " & "from (daily_workcontent dw inner join daily_taskcontent dt " & "on dw.tcguid = dt.gguid) left join sys_catetree dc " & "on dw.wcate = dc.rescode " & "where dt.inputdate>=" & utils.SDateTimeEnc(datebegin) & " and dt.inputdate<=" & utils.SDateTimeEnc(dateend) & " and dt.checkstate='Y'" & "and (dc.isworktime = '0' or dc.isworktime is null) and (dc.isrest = '0' or dc.isrest is null) " & strSql & " group by dt.inputdate order by dt.inputdate"
        If db.OpenDbRst("", strQuery, rst, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If
        i = 0
        temPos = 0
        Do While Not rst.Eof
            For i = temPos To datecount - 1
                If CDate(rst("inputdate").Value.ToString() & "") = CDate(oWtAffairRest(i)(0)) Then
                    oWtAffairRest(i)(1) = utils.WorkTimeConvert(utils.dealNulltoZeroGlobal(rst("totaltime").Value.ToString()), 1, 2)
                    temPos = i
                    Exit For
                End If
            Next i
            rst.MoveNext()
        Loop
        rst = Nothing


        ' Rest hours come from non-work-time categories flagged as rest, or from entries with no
        ' category row.
        strQuery = "select dt.inputdate,sum(dw.worktime) as totaltime " & "from (daily_workcontent dw inner join daily_taskcontent dt " & "on dw.tcguid = dt.gguid) left join sys_catetree dc " & "on dw.wcate = dc.rescode " & "where dt.inputdate>=" & utils.SDateTimeEnc(datebegin) & " and dt.inputdate<=" & utils.SDateTimeEnc(dateend) & " and dt.checkstate='Y'" & "and (dc.isworktime = '0' or dc.isworktime is null) and (dc.isrest = '1' or dc.isrest is null)" & strSql & " group by dt.inputdate order by dt.inputdate"
        If db.OpenDbRst("", strQuery, rst, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If
        i = 0
        temPos = 0
        Do While Not rst.Eof
            For i = temPos To datecount - 1
                If CDate(rst("inputdate").Value.ToString() & "") = CDate(oWtRest(i)(0)) Then
                    oWtRest(i)(1) = utils.WorkTimeConvert(utils.dealNulltoZeroGlobal(rst("totaltime").Value.ToString()), 1, 2)
                    temPos = i
                    Exit For
                End If
            Next i
            rst.MoveNext()
        Loop
        rst = Nothing


        ' Unchecked hours sum every entry not yet checked, whatever its category or date style.
        strQuery = "select dt.inputdate,sum(dw.worktime) as totaltime " & "from (daily_workcontent dw inner join daily_taskcontent dt " & "on dw.tcguid = dt.gguid) left join sys_catetree dc " & "on dw.wcate = dc.rescode " & "where dt.inputdate>=" & utils.SDateTimeEnc(datebegin) & " and dt.inputdate<=" & utils.SDateTimeEnc(dateend) & " and dt.checkstate<>'Y' " & strSql & " group by dt.inputdate order by dt.inputdate"
        If db.OpenDbRst("", strQuery, rst, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If
        i = 0
        temPos = 0
        Do While Not rst.Eof
            For i = temPos To datecount - 1
                If CDate(rst("inputdate").Value.ToString() & "") = CDate(oWtUncheck(i)(0)) Then
                    oWtUncheck(i)(1) = utils.WorkTimeConvert(utils.dealNulltoZeroGlobal(rst("totaltime").Value.ToString()), 1, 2)
                    temPos = i
                    Exit For
                End If
            Next i
            rst.MoveNext()
        Loop
        rst = Nothing


    End Function

    ''' <summary>
    ''' Formats an hours cell. A blank or "0" value becomes a non-breaking space so the cell stays
    ''' empty but keeps its borders.
    ''' </summary>
    Function SFormatNumber2(ByVal fNumber)
        If (fNumber & "" = "" Or fNumber & "" = "0") Then
            SFormatNumber2 = "&nbsp;"
        Else
            SFormatNumber2 = fNumber & ""
            ' Adds a leading zero to fractions, so ".5" is shown as "0.5".
            If Left(SFormatNumber2, 1) = "." Then
                SFormatNumber2 = "0" & SFormatNumber2
            End If
        End If
    End Function

End Class
