Imports System.Web
Imports System.Web.UI
Imports seldenix.common

''' <summary>
''' Each public function builds one HTML notice for a single user from a mail template and database
''' rows, and passes its counts back through ByRef arguments. The functions that take sMail may also
''' mail the notice. Throughout, UserValue(0) is the user guid used in queries and template lookups,
''' UserValue(1) fills $UCD$ and UserValue(2) fills $UNAME$.
''' </summary>
Public Class selfcheck
    Inherits Page
    ''' <summary>
    ''' Shared TaskPage instance used by the task functions. After each of its list calls the code
    ''' reads its gCountTR member, so each read must directly follow the call it belongs to.
    ''' </summary>
    Protected objTask As New TaskPage
    ''' <summary>
    ''' Builds the MYTASK body for one project by placing the task list HTML from getProjMyTaskList
    ''' at $MYTASKCONTENTLINK$ in the template. Results go back only through the ByRef iCount and
    ''' sBody; the return value is not assigned.
    ''' </summary>
    Public Function SendMyTaskAndReport(ByVal Pguid, ByVal UserValue, ByRef iCount, ByRef sBody, ByVal sdeflang)
        Dim objRst2, uguid
        uguid = UserValue(0)
        objRst2 = objTask.getProjMyTaskList(Pguid, uguid, 0,sdeflang)
        ' Read right after getProjMyTaskList so that iCount takes the value that call left on
        ' objTask.
        iCount = objTask.gCountTR
        ' The line breaks are appended to the template before the placeholders are replaced, so
        ' they end up at the end of the body.
        sBody = utils.getMailTemplateContent(uguid, "MYTASK",sdeflang) & "<br><br>"
        sBody = Replace(sBody, "$UCD$", UserValue(1))
        sBody = Replace(sBody, "$UNAME$", UserValue(2))
        sBody = Replace(sBody, "$UTIME$", utils.GetNowTime())
        sBody = Replace(sBody, "$PROJNAME$", utils.getProjValue(Pguid, "pname"))
        sBody = Replace(sBody, "$MYTASKCONTENTLINK$", objRst2)
    End Function

    ''' <summary>
    ''' Joins nineteen state-specific task lists (R_, C_ and B_ codes) into one MYWORK body. iCount
    ''' is the sum of gCountTR read after each list, so each sum step must stay directly after its
    ''' own GetTaskListHtml call. Results come back only through iCount and sBody.
    ''' </summary>
    Public Function SendMyWorkAndReport(ByVal Pguid, ByVal UserValue, ByRef iCount, ByRef sBody, ByVal sdeflang)
        Dim uguid, sTasks
        uguid = UserValue(0)
        ' Reset first because the code below adds to this ByRef value. sTasks starts as Nothing,
        ' which concatenates as an empty string.
        iCount = 0
        ' The order of these calls sets the order of the sections in the mail. For example, if
        ' R_NOPASS yields 2 rows and R_NEEDANALY yields 3, iCount is 5 after the second line.
        sTasks = sTasks & objTask.GetTaskListHtml(Pguid, uguid, "R_NOPASS", 0,sdeflang) : iCount = iCount + objTask.gCountTR
        sTasks = sTasks & objTask.GetTaskListHtml(Pguid, uguid, "R_NEEDANALY", 0,sdeflang) : iCount = iCount + objTask.gCountTR
        sTasks = sTasks & objTask.GetTaskListHtml(Pguid, uguid, "R_NEEDAPPROVE", 0,sdeflang) : iCount = iCount + objTask.gCountTR
        sTasks = sTasks & objTask.GetTaskListHtml(Pguid, uguid, "R_NEEDREPLY", 0,sdeflang) : iCount = iCount + objTask.gCountTR
        sTasks = sTasks & objTask.GetTaskListHtml(Pguid, uguid, "R_NEEDDESIGN", 0,sdeflang) : iCount = iCount + objTask.gCountTR
        sTasks = sTasks & objTask.GetTaskListHtml(Pguid, uguid, "R_CONF", 0,sdeflang) : iCount = iCount + objTask.gCountTR
        sTasks = sTasks & objTask.GetTaskListHtml(Pguid, uguid, "R_ANALY", 0,sdeflang) : iCount = iCount + objTask.gCountTR
        sTasks = sTasks & objTask.GetTaskListHtml(Pguid, uguid, "R_ACONF", 0,sdeflang) : iCount = iCount + objTask.gCountTR
        sTasks = sTasks & objTask.GetTaskListHtml(Pguid, uguid, "C_NOPASS", 0,sdeflang) : iCount = iCount + objTask.gCountTR
        sTasks = sTasks & objTask.GetTaskListHtml(Pguid, uguid, "C_CONF", 0,sdeflang) : iCount = iCount + objTask.gCountTR
        sTasks = sTasks & objTask.GetTaskListHtml(Pguid, uguid, "C_TEST", 0,sdeflang) : iCount = iCount + objTask.gCountTR
        sTasks = sTasks & objTask.GetTaskListHtml(Pguid, uguid, "C_TCONF", 0,sdeflang) : iCount = iCount + objTask.gCountTR
        sTasks = sTasks & objTask.GetTaskListHtml(Pguid, uguid, "B_NOPASS", 0,sdeflang) : iCount = iCount + objTask.gCountTR
        sTasks = sTasks & objTask.GetTaskListHtml(Pguid, uguid, "B_CHECK", 0,sdeflang) : iCount = iCount + objTask.gCountTR
        sTasks = sTasks & objTask.GetTaskListHtml(Pguid, uguid, "B_CONF", 0,sdeflang) : iCount = iCount + objTask.gCountTR
        sTasks = sTasks & objTask.GetTaskListHtml(Pguid, uguid, "B_DEBUG", 0,sdeflang) : iCount = iCount + objTask.gCountTR
        sTasks = sTasks & objTask.GetTaskListHtml(Pguid, uguid, "B_DCONF", 0,sdeflang) : iCount = iCount + objTask.gCountTR
        sTasks = sTasks & objTask.GetTaskListHtml(Pguid, uguid, "B_TEST", 0,sdeflang) : iCount = iCount + objTask.gCountTR
        sTasks = sTasks & objTask.GetTaskListHtml(Pguid, uguid, "B_TCONF", 0,sdeflang) : iCount = iCount + objTask.gCountTR
        
        sBody = utils.getMailTemplateContent(uguid, "MYWORK",sdeflang) & "<br><br><br>"
        sBody = Replace(sBody, "$UCD$", UserValue(1))
        sBody = Replace(sBody, "$UNAME$", UserValue(2))
        sBody = Replace(sBody, "$UTIME$", utils.GetNowTime())
        sBody = Replace(sBody, "$PROJNAME$", utils.getProjValue(Pguid, "pname"))
        sBody = Replace(sBody, "$MYTASKCONTENTLINK$", sTasks)
    End Function

    ''' <summary>
    ''' Lists up to ten unread ('N') messages received by the user, newest first, in a table placed
    ''' at $MSGCONTENTLINK$ in the MSGLIST_NOTIFY template. When at least one message exists, it
    ''' returns subject plus body. In that case it also mails the notice to sMail and sets bSent, if
    ''' sendmail is true and today is a normal day on the CAL_DEFAULT calendar. With no messages the
    ''' return value stays unassigned.
    ''' </summary>
    Public Function SendMsgListAndReport(ByVal UserValue, ByVal sMail, ByVal sendmail, ByRef iCount, ByRef bSent, ByVal sdeflang)
        Dim sSubject, sBody, sSQL, j, objRst, sContent, sTemContent, sLink
        sSubject = utils.getMailTemplateSubject("MSGLIST_NOTIFY",sdeflang)
        ' The body template is looked up with the user guid, while the subject is looked up by
        ' template name and language only.
        sBody = utils.getMailTemplateContent(UserValue(0), "MSGLIST_NOTIFY",sdeflang)
	    sSubject = Replace(sSubject, "$UCD$", UserValue(1))
	    sSubject = Replace(sSubject, "$UNAME$", UserValue(2))
	    ' $DATE$ gets the current date and time in Now's default text form.
	    sSubject = Replace(sSubject, "$DATE$", Now)

	    sBody = Replace(sBody, "$UCD$", UserValue(1))
        sBody = Replace(sBody, "$UNAME$", UserValue(2))
        
        sContent = ""
        
        iCount = 0
        bSent = False
        ' j drives row striping: rows with an even j get the blue background and odd rows get
        ' none.
        j = 1
        
        ' Doubling single quotes keeps the guid inside its SQL string literal. The two joins to
        ' sys_user supply sender and receiver code and name under the aliases fromucd/fromuname
        ' and toucd/touname.
        sSQL = "select m.*, ua.ucd as fromucd, ua.uname as fromuname, ub.ucd as toucd, ub.uname as touname from (user_message m inner join sys_user ua on m.sender=ua.gguid) inner join sys_user ub on m.receiver=ub.gguid where m.receiver='" & Replace(UserValue(0) & "", "'", "''") & "' and m.status ='N'order by m.createtime desc"
        ' Any non-zero return from OpenDbRst is treated as failure. An error text is written and
        ' the response is ended, so nothing below runs.
        If Database.OpenDbRst("", sSQL, objRst, False) <> 0 Then
            HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError", sdeflang)) : HttpContext.Current.Response.End()
        End If
        ' Stops after ten rows even when more unread messages exist; the total is recovered after
        ' the loop.
        Do While (Not objRst.Eof) And iCount < 10
            If (j Mod 2) = 0 Then
                sContent = sContent & "	<tr bgcolor=#E3ECF8 align=middle>"
            Else
                sContent = sContent & "	<tr align=middle>" & vbcrlf
            End If
            ' An empty sender marks a system message, shown as red text with no reply link.
            ' Otherwise the sender's name and code link to the reply page for this message guid.
            If objRst("sender").Value.ToString = "" Then
                sContent = sContent & "<td><font color=red>" & utils.getRes("personal_res", "msPERSONAL_SYSMSG", sdeflang) & "</font></td>" & vbcrlf
            Else
                sContent = sContent & "<td><a href=""" & utils.GetRootHttp2(UserValue(0)) & "personal/message_send.aspx?action=reply&guid=" & Server.UrlEncode(objRst("gguid").Value.ToString) & """ title=""" & utils.getRes("personal_res", "msPERSONAL_BTN_REPLY", sdeflang) & """>" & objRst("fromuname").Value.ToString & "(" & objRst("fromucd").Value.ToString & ")</a></td>" & vbcrlf
	        End If         
	        sContent = sContent & "<td>" & utils.FmtTime3(objRst("createtime").Value.ToString) & "</td>" & vbcrlf
	        sContent = sContent & "<td align=""left"">" & vbcrlf
	        
            ' Appending "" turns a null-like value into an empty string, so a missing link simply
            ' skips the icon.
            sLink = objRst("link").Value.ToString & ""
            If sLink <> "" Then
                ' Absolute http/https links are used as given, and a link starting with "/" is
                ' appended straight to the site root. Anything else goes through "/../" from the
                ' root, e.g. "task/view.aspx" becomes root & "/../task/view.aspx".
                If LCase(Left(sLink, 7)) = "http://" Or LCase(Left(sLink, 8)) = "https://" Then
                    sTemContent = sLink
                ElseIf Left(sLink, 1) = "/" Then
                    sTemContent = utils.GetRootHttp2(UserValue(0)) & sLink
                Else
                    sTemContent = utils.GetRootHttp2(UserValue(0)) & "/../" & sLink
                End If
                sContent = sContent & "<a href=""" & sTemContent & """ title=""" & utils.getRes("personal_res", "msPERSONAL_MSG_LINK", sdeflang) & """><img border=0 src='" & utils.GetRootHttp2(UserValue(0)) & "images/open.gif'></a>" & vbcrlf
            End If
	        ' The title is HTML-encoded for display, while the guid is URL-encoded for the query
	        ' string.
	        sContent = sContent & "<a href=""" & utils.GetRootHttp2(UserValue(0)) & "personal/message_detail.aspx?guid=" & Server.UrlEncode(objRst("gguid").Value.ToString) & """ title=""" & utils.getRes("personal_res", "msPERSONAL_CLICK", sdeflang) & """>" & Server.HtmlEncode(objRst("title").Value.ToString) & "</a>" & vbcrlf 
	        sContent = sContent & "</td>" & vbcrlf
	        sContent = sContent & "<td align=""center""><img src='" & utils.GetRootHttp2(UserValue(0))& "images/new.gif' alt='" & utils.getRes("personal_res", "msSTATES_NO", sdeflang) & "'></td>" & vbcrlf
	        sContent = sContent & "	</tr>"
            ' iCount counts rows rendered, not records read; j advances in step with it for
            ' striping.
            j = j + 1 : iCount = iCount + 1 : objRst.movenext
        Loop


        
        ' Reaching ten means the loop may have stopped early, so the header shows the recordset's
        ' full recordcount instead. For example, 25 unread messages give 10 rows and a header of
        ' (25). Below ten, the loop ran out of records and iCount is already the total.
        If iCount > 9 Then iCount = objRst.recordcount

        ' Wraps the rows in a four-column table whose top row shows the count and a link to the
        ' full message list. All headings are resource strings in sdeflang.
        sContent = "<table border=1 borderColorDark=""#ffffff"" bordercolorlight=""Navy""  cellPadding=""0"" cellSpacing=""0""  width='90%' align=center style='FONT-SIZE:9pt'>" & vbcrlf & _
	                    "<tr >" & vbcrlf & _
	                    "	<td colspan=4>" & vbcrlf & _
	                    "		<table border=0 cellSpacing=""0""  cellPadding=""0"" width='100%' align=center style='FONT-SIZE:9pt'>" & vbcrlf & _
	                    "			<tr height=20 bgcolor=#96BAE6>" & vbcrlf & _
	                    "				<td>" & utils.getRes("pub_res", "gsWSpace", sdeflang) & utils.getRes("selfcheck_res", "scNEW_MSG_LIST", sdeflang) & "<font color=red>(" & iCount & ")</font></td>" & vbcrlf & _
	                    "				<td align=right>" & vbcrlf & _
 	                    " 					<a href='" & utils.GetRootHttp2(UserValue(0)) & "personal/message_list.aspx' target=_top title='" & utils.getRes("selfcheck_res", "scMORE", sdeflang) & ">'>>>></a>&nbsp;&nbsp;" & vbcrlf & _
	                    "				</td>" & vbcrlf & _
	                    "			</tr>" & vbcrlf & _
	                    "		</table>" & vbcrlf & _
	                    "	</td>" & vbcrlf & _
	                    "</tr>" & vbcrlf & _
	                    "<tr height=18 bgcolor=#9fd1ff align = middle>" & vbcrlf & _
	                    "	<td width=""15%""><b>" & utils.getRes("personal_res", "msP_MSG_SENDER", sdeflang) & "</b></td>" & vbcrlf & _
	                    "	<td width=""18%""><b>" & utils.getRes("personal_res", "msP_MSG_TIME", sdeflang) & "</b></td>" & vbcrlf & _
	                    "	<td align=""left"" width=""50%""><b>" & utils.getRes("personal_res", "msP_MSG_TITLE", sdeflang) & "</b></td>" & vbcrlf & _
	                    "	<td width=""6%""><b>" & utils.getRes("personal_res", "msP_MSG_STATUS", sdeflang) & "</b></td>" & vbcrlf & _
	                    "</tr>" & vbcrlf & _
                        sContent & vbcrlf & _
                        "</table>" & vbcrlf
                        
        ' Replacement happens only after the table is complete, so the count in its header already
        ' reflects the adjustment above.
        sBody = Replace(sBody, "$MSGCONTENTLINK$", sContent)
        
        ' Mail is considered only when there is something to report. sendmail is the caller's
        ' switch, and IfNeedSendMail2 checks today against the CAL_DEFAULT calendar.
        If iCount > 0 Then
            If sendmail And IfNeedSendMail2() And iCount > 0 Then
                utils.SendEmailThin("", sMail, "", sSubject, sBody)
                bSent = True
            End If
        	SendMsgListAndReport = sSubject & "<BR>" & sBody
        End If
    End Function
    
    ''' <summary>
    ''' Wraps the rows from GetDRAlertContent in a three-column table and places it at
    ''' $DRDATECONTENT$ in the DR_ALERT template. Mail goes out only if iCount &gt; 0, sendmail is
    ''' true and IfNeedSendMail finds today normal for one of the user's calendar types. The
    ''' subject-plus-body return is likewise set only when iCount &gt; 0.
    ''' </summary>
    Public Function SendDRAlertAndReport(ByVal UserValue, ByVal sMail, ByVal sendmail, ByRef iCount, ByRef bSent, ByVal sdeflang)
        Dim sSubject, sBody, sTaskContent
        ' Must run first, because it sets iCount, which the table header and the send test below
        ' both use.
        sTaskContent = GetDRAlertContent(UserValue,iCount,sdeflang)
        bSent = False
        sSubject = utils.getMailTemplateSubject("DR_ALERT",sdeflang)
        sBody = utils.getMailTemplateContent(UserValue(0), "DR_ALERT",sdeflang)
	    sSubject = Replace(sSubject, "$UCD$", UserValue(1))
	    sSubject = Replace(sSubject, "$UNAME$", UserValue(2))
     
	    sBody = Replace(sBody, "$UCD$", UserValue(1))
        sBody = Replace(sBody, "$UNAME$", UserValue(2))
        
	    ' The returned rows are wrapped here, so GetDRAlertContent supplies only <tr> rows and the
	    ' header text includes its count.
	    sTaskContent = "<table border=1 borderColorDark=""#ffffff"" bordercolorlight=""Navy"" cellPadding=""0"" cellSpacing=""0""  width=""80%"" align=center style='FONT-SIZE:9pt'>" & vbcrlf & _
              "	<tr >" & vbcrlf & _
              "		<td colspan=3>" & vbcrlf & _
              "			<table border=0 cellSpacing=""0""  cellPadding=""0"" width=""100%"" align=center style='FONT-SIZE:9pt'>" & vbcrlf & _
              "				<tr height=20 bgcolor=#96BAE6>" & vbcrlf & _
              "					<td>" & utils.getRes("pub_res", "gsWSpace", sdeflang)  & utils.getRes("selfcheck_res", "scDR_ALERT_LIST", sdeflang) & "<font color=red>(" & iCount & ")</font></td>" & vbcrlf & _
              "					<td align=right>" & vbcrlf & _
              "						<a href='" & utils.GetRootHttp2(UserValue(0)) & "pdaily/drpt_showtask.aspx' target=_top title='" & utils.getRes("selfcheck_res", "scMORE", sdeflang) & ">'>>>></a>&nbsp;&nbsp;" & vbcrlf & _
              "					</td>" & vbcrlf & _
              "				</tr>" & vbcrlf & _
              "			</table>" & vbcrlf & _
              "		</td>" & vbcrlf & _
              "	</tr>" & vbcrlf & _
              "	<tr height=18 bgcolor=#9fd1ff align=middle>" & vbcrlf & _
              "		<td nowrap><b>" & utils.getRes("pdaily_res", "msDATE", sdeflang)  & "</b></td>" & vbcrlf & _
              "		<td nowrap><b>" & utils.getRes("pdaily_res", "ptDRPT_CALTYPE", sdeflang)  & "</b></td>" & vbcrlf & _
              "		<td nowrap><b>" & utils.getRes("pdaily_res", "msOPERATE", sdeflang)  & "</b></td>" & vbcrlf & _
              "	</tr>" & vbcrlf & _
                  sTaskContent & vbcrlf & _
              "</table>" & vbcrlf
         
        sBody = Replace(sBody, "$DRDATECONTENT$", sTaskContent)
             
        If iCount > 0 Then
            ' Unlike the message list, this send test uses IfNeedSendMail, which checks the
            ' calendar types of the user's own tasks instead of CAL_DEFAULT.
            If sendmail And IfNeedSendMail(UserValue(0)) Then
                utils.SendEmailThin("", sMail, "", sSubject, sBody)
                bSent = True
            End If
            
            SendDRAlertAndReport = sSubject & "<BR>" & sBody
        End If
    End Function
    
    ''' <summary>
    ''' Returns table rows for each past day, from one month before yesterday through yesterday, on
    ''' which the user either has no daily entry on a normal day or has a rejected ('X') entry.
    ''' iCount is the number of rows, with at most one row per day. The calendar types checked come
    ''' from tasks where the user is tester, in valid projects that track work time.
    ''' </summary>
    Public Function GetDRAlertContent(ByVal UserValue, ByRef iCount, ByVal sdeflang)
        Dim objRst, sSQL, i, caltypedd(), sTaskContent, fromdate, todate, caltype, j, caltypelist, t, k, holdjoindate
        ' k drives striping over emitted rows only, so skipped days don't break the alternation.
        k = 1
        iCount = 0
        sTaskContent = ""
        ' Only tasks in state 'P' with a non-empty tasktp, where this user is testuguid, in
        ' projects with isvalid and ifcheckworktime set to 'Y', contribute calendar types.
        sSQL = "select distinct prm_task.caltype from prm_task,sys_project " & _
               " where prm_task.pguid=sys_project.gguid and sys_project.isvalid='Y' and sys_project.ifcheckworktime='Y' and " & _
               " prm_task.state = 'P' AND prm_task.tasktp<>'' AND prm_task.testuguid='" & _
               Replace(UserValue(0) & "", "'", "''") & "'"

        If Database.OpenDbRst("", sSQL, objRst, False) <> 0 Then
            HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError")) : HttpContext.Current.Response.End()
        End If
        ' The array is sized from recordcount. With no matching tasks it has no elements, both For
        ' loops below do nothing and no rows are produced.
        ReDim caltypedd(objRst.recordcount - 1)
        i = 0
        Do While Not objRst.Eof
                caltypedd(i) = objRst.Fields("caltype").value.ToString
                i = i + 1
                objRst.movenext
        Loop
        objRst = Nothing
        ' Drops the time part of Now through the FmtTime/getDateServerString round trip. Yesterday
        ' then becomes the last day checked, so today is never reported.
        todate = CDate(utils.getDateServerString(utils.FmtTime(Now)))
        todate = DateAdd("d", -1, todate)
		caltypelist = ""
        
		' caltypelist holds the comma-joined display names of all found calendar types, e.g. two
		' types give "A,B". The same text appears in every row.
		For j = 0 to ubound(caltypedd)
            caltype = caltypedd(j)

            If caltypelist = "" Then
                        
                caltypelist = caltypelist & utils.getCollInfo("CALTYPE",caltype,sdeflang)
            Else
                caltypelist = caltypelist & "," & utils.getCollInfo("CALTYPE",caltype,sdeflang)
            End If
        Next
		' The window starts one calendar month before yesterday, roughly 30 days back.
		fromdate = DateAdd("m", -1, todate)
		
		' If the registration CreateDate is later than the window start, the window begins at
		' CreateDate instead. That date goes through the same conversion as todate.
		If DateDiff("d", fromdate, CDate(utils.getRegInfo("CreateDate"))) > 0 Then
		    fromdate = CDate(utils.getRegInfo("CreateDate"))
		    fromdate = CDate(utils.getDateServerString(utils.FmtTime(fromdate)))
		End If
		
		' An empty join date leaves fromdate unchanged, while a later join date moves the start
		' forward. For example, a user who joined 10 days ago is checked for 10 days, from the
		' join day through yesterday.
		holdjoindate = utils.getUserValue(UserValue(0), "ujoindate")
		If (holdjoindate & "") = "" Then
		
        ElseIf DateDiff("d", fromdate, CDate(holdjoindate)) > 0 Then
            fromdate = CDate(holdjoindate)
		    fromdate = CDate(utils.getDateServerString(utils.FmtTime(fromdate)))
			
		End If
			
		' The loop includes todate: it runs while fromdate is on or before yesterday and advances
		' one day per pass.
		Do While DateDiff("d", fromdate, todate) >= 0
		    ' t records that this day already produced a row, so later calendar types are skipped
		    ' and each day yields at most one row.
		    t = false
            For j = 0 to ubound(caltypedd)
                caltype = caltypedd(j)
                If Not t Then
						                                    
                    ' A missing entry counts only on a day this calendar type marks as DSNORMAL.
                    ' The entry check queries the database once per type until a row is produced.
                    If utils.getDateStyleForDay(caltype, fromdate) = "DSNORMAL" And Not IsExistTaskContentByUGuidDate(UserValue(0), fromdate) Then
                        If ((k Mod 2) = 0) Then
                            sTaskContent = sTaskContent & "	<tr  bgcolor=#E3ECF8 align=middle>" & vbcrlf
                        Else
                            sTaskContent = sTaskContent & "	<tr align=middle>" & vbcrlf
                        End If
                        ' The add link carries the date and the user guid, so the daily-report
                        ' page opens for entering that day.
                        sTaskContent = sTaskContent & "		<td>" & utils.getDateServerString(utils.FmtTime(fromdate)) & "(" & utils.getNameOfWeekDay(fromdate,sdeflang) & ")</td>" & vbcrlf & _
					                            "		<td nowrap>" & caltypelist & "</td>" & vbcrlf & _
					                            "		<td nowrap><a href=""" & utils.GetRootHttp2(UserValue(0)) & "pdaily/drpt_showtask.aspx?action=add&txtdatesel=" & fromdate & "&uguid=" & UserValue(0)  & """ target=_top>" & utils.getRes("pdaily_res", "msADD",sdeflang) & "</a></td>" & vbcrlf & _
   				                            "	</tr>" & vbcrlf
                        iCount = iCount + 1
                        k = k + 1
                        t = True
                    ElseIf HasUnpassTaskContentByUGuidDate(UserValue(0), fromdate) Then
                        If (k Mod 2) = 0 Then
                            sTaskContent = sTaskContent & "	<tr  bgcolor=#E3ECF8 style='color:red' align=middle>" & vbcrlf
                        Else
                            sTaskContent = sTaskContent & "	<tr style='color:red' align=middle>" & vbcrlf
                        End If
                        sTaskContent = sTaskContent & "		<td>" & utils.getDateServerString(utils.FmtTime(fromdate)) & "(" & utils.getNameOfWeekDay(fromdate,sdeflang) & ")" & GetCheckMemoByUGuidDate(UserValue(0), fromdate) & "</td>" & vbcrlf & _
					                            "		<td nowrap>" & caltypelist & "</td>" & vbcrlf & _
					                            "		<td nowrap><a href=""" & utils.GetRootHttp2(UserValue(0)) & "pdaily/drpt_showtask.aspx?action=add&txtdatesel=" & fromdate & "&uguid=" & UserValue(0)  & """ target=_top>" & utils.getRes("pdaily_res", "msADD",sdeflang) & "</a></td>" & vbcrlf & _
      				                            "	</tr>" & vbcrlf
                        iCount = iCount + 1
                        k = k + 1
                        t = True
                    End If
                End If

            Next
			' Moves on by one day; the window end stays fixed at yesterday.
			fromdate = DateAdd("d", 1, fromdate)
		Loop
		GetDRAlertContent = sTaskContent
	End Function

    ''' <summary>
    ''' True when daily_taskcontent holds at least one row for this user on exactly inputdate, as
    ''' encoded by SDateTimeEnc. A count of 0 gives False.
    ''' </summary>
    Public Function IsExistTaskContentByUGuidDate(ByVal uguid, ByVal inputdate)
        Dim CalCount, sSQLCount, objRst
        IsExistTaskContentByUGuidDate = False
        sSQLCount = "select count(*) as cnt from daily_taskcontent where	uguid='" & Replace(uguid & "", "'", "''") & "' and inputdate=" & utils.SDateTimeEnc(inputdate) & ""
        CalCount = Database.getSQLCount2("", sSQLCount)
        If CalCount > 0 Then
            IsExistTaskContentByUGuidDate = True
        End If
        objRst = Nothing
    End Function

    ''' <summary>
    ''' Same count as IsExistTaskContentByUGuidDate, but limited to rows with checkstate 'X', which
    ''' the alert list shows in red.
    ''' </summary>
    Public Function HasUnpassTaskContentByUGuidDate(ByVal uguid, ByVal inputdate)
        Dim CalCount, sSQLCount, objRst
        HasUnpassTaskContentByUGuidDate = False
        sSQLCount = "select count(*) as cnt from daily_taskcontent where	uguid='" & Replace(uguid & "", "'", "''") & "' and inputdate=" & utils.SDateTimeEnc(inputdate) & " and checkstate='X'"
        CalCount = Database.getSQLCount2("", sSQLCount)
        If CalCount > 0 Then
            HasUnpassTaskContentByUGuidDate = True
        End If
        objRst = Nothing
    End Function

    ''' <summary>
    ''' Joins every non-empty checkmemo of the user's 'X' rows for that date, each preceded by
    ''' "&lt;br&gt;". For example, memos A and B give "&lt;br&gt;A&lt;br&gt;B", while no rows or
    ''' only empty memos give "". The memo column is aliased cnt, which is the name read below.
    ''' </summary>
    Public Function GetCheckMemoByUGuidDate(ByVal uguid, ByVal inputdate)
        Dim sReturn, sSQL, objRst
        GetCheckMemoByUGuidDate = ""
        sReturn = ""
        sSQL = "select checkmemo as cnt from daily_taskcontent where	uguid='" & Replace(uguid & "", "'", "''") & "' and inputdate=" & utils.SDateTimeEnc(inputdate) & " and checkstate='X'"
        If Database.OpenDbRst("", sSQL, objRst, False) <> 0 Then
            HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError")) : HttpContext.Current.Response.End()
        End If

        Do While Not objRst.Eof
            If objRst.Fields("cnt").value.ToString <> "" Then
                If sReturn = "" Then
                    sReturn = "<br>" & objRst.Fields("cnt").value.ToString
                Else
                    sReturn = sReturn & "<br>" & objRst.Fields("cnt").value.ToString
                End If
            End If
            objRst.movenext
        Loop
        GetCheckMemoByUGuidDate = sReturn
        objRst = Nothing
    End Function

    ''' <summary>
    ''' For the project admin in UserValue(0), lists every daily entry still in checkstate 'N' in
    ''' projects that user administers, dated before 90 days from now, oldest first. The list goes
    ''' as a seven-column table at $DRCONTENTCHECK$ in the DR_ALERT_CHECK template. No row cap
    ''' applies. Mail and return value follow the same iCount &gt; 0 and IfNeedSendMail rules as
    ''' SendDRAlertAndReport.
    ''' </summary>
    Public Function SendDRAlertCheckAndReport(ByVal UserValue, ByVal sMail, ByVal sendmail, ByRef iCount, ByRef bSent, ByVal sdeflang)
        Dim sSubject, sBody, sSQL, j, objRst, sContent
        sSubject = utils.getMailTemplateSubject("DR_ALERT_CHECK",sdeflang)
        sBody = utils.getMailTemplateContent(UserValue(0), "DR_ALERT_CHECK",sdeflang)
	    sSubject = Replace(sSubject, "$UCD$", UserValue(1))
	    sSubject = Replace(sSubject, "$UNAME$", UserValue(2))

	    sBody = Replace(sBody, "$UCD$", UserValue(1))
        sBody = Replace(sBody, "$UNAME$", UserValue(2))
        
        sContent = ""
        
        iCount = 0
        bSent = False
        j = 1
        ' The LEFT JOINs keep an entry even when its task or user row is absent, and those cells
        ' then render empty. The padmin condition in WHERE only matches entries whose project row
        ' is present.
        sSQL = "SELECT daily_taskcontent.inputdate,daily_taskcontent.progress, " & _
    "daily_taskcontent.caltype,prm_task.name,prm_task.pguid,prm_task.gguidp,sys_project.pname,sys_user.uname,sys_user.ucd,sys_user.gguid,daily_taskcontent.tguid " & _
    "FROM (((daily_taskcontent LEFT JOIN sys_project ON daily_taskcontent.pguid = sys_project.gguid) " & _
    "LEFT JOIN prm_task ON daily_taskcontent.tguid = prm_task.gguid)LEFT JOIN sys_user ON daily_taskcontent.uguid = sys_user.gguid) " & _
    "where daily_taskcontent.checkstate = 'N' and sys_project.padmin = '" & _
    Replace(UserValue(0) & "", "'", "''") & "' and daily_taskcontent.inputdate<" & _
    utils.SDateTimeEnc(DateAdd("d", 90, Now) & "") & _
    " order by daily_taskcontent.inputdate"

        If Database.OpenDbRst("", sSQL, objRst, False) <> 0 Then
            HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError", sdeflang)) : HttpContext.Current.Response.End()
        End If
        Do While Not objRst.Eof
            If (j Mod 2) = 0 Then
                sContent = sContent & "	<tr bgcolor=#E3ECF8 align=middle>"
            Else
                sContent = sContent & "	<tr align=middle>" & vbcrlf
            End If
            sContent = sContent & "		<td>" & objRst.Fields("uname").value & "(" & objRst.Fields("ucd").value & ")</td>" & vbcrlf
	        sContent = sContent & "		<td>" & utils.getCollInfo("CALTYPE", objRst.Fields("caltype").value,sdeflang) & "</td>" & vbcrlf
	        sContent = sContent & "		<td>" & utils.getDateServerString(utils.FmtTime(objRst.Fields("inputdate").value)) & "(" & utils.getNameOfWeekDay(objRst.Fields("inputdate").value,sdeflang) & ")</td>" & vbcrlf
	        sContent = sContent & "		<td align=left>" & objRst.Fields("pname").value & "</td>" & vbcrlf
            sContent = sContent & "		<td align=left>" & objRst.Fields("name").value & "</td>" & vbcrlf

	        ' Progress is divided by 10000 before formatting, e.g. 5000 is passed to FmtPercent as
	        ' 0.5. An empty value gives a blank cell.
	        If ("" & objRst.Fields("progress").value <> "") Then
                sContent = sContent & "		<td>" & utils.FmtPercent(CLng(objRst.Fields("progress").value) / 10000) & "</td>" & vbcrlf
	        Else
                sContent = sContent & "		<td>&nbsp;</td>" & vbcrlf
            End If
            ' The check link passes the entry date and the entry owner's guid from sys_user, not
            ' the admin's guid.
            sContent = sContent & "		<td><a href = """ & utils.GetRootHttp2(UserValue(0)) & "pdaily/drpt_showtask.aspx?action=check&txtdatesel=" & objRst.Fields("inputdate").value & "&uguid=" & objRst("gguid").value & """>" & utils.getRes("pdaily_res", "ptDRPT_RPTCHECK",sdeflang) & "</a></td>" & vbcrlf

            sContent = sContent & "	</tr>"
            j = j + 1 : objRst.movenext
        Loop
        ' Read after the loop, so the header shows the total of all listed rows.
        iCount = objRst.recordcount


        sContent = "<table border=1 borderColorDark=""#ffffff"" bordercolorlight=""Navy""  cellPadding=""0"" cellSpacing=""0""  width='90%' align=center style='FONT-SIZE:9pt'>" & vbcrlf & _
	                    "<tr >" & vbcrlf & _
	                    "	<td colspan=7>" & vbcrlf & _
	                    "		<table border=0 cellSpacing=""0""  cellPadding=""0"" width='100%' align=center style='FONT-SIZE:9pt'>" & vbcrlf & _
	                    "			<tr height=20 bgcolor=#96BAE6>" & vbcrlf & _
	                    "				<td>" & utils.getRes("pub_res", "gsWSpace", sdeflang)  & utils.getRes("selfcheck_res", "scDR_CHECK_LIST", sdeflang) & "<font color=red>(" & iCount & ")</font></td>" & vbcrlf & _
	                    "				<td align=right>" & vbcrlf & _
	                    "					<a href='" & utils.GetRootHttp2(UserValue(0)) & "pdaily/drpt_check.aspx' target=_top title='" & utils.getRes("selfcheck_res", "scMORE",sdeflang) & ">'>>>></a>&nbsp;&nbsp;" & vbcrlf & _
	                    "				</td>" & vbcrlf & _
	                    "			</tr>" & vbcrlf & _
	                    "		</table>" & vbcrlf & _
	                    "	</td>" & vbcrlf & _
	                    "</tr>" & vbcrlf & _
	                    "<tr height=18 bgcolor=#9fd1ff align=middle>" & vbcrlf & _
	                    "	<td width=""12%"">" & utils.getRes("pdaily_res", "ptDRPT_USER",sdeflang) & "</td>" & vbcrlf & _
	                    "	<td width=""8%"">" & utils.getRes("pdaily_res", "ptDRPT_CALTYPE",sdeflang) & "</td>	" & vbcrlf & _
	                    "	<td width=""15%"">" & utils.getRes("pdaily_res", "ptDRPT_SUBMITDATE",sdeflang) & "</td>" & vbcrlf & _
	                    "	<td width=""20%"">" & utils.getRes("pdaily_res", "ptDRPT_PRONAME",sdeflang) & "</td>" & vbcrlf & _
	                    "	<td width=""30%"">" & utils.getRes("pdaily_res", "ptDRPT_TASKNAME",sdeflang) & "</td>" & vbcrlf & _
	                    "	<td width=""7%"">" & utils.getRes("pdaily_res", "ptDRPT_PROGESS",sdeflang) & "	</td> " & vbcrlf & _
	                    "	<td width=""8%"">" & utils.getRes("pdaily_res", "ptDRPT_DETAIL",sdeflang) & "</td>" & vbcrlf & _
	                    "</tr>" & vbcrlf & _
                        sContent & vbcrlf & _
                        "</table>" & vbcrlf
        ' Replacement comes after the table is complete, so the count in its header is final.
        sBody = Replace(sBody, "$DRCONTENTCHECK$", sContent)
        If iCount > 0 Then
            If sendmail And IfNeedSendMail(UserValue(0)) Then
                utils.SendEmailThin("", sMail, "", sSubject, sBody)
                bSent = True
            End If
	        SendDRAlertCheckAndReport = sSubject & "<BR>" & sBody
        End If
    End Function
    
    ''' <summary>
    ''' True when at least one valid ('Y') sys_user row matches both ucd and pwd. Both values go
    ''' through SqlEncodeUnicode before entering the SQL.
    ''' </summary>
    Public Function CheckPermForSelfCheck(ByVal ucd, ByVal pwd)
        Dim CalCount, sSQLCount, objRst

        CheckPermForSelfCheck = False
        sSQLCount = "select count(sys_user.gguid) as cnt from sys_user  where sys_user.ucd=" & utils.SqlEncodeUnicode(ucd) & " and sys_user.pwd=" & utils.SqlEncodeUnicode(pwd) & " and sys_user.isvalid= 'Y' "
        CalCount = Database.getSQLCount2("", sSQLCount)
        If CalCount > 0 Then
            CheckPermForSelfCheck = True
        End If
        objRst = Nothing
    End Function

    ''' <summary>
    ''' True when today, with its time removed, is DSNORMAL on any calendar type used by tasks where
    ''' the user is tester, master or checker; it stops at the first match. With no such tasks the
    ''' array is empty and the result stays False.
    ''' </summary>
    Public Function IfNeedSendMail(ByVal uguid)
        Dim i, j, sSQL, sTemp, objRst, datedd(), danow, caltype
        IfNeedSendMail = False
        sSQL = "select distinct caltype from prm_task	where testuguid='" & Replace(uguid & "", "'", "''") & "' or masteruguid='" & Replace(uguid & "", "'", "''") & "' or checkuguid='" & Replace(uguid & "", "'", "''") & "'"
        sTemp = ""
        If Database.OpenDbRst(sTemp, sSQL, objRst, False) <> 0 Then
            HttpContext.Current.Response.Write(utils.getRes("pub_res", "gsDataBaseError")) : HttpContext.Current.Response.End()
        End If
        ReDim datedd(objRst.recordcount - 1)

        i = 0
        Do While Not objRst.Eof
            datedd(i) = objRst.Fields("caltype").value.ToString
            i = i + 1
            objRst.movenext
        Loop
        objRst = Nothing
        danow = CDate(utils.getDateServerString(utils.FmtTime(Now)))
		For j = 0 to ubound(datedd)
		    caltype = datedd(j)
		    If utils.getDateStyleForDay(caltype, danow) = "DSNORMAL" Then
		        IfNeedSendMail = True
			    Exit For
			End If
		Next
    End Function

    ''' <summary>
    ''' Same day test as IfNeedSendMail, but against the fixed CAL_DEFAULT calendar, independent of
    ''' any user.
    ''' </summary>
    Public Function IfNeedSendMail2()
        Dim danow
        IfNeedSendMail2 = False
        danow = CDate(utils.getDateServerString(utils.FmtTime(Now)))
        If utils.getDateStyleForDay("CAL_DEFAULT", danow) = "DSNORMAL" Then
            IfNeedSendMail2 = True
        End If
    End Function
    
    ''' <summary>
    ''' Produces the same MYTASK body and count as SendMyTaskAndReport, using getProjMyTaskList.
    ''' Results come back only through iCount and sBody.
    ''' </summary>
    Public Function SendTaskHistoryAndReport(ByVal Pguid, ByVal UserValue, ByRef iCount, ByRef sBody, ByVal sdeflang)
        Dim objRst2, uguid
        uguid = UserValue(0)
        objRst2 = objTask.getProjMyTaskList(Pguid, uguid, 0,sdeflang)
        iCount = objTask.gCountTR
        sBody = utils.getMailTemplateContent(uguid, "MYTASK",sdeflang) & "<br><br>"
        sBody = Replace(sBody, "$UCD$", UserValue(1))
        sBody = Replace(sBody, "$UNAME$", UserValue(2))
        sBody = Replace(sBody, "$UTIME$", utils.GetNowTime())
        sBody = Replace(sBody, "$PROJNAME$", utils.getProjValue(Pguid, "pname"))
        sBody = Replace(sBody, "$MYTASKCONTENTLINK$", objRst2)
    End Function

End Class
