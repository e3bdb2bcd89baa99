Imports WelneLio.Framework.Utilities
Imports ITHit.WebDAV.Client
Imports nsoftware.IPWorksSSL
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions
Imports System.Web
Imports com.TheSilentGroup.Fluorine

Namespace Support
''' <summary>
''' Reads each company's incoming mailbox and turns every fetched message into either a reply on an
''' existing activity or a new activity. It stores the message's attachments locally or on the
''' configured remote storage, then emails the resulting note to its participants. Several fields
''' (bForceWrite, the three recipient collections, the Amazon keys, extractedProjectNumber) carry
''' state between the private helpers during one message, so calls on a single instance must not
''' overlap.
''' </summary>
Public Class DiaryEmails

    ''' <summary>
    ''' SMTP connection settings copied onto the SMTP object in SendAttachmentUploadErrorEmail.
    ''' Nothing else in this class reads them, and they keep these defaults unless the caller
    ''' assigns them.
    ''' </summary>
    Public SMTPServer As String = ""
    Public SMTPUserID As String = ""
    Public SMTPPassword As String = ""
    Public SMTPAuthMethod As String = ""
    Public SMTPPort As Integer = 25
    Public SMTPSSL As Short = 0
    ''' <summary>
    ''' Base address for callDORLEMEXWebDavService. The code joins it with a slash and
    ''' "services/webdav.aspx", so it must be set before any Box, Amazon-settings or download-link
    ''' helper runs.
    ''' </summary>
    Public PublicSiteAddress As String = ""

    ''' <summary>
    ''' Holds the text ExtractProjectKey took from between the double brackets, so that
    ''' SendErrorMessage can quote it to the sender. SendErrorMessage resets it to an empty string
    ''' after it builds an error mail.
    ''' </summary>
    Public extractedProjectNumber As String

    Private d As DAL
    Private u As New Utilities
    ''' <summary>
    ''' Recipient sets for the message being turned into a new note. ReadEmails recreates them,
    ''' GetToCc fills them, and SaveProjectNote and SaveUsers read them. They must exist before
    ''' GetToCc runs, because Contains and Add are called on them directly.
    ''' </summary>
    Private mcolTo As Collection
    Private mcolCc As Collection
    Private mcolBCc As Collection
    Private msFrom As String
    Private s As CompanySettings
    ''' <summary>
    ''' Prefixed to every line LogMessage writes, so entries from several sites sharing one log file
    ''' can be told apart.
    ''' </summary>
    Private siteID As String = ""
    ''' <summary>
    ''' Passed on to the SMTP object built in SendAttachmentUploadErrorEmail.
    ''' </summary>
    Private nonSSOPrefix As String = ""
    Private msConn As String
    Private msDatabase As String
    Private defaultWebDAVServer As String = ""
    ''' <summary>
    ''' Reset for each company in ReadEmails and passed as ForceWrite by nearly every LogMessage
    ''' call here. Turning it on for one company logs all of that company's steps, even when general
    ''' logging is off.
    ''' </summary>
    Private bForceWrite As Boolean = False
    ''' <summary>
    ''' Copied from the mail client's Server for the current company, so that
    ''' SendReadEmailsErrorMessage can name the failing server in its warning mail.
    ''' </summary>
    Private popServer As String = ""
    Private TMSettings As Config
    ''' <summary>
    ''' Time zone table handed to u.ToLocalTime in LogDiaryLastMailCheck, so the error-mail time
    ''' window is judged in the company's local time.
    ''' </summary>
    Private tzs As Hashtable
    ''' <summary>
    ''' Folder under the WebDAV server root where the DORLEMEX case creates one subfolder per
    ''' upload.
    ''' </summary>
    Private Const ATTACHMENT_FOLDER As String = "attachments"

    Public Const ACTIVITY_ENTITY_DIARY As String = "Diary"
    Public Const ACTIVITY_ENTITY_TO_DO As String = "ToDo"
    Private Const BOX_UPLOAD_URL As String = "https://upload.box.com/api/2.0/files/content"
    ''' <summary>
    ''' Separator inside the decrypted Amazon auth token. splitAccessKeys takes the text before it
    ''' as the access key and the text after it as the secret key.
    ''' </summary>
    Private Const AUTH_TOKEN_DELIMITER As String = "~~[[DORLEMEX]]~~"

    ''' <summary>
    ''' Selects which part of a message SaveAttachments stores. Attachments uses the regular
    ''' attachment list, Embedded uses the related (inline) items, and EML saves the whole message
    ''' as one .eml file.
    ''' </summary>
    Public Enum EmailFileMode
        Attachments = 1
        Embedded = 2
        EML = 3
    End Enum

    ''' <summary>
    ''' Amazon credentials used by prepareS3Request when it signs a request. SaveAttachments sets
    ''' the bucket, and splitAccessKeys sets the two keys, so both must run before prepareS3Request.
    ''' </summary>
    Private amazonBucketName As String = ""
    Private amazonAccessKey As String = ""
    Private amazonSecretAccessKey As String = ""
    ''' <summary>
    ''' Matched against the Type column returned by sptWebDavServerGet. DORLEMEX is 0, BOX_NET 1,
    ''' DROPBOX 2, MAC 3 and AMAZON 4. Any value of 100 or more is routed to the Amazon upload, with
    ''' its settings fetched from the service.
    ''' </summary>
    Private Enum ServerType
        DORLEMEX
        BOX_NET
        DROPBOX
        MAC
        AMAZON
        DORLEMEX_AMAZON_BASE = 100
    End Enum

    ''' <summary>
    ''' Amazon connection details returned by the web service for server types of 100 and above,
    ''' parsed from a pipe-separated reply.
    ''' </summary>
    Private Class DORLEMEXAmazonSettings
        Public authToken As String
        Public URL As String
        Public bucketName As String
        Public prefix As String

        ''' <summary>
        ''' Splits the reply on "|". For example, "tok|url|bkt|pre" fills authToken, URL, bucketName
        ''' and prefix in that order. With fewer than four parts, every field stays Nothing, and
        ''' extra parts after the fourth are ignored.
        ''' </summary>
        Public Sub New(settings As String)
            Dim aryTemp As String() = settings.Split("|"c)
            If aryTemp.Length >= 4 Then
                Me.authToken = aryTemp(0)
                Me.URL = aryTemp(1)
                Me.bucketName = aryTemp(2)
                Me.prefix = aryTemp(3)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Replaces every character other than letters, digits, underscore, dot and hyphen with an
    ''' underscore, then collapses repeated dots. For example, "my file (1).pdf" becomes
    ''' "my_file__1_.pdf".
    ''' </summary>
    Private Function safeFileName(ByVal fileName As String) As String
        Return replaceMultipleDots(Regex.Replace(fileName, "[^a-zA-Z0-9_.-]", "_"))
    End Function

    ''' <summary>
    ''' Swaps each ampersand for the literal text "[amp]", so "a&amp;b.pdf" becomes "a[amp]b.pdf"
    ''' and the name cannot be mistaken for a query-string separator.
    ''' </summary>
    Private Function URLsafeFileName(ByVal fileName As String) As String
        Return fileName.Replace("&", "[amp]")
    End Function

    ''' <summary>
    ''' Finds the first run of two or more dots and replaces every occurrence of a run of exactly
    ''' that length with one dot. For example, "report..pdf" becomes "report.pdf". A name without
    ''' ".." is returned unchanged.
    ''' </summary>
    Private Function replaceMultipleDots(ByVal fileName As String) As String
        Dim idx As Integer = fileName.IndexOf("..")
        If idx < 0 Then
            Return fileName
        End If

        ' Scans forward from the start of the run to the first character that is not a dot. The
        ' initial value idx + 1 is kept only if the loop never finds one.
        Dim firstNonDot As Integer = idx + 1
        For i As Integer = idx To fileName.Length - 1
            If fileName.Substring(i, 1) <> "." Then
                firstNonDot = i
                Exit For
            End If
        Next

        ' Run length is the distance between the first non-dot and the run's start. For "a...b",
        ' idx is 1 and firstNonDot is 4, so the three-dot string is replaced.
        Dim dots As Integer = firstNonDot - idx
        Dim oldSubStr As String = New String("."c, dots)
        Return fileName.Replace(oldSubStr, ".")
    End Function

    ''' <summary>
    ''' Signs a request with the bucket and keys currently held in the class fields. The
    ''' extraRequestHeaders dictionary is passed by reference, and SaveAttachments hands the same
    ''' dictionary on to AwsSigV4.PutFile.
    ''' </summary>
    Private Function prepareS3Request(requestMethod As String, serverURL As String, path As String, Optional ByRef extraRequestHeaders As Dictionary(Of String, String) = Nothing) As String
        Return AwsSigV4.PrepareRequest(requestMethod, serverURL, amazonBucketName, path, amazonAccessKey, amazonSecretAccessKey, extraRequestHeaders)
    End Function


    ''' <summary>
    ''' Creates the header dictionary on first use, and because the argument is ByRef the caller
    ''' sees the new instance. Adding a key that is already present makes Dictionary.Add throw.
    ''' </summary>
    Private Sub addRequestHeader(ByRef requestHeaders As Dictionary(Of String, String), key As String, value As String)
        If requestHeaders Is Nothing Then
            requestHeaders = New Dictionary(Of String, String)
        End If

        requestHeaders.Add(key, value)
    End Sub

    ''' <summary>
    ''' Decrypts a stored token and splits it at AUTH_TOKEN_DELIMITER into the access key (text
    ''' before) and the secret key (text after). The secret key is set only when text follows the
    ''' delimiter.
    ''' </summary>
    Private Sub splitAccessKeys(Optional tokenIn As String = "")
        tokenIn = u.Decrypt(tokenIn, True, False)
        Dim idx As Integer = tokenIn.IndexOf(AUTH_TOKEN_DELIMITER)
        If (tokenIn.Length > idx) Then
            Me.amazonAccessKey = tokenIn.Substring(0, idx)
            idx += AUTH_TOKEN_DELIMITER.Length
            If (tokenIn.Length > idx) Then
                Me.amazonSecretAccessKey = tokenIn.Substring(idx)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens a DAL on the given connection string, records the database name for the admin error
    ''' mail, and keeps the settings objects that EmailV2 and the logging code need later.
    ''' </summary>
    Public Sub New(sConn As String, ByRef oCompanySettings As CompanySettings, TMSettings As Config, defaultWebDAVServer As String, tzs As Hashtable)
        d = New DAL(sConn)
        msConn = sConn
        msDatabase = d.Connection.Database
        s = oCompanySettings
        siteID = TMSettings.SiteID
        nonSSOPrefix = TMSettings.NonSSOPrefix
        Me.defaultWebDAVServer = defaultWebDAVServer
        Me.TMSettings = TMSettings
        Me.tzs = tzs
    End Sub

    ''' <summary>
    ''' Reads the first line of LogCompanyKey.txt in the application folder. ReadEmails compares the
    ''' result with each company key to turn on forced logging. It returns 0 when the file is
    ''' missing or empty.
    ''' </summary>
    Public Function LogCompanyKey() As Long
        Dim lsf, sLine As String

        lsf = AppDomain.CurrentDomain.SetupInformation.ApplicationBase &
                  "LogCompanyKey.txt"

        Try
            ' Checking that the file exists first keeps the common case, where no company is
            ' singled out, from opening a file at all.
            If u.FileExists(lsf) Then
                Dim oFile As Object = New System.IO.StreamReader(lsf)
                sLine = oFile.ReadLine

                If sLine Is Nothing Then
                    Return 0
                End If

                oFile.Close()
            Else
                Return 0
            End If
        Catch ex As Exception

        End Try


        ' The trimmed line goes through u.OverrideBlank with 0 as the fallback before it is
        ' returned as the Long result.
        Return u.OverrideBlank(sLine.Trim, 0, "")
    End Function

    ''' <summary>
    ''' Appends one line to MessagesDiaryEmails.txt in the application folder, prefixed with the
    ''' site ID. Any failure to write is swallowed, so logging can never stop mail processing.
    ''' </summary>
    Public Sub LogMessage(ms As String, Optional ForceWrite As Boolean = False)
        Try
            ms = "Site ID: " + siteID + ". " + u.OverrideBlank(ms)

            ' Three conditions allow the write. The mere existence of an AllLogging.txt file is a
            ' switch that logs everything without a config change; ForceWrite logs one company;
            ' loggingActive comes from the config.
            If u.FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") _
                Or ForceWrite Or TMSettings.loggingActive Then
                Dim objWriter As New System.IO.StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesDiaryEmails.txt", True)
                objWriter.WriteLine(ms)
                objWriter.Close()
                objWriter = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Records the outcome of one mailbox check through sptCompanyUpdateDiaryLastMailCheck. For a
    ''' non-empty error it also logs the error and, when sendMessage is set, may mail the company
    ''' administrators.
    ''' </summary>
    Public Sub LogDiaryLastMailCheck(companyKey As Integer, diaryLastMailCount As Integer, diaryLastMailError As String, Optional sendMessage As Boolean = False)
        Dim sqlCompany As String = "select * "
        sqlCompany &= " from tCompany (nolock) " & vbCrLf
        sqlCompany = sqlCompany & " where CompanyKey = " & companyKey & vbCrLf

        d.RemoveParameters()
        Dim dr As DataRow = d.ExecuteDataRow(CommandType.Text, sqlCompany)
        Dim gmtNow As DateTime = DateTime.UtcNow
        ' Converts the current UTC time to the company's local time. The index is the company's
        ' TimeZoneIndex, then the SystemTimeZoneIndex app setting, then 35.
        Dim dateTimeCompany As DateTime = Me.u.ToLocalTime(gmtNow, Me.u.OverrideBlank(dr("TimeZoneIndex"), Me.u.OverrideBlank(Me.u.GetAppSetting("SystemTimeZoneIndex"), 35, ""), ""), Me.tzs)

        If (u.OverrideBlank(diaryLastMailError) <> "") Then
            LogMessage("     Error Encountered When Retrieving Emails: " & diaryLastMailError, bForceWrite)

            ' The admin warning mail goes out only between 15:51 and 15:59 local time, because
            ' Minute must be above 50. If the poll runs often, administrators get warnings during
            ' those minutes instead of on every failed check; a check at 15:50 sends nothing, one
            ' at 15:55 sends.
            If (sendMessage And dateTimeCompany.Hour() = 15 And (dateTimeCompany.Minute() > 50 And dateTimeCompany.Minute() <= 59)) Then
                SendReadEmailsErrorMessage(diaryLastMailError, companyKey)
            End If
        End If

        ' Runs whether or not there was an error, so a successful check with an empty error string
        ' replaces an earlier stored error.
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", companyKey)
        d.AddParameter("@DiaryLastMailCount", diaryLastMailCount)
        d.AddParameter("@DiaryLastMailError", u.DBValue(diaryLastMailError))
        d.ExecNonQuery("sptCompanyUpdateDiaryLastMailCheck")
    End Sub

    ''' <summary>
    ''' Main entry point. For each unlocked company with a POP server, it connects, lists messages
    ''' and fetches each one. It then posts the message as a reply (when the body has the reply
    ''' marker) or as a new activity, stores attachments, mails the participants and deletes the
    ''' message from the server. sPath is the local attachment root, used when the company does not
    ''' use WebDAV.
    ''' </summary>
    Public Sub ReadEmails(sPath As String)
        Dim sFrom As String = ""
        Dim sFullAddress As String = ""
        Dim plSaveInfo As Long
        Dim sSubject As String
        Dim sBody As String
        Dim objMessage As Chilkat.Email
        Dim lProjectKey As Long
        Dim lCampaignKey As Long
        Dim lLeadKey As Long
        Dim lEmailCount As Long
        Dim sSQL As String
        Dim dv As DataView
        Dim drv As DataRowView
        Dim lActivityKey As Long
        Dim mailClient As Pop3
        Dim AttList As Chilkat.StringArray
        Dim lUserKey As Long
        Dim sProjectNumber As String
        Dim sProjectName As String
        Dim sActivityType As String = String.Empty

        Dim o365entoken As Office365EmailToken
        Dim gentoken As GoogleEmailToken

        ' Selects every unlocked company whose preferences name a POP server. Locked companies and
        ' those with a blank or null PopServer are never polled.
        sSQL = "SELECT * FROM tPreference (NOLOCK) inner join tCompany (NOLOCK) on tPreference.CompanyKey = tCompany.CompanyKey WHERE Locked = 0 and ISNull(PopServer, '') <> '' "

        d.RemoveParameters()

        dv = d.ExecuteDataView(CommandType.Text, sSQL)

        If IsNothing(dv) Then
            LogMessage(" *********  No data in pop mail server list (nothing) *****************")
            Exit Sub
        End If

        ' An empty list is only logged; execution continues, but the loop below simply does
        ' nothing.
        If dv.Count = 0 Then
            LogMessage(" *********  No data in pop mail server list (0) *****************")
        End If

        LogMessage("Server Count " & dv.Count)

        Dim bUsingWebDav As Boolean = False
        Dim lWebDavServerKey As Long = 0
        Dim sServerURL As String
        Dim webDavServerType As ServerType
        Dim rootPath As String = ""
        Dim diaryCompanyKey As Long = 0
        Dim defaultActivityTypeKey As Long = 0
        ' Read once per run; a company whose key matches gets bForceWrite set, so every step for
        ' it is logged.
        diaryCompanyKey = LogCompanyKey()

        Dim bHasLab As Boolean = False
        Dim bDisplayPlatinumMessages As Boolean = False
        Dim f As New Functions
        f.d = d

        For Each drv In dv
            Dim companyKey As Long
            Dim sPopUserID As String
            Dim iVisibleToClient As Integer
            Dim row As DataRow

            companyKey = u.OverrideNull(drv("CompanyKey"), 0)
            ' Activity type given to new notes created from this company's mail; it is passed
            ' through to SaveProjectNote.
            defaultActivityTypeKey = u.OverrideBlank(drv("EmailsDefaultActivityTypeKey"), 0, "")
            bForceWrite = False
            If diaryCompanyKey = companyKey Then
                bForceWrite = True
            End If

            LogMessage("Company Key: " & companyKey, bForceWrite)
            sPopUserID = u.OverrideNull(drv("PopUserID"), "")


            bUsingWebDav = u.DBBool(u.OverrideNull(drv("UsingWebDav"), 0))

            ' Reset to DORLEMEX for each company, so a type read from the previous company's
            ' server row does not carry over.
            webDavServerType = ServerType.DORLEMEX


            lWebDavServerKey = u.OverrideNull(drv("WebDavServerKey"), 0)

            ' A WebDavServerKey of 0 means the company uses the default WebDAV server passed to
            ' the constructor. Otherwise the server row is loaded, and if that row is missing the
            ' code falls back to the default server as well.
            If lWebDavServerKey = 0 Then
                sServerURL = defaultWebDAVServer
            Else
                d.RemoveParameters()
                d.AddParameter("@WebDavServerKey", lWebDavServerKey)
                row = d.ExecuteDataRow("sptWebDavServerGet")
                If Not row Is Nothing Then
                    sServerURL = u.OverrideNull(row("URL"))
                    webDavServerType = u.OverrideNull(row("Type"), 0)
                    rootPath = u.OverrideNull(row("AuthToken"))
                Else
                    sServerURL = defaultWebDAVServer
                End If
            End If

            ' Mail is read only when attachments have somewhere to go: the company uses WebDAV, or
            ' the caller gave a local path. Otherwise the company is only logged as skipped.
            If bUsingWebDav = True Or u.OverrideBlank(sPath).Length() > 0 Then


                Dim iTemp As Long

                iTemp = u.OverrideNull(drv("EmailProtocol"), 0)


                ' EmailProtocol picks the client and the OAuth source. Values 0, 2 and 4 use
                ' Pop3Core and values 1, 3 and 5 use Pop3Imap. Values 2 and 3 take an Office 365
                ' token, 4 and 5 take a Google token, and any other value falls back to Pop3Core
                ' without OAuth.
                Select Case iTemp
                    Case 0
                        mailClient = New Pop3Core
                        o365entoken = Nothing
                        gentoken = Nothing
                        Exit Select
                    Case 1
                        mailClient = New Pop3Imap
                        o365entoken = Nothing
                        gentoken = Nothing
                        Exit Select
                    Case 2
                        mailClient = New Pop3Core
                        o365entoken = New Office365EmailToken(companyKey, msConn)
                        gentoken = Nothing
                        Exit Select
                    Case 3
                        mailClient = New Pop3Imap
                        o365entoken = New Office365EmailToken(companyKey, msConn)
                        gentoken = Nothing
                        Exit Select
                    Case 4
                        mailClient = New Pop3Core
                        gentoken = New GoogleEmailToken(TMSettings, msConn, companyKey)
                        o365entoken = Nothing
                        Exit Select
                    Case 5
                        mailClient = New Pop3Imap
                        gentoken = New GoogleEmailToken(TMSettings, msConn, companyKey)
                        o365entoken = Nothing
                        Exit Select
                    Case Else
                        mailClient = New Pop3Core
                        o365entoken = Nothing
                        gentoken = Nothing
                        Exit Select
                End Select


                ' popServer keeps this server name for the admin warning mail that
                ' SendReadEmailsErrorMessage may send later for this company.
                mailClient.Server = u.OverrideNull(drv("PopServer"), "")
                popServer = mailClient.Server
                mailClient.UserID = u.OverrideNull(drv("PopUserID"), "")
                mailClient.Password = u.OverrideNull(drv("PopPassword"), "")

                ' When a token object exists, OAuth replaces password login and its access token
                ' is passed to the client. Without one, the token is cleared so a value from an
                ' earlier company is not reused.
                If Not o365entoken Is Nothing Then
                    mailClient.UseOauth = True
                    mailClient.OAuthAccessToken = u.OverrideNull(o365entoken.authToken, "")
                ElseIf Not gentoken Is Nothing Then
                    mailClient.UseOauth = True
                    mailClient.OAuthAccessToken = u.OverrideNull(gentoken.authToken, "")
                Else
                    mailClient.UseOauth = False
                    mailClient.OAuthAccessToken = ""
                End If

                ' SSL is on only when PopUseSSL is exactly 1. A null PopPort is passed as port 0.
                mailClient.UseSSL = (u.OverrideNull(drv("PopUseSSL"), 0) = 1)
                mailClient.Port = u.OverrideNull(drv("PopPort"), 0)
                iVisibleToClient = u.OverrideNull(drv("EmailsVisibleToClient"), 0)

                LogMessage("     Diary Email Server: " & mailClient.Server & "  " & Now().ToString, bForceWrite)
                LogMessage("     UserID: " & mailClient.UserID.ToString() + ", Oauth: " & mailClient.UseOauth.ToString() + ", UseSSL: " + mailClient.UseSSL.ToString() + ", Port: " + mailClient.Port.ToString())
                ' Only whether a token is present is logged, never the token itself.
                LogMessage("     OAuth Token: " & If(String.IsNullOrEmpty(mailClient.OAuthAccessToken), "(none)", "(present)"), bForceWrite)
                LogMessage("     UsingWebDav: " & bUsingWebDav.ToString, bForceWrite)
                LogMessage("     WebDavServerKey: " & lWebDavServerKey.ToString, bForceWrite)

                ' Reset before the checks so every failure branch records a count of 0.
                lEmailCount = 0
                Try
                    ' Checks run in order: connect, then log in, then list message IDs. Each
                    ' failure is written through LogDiaryLastMailCheck, and the connect and login
                    ' failures pass sendMessage True so administrators can be warned.
                    If mailClient.CanConnect = False Then
                        LogDiaryLastMailCheck(companyKey, lEmailCount, "Unable to connect to mail server.", True)
                        lEmailCount = 0
                    ElseIf mailClient.CanLogin = False Then
                        LogDiaryLastMailCheck(companyKey, lEmailCount, "Unable to authenticate with current credentials.", True)
                        lEmailCount = 0
                    Else

                        ' AttList holds the server IDs of the waiting messages. The count stored
                        ' for the company comes from mlMessageCount, and a negative count is
                        ' treated as an error reported by the client's LastError.
                        AttList = mailClient.GetMailIDs

                        If Not IsNothing(AttList) Then
                            lEmailCount = mailClient.mlMessageCount
                            If lEmailCount >= 0 Then
                                LogMessage("     Emails:" & lEmailCount, bForceWrite)
                                LogDiaryLastMailCheck(companyKey, lEmailCount, "")
                            Else
                                LogMessage("     Error Getting Emails " & mailClient.LastError(), bForceWrite)
                                lEmailCount = 0
                                LogDiaryLastMailCheck(companyKey, lEmailCount, "Error: " & mailClient.LastError())
                            End If
                        Else
                            ' A null ID list is recorded with sendMessage True, the same as a
                            ' failed connect or login.
                            LogDiaryLastMailCheck(companyKey, lEmailCount, "Not able to get any email headers.  The cause of this could be not having your server set up right or incorrect login information.", True)
                        End If
                    End If
                Catch e As Exception
                    ' Any exception during the checks is logged with forced writing and stored as
                    ' the company's last error. The count then stays 0, so no messages are
                    ' processed for this company.
                    LogMessage("     Error: " & e.Message & e.StackTrace() & mailClient.LastError(), True)
                    lEmailCount = 0
                    LogDiaryLastMailCheck(companyKey, lEmailCount, "Error: " & e.Message & e.StackTrace() & mailClient.LastError())
                End Try

                ' Messages are processed only when the count is positive, but the loop itself
                ' walks the entries of the ID list.
                If lEmailCount > 0 Then

                    ' Check for Enable Diary Email Customizations
                    If f.hasLab(companyKey, "richTextEditor") Then
                        bHasLab = True
                    Else
                        bHasLab = False
                    End If

                    ' Looks for "hidePlatMessages" in the company's Customizations preference.
                    bDisplayPlatinumMessages = displayPlatinumMessages(companyKey, "hidePlatMessages")

                    Try

                        ' Message positions are zero-based here but logged as one-based, so the
                        ' first message is logged as "Email # 1".
                        For plSaveInfo = 0 To AttList.Count() - 1
                            LogMessage("     Processing Email # " & plSaveInfo + 1, bForceWrite)

                            Dim lID = AttList.GetString(plSaveInfo)
                            LogMessage("     Email ID: " & lID.ToString, bForceWrite)
                            mailClient.Debug = True

                            objMessage = mailClient.FetchByID(lID)

                            ' Some gmail messages are not fetched the first time, so the fetch is retried
                            If IsNothing(objMessage) Then
                                ' After one failed fetch, up to five more fetches are made, six
                                ' attempts in all, stopping at the first one that returns a
                                ' message.
                                For n = 1 To 5
                                    objMessage = mailClient.FetchByID(lID)
                                    If Not IsNothing(objMessage) Then
                                        Exit For
                                    End If
                                Next
                            End If

                            If Not objMessage Is Nothing Then
                                sSubject = objMessage.Subject
                                LogMessage("     Subject: " & sSubject, bForceWrite)

                                Dim sBodyHtml As String = Nothing

                                ' Picks the body: the HTML part if there is one, stripped to text
                                ' unless the richTextEditor lab is on; otherwise the plain-text
                                ' part; otherwise the raw Body.
                                If objMessage.HasHtmlBody() Then
                                    sBodyHtml = objMessage.GetHtmlBody()

                                    If bHasLab = False Then
                                        If Not sBodyHtml Is Nothing Then
                                            sBodyHtml = u.StripHTML(sBodyHtml, False, True)
                                        End If
                                    End If
                                End If

                                Dim sFromAddress As String = Nothing

                                If sBodyHtml Is Nothing Then
                                    sBodyHtml = objMessage.GetPlainTextBody()
                                End If

                                If sBodyHtml Is Nothing Then
                                    sBodyHtml = u.OverrideBlank(objMessage.Body)
                                End If

                                sBody = sBodyHtml

                                ' One pass that turns each blank-line pair into a single line
                                ' break. Because the replace does not overlap, three CRLFs in a
                                ' row become two.
                                sBody = sBody.Replace(vbCrLf & vbCrLf, vbCrLf) & ""
                                sFrom = objMessage.FromAddress
                                sFromAddress = sFrom
                                ' Cleared for each message so a key found in an earlier message
                                ' cannot leak into this one.
                                lProjectKey = 0
                                lCampaignKey = 0
                                lLeadKey = 0
                                LogMessage("     FromAddress: " & sFrom, bForceWrite)

                                Dim iTextPointer As Int32

                                Dim sInlineProjectNoteComment As String
                                Dim lInlineProjectNoteCommentNoteKey As Long

                                sInlineProjectNoteComment = ""

                                ' The marker text is part of notification mails this system sends.
                                ' Its presence means the sender replied to such a mail, and only
                                ' the text typed above it becomes a reply on the existing
                                ' activity.
                                iTextPointer = InStr(sBody, "## All text above this line will be posted as a comment on this ")
                                If iTextPointer > 0 Then

                                    ' Looks up the sender among the company's users. A known user
                                    ' is named by their user name; an unknown sender gets an
                                    ' "Email from:" line at the top of the reply text instead.
                                    lUserKey = getUserKeyFromEmail(companyKey, objMessage.FromAddress)

                                    LogMessage("     UserKey from email is: " & lUserKey, bForceWrite)

                                    If lUserKey > 0 Then
                                        sFullAddress = f.GetUserName(lUserKey)
                                    Else
                                        sFullAddress = sFrom
                                        sInlineProjectNoteComment = "Email from: " & sFrom & "(" & sFromAddress & ")" & vbCrLf & vbCrLf
                                    End If

                                    If sInlineProjectNoteComment.Length > 0 Then
                                        ' InStr is one-based, so Substring(0, iTextPointer - 1)
                                        ' takes exactly the text before the marker. A marker at
                                        ' position 11 keeps the first 10 characters.
                                        sInlineProjectNoteComment = sInlineProjectNoteComment & sBody.Substring(0, iTextPointer - 1)
                                    Else
                                        sInlineProjectNoteComment = sBody.Substring(0, iTextPointer - 1)
                                    End If

                                    Dim previewBegIndex As Integer
                                    Dim previewEndIndex As Integer

                                    ' Removes the block between the preview markers, so the
                                    ' preview text is not stored as part of the reply. Both
                                    ' markers must be found.
                                    previewBegIndex = sInlineProjectNoteComment.IndexOf("<!--Email Preview-->")
                                    previewEndIndex = sInlineProjectNoteComment.IndexOf("<!--End Email Preview-->")

                                    If previewBegIndex >= 0 And previewEndIndex >= 0 Then
                                        sInlineProjectNoteComment = sInlineProjectNoteComment.Substring(0, previewBegIndex) & _
                                            sInlineProjectNoteComment.Substring(previewEndIndex + "<!--End Email Preview-->".Length)
                                    End If

                                    ' Finds the first "[" after the marker and reads the activity
                                    ' key between it and "] ##". With "[" at one-based position 50
                                    ' and "]" at 55, Substring(50, 4) takes the four characters in
                                    ' between. Non-numeric text gives key 0, and the reply is then
                                    ' skipped.
                                    iTextPointer = InStr(iTextPointer, sBody, "[")
                                    If InStr(iTextPointer, sBody, "] ##") > 0 Then
                                        lInlineProjectNoteCommentNoteKey = IIf(IsNumeric(sBody.Substring(iTextPointer, InStr(iTextPointer, sBody, "] ##") - iTextPointer - 1)), sBody.Substring(iTextPointer, InStr(iTextPointer, sBody, "] ##") - iTextPointer - 1), 0)
                                    Else
                                        ' Without "] ##" the message is skipped before the delete
                                        ' step at the end of the iteration, so it stays in the
                                        ' mailbox.
                                        Continue For
                                    End If

                                    LogMessage("     Inline Comment ActivityKey: " & lInlineProjectNoteCommentNoteKey, bForceWrite)


                                    Dim lActivityTypeKey As Integer
                                    Dim bActivityEmailSender As Boolean = False
                                    Dim bShowToDoOriginalPostLast As Boolean = False

                                    ' An inline note already is posted as a comment to a note or a reply.  Add as a reply to a note or todo
                                    d.RemoveParameters()
                                    d.AddParameter("@CompanyKey", companyKey)
                                    ' Company preferences decide the reply-to address, the from
                                    ' address, whether the sender is also mailed, the subject
                                    ' format, and where a to-do's original post is placed.
                                    row = d.ExecuteDataRow("sptPreferenceGet")

                                    Dim sPopEmail As String = u.OverrideNull(row("PopEmail"))
                                    ' EmailSubjectFormat is read into lActivityTypeKey and then
                                    ' used only to choose one of the subject layouts below.
                                    bActivityEmailSender = (u.OverrideBlank(row("ActivityEmailSender"), 0, "") = 1)
                                    lActivityTypeKey = u.OverrideBlank(row("EmailSubjectFormat"), 0, "")

                                    If u.OverrideBlank(row("ShowToDoOriginalPostLast"), 0, "") = 1 Then
                                        bShowToDoOriginalPostLast = True
                                    End If


                                    ' Reply-to falls back first to the system address (when
                                    ' ForceSystemAsFrom is 1) and then to the sender, so replies
                                    ' to the notification still have an address to go to.
                                    If sPopEmail.Length() = 0 Then
                                        If u.OverrideNull(row("ForceSystemAsFrom"), 0) = 1 Then
                                            sPopEmail = u.OverrideBlank(row("SystemEmail"))
                                        Else
                                            sPopEmail = sFrom
                                        End If
                                    End If

                                    ' When ForceSystemAsFrom is 1 the notification appears to come
                                    ' from the system address rather than from the person who
                                    ' wrote the reply.
                                    If u.OverrideNull(row("ForceSystemAsFrom"), 0) = 1 Then
                                        sFrom = u.OverrideNull(row("SystemEmail"), "do-not-reply@mailer.example")
                                    End If

                                    ' A reply is added only when a note key was parsed and there
                                    ' is a reply-to address.
                                    If lInlineProjectNoteCommentNoteKey > 0 And sPopEmail.Length > 0 Then

                                        ' The parent activity is read before the reply is added;
                                        ' its entity, subject, project key and number are used for
                                        ' the event log and the real-time update.
                                        Dim actCommentOn As DataRow = f.GetActivityRow(lInlineProjectNoteCommentNoteKey)

                                        d.RemoveParameters()
                                        d.AddParameter("@ParentActivityKey", lInlineProjectNoteCommentNoteKey)
                                        d.AddParameter("@UserKey", u.DBValue(lUserKey, 0))
                                        d.AddParameter("@Notes", u.DBValue(sInlineProjectNoteComment.Trim))
                                        d.AddParameter("@CreatedFromEmail", 1)

                                        ' The procedure's return value is the new reply's activity
                                        ' key. A value of 0 or less means no reply was created and
                                        ' falls to the company-mismatch log message.
                                        d.ExecNonQuery("sptActivityReply")
                                        lInlineProjectNoteCommentNoteKey = d.ReturnValue

                                        If (lInlineProjectNoteCommentNoteKey > 0) Then

                                            ' save extra email addresses includes in the CC field
                                            addExtraEmails(lInlineProjectNoteCommentNoteKey, objMessage)

                                            LogMessage("     Reply ActivityKey: " & lInlineProjectNoteCommentNoteKey, bForceWrite)

                                            If lInlineProjectNoteCommentNoteKey > 0 Then
                                                ' The event is logged differently for a plain
                                                ' activity and for a diary note; the diary event
                                                ' also carries the project key and number. Any other
                                                ' entity gets no event.
                                                If actCommentOn("ActivityEntity") = "Activity" Then
                                                    f.LogEvent(lUserKey, "Activity", lInlineProjectNoteCommentNoteKey, "Activity Reply Added", 0, "An Activity Reply was added to activity: " & u.OverrideBlank(actCommentOn("Subject")), "", "")
                                                ElseIf actCommentOn("ActivityEntity") = ACTIVITY_ENTITY_DIARY Then
                                                    f.LogEvent(lUserKey, "Activity", lInlineProjectNoteCommentNoteKey, "Diary Reply Added", u.OverrideBlank(actCommentOn("ProjectKey"), 0, ""), "Diary Reply was added to diary note: " & u.OverrideBlank(actCommentOn("Subject")), u.OverrideBlank(actCommentOn("ProjectNumber"), ""), "")
                                                End If
                                            End If

                                            ' Pushes a real-time update for the parent's project
                                            ' so open views refresh the thread.
                                            diaryUpdatedRTN(companyKey, lInlineProjectNoteCommentNoteKey, u.OverrideBlank(actCommentOn("ProjectKey"), 0, ""))

                                            ' Regular attachments are saved first. With the
                                            ' richTextEditor lab on, the whole message is also
                                            ' saved as .eml unless its first related item is
                                            ' multipart/alternative. A failed .eml save is
                                            ' ignored.
                                            SaveAttachments(sPath, companyKey, lInlineProjectNoteCommentNoteKey, objMessage, bUsingWebDav, lWebDavServerKey, bHasLab, EmailFileMode.Attachments)
                                            If bHasLab Then
                                                If objMessage.GetRelatedContentType(0) <> "multipart/alternative" Then
                                                    Try
                                                        SaveAttachments(sPath, companyKey, lInlineProjectNoteCommentNoteKey, objMessage, bUsingWebDav, lWebDavServerKey, bHasLab, EmailFileMode.EML)
                                                    Catch
                                                    End Try
                                                End If
                                            End If
                                            Try

                                                d.RemoveParameters()
                                                d.AddParameter("ActivityKey", lInlineProjectNoteCommentNoteKey)

                                                ' sptActivityGetDetail returns the activity detail
                                                ' in the first table and the notification recipients
                                                ' in the second table.
                                                Dim ds As DataSet = d.ExecuteDataset("sptActivityGetDetail")
                                                Dim dr As DataRow
                                                Dim sSubjectNumberText As String = String.Empty


                                                If ds.Tables(0).Rows.Count > 0 Then
                                                    dr = ds.Tables(0).Rows(0)
                                                    sProjectNumber = u.OverrideNull(dr("ProjectNumber"), "")
                                                    ' Builds the bracketed project tag only when the
                                                    ' activity has a project number, so replies outside
                                                    ' a project keep a plain subject.
                                                    If sProjectNumber.Length > 0 Then
                                                        sProjectName = u.OverrideNull(dr("ProjectName"), "")
                                                        sSubjectNumberText = " [" & sProjectNumber & "-" & sProjectName & "] "
                                                    End If

                                                    If Not u.OverrideNull(dr("Subject"), "").Length = 0 Then

                                                        If (sSubjectNumberText.Length > 0) Then
                                                            ' For project P100, name "Roof" and subject "Leak":
                                                            ' format 0 gives " [P100-Roof] Leak", format 1 gives
                                                            ' " [P100] Leak (Roof)", format 2 gives "Leak
                                                            ' [P100-Roof] ". Any other format value leaves just
                                                            ' " [P100-Roof] ".
                                                            Select Case lActivityTypeKey
                                                                'Name project. Subject
                                                                Case 0
                                                                    sSubjectNumberText = sSubjectNumberText + u.OverrideNull(dr("Subject"), "")
                                                                'ProjectNumber. Subject. (ProjectName)
                                                                Case 1
                                                                    sSubjectNumberText = " [" & sProjectNumber & "] " & u.OverrideNull(dr("Subject"), "") & " (" & sProjectName & ")"
                                                                'Subject. projectname
                                                                Case 2
                                                                    sSubjectNumberText = u.OverrideNull(dr("Subject"), "") & sSubjectNumberText
                                                            End Select
                                                        Else
                                                            sSubjectNumberText = u.OverrideNull(dr("Subject"), "")
                                                        End If

                                                    Else
                                                        ' When the stored activity has no subject, the
                                                        ' incoming mail's subject is used after any project
                                                        ' tag.
                                                        sSubjectNumberText = sSubjectNumberText & sSubject
                                                    End If


                                                    sSubject = sSubjectNumberText

                                                    sActivityType = u.OverrideNull(dr("ActivityEntity"), "")

                                                    ' To-dos with an ActivityID get it in front of the
                                                    ' subject, for example "T-7 - Leak".
                                                    If (sActivityType = ACTIVITY_ENTITY_TO_DO And (u.OverrideNull(dr("ActivityID"), "") <> "")) Then
                                                        sSubject = u.OverrideNull(dr("ActivityID"), "") & " - " & sSubject
                                                    End If

                                                End If

                                                Dim bDiary As Boolean = False

                                                If sActivityType = ACTIVITY_ENTITY_DIARY Then
                                                    bDiary = True
                                                End If

                                                ' One EmailV2 object is created per message under
                                                ' the replying user's key and reused for every
                                                ' recipient; clearAll at the top of each loop resets
                                                ' it between sends.
                                                Dim oEmailV2 = New EmailV2(msConn, s, TMSettings, companyKey, lUserKey)
                                                With oEmailV2
                                                    Dim dt As DataTable = ds.Tables(1)
                                                    ' The recipient names are built twice: joined with
                                                    ' "<br>" for the email template, and with ", " for
                                                    ' the OriginalEmailsSent column on the new reply.
                                                    Dim sUserNames As String = getUserNames(dt)
                                                    Dim sDisplayNames As String = getUserNamesDisplay(dt)
                                                    d.RemoveParameters()
                                                    d.AddParameter("@ActivityKey", lInlineProjectNoteCommentNoteKey)
                                                    d.AddParameter("@OriginalEmailsSent", u.DBValue(sDisplayNames))
                                                    d.ExecNonQuery("sptActivityUpdateOriginalEmailsSent")

                                                    ' Caches template IDs by recipient kind, so the
                                                    ' email page is rendered once per distinct
                                                    ' client/vendor login flag and time zone and not
                                                    ' once per recipient.
                                                    Dim toHash As Hashtable = New Hashtable()
                                                    Dim key As String
                                                    Dim localTemplateID As Integer
                                                    Dim emailVariables As New ASObject

                                                    ' The loop reuses the outer row variable; after the
                                                    ' loop it no longer holds the preferences row.
                                                    For Each row In dt.Rows

                                                        .clearAll(False)
                                                        .subject = sSubject
                                                        .setFrom(sFrom, u.OverrideBlank(sFullAddress, sFrom))
                                                        .replyTo = sPopEmail

                                                        LogMessage("     Recipient: " & u.OverrideNull(row("Email")), bForceWrite)

                                                        If u.OverrideNull(row("Email")).Trim.ToLower <> u.OverrideBlank(sFromAddress).Trim.ToLower Or bActivityEmailSender Then

                                                            ' A key such as "0|35" or "1|35" groups recipients
                                                            ' that share a login flag and time zone. The first
                                                            ' recipient of each group renders the page, and
                                                            ' later ones reuse the cached template ID.
                                                            key = u.OverrideNull(row("ClientVendorLogin"), 0) & "|" & u.OverrideNull(row("TimeZoneIndex"), 35).ToString
                                                            If Not toHash.ContainsKey(key) Then

                                                                emailVariables = New ASObject
                                                                emailVariables("toClientVendor") = u.OverrideNull(row("ClientVendorLogin"), 0)
                                                                emailVariables("replyMessageVisible") = True
                                                                emailVariables("timeZoneIndex") = u.OverrideBlank(row("TimeZoneIndex"), 35, "")
                                                                If sActivityType = ACTIVITY_ENTITY_TO_DO Then
                                                                    emailVariables("activityType") = ACTIVITY_ENTITY_TO_DO
                                                                    emailVariables("todoNoteAtBottom") = bShowToDoOriginalPostLast
                                                                Else
                                                                    emailVariables("activityType") = ACTIVITY_ENTITY_DIARY
                                                                    emailVariables("todoNoteAtBottom") = False
                                                                End If
                                                                emailVariables("userNames") = sUserNames

                                                                ' processEmailPage renders the diary notification
                                                                ' for the reply and returns a template ID; 0 or less
                                                                ' means nothing was rendered.
                                                                localTemplateID = .processEmailPage(EmailV2.EmailType.Diary, lInlineProjectNoteCommentNoteKey, Nothing, True, emailVariables)


                                                                ' Only positive IDs are cached, so a failed render
                                                                ' is tried again for the next recipient with the
                                                                ' same key.
                                                                If localTemplateID > 0 Then
                                                                    toHash.Add(key, localTemplateID)
                                                                End If
                                                            Else
                                                                localTemplateID = toHash(key)
                                                            End If


                                                            If localTemplateID > 0 Then
                                                                LogMessage("     Sent to Recipient.", bForceWrite)
                                                                ' Each send has exactly one To address, because
                                                                ' clearAll runs at the top of every loop.
                                                                .addTo(row("Email"), "")
                                                                If Not oEmailV2.sendMail("", "", 0, localTemplateID) Then
                                                                    LogMessage("     Diary Email Send Error", bForceWrite)
                                                                End If
                                                            End If


                                                        Else
                                                            LogMessage("     Not Sent to Recipient.", bForceWrite)
                                                        End If

                                                    Next

                                                End With
                                            Catch ex As Exception
                                                ' A failure while building or sending deletes the
                                                ' message at once, so the reply is not posted again
                                                ' on the next poll. The delete at the end of the
                                                ' iteration still runs afterwards.
                                                LogMessage("     Exception building and sending:  " & ex.Message & ex.StackTrace, True)
                                                If Not mailClient.DeleteByID(lID) Then
                                                    LogMessage("     Unable to delete email by ID(1):  " & mailClient.LastError.ToString & " : " & ex.Message & ex.StackTrace, True)
                                                Else
                                                    LogMessage("     Delete email successful(1)", True)
                                                End If
                                            End Try
                                        Else
                                            ' Reached when sptActivityReply returned 0 or less.
                                            LogMessage("     Reply ActivityKey: " & lInlineProjectNoteCommentNoteKey & " and UserKey: " & lUserKey & " are not apart of the same company. The reply was not added", bForceWrite)
                                        End If

                                    End If

                                Else


                                    ' Extract the Project Key from the Subject and Save and Send
                                    lProjectKey = ExtractProjectKey(companyKey, sBody)
                                    ' Lookup order is project, then campaign, then lead, and each
                                    ' is tried only when the previous one returned -1. A message
                                    ' without a double-bracket tag gets project key 0 and becomes
                                    ' a note not tied to any project.
                                    LogMessage("     Bracketed ProjectKey: " & lProjectKey, bForceWrite)
                                    If lProjectKey < 0 Then
                                        lCampaignKey = ExtractCampaignKey(companyKey, sBody)
                                        LogMessage("     Bracketed CampaignKey: " & lCampaignKey, bForceWrite)

                                        If lCampaignKey >= 0 Then
                                            lProjectKey = 0
                                            lLeadKey = 0
                                        Else
                                            lLeadKey = ExtractLeadKey(companyKey, sBody)
                                            LogMessage("     Bracketed LeadKey: " & lLeadKey, bForceWrite)

                                            If lLeadKey >= 0 Then
                                                lProjectKey = 0
                                                lCampaignKey = 0
                                            End If

                                        End If
                                    End If

                                    ' At least one key of 0 or more means the message can be
                                    ' saved. All three being -1 means a tag was present but
                                    ' matched nothing.
                                    If lProjectKey >= 0 Or lLeadKey >= 0 Or lCampaignKey >= 0 Then

                                        ' Fresh collections for each new note, so recipients of
                                        ' the previous message are not linked to this one.
                                        mcolTo = Nothing
                                        mcolCc = Nothing
                                        mcolBCc = Nothing
                                        mcolTo = New Collection
                                        mcolCc = New Collection
                                        mcolBCc = New Collection

                                        GetToCc("To", objMessage)
                                        GetToCc("Cc", objMessage)
                                        GetToCc("Bcc", objMessage)

                                        ' Creates the activity and returns its key; 0 comes back
                                        ' for a duplicate or a failed insert.
                                        lActivityKey = SaveProjectNote(companyKey, lProjectKey, sSubject, sBody, sFromAddress, iVisibleToClient, defaultActivityTypeKey, lLeadKey, lCampaignKey)
                                        addExtraEmails(lActivityKey, objMessage)
                                        LogMessage("     New Note ProjectKey: " & lActivityKey, bForceWrite)
                                        ' Links recipients who are known contacts or user leads to
                                        ' the new note.
                                        SaveUsers(lActivityKey, companyKey)

                                        ' The full MIME text is loaded so the top-level content
                                        ' type can be checked below.
                                        Dim sbMime As New Chilkat.StringBuilder
                                        objMessage.GetMimeSb(sbMime)
                                        Dim bMime As New Chilkat.Mime
                                        Dim success As Boolean = bMime.LoadMimeSb(sbMime)

                                        ' Regular attachments are stored unless the first
                                        ' attachment is multipart/alternative or the whole message
                                        ' is multipart/related.
                                        If objMessage.GetAttachmentContentType(0) <> "multipart/alternative" And bMime.ContentType <> "multipart/related" Then
                                            SaveAttachments(sPath, companyKey, lActivityKey, objMessage, bUsingWebDav, lWebDavServerKey, bHasLab, EmailFileMode.Attachments)
                                        End If

                                        If bHasLab Then
                                            ' With the richTextEditor lab on, a message whose
                                            ' first related item is alternative or related is also
                                            ' stored whole as .eml. A failure there is ignored.
                                            If objMessage.GetRelatedContentType(0) = "multipart/alternative" Or objMessage.GetRelatedContentType(0) = "multipart/related" Then
                                                Try
                                                    SaveAttachments(sPath, companyKey, lActivityKey, objMessage, bUsingWebDav, lWebDavServerKey, bHasLab, EmailFileMode.EML)
                                                Catch
                                                End Try
                                            End If
                                        End If

                                        ' Notifications go out only when SaveProjectNote returned
                                        ' a real key.
                                        If u.OverrideNull(lActivityKey, 0) > 0 Then

                                            ' get user from email.
                                            lUserKey = getUserKeyFromEmail(companyKey, objMessage.FromAddress)
                                            ' The sender's user name is used as the display name
                                            ' when the sender is a known user; otherwise the raw
                                            ' address is shown.
                                            If lUserKey > 0 Then
                                                sFullAddress = f.GetUserName(lUserKey)
                                            Else
                                                sFullAddress = sFrom
                                            End If

                                            Dim lActivityTypeKey As Integer
                                            Dim bActivityEmailSender As Boolean = False
                                            Dim bShowToDoOriginalPostLast As Boolean = False

                                            d.RemoveParameters()
                                            d.AddParameter("@CompanyKey", companyKey)
                                            ' Reads the same preference fields as the reply path,
                                            ' this time for sending the new note.
                                            row = d.ExecuteDataRow("sptPreferenceGet")

                                            Dim sPopEmail As String = u.OverrideNull(row("PopEmail"))
                                            bActivityEmailSender = (u.OverrideBlank(row("ActivityEmailSender"), 0, "") = 1)
                                            lActivityTypeKey = u.OverrideBlank(row("EmailSubjectFormat"), 0, "")

                                            If sPopEmail.Length() = 0 Then
                                                If u.OverrideNull(row("ForceSystemAsFrom"), 0) = 1 Then
                                                    sPopEmail = u.OverrideBlank(row("SystemEmail"))
                                                Else
                                                    sPopEmail = sFrom
                                                End If
                                            End If

                                            If u.OverrideNull(row("ForceSystemAsFrom"), 0) = 1 Then
                                                sFrom = u.OverrideNull(row("SystemEmail"))
                                            End If

                                            If u.OverrideBlank(row("ShowToDoOriginalPostLast"), 0, "") = 1 Then
                                                bShowToDoOriginalPostLast = True
                                            End If

                                            Try

                                                d.RemoveParameters()
                                                d.AddParameter("ActivityKey", lActivityKey)

                                                Dim ds As DataSet = d.ExecuteDataset("sptActivityGetDetail")
                                                Dim dr As DataRow
                                                Dim sSubjectNumberText As String = String.Empty


                                                If ds.Tables(0).Rows.Count > 0 Then
                                                    dr = ds.Tables(0).Rows(0)
                                                    sProjectNumber = u.OverrideNull(dr("ProjectNumber"), "")
                                                    If sProjectNumber.Length > 0 Then
                                                        sProjectName = u.OverrideNull(dr("ProjectName"), "")
                                                        sSubjectNumberText = " [" & sProjectNumber & "-" & sProjectName & "] "
                                                    End If

                                                    ' A campaign tag replaces the project tag, and a
                                                    ' lead tag replaces both, because the later
                                                    ' assignment wins.
                                                    If lCampaignKey > 0 Then
                                                        Dim row1 As DataRow = f.GetCampaignRow(lCampaignKey)
                                                        sSubjectNumberText = " [" & u.OverrideNull(row1("CampaignName"), "") & "] "
                                                    End If

                                                    If lLeadKey > 0 Then
                                                        sSubjectNumberText = " [" & u.OverrideNull(dr("OpportunitySubject"), "") & "] "
                                                    End If

                                                    If Not u.OverrideNull(dr("Subject"), "").Length = 0 Then

                                                        If (sSubjectNumberText.Length > 0) Then
                                                            Select Case lActivityTypeKey
                                                                'Name project. Subject
                                                                Case 0
                                                                    sSubjectNumberText = sSubjectNumberText + u.OverrideNull(dr("Subject"), "")
                                                                'ProjectNumber. Subject. (ProjectName)
                                                                Case 1
                                                                    sSubjectNumberText = " [" & sProjectNumber & "] " & u.OverrideNull(dr("Subject"), "") & " (" & sProjectName & ")"
                                                                'Subject. projectname
                                                                Case 2
                                                                    sSubjectNumberText = u.OverrideNull(dr("Subject"), "") & sSubjectNumberText
                                                            End Select
                                                        Else
                                                            sSubjectNumberText = u.OverrideNull(dr("Subject"), "")
                                                        End If

                                                    Else
                                                        sSubjectNumberText = sSubjectNumberText & sSubject
                                                    End If


                                                    sSubject = sSubjectNumberText

                                                    sActivityType = u.OverrideNull(dr("ActivityEntity"), "")
                                                End If

                                                Dim bDiary As Boolean = False

                                                If sActivityType = ACTIVITY_ENTITY_DIARY Then
                                                    bDiary = True
                                                End If

                                                ' Template cache for new notes, keyed the same way
                                                ' as in the reply path.
                                                Dim htToClientVendor As New Hashtable()
                                                Dim emailVariables As New ASObject

                                                Dim oEmailV2 = New EmailV2(msConn, s, TMSettings, companyKey, lUserKey)
                                                With oEmailV2

                                                    Dim dt As DataTable = ds.Tables(1)
                                                    Dim sUserNames As String = getUserNames(dt)
                                                    Dim sDisplayNames As String = getUserNamesDisplay(dt)
                                                    d.RemoveParameters()
                                                    d.AddParameter("@ActivityKey", lActivityKey)
                                                    d.AddParameter("@OriginalEmailsSent", u.DBValue(sDisplayNames))
                                                    d.ExecNonQuery("sptActivityUpdateOriginalEmailsSent")

                                                    Dim localTemplateID As Integer
                                                    Dim key As String

                                                    For Each row In dt.Rows

                                                        .clearAll(False)
                                                        .subject = sSubject
                                                        .setFrom(sFrom, u.OverrideBlank(sFullAddress, sFrom))
                                                        .replyTo = sPopEmail

                                                        LogMessage("     Recipient: " & u.OverrideNull(row("Email")), bForceWrite)

                                                        If u.OverrideNull(row("Email")).Trim.ToLower <> u.OverrideBlank(sFromAddress).Trim.ToLower Or bActivityEmailSender Then

                                                            ' Groups recipients by login flag and time zone as
                                                            ' in the reply path, so each group renders the page
                                                            ' once.
                                                            key = row("ClientVendorLogin") & "|" & u.OverrideBlank(row("TimeZoneIndex"), 35, "").ToString
                                                            If Not htToClientVendor.ContainsKey(key) Then

                                                                emailVariables = New ASObject
                                                                emailVariables("toClientVendor") = u.OverrideNull(row("ClientVendorLogin"), 0)
                                                                emailVariables("replyMessageVisible") = True
                                                                emailVariables("timeZoneIndex") = u.OverrideBlank(row("TimeZoneIndex"), 35, "")
                                                                If sActivityType = ACTIVITY_ENTITY_TO_DO Then
                                                                    emailVariables("activityType") = ACTIVITY_ENTITY_TO_DO
                                                                    emailVariables("todoNoteAtBottom") = bShowToDoOriginalPostLast
                                                                Else
                                                                    emailVariables("activityType") = ACTIVITY_ENTITY_DIARY
                                                                    emailVariables("todoNoteAtBottom") = False
                                                                End If
                                                                emailVariables("userNames") = sUserNames

                                                                ' Renders the diary notification for the new
                                                                ' activity rather than for a reply.
                                                                localTemplateID = .processEmailPage(EmailV2.EmailType.Diary, lActivityKey, Nothing, True, emailVariables)

                                                                If (localTemplateID > 0) Then
                                                                    htToClientVendor.Add(key, localTemplateID)
                                                                End If
                                                            Else
                                                                localTemplateID = htToClientVendor(key)
                                                            End If


                                                            If localTemplateID > 0 Then
                                                                LogMessage("     Sent to Recipient.", bForceWrite)
                                                                .addTo(row("Email"), "")
                                                                If Not oEmailV2.sendMail("", "", 0, localTemplateID) Then
                                                                    LogMessage("     Diary Email Send Error", bForceWrite)
                                                                End If

                                                            End If


                                                        Else
                                                            LogMessage("     Not Sent to Recipient.", bForceWrite)
                                                        End If

                                                    Next
                                                End With
                                            Catch ex As Exception
                                                LogMessage("     Exception building and sending:  " & ex.Message & ex.StackTrace, True)
                                                If Not mailClient.DeleteByID(lID) Then
                                                    LogMessage("     Unable to delete email by ID(2):  " & mailClient.LastError.ToString & " : " & ex.Message & ex.StackTrace, True)
                                                Else
                                                    LogMessage("     Delete email successful(2)", True)
                                                End If
                                            End Try
                                        End If
                                    Else

                                        ' Messages sent from the polled account itself get no
                                        ' error reply, which keeps the system from mailing its own
                                        ' mailbox.
                                        If sFrom <> sPopUserID Then
                                            SendErrorMessage(lProjectKey, sFrom, sBody, companyKey)
                                        End If

                                    End If

                                End If

                                ' Reached for each fetched message that did not take the Continue
                                ' For in the reply branch. It removes the message whether or not a
                                ' note was saved.
                                If Not mailClient.DeleteByID(lID) Then
                                    LogMessage("     Unable to delete email by ID(3):  " & mailClient.LastError().ToString, True)
                                Else
                                    LogMessage("     Delete email successful(3)", True)
                                End If

                            Else

                                ' A message that could not be fetched is not deleted, so it is
                                ' tried again on the next run.
                                LogMessage("     Unable to Fetch Email", bForceWrite)

                            End If

                        Next


                        LogMessage("     End Processing for CompanyKey " & companyKey, bForceWrite)
                        ' Ends the mailbox session only after the whole list has been processed.
                        mailClient.EndSession()
                        mailClient.Dispose()
                        mailClient = Nothing

                        If Not objMessage Is Nothing Then
                            objMessage.Dispose()
                            objMessage = Nothing
                        End If

                        If Not AttList Is Nothing Then
                            AttList.Dispose()
                            AttList = Nothing
                        End If

                    Catch ex As Exception
                        ' An exception anywhere in the message loop ends processing for this
                        ' company and is stored as its last mail error.
                        LogMessage("     Error: " & ex.Message & ex.StackTrace, True)
                        LogDiaryLastMailCheck(companyKey, lEmailCount, "Error: " & ex.Message & ex.StackTrace)
                    End Try

                End If

            Else
                ' Companies that use no WebDAV, when no local path was given, are only logged.
                LogMessage("     CompanyKey: " & companyKey & " is not using WebDav and no File path was specified", bForceWrite)
            End If

        Next

        LogMessage("End ReadEmails Processing ", bForceWrite)
    End Sub

    ''' <summary>
    ''' Adds each CC address to the activity's email list through sptActivityEmailAddByEmail, one
    ''' call per address.
    ''' </summary>
    Private Sub addExtraEmails(ActivityKey As Long, email As Chilkat.Email)
        If email.NumCC > 0 Then
            For f As Integer = 0 To email.NumCC - 1
                d.RemoveParameters()
                d.AddParameter("@ActivityKey", ActivityKey)
                d.AddParameter("@Email", email.GetCC(f))

                d.ExecNonQuery("sptActivityEmailAddByEmail")
            Next
        End If
    End Sub

    ''' <summary>
    ''' Calls a method of the site's webdav.aspx service with an encrypted auth token for the
    ''' company plus each Hashtable entry as a query parameter, and returns the reply body. Any
    ''' exception yields an empty string.
    ''' </summary>
    Private Function callDORLEMEXWebDavService(method As String, companyKey As Long, parms As Hashtable) As String
        Dim resp As String
        Try

            Dim f As New Functions
            ' For example, method "getBoxFileID" with fileID "abc" builds
            ' ".../services/webdav.aspx?m=getBoxFileID&a=<token>&fileID=abc&WebDavServerKey=7".
            ' The parameter order follows the Hashtable's enumeration order.
            Dim url As String = u.EndsWith(PublicSiteAddress, "/") & "services/webdav.aspx?m=" & method & "&a=" & u.getEncryptedAuthToken(0, companyKey, 5)
            For Each pair As DictionaryEntry In parms
                url = url & "&" & pair.Key & "=" & pair.Value
            Next
            resp = u.OverrideBlank(WelneLio.Framework.HTTPService.Send(url, "", Framework.HTTPService.HTTPMethod.HTTP_GET, "", "", False, "", "", False, True, True, True))
        Catch ex As Exception
            LogMessage("     EXCEPTION callDORLEMEXWebDavService ERROR:  " & ex.Message, bForceWrite)
            resp = ""
        End Try
        Return resp
    End Function
    ''' <summary>
    ''' The service answers "DownloadLink:&lt;link&gt;"; the prefix is removed. An empty or failed
    ''' call returns an empty string.
    ''' </summary>
    Private Function getBoxDownloadLink(companyKey As Long, fileID As String, webDavServerKey As Long) As String
        Dim parm As New Hashtable()
        parm.Add("fileID", fileID)
        parm.Add("WebDavServerKey", webDavServerKey)
        Dim resp As String = callDORLEMEXWebDavService("getBoxDownloadLink", companyKey, parm)
        Return resp.Replace("DownloadLink:", "")
    End Function

    ''' <summary>
    ''' Fetches a Box bearer token from the service, returned without its "AccessCode:" prefix.
    ''' SaveAttachments asks for a fresh one before each upload attempt.
    ''' </summary>
    Private Function getBoxAccessCode(companyKey As Long, webDavServerKey As Long) As String
        Dim parm As New Hashtable()
        parm.Add("WebDavServerKey", webDavServerKey)
        Dim resp As String = callDORLEMEXWebDavService("getBoxAccessCode", companyKey, parm)
        Return resp.Replace("AccessCode:", "")
    End Function
    ''' <summary>
    ''' Asks the service to create a folder under the Box root and returns its ID with the
    ''' "FolderID:" prefix removed. Any failure returns an empty string, which SaveAttachments
    ''' treats as a reason to retry under a new name.
    ''' </summary>
    Private Function getBoxAttachmentFolderID(companyKey As Long, rootPath As String, folderName As String, webDavServerKey As Long) As String
        Try

            Dim parm As New Hashtable()
            LogMessage("     RootPath:  " & rootPath.ToString, bForceWrite)
            parm.Add("RootPath", rootPath)

            LogMessage("     ATTACHMENT_FOLDER:  " & ATTACHMENT_FOLDER.ToString, bForceWrite)
            LogMessage("     folderName:  " & folderName.ToString, bForceWrite)
            parm.Add("folderPath", folderName)
            LogMessage("     webDavServerKey:  " & webDavServerKey.ToString, bForceWrite)
            parm.Add("WebDavServerKey", webDavServerKey)
            ' The reply is logged whole before the prefix is stripped, so failed folder creation
            ' can be diagnosed from the log.
            Dim resp As String = callDORLEMEXWebDavService("newBoxAttachmentFolder", companyKey, parm)
            LogMessage("     getBoxAttachmentFolderID Resp:  " & resp.ToString, bForceWrite)
            Return resp.Replace("FolderID:", "")

        Catch ex As Exception
            LogMessage("     EXCEPTION-getBoxAttachmentFolderID FAILED: " & ex.Message, bForceWrite)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Looks up an uploaded file's Box ID by folder and name. "FileID:998" comes back as "998".
    ''' </summary>
    Private Function getBoxFileID(companyKey As Long, rootPath As String, folderID As String, fileName As String, webDavServerKey As Long) As String
        Dim parm As New Hashtable()
        parm.Add("RootPath", rootPath)
        parm.Add("folderID", folderID)
        parm.Add("fileName", fileName)
        parm.Add("WebDavServerKey", webDavServerKey)
        Dim resp As String = callDORLEMEXWebDavService("getBoxFileID", companyKey, parm)
        Return resp.Replace("FileID:", "")
    End Function
    ''' <summary>
    ''' Asks the service for a download link to an Amazon object path, returned without its
    ''' "DownloadLink:" prefix.
    ''' </summary>
    Private Function getAmazonDownloadLink(companyKey As Long, path As String, webDavServerKey As Long) As String
        Dim parm As New Hashtable()
        parm.Add("path", path)
        parm.Add("WebDavServerKey", webDavServerKey)
        Dim resp As String = callDORLEMEXWebDavService("getAmazonDownloadLink", companyKey, parm)
        Return resp.Replace("DownloadLink:", "")
    End Function
    ''' <summary>
    ''' Gets the Amazon settings for server types of 100 and above. An empty reply produces a
    ''' settings object whose fields are all Nothing.
    ''' </summary>
    Private Function getDORLEMEXAmazonSettings(companyKey As Long) As DORLEMEXAmazonSettings
        LogMessage("    DORLEMEX Amazon. Getting settings from server...")
        Dim resp As String = callDORLEMEXWebDavService("getDORLEMEXAmazonSettings", companyKey, New Hashtable())
        LogMessage("    " & If(resp.Length > 0, "Settings received", "No settings received"))
        Return New DORLEMEXAmazonSettings(resp.Replace("DORLEMEXAmazonSettings:", ""))
    End Function

    ''' <summary>
    ''' Returns the attachment or related-item count, or a file name, depending on the mode. The EML
    ''' mode and unknown property names return Nothing.
    ''' </summary>
    Private Function GetEmailProperty(email As Chilkat.Email, mode As EmailFileMode, emailProperty As String, Optional idx As Long = -1) As Object
        Select Case emailProperty.ToLower
            Case "count"
                If mode = EmailFileMode.Attachments Then
                    Return email.NumAttachments
                ElseIf mode = EmailFileMode.Embedded Then
                    Return email.NumRelatedItems
                End If
            Case "filename"
                If mode = EmailFileMode.Attachments Then
                    Return u.OverrideBlank(email.GetAttachmentFilename(CInt(idx)))
                ElseIf mode = EmailFileMode.Embedded Then
                    Return u.OverrideBlank(email.GetRelatedFilename(CInt(idx)))
                End If
            Case "data"
        End Select
    End Function

    ''' <summary>
    ''' Counts regular attachments or related items. EML mode returns 0, and SaveAttachments sets
    ''' its own count of 1 for that mode.
    ''' </summary>
    Private Function GetEmailImageCount(email As Chilkat.Email, mode As EmailFileMode) As Integer
        If mode = EmailFileMode.Attachments Then
            Return email.NumAttachments
        ElseIf mode = EmailFileMode.Embedded Then
            Return email.NumRelatedItems
        End If
    End Function
    ''' <summary>
    ''' File name of item idx in the list chosen by mode; an empty string for EML.
    ''' </summary>
    Private Function GetEmailImageName(email As Chilkat.Email, mode As EmailFileMode, idx As Long) As String
        If mode = EmailFileMode.Attachments Then
            Return u.OverrideBlank(email.GetAttachmentFilename(CInt(idx)))
        ElseIf mode = EmailFileMode.Embedded Then
            Return u.OverrideBlank(email.GetRelatedFilename(CInt(idx)))
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Raw bytes of the item in the list chosen by mode. EML mode returns Nothing.
    ''' </summary>
    Private Function GetEmailImageData(email As Chilkat.Email, mode As EmailFileMode, idx As Long) As Byte()
        If mode = EmailFileMode.Attachments Then
            Return email.GetAttachmentData(CInt(idx))
        ElseIf mode = EmailFileMode.Embedded Then
            Return email.GetRelatedData(CInt(idx))
        End If
    End Function


    ''' <summary>
    ''' Regular attachments report their size through the library; for related items the length of
    ''' the data already read is used.
    ''' </summary>
    Private Function GetEmailImageSize(email As Chilkat.Email, mode As EmailFileMode, idx As Long, attData As Byte()) As Long
        If mode = EmailFileMode.Attachments Then
            Return email.GetAttachmentSize(CInt(idx))
        ElseIf mode = EmailFileMode.Embedded Then
            Return attData.Length
        End If
    End Function
    ''' <summary>
    ''' Content ID of the item; SaveAttachments prefixes it with "cid:" to match inline image
    ''' references in the HTML body.
    ''' </summary>
    Private Function GetEmailImageContentID(email As Chilkat.Email, mode As EmailFileMode, idx As Long) As String
        If mode = EmailFileMode.Attachments Then
            Return email.GetAttachmentContentID(CInt(idx))
        ElseIf mode = EmailFileMode.Embedded Then
            Return email.GetRelatedContentID(CInt(idx))
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Renames the item inside the message, so that a later save into a folder writes the file
    ''' under the new name. EML mode changes nothing and reports success.
    ''' </summary>
    Private Function SetEmailImageName(email As Chilkat.Email, mode As EmailFileMode, idx As Long, name As String) As Boolean
        If mode = EmailFileMode.Attachments Then
            Return email.SetAttachmentFilename(CInt(idx), name)
        ElseIf mode = EmailFileMode.Embedded Then
            Return email.SetRelatedFilename(CInt(idx), name)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Attachments and related items are written into the folder given by path under their current
    ''' names; EML mode writes the whole message to the file named by path.
    ''' </summary>
    Private Function SaveEmailImageData(email As Chilkat.Email, mode As EmailFileMode, idx As Long, path As String) As Boolean
        If mode = EmailFileMode.Attachments Then
            Return email.SaveAttachedFile(CInt(idx), path)
        ElseIf mode = EmailFileMode.Embedded Then
            Return email.SaveRelatedItem(CInt(idx), path)
        ElseIf mode = EmailFileMode.EML Then
            Return email.SaveEml(path)
        End If
    End Function
    ' add any embedded files
    Protected Sub SaveAttachments(sPath As String, lCompanyKey As Long, lProjectNoteKey As Long, Email As Chilkat.Email, usingWebDav As Boolean, webDavServerKey As Long, Optional hasRTEBeta As Boolean = False, Optional mode As EmailFileMode = EmailFileMode.Attachments)

        ' Stores the items chosen by mode for one activity, one at a time. With WebDAV each item
        ' is uploaded to the server type named by the company's WebDAV row and recorded with
        ' sptAttachmentInsertWebDav. Without WebDAV each item is recorded with sptAttachmentInsert
        ' and written under sPath, named by its new attachment key.
        Dim sFileName As String
        Dim sFileExt As String
        Dim sSubject As String
        Dim lAttachKey As Long
        Dim lPtr As Long
        Dim sAttachmentPath As String
        ' Image extensions accepted in Embedded mode; other inline items such as signatures'
        ' non-image parts are skipped.
        Dim kFileTypeList As String = "jpg,jpeg,png,gif,webp,tiff,psd,raw,bmp,heif,indd,jpeg2000"
        Dim iAttachmentCount As Integer

        ' TLS 1.2 is required by AWS
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Tls12

        ' EML mode always writes exactly one file, the whole message.
        If mode = EmailFileMode.EML Then
            iAttachmentCount = 1
        Else
            iAttachmentCount = GetEmailImageCount(Email, mode)
        End If

        LogMessage("     Saving Attachments", bForceWrite)
        Dim wud As Webuploads = Nothing
        If iAttachmentCount = 0 Then
            LogMessage("     Attachment Count: " & iAttachmentCount, bForceWrite)
            Exit Sub
        End If

        ' The local layout is "<sPath>\<companyKey>\Attachments\", and the trailing backslash on
        ' sPath is handled either way. If the folder cannot be created, nothing is saved.
        If Not usingWebDav Then

            If Not sPath.EndsWith("\") Then
                sPath = sPath & "\" & lCompanyKey.ToString + "\Attachments\"
            Else
                sPath = sPath & lCompanyKey.ToString + "\Attachments\"
            End If

            If Not u.FolderExists(sPath, True) Then
                LogMessage("     Folder could not be created: " & sPath, bForceWrite)
                Exit Sub
            End If
        End If


        ' Save the attachments...
        If IsNothing(Email) Then
            LogMessage("     Chilkat Email is nothing", bForceWrite)
            Exit Sub
        End If

        ' Truncated to 1000 characters, the size of the @Comments parameter it is stored in.
        sSubject = Email.Subject

        If sSubject.Length > 1000 Then
            sSubject = sSubject.Substring(0, 1000)
        End If

        LogMessage("     Email Subject: " & sSubject, bForceWrite)

        ' Local staging root used by the DORLEMEX EML path and by the Box and Amazon paths before
        ' upload.
        Dim attDir As String = u.EndsWith(AppDomain.CurrentDomain.SetupInformation.ApplicationBase, "\") + "attachmentUpload"

        For lPtr = 0 To iAttachmentCount - 1
            LogMessage("     Attachment Count: " & iAttachmentCount, bForceWrite)
            ' EML files get a new GUID name, so two saves of the same message never collide.
            If mode = EmailFileMode.EML Then
                sFileName = Guid.NewGuid.ToString + ".eml"
            Else
                sFileName = GetEmailImageName(Email, mode, lPtr)
            End If


            LogMessage("     File Name: " & sFileName, bForceWrite)

            sFileExt = u.FileExtension(sFileName)
            LogMessage("     File Ext: " & sFileExt, bForceWrite)

            ' In Embedded mode any item whose extension is not in the image list is skipped
            ' without a database row.
            If Not kFileTypeList.Contains(sFileExt.ToLower) And mode = EmailFileMode.Embedded Then Continue For

            Try

                If usingWebDav = True Then

                    Dim webDavServerURL As String = ""
                    Dim webDavServerType As ServerType = ServerType.DORLEMEX
                    Dim webDavUserName As String = ""
                    Dim webDavRootPath As String = ""
                    Dim fileID As String = ""
                    Dim fileSize As Integer = 0
                    LogMessage("     Using Web Dav for Attachment", bForceWrite)
                    webDavServerType = ServerType.DORLEMEX

                    ' The server row is reloaded for every item, so each upload uses the current
                    ' URL, type, auth token and root path.
                    If webDavServerKey > 0 Then
                        d.RemoveParameters()
                        d.AddParameter("@WebDavServerKey", webDavServerKey)
                        Dim row As DataRow = d.ExecuteDataRow("sptWebDavServerGet")
                        If Not row Is Nothing Then
                            webDavServerURL = u.OverrideNull(row("URL"))
                            webDavServerType = u.OverrideNull(row("Type"), 0)
                            webDavUserName = u.OverrideNull(row("AuthToken"))
                            webDavRootPath = u.OverrideNull(row("RootPath"))
                        End If
                    End If

                    LogMessage("     ServerType: " & webDavServerType.ToString, bForceWrite)
                    LogMessage("     ServerURL: " & webDavServerURL.ToString, bForceWrite)

                    ' A DORLEMEX row with no URL, or no row at all, uses the constructor's default
                    ' server.
                    If webDavServerType = ServerType.DORLEMEX And webDavServerURL.Length = 0 Then
                        webDavServerURL = defaultWebDAVServer
                        LogMessage("     Default Server Used: " & webDavServerURL.ToString, bForceWrite)
                    End If

                    ' Proceeds when there is a URL or a non-zero type. Box and the Amazon types
                    ' supply their endpoints in other ways and do not need a URL.
                    If webDavServerURL.Length() > 0 Or CInt(webDavServerType) <> 0 Then

                        Try
                            LogMessage("     Selecting Case Path for ServerType: " & webDavServerType.ToString, bForceWrite)

                            ' Unique per upload: "tActivity_", "EML_" for EML mode, the activity
                            ' key, then the year, month, day, hour, minute, second and
                            ' millisecond, each unpadded. For example, 9:05 appears as "_9_5".
                            Dim uploadFolder As String = "tActivity_" & IIf(mode = EmailFileMode.EML, "EML_", "") & lProjectNoteKey & "_" & Now.Year.ToString & "_" & Now.Month.ToString & "_" & Now.Day.ToString & "_" & Now.Hour.ToString & "_" & Now.Minute & "_" & Now.Second & "_" & Now.Millisecond.ToString
                            LogMessage("     Upload folder: " & uploadFolder, bForceWrite)

                            Select Case webDavServerType
                                Case ServerType.DORLEMEX

                                    ' Only the sanitised name is used from here on, for both the
                                    ' WebDAV resource and the attachment row.
                                    sFileName = safeFileName(sFileName)
                                    Dim session As New WebDavSession("YOUR_ITHIT_WEBDAV_LICENSE_XML")
                                    ' Authenticates to the DORLEMEX server with an encrypted
                                    ' "-1|<companyKey>|<UTC ticks>" string; the ticks make each
                                    ' header value different.
                                    session.CustomHeaders("DORLEMEXAuthentication") = u.Encrypt("-1|" & lCompanyKey.ToString & "|" & Now.ToUniversalTime.Ticks.ToString, True, False)

                                    ' Creates a subfolder for this upload inside the attachments
                                    ' folder, then an empty resource named after the file.
                                    Dim folder As IFolder = session.OpenFolder(u.EndsWith(webDavServerURL, "/") & ATTACHMENT_FOLDER)
                                    LogMessage("     Open Folder: " & u.EndsWith(webDavServerURL, "/") & ATTACHMENT_FOLDER, bForceWrite)

                                    Dim folder2 As IFolder = folder.CreateFolder(uploadFolder)
                                    LogMessage("     Create Sub Folder: " & uploadFolder, bForceWrite)

                                    Dim resource As IResource = folder2.CreateResource(sFileName)
                                    LogMessage("     Upload File: " & sFileName, bForceWrite)

                                    Dim attData As Byte()
                                    'save the file to the server
                                    If mode = EmailFileMode.EML Then
                                        ' An EML file must exist on disk before its bytes can be
                                        ' read, so the message is saved under the staging folder
                                        ' first. If that folder cannot be created, Exit For
                                        ' abandons the remaining items.
                                        If u.FolderExists(u.EndsWith(attDir, "\") + uploadFolder, True) Then
                                            Email.SaveEml(u.EndsWith(attDir, "\") + u.EndsWith(uploadFolder, "\") + sFileName)
                                            attData = System.IO.File.ReadAllBytes(u.EndsWith(attDir, "\") + u.EndsWith(uploadFolder, "\") + sFileName)
                                            fileSize = attData.Length
                                        Else
                                            Exit For
                                        End If
                                    Else
                                        attData = GetEmailImageData(Email, mode, lPtr)
                                        fileSize = GetEmailImageSize(Email, mode, lPtr, attData)
                                    End If

                                    LogMessage("     Upload FileName: " & sFileName & "; Size: " & fileSize.ToString, bForceWrite)

                                    ' The write stream is opened for the exact size, and that many
                                    ' bytes are written from the buffer.
                                    Dim stream As IO.Stream = resource.GetWriteStream(fileSize)
                                    stream.Write(attData, 0, fileSize)
                                    stream.Close()


                                    ' The stored link is the server URL, the attachments folder,
                                    ' the upload folder, the URL-encoded file name and an
                                    ' encrypted "0|<companyKey>" token.
                                    sAttachmentPath = u.EndsWith(webDavServerURL, "/") & u.EndsWith(ATTACHMENT_FOLDER, "/") & u.EndsWith(uploadFolder, "/") & System.Web.HttpUtility.UrlEncode(sFileName) & "?a=" & u.Encrypt("0|" & lCompanyKey, True, False)

                                ' The MAC server takes an HTTP folder-creation request, then a
                                ' file upload from a temporary copy on local disk.
                                Case ServerType.MAC

                                    sFileName = safeFileName(sFileName)
                                    Dim request As Net.HttpWebRequest = Net.HttpWebRequest.Create(u.EndsWith(webDavServerURL, "/") & "attachments/" & uploadFolder)
                                    request.Headers.Add("DORLEMEXAuthentication", u.Encrypt("-1|" & lCompanyKey.ToString & "|" & Now.ToUniversalTime.Ticks.ToString, True, False))
                                    ' MKCOL is the WebDAV method for creating a collection, here
                                    ' the upload folder.
                                    request.Method = "MKCOL"
                                    request.ContentLength = 0
                                    Dim stream As System.IO.Stream = request.GetRequestStream()
                                    stream.Close()

                                    ' Temporary files go under "temp" in the application folder,
                                    ' one subfolder per upload.
                                    Dim tempDir As String = AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "temp"
                                    If Not u.FolderExists(tempDir) Then
                                        System.IO.Directory.CreateDirectory(tempDir)
                                    End If
                                    If Not u.FolderExists(tempDir & "/" & uploadFolder) Then
                                        System.IO.Directory.CreateDirectory(tempDir & "/" & uploadFolder)
                                    End If
                                    Dim sTempFileName As String = ""
                                    If mode = EmailFileMode.EML Then
                                        Email.SaveEml(u.EndsWith(tempDir & "\" & uploadFolder, "\") + sFileName)
                                    Else
                                        ' The item is renamed to its safe name inside the message
                                        ' before it is saved, so the file lands on disk under that
                                        ' name.
                                        SetEmailImageName(Email, mode, lPtr, safeFileName(GetEmailImageName(Email, mode, lPtr)))
                                        SaveEmailImageData(Email, mode, lPtr, tempDir & "/" & uploadFolder)
                                    End If
                                    ' Pauses two seconds after writing the file before it is read
                                    ' back.
                                    System.Threading.Thread.Sleep(2000)

                                    If mode = EmailFileMode.EML Then
                                        sTempFileName = sFileName
                                    Else
                                        sTempFileName = GetEmailImageName(Email, mode, lPtr)
                                    End If

                                    ' If the item's name still differs from its safe form, a copy
                                    ' under the safe name is made, because the upload below reads
                                    ' the file by the sanitised sFileName.
                                    If sTempFileName <> safeFileName(sTempFileName) Then
                                        System.IO.File.Copy(u.EndsWith(tempDir & "/" & uploadFolder, "\") & sTempFileName, u.EndsWith(tempDir & "/" & uploadFolder, "\") & safeFileName(sTempFileName))
                                        System.Threading.Thread.Sleep(2000)
                                        LogMessage("     File renamed with safeFileName: " & safeFileName(sTempFileName).ToString, True)
                                    End If


                                    Dim webClient As System.Net.WebClient = New System.Net.WebClient()

                                    webClient.Headers.Add("DORLEMEXAuthentication", u.Encrypt("-1|" & lCompanyKey.ToString & "|" & Now.ToUniversalTime.Ticks.ToString, True, False))
                                    ' WebClient.UploadFile sends the file with POST to the upload
                                    ' folder URL.
                                    webClient.UploadFile(u.EndsWith(webDavServerURL, "/") & "attachments/" & uploadFolder, tempDir & "/" & uploadFolder & "/" & sFileName)
                                    ' The size is taken from the local file, since the upload
                                    ' returns no size.
                                    fileSize = FileLen(tempDir & "/" & uploadFolder & "/" & sFileName)
                                    ' Removes both possible temp copies and the folder; a failure
                                    ' here is only logged.
                                    Try
                                        If u.FileExists(tempDir & "/" & uploadFolder & "/" & sFileName) Then
                                            System.IO.File.Delete(tempDir & "/" & uploadFolder & "/" & sFileName)
                                        End If
                                        If u.FileExists(tempDir & "/" & uploadFolder & "/" & sTempFileName) Then
                                            System.IO.File.Delete(tempDir & "/" & uploadFolder & "/" & sTempFileName)
                                        End If
                                        If u.FolderExists(tempDir & "/" & uploadFolder) Then
                                            System.IO.Directory.Delete(tempDir & "/" & uploadFolder)
                                        End If
                                    Catch ex As Exception
                                        LogMessage("Mac save attachments error when trying to delete temp file " & sFileName, False)
                                    End Try

                                ' Box uploads need a folder ID and a bearer token from the
                                ' service, then a multipart upload, then a file ID and a download
                                ' link from the service.
                                Case ServerType.BOX_NET

                                    LogMessage("     1-Starting Box upload", True)

                                    Dim boxFolderID As String = ""
                                    ' Six attempts (c from 0 to 5). A failed attempt appends
                                    ' "_<c>" to the folder name before the next one, so "F"
                                    ' becomes "F_0", then "F_0_1".
                                    For c As Integer = 0 To 5
                                        LogMessage("     2-Getting Box Attachment Folder ID " & c.ToString, True)
                                        LogMessage("     2a-lCompanyKey: " & lCompanyKey.ToString, True)
                                        LogMessage("     2b-webDavRootPath: " & webDavRootPath.ToString, True)
                                        LogMessage("     2c-folderName: " & uploadFolder.ToString, True)
                                        LogMessage("     2d-webDavServerKey: " & webDavServerKey.ToString, True)
                                        boxFolderID = getBoxAttachmentFolderID(lCompanyKey, webDavRootPath, uploadFolder, webDavServerKey)
                                        If boxFolderID.Length > 0 Then
                                            LogMessage("     3-Folder ID retrieved: " & boxFolderID.ToString, True)
                                            Exit For
                                        Else
                                            uploadFolder = uploadFolder & "_" & c.ToString
                                            LogMessage("     4-getBoxAttachmentFolderID failed " & c.ToString, True)
                                        End If
                                    Next

                                    If boxFolderID.Length > 0 Then

                                        LogMessage("     Box folder ID: " & boxFolderID.ToString, True)


                                        Dim attDir2 As String = u.EndsWith(AppDomain.CurrentDomain.SetupInformation.ApplicationBase, "\") + "attachmentUpload"
                                        ' Staging folder on local disk: attachmentUpload, then the
                                        ' upload folder name.
                                        If u.FolderExists(u.EndsWith(AppDomain.CurrentDomain.SetupInformation.ApplicationBase, "\") + "attachmentUpload", True) Then
                                            Dim attDir3 As String = u.EndsWith(attDir2, "\") + uploadFolder
                                            If u.FolderExists(attDir3, True) Then

                                                Try

                                                    Dim fName As String = ""
                                                    If mode = EmailFileMode.EML Then
                                                        Email.SaveEml(u.EndsWith(attDir3, "\") + sFileName)
                                                    Else
                                                        SetEmailImageName(Email, mode, lPtr, safeFileName(GetEmailImageName(Email, mode, lPtr)))
                                                        SaveEmailImageData(Email, mode, lPtr, attDir3)
                                                        System.Threading.Thread.Sleep(2000)
                                                    End If
                                                    Dim needsToBeCleaned As Boolean = False
                                                    Try

                                                        If mode = EmailFileMode.EML Then
                                                            fName = sFileName
                                                        Else
                                                            fName = GetEmailImageName(Email, mode, lPtr)
                                                            If fName <> safeFileName(fName) Then
                                                                System.IO.File.Copy(u.EndsWith(attDir3, "\") & fName, u.EndsWith(attDir3, "\") & safeFileName(fName))
                                                                fName = safeFileName(fName)
                                                                System.Threading.Thread.Sleep(2000)
                                                                LogMessage("     File renamed with safeFileName: " & fName.ToString, True)
                                                            End If
                                                        End If

                                                        ' Size comes from the staged file on disk.
                                                        fileSize = FileLen(u.EndsWith(attDir3, "\") & fName)
                                                        ' A new token is requested for each upload.
                                                        Dim boxAccessCode As String = getBoxAccessCode(lCompanyKey, webDavServerKey)
                                                        If Not wud Is Nothing Then
                                                            wud = Nothing
                                                        End If
                                                        If wud Is Nothing Then
                                                            wud = New Webuploads
                                                            wud.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE"
                                                        End If
                                                        LogMessage("     Uploading to Box: " & fName.ToString, True)
                                                        'Upload file
                                                        With wud
                                                            .Reset()
                                                            ' Box expects a bearer token in the Authorization
                                                            ' header.
                                                            .Authorization = "Authorization: Bearer " & boxAccessCode
                                                            .URL = BOX_UPLOAD_URL
                                                            ' The upload form carries the file name, the parent
                                                            ' folder ID and the file content.
                                                            .AddFormVar("filename", "@" & fName)
                                                            .AddFormVar("parent_id", boxFolderID)
                                                            .AddFileVar("file", u.EndsWith(attDir3, "\") & fName)

                                                            .Upload()
                                                        End With
                                                        LogMessage("     Uploading to Box COMPLETE: " & fName.ToString, True)

                                                        ' The upload gives back no ID here, so the service
                                                        ' is asked for the file's ID by folder and name, and
                                                        ' then for a link.
                                                        fileID = getBoxFileID(lCompanyKey, webDavRootPath, boxFolderID, fName, webDavServerKey)
                                                        LogMessage("     Box File ID: " & fileID.ToString, True)
                                                        'Get link
                                                        sAttachmentPath = getBoxDownloadLink(lCompanyKey, fileID, webDavServerKey)

                                                    Catch uploadErr As Exception
                                                        ' One retry with a new token follows the first
                                                        ' failure.
                                                        LogMessage("     Error uploading file to Box for " & fName.ToString & " - " & uploadErr.Message, True)
                                                        LogMessage("     Retry upload " & fName.ToString, True)
                                                        Try
                                                            Dim boxAccessCode As String = getBoxAccessCode(lCompanyKey, webDavServerKey)

                                                            With wud
                                                                .Reset()
                                                                .Authorization = "Authorization: Bearer " & boxAccessCode
                                                                .URL = BOX_UPLOAD_URL
                                                                .AddFormVar("filename", "@" & fName)
                                                                .AddFormVar("parent_id", boxFolderID)
                                                                .AddFileVar("file", u.EndsWith(attDir3, "\") & fName)

                                                                .Upload()
                                                            End With
                                                            LogMessage("     Uploading to Box COMPLETE: " & fName.ToString, True)
                                                            fileID = getBoxFileID(lCompanyKey, webDavRootPath, boxFolderID, fName, webDavServerKey)
                                                            LogMessage("     Box File ID: " & fileID.ToString, True)
                                                            If fileID > 0 Then
                                                                needsToBeCleaned = False
                                                            End If
                                                        Catch retryErr As Exception
                                                            ' When the retry also fails the staged files are
                                                            ' kept, because needsToBeCleaned stops the folder
                                                            ' delete below.
                                                            needsToBeCleaned = True
                                                        Finally
                                                            wud = Nothing
                                                        End Try
                                                    Finally
                                                        wud = Nothing
                                                    End Try

                                                    ' Deletes the staging folder and everything in it
                                                    ' once the upload has been handled.
                                                    If Not needsToBeCleaned Then
                                                        Try
                                                            System.IO.Directory.Delete(u.EndsWith(attDir3, "\"), True)
                                                        Catch ex As Exception
                                                            LogMessage("     Unable to delete the sub folder for the attachment file: " & ex.Message, True)
                                                        End Try
                                                    End If
                                                Catch ex As Exception
                                                    LogMessage("     Unable to save attached file: " & ex.Message, True)
                                                End Try
                                            Else
                                                LogMessage("     Unable to create subfolder for attachment file", True)
                                            End If
                                        Else
                                            LogMessage("     Unable to create attachmentUpload folder", True)
                                        End If
                                    Else
                                        LogMessage("     Attachment folder not found on Box", True)
                                    End If

                                ' Handles plain Amazon servers and every type of 100 or more,
                                ' which share the S3 upload and differ only in where the settings
                                ' come from.
                                Case ServerType.AMAZON, Is >= ServerType.DORLEMEX_AMAZON_BASE

                                    sFileName = safeFileName(sFileName)
                                    Dim attDir2 As String = u.EndsWith(AppDomain.CurrentDomain.SetupInformation.ApplicationBase, "\") + "attachmentUpload"

                                    If u.FolderExists(u.EndsWith(AppDomain.CurrentDomain.SetupInformation.ApplicationBase, "\") + "attachmentUpload", True) Then
                                        Dim attDir3 As String = u.EndsWith(attDir2, "\") + uploadFolder

                                        If u.FolderExists(attDir3, True) Then

                                            Try

                                                If mode = EmailFileMode.EML Then
                                                    Email.SaveEml(u.EndsWith(attDir3, "\") + sFileName)
                                                Else
                                                    SetEmailImageName(Email, mode, lPtr, safeFileName(GetEmailImageName(Email, mode, lPtr)))
                                                    SaveEmailImageData(Email, mode, lPtr, attDir3)
                                                End If

                                                Try

                                                    Dim sTempFileName As String
                                                    If mode = EmailFileMode.EML Then
                                                        sTempFileName = sFileName
                                                    Else
                                                        sTempFileName = GetEmailImageName(Email, mode, lPtr)
                                                    End If
                                                    If sTempFileName <> safeFileName(sTempFileName) Then
                                                        System.IO.File.Copy(u.EndsWith(attDir3, "\") & sTempFileName, u.EndsWith(attDir3, "\") & safeFileName(sTempFileName))
                                                        sTempFileName = safeFileName(sTempFileName)
                                                        System.Threading.Thread.Sleep(2000)
                                                        LogMessage("     File renamed with safeFileName: " & sTempFileName.ToString, bForceWrite)
                                                    End If


                                                    Dim sPrefix As String = ""
                                                    Dim attData As Byte()
                                                    Dim requestHeaders As Dictionary(Of String, String)
                                                    Dim currentRequest As String

                                                    ' Types of 100 and above take the URL, bucket, key
                                                    ' prefix and encrypted keys from the service. A
                                                    ' plain Amazon row supplies the bucket through
                                                    ' RootPath and the encrypted keys through AuthToken.
                                                    If CInt(webDavServerType) >= ServerType.DORLEMEX_AMAZON_BASE Then
                                                        Dim amazonSettings As DORLEMEXAmazonSettings
                                                        Try
                                                            amazonSettings = getDORLEMEXAmazonSettings(lCompanyKey)
                                                            With amazonSettings
                                                                splitAccessKeys(.authToken)
                                                                webDavServerURL = .URL
                                                                amazonBucketName = .bucketName
                                                                sPrefix = .prefix
                                                            End With
                                                        Catch ex As Exception
                                                            LogMessage("    Error getting DORLEMEX Amazon Settings: " & ex.Message, bForceWrite)
                                                        End Try
                                                    Else
                                                        ' The keys are cleared first, so keys from an
                                                        ' earlier item or company are not reused if the
                                                        ' token cannot be split.
                                                        amazonBucketName = webDavRootPath
                                                        Me.amazonAccessKey = ""
                                                        Me.amazonSecretAccessKey = ""
                                                        splitAccessKeys(webDavUserName)
                                                    End If

                                                    attData = GetEmailImageData(Email, mode, lPtr)
                                                    fileSize = GetEmailImageSize(Email, mode, lPtr, attData)

                                                    'Upload file
                                                    requestHeaders = Nothing
                                                    ' The object key is the settings prefix,
                                                    ' "attachments/", the upload folder and the file
                                                    ' name. The signed request is sent by PutFile below.
                                                    currentRequest = prepareS3Request("PUT", webDavServerURL, sPrefix & "attachments/" & u.EndsWith(uploadFolder, "/") & sTempFileName, requestHeaders)

                                                    Dim linkURL = "https://attachment-links.example/production/"
                                                    ' The link adds the bucket name and a number from 1
                                                    ' to 10001: Rnd lies in [0,1), so Ceiling of Rnd
                                                    ' times 10000 gives 0 to 10000, and 1 is added.
                                                    sAttachmentPath = linkURL & sPrefix & "attachments/" & u.EndsWith(uploadFolder, "/") & sTempFileName & "?imageBucket=" & amazonBucketName & "&rando=" & (CInt(Math.Ceiling(Rnd() * 10000)) + 1)

                                                    Dim putFileResp As String = ""
                                                    ' A false result from PutFile is only logged; the
                                                    ' attachment row is still written afterwards.
                                                    If Not AwsSigV4.PutFile(currentRequest, requestHeaders, u.EndsWith(attDir3, "\") & sTempFileName, putFileResp) Then
                                                        LogMessage("     Error uploading file to Amazon: " & putFileResp, bForceWrite)
                                                    End If

                                                Catch uploadErr As Exception
                                                    LogMessage("     Error uploading file to Amazon: " & uploadErr.Message, bForceWrite)
                                                End Try

                                                ' The staged copy is removed whether or not the
                                                ' upload succeeded.
                                                Try
                                                    System.IO.Directory.Delete(u.EndsWith(attDir3, "\"), True)
                                                Catch ex As Exception
                                                    LogMessage("     Unable to delete the sub folder for the attachment file: " & ex.Message, bForceWrite)
                                                End Try

                                            Catch ex As Exception
                                                LogMessage("     Unable to save attached file: " & ex.Message, bForceWrite)
                                            End Try

                                        Else
                                            LogMessage("     Unable to create subfolder for attachment file", bForceWrite)
                                        End If
                                    Else
                                        LogMessage("     Unable to create attachmentUpload folder", bForceWrite)
                                    End If

                            End Select


                            ' Add the Attachment Object
                            d.RemoveParameters()
                            ' Inserts the attachment row for the uploaded file. The upload folder
                            ' name is stored as its path, and the returned key is used for the
                            ' inline-image and EML links.
                            d.AddParameter("@CompanyKey", lCompanyKey)
                            d.AddParameter("@AssociatedEntity", SqlDbType.VarChar, 50, "tActivity")
                            d.AddParameter("@EntityKey", SqlDbType.Int, 16, lProjectNoteKey)
                            d.AddParameter("@AddedBy", SqlDbType.Int, 16, 0)
                            d.AddParameter("@FileName", SqlDbType.VarChar, 255, sFileName)
                            d.AddParameter("@Comments", SqlDbType.VarChar, 1000, sSubject)

                            d.AddParameter("@Path", uploadFolder)
                            ' Only Box uploads set a file ID; the other server types pass an empty
                            ' one.
                            d.AddParameter("@FileID", u.DBValue(u.OverrideBlank(fileID)))
                            d.AddParameter("@Size", SqlDbType.Int, 16, fileSize)
                            d.ExecNonQuery("sptAttachmentInsertWebDav")
                            lAttachKey = d.ReturnValue

                            ' save attachment link to activity if there's a content ID (image file)
                            If hasRTEBeta Then
                                ' With the rich-text lab on, inline images are linked to the
                                ' activity so their "cid:" references can be replaced by the
                                ' stored URL.
                                Dim sbMime As New Chilkat.StringBuilder
                                Email.GetMimeSb(sbMime)
                                Dim bMime As New Chilkat.Mime
                                Dim success As Boolean = bMime.LoadMimeSb(sbMime)
                                ' Only Embedded-mode items qualify: either the item's own content
                                ' type is alternative or related, or the whole message is
                                ' multipart/mixed or multipart/related.
                                If (mode = EmailFileMode.Embedded And (Email.GetRelatedContentType(CInt(lPtr)) = "multipart/alternative" _
                                            Or Email.GetRelatedContentType(CInt(lPtr)) = "multipart/related")) _
                                            Or (bMime.ContentType = "multipart/mixed" And mode = EmailFileMode.Embedded) _
                                            Or (bMime.ContentType = "multipart/related" And mode = EmailFileMode.Embedded) Then
                                    Dim contentID As String = GetEmailImageContentID(Email, mode, lPtr)
                                    d.RemoveParameters()
                                    d.AddParameter("@AttachmentKey", lAttachKey)
                                    ' Stored in "cid:<id>" form, the same form the HTML body uses
                                    ' to reference the image.
                                    d.AddParameter("@ContentID", "cid:" & contentID)
                                    d.AddParameter("@URL", sAttachmentPath)
                                    d.ExecNonQuery("sptActivityUpdateInlineImage")
                                End If

                                ' Records which attachment holds the activity's full .eml copy.
                                If mode = EmailFileMode.EML Then
                                    d.RemoveParameters()
                                    d.AddParameter("@ActivityKey", lProjectNoteKey)
                                    d.AddParameter("@AttachmentKey", lAttachKey)
                                    d.ExecNonQuery("sptActivityUpdateEMLAttachmentKey")
                                End If

                            End If


                        Catch ex As Exception
                            LogMessage("     Error during WebDav upload. " & ex.Message, bForceWrite)
                        End Try

                    End If

                Else

                    ' The row insert and the file save form one transaction, so a failure leaves
                    ' no row pointing at a missing file.
                    d.BeginTransaction()

                    d.RemoveParameters()
                    d.AddParameter("@CompanyKey", lCompanyKey)
                    d.AddParameter("@AssociatedEntity", SqlDbType.VarChar, 50, "tActivity")
                    d.AddParameter("@EntityKey", SqlDbType.Int, 16, lProjectNoteKey)
                    d.AddParameter("@AddedBy", SqlDbType.Int, 16, 0)
                    d.AddParameter("@FileName", SqlDbType.VarChar, 255, sFileName)
                    d.AddParameter("@Comments", SqlDbType.VarChar, 1000, sSubject)
                    ' The new attachment key comes back through the @oIdentity output parameter
                    ' and also becomes the file's name on disk.
                    d.AddParameter("@oIdentity", SqlDbType.Int, ParameterDirection.Output)

                    d.ExecNonQuery("sptAttachmentInsert")

                    If d.ErrorCount = 0 Then

                        lAttachKey = d.GetParameterValue("@oIdentity")
                        ' Renaming the item to "<key>.<ext>", for example "5012.pdf", makes the
                        ' folder save write the file under its attachment key.
                        SetEmailImageName(Email, mode, lPtr, lAttachKey & "." & safeFileName(sFileExt))
                        ' Attachments and related items are saved into the folder sPath; EML mode
                        ' needs a full file name, so the key-based name is appended to the path.
                        SaveEmailImageData(Email, mode, lPtr, sPath & IIf(mode = EmailFileMode.EML, lAttachKey & "." & safeFileName(sFileExt), ""))
                        LogMessage("     Attachment Added", bForceWrite)
                        d.CommitTransaction()

                    Else

                        LogMessage("     Error saving attachment", bForceWrite)
                        d.RollbackTransaction()

                    End If
                End If


            Catch ex As Exception
                LogMessage("     Error saving attachment " & ex.Message & ex.StackTrace & " " & Email.LastErrorText, True)
                ' Any exception in either branch rolls back, which matters for the local branch
                ' that opened a transaction.
                d.RollbackTransaction()
            End Try

        Next
    End Sub

    ''' <summary>
    ''' Looks up a project by the text in the first "[[ ... ]]" pair. It returns 0 when no complete
    ''' pair exists, -1 when no project matches or the query fails, and otherwise the ProjectKey.
    ''' </summary>
    Protected Function ExtractProjectKey(lCompanyKey As Long, sText As String) As Integer

        Dim lPtr1 As Integer
        Dim lPtr2 As Integer
        Dim sTemp As String
        Dim lProjectKey As Long


        ' InStr is one-based and returns 0 when the text is absent, so 0 here means the body has
        ' no project tag.
        lPtr1 = InStr(sText, "[[")

        If lPtr1 > 0 Then
            lPtr2 = InStr(lPtr1, sText, "]]")
            If lPtr2 > 0 Then
                sTemp = sText.Substring(lPtr1, lPtr2 - lPtr1)
            Else
                Return 0
            End If
        Else
            Return 0
        End If

        ' The tag is trimmed, cut to 50 characters and upper-cased before the lookup.
        sTemp = UCase(Left(sTemp.Trim, 50))

        sTemp = u.DBSafe(sTemp)
        ' Saved for SendErrorMessage, which quotes it if no project, campaign or lead matches.
        extractedProjectNumber = sTemp
        Try
            Dim sSQL As String
            ' The project number is compared in upper case on both sides, so tags are matched
            ' regardless of case.
            sSQL = " SELECT ProjectKey FROM tProject (NOLOCK) WHERE CompanyKey = " & lCompanyKey
            sSQL = sSQL & " AND UPPER(ProjectNumber) = @ProjectNumber"
            d.RemoveParameters()
            d.AddParameter("@ProjectNumber", sTemp.ToUpper)
            lProjectKey = d.ExecScalar(CommandType.Text, sSQL)
            ' A missing match yields 0 from the query, which is turned into -1 so callers can tell
            ' "tag not found" apart from "no tag".
            If lProjectKey = 0 Then
                lProjectKey = -1
            End If
        Catch
            lProjectKey = -1
        End Try

        Return lProjectKey
    End Function

    ''' <summary>
    ''' Same tag parsing as ExtractProjectKey, but the tag is read as a numeric LeadID. It returns 0
    ''' without a tag, -1 when no lead matches, and otherwise the LeadKey.
    ''' </summary>
    Protected Function ExtractLeadKey(lCompanyKey As Long, sText As String) As Integer

        Dim lPtr1 As Integer
        Dim lPtr2 As Integer
        Dim sTemp As String
        Dim lLeadKey As Long

        lPtr1 = InStr(sText, "[[")

        If lPtr1 > 0 Then
            lPtr2 = InStr(lPtr1, sText, "]]")
            If lPtr2 > 0 Then
                sTemp = sText.Substring(lPtr1, lPtr2 - lPtr1)
            Else
                Return 0
            End If
        Else
            Return 0
        End If

        sTemp = UCase(Left(sTemp.Trim, 50))

        sTemp = u.DBSafe(sTemp)

        Dim iLeadID As Integer

        ' Non-numeric text leaves iLeadID at 0, so the lookup searches for LeadID 0.
        Int32.TryParse(sTemp, iLeadID)

        Try
            Dim sSQL As String
            sSQL = " SELECT LeadKey FROM tLead (NOLOCK) WHERE CompanyKey = " & lCompanyKey
            sSQL = sSQL & " AND LeadID = " & iLeadID & ""
            d.RemoveParameters()
            lLeadKey = d.ExecScalar(CommandType.Text, sSQL)
            If lLeadKey = 0 Then
                lLeadKey = -1
            End If
        Catch
            lLeadKey = -1
        End Try

        Return lLeadKey
    End Function
    ''' <summary>
    ''' Same tag parsing again, matched against the CampaignID in upper case. It returns 0 without a
    ''' tag, -1 without a match, and otherwise the CampaignKey.
    ''' </summary>
    Protected Function ExtractCampaignKey(lCompanyKey As Long, sText As String) As Integer

        Dim lPtr1 As Integer
        Dim lPtr2 As Integer
        Dim sTemp As String
        Dim lCampaignKey As Long

        lPtr1 = InStr(sText, "[[")

        If lPtr1 > 0 Then
            lPtr2 = InStr(lPtr1, sText, "]]")
            If lPtr2 > 0 Then
                sTemp = sText.Substring(lPtr1, lPtr2 - lPtr1)
            Else
                Return 0
            End If
        Else

            Return 0
        End If

        sTemp = UCase(Left(sTemp.Trim, 50))

        sTemp = u.DBSafe(sTemp)

        Try
            Dim sSQL As String
            sSQL = " SELECT CampaignKey FROM tCampaign (NOLOCK) WHERE CompanyKey = " & lCompanyKey
            sSQL = sSQL & " AND UPPER(CampaignID) = @CampaignID"
            d.RemoveParameters()
            d.AddParameter("@CampaignID", sTemp)
            lCampaignKey = d.ExecScalar(CommandType.Text, sSQL)
            If lCampaignKey = 0 Then
                lCampaignKey = -1
            End If
        Catch
            lCampaignKey = -1
        End Try

        Return lCampaignKey
    End Function
    ''' <summary>
    ''' Tells the sender that their message could not be filed, quoting the tag and body. ReadEmails
    ''' calls it with the project key, which is -1 in that case.
    ''' </summary>
    Protected Sub SendErrorMessage(lError As Long, sFromAddress As String, sBody As String, lCompanyKey As Long)

        ' if there is an activity with the project number that could not be determined...
        If lError > 0 Then
            Exit Sub
        End If

        ' if there is no valid email address...
        If Not u.ValidateEMail(sFromAddress) Then
            Exit Sub
        End If


        ' Built with user key 0, since the sender is not necessarily a user.
        Dim oEmailV2 = New EmailV2(msConn, s, TMSettings, lCompanyKey, 0)

        Dim es As New ASObject
        es("extractedProjectNumber") = extractedProjectNumber
        es("body") = sBody

        With oEmailV2
            .addTo(sFromAddress, "")
            ' The subject is passed through localizeSubject for the DiaryError email type before
            ' sending.
            .subject = .localizeSubject("|0|Error when reading a Evrebex Activity Email|", EmailV2.EmailType.DiaryError)

            .from = s.SystemEmail(lCompanyKey)


            ' The mail is sent only when the DiaryError page renders to a positive template ID.
            If .processEmailPage(EmailV2.EmailType.DiaryError, 0, Nothing, False, es) > 0 Then
                LogMessage("     Sending Error Email: " & sBody, bForceWrite)
                .sendMail()
            End If
        End With
        ' Cleared so the next error mail cannot quote this message's tag; the early exits above
        ' leave it unchanged.
        extractedProjectNumber = ""

    End Sub

    ''' <summary>
    ''' Warns every administrator with an email address that the mailbox could not be read, naming
    ''' the database, the POP server and the error. A company without a valid system address sends
    ''' nothing.
    ''' </summary>
    Protected Sub SendReadEmailsErrorMessage(strErrorMessage As String, lCompanyKey As Long)
        If Not u.ValidateEMail(s.SystemEmail(lCompanyKey)) Then
            Exit Sub
        End If

        Dim oEmailV2 = New EmailV2(msConn, s, TMSettings, lCompanyKey, 0)
        With oEmailV2
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", lCompanyKey)
            Dim dt As DataTable = d.ExecuteDataTable("sptUserGetAllAdmin")

            ' No administrators, or none with an address, means no mail.
            If dt.Rows.Count = 0 Then
                Exit Sub
            End If

            Dim row As DataRow
            Dim sEmailList As String = ""
            For Each row In dt.Rows
                If u.OverrideNull(row("Email"), "") <> "" Then
                    .addTo(row("Email"), row("FormattedName"))
                    sEmailList = sEmailList & row("Email") & ", "
                End If
            Next

            ' Removes the trailing separator for the log: "a@x, b@y, " becomes "a@x, b@y".
            If sEmailList.Length > 0 Then
                sEmailList = sEmailList.Substring(0, sEmailList.Length - 2)
            Else
                Exit Sub
            End If

            .subject = "Error when reading Evrebex incoming emails"

            .from = s.SystemEmail(lCompanyKey)

            Dim es As New ASObject
            es("database") = msDatabase
            es("popServer") = popServer
            es("errorMessage") = strErrorMessage

            ' The mail is sent only when the DiaryPOPError page renders a positive template ID;
            ' the log entry is written only after a successful send.
            If .processEmailPage(EmailV2.EmailType.DiaryPOPError, 0, Nothing, False, es) > 0 Then
                If .sendMail() Then

                    LogMessage("     Warning Email Sent To: " & sEmailList, bForceWrite)
                End If
            End If
        End With
    End Sub


    ''' <summary>
    ''' Sends a plain-text notice to the original sender that an attachment could not be saved,
    ''' using the SMTP fields of this class. A sender address that fails validation gets nothing.
    ''' </summary>
    Protected Sub SendAttachmentUploadErrorEmail(lError As Long, Email As Chilkat.Email, lCompanyKey As Long)

        If Not u.ValidateEMail(Email.FromAddress) Then
            Exit Sub
        End If

        ' The SMTP object is given the system address and the ForceSystemAsFrom setting of the
        ' company.
        Dim oSMTP As New SMTP(s.SystemEmail(lCompanyKey), s.ForceSystemAsFrom(lCompanyKey), nonSSOPrefix, Me.TMSettings)
        oSMTP.d = d

        Dim sTemp As String

        sTemp = "Do Not respond To this email." & vbCrLf & vbCrLf
        sTemp = sTemp & "Your diary email attachment was unable To be saved In Evrebex."

        oSMTP.Body = sTemp
        oSMTP.AddTo(Email.FromAddress, "")

        oSMTP.Subject = "Error Saving Diary Attachment - " & Email.Subject

        oSMTP.From = s.SystemEmail(lCompanyKey)

        oSMTP.SMTPServer = SMTPServer
        oSMTP.SMTPPassword = SMTPPassword
        oSMTP.SMTPUserID = SMTPUserID
        oSMTP.SMTPAuthMethod = SMTPAuthMethod
        oSMTP.SMTPPort = SMTPPort
        oSMTP.SMTPSSL = SMTPSSL


        oSMTP.SendMail(lCompanyKey)

    End Sub


    ''' <summary>
    ''' Adds the message's To, Cc or Bcc addresses to the matching collection. Each address is
    ''' stripped to the part inside angle brackets, checked, and added once. Any sType other than
    ''' "To" or "Cc" is treated as Bcc.
    ''' </summary>
    Protected Sub GetToCc(sType As String, email As Chilkat.Email)

        Dim iPtr As Integer
        Dim sTemp As String

        If sType = "To" Then
            For iPtr = 0 To email.NumTo - 1
                sTemp = ExtractToAddress(email.GetTo(iPtr))
                If sTemp.Length > 0 Then
                    If u.ValidateEMail(sTemp) Then
                        ' The address is also the collection key, so Contains stops duplicates; VB
                        ' Collection keys compare without regard to case.
                        If Not mcolTo.Contains(sTemp) Then
                            mcolTo.Add(sTemp, sTemp)
                        End If
                    End If
                End If
            Next
        ElseIf sType = "Cc" Then
            For iPtr = 0 To email.NumCC - 1
                sTemp = ExtractToAddress(email.GetCC(iPtr))
                If sTemp.Length > 0 Then
                    If u.ValidateEMail(sTemp) Then
                        If Not mcolCc.Contains(sTemp) Then
                            mcolCc.Add(sTemp, sTemp)
                        End If
                    End If
                End If
            Next
        Else
            For iPtr = 0 To email.NumBcc - 1
                sTemp = ExtractToAddress(email.GetBcc(iPtr))
                If sTemp.Length > 0 Then
                    If u.ValidateEMail(sTemp) Then
                        If Not mcolBCc.Contains(sTemp) Then
                            mcolBCc.Add(sTemp, sTemp)
                        End If
                    End If
                End If
            Next
        End If

    End Sub

    Protected Function ExtractToAddress(sRawToAddress As String) As String

        Dim iPtr As Integer
        Dim sTemp As String

        If InStr(sRawToAddress, "<") = 0 Then
            Return sRawToAddress
        Else
            iPtr = InStr(sRawToAddress, "<")
            If iPtr > 0 Then
                Dim iEnd As Integer
                iEnd = InStr(iPtr, sRawToAddress, ">")
                If iEnd > 0 Then
                    sTemp = sRawToAddress.Substring(iPtr, iEnd - iPtr)
                End If
            End If

            sTemp = Replace(sTemp, "<", "")
            sTemp = Replace(sTemp, ">", "")

            Return sTemp
        End If
    End Function

    ''' <summary>
    ''' Finds the activity this message continues: the highest ActivityKey in the same company and
    ''' project whose subject starts with this subject, with a leading "re" prefix removed. It
    ''' returns 0 when none matches.
    ''' </summary>
    Protected Function FindParentNote(lCompanyKey As Long, lProjectKey As Long, sSubject As String) As Long
        'Process for finding the parent note
        'The idea is oldest note with the sanme subject.  Re: should be stripped from the subject
        Dim results() As String = Split(sSubject, " ")

        Dim s As String = ""

        ' Only a three-character "re " or "re:" prefix, in any case, is removed. For example, "Re:
        ' Roof leak" becomes "Roof leak" after the trim.
        If Left(sSubject, 3).ToLower = "re " Or Left(sSubject, 3).ToLower = "re:" Then
            s += Mid(sSubject, 4)
        Else
            s = sSubject
        End If
        s = s.Trim
        ' ISNULL with MAX yields one row with 0 when nothing matches. The subject is passed as a
        ' parameter and used as a prefix in the LIKE pattern.
        Dim sSQL As String = "Select ISNULL(MAX(ActivityKey), 0) as NoteKey from tActivity (nolock) Where CompanyKey = " & lCompanyKey
        sSQL = sSQL & " and ProjectKey = " & lProjectKey
        sSQL = sSQL & " and Subject like @Subject + '%'"
        d.RemoveParameters()
        d.AddParameter("@Subject", s)
        LogMessage("     FindParentNote SQL: " & sSQL, bForceWrite)
        Dim dr As DataRow = d.ExecuteDataRow(CommandType.Text, sSQL)
        If d.Populated Then
            Return dr("NoteKey")
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Creates one activity from an incoming message and links it to its project, contact company,
    ''' lead or campaign. It returns the new key, or 0 for a duplicate or a database error.
    ''' </summary>
    Protected Function SaveProjectNote(lCompanyKey As Long, lProjectKey As Long, sSubject As String, sBody As String, sFromAddress As String, iVisibleToClient As Integer, DefaultActivityTypeKey As Long, lLeadKey As Long, lCampaignKey As Long) As Long

        Dim sNotes As String
        Dim lProjectNoteKey As Long
        Dim dv As DataView
        Dim lUserKey As Long
        Dim lCompanyKey2 As Long = 0
        Dim lFromContactKey As Long
        Dim dvUser As DataView

        ' Stored notes are the subject, a line break, and then the body.
        sNotes = sSubject & vbCrLf & sBody

        ' A parent found by subject makes the new note part of that thread; the parent's root key
        ' keeps the whole thread under one root.
        Dim lParentNoteKey As Long = FindParentNote(lCompanyKey, lProjectKey, sSubject)
        Dim lRootNoteKey As Long

        If lParentNoteKey > 0 Then
            Dim sSQL = "SELECT ISNULL(RootActivityKey, 0) AS RootActivityKey FROM tActivity (nolock) WHERE ActivityKey = " & lParentNoteKey
            Dim row As DataRow = d.ExecuteDataRow(CommandType.Text, sSQL)
            If Not row Is Nothing Then
                lRootNoteKey = u.OverrideNull(row("RootActivityKey"), 0)
            End If
        End If

        ' The entity is Activity unless a project key is given, in which case it becomes Diary.
        Dim sActivityEntity As String = "Activity"

        ' If ProjectKey > 0 then get the Users subscribed...
        Dim f As New Functions
        f.d = New DAL(msConn)

        ' The first To address that belongs to a company user becomes the contact, and that user's
        ' company becomes the contact company; later addresses are not checked.
        If mcolTo.Count > 0 Then
            For Each s As String In mcolTo
                lFromContactKey = getUserKeyFromEmail(lCompanyKey, s)
                If lFromContactKey > 0 Then
                    Dim row As DataRow = f.GetUserRow(lFromContactKey)
                    If Not row Is Nothing Then
                        lCompanyKey2 = u.OverrideNull(row("CompanyKey"), 0)
                    End If

                    Exit For

                End If
            Next
        End If


        ' Find User from the  - This presumes that one might not have been able to determine it before by the name


        d.RemoveParameters()
        d.AddParameter("@Email", sFromAddress)
        d.AddParameter("@CompanyKey", lCompanyKey)
        ' Matches the sender to a user of the company; an unknown sender leaves user key 0 on the
        ' new note.
        dvUser = d.ExecuteDataView("sptUserGetByEmail")

        If d.Populated Then
            lUserKey = getUserKeyFromEmail(lCompanyKey, sFromAddress)
        End If

        ' Users subscribed to the project's diary are read now and copied into a temp table after
        ' the insert.
        If lProjectKey > 0 Then
            d.RemoveParameters()
            d.AddParameter("ProjectKey", lProjectKey)
            d.AddParameter("SubscribeDiary", 1)
            dv = d.ExecuteDataView("sptProjectGetSubscribedUsers")
            sActivityEntity = ACTIVITY_ENTITY_DIARY
        End If


        d.RemoveParameters()
        ' Activity key 0 asks sptActivityUpdate to insert rather than update. The same sender key
        ' is stored as owner, assignee and originator, and the note is created already completed.
        d.AddParameter("@ActivityKey", 0)
        d.AddParameter("@CompanyKey", lCompanyKey)
        d.AddParameter("@UserKey", lUserKey)
        d.AddParameter("@ParentActivityKey", lParentNoteKey)
        d.AddParameter("@RootActivityKey", lRootNoteKey)
        d.AddParameter("@Private", 0)
        d.AddParameter("@Type", DBNull.Value)
        d.AddParameter("@Priority", 2)
        d.AddParameter("@Subject", sSubject)
        d.AddParameter("@ContactCompanyKey", u.DBValue(lCompanyKey2, 0))
        d.AddParameter("@ContactKey", lFromContactKey)
        d.AddParameter("@UserLeadKey", DBNull.Value)
        d.AddParameter("@LeadKey", u.DBValue(lLeadKey, 0))
        d.AddParameter("@ProjectKey", lProjectKey)
        d.AddParameter("@TaskKey", 0)
        d.AddParameter("@CMFolderKey", 0)
        d.AddParameter("@StandardActivityKey", DBNull.Value)
        d.AddParameter("@ActivityTypeKey", DefaultActivityTypeKey)
        d.AddParameter("@AssignedUserKey", lUserKey)
        d.AddParameter("@OriginatorUserKey", lUserKey)
        d.AddParameter("@VisibleToClient", iVisibleToClient)
        d.AddParameter("@Outcome", DBNull.Value)
        d.AddParameter("@ActivityDate", Now.ToUniversalTime)
        d.AddParameter("@StartTime", DBNull.Value)
        d.AddParameter("@EndTime", DBNull.Value)
        d.AddParameter("@ReminderMinutes", 0)
        d.AddParameter("@Completed", 1)
        d.AddParameter("@DateCompleted", Now)
        d.AddParameter("@Notes", sNotes)
        d.AddParameter("@ActivityEntity", sActivityEntity)
        d.AddParameter("@CreatedFromEmail", 1)

        d.ExecNonQuery("sptActivityUpdate")
        ' The procedure's return value is the new key; a negative value marks a duplicate.
        lProjectNoteKey = d.ReturnValue

        If d.ErrorCount = 0 Then
            If lProjectNoteKey < 0 Then
                'Duplicate Project Note
                Return 0
            Else


                ' Set the DiaryReadMessageSent as True
                If lProjectKey > 0 Then
                    ' The project link is added without refreshing the latest-activity fields.
                    addLink(lProjectNoteKey, lProjectKey, "tProject", False)

                    ' The user keys are added to a temporary table so that the sproc is called only once
                    ' instead of making a separate "add link" call for each user.

                    Dim inserter As String = ""
                    ' Keeping the connection open is required because #UserKeys is a session temp
                    ' table; sptActivityEmailUpdateFromDiary must run on the same connection to
                    ' see it.
                    d.AutoCloseConnection = False

                    inserter = "CREATE TABLE #UserKeys (UserKey int NULL, IsClient int NULL)"
                    d.RemoveParameters()
                    d.ExecNonQuery(CommandType.Text, inserter)

                    For Each drv As DataRowView In dv
                        Dim lUserKey2 As Long

                        lUserKey2 = u.OverrideBlank(drv("UserKey"), 0, "")

                        If (lUserKey2 > 0) Then
                            ' Inserts one row per subscriber with a positive key; other rows are
                            ' skipped.
                            inserter = "INSERT #UserKeys (UserKey) VALUES (" & lUserKey2 & ")"
                            d.ExecNonQuery(CommandType.Text, inserter)
                        End If
                    Next

                    d.RemoveParameters()
                    d.AddParameter("@ActivityKey", lProjectNoteKey)
                    ' Reads #UserKeys in one call instead of one call per subscriber.
                    d.ExecNonQuery("sptActivityEmailUpdateFromDiary")

                    ' Restored so later calls close their connections again.
                    d.AutoCloseConnection = True

                    ' Pushes a real-time update for the new diary note; only project notes send
                    ' one.
                    diaryUpdatedRTN(lCompanyKey, lProjectNoteKey, lProjectKey)

                End If

                ' Links the contact's company found from the To list, when there is one.
                If lCompanyKey2 > 0 Then
                    addLink(lProjectNoteKey, lCompanyKey2, "tCompany")
                End If
                ' A lead note is linked to the lead and, when set, to the lead's contact company.
                If lLeadKey > 0 Then
                    addLink(lProjectNoteKey, lLeadKey, "tLead")
                    Dim oppRow As DataRow = f.GetLeadRow(lLeadKey)
                    If u.OverrideBlank(oppRow("ContactCompanyKey")) > 0 Then
                        addLink(lProjectNoteKey, oppRow("ContactCompanyKey"), "tCompany")
                    End If
                End If
                ' A campaign note is linked to the campaign and, when set, to the campaign's
                ' client company.
                If lCampaignKey > 0 Then
                    addLink(lProjectNoteKey, lCampaignKey, "tCampaign")
                    Dim row As DataRow = f.GetCampaignRow(lCampaignKey)
                    If u.OverrideBlank(row("ClientKey")) > 0 Then
                        addLink(lProjectNoteKey, row("ClientKey"), "tCompany")
                    End If
                End If
                Return lProjectNoteKey
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Sends a "diaryUpdated" real-time notification for the company. The payload carries the
    ''' activity key, the project as tProject, and every key in the activity's thread. Any error is
    ''' swallowed so mail processing continues.
    ''' </summary>
    Private Sub diaryUpdatedRTN(companyKey As Long, activityKey As Long, projectKey As Long)
        Try
            Dim payload As New ASObject
            payload("activityKey") = activityKey
            payload("entity") = "tProject"
            payload("entityKey") = projectKey

            Dim threadKeys As New ArrayList
            d.RemoveParameters()
            d.AddParameter("ActivityKey", activityKey)
            ' sptActivityGetThread lists the activities of the thread; their keys are collected so
            ' clients can refresh the whole thread.
            Dim activities As DataTable = d.ExecuteDataTable("sptActivityGetThread")
            If Not activities Is Nothing Then
                Dim row As DataRow
                For Each row In activities.Rows
                    threadKeys.Add(u.OverrideNull(row("ActivityKey"), 0))
                Next
            End If
            payload("threadKeys") = threadKeys.ToArray()

            u.realTimeNotification(TMSettings.WebPublicSiteAddress, TMSettings.SiteID, companyKey, "diaryUpdated", payload)

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Finds the user key for an address among active users. A single match wins; with several
    ''' matches, the first one with an owner company wins; otherwise the first active match is
    ''' returned. It returns 0 when nothing matches.
    ''' </summary>
    Private Function getUserKeyFromEmail(companyKey As Long, email As String) As Long
        d.RemoveParameters()
        d.AddParameter("@Email", email)
        d.AddParameter("@CompanyKey", companyKey)
        Dim dv As DataView = d.ExecuteDataView("sptUserGetByEmail")

        ' The filter limits both the single-match test and the fallbacks below to active users.
        dv.RowFilter = "Active = 1"

        If d.Populated Then

            ' For example, two active matches where only the second has an OwnerCompanyKey return
            ' the second; if neither has one, the first is returned.
            If dv.Count = 1 Then
                Return u.OverrideNull(dv(0)("UserKey"), 0)
            Else
                For Each drv As DataRowView In dv
                    If u.OverrideNull(drv("OwnerCompanyKey"), 0) > 0 Then
                        Return u.OverrideNull(drv("UserKey"), 0)
                    End If
                Next
            End If

            If dv.Count > 0 Then
                Return u.OverrideNull(dv(0)("UserKey"), 0)
            End If
            Return 0
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Returns the first user matching the address that has an OwnerCompanyKey above 0, active or
    ''' not, or 0 when none has one.
    ''' </summary>
    Private Function getContactUserKeyFromEmail(companyKey As Long, email As String) As Long
        d.RemoveParameters()
        d.AddParameter("@Email", email)
        d.AddParameter("@CompanyKey", companyKey)
        Dim dv As DataView = d.ExecuteDataView("sptUserGetByEmail")
        If d.Populated Then
            For Each drv As DataRowView In dv
                If u.OverrideNull(drv("OwnerCompanyKey"), 0) > 0 Then
                    Return u.OverrideNull(drv("UserKey"), 0)
                End If
            Next
            Return 0
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns the key of the first user lead matching the address, or 0.
    ''' </summary>
    Private Function getUserLeadKeyFromEmail(companyKey As Long, email As String) As Long
        d.RemoveParameters()
        d.AddParameter("@Email", email)
        d.AddParameter("@CompanyKey", companyKey)
        Dim dv As DataView = d.ExecuteDataView("sptUserLeadGetByEmail")
        If d.Populated Then
            Return u.OverrideNull(dv(0)("UserLeadKey"), 0)
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Adds a link from an activity to an entity through sptActivityLinkUpdate. When updateEntity
    ''' is true, it then refreshes the latest-activity keys of updateLatestEntity for the same key.
    ''' </summary>
    Private Sub addLink(activityKey As Long, userKey As Long, Optional entity As String = "tUser", Optional updateEntity As Boolean = True, Optional updateLatestEntity As String = "tUser")
        d.RemoveParameters()
        d.AddParameter("@ActivityKey", activityKey)
        d.AddParameter("@Entity", entity)
        d.AddParameter("@EntityKey", userKey)
        d.AddParameter("@Action", "insert")

        d.ExecNonQuery("sptActivityLinkUpdate")

        If updateEntity Then
            updateEntityLatest(userKey, updateLatestEntity)
        End If

    End Sub

    ''' <summary>
    ''' Links the note to every To, Cc and Bcc address, and msFrom, that belongs to a contact user,
    ''' or else to a user lead. It returns true when at least one link was added, and false when the
    ''' lists are empty.
    ''' </summary>
    Protected Function SaveUsers(activityKey As Long, companyKey As Long) As Boolean

        Dim sUserNotificationList As String
        Dim lUserKey As Long

        Dim bReturn As Boolean

        LogMessage("     Saving Users", bForceWrite)
        ' Exit Function here returns the default False.
        If mcolTo.Count + mcolCc.Count + mcolBCc.Count = 0 Then
            Exit Function
        End If

        Try

            ' For each address a contact user is tried first, and a user lead only when no contact
            ' user matches; a link is added only for a positive key.
            For Each sUserNotificationList In mcolTo
                lUserKey = getContactUserKeyFromEmail(companyKey, sUserNotificationList)
                If lUserKey > 0 Then
                    bReturn = True
                    addLink(activityKey, lUserKey, "tUser")
                Else
                    lUserKey = getUserLeadKeyFromEmail(companyKey, sUserNotificationList)
                    If lUserKey > 0 Then
                        bReturn = True
                        addLink(activityKey, lUserKey, "tUserLead", True, "tUserLead")
                    End If
                End If
            Next

            For Each sUserNotificationList In mcolCc
                lUserKey = getContactUserKeyFromEmail(companyKey, sUserNotificationList)
                If lUserKey > 0 Then
                    bReturn = True
                    addLink(activityKey, lUserKey, "tUser")
                Else
                    lUserKey = getUserLeadKeyFromEmail(companyKey, sUserNotificationList)
                    If lUserKey > 0 Then
                        bReturn = True
                        addLink(activityKey, lUserKey, "tUserLead", True, "tUserLead")
                    End If
                End If
            Next

            For Each sUserNotificationList In mcolBCc
                lUserKey = getContactUserKeyFromEmail(companyKey, sUserNotificationList)
                If lUserKey > 0 Then
                    bReturn = True
                    addLink(activityKey, lUserKey, "tUser")
                Else
                    lUserKey = getUserLeadKeyFromEmail(companyKey, sUserNotificationList)
                    If lUserKey > 0 Then
                        bReturn = True
                        addLink(activityKey, lUserKey, "tUserLead", True, "tUserLead")
                    End If
                End If
            Next

            If u.OverrideBlank(msFrom).Length > 0 Then
                lUserKey = getContactUserKeyFromEmail(companyKey, msFrom)
                If lUserKey > 0 Then
                    bReturn = True
                    addLink(activityKey, lUserKey, "tUser")
                Else
                    lUserKey = getUserLeadKeyFromEmail(companyKey, msFrom)
                    If lUserKey > 0 Then
                        bReturn = True
                        addLink(activityKey, lUserKey, "tUserLead", True, "tUserLead")
                    End If
                End If
            End If

        Catch ex As Exception

        End Try

        ' Any failure stops the linking and is swallowed; links already added stay and the flag is
        ' returned as it stands.
        Return bReturn

    End Function

    ''' <summary>
    ''' Recomputes an entity's next and last activity. Next is the earliest-dated incomplete
    ''' activity with a date; last is the activity with the latest completion date. Both are saved
    ''' through sptActivityUpdateLatest, with 0 when none exists.
    ''' </summary>
    Private Sub updateEntityLatest(entityKey As Long, Optional entity As String = "tUser")
        Dim nextKey As Long = 0
        Dim lastKey As Long = 0
        d.RemoveParameters()
        d.AddParameter("@Entity", entity)
        d.AddParameter("@EntityKey", entityKey)
        Dim dvActivity As DataView = d.ExecuteDataView("sptActivityGetAllForEntity")
        ' Sorting by date and filtering to incomplete rows makes the first dated row the next
        ' activity.
        dvActivity.Sort = "ActivityDate"
        dvActivity.RowFilter = "ISNULL(Completed, 0) = 0"
        Dim drv As DataRowView
        For Each drv In dvActivity
            If Not IsDBNull(drv("ActivityDate")) Then
                nextKey = drv("ActivityKey")
                Exit For
            End If
        Next

        ' The filter is cleared so the last activity is chosen from every row, not only incomplete
        ' ones.
        dvActivity.RowFilter = ""
        dvActivity.Sort = "DateCompleted DESC"
        If dvActivity.Count > 0 Then
            lastKey = dvActivity(0)("ActivityKey")
        End If

        d.RemoveParameters()
        d.AddParameter("@Entity", entity)
        d.AddParameter("@EntityKey", entityKey)
        d.AddParameter("@NextKey", u.DBValue(nextKey, 0))
        d.AddParameter("@LastKey", u.DBValue(lastKey, 0))
        d.ExecNonQuery("sptActivityUpdateLatest")
    End Sub

    ''' <summary>
    ''' Joins the recipients' user names with "&lt;br&gt;" for the email template. For example, Ann
    ''' and Bob give "Ann&lt;br&gt;Bob". A null table gives an empty string.
    ''' </summary>
    Protected Function getUserNames(ByRef dtEmailTo As DataTable) As String
        Dim sResult As String = ""
        If dtEmailTo Is Nothing Then
            Return sResult
        End If

        Dim row1 As DataRow
        For Each row1 In dtEmailTo.Rows
            If Len(sResult) = 0 Then
                sResult = u.OverrideNull(row1("UserName"), "")
            Else
                sResult = sResult & "<br>" & u.OverrideNull(row1("UserName"), "")
            End If
        Next
        Return sResult
    End Function

    ''' <summary>
    ''' Same as getUserNames but joined with ", ", for example "Ann, Bob", for storage in
    ''' OriginalEmailsSent.
    ''' </summary>
    Protected Function getUserNamesDisplay(ByRef dtEmailTo As DataTable) As String
        Dim sResult As String = ""
        If dtEmailTo Is Nothing Then
            Return sResult
        End If

        Dim row1 As DataRow
        For Each row1 In dtEmailTo.Rows
            If Len(sResult) = 0 Then
                sResult = u.OverrideNull(row1("UserName"), "")
            Else
                sResult = sResult & ", " & u.OverrideNull(row1("UserName"), "")
            End If
        Next
        Return sResult
    End Function

    ''' <summary>
    ''' True when sModName appears anywhere in the company's Customizations preference, ignoring
    ''' case. For example, "hideplatmessages" is found in "x,HidePlatMessages". It returns false
    ''' when there is no preference row or the value is empty.
    ''' </summary>
    Protected Function displayPlatinumMessages(companyKey As Long, sModName As String) As Boolean

        Dim sMods As String = ""
        Dim row As DataRow

        Dim bAnswer As Boolean = False

        Dim strSQL As String = "select * "
        strSQL &= " from tPreference (nolock) " & vbCrLf
        strSQL = strSQL & " where CompanyKey = " & companyKey & vbCrLf
        d.RemoveParameters()
        row = d.ExecuteDataRow(CommandType.Text, strSQL)

        If row Is Nothing Then Return bAnswer

        sMods = u.OverrideBlank(row("Customizations"), "")

        If sMods.Length = 0 Then Return bAnswer

        sMods = sMods.ToLower()

        If InStr(sMods, sModName.ToLower()) > 0 Then
            bAnswer = True
        Else
            bAnswer = False
        End If

        Return bAnswer
    End Function
    ''' <summary>
    ''' Turns the to-do entity name into the text "To Do"; any other entity name is returned
    ''' unchanged.
    ''' </summary>
    Protected Function GetActivityType(ByVal Entity As String) As String
        Select Case Entity
            Case ACTIVITY_ENTITY_TO_DO
                Return "To Do"
            Case Else
                Return Entity
        End Select
    End Function

End Class
End Namespace
