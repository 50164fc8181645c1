Imports seldenix.common

''' <summary>
''' Lists the requirement work items of one project, with filters from the query string, and renders
''' the grid cells and per-user message data through listlib callbacks.
''' </summary>
Public Class reqr_list_anyly_n
	Inherits business.RequirementForm

	''' <summary>
	''' Page-level state set in Page_Load and read later by getTdFieldValue and WGGetMessageContent;
	''' msPGuid is the resolved project guid that also goes into message URLs.
	''' </summary>
	public msPGuid, msUGuid, msPName, sKeyWord, sVGuid, sTiid, scnuguid
	''' <summary>
	''' mlngTotalRds holds the row count from the count query; sGuidListString and
	''' sPlanGuidListString grow into comma-joined guid lists as cells are rendered in HTML mode.
	''' </summary>
	public strSQL, strWhere, strOrderBy, mlngTotalRds, objRst, sGuidListString, sPlanGuidListString
	Public listlib as new seldenix.common.GridPage '列表处理类库

#Region " WebForm 设计器生成的代码 "

	'该调用是 Web 窗体设计器所必需的。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	''' <summary>
	''' Runs before Page_Load and only calls the empty designer routine.
	''' </summary>
	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: Web 窗体设计器要求该调用。
		'不要使用代码编辑器修改它。
		InitializeComponent()
	End Sub

