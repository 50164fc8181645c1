' Shows the comments attached to one object as a sortable, paged grid. Page_Load checks the login,
' defines the grid's seven columns, counts the object's comments for paging, loads them in the
' requested order and binds the recordset to the GridPage, passing this page as Me.
' getTdFieldValue builds cell content from the grid's current record (goWGRecordSet), so it only
' gives meaningful output while that record is positioned. When gsWGShowType is non-empty, cells
' come out as plain values and the edit and delete cells stay empty.
Imports system.Drawing
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports seldenix.common
Imports System.IO
Imports System.Data.Oledb
Imports System.Web.UI


Public Class comment_detail
	Inherits System.Web.UI.Page

	Protected objUpload as new seldenix.common.upload
	Protected objGuid
	Protected objTp
	Protected strSql
	Protected objRst
	Protected mlngTotalRds
	Protected strOrderBy '本页面用于排序用
	Protected gPguid
	Protected objList as new seldenix.common.GridPage

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 的窗体设计器所必需的。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '将用户代码放在此处以对页面进行初始化
        InitializeComponent()
    End Sub

#End Region

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		utils.WriteAspHeader()
		utils.LoginCheck()

		objList.WGInit()					'初始化有关列表的各个全局,及重设Html元素的收集器
		objList.WGParamParse() 			'分析各个参数,并自动设置列表中显示字段的排序及显示顺序的条件

		' The 7 matches the seven WGAddColumn calls that follow.
		objList.WGResetColumnArray(7)

		objList.WGAddColumn("title","","title",utils.getRes("comment_res","ptCOMM_TITLE"),"10%","left","")
		objList.WGAddColumn("comments","","",utils.getRes("comment_res","ptCOMM_CONTENT"),"38%","left","")
		objList.WGAddColumn("file","callb","",utils.getRes("comment_res","ptCOMM_FILE"),"15%","left","")
		
		objList.WGAddColumn("uguid","msguser","uguid",utils.getRes("comment_res","ptCOMM_ADDMAN"),"8%","center","noWrap")
		objList.WGAddColumn("btime","callb","btime",utils.getRes("comment_res","ptCOMM_ADDDATE"),"8%","center","noWrap")
		objList.WGAddColumn("actionedit","callb","",utils.getRes("pub_res","gs_EDIT"),"5%","center","noWrap")
		objList.WGAddColumn("actiondelete","callb","",utils.getRes("pub_res","gs_DELETE"),"5%","center","noWrap")
		' The first non-empty key wins, in the order cguid, bguid, rguid, objguid, tiid, eguid.
		' For example, with bguid=A and objguid=B the page uses A. With none of them present,
		' objGuid compares equal to "" and the query matches objguid=''.
		objGuid = Request.QueryString("cguid")
		if objGuid = "" Then
			objGuid = Request.QueryString("bguid")
		End if
		if objGuid = "" Then
			objGuid = Request.QueryString("rguid")
		End if
		if objGuid = "" Then
			objGuid = Request.QueryString("objguid")
		End if
		if objGuid = "" Then
			objGuid = Request.QueryString("tiid")
		End if
		if objGuid = "" Then
			objGuid = Request.QueryString("eguid")
		End if

		objtp = Request.QueryString("objTp")
		' Doubling single quotes keeps the id a single SQL literal. The count goes to
		' WGBindRecordSet as the total row count for paging.
		strSql = "select count(gguid) from prm_comments where objguid='" & Replace(CStr(objGuid), "'", "''") & "' "
		mlngTotalRds = db.getSQLCount2("",strSql)

		' Falls back to "btime desc" (newest first) when no sort parameter is given.
		strOrderBy = objList.WGBuildOrderBySQL("btime desc","btime desc")

		strSql = "select gguid,title,comments,uguid,btime from prm_comments where objguid='" & Replace(CStr(objGuid), "'", "''") & "' order by " & strOrderBy

		' Any non-zero return is treated as a failure: the page writes the error text and stops.
		If db.OpenDbRst("", strSql, objRst, true) <> 0 Then
			Response.Write (utils.getRes("pub_res","gsDataBaseError"))
			Response.End
		End If

		objList.WGBindRecordSet(objRst,"objRst","form_addconf","../", mlngTotalRds, Me)
		objRst = nothing
		' When WGExport returns true, the response ends here and the page renders no further.
		if objList.WGExport(false) then
			response.end
		end if
	End Sub


	''' <summary>
	''' aField(0) is the column key given to WGAddColumn. Keys not listed below return an empty
	''' string.
	''' </summary>
	Public Function getTdFieldValue(aField)
		Select Case aField(0)
			Case "btime"
				if objList.gsWGShowType <> "" then
					getTdFieldValue = getTdFieldValue & utils.FmtTime100(objList.goWGRecordSet("btime").Value.ToString())
				else
					getTdFieldValue = getTdFieldValue & utils.FmtTime2(objList.goWGRecordSet("btime").Value.ToString())
				End if
			Case "comments"
				if objList.gsWGShowType <> "" then
					getTdFieldValue = objList.goWGRecordSet(aField(0)).Value.ToString()
				else
					' Appending &nbsp; gives the cell content even when the comment is empty.
					getTdFieldValue = utils.getMDataShowHtml("",objList.goWGRecordSet(aField(0)).Value.ToString() & "&nbsp;","","","")
				End if
			Case "file"
				' Attachments are looked up under the "COMMENT" category, keyed by this comment's
				' gguid.
				getTdFieldValue = objUpload.getFileListHtml("COMMENT",objList.goWGRecordSet("gguid").Value.ToString(),false,"../lib/")

			Case "actionedit"
				if objList.gsWGShowType = "" then
				' Only the comment's author or a user with g_admin gets a link; everyone else sees
				' grey text with a no-rights tooltip. The link carries objguid and objtp so
				' comment_add.aspx knows the parent object.
				if objList.goWGRecordSet("uguid").Value.ToString() = utils.getLoginInfo("gguid") or utils.getPerm("","g_admin") then
					getTdFieldValue = getTdFieldValue & "<a href='comment_add.aspx?" & utils.getLastPCdUrl() & "&act=edit&gguid=" & objList.goWGRecordSet("gguid").Value.ToString() &"&objguid="& EncodeQueryValue(objGuid) &"&objtp="& EncodeQueryValue(objTp) &"'>" & utils.getRes("pub_res","gs_EDIT") & "</a>"
				else
					getTdFieldValue = getTdFieldValue & "<font color=#cccccc title='" & utils.getRes("pub_res","ptNoRight") & "'>" & utils.getRes("pub_res","gs_EDIT") & "</font>"
				end if
				end if
			Case "actiondelete"
				if objList.gsWGShowType = "" then
				if objList.goWGRecordSet("uguid").Value.ToString() = utils.getLoginInfo("gguid") or utils.getPerm("","g_admin") then
					' Same permission rule as edit, with a confirm dialog before the delete
					' request is sent.
					getTdFieldValue = getTdFieldValue & "<a href='comment_add.aspx?" & utils.getLastPCdUrl() & "&act=del&gguid=" & objList.goWGRecordSet("gguid").Value.ToString() &"&objguid="& EncodeQueryValue(objGuid) &"&objtp="& EncodeQueryValue(objTp) & "' onclick=""return confirm('" & utils.getRes("pub_res","gsMSG_DELCONF") & "');"">" & utils.getRes("pub_res","gs_DELETE") & "</a>"
				else
					getTdFieldValue = getTdFieldValue & "<font color=#cccccc title='" & utils.getRes("pub_res","ptNoRight") & "'>" & utils.getRes("pub_res","gs_DELETE") & "</font>"
				end if
				end if
			Case Else
				getTdFieldValue = ""
		End Select
	End Function


	Private Shared Function EncodeQueryValue(ByVal value As Object) As String
		' URL-encodes first for the query string, then attribute-encodes because the result sits
		' inside a single-quoted href.
		Return HttpUtility.HtmlAttributeEncode(HttpUtility.UrlEncode(CStr(value)))
	End Function


	''' <summary>
	''' Sets only sUguid, and only for the "uguid" column. The other ByRef arguments are left
	''' unchanged.
	''' </summary>
	Function WGGetMessageContent(ByVal aField, ByRef sUguid, ByRef sTitle,ByRef sContent, ByRef sURL)
		Select Case aField(0)
			Case "uguid"
				sUguid = objList.goWGRecordSet("uguid").Value.ToString()
		End Select
	End Function

End Class
