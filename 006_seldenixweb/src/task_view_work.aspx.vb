Imports seldenix.common

''' <summary>
''' Renders one task's work overview. Page_Load finds the project and task, totals works of four
''' kinds (REQR, CHKR, BUGRR, BUGRT) through GetCounts, works out view and add rights, and builds
''' the matching links. It then fills four GridPage lists of up to ten rows each. getTdFieldValue's
''' cases match every column added with the "callb" kind, so one method formats cells for all four
''' grids.
''' </summary>
Public Class task_view_work
    Inherits System.Web.UI.Page
    '参数
    Protected msPGuid, msUguid
    ''' <summary>
    ''' arrTask is first loaded by getTaskArray in Page_Load. Each Init*ListTen method then
    ''' overwrites it with getTaskArray2, so code after Page_Load's permission block sees the
    ''' getTaskArray2 result.
    ''' </summary>
    Protected sTaskGuid, arrTask
    ''' <summary>
    ''' strSQL is shared and rebuilt from scratch by each list method. objRst1..objRst4 each belong
    ''' to one list and are released right after binding.
    ''' </summary>
    Protected strSQL, objRst1, objRst2, objRst3, objRst4
    ''' <summary>
    ''' Totals for the four work kinds. They start as Nothing and grow across the recursive
    ''' GetCounts calls that receive them ByRef.
    ''' </summary>
    Protected iREQRAllWorks, iCHKRAllWorks, iBUGRRAllWorks, iBUGRTAllWorks
    Protected iREQRWorked, iCHKRWorked, iBUGRRWorked, iBUGRTWorked
    Protected iREQRWorking, iCHKRWorking, iBUGRRWorking, iBUGRTWorking
    ''' <summary>
    ''' HTML fragments: a real link when the matching flag allows it, grey text otherwise. They stay
    ''' Nothing when arrTask is not an array.
    ''' </summary>
    Protected sREQRViewWorkLink, sCHKRViewWorkLink, sBUGRRViewWorkLink, sBUGRTViewWorkLink
    Protected sREQRAddWorkLink, sCHKRAddWorkLink, sBUGRRAddWorkLink, sBUGRTAddWorkLink
    ''' <summary>
    ''' Set only inside Page_Load's IsArray branch. task_noresview is checked last and clears all
    ''' four flags.
    ''' </summary>
    Protected bCanViewWork, bCanAddREQRWork, bCanAddCHKRWork, bCanAddBUGRWork
    Protected i, sReqrGuid, sChkrGuid, bCanDelete
    ''' <summary>
    ''' Set by the two bug list methods before it is used as the w.tasktp search value.
    ''' </summary>
    Protected sTaskType
    ''' <summary>
    ''' Each list keeps its own where string, because a " 1 &lt;&gt;1 " guard may be appended to it.
    ''' strOrderBy is shared and overwritten by each list.
    ''' </summary>
    Protected strWhere, strWhere2, strWhere3, strWhere4, strOrderBy
    ''' <summary>
    ''' Comma-joined gguid lists, one per grid. getTdFieldValue fills them while it renders code
    ''' cells in the mode where gsWGShowType is empty.
    ''' </summary>
    Protected sGuidListString
    Protected sGuidListString2
    Protected sGuidListString3
    Protected sGuidListString4

    ''' <summary>
    ''' Four independent grids. Page_Load gives each one a distinct table id before it is built.
    ''' </summary>
    Protected objList1 As New GridPage
    Protected objList2 As New GridPage
    Protected objList3 As New GridPage
    Protected objList4 As New GridPage
    
