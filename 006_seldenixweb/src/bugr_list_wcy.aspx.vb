Option Strict Off
Option Explicit On
Imports seldenix.common.utils
Imports seldenix.common.db
''' <summary>
''' Lists the defect reports (bugr rows) of one project that are in the WCY state, through the
''' shared GridPage grid in listlib. Page_Load builds the filters, a count query and a joined
''' select, then binds the result to the grid. getTdFieldValue and WGGetMessageContent read the
''' current row from listlib.goWGRecordSet.
''' </summary>
Public Class bugr_list_wcy
  Inherits seldenix.business.bugr

  ''' <summary>
  ''' msPGuid is the project being listed. msUGuid is the logged-in user's gguid, used to narrow
  ''' rows when the user lacks the browse-all permission.
  ''' </summary>
  Public msPGuid, msUGuid, msPName '当前项目Guid and Name
  Public sKeyWord
  Public sState, sVGuid, sWUGuid, sUGuid
  ''' <summary>
  ''' These fields are untyped, so they are Object under Option Strict Off. mlngTotalRds holds the
  ''' result of the count query and is handed to the grid with the record set; objRst is released
  ''' once it is bound.
  ''' </summary>
  Public strSQL, strWhere, strOrderBy, mlngTotalRds, objRst
  ''' <summary>
  ''' Comma-separated gguids of the rows rendered in the box view, appended by getTdFieldValue.
  ''' While it is still empty, the first id is added without a leading comma.
  ''' </summary>
  Public sGuidListString
  ''' <summary>
  ''' One grid instance shared by Page_Load and both cell functions, so they all see the same
  ''' current row and show type.
  ''' </summary>
  Public listlib As New seldenix.common.GridPage
#Region " Web 窗体设计器生成的代码 "

  '该调用是 Web 窗体设计器所必需的。
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

  End Sub

  Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
    'CODEGEN: Web 窗体设计器要求该调用。
    '不要使用代码编辑器修改它。
    InitializeComponent()
  End Sub

#End Region

  Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    'Put user code to initialize the page here
    Call seldenix.common.utils.WriteAspHeader()
    ' The login check and the user's gguid come first, because msUGuid feeds the own-reports
    ' filter below.
    Call seldenix.common.utils.LoginCheck()
    msUGuid = seldenix.common.utils.getLoginInfo("gguid")

    ' The project id is taken from the pguid parameter, then getLastPCd, then curpguid. Appending
    ' "" turns a missing query parameter (Nothing) into an empty string so that the = "" tests
    ' work.
    msPGuid = Me.Request.QueryString("pguid") & ""
    If msPGuid = "" Then
      msPGuid = seldenix.common.utils.getLastPCd
    End If
    If msPGuid = "" Then
      msPGuid = Trim(Me.Request.QueryString("curpguid"))
    End If
    ' The permission check needs the resolved project id, so it runs only after the fallbacks
    ' above.
    seldenix.common.utils.NoPermEnd(msPGuid, "bugr_bbrow")

    msPName = seldenix.common.utils.getProjValue(msPGuid, "pname")

    ' Each filter is read with & "", so an absent parameter reaches WGAddSearch as an empty string
    ' rather than Nothing.
    sKeyWord = Request.QueryString("kwd") & ""
    sState = Request.QueryString("sstate") & ""
    sVGuid = Request.QueryString("vguid") & ""  '查寻指定接口人的缺陷
    sWUGuid = Request.QueryString("workuguid") & ""
    sUGuid = Request.QueryString("uguid") & ""   '缺陷报出人

    ' Grid setup and its request parameters are handled before any search criterion or column is
    ' added.
    Call listlib.WGInit()
    Call listlib.WGParamParse()

    Call bugr_edit_init(msPGuid, seldenix.common.utils.getLoginInfo("gguid"), "frmsearch", "../", Me)
    ' Capacity 8 matches the most criteria added below: seven fixed calls plus the optional
    ' own-user filter.
    Call listlib.WGResetSearchArray(8)
    ' One keyword is matched against both the code and the outline columns.
    Call listlib.WGAddSearch("bugrcd,bugroutline", "nkeyword", sKeyWord, "")
    Call listlib.WGAddSearch("state", "text", sState, "")
    Call listlib.WGAddSearch("vguid", "text", sVGuid, "")
    Call listlib.WGAddSearch("workuguid", "text", sWUGuid, "")
    Call listlib.WGAddSearch("bugr.uguid", "text", sUGuid, "")
    Call listlib.WGAddSearch("bugr.pguid", "text", msPGuid, "")
    ' This fixed criterion on state applies regardless of the sstate parameter, so the list is
    ' limited to WCY reports on top of any user-chosen state.
    Call listlib.WGAddSearch("state", "instr", "WCY", "")  '21980 只显示 WCY 的
    ' Users without bugr_ballbrow get an extra criterion that keeps only reports whose uguid
    ' equals their own gguid.
    If Not (seldenix.common.utils.getPerm(msPGuid, "bugr_ballbrow")) Then
      '没有所有人的浏览权限，只能浏览自己的
      Call listlib.WGAddSearch("uguid", "text", msUGuid, "")
    End If

    ' The criteria collected above become a WHERE fragment. An empty fragment means no where
    ' clause is added to either query.
    strWhere = listlib.WGBuildSearchSQL(strWhere)
    ' By default the newest reports come first.
    strOrderBy = listlib.WGBuildOrderBySQL("bugr.btime desc", "bugr.btime desc")

    ' The count query runs against bugr alone with the same WHERE fragment, so its total matches
    ' the rows of the joined select below.
    strSQL = "select count(gguid) from bugr "
    If strWhere <> "" Then strSQL = strSQL & " where " & strWhere
    mlngTotalRds = seldenix.common.db.getSQLCount2("", strSQL)

    ' The select list must contain every field read by the column definitions and getTdFieldValue,
    ' including gguid, attachfiles0, lockuguid, locktime and the pause fields.
    strSQL = "SELECT bugr.gguid, bugr.bugrcd, bugr.bugroutline, bugr.state, bugr.btime,bugr.attachfiles0,"
    strSQL = strSQL & "bugr.projphase, bugr.testlanguage, bugr.reshow, bugr.hardenv, bugr.softenv,"
    strSQL = strSQL & "bugr.bugrdesc, bugr.finduser, bugr.finddate, bugr.custguid, bugr.chkrguid,"
    strSQL = strSQL & "bugr.checkresult, bugr.checkuguid, bugr.checktime, bugr.willdate, bugr.bugrcauseuser,"
    strSQL = strSQL & "bugr.bugrcausestyle, bugr.resolvetype, bugr.workuguid, bugr.worktime, bugr.closeuguid,"
    strSQL = strSQL & "bugr.closetime, bugr.resolvedesc, bugr.vguidchange,bugr.pguid,"
    strSQL = strSQL & " bugr.udf1,bugr.udf2,bugr.udf3,bugr.udf4,bugr.udf5,bugr.udf6,bugr.udf7,bugr.udf8,"
    strSQL = strSQL & "bugr.mguid, sys_project.pname, sys_pver.pvname, sys_pmodule.pmname, bugr.bugrtp,"
    strSQL = strSQL & " bugr.priority, bugr.severity, sys_user.uname, sys_user.gguid as uguid, worker.uname as workername,"
    strSQL = strSQL & " bugr.lockuguid, bugr.locktime, bugr.pausestate, bugr.pauseuguid,bugr.pausetime"
    ' Correlated subqueries count the check and requirement records linked to each report; a
    ' report with none yields 0.
    strSQL = strSQL & " ,(SELECT COUNT(chkr.gguid)  FROM chkr WHERE chkr.bugrguid = bugr.gguid) AS chkrcount"
    strSQL = strSQL & " ,(SELECT COUNT(reqr.gguid)  FROM reqr WHERE reqr.bugrguid = bugr.gguid) AS reqrcount"
    ' Left joins keep a report even when its module, project, version, reporter or solver record
    ' is missing; those columns are then null. sys_user is joined twice, aliased as worker for the
    ' solver.
    strSQL = strSQL & " FROM (((((bugr LEFT JOIN sys_pmodule ON bugr.mguid = sys_pmodule.gguid) "
    strSQL = strSQL & " LEFT JOIN sys_project ON bugr.pguid = sys_project.gguid)"
    strSQL = strSQL & " LEFT JOIN sys_pver ON bugr.vguid = sys_pver.gguid)"
    strSQL = strSQL & " LEFT JOIN sys_user ON bugr.uguid = sys_user.gguid)"
    strSQL = strSQL & " LEFT JOIN sys_user as worker ON bugr.workuguid = worker.gguid)"


    If strWhere <> "" Then
      strSQL = strSQL & " where " & strWhere
    End If
    If strOrderBy <> "" Then strSQL = strSQL & " order by " & strOrderBy

    ' Any nonzero return from OpenDbRst is treated as failure: a localized error is written and
    ' the response ends before the grid is built.
    If (OpenDbRst("", strSQL, objRst, False) <> 0) Then
      Response.Write(getRes("pub_res", "gsDataBaseError"))
      Response.End()
    End If
    ' The browse is logged only after the query opened.
    Call WriteLog2("BUGR", getRes("bugr_res", "ptLOG_BA"), 1, "")

    ' The box view adds exactly 12 columns, the ones below up to worktime. Other show types add 22
    ' more (34 in total) plus the UDF columns, hence capacity 40.
    If listlib.gsWGShowType = "" Then
      Call listlib.WGResetColumnArray(12)   '盒型
    Else
      Call listlib.WGResetColumnArray(40)
    End If
    ' Each column marked callb here has a matching case in getTdFieldValue, and each msguser
    ' column (uname, workername) has one in WGGetMessageContent; add the cases when adding such a
    ' column.
    Call listlib.WGAddColumn("state", "callb", "bugr.state", getRes("bugr_res", "ptBUGR_CURSTATE"), "5%", "center", "noWrap")
    Call listlib.WGAddColumn("bugrcd", "callb", "bugr.bugrcd", getRes("bugr_res", "ptBUGR_CODE"), "10%", "center", "noWrap")
    Call listlib.WGAddColumn("bugroutline", "callb", "bugr.bugroutline", getRes("bugr_res", "ptOutline"), "30%", "left", "")
    Call listlib.WGAddColumn("pvname", "", "sys_pver.pvname", getRes("ptest_res", "ptVER_VALID"), "10%", "center", "noWrap")
    Call listlib.WGAddColumn("priority", "info:PRIORITY", "bugr.priority", getRes("ptest_res", "ptALL_PRIORITY"), "10%", "center", "noWrap")

    Call listlib.WGAddColumn("severity", "info:SEVERITY", "bugr.severity", getRes("ptest_res", "ptALL_SEVERITY"), "10%", "center", "noWrap")
    '查看相关检查单
    Call listlib.WGAddColumn("chkrcount", "callb", "chkrcount", getRes("reqr_res", "RELATECHKR"), "5%", "center", "noWrap")
    '查看相关需求单
    Call listlib.WGAddColumn("reqrcount", "callb", "reqrcount", getRes("reqr_res", "RELATEREQR"), "5%", "center", "noWrap")
    Call listlib.WGAddColumn("uname", "msguser", "sys_user.uname", getRes("bugr_res", "ptREPORT_MAN"), "5%", "center", "noWrap")
    Call listlib.WGAddColumn("btime", "callb", "bugr.btime", getRes("bugr_res", "ptBUGR_ADDDATE"), "10%", "center", "noWrap")

    Call listlib.WGAddColumn("workername", "msguser", "workername", getRes("ptest_res", "ptSolver"), "5%", "center", "noWrap")
    Call listlib.WGAddColumn("worktime", "callb", "bugr.worktime", getRes("ptest_res", "ptSolveTime"), "10%", "center", "noWrap")

    ' The detailed columns are added only for a nonempty show type, through WGAddColumn2 with a
    ' trailing "N".
    If listlib.gsWGShowType <> "" Then
      Call listlib.WGAddColumn("projphase", "info:PROJPHASE", "bugr.projphase", getRes("ptest_res", "ptC_ProjPhase"), "5%", "center", "noWrap")
      Call listlib.WGAddColumn2("testlanguage", "info:prm_language", "bugr.testlanguage", getRes("bugr_res", "ptLANGUAGE_ENVI"), "5%", "center", "noWrap", "N")
      Call listlib.WGAddColumn2("reshow", "info:pREAPPEAR", "bugr.reshow", getRes("bugr_res", "ptSHOW_AGAIN"), "5%", "center", "noWrap", "N")
      Call listlib.WGAddColumn2("hardenv", "", "bugr.hardenv", getRes("bugr_res", "ptHARD_ENVI"), "5%", "center", "noWrap", "N")
      Call listlib.WGAddColumn2("softenv", "", "bugr.softenv", getRes("bugr_res", "ptSOFT_ENVI"), "5%", "center", "noWrap", "N")
      Call listlib.WGAddColumn2("bugrdesc", "decode", "bugr.bugrdesc", getRes("bugr_res", "ptERROR"), "5%", "center", "noWrap", "N")
      Call listlib.WGAddColumn2("finduser", "", "bugr.finduser", getRes("ptest_res", "ptB_FINDUSER"), "5%", "center", "noWrap", "N")
      Call listlib.WGAddColumn2("finddate", "callb", "bugr.finddate", getRes("ptest_res", "ptB_FINDDATE"), "5%", "center", "noWrap", "N")
      Call listlib.WGAddColumn2("custguid", "cust", "bugr.custguid", getRes("bugr_res", "ptBUGR_CUSTOMER"), "5%", "center", "noWrap", "N")
      Call listlib.WGAddColumn2("chkrguid", "chkr", "bugr.chkrguid", getRes("bugr_res", "ptBUGR_CHKR"), "5%", "center", "noWrap", "N")
      Call listlib.WGAddColumn2("checkresult", "", "bugr.checkresult", getRes("ptest_res", "pt_MEMO_CONF"), "5%", "center", "noWrap", "N")
      Call listlib.WGAddColumn2("checkuguid", "user", "bugr.checkuguid", getRes("bugr_res", "ptBUGR_CONF_MAN"), "5%", "center", "noWrap", "N")
      Call listlib.WGAddColumn2("checktime", "callb", "bugr.checktime", getRes("bugr_res", "ptQUE_TIME"), "5%", "center", "noWrap", "N")
      Call listlib.WGAddColumn2("willdate", "callb", "bugr.willdate", getRes("mytask_res", "ptMYTSK_PREDATE"), "5%", "center", "noWrap", "N")
      Call listlib.WGAddColumn2("bugrcauseuser", "user", "bugr.bugrcauseuser", getRes("mytask_res", "ptMYTSK_CHARGEMAN"), "5%", "center", "noWrap", "N")
      Call listlib.WGAddColumn2("bugrcausestyle", "info:pBUGSTYLE", "bugr.bugrcausestyle", getRes("bugr_res", "ptBUGR_STYLE"), "5%", "center", "noWrap", "N")
      Call listlib.WGAddColumn2("resolvetype", "info:pRESOLVETYPE", "bugr.resolvetype", getRes("ptest_res", "ptSolveType"), "5%", "center", "noWrap", "N")
      Call listlib.WGAddColumn2("workuguid", "user", "bugr.workuguid", getRes("ptest_res", "ptSolver"), "5%", "center", "noWrap", "N")
      Call listlib.WGAddColumn2("closeuguid", "user", "bugr.closeuguid", getRes("ptest_res", "ptCloser"), "5%", "center", "noWrap", "N")
      Call listlib.WGAddColumn2("closetime", "callb", "bugr.closetime", getRes("ptest_res", "ptCloseTime"), "5%", "center", "noWrap", "N")
      Call listlib.WGAddColumn2("resolvedesc", "", "bugr.resolvedesc", getRes("ptest_res", "ptSolveSchedule"), "5%", "center", "noWrap", "N")
      Call listlib.WGAddColumn2("vguidchange", "pver", "bugr.vguidchange", getRes("bugr_res", "ptBg_Chtover"), "5%", "center", "noWrap", "N")
      Call listlib.WGAddUDFColumns(msPGuid, "bugr", "BUGR", "N") '注意这里backfield参数传入了“N”，不能合并在WGADDCOLUMN里
    End If
    ' The total from the count query goes to the grid along with the record set.
    Call listlib.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)
    objRst = Nothing
    ' When WGExport returns True, the response is ended so no page markup follows the exported
    ' output.
    If listlib.WGExport(False) Then Response.End()

  End Sub
  '写缺陷报告的函数
  Function getTdFieldValue(ByVal aField)
    ' sRtn starts Empty. In the worktime and btime cases, concatenating it with the formatted time
    ' yields just the time.
    Dim sRtn
    ' This module id is passed to writeOnContextEvent for the code link.
    Dim k_strModuleID As Integer = 228
    Dim sField
    ' aField(0) is the column key, the first argument given to WGAddColumn.
    sField = aField(0)

    Select Case sField
      ' These four dates use FmtTime100 in every view, unlike btime and worktime.
      Case "finddate", "checktime", "willdate", "closetime"
        sRtn = FmtTime100(listlib.goWGRecordSet(sField).Value.ToString)
      Case "worktime"
        ' Non-box views use FmtTime100; the box view uses FmtTime2.
        If listlib.gsWGShowType <> "" Then
          sRtn = sRtn & FmtTime100(listlib.goWGRecordSet("worktime").Value.ToString)
        Else
          sRtn = sRtn & FmtTime2(listlib.goWGRecordSet("worktime").Value.ToString)
        End If
      Case "btime"
        If listlib.gsWGShowType <> "" Then
          sRtn = sRtn & FmtTime100(listlib.goWGRecordSet("btime").Value.ToString)
        Else
          sRtn = sRtn & FmtTime2(listlib.goWGRecordSet("btime").Value.ToString)
        End If
      ' Export views get the state's text from PBUGRSTATE; the box view gets image HTML built from
      ' the state plus the lock and pause fields.
      Case "state"
        If listlib.gsWGShowType <> "" Then
          sRtn = getCollInfo("PBUGRSTATE", listlib.goWGRecordSet(sField).Value.ToString, "")
        Else
          sRtn = getStateImgHtml("PBUGRSTATE", _
          listlib.goWGRecordSet(sField).Value.ToString, _
          listlib.goWGRecordSet("lockuguid").Value.ToString, _
          listlib.goWGRecordSet("locktime").Value.ToString, _
          listlib.goWGRecordSet("pausestate").Value.ToString, _
          listlib.goWGRecordSet("pauseuguid").Value.ToString, _
          listlib.goWGRecordSet("pausetime").Value.ToString)
        End If
      Case "bugrcd"
        ' The action list is derived from this row's state, pause and lock values and is fed to
        ' the context-menu attributes below.
        Dim sActionList As String = wkslib.WKSGetActionList(msPGuid, "", _
        listlib.goWGRecordSet("gguid").Value.ToString, _
        listlib.goWGRecordSet("state").Value.ToString, _
        listlib.goWGRecordSet("pausestate").Value.ToString, _
        listlib.goWGRecordSet("pauseuguid").Value.ToString, _
        listlib.goWGRecordSet("lockuguid").Value.ToString, False)
        If listlib.gsWGShowType <> "" Then
          sRtn = listlib.goWGRecordSet(sField).Value
        Else
          ' The link passes the grid row counter giWGTRCount and the report gguid to
          ' showdetailbugr.
          sRtn = "<a href=""javascript:showdetailbugr(" & listlib.giWGTRCount & ", '" & listlib.goWGRecordSet("gguid").Value.ToString & "');"""

          ' The CType cast throws at run time if this page is not a ProjectParamsPage.
          sRtn = sRtn & CType(Me, seldenix.business.ProjectParamsPage).writeOnContextEvent(listlib.giWGTRCount, "bugr", listlib.goWGRecordSet("gguid").Value.ToString, listlib.goWGRecordSet("state").Value.ToString, k_strModuleID, sActionList) & " alt="""
          sRtn = sRtn & getRes("bugr_res", "ptMsgViewDetail")
          ' The code is HTML-encoded before it goes inside the anchor.
          sRtn = sRtn & """>" & HtmlEncode(listlib.goWGRecordSet(sField).Value.ToString)
          sRtn = sRtn & "</a>"
          '----------是否有附件-----
          If listlib.goWGRecordSet("attachfiles0").Value > 0 Then sRtn = sRtn & "<img src=../images/clip.gif>"
          ' The list grows only in the box view; after rows with gguids A and B it is "A,B".
          If sGuidListString <> "" Then
            sGuidListString = sGuidListString & ","
          End If
          sGuidListString = sGuidListString & listlib.goWGRecordSet("gguid").Value.ToString & ""
        End If
      Case "bugroutline"
        ' CSV gets raw text and other exports get encoded text. The box view shows a 50-character
        ' brief with the full encoded outline in the title tooltip.
        If listlib.gsWGShowType = "CSV" Then
          sRtn = listlib.goWGRecordSet(sField).Value.ToString
        ElseIf listlib.gsWGShowType <> "" Then
          sRtn = HtmlEncode(listlib.goWGRecordSet(sField).Value.ToString)
        Else
          sRtn = "<font title=""" & HtmlEncode(listlib.goWGRecordSet(sField).Value.ToString) & """>"
          sRtn = sRtn & GetBrief(HtmlEncode(listlib.goWGRecordSet(sField).Value.ToString & ""), 50)
          sRtn = sRtn & "</font>"
        End If
      Case "chkrcount"
        ' Exports show the plain count; the box view wraps it in a link to showdetailbugr2 with
        ' the row counter and gguid.
        If listlib.gsWGShowType <> "" Then
          sRtn = listlib.goWGRecordSet(sField).Value.ToString
        Else
          sRtn = "<a href=""javascript:showdetailbugr2(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.ToString & "');"" "
          sRtn = sRtn & "title=""" & getRes("reqr_res", "RELATECHKR_tips") & """>"
          sRtn = sRtn & listlib.goWGRecordSet(sField).Value.ToString           '-----目前只是显示静态的-------
          sRtn = sRtn & "</a>"
        End If
      Case "reqrcount"
        ' The same as chkrcount, but the link goes to showdetailbugr3 for related requirements.
        If listlib.gsWGShowType <> "" Then
          sRtn = listlib.goWGRecordSet(sField).Value.ToString
        Else
          sRtn = "<a href=""javascript:showdetailbugr3(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.ToString & "');"" "
          sRtn = sRtn & "title=""" & getRes("reqr_res", "RELATEREQR_tips") & """>"
          sRtn = sRtn & listlib.goWGRecordSet(sField).Value.ToString           '-----目前只是显示静态的-------
          sRtn = sRtn & "</a>"
        End If
      ' Any other key renders as an empty cell.
      Case Else
        sRtn = ""
    End Select
    getTdFieldValue = sRtn
  End Function
  ''' <summary>
  ''' Fills the ByRef recipient, title and link for a message to the current row's reporter (uname)
  ''' or solver (workername). Other keys leave the arguments untouched.
  ''' </summary>
  Function WGGetMessageContent(ByVal aField, ByRef sUguid, ByRef sTitle, ByRef sContent, ByRef sURL)
    Select Case aField(0)
      Case "uname"
        sUguid = listlib.goWGRecordSet("uguid").Value.ToString
        sTitle = getRes("bug_res", "MSGBUG") & listlib.goWGRecordSet("bugrcd").Value.ToString
        ' The link targets the report detail frame by gguid and carries the project id URL-encoded
        ' as lastpcd.
        sURL = "pprm/bugr_detail_frame.aspx?bguid=" & listlib.goWGRecordSet("gguid").Value & "&lastpcd=" & SUrlEnc(msPGuid)
      Case "workername"
        sUguid = listlib.goWGRecordSet("workuguid").Value.ToString
        sTitle = getRes("bug_res", "MSGBUG") & listlib.goWGRecordSet("bugrcd").Value.ToString
        sURL = "pprm/bugr_detail_frame.aspx?bguid=" & listlib.goWGRecordSet("gguid").Value & "&lastpcd=" & SUrlEnc(msPGuid)
    End Select
  End Function

End Class
