Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports seldenix.common


Imports seldenix.excelplan




''' <summary>
''' Lists a project's modules as indented table rows, and handles the up, down and delete actions
''' passed through the query string ("type", "pguid", "mguid").
''' </summary>
Public Class pmod_list
	Inherits System.Web.UI.Page
	Protected objList=new GridPage
	''' <summary>
	''' Success text shown after a delete; it is set only when DeleteModule returns an empty string.
	''' </summary>
	Protected msMsg
	''' <summary>
	''' Holds the reason DeleteModule refused a delete, or an empty string when the delete went
	''' ahead.
	''' </summary>
	Protected sMsg
	Protected mPguid
	''' <summary>
	''' Table rows for the module list; filled only when the request carries no up, down or delete
	''' action, so after an action it stays empty.
	''' </summary>
	Protected strHtml

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
	End Sub

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		'Put user code to initialize the page here
		Call WriteAspHeader
		Call LoginCheck
		mPguid=Request.QueryString("pguid")&""
		' Any of the three global rights is enough; otherwise one of the three project-level
		' rights for mPguid is needed, and NoPermEnd is called with "proj_mod_admin" if none is
		' held.
		if not(getPerm("","g_pcheck") Or getPerm("","sys_pbrow") Or getPerm("","sys_padmin")) then
			if not(getPerm(mPguid,"padmin") Or getPerm(mPguid,"tadmin") Or getPerm(mPguid,"proj_mod_admin")) then
				Call NoPermEnd(mPguid,"proj_mod_admin")
			end if
		End If
		' Moving also needs "padmin" or "proj_mod_admin" on the project; for example, "type=up"
		' without either right matches no branch and falls through to building the list.
		if Request.QueryString("type") = "up" and (getPerm(mPguid,"padmin") or getPerm(mPguid,"proj_mod_admin")) then
			Call movevent(Request.QueryString("pguid"),Request.QueryString("mguid"),"up")
		Elseif Request.QueryString("type") = "down" and (getPerm(mPguid,"padmin") or getPerm(mPguid,"proj_mod_admin")) then
			Call movevent(Request.QueryString("pguid"),Request.QueryString("mguid"),"down")
		Elseif Request.QueryString("type") = "delete" then
			' Unlike the move branches, deleting calls NoPermEnd with "padmin" before DeleteModule
			' runs.
			Call NoPermEnd(Request.QueryString("pguid"),"padmin")
			sMsg=DeleteModule(Request.QueryString("pguid"),Request.QueryString("mguid"))
			if sMsg = "" then
				msMsg=getRes("pman_res","msModDel_Success")
			End If
		Else
			strHtml=getPModListTreeHtml(mPguid)
		end if
	End Sub

	''' <summary>
	''' Returns the gguid of the nearest sibling before ("up") or after the module in getPModTree
	''' order, or "" if there is none. Each array item holds its level at index 0 and its gguid at
	''' index 2. Deeper rows are skipped and a shallower row ends the search; for levels [1,2,2,1],
	''' "up" from index 3 skips both level-2 rows and returns index 0, while "down" from index 2
	''' meets level 1 and returns "".
	''' </summary>
	Function findmoddir(pguid,mguid,direction)
		Dim mi,mitem,j,fColInfo,tColInfo
		findmoddir = ""
		fColInfo = getPModTree(pguid)
		For mi=Lbound(fColInfo) To Ubound(fColInfo)
			mitem = fColInfo(mi)
			if IsArray(mitem) then
				if mitem(2) = mguid then
					if direction = "up" then
						'正在向前搜索
						for j=(mi-1) to Lbound(fColInfo) step -1
							tColInfo = fColInfo(j)
							if IsArray(tColInfo) then
								if tColInfo(0) = mitem(0) then
									'同级
									findmoddir = tColInfo(2)
									Exit function
								else
									if tColInfo(0) < mitem(0) then
										'父目录
										findmoddir = ""
										Exit function
									End If
								End If
							end if
						next
					else
						'正在向后搜索
						for j=(mi+1) to Ubound(fColInfo)
							tColInfo = fColInfo(j)
							if isArray(tColInfo) then
								if tColInfo(0) = mitem(0) then
									'同级
									findmoddir = tColInfo(2)
									Exit function
								else
									if tColInfo(0) < mitem(0) then
										'父目录
										findmoddir = ""
										Exit function
									End If
								End If
							end if
						next
					End If

					' Once the module's own row is found, the scan stops even if no sibling was
					' found, so the result stays "".
					Exit function
				end if
			End If

		Next
	End Function

	''' <summary>
	''' Swaps the "sortid" values of the module and the sibling found by findmoddir, so the two
	''' change places in the list. Nothing changes when there is no sibling or either sortid is
	''' empty.
	''' </summary>
	Function movevent(pguid,mguid,direction)
		Dim topmguid,topgguid,oldhgm,newhgm,tMsg,sSQL,mModInfo,i
		topmguid = findmoddir(pguid,mguid,direction)
		if topmguid <> "" then
			oldhgm = getProjModValue(pguid,mguid,"sortid")
			newhgm = getProjModValue(pguid,topmguid,"sortid")
			if oldhgm <> "" and newhgm <> "" then
				sSQL = "update sys_pmodule set sortid=" & newhgm & " where pguid=" & SqlEncode(pguid) & " and gguid=" & SqlEncode(mguid) & ""
				tMsg=""
				ExecuteSQL(tMsg, sSQL)
				sSQL = "update sys_pmodule set sortid=" & oldhgm & " where pguid=" & SqlEncode(pguid) & " and gguid=" & SqlEncode(topmguid) & ""
				tMsg=""
				ExecuteSQL(tMsg, sSQL)
				' Both modules changed, so both are passed to resetProjModInfo.
				Call resetProjModInfo(pguid,mguid)
				Call resetProjModInfo(pguid,topmguid)
				Call WriteLog2("MODMANAGE",getRes("pman_res","LOGTP_PMODMODI"),3,pguid)
			End If
		End If
	End Function

	''' <summary>
	''' Returns "" after deleting, or the first blocking message: child modules, then "chkr" rows,
	''' then "bugr" rows for the module.
	''' </summary>
	Function DeleteModule(pguid,mguid)
		'模块检查
		Dim sSQL,tMsg
		DeleteModule = ""
		sSQL = "select count(*) from sys_pmodule where pguid=" & SqlEncode(pguid) & " and mparent=" & SqlEncode(mguid) & ""
		tMsg=""
		if getSQLCount2(tMsg,sSQL) > 0 then
			DeleteModule = getRes("pman_res","msModDel_Child")
			exit function
		end if
		sSQL = "select count(*) from chkr where pguid=" & SqlEncode(pguid) & " and mguid=" & SqlEncode(mguid) & ""
		tMsg=""
		if getSQLCount2(tMsg,sSQL) > 0 then
			DeleteModule = getRes("pman_res","msModDel_Chkr")
			exit function
		end if
		sSQL = "select count(*) from bugr where pguid=" & SqlEncode(pguid) & " and mguid=" & SqlEncode(mguid) & ""
		tMsg=""
		if getSQLCount2(tMsg,sSQL) > 0 then
			DeleteModule = getRes("pman_res","msModDel_Bugr")
			exit function
		End If
		dim parent,porder
		parent = getProjModValue(pguid,mguid,"mparent")
		' A top-level module has an empty "mparent", so only a nested module lowers its parent's
		' "childnumber" before its own row is deleted.
		if parent <> "" then
			'更新父模块子模块数
			sSQL = "update sys_pmodule set childnumber=childnumber-1 where gguid=" & SqlEncode(parent) & ""
			tMsg=""
			ExecuteSQL(tMsg, sSQL)
		end if
		'删除
		sSQL = "delete from sys_pmodule where pguid=" & SqlEncode(pguid) & " and gguid=" & SqlEncode(mguid) & ""
		tMsg=""
		ExecuteSQL(tMsg, sSQL)
		Call resetProjModInfo(pguid,mguid)
		Call WriteLog2("MODMANAGE",getRes("pman_res","LOGTP_PMODDEL"),3,pguid)
	End Function

	''' <summary>
	''' Builds one table row per array item from getPModTree, using the item's level, gguid (2),
	''' name (4) and state code (5).
	''' </summary>
	Function getPModListTreeHtml(pguid)
		'不提供修改功能
		dim mColInfo,pmod_admin
		pmod_admin = getPerm(pguid,"padmin") or getPerm(pguid,"proj_mod_admin")
		mColInfo = getPModTree(pguid)
		Dim mitem,mcount,chtml,i,udesigner,uprogrammer,utestor,mstate,mLeftWord
		mcount = 0
		For i = LBound(mColInfo) To UBound(mColInfo)
			mitem = mColInfo(i)
			if isArray(mitem) then
				' Rows at odd tree indexes get class "td1"; the index also gives each row a unique
				' id for the highlight handlers.
				if (i mod 2) <> 0 then
					chtml = chtml & "<tr class=""td1"" id=td" & i & " OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','td1')"">" & vbcrlf
				Else
					chtml = chtml & "<tr id=td" & i & " OnMouseOver=""Hightlight_bg('td" & i & "')"" OnMouseOut=""Restore_bg('td" & i & "','')"">" & vbcrlf
				End If
				mLeftWord = ""
				' Level-1 modules get a point image, and deeper levels get the indentation from
				' mPModLeftSpace.
				if mitem(0) = 1 then
					mLeftWord = "<img src=""../images/point.gif"" WIDTH=""13"" HEIGHT=""13"">&nbsp;"
				Else
					mLeftWord = mPModLeftSpace(mitem(0))
				End If

				mstate = getCollInfo("pMODULESTATE",mitem(5),"")

				udesigner = getProjModValue(pguid,mitem(2),"udesigner")
				uprogrammer = getProjModValue(pguid,mitem(2),"uprogrammer")
				utestor = getProjModValue(pguid,mitem(2),"utestor")

				chtml = chtml & vbtab & "<td nowrap align=""left"" title=""" & Server.HtmlEncode(getProjModFullName(pguid,mitem(2)) & "") & """>" & vbcrlf
				chtml = chtml & vbtab & vbtab & mLeftWord & "<a href=""pmod_edit.aspx?pguid=" & Server.UrlEncode(mPguid & "") & "&mguid=" & Server.UrlEncode(mitem(2) & "") & """>" & GetBrief(mitem(4),20) & "</a></td>" & vbcrlf

				chtml = chtml & vbtab & "<td nowrap align=""center"">" & mstate & "</td>" & vbcrlf

				' The move link is shown greyed out when there is no sibling in that direction or
				' the user lacks the admin rights. Each findmoddir call loads the tree again.
				if findmoddir(pguid,mitem(2),"up") = "" or Not pmod_admin then
					chtml = chtml & vbtab & "<td nowrap align=""center""><font color=gray>" & getRes("pman_res","pm_up") & "</font></td>" & vbcrlf
				Else
					' The link opens in the "freload" frame, so the move runs there and this list
					' is not rebuilt in the same response.
					chtml = chtml & vbtab & "<td nowrap align=""center""><a href=""pmod_list.aspx?" & getLastPCdUrl & "&type=up&pguid=" & Server.UrlEncode(pguid & "") & "&mguid=" & Server.UrlEncode(mitem(2) & "") & """ target=""freload"">" & getRes("pman_res","pm_up") & "</a></td>" & vbcrlf
				End If

				if findmoddir(pguid,mitem(2),"down") = "" or Not pmod_admin then
					chtml = chtml & vbtab & "<td nowrap align=""center""><font color=gray>" & getRes("pman_res","pm_down") & "</font></td>" & vbcrlf
				Else
					chtml = chtml & vbtab & "<td nowrap align=""center""><a href=""pmod_list.aspx?" & getLastPCdUrl & "&type=down&pguid=" & Server.UrlEncode(pguid & "") & "&mguid=" & Server.UrlEncode(mitem(2) & "") & """ target=""freload"">" & getRes("pman_res","pm_down") & "</a></td>" & vbcrlf
				End If

				chtml = chtml & vbtab & "</tr>" & vbcrlf
				mcount = mcount + 1
			End If
		Next
		getPModListTreeHtml = chtml
	End Function

	'创建级别标识符
	Function mPModLeftSpace(lcount)
		dim i,tMsg
		' Level 1 gives only the start marker; otherwise there are lcount-1 spacers before it, so
		' level 3 gives two "gsWSpace" strings and then "gsLeftStart".
		if lcount = 1 then
			tMsg = getRes("pub_res","gsLeftStart")
		else
			for i=1 to lcount-1
				tMsg = tMsg & getRes("pub_res","gsWSpace")
			next
			tMsg = tMsg & getRes("pub_res","gsLeftStart")
		end if
		mPModLeftSpace = tMsg
	End Function


End Class
