Imports System.IO
Imports Xunit
Imports seldenix.common

' Sets the mail server (a setting of job 22's page) in the site's domain.
Public Class MailProbe
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Stores sServer as sys_mailserver; the last test passes a directory path here and then reads
    ''' the mail from that directory.
    ''' </summary>
    Public Sub SetMailServer(ByVal sServer As String)
        Dim oCmd As Object = CreateObject("ADODB.Command")
        oCmd.CommandText = "update sys_config set cfgvalue=? where cfgcd='sys_mailserver'"
        ' An ADO parameter of type 200 (adVarChar), direction 1 (input) and size 200 fills the ?,
        ' so sServer is never joined into the SQL text.
        oCmd.Parameters.Append(oCmd.CreateParameter(, 200, 1, 200, sServer))
        oCmd.ActiveConnection = db.ConnectDb("")
        oCmd.Execute()
        ' The cached setting for the same key is reset right after the update, before any message
        ' is sent.
        utils.resetConfigInfo("sys_mailserver")
    End Sub
End Class

' Job 19: messages between users, chat lines, comments on a record and the notices they send.
Public Class Job19_MessagesTests
    <Fact>
    Public Sub MessageToTwoUsersIsReadByOneAndACommentNotifiesItsReceiver()
        Dim sGuid1 As String = Nothing, sGuid2 As String = Nothing
        Dim u1 As Site = UserProbe.SignIn("J19A", "pw", sGuid1)
        Dim u2 As Site = UserProbe.SignIn("J19B", "pw", sGuid2)
        Dim b As Site = Site.Admin()
        ' uname lists both receiver guids, separated by a comma; the send page's answer names
        ' J19A.
        Assert.Contains("J19A name", b.PostPage("personal/message_send.aspx", "uname=" & sGuid1 & "," & sGuid2 & "&txtTitle=J19+hello&txtContent=J19+body&Url=", "action=send"))

        Assert.Contains("J19 hello", u1.GetPage("personal/message_list.aspx"))
        ' J19A opens the detail page before the list checks. His list then shows ok.gif, while
        ' J19B, who has not opened it, still sees new.gif.
        Assert.Contains("J19 body", u1.GetPage("personal/message_detail.aspx"))
        Assert.Contains("ok.gif", u1.GetPage("personal/message_list.aspx"))
        Assert.Contains("new.gif", u2.GetPage("personal/message_list.aspx"))

        ' The first element NewProject returns is used as the project guid, posted as objguid
        ' below.
        Dim sPguid As String = J09Steps.NewProject(b, "J19 Proj", "", "")(0)
        ' The add form is opened before it is posted, as a browser would do.
        b.GetPage("lib/comment_add.aspx", "act=add&objguid=" & sPguid & "&objtp=PROJ")
        ' chkDefaultReceiver is ticked and J19B is named in uname; the comment is attached to the
        ' project as objtp PROJ.
        b.PostPage("lib/comment_add.aspx", "txt_title=J19+note&ta_Desc=J19+comment&chkDefaultReceiver=on&uname=" & sGuid2, "act=add&upd=1&objguid=" & sPguid & "&objtp=PROJ")
        ' J19A is not a receiver, yet still reads the comment on the project.
        Assert.Contains("J19 comment", u1.GetPage("lib/comment_detail.aspx", "objguid=" & sPguid & "&objtp=PROJ"))
        ' J19B's notice is titled with the project name followed by ==&gt;.
        Assert.Contains("J19 Proj==&gt;", u2.GetPage("personal/message_list.aspx"))

        ' A message with an attachment to J19A: J19B neither reads nor quotes it, nor deletes its attachment;
        ' its sender still reads and forwards it, and his delete (only the receiver's is done) says no success.
        CType(Site.Host().InSite(GetType(Job20Raw)), Job20Raw).Post("personal/message_send.aspx", "action=send", b.Cookie, _
            New String() {"uname", sGuid1, "txtTitle", "J19 file", "txtContent", "J19 attached", "Url", ""}, New Object() {"file1", "j19.txt", Text.Encoding.ASCII.GetBytes("a")})
        ' The message guid is taken from the link in J19A's list whose text is J19 file.
        Dim sMsg As String = System.Text.RegularExpressions.Regex.Match(u1.GetPage("personal/message_list.aspx"), "message_detail\.aspx\?guid=([^']*)'[^>]*>J19 file").Groups(1).Value
        Assert.NotEqual("", sMsg)
        Assert.DoesNotContain("J19 attached", u2.GetPage("personal/message_detail.aspx", "guid=" & sMsg))
        Assert.DoesNotContain("J19 file", u2.GetPage("personal/message_send.aspx", "action=forward&guid=" & sMsg))
        ' J19B's delete of a message not sent to him leaves its attachment, as J19A's next read
        ' shows.
        u2.GetPage("personal/message_detail.aspx", "action=delete&guid=" & sMsg)
        Assert.Contains("j19.txt", u1.GetPage("personal/message_detail.aspx", "guid=" & sMsg))
        ' The admin sent this message but did not receive it, so his delete page still shows the
        ' content and no success message.
        Dim sSent As String = b.GetPage("personal/message_detail.aspx", "action=delete&guid=" & sMsg)
        Assert.Contains("J19 attached", sSent)
        Assert.DoesNotContain("Message delete success", sSent)
        ' The sender can still forward the message after his delete attempt.
        Assert.Contains("J19 file", b.GetPage("personal/message_send.aspx", "action=forward&guid=" & sMsg))
        UserProbe.SignOut(u1, u2)
    End Sub

    ' The chat form names its receivers as the message form does: here a [department].
    <Fact>
    Public Sub ChatLineToADepartmentReachesItsUsersAndTheReplyQuotesItAndTheReceiverDeletesIt()
        Dim sGuid As String = Nothing
        Dim u As Site = UserProbe.SignIn("J19C", "pw", sGuid)
        Dim b As Site = Site.Admin()
        ' The chat form, opened for a user, carries that user's guid in a value attribute.
        Assert.Contains("value=""" & sGuid & """", b.GetPage("personal/msgchat_send.aspx", "uguid=" & sGuid))
        ' The receiver is named as a department in brackets rather than by guid. J19C must receive
        ' the message for the link match below to find it.
        b.PostPage("personal/message_send.aspx", "uname=[DEV]&txtTitle=J19+chat&txtContent=J19+line", "action=send")
        Dim sMsg As String = System.Text.RegularExpressions.Regex.Match(u.GetPage("personal/message_list.aspx"), "message_detail\.aspx\?guid=([^']*)'").Groups(1).Value
        Assert.NotEqual("", sMsg)

        Dim sReply As String = u.GetPage("personal/message_send.aspx", "action=reply&guid=" & sMsg)
        ' The reply form's title is the reply tip text run straight into the original title.
        Assert.Contains("Personal message replytipJ19 chat", sReply)
        ' The reply page quotes this fixed guid, the same literal that Job20 keeps as Admin.
        Assert.Contains("'{00000000-0000-0000-0000-000000000001}'", sReply)
        ' The receiver may delete the message, and afterwards the detail page finds no record.
        Assert.Contains("Message delete success", u.GetPage("personal/message_detail.aspx", "action=delete&guid=" & sMsg))
        Assert.Contains("No such record.", u.GetPage("personal/message_detail.aspx", "guid=" & sMsg))
        UserProbe.SignOut(u)
    End Sub

    <Fact>
    Public Sub OnlyTheAuthorGetsTheEditLinkOfACommentAndAnUnknownCommentGivesThePageMessage()
        Dim sGuid As String = Nothing
        Dim u As Site = UserProbe.SignIn("J19D", "pw", sGuid)
        ' objguid {J19-OBJ} names no stored record, yet the page takes the comment and redirects.
        u.PostPage("lib/comment_add.aspx", "txt_title=J19D+note&ta_Desc=J19D+says&uname=", "act=add&upd=1&objguid={J19-OBJ}&objtp=BUGR")
        Assert.Equal(302, u.Status)
        Dim sMine As String = u.GetPage("lib/comment_detail.aspx", "objguid={J19-OBJ}&objtp=BUGR")
        Assert.Contains("J19D says", sMine)
        ' The author's view carries an edit link holding the comment's gguid.
        Assert.Contains("act=edit&gguid=", sMine)

        Dim sOther As String = Nothing
        Dim v As Site = UserProbe.SignIn("J19E", "pw", sOther)
        Assert.DoesNotContain("act=edit&gguid=", v.GetPage("lib/comment_detail.aspx", "objguid={J19-OBJ}&objtp=BUGR"))
        ' Editing an unknown gguid answers with a script alert.
        Assert.Contains("alert('No such record.')", v.GetPage("lib/comment_add.aspx", "act=edit&gguid={J19-NONE}"))
        ' Nor does the page let him change or delete it.
        Dim sComment As String = System.Text.RegularExpressions.Regex.Match(sMine, "act=edit&gguid=([^&]+)").Groups(1).Value
        ' J19E's edit and delete use the real gguid, and the author's text survives both.
        v.PostPage("lib/comment_add.aspx", "txt_title=J19E+note&ta_Desc=J19E+says", "act=edit&upd=1&gguid=" & sComment & "&objguid={J19-OBJ}&objtp=BUGR")
        v.GetPage("lib/comment_add.aspx", "act=del&gguid=" & sComment & "&objguid={J19-OBJ}&objtp=BUGR")
        Assert.Contains("J19D says", u.GetPage("lib/comment_detail.aspx", "objguid={J19-OBJ}&objtp=BUGR"))
        UserProbe.SignOut(u, v)
    End Sub

    ' A step of the bug workflow (job 9) that gives the repair to a worker tells him so, and the work
    ' shows on his works page.
    <Fact>
    Public Sub BugGivenToAWorkerNotifiesHimAndShowsOnHisWorks()
        Dim sGuid As String = Nothing
        Dim u As Site = UserProbe.SignIn("J19W", "pw", sGuid)
        Dim b As Site = Site.Admin()
        Dim p As String() = J09Steps.NewProject(b, "J19 Bugs", "V1.0", "")
        Dim sBug As String = J09Steps.NewBug(b, p(1), "J19 crash", "On save")
        ' The form frmbgadd is loaded for step B_N_Y from state N. Then checkresult, the
        ' occurrence phase and the worker in sel_user_wk are set, and the form is submitted.
        J09Steps.Form(b, "pprm/bugr_edit.aspx", "bguid=" & J09Steps.Q(sBug) & "&state=N&acttype=MODIFY&act=B_N_Y", "frmbgadd") _
            .SetField("checkresult", "Confirmed").SetField("bugroccurphase", "TPCODING").SetField("sel_user_wk", sGuid).Submit(b)
        ' The worker's notice starts with the project name and ==&gt;.
        Assert.Contains("J19 Bugs==&gt;", u.GetPage("personal/message_list.aspx"))
        ' myworks, asked for the project p(0), lists the bug.
        Assert.Contains("J19 crash", u.GetPage("pprm/myworks.aspx", "pguid=" & J09Steps.Q(p(0))))
        UserProbe.SignOut(u)
    End Sub

    ' A receiver who is not signed in and asked for his messages by mail gets them through the mailer.
    <Fact>
    Public Sub MessageToAnOfflineUserWithAutoMailGoesToTheMailServer()
        Dim sGuid As String = Nothing
        Dim u As Site = UserProbe.SignIn("J19M", "pw", sGuid)
        ' lstmsgautomail=Y asks for messages by mail, and mailsiteurl is localhost, the host the
        ' mail address below ends in.
        u.PostPage("personal/personal_config.aspx", "lstpagereccount=10&lstmsgautomail=Y&lstdeflang=res_1250&mailsiteurl=localhost&lsthomepage=home_all.aspx")
        ' Logging out leaves J19M offline.
        u.GetPage("login.aspx", "action=logout")
        ' A fresh directory for each run, so exactly one file is expected in it.
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "j19mail" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        ' The mail server is set to that directory, and the mail is found there as a file.
        CType(Site.Host().InSite(GetType(MailProbe)), MailProbe).SetMailServer(sDir)
        Site.PassLicence()

        ' The send page's answer notes that the receiver is not online.
        Assert.Contains("(Personal notonline)", Site.Admin().PostPage("personal/message_send.aspx", "uname=" & sGuid & "&txtTitle=J19+mailed&txtContent=J19+mail+body", "action=send"))
        Dim aMail As String() = Directory.GetFiles(sDir)
        ' One message to one user gives one mail file.
        Assert.Single(aMail)
        Dim sMail As String = File.ReadAllText(aMail(0))
        Assert.Contains("j19m@localhost", sMail)
        Assert.Contains("Subject: Message for J19M name: J19 mailed", sMail)
        ' The server setting is put back and the directory removed as the test's last steps.
        CType(Site.Host().InSite(GetType(MailProbe)), MailProbe).SetMailServer("localhost")
        Directory.Delete(sDir, True)
    End Sub
End Class
