Imports seldenix.common

Public Class calendar_config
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
    ''' td numbers the rendered rows: Page_Load sets it to 0 and GetRowHTML adds 1 per row, so
    ''' GetRowHTML must run after Page_Load. The other fields come from the query string and also
    ''' drive the listing.
    ''' </summary>
    Protected td,ccguid,action,caltype,syear,datetype
    Protected odaily As New business.daily
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面

        '日历配置==========================================


        utils.WriteAspHeader()
        utils.LoginCheck()

        ' Allows the request up to 600 seconds, because save and delete also run resetCalDataList
        ' and AdjustTaskSpan in the same request.
        Server.ScriptTimeout=600
        Dim bNeedAdjust :bNeedAdjust=false
        ' The permission check runs before any query-string value is read or any data is changed.
        call utils.NoPermEnd("","g_admin")
        td=0

        ccguid=Request.QueryString("ccguid")
        action=Request.QueryString("saction")
        caltype=Request.QueryString("lstcalendar")
        syear=Request.QueryString("sltYear")
        datetype=Request.QueryString("sltDateType")

        ' With no sltYear, the current year is used. It feeds both the CLng in resetCalDataList
        ' and the list query in GetRowHTML.
        if syear="" then
            syear=year(now())
        end if

        Dim sqlOperation,rsOperation,sBeginDate,sEndDate
        ' The entry's caldate is read before DeleteCalConfig removes the row. That single date
        ' then serves as both begin and end for AdjustTaskSpan. If the gguid matches no row, both
        ' dates stay unset, but AdjustTaskSpan still runs.
        if action="delete" and ccguid<>"" then
            bNeedAdjust=true   
            sqlOperation="select caldate from daily_calendar where gguid='" & Replace(ccguid & "", "'", "''") & "'"	
            ' A nonzero return writes the database-error resource and ends the response, so no
            ' delete happens.
            if db.OpenDbRst("",sqlOperation,rsOperation,False) <> 0 then
			        System.Web.HttpContext.Current.Response.Write( utils.getRes("pub_res","gsDataBaseError"))
			        System.Web.HttpContext.Current.Response.End()
		        end if	
            if not rsOperation.Eof then
                sBeginDate=rsOperation("caldate").Value.ToString
                sEndDate=sBeginDate
            end if
            
            caltype=Request.QueryString("lstcalendar")
            call odaily.DeleteCalConfig(ccguid)
            call utils.resetCalDataList(caltype,clng(syear))
        elseif action="save" then
            bNeedAdjust=true
            ' The date fields arrive comma-separated, so a value like y,m,d becomes y-m-d before
            ' saving.
            sBeginDate=replace(Request.QueryString("txtdateselFrom"),",","-")
            sEndDate=replace(Request.QueryString("txtdateselTo"),",","-")
            ' Save reads lstcalendar2 and sltDateType2, not the filter fields. This overwrites
            ' caltype, so the listing built afterwards is filtered by the saved entry's type.
            caltype=Request.QueryString("lstcalendar2")
            call odaily.SaveCalConfig(sBeginDate,sEndDate,caltype,Request.QueryString("sltDateType2"),Request.QueryString("memo"))
            call utils.resetCalDataList(caltype,clng(syear))
        end if
        if bNeedAdjust then
           call odaily.AdjustTaskSpan(sBeginDate,sEndDate,caltype)
        end if
    End Sub

    ''' <summary>
    ''' Builds the table rows from GetCalendarConfigList filtered by caltype, syear and datetype,
    ''' and returns "" when the list is Nothing. In each item, 0 is the guid, 1 the calendar-type
    ''' code, 2 the date, 3 the date-style code and 4 the memo.
    ''' </summary>
    Public Function GetRowHTML()
        GetRowHTML=""
        dim row,desc,datestyle
		row = odaily.GetCalendarConfigList(caltype,syear,datetype)
		if not row is nothing then
			dim itemPur
		for Each itemPur In row
			desc = utils.getCollInfo("CALTYPE",itemPur(1),"")
			datestyle = utils.getCollInfo("DATESTYLE",itemPur(3),"")
			' Even rows are plain and odd rows get class td1. Restore_bg receives the same class,
			' so mouse-out restores the row's own style.
			if td mod 2 = 0 then
				GetRowHtml = GetRowHtml & "<TR id=td" & td & " OnMouseOver=""Hightlight_bg('td" & td & "')"" OnMouseOut=""Restore_bg('td" & td & "','')"">" & vbcrlf
			else
				GetRowHtml = GetRowHtml & "<TR class=""td1"" id=td" & td & " OnMouseOver=""Hightlight_bg('td" & td & "')"" OnMouseOut=""Restore_bg('td" & td & "','td1')"">" & vbcrlf
			end if
			GetRowHtml = GetRowHtml & "	<TD align=middle nowrap>" & vbcrlf
			GetRowHtml = GetRowHtml & utils.getDateServerString(utils.FmtTime(itemPur(2))) & vbcrlf
			GetRowHtml = GetRowHtml & "	</TD>" & vbcrlf
			GetRowHtml = GetRowHtml & "	<TD align=middle nowrap>" & vbcrlf
			if desc & "" = "" then
				GetRowHtml = GetRowHtml & "&nbsp;" & vbcrlf
			else
				GetRowHtml = GetRowHtml & desc & vbcrlf
			end if
			GetRowHtml = GetRowHtml & "	</TD>" & vbcrlf
			GetRowHtml = GetRowHtml & "	<TD align=middle nowrap>" & vbcrlf
			if datestyle & "" = "" then
				GetRowHtml = GetRowHtml & "&nbsp;" & vbcrlf
			else
				GetRowHtml = GetRowHtml & datestyle & vbcrlf
			end if
			GetRowHtml = GetRowHtml & "	</TD>" & vbcrlf

			GetRowHtml = GetRowHtml & "	<TD align=middle>" & vbcrlf
			' Only the memo is HTML-encoded; the looked-up descriptions are written as returned.
			if itemPur(4) = "" then
				GetRowHtml = GetRowHtml & "&nbsp;" & vbcrlf
			else
				GetRowHtml = GetRowHtml & utils.HtmlEncode(itemPur(4)) & vbcrlf
			end if
			GetRowHtml = GetRowHtml & "	</TD>" & vbcrlf

			GetRowHtml = GetRowHtml & "	<TD align=middle nowrap>" & vbcrlf
			' The delete link passes the current syear and datetype, URL-encoded, so the reloaded
			' page keeps the same filter. It sets lstcalendar to the row's own type.
			GetRowHtml = GetRowHtml & "	<A href=""calendar_config.aspx?saction=delete&ccguid=" & itemPur(0) & "&lstcalendar=" & itemPur(1) & "&sltYear=" & Server.UrlEncode(syear & "") & "&sltDateType=" & Server.UrlEncode(datetype & "") & """ onclick=""return DeleteCalCfg('');"">" & utils.getRes("pub_res","gs_DELETE") & "</A>" & vbcrlf
			GetRowHtml = GetRowHtml & "	</TD></TR>" & vbcrlf
			td = td + 1
		Next
		End if
    End Function
End class
