' Builds and sends email through a Chilkat MailMan, starting from SMTP settings read from app
' settings in the constructor, which a company's preference row can replace at send time. Callers
' fill the shared Email object (moEmail) through the From, Subject, body and attachment members,
' and fill the Recipients hashtable through AddTo or AddMultipleTo, then call SendMail. SendMail
' loads the company preference row into rPref before SetEmailFooter reads it, rewrites SSO links
' through UpdateSSOLinks, checks the notification's email option, then sends either once per
' recipient or once to all of them, logging each step to the database via Utilities. The urlKey
' set by SetHTMLBody goes into those log rows and is cleared when SendMail finishes.
Option Strict Off
Option Explicit On

Imports Chilkat

Namespace Support
    Public Class SMTP

        ''' <summary>
        ''' Used for the preference, email-option and user lookups, and passed to every logEmailToDB
        ''' call; each lookup clears its parameters before adding new ones.
        ''' </summary>
        Public d As New DAL
        Private u As New Utilities

        Private msSmtpServer As String = ""
        Private msSmtpUserID As String = ""
        Private msSmtpPassword As String = ""
        Private msSmtpAuthMethod As String = ""
        ''' <summary>
        ''' Defaults to 25 until the constructor reads SMTPPort.
        ''' </summary>
        Private miSmtpPort As Integer = 25
        ''' <summary>
        ''' SSL mode as applied by CanConnect, CanLogin and SendMail: 1 turns on SmtpSsl, 2 turns on
        ''' StartTLS, and any other value leaves both off.
        ''' </summary>
        Private miSmtpSSL As Short = 0

        ''' <summary>
        ''' When True, CanConnect and CanLogin send the access token instead of the password.
        ''' SendMail sets it on the Office 365 path but chooses OAuth from the preference row
        ''' itself.
        ''' </summary>
        Private mbUseOAuth As Boolean = False
        Private msOAuthAccessToken As String = ""


        ''' <summary>
        ''' Keyed by email address, with the display name (or the address again) as the value.
        ''' Callers check Contains before Add because Hashtable.Add throws on a duplicate key.
        ''' Enumeration order is not insertion order.
        ''' </summary>
        Public Recipients As New Collections.Hashtable()
        Private moEmail As Chilkat.Email
        Private msBody As String
        Private msSubject As String
        ''' <summary>
        ''' True sends one message per recipient, with SSO links decided per user. False sends a
        ''' single message with every recipient in To.
        ''' </summary>
        Public SendIndividual As Boolean = True
        Public sLastError As String = ""
        Private msSystemEmail As String
        ''' <summary>
        ''' When True, the From and FromAddress setters put msSystemEmail in the sender field and
        ''' move the caller's value into ReplyTo.
        ''' </summary>
        Private mbForceSystemAsFrom As Boolean
        ''' <summary>
        ''' Host label that UpdateSSOLinks replaces with the company's SSO prefix in links of the
        ''' form "//label.".
        ''' </summary>
        Private msNonSSOPrefix As String = ""
        ''' <summary>
        ''' Written into each per-recipient log row in SendMail's individual-send branch.
        ''' </summary>
        Private miEmailFlag As Short = 0
        ''' <summary>
        ''' Cached by SendMail when lCompanyKey &gt; 0 and read by SetEmailFooter, which returns
        ''' without a footer while it is Nothing. It is never reset, so it keeps the last loaded
        ''' row.
        ''' </summary>
        Private rPref As DataRow
        Private TMSettings As Config
        ''' <summary>
        ''' Set through SetHTMLBody(body, urlKey), written into every log row of the next SendMail,
        ''' then zeroed in SendMail's Finally.
        ''' </summary>
        Private urlKey As Long


        ''' <summary>
        ''' The parameter TMSettings shadows the field of the same name, so the field must be set
        ''' through Me.TMSettings.
        ''' </summary>
        Public Sub New(SystemEmail As String, ForceSystemAsFrom As Boolean, sNonSSOPrefix As String, TMSettings As Config)

            'default SMTP credentials from the AppConfig
            msSmtpServer = u.GetAppSetting("SMTPServer")
            msSmtpUserID = u.GetAppSetting("SMTPUserID")
            msSmtpPassword = u.GetAppSetting("SMTPPassword")
            msSmtpAuthMethod = u.GetAppSetting("SMTPAuthMethod")
            ' A blank SMTPPort becomes 25 through OverrideBlank; a non-numeric value makes CInt
            ' throw.
            miSmtpPort = CInt(u.OverrideBlank(u.GetAppSetting("SMTPPort"), 25, ""))
            miSmtpSSL = CShort(u.OverrideBlank(u.GetAppSetting("SMTPSSL"), 0, ""))
            ' A single Email object is created per instance and every member works on it, so body,
            ' subject, sender and attachments persist between sends on the same instance.
            moEmail = New Chilkat.Email
            msSystemEmail = SystemEmail
            mbForceSystemAsFrom = ForceSystemAsFrom
            msNonSSOPrefix = sNonSSOPrefix
            Me.TMSettings = TMSettings

        End Sub

        Public Property SMTPServer() As String
            Get
                SMTPServer = msSmtpServer
            End Get
            Set(ByVal Value As String)
                msSmtpServer = Value
            End Set
        End Property

        Public Property SMTPUserID() As String
            Get
                SMTPUserID = msSmtpUserID
            End Get
            Set(ByVal Value As String)
                msSmtpUserID = Value
            End Set
        End Property

        Public Property SMTPPassword() As String
            Get
                SMTPPassword = msSmtpPassword
            End Get
            Set(ByVal Value As String)
                msSmtpPassword = Value
            End Set
        End Property

        Public Property SMTPAuthMethod() As String
            Get
                SMTPAuthMethod = msSmtpAuthMethod
            End Get
            Set(ByVal Value As String)
                msSmtpAuthMethod = Value
            End Set
        End Property

        Public Property SMTPPort() As Integer
            Get
                SMTPPort = miSmtpPort
            End Get
            Set(ByVal Value As Integer)
                miSmtpPort = Value
            End Set
        End Property

        Public Property SMTPSSL() As Short
            Get
                SMTPSSL = miSmtpSSL
            End Get
            Set(ByVal Value As Short)
                miSmtpSSL = Value
            End Set
        End Property

        Public Property UseOAuth() As Boolean
            Get
                UseOAuth = mbUseOAuth
            End Get
            Set(ByVal Value As Boolean)
                mbUseOAuth = Value
            End Set
        End Property

        Public Property OAuthAccessToken() As String
            Get
                OAuthAccessToken = msOAuthAccessToken
            End Get
            Set(ByVal Value As String)
                msOAuthAccessToken = Value
            End Set
        End Property


        Public Property NonSSOPrefix() As String
            Get
                NonSSOPrefix = msNonSSOPrefix
            End Get
            Set(ByVal Value As String)
                msNonSSOPrefix = Value
            End Set
        End Property


        Public Property EmailFlag() As Short
            Get
                EmailFlag = miEmailFlag
            End Get
            Set(ByVal Value As Short)
                miEmailFlag = Value
            End Set
        End Property

        ''' <summary>
        ''' Replacing this object changes what SendMail sends and what every other member edits.
        ''' </summary>
        Public Property Email() As Chilkat.Email
            Get
                Email = moEmail
            End Get
            Set(ByVal Value As Chilkat.Email)
                moEmail = Value
            End Set
        End Property

        ''' <summary>
        ''' Tests only that the configured server accepts a connection, using the instance fields
        ''' rather than any company preference. Username and password are applied only when
        ''' non-empty, and the auth method is not applied.
        ''' </summary>
        Public ReadOnly Property CanConnect() As Boolean
            Get
                Dim oGlobal As New Chilkat.Global

                ' Any string unlocks the component for the 1st 30-days.
                Dim bSuccess As Boolean
                bSuccess = oGlobal.UnlockBundle("YOUR_CHILKAT_UNLOCK_CODE")


                Dim oSmtp As New Chilkat.MailMan

                oSmtp.SmtpHost = msSmtpServer
                If msSmtpUserID.Length > 0 Then
                    oSmtp.SmtpUsername = msSmtpUserID
                End If

                ' With OAuth the token replaces the password completely; the password field is
                ' left unset.
                If UseOAuth = True Then
                    oSmtp.OAuth2AccessToken = msOAuthAccessToken
                Else
                    If msSmtpPassword.Length > 0 Then
                        oSmtp.SmtpPassword = msSmtpPassword
                    End If
                End If
                oSmtp.SmtpPort = miSmtpPort
                If miSmtpSSL = 1 Then
                    oSmtp.SmtpSsl = True
                ElseIf miSmtpSSL = 2 Then
                    oSmtp.StartTLS = True
                End If

                Return oSmtp.VerifySmtpConnection()

            End Get
        End Property

        ''' <summary>
        ''' Like CanConnect, but always sets username and password (even when empty) and applies the
        ''' auth method, then calls VerifySmtpLogin, so it checks the credentials as well as the
        ''' connection.
        ''' </summary>
        Public ReadOnly Property CanLogin() As Boolean
            Get
                Dim oGlobal As New Chilkat.Global

                ' Any string unlocks the component for the 1st 30-days.
                Dim bSuccess As Boolean
                bSuccess = oGlobal.UnlockBundle("YOUR_CHILKAT_UNLOCK_CODE")


                Dim oSmtp As New Chilkat.MailMan

                oSmtp.SmtpHost = msSmtpServer
                oSmtp.SmtpUsername = msSmtpUserID
                If mbUseOAuth = True Then
                    oSmtp.OAuth2AccessToken = msOAuthAccessToken
                Else
                    oSmtp.SmtpPassword = msSmtpPassword
                End If
                oSmtp.SmtpPort = miSmtpPort
                If Len(msSmtpAuthMethod) > 0 Then
                    oSmtp.SmtpAuthMethod = msSmtpAuthMethod
                End If
                If miSmtpSSL = 1 Then
                    oSmtp.SmtpSsl = True
                ElseIf miSmtpSSL = 2 Then
                    oSmtp.StartTLS = True
                End If


                Return oSmtp.VerifySmtpLogin()

            End Get
        End Property


        ''' <summary>
        ''' Returns False when no default SMTP server is set, when a send call reports failure, or
        ''' when an exception reaches the outer Catch. Otherwise it returns True, including when
        ''' per-recipient exceptions were only logged or sending was turned off by the email option.
        ''' Recipients are not cleared afterwards.
        ''' </summary>
        Public Function SendMail(ByVal lCompanyKey As Long, Optional notificationID As String = "") As Boolean

            Dim moStackTrace As StackTrace
            Dim moStackFrame As StackFrame
            moStackTrace = New StackTrace
            ' Frame 1 is the method that called SendMail; its type and method name are logged as
            ' "TM-Type.Method" in every log row.
            moStackFrame = moStackTrace.GetFrame(1)
            Dim source As String
            source = moStackFrame.GetMethod.DeclaringType.Name & "." & moStackFrame.GetMethod.Name

            ' One ID is shared by all log rows from this call, tying together the ready, sent and
            ' failed entries.
            Dim transID As String = u.logEmailGetUniqueID()

            Dim oGlobal As New Chilkat.Global

            ' Any string unlocks the component for the 1st 30-days.
            Dim bSuccess As Boolean
            bSuccess = oGlobal.UnlockBundle("YOUR_CHILKAT_UNLOCK_CODE")


            Dim objSMTP As New Chilkat.MailMan
            Try


                Dim myEnumerator As Collections.IDictionaryEnumerator
                ' The enumerator is read exactly once, by whichever branch below runs.
                myEnumerator = Recipients.GetEnumerator()

                ' Return Nothing in a Boolean function yields False. Only the app-setting server
                ' is checked here, so a company override cannot stand in for an empty default. The
                ' Finally block still disposes the MailMan and clears urlKey.
                If Me.msSmtpServer.Length = 0 Then
                    Return Nothing
                End If
                objSMTP.SmtpHost = Me.msSmtpServer
                If Me.msSmtpUserID.Length > 0 Then
                    objSMTP.SmtpUsername = Me.msSmtpUserID
                End If

                If msSmtpPassword.Length > 0 Then
                    objSMTP.SmtpPassword = Me.msSmtpPassword
                End If

                If Len(msSmtpAuthMethod) > 0 Then
                    objSMTP.SmtpAuthMethod = Me.msSmtpAuthMethod
                End If
                objSMTP.SmtpPort = miSmtpPort
                If miSmtpSSL = 1 Then
                    objSMTP.SmtpSsl = True
                ElseIf miSmtpSSL = 2 Then
                    objSMTP.StartTLS = True
                End If


                'Chilkat does not handle line breaks well, 
                'This will cause the email body (especially HTML enabled) to be wrapped and not display
                'line breaks properly.  Replace them with HTML tags
                If moEmail.GetPlainTextBody IsNot Nothing AndAlso Not moEmail.HasHtmlBody Then
                    ' This runs only when there is no HTML body; for example "a" CRLF "b" becomes
                    ' "a<br>b", while a bare LF is left as it is.
                    moEmail.SetHtmlBody(moEmail.GetPlainTextBody.Replace(vbCrLf, "<br>"))
                End If


                'Check the company associated with the Item
                'to see if overrides are supplied
                If lCompanyKey > 0 Then
                    ' This row also becomes rPref for SetEmailFooter. When lCompanyKey <= 0 the
                    ' step is skipped and rPref keeps whatever an earlier call loaded.
                    d.RemoveParameters()
                    d.AddParameter("@CompanyKey", lCompanyKey, 0, 0)
                    rPref = d.ExecuteDataRow("sptPreferenceGet")
                    ' Overrides apply only when the company names its own server; then host, user
                    ' and auth method are all replaced, even with blank values.
                    If u.OverrideNull(rPref("SMTPServer")).Length > 0 Then
                        objSMTP.SmtpHost = u.OverrideNull(rPref("SMTPServer"))
                        objSMTP.SmtpUsername = u.OverrideNull(rPref("SMTPUserID"))
                        objSMTP.SmtpAuthMethod = u.OverrideNull(rPref("SMTPAuthMethod"))
                        ' The auth method chooses the credential: "OFFICE 365 OAUTH" and "GOOGLE
                        ' OAUTH" each get a token from their own token class. Any other value uses
                        ' the decrypted preference password, which is set only if non-empty;
                        ' otherwise the app-setting password set above remains.
                        If u.OverrideNull(rPref("SMTPAuthMethod")) = "OFFICE 365 OAUTH" Then
                            mbUseOAuth = True
                            Dim oOffice365SMTPToken As New Office365SMTPToken(lCompanyKey, Common.BuildConnString(TMSettings.DBServer, TMSettings.DBDatabase, TMSettings.DBUserID, TMSettings.DBPassword))
                            If oOffice365SMTPToken IsNot Nothing Then
                                objSMTP.OAuth2AccessToken = u.OverrideNull(oOffice365SMTPToken.authToken, "")
                            End If
                        ElseIf u.OverrideNull(rPref("SMTPAuthMethod")) = "GOOGLE OAUTH" Then
                            Dim oGoogleSMTPToken As New GoogleSMTPToken(Me.TMSettings, Common.BuildConnString(TMSettings.DBServer, TMSettings.DBDatabase, TMSettings.DBUserID, TMSettings.DBPassword), lCompanyKey)
                            If oGoogleSMTPToken IsNot Nothing Then
                                objSMTP.OAuth2AccessToken = u.OverrideNull(oGoogleSMTPToken.authToken, "")
                            End If
                        Else
                            ' The preference password is stored encrypted and decrypted here with
                            ' Utilities.Decrypt.
                            If u.Decrypt(u.OverrideNull(rPref("SMTPPassword")), True, False).Length > 0 Then
                                objSMTP.SmtpPassword = u.Decrypt(u.OverrideNull(rPref("SMTPPassword")), True, False)
                            End If
                        End If

                        ' Both SSL flags are cleared first so the app-setting mode cannot leak
                        ' into the company's: app SMTPSSL=1 with a preference SMTPSSL of 0 ends
                        ' with both off.
                        objSMTP.SmtpPort = CInt(u.OverrideNull(rPref("SMTPPort"), 25))
                        objSMTP.SmtpSsl = False
                        objSMTP.StartTLS = False
                        If u.OverrideNull(rPref("SMTPSSL"), 0) = 1 Then
                            objSMTP.SmtpSsl = True
                        ElseIf u.OverrideNull(rPref("SMTPSSL"), 0) = 2 Then
                            objSMTP.StartTLS = True
                        End If
                    End If
                End If

                ' The footer is added once, before the recipient loop, so the body snapshot taken
                ' for per-recipient resets already includes it.
                SetEmailFooter(lCompanyKey) 'Adds the emailfooter to the email

                moEmail.AddHeaderField("content-transfer-encoding", "base64")


                ' sptEmailOptionGet's return value sets these: 1 means store without sending, 2
                ' means send and store, and anything else (or no notificationID) means send only.
                Dim EmailPermissionSend As Integer = 1
                Dim EmailPermissionStore As Integer = 0

                If notificationID.Length > 0 Then
                    d.RemoveParameters()
                    d.AddParameter("@CompanyKey", lCompanyKey, 0, 0)
                    d.AddParameter("@NotificationID", notificationID, 0, 0)
                    d.ExecNonQuery("sptEmailOptionGet")

                    Select Case d.ReturnValue
                        Case 1
                            'Disable email
                            EmailPermissionSend = 0
                            EmailPermissionStore = 1
                        Case 2
                            'Disable notification
                            EmailPermissionStore = 1
                    End Select
                End If

                If Me.SendIndividual = True Then 'send each email individually
                    Dim sOriginalBody As String = moEmail.Body
                    While myEnumerator.MoveNext
                        ' Chilkat's AddTo takes the friendly name first, so the hashtable value is
                        ' the display name and the key is the address.
                        moEmail.AddTo(myEnumerator.Value, myEnumerator.Key) 'Add the email recipient to the address list
                        If moEmail.Body <> sOriginalBody Then moEmail.SetHtmlBody(sOriginalBody)
                        UpdateSSOLinks(lCompanyKey, myEnumerator.Key)

                        If EmailPermissionSend = 1 Then 'Send Email
                            Try
                                ' A non-blank SMTPQueuePath hands the message to SendQ2 for that
                                ' queue directory instead of connecting to the server directly.
                                If u.OverrideBlank(u.GetAppSetting("SMTPQueuePath")).Length > 0 Then
                                    ' Each recipient gets a "ready" row, then either the error
                                    ' text or a success row.
                                    u.logEmailToDB(transID, lCompanyKey, 0, Me.FromAddress.ToString(), moEmail.GetToAddr(0).ToString(), moEmail.Subject.ToString(), moEmail.Body.ToString(), "TM-" & source, "Email ready to send-SMTPQueuePath", d, objSMTP.SmtpHost, "", Me.miEmailFlag, EmailPermissionSend, EmailPermissionStore, urlKey)
                                    If objSMTP.SendQ2(moEmail, u.GetAppSetting("SMTPQueuePath")) = False Then
                                        LogError("SMTP.SendMail(1): " & objSMTP.LastErrorText & ":" & moEmail.LastErrorText, lCompanyKey)
                                        u.ErrorAdd(objSMTP.LastErrorText)
                                        u.logEmailToDB(transID, lCompanyKey, 0, Me.FromAddress.ToString(), moEmail.GetToAddr(0).ToString(), moEmail.Subject.ToString(), moEmail.Body.ToString(), "TM-" & source, objSMTP.LastErrorText & ":" & moEmail.LastErrorText, d, objSMTP.SmtpHost, "", Me.miEmailFlag, EmailPermissionSend, EmailPermissionStore, urlKey)
                                        ' A failed send ends SendMail with False at once;
                                        ' recipients already processed were sent, and the rest are
                                        ' skipped.
                                        moEmail.ClearTo()
                                        Return False
                                    End If
                                    u.logEmailToDB(transID, lCompanyKey, 0, Me.FromAddress.ToString(), moEmail.GetToAddr(0).ToString(), moEmail.Subject.ToString(), moEmail.Body.ToString(), "TM-" & source, "Email successfully sent-SMTPQueuePath", d, objSMTP.SmtpHost, "", Me.miEmailFlag, EmailPermissionSend, EmailPermissionStore, urlKey)

                                Else
                                    u.logEmailToDB(transID, lCompanyKey, 0, Me.FromAddress.ToString(), moEmail.GetToAddr(0).ToString(), moEmail.Subject.ToString(), moEmail.Body.ToString(), "TM-" & source, "Email ready to send", d, objSMTP.SmtpHost, "", Me.miEmailFlag, EmailPermissionSend, EmailPermissionStore, urlKey)
                                    If objSMTP.SendEmail(moEmail) = False Then
                                        LogError("SMTP.SendMail(2): " & objSMTP.LastErrorText & ":" & moEmail.LastErrorText, lCompanyKey)
                                        u.ErrorAdd(objSMTP.LastErrorText)
                                        u.logEmailToDB(transID, lCompanyKey, 0, Me.FromAddress.ToString(), moEmail.GetToAddr(0).ToString(), moEmail.Subject.ToString(), moEmail.Body.ToString(), "TM-" & source, objSMTP.LastErrorText & ":" & moEmail.LastErrorText, d, objSMTP.SmtpHost, "", Me.miEmailFlag, EmailPermissionSend, EmailPermissionStore, urlKey)
                                        moEmail.ClearTo()
                                        Return False
                                    End If
                                    u.logEmailToDB(transID, lCompanyKey, 0, Me.FromAddress.ToString(), moEmail.GetToAddr(0).ToString(), moEmail.Subject.ToString(), moEmail.Body.ToString(), "TM-" & source, "Email successfully sent", d, objSMTP.SmtpHost, "", Me.miEmailFlag, EmailPermissionSend, EmailPermissionStore, urlKey)
                                End If

                            Catch ex As Exception
                                ' Exceptions here are logged and the loop moves on to the next
                                ' recipient, so SendMail can still return True.
                                LogError("SMTP.SendMail(3): An error has occurred during send: " & ex.Message, lCompanyKey)
                                u.ErrorAdd("An error has occurred during send: " & ex.Message)
                            Finally
                                moEmail.ClearTo() 'Clear the Address from the email object for the next round of send.
                            End Try
                        Else
                            ' With sending turned off, the recipient is only logged and cleared;
                            ' nothing is sent.
                            u.logEmailToDB(transID, lCompanyKey, 0, Me.FromAddress.ToString(), moEmail.GetToAddr(0).ToString(), moEmail.Subject.ToString(), moEmail.Body.ToString(), "TM-" & source, "Notification sent", d, objSMTP.SmtpHost, "", Me.miEmailFlag, EmailPermissionSend, EmailPermissionStore, urlKey)
                            moEmail.ClearTo()
                        End If
                    End While

                Else ' all recipients will be listed in the TO field
                    ' The rewrite runs once, without a recipient, so no per-user SSO opt-out is
                    ' checked in this branch.
                    UpdateSSOLinks(lCompanyKey)
                    If EmailPermissionSend = 1 Then 'Send Email
                        Dim sAddress As String = String.Empty
                        While myEnumerator.MoveNext
                            moEmail.AddTo(myEnumerator.Value, myEnumerator.Key)
                            ' Log rows here use flag 1 and the display name, falling back to the
                            ' address through OverrideBlank.
                            u.logEmailToDB(transID, lCompanyKey, 0, Me.FromAddress.ToString(), u.OverrideBlank(myEnumerator.Value, myEnumerator.Key), moEmail.Subject.ToString(), moEmail.Body.ToString(), "TM-" & source, "Email ready to send-TO multiple addresses", d, objSMTP.SmtpHost, "", 1, EmailPermissionSend, EmailPermissionStore, urlKey)
                            sAddress = sAddress + myEnumerator.Key + ","
                        End While
                        ' Tells MailMan to send one message with every address in To rather than
                        ' one message per address.
                        objSMTP.SendIndividual = False 'send as a single email with all recipients listed in the TO: field
                        If objSMTP.SendEmail(moEmail) Then
                            ' The success row records only the first To address, with flag 0.
                            u.logEmailToDB(transID, lCompanyKey, 0, Me.FromAddress.ToString(), moEmail.GetToAddr(0).ToString(), moEmail.Subject.ToString(), moEmail.Body.ToString(), "TM-" & source, "Email successfully sent", d, objSMTP.SmtpHost, "", 0, EmailPermissionSend, EmailPermissionStore, urlKey)
                            Return True
                        Else
                            LogError("SMTP.SendMail(4)" & objSMTP.LastErrorText & ":" & moEmail.LastErrorText, lCompanyKey)
                            u.logEmailToDB(transID, lCompanyKey, 0, Me.FromAddress.ToString(), moEmail.GetToAddr(0).ToString(), moEmail.Subject.ToString(), moEmail.Body.ToString(), "TM-" & source, objSMTP.LastErrorText & ":" & moEmail.LastErrorText, d, objSMTP.SmtpHost, "", 0, EmailPermissionSend, EmailPermissionStore, urlKey)
                            Return False
                        End If

                    Else
                        ' With sending turned off, one "Notification Sent" row is written per
                        ' recipient using the hashtable value, and no message is built.
                        While myEnumerator.MoveNext
                            u.logEmailToDB(transID, lCompanyKey, 0, Me.FromAddress.ToString(), myEnumerator.Value, moEmail.Subject.ToString(), moEmail.Body.ToString(), "TM-" & source, "Notification Sent", d, objSMTP.SmtpHost, "", 0, EmailPermissionSend, EmailPermissionStore, urlKey)
                        End While
                    End If

                End If


            Catch ex As Exception
                LogError("SMTP.SendMail(5): " & ex.Message & vbCrLf & ex.StackTrace.ToString, lCompanyKey)
                Return False

            Finally
                ' Runs on every exit path, including the early returns, so urlKey applies to only
                ' one send.
                urlKey = 0
                objSMTP.Dispose()
                objSMTP = Nothing
            End Try
            Return True
        End Function


        Public Function AddTo(ByVal Email As String, Optional ByVal DisplayName As String = "") As Boolean
            If Email Is Nothing Then Return False
            If IsDBNull(Email) Then Return False
            Dim TestEmail As String = Email
            If DisplayName Is Nothing Then DisplayName = ""
            If IsDBNull(DisplayName) Then DisplayName = ""
            If TestEmail.Length < 5 Then Return False
            If TestEmail.IndexOf(".") = -1 Or TestEmail.IndexOf("@") = -1 Then
                Return False
            ElseIf TestEmail.LastIndexOf(".") < TestEmail.LastIndexOf("@") Then
                Return False
            Else
                If Recipients.Contains(TestEmail) = False Then
                    If DisplayName.Length = 0 Then
                        Recipients.Add(TestEmail, TestEmail)
                    Else
                        Recipients.Add(TestEmail, DisplayName)
                    End If

                End If
            End If
            Return True

        End Function

        Public Function AddMultipleTo(ByVal Emails As String) As Boolean
            Emails = Replace(Emails, ",", ";")
            Dim Addresses() As String
            Dim Counter As Short
            Addresses = Emails.Split(";")
            For Counter = 0 To Addresses.Length - 1
                If u.ValidateEMail(Addresses(Counter), "") Then
                    AddMultipleTo = True
                    If Recipients.Contains(Addresses(Counter)) = False Then
                        Recipients.Add(Addresses(Counter), Addresses(Counter))
                    End If
                End If
            Next
        End Function

        ''' <summary>
        ''' Stores urlKey for the log rows of the next SendMail.
        ''' </summary>
        Public Sub SetHTMLBody(ByVal BodyHTML As String, ByVal urlKey As Long)
            Me.urlKey = urlKey
            SetHTMLBody(BodyHTML)
        End Sub

        Public Sub SetHTMLBody(ByVal BodyHTML As String)
            moEmail.SetHtmlBody(BodyHTML)
        End Sub

        ''' <summary>
        ''' All four branches set bisNotifications to True, so whether a footer is added rests on
        ''' lCompanyKey, the DAL connection string, rPref and a non-blank EmailFooter.
        ''' </summary>
        Public Sub SetEmailFooter(lCompanyKey As Long)
            Dim sTextBody As String = moEmail.Body
            Dim bisNotifications As Boolean = False
            Dim footerdata As String = String.Empty
            Dim sFooter As String = String.Empty
            Dim bHTML As Boolean
            bHTML = moEmail.HasHtmlBody

            If sTextBody.Contains("comment on this Diary item [") = True Then
                bisNotifications = True
            ElseIf sTextBody.Contains("comment on this Activity item [") = True Then
                bisNotifications = True
            ElseIf sTextBody.Contains("comment on this To Do item [") = True Then
                bisNotifications = True
            Else
                bisNotifications = True
            End If

            If lCompanyKey > 0 And bisNotifications Then

                If d.Connection.ConnectionString = "" Then
                    Return
                End If

                ' rPref is loaded only by SendMail, so a direct call before any company send
                ' returns here.
                If rPref Is Nothing Then
                    Return
                End If

                If u.OverrideBlank(rPref("EmailFooter"), "") = "" Then
                    Return
                End If


                footerdata = rPref("EmailFooter")


                ' For HTML bodies, CR becomes "<br />" and LF is dropped: "L1" CRLF "L2" becomes
                ' "L1<br />L2". The result is appended after three breaks in an 8px Arial block.
                ' Plain bodies get the raw footer appended and are set as a text/html body.
                If bHTML = True Then
                    footerdata = footerdata.Replace(vbCr, "<br />")
                    footerdata = footerdata.Replace(vbLf, "")
                    sFooter = "<br /><br /><br /><div P {text-align: justify} >" &
                            "<font style=""font-family:Arial;font-size:8px;"">"

                    sFooter = sFooter & footerdata & "</font></div>"

                    moEmail.SetHtmlBody(sTextBody & sFooter)
                Else
                    moEmail.SetTextBody(sTextBody & footerdata, "text/html; charset=UTF-8")
                End If
            End If
        End Sub


        ''' <summary>
        ''' Built from the Utilities error list that SendMail fills through ErrorAdd; LogError
        ''' writes only to its file and adds nothing here.
        ''' </summary>
        Public ReadOnly Property LastError() As String
            Get
                LastError = u.ErrorGetHTML(True)
            End Get
        End Property

        Public Property Body() As String
            Get
                Body = moEmail.Body
            End Get
            Set(ByVal Value As String)
                moEmail.Body = Value
            End Set
        End Property

        Public Sub ReplaceText(ByVal StringToFind As String, ByVal ReplacementValue As String)
            ' The pattern is registered on the Email object rather than applied to Body here.
            moEmail.SetReplacePattern(StringToFind, ReplacementValue)
        End Sub

        Public Function AltTextBody(ByVal BodyText As String)
            moEmail.AddPlainTextAlternativeBody(BodyText)

        End Function

        ''' <summary>
        ''' An empty value falls back to the system address. When mbForceSystemAsFrom is set, the
        ''' system address becomes From and the caller's value becomes ReplyTo.
        ''' </summary>
        Public Property From() As String
            Get
                From = moEmail.From
            End Get
            Set(ByVal Value As String)
                If Len(Value) = 0 Then
                    moEmail.From = msSystemEmail
                Else
                    If mbForceSystemAsFrom = True Then
                        moEmail.From = msSystemEmail
                        moEmail.ReplyTo = Value
                    Else
                        moEmail.From = Value
                    End If
                End If
            End Set
        End Property

        Public Property ReplyTo() As String
            Get
                ReplyTo = moEmail.ReplyTo
            End Get
            Set(ByVal Value As String)
                moEmail.ReplyTo = Value
            End Set
        End Property

        ''' <summary>
        ''' Writes straight to the Email object, so mbForceSystemAsFrom is not applied here.
        ''' </summary>
        Public Function SetFrom(ByVal email As String, ByVal name As String)

            moEmail.FromAddress = email
            moEmail.FromName = name

        End Function

        ''' <summary>
        ''' Unlike From, there is no empty-value fallback: with forcing off, an empty value sets an
        ''' empty sender address.
        ''' </summary>
        Public Property FromAddress() As String
            Get
                FromAddress = moEmail.FromAddress
            End Get
            Set(ByVal Value As String)
                If mbForceSystemAsFrom = True Then
                    moEmail.FromAddress = msSystemEmail
                    moEmail.ReplyTo = Value
                Else
                    moEmail.FromAddress = Value
                End If
            End Set
        End Property

        Public Property FromName() As String
            Get
                FromName = moEmail.FromName
            End Get
            Set(ByVal Value As String)
                moEmail.FromName = Value
            End Set
        End Property

        Public Property Subject() As String
            Get
                Subject = moEmail.Subject
            End Get
            Set(ByVal Value As String)
                moEmail.Subject = Value
            End Set
        End Property

        Public Function AddDataAttachment(ByVal FileName As String, ByVal Data() As Byte) As Boolean

            moEmail.AddDataAttachment(FileName, Data)
            Return True

        End Function

        ''' <summary>
        ''' Attaches the file at FilePath under its own name.
        ''' </summary>
        Public Function AddAttachment(ByVal FilePath As String) As Boolean
            ' Reads the whole file into memory; a missing or unreadable file makes ReadAllBytes
            ' throw to the caller.
            Return AddDataAttachment(IO.Path.GetFileName(FilePath), IO.File.ReadAllBytes(FilePath))
        End Function

        ''' <summary>
        ''' Appends a block to MessagesEmailErrors.txt in the application base folder, giving time,
        ''' company key, message, subject, sender and first To address. Write failures are caught,
        ''' so logging never throws out of a send.
        ''' </summary>
        Private Sub LogError(ByVal msg As String, ByVal companyKey As Long, Optional ByVal ForceWrite As Boolean = False)
            Dim sMessage As String = vbCrLf & "Time: " & Now & vbCrLf
            sMessage &= "Company Key: " & companyKey.ToString & vbCrLf
            sMessage &= "Email Error: " & msg & vbCrLf
            If Not IsNothing(moEmail) Then
                sMessage &= "Subject: " & moEmail.Subject & vbCrLf
                sMessage &= "From: " & moEmail.FromAddress & vbCrLf
                sMessage &= "To: " & moEmail.GetToAddr(0).ToString & vbCrLf
            End If
            Try
                Dim sw As New System.IO.StreamWriter(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesEmailErrors.txt", True)
                Try
                    sw.WriteLine(sMessage)
                    sw.Close() 'Close file
                Catch e As Exception 'Error writing to file
                    sMessage &= e.Message
                Finally
                    sw = Nothing
                End Try

            Catch e As Exception
                sMessage &= e.Message
            End Try
        End Sub

        ''' <summary>
        ''' Rewrites SSO links unless the AdminSite setting is non-zero. Rewriting needs both the
        ''' company's SSOURLPrefix and msNonSSOPrefix to be non-empty. With prefixes "app" and
        ''' "sso", text "//app." becomes "//sso.".
        ''' </summary>
        Private Sub UpdateSSOLinks(companyKey As Long, Optional recipient As String = "")

            If u.OverrideBlank(u.GetAppSetting("AdminSite"), 0, "") <> 0 Then
                Exit Sub
            End If

            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey, 0, 0)
            Dim drPref As DataRow
            drPref = d.ExecuteDataRow("sptPreferenceGet")
            If drPref IsNot Nothing Then
                Dim prefix As String = u.OverrideNull(drPref("SSOURLPrefix"))
                If prefix.Length > 0 And msNonSSOPrefix.Length > 0 Then
                    ' With a recipient, the body is rewritten only if that user is found by email
                    ' and SSOAuthenticationOff is not 1; an unknown user leaves the body as it is.
                    If recipient.Length > 0 Then
                        'workaround to handle duplicate UUs in company dbs
                        'we need to query against the user by email
                        d.RemoveParameters()
                        d.AddParameter("@Email", SqlDbType.VarChar, recipient)
                        d.AddParameter("@CompanyKey", SqlDbType.Int, companyKey)
                        Dim drEmailRecipient As DataRow = d.ExecuteDataRow("sptUserGetByEmail")
                        If drEmailRecipient IsNot Nothing Then
                            '1 = true for SSOAuthenticationOff
                            If u.OverrideNull(drEmailRecipient("SSOAuthenticationOff"), 0) = 1 Then
                                Exit Sub
                            Else
                                ' The result is stored as the HTML body even if the message had
                                ' only a plain-text body.
                                moEmail.SetHtmlBody(moEmail.Body.Replace("//" & msNonSSOPrefix & ".", "//" & prefix & "."))
                            End If
                        End If
                    Else
                        moEmail.SetHtmlBody(moEmail.Body.Replace("//" & msNonSSOPrefix & ".", "//" & prefix & "."))
                    End If
                End If
            End If
        End Sub
    End Class
End Namespace
