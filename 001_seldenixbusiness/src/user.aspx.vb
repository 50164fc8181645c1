' Backs the user administration page: it searches, creates, updates and deletes rows in sys_user,
' changes passwords, checks that user codes are unique, writes audit entries and sets up the edit
' form. Search and password change use positional ADODB parameters, while delete, update and
' logging build SQL text from values passed through the SqlEncode helpers. Each write path resets
' the cached user info and then logs the action through WriteLog2 or WriteLog3. A caller that
' holds a connection, such as UpdateData, logs through WriteLog3 so that the audit row goes
' through that same connection. user_edit_init must run before the Editor form is used.
Imports System.Text.RegularExpressions
Imports seldenix.common
Imports seldenix.common.utils
Imports seldenix.common.Database
Public Class UserPage
	Inherits System.Web.UI.Page
	''' <summary>
	''' Form editor shared across the page; user_edit_init fills in its actions and controls.
	''' </summary>
	Public Editor As New EditPage
	''' <summary>
	''' Builds a filtered query over sys_user and hands the open recordset back through oRst,
	''' returning an empty string.
	''' </summary>
	Public Function SearchData(ByRef oRst, ByVal sWorkerID, ByVal sUCd, ByVal sUName, ByVal sDepartment, ByVal sPosition, ByVal sStatus, ByVal sValid, ByVal sOrderBy)
		Dim cmdData = CreateObject("ADODB.COMMAND")
		Dim dbconn, sSQL, Err
		Dim sqlwhere As Object = ""

		'------------------QUERY-------------------
		If sWorkerID <> "" Then
			' The text filters are joined with OR, so a row matches if any one of the non-empty
			' patterns matches.
			If sqlwhere <> "" Then sqlwhere &= " or "
			sqlwhere = sqlwhere & " worknumber like ?"
			' Each parameter is appended in the same order as its ? placeholder, because ADODB
			' binds ? markers by position and not by name.
			cmdData.Parameters.Append(cmdData.CreateParameter("@worknumber", getadVarWChar(), 1, 255, SWSQLLikeEncWithoutQuote(sWorkerID)))
		End If
		If sUCd <> "" Then
			If sqlwhere <> "" Then sqlwhere &= " or "
			sqlwhere = sqlwhere & " ucd like ?"
			cmdData.Parameters.Append(cmdData.CreateParameter("@ucd", getadVarWChar(), 1, 255, SWSQLLikeEncWithoutQuote(sUCd)))
		End If
		If sUName <> "" Then
			If sqlwhere <> "" Then sqlwhere &= " or "
			sqlwhere = sqlwhere & " uname like ?"
			cmdData.Parameters.Append(cmdData.CreateParameter("@uname", getadVarWChar(), 1, 255, SWSQLLikeEncWithoutQuote(sUName)))
		End If
		If sDepartment <> "" Then
			If sqlwhere <> "" Then sqlwhere &= " or "
			sqlwhere = sqlwhere & " department like ?"
			cmdData.Parameters.Append(cmdData.CreateParameter("@department", getadVarWChar(), 1, 255, SWSQLLikeEncWithoutQuote(sDepartment)))
		End If
		If sPosition <> "" Then
			If sqlwhere <> "" Then sqlwhere &= " or "
			sqlwhere = sqlwhere & " positionlevel like ?"
			cmdData.Parameters.Append(cmdData.CreateParameter("@positionlevel", getadVarWChar(), 1, 255, SWSQLLikeEncWithoutQuote(sPosition)))
		End If
		If sStatus <> "" Then
			' Status and validity narrow the result: any OR group so far is wrapped in parentheses
			' and ANDed. For example, worker "a", name "b" and status "Y" give "( worknumber like
			' ? or  uname like ?) and  status = ?".
			If sqlwhere <> "" Then sqlwhere = "(" & sqlwhere & ") and "
			sqlwhere = sqlwhere & " status = ?"
			cmdData.Parameters.Append(cmdData.CreateParameter("@status", 200, 1, 1, sStatus))
		End If
		If sValid <> "" Then
			If sqlwhere <> "" Then sqlwhere = "(" & sqlwhere & ") and "
			sqlwhere = sqlwhere & " isvalid = ?"
			cmdData.Parameters.Append(cmdData.CreateParameter("@status", 200, 1, 1, sValid))
		End If

		sSQL = "select * from sys_user"
		' With no filters at all, every row in sys_user is returned.
		If sqlwhere <> "" Then sSQL = sSQL & " WHERE " & sqlwhere
		' The sort text is appended only when it consists solely of word characters, whitespace,
		' commas and dots. Any other value is silently dropped and the rows come back unordered.
		If sOrderBy <> "" AndAlso Regex.IsMatch(CStr(sOrderBy), "^[\w\s,\.]+$") Then sSQL = sSQL & " ORDER BY " & sOrderBy

		'------------------RUN----------------------------
		Call Database.GetDBCon(3, dbconn, "")
		cmdData.ActiveConnection = dbconn
		cmdData.CommandText = sSQL
		' Option 1 is adCmdText, which runs CommandText as a literal SQL statement.
		oRst = cmdData.Execute(, , 1)

		'-----------------END OF RUN----------------------
		SearchData = ""

		'---------------------LOG----------------------
		Call utils.WriteLog2("USERMANAGE", Err, 1, "")


		Exit Function

	End Function
	''' <summary>
	''' Renders a sortable column header link that calls the client-side sb function; so is the
	''' current sort expression and sn is this column's name.
	''' </summary>
	Public Function DspSort(so, sn, title)
		Dim sl, sr
		sl = "<span style='font-family:Marlett;'>5</span>"
		sr = "<span style='font-family:Marlett;'>6</span>"
		DspSort = ""

		' When this column is already sorted ascending, the link switches it to descending and
		' adds the sl marker. When it is sorted descending, the link switches back to ascending
		' and adds sr. Any other column gets a plain ascending link with no marker.
		If so = sn Then
			DspSort = DspSort & "<a href=""javascript:sb('" & sn & " desc');"">"
			DspSort = DspSort & title
			DspSort = DspSort & sl
		ElseIf so = sn & " desc" Then
			DspSort = DspSort & "<a href=""javascript:sb('" & sn & "');"">"
			DspSort = DspSort & title
			DspSort = DspSort & sr
		Else
			DspSort = DspSort & "<a href=""javascript:sb('" & sn & "');"">"
			DspSort = DspSort & title
		End If

		DspSort = DspSort & "</a>"
	End Function
	''' <summary>
	''' Deletes a user and the user's photo file record, returning an empty string on success or a
	''' localized error message when the user is still referenced.
	''' </summary>
	Public Function DeleteData(uguid, photoGuid)
		Dim sSQL, ignore, sSQLUCD
		sSQL = "select count(*) from sys_project where padmin=" & SqlEncode(uguid) & " or tadmin=" & SqlEncode(uguid) & ""
		ignore = ""
		' A user who is padmin or tadmin of any project cannot be deleted.
		If getSQLCount2(ignore, sSQL) > 0 Then
			DeleteData = getRes("sysconfig_res", "msDeleteEerror")
			Exit Function
		End If
		sSQL = "select count(*) from sys_pmember where uguid=" & SqlEncode(uguid) & ""
		ignore = ""
		' A user who is still a project member cannot be deleted.
		If getSQLCount2(ignore, sSQL) > 0 Then
			DeleteData = getRes("sysconfig_res", "msDeleteEerror")
			Exit Function
		End If

		' The user code is read before the row is deleted, so the log entry can still name the
		' user afterwards.
		sSQLUCD = getUserValue(uguid, "ucd")

		sSQL = "delete from sys_user where gguid=" & SqlEncode(uguid) & ""
		ignore = ""
		ExecuteSQL(ignore, sSQL)

		' The photo record is looked up by photoGuid, which the caller supplies, and not derived
		' from the user row.
		sSQL = "delete from prm_files where gguid=" & SqlEncodeUnicode(photoGuid) & ""
		ignore = ""
		ExecuteSQL(ignore, sSQL)

		DeleteData = ""

		resetUserInfo(uguid)

		WriteLog2("USERMANAGE", getRes("sysconfig_res", "strdeletetitle") & " " & sSQLUCD, 3, uguid)

	End Function

	''' <summary>
	''' Inserts a new user when fsuguid is empty and otherwise updates the existing one, running the
	''' SQL through the caller's connection.
	''' </summary>
	Function UpdateData(fsuguid As Object, fsucd As Object, fsuname As Object, fspassword As Object, fsnt As Object, fsdepart As Object, fslevel As Object, fsstate As Object, fsicq As Object, fsoicq As Object, fsemail As Object, fshomepage As Object, conn As Object)
		Dim sSQL

		If fsuguid = "" Then

			' On insert, fsstate goes into isvalid, status is fixed to 'Y', and the password is
			' stored encoded through DordatraEncode. The remaining columns are seeded as template
			' 1, hitcount 0, landcounts 0 and iscustomer 'N', with both timestamps set to now.
			sSQL = "insert into sys_user(gguid, ucd,uname,pwd,ntaccount,department, " _
			 & " positionlevel,isvalid,status,icq,oicq,email,homepage, " _
			 & "template,hitcount,landcounts,iscustomer,btime,mtime) " _
			 & "values(" & SqlEncode(GetGGUID()) & ", " & SqlEncodeUnicode(fsucd) & "," & SqlEncodeUnicode(fsuname) & "," & SqlEncodeUnicode(DordatraEncode(fspassword)) & "," & SqlEncodeUnicode(fsnt) & "," & SqlEncodeUnicode(fsdepart) & "," _
			 & SqlEncodeUnicode(fslevel) & "," & SqlEncode(fsstate) & ",'Y'," & SqlEncodeUnicode(fsicq) & "," & SqlEncodeUnicode(fsoicq) & "," & SqlEncodeUnicode(fsemail) & ", " _
			 & SqlEncodeUnicode(fshomepage) & ", " & _
			 "1,0,0,'N'," & _
			 SDateTimeEnc(Now()) & "," & SDateTimeEnc(Now()) & ")"
		Else
			' The update leaves pwd untouched, so passwords change only through UpdateDataPwd.
			sSQL = "update sys_user set ucd=" & SqlEncode(fsucd) & ",uname=" & SqlEncodeUnicode(fsuname) & ",ntaccount=" & SqlEncodeUnicode(fsnt) _
			& ",department=" & SqlEncodeUnicode(fsdepart) _
			& ",positionlevel=" & SqlEncodeUnicode(fslevel) _
			& ",isvalid=" & SqlEncodeUnicode(fsstate) _
			& ",icq=" & SqlEncodeUnicode(fsicq) & ", oicq=" & SqlEncodeUnicode(fsoicq) & ", email=" & SqlEncodeUnicode(fsemail) & ", homepage=" & SqlEncodeUnicode(fshomepage) _
			& " where gguid=" & SqlEncode(fsuguid) & ""
		End If

		conn.Execute(sSQL)

		'操作日志记录
		Call utils.resetUserInfo(fsuguid)
		Dim Err
		' The log goes through WriteLog3 with the same conn, so the audit row is written on the
		' caller's connection.
		If fsuguid <> "" Then
			WriteLog3("USERMANAGE", getRes("sysconfig_res", "strmodifytitle"), 3, fsuguid, conn)
		Else
			WriteLog3("USERMANAGE", getRes("sysconfig_res", "straddtitle"), 3, Err, conn)
		End If
		UpdateData = ""
		Exit Function
	End Function
	''' <summary>
	''' Replaces a user's password with its DordatraEncode form, using positional parameters: the
	''' password first, then the user guid, matching the order of the ? markers.
	''' </summary>
	Public Function UpdateDataPwd(fsuguid, fspassword)
		Dim sql, rs
		sql = "update sys_user set pwd=? where gguid=?"

		rs = CreateObject("ADODB.Command")

		rs.CommandText = sql
		rs.Parameters.Append(rs.CreateParameter(, getadVarWChar(), 1, 50, DordatraEncode(fspassword)))
		rs.Parameters.Append(rs.CreateParameter(, 200, 1, 50, fsuguid))

		' Unlike SearchData, this method opens its connection through ConnectDb.
		rs.ActiveConnection = ConnectDb("")
		rs.Execute(, , 1)
		rs = Nothing

		'操作日志记录
		Call utils.resetUserInfo(fsuguid)
		WriteLog2("USERMANAGE", getRes("sysconfig_res", "strpwdupdate"), 3, fsuguid)
		UpdateDataPwd = ""
	End Function
	''' <summary>
	''' Returns -1 when another user already has this user code and 0 otherwise. When uguid is
	''' given, that user's own row is excluded, so an edit that keeps the same code still passes.
	''' </summary>
	Public Function CheckUserData(conn, uguid, ucd, ntaccount)
		Dim sSQL
		sSQL = "select count(*) from sys_user where ucd=" & SqlEncodeUnicode(ucd) & ""
		If uguid <> "" Then sSQL = sSQL & " and gguid<>" & SqlEncode(uguid) & ""
		Dim lCount As Long = 0
		lCount = getSQLCount3(conn, sSQL)


		If lCount > 0 Then
			CheckUserData = -1
			Exit Function
		End If

		CheckUserData = 0
	End Function
	''' <summary>
	''' Runs a count query and returns the first column of the first row, or 0 when the recordset is
	''' empty or that field is Nothing.
	''' </summary>
	Public Function getSQLCount3(conn As Object, sSQL As Object) As Long
		Dim rsSeq
		rsSeq = conn.Execute(sSQL)
		' When an error is set, the SQL text and the error description are written to the page and
		' the response is ended.
		If Err.Number <> 0 Then
			Response.Write(sSQL & "<BR>")
			Response.Write(Err.Description & "<BR>")
			Response.End()
		End If
		If rsSeq.Eof Then
			getSQLCount3 = 0
		Else
			If rsSeq.Fields(0) Is Nothing Then
				getSQLCount3 = 0
			Else
				getSQLCount3 = rsSeq.Fields(0).value
			End If
		End If
		rsSeq.Close
		rsSeq = Nothing
	End Function

	'-----------------------------------------------------------------------------------
	Public Function WriteLog3(ByVal sLogType, ByVal sLogDesc, ByVal nActionType, ByVal sObjGuid, ByVal conn)
		Dim sSQL
		Dim sUserInfo
		Dim sLogstatus
		Dim sLogUser, sLogUserIP
		Dim lValue As Object = 0
		Dim sObj
		sObj = sObjGuid
		sLogUser = getLoginInfo("guid")
		sLogUserIP = getLoginInfo("logip")
		sLogstatus = getConfigInfo("sys_logstatus")
		If sLogstatus = "" Then sLogstatus = 1
		If CLng(nActionType) >= CLng(sLogstatus) Then
			sSQL = "insert into sys_log(gguid, uguid, uip, logtime, logtp, description, objguid) " _
			& "values(" & SqlEncode(GetGGUID()) & "," & SqlEncode(sLogUser) & "," & SqlEncodeUnicode(sLogUserIP) _
			& "," & SDateTimeEnc(Now()) & "," & SqlEncodeUnicode(sLogType) & "," & SqlEncodeUnicode(sLogDesc) & "," & SqlEncode(sObjGuid) & ")"
			conn.Execute(sSQL)
			lValue = 1
		End If

		' The online values and points are updated whether or not the log row was written. The
		' summary has the form type:description:action:guid, and the points are five times the
		' action type, so action 3 adds 15.
		sUserInfo = sLogType & ":" & sLogDesc & ":" & nActionType & ":" & sObjGuid
		Call setOnlineValue(7, Now())
		Call setOnlineValue(8, sUserInfo)

		Call AddPoints(5 * nActionType)

		WriteLog3 = lValue
	End Function

	''' <summary>
	''' Configures the shared Editor for the user form: its actions, its field lists and its 37
	''' input controls.
	''' </summary>
	Public Function user_edit_init(sPguid, sForm, Optional sPathRoot = "")
		'Initialize variables

		Editor.WEInit(sPguid, sForm, sPathRoot)

		' The array is sized for the five actions added below, starting with an empty first entry.
		Editor.WEResetActionsArray(5)
		Editor.WEAddAction("", "", "")
		' Only ADD includes pwd and pwd_confirm. EDIT takes the same fields without the passwords,
		' and UPDATE is a narrower subset of contact and preference fields.
		Editor.WEAddAction("SUBMIT", "ADD", "[ucd],[uname],pwd,pwd_confirm,ntaccount,worknumber,vssaccount,email,[status],[isvalid],department,positionlevel,seniormember,officenumber,teclevel,headshiplevel,usex,ujoindate,ubirthday,[contractprice],[worktimeprice],uaddress,uzipcode,umobile,utelephone,ufax,unativeplace,uphotolink,oicq,icq,uschool,homepage,uothercontact,uotherphone,usermemo,home_files,deflang,mailsiteurl")
		Editor.WEAddAction("MODIFY", "EDIT", "[ucd],[uname],ntaccount,worknumber,vssaccount,email,[status],[isvalid],department,positionlevel,seniormember,officenumber,teclevel,headshiplevel,usex,ujoindate,ubirthday,[contractprice],[worktimeprice],uaddress,uzipcode,umobile,utelephone,ufax,unativeplace,uphotolink,oicq,icq,uschool,homepage,uothercontact,uotherphone,usermemo,home_files,deflang,mailsiteurl")
		Editor.WEAddAction("MODIFY", "UPDATE", "<ucd>,uname,email,ubirthday,uaddress,uzipcode,umobile,utelephone,ufax,uphotolink,oicq,icq,homepage,home_files,deflang,mailsiteurl")
		Editor.WEAddAction("DELETE", "DELETE", "")

		' The size matches the 37 controls added below, so this number has to change whenever a
		' control is added or removed.
		Editor.WEResetControlsArray(37)

		Editor.WEAddControl("ucd", "ucd", "INPUT", "TEXT", "NVARCHAR", getRes("sysconfig_res", "strsys_ucd"), "50", True, "width:120px", "")
		Editor.WEAddControl("uname", "uname", "INPUT", "TEXT", "NVARCHAR", getRes("sysconfig_res", "strsys_uname"), "50", False, "width:120px", "")
		Editor.WEAddControl("pwd", "pwd", "INPUT", "PASSWORD", "NVARCHAR", getRes("sysconfig_res", "strpassword"), "", False, "width:120px", "")
		' The confirmation field is bound to the same pwd column as the password field.
		Editor.WEAddControl("pwd_confirm", "pwd", "INPUT", "PASSWORD", "NVARCHAR", getRes("sysconfig_res", "strpassword_confirm"), "", False, "width:120px", "")
		Editor.WEAddControl("ntaccount", "ntaccount", "INPUT", "TEXT", "NVARCHAR", getRes("sysconfig_res", "strsys_ntaccount"), "", True, "width:120px", "")
		Editor.WEAddControl("worknumber", "worknumber", "INPUT", "TEXT", "NVARCHAR", getRes("sysconfig_res", "usrWorkerID"), "", True, "width:120px", "")
		Editor.WEAddControl("vssaccount", "vssaccount", "INPUT", "TEXT", "NVARCHAR", getRes("sysconfig_res", "usrSourceSafe"), "", True, "width:120px", "")
		Editor.WEAddControl("email", "email", "INPUT", "TEXT", "NVARCHAR", getRes("sysconfig_res", "struser_email"), "", True, "width:120px", "")
		Editor.WEAddControlExt("status", "status", "SELECT", "INFO", "VARCHAR", getRes("sysconfig_res", "strsys_ustate"), "", True, "width:120px", "", False, True, "", "USER_STATUS", "", "Y", "")
		Editor.WEAddControlExt("isvalid", "isvalid", "SELECT", "INFO", "VARCHAR", getRes("sysconfig_res", "strisvalid"), "", True, "width:120px", "", False, False, "", "VALID", "", "Y", "")
		Editor.WEAddControlExt("department", "department", "SELECT", "INFO", "NVARCHAR", getRes("sysconfig_res", "strsys_department"), "", True, "width:120px", "", False, True, "", "user_department", "", "", "")
		Editor.WEAddControlExt("positionlevel", "positionlevel", "SELECT", "INFO", "NVARCHAR", getRes("sysconfig_res", "struser_level"), "", True, "width:120px", "", False, True, "", "user_position", "", "", "")
		Editor.WEAddControl("seniormember", "seniormember", "SELECT", "HEADER", "VARCHAR", getRes("sysconfig_res", "usrHeader"), "", True, "width:100px", "")
		Editor.WEAddControl("officenumber", "officenumber", "INPUT", "TEXT", "NVARCHAR", getRes("sysconfig_res", "usrOffice"), "", True, "width:120px", "")
		Editor.WEAddControl("teclevel", "teclevel", "SELECT", "TECHL", "NVARCHAR", getRes("sysconfig_res", "usrWorkLevel"), "", False, "width:100px", "")
		Editor.WEAddControl("headshiplevel", "headshiplevel", "SELECT", "HEADL", "NVARCHAR", getRes("sysconfig_res", "usrPositionLevel"), "", False, "width:100px", "")
		Editor.WEAddControlExt("usex", "usex", "SELECT", "INFO", "NVARCHAR", getRes("sysconfig_res", "usrSex"), "", True, "width:120px", "", False, True, "", "SEX", "", "Other", "")
		Editor.WEAddControl("ujoindate", "ujoindate", "UCONTROL", "DATE", "DATE", getRes("sysconfig_res", "usrEnterDate"), "", True, "width:120px", "")
		Editor.WEAddControl("ubirthday", "ubirthday", "UCONTROL", "DATE", "DATE", getRes("sysconfig_res", "usrBirthday"), "", False, "width:120px", "")
		Editor.WEAddControl("uaddress", "uaddress", "UCONTROL", "MEDIT", "NVARCHAR", getRes("sysconfig_res", "usrAddress"), "200", False, "width:740px;height:40px", "colspan=7")
		Editor.WEAddControl("uzipcode", "uzipcode", "INPUT", "TEXT", "NVARCHAR", getRes("sysconfig_res", "usrPost"), "", False, "width:120px", "")
		Editor.WEAddControl("umobile", "umobile", "INPUT", "TEXT", "NVARCHAR", getRes("sysconfig_res", "usrMobile"), "", False, "width:120px", "")
		Editor.WEAddControl("utelephone", "utelephone", "INPUT", "TEXT", "NVARCHAR", getRes("sysconfig_res", "usrHomeTel"), "", False, "width:120px", "")
		Editor.WEAddControl("ufax", "ufax", "INPUT", "TEXT", "NVARCHAR", getRes("sysconfig_res", "usrHomeFax"), "", False, "width:120px", "")
		Editor.WEAddControl("unativeplace", "unativeplace", "INPUT", "TEXT", "NVARCHAR", getRes("sysconfig_res", "usrHome"), "", False, "width:323px", "colspan=3")
		Editor.WEAddControl("oicq", "oicq", "INPUT", "TEXT", "NVARCHAR", getRes("sysconfig_res", "struser_oicq"), "", True, "width:323px", "colspan=3")
		Editor.WEAddControl("icq", "icq", "INPUT", "TEXT", "NVARCHAR", getRes("sysconfig_res", "struser_icq"), "", True, "width:323px", "colspan=3")
		Editor.WEAddControl("uschool", "uschool", "INPUT", "TEXT", "NVARCHAR", getRes("sysconfig_res", "usrSchool"), "", True, "width:323px", "colspan=3")
		Editor.WEAddControl("homepage", "homepage", "INPUT", "TEXT", "NVARCHAR", getRes("sysconfig_res", "struser_homepage"), "", False, "width:740px", "colspan=7")
		Editor.WEAddControl("uothercontact", "uothercontact", "INPUT", "TEXT", "NVARCHAR", getRes("sysconfig_res", "usrOther"), "", False, "width:323px", "colspan=3")
		Editor.WEAddControl("uotherphone", "uotherphone", "INPUT", "TEXT", "NVARCHAR", getRes("sysconfig_res", "usrOtherContact"), "", False, "width:323px", "colspan=3")
		' Both price controls are MONEY inputs with 1000000 passed in the size position and "0" as
		' their default values.
		Editor.WEAddControlExt("contractprice", "contractprice", "INPUT", "MONEY", "MONEY", getRes("sysconfig_res", "contractprice"), "1000000", True, "width:100px", "", False, False, "", "", "0", "0", "")
		Editor.WEAddControlExt("worktimeprice", "worktimeprice", "INPUT", "MONEY", "MONEY", getRes("sysconfig_res", "worktimeprice"), "1000000", False, "width:100px", "", False, False, "", "", "0", "0", "")
		Editor.WEAddControl("usermemo", "usermemo", "UCONTROL", "MEDIT", "NVARCHAR", getRes("sysconfig_res", "usrMemo"), "65535", True, "width:700px;height:60px", "colspan=7")
		Editor.WEAddControlExt("home_files", "home_files", "SELECT", "INFO", "NVARCHAR", getRes("menu_res", "MYHOME"), "", True, "width:120px", "", False, True, "", "homepage", "", "home_all.aspx", "")
		Editor.WEAddControlExt("deflang", "deflang", "SELECT", "INFO", "NVARCHAR", getRes("personal_res", "msCFG_PERSON_DEFLANG_Name"), "", True, "width:120px", "", False, True, "", "language", "", "", "")
		Editor.WEAddControlExt("mailsiteurl", "mailsiteurl", "SELECT", "INFO", "NVARCHAR", getRes("sysconfig_res", "msCFG_SYS_DOMAINNAME_name"), "", True, "width:120px", "", False, True, "", "mail_siteurl", "", "localhost", "")
	End Function
End Class
