''' <summary>
''' Builds an effort report page for the selected project, or for every project the user
''' administers, and an optional version. The output is pre-rendered HTML table strings plus
''' pie-chart data for the page markup to render. Page_Load reads the top-level work categories and
''' sorts them into four task-type groups. It then sums task work time from prm_task for each
''' project phase and task type. Those sums feed three tables (phase by task type with a development
''' subtotal, development time per phase against each phase's stored standard share, and totals per
''' task type by group) and the two vml3dpie objects, with Tab supplying indentation.
''' </summary>
Public Class effort_report
    Inherits System.Web.UI.Page

    Public msUGuid As String
    Public msPGuid As String
    Public sVGuid As String
    Public strSql As String
    Public strWhere As String
    Public strTblDevSubcate As String
    Public strTblManSubcate As String
    Public strTblSqaSubcate As String
    Public strTblOtherSubcate As String
    Public strTblItems As String
    Public strTblItems2 As String
    Public strTblItems3 As String
    Public strTblItems3Foot1 As String
    Public strTblItems3Foot2 As String
    Public iWSubcate As Integer
    ''' <summary>
    ''' Counts of task types found in each group; iDev, iMan, iSqa and iOther also serve as offsets
    ''' into the query-ordered task-type arrays and totals.
    ''' </summary>
    Public iDev As Integer
    Public iMan As Integer
    Public iSqa As Integer
    Public iOther As Integer
    Public iTaskPhase As Integer
    Public iTblPhaseTr As Integer
    Public iTds As Integer
    Public iLoop As Integer
    Public arrSubcate As System.Array
    Public arrProjPhase As System.Array
    Public arrPhase As System.Array
    Public objRst As Object
    Public pieOut1 As Object
    Public listlib As New seldenix.common.GridPage
    Public oEdit As New seldenix.common.EditPage
    Public oPie As New seldenix.common.vml3dpie
    Public oPie2 As New seldenix.common.vml3dpie
    Public oProjList As New seldenix.business.EstimateService
    Public sAdminProjListString
    Public bShow
    ''' <summary>
    ''' Category codes in query order; after each append it is resized one slot larger, so it always
    ''' holds a spare trailing element and loops stop at lTaskTypeNum - 1.
    ''' </summary>
    Public arrTaskType(0) as Object
    ''' <summary>
    ''' Development work time per phase, indexed by phase position; read by the second table and the
    ''' first pie chart.
    ''' </summary>
    Public arrValue() as Object
    ''' <summary>
    ''' Display names per group, each grown with Redim Preserve to the current count before the
    ''' write, so element 0 exists even when a group stays empty.
    ''' </summary>
    Public arrDevName(0) as Object
    Public arrManName(0) as Object
    Public arrSqaName(0) as Object
    Public arrOtherName(0) as Object
    Public arrLegend(0) as Object
    Public arrLegend2(0) as Object
    Public arrFactValue(0) as Object
    Public lTaskTypeNum As Long = 0
    Private arrPhaseType() as Object
    Private iTaskType
    Private lWorktime
    ''' <summary>
    ''' Development time for the current phase row only; reset at the start of each phase.
    ''' </summary>
    Private lDevWorktime as Long
    ''' <summary>
    ''' Running totals over all phases, for development types and for every type; lTotalWorktime
    ''' below covers only the current phase row.
    ''' </summary>
    Private lTotalDevWorktime As Long
    Private lTotalWorktime as Long
    Private lTotalTotalWorktime as Long
    ''' <summary>
    ''' Sum of the rounded standard percentages of phases whose standard is numeric and not "0",
    ''' shown in the second table's footer.
    ''' </summary>
    Public dOrgStand As Double
    ''' <summary>
    ''' Work time per task type summed over all phases, in the same order as arrTaskType.
    ''' </summary>
    Private arrTaskTypeTotal()
    Public dWarp As Double

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	Private designerPlaceholderDeclaration As System.Object

	Private Sub Page_Init(sender As Object, e As EventArgs) Handles MyBase.Init
		'此呼叫為設計工具所需。
		InitializeComponent()
	End Sub

    ''' <summary>
    ''' The table strings are only appended to within a request; the phase loop must run first
    ''' because it fills arrValue and the totals that the later tables and charts read.
    ''' </summary>
    Private Sub Page_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim bFirst As Boolean

        bFirst=True
        ' The header and login check run before any form or database access.
        Call seldenix.common.utils.WriteAspHeader()
        Call seldenix.common.utils.LoginCheck()
        msUGuid = seldenix.common.utils.getLoginInfo("gguid")
        ' Appending "" turns a missing form field into an empty string so the empty checks below
        ' work.
        msPGuid = Request.form("selProj") & ""
        sVGuid = Request.form("selVer") & ""
        If msPGuid = "" Then msPGuid = seldenix.common.utils.getLastPCd
        strWhere = ""
        sAdminProjListString = oProjList.getUadminProjList(msUGuid,"",True)
        ' InStr is a substring test on the admin list string, so a project code is accepted when
        ' it appears anywhere in it; otherwise the report falls back to all administered projects.
        If msPGuid = "" OrElse InStr(sAdminProjListString,msPGuid) = 0 Then msPGuid = "all"
        ' The grid helper is initialised, parsed and given a one-entry search array before the
        ' project condition is added.
        listlib.WGInit()
        listlib.WGParamParse()
        listlib.WGResetSearchArray(1)
        ' For "all" the filter is an 'instrc' match against the whole admin list; for one project
        ' it is an exact text match, and WGBuildSearchSQL returns the resulting condition.
        If msPGuid = "all" Then 
            listlib.WGAddSearch("pguid","instrc",sAdminProjListString,"")
        Else
            listlib.WGAddSearch("pguid","text",msPGuid,"")
        End If
        strWhere = listlib.WGBuildSearchSQL(strWhere)
        ' The version filter is joined with " and " only when a project condition already exists,
        ' so strWhere never begins with a dangling "and".
        If sVGuid <> "" then
            If strWhere <> "" Then
                strWhere = strWhere & " and "
            End If
            strWhere = strWhere & " vguid=" & seldenix.common.utils.SqlEncode(sVGuid) & " "
        End If
        ' An empty admin list means the user administers no projects, and the page ends through
        ' NoPermEnd instead of building the report.
        If sAdminProjListString & "" = "" Then
            bShow = False
        Else
            bShow = True
        End If

        If bShow=True Then

			' Valid top-level work categories in sortid order; that order fixes the column order
			' of every table and of arrTaskType.
			Me.strSql = "SELECT  rescode as wcate,catecode as wsubcate from sys_catetree where cgroup='workcate' and cateparent='' and isvalid='Y' order by sortid"
		
			' A nonzero result from OpenDbRst is treated as failure; the localized error text is
			' written and Response.End stops the page.
			If (seldenix.common.db.OpenDbRst("",Me.strSql,objRst,False) <> 0) then
				Response.Write(common.utils.getRes("pub_res","gsDataBaseError"))						  	'展示数据库查询出错
				Response.End()
			End If
			While Not objRst.eof

                ' The third underscore-separated part of wcate is the code used to look up the
                ' task type group, so a non-empty code needs at least three parts.
                Me.arrSubcate = objRst("wcate").value.ToString().Split("_")
            
			    If objRst("wcate").value.ToString() & "" <> "" Then
                    ' The group decides which name array and header cell string the category
                    ' joins; a code matching none of the four groups gets no name or header but
                    ' still takes a slot in arrTaskType.
                    Select Case common.utils.getCateTreeInfoValue("workcate","",arrSubcate(2),"tasktypegroup")
                        Case "DEVELOP"
                            Redim Preserve arrDevName(iDev)
                            arrDevName(iDev) = common.utils.getRes("catetree_res",objRst("wcate").value.ToString() & "")
                            strTblDevSubcate = strTblDevSubcate & "<td align=center nowrap>" & arrDevName(iDev) & "</td>" & Chr(13) & Chr(10)
                            iDev = iDev + 1
                        Case "MANAGE"
                            Redim Preserve arrManName(iMan)
                            arrManName(iMan) = common.utils.getRes("catetree_res",objRst("wcate").value.ToString() & "")
                            strTblManSubcate = strTblManSubcate & "<td align=center nowrap>" & arrManName(iMan) & "</td>" & Chr(13) & Chr(10)
                            iMan = iMan + 1
                        Case "SQA"
                            Redim Preserve arrSqaName(iSqa)
                            arrSqaName(iSqa) = common.utils.getRes("catetree_res",objRst("wcate").value.ToString() & "")
                            strTblSqaSubcate = strTblSqaSubcate & "<td align=center nowrap>" & arrSqaName(iSqa) & "</td>" & Chr(13) & Chr(10)
                            iSqa = iSqa + 1
                        Case "OTHER"
                            Redim Preserve arrOtherName(iOther)
                            arrOtherName(iOther) = common.utils.getRes("catetree_res",objRst("wcate").value.ToString() & "")
                            strTblOtherSubcate = strTblOtherSubcate & "<td align=center nowrap>" & arrOtherName(iOther) & "</td>" & Chr(13) & Chr(10)
                            iOther = iOther + 1
                    End Select
                    ' Appended for every non-empty code regardless of group, so each group's
                    ' indexes here are contiguous only when the sortid order keeps the groups
                    ' together in DEVELOP, MANAGE, SQA, OTHER order.
                    arrTaskType(lTaskTypeNum) = objRst("wcate").value.ToString()
                    lTaskTypeNum = lTaskTypeNum + 1
                    Redim Preserve arrTaskType(lTaskTypeNum)
                End If

			    objRst.movenext()
			End While

            ' Each phase entry is an array: element 0 is the code matched against taskphase,
            ' element 1 the display name, element 3 the standard share.
            arrProjPhase = common.utils.getCollList("PROJPHASE","")
            iTaskPhase = Ubound(arrProjPhase,1) + 1
            ' Redim without Preserve gives fresh arrays sized to the counts; for example 6 task
            ' types and 4 phases give indexes 0-5 and 0-3.
            Redim arrTaskTypeTotal(lTaskTypeNum - 1)
            Redim arrValue(iTaskPhase - 1)
            Redim arrLegend(iTaskPhase - 1)
			' First table: one row per phase, one cell per task type, a development subtotal cell
			' after the last development type, and a row total cell.
			For iTblPhaseTr = 1 to iTaskPhase
			    Me.arrPhase = arrProjPhase(iTblPhaseTr - 1)
    			
                ' Only the first phase row is emitted without an opening <tr>, unlike every later
                ' row.
                If bFirst = True Then
                    Me.strTblItems = Me.strTblItems & Tab(4) & "<td nowrap align=center>" & arrPhase(1) & "</td>" & Chr(13) & Chr(10)
                    bFirst = False
                Else
                    Me.strTblItems = Me.strTblItems & Tab(4) & "<tr><td nowrap align=center>" & arrPhase(1) & "</td>" & Chr(13) & Chr(10)
                End If
                arrLegend(iTblPhaseTr - 1) = arrPhase(1)
                lDevWorktime = 0
                lTotalWorktime = 0
                    For iTaskType = 0 To lTaskTypeNum - 1
                        ' One aggregate query per phase and task type, with worktime cast to
                        ' bigint before summing; strWhere is prefixed only when a filter exists.
                        If strWhere <> "" Then
                            Me.strSql = " select sum(cast(worktime as bigint)) from prm_task where " & strWhere & " and taskphase=" & seldenix.common.utils.SqlEncodeUnicode(arrPhase(0)) & " and tasktp=" & common.utils.SqlEncodeUnicode(arrTaskType(iTaskType))
                        Else
                            Me.strSql = " select sum(cast(worktime as bigint)) from prm_task where taskphase=" & seldenix.common.utils.SqlEncodeUnicode(arrPhase(0)) & " and tasktp=" & common.utils.SqlEncodeUnicode(arrTaskType(iTaskType))
                        End If
                        lWorktime = common.db.getSQLCount2("",Me.strSql)
                        arrTaskTypeTotal(iTaskType) = arrTaskTypeTotal(iTaskType) + lWorktime
                        ' A zero sum shows as a blank cell; other sums are divided by 60 and
                        ' rounded to two places, so 150 displays as 2.5.
                        If lWorktime = 0 Then
                            strTblItems = strTblItems & Tab(4) & "<td nowrap align=center>&nbsp;</td>" & Chr(13) & Chr(10)
                        Else
                            strTblItems = strTblItems & Tab(4) & "<td nowrap align=center>" & Math.Round(lWorktime / 60,2) & "</td>" & Chr(13) & Chr(10)
                        End If
                        ' Types with an index below iDev count as development, which relies on the
                        ' development types coming first in arrTaskType.
                        If iTaskType < iDev Then
                            lDevWorktime = lDevWorktime + lWorktime
                            lTotalDevWorktime = lTotalDevWorktime + lWorktime
                        End If
                        ' The subtotal cell goes right after the last development column; with
                        ' iDev = 0 this never matches, so no subtotal cell is written and arrValue
                        ' keeps its default.
                        If iTaskType = iDev - 1 Then
                            If lDevWorktime = 0 Then
                                strTblItems = strTblItems & Tab(4) & "<td nowrap align=center>&nbsp;</td>" & Chr(13) & Chr(10)
                            Else
                                strTblItems = strTblItems & Tab(4) & "<td nowrap align=center>" & Math.Round(lDevWorktime / 60,2) & "</td>" & Chr(13) & Chr(10)
                            End If
                            arrValue(iTblPhaseTr - 1) = lDevWorktime
                        End If
                        ' The row total covers every task type, development or not.
                        lTotalWorktime = lTotalWorktime + lWorktime
                        lTotalTotalWorktime = lTotalTotalWorktime + lWorktime
                    Next
                    If lTotalWorktime = 0 Then
                        strTblItems = strTblItems & Tab(4) & "<td nowrap align=center>&nbsp;</td>" & Chr(13) & Chr(10)
                    Else
                        strTblItems = strTblItems & Tab(4) & "<td nowrap align=center>" & Math.Round(lTotalWorktime / 60,2) & "</td>" & Chr(13) & Chr(10)
                    End If
			    strTblItems = strTblItems & Tab(3) & "</tr>" & Chr(13) & Chr(10)
            	
			Next

            'Foot
		    strTblItems = strTblItems & Tab(3) & "<tr>" & Chr(13) & Chr(10)
		    ' Footer row: per-type totals, the development subtotal in the same position as in the
		    ' body rows, then the grand total.
		    strTblItems = strTblItems & Tab(4) & "<td colspan=2 align=center>" & common.utils.getRes("pman_res","type_total") & "</td>" & Chr(13) & Chr(10)
            For iTaskType = 0 To lTaskTypeNum - 1
                If arrTaskTypeTotal(iTaskType) = 0 Then
                    strTblItems = strTblItems & Tab(4) & "<td nowrap align=center>&nbsp;</td>" & Chr(13) & Chr(10)
                Else
                    strTblItems = strTblItems & Tab(4) & "<td nowrap align=center>" & Math.Round(arrTaskTypeTotal(iTaskType) / 60,2) & "</td>" & Chr(13) & Chr(10)
                End If
                If iTaskType = iDev - 1 Then
                    If lTotalDevWorktime = 0 Then
                        strTblItems = strTblItems & Tab(4) & "<td nowrap align=center>&nbsp;</td>" & Chr(13) & Chr(10)
                    Else
                        strTblItems = strTblItems & Tab(4) & "<td nowrap align=center>" & Math.Round(lTotalDevWorktime / 60,2) & "</td>" & Chr(13) & Chr(10)
                    End If
                End If
            Next
            If lTotalTotalWorktime = 0 Then
                strTblItems = strTblItems & Tab(4) & "<td nowrap align=center>&nbsp;</td>" & Chr(13) & Chr(10)
            Else
                strTblItems = strTblItems & Tab(4) & "<td nowrap align=center>" & Math.Round(lTotalTotalWorktime / 60,2) & "</td>" & Chr(13) & Chr(10)
            End If
		    strTblItems = strTblItems & Tab(3) & "</tr>" & Chr(13) & Chr(10)

            ' bFirst is reset so the second table's first row also omits its opening <tr>.
            bFirst = True
			For iTblPhaseTr = 1 to iTaskPhase
			    Me.arrPhase = arrProjPhase(iTblPhaseTr - 1)
    			
                If bFirst = True Then
                    Me.strTblItems2 = Me.strTblItems2 & Tab(4) & "<td nowrap align=center>" & arrPhase(1) & "</td>" & Chr(13) & Chr(10)
                    bFirst=False
                Else
                    Me.strTblItems2 = Me.strTblItems2 & Tab(3) & "<tr><td nowrap align=center>" & arrPhase(1) & "</td>" & Chr(13) & Chr(10)
                End If

                ' A phase with no development time leaves both its hours and its share cells
                ' blank.
                If arrValue(iTblPhaseTr - 1) = 0 Then
                    strTblItems2 = strTblItems2 & Tab(4) & "<td>&nbsp;</td>" & Chr(13) & Chr(10)
                    strTblItems2 = strTblItems2 & Tab(4) & "<td>&nbsp;</td>" & Chr(13) & Chr(10)
                Else
                    strTblItems2 = strTblItems2 & Tab(4) & "<td align=center>" & Math.Round(arrValue(iTblPhaseTr - 1) / 60,2) & "</td>" & Chr(13) & Chr(10)
                    If lTotalDevWorktime = 0 Then
                        strTblItems2 = strTblItems2 & Tab(4) & "<td align=center>&nbsp;</td>" & Chr(13) & Chr(10)
                    Else
                        ' Share of all development time; for example 300 of 1200 gives 25%.
                        strTblItems2 = strTblItems2 & Tab(4) & "<td align=center>" & Math.Round(arrValue(iTblPhaseTr - 1) * 100 / lTotalDevWorktime,2) & "%</td>" & Chr(13) & Chr(10)
                    End If
                End If

                ' The standard is stored in hundredths of a percent, so 1500 displays as 15%; a
                ' non-numeric or "0" standard leaves the cell blank and adds nothing to dOrgStand.
                If IsNumeric(arrPhase(3)) = True And arrPhase(3) & "" <> "0" Then
                    strTblItems2 = strTblItems2 & Tab(4) & "<td align=center>" & Math.Round(arrPhase(3) / 100,2) & "%</td>" & Chr(13) & Chr(10)
                    dOrgStand = dOrgStand + Math.Round(arrPhase(3) / 100,2)
                Else
                    strTblItems2 = strTblItems2 & Tab(4) & "<td>&nbsp;</td>" & Chr(13) & Chr(10)
                End If

                ' Deviation is shown only when the phase has development time, a nonzero numeric
                ' standard and a nonzero development total, keeping both divisions off zero.
                If IsNumeric(arrPhase(3)) = True And arrPhase(3) & "" <> "0" And arrValue(iTblPhaseTr - 1) <> 0 And lTotalDevWorktime <> 0 Then
                    ' Deviation is relative to the standard share, in percent. Example: actual 30%
                    ' and a stored standard of 2500 (25%) give |30 - 25| / 0.25 = 20%. The divisor
                    ' is not rounded, so a standard of 1234 divides by
                    ' 0.1234.
                    dWarp =  math.Round(math.Abs(math.Round(arrValue(iTblPhaseTr - 1) * 100 / lTotalDevWorktime,2) - math.Round(arrPhase(3) / 100,2)) / (arrPhase(3) / 10000),2)
                    strTblItems2 = strTblItems2 & Tab(4) & "<td align=center>" & dWarp & "%</td>" & Chr(13) & Chr(10)
                Else
                    strTblItems2 = strTblItems2 & Tab(4) & "<td>&nbsp;</td>" & Chr(13) & Chr(10)
                End If
			    strTblItems2 = strTblItems2 & Tab(3) & "</tr>" & Chr(13) & Chr(10)
            Next

            'Foot
		    strTblItems2 = strTblItems2 & Tab(3) & "<tr>" & Chr(13) & Chr(10)
		    strTblItems2 = strTblItems2 & Tab(4) & "<td colspan=2 align=center>" & common.utils.getRes("pman_res","phase_total") & "</td>" & Chr(13) & Chr(10)
            ' Footer: total development time, a fixed 100% share, the summed standard (taken from
            ' data, so it need not reach 100), and a blank deviation cell.
            strTblItems2 = strTblItems2 & Tab(4) & "<td nowrap align=center>" & Math.Round(lTotalDevWorktime / 60,2) & "</td>" & Chr(13) & Chr(10)
            strTblItems2 = strTblItems2 & Tab(4) & "<td nowrap align=center>100%</td>" & Chr(13) & Chr(10)
            strTblItems2 = strTblItems2 & Tab(4) & "<td nowrap align=center>" & dOrgStand & "%</td>" & Chr(13) & Chr(10)
            strTblItems2 = strTblItems2 & Tab(4) & "<td nowrap align=center>&nbsp;</td></tr>" & Chr(13) & Chr(10)

            ' Third table: a shaded header per group, then one row per task type with its total
            ' hours and its percentage.
            strTblItems3 = strTblItems3 & Tab(4) & "<td bgcolor=""#96BAE6"" nowrap align=center>" & common.utils.getRes("infolist_res","TASKTYPEGROUP_DEVELOP") & "</td><td bgcolor=""#96BAE6"">&nbsp;</td><td bgcolor=""#96BAE6"">&nbsp;</td>" & Chr(13) & Chr(10)
            ' Percentages in every group divide by lTotalDevWorktime, so management, SQA and other
            ' rows are also expressed against development time.
            For iLoop = 0 to iDev - 1
                If arrTaskTypeTotal(iLoop) = 0 Then
                    strTblItems3 = strTblItems3 & Tab(3) & "<tr><td nowrap align=center>" & arrDevName(iLoop) & "</td><td>&nbsp;</td><td>&nbsp;</td></tr>" & Chr(13) & Chr(10)
                Else
                    strTblItems3 = strTblItems3 & Tab(3) & "<tr><td nowrap align=center>" & arrDevName(iLoop) & "</td><td nowrap align=center>" & Math.Round(arrTaskTypeTotal(iLoop) / 60,2) & "</td><td nowrap align=center>" & Math.Round(arrTaskTypeTotal(iLoop) * 100.0/ lTotalDevWorktime,2) & "%</td></tr>" & Chr(13) & Chr(10)
                End If
            Next

            strTblItems3 = strTblItems3 & Tab(4) & "<td bgcolor=""#96BAE6"" nowrap align=center>" & common.utils.getRes("infolist_res","TASKTYPEGROUP_MANAGE") & "</td><td bgcolor=""#96BAE6"">&nbsp;</td><td bgcolor=""#96BAE6"">&nbsp;</td>" & Chr(13) & Chr(10)
            For iLoop = 0 to iMan - 1
                ' Management totals start at offset iDev, and SQA and OTHER add iMan and iSqa in
                ' turn; with 3 development and 2 management types, management index 1 reads
                ' arrTaskTypeTotal(4).
                If arrTaskTypeTotal(iLoop + iDev) = 0 Then
                    strTblItems3 = strTblItems3 & Tab(3) & "<tr><td nowrap align=center>" & arrManName(iLoop) & "</td><td>&nbsp;</td><td>&nbsp;</td></tr>" & Chr(13) & Chr(10)
                Else
                    strTblItems3 = strTblItems3 & Tab(3) & "<tr><td nowrap align=center>" & arrManName(iLoop) & "</td><td nowrap align=center>" & Math.Round(arrTaskTypeTotal(iLoop + iDev) / 60,2) & "</td><td nowrap align=center>" & Math.Round(arrTaskTypeTotal(iLoop + iDev) * 100.0/ lTotalDevWorktime,2) & "%</td></tr>" & Chr(13) & Chr(10)
                End If
            Next

            strTblItems3 = strTblItems3 & Tab(4) & "<td bgcolor=""#96BAE6"" nowrap align=center>" & common.utils.getRes("infolist_res","TASKTYPEGROUP_SQA") & "</td><td bgcolor=""#96BAE6"">&nbsp;</td><td bgcolor=""#96BAE6"">&nbsp;</td>" & Chr(13) & Chr(10)
            For iLoop = 0 to iSqa - 1
                If arrTaskTypeTotal(iLoop + iDev + iMan) = 0 Then
                    strTblItems3 = strTblItems3 & Tab(3) & "<tr><td nowrap align=center>" & arrSqaName(iLoop) & "</td><td>&nbsp;</td><td>&nbsp;</td></tr>" & Chr(13) & Chr(10)
                Else
                    strTblItems3 = strTblItems3 & Tab(3) & "<tr><td nowrap align=center>" & arrSqaName(iLoop) & "</td><td nowrap align=center>" & Math.Round(arrTaskTypeTotal(iLoop + iDev + iMan) / 60,2) & "</td><td nowrap align=center>" & Math.Round(arrTaskTypeTotal(iLoop + iDev + iMan) * 100.0/ lTotalDevWorktime,2) & "%</td></tr>" & Chr(13) & Chr(10)
                End If
            Next

            strTblItems3 = strTblItems3 & Tab(4) & "<td bgcolor=""#96BAE6"" nowrap align=center>" & common.utils.getRes("infolist_res","TASKTYPEGROUP_OTHER") & "</td><td bgcolor=""#96BAE6"">&nbsp;</td><td bgcolor=""#96BAE6"">&nbsp;</td>" & Chr(13) & Chr(10)
            For iLoop = 0 to iOther - 1
                If arrTaskTypeTotal(iLoop + iDev + iMan + iSqa) = 0 Then
                    strTblItems3 = strTblItems3 & Tab(3) & "<tr><td nowrap align=center>" & arrOtherName(iLoop) & "</td><td>&nbsp;</td><td>&nbsp;</td></tr>" & Chr(13) & Chr(10)
                Else
                    strTblItems3 = strTblItems3 & Tab(3) & "<tr><td nowrap align=center>" & arrOtherName(iLoop) & "</td><td nowrap align=center>" & Math.Round(arrTaskTypeTotal(iLoop + iDev + iMan + iSqa) / 60,2) & "</td><td nowrap align=center>" & Math.Round(arrTaskTypeTotal(iLoop + iDev + iMan + iSqa) * 100.0/ lTotalDevWorktime,2) & "%</td></tr>" & Chr(13) & Chr(10)
                End If
            Next


            ' Footer cells: development total and its share of the grand total; when
            ' lTotalDevWorktime is nonzero, lTotalTotalWorktime is nonzero too because it includes
            ' every development amount.
            If lTotalDevWorktime = 0 Then
                strTblItems3Foot1 = strTblItems3Foot1 & Tab(4) & "<td align=center nowrap>&nbsp;</td>" & Chr(13) & Chr(10)
                strTblItems3Foot1 = strTblItems3Foot1 & Tab(4) & "<td align=center nowrap>&nbsp;</td>" & Chr(13) & Chr(10)
            Else
                strTblItems3Foot1 = strTblItems3Foot1 & Tab(4) & "<td align=center nowrap>" & Math.Round(lTotalDevWorktime / 60,2) & "</td>" & Chr(13) & Chr(10)
                strTblItems3Foot1 = strTblItems3Foot1 & Tab(4) & "<td align=center nowrap>" & Math.Round(lTotalDevWorktime * 100 / lTotalTotalWorktime,2) & "%</td>" & Chr(13) & Chr(10)
            End If
            ' Non-development remainder; a grand total of 2000 with 1500 development leaves 500,
            ' shown as 8.33 and 25%.
            If lTotalTotalWorktime - lTotalDevWorktime = 0 Then
                strTblItems3Foot2 = strTblItems3Foot2 & Tab(4) & "<td align=center nowrap>&nbsp;</td>" & Chr(13) & Chr(10)
                strTblItems3Foot2 = strTblItems3Foot2 & Tab(4) & "<td align=center nowrap>&nbsp;</td>" & Chr(13) & Chr(10)
            Else
                strTblItems3Foot2 = strTblItems3Foot2 & Tab(4) & "<td align=center nowrap>" & Math.Round((lTotalTotalWorktime - lTotalDevWorktime) / 60,2) & "</td>" & Chr(13) & Chr(10)
                strTblItems3Foot2 = strTblItems3Foot2 & Tab(4) & "<td align=center nowrap>" & Math.Round((lTotalTotalWorktime - lTotalDevWorktime) * 100 / lTotalTotalWorktime,2) & "%</td>" & Chr(13) & Chr(10)
            End If

            ' First pie: development time per phase divided by 60, labelled with the phase names
            ' in arrLegend.
            Redim arrFactValue(Ubound(arrValue,1))
            For iLoop = 0 To Ubound(arrValue,1)
                arrFactValue(iLoop) = arrValue(iLoop) / 60
            Next
            oPie.garrVMLData = arrFactValue
            oPie.garrVMLLegend = arrLegend

            ' Redim assigns a new array to arrFactValue, so the array already given to oPie is not
            ' altered by the loop below.
            Redim arrFactValue(Ubound(arrTaskTypeTotal,1))
            ' Second pie: every task type's total, with a legend array sized to match.
            Redim oPie2.garrVMLLegend(Ubound(arrTaskTypeTotal,1))
            For iLoop = 0 To Ubound(arrTaskTypeTotal,1)
                arrFactValue(iLoop) = arrTaskTypeTotal(iLoop) / 60
            ' Each index maps back to its group's name array by subtracting the counts of earlier
            ' groups; indexes past all four groups, from codes in no group, leave their legend
            ' entry unset.
            If iLoop < iDev Then
                oPie2.garrVMLLegend(iLoop) = arrDevName(iLoop)
            Elseif iLoop < iMan + iDev Then
                oPie2.garrVMLLegend(iLoop) = arrManName(iLoop - iDev)
            Elseif iLoop < iMan + iDev + iSqa Then
                oPie2.garrVMLLegend(iLoop) = arrSqaName(iLoop - iDev - iMan)
            Elseif iLoop < iMan + iDev + iSqa + iOther Then
                oPie2.garrVMLLegend(iLoop) = arrOtherName(iLoop - iDev - iMan - iSqa)
            End If
            Next
            oPie2.garrVMLData = arrFactValue
        Else
            ' With no administered projects the page ends here through NoPermEnd, given the last
            ' project code.
            Call seldenix.common.utils.NoPermEnd(seldenix.common.utils.getLastPCd(),"proj_pstate")
        End If

    End Sub

    ''' <summary>
    ''' Returns iTabs tab characters by appending Chr(9) in a loop; for 0 or a negative count the
    ''' loop never runs and the result is Nothing, which concatenates as an empty string.
    ''' </summary>
    Public Function Tab(iTabs As Integer) As String

        Dim iLoop As Integer

        If IsNumeric(iTabs) = True Then
            For iLoop=1 To iTabs
                Tab = Tab & Chr(9)
            Next
        Else
            Tab = ""
        End If

    End Function

End Class
