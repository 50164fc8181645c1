' Builds the paged grid of open bug-report work items for one project: each row is a prm_works
' record joined to its task, its bug record, its result row and its version. Page_Load first
' checks the login, settles the project guid and checks permission. It then registers the search
' filters on listlib and runs a count query and a data query that share the same joins and WHERE
' clause. Finally it binds the recordset with the column layout, or ends the response when listlib
' exports. getTdFieldValue renders the cells, switching between HTML and plain output on
' listlib.gsWGShowType, and collects the bug and task guids shown on the page. WGGetMessageContent
' supplies the recipient, title and URL for the three user columns.
Option Explicit Off 
Option Strict Off
Imports seldenix.business
Imports seldenix.common

Public Class bugr_list_debug_nw
	Inherits bugr			'错误反馈显示列表界面基类

	''' <summary>
	''' Project guid, resolved in Page_Load from the pguid query value, then getLastPCd, then the
	''' trimmed curpguid value, in that order.
	''' </summary>
	Public msPGuid
	Public msUGuid
	Public msPName
	Public sKeyWord
	Public sState
	Public sVGuid
	Public sTiid

	''' <summary>
	''' Tester filter taken from the wkuguid query value; it is only used as a filter when the user
	''' holds bugr_ballbrow and no uguid value is passed.
	''' </summary>
	Public swkuguid
	Public strSQL
	Public strWhere
	Public strOrderBy
	Public mlngTotalRds
	Public objRst
	''' <summary>
	''' Comma-separated bug guids (bguid) of the rendered rows, filled by getTdFieldValue only for
	''' HTML output; sPlanGuidListString does the same for task guids (tiid).
	''' </summary>
	Public sGuidListString
    Public sPlanGuidListString


	''' <summary>
	''' Grid helper shared by Page_Load and both callbacks; the callbacks read the current row
	''' through listlib.goWGRecordSet.
	''' </summary>
	Public listlib As New seldenix.common.GridPage	'显示列表操作API
#Region " Web Form 设计器生成的代码 "

	'该调用是 Web 窗体设计器所必需的。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: Web 窗体设计器要求该方法调用。
		'不要使用代码编辑器修改它。
		InitializeComponent()
	End Sub

