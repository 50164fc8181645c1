' Shows the members of one project, picked by the pguid query parameter, as a paged grid.
' Page_Load checks rights, counts the matching sys_pmember rows, opens the joined member and user
' rows and binds them to the shared GridPage object olist. getTdFieldValue formats the two columns
' added as "callb", reading the current row from olist.goWGRecordSet. When olist handles an
' export, the response stops after binding.
Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls.Style
Imports System.Web.UI.WebControls.TableCell
Imports seldenix.common
Public Class pmem_list
	Inherits System.Web.UI.Page


	Protected msPGuid
	Protected msPName
	Protected strSQL
	Protected strWhere
	Protected strOrderBy
	Protected mlngTotalRds
	Protected objRst
	Protected sGuidListString
	Protected olist As New seldenix.common.GridPage

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the ASP.NET Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		utils.WriteAspHeader()
		Call utils.LoginCheck()

		''检查权限代码开始

		msPGuid = "" & Request.QueryString("pguid")

		' Any global right (g_pcheck, sys_pbrow, sys_padmin) skips the project check; otherwise
		' one of padmin, tadmin or proj_mem_admin on this project is needed, else NoPermEnd runs.
		If Not (utils.getPerm("", "g_pcheck") Or utils.getPerm("", "sys_pbrow") Or utils.getPerm("", "sys_padmin")) Then
			If Not (utils.getPerm(msPGuid, "padmin") Or utils.getPerm(msPGuid, "tadmin") Or utils.getPerm(msPGuid, "proj_mem_admin")) Then
				utils.NoPermEnd((msPGuid), "proj_mem_admin")
			End If
		End If

		'检查权限代码结束
		msPName = utils.getProjValue(msPGuid, "pname")

		olist.WGInit()
		olist.WGParamParse()

		olist.WGResetSearchArray(1)
		' This single search entry ties both queries to the requested project through the where
		' clause built next.
		olist.WGAddSearch("pguid", "text", msPGuid, "")

		strSQL = "select count(uguid) from sys_pmember "
		strWhere = olist.WGBuildSearchSQL(strWhere)

		If strWhere <> "" Then
			strSQL = strSQL & " where " & strWhere
		End If
		' The count uses the same where clause as the data query, so the paging total matches the
		' listed rows.
		mlngTotalRds = db.getSQLCount2("", strSQL)

		strSQL = "select sys_pmember.pguid,sys_pmember.uguid, sys_user.uname,sys_pmember.enterdate,"
		strSQL = strSQL & "sys_pmember.memberposition,sys_pmember.exitdate,sys_pmember.isvalid "
		strSQL = strSQL & "from sys_pmember LEFT JOIN sys_user ON sys_pmember.uguid = sys_user.gguid"

		If strWhere <> "" Then
			strSQL = strSQL & " where " & strWhere
		End If
		' Entry date is passed as both order arguments.
		strOrderBy = olist.WGBuildOrderBySQL("sys_pmember.enterdate", "sys_pmember.enterdate")
		If strOrderBy <> "" Then strSQL = strSQL & " order by " & strOrderBy


		' A nonzero return means the recordset could not be opened, so the page writes an error
		' and stops.
		If db.OpenDbRst("", strSQL, objRst, False) <> 0 Then
			Response.Write(utils.getRes("pub_res", "gsDataBaseError"))
			Response.End()
		End If

		' Room for four columns is reserved, each then given 25% of the width.
		olist.WGResetColumnArray(4)

		olist.WGAddColumn("uname", "callb", "sys_user.uname", utils.getRes("sysconfig_res", "cPMem_UName"), "25%", "center", "noWrap")
		olist.WGAddColumn("enterdate", "callb", "sys_pmember.enterdate", utils.getRes("sysconfig_res", "cPMem_EnterDate"), "25%", "center", "noWrap")
		olist.WGAddColumn("memberposition", "info:user_pposition", "sys_pmember.memberposition", utils.getRes("sysconfig_res", "cPMem_Position"), "25%", "center", "noWrap")
		olist.WGAddColumn("isvalid", "info:valid", "sys_pmember.isvalid", utils.getRes("sysconfig_res", "strproj_valid"), "25%", "center", "noWrap")

		Call olist.WGBindRecordSet(objRst, "objRst", "frmSearch", "../", mlngTotalRds, Me)

		objRst = Nothing

		If olist.WGExport(False) Then
			Response.End() '********************************有可能过早关闭页面
		End If

	End Sub

	''' <summary>
	''' Returns the cell text for column aField(0) from the current row; columns other than the two
	''' handled return an empty string.
	''' </summary>
	Function getTdFieldValue(ByVal aField) '生成表格中的单元格
		Dim sTdString, getValue
		Select Case aField(0) '根据列选择单元格格式
			Case "enterdate"
				sTdString = utils.FmtTime100(olist.goWGRecordSet(aField(0)).Value.ToString)

			Case "uname"
				' In export mode the name is raw text. Otherwise it is HTML-encoded and linked,
				' and a name missing from the left join becomes &nbsp; so the link still has
				' visible text.
				If olist.gsWGShowType <> "" Then
					sTdString = olist.goWGRecordSet(aField(0)).Value.ToString
				Else
					getValue = Server.HtmlEncode(olist.goWGRecordSet(aField(0)).Value.ToString)
					If (getValue & "") = "" Then getValue = "&nbsp;"
					sTdString = "<a href=""../sysconfig/uproj_edit.aspx?url=" & utils.SUrlEnc(Request.ServerVariables("URL") & "?" & utils.getQueryStringPara() & "") & "&type=edit&caller=proj&uguid=" & Server.UrlEncode(olist.goWGRecordSet("uguid").Value.ToString()) & "&pguid=" & Server.UrlEncode(CStr(msPGuid)) & """ >" & getValue & "</a>"

					' Each linked member's uguid is added to a comma-separated list, but only
					' outside export mode.
					If sGuidListString <> "" Then sGuidListString = sGuidListString & ","
					sGuidListString = sGuidListString & olist.goWGRecordSet("uguid").Value.ToString() & ""
				End If
			Case Else
				sTdString = ""
		End Select
		getTdFieldValue = sTdString
	End Function


End Class
