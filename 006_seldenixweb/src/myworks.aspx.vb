Option Strict Off
Option Explicit On

Imports seldenix.common
Imports seldenix.excel
Imports seldenix.business
''' <summary>
''' Page code that picks a user and project from the query string and, for act "send" or "sendall",
''' emails work lists and builds HTML result rows in sMailSendMessage.
''' </summary>
Public class myworks
Inherits System.Web.UI.Page

	Protected sUguid as string
	Protected sPguid as string
	''' <summary>
	''' Shared by both send branches. SendTaskToEmail returns "EMAILEMPTY", "ERROR" or another
	''' value, which is treated as success.
	''' </summary>
	Protected objTask as TaskPage = New TaskPage()
	Protected sAction as String
	Protected t as object
	Protected wFlag
	''' <summary>
	''' Has no initial value. Page_Load sets it to "" before the first concatenation.
	''' </summary>
	Protected sMailSendMessage
	Protected sMessage
	Protected gUguid as string
	Protected sdeflang as string
	
#region " 由 Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求该方法调用。
        ' 不要使用代码编辑器修改它。       
        InitializeComponent()
    End Sub

#End Region
	
	private sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
       'Put user code to initialize the page here
		utils.WriteAspHeader()
		' Login is checked before gUguid is read from the login info.
		utils.LoginCheck()
		gUguid = utils.getLoginInfo("gguid")
		
		' A missing or empty uguid falls back to the logged-in user.
		sUguid=Request.QueryString("uguid")
		if sUguid ="" then sUguid = gUguid
		' The project comes from pguid, then getLastPCd, then the trimmed curpguid. Unlike
		' mytasks, the result is not passed to setLastPCd.
		sPguid = Request.QueryString("pguid") & ""
		if sPguid = "" then	sPguid = utils.getLastPCd()
		if sPguid = "" then	sPguid = trim(Request.QueryString("curpguid"))
		sMailSendMessage = ""
		wFlag = false
		t = Request.QueryString("t") 
		sAction = Request.querystring("act")
		' Any act value other than "send" or "sendall" sends nothing and leaves wFlag False.
		if sAction = "send" then
			sdeflang=utils.getUserValue(sUguid,"deflang")
			' A blank email address gives the "empty" row without calling SendTaskToEmail.
			if trim(utils.getUserValue(sUguid,"email") & "")="" then
				sMailSendMessage = sMailSendMessage & "<tr><td nowrap>" & utils.SFormat1(utils.getRes("plan_res","ptSendEmailEmpty"),System.Web.HttpUtility.HtmlEncode(utils.getUserValue(sUguid,"uname") & "")) & "</td></tr>"
			else
				' The returned status picks the row text; user names are HTML-encoded before
				' formatting.
				sMessage=objTask.SendTaskToEmail(sPguid,sUguid,sdeflang)
				if sMessage = "EMAILEMPTY" then
					sMailSendMessage = sMailSendMessage & "<tr><td nowrap>" & utils.SFormat1(utils.getRes("plan_res","ptSendEmailEmpty"),System.Web.HttpUtility.HtmlEncode(utils.getUserValue(sUguid,"uname") & "")) & "</td></tr>"
				elseif sMessage="ERROR" then
					sMailSendMessage = sMailSendMessage & "<tr><td nowrap><font color=red>" & utils.SFormat1(utils.getRes("plan_res","ptSendEmailFail"),System.Web.HttpUtility.HtmlEncode(utils.getUserValue(sUguid,"uname") & "")) & "</font></td></tr>"
				else
					sMailSendMessage = sMailSendMessage & "<tr><td nowrap>" & utils.SFormat1(utils.getRes("plan_res","ptSendEmailSuccess"),System.Web.HttpUtility.HtmlEncode(utils.getUserValue(sUguid,"uname") & "")) & "</td></tr>"
				end if
			end if
			wFlag = true
		elseif sAction = "sendall" then
			dim caTmp,i
			' Element 0 of each member entry is the user id for the lookups and the send.
			caTmp = utils.getPMemList(sPguid)
			for each i in caTmp
				' Each member's own deflang is passed to the sender.
				sdeflang=utils.getUserValue(i(0),"deflang")
				if trim(utils.getUserValue(i(0),"email") & "")="" then
					sMailSendMessage = sMailSendMessage & "<tr><td nowrap>" & utils.SFormat1(utils.getRes("plan_res","ptSendEmailEmpty"),System.Web.HttpUtility.HtmlEncode(utils.getUserValue(i(0),"uname") & "")) & "</td></tr>"
				else
					sMessage=objTask.SendTaskToEmail(sPguid,i(0),sdeflang)
					if sMessage = "EMAILEMPTY" then
						sMailSendMessage = sMailSendMessage & "<tr><td nowrap>" & utils.SFormat1(utils.getRes("plan_res","ptSendEmailEmpty"),System.Web.HttpUtility.HtmlEncode(utils.getUserValue(i(0),"uname") & "")) & "</td></tr>"
					elseif sMessage="ERROR" then
						' A failure row is shown in red, and processing continues with the next
						' member.
						sMailSendMessage = sMailSendMessage & "<tr><td nowrap><font color=red>" & utils.SFormat1(utils.getRes("plan_res","ptSendEmailFail"),System.Web.HttpUtility.HtmlEncode(utils.getUserValue(i(0),"uname") & "")) & "</font></td></tr>"
					else
						sMailSendMessage = sMailSendMessage & "<tr><td nowrap>" & utils.SFormat1(utils.getRes("plan_res","ptSendEmailSuccess"),System.Web.HttpUtility.HtmlEncode(utils.getUserValue(i(0),"uname") & "")) & "</td></tr>"
					end if
				end if
			next
			' Set even when the member list is empty, in which case there are no rows.
			wFlag = true
		end if
   end sub
 
end class
