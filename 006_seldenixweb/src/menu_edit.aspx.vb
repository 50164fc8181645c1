' 添加、修改、删除菜单信息

Option Explicit On 

#Region "Imports namespaces"


Imports seldenix.common
Imports seldenix.license
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

#End Region

''' <summary>
''' Adds, edits and deletes sys_menu rows together with their per-language name and description text
''' in sys_resource. Page_Load checks login and the g_admin permission, then branches on the action
''' and upd query values. With upd=1, add builds new codes and inserts, and edit rewrites the menu
''' and its resources; delete removes them unless the menu has children. Each success resets menu
''' and menu_res data and redirects to menu_list.aspx. The helpers share page fields such as sAdmin,
''' sRcd, sDcd and sMenucd, so Page_Load fills those first, and the form fields getResource names
''' s_language are the ones GenSQL and GenEditSQL read back.
''' </summary>
Public Class menu_edit
	Inherits System.Web.UI.Page

#Region " Declare Variables "
	
	Protected Sql_Insert_infolist
	Protected Sql_Query
	Protected Sql_Query_infolist	'查询具体子系统信息信息
	Protected InfoCD,InfoVL
	Protected Sact,aFlag,ssMsg,insMsg
	Protected strSql_cfg,ORstCfg,sCanvalid
	Protected sDelchecksql1,sDelchecksql2,sDelchecksql3,sDelchecksql4,sDelchecksql5
	Protected resCD,strSql3,ObjRst3

	Protected MainCateDesc	'事物大类
	Protected sMsg,sHtml,sHtml2,aCValue,isVL,sSort,isVB,bIfPShow,sMenucd,sMParent,lmlevel

	Protected strSql,sNameCD,sDescCD
	Protected nameCD,sqlName,descCD,sqlDesc

	Protected Sql_Query_code2	'查询已存在的菜单项
	Protected ORstCode2	'查询已存在的菜单项
	''' <summary>
	''' Scratch state for the auto-numbering loop in the add branch; tmpNum2 ends as the largest
	''' numeric suffix found plus one.
	''' </summary>
	Protected tmpCode2,tmpValue2,sLast2,bHas2,AutoNum2,tmpNum2,AutoValue2

	'----for sHomeRoot mcd | rcd | dcd
	Protected Const ShortCutMcd As String = "HOME_MENU"
	''' <summary>
	''' Filled from the form only when the admin query value is Y; they hold menu and resource codes
	''' an administrator types directly instead of generated ones.
	''' </summary>
	Protected sAdmin,sMcd,sRcd,sDcd

	Protected Sql_Edit_ChildRen,Sql_Querys,ORstQuery,Sql_Query2,Sql_Query_edit,Sql_Query_edit2

#End Region

#Region " Web Form Designer Generated Code "

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()

	End Sub

#End Region

	''' <summary>
	''' Several branches can run in one request. The add and edit branches leave only by redirect on
	''' success, so on a clash they fall through and the page renders again with insMsg set and the
	''' inputs rebuilt by getResource.
	''' </summary>
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		'在此处放置使用代码以初始化页面
		utils.WriteAspHeader()
		utils.LoginCheck()
		utils.NoPermEnd("","g_admin")

		sMenucd = Request.QueryString("menucd")
		Sact = Request.QueryString("action")
		aFlag = Request.QueryString("upd")
		sAdmin = Request.QueryString("admin")
		'这句写在这的原因是提交表单后无法判断这个项目是添加还是修改.
		sMParent = Request.Form("mparent") & ""

		If sAdmin = "Y" Then
			sMcd = Request.Form("mcd")
			sRcd = Request.Form("rcd")
			sDcd = Request.Form("dcd")
		End If

		MainCateDesc = utils.getRes("cateman_res",resCD)

		'这个排序值是记录排序, 用户注册事物各大类的排序值
		sSort = Request.Form("sort_id")

		'基本信息
		'是否显示在项目中
		If Request.Form("ifprojshow") = "on" Then
			' A checked box is posted as "on" and an unchecked one is not posted at all, so a
			' missing field falls to N.
			bIfPShow = "Y"
		Else
			bIfPShow = "N"
		End If
		If Request.Form("isvisible") = "on" Then
			isVB = "Y"
		Else
			isVB = "N"
		End If

		' Runs only for the submitted add form; a plain action=add request skips to building empty
		' inputs.
		If Sact = "add" And aFlag = "1" Then
			
			'*****************判断等级
			If sMParent = "" Then
				lmlevel = 1
			Else
				
				' The new item sits one level below its parent: a parent stored at treelevel 2
				' gives 3, and a parent with no numeric level falls back to 1, like a top-level
				' item.
				lmlevel = utils.getMenuValue("",sMParent,"treelevel")
				If IsNumeric(lmlevel) = True Then
					lmlevel = lmlevel + 1
				Else
					lmlevel = 1
				End If
			End If
			'*****************

			'insert,以下为生成下一条记录代码.
			Sql_Query_code2 = "select menucd from sys_menu where menucd like 'menucd%' "
			' Takes the largest numeric suffix after "menucd" plus one: rows menucd3, menucd7 and
			' menucdA give 4, 8 and a skip, so the new code is menucd8; with no numeric suffix
			' anywhere it is menucd1.
			Call db.OpenDbRst("",Sql_Query_code2,ORstCode2,True)

			bHas2 = 0
			tmpNum2 = 0
			Do While Not ORstCode2.eof
				tmpCode2 = "menucd"
				tmpValue2 = ORstCode2("menucd").value.ToString
				sLast2 = Right(Cstr(tmpValue2), Len(tmpValue2)-Len(tmpCode2))
				If IsNumeric(sLast2) Then
					bHas2 = 1
					AutoNum2 = cint(sLast2) + 1
					If AutoNum2 > tmpNum2 Then
						tmpNum2 = AutoNum2
					End If
				End If
				ORstCode2.MoveNext

			Loop
			If bHas2 = 1 Then
				AutoValue2= "menucd" & tmpNum2
			Else
				AutoValue2 = "menucd1"
			End If
			
			' GenSQL sets nameCD and descCD by reference, so both must run before the insert text
			' below uses them.
			sqlName = GenSQL("name",nameCD)
			sqlDesc = GenSQL("desc",descCD)

			If sAdmin = "Y" Then
				'只有超级管理员才能修改编码.
				AutoValue2 = sMcd
			End If

			' sortid is concatenated without quotes, so a non-numeric posted value is replaced by
			' 0 to keep the statement well-formed.
			If Not IsNumeric(sSort) Then sSort = "0"

			Sql_Insert_infolist = "insert into sys_menu(menucd,menuparent,treelevel,rescd,descrescd,isvisible,imgsrc,menuhref,targetname,btime,sortid,ifprojshow,issystem,isvalid) "
			' The new row is stored with issystem N and isvalid Y; targetname holds Y only when
			' its checkbox was ticked.
			Sql_Insert_infolist = Sql_Insert_infolist & "values(" & utils.SqlEncode(AutoValue2) & "," & utils.SqlEncode(sMParent) & "," &  utils.SqlEncode(lmlevel) & "," & utils.SqlEncode(nameCD)  & "," & utils.SqlEncode(descCD) & "," & utils.SqlEncode(isVB) & "," & utils.SqlEncodeUnicode(Request.Form("imgsrc"))  & "," & utils.SqlEncodeUnicode(Request.Form("menuhref"))  & "," & utils.SqlEncodeUnicode( utils.IIF(Request.Form("targetname")="on","Y","N") ) & "," & utils.SDateTimeEnc(Now())  & "," & sSort & "," & utils.SqlEncode(bIfPShow)    & ",'N','Y')"
			
			' The resource count catches a name or description code already in menu_res, the menu
			' count a menucd already taken, since an administrator can type either.
			Sql_Query = "select count(rescode) from sys_resource where resgroup='menu_res' and (rescode=" & utils.SqlEncode(nameCD) & " or rescode=" & utils.SqlEncode(descCD) & ") "
			Sql_Query_infolist = "select count(rescd) from sys_menu where menucd=" & utils.SqlEncode(AutoValue2) &" "
			
			'加入判断,如果菜单编码或菜单名称已相同,则不insert资料
			''目前只能判断menu_id是主键,SQLSERVER可以判断表中的每一列.
			
			If db.getSQLCount2("",Sql_Query_infolist) > 0 Or db.getSQLCount2("",Sql_Query) > 0 Then
				
				' On a clash nothing is written and no redirect happens, so the form is shown
				' again with this message.
				insMsg = utils.getRes("pub_res","gsDataBaseError")
				
			Else

				db.ExecuteSQL("",Sql_Insert_infolist)
				
				db.ExecuteSQL("",sqlName)
				db.ExecuteSQL("",sqlDesc)

				' After every successful write this page resets the affected menu code and the
				' menu_res group.
				utils.resetMenuInfo("",AutoValue2)
				utils.BatchResetResource("menu_res")

				Response.Redirect( "menu_list.aspx?admin="& sAdmin & "&showcd=" & Request.QueryString("showcd")&"")
				
				
			End If
			
		End If
		
		If Sact = "edit" And aFlag = "1" Then
			
			If Not IsNumeric(sSort) Then sSort = "0"

			' The where clause uses sMenucd, the code the page was opened with, not the possibly
			' new sMcd.
			Sql_Query = "UPDATE sys_menu set sortid=" & sSort & ","
			If sAdmin = "Y" Then
				Sql_Query = Sql_Query & "menucd="  & utils.SqlEncode(sMcd) & ","
				Sql_Query = Sql_Query & "rescd="  & utils.SqlEncode(sRcd) & ","
				Sql_Query = Sql_Query & "descrescd="  & utils.SqlEncode(sDcd) & ","
			End If
			Sql_Query = Sql_Query & "isvisible='" & isVB & "',"
			Sql_Query = Sql_Query & "ifprojshow='" & bIfPShow & "',"
			'不做更改了，因为我在网页后面加了一个隐藏的菜单parent项目，用于储存菜单的parent!!!!!
			Sql_Query = Sql_Query & "menuparent="  & utils.SqlEncode(Request.Form("mparent")) & ","
			' GetParentLevel returns "0" for an empty or unknown parent, so the item becomes level
			' 1; under a parent at level 2 it becomes 3.
			Sql_Query = Sql_Query & "treelevel="  & utils.SqlEncode(GetParentLevel( Request.Form("mparent") )+1) & ","
			Sql_Query = Sql_Query & "imgsrc="  & utils.SqlEncodeUnicode(Request.Form("imgsrc")) & ","
			Sql_Query = Sql_Query & "menuhref="  & utils.SqlEncodeUnicode(Request.Form("menuhref")) & ","
			Sql_Query = Sql_Query & "targetname="  & utils.SqlEncodeUnicode( utils.IIF(Request.Form("targetname")="on","Y","N") ) & ","
			Sql_Query = Sql_Query & "mtime=" & utils.SDateTimeEnc(Now())& " "
			Sql_Query = Sql_Query & "where menucd="  & utils.SqlEncode(sMenucd) & " "
			
			' Counts other menu_res rows already using the requested codes; the menu's own current
			' codes are excluded so keeping them is not a clash.
			Sql_Query2 = "select count(rescode) from sys_resource where resgroup='menu_res' and "
			Sql_Query2 = Sql_Query2 & "(rescode<>" & utils.SqlEncode(GetResCDByMenuCD(sMenucd,"name")) & " and "
			Sql_Query2 = Sql_Query2 & "rescode<>" & utils.SqlEncode(GetResCDByMenuCD(sMenucd,"desc")) & ") "
			Sql_Query2 = Sql_Query2 & "and (rescode=" & utils.SqlEncode(sRcd) & " or rescode=" & utils.SqlEncode(sDcd) & ") "

			' Finds a different menu already holding the requested code; the comparison with
			' sMenucd lets an unchanged code pass.
			Sql_Query_edit2 = "select count(rescd) from sys_menu where menucd=" & utils.SqlEncode(sMcd) & " and menucd<>" & utils.SqlEncode(sMenucd) & " "

			If db.getSQLCount2("",Sql_Query_edit2) > 0 Or db.getSQLCount2("",Sql_Query2) > 0 Then
				insMsg = utils.getRes("pub_res","gsDataBaseError")
			Else
				
				' Resource rows are updated before the sys_menu row because GenEditSQL finds them
				' through the rescd and descrescd currently stored for sMenucd; after an
				' administrator renames codes that lookup would no longer match.
				db.ExecuteSQL("",GenEditSQL("name"))
				db.ExecuteSQL("",GenEditSQL("desc"))

				If sAdmin = "Y" Then
					'需要做这个，是如果管理员想修改菜单的编码，那么他的所有子菜单的parent就要更改了！
					'因为计数是要比较大小的,所以超级管理员不去做计数修改,才能保证大小的有效性
					Sql_Edit_ChildRen = "UPDATE sys_menu set menuparent=" & utils.SqlEncode(sMcd) & " where menuparent=" & utils.SqlEncode(sMenucd) & ""
					' Children are moved to the new code before the menu row itself is renamed by
					' the later update; with an unchanged code they are set to the same value.
					db.ExecuteSQL("",Sql_Edit_ChildRen)
					
					'再做所有子菜单的修改！！！
					Sql_Querys = "select menucd from sys_menu where menuparent=" & utils.SqlEncode(sMcd) & ""
		
					' Each child is reset under its own code, now parented to sMcd.
					Call db.OpenDbRst("",Sql_Querys,ORstQuery,True)

					Do While Not ORstQuery.eof
						utils.resetMenuInfo("",ORstQuery("menucd").Value.ToString())
						ORstQuery.movenext
					Loop
				End If
					
				db.ExecuteSQL("",Sql_Query)
				If sAdmin = "Y" Then
					' The reset uses whichever code the row carries after the update.
					utils.resetMenuInfo("",sMcd)
				Else
					utils.resetMenuInfo("",sMenucd)
				End If
				utils.BatchResetResource("menu_res")
				Response.Redirect( "menu_list.aspx?admin="& sAdmin & "&showcd=" & Request.QueryString("showcd")&"")
			End If
			
		End If

		If Sact = "delete" Then
			Dim sSQLCD1, sSQLCD1a, sSQLCD2
			Sql_Querys = "select count(*) from sys_menu where menuparent=" & utils.SqlEncode(sMenucd) & " "
			' A menu with children is refused: ssMsg is set, the guard below skips every delete,
			' and the page shows the message.
			If db.getSQLCount2("", Sql_Querys)>0 Then
				ssMsg = utils.getRes("pman_res","msModDel_Child")  '如果该菜单有子菜单，则不能删除！
			End If
			'删除sys_menu中的点.
			sSQLCD1 = "DELETE from sys_resource where resgroup='menu_res' and rescode=" & utils.SqlEncode(GetResCDByMenuCD(sMenucd,"name")) & " "
			sSQLCD1a = "DELETE from sys_resource where resgroup='menu_res' and rescode=" & utils.SqlEncode(GetResCDByMenuCD(sMenucd,"desc")) & " "
			sSQLCD2 = "DELETE from sys_menu where menucd=" & utils.SqlEncode(sMenucd) & " "

			If ssMsg & "" =  "" Then
				' The menu row can go first because both resource codes were already read into
				' sSQLCD1 and sSQLCD1a above.
				db.ExecuteSQL("",sSQLCD2)
				db.ExecuteSQL("",sSQLCD1)
				db.ExecuteSQL("",sSQLCD1a)
				utils.resetMenuInfo("",sMenucd)
				utils.BatchResetResource("menu_res")
				Response.Redirect( "menu_list.aspx?admin="& sAdmin & "&showcd=" & Request.QueryString("showcd")&"")
			End If
		End If

		' The edit form shows the stored sort order.
		If Sact = "edit" And sSort & "" = "" Then
			' Runs only when no sort_id was posted, as on first opening the edit form; a reposted
			' form keeps the typed value. The menu code is passed as a command parameter rather
			' than spliced into the text.
			Dim oCmd = CreateObject("ADODB.Command")
			oCmd.CommandText = "select sortid from sys_menu where menucd=?"
			oCmd.Parameters.Append(oCmd.CreateParameter(, 200, 1, 50, sMenucd & ""))
			oCmd.ActiveConnection = db.ConnectDb("")
			Dim oRs = oCmd.Execute()
			' With no matching row sSort stays empty.
			If Not oRs.EOF Then sSort = oRs("sortid").Value
		End If

		'basic信息部分.
		sHtml = getResource("name",150,"Y")
		' Both blocks are built on every request, including after a failed save; only the name
		' block can show the required marker.
		sHtml2 = getResource("desc",300,"")
	End Sub


	''' <summary>
	''' Builds one table row per language whose element 2 is Y, labelled with that language's name,
	''' with an input len pixels wide. In add mode inputs start empty; in edit mode they are
	''' prefilled from the menu's current resource row, and a missing row sets sMsg and leaves the
	''' cell empty. Other actions give label rows with no inputs.
	''' </summary>
	Function getResource(s, len, bMustInput)
			Dim tStr,tORst,tSql
			tStr = vbcrlf
			For Each aCValue In utils.getCollList("LANGUAGE","")
			If aCValue(2)="Y" Then
				tStr = tStr & "<tr>" & vbcrlf
			
				' The red star appears only for a required block when the list shown is HOME_MENU.
				If Request.QueryString("showcd")=ShortCutMcd And bMustInput="Y" Then
					tStr = tStr & "<td align=""right"">" & utils.getCollInfo("LANGUAGE", aCValue(0),"") & utils.getRes("pub_res","gsColonTip") & "<font color=""#ff0000"">*</font>&nbsp;&nbsp;</td>" & vbcrlf
				Else
					tStr = tStr & "<td align=""right"">" & utils.getCollInfo("LANGUAGE", aCValue(0),"") & utils.getRes("pub_res","gsColonTip") & "&nbsp;&nbsp;&nbsp;&nbsp;</td>" & vbcrlf
				End If

				tStr = tStr & "<td align=""left"">" & vbcrlf

				If Sact = "add" Then
					tStr = tStr & "<input type=""text"" maxlength=""200"" class=""input"" name=""" & s & "_" & aCValue(0) & """ id=""" & s & "_" & aCValue(0) & """ style=""HEIGHT: 22px; WIDTH: " & len & "px"">" & vbcrlf
				ElseIf Sact = "edit" Then
					' The language code doubles as the sys_resource column name, read back under
					' the alias Memo.
					tSql = "select "&aCValue(0)&" as Memo from sys_resource where resgroup='menu_res' and rescode=" & utils.SqlEncode(GetResCDByMenuCD(sMenucd,s)) &""

					Call db.OpenDbRst("",tSql,tORst,True)
					If Not tORst.Eof Then
						tStr = tStr & "<input type=""text"" maxlength=""200"" class=""input"" value=""" & utils.SInputEnc(tORst("Memo").value.ToString) & """ name=""" & s & "_" & aCValue(0) & """ id=""" & s & "_" & aCValue(0) & """ style=""HEIGHT: 22px; WIDTH: " & len & "px"" onfocus=""select();"">" & vbcrlf
					Else
						sMsg = utils.getRes("pub_res","gsMSG_ComNoRecord") 
					End If
				End If

				tStr = tStr & "</td>" & vbcrlf
				tStr = tStr & "</tr>" & vbcrlf
			End If
		Next
		getResource= tStr
	End Function

	''' <summary>
	''' Passes exactly three arguments to utils.SFormat packed into an object array.
	''' </summary>
	Function SFormat3(str, var1, var2, var3)
		Dim tStr
		tStr = str
		SFormat3= utils.SFormat(tStr,New Object() {var1, var2, var3})
	End Function

	''' <summary>
	''' Counts children directly in sys_menu, unlike bHasChildren, which walks utils.getMenuTree.
	''' </summary>
	Function IfHasChild(strmguid)
		Dim tORst,tSql

		tSql = "select count(menucd) from sys_menu where menuparent=" & utils.SqlEncode(strmguid)

		IfHasChild = db.getSQLCount2("",tSql)>0

	End Function

	''' <summary>
	''' Sets AutoValue to s followed by the largest numeric suffix among the returned rescode values
	''' plus one: with menu_name2 and menu_name5 present, prefix menu_name gives menu_name6, and
	''' menu_name1 when no suffix is numeric. The query is not limited to menu_res.
	''' </summary>
	Function GenCD(s, ByRef AutoValue)
		Dim bHas, tmpNum, AutoNum,tORst,strSql,tmpCode,tmpValue,sLast
		strSql = "select rescode from sys_resource where rescode like " & utils.SSQLLikeEnc(s) & " "

		Call db.OpenDbRst("",strSql,tORst,True)

		bHas = 0
		tmpNum = 0
		Do While Not tORst.eof
			tmpCode = s
			tmpValue = tORst("rescode").value.ToString
			sLast = Right(Cstr(tmpValue), Len(tmpValue)-Len(tmpCode))
			If IsNumeric(sLast) Then
				bHas = 1
				AutoNum = cint(sLast) + 1
				If AutoNum > tmpNum Then
					tmpNum = AutoNum
				End If
			End If
			tORst.MoveNext

		Loop
		If bHas = 1 Then
			AutoValue= s & tmpNum
		Else
			AutoValue = s & "1"
		End If

	End Function

	''' <summary>
	''' Sets sCode by reference to a GenCD code, or to the typed sRcd or sDcd for an administrator,
	''' and returns one sys_resource insert. Each enabled language adds its text column plus an md_
	''' column stamped with the current time; a code such as res_en gives res_en and md_en, since
	''' res_ is stripped from the md_ names. At least one language must be enabled, or Left receives
	''' a length of -1.
	''' </summary>
	Function GenSQL(s, ByRef sCode)

		Call GenCD("menu_" & s,sCode)
		If sAdmin = "Y" Then
			If s="name" Then
				sCode = sRcd
			ElseIf s="desc" Then
				sCode = sDcd
			End If
		End If
		Dim aCValue, arrSql,separateSql,tmpValue,strFields,strValues
		arrSql = "insert into sys_resource("

		'新资料insert
		For Each aCValue In utils.getCollList("LANGUAGE","")
			If aCValue(2)="Y" Then
				separateSql = separateSql & aCValue(0) & ","
				strValues = strValues & "" & utils.SqlEncodeUnicode(Request.Form(s & "_" & aCValue(0))) & ","
				strFields = strFields & "md_" & aCValue(0) & ","
				tmpValue = tmpValue & "" & utils.SDateTimeEnc(Now()) & ","
			End If
		Next
		strFields = Replace(Left(strFields,Len(strFields)-1),"res_","")
		tmpValue = Left(tmpValue,Len(tmpValue)-1)
		arrSql = arrSql & "resgroup,rescode,"
		arrSql = arrSql & separateSql & strFields & ") values("
		arrSql = arrSql & "'menu_res'," & utils.SqlEncode(sCode) & ","
		arrSql = arrSql & strValues & tmpValue & ")"
		GenSQL = arrSql

	End Function

	''' <summary>
	''' Reads rescd for "name" and descrescd for any other value; an unknown menu code leaves the
	''' result unassigned.
	''' </summary>
	Function GetResCDByMenuCD(sMenuCD,sFieldName)
		Dim strCDName,strSql,tmpRst

		If sFieldName = "name" Then
			strCDName = "rescd"
		Else
			strCDName = "descrescd"
		End If

		strSql = "select " & strCDName & " from sys_menu where menucd = " & utils.SqlEncode(sMenuCD) & " "
		Call db.OpenDbRst("",strSql,tmpRst,True)
		If Not tmpRst.Eof Then
			GetResCDByMenuCD = tmpRst(strCDName).value.ToString
		End If
		
	End Function

	''' <summary>
	''' Builds one update of the menu's name or description resource row with each enabled
	''' language's text and md_ stamp, renaming rescode to sRcd or sDcd for an administrator. The
	''' row is found by the code stored on sys_menu for sMenucd, so it must run before that row
	''' changes.
	''' </summary>
	Function GenEditSQL(s)
		Dim arrSql,tmpValue,strRescd
		
		arrSql = "UPDATE sys_resource set "
		For Each aCValue In utils.getCollList("LANGUAGE","")
			If aCValue(2)="Y" Then
				arrSql = arrSql & aCValue(0) & "=" & utils.SqlEncodeUnicode(Request.Form(s & "_" & aCValue(0))) & ","
				tmpValue = tmpValue & "md_" & aCValue(0) & "=" & utils.SDateTimeEnc(Now()) & ","
			End If
		Next

		' Strips res_ so a stamp for res_en becomes md_en, matching the columns GenSQL writes.
		tmpValue = Replace(Left(tmpValue,Len(tmpValue)-1),"res_","")
		If sAdmin = "Y" Then
			If s="name" Then
				strRescd = ", rescode=" & utils.SqlEncodeUnicode(sRcd) & ""
			ElseIf s="desc" Then
				strRescd = ", rescode=" & utils.SqlEncodeUnicode(sDcd) & ""
			End If
			arrSql = arrSql & tmpValue & strRescd
		Else
			arrSql = arrSql & tmpValue
		End If
		arrSql = arrSql & " where resgroup='menu_res' and rescode=" & utils.SqlEncode(GetResCDByMenuCD(sMenucd,"" & s & "")) & " "
		GenEditSQL = arrSql
	End Function

	''' <summary>
	''' Returns the menu_res text for element 4 of the first tree entry whose element 3 equals the
	''' code, or an empty string.
	''' </summary>
	Function GetCurName(sMenuCD)
		Dim arrCurName, Treedatass, i
			
		Treedatass = utils.getMenuTree("")

		GetCurName = ""
		If IsArray(Treedatass) Then
			For i = LBound(Treedatass) To Ubound(Treedatass) '第一个循环是一级菜单
				arrCurName = Treedatass(i)
				If IsArray(arrCurName) Then
					If arrCurName(3) = sMenuCD Then
						GetCurName = utils.getRes("menu_res",arrCurName(4))
						Exit For
					End If
				End If
			Next
		End If
	End Function

	''' <summary>
	''' Returns element 0 of the matching tree entry, or "0" for an empty or unmatched code;
	''' Page_Load adds 1 to it.
	''' </summary>
	Function GetParentLevel(sMenuCD)
		Dim arrCurName, Treedatass, i
			
		Treedatass = utils.getMenuTree("")

		GetParentLevel = "0"
		If sMenuCD = "" Then
			GetParentLevel = "0"
		Else '写成else的话,那么如果sMenuCD=""时,语句执行第2句.
			If IsArray(Treedatass) Then
				For i = LBound(Treedatass) To Ubound(Treedatass) '第一个循环是一级菜单
					arrCurName = Treedatass(i)
					If IsArray(arrCurName) Then
						If arrCurName(3) = sMenuCD Then
							GetParentLevel = arrCurName(0)
							Exit For
						End If
					End If
				Next
			End If
		End If
	End Function

	''' <summary>
	''' Like GetParentLevel, but returns an empty string rather than "0" when nothing matches.
	''' </summary>
	Function GetCurLevel(sMenuCD)
		Dim arrCurName, Treedatass, i
			
		Treedatass = utils.getMenuTree("")

		GetCurLevel = ""
		If IsArray(Treedatass) Then
			For i = LBound(Treedatass) To Ubound(Treedatass) '第一个循环是一级菜单
				arrCurName = Treedatass(i)
				If IsArray(arrCurName) Then
					If arrCurName(3) = sMenuCD Then
						GetCurLevel = arrCurName(0)
						Exit For
					End If
				End If
			Next
		End If
	End Function
	
	''' <summary>
	''' True when any tree entry has element 1 equal to the code.
	''' </summary>
	Function bHasChildren(sMenuCD)
		Dim arrCurName, Treedatass, i
			
		Treedatass = utils.getMenuTree("")

		bHasChildren = false
		If IsArray(Treedatass) Then
			For i = LBound(Treedatass) To Ubound(Treedatass) '第一个循环是一级菜单
				arrCurName = Treedatass(i)
				If IsArray(arrCurName) Then
					If arrCurName(1) = sMenuCD Then
						bHasChildren = True
						Exit For
					End If
				End If
			Next
		End If
	End Function

End Class
