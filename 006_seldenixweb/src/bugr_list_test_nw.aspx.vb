Imports System.Web.UI
Imports seldenix.common.utils
Imports seldenix.common.db

''' <summary>
''' Lists the current project's open bug-retest work items in a paged grid. On a batch post it first
''' writes the posted test result to each selected row that passes an ownership check, then lists.
''' </summary>
Public Class bugr_list_test_nw
    Inherits seldenix.business.bugr
    ''' <summary>
    ''' Passed as the connection argument to every getSqlCount2, OpenDbRst and ExecuteSQL call on
    ''' this page.
    ''' </summary>
    Private objConn As Object = ""
	''' <summary>
	''' msPGuid scopes every query, permission check and link. sState is reused: first it holds each
	''' selected work item's state during the batch, then the posted state filter.
	''' </summary>
	public msPGuid, msUGuid, msPName, sKeyWord, sState, sVGuid, sTiid, swkuguid
	public strSQL, strWhere, strOrderBy, mlngTotalRds, objRst
	''' <summary>
	''' Comma-joined ids that getTdFieldValue appends to once per rendered row. For example, tasks
	''' "a" then "b" give "a,b".
	''' </summary>
	public sGuidListString, sPlanGuidListString
	''' <summary>
	''' sTestResult is one posted text, written to every selected row in the batch.
	''' </summary>
	public sIfBatch, strIsok, sIsSubmit, sIsOk, sSel, sGuids, sTestResult As String
	''' <summary>
	''' arrIds holds one split chkSel value, in the order work id, task id, bug id, result id, as
	''' getTdFieldValue builds it.
	''' </summary>
	public arrIsok, arrSel, arrIds As System.Array
	public iLoop As Integer
	''' <summary>
	''' Grid helper shared by Page_Load and the cell callbacks below. The callbacks read the row
	''' being rendered through goWGRecordSet.
	''' </summary>
	Public listlib as New seldenix.common.GridPage
#Region " Web 窗体设计器生成的代码 "
    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '注意: 以下代码是 Web 窗体设计器所必需的
        '不要使用代码编辑器修改它。请将 OnLoad 事件绑定代码放置到 InitializeComponent  过程中。
        InitializeComponent()
    End Sub
#End Region

	''' <summary>
	''' The order matters: login and permission are checked first, then the batch update runs, then
	''' the list is queried. This way the grid shows the states the batch just wrote.
	''' </summary>
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Call WriteAspHeader()
		Call LoginCheck()

		msUGuid = getLoginInfo("gguid")
		msPGuid = trim(me.Request.QueryString("pguid")) & ""
		' The project id falls back in turn to the query string pguid, then getLastPCd, then
		' curpguid.
		If msPGuid = "" Then
			msPGuid = getLastPCd()
		End If
		If msPGuid = "" Then
			msPGuid = TRIM(me.Request.QueryString("curpguid"))
		End if
		Call NoPermEnd(msPGuid,"bugr_bbrow")

		msPName = getProjValue(msPGuid,"pname")

		Call bugr_test_init(msPGuid,msUGuid,"frmBatchReport","../")

		sTestResult = Trim(me.Request.Form("testresult")) & ""
		sIfBatch = trim(me.Request.QueryString("IfBatch")) & ""
		strIsok = Trim(me.Request.Form("chkIsOk")) & ""
		sSel = Trim(me.Request.Form("chkSel")) & ""
		' Each element is a checked chkSel value shaped wiid|tiid|gguid|resultguid. Unchecked
		' boxes post nothing, and empty elements are skipped below.
		arrSel = sSel.Split(",")
		sIsSubmit = Trim(me.Request.Form("issubmit")) & ""
 
		  
		' The batch runs only when the query string flags batch mode and the form flags a submit.
		' Either one alone just lists.
		If sIfBatch = "Y" And sIsSubmit = "Y" Then
		For iLoop = 0 To Ubound(arrSel)
			sGuids = arrSel(iLoop)
			If sGuids <> "" Then
				arrIds = sGuids.Split("|")
				' Confirms four things together: the work item belongs to the posted bug, the
				' result record belongs to the work item, the task is in the current project, and
				' the current user is the task's tester. Rows failing any of these are neither
				' updated nor logged.
				strSQL = "select count(*) from prm_works w" _
					& " inner join prm_task t on w.tguid=t.gguid" _
					& " inner join bugr_resultb br on w.gguid=br.wguid" _
					& " where w.gguid='" & Replace(arrIds(0), "'", "''") & "'" _
					& " and w.mainguid='" & Replace(arrIds(2), "'", "''") & "'" _
					& " and br.gguid='" & Replace(arrIds(3), "'", "''") & "'" _
					& " and t.pguid='" & Replace(msPGuid, "'", "''") & "'" _
					& " and t.testuguid='" & Replace(msUGuid, "'", "''") & "'"
				If getSqlCount2(objConn,strSQL) > 0 Then
				' isok becomes Y when the work id appears in the comma-joined chkIsOk post, and N
				' otherwise.
				If InStr(strIsok,arrIds(0)) > 0 Then
					sIsOk = "Y"
				Else
					sIsOk = "N"
				End If
				strSQL = "select state from prm_works " _
					& "where gguid='" & Replace(arrIds(0), "'", "''") & "'"
				' A query failure aborts the whole response, so any rows already updated earlier
				' in the loop stay updated.
				If OpenDbRst(objConn,strSQL,objRst) <> 0 Then
					Response.Write(getRes("pub_res","gsDataBaseError"))
					Response.End
				End If
				' Reads the state column of the first returned row.
				sState = objRst(0).value.ToString
				' The result update differs by state. State P changes the state with REPORT_SUBMIT
				' and stamps btime. States N and W use REPORT_MODIFY and stamp mtime. Any other
				' state changes nothing, but the row is still logged below.
				Select Case sState
					Case "P"
						' The workflow state change is called before the result row is rewritten.
						Call wkslib.WKSChangeReportState("bugr","bugr_resultb",msPGuid,arrIds(2),arrIds(0),"P","REPORT_SUBMIT","W_P_N","Y",sTestResult,"")
						strSQL = "update bugr_resultb set " _
							& "testresult='" & Replace(sTestResult, "'", "''") & "'," _
							& "isok='" & sIsOk & "'," _
							& "uguid='" & msUGuid & "'," _
							& "btime=" & SDateTimeEnc(Now) _
							& " where gguid='" & Replace(arrIds(3), "'", "''") & "'"
						call ExecuteSQL(objConn,strSQL)
					Case "N"
						Call wkslib.WKSChangeReportState("bugr","bugr_resultb",msPGuid,arrIds(2),arrIds(0),"N","REPORT_MODIFY","W_N_N","Y",sTestResult,"")
						strSQL = "update bugr_resultb set " _
							& "testresult='" & Replace(sTestResult, "'", "''") & "'," _
							& "isok='" & sIsOk & "'," _
							& "uguid='" & msUGuid & "'," _
							& "mtime=" & SDateTimeEnc(Now) _
							& " where gguid='" & Replace(arrIds(3), "'", "''") & "'"
						call ExecuteSQL(objConn,strSQL)
					Case "W"
						Call wkslib.WKSChangeReportState("bugr","bugr_resultb",msPGuid,arrIds(2),arrIds(0),"W","REPORT_MODIFY","W_W_N","Y",sTestResult,"")
						strSQL = "update bugr_resultb set " _
						         & "testresult='" & Replace(sTestResult, "'", "''") & "'," _
						         & "isok='" & sIsOk & "'," _
							& "uguid='" & msUGuid & "'," _
							& "mtime=" & SDateTimeEnc(Now) _
							& " where gguid='" & Replace(arrIds(3), "'", "''") & "'"
							call ExecuteSQL(objConn,strSQL)						
				End Select
				' One log entry is written per verified selected row, keyed by its work id.
				Call WriteLog2("BUGR",ptLOG_B4,3,arrIds(0))
				End If
			End If
		Next
		End If
		' The search inputs are read after the batch, so a batch post that also carries filters
		' lists with them.
		sKeyWord = trim(me.Request.Form("kwd")) & ""
		sState = trim(me.Request.Form("sstate")) & ""
		sVGuid = trim(me.Request.Form("vguid")) & ""
		sTiid = trim(me.Request.Form("tiid")) & ""
		swkuguid = trim(me.Request.Form("wkuguid")) & ""

		listlib.WGInit
		listlib.WGParamParse

		Call bugr_edit_init(getLastPCd(),getLoginInfo("gguid"),"frmBatchReport","../",Me)

		' Nine slots are reserved, which matches the nine WGAddSearch calls that run on any path
		' below.
		listlib.WGResetSearchArray(9)
		listlib.WGAddSearch("bugrcd,bugroutline","nkeyword",sKeyWord,"")
		listlib.WGAddSearch("w.state","text",sState,"")
		listlib.WGAddSearch("t.gguid","text",sTiid,"")
		listlib.WGAddSearch("t.vguid","text",sVGuid,"")
		' Without a uguid in the query string, a user holding bugr_ballbrow may filter by the
		' posted tester. Everyone else, and every request that carries uguid, sees only their own
		' rows.
		If me.Request.QueryString("uguid") = "" Then
			if getPerm(msPGuid,"bugr_ballbrow") then
				listlib.WGAddSearch("testuguid","text",swkuguid,"")
			else
				listlib.WGAddSearch("testuguid","text",msUGuid,"")
			end if
		else
			listlib.WGAddSearch("testuguid","text",msUGuid,"")
		end if
		listlib.WGAddSearch("t.pguid","text",msPGuid,"")
		' These four fixed filters keep the list to bug-retest work items whose work state is one
		' of N, W, P and whose task state is P or Y.
		listlib.WGAddSearch("w.tasktp","ntext","BUGRT","")
		listlib.WGAddSearch("w.state","instr","NWP","")
		listlib.WGAddSearch("t.state","instr","PY","")
		' The same strWhere feeds both the count query and the row query, so the total matches the
		' rows paged.
		strWhere = listlib.WGBuildSearchSQL(strWhere)
		' Pre-fills the tester filter with the current user when the list was opened for a
		' specific user.
		If swkuguid = "" And me.Request.QueryString("uguid") <> "" Then
			swkuguid = msUGuid
		End If
		' The default ordering is latest planned finish date first.
		strOrderBy = listlib.WGBuildOrderBySQL("t.pfinishdate desc","bugr.gguid")
		' The joins must stay identical to the row query below, or mlngTotalRds and the page rows
		' will disagree.
		strSQL = "select count(*) "
		strSQL = strSQL & " from prm_works w" _
				& " left join prm_task t" _
				& " on w.tguid=t.gguid " _
				& " left join bugr_resultb br" _
                & " on w.gguid=br.wguid " _
                & " inner join bugr" _
                & " on w.mainguid=bugr.gguid " _
                & " left join sys_pver" _
                & " on sys_pver.gguid=bugr.vguid "

		If strWhere <> "" Then
			strSQL = strSQL & " where " & strWhere
		End If
		mlngTotalRds = getSqlCount2(objConn,strSQL)

		' Fields are aliased to the names that getTdFieldValue and WGGetMessageContent read, such
		' as wiid, bguid, tiid and resultguid. Renaming an alias breaks those lookups.
		strSQL = "select w.gguid as wiid, w.mainguid as bguid, w.state as state, w.btime as btime, w.tguid as wtguid,bugr.bugrcd as bugrcd,bugr.gguid,bugr.attachfiles0,"
		strSQL = strSQL & "bugr.bugroutline as bugroutline, bugr.bugrtp as bugrtp, bugr.priority, bugr.severity, t.gguid as tiid,"
		strSQL = strSQL & " br.lockuguid, br.locktime, br.pausestate, br.pauseuguid,br.pausetime,"
		strSQL = strSQL & " br.isok as isok,"
		strSQL = strSQL & "t.gguidp as tiidp, t.name as tname, sys_pver.pvname as pvname, t.masteruguid as masteruguid, t.testuguid as testuguid, "
		strSQL = strSQL & "t.checkuguid as checkuguid, t.pfinishdate as pfinishdate,br.gguid as resultguid "
		' Correlated subqueries count linked chkr and reqr records per bug, for the two count
		' columns.
		strSQL = strSQL & " ,(SELECT COUNT(chkr.gguid)  FROM chkr WHERE chkr.bugrguid = bugr.gguid) AS chkrcount"
		strSQL = strSQL & " ,(SELECT COUNT(reqr.gguid)  FROM reqr WHERE reqr.bugrguid = bugr.gguid) AS reqrcount"
		strSQL = strSQL & " from prm_works w" _
				& " left join prm_task t" _
				& " on w.tguid=t.gguid " _
				& " left join bugr_resultb br" _
                & " on w.gguid=br.wguid " _
                & " inner join bugr" _
                & " on w.mainguid=bugr.gguid " _
                & " left join sys_pver" _
                & " on sys_pver.gguid=bugr.vguid "

		If strWhere <> "" Then
			strSQL = strSQL & " where " & strWhere
		End If
		If strOrderBy <> "" Then
			strSQL = strSQL & " order by " & strOrderBy
		End If
		If OpenDbRst(objConn,strSQL,objRst) <> 0 Then
			Response.Write(getRes("pub_res","gsDataBaseError"))
			Response.End
		End If
		Call WriteLog2("BUGR",ptLOG_BC,1,"")

		' Fifteen slots are reserved, for thirteen fixed columns plus two checkbox columns.
		listlib.WGResetColumnArray(15)
		listlib.WGAddColumn("state","callb","w.state",ptBUGR_CURSTATE,"5%","center","noWrap")
		listlib.WGAddColumn("tname","callb","tname",getRes("pub_res","gsBelongTask"),"10%","center","noWrap")
		listlib.WGAddColumn("bugrcd","callb","bugr.bugrcd",ptBUGR_CODE,"10%","center","noWrap")
		listlib.WGAddColumn("bugroutline","callb","bugr.bugroutline",ptOutline,"30%","left","")
		listlib.WGAddColumn("pvname", "", "sys_pver.pvname",ptVER_VALID,"10%","center","noWrap")
		listlib.WGAddColumn("priority","info:PRIORITY","bugr.priority",getRes("ptest_res","ptALL_PRIORITY"),"10%","center","noWrap")
		listlib.WGAddColumn("severity","info:SEVERITY","bugr.severity",getRes("ptest_res","ptALL_SEVERITY"),"10%","center","noWrap")
		listlib.WGAddColumn("chkrcount","callb","chkrcount",getRes("reqr_res","RELATECHKR"),"5%","center","noWrap")
		listlib.WGAddColumn("reqrcount","callb","reqrcount",getRes("reqr_res","RELATEREQR"),"5%","center","noWrap")
		listlib.WGAddColumn("masteruguid","msguser","t.masteruguid",ptBUGR_ACT_MAN,"10%","center","noWrap")
		listlib.WGAddColumn("testuguid","msguser","t.testuguid",ptBUGR_TESTFLOW_MAN,"10%","center","noWrap")
		listlib.WGAddColumn("checkuguid","msguser","t.checkuguid",ptBUGR_CONF_MAN,"10%","center","noWrap")
		listlib.WGAddColumn("pfinishdate","callb","t.pfinishdate",ptDTEND,"10%","center","noWrap")
		' The checkbox columns are added only when gsWGShowType is empty. Their headers carry
		' select-all boxes that call changechkisok and changechksel.
		if ""&listlib.gsWGShowType = "" Then
		listlib.WGAddColumn("chkIsOk","callb","","<input type=checkbox id='chkisokall' name='chkisokall' onclick='changechkisok();' checked>" & getRes("chkr_res","ptTESTPASS") & "</input>",	"10%","center","noWrap")
		listlib.WGAddColumn("chkSel","callb","","<input type=checkbox id='chkselall' name='chkselall' onclick='changechksel();' checked>" & getRes("chkr_res","ptSEL") & "</input>",	"10%","center","noWrap")
		end if
		call listlib.WGBindRecordSet(objRst,"objRst","frmBatchReport","../",mlngTotalRds,me)
		objRst = Nothing
		' When WGExport returns true, the response ends, so nothing after this line is sent.
		If listlib.WGExport(False) Then Response.End()
	End Sub

	''' <summary>
	''' Builds one cell's HTML or text for the column named in aField(0). When gsWGShowType is not
	''' empty, most cases return plain text instead of links.
	''' </summary>
	function getTdFieldValue(aField)
	    dim s
	    dim rowstyle As Integer
	    dim checked As String
	    dim disabled As String
	    ' Passed to writeOnContextEvent for the bug code link.
	    rowstyle=228
	    
       ' Sets the checkbox attributes. For rows tested by someone else, both boxes get "
       ' disabled". For the user's own rows in state P, both get " checked". Otherwise chkSel
       ' stays unchecked and chkIsOk is checked only when isok is Y. For example, own row, state
       ' W, isok Y: chkIsOk checked, chkSel unchecked.
       if (listlib.goWGRecordSet("testuguid")).value.ToString()<>msUGuid then
			disabled=" disabled"
			checked=" disabled"	
			else
			if (listlib.goWGRecordSet("state")).Value.ToString()="P" 	then	
			   checked=" checked"
				disabled=" checked"			   
			else
			if (listlib.goWGRecordSet("isok")).Value.ToString()="Y" 	then	
			   disabled=" checked"
		   	end if
			end if
		end if
	select case aField(0)
	    case "pfinishdate"
	        if listlib.gsWGShowType<>"" then
	            s=s & seldenix.common.utils.FmtTime100((listlib.goWGRecordSet("pfinishdate")).Value.ToString())
		    else
	            s=s & FmtTime2((listlib.goWGRecordSet("pfinishdate")).Value.ToString())
        	end if
	    case "tname"
	        if listlib.gsWGShowType<>"" then
	            s=s & (listlib.goWGRecordSet("tname")).Value.ToString()
		    else
	            s="<a " _
	            & "href=""javascript:showdetailplan(" & (listlib.giWGTRCount) _
	            & ", '" & (listlib.goWGRecordSet("tiid")).Value.ToString() & "');"" " _
	            & "alt=" & ptMsgViewDetail & ">" _
	            & HtmlEncode((listlib.goWGRecordSet("tname")).Value.ToString()) _
	            & "</a>"
	            ' Appends the task id to sPlanGuidListString, once per rendered row.
	            if sPlanGuidListString<>"" then sPlanGuidListString=sPlanGuidListString & ","
	            sPlanGuidListString=sPlanGuidListString & (listlib.goWGRecordSet("tiid")).Value.ToString() & ""

			end if
	    ' In plain output the state is shown as text. Otherwise it is an image built from the
	    ' state plus the lock and pause fields.
	    case "state"
		    if listlib.gsWGShowType<>"" then
	            s=getCollInfo("pWORKSTATE",(listlib.goWGRecordSet(aField(0))).Value.ToString(),"")
		    else
	            s=getStateImgHtml("pWORKSTATE" _
	            ,(listlib.goWGRecordSet(aField(0))).Value.ToString() _
	            ,(listlib.goWGRecordSet("lockuguid")).Value.ToString() _
	            ,(listlib.goWGRecordSet("locktime")).Value.ToString() _
	            ,(listlib.goWGRecordSet("pausestate")).Value.ToString() _
	            ,(listlib.goWGRecordSet("pauseuguid")).Value.ToString() _
	            ,(listlib.goWGRecordSet("pausetime")).Value.ToString())
            end if	    
		case "bugrcd"
			dim slnkact As String
			' The action list is computed for every row, including plain output, where it goes
			' unused.
			slnkact = wkslib.WKSGetActionList(getLastPCd(),"",(listlib.goWGRecordSet("gguid")).Value.ToString(), (listlib.goWGRecordSet("state")).Value.ToString(),(listlib.goWGRecordSet("pausestate")).Value.ToString(),(listlib.goWGRecordSet("pauseuguid")).Value.ToString(),(listlib.goWGRecordSet("lockuguid")).Value.ToString(),False)
			if (listlib.gsWGShowType  <> "") then
	            s=(listlib.goWGRecordSet(aField(0))).Value
		    else
	            s="<a " _
	            & "href=""javascript:showdetailbugr(" & (listlib.giWGTRCount) _
	            & ", '" & (listlib.goWGRecordSet("gguid")).Value.ToString() _
	            & "');""" 
		        s=s & me.writeOnContextEvent(listlib.giWGTRCount			    ,"bugr",(listlib.goWGRecordSet("gguid")).Value.ToString(),(listlib.goWGRecordSet("state")).Value.ToString(),rowstyle,slnkact)
		        s=s & " alt=""" & seldenix.common.utils.getRes("bugr_res","ptMsgViewDetail") & """>" _
				    & HtmlEncode((listlib.goWGRecordSet(aField(0))).Value.ToString()) _
				    & "</a>"
				' A clip icon is added when attachfiles0 is greater than zero.
				if (listlib.goWGRecordSet("attachfiles0")).value>0 then
				    s=s & "<img src=../images/clip.gif>"
				end if
				' Appends the bug id to sGuidListString for each linked row.
				If sGuidListString<>"" Then sGuidListString = sGuidListString & ","
				sGuidListString=sGuidListString & (listlib.goWGRecordSet("bguid")).Value.ToString() &""
			end if
	    case "bugroutline"
			if (listlib.gsWGShowType <> "") then
				s = (listlib.goWGRecordSet(aField(0))).Value.ToString()
			Else
	            ' The tooltip shows the full outline, while the cell shows a brief of 50.
	            s = "<font title=""" _
	                & HtmlEncode((listlib.goWGRecordSet(aField(0))).Value.ToString()) & """>" _
	                & HtmlEncode(GetBrief((listlib.goWGRecordSet(aField(0))).Value.ToString() & "",50)) _
	                & "</font>"
			end if
	    ' The value is the work id, which the batch matches against the chkIsOk post.
	    case "chkIsOk"                                                         
	    		if  "" & (listlib.gsWGShowType).ToString = "" then  
					s="<input type=checkbox id=chkIsOk name=chkIsOk value=" &(listlib.goWGRecordSet("wiid")).Value.ToString() & disabled & "></input>" 			
		    	end if	
	    ' This composite value is what Page_Load splits on "|" into arrIds, so the order of the
	    ' four ids must stay fixed.
	    case "chkSel"
				if "" & (listlib.gsWGShowType).ToString = "" then
	            	s="<input type=checkbox id=chkSel name=chkSel value=" 
					s=s & (listlib.goWGRecordSet("wiid")).Value.ToString()
					s=s & "|"
					s=s & (listlib.goWGRecordSet("tiid")).Value.ToString()
					s=s & "|"
					s=s & (listlib.goWGRecordSet("gguid")).Value.ToString()
					s=s & "|"
					s=s & (listlib.goWGRecordSet("resultguid")).Value.ToString()
	            	s=s & checked & "></input>"
	        	end if
	    ' This column and reqrcount render links even in plain output.
	    case "chkrcount"
	       s="<a " _
	                & "href=""javascript:showdetailbugr2(" & (listlib.giWGTRCount) _
	                & ",'" & (listlib.goWGRecordSet("gguid")).value.tostring() & "');"" "
	       s=s & "title=""" & getRes("reqr_res","RELATECHKR_tips") & """>" _
	       & (listlib.goWGRecordSet(aField(0))).Value.ToString() _
	                & "</a>"
	    case "reqrcount"
	       s="<a " _
	                & "href=""javascript:showdetailbugr3(" & (listlib.giWGTRCount) _
	                & ",'" & (listlib.goWGRecordSet("gguid")).value.tostring() & "');"" "
	       s=s & "title=""" & getRes("reqr_res","RELATEREQR_tips") & """>" _
	               & (listlib.goWGRecordSet(aField(0))).Value.ToString() _
	                & "</a>"
	    ' Any field without a case here renders as a non-breaking space.
	    case else
	        s="&nbsp;"
	end select	 
	getTdFieldValue=s
	end function
	
	''' <summary>
	''' For each user column (masteruguid, testuguid, checkuguid), fills in the recipient, a title
	''' made of the message prefix plus the bug code, and a detail-frame URL that carries the bug id
	''' and the encoded project id. For any other field, the ByRef arguments are left untouched.
	''' </summary>
	Function WGGetMessageContent(aField,ByRef sUguid,ByRef sTitle,ByRef sContent,ByRef sURL)
	select case aField(0)
		case "masteruguid"
			sUguid = (listlib.goWGRecordSet("masteruguid")).Value.ToString()
			sTitle = getRes("bug_res","MSGBUG") & (listlib.goWGRecordSet("bugrcd")).Value.ToString()
			sURL = "pprm/bugr_detail_frame.aspx?bguid=" _
				& (listlib.goWGRecordSet("bguid")).Value _
				& "&lastpcd="&SUrlEnc(msPGuid)
		case "testuguid"
			sUguid = (listlib.goWGRecordSet("testuguid")).Value.ToString()
			sTitle = getRes("bug_res","MSGBUG") & (listlib.goWGRecordSet("bugrcd")).Value.ToString()
			sURL = "pprm/bugr_detail_frame.aspx?bguid=" _
				& (listlib.goWGRecordSet("bguid")).Value _
				& "&lastpcd="&SUrlEnc(msPGuid)
		case "checkuguid"	
			sUguid = (listlib.goWGRecordSet("checkuguid")).Value.ToString()
			sTitle = getRes("bug_res","MSGBUG") & (listlib.goWGRecordSet("bugrcd")).Value.ToString()
			sURL = "pprm/bugr_detail_frame.aspx?bguid=" _
				& (listlib.goWGRecordSet("bguid")).Value _
				& "&lastpcd="&SUrlEnc(msPGuid)
	end select
	End function
End Class
