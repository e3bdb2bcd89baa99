' Stand-in replacing the Chilkat library (not served): MailMan, with only the members the program
' calls. SMTP and POP3 are handed to MailKit's SmtpClient and Pop3Client.
Imports MimeKit
Imports MailKit
Imports MailKit.Net.Pop3
Imports MailKit.Net.Smtp
Imports MailKit.Security

Namespace Chilkat

    ''' <summary>
    ''' Sends mail over SMTP and reads a POP3 mailbox. Each send opens and closes its own SMTP
    ''' connection. A POP3 session, once opened by any POP3 call, stays open until Pop3EndSession,
    ''' a delete (which ends it so the deletion is committed) or Dispose.
    ''' </summary>
    Public Class MailMan
        Inherits LastErrorBase

        Private moPop As Pop3Client

        Public Property SmtpHost As String = ""
        Public Property SmtpPort As Integer = 25
        Public Property SmtpUsername As String = ""
        Public Property SmtpPassword As String = ""
        ''' <summary>A SASL mechanism name (LOGIN, PLAIN, CRAM-MD5, ...) or NONE; any other value lets the server's list decide.</summary>
        Public Property SmtpAuthMethod As String = ""
        ''' <summary>TLS from the start of the connection.</summary>
        Public Property SmtpSsl As Boolean
        ''' <summary>STARTTLS after connecting; wins over SmtpSsl when both are set.</summary>
        Public Property StartTLS As Boolean
        ''' <summary>When set, SMTP and POP3 sign in with XOAUTH2 using this token instead of the password.</summary>
        Public Property OAuth2AccessToken As String = ""
        ''' <summary>True sends one SMTP transaction per recipient, False one for all.</summary>
        Public Property SendIndividual As Boolean = True

        Public Property MailHost As String = ""
        ''' <summary>110 is taken as 995 when PopSsl is set.</summary>
        Public Property MailPort As Integer = 110
        Public Property PopUsername As String = ""
        Public Property PopPassword As String = ""
        Public Property PopSsl As Boolean
        ''' <summary>Seconds.</summary>
        Public Property ConnectTimeout As Integer = 30

