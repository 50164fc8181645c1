Imports seldenix.common

Public Class cust_stat
    Inherits System.Web.UI.Page

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置初始化页的用户代码
        InitializeComponent()

    End Sub

#End Region
    ''' <summary>
    ''' Background colours for category tabs; the second marks the tab currently selected.
    ''' </summary>
    Protected Tdbgcolor,Tdbgcolor_now
    ''' <summary>
    ''' Filled in Page_Load with six category codes.
    ''' </summary>
    Protected maCate
    Protected msCate
    Protected curCate
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面

        '客户管理[客户类别统计]

        utils.WriteAspHeader()
        utils.LoginCheck()
        call utils.NoPermEnd("","cust_custbrow")

        maCate = Split("cust_industry,cust_type,cust_relation,cust_gettype,cust_comkind,cust_membercount",",")
        Tdbgcolor = "#e3ecf8"
        Tdbgcolor_now = "#2e69ae"
        ' curCate comes from "cate" and defaults to cust_industry when absent or empty.
        ' WriteOneSpan compares against it to pick the highlighted tab.
        curCate = Request.QueryString("cate")
        if curCate & "" = "" then
            curCate="cust_industry"
        end if
    End sub

	''' <summary>
	''' Writes one tab cell, plus a 10-pixel spacer cell, straight to Response for each mr_cates
	''' entry whose element 2 equals sCate. Element 1 is the label. The white 14px style is used
	''' only when sCate is curCate. A new catamanrescomm is created on every call.
	''' </summary>
	Function WriteOneSpan(sCate)
		dim objcatalog As business.catamanrescomm, i
		objcatalog = New business.catamanrescomm
		for each i in objcatalog.mr_cates
			if i(2) = sCate then
				if sCate = curCate then
			    Response.Write("<td align='middle' id='td1'  width='185' height='21' bgcolor='" & Tdbgcolor_now & "'><p align='center'><a " & _
					"href='cust_stat.aspx?cate=" & i(2) & "'>" & _
					"<span style='font-size: 14px;color:white'>" & i(1) & "</span></a></td>" & _
					"<td width='10' height='21'></td>" & vbcrlf)
				else
				Response.Write("<td align='middle' id='td1'  width='185' height='21' bgcolor='" & Tdbgcolor & "'><p align='center'><a " & _
					"href='cust_stat.aspx?cate=" & i(2) & "'>" & _
					"<span style='font-size: 9pt'>" & i(1) & "</span></a></td>" & _
					"<td width='10' height='21'></td>" & vbcrlf)

				end if
			end if
		next
	End Function


	''' <summary>
	''' Returns element 1 of the last mr_cates entry whose element 2 equals sCate, or "" when none
	''' matches.
	''' </summary>
	function getCateDesc(sCate)
		dim objcatalog As business.catamanrescomm, i
		objcatalog = New business.catamanrescomm
		getCateDesc = ""
		for each i in objcatalog.mr_cates
			if i(2) = sCate then
				getCateDesc = i(1)
			end if
		next
	end function

	''' <summary>
	''' Renders a bar-chart table with one row per list entry of SubCateDetail and a final "other"
	''' row. SubCateDetail is the infocode used for getCollList and sys_infolist. dbKeyword is the
	''' cust column name placed directly into the SQL text. Values pass through SqlEncodeUnicode.
	''' </summary>
	Function GetSubCategory(SubCateDetail, tName, dbKeyword)
		Response.Write("<div align='center'><center>" & vbcrlf)
		Response.Write("<table border=1 width=850 cellspacing=0 cellpadding=0 bordercolorlight=#000080 	bordercolordark=#FFFFFF>" & vbcrlf)
		Response.Write("<tr bgcolor= #EFF0E2>" & vbcrlf)

		Response.Write("<td width=170 height=25 bgcolor=#93B8E6><p align=center><strong><span style=font-size: 9pt>" & vbcrlf)
		Response.Write(tName & "</span></strong></td>" & vbCrLf)

		Response.Write("<td width=680 height=25 bgcolor=#93B8E6><p align=center><strong><span style=font-size: 9pt>" & vbcrlf)
		Response.Write(utils.getRes("pcrm_res","pcrm_statistic_detail_1") & "</span></strong></td></tr>" & vbcrlf)

		Dim i,subnums,othernums,sumnums,sqlGetnum
		Dim perc,percother
		' i(0) is the stored value counted in dbKeyword; i(1) is the label shown in the row.
		For Each i In utils.getCollList(SubCateDetail,"")
			sqlGetnum = "select count(gguid) as sub_nums from cust where " & dbKeyword & " =" & Utils.SqlEncodeUnicode(i(0)) & ""
			Dim sqlGetOtherNum 
			' "Other" counts customers whose column value is not in this infocode's list, is
			' empty, or is NULL. The same query runs again on every iteration.
			sqlGetOtherNum = "select count(gguid) as sub_nums_other from cust where " & dbKeyword & "" & _
						" not in(select infovalue from sys_infolist where infocode = " & Utils.SqlEncodeUnicode(SubCateDetail) & ") or " & dbKeyword & "=" & Utils.SqlEncodeUnicode("") & _
						" or " & dbKeyword & " is NULL "
			Dim sqlGetSumnum
			sqlGetSumnum = "select count(gguid) as sum_nums from cust"
			Dim rsnum1,rsnum2,rsnum3
			' The return codes of these three calls are not checked before the fields are read.
			db.OpenDbRst("",sqlGetnum,rsnum1,2)
			db.OpenDbRst("",sqlGetOtherNum,rsnum2,2)
			db.OpenDbRst("",sqlGetSumnum,rsnum3,2)
			subnums = rsnum1("sub_nums").value.toString
			othernums = rsnum2("sub_nums_other").value.toString
			sumnums = rsnum3("sum_nums").value.toString

			' A zero total avoids division by zero by showing 0%. Otherwise the numeric strings
			' are converted for division: 3 of 8 gives 3/8*100 = 37.5, written "37.5%".
			if CDbl(sumnums) = 0 then
				perc = "0%"
				percother = "0%"
			else
				perc = math.Round(subnums / sumnums * 100, 2) & "%"
				percother = math.Round(othernums / sumnums * 100, 2) & "%"
			end if

			Response.Write("<tr><td width=120 height=30 align=center><span style=font-size: 9pt>" & vbcrlf)
			Response.Write(i(1) & "</span></td>" & vbcrlf)
			Response.Write("<td width=650 height=30 valign=middle><div align=left><table border=0 cellspacing=0 width=100% cellpadding=0 height=27 style='margin-left: 5px' >" & vbcrlf)
			' perc becomes the width of the inner red table, so the bar's length shows the entry's
			' share of all customers.
			Response.Write("<tr><td width=591><div align=left><table border=0 cellpadding=0 cellspacing=0 width=" & perc & "><tr><td width=100% bgcolor=#FF0000 height=18></td></tr></table></td>" & vbCrLf)
			Response.Write("<td width=80><p align=right><span style=font-size: 9pt><b>" & subnums & "</b><font color=red>(" & perc & ")</font></span></td></tr></table></td></tr>" & vbCrLF)

		Next

		' The final row uses othernums and percother from the loop's last pass. If the list is
		' empty, both are still unset here.
		Response.Write("<tr><td width=120 height=30 align=center><span style=font-size: 9pt>" & vbcrlf)
		Response.Write(utils.getRes("pcrm_res","pcrm_statistic_detail_3") & "</span></td><td width=650 height=30 valign=middle><div align=left><table border=0 cellspacing=0 width=100% cellpadding=0 height=27 style='margin-left: 5px' >" & vbcrlf)
		Response.Write("<tr><td width=591><table border=0 cellPadding=0 cellSpacing=0 width=" & percother & " align=left><tr><td bgColor=#ff0000 width=100% height=18 ></td>" & vbcrlf)
		Response.Write("</tr></table></td><td width=80 align=right><span style=font-size: 9pt><b>" & vbcrlf)
		Response.Write(othernums & "</b><font color=red>(" & percother & ")</font></span></td>" & vbcrlf)
		Response.Write("</tr></table></td></tr></table>")


	End Function

End class