#End Region


	''' <summary>
	''' Flow: header, login check, resolve the project, check permission, read filters, build one
	''' WHERE clause, run a count query and a data query with that same clause, define the columns,
	''' bind the recordset, then end the response if an export was done.
	''' </summary>
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		'在此处放置用户代码以初始化页面

		'写页头
		utils.WriteAspHeader

		'检查登录
		utils.LoginCheck
		
		'UGuid获取
		msUGuid = utils.getLoginInfo("gguid")
		'修改BUG:9870(正则体系中阶需求变更-任务需求跟踪过滤。)
		msPGuid = trim(Request.QueryString("pguid")&"")
		' The project guid falls back in order: query "pguid", then utils.getLastPCd(), then query
		' "curpguid"; with no pguid and no last project, curpguid is used.
		if msPGuid="" then
			msPGuid = utils.getLastPCd()
		end if
		if msPGuid="" then
			msPGuid = trim(Request.QueryString("curpguid"))
		end if
		'PName获取
		Call utils.NoPermEnd(msPGuid, "reqr_rbrow")
		' The permission check uses the resolved guid and comes before the project name is read.
		msPName = utils.getProjValue(msPGuid, "pname")
		'Url地址中接受的参数

		sKeyWord = trim(Request.QueryString("kwd")&"")
		' Appending "" before Trim turns a missing query value into an empty string, so later
		' tests compare against "".
		sVGuid = trim(Request.QueryString("vguid")&"")
		sTiid = trim(Request.QueryString("tiid")&"")

		scnuguid = trim(Request.QueryString("cnuguid")&"")

		' listlib is initialised and parses its own parameters before any search condition or
		' column is added.
		listlib.WGInit

		listlib.WGParamParse
		' Receives utils.getLastPCd() rather than msPGuid, so when pguid came from the query
		' string the two can differ.
		Call reqr_edit_init(utils.getLastPCd(),utils.getLoginInfo("gguid"),"frmsearch","../", me)

		'设定查询条件
		listlib.WGResetSearchArray(8)
		'关键字在需求编号，需求概述
		
		listlib.WGAddSearch("reqrcd,reqroutline","nkeyword", sKeyWord, "")
		'版本条件
		listlib.WGAddSearch("t.vguid", "text", sVGuid, "")
		'任务id
		listlib.WGAddSearch("t.gguid",  "text", sTiid, "")
		'接受人或提交人UGuid条件 = msUguid
		if Request.QueryString("uguid") = "" then
			' Without a "uguid" parameter, users holding reqr_rallbrow are filtered by the
			' "cnuguid" value and all others by their own guid.
			if utils.getPerm(msPGuid, "reqr_rallbrow") = true then
				listlib.WGAddSearch("t.checkuguid", "text", scnuguid, "")
			else
				listlib.WGAddSearch("t.checkuguid", "text", msUGuid, "")
			end if
		else
			' With a "uguid" parameter the filter is always the logged-in user's guid.
			listlib.WGAddSearch("t.checkuguid", "text", msUGuid, "")
		end if

		'PGuid条件
		listlib.WGAddSearch("t.pguid", "text", msPGuid, "")

		'work的任务类型条件
		listlib.WGAddSearch("w.tasktp", "ntext", "REQR","")
		' Both state conditions use the "instr" type with the letters passed as shown.
		listlib.WGAddSearch("w.state", "instr", "N","")
		listlib.WGAddSearch("t.state", "instr", "PY","")
		' Combines the eight conditions added after WGResetSearchArray(8) into the WHERE text.
		strWhere = listlib.WGBuildSearchSQL(strWhere)


		' Runs after the WHERE clause is built, so it does not change this request's filter; only
		' later readers of scnuguid see the user guid.
		if scnuguid = "" and Request.QueryString("uguid") <> "" then
			scnuguid = msUGuid
		end if

		' Requirements are listed newest first by reqr.btime unless listlib supplies another
		' order.
		strOrderBy = listlib.WGBuildOrderBySQL("reqr.btime desc","")

		'--det reqr base table --------------------------------------------------
		strSQL = "select count(w.gguid) "
		' Uses the same joins and WHERE clause as the data query so the total matches the listed
		' rows; the inner join on reqr drops works without a requirement.
		strSQL = strSQL & " from prm_works w left join prm_task t on w.tguid=t.gguid " & _
									" left join reqr_result on w.gguid=reqr_result.wguid " & _
									" inner join reqr on w.mainguid=reqr.gguid " & _
									" left join sys_pver on sys_pver.gguid=reqr.vguid "


		if strWhere <> "" then
				strSQL = strSQL & " where " & strWhere
		end if
		'获取统计
		mlngTotalRds=db.getSQLCount2("",strSQL)
		'--det reqr base table --------------------------------------------------
		strSQL = "select w.gguid, w.mainguid as rguid, w.state as state, w.btime as btime, reqr.reqrcd as reqrcd,reqr.attachfiles0,"
		' Lock and pause fields from reqr_result are selected for the state icon and the action
		' list in getTdFieldValue.
		strSQL = strSQL & " reqr.reqroutline as reqroutline, reqr.priority, reqr.severity, t.gguid as tiid, t.gguidp as tiidp,"
		strSQL = strSQL & " reqr_result.lockuguid, reqr_result.locktime, reqr_result.pausestate, reqr_result.pauseuguid, reqr_result.pausetime,"
		strSQL = strSQL & " t.name as tname, sys_pver.pvname as pvname, t.masteruguid as masteruguid, t.testuguid as testuguid, t.checkuguid as checkuguid, t.pfinishdate as pfinishdate"
		' The correlated subqueries count checks and child requirements that point at each
		' requirement; CHR(13) only breaks the SQL text into lines.
		strSQL = strSQL & " ,(SELECT COUNT(chkr.gguid)  FROM chkr WHERE chkr.reqrguid = reqr.gguid) AS chkrcount"&CHR(13)
		strSQL = strSQL & " ,(SELECT COUNT(r.gguid)  FROM reqr r WHERE r.reqrguid = reqr.gguid) AS reqrcount"&CHR(13)

		strSQL = strSQL & " from prm_works w left join prm_task t on w.tguid=t.gguid " & _
									" left join reqr_result on w.gguid=reqr_result.wguid " & _
									" inner join reqr on w.mainguid=reqr.gguid " & _
									" left join sys_pver on sys_pver.gguid=reqr.vguid "


		if strWhere <> "" then
				strSQL = strSQL & " where " & strWhere
		end if
		' Only the data query is ordered; the count query needs no order.
		if strOrderBy <> "" then
			strSQL = strSQL & " order by " & strOrderBy
		end if

		' A nonzero return is treated as failure: a resource error message is written and the
		' response ends.
		if db.OpenDbRst("",strSQL,objRst,False) <> 0 then
			Response.Write(utils.getRes("pub_res","gsDataBaseError"))
			Response.End()
		end if

		'写日志
		utils.WriteLog2("REQR",ptLOG_CG,1,"")

		'初始化后设置参数，初始化有关数量
		listlib.WGResetColumnArray(13)
		' The columns marked "callb" are exactly the field names getTdFieldValue handles, and the
		' "msguser" ones are those WGGetMessageContent handles; WGResetColumnArray(13) matches
		' these thirteen columns.
		listlib.WGAddColumn("state",     	            "callb", 		                                                  "reqr.state", 	                                                  ptREQR_CURSTATE, 	  "5%","center","noWrap")
		listlib.WGAddColumn("tname",     	            "callb", 		                                                  "tname", 	                                                        utils.getRes("pub_res","gsBelongTask"), 	  "10%","center","noWrap")
		listlib.WGAddColumn("reqrcd",     	        "callb", 		                                                  "reqr.reqrcd", 	                                                  ptREQR_CODE, 	      "10%","center","noWrap")
		listlib.WGAddColumn("reqroutline",     	    "callb", 		                                                  "reqr.reqroutline", 	                                            ptREQR_FUN_DESC, 	  "30%","left","")
		listlib.WGAddColumn("pvname", 				      "", 					                                                "sys_pver.pvname", 				                                          ptVER_VALID , "10%","center","noWrap")
		listlib.WGAddColumn("priority", 		            "info:PRIORITY", 		                                              "reqr.priority", 	                                 utils.getRes("ptest_res","ptALL_PRIORITY"), 	"10%","center","noWrap")
		listlib.WGAddColumn("severity", 			        "info:SEVERITY", 		                                              "reqr.severity", 	                                  utils.getRes("ptest_res","ptALL_SEVERITY"), 	"10%","center","noWrap")
		listlib.WGAddColumn("chkrcount", 			      "callb", 		                                                  "chkrcount", 	                                                     utils.getRes("reqr_res","RELATECHKR"), 	      "5%","center","noWrap")
		listlib.WGAddColumn("reqrcount", 			      "callb", 		                                                  "reqrcount", 	                                                     utils.getRes("reqr_res","RELATEREQR"), 	      "5%","center","noWrap")
		listlib.WGAddColumn("masteruguid", 			    "msguser",                                                      "t.masteruguid",                      	              ptREQR_ACT_MAN,       "10%","center","noWrap")
		listlib.WGAddColumn("testuguid", 			      "msguser",  	                                                  "t.testuguid",                                       ptREQR_TEST_MAN,       "10%","center","noWrap")
		listlib.WGAddColumn("checkuguid", 			    "msguser",  	                                                  "t.checkuguid",                                       ptREQR_CONF_MAN,       "10%","center","noWrap")
		listlib.WGAddColumn("pfinishdate", 		      "callb", 		                                                  "t.pfinishdate", 	                                          ptDTEND, 	            "10%","center","noWrap")

		' The total from the count query and this page are handed over with the recordset.
		call listlib.WGBindRecordSet(objRst,"objRst","frmSearch","../",mlngTotalRds,me)

		objRst = Nothing
		' When WGExport returns true the response is ended so no page markup follows the export.
		if listlib.WGExport(false) = true then 
			Response.End()
		end if
	End Sub

	''' <summary>
	''' Builds one cell from aField(0), the field name; a non-empty gsWGShowType gives plain text,
	''' an empty one gives HTML with links and also fills the guid lists. iColNum is passed to
	''' writeOnContextEvent.
	''' </summary>
	function getTdFieldValue(aField)
		Dim iColNum As Integer, sFieldName, s : iColNum = 228 : sFieldName = aField(0)
       
		select case sFieldName
		case "pfinishdate"
			if listlib.gsWGShowType <> "" then   
				' The date is formatted with FmtTime100 in plain mode and FmtTime2 in HTML mode.
				s = s & utils.FmtTime100(listlib.goWGRecordSet("pfinishdate").Value.ToString)           
			else                                 
				s = s & utils.FmtTime2(listlib.goWGRecordSet("pfinishdate").Value.ToString)
			end if
		case "tname"
			if listlib.gsWGShowType <> "" then   
				s = s & listlib.goWGRecordSet("tname").Value.ToString
			else                                 
				s = s & "<a href=""javascript:showdetailplan(" & listlib.giWGTRCount & ", '" & listlib.goWGRecordSet("tiid").Value.ToString & "');"" alt=" & ptMsgViewDetail() & ">" & utils.HtmlEncode(listlib.goWGRecordSet("tname").Value.ToString & "") & "</a>"
				' A comma goes only between entries: rows with tiids A then B give "A,B".
				if sPlanGuidListString <> "" then
					sPlanGuidListString = sPlanGuidListString & ","
				end if
				sPlanGuidListString = sPlanGuidListString & listlib.goWGRecordSet("tiid").Value.ToString & ""
			end if
		case "state"
			if listlib.gsWGShowType <> "" then   
				' Plain mode shows the state text from the pWORKSTATE collection; HTML mode builds
				' an image that also takes the lock and pause values.
				s = utils.getCollInfo("pWORKSTATE",listlib.goWGRecordSet(sFieldName).Value.ToString,"")
			else                                  
				s = utils.getStateImgHtml("pWORKSTATE", listlib.goWGRecordSet(sFieldName).Value.ToString, listlib.goWGRecordSet("lockuguid").Value.ToString, listlib.goWGRecordSet("locktime").Value.ToString, listlib.goWGRecordSet("pausestate").Value.ToString, listlib.goWGRecordSet("pauseuguid").Value.ToString, listlib.goWGRecordSet("pausetime").Value.ToString)
			end if
		case "reqrcd"
			if listlib.gsWGShowType <> "" then   
				s = listlib.goWGRecordSet(sFieldName).Value.ToString    
			else 
				Dim sTmpButtons As String
				' The action list is worked out from the work's guid, state, pause and lock values
				' and is passed to writeOnContextEvent for the link.
				sTmpButtons = WorkspaceLibrary.WKSGetActionList(utils.getLastPCd(), "", listlib.goWGRecordSet("gguid").Value.ToString, listlib.goWGRecordSet("state").Value.ToString, listlib.goWGRecordSet("pausestate").Value.ToString, listlib.goWGRecordSet("pauseuguid").Value.ToString, listlib.goWGRecordSet("lockuguid").Value.ToString, False)
				
				s = s & "<a href=""javascript:showdetailreqr(" & listlib.giWGTRCount & ", '" & listlib.goWGRecordSet("gguid").Value.ToString & "');"""
				s = s & writeOnContextEvent(listlib.giWGTRCount,"reqr",listlib.goWGRecordSet("gguid").Value.ToString, listlib.goWGRecordSet("state").Value.ToString,iColNum,sTmpButtons) & "alt=""" & ptMsgViewDetail() & """>"
				s = s & utils.HtmlEncode(listlib.goWGRecordSet(sFieldName).Value.ToString & "") & "</a>"
        
				'附件标记
				if listlib.goWGRecordSet("attachfiles0").Value>0 then
					s = s & "<img src=../images/clip.gif>"
				end if
				
				'加入guid
				if sGuidListString <> "" then
					sGuidListString = sGuidListString & ","
				end if
				sGuidListString = sGuidListString & listlib.goWGRecordSet("rguid").Value.ToString & ""
			end if
		case "reqroutline"
			if listlib.gsWGShowType <> "" then   
				s = listlib.goWGRecordSet(sFieldName).Value.ToString
			else 
				' The title holds the full encoded outline while the visible text is shortened by
				' GetBrief with 50.
				s = "<font title=""" & utils.HtmlEncode(listlib.goWGRecordSet(sFieldName).Value.ToString) & """>" & utils.GetBrief(utils.HtmlEncode(listlib.goWGRecordSet(sFieldName).Value.ToString & ""),50) & "</font>"
			end if
		' The count cells are always links, whatever gsWGShowType says.
		case "chkrcount"
			s = "<a href=""javascript:showdetailreqr2(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.ToString & "');"" "
			s = s & "title=""" & utils.getRes("reqr_res","RELATECHKR_tips") & """>"
			s = s & listlib.goWGRecordSet(sFieldName).Value.ToString
			s = s & "</a>"
		case "reqrcount"
			s = "<a href=""javascript:showdetailreqr3(" & listlib.giWGTRCount & ",'" & listlib.goWGRecordSet("gguid").value.ToString & "');"" "
			s = s & "title=""" & utils.getRes("reqr_res","RELATEREQR_tips") & """>"
			s = s & listlib.goWGRecordSet(sFieldName).Value.ToString
			s = s & "</a>"
		' Fields without a case yield a non-breaking space, so the cell is never empty.
		case else
			s = "&nbsp;"
		end select
		getTdFieldValue = s
	end function

	'统一得到消息内容
	function WGGetMessageContent(ByVal aField, ByRef sUguid, ByRef sTitle, ByRef sContent, ByRef sURL)
		' Fills the ByRef outputs for the three user columns: the user from that column, a title
		' of the MSGREQ resource plus reqrcd, and a detail URL with the work gguid as rguid and
		' the encoded msPGuid. Other field names leave the outputs unchanged.
		select case aField(0)
		case "masteruguid"
			sUguid = listlib.goWGRecordSet("masteruguid").Value.ToString
			sTitle = utils.getRes("req_res","MSGREQ") & listlib.goWGRecordSet("reqrcd").Value.ToString
			sURL = "pprm/reqr_detail_frame.aspx?rguid=" & listlib.goWGRecordSet("gguid").Value & "&lastpcd=" & utils.SUrlEnc(msPGuid)
		case "testuguid"
			sUguid = listlib.goWGRecordSet("testuguid").Value.ToString
			sTitle = utils.getRes("req_res","MSGREQ") & listlib.goWGRecordSet("reqrcd").Value.ToString
			sURL = "pprm/reqr_detail_frame.aspx?rguid=" & listlib.goWGRecordSet("gguid").Value & "&lastpcd=" & utils.SUrlEnc(msPGuid)
		case "checkuguid"
			sUguid = listlib.goWGRecordSet("checkuguid").Value.ToString
			sTitle = utils.getRes("req_res","MSGREQ") & listlib.goWGRecordSet("reqrcd").Value.ToString
			sURL = "pprm/reqr_detail_frame.aspx?rguid=" & listlib.goWGRecordSet("gguid").Value & "&lastpcd=" & utils.SUrlEnc(msPGuid)
		end select
	end function


End Class
