Imports System.Data
Imports System.Web
Imports System.IO
Imports com.TheSilentGroup.Fluorine

Namespace Support
''' <summary>
''' Builds HTML email bodies by fetching a server-rendered design page over HTTP, inlining its CSS
''' with PreMailer, and handing the result to an SMTP wrapper configured from the site and company
''' settings. The constructor reads the user's language and then calls init, which calls clearAll to
''' build the mail object, so nothing can be sent before construction finishes. processEmailPage can
''' save email data to the database, encrypts the page parameters into a short link, fetches that
''' link and sets the mail body. It can also keep the page in an in-memory store so that sendMail
''' can send it again later. Most other members pass straight through to the mail object, and
''' localizeSubject translates pipe-delimited subjects using a strings file cached for each email
''' type. Failures are recorded in the database and appended to a text file.
''' </summary>
Public Class EmailV2
    Private connectionString As String
    Private d As DAL
    Private u As New Utilities
    Private jsonSer As New WelneLio.Framework.Converters.WJsonSerializer
    ''' <summary>
    ''' Starts as "EN" and is replaced by the user's LanguageID in init; any value other than "EN"
    ''' makes localizeSubject load a translation file.
    ''' </summary>
    Private langID As String = "EN"
    Private mail As SMTP
    Private companyKey As Long
    Private userKey As Long
    Private currentHTML As String
    ''' <summary>
    ''' Maps the string ids "1", "2", … to inlined page HTML, and urlKeys holds the link key for
    ''' each id; both are cleared only by clearAll(True).
    ''' </summary>
    Private emailStorage As New Hashtable
    Private urlKeys As New ASObject
    Private companySettings As CompanySettings
    Private TMSettings As Config
    Private siteID As String = ""
    Private publicSiteAddress As String = ""
    Private _lastEmailURL As String = ""
    Private _lastEmailKey As Long
    ''' <summary>
    ''' Cached translation strings, together with the email type name they were loaded for, so
    ''' translate reloads only when the type changes.
    ''' </summary>
    Private trans As ASObject
    Private transActionID As String = ""

    Public Enum EmailType
        CalendarReminders = 10
        ScheduledReports = 20
        CreditCardError = 30
        Import = 40
        Diary = 50
        DiaryError = 51
        DiaryPOPError = 52
        Notifications = 60
    End Enum

    ''' <summary>
    ''' Unknown types return an empty name, which makes processEmailPage skip the fetch and return
    ''' 0.
    ''' </summary>
    Private Function getPageName(ByVal type As EmailType) As String
        Select Case type
            Case EmailType.CalendarReminders
                Return "TM_calendar_reminders.aspx"
            Case EmailType.ScheduledReports
                Return "TM_scheduled_reports.aspx"
            Case EmailType.CreditCardError
                Return "TM_credit_card_error.aspx"
            Case EmailType.Import
                Return "TM_import.aspx"
            Case EmailType.Diary
                Return "activity.aspx"
            Case EmailType.DiaryError
                Return "TM_diary_error.aspx"
            Case EmailType.DiaryPOPError
                Return "TM_diary_pop_error.aspx"
            Case EmailType.Notifications
                Return "TM_notifications.aspx"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Both settings objects must be non-null, because init goes on to clearAll, which reads them
    ''' at once.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal companySettings As CompanySettings, ByVal TMSettings As Config, ByVal companyKey As Long, ByVal userKey As Long)
        Me.companySettings = companySettings
        Me.TMSettings = TMSettings
        Me.connectionString = connectionString
        d = New DAL(connectionString)
        Me.companyKey = companyKey
        Me.userKey = userKey
        init()
    End Sub

    ''' <summary>
    ''' When userKey is 0 or less, no user row is read and the language stays "EN".
    ''' </summary>
    Public Sub init()
        'create the mail object with company's system email as default (if specified)
        Dim dr As DataRow
        If userKey > 0 Then
            d.RemoveParameters()
            d.AddParameter("@UserKey", SqlDbType.Int, userKey)
            dr = d.ExecuteDataRow("sptUserGet")
        End If
        If Not dr Is Nothing Then
            langID = u.OverrideNull(dr("LanguageID"), "EN")
        Else
            langID = "EN"
        End If
        clearAll()
    End Sub

    ''' <summary>
    ''' Always replaces the mail object, so recipients, subject, sender and body set earlier are
    ''' dropped; stored pages survive unless clearStoredEmails is True.
    ''' </summary>
    Public Sub clearAll(Optional ByVal clearStoredEmails As Boolean = False)
        mail = New SMTP(companySettings.SystemEmail(companyKey, "do-not-reply@mailer.example"), companySettings.ForceSystemAsFrom(companyKey), TMSettings.NonSSOPrefix, TMSettings)
        With mail
            .d = d
            .SMTPServer = TMSettings.SMTPServer
            .SMTPUserID = TMSettings.SMTPUserID
            .SMTPPassword = TMSettings.SMTPPassword
            .SMTPAuthMethod = TMSettings.SMTPAuthMethod
            .SMTPPort = TMSettings.SMTPPort
            .SMTPSSL = TMSettings.SMTPSSL
        End With
        siteID = TMSettings.SiteID
        publicSiteAddress = TMSettings.WebPublicSiteAddress

        If clearStoredEmails = True Then
            currentHTML = ""
            emailStorage.Clear()
            urlKeys.Clear()
        End If
    End Sub

    ReadOnly Property lastEmailURL() As String
        Get
            Return _lastEmailURL
        End Get
    End Property

    ReadOnly Property lastEmailKey() As Long
        Get
            Return _lastEmailKey
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 on failure, 1 on success without storage, or the storage id (1 or more) when
    ''' storePage is True.
    ''' </summary>
    Public Function processEmailPage(ByVal type As EmailType, Optional ByVal key As Long = 0, Optional ByVal io As ASObject = Nothing, Optional ByVal storePage As Boolean = False, Optional ByVal emailData As ASObject = Nothing) As Integer

        Dim url As String = ""
        ' Local sites serve the designs from the root, and other sites serve them under the
        ' "platinum/" path.
        If siteID = "localhost" Then
            url = u.EndsWith(publicSiteAddress, "/") & "emailV2/emailDesigns/"
        Else
            url = u.EndsWith(publicSiteAddress, "/") & "platinum/emailV2/emailDesigns/"
        End If

        Dim toReturn As Long
        Dim emailDataStr As String = ""
        ' The email data is stored first so that its new key can be carried into the page
        ' parameters; a positive key becomes lastEmailKey, and io is created if needed to hold it
        ' as "_emailKey". Without emailData, lastEmailKey keeps its previous value.
        If Not emailData Is Nothing Then
            emailDataStr = u.OverrideBlank(jsonSer.SerializeASObject(emailData, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"))
            d.RemoveParameters()
            d.AddParameter("@EmailData", emailDataStr, 0, 0)
            d.ExecNonQuery("sptEmailDataInsert")
            toReturn = d.ReturnValue
            If toReturn > 0 Then
                If io Is Nothing Then
                    io = New ASObject
                End If
                _lastEmailKey = toReturn
                io("_emailKey") = toReturn
            End If
        End If

        Dim pageName As String = getPageName(type)
        If pageName.Length > 0 Then
            'grab the raw page HTML
            Dim fullURL As String = url & pageName & "?QS=" & u.Encrypt("k=" & key & "&io=" & u.OverrideBlank(jsonSer.SerializeASObject(io, "yyyy'-'MM'-'dd'T'HH':'mm':'ss")), True, False) & "&a=" & u.getEncryptedAuthToken(userKey, companyKey, 5, "")
            Dim shortURL As String = ""

            Try

                Dim f As New Functions(connectionString)
                ' The full URL is registered as a short link that expires one hour from now in
                ' UTC; the short link, not the full URL, is what gets fetched.
                shortURL = f.insertUrl(TMSettings, companyKey, userKey, fullURL, Now.ToUniversalTime().AddHours(1))
                ' The link key is the text after "link=": for "...?link=XYZ", Substring(pos + 5)
                ' gives "XYZ", which is then decrypted. If decryption fails, linkKey stays 0.
                Dim pos As Integer = shortURL.IndexOf("link=")
                Dim linkKey As Long
                If pos >= 0 And shortURL.Length >= (pos + 4) Then
                    Dim rawLinkKey As String = shortURL.Substring(pos + 5)
                    If rawLinkKey.Length > 0 Then
                        Try
                            linkKey = u.Decrypt(rawLinkKey, True, False)
                        Catch ex As Exception
                        End Try
                    End If
                End If

                Dim pageHTML As String = ""

                ' A failed fetch is tried once more; a second failure goes to the outer Catch and
                ' is logged.
                Try
                    pageHTML = WelneLio.Framework.HTTPService.Send(shortURL, "", WelneLio.Framework.HTTPService.HTTPMethod.HTTP_GET, "", "", False, "", "", False, True, True, True)
                Catch ex As Exception
                    'try again
                    pageHTML = WelneLio.Framework.HTTPService.Send(shortURL, "", WelneLio.Framework.HTTPService.HTTPMethod.HTTP_GET, "", "", False, "", "", False, True, True, True)
                End Try

                Dim bUri As New System.Uri(url)
                ' Records the full, unshortened URL before the CSS is inlined.
                _lastEmailURL = fullURL
                ' The design folder URL is the base against which relative stylesheet references
                ' in the page are resolved.
                Dim result As PreMailer.Net.InlineResult = PreMailer.Net.PreMailer.MoveCssInline(bUri, pageHTML, False, Nothing, Nothing, False, False)


                ' An empty inlined result falls through to logError("") and returns 0.
                If result.Html.Length > 0 Then
                    currentHTML = result.Html
                    mail.SetHTMLBody(currentHTML, linkKey)
                    If storePage = True Then
                        'store the page & return the id
                        Dim id As Integer = emailStorage.Count + 1
                        emailStorage(id.ToString()) = currentHTML
                        urlKeys(id.ToString()) = linkKey
                        Return id
                    End If
                    'else return 1 for success
                    Return 1
                End If

            Catch ex As Exception
                ' Saves both URLs, the email data and the exception to the database before writing
                ' to the error file.
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", companyKey, 0, 0)
                d.AddParameter("@UserKey", userKey, 0, 0)
                d.AddParameter("@FullURL", fullURL, 0, 0)
                d.AddParameter("@ShortURL", shortURL, 0, 0)
                d.AddParameter("@EmailData", emailDataStr, 0, 0)
                d.AddParameter("@ErrorMessage", ex.Message, 0, 0)
                d.AddParameter("@ErrorStackTrace", ex.StackTrace, 0, 0)
                d.ExecNonQuery("sptEmailErrorInsert")
                logError(ex.Message & "::" & ex.StackTrace)
                Return 0
            End Try
        End If
        logError("")
        Return 0
    End Function

    ''' <summary>
    ''' Logs first to the database and then to MessagesEmailErrors.txt in the application base
    ''' folder; failures in either step are swallowed so that logging never throws.
    ''' </summary>
    Private Sub logError(ByVal msg As String)

        Try
            Dim m As New StackTrace
            ' Frame 0 is logError and frame 1 is processEmailPage, so frame 2 names the method
            ' that called processEmailPage.
            u.logEmailToDB(u.logEmailGetUniqueID(), companyKey, userKey, mail.FromAddress, "", mail.Subject, "Error Processing Email Page: " & msg, m.GetFrame(2).GetMethod().DeclaringType.Name & "." & m.GetFrame(2).GetMethod().Name, "Error Processing Email Page", d, mail.SMTPServer, "", 0, 1, 0, 0)
        Catch ex As Exception
        End Try

        Dim msg2 As String = vbCrLf & "Time: " & Now & vbCrLf

        msg2 &= "Company Key: " & companyKey.ToString & vbCrLf
        msg2 &= "Email Error: " & msg & vbCrLf

        If Not IsNothing(mail) Then
            msg2 &= "Subject: " & mail.Subject & vbCrLf
            msg2 &= "From: " & mail.FromAddress & vbCrLf
            ' Adds one "To:" line for each recipient key.
            Dim e As IDictionaryEnumerator = recipients.GetEnumerator()
            While e.MoveNext()
                msg2 &= "To: " & e.Key & vbCrLf
            End While
        End If

        Try
            Dim s As New StreamWriter(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesEmailErrors.txt", True)
            Try

                s.WriteLine(msg2)

                s.Close()
            Catch ex As Exception
                msg2 = msg2 & ex.Message
            Finally
                s = Nothing
            End Try
        Catch ex2 As Exception
            msg2 = msg2 & ex2.Message
        End Try
    End Sub

    ''' <summary>
    ''' With an id, loads the stored HTML and link key into the body and then calls itself with an
    ''' empty id to send that body. The stored page stays as the current body afterwards.
    ''' </summary>
    Public Function sendMail(Optional ByVal notificationID As String = "", Optional ByVal entity As String = "", Optional ByVal entityKey As Long = 0, Optional ByVal id As String = "") As Boolean
        If id.Length > 0 Then
            'use a stored emailHTML page
            If emailStorage.ContainsKey(id) Then
                mail.SetHTMLBody(emailStorage(id), u.OverrideBlank(urlKeys(id), 0, ""))
                Return sendMail(notificationID, entity, entityKey, "")
            End If
        Else
            'use the current page
            Return mail.SendMail(companyKey, notificationID)
        End If
    End Function

    ReadOnly Property lastError() As String
        Get
            Return mail.LastError
        End Get
    End Property

    ReadOnly Property recipients() As Hashtable
        Get
            Return mail.Recipients
        End Get
    End Property

    Sub clearRecipients()
        mail.Recipients.Clear()
    End Sub

    Property sendIndividual() As Boolean
        Get
            Return mail.SendIndividual
        End Get
        Set(ByVal Value As Boolean)
            mail.SendIndividual = Value
        End Set
    End Property


    Public Function addTo(ByVal email As String, Optional ByVal displayName As String = "") As Boolean
        Return mail.AddTo(email, displayName)
    End Function

    Public Function addMultipleTo(ByVal emails As String) As Boolean
        Return mail.AddMultipleTo(emails)
    End Function

    Public Property from() As String
        Get
            Return mail.From
        End Get
        Set(ByVal Value As String)
            mail.From = Value
        End Set
    End Property

    Public Property replyTo() As String
        Get
            Return mail.ReplyTo
        End Get
        Set(ByVal Value As String)
            mail.ReplyTo = Value
        End Set
    End Property


    Public Function setFrom(ByVal email As String, ByVal name As String)
        mail.FromAddress = email
        mail.FromName = name
    End Function

    Public Property fromAddress() As String
        Get
            Return mail.FromAddress
        End Get
        Set(ByVal Value As String)
            mail.FromAddress = Value
        End Set
    End Property

    Public Property fromName() As String
        Get
            Return mail.FromName
        End Get
        Set(ByVal Value As String)
            mail.FromName = Value
        End Set
    End Property

    Public Property subject() As String
        Get
            Return mail.Subject
        End Get
        Set(ByVal Value As String)
            mail.Subject = Value
        End Set
    End Property

    ''' <summary>
    ''' Expects "prefix|key|English text". For "x|12|Your report", an "EN" user gets "Your report",
    ''' while other languages get the entry "S12" from the file for the type name, such as
    ''' "ScheduledReports". An empty translation, fewer than three parts or no pipe returns the
    ''' value unchanged, and a non-numeric middle part throws on conversion.
    ''' </summary>
    Public Function localizeSubject(ByVal value As String, ByVal type As EmailType) As String

        If value.IndexOf("|") >= 0 Then
            Dim arr As String() = value.Split("|")
            If arr.Length >= 3 Then
                'translate the key
                Dim key As Long = arr(1)
                Dim returnVal As String = arr(2)
                If langID = "EN" Then
                    Return returnVal
                Else
                    returnVal = translate(key, EmailType.GetName(GetType(EmailType), type))
                    If returnVal.Length > 0 Then Return returnVal
                End If
            End If
        End If

        'can't translate
        Return value
    End Function


    ''' <summary>
    ''' Returns an empty string when the key is 0 or less, when the entry is missing, or when no
    ''' strings were loaded.
    ''' </summary>
    Private Function translate(ByVal stringKey As Long, ByVal actionID As String) As String

        If trans Is Nothing OrElse transActionID <> actionID Then loadTrans(actionID)
        Dim toReturn As String = ""
        If Not trans Is Nothing Then
            If stringKey > 0 Then
                If trans("S" & stringKey.ToString) IsNot Nothing Then
                    'found a string - return this
                    toReturn = trans("S" & stringKey.ToString)
                Else
                    'missing English in language file. Just return a blank value
                End If
            Else
                'could not find key mapping in language file
            End If
        Else
            'strings not loaded
        End If

        Return toReturn
    End Function

    Private Function loadTrans(ByVal actionID As String) As String

        ' The file name joins the type name and the language, for example
        ' "EmailV2.Subjects.ScheduledReports_FR.json".
        Dim transURL As String = "https://translations.example/EmailV2.Subjects." & actionID & "_" & langID & ".json"
        Dim data As String = u.RenderPageFromDifferentDomain(transURL)
        Dim serializer As New WelneLio.Framework.Converters.WJsonSerializer
        trans = serializer.DeserializeObject(data)
        ' The type is recorded even when the load returns nothing, so translate will not retry for
        ' the same type.
        transActionID = actionID

    End Function

    Public Function addAttachment(ByVal filePath As String) As Boolean
        Return mail.AddAttachment(filePath)
    End Function

    Public Function addDataAttachment(ByVal fileName As String, ByVal data As Byte()) As Boolean
        Return mail.AddDataAttachment(fileName, data)
    End Function

End Class
End Namespace
