' Builds the paged HTML listing of daily work-report entries (daily_taskcontent rows) for one
' user, or for all users, within a date range. Page_Load checks the login and permission, then
' loads resource strings and reads the query string: page, sort code, user, project, work type and
' dates. From these it builds a WHERE clause and counts the matches to get the page count, then
' opens a joined recordset and moves to the first record of the requested page. Each shown entry
' is appended as table-row HTML to the Protected GetList string. Per entry, the daily helper
' object supplies the time totals and the work-content lines, and those lines can make one entry
' span several rows through rowSpan.
Imports System.Web
Imports System.Web.UI
Imports seldenix.common
Imports seldenix.business
Public Class drpt_search : Inherits Page
  ''' <summary>
  ''' Fields declared without As are Object, so the comparisons, arithmetic and string joins on them
  ''' below are late-bound. The loop counters i and ii are fields too, not locals.
  ''' </summary>
  Protected i, ii, sGuidListString, sCDate, sCaltype, sDate1, sDate2, nowDate
  Protected sparent, spname, fullpath, state, lprocess, uguid, ucode, uname, GetList, strClassNm
  Protected fTotalTime, fTotalOverTime, fOtherTime, fOtherOverTime, fTime, fOverTime, fMustTime, stmpDate, disname, disuname, dispname
    Protected strPguid, wcate, worktime, workcontent, subTable, rowW, avalue
    Protected tcguid, strWT, strWhere, strSql, mlngTotalPgs, mlngTotalRds, iCurPage, strOrder, objRst
    Protected attachfiles0, sTitle
    ''' <summary>
    ''' oDaily gives per-day and per-entry work-time sums and each entry's work-content lines.
    ''' oUpload parses the posted form for the add and edit actions.
    ''' </summary>
    Protected oDaily As New daily
  Protected oUpload As New upload
    Protected sOrderBy  '   排序项
    Protected sAction   '   当前动作
    Protected bChcd '  是否是变更请求
    Protected sVguid '  版本号
    Protected sBguid  ' 缺陷号
    Protected sRguid  '  需求号
    Protected sMguid  ' 模块号 
    Protected sChtype ' 类型
    Protected sEnvi  '应用环境
    Protected sFundesc ' 功能描述
    Protected sOper  ' 使用说明
    Protected sResult ' 验证过程和结果
    Protected bAttatch ' 是否有附件上传
    Protected sDesc  ' 详细描述
    Protected sMemo  ' 象是图片等的信息
    Protected aryCguid  '   一个包含了所有要操作（转入维护或者删除）的GUID的数组．
  Protected sAllUProjects ' 本人所有工号列表
  ''' <summary>
  ''' These resource strings are read once per request and then passed to getTaskTitleByRst2 for
  ''' every listed row.
  ''' </summary>
  Protected gsColonTip, msTASK_STATE, ptDirTask, ptPlanDur, msWork_WorkTime, ptHOUR, ptMONTHRPT_TIME, ptTASK_LIST_WORK_MAN, ptTASK_LIST_CONF_MAN, ptTaskProgress
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

  End Sub
  Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
    'CODEGEN: This method call is required by the Web Form Designer
    'Do not modify it using the code editor.
    InitializeComponent()
  End Sub
  Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    ' The header, login and permission calls run before any query-string value is read or any
    ' database call is made.
    utils.WriteAspHeader()
    utils.LoginCheck()
    utils.PermEnd("", "g_nodrbrow")
        gsColonTip = utils.getRes("pub_res", "gsColonTip")
        msTASK_STATE = utils.getRes("pdaily_res", "msTASK_STATE")
        ptDirTask = utils.getRes("pub_res", "ptDirTask")
        ptPlanDur = utils.getRes("plan_res", "ptPlanDur")
        msWork_WorkTime = utils.getRes("pman_res", "msWork_WorkTime")
        ptHOUR = utils.getRes("plan_res", "ptHOUR")
        ptMONTHRPT_TIME = utils.getRes("pdaily_res", "ptMONTHRPT_TIME")
        ptTASK_LIST_WORK_MAN = utils.getRes("plan_res", "ptTASK_LIST_WORK_MAN")
        ptTASK_LIST_CONF_MAN = utils.getRes("plan_res", "ptTASK_LIST_CONF_MAN")
        ptTaskProgress = utils.getRes("plan_res", "ptTaskProgress")

      strWT = Request.QueryString("selworktype")
    ' An empty cpg or "0" means page 1. The page number is checked again against the real page
    ' count once that count is known.
    If HttpContext.Current.Request.QueryString("cpg") = "" Or HttpContext.Current.Request.QueryString("cpg") = "0" Then
      iCurPage = 1
    Else
      iCurPage = CType(HttpContext.Current.Request.QueryString("cpg"), Long)
    End If
    ' A missing odr converts from Nothing to 0, so the default -2 applies, which is newest
    ' inputdate first.
    sOrderBy = CType(HttpContext.Current.Request.QueryString("odr"), Long)
    If sOrderBy Is Nothing Or sOrderBy = 0 Then sOrderBy = -2
    '删除处理[这个管理的对象是按照产品线]：
    sAction = HttpContext.Current.Request.QueryString("act")
    If Len(Trim(sAction)) = 0 Then sAction = "brw"
        sAction = "brw"
        '    本人所在项目的所有工号
        sAllUProjects = utils.getAllUProjList(utils.getLoginInfo("gguid"), "", True)
    ' 初始化缓存处理：
    Select Case sAction
      Case "brw", "AllToWk", "AllDelWk"
        sAction = "brw"
        strWhere = ""
        strOrder = ""
        ' The absolute value of the code picks the column and the sign picks the direction. For
        ' example, 3 sorts by project name ascending and -3 sorts descending.
        Select Case sOrderBy
          Case 1
            strOrder = " order by sys_user.uname"
          Case -1
            strOrder = " order by sys_user.uname desc"
          Case 2
            strOrder = " order by daily_taskcontent.inputdate"
          Case -2
            strOrder = " order by daily_taskcontent.inputdate desc"
          Case 3
            strOrder = " order by sys_project.pname"
          Case -3
            strOrder = " order by sys_project.pname desc"
          Case 4
            strOrder = " order by daily_taskcontent.caltype"
          Case -4
            strOrder = " order by daily_taskcontent.caltype desc"
          Case 5
            strOrder = " order by prm_task.name"
          Case -5
            strOrder = " order by prm_task.name desc"
          Case 6
            strOrder = " order by sys_pver.pvname"
          Case -6
            strOrder = " order by sys_pver.pvname desc"
        End Select
        ' Any sort code outside ±1..±6 leaves strOrder empty, so rows fall back to user-id order.
        If strOrder = "" Then strOrder = " order by daily_taskcontent.uguid"
      case "add", "edit"
        ' doRequest has to run before any getForm call, because getForm reads the form that
        ' doRequest has parsed.
        oUpload.doRequest()
        bChcd = oUpload.getForm("ch_ifcd")
        ' An unchecked box posts nothing, so the flag falls back to 0.
        If bChcd = "" Or bChcd Is Nothing Then bChcd = 0
        sVguid = CStr(oUpload.getForm("sel_ver"))
        sBguid = CStr(oUpload.getForm("txt_bugid"))
        sRguid = CStr(oUpload.getForm("txt_reqrid"))
        sMguid = CStr(oUpload.getForm("sel_module"))
        sChtype = CStr(oUpload.getForm("sel_chtype"))
        sEnvi = utils.ReplaceStr(oUpload.getForm("txt_envi"))
        sFundesc = utils.ReplaceStr(oUpload.getForm("ta_fundesc"))
        sOper = CStr(oUpload.getForm("ta_oper"))
        sResult = utils.ReplaceStr(oUpload.getForm("ta_result"))
        bAttatch = CStr(oUpload.getForm("chk_ifattach"))
        sDesc = utils.ReplaceStr(oUpload.getForm("taDesc"))
        sMemo = utils.ReplaceStr(oUpload.getForm("taMemo"))
      Case "toWk", "DelWk"
        ' chkrlist is a comma-separated id list. An empty value still gives a one-element array
        ' that holds an empty string.
        aryCguid = Split(HttpContext.Current.Request.QueryString("chkrlist"), ",")
    End Select
    ' 处理时间段问题，保证不会出现整个数据库都搜索的问题
    sDate1 = Request.QueryString("txtdate1")
    sDate2 = Request.QueryString("txtdate2")
    nowDate = DateTime.Now.Date
    ' If either bound is blank, both are handed to getReportDuration together with today's date,
    ' so the query always has a start and an end.
    If Trim(sDate1 & "") = "" Or Trim(sDate2 & "") = "" Then
      Call utils.getReportDuration(nowDate, sDate1, sDate2)
    End If

    strPguid = Request.QueryString("selpguid")

    uguid = Request.QueryString("txtuguid")

    ' With no txtuguid, the list shows the logged-in user's own entries.
    If uguid = "" Or uguid Is Nothing Then
      uguid = utils.getLoginInfo("gguid")
    End If
    ' 保证只浏览登录者自己的资料
    If Not (utils.getPerm("", "sys_paddnew")) Then
      ' Without sys_paddnew, any txtuguid from the query string is overridden here.
      uguid = utils.getLoginInfo("gguid")
    End If
    ' Single quotes are doubled before the value goes into the SQL literal. For example, O'Neil
    ' becomes O''Neil.
    strWhere = "daily_taskcontent.uguid = '" & Replace(CStr(uguid), "'", "''") & "'"
    strWhere = strWhere & " and daily_taskcontent.inputdate >= " & utils.SDateTimeEnc(sDate1) & ""
    ' The value "all" throws away the user condition and keeps only the start date, so entries
    ' from every user match. A caller without sys_paddnew has already had uguid replaced by their
    ' own id.
    If uguid = "all" Then strWhere = "daily_taskcontent.inputdate >= " & utils.SDateTimeEnc(sDate1) & ""
    strWhere = strWhere & " and daily_taskcontent.inputdate <= " & utils.SDateTimeEnc(sDate2) & ""

    ' An empty project selection adds no project filter.
    If strPguid & "" <> "" Then
      strWhere = strWhere & " and daily_taskcontent.pguid = '" & Replace(CStr(strPguid), "'", "''") & "'"
    End If

    ' An empty or "all" work type counts every entry in range. Any other type keeps only entries
    ' that have at least one daily_workcontent line of that wcate.
    If strWT = "" Or strWT Is Nothing Or strWT = "all" Then
      strWhere = strWhere
      strSql = "select count(gguid) from daily_taskcontent where " & strWhere
    Else
      strWhere = strWhere & " and daily_taskcontent.gguid in (select tcguid from daily_workcontent where  wcate = " & utils.SqlEncodeUnicode(strWT) & ")"
      strSql = "select count(daily_taskcontent.gguid) from daily_taskcontent  where " & strWhere
    End If

    ' mlngTotalPgs holds the raw record count first and is turned into a page count just below.
    mlngTotalPgs = db.getSQLCount2("", strSql)
    ' Here SQL is ok, and mlngTotalPgs is the total records
    If mlngTotalPgs <> 0 Then
      ' Here  mlngTotalPgs is the total records
      mlngTotalRds = mlngTotalPgs
      ' This is ceiling division. For example, 45 records at 20 per page gives Int((45+19)/20) =
      ' Int(3.2) = 3 pages.
      mlngTotalPgs = Int((mlngTotalPgs + utils.PageRecCount() - 1) / utils.PageRecCount())
      ' Here, now mlngTotalPgs is the total counts of PAGES.
    Else
      ' Here, Count = 0, mlngTotalPgs = 0, mlngTotalRds = 0
      mlngTotalRds = mlngTotalPgs
      ' Here, now mlngTotalPgs is the total counts of PAGES, and equal 0 
    End If
    ' 总纪录数为:mlngTotalRds   总页数为:mlngTotalPgs
    ' 下面，我们先保证每页读取的记录不超过制定的数量
    iCurPage = Request.QueryString("cpg")
    ' A non-numeric cpg gives page 1, and a page past the end is clamped. For example, cpg=7 with
    ' 3 pages becomes 3. With zero pages this sets 0, but the listing block below is skipped in
    ' that case.
    If IsNumeric(iCurPage) Then
      iCurPage = CType(iCurPage, Long)
      If iCurPage < 1 Then
        iCurPage = 1
      ElseIf iCurPage > mlngTotalPgs Then
        iCurPage = mlngTotalPgs
      End If
    Else
      iCurPage = 1
    End If
    If mlngTotalPgs <> 0 Then
      ' Here,  mlngTotalPgs <> 0, so we must read data, and return to it
      If InStr(strOrder, "inputdate") > 0 Then
        strOrder &= ",sys_user.ucd"
      ElseIf InStr(strOrder, "ucd") > 0 Then
        strOrder &= ",daily_taskcontent.inputdate"
      ElseIf strOrder <> "" Then
        strOrder &= ",sys_user.ucd,daily_taskcontent.inputdate"
      Else
        strOrder &= " order by sys_user.ucd,daily_taskcontent.inputdate"
      End If
      ' The LEFT JOINs keep an entry even when its project, task, user or version row is missing.
      ' Those columns then come back as DBNull, whose ToString is "", and that empty string is why
      ' the "&nbsp;" substitutions follow.
      strSql = "SELECT daily_taskcontent.inputdate,daily_taskcontent.progress as daily_progress, daily_taskcontent.caltype,daily_taskcontent.checkstate,daily_taskcontent.uguid,daily_taskcontent.attachfiles0,prm_task.name,prm_task.pguid,prm_task.gguidp,prm_task.progress,prm_task.state,prm_task.startdate,prm_task.pduration,prm_task.worktime,prm_task.finishdate,prm_task.testuguid,prm_task.checkuguid,sys_project.pname,sys_user.uname,sys_user.ucd ,sys_user.gguid, daily_taskcontent.tguid, daily_taskcontent.gguid as tcguid,daily_taskcontent.ucheck,daily_taskcontent.datecheck,  sys_pver.pvname,prm_task.vguid  FROM ((((daily_taskcontent LEFT JOIN sys_project ON daily_taskcontent.pguid = sys_project.gguid) LEFT JOIN prm_task ON daily_taskcontent.tguid = prm_task.gguid)LEFT JOIN sys_user ON daily_taskcontent.uguid = sys_user.gguid)LEFT JOIN sys_pver ON prm_task.vguid = sys_pver.gguid) where " & _
        strWhere & strOrder
      ' OpenDbRst reports success with 0. Any other result writes the database-error text and ends
      ' the response.
      If db.OpenDbRst("", strSql, objRst, True) <> 0 Then
        HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
        HttpContext.Current.Response.End()
      End If
      ' 移动记录指针
      Dim iDaoZhi As Integer = (iCurPage - 1) * utils.PageRecCount()
      If iDaoZhi = 0 Then
        objRst.MoveFirst()
      Else
        objRst.Move(iDaoZhi)
      End If
      ' 开始列示记录：
      For i = 1 To utils.PageRecCount()
        ' 判断一下是否已经到了结尾：
        If objRst.Eof Then Exit For
        spname = objRst("pguid").Value.ToString()
        ' Unless sys_viewotherproject is "Y", entries whose project is not in the user's project
        ' list are not rendered. They still use up a loop slot, so a page can show fewer rows than
        ' PageRecCount.
        If utils.getConfigInfo("sys_viewotherproject") = "Y" Or ((utils.getConfigInfo("sys_viewotherproject") <> "Y") And utils.HasValueInString(sAllUProjects, spname)) Then

          ' Even-numbered rows get the td1 stripe class.
          If i Mod 2 = 0 Then
            strClassNm = "td1"
          Else
            strClassNm = ""
          End If

          tcguid = objRst("tcguid").Value.ToString()
          sCDate = objRst("inputdate").Value.ToString()
            If sCDate = "" Or sCDate Is Nothing Then sCDate = "&nbsp;" Else sCDate = utils.FmtTime2(sCDate)
            sparent = objRst("gguidp").Value.ToString()
          ' This builds the task's full path text, which is used as the tooltip of the task-name
          ' cell.
          fullpath = utils.getTaskTitleByRst2(objRst, gsColonTip, msTASK_STATE, ptDirTask, ptPlanDur, msWork_WorkTime, ptHOUR, ptMONTHRPT_TIME, ptTASK_LIST_WORK_MAN, ptTASK_LIST_CONF_MAN, ptTaskProgress) & ""  ' 任务上卷全路径
          If fullpath = "" Or fullpath Is Nothing Then fullpath = "&nbsp;"
            ' Progress is stored scaled by 10000. For example, 5000 becomes 0.5 before FmtPercent,
            ' and a zero shows as a blank cell.
            lprocess = objRst("daily_progress").Value.ToString() / 10000
            If lprocess = 0 Or lprocess Is Nothing Then lprocess = "&nbsp;" Else lprocess = utils.FmtPercent(lprocess)

          ' 日程类型
          sCaltype = utils.getCollInfo("caltype", objRst("caltype").Value.ToString(), "")
            If sCaltype = "" Or sCaltype Is Nothing Then sCaltype = "&nbsp;"
            stmpDate = objRst("inputdate").Value.ToString()
            ' Dashes in the date text become commas. This comma form is passed to the time lookup
            ' and to every link on the row.
            stmpDate = Replace(stmpDate, "-", ",", 1, -1, CompareMethod.Binary)
            oDaily.GetTotalWorkTimeByUserDate(objRst("gguid").Value.ToString(), stmpDate, fTotalTime, fTotalOverTime)
            If Not IsNumeric(fTotalTime) Then fTotalTime = 0
            If Not IsNumeric(fTotalOverTime) Then fTotalOverTime = 0
            ' The user's total for the day minus this entry's own time gives the time spent on
            ' other entries that day. For example, a total of 8 and 3 for this entry gives 5.
            oDaily.GetSumTimeFromWorkContent(objRst("tcguid").Value.ToString(), fTime, fOverTime)
            ' 这里必须先判断
            If Not IsNumeric(fTime) Then fTime = 0
            If Not IsNumeric(fOverTime) Then fOverTime = 0

            fOtherTime = fTotalTime - fTime
            fOtherOverTime = fTotalOverTime - fOverTime

            disname = objRst("name").Value.ToString()
            If disname = "" Or disname Is Nothing Then disname = "&nbsp;" Else disname = utils.HtmlEncode(disname)
            disuname = objRst("uname").Value.ToString()
            If disuname = "" Or disuname Is Nothing Then disuname = "&nbsp;" Else disuname = utils.HtmlEncode(disuname)
            dispname = objRst("pname").Value.ToString()
            If dispname = "" Or dispname Is Nothing Then dispname = "&nbsp;" Else dispname = utils.HtmlEncode(dispname)
            ' subTable holds this entry's work-content lines for the chosen work type. Each
            ' element is indexed 0 to 2 for the three work columns.
            subTable = oDaily.GetWorkcontentList2(tcguid, strWT)
            If IsArray(subTable) Then
            ' The entry's own cells span one row per work line. For example, UBound 2 means three
            ' lines, so rowSpan = 3.
            rowW = " rowSpan = " & UBound(subTable) + 1 & " "
          Else
            rowW = ""
          End If
            ' Checkstate X rows are red and Y rows are blue, and both get a tooltip with the
            ' checker's name and the check time. Any other state is drawn plainly with no tooltip.
            If objRst("checkstate").Value.ToString() = "X" Then
          sTitle = " title=""" & utils.getRes("pdaily_res", "msCHECK_MAN") & ":" & utils.HtmlEncode(utils.getUserValue(objRst("ucheck").value.ToString() & "", "uname")) & vbCrLf & utils.getRes("pdaily_res", "msCHECK_TIME") & ":" & objRst("datecheck").value.ToString() & """ "

          ' 获得具体用户列表数组
          GetList &= "<tr style=""color:red;"" class='" & strClassNm & "' id='td" & CStr(i) & "' OnMouseOver=""Hightlight_bg('td" & CStr(i) & "')"" OnMouseOut=""Restore_bg('td" & CStr(i) & "','" & strClassNm & "')"">" & vbCrLf
            Else
                If objRst("checkstate").Value.ToString() = "Y" Then
          sTitle = " title=""" & utils.getRes("pdaily_res", "msCHECK_MAN") & ":" & utils.HtmlEncode(utils.getUserValue(objRst("ucheck").value.ToString() & "", "uname")) & vbCrLf & utils.getRes("pdaily_res", "msCHECK_TIME") & ":" & objRst("datecheck").value.ToString() & """ "

          ' 获得具体用户列表数组
          GetList &= "<tr style=""color:blue;"" class='" & strClassNm & "' id='td" & CStr(i) & "' OnMouseOver=""Hightlight_bg('td" & CStr(i) & "')"" OnMouseOut=""Restore_bg('td" & CStr(i) & "','" & strClassNm & "')"">" & vbCrLf
                Else
                    sTitle = ""
                    GetList &= "<tr class='" & strClassNm & "' id='td" & CStr(i) & "' OnMouseOver=""Hightlight_bg('td" & CStr(i) & "')"" OnMouseOut=""Restore_bg('td" & CStr(i) & "','" & strClassNm & "')"">" & vbCrLf
                End If
            End If
          GetList &= "	<td " & rowW & " align=middle>" & disuname & "</td>" & vbCrLf
          GetList &= "	<td " & rowW & " align=middle><a href = ""drpt_showtask.aspx?action=&txtdatesel=" & stmpDate & "&uguid=" & objRst("gguid").Value.ToString() & """>" & sCDate & "</a></td>" & vbCrLf
          GetList &= "	<td " & rowW & " title = """ & sCaltype & """ align=left>" & dispname & "</td>" & vbCrLf
          GetList &= "	<td " & rowW & " title = """ & fullpath & """ align=left>" & disname & "</td>" & vbCrLf
          GetList &= "	<td " & rowW & " align=left>" & utils.HtmlEncode(objRst("pvname").Value.ToString() & "") & "&nbsp;</td>" & vbCrLf
          ' With no work lines, one cell spans the three work columns. Otherwise only the first
          ' line is placed in this row, and the Exit For stops after it.
          If rowW = "" Then 
            GetList = GetList & "	<td colSpan = 3>&nbsp;</td>" & vbCrLf
          Else

            For Each avalue In subTable
              GetList = GetList & "	<td>" & avalue(0) & "&nbsp;</td><td align = ""center"">" & avalue(1) & "</td><td>" & avalue(2) & "</td>" & vbCrLf
              Exit For
            Next
          End If
                attachfiles0 = objRst("attachfiles0").value.ToString() & ""
                ' attachfiles0 holds the attachment count. A "0" or empty value shows no clip
                ' icon.
                If attachfiles0 = "0" Or attachfiles0 = "" Then
          GetList &= "	<td " & rowW & " align=middle>" & lprocess & "</td>" & vbCrLf
        Else
          GetList &= "	<td " & rowW & " align=middle>" & lprocess & "[<img title='" & utils.getRes("pman_res", "attach_file_count") & utils.getRes("pub_res", "gsColonTip") & attachfiles0 & "' src='../images/clip.gif'>]</td>" & vbCrLf
        End If
          ' The state cell translates checkstate through the TCSTATE collection and carries the
          ' checker tooltip built above.
          GetList &= "	<td " & rowW & " " & sTitle & " align=middle>" & utils.getCollInfo("TCSTATE", objRst("checkstate").Value.ToString(), "") & "</td>" & vbCrLf
  
          ' The browse link passes the entry's ids, the other-entry times, the progress and the
          ' calendar type to drpt_edit in a popup window.
          GetList &= "	<td " & rowW & " align=middle><a href = ""javascript:openwin800('drpt_edit.aspx?action=browse&thedate=" & stmpDate & "&uguid=" & objRst("gguid").Value.ToString() & "&pguid=" & spname & "&tguid=" & objRst("tguid").Value.ToString() & "&parenttguid=" & objRst("gguidp").Value.ToString() & "&tcguid=" & objRst("tcguid").Value.ToString() & "&fOtherTime=" & utils.SFormatNumber(fOtherTime) & "&fOtherOverTime=" & utils.SFormatNumber(fOtherOverTime) & "&progress=" & objRst("daily_progress").Value.ToString() & "&caltype=" & objRst("caltype").Value.ToString() & "');"">" & utils.getRes("pdaily_res", "ptDRPT_BROWSE") & "</a></td>" & vbCrLf

          ' Editing is offered only for the logged-in user's own entries in state N or X. Every
          ' other entry gets greyed-out text instead of a link.
          If (objRst("checkstate").Value.ToString() = "N" Or objRst("checkstate").Value.ToString() = "X") And objRst("uguid").Value.ToString() = utils.getLoginInfo("gguid") Then
            GetList = GetList & "	<td " & rowW & " align=middle><a href = ""javascript:openwin800('drpt_edit.aspx?action=edit&thedate=" & stmpDate & "&uguid=" & objRst("gguid").Value.ToString() & "&pguid=" & spname & "&tguid=" & objRst("tguid").Value.ToString() & "&parenttguid=" & objRst("gguidp").Value.ToString() & "&tcguid=" & objRst("tcguid").Value.ToString() & "&fOtherTime=" & utils.SFormatNumber(fOtherTime) & "&fOtherOverTime=" & utils.SFormatNumber(fOtherOverTime) & "&progress=" & objRst("daily_progress").Value.ToString() & "&caltype=" & objRst("caltype").Value.ToString() & "');"">" & utils.getRes("pdaily_res", "ptDRPT_MODIFY") & "</a></td>" & vbCrLf
          Else
            GetList = GetList & "	<td " & rowW & " align=middle ><font color = ""gray"">" & utils.getRes("pdaily_res", "ptDRPT_MODIFY") & "</font></td>" & vbCrLf
          End If

          GetList = GetList & "</tr>" & vbCrLf
                ' Each remaining work line gets its own row with the same colour, class and id as
                ' the entry row, so highlighting applies to all of them. ii skips the first line,
                ' which is already rendered.
                ii = 0
                If rowW <> "" Then
                    For Each avalue In subTable
                        If ii <> 0 Then
                            If objRst("checkstate").Value.ToString() = "X" Then
                                GetList = GetList & "<tr style=""color:red;"" class='" & strClassNm & "' id='td" & CStr(i) & "' OnMouseOver=""Hightlight_bg('td" & CStr(i) & "')"" OnMouseOut=""Restore_bg('td" & CStr(i) & "','" & strClassNm & "')"">" & vbCrLf
                            Else
                                If objRst("checkstate").Value.ToString() = "Y" Then
                                    GetList = GetList & "<tr style=""color:blue;"" class='" & strClassNm & "' id='td" & CStr(i) & "' OnMouseOver=""Hightlight_bg('td" & CStr(i) & "')"" OnMouseOut=""Restore_bg('td" & CStr(i) & "','" & strClassNm & "')"">" & vbCrLf
                                Else
                                    GetList = GetList & "<tr class='" & strClassNm & "' id='td" & CStr(i) & "' OnMouseOver=""Hightlight_bg('td" & CStr(i) & "')"" OnMouseOut=""Restore_bg('td" & CStr(i) & "','" & strClassNm & "')"">" & vbCrLf
                                End If
                            End If

                            GetList = GetList & "	<td>" & avalue(0) & "&nbsp;</td><td align = ""center"">" & avalue(1) & "</td><td>" & avalue(2) & "</td></tr>" & vbCrLf

                        End If
                        ii = ii + 1
                    Next
                End If
        End If
        ' The recordset always advances, including past entries that were filtered out by project
        ' above.
        objRst.movenext()
      Next
    End If
  End Sub
End Class
