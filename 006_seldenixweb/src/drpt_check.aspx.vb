Imports Microsoft.VisualBasic
Imports System.Drawing.Color
Imports seldenix.common
''' <summary>
''' Lists the daily task-content entries still awaiting review (checkstate 'N') on tasks where the
''' logged-in user is the checker or the project admin, and applies the pass or reject actions
''' posted from the same form. Page_Load first reads resource strings and the sort code, then runs
''' any posted action, then counts the matching rows, clamps the requested page and builds one page
''' of HTML table rows into GetList. Each entry spans as many rows as it has work-content items. The
''' checkbox names chk1..chkN written here are the same names the action loop reads back on the next
''' post.
''' </summary>
Public Class drpt_check : Inherits System.Web.UI.Page
    Protected i, ii, GetList, strClassNm, sGuidListString As Object
    Protected sCDate, sTmpDate, sparent, spname, fullpath, lprocess As Object
    Protected sCaltype, disname, disuname, dispname, attachfiles0 As Object
    Protected fTotalTime, fTotalOverTime, fOtherTime, fOtherOverTime As Object
    Protected fTime, fOverTime As Object
    Protected strWhere, iCurPage, strSql, objRst, strOrder, sOrderBy As Object
    Protected mlngTotalPgs, mlngTotalRds As Object
    Protected subTable, rowW, avalue, tcguid, isCheck, chkFinish As Object

    '资源文件中的字符串变量名称
    Protected gsColonTip, msTASK_STATE, ptDirTask, ptPlanDur, msWork_WorkTime, ptHOUR As Object
    Protected ptMONTHRPT_TIME, ptTASK_LIST_WORK_MAN, ptTASK_LIST_CONF_MAN, ptTaskProgress As Object

    Protected objDaily As New seldenix.business.daily

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '此处放置初始化页的用户代码
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用于初始化页的用户代码
        common.utils.WriteAspHeader()
        common.utils.LoginCheck()

        '得到资源文件的字符串片段
        gsColonTip = common.utils.getRes("pub_res", "gsColonTip") '冒号
        msTASK_STATE = common.utils.getRes("pdaily_res", "msTASK_STATE") '任务状态
        ptDirTask = common.utils.getRes("pub_res", "ptDirTask") '委托的任务
        ptPlanDur = common.utils.getRes("plan_res", "ptPlanDur") '工期(工作日)
        msWork_WorkTime = common.utils.getRes("pman_res", "msWork_WorkTime") '工作用时/加班用时
        ptHOUR = common.utils.getRes("plan_res", "ptHOUR") '小时
        ptMONTHRPT_TIME = common.utils.getRes("pdaily_res", "ptMONTHRPT_TIME") '填报日期
        ptTASK_LIST_WORK_MAN = common.utils.getRes("plan_res", "ptTASK_LIST_WORK_MAN") '执行人'
        ptTASK_LIST_CONF_MAN = common.utils.getRes("plan_res", "ptTASK_LIST_CONF_MAN") '审查人'
        ptTaskProgress = common.utils.getRes("plan_res", "ptTaskProgress")
        '排序设置
        If CStr(Request.Form("odr") & "") <> "" Then
            ' The posted sort code is a signed number: its absolute value picks the column, and a
            ' negative sign means descending. An empty value or 0 falls back to 2, which sorts by
            ' input date ascending.
            sOrderBy = CType(Request.Form("odr"), Long)
        Else : sOrderBy = 2
        End If
        If sOrderBy = 0 Then sOrderBy = 2

        '排序
        strOrder = ""
        Select Case sOrderBy
            Case 1 : strOrder = " order by sys_user.uname"
            Case -1 : strOrder = " order by sys_user.uname desc"
            Case 2 : strOrder = " order by daily_taskcontent.inputdate"
            Case -2 : strOrder = " order by daily_taskcontent.inputdate desc"
            Case 3 : strOrder = " order by sys_project.pname"
            Case -3 : strOrder = " order by sys_project.pname desc"
            Case 4 : strOrder = " order by daily_taskcontent.caltype"
            Case -4 : strOrder = " order by daily_taskcontent.caltype desc"
            Case 5 : strOrder = " order by prm_task.name"
            Case -5 : strOrder = " order by prm_task.name desc"
            Case 6 : strOrder = " order by sys_pver.pvname"
            Case -6 : strOrder = " order by sys_pver.pvname desc"
        End Select
        ' Any code outside ±1..±6 gives no match in the Select Case, so the list is ordered by the
        ' reporting user's guid.
        If strOrder = "" Then strOrder = " order by daily_taskcontent.uguid"

        '处理请求
        If CStr(Request.Form("chkPercent") & "") <> "" Then '被选择
            ' isCheck and chkFinish only carry the two checkbox states through to
            ' CheckTaskContent2; this page does not read them otherwise.
            isCheck = True
        Else : isCheck = False
        End If


        If CStr(Request.Form("chkFinish") & "") <> "" Then '被选择
            chkFinish = True
        Else : chkFinish = False
        End If

        ' Both actions walk chk1 to chkN, where N is the page size, and pass each posted value to
        ' CheckTaskContent2. They differ only in the fifth argument (True for "check", False for
        ' "nopass"). Unticked boxes are not posted, so their values are empty. This runs before
        ' the queries below, so the listing reflects whatever the call changed.
        If Request.Form("action") = "check" Then
            For i = 1 To common.utils.PageRecCount()
                objDaily.CheckTaskContent2(Request.Form.Item("chk" & i), isCheck, common.utils.getLoginInfo("gguid"), "", True, chkFinish)
            Next

        ElseIf Request.Form("action") = "nopass" Then
            For i = 1 To common.utils.PageRecCount()
                objDaily.CheckTaskContent2(Request.Form.Item("chk" & i), isCheck, common.utils.getLoginInfo("gguid"), "", False, chkFinish)
            Next

        End If

        '设置查询条件
        strWhere = " daily_taskcontent.checkstate='N' and " & _
            " (prm_task.checkuguid='" & common.utils.getLoginInfo("gguid") & "' or sys_project.padmin='" & _
            common.utils.getLoginInfo("gguid") & "') "

        '获取总记录数(前面生成的条件，完全复用)
        strSql = "select count(daily_taskcontent.gguid)  " & _
            " FROM ((daily_taskcontent LEFT JOIN sys_project ON daily_taskcontent.pguid = sys_project.gguid) " & _
              " LEFT JOIN prm_task ON daily_taskcontent.tguid = prm_task.gguid) where " & strWhere

        ' mlngTotalPgs briefly holds the record count here; it is turned into a page count just
        ' below.
        mlngTotalPgs = common.db.getSQLCount2("", strSql)

        'Rst.RecordCount有时不管用,改用以下方法：
        If mlngTotalPgs <> 0 Then
            mlngTotalRds = mlngTotalPgs
            ' This is ceiling division, because "/" is floating-point division in VB. For example,
            ' 45 records with a page size of 20 give Int((45 + 19) / 20) = Int(3.2) = 3 pages.
            mlngTotalPgs = Int((mlngTotalPgs + common.utils.PageRecCount - 1) / common.utils.PageRecCount)
        Else
            ' With no matching records, both totals stay 0, and the row-building block below is
            ' skipped.
            mlngTotalRds = mlngTotalPgs
        End If

        '判断要显示的当前页码是否合法
        iCurPage = Request.Form("cpg")  '要显示的当前页码

        ' The requested page is clamped to the range 1..total pages. For example, cpg=5 with 3
        ' pages shows page 3, and a non-numeric cpg shows page 1. With 0 pages the clamp yields 0,
        ' but nothing is then rendered.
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
        '修正排序设置以保证能够有效分页（加入第二排序条件"同一天的内容不被分页"）
        If InStr(strOrder, "inputdate") > 0 Then
            ' Tie-breaker columns are appended so that rows with equal primary keys keep a stable
            ' order, and paging by position does not split or repeat them between pages.
            strOrder = strOrder & ",sys_user.ucd"
        ElseIf InStr(strOrder, "ucd") > 0 Then
            strOrder = strOrder & ",daily_taskcontent.inputdate"
        ElseIf strOrder <> "" Then
            strOrder = strOrder & ",sys_user.ucd,daily_taskcontent.inputdate"
        Else: strOrder = strOrder & " order by sys_user.ucd,daily_taskcontent.inputdate"
        End If


        If mlngTotalPgs <> 0 Then  '总页数不为0，才执行如下代码(mlngTotalPgs=0表示没有符合查询条件的数据！)

            ' The task-content guid is aliased to tcguid and its progress to daily_progress, so
            ' they do not collide with prm_task.gguid and prm_task.progress in the recordset.
            strSql = "SELECT daily_taskcontent.inputdate,daily_taskcontent.progress as daily_progress, " & _
            "daily_taskcontent.caltype,daily_taskcontent.attachfiles0,prm_task.name,prm_task.pguid,prm_task.gguidp," & _
            "prm_task.progress,prm_task.state,prm_task.startdate,prm_task.pduration,prm_task.worktime,prm_task.finishdate," & _
            "prm_task.testuguid,prm_task.checkuguid,sys_project.pname,sys_user.uname,sys_user.ucd,sys_user.gguid," & _
            "daily_taskcontent.tguid, daily_taskcontent.gguid as tcguid, " & _
            "sys_pver.pvname,prm_task.vguid  FROM ((((daily_taskcontent LEFT JOIN sys_project ON daily_taskcontent.pguid = " & _
            "sys_project.gguid) LEFT JOIN prm_task ON daily_taskcontent.tguid = prm_task.gguid)" & _
            "LEFT JOIN sys_user ON daily_taskcontent.uguid = sys_user.gguid)" & _
            "LEFT JOIN sys_pver ON prm_task.vguid = sys_pver.gguid) " & _
            "where " & strWhere & strOrder

            ' A nonzero return is treated as failure: the resource error text is written and the
            ' response ends. The recordset is then positioned at (page - 1) × page size before
            ' rows are read.
            If common.db.OpenDbRst("", strSql, objRst, True) <> 0 Then  '显示全部数据
                Response.Write(common.utils.getRes("pub_res", "gsDataBaseError"))
                Response.End()
            End If

            '设置开始记录
            objRst.move(CInt((iCurPage - 1) * common.utils.PageRecCount))

            '输出内容
            For i = 1 To common.utils.PageRecCount
                ' On the last page there may be fewer rows than the page size, so the loop stops
                ' at end of file.
                If objRst.Eof Then
                    Exit For
                End If
                tcguid = objRst("tcguid").value.ToString()
                ' Even-numbered rows get class td1, which gives alternating row styling; the mouse
                ' handlers restore this class on mouse-out.
                If i Mod 2 = 0 Then
                    strClassNm = "td1"
                Else
                    strClassNm = ""
                End If

                sCDate = objRst("inputdate").Value.ToString

                ' Empty cells are filled with &nbsp; so the table borders still render.
                If sCDate = "" Then
                    sCDate = "&nbsp;"
                Else
                    sCDate = common.utils.FmtTime2(sCDate)
                End If

                sTmpDate = objRst("inputdate").value.ToString()

                ' This client-format date is the key used in both detail links and in the per-user
                ' daily time total below.
                sTmpDate = common.utils.getDateClientString(sTmpDate)
                '设置细节链接
                spname = objRst("pguid").value.ToString
                sparent = objRst("gguidp").value.ToString

                ' The full task description built from the recordset becomes the tooltip of the
                ' task-name cell.
                fullpath = common.utils.getTaskTitleByRst2(objRst, gsColonTip, msTASK_STATE, ptDirTask, ptPlanDur, msWork_WorkTime, ptHOUR _
                , ptMONTHRPT_TIME, ptTASK_LIST_WORK_MAN, ptTASK_LIST_CONF_MAN, ptTaskProgress) & ""

                '显示
                If fullpath = "" Then fullpath = "&nbsp;"

                lprocess = ""
                Try
                    ' Stored progress is scaled by 10000, so a value of 5000 becomes 0.5 before
                    ' percent formatting. If the value is not numeric, CDbl throws and lprocess
                    ' stays empty, which displays as &nbsp;.
                    lprocess = CDbl(objRst("daily_progress").Value.ToString) / 10000
                Catch ex As Exception

                End Try

                If lprocess & "" = "" Then
                    lprocess = "&nbsp;"
                Else
                    lprocess = common.utils.FmtPercent(lprocess)
                End If

                ' The caltype code is mapped through getCollInfo, and the result is shown as the
                ' tooltip of the project-name cell.
                sCaltype = common.utils.getCollInfo("caltype", objRst("caltype").Value.ToString() & "") & ""
                If sCaltype = "" Then sCaltype = "&nbsp;"
                disname = Server.HtmlEncode(objRst("name").Value.ToString() & "") '任务名称
                If disname = "" Then disname = "&nbsp;"
                disuname = Server.HtmlEncode(objRst("uname").value.ToString()) '用户名
                If disuname = "" Then disuname = "&nbsp;"
                dispname = Server.HtmlEncode(objRst("pname").value.ToString()) '工程名称
                If dispname = "" Then dispname = "&nbsp;"

                '处理具有相同填报日期(和用户)的记录集
                subTable = objDaily.GetWorkcontentList(tcguid)
                ' Each element of subTable is one work-content item. For example, UBound 2 means
                ' three items, giving rowSpan = 3 on every cell that belongs to the entry as a
                ' whole. A non-array result leaves rowW empty, so the entry occupies a single row.
                If IsArray(subTable) Then
                    rowW = " rowSpan = " & UBound(subTable) + 1 & " "
                Else
                    rowW = ""
                End If

                ' This fetches the user's total work and overtime for the whole date. Values that
                ' are not numeric are treated as 0 so the subtraction below cannot fail.
                objDaily.GetTotalWorkTimeByUserDate(objRst("gguid").value.ToString(), sTmpDate, fTotalTime, fTotalOverTime)
                If Not IsNumeric(fTotalTime) Then fTotalTime = 0
                If Not IsNumeric(fTotalOverTime) Then fTotalOverTime = 0

                ' This entry's own time is subtracted from the day total to give the time spent on
                ' the user's other entries. For example, a total of 8 with 3 on this entry leaves
                ' fOtherTime = 5, which is passed to drpt_edit.aspx in the review link.
                objDaily.GetSumTimeFromWorkContent(objRst("tcguid").value.ToString(), fTime, fOverTime)
                If Not IsNumeric(fTime) Then fTime = 0
                If Not IsNumeric(fOverTime) Then fOverTime = 0

                fOtherTime = fTotalTime - fTime
                fOtherOverTime = fTotalOverTime - fOverTime

                GetList = GetList & "<tr class='" & strClassNm & "' id='td" & i & "' OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','" & strClassNm & "')"">" & vbCrLf
                '对于具有相同填报日期(和用户)的记录集，将填报日期、填报者设置为单一填报日期(多个工作内容的)的跨行
                '如果有工作内容，跨行数目为工作内容的总数（多行），如果没有工作内容，跨行数目为1
                'Checkbox
                GetList = GetList & vbTab & "<td " & rowW & " align=left><input type=checkbox id='chk" & i & "' name='chk" & i & "' value='" & tcguid & "'></input></td>"
                '填报者
                GetList = GetList & vbTab & "<td " & rowW & " align=middle>" & disuname & "</td>" & vbCrLf
                '填报日期
                GetList = GetList & vbTab & "<td " & rowW & " align=middle><a href = ""drpt_showtask.aspx?action=check&txtdatesel=" & sTmpDate & "&uguid=" & objRst("gguid").value.ToString() & """>" & sCDate & "</a></td>" & vbCrLf
                '工程名称
                GetList = GetList & vbTab & "<td " & rowW & " title = """ & sCaltype & """ align=left>" & dispname & "</td>" & vbCrLf
                '任务主题
                GetList = GetList & vbTab & "<td " & rowW & " title = """ & fullpath & """ align=left>" & disname & "</td>" & vbCrLf
                '工作版本
                GetList = GetList & vbTab & "<td " & rowW & " align=left>" & Server.HtmlEncode(objRst("pvname").Value.ToString()) & "&nbsp;</td>" & vbCrLf
                '显示工作内容情况
                '起始时间
                '结束时间
                '工作内容
                If rowW = "" Then
                    ' With no work-content items, one cell spanning three columns stands in for
                    ' the start, end and content columns.
                    GetList = GetList & vbTab & "<td colSpan = 3>&nbsp;</td>" & vbCrLf
                Else
                    '显示工作内容
                    For Each avalue In subTable
                        ' Only the first item is written on the entry's main row; Exit For stops
                        ' after it, and the remaining items become continuation rows further down.
                        GetList = GetList & vbTab & "<td>" & common.utils.dealEmptyStr(avalue(0)) & "</td>" & _
                        "<td align = ""center"">" & avalue(1) & "</td>" & _
                        "<td>" & Server.HtmlEncode(avalue(2) & "") & "</td>" & vbCrLf
                        Exit For
                    Next
                End If
                '进度
                attachfiles0 = objRst("attachfiles0").value.ToString() & ""
                ' attachfiles0 holds an attachment count. "0" or empty shows just the progress;
                ' any other value adds a clip icon whose tooltip shows the count.
                If attachfiles0 = "0" Or attachfiles0 = "" Then
                    GetList = GetList & vbTab & "<td " & rowW & " align=middle>" & lprocess & "</td>" & vbCrLf
                Else
                    GetList = GetList & vbTab & "<td " & rowW & " align=middle>" & lprocess & "[<img title='" & common.utils.getRes("pman_res", "attach_file_count") & common.utils.getRes("pub_res", "gsColonTip") & attachfiles0 & "' src='../images/clip.gif'>]</td>" & vbCrLf
                End If

                '查看详情
                GetList = GetList & vbTab & "<td " & rowW & " align=middle><a href = ""javascript:openwin800('drpt_edit.aspx?action=check&thedate=" & sTmpDate & "&uguid=" & objRst("gguid").value.ToString() & "&pguid=" & objRst("pguid").value.ToString() & "&tguid=" & objRst("tguid").value.ToString() & "&parenttguid=" & objRst("gguidp").value.ToString() & "&tcguid=" & objRst("tcguid").value.ToString() & "&fOtherTime=" & common.utils.SFormatNumber(fOtherTime) & "&fOtherOverTime=" & common.utils.SFormatNumber(fOtherOverTime) & "&progress=" & objRst("daily_progress").value.ToString() & "&caltype=" & objRst("caltype").value.ToString() & "');"">" & common.utils.getRes("pdaily_res", "ptDRPT_RPTCHECK") & "</a></td>" & vbCrLf
                GetList = GetList & "</tr>"

                '处理子工作内容列表
                ii = 0
                If rowW <> "" Then
                    For Each avalue In subTable
                        If ii <> 0 Then
                            ' The first item (ii = 0) was already written on the main row, so this
                            ' adds only the later items. Each continuation row has just three
                            ' cells, because the rowSpan cells above already cover its other
                            ' columns. It reuses the main row's id and class, so hovering behaves
                            ' the same on every row of the entry.
                            GetList = GetList & "<tr class='" & strClassNm & "' id='td" & i & "' OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','" & strClassNm & "')"">" & vbCrLf
                            '起始时间
                            '结束时间
                            '工作内容
                            GetList = GetList & vbTab & "<td>" & avalue(0) & "</td>" & _
                            "<td align = ""center"">" & avalue(1) & "</td>" & _
                            "<td>" & Server.HtmlEncode(avalue(2) & "") & "</td></tr>" & vbCrLf

                        End If

                        ii = ii + 1
                    Next
                End If

                ' The cursor advances once per entry, not per work-content row, so the page size
                ' counts entries rather than rendered table rows.
                objRst.movenext()
            Next

        End If

    End Sub

End Class
