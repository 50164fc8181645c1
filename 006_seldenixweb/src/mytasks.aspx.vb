Option Strict Off
Option Explicit On

Imports seldenix.common
Imports seldenix.common.utils
Imports seldenix.excel
Imports seldenix.business

''' <summary>
''' Page code that works out which project and user a request is about and, when the act query value
''' asks for it, emails task lists and collects one HTML table row per recipient in
''' sMailSendMessage.
''' </summary>
Public Class mytasks
	Inherits System.Web.UI.Page
	Protected bSelected
    Protected t
    Protected sAction
    Protected wFlag
	''' <summary>
	''' Starts empty so that the send branches can keep appending rows to it.
	''' </summary>
	Protected sMailSendMessage = ""
    Protected sMessage
    Protected sUguid
	Protected sPguid As String
	Protected gUguid As String
	Protected sdeflang As String
	''' <summary>
	''' Used by both send branches. SendProjTaskToEmail returns a status string: "EMAILEMPTY" and
	''' "ERROR" are checked, and any other value is reported as success.
	''' </summary>
	Protected objTask As business.TaskPage = New business.TaskPage
	Public sFlag
	Protected objList = New common.GridPage
	Protected tasktp
	Protected checkuguid
	Protected mstaskstates As String = "NP"
	
#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

#End Region

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

		WriteAspHeader()
		' LoginCheck runs before any login info is read, so gUguid is taken only after that check.
		LoginCheck()
		gUguid=getLoginInfo("gguid")

		sFlag = Request.QueryString("flag")
		' ClearNormalSession runs only when projectchanged is exactly "Y", and it runs before the
		' project is resolved below.
		if Request.QueryString("projectchanged") & ""="Y" then Call ClearNormalSession
		' The project comes from the first non-empty of three sources: the pguid query value, then
		' getLastPCd, then the trimmed curpguid value. Appending "" turns a missing query value
		' into an empty string.
		sPguid = System.Web.HttpContext.Current.Request.QueryString("pguid") & ""
		If sPguid = "" then	sPguid = getLastPCd()
		If sPguid = "" then	sPguid = Trim(System.Web.HttpContext.Current.Request.QueryString("curpguid"))
		' The result of setLastPCd decides below whether the chosen project is kept.
		bSelected = setLastPCd(sPguid)
		
		' If a non-empty project gave a False result, the page falls back to getLastPCd and passes
		' that back through setLastPCd. The second result is not checked.
		if (sPguid & "" <> "") and (not bSelected) then
			sPguid = getLastPCd()
			Call setLastPCd(sPguid)
		end if

		' A missing uguid compares equal to "" in VB, so both a missing and an empty value fall
		' back to the logged-in user.
		sUguid = System.Web.HttpContext.Current.Request.QueryString("uguid")
		If sUguid = ""  then sUguid = gUguid

        WriteLog2("TASK", getRes("menu_res", "mytask_left"), 1, "")

		' Set to True only after one of the send branches runs; any other act value leaves it
		' False and the message table empty.
		wFlag = false
		t = System.Web.HttpContext.Current.Request.QueryString("t") 
		sAction = System.Web.HttpContext.Current.Request.QueryString("act")
		
		' "send" mails only sUguid; "sendall" mails every entry returned by getPMemList.
		If sAction = "send" then 
			sdeflang=utils.getUserValue(sUguid,"deflang")
			' A blank email address is reported without calling the sender, and gives the same row
			' as a returned "EMAILEMPTY".
			if trim(utils.getUserValue(sUguid,"email") & "")="" then
				' The user name is HTML-encoded before SFormat1 puts it into the resource text, so
				' markup characters in names appear as text.
				sMailSendMessage = sMailSendMessage & "<tr><td nowrap>" & utils.SFormat1(utils.getRes("plan_res","ptSendEmailEmpty"),System.Web.HttpUtility.HtmlEncode(utils.getUserValue(sUguid,"uname") & "")) & "</td></tr>"
			else
				sMessage=objTask.SendProjTaskToEmail(sPguid, sUguid,sdeflang) 
				If sMessage = "EMAILEMPTY" then
					sMailSendMessage = sMailSendMessage & "<tr><td nowrap>" & utils.SFormat1(utils.getRes("plan_res","ptSendEmailEmpty"),System.Web.HttpUtility.HtmlEncode(utils.getUserValue(sUguid,"uname") & "")) & "</td></tr>"
				elseIf sMessage="ERROR" then
					' Only the failure row is shown in red.
					sMailSendMessage = sMailSendMessage & "<tr><td nowrap><font color=red>" & utils.SFormat1(utils.getRes("plan_res","ptSendEmailFail"),System.Web.HttpUtility.HtmlEncode(utils.getUserValue(sUguid,"uname") & "")) & "</font></td></tr>"
				else
					sMailSendMessage = sMailSendMessage & "<tr><td nowrap>" & utils.SFormat1(utils.getRes("plan_res","ptSendEmailSuccess"),System.Web.HttpUtility.HtmlEncode(utils.getUserValue(sUguid,"uname") & "")) & "</td></tr>"
				end if
			end if
			wFlag = true
		elseif sAction = "sendall" then
			dim caTmp,i
			' Each entry is indexed, and element 0 is used as the user id for the language, email
			' and name lookups.
			caTmp = utils.getPMemList(sPguid)
			for each i in caTmp
			 	' Language is looked up per member, so each mail uses that member's deflang.
			 	sdeflang=utils.getUserValue(i(0),"deflang")
				if trim(utils.getUserValue(i(0),"email") & "")="" then
					sMailSendMessage = sMailSendMessage & "<tr><td nowrap>" & utils.SFormat1(utils.getRes("plan_res","ptSendEmailEmpty"),System.Web.HttpUtility.HtmlEncode(utils.getUserValue(i(0),"uname") & "")) & "</td></tr>"
				else
					' Rows are appended in list order. An empty member list leaves
					' sMailSendMessage empty, but wFlag is still set to True.
					sMessage=objTask.SendProjTaskToEmail(sPguid, i(0),sdeflang) 
					If sMessage = "EMAILEMPTY" then
						sMailSendMessage = sMailSendMessage & "<tr><td nowrap>" & utils.SFormat1(utils.getRes("plan_res","ptSendEmailEmpty"),System.Web.HttpUtility.HtmlEncode(utils.getUserValue(i(0),"uname") & "")) & "</td></tr>"
					elseIf sMessage="ERROR" then
						sMailSendMessage = sMailSendMessage & "<tr><td nowrap><font color=red>" & utils.SFormat1(utils.getRes("plan_res","ptSendEmailFail"),System.Web.HttpUtility.HtmlEncode(utils.getUserValue(i(0),"uname") & "")) & "</font></td></tr>"
					else
						sMailSendMessage = sMailSendMessage & "<tr><td nowrap>" & utils.SFormat1(utils.getRes("plan_res","ptSendEmailSuccess"),System.Web.HttpUtility.HtmlEncode(utils.getUserValue(i(0),"uname") & "")) & "</td></tr>"
					end if
				end if
			next
			wFlag = true
		end if

	End Sub

End Class
