' Lists checklist records in states Y, T or V for one project, filtered by keyword, state,
' version, module and user, and lets a permitted user attach the selected records to a task as
' work items. Page_Load reads the identifiers, builds the search and order clauses through
' GridPage, decides bCanAdd, and on the "toWk" action assigns the posted records and redirects.
' Otherwise it counts and queries the rows, defines nine columns and binds the recordset to the
' grid. getTdFieldValue builds the cells for the columns marked "callb". Usage counts flow from
' the "select" cell to the "reference" cell of the same row through page fields.
Imports seldenix.common
Public Class task_chkrlist
    Inherits System.Web.UI.Page

    Protected msPguid
    Protected msUguid

    Protected sTaskGuid
    Protected i
    Protected sWorkGuid
    Protected arrTask
    Protected arrChkrGuid
    Protected iCurUsedCount
    Protected iOtherUsedCount
    Protected bCanAdd
    Protected sAction
    Protected sKeyWord
    Protected sState
    Protected sVGuid
    Protected sMGuid
    Protected sUGuid
    Protected strWhere
    Protected strOrderBy
    Protected strSql
    Protected objRst
    Protected mlngTotalRds
    Protected sGuidListString
    Protected objList As New GridPage
    Protected objWks As New WorkflowPage

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求此方法调用
        '请不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call WriteAspHeader()
        Call LoginCheck()

        msUguid = getLoginInfo("gguid")
        ' The project id is taken from the query string first, then the form, then getLastPCd.
        ' Prefixing "" turns a missing value into an empty string, so the empty checks work.
        msPguid = "" & Request.QueryString("pguid")
        If msPguid = "" Then msPguid = "" & Request.Form("pguid")
        If msPguid = "" Then msPguid = getLastPCd()
        sTaskGuid = "" & Request.QueryString("tiid")
        If sTaskGuid = "" Then sTaskGuid = "" & Request.Form("tiid")

        sAction = "" & Request.Form("act")
        sKeyWord = "" & Request.Form("kwd")
        sState = "" & Request.Form("sstate")
        sVGuid = "" & Request.Form("vguid")
        sMGuid = "" & Request.Form("mguid")
        sUGuid = "" & Request.Form("uguid")

        Call objList.WGInit()
        Call objList.WGParamParse()

        ' Six search slots are reserved, one for each WGAddSearch call that follows.
        Call objList.WGResetSearchArray(6)
        Call objList.WGAddSearch("chkr.chkrcd,chkr.chkroutline", "nkeyword", sKeyWord, "")
        Call objList.WGAddSearch("chkr.state", "text", sState, "")
        Call objList.WGAddSearch("chkr.vguid", "text", sVGuid, "")
        Call objList.WGAddSearch("chkr.mguid", "text", sMGuid, "")
        Call objList.WGAddSearch("chkr.uguid", "text", sUGuid, "")
        Call objList.WGAddSearch("chkr.pguid", "text", msPguid, "")

        arrTask = getTaskArray2(msPguid, sTaskGuid)

        ' When element 2 of the task array is empty, the always-false " 1 <>1 " becomes the
        ' starting clause for WGBuildSearchSQL. Both the count and the list then return no rows.
        If arrTask(2) = "" Then
            strWhere = strWhere & " 1 <>1 " ''直接不找到任何数据
        End If
        strWhere = objList.WGBuildSearchSQL(strWhere)
        strOrderBy = objList.WGBuildOrderBySQL("chkr.btime desc", "chkr.btime desc")


        If IsArray(arrTask) Then
            ' Adding needs elements 3 and 10 of the task array to be non-empty and element 5 to be
            ' "N" or "P". The user must also hold padmin or chkr_cconfirm on the project, or equal
            ' element 9.
            If (arrTask(3) <> "" And arrTask(10) <> "") And (arrTask(5) = "N" Or arrTask(5) = "P") Then
                If (getPerm(msPguid, "padmin") Or getPerm(msPguid, "chkr_cconfirm")) Or msUguid = arrTask(9) Then
                    bCanAdd = True
                Else
                    bCanAdd = False
                End If
            Else
                bCanAdd = False
            End If
        Else
            bCanAdd = False
        End If

        ' Without bCanAdd a posted "toWk" is ignored and the list is shown as usual.
        If bCanAdd And sAction = "toWk" Then
            Call objWks.WKSInit(msPguid, "form_Data", "../")
            ' Seven action slots are reserved for the seven WKSAddAction calls. Each call gives an
            ' action type, a from-state, an action code, a to-state and a resource label.
            Call objWks.WKSResetActionsArray(7)
            Call objWks.WKSAddAction("REPORT_SUBMIT", "", "W__P", "P", getRes("infolist_res", "REPORT_ACTION_W__P"), "", "", "", "", "")
            Call objWks.WKSAddAction("MODIFY", "Y", "C_Y_T", "T", getRes("infolist_res", "CHKRACTION_C_Y_T"), "", "", "", "", "")
            Call objWks.WKSAddAction("MODIFY", "Y", "C_Y_V", "V", getRes("infolist_res", "CHKRACTION_C_Y_V"), "", "", "", "", "")
            Call objWks.WKSAddAction("MODIFY", "T", "C_T_Y", "Y", getRes("infolist_res", "CHKRACTION_C_T_Y"), "", "", "", "", "")
            Call objWks.WKSAddAction("MODIFY", "T", "C_Y_V", "V", getRes("infolist_res", "CHKRACTION_C_Y_V"), "", "", "", "", "")
            Call objWks.WKSAddAction("MODIFY", "V", "C_V_Y", "Y", getRes("infolist_res", "CHKRACTION_C_V_Y"), "", "", "", "", "")
            Call objWks.WKSAddAction("MODIFY", "V", "C_Y_T", "T", getRes("infolist_res", "CHKRACTION_C_Y_T"), "", "", "", "", "")

            arrChkrGuid = Split(Request.Form("chkrlist"), ",")
            If IsArray(arrChkrGuid) Then
                ' The loop stops at UBound - 1, so the last split element is skipped. A list
                ' posted as "a,b," gives three elements and assigns a and b.
                For i = 0 To UBound(arrChkrGuid) - 1
                    ' The work id returned here is passed to the state change, which links each
                    ' record to its new work item with state "P".
                    sWorkGuid = objWks.WKSAssignWork("CHKR", sTaskGuid, arrChkrGuid(i))
                    Call objWks.WKSChangeReportState("chkr", "chkr_result", msPguid, arrChkrGuid(i), sWorkGuid, "P", "REPORT_SUBMIT", _
                                                     "W__P", "Y", "", "")
                    Call WriteLog2("TASK", getRes("pub_res", "ptLOG_WorkADD"), 3, arrChkrGuid(i))
                Next
            End If
            ' Response.Redirect ends the response, so the list code below does not run after an
            ' assignment.
            Call Response.Redirect("task_view_work.aspx?" & getLastPCdUrl() & "&pguid=" & msPguid & "&tiid=" & sTaskGuid)
        End If

        ' The count uses the same state filter and where clause as the list query, so the total
        ' passed to the grid matches the listed rows.
        strSql = "select count(gguid) from chkr where state in ('Y','T','V')"
        If strWhere <> "" Then strSql = strSql & " and " & strWhere
        mlngTotalRds = getSQLCount2("", strSql)

        ' LEFT JOINs keep records whose module, project, version or user is missing; those name
        ' columns come back null.
        strSql = "SELECT chkr.gguid as gguid,chkr.chkrcd,chkr.chkroutline,chkr.state,chkr.btime,sys_project.pname, " & _
                 "sys_pver.pvname, sys_pmodule.pmname,chkr.testtp,sys_user.uname " & _
                 "FROM ((((chkr LEFT JOIN sys_pmodule ON chkr.mguid = sys_pmodule.gguid) " & _
                 "LEFT JOIN sys_project ON chkr.pguid = sys_project.gguid)" & _
                 "LEFT JOIN sys_pver ON chkr.vguid = sys_pver.gguid)" & _
                 "LEFT JOIN sys_user ON chkr.uguid = sys_user.gguid)  " & _
                 "where state in ('Y','T','V')"

        If strWhere <> "" Then strSql = strSql & " and " & strWhere
        If strOrderBy <> "" Then strSql = strSql & " order by " & strOrderBy

        ' Any non-zero result from OpenDbRst is treated as failure: an error text is written and
        ' the response ends.
        If OpenDbRst("", strSql, objRst, False) <> 0 Then
            Call Response.Write(getRes("pub_res", "gsDataBaseError"))
            Call Response.End()
        End If

        Call objList.WGResetColumnArray(9)
        ' The header checkbox calls the client-side doselectall. The try/catch hides script errors
        ' if that function is absent.
        Call objList.WGAddColumn("select", "callb", "", "<input type=""checkbox"" name=""checkall_addconf"" onclick=""javascript:try{doselectall();}catch(e){}"">" & getRes("chkr_res", "ptSEL_ALL"), "5%", "center", "noWrap")
        Call objList.WGAddColumn("reference", "callb", "", getRes("chkr_res", "ptchkr_CURSTATE"), "5%", "center", "noWrap")
        Call objList.WGAddColumn("chkrcd", "callb", "chkr.chkrcd", getRes("chkr_res", "ptchkr_CODE"), "10%", "center", "noWrap")
        Call objList.WGAddColumn("chkroutline", "callb", "chkr.chkroutline", getRes("chkr_res", "ptchkr_FUN_DESC"), "30%", "left", "")
        Call objList.WGAddColumn("pvname", "", "sys_pver.pvname", getRes("ptest_res", "ptVER_VALID"), "10%", "center", "noWrap")
        Call objList.WGAddColumn("pmname", "", "sys_pmodule.pmname", getRes("ptest_res", "ptMD_NAME"), "10%", "center", "noWrap")
        Call objList.WGAddColumn("testtp", "info:prm_testtype", "chkr.testtp", getRes("chkr_res", "ptchkr_TYPE"), "10%", "center", "noWrap")
        Call objList.WGAddColumn("uname", "", "sys_user.uname", getRes("chkr_res", "ptchkr_ADD_MAN"), "5%", "center", "noWrap")
        Call objList.WGAddColumn("btime", "callb", "chkr.btime", getRes("chkr_res", "ptchkr_ADDDATE"), "10%", "center", "noWrap")

        ' The total from the count query is passed in with the recordset. The page itself is
        ' passed as Me.
        Call objList.WGBindRecordSet(objRst, "objRst", "form_Data", "../", mlngTotalRds, Me)
        objRst = Nothing

        ' When WGExport returns true, the response ends here, right after the export.
        If objList.WGExport(False) Then
            Call Response.End()
        End If
    End Sub

    ''' <summary>
    ''' aField(0) holds the column name given as the first argument of WGAddColumn, and it selects
    ''' the branch.
    ''' </summary>
    Public Function getTdFieldValue(ByVal aField)
        Dim s
        Dim sType


        sType = aField(0)
        Select Case sType
            Case "select"
                ' Counts work items for this record under the current task with a non-empty state.
                ' The next query counts the same under every other task.
                strSql = "select count(gguid) as counts from prm_works where"
                strSql = strSql & " mainguid=" & SqlEncodeUnicode(objList.goWGRecordSet("gguid").Value.ToString()) & " and state<>''"
                strSql = strSql & " and tasktp=" & SqlEncodeUnicode("CHKR") & " and tguid=" & SqlEncodeUnicode(sTaskGuid) & " "
                ' These counts are kept in page fields for the "reference" cell of the same row.
                ' That works only while the "select" column comes before "reference".
                iCurUsedCount = getSQLCount2("", strSql)

                strSql = "select count(gguid) as counts from prm_works where"
                strSql = strSql & " mainguid=" & SqlEncodeUnicode(objList.goWGRecordSet("gguid").Value.ToString()) & " and state<>''"
                strSql = strSql & " and tasktp=" & SqlEncodeUnicode("CHKR") & " and tguid<>" & SqlEncodeUnicode(sTaskGuid) & " "
                iOtherUsedCount = getSQLCount2("", strSql)

                ' A non-empty gsWGShowType gives plain output with no checkbox, though the counts
                ' above are still taken.
                If objList.gsWGShowType <> "" Then
                    s = ""
                Else
                    ' The checkbox is enabled only when the record has no work item in this task
                    ' and bCanAdd is true. Its id adds the row counter, so each row gets a
                    ' distinct id.
                    If iCurUsedCount = 0 And bCanAdd Then
                        s = s & "<input type='checkbox' name='check_addconf'  id='chk_data" & objList.giWGTRCount & "' value='" & objList.goWGRecordSet("gguid").Value.ToString() & "' onclick=""javascript:delcheckall('" & objList.goWGRecordSet("gguid").Value.ToString() & "', chk_data" & objList.giWGTRCount & ");"" >"
                    Else
                        s = s & "<input type='checkbox' name='check_addconf' value='' disabled>"
                    End If
                    s = s & getStateImgHtml("PCHKRSTATE", objList.goWGRecordSet("state").Value.ToString, "", "", "", "", "")


                End If
            Case "reference"
                If objList.gsWGShowType <> "" Then
                    ' In plain output the cell shows the state from the PCHKRSTATE list instead of
                    ' icons.
                    s = getCollInfo("PCHKRSTATE", objList.goWGRecordSet("state").Value.ToString, "")
                Else
                    If iCurUsedCount <> 0 Then
                        s = s & "<img src=""../images/clip.gif"" title=""" & getRes("ptest_res", "ptTask_WorkBeUsed ") & """ WIDTH=""8"" HEIGHT=""16"">"
                    End If
                    If iOtherUsedCount <> 0 Then
                        ' The count of other tasks goes into the icon title and is also shown in
                        ' red. For example, a value of 2 shows "(2)".
                        s = s & "<img src=""../images/assistant.gif"" width=""16px"" height=""16px"" title=""" & getRes("ptest_res", "ptTask_WorkBeOthUsed") & iOtherUsedCount & """><font color=red>(" & iOtherUsedCount & ")</font>"
                    End If
                End If
            Case "btime"
                If objList.gsWGShowType <> "" Then
                    ' Plain output uses FmtTime100 and the HTML view uses FmtTime2 for the same
                    ' btime value.
                    s = s & FmtTime100(objList.goWGRecordSet("btime").Value.ToString())
                Else
                    s = s & FmtTime2(objList.goWGRecordSet("btime").Value.ToString())
                End If
            Case "chkrcd"
                If objList.gsWGShowType <> "" Then
                    s = objList.goWGRecordSet(sType).Value.ToString
                Else

                    s = s & "<a href=""javascript:showdetailchkr(" & objList.giWGTRCount & ", '" & objList.goWGRecordSet("gguid").Value.ToString() & "');"" alt=" & getRes("chkr_res", "ptMsgViewDetail") & ">"
                    s = s & HtmlEncode(objList.goWGRecordSet(sType).Value.ToString & "")
                    s = s & "</a>"
                    ' Collects the ids of the rendered rows as a comma-separated list, adding a
                    ' comma only after the first. Rows a and b give "a,b". Plain output does not
                    ' add to it.
                    If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
                    sGuidListString = sGuidListString & objList.goWGRecordSet("gguid").Value.ToString & ""
                End If
            Case "chkroutline"
                If objList.gsWGShowType <> "" Then
                    s = objList.goWGRecordSet(sType).Value.ToString
                Else
                    ' The title holds the full encoded text, while the visible text is cut to 30
                    ' characters.
                    s = s & "<font title=""" & HtmlEncode(objList.goWGRecordSet(sType).Value.ToString) & """>"
                    ' The text is encoded before GetBrief, so the 30-character cut counts encoded
                    ' characters, and an entity such as &amp; counts as five.
                    s = s & GetBrief(HtmlEncode(objList.goWGRecordSet(sType).Value.ToString & ""), 30)
                    s = s & "</font>"
                End If
            ' Any other column name yields an empty cell.
            Case Else
                s = ""
        End Select
        getTdFieldValue = s
    End Function

End Class
