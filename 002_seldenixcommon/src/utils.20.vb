Imports System.Web

Partial Public Module utils

    '送消息  mailtype 所属模块 ；sguid消息所在记录ID
    '从工作流TASK的辅助函数
    Function Message2Email(mailtype, sguid, ssEmail, ssEmailName)
        Dim sSQL As Object
        Dim rs As Object
        Dim sTitle As Object
        Dim sContent As Object
        Dim sSender As Object
        Dim sReceiver As Object
        Dim sOMailtemplate As Object
        Dim sMailtemplate As Object
        Dim sMailLink As Object
        Dim sMSGLink As Object
        Dim sCreateTime As Object
        Dim sAddress As Object
        Dim sAddressName As Object
        Dim sMailType As Object

        ' The message row is found by its id, with single quotes in the id doubled so the value
        ' stays inside the SQL string literal. An unknown id leaves the recordset at EOF, and the
        ' function returns without sending anything.
        sSQL = "select * from user_message where gguid='" & Replace(sguid & "", "'", "''") & "'"

        Call Database.OpenDbRst("", sSQL, rs, False)
        If rs.Eof() Then
            rs = Nothing
            Exit Function
        End If

        ' All seven columns are read into strings before the recordset is released, so nothing
        ' below needs the database row again.
        sSender = rs("sender").value.ToString()
        sReceiver = rs("receiver").value.ToString()
        sMailType = rs("msgtp").value.ToString()
        sTitle = rs("title").value.ToString()
        sMailLink = rs("link").value.ToString()
        sContent = rs("content").value.ToString()
        sCreateTime = rs("createtime").value.ToString()
        rs = Nothing


        ' A non-empty ssEmail overrides the receiver's stored address and name. If it is empty and
        ' the receiver's user record also gives no email, the whole sending block is skipped.
        If ssEmail <> "" Then
            sAddress = ssEmail
            sAddressName = ssEmailName
        Else
            '取消息接收人email和用户名	
            sAddress = getUserValue(sReceiver, "email") & ""
            sAddressName = getUserValue(sReceiver, "uname") & ""

        End If

        If sAddress <> "" Then

            ' Subject and body both come from the MSG2EMAILAUTO template in the receiver's default
            ' language, and their placeholders are replaced below.
            sOMailtemplate = getMailTemplateSubject("MSG2EMAILAUTO", getUserValue(sReceiver, "deflang")) '模板主题
            sMailtemplate = getMailTemplateContent(sReceiver, "MSG2EMAILAUTO", getUserValue(sReceiver, "deflang")) '模板内容

            ' The subject is plain text, so the sender and receiver appear as "name(code)", and
            ' the raw create time and title go in unencoded.
            sOMailtemplate = Replace(sOMailtemplate, "$UCD$", getUserValue(sReceiver, "ucd"))
            sOMailtemplate = Replace(sOMailtemplate, "$UNAME$", getUserValue(sReceiver, "uname"))
            sOMailtemplate = Replace(sOMailtemplate, "$UFROM$", getUserValue(sSender, "uname") & "(" & getUserValue(sSender, "ucd") & ")")
            sOMailtemplate = Replace(sOMailtemplate, "$UTO$", getUserValue(sReceiver, "uname") & "(" & getUserValue(sReceiver, "ucd") & ")")
            sOMailtemplate = Replace(sOMailtemplate, "$MSGTIME$", sCreateTime)
            sOMailtemplate = Replace(sOMailtemplate, "$MSGTITLE$", sTitle)


            ' The body is HTML, so the sender becomes a mailto link, the time goes through
            ' FmtTime100, and the title is HTML-encoded; for example, a title "A<B" becomes
            ' "A&lt;B".
            sMailtemplate = Replace(sMailtemplate, "$UCD$", getUserValue(sReceiver, "ucd"))
            sMailtemplate = Replace(sMailtemplate, "$UNAME$", getUserValue(sReceiver, "uname"))
            sMailtemplate = Replace(sMailtemplate, "$UFROM$", "<a href='mailto:" & getUserValue(sSender, "email") & "'>" & getUserValue(sSender, "uname") & "(" & getUserValue(sSender, "ucd") & ")</a>")
            sMailtemplate = Replace(sMailtemplate, "$UTO$", getUserValue(sReceiver, "uname") & "(" & getUserValue(sReceiver, "ucd") & ")")
            sMailtemplate = Replace(sMailtemplate, "$MSGTIME$", FmtTime100(sCreateTime))
            sMailtemplate = Replace(sMailtemplate, "$MSGTITLE$", HttpUtility.HtmlEncode(sTitle & ""))

            ' With no link, the message content alone fills $MSGCONTENTLINK$.
            If sMailLink = "" Then
                sMSGLink = sContent
            Else
                Dim sIUrl As Object
                ' The host comes from the collection entry "mail_siteurl", keyed by the receiver's
                ' mailsiteurl value. When it is empty, the current server name is used instead.
                sIUrl = getCollInfo("mail_siteurl", getUserValue(sReceiver, "mailsiteurl"), "")
                If LCase(Left(sMailLink, 7)) = "http://" Or LCase(Left(sMailLink, 8)) = "https://" Then
                    sMSGLink = sMailLink
                ElseIf Left(sMailLink, 1) = "/" Then

                    If LCase(HttpContext.Current.Request.ServerVariables("HTTPS") & "") = "on" Then
                        If (sIUrl & "") <> "" Then
                            sMSGLink = "https://" & sIUrl & "/" & getSiteNm() & sMailLink
                        Else
                            sMSGLink = "https://" & GetServerNm() & "/" & getSiteNm() & sMailLink
                        End If
                    Else
                        If (sIUrl & "") <> "" Then
                            sMSGLink = "http://" & sIUrl & "/" & getSiteNm() & sMailLink
                        Else
                            sMSGLink = "http://" & GetServerNm() & "/" & getSiteNm() & sMailLink
                        End If
                    End If

                Else
                    If LCase(HttpContext.Current.Request.ServerVariables("HTTPS") & "") = "on" Then
                        If (sIUrl & "") <> "" Then
                            sMSGLink = "https://" & sIUrl & "/" & getSiteNm() & "/" & sMailLink
                        Else
                            sMSGLink = "https://" & GetServerNm() & "/" & getSiteNm() & "/" & sMailLink
                        End If
                    Else
                        If (sIUrl & "") <> "" Then
                            sMSGLink = "http://" & sIUrl & "/" & getSiteNm() & "/" & sMailLink
                        Else
                            sMSGLink = "http://" & GetServerNm() & "/" & getSiteNm() & "/" & sMailLink
                        End If
                    End If

                End If


                ' The built URL is HTML-encoded into the href and appended after the content. The
                ' anchor text is the gsMailLinkA resource in the receiver's language.
                sMSGLink = sContent & "<br><A href=""" & HttpUtility.HtmlEncode(sMSGLink & "") & """>" & getRes("pub_res", "gsMailLinkA", getUserValue(sReceiver, "deflang")) & "</A><br>"
            End If

            sMailtemplate = Replace(sMailtemplate, "$MSGCONTENTLINK$", sMSGLink)

            ' An empty sender makes SendEmailThin use the configured admin address.
            Call SendEmailThin("", sAddress, sAddressName, sOMailtemplate, sMailtemplate)



        End If
    End Function


    '邮件函数
    Public Function SendEmail(ByVal sMailServer, ByVal sMailPort, ByVal sCharset, ByVal sFrom, ByVal sTo, ByVal sReceiver, ByVal sSubject, ByVal sMessage, ByVal sAttachment)
        Dim retStr As Object
        ' A blank or whitespace-only recipient returns "EMAILEMPTY" without touching any mail
        ' component.
        If Trim(sTo) = "" Then
            SendEmail = "EMAILEMPTY"
            Exit Function
        End If

        ' The sys_mailby setting chooses the transport, and empty defaults to JMAIL. Any value
        ' other than JMAIL or CDONT matches no case, so nothing is sent and the result stays
        ' unset.
        retStr = getConfigInfo("sys_mailby") & ""
        If retStr = "" Then retStr = "JMAIL"


        Select Case retStr

            Case "JMAIL"
                SendEmail = SendMailByJMail(sMailServer, sMailPort, sCharset, sFrom, sTo, sReceiver, sSubject, sMessage, sAttachment)

            Case "CDONT"
                SendEmail = SendMailByCDONT(sMailServer, sMailPort, sCharset, sFrom, sTo, sReceiver, sSubject, sMessage, sAttachment)

        End Select

    End Function
    Function SendMailByJMail(ByVal sMailServer, ByVal sMailPort, ByVal sCharset, ByVal sFrom, ByVal sTo, ByVal sReceiver, ByVal sSubject, ByVal sMessage, ByVal sAttachment)
        ' Failures do not throw here; the function returns "ERROR" only if Err is set when it is
        ' checked after Send, otherwise its result stays unset.
        On Error Resume Next
        Dim moMail As Object


        moMail = CreateObject("JMail.Message")
        moMail.Logging = True
        moMail.silent = True
        moMail.Priority = 1

        ' Only the address is added, without the display name, and the body is sent as HTML
        ' through the server named in sMailServer.
        moMail.AddRecipient(sTo)

        moMail.From = sFrom
        moMail.charset = sCharset
        moMail.Subject = sSubject
        moMail.HTMLBody = sMessage


        moMail.Send(sMailServer)

        If Err.Number <> 0 Then
            SendMailByJMail = "ERROR"

        End If

        moMail = Nothing

    End Function
    Function SendMailByCDONT(ByVal sMailServer, ByVal sMailPort, ByVal sCharset, ByVal sFrom, ByVal sTo, ByVal sReceiver, ByVal sSubject, ByVal sMessage, ByVal sAttachment)
        ' As with JMail, errors are swallowed and reported only through the "ERROR" result.
        On Error Resume Next
        Dim moMail As Object

        moMail = CreateObject("CDONTS.NEWMAIL")

        ' The recipient is written as display name followed by the address in angle brackets.
        moMail.To = sReceiver & "<" & sTo & ">"

        moMail.From = sFrom
        ' In CDONTS, the value 0 for both of these selects MIME format and an HTML body.
        moMail.MailFormat = 0
        moMail.BodyFormat = 0
        moMail.Subject = sSubject
        moMail.Body = sMessage

        moMail.Send()

        If Err.Number <> 0 Then
            SendMailByCDONT = "ERROR"
        End If

        moMail = Nothing

    End Function
    '不可带参数sFrom
    Function SendEmailThin(ssFrom, sTo, sReceiver, sSubject, sMessage)
        Dim sMailServer As Object
        Dim sMailPort As Object
        Dim sCharset As Object
        Dim sFrom As Object
        Dim sAttachment As Object
        Dim rt As Object

        ' The server and port come from configuration and the charset from LOCALCHARSET; the
        ' attachment is always empty on this path.
        sMailServer = getConfigInfo("sys_mailserver")
        sMailPort = getConfigInfo("sys_mailport")
        sCharset = LOCALCHARSET()

        ' An empty ssFrom falls back to the sys_adminemail setting.
        If ssFrom = "" Then
            sFrom = getConfigInfo("sys_adminemail")
        Else
            sFrom = ssFrom
        End If
        sAttachment = ""

        rt = SendEmail(sMailServer, sMailPort, sCharset, sFrom, sTo, sReceiver, sSubject, sMessage, sAttachment)

        ' The result is passed straight through from SendEmail: "EMAILEMPTY", "ERROR", or unset
        ' when the send succeeds.
        SendEmailThin = rt
    End Function

End Module