#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动它。
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Order matters: login check, then project and task ids, then counts and rights, then the four
    ''' lists. Any list may end the response early when it exports.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        Call WriteAspHeader()
        ' Runs before getLoginInfo is read. Appending "" turns a missing value into an empty
        ' string, so the string comparisons below still work.
        Call LoginCheck()
        msUguid = getLoginInfo("gguid") & ""
        msPGuid = Request.QueryString("pguid") & ""
        ' With no pguid in the query string, the project comes from getLastPCd.
        If msPGuid = "" Then
            msPGuid = getLastPCd()
        End If
        sTaskGuid = Request.QueryString("tiid") & ""
        arrTask = getTaskArray(msPGuid, sTaskGuid)

        
        ' When no task array comes back, the counts, flags and links are skipped, but the four
        ' lists are still built below.
        If IsArray(arrTask) = True Then

            ' Each call adds into three ByRef page fields. These fields are not reset here, so
            ' each kind's totals come only from its own call.
            call GetCounts(sTaskGuid,"REQR",iREQRAllWorks,iREQRWorked,iREQRWorking)
            call GetCounts(sTaskGuid,"CHKR",iCHKRAllWorks,iCHKRWorked,iCHKRWorking)
            call GetCounts(sTaskGuid,"BUGRR",iBUGRRAllWorks,iBUGRRWorked,iBUGRRWorking)
            call GetCounts(sTaskGuid,"BUGRT",iBUGRTAllWorks,iBUGRTWorked,iBUGRTWorking)

            ' /* private task , project create , project adminstrator , 更新人，答复人 可以看所有任务 */
            If (getPerm(msPGuid, "task_tbrow") Or getPerm(msPGuid, "task_tadmin") Or (msUguid = arrTask(9)) Or (msUguid = arrTask(10)) Or (msUguid = arrTask(11))) And arrTask(3) <> "" And arrTask(10) <> "" Then
                ' Viewing needs one of the two task permissions or a login id matching arrTask(9),
                ' (10) or (11). In every case arrTask(3) and arrTask(10) must also be non-empty.
                bCanViewWork = True
            Else
                bCanViewWork = False
            End If
            ' Adding works needs the same two non-empty fields, plus arrTask(5) equal to "P" or
            ' "N". Otherwise all three add flags are cleared in the Else branch.
            If (arrTask(3) <> "" And arrTask(10) <> "") And (arrTask(5) = "P" or arrTask(5)="N") Then
                ' A login id equal to arrTask(9), or the padmin permission, grants all three add
                ' rights at once.
                if (msUguid = arrTask(9)) or getPerm(msPGuid, "padmin") Then
                    bCanAddREQRWork = True
                    bCanAddCHKRWork = True
                    bCanAddBUGRWork = True
                Else
                    ' Otherwise each add right depends on its own permission. The single
                    ' bugr_bconfirm permission covers both bug kinds.
                    if getPerm(msPGuid, "reqr_rconfirm") then
                        bCanAddREQRWork = true
                    Else
                        bCanAddREQRWork = False
                    End If
                    if getPerm(msPGuid, "chkr_cconfirm") then
                        bCanAddCHKRWork = true
                    Else
                        bCanAddCHKRWork = False
                    End If
                    if getPerm(msPGuid, "bugr_bconfirm") then
                        bCanAddBUGRWork = true
                    Else
                        bCanAddBUGRWork = False
                    End If
                End If
            else
                bCanAddREQRWork = False
                bCanAddCHKRWork = False
                bCanAddBUGRWork = False
            End If
            ' Evaluated after every grant above, so this permission always wins and leaves the
            ' page with view and add links disabled.
            if getperm(msPGuid, "task_noresview") Then
                bCanViewWork=false
                bCanAddREQRWork = False
                bCanAddCHKRWork = False
                bCanAddBUGRWork = False
            End If

            ' Both ids are encoded once and reused in every link below.
            Dim sPGuidUrl As String = UrlParam(msPGuid)
            Dim sTaskGuidUrl As String = UrlParam(sTaskGuid)
            If bCanViewWork Then
                ' Every link starts with the getLastPCdUrl() parameters, followed by pguid and
                ' tiid. The label comes from the plan_res resource.
                sREQRViewWorkLink = "<a href='task_reqrdetail.aspx?" & getLastPCdUrl() & "&pguid=" & sPGuidUrl & "&tiid=" & sTaskGuidUrl & "'>" & getRes("plan_res", "ptVIEWWORK") & "</a>"
                sCHKRViewWorkLink = "<a href='task_chkrdetail.aspx?" & getLastPCdUrl() & "&pguid=" & sPGuidUrl & "&tiid=" & sTaskGuidUrl & "'>" & getRes("plan_res", "ptVIEWWORK") & "</a>"
                ' BUGRR and BUGRT share one detail page. The ".tp" parameter tells them apart.
                sBUGRRViewWorkLink = "<a href='task_bugrdetail.aspx?" & getLastPCdUrl() & "&pguid=" & sPGuidUrl & "&.tp=BUGRR&tiid=" & sTaskGuidUrl & "'>" & getRes("plan_res", "ptVIEWWORK") & "</a>"
                sBUGRTViewWorkLink = "<a href='task_bugrdetail.aspx?" & getLastPCdUrl() & "&pguid=" & sPGuidUrl & "&.tp=BUGRT&tiid=" & sTaskGuidUrl & "'>" & getRes("plan_res", "ptVIEWWORK") & "</a>"
            Else
                ' A disabled action keeps its label but is shown as grey text instead of a link.
                sREQRViewWorkLink = "<font color=gray>" & getRes("plan_res", "ptVIEWWORK") & "</font>"
                sCHKRViewWorkLink = "<font color=gray>" & getRes("plan_res", "ptVIEWWORK") & "</font>"
                sBUGRRViewWorkLink = "<font color=gray>" & getRes("plan_res", "ptVIEWWORK") & "</font>"
                sBUGRTViewWorkLink = "<font color=gray>" & getRes("plan_res", "ptVIEWWORK") & "</font>"
            End If
            If bCanAddREQRWork Then
                sREQRAddWorkLink = "<a href='task_reqrlist.aspx?" & getLastPCdUrl() & "&pguid=" & sPGuidUrl & "&tiid=" & sTaskGuidUrl & "'>" & getRes("plan_res", "ptADDWORK") & "</a>"
            Else
                sREQRAddWorkLink = "<font color=gray>" & getRes("plan_res", "ptADDWORK") & "</font>"
            End If
            If bCanAddCHKRWork Then
                sCHKRAddWorkLink = "<a href='task_chkrlist.aspx?" & getLastPCdUrl() & "&pguid=" & sPGuidUrl & "&tiid=" & sTaskGuidUrl & "'>" & getRes("plan_res", "ptADDWORK") & "</a>"
            Else
                    sCHKRAddWorkLink = "<font color=gray>" & getRes("plan_res", "ptADDWORK") & "</font>"
            End If
            If bCanAddBUGRWork Then
                ' One flag, bCanAddBUGRWork, controls both bug add links.
                sBUGRRAddWorkLink = "<a href='task_bugrlist.aspx?" & getLastPCdUrl() & "&pguid=" & sPGuidUrl & "&.tp=BUGRR&tiid=" & sTaskGuidUrl & "'>" & getRes("plan_res", "ptADDWORK") & "</a>"
                sBUGRTAddWorkLink = "<a href='task_bugrlist.aspx?" & getLastPCdUrl() & "&pguid=" & sPGuidUrl & "&.tp=BUGRT&tiid=" & sTaskGuidUrl & "'>" & getRes("plan_res", "ptADDWORK") & "</a>"
            Else
                
                    sBUGRRAddWorkLink = "<font color=gray>" & getRes("plan_res", "ptADDWORK") & "</font>"
                    sBUGRTAddWorkLink = "<font color=gray>" & getRes("plan_res", "ptADDWORK") & "</font>"

            End If

        End If
        '列表显示开始
        objList1.gsWGTableID = "Tdreqr"
        ' The table ids differ so the four grids do not collide on one page.
        objList2.gsWGTableID = "Tdchkr"
        objList3.gsWGTableID = "Tdbugrr"
        objList4.gsWGTableID = "Tdbugrt"


        ' Built in this order. If one of them exports, Response.End stops the page before the
        ' later lists are built.
        Call InitReqrListTen()
        Call InitChkrListTen()
        Call InitBugRrListTen()
        Call InitBugRtListTen()
    End Sub


    ''' <summary>
    ''' Appending "" turns Nothing into an empty string before encoding. Any apostrophe left by
    ''' UrlEncode becomes %27, so the value cannot close the single-quoted href it is placed in.
    ''' Example: "a b" becomes "a+b".
    ''' </summary>
    Private Function UrlParam(ByVal sValue As String) As String
        Return Server.UrlEncode(sValue & "").Replace("'", "%27")
    End Function


    ''' <summary>
    ''' Walks the child tasks of istiid (rows whose gguidp equals it). A child with a blank tasktp
    ''' is searched recursively; a child with a tasktp has its works counted. Counting always uses
    ''' the caller's istasktp, not the child's tasktp. A task with no children counts its own works.
    ''' Example: T has child A (blank tasktp) with child B (tasktp set), and child C (tasktp set).
    ''' Works of B and C are counted, but not those of T or A.
    ''' </summary>
    Public function GetCounts(istiid,istasktp,byref allCounts,byref workedCounts,byref workingCounts)
    
        dim sQuery,rs,istask_gguid,tasktp       
        istask_gguid=istiid
    
        sQuery = "select gguid,tasktp from prm_task where gguidp = " & SqlEncodeUnicode(istask_gguid)
        ' A failed query writes the database error text and ends the whole response.
        if OpenDbRst("" , sQuery, rs, true) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        end if
        If Not rs.eof Then
            do while not rs.eof
                ' istask_gguid is reused for the current child here. When the loop runs, the else
                ' branch below never uses the original id.
                istask_gguid=rs("gguid").value.tostring
                tasktp=rs("tasktp").value.tostring
                if trim(tasktp & "")="" then
                    call GetCounts(istask_gguid,istasktp,allCounts,workedCounts,workingCounts)
                else
                    call GetEachValue(istask_gguid,istasktp,allCounts,workedCounts,workingCounts)
                end if
                rs.movenext

            loop
        else
            ' Leaf case: istask_gguid still equals istiid, so the task itself is counted.
            call GetEachValue(istask_gguid,istasktp,allCounts,workedCounts,workingCounts)
        end if
        rs = nothing

    end function


    ''' <summary>
    ''' Adds this task's works of type stasktp to the running totals. Rows with state 'Y' count as
    ''' worked; any other state counts as working. In SQL a NULL state matches neither test, so such
    ''' rows land in neither count.
    ''' </summary>
    Public function GetEachValue(stiid, stasktp, byref allCounts, byref workedCounts, byref workingCounts)
        dim sQuery
        'Works Worked
        sQuery = "select COUNT(MAINGUID) as counts from prm_works where tasktp=" & SqlEncodeUnicode(stasktp) & " and tguid=" & SqlEncodeUnicode(stiid) & " and state='Y'"
        workedCounts = workedCounts + getSQLCount2("", sQuery)

        'Works Working
        sQuery = "select COUNT(MAINGUID) as counts from prm_works where tasktp=" & SqlEncodeUnicode(stasktp) & " and tguid=" & SqlEncodeUnicode(stiid) & " and state<>'Y'"
        workingCounts = workingCounts + getSQLCount2("", sQuery)

        ' allCounts is recomputed from the running sums, not incremented. Example: a first leaf
        ' with 2 worked and 3 working gives all = 5. A second leaf with 1 worked and 0 working
        ' gives worked 3, working 3, all 6.
        allCounts = workedCounts + workingCounts
    end function


    ''' <summary>
    ''' aField(0) holds the column name. Every list aliases its columns uniquely (btime2, state3,
    ''' bugrcd4 and so on), so the name alone picks the grid whose current record is read. An empty
    ''' gsWGShowType produces HTML; any other value produces plain values. Names with no matching
    ''' case return "".
    ''' </summary>
    Public Function getTdFieldValue(aField)
        Dim Value
        Dim tdValue
        Value = aField(0)
        Select Case Value
            Case "btime"
                ' tdValue starts as Nothing, so concatenating with it just yields the formatted
                ' time.
                If objList1.gsWGShowType <> "" Then
                    tdValue = tdValue & FmtTime100(objList1.goWGRecordSet("btime").Value.tostring)
                Else
                    tdValue = tdValue & FmtTime2(objList1.goWGRecordSet("btime").Value.tostring)
                End If
            Case "state"
                If objList1.gsWGShowType <> "" Then
                    ' A non-empty show type gives the state's text from getCollInfo. Otherwise
                    ' getStateImgHtml gives an HTML image for the same PWORKSTATE value.
                    tdValue = getCollInfo("PWORKSTATE", objList1.goWGRecordSet(Value).Value.tostring, "")
                Else
                    tdValue = getStateImgHtml("PWORKSTATE", objList1.goWGRecordSet(Value).Value.tostring, "", "", "", "", "")
                End If
            Case "reqrcd"
                If objList1.gsWGShowType <> "" Then
                    tdValue = objList1.goWGRecordSet(Value).Value.tostring
                Else
                    ' The link calls showdetailreqr with the grid's giWGTRCount and the row's
                    ' gguid. The gguid is also recorded in sGuidListString.
                    tdValue = "<a href=""javascript:showdetailreqr(" & objList1.giWGTRCount & ", '" & objList1.goWGRecordSet("gguid").Value.tostring & "');"" alt=" & getRes("reqr_res", "ptMsgViewDetail") & ">" & objList1.goWGRecordSet(Value).Value.tostring & "</a>"
                    ' The comma goes only between entries. Example: after "g1", adding "g2" gives
                    ' "g1,g2".
                    if sGuidListString <> "" then
                        sGuidListString=sGuidListString & ","
                    end if
                    sGuidListString=sGuidListString & objList1.goWGRecordSet("gguid").Value.tostring
                End If
            Case "reqroutline"
                If objList1.gsWGShowType <> "" Then
                    tdValue = objList1.goWGRecordSet(Value).Value.tostring
                Else
                    ' The full HTML-encoded outline goes in the title tooltip. getBrief shortens
                    ' the visible text with a limit of 30.
                    tdValue = "<font title=""" & HtmlEncode(objList1.goWGRecordSet(Value).Value.tostring) & """>" & getBrief(HtmlEncode(objList1.goWGRecordSet(Value).Value.tostring & ""), 30) & "</font>"
                End If
            Case "btime2"
                If objList2.gsWGShowType <> "" Then
                    tdValue = tdValue & FmtTime100(objList2.goWGRecordSet("btime2").Value.tostring)
                Else
                    tdValue = tdValue & FmtTime2(objList2.goWGRecordSet("btime2").Value.tostring)
                End If
            Case "state2"
                If objList2.gsWGShowType <> "" Then
                    tdValue = getCollInfo("PWORKSTATE", objList2.goWGRecordSet(Value).Value.tostring, "")
                Else
                    tdValue = getStateImgHtml("PWORKSTATE", objList2.goWGRecordSet(Value).Value.tostring, "", "", "", "", "")
                End If
            Case "chkrcd"
                If objList2.gsWGShowType <> "" Then
                    tdValue = objList2.goWGRecordSet(Value).Value.tostring
                Else
                    tdValue = "<a href=""javascript:showdetailchkr(" & objList2.giWGTRCount & ", '" & objList2.goWGRecordSet("gguid").Value.tostring & "');"" alt=" & getRes("chkr_res", "ptMsgViewDetail") & ">" & objList2.goWGRecordSet(Value).Value.tostring & "</a>"
                    if sGuidListString2 <> "" then
                        sGuidListString2=sGuidListString2 & ","
                    end if
                    sGuidListString2=sGuidListString2 & objList2.goWGRecordSet("gguid").Value.tostring
                End If
            Case "chkroutline"
                If objList2.gsWGShowType <> "" Then
                    tdValue = objList2.goWGRecordSet(Value).Value.tostring
                Else
                    tdValue = "<font title=""" & HtmlEncode(objList2.goWGRecordSet(Value).Value.tostring) & """>" & getBrief(HtmlEncode(objList2.goWGRecordSet(Value).Value.tostring & ""), 30) & "</font>"
                End If
            Case "btime3"
                If objList3.gsWGShowType <> "" Then
                    tdValue = tdValue & FmtTime100(objList3.goWGRecordSet("btime3").Value.tostring)
                Else
                    tdValue = tdValue & FmtTime2(objList3.goWGRecordSet("btime3").Value.tostring)
                End If
            Case "state3"
                If objList3.gsWGShowType <> "" Then
                    tdValue = getCollInfo("PWORKSTATE", objList3.goWGRecordSet(Value).Value.tostring, "")
                Else
                    tdValue = getStateImgHtml("PWORKSTATE", objList3.goWGRecordSet(Value).Value.tostring, "", "", "", "", "")
                End If
            Case "bugrcd"
                If objList3.gsWGShowType <> "" Then
                    tdValue = objList3.goWGRecordSet(Value).Value.tostring
                Else
                    tdValue = "<a href=""javascript:showdetailbugrr(" & objList3.giWGTRCount & ", '" & objList3.goWGRecordSet("gguid").Value.tostring & "');"" alt=" & getRes("bugr_res", "ptMsgViewDetail") & ">" & objList3.goWGRecordSet(Value).Value.tostring & "</a>"
                    if sGuidListString3 <> "" then
                        sGuidListString3=sGuidListString3 & ","
                    end if
                    sGuidListString3=sGuidListString3 & objList3.goWGRecordSet("gguid").Value.tostring
                End If
            Case "bugroutline"
                ' Three modes: CSV gets the raw text, any other non-empty show type gets
                ' HTML-encoded text, and an empty show type gets the tooltip plus brief.
                If objList3.gsWGShowType = "CSV" Then
                    tdValue = objList3.goWGRecordSet(Value).Value.tostring
                ElseIf objList3.gsWGShowType <> "" Then
                    tdValue = HtmlEncode(objList3.goWGRecordSet(Value).Value.tostring & "")
                Else
                    tdValue = "<font title=""" & HtmlEncode(objList3.goWGRecordSet(Value).Value.tostring) & """>" & getBrief(HtmlEncode(objList3.goWGRecordSet(Value).Value.tostring & ""), 30) & "</font>"
                End If
            Case "btime4"
                If objList4.gsWGShowType <> "" Then
                    tdValue = tdValue & FmtTime100(objList4.goWGRecordSet("btime4").Value.tostring)
                Else
                    tdValue = tdValue & FmtTime2(objList4.goWGRecordSet("btime4").Value.tostring)
                End If
            Case "state4"
                If objList4.gsWGShowType <> "" Then
                    tdValue = getCollInfo("PWORKSTATE", objList4.goWGRecordSet(Value).Value.tostring, "")
                Else
                    tdValue = getStateImgHtml("PWORKSTATE", objList4.goWGRecordSet(Value).Value.tostring, "", "", "", "", "")
                End If
            Case "bugrcd4"
                If objList4.gsWGShowType <> "" Then
                    tdValue = objList4.goWGRecordSet(Value).Value.tostring
                Else
                    ' Same as the other code columns, but for grid 4. It calls showdetailbugrt and
                    ' records the gguid in sGuidListString4.
                    tdValue = "<a href=""javascript:showdetailbugrt(" & objList4.giWGTRCount & ", '" & objList4.goWGRecordSet("gguid").Value.tostring & "');"" alt=" & getRes("bugr_res", "ptMsgViewDetail") & ">" & objList4.goWGRecordSet(Value).Value.tostring & "</a>"
                    if sGuidListString4 <> "" then
                        sGuidListString4=sGuidListString4 & ","
                    end if
                    sGuidListString4=sGuidListString4 & objList4.goWGRecordSet("gguid").Value.tostring
                End If
            Case "bugroutline4"
                If objList4.gsWGShowType <> "" Then
                    tdValue = objList4.goWGRecordSet(Value).Value.tostring
                Else
                    tdValue = "<font title=""" & HtmlEncode(objList4.goWGRecordSet(Value).Value.tostring) & """>" & getBrief(HtmlEncode(objList4.goWGRecordSet(Value).Value.tostring & ""), 30) & "</font>"
                End If
            Case Else
                tdValue = ""
        End Select
        ' The function's return value is the last tdValue.
        getTdFieldValue = tdValue
    End Function

    '提交申请的任务
    Private Function InitReqrListTen()
        ' Setup order: init, parse request parameters, then three search filters (project, task,
        ' work type), then build the where and order clauses, run the query, define columns, bind,
        ' and finally check for export.
        objList1.WGInit()
        objList1.WGParamParse()
        objList1.WGResetSearchArray(3)
        objList1.WGAddSearch("reqr.pguid", "text", msPGuid, "")
        objList1.WGAddSearch("w.tguid", "text", sTaskGuid, "")
        objList1.WGAddSearch("w.tasktp", "text", "REQR", "")

        ' arrTask is refetched here. An empty arrTask(2) appends " 1 <>1 ", which makes the where
        ' clause false, so the grid shows no rows.
        arrTask = getTaskArray2(msPGuid, sTaskGuid)
        If arrTask(2) = "" Then
            strWhere = strWhere & " 1 <>1 "
        End If
        ' Merges the base where text with the search entries added above.
        strWhere = objList1.WGBuildSearchSQL(strWhere)
        ' Newest first by reqr.btime unless the grid's parameters give another order.
        strOrderBy = objList1.WGBuildOrderBySQL("reqr.btime desc", "reqr.btime desc")

        ' The query returns at most 10 rows. w.state is aliased "state" to match the callb case in
        ' getTdFieldValue.
        strSQL = "SELECT Top 10 reqr.gguid, reqr.reqrcd, reqr.reqroutline,reqr.btime,"
        strSQL = strSQL & " reqr.reqrtp,reqr.pguid,"
        strSQL = strSQL & " sys_project.pname, sys_pver.pvname, sys_pmodule.pmname,"
        strSQL = strSQL & " reqr.priority,reqr.severity,sys_user.uname,"
        strSQL = strSQL & " w.gguid as wguid,w.state as state "
        ' Five opening brackets nest the joins one per line. The inner join on prm_works keeps
        ' only items that have a work row. The left joins keep items whose module, project,
        ' version or user is missing.
        strSQL = strSQL & " FROM ((((("
        strSQL = strSQL & " reqr LEFT JOIN sys_pmodule ON reqr.mguid = sys_pmodule.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_project ON reqr.pguid = sys_project.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_pver ON reqr.vguid = sys_pver.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_user ON reqr.uguid = sys_user.gguid)"
        strSQL = strSQL & " INNER JOIN prm_works w ON reqr.gguid = w.mainguid)"

        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If
        ' Same error handling as GetCounts: on failure, write the database error and end the
        ' response.
        If OpenDbRst("" , strSQL, objRst1, false) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        objList1.WGResetColumnArray(9)
        ' Columns of kind "callb" are exactly those formatted by getTdFieldValue. Plain columns
        ' (empty kind) show the field as it is.
        objList1.WGAddColumn("state", "callb", "", getRes("reqr_res", "ptREQR_CURSTATE"), "5%", "center", "noWrap")
        objList1.WGAddColumn("reqrcd", "callb", "", getRes("reqr_res", "ptREQR_CODE"), "10%", "center", "noWrap")
        objList1.WGAddColumn("reqroutline", "callb", "", getRes("reqr_res", "ptREQR_FUN_DESC"), "30%", "left", "")
        objList1.WGAddColumn("pvname", "", "", getRes("ptest_res", "ptVER_VALID"), "10%", "center", "noWrap")
        objList1.WGAddColumn("pmname", "", "", getRes("ptest_res", "ptMD_NAME"), "10%", "center", "noWrap")
        objList1.WGAddColumn("reqrtp", "info:prm_reqtype", "", getRes("reqr_res", "ptreqr_TYPE"), "10%", "center", "noWrap")
        objList1.WGAddColumn("uname", "", "", getRes("reqr_res", "ptREQR_ADD_MAN"), "5%", "center", "noWrap")
        objList1.WGAddColumn("btime", "callb", "", getRes("reqr_res", "ptREQR_ADDDATE"), "10%", "center", "noWrap")
        ' Me is passed along with the recordset and its name.
        call objList1.WGBindRecordSet(objRst1, "objRst1", "form_Data", "../", 10, Me)
        objRst1 = Nothing
        ' When WGExport returns True, the response ends here, so no later list is built.
        If objList1.WGExport(False) Then
            Response.End()
        End If
    End Function


    '检查的任务
    Private Function InitChkrListTen()
        objList2.WGInit()
        objList2.WGParamParse()
        objList2.WGResetSearchArray(3)
        objList2.WGAddSearch("chkr.pguid", "text", msPGuid, "")
        objList2.WGAddSearch("w.tguid", "text", sTaskGuid, "")
        objList2.WGAddSearch("w.tasktp", "text", "CHKR", "")

        arrTask = getTaskArray2(msPGuid, sTaskGuid)
        If arrTask(2) = "" Then
                strWhere2 = strWhere2 & " 1 <>1 "
        End If
        strWhere2 = objList2.WGBuildSearchSQL(strWhere2)
        strOrderBy = objList2.WGBuildOrderBySQL("chkr.btime desc", "chkr.btime desc")

        ' btime and state are aliased btime2 and state2 so getTdFieldValue can tell this grid's
        ' cells from grid 1's.
        strSQL = "SELECT Top 10 chkr.gguid, chkr.chkrcd, chkr.chkroutline,chkr.btime as btime2,"
        strSQL = strSQL & " chkr.testtp,chkr.pguid,chkr.chkrtestdesc, "
        strSQL = strSQL & " sys_project.pname, sys_pver.pvname, sys_pmodule.pmname,"
        strSQL = strSQL & " chkr.priority,chkr.severity,sys_user.uname,"
        strSQL = strSQL & " w.gguid as wguid,w.state as state2 "
        strSQL = strSQL & " FROM ((((("
        strSQL = strSQL & " chkr LEFT JOIN sys_pmodule ON chkr.mguid = sys_pmodule.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_project ON chkr.pguid = sys_project.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_pver ON chkr.vguid = sys_pver.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_user ON chkr.uguid = sys_user.gguid)"
        strSQL = strSQL & " INNER JOIN prm_works w ON chkr.gguid = w.mainguid)"

        If strWhere2 <> "" Then
            strSQL = strSQL & " where " & strWhere2
        End If
        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If
        If OpenDbRst("" , strSQL, objRst2, false) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        ' Non-empty show types get one more column slot, for chkrtestdesc added below.
        If objList2.gsWGShowType = "" Then
        	objList2.WGResetColumnArray(9)
        Else
            objList2.WGResetColumnArray(10)
        End If
        objList2.WGAddColumn("state2", "callb", "", getRes("chkr_res", "ptCHKR_CURSTATE"), "5%", "center", "noWrap")
        objList2.WGAddColumn("chkrcd", "callb", "", getRes("chkr_res", "ptCHKR_CODE"), "10%", "center", "noWrap")
        objList2.WGAddColumn("chkroutline", "callb", "", getRes("chkr_res", "ptCHKR_FUN_DESC"), "30%", "left", "")
        objList2.WGAddColumn("pvname", "", "", getRes("ptest_res", "ptVER_VALID"), "10%", "center", "noWrap")
        objList2.WGAddColumn("pmname", "", "", getRes("ptest_res", "ptMD_NAME"), "10%", "center", "noWrap")
        objList2.WGAddColumn("testtp", "info:prm_testtype", "", getRes("chkr_res", "ptCHKR_TYPE"), "10%", "center", "noWrap")
        objList2.WGAddColumn("uname", "", "", getRes("chkr_res", "ptCHKR_ADD_MAN"), "5%", "center", "noWrap")
        If objList2.gsWGShowType <> "" Then
            ' The operation description column exists only when gsWGShowType is non-empty.
            objList2.WGAddColumn2("chkrtestdesc", "decode", "", getRes("chkr_res", "ptCHKR_OPERATION"), "5%", "center", "noWrap", "N")
        End If
        objList2.WGAddColumn("btime2", "callb", "", getRes("chkr_res", "ptCHKR_ADDDATE"), "10%", "center", "noWrap")
        call objList2.WGBindRecordSet(objRst2, "objRst2", "form_Data", "../", 10, Me)
        objRst2 = Nothing
        If objList2.WGExport(False) Then
            Response.End()
        End If
    End Function

    '错误报告恢复的任务
    Private Function InitBugRrListTen()
        ' sTaskType feeds the w.tasktp filter. This list and the next share the bugr table and
        ' differ only in this value.
        sTaskType = "BUGRR"
        objList3.WGInit()
        objList3.WGParamParse()
        objList3.WGResetSearchArray(3)
        objList3.WGAddSearch("bugr.pguid", "text", msPGuid, "")
        objList3.WGAddSearch("w.tguid", "text", sTaskGuid, "")
        objList3.WGAddSearch("w.tasktp", "text", sTaskType, "")

        arrTask = getTaskArray2(msPGuid, sTaskGuid)
        If arrTask(2) = "" Then
            strWhere3 = strWhere3 & " 1 <>1 "
        End If
        strWhere3 = objList3.WGBuildSearchSQL(strWhere3)
        strOrderBy = objList3.WGBuildOrderBySQL("bugr.btime desc", "bugr.btime desc")

        ' btime and state are aliased with a 3 to keep them apart from grid 4, which reads the
        ' same bugr columns.
        strSQL = "SELECT Top 10 bugr.gguid, bugr.bugrcd, bugr.bugroutline,bugr.btime as btime3,"
        strSQL = strSQL & " bugr.pguid,"
        strSQL = strSQL & " sys_project.pname, sys_pver.pvname, sys_pmodule.pmname,"
        strSQL = strSQL & " bugr.priority,bugr.severity,sys_user.uname,"
        strSQL = strSQL & " w.gguid as wguid,w.state as state3 "
        strSQL = strSQL & " FROM ((((("
        strSQL = strSQL & " bugr LEFT JOIN sys_pmodule ON bugr.mguid = sys_pmodule.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_project ON bugr.pguid = sys_project.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_pver ON bugr.vguid = sys_pver.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_user ON bugr.uguid = sys_user.gguid)"
        strSQL = strSQL & " INNER JOIN prm_works w ON bugr.gguid = w.mainguid)"

        If strWhere3 <> "" Then
            strSQL = strSQL & " where " & strWhere3
        End If
        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If
        If OpenDbRst("" , strSQL, objRst3, false) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        ' Bug lists have no type column, so they add seven columns.
        objList3.WGResetColumnArray(8)
        objList3.WGAddColumn("state3", "callb", "", getRes("bugr_res", "ptBUGR_CURSTATE"), "5%", "center", "noWrap")
        objList3.WGAddColumn("bugrcd", "callb", "", getRes("bugr_res", "ptBUGR_CODE"), "10%", "center", "noWrap")
        objList3.WGAddColumn("bugroutline", "callb", "", getRes("bugr_res", "ptOutline"), "30%", "left", "")
        objList3.WGAddColumn("pvname", "", "", getRes("ptest_res", "ptVER_VALID"), "10%", "center", "noWrap")
        objList3.WGAddColumn("pmname", "", "", getRes("ptest_res", "ptMD_NAME"), "10%", "center", "noWrap")
        objList3.WGAddColumn("uname", "", "", getRes("bugr_res", "ptREPORT_MAN"), "5%", "center", "noWrap")
        objList3.WGAddColumn("btime3", "callb", "", getRes("bugr_res", "ptBUGR_ADDDATE"), "10%", "center", "noWrap")
        call objList3.WGBindRecordSet(objRst3, "objRst3", "form_Data", "../", 10, Me)
        objRst3 = nothing
        if objList3.WGExport(false) Then
            Response.End()
        end if
    End Function


    '错误报告测试的任务
    Private Function InitBugRtListTen()
        ' Same query shape as the BUGRR list, filtered on work type BUGRT.
        sTaskType = "BUGRT"
        objList4.WGInit()
        objList4.WGParamParse()
        objList4.WGResetSearchArray(3)
        objList4.WGAddSearch("bugr.pguid", "text", msPGuid, "")
        objList4.WGAddSearch("w.tguid", "text", sTaskGuid, "")
        objList4.WGAddSearch("w.tasktp", "text", sTaskType, "")

        arrTask = getTaskArray2(msPGuid, sTaskGuid)
        If arrTask(2) = "" Then
        	strWhere4 = strWhere4 & " 1 <>1 "
        End If
        strWhere4 = objList4.WGBuildSearchSQL(strWhere4)
        strOrderBy = objList4.WGBuildOrderBySQL("bugr.btime desc", "bugr.btime desc")

        ' bugrcd, bugroutline and btime get a 4 suffix so getTdFieldValue routes them to objList4
        ' rather than objList3.
        strSQL = "SELECT Top 10 bugr.gguid, bugr.bugrcd as bugrcd4, bugr.bugroutline as bugroutline4,bugr.btime as btime4,"
        strSQL = strSQL & " bugr.pguid,"
        strSQL = strSQL & " sys_project.pname, sys_pver.pvname, sys_pmodule.pmname,"
        strSQL = strSQL & " bugr.priority,bugr.severity,sys_user.uname,"
        strSQL = strSQL & " w.gguid as wguid,w.state as state4 "
        strSQL = strSQL & " FROM ((((("
        strSQL = strSQL & " bugr LEFT JOIN sys_pmodule ON bugr.mguid = sys_pmodule.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_project ON bugr.pguid = sys_project.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_pver ON bugr.vguid = sys_pver.gguid)"
        strSQL = strSQL & " LEFT JOIN sys_user ON bugr.uguid = sys_user.gguid)"
        strSQL = strSQL & " INNER JOIN prm_works w ON bugr.gguid = w.mainguid)"

        If strWhere4 <> "" Then
            strSQL = strSQL & " where " & strWhere4
        End If
        If strOrderBy <> "" Then
            strSQL = strSQL & " order by " & strOrderBy
        End If
        If OpenDbRst("" , strSQL, objRst4, false) <> 0 Then
            Response.Write(getRes("pub_res", "gsDataBaseError"))
            Response.End()
        End If

        objList4.WGResetColumnArray(8)
        objList4.WGAddColumn("state4", "callb", "", getRes("bugr_res", "ptBUGR_CURSTATE"), "5%", "center", "noWrap")
        objList4.WGAddColumn("bugrcd4", "callb", "", getRes("bugr_res", "ptBUGR_CODE"), "10%", "center", "noWrap")
        objList4.WGAddColumn("bugroutline4", "callb", "", getRes("bugr_res", "ptOutline"), "30%", "left", "")
        objList4.WGAddColumn("pvname", "", "", getRes("ptest_res", "ptVER_VALID"), "10%", "center", "noWrap")
        objList4.WGAddColumn("pmname", "", "", getRes("ptest_res", "ptMD_NAME"), "10%", "center", "noWrap")
        objList4.WGAddColumn("uname", "", "", getRes("bugr_res", "ptREPORT_MAN"), "5%", "center", "noWrap")
        objList4.WGAddColumn("btime4", "callb", "", getRes("bugr_res", "ptBUGR_ADDDATE"), "10%", "center", "noWrap")
        call objList4.WGBindRecordSet(objRst4, "objRst4", "form_Data", "../", 10, Me)
        objRst4 = nothing
        ' This is the last list, so an export here ends a response that already holds the other
        ' three grids' setup.
        if objList4.WGExport(false) Then
            Response.End()
        end if
    End Function
End Class