#Region "SMTP"
        Private Function SmtpOpen() As SmtpClient
            Dim oSmtp As New SmtpClient()
            oSmtp.CheckCertificateRevocation = False
            oSmtp.Timeout = ConnectTimeout * 1000
            oSmtp.Connect(SmtpHost, SmtpPort, If(StartTLS, SecureSocketOptions.StartTls, If(SmtpSsl, SecureSocketOptions.SslOnConnect, SecureSocketOptions.None)))
            Return oSmtp
        End Function

        ' Signs in when a token is set, or when a user name is set and the server offers AUTH.
        Private Sub SmtpLogin(ByVal oSmtp As SmtpClient)
            Dim sMethod As String = UCase(If(SmtpAuthMethod, "")).Trim()
            If Len(OAuth2AccessToken) > 0 Then
                oSmtp.Authenticate(New SaslMechanismOAuth2(SmtpUsername, OAuth2AccessToken))
            ElseIf Len(SmtpUsername) > 0 AndAlso sMethod <> "NONE" AndAlso oSmtp.Capabilities.HasFlag(SmtpCapabilities.Authentication) Then
                If SaslMechanism.IsSupported(sMethod) Then
                    oSmtp.Authenticate(SaslMechanism.Create(sMethod, New System.Net.NetworkCredential(SmtpUsername, SmtpPassword)))
                Else
                    oSmtp.Authenticate(SmtpUsername, SmtpPassword)
                End If
            End If
        End Sub

        Public Function VerifySmtpConnection() As Boolean
            Return Attempt(Sub()
                               Using oSmtp = SmtpOpen()
                                   oSmtp.Disconnect(True)
                               End Using
                           End Sub)
        End Function

        Public Function VerifySmtpLogin() As Boolean
            Return Attempt(Sub()
                               Using oSmtp = SmtpOpen()
                                   SmtpLogin(oSmtp)
                                   oSmtp.Disconnect(True)
                               End Using
                           End Sub)
        End Function

        Public Function SendEmail(ByVal email As Email) As Boolean
            Return Attempt(Sub()
                               Dim oMsg As MimeMessage = email.ToMime(True)
                               Using oSmtp = SmtpOpen()
                                   SmtpLogin(oSmtp)
                                   If SendIndividual Then
                                       Dim oSender As MailboxAddress = If(oMsg.Sender, oMsg.From.Mailboxes.FirstOrDefault())
                                       If oSender Is Nothing Then Throw New InvalidOperationException("The e-mail has no From address.")
                                       For Each oBox In oMsg.To.Mailboxes.Concat(oMsg.Cc.Mailboxes).Concat(oMsg.Bcc.Mailboxes).ToList()
                                           oSmtp.Send(oMsg, oSender, {oBox})
                                       Next
                                   Else
                                       oSmtp.Send(oMsg)
                                   End If
                                   oSmtp.Disconnect(True)
                               End Using
                           End Sub)
        End Function

        ''' <summary>Writes the e-mail as a new .eml file into queueDir instead of sending it.</summary>
        Public Function SendQ2(ByVal email As Email, ByVal queueDir As String) As Boolean
            Return Attempt(Sub() email.ToMime(True).WriteTo(Path.Combine(queueDir, Guid.NewGuid().ToString("N") & ".eml")))
        End Function
#End Region

#Region "POP3"
        Private Sub PopConnect()
            If moPop IsNot Nothing AndAlso moPop.IsConnected Then Return
            If moPop IsNot Nothing Then moPop.Dispose()
            moPop = New Pop3Client()
            moPop.CheckCertificateRevocation = False
            moPop.Timeout = ConnectTimeout * 1000
            moPop.Connect(MailHost, If(PopSsl AndAlso MailPort = 110, 995, MailPort), If(PopSsl, SecureSocketOptions.SslOnConnect, SecureSocketOptions.None))
        End Sub

        Private Sub PopLogin()
            PopConnect()
            If moPop.IsAuthenticated Then Return
            If Len(OAuth2AccessToken) > 0 Then
                moPop.Authenticate(New SaslMechanismOAuth2(PopUsername, OAuth2AccessToken))
            Else
                moPop.Authenticate(PopUsername, PopPassword)
            End If
        End Sub

        Public Function Pop3Connect() As Boolean
            Return Attempt(AddressOf PopConnect)
        End Function

        Public Function Pop3Authenticate() As Boolean
            Return Pop3BeginSession()
        End Function

        Public Function Pop3BeginSession() As Boolean
            Return Attempt(AddressOf PopLogin)
        End Function

        ''' <summary>Sends QUIT, which commits any deletions.</summary>
        Public Function Pop3EndSession() As Boolean
            Return Attempt(Sub() If moPop IsNot Nothing AndAlso moPop.IsConnected Then moPop.Disconnect(True))
        End Function

        Public Function VerifyPopConnection() As Boolean
            Return Pop3Connect() AndAlso Pop3EndSession()
        End Function

        Public Function VerifyPopLogin() As Boolean
            Return Pop3BeginSession() AndAlso Pop3EndSession()
        End Function

        ''' <summary>Number of messages in the mailbox, -1 on failure.</summary>
        Public Function CheckMail() As Integer
            Return Attempt(-1, Function()
                                   PopLogin()
                                   Return moPop.Count
                               End Function)
        End Function

        ''' <summary>Headers of every message; numBodyLines above 0 fetches whole messages.</summary>
        Public Function GetAllHeaders(ByVal numBodyLines As Integer) As EmailBundle
            Return FetchAll(numBodyLines = 0, False)
        End Function

        ''' <summary>Downloads every message and leaves it on the server.</summary>
        Public Function CopyMail() As EmailBundle
            Return FetchAll(False, False)
        End Function

        ''' <summary>Downloads every message, then deletes them all and ends the session.</summary>
        Public Function TransferMail() As EmailBundle
            Return FetchAll(False, True)
        End Function

        ' Reads every message, only its headers when bHeaders is set; bDelete then deletes them all and ends the session.
        Private Function FetchAll(ByVal bHeaders As Boolean, ByVal bDelete As Boolean) As EmailBundle
            Return Attempt(Of EmailBundle)(Nothing, Function()
                                                        PopLogin()
                                                        Dim oUidls = moPop.GetMessageUids()
                                                        Dim oBundle As New EmailBundle
                                                        For i As Integer = 0 To moPop.Count - 1
                                                            Using oStream = moPop.GetStream(i, bHeaders)
                                                                oBundle.Emails.Add(New Email(MimeMessage.Load(oStream), oUidls(i)))
                                                            End Using
                                                        Next
                                                        If bDelete AndAlso oBundle.MessageCount > 0 Then
                                                            moPop.DeleteMessages(0, oBundle.MessageCount)
                                                            moPop.Disconnect(True)
                                                        End If
                                                        Return oBundle
                                                    End Function)
        End Function

        ' Signs in and gives back the index of the message with this UIDL; throws when there is none.
        Private Function PopIndex(ByVal uidl As String) As Integer
            PopLogin()
            Dim i As Integer = moPop.GetMessageUids().IndexOf(uidl)
            If i < 0 Then Throw New InvalidOperationException("No message with UIDL " & uidl & ".")
            Return i
        End Function

        ''' <summary>Nothing when no message has this UIDL or the fetch fails.</summary>
        Public Function FetchEmail(ByVal uidl As String) As Email
            Return Attempt(Of Email)(Nothing, Function()
                                                  Dim i As Integer = PopIndex(uidl)
                                                  Return New Email(moPop.GetMessage(i), uidl)
                                              End Function)
        End Function

        ''' <summary>Deletes the message and ends the session, so the deletion is committed at once.</summary>
        Public Function DeleteByUidl(ByVal uidl As String) As Boolean
            Return Attempt(Sub()
                               Dim i As Integer = PopIndex(uidl)
                               moPop.DeleteMessage(i)
                               moPop.Disconnect(True)
                           End Sub)
        End Function
#End Region

        Public Sub Dispose()
            If moPop Is Nothing Then Return
            Pop3EndSession()
            moPop.Dispose()
            moPop = Nothing
        End Sub
    End Class

End Namespace
