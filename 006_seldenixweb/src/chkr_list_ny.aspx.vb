Imports System
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports seldenix.common

''' <summary>
''' Lists one project's chkr records, filtered on state against "NY", and on a batch submit
''' processes the rows the user ticked. Page_Load first resolves the project and checks permission.
''' On a batch submit it may create or pick a task, then writes each selected record's checkresult
''' and passes the record to WorkflowLibrary for state, work and report changes. It then builds the
''' search filter, ordering, row count and joined query through listlib, defines 12 or 30 grid
''' columns depending on gsWGShowType, and binds the recordset. getTdFieldValue and
''' WGGetMessageContent build cell content from the current row in listlib.goWGRecordSet, and their
''' Case names match the "callb" and "msguser" columns.
''' </summary>
Public Class chkr_list_ny
    Inherits seldenix.business.CheckFormSetup
    Public msPGuid, msUGuid, msPName
    Public sKeyWord, sVGuid, sSearchVGuid, sMGuid, sUGuid
    Public strSQL, strWhere, strOrderBy
    ''' <summary>
    ''' mlngTotalRds holds the row count given to the grid for paging; objRst is reused, first for
    ''' each state lookup and then for the grid query; sGuidListString is filled by getTdFieldValue.
    ''' </summary>
    Public mlngTotalRds, objRst, sGuidListString
    Public listlib As New seldenix.common.GridPage
    Public tasklib As New seldenix.business.TaskPage
    Public uploadlib As New seldenix.common.upload
    Public sNodeType, sTaskname, sInitTaskname, sUguid_ms, sUguid_cn, sDur, sCalType, sTrace, sTaskMemo
    Public sActionType, sAction, sState, sIfContinue, sTiidp, sTaskphase, sUguid_wk
    Public sDtbegin_act, sDtend, sDtbegin, sDtend_act, sPriority, sSeverity, sTasktype
    Public newTaskGuid, sWorkGuid
    ''' <summary>
    ''' In VB.NET a single As clause applies to every name in the list, so all of these are String.
    ''' </summary>
    Public IfBatch, sIsSubmit, sChkSel, sCguid, sTa_memo, sEachChk, sChkRslt As String
    Public arrCguid As Array
    Public i As Integer
    Protected outIsControl, outMax_Worktime, outWarning_FinishDate, outError_FinishDate, outWarning_Pduration, outError_Pduration

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: ЭТОТ РАЗДЕЛ ДИЗАЙНЕРА ВЕБ-ФОРМ ТРЕБУЕТСЯ ДЛЯ ПОДДЕРЖКИ КОМПИЛЯТОРА ADO .NET
        'НЕ МОДИФИЦИРУЙТЕ ЕГО С ПОМОЩЬЮ РЕДАКТОРА КОДА.
        InitializeComponent()
    End Sub

#Region " Код, автоматически создаваемый конструктором веб-форм"

    '''<summary>
    '''  Обязательный метод для поддержки конструктора - не изменяйте
    '''  содержимое данного метода при помощи редактора кода.
    '''</summary>
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        WriteAspHeader()
        LoginCheck()
        ' msUGuid is the logged-in user's gguid; it is later passed to addTask.
        msUGuid = getLoginInfo("gguid")
        ' The project comes from the query "pguid", then from getLastPCd(), then from the trimmed
        ' query "curpguid", each tried only while the result is still empty.
        msPGuid = Request.QueryString("pguid") & ""
        If msPGuid = "" Then
            msPGuid = getLastPCd()
        End If
        If msPGuid = "" Then msPGuid = Trim(Request.QueryString("curpguid"))
        ' The permission check runs before any record is read or changed.
        NoPermEnd(msPGuid, "chkr_cconfirm")
        msPName = getProjValue(msPGuid, "pname")
        ' Appending "" turns a missing form field into an empty string, so an absent filter
        ' compares equal to "".
        sKeyWord = Request.Form("kwd") & ""
        sVGuid = Request.Form("vguid") & ""
        sSearchVGuid = Request.Form("sSearchVGuid") & ""
        sMGuid = Request.Form("mguid") & ""
        sUGuid = Request.Form("uguid") & ""
        sInitTaskname = SFormat1(getRes("ptest_res", "chkrtest"), "")
        ' Initialises the edit helpers for form "frmbgadd"; the editlib calls that follow come
        ' after it.
        Call chkr_edit_init(msPGuid, msUGuid, "frmbgadd", "../", Me)
        editlib.WESetFormPosted(True)
        editlib.WELoadAction(sActionType, sAction)
        ' doRequest must run before any uploadlib.getForm read. The values kept for sActionType
        ' and sAction are the uppercased "acttype" and "act" from the upload form, read after
        ' WELoadAction.
        uploadlib.doRequest()
        sActionType = UCase(uploadlib.getForm("acttype") & "")
        sAction = UCase(uploadlib.getForm("act") & "")
        sIfContinue = uploadlib.getForm("ifcontinue") & ""
        ' Defaults for a new task: default calendar, duration from config "daily_hpd", and the
        ' login user in both user slots. The form values replace these only when a new task is
        ' added.
        sCalType = "CAL_DEFAULT"
        sDur = getConfigInfo("daily_hpd")
        sUguid_ms = getLoginInfo("gguid")
        sUguid_cn = getLoginInfo("gguid")

        IfBatch = Request.QueryString("IfBatch") & ""
        sChkSel = Request.Form("chkSel") & ""
        sTa_memo = Request.Form("ta_memo")

        sIsSubmit = Request.Form("issubmit") & ""
        ' The batch branch runs only when the form posts issubmit "Y", the query has IfBatch "Y",
        ' and at least one chkSel value was posted.
        If sIsSubmit = "Y" And CStr(IfBatch) = "Y" And sChkSel <> "" Then

            ' The task step needs ifcontinue "Y" plus either addnewtask "Y" or a non-empty
            ' sel_task. When both are present, addnewtask wins and a new task is created.
            If sIfContinue = "Y" And ((uploadlib.getForm("addnewtask") & "" = "Y") Or (uploadlib.getForm("sel_task") <> "")) Then
                If uploadlib.getForm("addnewtask") & "" = "Y" Then

                    sTiidp = uploadlib.getForm("sltTGuid") & ""
                    sDur = uploadlib.getForm("txt_dur") & ""
                    ' An empty duration becomes "0"; any chkTrace value at all becomes "Y", and a
                    ' missing one becomes "N".
                    If sDur = "" Then sDur = "0"
                    sTrace = uploadlib.getForm("chkTrace") & ""
                    If sTrace = "" Then
                        sTrace = "N"
                    Else
                        sTrace = "Y"
                    End If
                    sNodeType = uploadlib.getForm("optNodeType") & ""
                    sVGuid = uploadlib.getForm("sel_ver") & ""
                    sTaskname = uploadlib.getForm("txt_name") & ""
                    sTaskphase = uploadlib.getForm("sel_taskphase") & ""
                    sUguid_ms = uploadlib.getForm("sel_user_ms") & ""
                    sUguid_wk = uploadlib.getForm("sel_user_wk") & ""
                    sUguid_cn = uploadlib.getForm("sel_user_cn") & ""
                    sCalType = uploadlib.getForm("sel_caltype") & ""
                    sDtbegin = uploadlib.getForm("txtdtbegin") & ""
                    sDtend = uploadlib.getForm("txtdtend") & ""

                    ' The actual begin and end dates are set equal to the planned ones.
                    sDtbegin_act = sDtbegin
                    sDtend_act = sDtend

                    sTaskMemo = uploadlib.getForm("ta_memo") & ""
                    sChkRslt = Request.Form("checkresult") & ""
                    sDur = uploadlib.getForm("txt_dur") & ""
                    If sDur = "" Then sDur = "0"
                    sTrace = uploadlib.getForm("chkTrace") & ""
                    If sTrace = "" Then
                        sTrace = "N"
                    Else
                        sTrace = "Y"
                    End If
                    sPriority = uploadlib.getForm("sel_priority") & ""
                    sSeverity = uploadlib.getForm("sel_severity") & ""
                    sTasktype = uploadlib.getForm("sel_tasktp") & ""


                    ' Creates the task under this project with the fixed arguments "P" and "0",
                    ' and the current user as creator; the returned identifier becomes
                    ' newTaskGuid.
                    newTaskGuid = tasklib.addTask(msPGuid, sTiidp, sNodeType, sVGuid, sTaskname, _
                    sTaskphase, sUguid_ms, sUguid_wk, sUguid_cn, sDur, sCalType, _
                    sDtbegin, sDtend, sTrace, sTaskMemo, sTasktype, sDtbegin_act, sDtend_act, "P", msUGuid, "0", sPriority, sSeverity)

                Else

                    ' An existing task chosen in the form is used in place of a new one.
                    newTaskGuid = uploadlib.getForm("sel_task") & ""
                    sChkRslt = Request.Form("checkresult") & ""
                End If

            End If


            ' checkresult is read again here so sChkRslt is set whether or not the task step ran.
            sChkRslt = Request.Form("checkresult") & ""
            ' Ticked checkboxes named chkSel arrive joined by commas. For example "a,,b" splits
            ' into "a", "" and "b", and the empty entry is skipped.
            arrCguid = sChkSel.Split(","c)
            For i = 0 To UBound(arrCguid)
                sCguid = arrCguid(i)
                If sCguid <> "" Then
                    ' The lookup is limited to the current project, so an identifier from another
                    ' project yields no row. Single quotes are doubled before splicing into the
                    ' SQL text.
                    strSQL = "select chkr.state from chkr where chkr.gguid='" + Replace(sCguid, "'", "''") + "' and chkr.pguid='" + Replace(msPGuid & "", "'", "''") + "'"
                    ' A non-zero return is a failure; the page writes the database error text and
                    ' stops.
                    If OpenDbRst("", strSQL, objRst, False) <> 0 Then
                        Response.Write(getRes("pub_res", "gsDataBaseError"))
                        Response.End()
                    End If
                    ' A missing row gives an empty state, which matches neither branch below, so
                    ' that record is left untouched.
                    If objRst.EOF Then sState = "" Else sState = objRst(0).value().ToString()
                    '保存数据SQL
                    If sState = "N" Then
                        strSQL = "update chkr set checkresult='" & Replace(sChkRslt, "'", "''") & "',checkuguid='" & Replace(sUguid_ms & "", "'", "''") & "',checktime=" & SDateTimeEnc(Date.Now) & " where gguid='" & Replace(sCguid, "'", "''") & "'"
                        Call ExecuteSQL("", strSQL)
                        Call WorkflowLibrary.WKSChangeState("CHKR", msPGuid, sCguid, sState, sActionType, sAction, sIfContinue, sChkRslt, "")

                        Call WriteLog2("CHKR", ptLOG_C3(), 3, sCguid)
                    End If
                    '更改工作状态
                    If sState = "N" Or sState = "Y" Or sState = "T" Or sState = "V" Then
                        sWorkGuid = WorkflowLibrary.WKSAssignWork("CHKR", newTaskGuid, sCguid)
                        Call WorkflowLibrary.WKSChangeReportState("CHKR", "chkr_result", msPGuid, sCguid, sWorkGuid, "P", "REPORT_SUBMIT", "W__P", sIfContinue, "", "")
                    End If
                End If
            Next
        End If
        ' With no version posted, the project's newest version is used for the warning and error
        ' lookup.
        If sVGuid & "" = "" Then sVGuid = GetNewestVersion(msPGuid)
        Call GetWarningAndError(msPGuid, "", sVGuid, "", _
        outIsControl, outMax_Worktime, outWarning_FinishDate, outError_FinishDate, outWarning_Pduration, outError_Pduration)
        ' WGInit and WGParamParse run before searches and columns are defined.
        listlib.WGInit()
        listlib.WGParamParse()
        Call chkr_edit_init(getLastPCd(), getLoginInfo("gguid"), "frmbgadd", "../", Me)
        ' Five search slots, one for each WGAddSearch call that follows.
        listlib.WGResetSearchArray(5)
        listlib.WGAddSearch("chkrcd,chkroutline", "nkeyword", sKeyWord, "")
        listlib.WGAddSearch("VGuid", "text", sSearchVGuid, "")
        listlib.WGAddSearch("mguid", "text", sMGuid, "")
        listlib.WGAddSearch("chkr.uguid", "text", sUGuid, "")
        listlib.WGAddSearch("state", "instr", "NY", "")
        ' The base filter is this project plus a non-empty state; WGBuildSearchSQL adds the search
        ' conditions to it.
        strWhere = "chkr.pguid = '" & Replace(msPGuid & "", "'", "''") & "' and state <>''"
        strWhere = listlib.WGBuildSearchSQL(strWhere)
        strOrderBy = listlib.WGBuildOrderBySQL("chkr.btime desc", "")

        ' The count uses the same filter as the data query, so the paging total matches the listed
        ' rows.
        strSQL = "select count(gguid) from chkr "
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If

        mlngTotalRds = getSQLCount2("", strSQL)

        ' Every field that getTdFieldValue reads must be selected here, including the lock, pause,
        ' attachfiles0 and uguid fields.
        strSQL = "SELECT chkr.gguid,chkr.chkrcd,chkr.chkroutline,chkr.state,chkr.btime,chkr.weight,"
        strSQL = strSQL & " chkr.projphase,chkr.testenv,chkr.chkrtestdesc,chkr.chkrexpectation,chkr.reqrguid,chkr.attachfiles0,"
        strSQL = strSQL & " chkr.bugrguid,chkr.vguidchange,chkr.testtp,chkr.checkresult,chkr.checkuguid,"
        strSQL = strSQL & " chkr.closeuguid,chkr.checktime,chkr.closetime,chkr.pguid,"
        strSQL = strSQL & " chkr.udf1,chkr.udf2,chkr.udf3,chkr.udf4,chkr.udf5,chkr.udf6,chkr.udf7,chkr.udf8,"
        strSQL = strSQL & " chkr.mguid, sys_project.pname, sys_pver.pvname, sys_pmodule.pmname, chkr.testtp,"
        strSQL = strSQL & " chkr.priority, chkr.severity, sys_user.uname,sys_user.gguid as uguid,"
        strSQL = strSQL & " chkr.lockuguid, chkr.locktime, chkr.pausestate, chkr.pauseuguid, chkr.pausetime"
        ' bugrcount counts, for each row, the bugr records whose chkrguid is that row's gguid.
        strSQL = strSQL & " ,(SELECT COUNT(bugr.gguid)  FROM bugr WHERE bugr.chkrguid = chkr.gguid) AS bugrcount"
        ' Each of the four LEFT JOINs closes one of the four opening parentheses, so adding a join
        ' means adding another parenthesis as well.
        strSQL = strSQL & " FROM (((("
        strSQL = strSQL & " chkr LEFT JOIN sys_pmodule ON chkr.mguid = sys_pmodule.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_project ON chkr.pguid = sys_project.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_pver ON chkr.vguid = sys_pver.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_user ON chkr.uguid = sys_user.gguid)"

        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If

        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If
        If OpenDbRst("", strSQL, objRst, False) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        WriteLog2("CHKR", ptLOG_CG(), 1, "")

        '12,30传进去的是列数
        If listlib.gsWGShowType = "" Then
            ' The list view adds exactly 12 columns. The other view adds 11 fixed columns and 13
            ' extra ones, plus the project's UDF columns.
            listlib.WGResetColumnArray(12)
        Else
            listlib.WGResetColumnArray(30)
        End If

        listlib.WGAddColumn("state", "callb", "chkr.state", ptCHKR_CURSTATE, "5%", "center", "noWrap")
        listlib.WGAddColumn("chkrcd", "callb", "chkr.chkrcd", ptCHKR_CODE, "10%", "center", "noWrap")

        listlib.WGAddColumn("chkroutline", "callb", "chkr.chkroutline", ptCHKR_FUN_DESC, "30%", "left", "")

        listlib.WGAddColumn("pvname", "", "sys_pver.pvname", CType(Me, seldenix.business.ProjectParamsPage).ptVER_VALID(), "10%", "center", "noWrap")
        listlib.WGAddColumn("pmname", "", "sys_pmodule.pmname", CType(Me, seldenix.business.ProjectParamsPage).ptMD_NAME(), "10%", "center", "noWrap")

        '需求优先级:--- 需求严重度:---
        listlib.WGAddColumn("priority", "info:PRIORITY", "chkr.priority", getRes("ptest_res", "ptALL_PRIORITY"), "10%", "center", "noWrap")
        listlib.WGAddColumn("severity", "info:SEVERITY", "chkr.severity", getRes("ptest_res", "ptALL_SEVERITY"), "10%", "center", "noWrap")
        '权重
        listlib.WGAddColumn("weight", "", "chkr.weight", getRes("reqr_res", "ptREQR_WEIGHT"), "5%", "center", "noWrap")

        listlib.WGAddColumn("bugrcount", "callb", "bugrcount", getRes("chkr_res", "RELATEBUGR"), "5%", "center", "noWrap")

        listlib.WGAddColumn("uname", "msguser", "sys_user.uname", ptCHKR_ADD_MAN, "5%", "center", "noWrap")
        listlib.WGAddColumn("btime", "callb", "chkr.btime", ptCHKR_ADDDATE, "10%", "center", "noWrap")

        If listlib.gsWGShowType.ToString() & "" = "" Then
            ' The header checkbox starts ticked, like each row's chkSel box, so a submit sends
            ' every listed row unless the user unticks some.
            listlib.WGAddColumn("gguid", "callb", "", "<input type=checkbox id='chkselall' name='chkselall' onclick='changechksel();' checked>" & ptSEL & "</input>", "10%", "center", "noWrap")
        End If


        If listlib.gsWGShowType <> "" Then

            ' These columns, each given a trailing "N", exist only in the non-list view.
            listlib.WGAddColumn2("projphase", "info:PROJPHASE", "chkr.projphase", CType(Me, seldenix.business.ProjectParamsPage).ptC_ProjPhase(), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("testenv", "", "chkr.testenv", ptCHKR_ENVI, "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("chkrtestdesc", "decode", "chkr.chkrtestdesc", ptCHKR_OPERATION, "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("chkrexpectation", "", "chkr.chkrexpectation", ptCHKR_RESULT, "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("reqrguid", "reqr", "chkr.reqrguid", getRes("chkr_res", "ptCHKR_DEMID"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("bugrguid", "bugr", "chkr.bugrguid", getRes("chkr_res", "ptCHKR_BUGID"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("vguidchange", "pver", "chkr.vguidchange", CType(Me, seldenix.business.ProjectParamsPage).ptCHANGEVER(), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("testtp", "info:prm_testtype", "chkr.testtp", getRes("chkr_res", "ptCHKR_TYPE"), "5%", "center", "noWrap", "N")
            '确认结果 
            listlib.WGAddColumn2("checkresult", "", "chkr.checkresult", getRes("ptest_res", "pt_MEMO_CONF"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("checkuguid", "user", "chkr.checkuguid", ptCHKR_CONF_MAN, "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("closeuguid", "user", "chkr.closeuguid", getRes("ptest_res", "ptCloser"), "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("checktime", "callb", "chkr.checktime", ptDTCONF, "5%", "center", "noWrap", "N")
            listlib.WGAddColumn2("closetime", "callb", "chkr.closetime", getRes("ptest_res", "ptCloseTime"), "5%", "center", "noWrap", "N")

            ' Adds the project's user-defined chkr columns.
            listlib.WGAddUDFColumns(msPGuid, "chkr", "CHKR", "N")

        End If

        ' The bound recordset and total count drive the rendering; the local reference is dropped
        ' afterwards.
        listlib.WGBindRecordSet(objRst, "objRst", "frmbgadd", "../", mlngTotalRds, Me)
        objRst = Nothing

        ' When WGExport returns True, the response ends so that no page markup follows the export.
        If listlib.WGExport(False) Then Response.End()

    End Sub

    ''' <summary>
    ''' aField(0) is the column name, and the result is that cell's HTML or text for the current
    ''' row. temp2 starts as Nothing, and concatenating with it gives just the appended string.
    ''' </summary>
    Function getTdFieldValue(ByVal aField)
        Dim temp, temp2
        Dim Width As Integer = 228
        Dim sCheckUguid As String

        temp = aField(0)
        Select Case temp
            Case "checktime", "closetime"
                temp2 = temp2 & FmtTime100(listlib.goWGRecordSet(temp).Value.ToString())
            ' btime uses FmtTime100 in the detailed view and FmtTime2 in the list view.
            Case "btime"
                If listlib.gsWGShowType <> "" Then
                    temp2 = temp2 & FmtTime100(listlib.goWGRecordSet("btime").Value.ToString())
                Else
                    temp2 = temp2 & FmtTime2(listlib.goWGRecordSet("btime").Value.ToString())
                End If
            Case "state"
                If listlib.gsWGShowType <> "" Then
                    '需要不同显示（状态）
                    temp2 = getCollInfo("PCHKRSTATE", listlib.goWGRecordSet(temp).Value.ToString(), "")
                Else
                    ' The state image also takes the lock and pause fields, which is why the query
                    ' selects them.
                    temp2 = getStateImgHtml("PCHKRSTATE", listlib.goWGRecordSet(temp).Value.ToString(), listlib.goWGRecordSet("lockuguid").Value.ToString(), listlib.goWGRecordSet("locktime").Value.ToString(), listlib.goWGRecordSet("pausestate").Value.ToString(), listlib.goWGRecordSet("pauseuguid").Value.ToString(), listlib.goWGRecordSet("pausetime").Value.ToString())
                End If
            Case "chkrcd"
                If listlib.gsWGShowType <> "" Then
                    temp2 = listlib.goWGRecordSet(temp).Value.ToString()
                Else
                    ' The workflow action list for this row is passed to writeOnContextEvent as
                    ' its last argument, together with the fixed Width of 228.
                    sCheckUguid = WorkflowLibrary.WKSGetActionList(getLastPCd(), "", listlib.goWGRecordSet("gguid").Value.ToString(), listlib.goWGRecordSet("state").Value.ToString(), listlib.goWGRecordSet("pausestate").Value.ToString(), listlib.goWGRecordSet("pauseuguid").Value.ToString(), listlib.goWGRecordSet("lockuguid").Value.ToString(), False)
                    ' giWGTRCount is the grid's current row counter and is passed to the script as
                    ' the row index.
                    temp2 = "<a href=""javascript:showdetailchkr(" & listlib.giWGTRCount & ", '" & listlib.goWGRecordSet("gguid").Value.ToString() & "');"""
                    temp2 = temp2 & CType(Me, seldenix.business.ProjectParamsPage).writeOnContextEvent(listlib.giWGTRCount, "chkr", listlib.goWGRecordSet("gguid").Value.ToString(), listlib.goWGRecordSet("state").Value.ToString(), Width, sCheckUguid) & " alt=""" & ptMsgViewDetail & """>"
                    temp2 = temp2 & HtmlEncode(listlib.goWGRecordSet(temp).Value.ToString()) & "</a>"

                    ' A positive attachfiles0 appends a paper-clip icon after the link.
                    If listlib.goWGRecordSet("attachfiles0").Value > 0 Then temp2 = temp2 & "<img src=../images/clip.gif>"
                    ' Row identifiers are collected comma-separated, only in the list view. For
                    ' example, rows g1 then g2 give "g1,g2".
                    If sGuidListString <> "" Then
                        sGuidListString = sGuidListString & ","
                    End If
                    sGuidListString = sGuidListString & listlib.goWGRecordSet("gguid").Value.ToString() & ""

                End If
            Case "chkroutline"
                If listlib.gsWGShowType <> "" Then
                    temp2 = listlib.goWGRecordSet(temp).Value.ToString()
                Else
                    ' The full text goes in the title, and the visible text is cut by GetBrief to
                    ' a length of 50 after HTML encoding.
                    temp2 = "<font title=""" & HtmlEncode(listlib.goWGRecordSet(temp).Value.ToString()) & """>"
                    temp2 = temp2 & GetBrief(HtmlEncode(listlib.goWGRecordSet(temp).Value.ToString() & ""), 50) & "</font>"
                End If
            Case "gguid"
                ' The row checkbox appears only in the list view; its value is the row gguid,
                ' which the batch branch reads back from chkSel.
                If listlib.gsWGShowType.ToString() & "" = "" Then
                    temp2 = "<input type=checkbox id=chkSel name=chkSel value=" & listlib.goWGRecordSet("gguid").Value.ToString & "  checked></input>"
                End If
            Case "weight"
                temp2 = listlib.goWGRecordSet(temp).value.ToString()
            Case "bugrcount"
                ' Chr(39) adds the single quotes around the gguid in the script call.
                temp2 = "<a href=""javascript:showdetailchkr2(" & listlib.giWGTRCount & "," & Chr(39) & listlib.goWGRecordSet("gguid").value.ToString() & Chr(39) & ");"""
                temp2 = temp2 & " title=""" & getRes("chkr_res", "RELATEBUGR_tips") & """"
                temp2 = temp2 & ">"
                temp2 = temp2 & listlib.goWGRecordSet(temp).value.ToString()
                temp2 = temp2 & "</a>"
            ' Any column without its own Case gets an empty string.
            Case Else
                temp2 = ""
        End Select
        getTdFieldValue = temp2
    End Function

    ''' <summary>
    ''' For the "uname" column it fills the ByRef recipient, title and URL from the current row; for
    ''' other columns the arguments are left unchanged. Only the project id is URL-encoded in sURL.
    ''' </summary>
    Function WGGetMessageContent(ByVal aField, ByRef sUguid, ByRef sTitle, ByRef sContent, ByRef sURL)
        Dim temp
        temp = aField(0)
        Select Case temp
            Case "uname"
                sUguid = listlib.goWGRecordSet("uguid").value.ToString
                sTitle = getRes("chk_res", "MSGCHK") & listlib.goWGRecordSet("chkrcd").value.ToString
                sURL = "pprm/chkr_detail_frame.aspx?cguid=" & listlib.goWGRecordSet("gguid").value & "&lastpcd=" & SUrlEnc(msPGuid)
        End Select
    End Function

End Class
