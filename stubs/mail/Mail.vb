' Stand-in for the COM mailers JMail.Message and CDONTS.NEWMAIL, which can't be had here: the members
' the program sets late-bound, handed to System.Net.Mail. The server names an SMTP host ("host" or
' "host:port") or, when it is a rooted path, a pickup folder the mail is written to; CDONTS has no
' server argument and takes the <system.net><mailSettings> of the configuration.
Imports System.Net.Mail
Imports System.Runtime.InteropServices

Friend Module Mailer
    Friend Sub Send(ByVal oMsg As MailMessage, ByVal sServer As String)
        Dim oClient As New SmtpClient()
        If IO.Path.IsPathRooted(sServer) Then
            oClient.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
            oClient.PickupDirectoryLocation = sServer
        ElseIf sServer <> "" Then
            Dim a As String() = sServer.Split(":"c)
            oClient.Host = a(0)
            If a.Length > 1 Then oClient.Port = CInt(a(1))
        End If
        oClient.Send(oMsg)
    End Sub
End Module

<ProgId("JMail.Message")>
Public Class JMailMessage
    Public Logging, Silent As Boolean
    Public Priority As Integer
    Public From, Charset, Subject, HTMLBody As String
    Private ReadOnly maTo As New ArrayList

    Public Sub AddRecipient(ByVal sTo As String)
        maTo.Add(sTo)
    End Sub

    Public Function Send(ByVal sServer As String) As Boolean
        Dim oMsg As New MailMessage()
        oMsg.From = New MailAddress(From)
        For Each s As String In maTo
            oMsg.To.Add(s)
        Next
        oMsg.Subject = Subject
        oMsg.Body = HTMLBody
        oMsg.IsBodyHtml = True
        If Charset <> "" Then oMsg.BodyEncoding = Text.Encoding.GetEncoding(Charset)
        Mailer.Send(oMsg, sServer & "")
        Return True
    End Function
End Class

<ProgId("CDONTS.NEWMAIL")>
Public Class CdontsNewMail
    Public [To], From, Subject, Body As String
    Public MailFormat, BodyFormat As Integer

    Public Sub Send()
        Dim oMsg As New MailMessage(New MailAddress(From), New MailAddress([To]))
        oMsg.Subject = Subject
        oMsg.Body = Body
        oMsg.IsBodyHtml = (BodyFormat = 0)
        Mailer.Send(oMsg, "")
    End Sub
End Class
