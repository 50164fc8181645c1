Option Strict Off
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports seldenix.common

''' <summary>
''' Lists check work items for the current project and applies a batch check result to rows ticked
''' on a previous submit. It then shows them in a filtered, sorted, paged grid. Page_Load works in
''' this order: it resolves the user and project and runs the optional batch update. It then
''' registers search conditions and columns on listlib, runs a count query and a row query that
''' share the same joins and WHERE, and binds the rows. getTdFieldValue and WGGetMessageContent read
''' the current row from listlib.goWGRecordSet to build cell content and message fields. The
''' checkbox value written for each row is the pipe-separated id tuple that the batch branch splits
''' on the next submit.
''' </summary>
Public Class chkr_list_test_n
    Inherits seldenix.business.CheckFormSetup

#Region "p"
    ''' <summary>
    ''' These fields are untyped, so under Option Strict Off they are late-bound Objects. msUGuid
    ''' holds the logged-in user's gguid and msPGuid holds the resolved project id.
    ''' </summary>
    Public msPGuid, msUGuid, msPName, sKeyWord, sVGuid, sTiid, sMGuid, scnuguid
    Public strSQL, strWhere, strOrderBy, mlngTotalRds, objRst
    ''' <summary>
    ''' Both lists start empty and grow by one comma-separated id for each row rendered in the HTML
    ''' view of getTdFieldValue.
    ''' </summary>
    Public sGuidListString, sPlanGuidListString ''readXls.aspx?iswg=Y需要的计划列表组合
#End Region

#Region "k"
    ''' <summary>
    ''' Grid helper that holds the search conditions, columns, current record and show type shared
    ''' by every method on this page.
    ''' </summary>
    Public listlib As New seldenix.common.GridPage
#End Region

#Region "h"
    Public sIfBatch, sIsSubmit As String
    Public sState, sSel, sGuids, sCheckResult As String
    ''' <summary>
    ''' arrSel holds the comma-split chkSel values, and arrIds holds the pipe-split parts of one of
    ''' those values.
    ''' </summary>
    Public arrSel, arrIds As Array, iLoop As Integer
