Imports seldenix.common

''' <summary>
''' Runs one maintenance or notification job per request and returns an HTML report of what was done
''' and how long it took. The job is chosen by the pcode query value. SelfCheck first requires a
''' fixed User-Agent and an active user code and password, then hands off to one report builder.
''' Most builders walk the user list and ask the business object in selfchecklib for each user's
''' items. They optionally email those items and write one table row per user, with sent and unsent
''' totals. Page_Load must create selfchecklib before any builder that calls it runs.
''' </summary>
Public Class selfcheck 
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Business-layer worker used by the builders. It is created in Page_Load and only read after
    ''' that.
    ''' </summary>
    Private selfchecklib As seldenix.business.selfcheck

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' SelfCheck and every builder except TempClearHTML call through selfchecklib, so they depend
    ''' on this handler having run first.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The Nothing test keeps an instance that is already set, so a later load never replaces
        ' it.
        If IsNothing(selfchecklib) Then
            selfchecklib = New seldenix.business.selfcheck
        End If
    End Sub

    ''' <summary>
    ''' Reads the credentials and job code from the query string and rejects callers that fail the
    ''' check. It then dispatches on pcode and wraps the chosen builder's HTML between a start-time
    ''' line and a footer with the end time and elapsed seconds. The text is returned as a string
    ''' for the caller to output.
    ''' </summary>
    Function SelfCheck()
        ' Allows the request up to 300 seconds, since builders loop over every user and may send
        ' one mail per user.
        server.ScriptTimeout = 300
        Dim ucd, pwd, pcode, result, sendmail
        ' ucd and pwd are checked against sys_user below, and pcode selects the job.
        ucd = Request.QueryString("ucd") : pwd = Request.QueryString("pwd") : pcode = Request.QueryString("pcode")
        ' Defaults to no mail. The task, work and history builders send nothing unless this
        ' becomes True. The message and DR builders pass the flag on to selfchecklib.
        sendmail = false
        ' Any letter case of Y or YES enables mail, so "yes" and "Yes" both count. Any other
        ' value, or a missing key, leaves it False.
        if ucase(Request.QueryString("sendmail")) = "Y" or ucase(Request.QueryString("sendmail"))="YES" then
            sendmail = true
        end if

        dim starttime, remark
        ' starttime is taken once so the header and the elapsed-time footer use the same instant.
        ' For example, a start of 10:00:00 and an end of 10:00:42 gives 42 seconds.
        starttime = Now
        remark = utils.getRes("selfcheck_res","scSTART_DEAL_TIME") & ":" & starttime & "<BR><BR>" & vbcrlf
        ' There are two gates. First, the trimmed User-Agent must equal PRM_Tear exactly; a
        ' missing header becomes an empty string through & "". Second, sys_user needs at least one
        ' row with this ucd, the DordatraEncode form of pwd, and isvalid Y. OrElse short-circuits,
        ' so the database count runs only when the User-Agent matches.
        if Not trim(Request.Headers("User-Agent") & "")="PRM_Tear" orelse db.getSQLCount2("", "select count(*) from sys_user where ucd=" & utils.SqlEncodeUnicode(ucd) & " and pwd=" & utils.SqlEncode(utils.DordatraEncode(pwd)) & " and isvalid='Y'") <= 0 then
            ' On rejection no job runs, but the reply still has the usual start, end and elapsed
            ' lines around the failure text.
            remark = remark & utils.getRes("selfcheck_res","scFAIL")
            result = remark & "<BR><BR>" & utils.getRes("selfcheck_res","scEND_DEAL_TIME") & ":" & Now & "<BR>" & _
                    utils.getRes("selfcheck_res","scTIME_USED") & ":" & DateDiff("s",starttime,Now) & utils.getRes("selfcheck_res","scSECOND") & "<BR>" & vbcrlf
            ' Returns early so a rejected call never reaches the dispatch below.
            SelfCheck = result
            exit function
        end if

        ' pcode is upper-cased, so matching ignores case. A missing or unknown code appends the
        ' error resource and runs nothing.
        select case ucase(pcode)
            case "MYTASK"
                remark = remark & SendMyTaskHTML(sendmail)
            case "MYWORK"
                remark = remark & SendMyWorkHTML(sendmail)
            case "MSGLIST_NOTIFY"
                remark = remark & SendMsgListHTML(sendmail)
            case "DR_ALERT"
                remark = remark & SendDRAlertHTML(sendmail)
            case "DR_ALERT_CHECK"
                remark = remark & SendDRAlertCheckHTML(sendmail)
            case "TEMP_CLEAR"
                ' TEMP_CLEAR is the only job that takes no sendmail flag and calls nothing in
                ' selfchecklib.
                remark = remark & TempClearHTML()
            case "TASK_HISTORY"
                remark = remark & SendTaskHistoryHTML(sendmail)
            case else
                remark = remark & utils.getRes("selfcheck_res","scERROR")
        end select

        ' Uses the same footer as the rejection path: end time and whole seconds since starttime.
        result = remark & "<BR><BR>" & utils.getRes("selfcheck_res","scEND_DEAL_TIME") & ":" & Now & "<BR>" & _
                    utils.getRes("selfcheck_res","scTIME_USED") & ":" & DateDiff("s",starttime,Now) & utils.getRes("selfcheck_res","scSECOND") & "<BR>" & vbcrlf

        SelfCheck = result
    End Function

    ''' <summary>
    ''' Builds the task report and, when allowed, mails each active user their tasks. For each user
    ''' with a project list, it sums the counts and joins the HTML that SendMyTaskAndReport gives
    ''' for each qualifying project. If getUserList returns Nothing, the function returns Nothing
    ''' and SelfCheck appends no text.
    ''' </summary>
    Function SendMyTaskHTML(sendmail)
        '------------------------------
        'send my unfinished jops to user
        '------------------------------
        dim html,userlist,prolist,userrow,projrow,jobtitle,jobnum,totaljobnum,totalselendnum,totalselfailnum
        dim userlang,msgtitle,import,tophtml,topbody
        html = "" : tophtml = ""
        ' import numbers the rows actually written, starting at 1, and only drives the alternate
        ' row shading.
        import = 1
        userlist = utils.getUserList()
        ' The sent and unsent counters cover only users who get a row: active users whose project
        ' list is not Nothing.
        totalselendnum = 0 : totalselfailnum = 0
        if not isnothing(userlist) then
            for each userrow in userlist
                ' Reset per user. totaljobnum sums over that user's projects, while jobnum
                ' receives each project's count.
                jobnum = 0 : totaljobnum = 0
                ' userrow(3) must be exactly "Y", a case-sensitive test unlike the upper-cased
                ' project flags. Other users get no row and are not counted.
                if userrow(3)="Y" then
                    ' The user's deflang selects the language of the subject template and of the
                    ' YES/NO cell text.
                    userlang = utils.getUserValue(userrow(0),"deflang")
                    topbody = "" : jobtitle = ""
                    ' The subject comes from the MYTASK template. $UCD$ and $UNAME$ take
                    ' userrow(1) and userrow(2), and $DATE$ takes today's date. $PNAME$ is blanked
                    ' because one mail covers all projects.
                    msgtitle = utils.getMailTemplateSubject("MYTASK",userlang)
                    msgtitle = replace(msgtitle,"$UCD$",userrow(1))
                    msgtitle = replace(msgtitle,"$UNAME$",userrow(2))
                    msgtitle = replace(msgtitle,"$DATE$",Date.Now.Date)
                    msgtitle = replace(msgtitle,"$PNAME$","")
                    ' The project list is keyed by userrow(0), the same value getUserValue uses. A
                    ' user whose list is Nothing is skipped entirely.
                    prolist = utils.getUProjList(userrow(0))
                    if not isnothing(prolist) then
                        ' Odd rows are plain and even rows shaded: import 1 is plain, 2 shaded, 3
                        ' plain again.
                        if import mod 2 = 0 then
                            html = html & vbtab & "<TR  bgcolor=#e3ecf8 align=middle>" & vbcrlf
                        else
                            html = html & vbtab & "<TR align=middle>" & vbcrlf
                        end if
                        for each projrow in prolist
                            ' Both the project's own isvalid and the user's per-project flag in
                            ' projrow(1) must be Y, compared upper-cased. Any other project adds
                            ' nothing to the count or the text.
                            if (ucase(utils.getProjValue(projrow(0),"isvalid"))="Y") and (ucase(projrow(1))="Y") then
                                ' jobnum and jobtitle are read back after this call as this
                                ' project's task count and HTML section.
                                call selfchecklib.SendMyTaskAndReport(projrow(0),userrow,jobnum,jobtitle,userlang)
                                ' Drops the text of projects with no tasks, so empty sections
                                ' reach neither the mail nor the report.
                                if jobnum = 0 then jobtitle = ""
                                ' tophtml collects every user's project text for the whole run and
                                ' is placed above the summary table. topbody holds only this
                                ' user's text and becomes the mail body.
                                tophtml = tophtml & jobtitle
                                ' Two qualifying projects with 2 and 3 tasks give totaljobnum 5.
                                totaljobnum = totaljobnum + jobnum
                                topbody = topbody & jobtitle
                            end if
                        next
                        html = html & vbtab & vbtab & "<TD>" & userrow(2) &"(" & userrow(1) & ")</TD>"
                        ' After the loop, jobnum and jobtitle are reused to hold the user's totals
                        ' for the send test and the count cell.
                        jobnum = totaljobnum
                        jobtitle = topbody
                        '--send email
                        if (jobnum > 0) and sendmail and selfchecklib.IfNeedSendMail(userrow(0)) then
                            '--form mail body and send it
                            call utils.SendEmailThin("",utils.getUserValue(userrow(0),"email"),"",msgtitle,jobtitle)
                            ' A user counts as sent only when they have at least one task,
                            ' sendmail is on and IfNeedSendMail agrees. And does not
                            ' short-circuit, so IfNeedSendMail is called for every row-producing
                            ' user even when the first two tests fail.
                            totalselendnum = totalselendnum + 1
                            ' A sent row shows the localized YES and the moment of sending.
                            html = html & vbtab &  vbtab & "<TD>" & utils.getRes("selfcheck_res","scYES",userlang) & "</TD> " & vbcrlf & vbtab & vbtab & "<TD>" & now & "</TD>" & vbcrlf
                        else
                            ' Every other case counts as unsent, including zero tasks, mail off,
                            ' or IfNeedSendMail refusing. The time cell is left blank.
                            totalselfailnum = totalselfailnum + 1
                            html = html & vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scNO",userlang) & "</TD> " & vbcrlf & vbtab & vbtab & "<TD>&nbsp;</TD>" & vbcrlf
                        end if
                        ' The count cell shows the user's total across all qualifying projects,
                        ' not a single project.
                        html = html & vbtab & vbtab & "<TD>" & jobnum & "</TD>" & vbcrlf
                        html = html & vbtab & "</TR>" & vbcrlf

                        import = import + 1
                    end if
                end if
            next

            ' Assembles the report: the run's project text, then a heading with the report date, a
            ' summary row spanning four columns with sent and unsent totals, the column header
            ' row, and the user rows. Headings call getRes with no language argument, while each
            ' row's YES/NO text used that user's language.
            html = tophtml & "<h3 align=center>" & utils.getRes("selfcheck_res","scMY_TASK_LIST_REPORT") & "</h3><h5 align=right>" & _
                    utils.getDateServerString(utils.FmtTime(Now)) & "&nbsp;</h5>" & vbcrlf & _
                    "<table border=1 borderColorDark=""#ffffff"" bordercolorlight=""navy""  " & _
                         "cellPadding=""0"" cellSpacing=""0""  width=""100%"" align=center style=""FONT-SIZE: 9pt"">" & vbcrlf & _
                    vbtab & "<tr >" & vbcrlf & _
                    vbtab & vbtab & "<td colspan=4>" & vbcrlf & _
                    vbtab & vbtab & vbtab & "<table border=0 cellSpacing=""0""  cellPadding=""0"" " & _
                                "width=""100%"" align=center style=""FONT-SIZE: 9pt"">" & vbcrlf & _
                    vbtab & vbtab & vbtab & vbtab & "<tr height=20 bgcolor=#96bae6>" & vbcrlf & _
                    vbtab & vbtab & vbtab & vbtab & vbtab & "<td>" & utils.getRes("pub_res","gsWSpace") & utils.getRes("selfcheck_res","scSENT_MEMBER_NUM") & "<font color=red>("& totalselendnum & ")</font>&nbsp;&nbsp;" & utils.getRes("selfcheck_res","scUNSENT_MEMBER_NUM") & "<font color=red>("& totalselfailnum & ")</font></td>" & vbcrlf & _
                    vbtab & vbtab & vbtab & vbtab & "</tr>" & vbcrlf & _
                    vbtab & vbtab & vbtab & "</table>" & vbcrlf & _
                    vbtab & vbtab & "</td>" & vbcrlf & _
                    vbtab & "</tr>  " & vbcrlf & _
                    vbtab & "<TR height=18 bgcolor=#9fd1ff align=middle>" & vbcrlf & _
                    vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scUSER") & "</TD>" & vbcrlf & _
                    vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scIS_SENT") & "</TD>" & vbcrlf & _
                    vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scSEND_TIME") & "</TD>" & vbcrlf & _
                    vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scMY_TASK_NUM") & "</TD>" & vbcrlf & _
                    vbtab & "</TR>" & vbcrlf & _
                    html

            ' Closes the outer table opened in the header block above.
            html = html & vbcrlf &"</table>" & vbcrlf & "<BR>" & vbcrlf
            SendMyTaskHTML = html
        end if
    End Function

    ''' <summary>
    ''' Follows the same flow and rules as SendMyTaskHTML but gathers work items through
    ''' SendMyWorkAndReport. It uses the MYWORK subject template and the work-count headings.
    ''' </summary>
    Function SendMyWorkHTML(sendmail)
        '------------------------------
        'send my unfinished jops to user
        '------------------------------
        dim html,userlist,prolist,userrow,projrow,jobtitle,jobnum,totaljobnum,totalselendnum,totalselfailnum
        dim userlang,msgtitle,import,tophtml,topbody
        html = "" : tophtml = ""
        import = 1
        userlist = utils.getUserList()
        totalselendnum = 0 : totalselfailnum = 0
        if not isnothing(userlist) then
            for each userrow in userlist
                jobnum = 0 : totaljobnum = 0
                if userrow(3)="Y" then
                    userlang = utils.getUserValue(userrow(0),"deflang")
                    topbody = "" : jobtitle = ""
                    ' The MYWORK template takes the same placeholders. Here $PNAME$ is blanked
                    ' before $DATE$ is filled, which gives the same result since the two are
                    ' independent.
                    msgtitle = utils.getMailTemplateSubject("MYWORK",userlang)
                    msgtitle = replace(msgtitle,"$UCD$",userrow(1))
                    msgtitle = replace(msgtitle,"$UNAME$",userrow(2))
                    msgtitle = replace(msgtitle,"$PNAME$","")
                    msgtitle = replace(msgtitle,"$DATE$",Date.Now.Date)
                    prolist = utils.getUProjList(userrow(0))
                    if not isnothing(prolist) then
                        if import mod 2 = 0 then
                            html = html & vbtab & "<TR  bgcolor=#e3ecf8 align=middle>" & vbcrlf
                        else
                            html = html & vbtab & "<TR align=middle>" & vbcrlf
                        end if
                        for each projrow in prolist
                            if (ucase(utils.getProjValue(projrow(0),"isvalid"))="Y") and (ucase(projrow(1))="Y") then
                                ' jobnum and jobtitle are read back as this project's work count
                                ' and HTML text.
                                call selfchecklib.SendMyWorkAndReport(projrow(0),userrow,jobnum,jobtitle,userlang)
                                if jobnum = 0 then jobtitle = ""
                                tophtml = tophtml & jobtitle
                                totaljobnum = totaljobnum + jobnum
                                topbody = topbody & jobtitle
                            end if
                        next
                        html = html & vbtab & vbtab & "<TD>" & userrow(2) &"(" & userrow(1) & ")</TD>"
                        ' Moves the user's summed work count and joined text into jobnum and
                        ' jobtitle for the send test and the count cell.
                        jobnum = totaljobnum
                        jobtitle = topbody
                        '--send email
                        if (jobnum > 0) and sendmail and selfchecklib.IfNeedSendMail(userrow(0)) then
                            '--form mail body and send it
                            call utils.SendEmailThin("",utils.getUserValue(userrow(0),"email"),"",msgtitle,jobtitle)
                            totalselendnum = totalselendnum + 1
                            html = html & vbtab &  vbtab & "<TD>" & utils.getRes("selfcheck_res","scYES",userlang) & "</TD> " & vbcrlf & vbtab & vbtab & "<TD>" & now & "</TD>" & vbcrlf
                        else
                            totalselfailnum = totalselfailnum + 1
                            html = html & vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scNO",userlang) & "</TD> " & vbcrlf & vbtab & vbtab & "<TD>&nbsp;</TD>" & vbcrlf
                        end if
                        html = html & vbtab & vbtab & "<TD>" & jobnum & "</TD>" & vbcrlf
                        html = html & vbtab & "</TR>" & vbcrlf
                        ' Advances only for users who got a row, so shading alternates over
                        ' visible rows.
                        import = import + 1
                    end if
                end if
            next

            ' Uses the same layout as the task report but with the work-report heading and the
            ' work-count column title.
            html = tophtml & "<h3 align=center>" & utils.getRes("selfcheck_res","scMY_WORK_LIST_REPORT") & "</h3><h5 align=right>" & _
                    utils.getDateServerString(utils.FmtTime(Now)) & "&nbsp;</h5>" & vbcrlf & _
                    "<table border=1 borderColorDark=""#ffffff"" bordercolorlight=""navy""  cellPadding=""0"" cellSpacing=""0""  " & _
                        "width=""100%"" align=center style=""FONT-SIZE: 9pt"">" & vbcrlf & _
                    vbtab & "<tr >" & vbcrlf & _
                    vbtab & vbtab & "<td colspan=4>" & vbcrlf & _
                    vbtab & vbtab & vbtab & "<table border=0 cellSpacing=""0""  cellPadding=""0"" width=""100%"" " & _
                                "align=center style=""FONT-SIZE: 9pt"">" & vbcrlf & _
                    vbtab & vbtab & vbtab & vbtab & "<tr height=20 bgcolor=#96bae6>" & vbcrlf & _
                    vbtab & vbtab & vbtab & vbtab & vbtab & "<td>" & utils.getRes("pub_res","gsWSpace") & utils.getRes("selfcheck_res","scSENT_MEMBER_NUM") & "<font color=red>("& totalselendnum & ")</font>&nbsp;&nbsp;" & utils.getRes("selfcheck_res","scUNSENT_MEMBER_NUM") & "<font color=red>("& totalselfailnum & ")</font></td>" & vbcrlf & _
                    vbtab & vbtab & vbtab & vbtab & "</tr>" & vbcrlf & _
                    vbtab & vbtab & vbtab & "</table>" & vbcrlf & _
                    vbtab & vbtab & "</td>" & vbcrlf & _
                    vbtab & "</tr>  " & vbcrlf & _
                    vbtab & "<TR height=18 bgcolor=#9fd1ff align=middle>" & vbcrlf & _
                    vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scUSER") & "</TD>" & vbcrlf & _
                    vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scIS_SENT") & "</TD>" & vbcrlf & _
                    vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scSEND_TIME") & "</TD>" & vbcrlf & _
                    vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scMY_WORK_NUM") & "</TD>" & vbcrlf & _
                    vbtab & "</TR>" & vbcrlf & _
                    html

            html = html & vbcrlf &"</table>" & vbcrlf & "<BR>" & vbcrlf
            SendMyWorkHTML = html
        end if
    End Function

    ''' <summary>
    ''' Builds the new-message report. Unlike the task builders, there is no per-project loop and no
    ''' mail call here. SendMsgListAndReport receives the user row, the user's email, the sendmail
    ''' flag and the language. It returns HTML and leaves the message count and send result to be
    ''' read back.
    ''' </summary>
    Function SendMsgListHTML(sendmail)
        dim html,userlist,userrow,toplevelhtml,jobnum,sendresult,totalselendnum,totalselfailnum
        dim userlang,import
        ' toplevelhtml collects what selfchecklib returns for each user and is placed above the
        ' summary table.
        html = "" : toplevelhtml = ""
        import = 1
        userlist = utils.getUserList()
        totalselendnum = 0 : totalselfailnum = 0
        if not isnothing(userlist) then
            for each userrow in userlist
                ' Only users whose userrow(3) is exactly "Y" get a row. There is no project-list
                ' requirement, so every active user is counted as either sent or unsent.
                if userrow(3)="Y" then
                    userlang = utils.getUserValue(userrow(0),"deflang")
                    if import mod 2 = 0 then
                        html = html & vbtab & "<TR  bgcolor=#e3ecf8 align=middle>" & vbcrlf
                    else
                        html = html & vbtab & "<TR align=middle>" & vbcrlf
                    end if
                    ' Whether mail goes out is decided inside selfchecklib. This method only reads
                    ' back jobnum and sendresult to fill the row.
                    toplevelhtml  = toplevelhtml & selfchecklib.SendMsgListAndReport(userrow,utils.getUserValue(userrow(0),"email"),sendmail,jobnum,sendresult,userlang)
                    html = html & vbtab & vbtab & "<TD>" & userrow(2) &"(" & userrow(1) & ")</TD>"
                    ' A true sendresult counts as sent and shows YES with the current time.
                    ' Anything else counts as unsent with a blank time.
                    if sendresult then
                        totalselendnum = totalselendnum + 1
                        html = html & vbtab &  vbtab & "<TD>" & utils.getRes("selfcheck_res","scYES",userlang) & "</TD> " & vbcrlf & vbtab & vbtab & "<TD>" & now & "</TD>" & vbcrlf
                    else
                        totalselfailnum = totalselfailnum + 1
                        html = html & vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scNO",userlang) & "</TD> " & vbcrlf & vbtab & vbtab & "<TD>&nbsp;</TD>" & vbcrlf
                    end if

                    ' The count cell shows the message count returned for this user.
                    html = html & vbtab & vbtab & "<TD>" & jobnum & "</TD>" & vbcrlf
                    html = html & vbtab & "</TR>" & vbcrlf

                    ' import advances once per active user, since every active user gets a row
                    ' here.
                    import = import + 1
                end if
            next

            ' Same report layout as the task builders, with the new-message heading and count
            ' column.
            html = toplevelhtml & "<h3 align=center>" & utils.getRes("selfcheck_res","scNEW_MSGLIST_REPORT") & "</h3><h5 align=right>" & _
                    utils.getDateServerString(utils.FmtTime(Now)) & "&nbsp;</h5>" & vbcrlf & _
                    "<table border=1 borderColorDark=""#ffffff"" bordercolorlight=""navy""  cellPadding=""0"" cellSpacing=""0""  " & _
                        "width=""100%"" align=center style=""FONT-SIZE: 9pt"">" & vbcrlf & _
                    vbtab & "<tr >" & vbcrlf & _
                    vbtab & vbtab & "<td colspan=4>" & vbcrlf & _
                    vbtab & vbtab & vbtab & "<table border=0 cellSpacing=""0""  cellPadding=""0"" width=""100%"" " & _
                                "align=center style=""FONT-SIZE: 9pt"">" & vbcrlf & _
                    vbtab & vbtab & vbtab & vbtab & "<tr height=20 bgcolor=#96bae6>" & vbcrlf & _
                    vbtab & vbtab & vbtab & vbtab & vbtab & "<td>" & utils.getRes("pub_res","gsWSpace") & utils.getRes("selfcheck_res","scSENT_MEMBER_NUM") & "<font color=red>("& totalselendnum & ")</font>&nbsp;&nbsp;" & utils.getRes("selfcheck_res","scUNSENT_MEMBER_NUM") & "<font color=red>("& totalselfailnum & ")</font></td>" & vbcrlf & _
                    vbtab & vbtab & vbtab & vbtab & "</tr>" & vbcrlf & _
                    vbtab & vbtab & vbtab & "</table>" & vbcrlf & _
                    vbtab & vbtab & "</td>" & vbcrlf & _
                    vbtab & "</tr>  " & vbcrlf & _
                    vbtab & "<TR height=18 bgcolor=#9fd1ff align=middle>" & vbcrlf & _
                    vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scUSER") & "</TD>" & vbcrlf & _
                    vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scIS_SENT") & "</TD>" & vbcrlf & _
                    vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scSEND_TIME") & "</TD>" & vbcrlf & _
                    vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scNEW_MSG_NUM") & "</TD>" & vbcrlf & _
                    vbtab & "</TR>" & vbcrlf & _
                    html

            html = html & vbcrlf &"</table>" & vbcrlf & "<BR>" & vbcrlf
            SendMsgListHTML = html
        end if
    End Function

    ''' <summary>
    ''' Builds the DR alert report with the same per-user flow as SendMsgListHTML.
    ''' SendDRAlertAndReport supplies each user's HTML, count and send result. The count column is
    ''' titled with the day-count resource.
    ''' </summary>
    Function SendDRAlertHTML(sendmail)
        dim html,userlist,userrow,toplevelhtml,jobnum,sendresult,totalselendnum,totalselfailnum
        dim userlang,import
        html = "" : toplevelhtml = ""
        import = 1
        userlist = utils.getUserList()
        totalselendnum = 0 : totalselfailnum = 0
        if not isnothing(userlist) then
            for each userrow in userlist
                if userrow(3)="Y" then
                    userlang = utils.getUserValue(userrow(0),"deflang")
                    if import mod 2 = 0 then
                        html = html & vbtab & "<TR  bgcolor=#e3ecf8 align=middle>" & vbcrlf
                    else
                        html = html & vbtab & "<TR align=middle>" & vbcrlf
                    end if
                    ' selfchecklib decides whether to mail, using the email and sendmail flag
                    ' passed in. jobnum and sendresult are read back for the row.
                    toplevelhtml  = toplevelhtml & selfchecklib.SendDRAlertAndReport(userrow,utils.getUserValue(userrow(0),"email"),sendmail,jobnum,sendresult,userlang)
                    html = html & vbtab & vbtab & "<TD>" & userrow(2) &"(" & userrow(1) & ")</TD>"
                    if sendresult then
                        totalselendnum = totalselendnum + 1
                        html = html & vbtab &  vbtab & "<TD>" & utils.getRes("selfcheck_res","scYES",userlang) & "</TD> " & vbcrlf & vbtab & vbtab & "<TD>" & now & "</TD>" & vbcrlf
                    else
                        totalselfailnum = totalselfailnum + 1
                        html = html & vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scNO",userlang) & "</TD> " & vbcrlf & vbtab & vbtab & "<TD>&nbsp;</TD>" & vbcrlf
                    end if

                    ' The count read back from SendDRAlertAndReport fills the day-count column.
                    html = html & vbtab & vbtab & "<TD>" & jobnum & "</TD>" & vbcrlf
                    html = html & vbtab & "</TR>" & vbcrlf

                    import = import + 1
                end if
            next

            ' Same layout as the other reports, with the DR alert heading and the day-count column
            ' title.
            html = toplevelhtml & "<h3 align=center>" & utils.getRes("selfcheck_res","scDR_ALERT_REPORT") & "</h3><h5 align=right>" & _
                    utils.getDateServerString(utils.FmtTime(Now)) & "&nbsp;</h5>" & vbcrlf & _
                    "<table border=1 borderColorDark=""#ffffff"" bordercolorlight=""navy""  cellPadding=""0"" cellSpacing=""0""  " & _
                        "width=""100%"" align=center style=""FONT-SIZE: 9pt"">" & vbcrlf & _
                    vbtab & "<tr >" & vbcrlf & _
                    vbtab & vbtab & "<td colspan=4>" & vbcrlf & _
                    vbtab & vbtab & vbtab & "<table border=0 cellSpacing=""0""  cellPadding=""0"" width=""100%"" " & _
                                "align=center style=""FONT-SIZE: 9pt"">" & vbcrlf & _
                    vbtab & vbtab & vbtab & vbtab & "<tr height=20 bgcolor=#96bae6>" & vbcrlf & _
                    vbtab & vbtab & vbtab & vbtab & vbtab & "<td>" & utils.getRes("pub_res","gsWSpace") & utils.getRes("selfcheck_res","scSENT_MEMBER_NUM") & "<font color=red>("& totalselendnum & ")</font>&nbsp;&nbsp;" & utils.getRes("selfcheck_res","scUNSENT_MEMBER_NUM") & "<font color=red>("& totalselfailnum & ")</font></td>" & vbcrlf & _
                    vbtab & vbtab & vbtab & vbtab & "</tr>" & vbcrlf & _
                    vbtab & vbtab & vbtab & "</table>" & vbcrlf & _
                    vbtab & vbtab & "</td>" & vbcrlf & _
                    vbtab & "</tr>  " & vbcrlf & _
                    vbtab & "<TR height=18 bgcolor=#9fd1ff align=middle>" & vbcrlf & _
                    vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scUSER") & "</TD>" & vbcrlf & _
                    vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scIS_SENT") & "</TD>" & vbcrlf & _
                    vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scSEND_TIME") & "</TD>" & vbcrlf & _
                    vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scDAY_NUM") & "</TD>" & vbcrlf & _
                    vbtab & "</TR>" & vbcrlf & _
                    html

            html = html & vbcrlf &"</table>" & vbcrlf & "<BR>" & vbcrlf
            SendDRAlertHTML = html
        end if
    End Function

    ''' <summary>
    ''' Builds the DR check report with the same per-user flow as SendDRAlertHTML. Each user's HTML,
    ''' unchecked count and send result come from SendDRAlertCheckAndReport.
    ''' </summary>
    Function SendDRAlertCheckHTML(sendmail)
        dim html,userlist,userrow,toplevelhtml,jobnum,sendresult,totalselendnum,totalselfailnum
        dim userlang,import
        html = "" : toplevelhtml = ""
        import = 1
        userlist = utils.getUserList()
        totalselendnum = 0 : totalselfailnum = 0
        if not isnothing(userlist) then
            for each userrow in userlist
                if userrow(3)="Y" then
                    userlang = utils.getUserValue(userrow(0),"deflang")
                    if import mod 2 = 0 then
                        html = html & vbtab & "<TR  bgcolor=#e3ecf8 align=middle>" & vbcrlf
                    else
                        html = html & vbtab & "<TR align=middle>" & vbcrlf
                    end if
                    ' jobnum and sendresult are read back after the call to fill the row and the
                    ' sent and unsent totals.
                    toplevelhtml  = toplevelhtml & selfchecklib.SendDRAlertCheckAndReport(userrow,utils.getUserValue(userrow(0),"email"),sendmail,jobnum,sendresult,userlang)
                    html = html & vbtab & vbtab & "<TD>" & userrow(2) &"(" & userrow(1) & ")</TD>"
                    if sendresult then
                        totalselendnum = totalselendnum + 1
                        html = html & vbtab &  vbtab & "<TD>" & utils.getRes("selfcheck_res","scYES",userlang) & "</TD> " & vbcrlf & vbtab & vbtab & "<TD>" & now & "</TD>" & vbcrlf
                    else
                        totalselfailnum = totalselfailnum + 1
                        html = html & vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scNO",userlang) & "</TD> " & vbcrlf & vbtab & vbtab & "<TD>&nbsp;</TD>" & vbcrlf
                    end if

                    ' The count cell shows the unchecked count for this user.
                    html = html & vbtab & vbtab & "<TD>" & jobnum & "</TD>" & vbcrlf
                    html = html & vbtab & "</TR>" & vbcrlf

                    import = import + 1
                end if
            next

            ' Same report structure as the others, with the DR check heading. The closing table
            ' tag is appended inside this same expression rather than in a separate step.
            html = toplevelhtml & "<h3 align=center>" & utils.getRes("selfcheck_res","scDR_CHECK_REPORT") & "</h3><h5 align=right>" & _
                    utils.getDateServerString(utils.FmtTime(Now)) & "&nbsp;</h5>" & vbcrlf & _
                    "<table border=1 borderColorDark=""#ffffff"" bordercolorlight=""navy"" cellPadding=""0"" cellSpacing=""0"" width=""100%"" align=center style=""FONT-SIZE: 9pt"">" & vbcrlf & _
                    "<tr >" & vbcrlf & _
                    vbtab & "<td colspan=4>" & vbcrlf & _
                    vbtab & vbtab & "<table border=0 cellSpacing=""0""  cellPadding=""0"" width=""100%"" align=center style=""FONT-SIZE: 9pt"">" & vbcrlf & _
                    vbtab & vbtab & vbtab & "<tr height=20 bgcolor=#96bae6>" & vbcrlf & _
                    vbtab & vbtab & vbtab & vbtab & vbtab & "<td>" & utils.getRes("pub_res","gsWSpace") & utils.getRes("selfcheck_res","scSENT_MEMBER_NUM") & "<font color=red>("& totalselendnum & ")</font>&nbsp;&nbsp;" & utils.getRes("selfcheck_res","scUNSENT_MEMBER_NUM") & "<font color=red>("& totalselfailnum & ")</font></td>" & vbcrlf & _
                    vbtab & vbtab & vbtab & "</tr>" & vbcrlf & _
                    vbtab & vbtab & "</table>" & vbcrlf & _
                    vbtab & "</td>" & vbcrlf & _
                    "</tr>" & vbcrlf & _
                    "<TR height=18 bgcolor=#9fd1ff align=middle>" & vbcrlf & _
                    vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scUSER") & "</TD>" & vbcrlf & _
                    vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scIS_SENT") & "</TD>" & vbcrlf & _
                    vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scSEND_TIME") & "</TD>" & vbcrlf & _
                    vbtab & "<TD>" & utils.getRes("selfcheck_res","scUNCKECK_NUM") & "</TD></TR>" & vbcrlf & _
                    html & vbcrlf & "<BR></table>" & vbcrlf
            ' Returns the finished HTML. As in the other builders, nothing is assigned when the
            ' user list is Nothing.
            SendDRAlertCheckHTML = html
        end if
    end function

    ''' <summary>
    ''' Empties the application-wide state collection and reports how many entries were removed.
    ''' Because Application state is shared by every session of the web application, all cached
    ''' values are cleared for all users.
    ''' </summary>
    Function TempClearHTML()
        dim clr_num
        ' Counted before RemoveAll so the message reports the number removed. For example, 12
        ' entries produce the first resource text, 12, then the second resource text.
        clr_num = application.Contents.count
        application.Contents.RemoveAll()
        TempClearHTML = utils.getRes("selfcheck_res","scDELETE_APPLICATION1") & clr_num & utils.getRes("selfcheck_res","scDELETE_APPLICATION2")
    End Function
    
    ''' <summary>
    ''' Builds a task-history report with the same flow and rules as SendMyTaskHTML. Per-project
    ''' counts and text come from SendTaskHistoryAndReport.
    ''' </summary>
    Function SendTaskHistoryHTML(sendmail)
            dim html,userlist,prolist,userrow,projrow,jobtitle,jobnum,totaljobnum,totalselendnum,totalselfailnum
            dim userlang,msgtitle,import,tophtml,topbody
            html = "" : tophtml = ""
            import = 1
            userlist = utils.getUserList()
            totalselendnum = 0 : totalselfailnum = 0
            if not isnothing(userlist) then
                for each userrow in userlist
                    jobnum = 0 : totaljobnum = 0
                    if userrow(3)="Y" then
                        userlang = utils.getUserValue(userrow(0),"deflang")
                        topbody = "" : jobtitle = ""
                        ' The subject is taken from the MYTASK template, with the same placeholder
                        ' replacements as the task report.
                        msgtitle = utils.getMailTemplateSubject("MYTASK",userlang)
                        msgtitle = replace(msgtitle,"$UCD$",userrow(1))
                        msgtitle = replace(msgtitle,"$UNAME$",userrow(2))
                        msgtitle = replace(msgtitle,"$DATE$",Date.Now.Date)
                        msgtitle = replace(msgtitle,"$PNAME$","")
                        prolist = utils.getUProjList(userrow(0))
                        if not isnothing(prolist) then
                            if import mod 2 = 0 then
                                html = html & vbtab & "<TR  bgcolor=#e3ecf8 align=middle>" & vbcrlf
                            else
                                html = html & vbtab & "<TR align=middle>" & vbcrlf
                            end if
                            for each projrow in prolist
                                if (ucase(utils.getProjValue(projrow(0),"isvalid"))="Y") and (ucase(projrow(1))="Y") then
                                    ' jobnum and jobtitle are read back as this project's history
                                    ' count and HTML text. Projects with a zero count contribute
                                    ' no text.
                                    call selfchecklib.SendTaskHistoryAndReport(projrow(0),userrow,jobnum,jobtitle,userlang)
                                    if jobnum = 0 then jobtitle = ""
                                    tophtml = tophtml & jobtitle
                                    totaljobnum = totaljobnum + jobnum
                                    topbody = topbody & jobtitle
                                end if
                            next
                            html = html & vbtab & vbtab & "<TD>" & userrow(2) &"(" & userrow(1) & ")</TD>"
                            ' Moves the user's totals into jobnum and jobtitle for the send test
                            ' and the count cell.
                            jobnum = totaljobnum
                            jobtitle = topbody
                            '--send email
                            if (jobnum > 0) and sendmail and selfchecklib.IfNeedSendMail(userrow(0)) then
                                '--form mail body and send it
                                call utils.SendEmailThin("",utils.getUserValue(userrow(0),"email"),"",msgtitle,jobtitle)
                                totalselendnum = totalselendnum + 1
                                html = html & vbtab &  vbtab & "<TD>" & utils.getRes("selfcheck_res","scYES",userlang) & "</TD> " & vbcrlf & vbtab & vbtab & "<TD>" & now & "</TD>" & vbcrlf
                            else
                                totalselfailnum = totalselfailnum + 1
                                html = html & vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scNO",userlang) & "</TD> " & vbcrlf & vbtab & vbtab & "<TD>&nbsp;</TD>" & vbcrlf
                            end if
                            html = html & vbtab & vbtab & "<TD>" & jobnum & "</TD>" & vbcrlf
                            html = html & vbtab & "</TR>" & vbcrlf

                            import = import + 1
                        end if
                    end if
                next

                ' The report reuses the task-report heading and task-count column title, with the
                ' same layout as SendMyTaskHTML.
                html = tophtml & "<h3 align=center>" & utils.getRes("selfcheck_res","scMY_TASK_LIST_REPORT") & "</h3><h5 align=right>" & _
                        utils.getDateServerString(utils.FmtTime(Now)) & "&nbsp;</h5>" & vbcrlf & _
                        "<table border=1 borderColorDark=""#ffffff"" bordercolorlight=""navy""  " & _
                            "cellPadding=""0"" cellSpacing=""0""  width=""100%"" align=center style=""FONT-SIZE: 9pt"">" & vbcrlf & _
                        vbtab & "<tr >" & vbcrlf & _
                        vbtab & vbtab & "<td colspan=4>" & vbcrlf & _
                        vbtab & vbtab & vbtab & "<table border=0 cellSpacing=""0""  cellPadding=""0"" " & _
                                    "width=""100%"" align=center style=""FONT-SIZE: 9pt"">" & vbcrlf & _
                        vbtab & vbtab & vbtab & vbtab & "<tr height=20 bgcolor=#96bae6>" & vbcrlf & _
                        vbtab & vbtab & vbtab & vbtab & vbtab & "<td>" & utils.getRes("pub_res","gsWSpace") & utils.getRes("selfcheck_res","scSENT_MEMBER_NUM") & "<font color=red>("& totalselendnum & ")</font>&nbsp;&nbsp;" & utils.getRes("selfcheck_res","scUNSENT_MEMBER_NUM") & "<font color=red>("& totalselfailnum & ")</font></td>" & vbcrlf & _
                        vbtab & vbtab & vbtab & vbtab & "</tr>" & vbcrlf & _
                        vbtab & vbtab & vbtab & "</table>" & vbcrlf & _
                        vbtab & vbtab & "</td>" & vbcrlf & _
                        vbtab & "</tr>  " & vbcrlf & _
                        vbtab & "<TR height=18 bgcolor=#9fd1ff align=middle>" & vbcrlf & _
                        vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scUSER") & "</TD>" & vbcrlf & _
                        vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scIS_SENT") & "</TD>" & vbcrlf & _
                        vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scSEND_TIME") & "</TD>" & vbcrlf & _
                        vbtab & vbtab & "<TD>" & utils.getRes("selfcheck_res","scMY_TASK_NUM") & "</TD>" & vbcrlf & _
                        vbtab & "</TR>" & vbcrlf & _
                        html

                ' Closes the outer table and returns the report. This is reached only when
                ' getUserList returned a list.
                html = html & vbcrlf &"</table>" & vbcrlf & "<BR>" & vbcrlf
                SendTaskHistoryHTML = html
            end if
    End Function
End Class
