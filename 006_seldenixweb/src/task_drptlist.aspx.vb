' Builds one page of a table listing the daily report entries recorded against a single task, for
' display by the page's markup. Page_Load checks login and permissions, then turns query-string
' values into a WHERE clause, an ORDER BY clause and a page number. It counts the matching rows to
' get the page total, then opens the joined result set and skips to the current page. For each
' entry it appends table rows to getList, giving extra rows to the entry's work-content lines.
' getTaskDuration supplies a default date range when the query string gives none.
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports seldenix.common.utils
Imports seldenix.common.db
Imports seldenix.excelplan.utils
Public Class task_drptlist
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Page-level fields carry values from Page_Load to the page's markup; getList accumulates the
    ''' generated HTML rows, and the remaining fields are reused per record inside the loop.
    ''' </summary>
    Protected i, ii, sGuidListString, sCDate, sCaltype, sDate1, sDate2, nowDate, sparent, spname, fullpath, state, lprocess, _
    uguid, ucode, uname, GetList, strClassNm, fTotalTime, fTotalOverTime, fOtherTime, fOtherOverTime, fTime, _
    fOverTime, fMustTime, stmpDate, disname, disuname, dispname, strPguid, wcate, worktime, workcontent, subTable, _
    rowW As Object
    Protected avalue, tcguid, strWT, attachfiles0, chkDate As Object

	Protected strSql
    Protected objRst As Object

    Protected iCurPage As Object
    Protected mlngTotalPgs As Object
    Protected mlngTotalRds As Object

    Protected strOrder, sOrderBy, strWhere As Object
    ''' <summary>
    ''' Supplies the per-user, per-date work totals, the per-entry time sums and the work-content
    ''' lines used for each row.
    ''' </summary>
    Protected objDaily As New seldenix.business.daily


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        '不替换或删除下列代码。
        'Do not modify or remove the following line.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        WriteAspHeader()
        LoginCheck()
        ' The general browse permission is checked before any query-string value is read; the
        ' project-specific check follows once the project id is known.
        PermEnd("", "g_nodrbrow")
        '在此处放置初始化页面的用户代码

        strWT = Request.QueryString("selworktype")
        chkDate = Request.QueryString("chkDate")

        If Request.QueryString("cpg") = "" Or Request.QueryString("cpg") = "0" Then
            iCurPage = 1
        Else
            iCurPage = CLng(Request.QueryString("cpg"))
        End If


        ' The sort code is signed: 1 to 5 pick a column, a negative value reverses it, and a
        ' missing code means 2, ascending input date.
        If Request.QueryString("odr") & "" = "" Then
            sOrderBy = 2
        Else
            sOrderBy = CLng(Request.QueryString("odr"))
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

        ' Any code outside plus or minus 1 to 5 leaves strOrder empty, so this falls back to
        ' ordering by user id.
        If strOrder = "" Then strOrder = " order by daily_taskcontent.uguid"


		strPguid = Request.QueryString("pguid")
        ' With no project in the query string, getLastPCd supplies one, and that project is the
        ' one checked by the task_noresview permission.
        If strPguid = "" Then strPguid = getLastPCd()
        PermEnd(strPguid, "task_noresview")


        sDate1 = Request.QueryString("txtdate1")
        sDate2 = Request.QueryString("txtdate2")
        nowDate = Date.Now.Date
        ' If either bound is blank, both are replaced through getTaskDuration, using the task's
        ' own dates or a report range based on today.
        If Trim(sDate1 & "") = "" Or Trim(sDate2 & "") = "" Then
            getTaskDuration(strPguid, Request.QueryString("tiid"), nowDate, sDate1, sDate2)
        End If

        uguid = Request.QueryString("txtuguid")

        strWhere = ""
        ' The date bounds only filter the list when chkDate is present; otherwise they are
        ' computed but not applied.
        If chkDate & "" <> "" Then
            strWhere = " daily_taskcontent.inputdate >= " & SDateTimeEnc(sDate1) & ""
            strWhere = strWhere & " and daily_taskcontent.inputdate <= " & SDateTimeEnc(sDate2) & ""
        End If
        If strPguid & "" <> "" Then
            If strWhere <> "" Then
                strWhere = strWhere & " and "
            End If
            ' Single quotes are doubled so the id stays inside its SQL string literal.
            strWhere = strWhere & " daily_taskcontent.pguid = '" & Replace(strPguid, "'", "''") & "'"
        End If
        If strWhere <> "" Then
            strWhere = strWhere & " and "
        End If
        ' The task filter is added on every path, so strWhere is never empty and the "where "
        ' prefix in both queries always has a condition.
        strWhere = strWhere & " daily_taskcontent.tguid='" & Replace(Request.QueryString("tiid"), "'", "''") & "'"
        If strWT & "" = "" Or strWT = "all" Then
            strWhere = strWhere
            strSql = "select count(gguid) from daily_taskcontent where " & strWhere
        Else
            ' A specific work type keeps only entries that have at least one work-content line of
            ' that category; empty or "all" applies no such restriction.
            strWhere = strWhere & " and daily_taskcontent.gguid in (select tcguid from daily_workcontent where  wcate = " & SqlEncodeUnicode(strWT) & ")" 
            strSql = "select count(daily_taskcontent.gguid) from daily_taskcontent  where " & strWhere
        End If

        ' mlngTotalPgs first holds the record count; it is saved to mlngTotalRds before being
        ' converted to a page count.
        mlngTotalPgs = getSQLCount2("", strSql)
        If mlngTotalPgs <> 0 Then
            mlngTotalRds = mlngTotalPgs
            ' Ceiling division: 23 records at 10 per page gives Int((23 + 9) / 10) = 3 pages.
            mlngTotalPgs = Int((mlngTotalPgs + PageRecCount() - 1) / PageRecCount)
        Else
            mlngTotalRds = mlngTotalPgs
        End If

        ' The page number is read again and clamped to 1..page total, so a cpg of 5 with 3 pages
        ' shows page 3, and a non-numeric cpg shows page 1.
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



        If mlngTotalPgs <> 0 Then
            ' Secondary keys are appended to break ties: an input-date sort adds user code, and
            ' any other sort adds user code then input date.
            If InStr(strOrder, "inputdate") > 0 Then
                strOrder = strOrder & ",sys_user.ucd"
            ElseIf InStr(strOrder, "ucd") > 0 Then
                strOrder = strOrder & ",daily_taskcontent.inputdate"
            elseIf strOrder <> "" Then
                strOrder = strOrder & ",sys_user.ucd,daily_taskcontent.inputdate"
            Else
                strOrder = strOrder & " order by sys_user.ucd,daily_taskcontent.inputdate"
            End If
            strSql = "SELECT daily_taskcontent.inputdate,daily_taskcontent.progress as daily_progress,daily_taskcontent.attachfiles0, " _
                & "daily_taskcontent.caltype,daily_taskcontent.checkstate,daily_taskcontent.tguid,daily_taskcontent.uguid,prm_task.name,prm_task.pguid,prm_task.gguidp," _
                & "prm_task.progress,prm_task.state,prm_task.startdate,prm_task.finishdate,prm_task.testuguid,prm_task.checkuguid,sys_project.pname,sys_user.uname,sys_user.ucd ,sys_user.gguid, daily_taskcontent.gguid as tcguid " _
                & "FROM (((daily_taskcontent LEFT JOIN " _
                & "sys_project ON daily_taskcontent.pguid = sys_project.gguid) LEFT JOIN " _
                & "prm_task ON daily_taskcontent.tguid = prm_task.gguid)LEFT JOIN sys_user ON daily_taskcontent.uguid = sys_user.gguid) " _
                & "where " & strWhere & strOrder

            ' A nonzero return from OpenDbRst means the query failed; the error text is written
            ' and the response stops.
            If OpenDbRst("", strSql, objRst, True) <> 0 Then
                Response.Write(getRes("pub_res", "gsDataBaseError"))
                Response.End()
            End If
            ' Skips the earlier pages' records, for example 20 records when showing page 3 at 10
            ' per page.
            objRst.move(CInt((iCurPage - 1) * PageRecCount()))
            For i = 1 To PageRecCount()
                If objRst.Eof Then Exit For
                ' Even rows get class td1 for striping; the same class is passed to Restore_bg so
                ' the hover highlight reverts to it.
                If (i Mod 2) = 0 Then
                    strClassNm = "td1"
                Else
                    strClassNm = ""
                End If

                tcguid = objRst("tcguid").Value.ToString
                sCDate = objRst("inputdate").Value.ToString
                If sCDate & "" = "" Then
                    sCDate = "&nbsp;"
                Else
                    sCDate = FmtTime2(sCDate)
                End If
                spname = objRst("pguid").Value.ToString
                sparent = objRst("gguidp").Value.ToString
                lprocess = objRst("daily_progress").Value.ToString
                If lprocess & "" = "" Then
                    lprocess = "&nbsp;"
                Else
                    ' Stored progress is divided by 10000 before formatting, so a stored 5000
                    ' becomes 0.5.
                    lprocess = FmtPercent(CDbl(lprocess) / 10000)
                End If
                sCaltype = getCollInfo("caltype", objRst("caltype").Value.ToString, "")
                If sCaltype & "" = "" Then sCaltype = "&nbsp;"

                stmpDate = objRst("inputdate").Value.ToString
                ' Dashes in the date become commas; this form is both passed to
                ' GetTotalWorkTimeByUserDate and placed in the browse link as thedate.
                stmpDate = Replace(stmpDate, "-", ",")
                objDaily.GetTotalWorkTimeByUserDate(objRst("gguid").Value.ToString, stmpDate, fTotalTime, fTotalOverTime)
                If Not IsNumeric(fTotalTime) Then fTotalTime = 0
                If Not IsNumeric(fTotalOverTime) Then fTotalOverTime = 0
                objDaily.GetSumTimeFromWorkContent(objRst("tcguid").Value.ToString, fTime, fOverTime)
                If Not IsNumeric(fTime) Then fTime = 0
                If Not IsNumeric(fOverTime) Then fOverTime = 0

                ' Time the same user logged that day outside this entry: a daily total of 8 with 3
                ' on this entry gives 5, passed to the browse page as fOtherTime.
                fOtherTime = fTotalTime - fTime
                fOtherOverTime = fTotalOverTime - fOverTime

                disuname = Server.HtmlEncode(objRst("uname").Value.ToString)
                If disuname & "" = "" Then disuname = "&nbsp;"
                subTable = objDaily.GetWorkcontentList2(tcguid, strWT)
                If IsArray(subTable) Then
                    ' When work-content lines exist, the per-entry cells span one row per line,
                    ' for example UBound 2 gives rowSpan 3.
                    rowW = " rowSpan = " & UBound(subTable) + 1 & " "
                Else
                    rowW = ""
                End If

                ' Check state X colours the row red and Y blue; any other state uses the default
                ' colour.
                If objRst("checkstate").Value.ToString = "X" Then
                    getList = getList & "<tr style=""color:red;"" class='" & strClassNm & "' id='td" & i & "' OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','" & strClassNm & "')"">" & vbCrLf
                ElseIf objRst("checkstate").Value.ToString = "Y" Then
                    getList = getList & "<tr style=""color:blue;"" class='" & strClassNm & "' id='td" & i & "' OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','" & strClassNm & "')"">" & vbCrLf
                Else
                    getList = getList & "<tr class='" & strClassNm & "' id='td" & i & "' OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','" & strClassNm & "')"">" & vbCrLf

                End If
                getList = getList & vbTab & "<td " & rowW & " align=middle>" & disuname & "</td>" & vbCrLf
                getList = getList & vbTab & "<td " & rowW & " align=middle>" & sCDate & "</td>" & vbCrLf
                                
                ' With no work-content array a single blank cell spans the three work-content
                ' columns; otherwise only the first line is written here, because the loop exits
                ' after one pass.
                If rowW = "" Then
                    getList = getList & vbTab & "<td colSpan = 3>&nbsp;</td>" & vbCrLf
                Else
                    For Each avalue In subTable
                        getList = getList & vbTab & "<td>" & Server.HtmlEncode(avalue(0) & "") & "&nbsp;</td><td align = ""center"">" & Server.HtmlEncode(avalue(1) & "") & "</td><td>" & Server.HtmlEncode(avalue(2) & "") & "</td>" & vbCrLf
                        Exit For
                    Next
                End If

                attachfiles0 = objRst("attachfiles0").Value.ToString & ""
                ' attachfiles0 holds the attachment count; a count other than "0" or empty adds a
                ' clip icon whose tooltip shows that count.
                If attachfiles0 = "0" Or attachfiles0 = "" Then
                    getList = getList & vbTab & "<td " & rowW & " align=middle>" & lprocess & "</td>" & vbCrLf
                Else
                    getList = getList & vbTab & "<td " & rowW & " align=middle>" & lprocess & "[<img title='" & getRes("pman_res", "attach_file_count") & getRes("pub_res", "gsColonTip") & attachfiles0 & "' src='../images/clip.gif'>]</td>" & vbCrLf
                End If
                getList = getList & vbTab & "<td " & rowW & " align=middle>" & getCollInfo("TCSTATE", objRst("checkstate").Value.ToString, "") & "</td>" & vbCrLf
                ' The link opens the report editor in browse mode, passing the entry's keys, the
                ' comma-form date and the other-time figures computed above.
                getList = getList & vbTab & "<td " & rowW & " align=middle><a href = ""javascript:openwin800('../pdaily/drpt_edit.aspx?action=browse&thedate=" & stmpDate & "&uguid=" & objRst("gguid").Value.ToString & "&pguid=" & spname & "&tguid=" & objRst("tguid").Value.ToString & "&parenttguid=" & objRst("gguidp").Value.ToString & "&tcguid=" & objRst("tcguid").Value.ToString & "&fOtherTime=" & SFormatNumber(fOtherTime) & "&fOtherOverTime=" & SFormatNumber(fOtherOverTime) & "&progress=" & objRst("daily_progress").Value.ToString & "&caltype=" & objRst("caltype").Value.ToString & "');"">" & getRes("pdaily_res", "ptDRPT_BROWSE") & "</a></td>" & vbCrLf

				
                getList = getList & "</tr>" & vbCrLf

                ' ii counts work-content lines so the first one, already written in the entry's
                ' opening row, is skipped; each later line gets its own row with the same colour,
                ' class and id.
                ii = 0
                If rowW <> "" Then
                    For Each avalue In subTable
                        If ii <> 0 Then
                            If objRst("checkstate").Value.ToString = "X" Then
                                getList = getList & "<tr style=""color:red;"" class='" & strClassNm & "' id='td" & i & "' OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','" & strClassNm & "')"">" & vbCrLf
                            ElseIf objRst("checkstate").Value.ToString = "Y" Then
                                getList = getList & "<tr style=""color:blue;"" class='" & strClassNm & "' id='td" & i & "' OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','" & strClassNm & "')"">" & vbCrLf
                            Else
                                getList = getList & "<tr class='" & strClassNm & "' id='td" & i & "' OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','" & strClassNm & "')"">" & vbCrLf

                            End If
                            getList = getList & vbTab & "<td>" & Server.HtmlEncode(avalue(0) & "") & "&nbsp;</td><td align = ""center"">" & Server.HtmlEncode(avalue(1) & "") & "</td><td>" & Server.HtmlEncode(avalue(2) & "") & "</td></tr>" & vbCrLf
                        End If
                        ii = ii + 1
                    Next

                End If
                ' Advances to the next record; the loop stops after PageRecCount rows or at end of
                ' file, whichever comes first.
                objRst.movenext
            Next
        End If
    End Sub
''' <summary>
''' Fills the start and end dates through ByRef parameters. It uses elements 13 and 14 of the task
''' array, and falls back to getReportDuration for sDate when there is no task array, when either
''' date is blank, or when the end date falls before the start date.
''' </summary>
Function getTaskDuration(ByVal pguid, ByVal tguid, ByRef sDate, ByRef sDurationStart, ByRef sDurationEnd)
        Dim stiAry

        stiAry = getTaskArray(pguid, tguid)
        If IsArray(stiAry) Then
            sDurationStart = stiAry(13)
            sDurationEnd = stiAry(14)
            If sDurationStart & "" = "" Or sDurationEnd & "" = "" Then
                getReportDuration(sDate, sDurationStart, sDurationEnd)
            ElseIf DateDiff(DateInterval.Day, sDurationStart, sDurationEnd) < 0 Then
                getReportDuration(sDate, sDurationStart, sDurationEnd)
            End If
        Else
            getReportDuration(sDate, sDurationStart, sDurationEnd)
        End If
    End Function
End Class
