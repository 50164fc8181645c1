Imports seldenix.common

''' <summary>
''' Page that lists check-report work items for the current project and lets the assigned tester
''' submit or update pass results for several rows at once. A batch post is applied first, and the
''' list is then rebuilt and bound to listlib.
''' </summary>
Public Class chkr_list_test_nw : Inherits seldenix.business.CheckFormSetup   ' 改变Inherits类型时，请同时修改aspx文件Inherits属性


   ''' <summary>
   ''' Project guid. It is taken from the pguid query value, then from utils.getLastPCd, and finally
   ''' from the curpguid query value, stopping at the first one that is not empty.
   ''' </summary>
   Public msPGuid
   ''' <summary>
   ''' Login user's gguid. Only rows whose task testuguid equals this value can be changed, and it
   ''' is written into chkr_result.uguid.
   ''' </summary>
   Public msUGuid
   Public msPName
   Public sKeyWord
   ''' <summary>
   ''' sState holds two values in turn: the per-row workflow state during the batch loop, and later
   ''' the sstate form filter.
   ''' </summary>
   Public sState, sVGuid, sTiid, sMGuid, swkuguid
   Public strSQL, strWhere, strOrderBy
   Public mlngTotalRds
   ''' <summary>
   ''' The two list strings collect comma-separated chkr and task guids while cells are rendered in
   ''' getTdFieldValue.
   ''' </summary>
   Public objRst, sGuidListString, sPlanGuidListString
   Public listlib As New seldenix.common.GridPage
   Public sIfBatch, strIsok, sIsOk, sSel, sGuids, sTestResult As String
   ''' <summary>
   ''' arrIds holds one chkSel value split on '|': index 0 is the works guid, 1 the task guid, 2 the
   ''' chkr guid and 3 the chkr_result guid, matching the checkbox value built in getTdFieldValue.
   ''' </summary>
   Public arrIsok, arrSel, arrIds As System.Array
   Public iLoop As Integer
   Public sIsSubmit As String

#Region " Web Form 设计器生成的代码 "

   '该调用是 Web 窗体设计器所必需的。
   <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

   End Sub
   Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
      '如果使用设计器，请不要删除或修改下面一句。
      InitializeComponent()
   End Sub

#End Region

   ''' <summary>
   ''' Applies a batch submit if one was posted, then builds the search filter, count query and data
   ''' query, defines the columns, and binds the recordset to listlib for display or export.
   ''' </summary>
   Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

      Call utils.WriteAspHeader()
      Call utils.LoginCheck()

      msUGuid = utils.getLoginInfo("gguid")
      msPGuid = Me.Request.QueryString("pguid") & ""
      If msPGuid = "" Then msPGuid = utils.getLastPCd()
      If msPGuid = "" Then msPGuid = Trim(Me.Request.QueryString("curpguid"))
      ' The permission check for chkr_cbrow runs before any form data is read or any row is
      ' written.
      Call utils.NoPermEnd(msPGuid, "chkr_cbrow")
      msPName = utils.getProjValue(msPGuid, "pname")


      Call chkr_test_init(msPGuid, msUGuid, "frmBatchReport", "../", Me)
      sTestResult = Me.Request.Form("testresult") & ""
      sIfBatch = Me.Request.QueryString("IfBatch") & ""
      ' Same-named checkboxes post their checked values joined by commas, so this holds every
      ' works guid whose pass box was ticked.
      strIsok = Me.Request.Form("chkIsOk") & ""

      sSel = Me.Request.Form("chkSel") & ""   '取得所选记录

      sIsSubmit = Me.Request.Form("issubmit") & ""   '是否为提交

      ' An empty chkSel still splits into one empty element, so the loop runs once and skips it
      ' through the empty check.
      Me.arrSel = sSel.Split(","c)

      ' Rows are written only when both the issubmit form flag and the IfBatch query flag are Y;
      ' otherwise the page only lists.
      If sIsSubmit = "Y" And sIfBatch = "Y" Then

         For iLoop = 0 To UBound(arrSel, 1)    '用循环更新所有的记录为现在的状态

            Me.sGuids = Me.arrSel(iLoop)
            If Me.sGuids <> "" Then

               Me.arrIds = sGuids.Split("|"c)
               ' This is a substring test against the whole posted pass list. For example, with
               ' chkIsOk "A1,B2" and works guid "B2", sIsOk becomes Y.
               If InStr(strIsok, arrIds(0)) > 0 Then
                  sIsOk = "Y"
               Else
                  sIsOk = "N"
               End If

               ' Reads the work item's current state and the tester assigned to its task, so the
               ' row can be checked against the login user.
               Me.strSQL = "select w.state, t.testuguid from prm_works w left join prm_task t on w.tguid=t.gguid where w.gguid='" & Replace(arrIds(0), "'", "''") & "'"
               If seldenix.common.db.OpenDbRst("", Me.strSQL, Me.objRst, False) <> 0 Then
                  Me.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
                  Me.Response.End()
               End If
               ' A missing row or a different tester blanks the state, so no Case below matches
               ' and nothing is updated, though the log call still runs.
               If Me.objRst.EOF Then
                  Me.sState = ""
               ElseIf Me.objRst(1).value.ToString <> msUGuid Then
                  Me.sState = ""
               Else
                  Me.sState = Me.objRst(0).value.ToString
               End If

               Select Case Me.sState
                  ' State P is a first submission: it uses the REPORT_SUBMIT action and stamps
                  ' btime.
                  Case "P"
                     Call Me.WorkflowLibrary.WKSChangeReportState("chkr", "chkr_result", Me.msPGuid, arrIds(2), arrIds(0), "P", "REPORT_SUBMIT", "W_P_N", "Y", sTestResult, "")
                     Me.strSQL = "update chkr_result set testresult='" & Replace(sTestResult, "'", "''") & "',isok='" & sIsOk & "',uguid='" & msUGuid & "',btime=" & utils.SDateTimeEnc(Now()) & _
                                 " where gguid='" & Replace(arrIds(3), "'", "''") & "' and wguid='" & Replace(arrIds(0), "'", "''") & "'"
                     Call seldenix.common.db.ExecuteSQL("", Me.strSQL)

                  ' States N and W are modifications: they use REPORT_MODIFY and stamp mtime
                  ' instead of btime, and otherwise run the same update.
                  Case "N"
                     Call Me.WorkflowLibrary.WKSChangeReportState("chkr", "chkr_result", Me.msPGuid, arrIds(2), arrIds(0), "N", "REPORT_MODIFY", "W_N_N", "Y", sTestResult, "")
                     Me.strSQL = "update chkr_result set testresult='" & Replace(sTestResult, "'", "''") & "',isok='" & sIsOk & "',uguid='" & msUGuid & "',mtime=" & utils.SDateTimeEnc(Now()) & _
                                 " where gguid='" & Replace(arrIds(3), "'", "''") & "' and wguid='" & Replace(arrIds(0), "'", "''") & "'"
                     Call seldenix.common.db.ExecuteSQL("", Me.strSQL)

                  Case "W"
                     Call Me.WorkflowLibrary.WKSChangeReportState("chkr", "chkr_result", Me.msPGuid, arrIds(2), arrIds(0), "W", "REPORT_MODIFY", "W_W_N", "Y", sTestResult, "")
                     Me.strSQL = "update chkr_result set testresult='" & Replace(sTestResult, "'", "''") & "',isok='" & sIsOk & "',uguid='" & msUGuid & "',mtime=" & utils.SDateTimeEnc(Now()) & _
                                 " where gguid='" & Replace(arrIds(3), "'", "''") & "' and wguid='" & Replace(arrIds(0), "'", "''") & "'"
                     Call seldenix.common.db.ExecuteSQL("", Me.strSQL)

               End Select

               ' Logged for every non-empty selected row, whether or not a Case matched.
               Call utils.WriteLog2("CHKR", ptLOG_C4, 3, arrIds(0))

            End If
         Next
      End If
      ' Search inputs are read after the batch loop, so the sState value from the loop is
      ' overwritten here.
      Me.sKeyWord = Me.Request.Form("kwd") & ""
      Me.sState = Me.Request.Form("sstate") & ""
      Me.sVGuid = Me.Request.Form("vguid") & "" '取得版本条件，用于自定义搜索
      Me.sTiid = Me.Request.Form("tiid") & ""
      Me.swkuguid = Me.Request.Form("wkuguid") & ""
      ' WGInit and WGParamParse run before any search or column is added to listlib.
      Call listlib.WGInit()
      Call listlib.WGParamParse()
      Call chkr_edit_init(utils.getLastPCd(), utils.getLoginInfo("gguid"), "frmBatchReport", "../", Me)
      ' The array is sized for nine criteria, and exactly nine WGAddSearch calls follow it.
      Call listlib.WGResetSearchArray(9)
      Call listlib.WGAddSearch("chkrcd,chkroutline", "nkeyword", Me.sKeyWord, "")
      Call listlib.WGAddSearch("w.state", "text", Me.sState, "")
      Call listlib.WGAddSearch("t.vguid", "text", Me.sVGuid, "")
      Call listlib.WGAddSearch("t.gguid", "text", Me.sTiid, "")
      ' With no uguid query value, users holding chkr_callbrow filter by the chosen wkuguid and
      ' other users see only their own rows. With uguid present, the filter is always the login
      ' user.
      If Me.Request.QueryString("uguid") = "" Then
         If utils.getPerm(Me.msPGuid, "chkr_callbrow") Then
            Call listlib.WGAddSearch("testuguid", "text", Me.swkuguid, "")
         Else
            Call listlib.WGAddSearch("testuguid", "text", Me.msUGuid, "")
         End If
      Else
         Call listlib.WGAddSearch("testuguid", "text", Me.msUGuid, "")
      End If

      Call listlib.WGAddSearch("t.pguid", "text", msPGuid, "")
      Call listlib.WGAddSearch("w.tasktp", "ntext", "CHKR", "")
      ' The works state filter uses P, N and W, the same three states the batch loop handles, and
      ' the task state filter uses P and Y.
      Call listlib.WGAddSearch("w.state", "instr", "NWP", "")
      Call listlib.WGAddSearch("t.state", "instr", "PY", "")

      Me.strWhere = listlib.WGBuildSearchSQL(Me.strWhere)

      ' This runs after the where clause is built, so it changes swkuguid for the rest of the page
      ' but not the filter.
      If Me.swkuguid = "" And Me.Request.QueryString("uguid") <> "" Then
         Me.swkuguid = Me.msUGuid
      End If
      Me.strOrderBy = listlib.WGBuildOrderBySQL("chkr.btime desc", "")

      ' The count query uses the same joins and where clause as the data query below, so the total
      ' matches the rows that are paged.
      Me.strSQL = "select count(*)"
      Me.strSQL &= " from prm_works w left join prm_task t on w.tguid=t.gguid  left join chkr_result on w.gguid=chkr_result.wguid  inner join chkr on w.mainguid=chkr.gguid  left join sys_pver on sys_pver.gguid=chkr.vguid "
      If Me.strWhere <> "" Then Me.strSQL = Me.strSQL & " where " & Me.strWhere

      Me.mlngTotalRds = seldenix.common.db.getSQLCount2("", Me.strSQL)

      ' cguid is aliased twice, from w.mainguid and chkr.gguid. Both hold the same value because
      ' the inner join requires w.mainguid = chkr.gguid.
      Me.strSQL = "select w.gguid, w.mainguid as cguid, w.state as state, w.btime as btime,w.tguid as wtguid, chkr.chkrcd as chkrcd,chkr.attachfiles0,"
      Me.strSQL &= " chkr.chkroutline as chkroutline,chkr.priority, chkr.severity, t.gguid as tiid, t.gguidp as tiidp,"
      Me.strSQL &= " t.name as tname, sys_pver.pvname as pvname, t.masteruguid as masteruguid, t.testuguid as testuguid, t.checkuguid as checkuguid,"
      Me.strSQL &= " t.pfinishdate as pfinishdate,chkr.gguid as cguid,chkr_result.gguid as resultguid,"
      Me.strSQL &= " chkr_result.lockuguid, chkr_result.locktime, chkr_result.pausestate, chkr_result.pauseuguid, chkr_result.pausetime"
      Me.strSQL &= " , chkr_result.isok as isok "
      ' A correlated subquery counts the bugr rows linked to each chkr for the bugrcount column.
      Me.strSQL &= " ,(SELECT COUNT(bugr.gguid)  FROM bugr WHERE bugr.chkrguid = chkr.gguid) AS bugrcount"
      Me.strSQL &= " from prm_works w left join prm_task t on w.tguid=t.gguid  left join chkr_result on w.gguid=chkr_result.wguid  inner join chkr on w.mainguid=chkr.gguid  left join sys_pver on sys_pver.gguid=chkr.vguid "
      If Me.strWhere <> "" Then Me.strSQL = Me.strSQL & " where " & Me.strWhere
      If Me.strOrderBy <> "" Then Me.strSQL = Me.strSQL & " order by " & Me.strOrderBy


      If seldenix.common.db.OpenDbRst("", Me.strSQL, Me.objRst, False) <> 0 Then
         Me.Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
         Me.Response.End()
      End If

      ' Recorded once per page load, after the data query opens successfully.
      Call utils.WriteLog2("CHKR", ptLOG_CC, 1, "")
      ' Fourteen slots: twelve fixed columns plus the two checkbox columns, which are added only
      ' when gsWGShowType is empty.
      Call listlib.WGResetColumnArray(14)

      Call listlib.WGAddColumn("state", "callb", "chkr.state", ptCHKR_CURSTATE, "5%", "center", "noWrap")
      Call listlib.WGAddColumn("tname", "callb", "tname", utils.getRes("pub_res", "gsBelongTask"), "10%", "center", "noWrap")
      Call listlib.WGAddColumn("chkrcd", "callb", "chkr.chkrcd", ptCHKR_CODE, "10%", "center", "noWrap")
      Call listlib.WGAddColumn("chkroutline", "callb", "chkr.chkroutline", ptCHKR_FUN_DESC, "30%", "left", "")
      Call listlib.WGAddColumn("pvname", "", "sys_pver.pvname", MyBase.ptVER_VALID, "10%", "center", "noWrap")
      Call listlib.WGAddColumn("priority", "info:PRIORITY", "chkr.priority", utils.getRes("ptest_res", "ptALL_PRIORITY"), "10%", "center", "noWrap")
      Call listlib.WGAddColumn("severity", "info:SEVERITY", "chkr.severity", utils.getRes("ptest_res", "ptALL_SEVERITY"), "10%", "center", "noWrap")
      Call listlib.WGAddColumn("bugrcount", "callb", "bugrcount", utils.getRes("chkr_res", "RELATEBUGR"), "5%", "center", "noWrap")
      Call listlib.WGAddColumn("masteruguid", "msguser", "t.masteruguid", ptCHKR_ACT_MAN, "10%", "center", "noWrap")
      Call listlib.WGAddColumn("testuguid", "msguser", "t.testuguid", ptCHKR_TEST_MAN, "10%", "center", "noWrap")
      Call listlib.WGAddColumn("checkuguid", "msguser", "t.checkuguid", ptCHKR_CONF_MAN, "10%", "center", "noWrap")
      Call listlib.WGAddColumn("pfinishdate", "callb", "t.pfinishdate", ptDTEND, "10%", "center", "noWrap")
      ' An empty show type is the on-screen HTML view. Export views get no checkbox columns.
      If listlib.gsWGShowType & "" = "" Then
         ' The header checkboxes start checked and call client functions that toggle every row box
         ' in their column.
         Call listlib.WGAddColumn("chkIsOk", "callb", "", "<input type=checkbox id='chkisokall' name='chkisokall' onclick='changechkisok();' checked>" & utils.getRes("chkr_res", "ptTESTPASS") & "</input>", "10%", "center", "noWrap")
         Call listlib.WGAddColumn("chkSel", "callb", "", "<input type=checkbox id='chkselall' name='chkselall' onclick='changechksel();'  checked>" & ptSEL & "</input>", "10%", "center", "noWrap")
      End If

      ' getTdFieldValue handles the field names of the callb columns, and WGGetMessageContent
      ' handles the msguser columns.
      Call listlib.WGBindRecordSet(Me.objRst, "objRst", "frmBatchReport", "../", Me.mlngTotalRds, Me)



      Me.objRst = Nothing

      ' When WGExport returns True, the response is ended so the normal page markup is not written
      ' after the export.
      If listlib.WGExport(False) Then
         Me.Response.End()
      End If
   End Sub


   ''' <summary>
   ''' Builds one cell's HTML for the current row of listlib.goWGRecordSet, choosing the output by
   ''' the field name in aField(0) and by gsWGShowType.
   ''' </summary>
   Function getTdFieldValue(ByVal aField)
      ' Size value passed to writeOnContextEvent for the chkrcd link.
      Dim c_stWINDOW_SIZE As Integer = 228

      Dim sField, sTdHtml
      Dim sRStatus1, sRStatus2 As String

      '如果不是授权的人，全部不能选。
      If listlib.goWGRecordSet("testuguid").value.ToString <> msUGuid Then

         ' Rows assigned to another tester get both checkboxes disabled. For the login user's
         ' rows, state P checks both boxes, and any other state checks only the pass box and only
         ' when isok is Y.
         sRStatus2 = " disabled"
         sRStatus1 = " disabled"
      Else
         If listlib.goWGRecordSet("state").Value.ToString = "P" Then
            sRStatus1 = " checked"
            sRStatus2 = " checked"
         Else
            If listlib.goWGRecordSet("isok").Value.ToString = "Y" Then
               sRStatus2 = " checked"
            End If
         End If
      End If


      ' The row checkbox states above are computed for every field, but only the chkIsOk and
      ' chkSel cases use them.
      sField = aField(0)
      Select Case sField
         ' Export views use FmtTime100 and the screen view uses FmtTime2.
         Case "pfinishdate"
            If listlib.gsWGShowType & "" <> "" Then
               sTdHtml = sTdHtml & utils.FmtTime100(listlib.goWGRecordSet("pfinishdate").Value.ToString())
            Else
               sTdHtml = sTdHtml & utils.FmtTime2(listlib.goWGRecordSet("pfinishdate").Value.ToString())
            End If

         Case "tname"
            If listlib.gsWGShowType & "" <> "" Then
               sTdHtml = sTdHtml & listlib.goWGRecordSet("tname").Value.ToString()
            Else
               ' giWGTRCount is passed to the client so the detail handler knows which row was
               ' clicked.
               sTdHtml = sTdHtml & "<a href=""javascript:showdetailplan(" & listlib.giWGTRCount & ", '" & CStr(listlib.goWGRecordSet("tiid").Value.ToString) & "');"" alt=" & ptMsgViewDetail & ">"
               sTdHtml = sTdHtml & utils.HtmlEncode(CStr(listlib.goWGRecordSet("tname").value.ToString)) & "</a>"
               ' The comma is added only once the list is not empty, so the result is "g1,g2" with
               ' no leading comma.
               if sPlanGuidListString = "" then
               else
                  sPlanGuidListString = sPlanGuidListString & ","
               end if
               sPlanGuidListString = sPlanGuidListString & CStr( listlib.goWGRecordSet("tiid").value.ToString ) & ""
            End If

         Case "state"
            If listlib.gsWGShowType & "" <> "" Then
               sTdHtml = utils.getCollInfo("pWORKSTATE", listlib.goWGRecordSet(sField).Value.ToString, "")
            Else
               ' The screen view shows a state image that also takes the row's lock and pause
               ' fields, while exports show the state's text from getCollInfo.
               sTdHtml = utils.getStateImgHtml("pWORKSTATE", listlib.goWGRecordSet(sField).Value.ToString(), listlib.goWGRecordSet("lockuguid").Value.ToString(), _
                              listlib.goWGRecordSet("locktime").Value.ToString(), listlib.goWGRecordSet("pausestate").Value.ToString(), _
                              listlib.goWGRecordSet("pauseuguid").Value.ToString(), listlib.goWGRecordSet("pausetime").Value.ToString())
            End If
         Case "chkrcd"
            Dim stAttatch As String
            ' CSV export takes the raw code, other exports take it HTML-encoded, and the screen
            ' view builds a detail link with a context menu of workflow actions.
            If listlib.gsWGShowType & "" = "CSV" Then
               sTdHtml = listlib.goWGRecordSet(sField).Value.ToString()
            ElseIf listlib.gsWGShowType & "" <> "" Then
               sTdHtml = utils.HtmlEncode(listlib.goWGRecordSet(sField).Value.ToString())
            Else
               stAttatch = WorkflowLibrary.WKSGetActionList(utils.getLastPCd(), "", listlib.goWGRecordSet("gguid").Value.ToString(), listlib.goWGRecordSet("state").Value.ToString(), listlib.goWGRecordSet("pausestate").Value.ToString(), listlib.goWGRecordSet("pauseuguid").Value.ToString(), listlib.goWGRecordSet("lockuguid").Value.ToString, False) '功能按钮
               sTdHtml = sTdHtml & "<a href=""javascript:showdetailchkr(" & listlib.giWGTRCount & ", '" & CStr(listlib.goWGRecordSet("gguid").Value.ToString) & "');"""
               sTdHtml = sTdHtml & writeOnContextEvent(listlib.giWGTRCount, "chkr", CStr(listlib.goWGRecordSet("gguid").value.ToString), CStr(listlib.goWGRecordSet("state").value.ToString), c_stWINDOW_SIZE, stAttatch) & " alt=""" & ptMsgViewDetail & """"
               sTdHtml = sTdHtml & ">" & utils.HtmlEncode(listlib.goWGRecordSet(sField).Value.ToString()) & "</a>"
               '显示附件图片
               If listlib.goWGRecordSet("attachfiles0").Value > 0 Then
                  sTdHtml = sTdHtml & "<img src=../images/clip.gif>"
               End If
               if sGuidListString = "" then
               else
                  sGuidListString = sGuidListString & ","
               end if
               sGuidListString = sGuidListString & CStr( listlib.goWGRecordSet( "cguid" ).value.ToString ) & ""
            End If
         Case "chkroutline"
            If listlib.gsWGShowType & "" <> "" Then
               sTdHtml = sTdHtml & listlib.goWGRecordSet(sField).Value.ToString()
            Else
               sTdHtml = sTdHtml & "<font title=""" & utils.HtmlEncode(listlib.goWGRecordSet(sField).Value.ToString()) & """>"
               ' The outline is shown cut to 50 characters by GetBrief, with the full encoded text
               ' kept in the title attribute.
               sTdHtml = sTdHtml & utils.GetBrief(utils.HtmlEncode(listlib.goWGRecordSet(sField).Value.ToString() & ""), 50)
               sTdHtml = sTdHtml & "</font>"
            End If
         Case "chkIsOk"
            If listlib.gsWGShowType & "" = "" Then
               ' The value is the works guid, which Page_Load matches against arrIds(0) of each
               ' selected row.
               sTdHtml = sTdHtml & "<input type=checkbox id=chkIsOk name=chkIsOk value=" & listlib.goWGRecordSet("gguid").Value.ToString & "" & sRStatus2 & "></input>"
            End If

         Case "chkSel"
            If listlib.gsWGShowType & "" = "" Then
               ' The value joins four guids with '|' in the order that Page_Load reads back
               ' through arrIds indexes 0 to 3.
               sTdHtml = sTdHtml & "<input type=checkbox id=chkSel name=chkSel value=" & listlib.goWGRecordSet("gguid").Value.ToString & "|" & listlib.goWGRecordSet("wtguid").Value.ToString & "|" & listlib.goWGRecordSet("cguid").Value.ToString & "|" & listlib.goWGRecordSet("resultguid").Value.ToString & "" & sRStatus1 & "></input>"
            End If

         ' This case does not check gsWGShowType, so exports also receive the link markup.
         Case "bugrcount"
            'ShowDetailChkr2(缺陷修改)
            sTdHtml = "<a href=""javascript:showdetailchkr2(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.ToString & "');"" title=""" & utils.getRes("chkr_res", "RELATEBUGR_tips") & """"
            sTdHtml = sTdHtml & ">"
            sTdHtml = sTdHtml & listlib.goWGRecordSet(sField).Value.ToString()
            sTdHtml = sTdHtml & "</a>"

         ' Fields with no case of their own get a non-breaking space.
         Case Else
            sTdHtml = sTdHtml & "&nbsp;"
      End Select

      getTdFieldValue = sTdHtml

   End Function

   ''' <summary>
   ''' Fills the ByRef recipient, title and URL for a message about the current row. The three user
   ''' columns share the same title and URL and differ only in the recipient guid, and any other
   ''' field name leaves the outputs unchanged.
   ''' </summary>
   Function WGGetMessageContent(ByVal aField As Object, ByRef sUguid As Object, ByRef sTitle As Object, ByRef sContent As Object, ByRef sURL As Object)
      Select Case aField(0)
         Case "masteruguid"
            sUguid = listlib.goWGRecordSet("masteruguid").Value.ToString
            sTitle = utils.getRes("chk_res", "MSGCHK") & listlib.goWGRecordSet("chkrcd").Value.ToString
            ' The cguid parameter carries the row's w.gguid, and the project guid is URL-encoded
            ' with SUrlEnc.
            sURL = "pprm/chkr_detail_frame.aspx?cguid=" & listlib.goWGRecordSet("gguid").Value & "&lastpcd=" & utils.SUrlEnc(Me.msPGuid) '共有审核、测试、确认人
         Case "testuguid"
            sTitle = utils.getRes("chk_res", "MSGCHK") & listlib.goWGRecordSet("chkrcd").Value.ToString
            sURL = "pprm/chkr_detail_frame.aspx?cguid=" & listlib.goWGRecordSet("gguid").Value & "&lastpcd=" & utils.SUrlEnc(Me.msPGuid)
            sUguid = listlib.goWGRecordSet("testuguid").Value.ToString
         Case "checkuguid"
            sUguid = listlib.goWGRecordSet("checkuguid").Value.ToString
            sTitle = utils.getRes("chk_res", "MSGCHK") & listlib.goWGRecordSet("chkrcd").Value.ToString
            sURL = "pprm/chkr_detail_frame.aspx?cguid=" & listlib.goWGRecordSet("gguid").Value & "&lastpcd=" & utils.SUrlEnc(Me.msPGuid)
      End Select
   End Function

End Class