#End Region

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

		' The header is written and the login checked before any query value or login info is
		' read.
		seldenix.common.utils.WriteAspHeader()
		seldenix.common.utils.LoginCheck()

		msUGuid = seldenix.common.utils.getLoginInfo("gguid")

		'检查权限
		msPGuid = Me.Request.QueryString("pguid") & ""
		' Appending "" to the query value turns a missing parameter into an empty string, so this
		' fallback test also catches an absent pguid.
		If msPGuid = "" Then
			msPGuid = seldenix.common.utils.getLastPCd()
		End If		
		
		If msPGuid = "" Then
			msPGuid = Trim(Me.Request.QueryString("curpguid"))
		End If
		' Runs after the fallbacks, so the bugr_bbrow check uses the resolved project guid rather
		' than the raw query value.
		seldenix.common.utils.NoPermEnd(msPGuId, "bugr_bbrow")
		msPName = seldenix.common.utils.getProjValue(msPGuid, "pname")

		'读取传入参数
		sKeyWord = Me.Request.QueryString("kwd") & ""
		sState = Me.Request.QueryString("sstate") & ""
		sVGuid = Me.Request.QueryString("vguid") & ""		'位置标记：按制品获取
		sTiid = Me.Request.QueryString("tiid") & ""

		swkuguid = Me.Request.QueryString("wkuguid") & ""
		'读取传入参数完成

		listlib.WGInit()	'显示列表初始化
		listlib.WGParamParse()	'解析参数

		Me.bugr_edit_init(seldenix.common.utils.getLastPCd(), seldenix.common.utils.getLoginInfo("gguid"), "frmsearch", "../", Me)

		'增加搜索选项
		listlib.WGResetSearchArray(9)
		listlib.WGAddSearch("bugrcd,bugroutline", "nkeyword", Me.sKeyWord, "")
		listlib.WGAddSearch("w.state", "text", Me.sState, "")
		listlib.WGAddSearch("t.gguid", "text", Me.sTiid, "")
		listlib.WGAddSearch("t.vguid", "text", Me.sVGuid, "")
		' Tester filter choice, for example: with no uguid value and no bugr_ballbrow permission,
		' testuguid is matched against the login user's gguid; only a user holding that
		' permission, with no uguid value, filters by wkuguid instead.
		If Me.Request.QueryString("uguid") = "" Then
			If CBool(seldenix.common.utils.getPerm(msPGuId, "bugr_ballbrow")) = True Then
				listlib.WGAddSearch("testuguid", "text", Me.swkuguid, "")
			Else
				listlib.WGAddSearch("testuguid", "text", Me.msUGuid, "")
			End If
		Else
			listlib.WGAddSearch("testuguid", "text", Me.msUGuid, "")
		End If
		
		listlib.WGAddSearch("t.pguid", "text", Me.msPGuid, "")
		' These filters are fixed and don't depend on input: task type BUGRR, and the work and
		' task states use the "instr" mode with the letter lists NWP and PY.
		listlib.WGAddSearch("w.tasktp", "ntext", "BUGRR", "")
		listlib.WGAddSearch("w.state", "instr", "NWP", "")
		listlib.WGAddSearch("t.state", "instr", "PY", "")
		' strWhere is still empty here, so the result holds only the clauses built from the
		' searches above.
		Me.strWhere = listlib.WGBuildSearchSQL(Me.strWhere)

		'搜索 swkuguid
		If (Me.swkuguid = "") And (Me.Request.QueryString("uguid") <> "") Then
			Me.swkuguid = Me.msUGuid
		End If

		'设置排序
		Me.strOrderBy = listlib.WGBuildOrderBySQL("t.pfinishdate desc", "")

		' The count query must keep the same joins and WHERE as the data query below, or
		' mlngTotalRds will not match the rows bound to the grid. The inner join to bugr drops any
		' work item without a bug record.
		Me.strSQL = "select count(*) "
		Me.strSQL = Me.strSQL & " from prm_works w left join prm_task t on w.tguid=t.gguid "
		Me.strSQL = Me.strSQL & " left join bugr_resulta br on w.gguid=br.wguid "		'add 20080306
		Me.strSQL = Me.strSQL & " inner join bugr on w.mainguid=bugr.gguid " '修改 20080306
		Me.strSQL = Me.strSQL & " left join sys_pver on sys_pver.gguid=bugr.vguid "							'add 根据版本搜索－－－－――――――
		If Me.strWhere <> "" Then
			Me.strSQL = Me.strSQL & " where " & Me.strWhere
		End If
		Me.mlngTotalRds = seldenix.common.db.getSQLCount2("", Me.strSQL)

		' The aliases chosen here are the field names read by getTdFieldValue and
		' WGGetMessageContent (bguid, tiid, gguid, lock and pause fields, attachfiles0), so
		' renaming one breaks those callbacks.
		Me.strSQL = "select w.gguid as wiid, w.mainguid as bguid, w.state as state, w.btime as btime, bugr.bugrcd as bugrcd,bugr.gguid,bugr.attachfiles0,"
		Me.strSQL = Me.strSQL & " bugr.bugroutline as bugroutline, bugr.bugrtp as bugrtp, bugr.priority, bugr.severity, t.gguid as tiid,"
		Me.strSQL = Me.strSQL & " br.lockuguid, br.locktime, br.pausestate, br.pauseuguid,br.pausetime,"
		Me.strSQL = Me.strSQL & " t.gguidp as tiidp,t.pguid as pguid, t.name as tname, sys_pver.pvname as pvname, t.masteruguid as masteruguid, t.testuguid as testuguid,"
		Me.strSQL = Me.strSQL & " t.checkuguid as checkuguid, t.pfinishdate as pfinishdate"
		' Correlated subqueries give each row its number of linked chkr and reqr records, shown in
		' the chkrcount and reqrcount columns.
		Me.strSQL = Me.strSQL & " ,(SELECT COUNT(chkr.gguid) " & _
                " FROM chkr" & _
                " WHERE chkr.bugrguid = bugr.gguid) AS chkrcount"	'修改 20080306

		'增加关联需求评审记录数
		Me.strSQL = Me.strSQL & " ,(SELECT COUNT(reqr.gguid) " & _
                " FROM reqr" & _
                " WHERE reqr.bugrguid = bugr.gguid) AS reqrcount"

		Me.strSQL = Me.strSQL & " from prm_works w left join prm_task t on w.tguid=t.gguid "
		Me.strSQL = Me.strSQL & " left join bugr_resulta br on w.gguid=br.wguid "		'add 20080306
		Me.strSQL = Me.strSQL & " inner join bugr on w.mainguid=bugr.gguid " '修改 20080306
		Me.strSQL = Me.strSQL & " left join sys_pver on sys_pver.gguid=bugr.vguid "							'add 根据版本搜索－－－－――――――
		If Me.strWhere <> "" Then
			Me.strSQL = Me.strSQL & " where " & Me.strWhere
		End If
		If Me.strOrderBy <> "" Then
			Me.strSQL = Me.strSQL & " order by " & Me.strOrderBy
		End If
		' Any non-zero return is treated as failure: the database error text is written and the
		' response ends before the log entry or the grid.
		If seldenix.common.db.OpenDbRst("", Me.strSQL, objRst, False) <> 0 Then
			Me.Response.Write(seldenix.common.utils.getRes("pub_res", "gsDataBaseError"))
			Me.Response.End()
		End If
		seldenix.common.utils.WriteLog2("BUGR", seldenix.common.utils.getRes("bugr_res", "ptLOG_BC"), 1, "")

		'设置显示列信息
		listlib.WGResetColumnArray(13)
		listlib.WGAddColumn("state", "callb", "w.state", seldenix.common.utils.getRes("bugr_res", "ptBUGR_CURSTATE"), "5%", "center", "noWrap")
		listlib.WGAddColumn("tname", "callb", "tname", seldenix.common.utils.getRes("pub_res", "gsBelongTask"), "10%", "center", "noWrap")
		listlib.WGAddColumn("bugrcd", "callb", "bugr.bugrcd", seldenix.common.utils.getRes("bugr_res", "ptBUGR_CODE"), "10%", "center", "noWrap")
		listlib.WGAddColumn("bugroutline", "callb", "bugr.bugroutline", seldenix.common.utils.getRes("bugr_res", "ptOutline"), "30%", "left", "")
		listlib.WGAddColumn("pvname", "", "sys_pver.pvname", seldenix.common.utils.getRes("ptest_res", "ptVER_VALID"), "10%", "center", "noWrap")
		listlib.WGAddColumn("priority", "info:PRIORITY", "bugr.priority", seldenix.common.utils.getRes("ptest_res", "ptALL_PRIORITY"), "10%", "center", "noWrap")
		listlib.WGAddColumn("severity", "info:SEVERITY", "bugr.severity", seldenix.common.utils.getRes("ptest_res", "ptALL_SEVERITY"), "10%", "center", "noWrap")

		listlib.WGAddColumn("chkrcount", "callb", "chkrcount", seldenix.common.utils.getRes("reqr_res", "RELATECHKR"), "5%", "center", "noWrap")

		'增加关联需求评审记录数
		listlib.WGAddColumn("reqrcount", "callb", "reqrcount", seldenix.common.utils.getRes("reqr_res", "RELATEREQR"), "5%", "center", "noWrap")

		listlib.WGAddColumn("masteruguid", "msguser", "t.masteruguid", seldenix.common.utils.getRes("bugr_res", "ptBUGR_ACT_MAN"), "10%", "center", "noWrap")
		listlib.WGAddColumn("testuguid", "msguser", "t.testuguid", seldenix.common.utils.getRes("bugr_res", "ptBUGR_TEST_MAN"), "10%", "center", "noWrap")
		listlib.WGAddColumn("checkuguid", "msguser", "t.checkuguid", seldenix.common.utils.getRes("bugr_res", "ptBUGR_CONF_MAN"), "10%", "center", "noWrap")
		listlib.WGAddColumn("pfinishdate", "callb", "t.pfinishdate", seldenix.common.utils.getRes("bugr_res", "ptDTEND"), "10%", "center", "noWrap")

		'绑定数据源
		listlib.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", Me.mlngTotalRds, Me)
		'关闭数据集
		objRst = Nothing
		' When the grid produces an export, the response ends so that no page markup follows the
		' exported data.
		If listlib.WGExport(False) Then
			Me.Response.End()
		End If

	End Sub

	''' <summary>
	''' Returns one cell for the column key in aField(0). An empty gsWGShowType means HTML page
	''' output with links; any other value gives plain text. Keys not listed fall through to
	''' "&amp;nbsp;".
	''' </summary>
	Public Function getTdFieldValue(ByVal aField)	'显示列表单元格处理回调函数

		Dim sFieldValue
		' Passed unchanged to writeOnContextEvent for the bug code link.
		Dim sOpType As Integer = 228
		Dim sTemp As String
		Select Case aField(0)
			Case "pfinishdate"
				If listlib.gsWGShowType <> "" Then
					' Export output formats the date with FmtTime100, while the page uses
					' FmtTime2.
					sFieldValue = sFieldValue & seldenix.common.utils.FmtTime100(listlib.goWGRecordSet("pfinishdate").Value.ToString)
				Else
					sFieldValue = sFieldValue & seldenix.common.utils.FmtTime2(listlib.goWGRecordSet("pfinishdate").Value.ToString)
				End If


			Case "tname"
				If listlib.gsWGShowType <> "" Then
					sFieldValue = sFieldValue & listlib.goWGRecordSet("tname").Value.ToString
				Else
					sFieldValue = sFieldValue & "<a href=""javascript:showdetailplan(" & listlib.giWGTRCount & ", '" & listlib.goWGRecordSet("tiid").Value.ToString & "');"" alt=" & seldenix.common.utils.getRes("bugr_res", "ptMsgViewDetail") & ">" & seldenix.common.utils.HtmlEncode(listlib.goWGRecordSet("tname").Value.ToString) & "</a>"
					' A comma is added only before later entries: rows with tiid a then b give
					' "a,b".
					If Not Me.sPlanGuidListString = "" Then
						Me.sPlanGuidListString = Me.sPlanGuidListString & ","
					End If
					Me.sPlanGuidListString = Me.sPlanGuidListString & listlib.goWGRecordSet("tiid").Value.ToString & ""
				End If

			Case "state"	'状态的显示
				If listlib.gsWGShowType <> "" Then
					' Export shows the state text from the pWORKSTATE collection; the page instead
					' shows a state image built from the state plus the lock and pause fields of
					' the row.
					sFieldValue = seldenix.common.utils.getCollInfo("pWORKSTATE", listlib.goWGRecordSet(aField(0)).Value.ToString, "")
				Else
					sFieldValue = seldenix.common.utils.getStateImgHtml("pWORKSTATE", _
					listlib.goWGRecordSet(aField(0)).Value.ToString, _
					listlib.goWGRecordSet("lockuguid").Value.ToString, _
					listlib.goWGRecordSet("locktime").Value.ToString, _
					listlib.goWGRecordSet("pausestate").Value.ToString, _
					listlib.goWGRecordSet("pauseuguid").Value.ToString, _
					listlib.goWGRecordSet("pausetime").Value.ToString)
				End If
			Case "bugrcd"
				'定义变量
				sTemp = wkslib.WKSGetActionList(seldenix.common.utils.getLastPCd(), _
				"", _
				listlib.goWGRecordSet("gguid").Value.ToString, _
				listlib.goWGRecordSet("state").Value.ToString, _
				listlib.goWGRecordSet("pausestate").Value.ToString, _
				listlib.goWGRecordSet("pauseuguid").Value.ToString, _
				listlib.goWGRecordSet("lockuguid").Value.ToString, _
				False)

				If listlib.gsWGShowType <> "" Then
					sFieldValue = listlib.goWGRecordSet(aField(0)).Value
				Else
					sFieldValue = sFieldValue & "<a href=""javascript:showdetailbugr(" & listlib.giWGTRCount & ", '" & listlib.goWGRecordSet("gguid").Value.ToString & "');"""
					sFieldValue = sFieldValue & writeOnContextEvent (listlib.giWGTRCount, "bugr", listlib.goWGRecordSet("gguid").Value.ToString, listlib.goWGRecordSet("state").Value.ToString, sOpType, sTemp) & " alt=""" & seldenix.common.utils.getRes("bugr_res", "ptMsgViewDetail") & """>"
					sFieldValue = sFieldValue & seldenix.common.utils.HtmlEncode(listlib.goWGRecordSet(aField(0)).Value.ToString) & "</a>"
					
					' A paper-clip image is appended when the row's attachfiles0 value is above
					' zero.
					If listlib.goWGRecordSet("attachfiles0").Value > 0 Then
						sFieldValue = sFieldValue & "<img src=../images/clip.gif>"
					End If

					If Not Me.sGuidListString = "" Then
						Me.sGuidListString = Me.sGuidListString & ","
					End If
					Me.sGuidListString = Me.sGuidListString & listlib.goWGRecordSet("bguid").Value.ToString & ""
				End If
			Case "bugroutline"	'标题的粘贴说明
				' CSV output gets the raw outline, other show types get it HTML-encoded, and the
				' page shows a 50-character brief with the full text as the hover title.
				If listlib.gsWGShowType = "CSV" Then
					sFieldValue = listlib.goWGRecordSet(aField(0)).Value.ToString
				ElseIf listlib.gsWGShowType <> "" Then
					sFieldValue = seldenix.common.utils.HtmlEncode(listlib.goWGRecordSet(aField(0)).Value.ToString)
				Else
					sFieldValue = "<font title=""" & seldenix.common.utils.HtmlEncode(listlib.goWGRecordSet(aField(0)).Value.ToString) & """>"
					sFieldValue = sFieldValue & seldenix.common.utils.HtmlEncode(seldenix.common.utils.GetBrief(listlib.goWGRecordSet(aField(0)).Value.ToString & "", 50))
					sFieldValue = sFieldValue & "</font>"
				End If

			Case "chkrcount"
				' Like the columns above, the count cells are plain values when a show type is
				' set.
				If listlib.gsWGShowType <> "" Then
					sFieldValue = listlib.goWGRecordSet(aField(0)).Value.ToString
				Else
				' The count becomes a link to showdetailbugr2, with the row counter and bug guid;
				' reqrcount below uses showdetailbugr3 in the same way.
				sFieldValue = "<a href=""javascript:showdetailbugr2(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.ToString & "');"" "

				sFieldValue = sFieldValue & "title=""" & seldenix.common.utils.getRes("reqr_res", "RELATECHKR_tips") & """>"

				sFieldValue = sFieldValue & listlib.goWGRecordSet(aField(0)).Value.ToString
				sFieldValue = sFieldValue & "</a>"
				End If

			Case "reqrcount"
				If listlib.gsWGShowType <> "" Then
					sFieldValue = listlib.goWGRecordSet(aField(0)).Value.ToString
				Else
				sFieldValue = "<a href=""javascript:showdetailbugr3(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.ToString & "');"" "

				sFieldValue = sFieldValue & "title=""" & seldenix.common.utils.getRes("reqr_res", "RELATEREQR_tips") & """>"

				sFieldValue = sFieldValue & listlib.goWGRecordSet(aField(0)).Value.ToString
				sFieldValue = sFieldValue & "</a>"
				End If

			Case Else
				sFieldValue = "&nbsp;"
		End Select

		'返回数据
		getTdFieldValue = sFieldValue

	End Function

	'关键函数：WGGetMessageContent，获取任意页面发送、阅读时的内容。
	'该函数实现通用管道的关键功能。
	'返回:
	'		sUguid, 消息接收者。可以是多个用户，以逗号间隔。
	'		sTitle。消息的Title，一般是几个字。
	'		sContent。消息期望提供的content，长度视需要，一般不可太长。
	'		sURL。消息所指向的URL.
	Public Function WGGetMessageContent(ByVal aField, _
	ByRef sUguid, _
	ByRef sTitle, _
	ByRef sContent, _
	ByRef sURL)

		' Fills the ByRef outputs for the current row's user column: the recipient guid, a title
		' made of the MSGBUG resource plus the bug code, and a detail URL. For example, bguid X
		' gives pprm/bugr_detail_frame.aspx?bguid=X&lastpcd= followed by the SUrlEnc-encoded
		' project guid. sContent is never set, and other keys leave every output untouched.
		Select Case aField(0)
			Case "masteruguid"
				sUguid = listlib.goWGRecordSet("masteruguid").value.ToString
				sTitle = seldenix.common.utils.getRes("bug_res", "MSGBUG") & listlib.goWGRecordSet("bugrcd").value.ToString
				sURL = "pprm/bugr_detail_frame.aspx?bguid=" _
					& listlib.goWGRecordSet("bguid").value _
					& "&lastpcd=" & seldenix.common.utils.SUrlEnc(Me.msPGuId)
					
			Case "testuguid"
				sUguid = listlib.goWGRecordSet("testuguid").value.ToString
				sTitle = seldenix.common.utils.getRes("bug_res", "MSGBUG") & listlib.goWGRecordSet("bugrcd").value.ToString
				sURL = "pprm/bugr_detail_frame.aspx?bguid=" _
					& listlib.goWGRecordSet("bguid").value _
					& "&lastpcd=" _
					& seldenix.common.utils.SUrlEnc(Me.msPGuId)
					
			Case "checkuguid"
				sUguid = listlib.goWGRecordSet("checkuguid").value.ToString
				sTitle = seldenix.common.utils.getRes("bug_res", "MSGBUG") & listlib.goWGRecordSet("bugrcd").value.ToString
				sURL = "pprm/bugr_detail_frame.aspx?bguid=" _
					& listlib.goWGRecordSet("bguid").value _
					& "&lastpcd=" _
					& seldenix.common.utils.SUrlEnc(Me.msPGuId)


		End Select

	End Function


End Class