#End Region


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The order matters: the login check comes before any login info is read, the batch update
    ''' runs before the list query so the listed rows reflect it, and the columns are registered
    ''' before the recordset is bound.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        WriteAspHeader()

        LoginCheck()
        msUGuid = getLoginInfo("gguid")
        ' Appending "" turns a missing parameter (Nothing) into an empty string, so the fallback
        ' tests below work.
        msPGuid = Request.QueryString("pguid") & ""
        ' The project id is taken from the first non-empty source: query pguid, then getLastPCd(),
        ' then the trimmed query curpguid. The permission check below runs on whichever value was
        ' chosen.
        If msPGuid = "" Then msPGuid = getLastPCd()
        If msPGuid = "" Then msPGuid = Trim(Request.QueryString("curpguid"))
        NoPermEnd(msPGuid, "chkr_cbrow")
        msPName = getProjValue(msPGuid, "pname")

        chkr_test_init(msPGuid, msUGuid, "frmBatchReport", "../", Me)

        sCheckResult = Request.Form("checkresult") & ""
        sIfBatch = Request.QueryString("IfBatch") & ""
        sSel = Request.Form("chkSel") & ""
        ' Splitting an empty string gives one empty element, so the loop below runs once and the
        ' sGuids <> "" test skips it.
        arrSel = Split(sSel, ",")
        sIsSubmit = Request.Form("issubmit") & ""
        ' The update runs only when the URL carries IfBatch=Y and the posted form carries
        ' issubmit=Y.
        If sIfBatch = "Y" And sIsSubmit = "Y" Then

            For iLoop = 0 To UBound(arrSel)
                sGuids = arrSel(iLoop)
                If sGuids <> "" Then
                    ' The parts follow the checkbox value built in getTdFieldValue: 0 = work
                    ' gguid, 1 = work's task guid, 2 = chkr guid, 3 = chkr_result guid. For
                    ' example, "w1|t1|c1|r1" updates result r1 of work w1.
                    arrIds = Split(sGuids, "|")
                    ' Reads the work's state and the checker assigned to its task. Quotes in the
                    ' id are doubled so they stay inside the SQL literal.
                    strSQL = "select w.state, t.checkuguid from prm_works w left join prm_task t on w.tguid=t.gguid where w.gguid='" & Replace(arrIds(0), "'", "''") & "'"
                    ' A non-zero return means the query failed, and the response is ended with a
                    ' database error message.
                    If OpenDbRst("", strSQL, objRst, False) <> 0 Then
                        Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
                        Response.End()
                        Exit For
                    End If
                    sState = objRst(0).value.ToString()
                    ' Only the task's assigned checker may record a result. Rows checked by other
                    ' users are skipped without any message, which matches the disabled checkboxes
                    ' rendered for them.
                    If objRst(1).value.ToString() = msUGuid Then

                    ' The update matches on both the result guid and the work guid, so a result
                    ' row is changed only when it belongs to that work.
                    strSQL = "update chkr_result set checkresult='" & Replace(sCheckResult, "'", "''") & "'," & _
                        "checkuguid='" & msUGuid & "',checktime=" & SDateTimeEnc(Date.Now) & _
                        " where gguid='" & Replace(arrIds(3), "'", "''") & "' and wguid='" & Replace(arrIds(0), "'", "''") & "'"

                    ExecuteSQL("", strSQL)

                    WriteLog2("CHKR", ptLOG_C6(), 3, arrIds(0))
                    ' The workflow state change is requested only for works whose state is "N". It
                    ' uses the chkr guid and the work guid from the checkbox value and passes
                    ' along the posted check result.
                    If sState = "N" Then
                        WorkflowLibrary.WKSChangeReportState("chkr", "chkr_result", msPGuid, arrIds(2), arrIds(0), "N", "REPORT_MODIFY", "W_N_Y", "Y", sCheckResult, "")
                    End If
                    End If
                End If
            Next
        End If
        sKeyWord = Request.Form("kwd") & ""
        sVGuid = Request.Form("vguid") & ""
        sTiid = Request.Form("tiid") & ""
        scnuguid = Request.Form("cnuguid") & ""

        ' WGParamParse runs after WGInit and before the search array is reset. Exactly eight
        ' conditions are added below on every path, matching the size of 8.
        listlib.WGInit()
        listlib.WGParamParse()
        chkr_edit_init(getLastPCd(), getLoginInfo("gguid"), "frmBatchReport", "../", Me)
        listlib.WGResetSearchArray(8)
        ' The keyword search spans both the chkr code and the outline columns.
        listlib.WGAddSearch("chkrcd,chkroutline", "nkeyword", sKeyWord, "")
        listlib.WGAddSearch("t.vguid", "text", sVGuid, "")
        listlib.WGAddSearch("t.gguid", "text", sTiid, "")
        ' Only whether uguid is present in the URL matters, not its value. When it is present, the
        ' list is limited to the user's own checks. When it is absent, holders of chkr_callbrow
        ' filter by the posted cnuguid and everyone else sees only their own rows.
        If Request.QueryString("uguid") = "" Then
            If getPerm(msPGuid, "chkr_callbrow") Then
                listlib.WGAddSearch("t.checkuguid", "text", scnuguid, "")
            Else
                listlib.WGAddSearch("t.checkuguid", "text", msUGuid, "")
            End If
        Else
            listlib.WGAddSearch("t.checkuguid", "text", msUGuid, "")
        End If
        listlib.WGAddSearch("t.pguid", "text", msPGuid, "")
        ''add following two lines for select test state's test task
        listlib.WGAddSearch("w.tasktp", "ntext", "CHKR", "")
        listlib.WGAddSearch("w.state", "instr", "N", "")
        listlib.WGAddSearch("t.state", "instr", "PY", "")
        ' strWhere is empty on entry, so the result holds only the conditions registered above.
        strWhere = listlib.WGBuildSearchSQL(strWhere)
        ''url
        If scnuguid = "" And Request.QueryString("uguid") <> "" Then
            scnuguid = msUGuid
        End If
        strOrderBy = listlib.WGBuildOrderBySQL("chkr.btime desc", "")

        ' The count query uses the same joins and WHERE as the row query, so the total used for
        ' paging matches the listed rows. The inner join on chkr drops works that have no chkr
        ' row.
        strSQL = "select count(w.gguid)"
        strSQL = strSQL & " from prm_works w left join prm_task t on w.tguid=t.gguid "
        '' prm_works' mainguid = chkr's gguid
        strSQL = strSQL & " left join chkr_result on w.gguid=chkr_result.wguid " & _
                 " inner join chkr on w.mainguid=chkr.gguid " & _
                 " left join sys_pver on sys_pver.gguid=chkr.vguid "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        mlngTotalRds = getSQLCount2("", strSQL)
        ' The aliases here (cguid, wtguid, tiid, resultguid, attachfiles0, bugrcount) are the
        ' names getTdFieldValue and WGGetMessageContent read. Both cguid columns hold the same
        ' value because of the join on w.mainguid = chkr.gguid.
        strSQL = "select w.gguid, w.mainguid as cguid, w.state as state, w.btime as btime,w.tguid as wtguid, chkr.chkrcd as chkrcd,chkr.attachfiles0,"
        strSQL = strSQL & " chkr.chkroutline as chkroutline, chkr.priority, chkr.severity, t.gguid as tiid, t.gguidp as tiidp,"
        strSQL = strSQL & " t.name as tname, sys_pver.pvname as pvname, t.masteruguid as masteruguid, t.testuguid as testuguid, t.checkuguid as checkuguid,"
        strSQL = strSQL & " t.pfinishdate as pfinishdate,chkr.gguid as cguid,chkr_result.gguid as resultguid,"
        strSQL = strSQL & " chkr_result.lockuguid, chkr_result.locktime, chkr_result.pausestate, chkr_result.pauseuguid, chkr_result.pausetime,chkr_result.isok "
        ' A correlated subquery gives each row the number of bugr records that point to its chkr.
        strSQL = strSQL & " ,(SELECT COUNT(bugr.gguid)  FROM bugr WHERE bugr.chkrguid = chkr.gguid) AS bugrcount"
        strSQL = strSQL & " from prm_works w left join prm_task t on w.tguid=t.gguid "
        '' prm_works' mainguid = chkr's gguid
        strSQL = strSQL & " left join chkr_result on w.gguid=chkr_result.wguid " & _
                 " inner join chkr on w.mainguid=chkr.gguid " & _
                 " left join sys_pver on sys_pver.gguid=chkr.vguid "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If
        If OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        WriteLog2("CHKR", ptLOG_CC, 1, "")

        '' 字段名称
        listLib.WGResetColumnArray(14)
        ' Thirteen columns are always added. The fourteenth, the selection column, is added only
        ' in the HTML view. Columns of type callb are filled by getTdFieldValue, and columns of
        ' type msguser by WGGetMessageContent.
        listLib.WGAddColumn("state", "callb", "w.state", ptCHKR_CURSTATE, "5%", "center", "noWrap")
        listLib.WGAddColumn("tname", "callb", "tname", getRes("pub_res", "gsBelongTask"), "10%", "center", "noWrap")
        listLib.WGAddColumn("chkrcd", "callb", "chkr.chkrcd", ptCHKR_CODE, "10%", "center", "noWrap")
        listLib.WGAddColumn("chkroutline", "callb", "chkr.chkroutline", ptCHKR_FUN_DESC, "30%", "left", "")
        listLib.WGAddColumn("pvname", "", "sys_pver.pvname", ptVER_VALID, "10%", "center", "noWrap")
        listLib.WGAddColumn("priority", "info:PRIORITY", "chkr.priority", getRes("ptest_res", "ptALL_PRIORITY"), "10%", "center", "noWrap")
        listLib.WGAddColumn("severity", "info:SEVERITY", "chkr.severity", getRes("ptest_res", "ptALL_SEVERITY"), "10%", "center", "noWrap")
        listLib.WGAddColumn("bugrcount", "callb", "bugrcount", getRes("chkr_res", "RELATEBUGR"), "5%", "center", "noWrap")
        listLib.WGAddColumn("masteruguid", "msguser", "t.masteruguid", ptCHKR_ACT_MAN, "10%", "center", "noWrap")
        listLib.WGAddColumn("testuguid", "msguser", "t.testuguid", ptCHKR_TEST_MAN, "10%", "center", "noWrap")
        listLib.WGAddColumn("checkuguid", "msguser", "t.checkuguid", ptCHKR_CONF_MAN, "10%", "center", "noWrap")
        listLib.WGAddColumn("pfinishdate", "callb", "t.pfinishdate", ptDTEND, "10%", "center", "noWrap")
        listLib.WGAddColumn("isok", "callb", "chkr_result.isok", getRes("ptest_res", "ptPPRM_ISOK"), "5%", "center", "noWrap")

        ' An empty show type means the normal HTML view. Any other value is an export format, and
        ' in that case no checkbox column or select-all header is produced.
        If (CStr(listLib.gsWGShowType)) & "" = "" Then
            listLib.WGAddColumn("gguid", "callb", "", "<input type=checkbox id='chkselall' name='chkselall' onclick='changechksel();' checked>" & getRes("chkr_res", "ptSEL") & "</input>", "10%", "center", "noWrap")
        End If

        '' 打印结果集
        listLib.WGBindRecordSet(objRst, "objRst", "frmBatchReport", "../", mlngTotalRds, Me)
        ' The recordset has been handed to listLib, so the page's own reference is released.
        objRst = Nothing

        ' When WGExport reports True, the response ends here so nothing further is written after
        ' the exported output.
        If listLib.WGExport(False) Then
            Response.End()
        End If
    End Sub

    ''' <summary>
    ''' aField(0) names the column being rendered. The result is HTML in the HTML view and plain or
    ''' encoded text in export views, and any unmatched field gives "&amp;nbsp;". rtn starts as
    ''' Nothing, and concatenating onto it yields a string.
    ''' </summary>
    Function getTdFieldValue(ByVal aField) As Object
        Dim rtn
        Dim state_width As Integer = 228
        Dim strActionList As String
        Dim disablecode As String
        ' Rows whose task checker is not the current user get a disabled checkbox, matching the
        ' server-side checker test in Page_Load.
        If listLib.goWGRecordSet("checkuguid").value.ToString() <> msUGuid Then
            disablecode = " disabled"
        Else
            disablecode = " "
        End If
        Dim sField As Object
        sField = aField(0)
        Select Case sField
            ' Exports and the HTML view format the planned finish date with different helpers.
            Case "pfinishdate"
                If listLib.gsWGShowType <> "" Then
                    rtn = rtn & seldenix.common.utils.FmtTime100(listLib.goWGRecordSet("pfinishdate").Value.ToString())
                Else
                    rtn = rtn & utils.FmtTime2(listLib.goWGRecordSet("pfinishdate").Value.ToString())
                End If
            Case "tname"
                If listLib.gsWGShowType <> "" Then
                    rtn = rtn & listLib.goWGRecordSet("tname").Value.ToString()
                Else
                    ' The HTML view links the task name to its detail and appends the task id to
                    ' sPlanGuidListString. Exports output only the raw name.
                    rtn = "<a href=" & Chr(34) & "javascript:showdetailplan(" & listLib.giWGTRCount & ", '" & listLib.goWGRecordSet("tiid").Value.ToString() & "');" & Chr(34) & " alt=" & ptMsgViewDetail() & ">" & seldenix.common.utils.HtmlEncode(listLib.goWGRecordSet("tname").Value.ToString()) & "</a>"
                    If sPlanGuidListString <> "" Then sPlanGuidListString = sPlanGuidListString & ","
                    sPlanGuidListString = sPlanGuidListString & listLib.goWGRecordSet("tiid").Value.ToString()
                End If
            Case "state"
                If listLib.gsWGShowType <> "" Then
                    rtn = getCollInfo("pWORKSTATE", listLib.goWGRecordSet(sField).Value.ToString(), "")
                Else
                    ' The HTML view combines the state with the row's lock and pause fields into
                    ' one image. Exports use the plain state text from the pWORKSTATE list
                    ' instead.
                    Dim state As String = listLib.goWGRecordSet(sField).Value.ToString()
                    Dim lockuguid As String = listLib.goWGRecordSet("lockuguid").Value.ToString()
                    Dim locktime As String = listLib.goWGRecordSet("locktime").Value.ToString()
                    Dim pausestate As String = listLib.goWGRecordSet("pausestate").Value.ToString()
                    Dim pauseuguid As String = listLib.goWGRecordSet("pauseuguid").Value.ToString()
                    rtn = getStateImgHtml("pWORKSTATE", _
                                          state, _
                                          lockuguid, _
                                          locktime, _
                                          pausestate, _
                                          pauseuguid, _
                                          listLib.goWGRecordSet("pausetime").Value.ToString())
                End If
            Case "isok"
                If listLib.gsWGShowType <> "" Then
                    rtn = listLib.goWGRecordSet("isok").Value.ToString()
                Else
                    ' An empty isok renders nothing. Otherwise "Y", compared case-insensitively,
                    ' shows the yes image and any other value shows the no image.
                    If listLib.goWGRecordSet("isok").Value.ToString() & "" = "" Then
                        rtn = ""
                    Else
                        If UCase(listLib.goWGRecordSet("isok").Value.ToString() & "") = "Y" Then
                            rtn = "<img src='../images/test_yes.gif' title=""" & seldenix.common.utils.getRes("infolist_res", "PASS_Y") & """>"
                        Else
                            rtn = "<img src='../images/test_no.gif' title=""" & seldenix.common.utils.getRes("infolist_res", "PASS_Y") & """>"
                        End If
                    End If
                End If
            Case "chkrcd"
                ' CSV export gets the raw code, other exports get it HTML-encoded, and the HTML
                ' view gets a detail link with a context menu built from the workflow action list.
                If listLib.gsWGShowType = "CSV" Then
                    rtn = listLib.goWGRecordSet(sField).Value.ToString()
                ElseIf listLib.gsWGShowType <> "" Then
                    rtn = seldenix.common.utils.HtmlEncode(listLib.goWGRecordSet(sField).Value.ToString())
                Else
                    ' gguid in this recordset is the work's gguid (w.gguid), not the chkr guid.
                    strActionList = WorkflowLibrary.WKSGetActionList(getLastPCd(), "", listLib.goWGRecordSet("gguid").Value.ToString(), _
                                                                listLib.goWGRecordSet("state").Value.ToString(), _
                                                                listLib.goWGRecordSet("pausestate").Value.ToString(), _
                                                                listLib.goWGRecordSet("pauseuguid").Value.ToString(), _
                                                                listLib.goWGRecordSet("lockuguid").Value.ToString(), _
                                                                False)

                    rtn = "<a href=""javascript:showdetailchkr(" & listLib.giWGTRCount & ", '" & listLib.goWGRecordSet("gguid").Value.ToString() & "');""" & _
                        writeOnContextEvent(listLib.giWGTRCount, "chkr", listLib.goWGRecordSet("gguid").Value.ToString(), listLib.goWGRecordSet("state").Value.ToString(), state_width, strActionList) & _
                        " alt=""" & ptMsgViewDetail() & """>" & _
                        seldenix.common.utils.HtmlEncode(listLib.goWGRecordSet(sField).Value.ToString()) & "</a>"
                    ' A clip icon marks rows whose attachfiles0 is greater than zero.
                    If listLib.goWGRecordSet("attachfiles0").Value > 0 Then
                        rtn = rtn & "<img src=../images/clip.gif>"
                    End If
                    ' sGuidListString collects the chkr guid of each rendered row, separated by
                    ' commas.
                    If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
                    sGuidListString = sGuidListString & listLib.goWGRecordSet("cguid").Value.ToString()
                End If
            Case "chkroutline"
                If listLib.gsWGShowType <> "" Then
                    rtn = listLib.goWGRecordSet(sField).Value.ToString()
                Else
                    ' The full encoded outline is kept in the title, while the visible text is
                    ' shortened by GetBrief to 50.
                    rtn = "<font title=""" & seldenix.common.utils.HtmlEncode(listLib.goWGRecordSet(sField).Value.ToString()) & """>" & _
                        seldenix.common.utils.GetBrief(seldenix.common.utils.HtmlEncode(listLib.goWGRecordSet(sField).Value.ToString() & ""), 50) & _
                        "</font>"
                End If
            Case "gguid"
                If listLib.gsWGShowType.ToString() & "" = "" Then
                    ' The box starts ticked when the result is already "Y" and the current user is
                    ' the checker. Its value is the four-part id tuple that Page_Load splits on
                    ' the next batch submit.
                    If listLib.goWGRecordSet("isok").value.ToString() = "Y" And listLib.goWGRecordSet("checkuguid").value.ToString() = msUGuid Then
                        rtn = "<input type=checkbox id=chkSel name=chkSel value=" & listLib.goWGRecordSet("gguid").Value.ToString() & "|" & listLib.goWGRecordSet("wtguid").Value.ToString() & "|" & listLib.goWGRecordSet("cguid").Value.ToString() & "|" & listLib.goWGRecordSet("resultguid").Value.ToString() & disablecode & " checked></input>"
                    Else
                        rtn = "<input type=checkbox id=chkSel name=chkSel value=" & listLib.goWGRecordSet("gguid").Value.ToString() & "|" & listLib.goWGRecordSet("wtguid").Value.ToString() & "|" & listLib.goWGRecordSet("cguid").Value.ToString() & "|" & listLib.goWGRecordSet("resultguid").Value.ToString() & disablecode & "></input>"
                    End If
                End If
            ' This branch has no show-type test, so exports also receive the link markup around
            ' the count.
            Case "bugrcount"
                rtn = "<a href=""javascript:showdetailchkr2(" & listLib.giWGTRCount & ",'" & listLib.goWGRecordSet("gguid").value.ToString() & "');"" title=""" & seldenix.common.utils.getRes("chkr_res", "RELATEBUGR_tips") & """"
                rtn = rtn & ">" & listLib.goWGRecordSet(sField).Value.ToString() & "</a>"
            Case Else
                rtn = "&nbsp;"
        End Select
        getTdFieldValue = rtn
    End Function

    ''' <summary>
    ''' Fills the ByRef recipient, title and URL for the three user columns. The recipient is that
    ''' column's user, the title is the MSGCHK text followed by the chkr code, and the URL opens the
    ''' detail frame with the work gguid as cguid and the encoded project id. Other fields leave the
    ''' outputs untouched.
    ''' </summary>
    Function WGGetMessageContent(ByVal aField, ByRef sUguid, ByRef sTitle, ByRef sContent, ByRef sURL)
        Dim sField

        sField = aField(0)
        Select Case sField
            Case "masteruguid"
                sUguid = listLib.goWGRecordSet("masteruguid").Value.ToString()
                sTitle = seldenix.common.utils.getRes("chk_res", "MSGCHK") & listLib.goWGRecordSet("chkrcd").Value.ToString()
                sURL = "pprm/chkr_detail_frame.aspx?cguid=" & listLib.goWGRecordSet("gguid").Value & "&lastpcd=" & SUrlEnc(msPGuid)
            Case "testuguid"
                sUguid = listLib.goWGRecordSet("testuguid").Value.ToString()
                sTitle = seldenix.common.utils.getRes("chk_res", "MSGCHK") & listLib.goWGRecordSet("chkrcd").Value.ToString()
                sURL = "pprm/chkr_detail_frame.aspx?cguid=" & listLib.goWGRecordSet("gguid").Value & "&lastpcd=" & SUrlEnc(msPGuid)
            Case "checkuguid"
                sUguid = listLib.goWGRecordSet("checkuguid").Value.ToString()
                sTitle = seldenix.common.utils.getRes("chk_res", "MSGCHK") & listLib.goWGRecordSet("chkrcd").Value.ToString()
                sURL = "pprm/chkr_detail_frame.aspx?cguid=" & listLib.goWGRecordSet("gguid").Value & "&lastpcd=" & SUrlEnc(msPGuid)
            Case Else
        End Select
    End Function

End Class
