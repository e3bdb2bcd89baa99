' Runs a Google calendar sync pass for one site. It reads per-site settings from an XML config
' file and asks the web site for its users and their mapped sync folders. For each eligible folder
' it hands the work to GoogleSyncCalDAV, then exchanges the results with the web site. Each
' request is an XML string: initRequestXML clears the shared fragment fields, the generate methods
' and appendExFolder fill them, buildRequest joins them into requestXML, and HTTPSend posts it.
' Each folder gets a Sync request and then a Commit request, with a database IsProcessing flag set
' around the work. Folders at the login-attempt limit get a notification email request instead,
' and logMessage filters all output by miLoggingLevel.
#Region " Imports "

Imports System.Net
Imports System.Web
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.Windows.Forms
Imports Google.GData.Calendar
Imports Google.GData.Client
Imports Google.GData.Extensions


#End Region

Namespace Support

''' <summary>
''' Every request fragment, loop position and key for the current user lives in instance fields, so
''' one instance handles one synchronize run at a time; the fields are rewritten per user and per
''' folder as the loops advance.
''' </summary>
Public Class GoogleSyncEngine

#Region " Properties "

    Const MODE_CONTACT As Integer = 1
    Const MODE_EVENT As Integer = 2

    ''' <summary>
    ''' Encrypted with u.Encrypt by generateAuth and sent as the authentication element of every
    ''' request built in this class, including ping and requestUsers.
    ''' </summary>
    Private Const AUTH_KEY As String = "YOUR_AUTH_KEY"

    ''' <summary>
    ''' Holds the web site's reply to a folder's Sync request; addEvents reads it, and the inner XML
    ''' of its response element is echoed back in the Commit request.
    ''' </summary>
    Private responseItemsXML As XmlDocument
    ''' <summary>
    ''' user and folder are the control variables of the two For Each loops in synchronize; because
    ''' they are fields, the email branch can read the current user's email attribute while
    ''' iterating folders.
    ''' </summary>
    Private user As XmlElement
    Private folder As XmlElement
    Private settingsXML As New XmlDocument
    ''' <summary>
    ''' Holds the users-and-folders reply from requestUsers or requestUsers.xml. appendExFolder
    ''' queries it by applicationUserKey, and synchronize uses it as the owner document for
    ''' fragments. ping loads its own reply into the same document, replacing the users list.
    ''' </summary>
    Private responseXML As XmlDocument
    ''' <summary>
    ''' These strings are the pieces of one request. initRequestXML empties all of them, the
    ''' generate methods and appendExFolder append to them, and buildRequest concatenates them in a
    ''' fixed order.
    ''' </summary>
    Private requestXML As String
    Private foldersXML As String
    Private eventsXML As String
    Private actionXML As String
    Private authXML As String
    Private keysXML As String
    Private versionXML As String
    Private folderXML As String
    Private allDSEventsXML As String
    ''' <summary>
    ''' Set only by initMode when the mode is "manual"; it makes logMessage also write level 1 and 2
    ''' messages to the watch text box.
    ''' </summary>
    Private manualMode As Boolean = False
    Private mbSuccessfulLogin As Boolean
    Private msLoggingKey As String = ""
    ''' <summary>
    ''' When True after loadSettings, synchronize only logs that sync is disabled and does no
    ''' network or database work.
    ''' </summary>
    Private mbDisableGoogleSync As Boolean = False
    ''' <summary>
    ''' Decrypted userKey of the user being processed; sent in every keys block and used in detail
    ''' log file names.
    ''' </summary>
    Private mlUserKey As Long
    Private mlCompanyKey As Long
    ''' <summary>
    ''' Read from the user's timeZoneIndex attribute and passed to each GoogleSyncCalDAV instance.
    ''' </summary>
    Private mlTimeZoneIndex As Long
    ''' <summary>
    ''' Folder's applicationCMFolderKey, sent only in the extended keys of the login-failure email
    ''' request.
    ''' </summary>
    Private mlCMFolderKey As Long
    Private u As New Utilities
    Private mbDebug As Boolean = False
    Private msWebURL As String = "localhost/dorlemex105"
    Private msWebFullURL As String = "localhost/dorlemex105"
    ''' <summary>
    ''' Kept as strings because they are passed straight to HTTPSend. loadSettings stores "True" and
    ''' "443" for an https address, and HTTPSend falls back to "80" and False when they are empty.
    ''' </summary>
    Private msWebSSL As String = ""
    Private msWebPort As String = "80"
    Private msSystemEmail As String = ""
    Private mbExSSL As Boolean = False
    Private msSiteID As String = ""
    Private msSMTPServer As String = ""
    Private msSMTPUserID As String = ""
    Private msSMTPPassword As String = ""
    Private msSMTPAuthMethod As String = ""
    Private msSMTPPort As String = ""
    Private msSMTPSSL As String = ""
    Private msGoogleSyncErrorEmail As String = ""
    Private msGoogleUserID As String = ""
    Private msGooglePassword As String = ""
    Private msDORLEMEXUserID As String = ""
    Private myService As New CalendarService("DORLEMEXGoogleSync")
    Private this As Object
    Private txtWatch As TextBox
    ''' <summary>
    ''' Messages whose level is above this value are dropped by logMessage; 0 keeps errors only, and
    ''' the default 1 also keeps progress lines.
    ''' </summary>
    Private miLoggingLevel As Integer = 1
    ''' <summary>
    ''' When True, synchronize reads the users list from requestUsers.xml and builds, but never
    ''' sends, the Sync and Commit requests.
    ''' </summary>
    Private mbInstallSiteDebug As Boolean = False
    Private exceptionList As New EventExceptions
    Private mbGooglePerformanceLog As Boolean = False
    ''' <summary>
    ''' The folder's loginAttempts attribute, with a blank value read as 0. Below 30 the folder is
    ''' synced; at exactly 30 the notification email path runs.
    ''' </summary>
    Private mlLoginAttempts As Integer
    ''' <summary>
    ''' When above 0, requestUsers asks for getSingleUser instead of getUsers, and buildRequest adds
    ''' a singleFolderKey element to every request.
    ''' </summary>
    Private mlApplicationFolderKey As Long = 0
    ''' <summary>
    ''' Recomputed for each folder in synchronize; only folders with this set are synced.
    ''' </summary>
    Private mbGoogleCalDAVEnabled As Boolean = False
    Private gSync As GoogleSyncBase
    ''' <summary>
    ''' Replaced by a new instance for each synced folder. While it is not Nothing, buildRequest
    ''' appends its events XML to every request, so the email branch sets it to Nothing first.
    ''' </summary>
    Private gSyncCalDAV As GoogleSyncCalDAV
    ''' <summary>
    ''' Result of loadSettings from the first constructor; the second constructor leaves it False.
    ''' </summary>
    Public settingsLoaded As Boolean = False
    ''' <summary>
    ''' Set True when loadSettings starts. It is cleared by loadSettings' Catch, or otherwise by the
    ''' Finally of synchronize.
    ''' </summary>
    Public inProcess As Boolean = False

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Settings come from TaskManagerConfig.xml (or its template), matched to the site given in obSettings.
    ''' </summary>
    Public Sub New(Optional obSettings As Object = Nothing)
        ' loadSettings catches its own exceptions and returns False, so a missing or bad config
        ' never throws out of this constructor.
        settingsLoaded = loadSettings(obSettings)
    End Sub

    ''' <summary>
    ''' Takes its settings from the arguments only and never reads the config file. settingsLoaded
    ''' therefore stays False, sync stays enabled, and the SMTP settings and error address stay
    ''' empty. Port and SSL keep "80" and "" even for an https address.
    ''' </summary>
    Public Sub New(webPublicSiteAddress As String, Optional applicationFolderKey As Long = 0, Optional loggingKey As String = "", Optional loggingLevel As Integer = 1)
        msWebFullURL = webPublicSiteAddress
        msWebURL = webPublicSiteAddress.Replace("http://", "").Replace("https://", "")
        msLoggingKey = loggingKey
        miLoggingLevel = loggingLevel
        mlApplicationFolderKey = applicationFolderKey

    End Sub

    ''' <summary>
    ''' Reads the whole config file into settingsXML and copies the elements of the SiteSetting
    ''' whose SiteID matches obSettings.SiteID into fields. It returns True unless anything throws;
    ''' in that case it logs at level 0 and returns False.
    ''' </summary>
    Private Function loadSettings(obSettings As Object) As Boolean

        Try
            inProcess = True
            Dim msContents As String
            ' The file is looked for in the application base directory, and the first file found
            ' is the only one read.
            Dim configFile As String = System.AppDomain.CurrentDomain.BaseDirectory.ToString() + "TaskManagerConfig.xml"
            ' As in ConfigMgr.LoadConfig, the template stands in when TaskManagerConfig.xml is missing.
            If Not System.IO.File.Exists(configFile) Then configFile = System.AppDomain.CurrentDomain.BaseDirectory.ToString() + "TaskManagerConfig-Template.xml"
            Dim appConfig As New System.IO.FileInfo(configFile)
            Dim sr As System.IO.StreamReader

            If appConfig.Exists Then
                sr = New System.IO.StreamReader(configFile)
                msContents = sr.ReadToEnd()
                sr.Close()
                If Not msContents Is Nothing Then
                    settingsXML = New XmlDocument()
                    settingsXML.LoadXml(msContents)

                    Dim ns As New XmlNamespaceManager(settingsXML.NameTable)

                    ' The config's elements are in this namespace, so every XPath below uses the
                    ' s: prefix; without the mapping no node would be found and every default
                    ' would stay.
                    ns.AddNamespace("s", "http://tempuri.org/Data.xsd")

                    ' obSettings is late-bound and must expose WebPublicSiteAddress and SiteID.
                    ' With the default Nothing, these accesses throw and the Catch returns False.
                    msWebFullURL = obSettings.WebPublicSiteAddress
                    msWebURL = obSettings.WebPublicSiteAddress.Replace("http://", "").Replace("https://", "")

                    ' The check is case-sensitive and looks anywhere in the address; a match
                    ' stores the string "True" and port "443", which HTTPSend later receives as
                    ' strings.
                    If obSettings.WebPublicSiteAddress.Contains("https://") Then
                        msWebSSL = True
                        msWebPort = 443
                    End If

                    'GoogleLoggingLevel
                    If Not settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleLoggingLevel", ns) Is Nothing Then
                        ' Each setting is selected under the SiteSetting element whose SiteID
                        ' child equals obSettings.SiteID. A missing element leaves the field's
                        ' default, and the InnerText is converted implicitly to the field's type.
                        miLoggingLevel = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleLoggingLevel", ns).InnerText
                    End If

                    'GoogleLoggingKey
                    If Not settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleLoggingKey", ns) Is Nothing Then
                        msLoggingKey = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleLoggingKey", ns).InnerText
                    End If

                    'DisableGoogleSync
                    If Not settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:DisableGoogleSync", ns) Is Nothing Then
                        ' The InnerText is converted implicitly to Boolean, so text that is not a
                        ' Boolean string throws and the whole load returns False.
                        mbDisableGoogleSync = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:DisableGoogleSync", ns).InnerText
                    End If

                    'GoogleInstallSiteDebug
                    If Not settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleInstallSiteDebug", ns) Is Nothing Then
                        ' Convert.ToBoolean accepts only "True" or "False", ignoring case and
                        ' surrounding spaces; any other text throws and ends the load with False.
                        mbInstallSiteDebug = Convert.ToBoolean(settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleInstallSiteDebug", ns).InnerText)
                    End If

                    'GoogleSyncErrorEmail
                    If Not settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleSyncErrorEmail", ns) Is Nothing Then
                        msGoogleSyncErrorEmail = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleSyncErrorEmail", ns).InnerText
                    End If

                    If Not settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SiteID", ns) Is Nothing Then
                        ' msSiteID is filled only when a matching SiteSetting exists; it prefixes
                        ' email subjects and appears in the sync-disabled log line.
                        msSiteID = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SiteID", ns).InnerText
                    End If

                    'Email Settings
                    If Not settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPServer", ns) Is Nothing Then
                        ' These SMTP values are used only by sendEmail; an empty server leaves the
                        ' Chilkat mailer without a host.
                        msSMTPServer = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPServer", ns).InnerText
                    End If

                    If Not settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPUserID", ns) Is Nothing Then
                        msSMTPUserID = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPUserID", ns).InnerText
                    End If

                    If Not settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPPassword", ns) Is Nothing Then
                        msSMTPPassword = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPPassword", ns).InnerText
                    End If

                    If Not settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPAuthMethod", ns) Is Nothing Then
                        msSMTPAuthMethod = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPAuthMethod", ns).InnerText
                    End If

                    If Not settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPPort", ns) Is Nothing Then
                        msSMTPPort = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPPort", ns).InnerText
                    End If

                    If Not settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPSSL", ns) Is Nothing Then
                        msSMTPSSL = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPSSL", ns).InnerText
                    End If

                End If
                sr.Close()
            End If
            sr = Nothing
            appConfig = Nothing


        Catch ex As Exception
            ' Settings already read before the failure stay in their fields, and later ones keep
            ' their defaults.
            Call logMessage("LoadSettings" & ex.Message, 0)
            inProcess = False
            Return False
        End Try

        Return True

    End Function

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Fetches the users and their folders, then syncs each eligible folder. Failures are handled
    ''' in three places: for a folder by emptying folderXML and continuing, for a user by a listed
    ''' error message, and for the whole run by the outer Catch. objSettings is passed on to
    ''' GoogleSyncCalDAV.
    ''' </summary>
    Public Sub synchronize(objSettings As Config, Optional ByVal mode As String = "", Optional ByRef functionPtr As Object = Nothing, Optional level As Integer = 1)
        If Not mbDisableGoogleSync Then

            Try
                ' Must run first so that manualMode is set before any progress line is logged.
                initMode(mode)

                Call logMessage("* STARTING Validating Connection Info", 1)

                ' validateConnection throws instead of returning False for an empty URL; that
                ' exception is logged by the outer Catch as a hard error.
                If validateConnection() Then
                    Call logMessage("* COMPLETED Validating Connection Info" & vbCrLf, 1)
                    Call logMessage("* STARTING requestUsers function", 1)
                    Dim fr As StreamReader

                    If mbInstallSiteDebug Then

                        ' The install-site debug path replaces the getUsers round trip with a
                        ' local file. initRequestXML is called first so that responseXML exists
                        ' before LoadXml.
                        fr = New StreamReader(System.AppDomain.CurrentDomain.BaseDirectory.ToString() & "requestUsers.xml")

                        Dim requestUsersXML As String = fr.ReadToEnd
                        fr.Close()

                        Call initRequestXML()

                        responseXML.LoadXml(requestUsersXML)

                        msSystemEmail = u.XMLGetAttrValue(DirectCast(responseXML.SelectSingleNode("response/folders"), System.Xml.XmlElement), "systemEmail")

                        ' systemEmail and companyKey come from the first response/folders element
                        ' only; the company key is then sent in every keys block of this run.
                        mlCompanyKey = u.Decrypt(u.XMLGetAttrValue(DirectCast(responseXML.SelectSingleNode("response/folders"), System.Xml.XmlElement), "companyKey"), True, False)

                    Else

                        If Not requestUsers() Then
                            Call logMessage(" ERROR: Cannot retrieve users from the web site.  No folder mappings.", 0)
                            ' The jump leaves the outer Try, so its Finally still clears inProcess
                            ' before the method ends.
                            GoTo SkipCompany
                        End If

                    End If

                    If Not responseXML Is Nothing Then

                        If Len(responseXML.OuterXml) > 0 Then
                            Call logMessage("* COMPLETED requestUsers function" & vbCrLf, 1)

                            ' Each response/folders element describes one user, with userKey,
                            ' applicationUserKey, timeZoneIndex and email attributes and folder
                            ' child elements.
                            For Each user In responseXML.SelectNodes("response/folders")

                                Try
                                    ' With an empty msLoggingKey every user is processed;
                                    ' otherwise only the user whose applicationUserKey equals it
                                    ' is processed, and the others are passed over silently.
                                    If user.SelectSingleNode("@applicationUserKey").Value = msLoggingKey Or msLoggingKey.Length = 0 Then

                                        mlUserKey = u.Decrypt(u.XMLGetAttrValue(user, "userKey"), True, False)

                                        msDORLEMEXUserID = u.XMLGetAttrValue(user, "dorlemexID")

                                        mlTimeZoneIndex = u.XMLGetAttrValue(user, "timeZoneIndex")

                                        Call logMessage("START~~~~~~~~~~~~~~~" & Now.ToString & "~~~~~~~~~~~~~~~~~~~~~" & mlUserKey.ToString(), 1)

                                        If Not user.SelectSingleNode("folder") Is Nothing Then

                                            Call logMessage("   STARTING (GoogleSyncEngine) - Folder Loop ( " + user.SelectNodes("folder").Count.ToString() + " Folders )", 1)

                                            For Each folder In user.SelectNodes("folder")

                                                mlCMFolderKey = u.XMLGetNodeValue(folder.SelectSingleNode("."), "applicationCMFolderKey", Nothing)

                                                ' OverrideBlank turns a missing or blank attribute
                                                ' into 0, so a folder without loginAttempts is
                                                ' treated as never failed.
                                                mlLoginAttempts = CInt(u.OverrideBlank(u.XMLGetAttrValue(folder.SelectSingleNode("."), "loginAttempts"), 0, ""))

                                                ' VB's And binds tighter than Or, so CalDAV is
                                                ' enabled when (syncFolderKey > 0 and
                                                ' googleAuthToken is non-empty) or
                                                ' googleCalDAVPublicUserKey is non-empty. For
                                                ' example, key 5 with an empty token but a public
                                                ' user key gives True.
                                                If u.OverrideBlank(u.XMLGetNodeValue(folder.SelectSingleNode("."), "syncFolderKey", Nothing), 0, "") > 0 And u.OverrideBlank(u.XMLGetNodeValue(folder.SelectSingleNode("."), "googleAuthToken", Nothing), "") > "" Or u.OverrideBlank(u.XMLGetNodeValue(folder.SelectSingleNode("."), "googleCalDAVPublicUserKey", Nothing), "") > "" Then
                                                    mbGoogleCalDAVEnabled = True
                                                Else
                                                    mbGoogleCalDAVEnabled = False
                                                End If

                                                'Set the isProcessing flag on the sync folder in the DB 
                                                If updateIsProcessingFlag(u.XMLGetNodeValue(folder.SelectSingleNode("."), "syncFolderKey", Nothing), True) Then
                                                    Call logMessage("   IsProcessing flag enabled for: " & u.XMLGetNodeValue(folder.SelectSingleNode("."), "folderName", "======="), 1)
                                                Else
                                                    Call logMessage("   Set IsProcessing flag FAILED for: " & u.XMLGetNodeValue(folder.SelectSingleNode("."), "folderName", "======="), 1)
                                                End If


                                                ' The Try begins after the flag is set, so the
                                                ' Finally clears IsProcessing for every folder that
                                                ' got this far, including folders left by Continue
                                                ' For or by an exception.
                                                Try
                                                ' Above 30 attempts neither branch runs, so such a
                                                ' folder only has its flag set and cleared.
                                                If mlLoginAttempts < 30 Then

                                                    Call logMessage("======= Current Folder: " & u.XMLGetNodeValue(folder.SelectSingleNode("."), "folderName", Nothing) & " =======", 1)


                                                    ' Folders below the limit that are not
                                                    ' CalDAV-enabled only log the current folder and
                                                    ' then clear their flag.
                                                    If mbGoogleCalDAVEnabled Then

                                                        Call logMessage("* GoogleCalDAV enabled", 1)
                                                        Call logMessage("* STARTING sync", 1)
                                                        ' initRequestXML must come first because the
                                                        ' generate methods append with +=; without it, the
                                                        ' previous request's fragments would be repeated.
                                                        Call initRequestXML()

                                                        Call generateAction("Sync")

                                                        Call generateAuth()

                                                        Call generateKeys()

                                                        Call generateVersion()

                                                        appendExFolder(folder)
                                                        ' An empty folderXML means appendExFolder failed;
                                                        ' Continue For skips the sync, and the Finally still
                                                        ' clears the flag.
                                                        If folderXML.Length = 0 Then Continue For

                                                        Call logMessage("   Current Folder Type CalDAV: " & u.XMLGetNodeValue(folder.SelectSingleNode("."), "folderType", "MISSING - folderType node"), 1)


                                                        ' A fresh instance per folder, so events gathered
                                                        ' for one folder never reach another folder's
                                                        ' request.
                                                        gSyncCalDAV = New GoogleSyncCalDAV(objSettings, Common.gsConn, mlCompanyKey, msWebFullURL, 0, "", 1, mlTimeZoneIndex)
                                                        Call logMessage("* Started Google CalDAV getEvents", 1)
                                                        gSyncCalDAV.initGoogleCred(folder)
                                                        gSyncCalDAV.getEvents(folder)
                                                        Call logMessage("* Finished Google CalDAV getEvents", 1)

                                                        ' When GoogleSyncCalDAV reports an exception,
                                                        ' nothing is sent to the web site for this folder
                                                        ' and no commit is made.
                                                        If Not gSyncCalDAV.exceptionRaised Then

                                                            'send request
                                                            Call buildRequest()

                                                            ' In install-site debug mode, buildRequest has run
                                                            ' but no Sync or Commit request is sent.
                                                            If Not mbInstallSiteDebug Then

                                                                Call logMessage("    B --> REQUEST: " + requestXML, 2, mlUserKey & "_B_Request_" & Now.Ticks)

                                                                Call logMessage("    STARTING - HTTPSend in sync", 1)
                                                                Dim response As String = HTTPSend(msWebURL, requestXML, msWebPort, msWebSSL)
                                                                Call logMessage("    COMPLETED - HTTPSend in sync" & vbCrLf, 1)
                                                                Call logMessage("    B --> RESPONSE: " + response, 2, mlUserKey & "_B_Response_" & Now.Ticks)

                                                                responseItemsXML = New XmlDocument
                                                                ' The reply must begin literally with "<response>";
                                                                ' an XML declaration, leading whitespace or an error
                                                                ' page sends it to the error log branch instead.
                                                                If response.StartsWith("<response>") Then
                                                                    responseItemsXML.LoadXml(response)

                                                                    gSyncCalDAV.addEvents(responseItemsXML)

                                                                    ' Re-initializing empties folderXML, so the Commit
                                                                    ' request has no folders wrapper; gSyncCalDAV is
                                                                    ' still set, so its events XML is appended again
                                                                    ' after the version element.
                                                                    Call initRequestXML()
                                                                    Call generateAction("Commit")
                                                                    Call generateAuth()
                                                                    Call generateKeys()
                                                                    Call generateVersion()

                                                                    ' A fragment's OuterXml is the markup of its
                                                                    ' children, so the Commit request ends with the Sync
                                                                    ' reply's content without the outer response
                                                                    ' element.
                                                                    Dim f As XmlDocumentFragment = responseXML.CreateDocumentFragment()
                                                                    f.InnerXml = responseItemsXML.SelectSingleNode("response").InnerXml

                                                                    Call buildRequest(f.OuterXml)

                                                                    Call logMessage("    STARTING - HTTPSend in sync for commit", 1)

                                                                    Call logMessage("       C --> REQUEST: " + requestXML, 2, mlUserKey & "_C_Request_" & Now.Ticks)
                                                                    ' The Commit reply is only logged; it is neither
                                                                    ' parsed nor checked.
                                                                    response = HTTPSend(msWebURL, requestXML, msWebPort, msWebSSL)
                                                                    Call logMessage("       C --> RESPONSE: " + response, 2, mlUserKey & "_C_Response_" & Now.Ticks)

                                                                    Call logMessage("    COMPLETED - HTTPSend in sync for commit" & vbCrLf, 1)

                                                                    Call logMessage("* COMPLETED sync" & vbCrLf, 1)
                                                                Else
                                                                    Call logMessage("********** ERROR EXCEPTION: Response from DORLEMEX - " + response, 1)
                                                                End If
                                                            End If
                                                        Else
                                                            Call logMessage("********** ERROR EXCEPTION - PROCESS STOPPED", 1)
                                                        End If
                                                    End If

                                                ElseIf mlLoginAttempts = 30 Then
                                                    'send email to user via smtp server
                                                    If DateDiff(DateInterval.Day, u.OverrideBlank(u.XMLGetAttrValue(folder.SelectSingleNode("."), "lastEmailSent"), Date.MinValue), Now) > 0 Then

                                                        ' A missing or blank lastEmailSent becomes
                                                        ' Date.MinValue, which always yields a positive day
                                                        ' count. The email request is built only when the
                                                        ' user has an email attribute, but the warning below
                                                        ' is logged either way.
                                                        If u.XMLGetAttrValue(user, "email").Length > 0 Then
                                                            'we only want to send one email out
                                                            initRequestXML()
                                                            generateAction("email")
                                                            generateAuth()
                                                            ' Passing the email, with mlUserKey above 0, makes
                                                            ' generateKeys add the email, folder key, server
                                                            ' address and loginAttempts to the keys block.
                                                            generateKeys(u.XMLGetAttrValue(user, "email"))
                                                            generateVersion()
                                                            ' The fragment is empty, so the email request
                                                            ' carries only action, auth, keys and version.
                                                            gSyncCalDAV = Nothing
                                                            Dim f As XmlDocumentFragment = responseXML.CreateDocumentFragment()
                                                            buildRequest(f.OuterXml)

                                                            'send request
                                                            Call logMessage("       E --> REQUEST: " + requestXML, 2, mlUserKey & "_D_Request_" & Now.Ticks)
                                                            ' The reply is only logged; this code keeps no
                                                            ' record of the sent email beyond what the web site
                                                            ' returns in later folder data.
                                                            Dim response As String = HTTPSend(msWebURL, requestXML, msWebPort, msWebSSL)
                                                            Call logMessage("       E --> RESPONSE: " + response, 2, mlUserKey & "_D_Response_" & Now.Ticks)
                                                        End If

                                                        Call logMessage(" --- WARNING: Authentication Failed ... user being notified via email of login failure", 1)
                                                    Else
                                                        Call logMessage(" --- WARNING: Authentication Failed ... user has already been sent an email today", 1)
                                                    End If
                                                End If

                                                Finally
                                                ' Runs on every exit from the folder's Try, so a
                                                ' folder is not left marked as processing after an
                                                ' exception; a failed database update is only
                                                ' logged.
                                                If updateIsProcessingFlag(u.XMLGetNodeValue(folder.SelectSingleNode("."), "syncFolderKey", Nothing), False) Then
                                                    Call logMessage("   IsProcessing flag disabled for: " & u.XMLGetNodeValue(folder.SelectSingleNode("."), "folderName", "======="), 1)
                                                Else
                                                    Call logMessage("   Set IsProcessing flag FAILED for: " & u.XMLGetNodeValue(folder.SelectSingleNode("."), "folderName", "======="), 1)
                                                End If
                                                End Try
                                            Next
                                        Else
                                            ' A user without folder elements is logged and
                                            ' skipped; no request is made for them.
                                            Call logMessage(" --- NO FOLDERS MAPPED TO SYNC", 1)
                                        End If

                                        Call logMessage("END  ~~~~~~~~~~~~~~~~" & Now.ToString() & "~~~~~~~~~~~~~~~~~~~~" & mlUserKey.ToString() & vbCrLf, 1)

                                    End If

                                Catch ex As Exception

                                    ' These messages skip the rest of this user and the loop moves
                                    ' on to the next one. Any other exception is emailed when an
                                    ' error address is configured, then rethrown. The rethrow ends
                                    ' the run for all remaining users.
                                    If ex.Message = "The remote server returned an error: (401) Unauthorized." Or ex.Message = "Root element is missing." Or ex.Message = "Error Trying to getEventsDelete - process should skip current userkey" Or ex.Message.Contains("Execution resulted in a redirect from") Then
                                        Call logMessage("********** ERROR EXCEPTION: (GoogleSyncEngine.synchronize (1)) " + ex.Message, 0)

                                    ElseIf ex.Message.Contains("ERROR - in getEvents ...  Execution of request failed:") Then
                                        Call logMessage("********** ERROR EXCEPTION: (GoogleSyncEngine.synchronize (2)) " + ex.Message, 0)
                                        Call logMessage("********** <<< PROBLEM >>> (SKIP USER)", 0)

                                    ElseIf ex.Message.Contains("The query argument MUST contain a valid Uri") Then
                                        Call logMessage("********** ERROR EXCEPTION: (GoogleSyncEngine.synchronize (3)) " + ex.Message, 0)
                                        Call logMessage("********** <<< PROBLEM >>> (SKIP USER)", 0)

                                    ElseIf ex.Message.Contains("HTTP protocol error. 401 Unauthorized.") Then
                                        Call logMessage("********** ERROR EXCEPTION: (GoogleSyncEngine.synchronize (4)) " + ex.Message, 0)
                                        Call logMessage("********** <<< PROBLEM >>> (SKIP USER)", 0)

                                    ElseIf ex.Message.Contains("HTTP protocol error. 404 Not Found.") Then
                                        Call logMessage("********** ERROR EXCEPTION: (GoogleSyncEngine.synchronize (5)) " + ex.Message, 0)
                                        Call logMessage("********** <<< PROBLEM >>> (SKIP USER)", 0)

                                    Else

                                        If msGoogleSyncErrorEmail.Length > 0 Then

                                            sendEmail(msGoogleSyncErrorEmail, "mail", "Google Sync Error", "UserID: " & CStr(mlUserKey) & vbCrLf & ex.Message)

                                        End If

                                        Throw New Exception(ex.Message)
                                    End If


                                End Try

                            Next
                        Else
                            Call logMessage("    Response XML len is not greater than 0 - " + responseXML.OuterXml, 1)
                        End If
                    Else
                        Call logMessage("    Response XML object is empty", 1)
                    End If

                Else
                    Call logMessage("    Validation Failed", 1)
                End If

            Catch ex As Exception
                ' This also catches the exception rethrown for an unlisted per-user error, so
                ' remaining users are skipped but the method itself does not throw.
                Call logMessage("********** HARD ERROR EXCEPTION: " + ex.Message, 0)
            Finally
                ' Clears the flag that loadSettings set, whether the run completed or failed.
                inProcess = False
            End Try

        Else

            ' Logged at level 1, so it appears only when miLoggingLevel is 1 or more.
            Call logMessage("~~~~~~~~~~~~~~~Google Sync Disabled for " & msSiteID & " - " & Now.ToString & "~~~~~~~~~~~~~~~", 1)

        End If

SkipCompany:

    End Sub

    ''' <summary>
    ''' Only "manual", in any letter case, changes anything; other values, including the default "",
    ''' leave manualMode as it was.
    ''' </summary>
    Private Sub initMode(ByVal mode As String)
        Select Case mode.ToLower
            Case "manual"
                manualMode = True
        End Select
    End Sub

    ''' <summary>
    ''' Builds a date string from zero-padded parts. For example, month 3, day 7, hour 9 and minute
    ''' 5 with dateSep "-" and timeSep ":" give year-03-07T09:05:00Z; with the default empty
    ''' separators the parts are joined directly.
    ''' </summary>
    Public Function FormatICSDate(ByVal Value As Date, Optional ByVal IncludeTime As Boolean = True, Optional ByVal dateSep As String = "", Optional ByVal timeSep As String = "") As String
        Dim sValue As String = ""

        ' A value equal to the sentinel date in this comparison returns an empty string instead of
        ' a formatted date.
        If Value <> "1/1/1900" Then

            sValue = Value.Year & dateSep
            If Value.Month < 10 Then
                sValue = sValue & "0" & Value.Month & dateSep
            Else
                sValue = sValue & Value.Month & dateSep
            End If
            If Value.Day < 10 Then
                sValue = sValue & "0" & Value.Day
            Else
                sValue = sValue & Value.Day
            End If

            If IncludeTime Then
                sValue = sValue & "T"

                If Value.Hour < 10 Then
                    sValue = sValue & "0" & Value.Hour & timeSep
                Else
                    sValue = sValue & Value.Hour & timeSep
                End If
                If Value.Minute < 10 Then
                    sValue = sValue & "0" & Value.Minute & timeSep
                Else
                    sValue = sValue & Value.Minute & timeSep
                End If
                ' Seconds are always written as 00 and Z is appended without converting the value,
                ' so the caller must pass a time already in UTC.
                sValue = sValue & "00Z"
            End If
        End If

        Return sValue

    End Function

    ''' <summary>
    ''' Sends a ping request with action, auth and version but no keys. It returns True only when a
    ''' non-empty reply parses as XML and has no response/errors/error element; XML and other
    ''' exceptions are logged and give False.
    ''' </summary>
    Public Function ping() As Boolean
        Dim response As String = ""
        'get folders mapped to this userKey
        Dim fols As New ArrayList
        Dim foldah As New Hashtable

        Try
            Call validateConnection()

            Call initRequestXML()

            Call generateAction("ping")

            Call generateAuth()

            Call generateVersion()

            Call logMessage("    STARTING - HTTPSend in ping", 2)
            Call buildRequest()

            response = HTTPSend(msWebURL, requestXML, msWebPort, msWebSSL)
            Call logMessage("    COMPLETED - HTTPSend in ping - response: " + response, 2)

            'See if we can parse the response.
            Call logMessage("    Loading response XML", 2)

            If response = "" Then
                Call logMessage("ERROR: ping -  the response variable is empty. Cannot proceed. Verify connectivity to server.", 0)
                Return False
            End If
            'check results
            responseXML.LoadXml(response)
            Call logMessage("    Response XML Loaded", 2)

            ' The first error element's text is logged as a warning, and the ping is then reported
            ' as failed.
            If Not responseXML.SelectSingleNode("response/errors/error") Is Nothing Then
                Call logMessage("    WARNING: " + responseXML.SelectSingleNode("response/errors/error").InnerText, 1)

                Return False
            End If

            Return True

        Catch xmlEx As XmlException

            Call logMessage("ERROR XMLException - Method:ping Message: " + xmlEx.Message, 0)
            Call addError(xmlEx.Message)

            Return False

        Catch ex As Exception

            Call logMessage("ERROR Exception - Method:ping Message: " + ex.Message, 0)
            Call addError(ex.Message)

            Return False

        End Try
    End Function

    ''' <summary>
    ''' Loads the users-and-folders list into responseXML and takes the system email and company key
    ''' from it. It returns False on an empty reply, an error element or any exception, and
    ''' synchronize then stops the run.
    ''' </summary>
    Private Function requestUsers() As Boolean
        Dim response As String = ""

        'get folders mapped to this userKey
        Dim fols As New ArrayList
        Dim foldah As New Hashtable

        Try
            Call validateConnection()

            Call initRequestXML()

            ' A positive mlApplicationFolderKey narrows the request to one folder's user;
            ' buildRequest adds the singleFolderKey element that names it.
            If mlApplicationFolderKey > 0 Then
                Call generateAction("getSingleUser")
            Else
                Call generateAction("getUsers")
            End If

            Call generateAuth()

            Call generateVersion()

            Call logMessage("    STARTING - HTTPSend in requestUsers", 2)
            Call buildRequest()

            response = HTTPSend(msWebURL, requestXML, msWebPort, msWebSSL)
            ' The detail log file name uses mlUserKey as it stands before any user is read: 0 on
            ' the first run, otherwise the last user's key.
            Call logMessage("    COMPLETED - HTTPSend in requestUsers - response: " + response, 2, "requestUsersXML_" & mlUserKey & "_" & Now.Ticks.ToString())

            'See if we can parse the response.
            Call logMessage("    Loading response XML", 2)

            If response = "" Then
                Call logMessage("ERROR: requestUsers -  the response variable is empty. Cannot proceed. Verify connectivity to server.", 0)
                Return False
            End If
            'check results
            responseXML.LoadXml(response)
            Call logMessage("    Response XML Loaded", 2)

            If Not responseXML.SelectSingleNode("response/errors/error") Is Nothing Then
                Call logMessage("    WARNING: " + responseXML.SelectSingleNode("response/errors/error").InnerText, 1)

                Return False
            End If

            ' The DirectCast fails with an exception when the reply has no response/folders
            ' element; that is caught below and gives False.
            msSystemEmail = u.XMLGetAttrValue(DirectCast(responseXML.SelectSingleNode("response/folders"), System.Xml.XmlElement), "systemEmail")

            mlCompanyKey = u.Decrypt(u.XMLGetAttrValue(DirectCast(responseXML.SelectSingleNode("response/folders"), System.Xml.XmlElement), "companyKey"), True, False)

            Return True

        Catch xmlEx As XmlException

            Call logMessage("ERROR XMLException - Method:requestUsers Message: " + xmlEx.Message, 0)
            Call addError(xmlEx.Message)

            Return False

        Catch ex As Exception

            Call logMessage("ERROR Exception - Method:requestUsers Message: " + ex.Message, 0)
            Call addError(ex.Message)

            Return False

        End Try

    End Function

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Must be called before building each request because every generate method appends to its
    ''' fragment. It also ensures responseXML exists, creating it once and then reusing it across
    ''' requests.
    ''' </summary>
    Private Sub initRequestXML()

        Call logMessage("    STARTED - initRequestXML", 2)

        foldersXML = ""
        eventsXML = ""
        requestXML = ""
        actionXML = ""
        authXML = ""
        keysXML = ""
        versionXML = ""
        folderXML = ""
        allDSEventsXML = ""

        If settingsXML Is Nothing Then
            settingsXML = New XmlDocument
        End If

        If responseXML Is Nothing Then
            responseXML = New XmlDocument
        End If

        Call logMessage("    COMPLETED - initRequestXML", 2)

    End Sub


    ''' <summary>
    ''' Appends rather than assigns, so two calls without initRequestXML between them would put two
    ''' action elements in the request.
    ''' </summary>
    Private Sub generateAction(ByVal value As String)
        Call logMessage("    STARTING - generateAction - action: " + value, 2)

        actionXML += "<action>" & value & "</action>"

        Call logMessage("    COMPLETED - generateAction - action: " + value, 2)

    End Sub

    Private Sub generateAuth()
        Call logMessage("    STARTING - generateAuth ", 2)

        ' The key constant is encrypted on every call; the result is placed inside the
        ' authentication element without escaping.
        authXML += "<authentication>" & u.Encrypt(AUTH_KEY, True, False) & "</authentication>"

        Call logMessage("    COMPLETED - generateAuth ", 2)

    End Sub

    ''' <summary>
    ''' Always writes userKey, companyKey and the user ID from the current fields. The email, folder
    ''' key, server and loginAttempts are added only when an email is given and mlUserKey is above
    ''' 0.
    ''' </summary>
    Private Sub generateKeys(Optional ByVal email As String = "")
        Call logMessage("    STARTING - generateKeys ", 2)

        keysXML += "<userKey>" & CStr(mlUserKey) & "</userKey>"
        keysXML += "<companyKey>" & CStr(mlCompanyKey) & "</companyKey>"
        keysXML += "<dorlemexUserID>" & msDORLEMEXUserID & "</dorlemexUserID>"

        If email.Length > 0 And mlUserKey > 0 Then
            keysXML += "<email>" & email & "</email>"
            keysXML += "<applicationCMFolderKey>" & CStr(mlCMFolderKey) & "</applicationCMFolderKey>"
            keysXML += "<server>" & msWebFullURL & "</server>"
            keysXML += "<loginAttempts>" & CStr(mlLoginAttempts) & "</loginAttempts>"
        End If

        Call logMessage("    COMPLETED - generateKeys ", 2)

    End Sub
    Private Sub generateVersion()
        Call logMessage("    STARTING - generateVersion ", 2)
        versionXML += "<requiredVersion>" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString.Replace(".", "") & "</requiredVersion>"
        Call logMessage("    COMPLETED - generateVersion ", 2)
    End Sub

    ''' <summary>
    ''' Appends the data exchange path to the given base address, for example base +
    ''' "/dataexchange".
    ''' </summary>
    Private Function generateConnection(ByVal msURL As String) As String
        Return msURL & "/dataexchange"
    End Function

    ''' <summary>
    ''' Joins the fragments in this fixed order: action, authentication, keys, version, optional
    ''' singleFolderKey, folders with the folder's details and events, then value, all inside one
    ''' request element. The value string is inserted as raw markup.
    ''' </summary>
    Private Sub buildRequest(Optional ByVal value As String = "")
        Call logMessage("    STARTING - buildRequest ", 2)

        requestXML = "<request>"
        requestXML += actionXML
        requestXML += authXML
        requestXML += keysXML
        requestXML += versionXML

        If mlApplicationFolderKey > 0 Then
            requestXML += "<singleFolderKey>" & CStr(mlApplicationFolderKey) & "</singleFolderKey>"
        End If

        ' appendExFolder leaves its folder element open, so the events below are written inside
        ' that folder and the element is closed after them.
        If folderXML.Length > 0 Then
            requestXML += "<folders>"
            requestXML += folderXML
        End If

        ' When gSyncCalDAV is set its events win, and the gSync branch is then not used for that
        ' request.
        If gSyncCalDAV IsNot Nothing Then
            requestXML += gSyncCalDAV.getEventsXML()
        ElseIf gSync IsNot Nothing Then
            requestXML += gSync.getEventsXML()
            requestXML += gSync.getAllDSEventsXML()
            requestXML += gSync.getExceptionXML()
        End If

        If folderXML.Length > 0 Then
            requestXML += "</folder>"
            requestXML += "</folders>"
        End If

        requestXML += value
        requestXML += "</request>"

        Call logMessage("    COMPLETED - buildRequest ", 2)
    End Sub

    ''' <summary>
    ''' Returns True for a non-blank msWebURL. For a blank one, the inner exception is caught and
    ''' only its message is logged; a new COMMUNICATIONS exception is then thrown, so callers never
    ''' receive False.
    ''' </summary>
    Private Function validateConnection() As Boolean
        Try
            Call logMessage("    STARTING - validateConnection", 2)

            If Len(msWebURL.Trim()) < 1 Then
                Call logMessage("    ERROR: Web Url is required", 0)
                Throw New Exception("COMMUNICATIONS: application url cannot be empty")
            End If

            Call logMessage("    COMPLETED - validateConnection", 2)

            Return True

        Catch ex As Exception
            Call logMessage("    ERROR: Exception - " + ex.Message, 0)
            Throw New Exception("COMMUNICATIONS: error validating connection object")
        End Try
    End Function

    ''' <summary>
    ''' Builds one XML element; an empty value gives an empty element such as
    ''' &lt;name&gt;&lt;/name&gt;. Without useCData, the value is inserted unescaped.
    ''' </summary>
    Private Function generateChildNode(ByVal elementName As String, Optional ByVal value As String = "", Optional ByVal useCData As Boolean = False) As String
        generateChildNode = "<" & elementName & ">"

        If value <> "" Then
            If useCData Then

                ' Removing existing CDATA markers keeps the value from ending the new CDATA
                ' section early; for example, a]]>b is written as <![CDATA[ab]]>.
                Dim castedValue As String = value.Replace("<![CDATA[", "")

                castedValue = castedValue.Replace("]]>", "")

                generateChildNode &= "<![CDATA["
                generateChildNode &= castedValue
                generateChildNode &= "]]>"
            Else
                generateChildNode &= value
            End If
        End If

        generateChildNode = generateChildNode & "</" & elementName & ">"
    End Function

    Private Sub clearErrors()

    End Sub

    Private Sub addError(ByVal value As String)

    End Sub

    ''' <summary>
    ''' Case-insensitive mapping: "TUser" gives 1, "TCalendar" gives 2, and any other text gives 0.
    ''' </summary>
    Private Function dbFolderType(ByVal folderType As String) As Long
        Select Case folderType.ToLower
            Case "tuser"
                Return folderTypeEnum.tabUser
            Case "tcalendar"
                Return folderTypeEnum.tabCalendar
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' An empty string gives Date.MinValue; any other text is converted implicitly to a Date, which
    ''' throws when the text is not a date.
    ''' </summary>
    Private Function formatDate(ByVal inputdate As String) As Date
        formatDate = Nothing

        If inputdate = "" Then
            formatDate = Date.MinValue
        Else
            formatDate = inputdate
        End If
    End Function

    ''' <summary>
    ''' VB's = treats Nothing as an empty string, so both Nothing and "" keep currentValue.
    ''' </summary>
    Private Function overrideExistingStr(ByVal newValue As String, ByVal currentValue As String) As String
        If newValue = "" Or newValue Is Nothing Then
            Return currentValue
        Else
            Return newValue
        End If
    End Function

    ''' <summary>
    ''' Runs the sptSyncFolderIsProcessing procedure with the folder key and the flag as a tinyint.
    ''' It returns True only when the procedure's return value is 1; it returns False when the
    ''' connection check fails or the procedure returns another value.
    ''' </summary>
    Private Function updateIsProcessingFlag(ByVal folderKeyValue As Long, ByVal processingFlagValue As Boolean) As Boolean

        Dim dataLayer As New DAL(Common.gsConn)
        'Set the isProcessing flag on the sync folder in the DB 
        If verifyDBConnection() Then
            dataLayer.SetConnection(Common.gsConn)
            dataLayer.RemoveParameters()
            dataLayer.AddParameter("SyncFolderKey", SqlDbType.Int, folderKeyValue)
            ' u.DBBool converts the Boolean for the TinyInt parameter.
            dataLayer.AddParameter("IsProcessing", SqlDbType.TinyInt, u.DBBool(processingFlagValue))
            dataLayer.ExecNonQuery("sptSyncFolderIsProcessing")
            If dataLayer.ReturnValue = 1 Then
                Return True
            Else
                Call logMessage("Set IsProcessing flag failed.  Return value = " & dataLayer.ReturnValue, 1)
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns True only when Common.gsConn is non-empty and Common.TestConnection succeeds. Each
    ''' call logs its outcome at level 1, so every flag update adds a connection line to the log.
    ''' </summary>
    Private Function verifyDBConnection() As Boolean
        If Common.gsConn.Length > 0 Then
            If Not Common.TestConnection(Common.gsConn) Then
                Call logMessage("TestConnection failed.", 1)
                Return False
            Else
                Call logMessage("TestConnection successful", 1)
                Return True
            End If
        Else
            Call logMessage("VerifyDBConnection failed.  No connection string.", 1)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes the folder's details into folderXML, replacing any earlier folder. Any missing
    ''' attribute or child element throws, and the Catch then leaves folderXML empty.
    ''' </summary>
    Private Sub appendExFolder(ByRef folder As XmlNode)
        Try
            Call logMessage("      STARTED - appendExFolder", 2)


            ' Assigned rather than appended, so only the current folder's details are ever in the
            ' request.
            folderXML = "<folder>"

            folderXML += "<details>"

            folderXML += generateChildNode("applicationUserKey", responseXML.SelectSingleNode("response/folders[@applicationUserKey='" & mlUserKey & "']/@applicationUserKey").InnerText, True)
            ' userID and password are taken from the folder being synced. The applicationUserKey
            ' lookup only matches when applicationUserKey equals the decrypted userKey in mlUserKey.
            folderXML += generateChildNode("userId", folder.SelectSingleNode("@userID").InnerText, True)
            folderXML += generateChildNode("password", folder.SelectSingleNode("@password").InnerText, True)
            ' The folderType text is converted to its number by dbFolderType and then implicitly
            ' to a string; an unknown type is sent as 0.
            folderXML += generateChildNode("folderType", dbFolderType(folder.SelectSingleNode("folderType").InnerText), True)
            folderXML += generateChildNode("applicationCMFolderKey", folder.SelectSingleNode("applicationCMFolderKey").InnerText, True)
            folderXML += generateChildNode("folderName", folder.SelectSingleNode("folderName").InnerText, True)
            folderXML += generateChildNode("folderID", folder.SelectSingleNode("folderID").InnerText, True)
            folderXML += generateChildNode("syncDirection", folder.SelectSingleNode("syncDirection").InnerText, True)
            folderXML += generateChildNode("syncFolderKey", folder.SelectSingleNode("syncFolderKey").InnerText, True)
            folderXML += generateChildNode("lastSync", folder.SelectSingleNode("lastSync").InnerText, True)

            folderXML += "</details>"

            If Not mbDebug Then
                Call logMessage("        folderXML: " & folderXML, 2, CStr(mlUserKey) & "_appendEXFolderXML_" & Now.Ticks)
            End If

            Call logMessage("      COMPLETED - appendExFolder", 2)

        Catch ex As Exception

            ' Any exception here is logged and folderXML emptied, so the folder is skipped and a
            ' partial folderXML is not sent.
            Call logMessage("********** ERROR EXCEPTION (appendExFolder): " + ex.Message, 0)
            folderXML = ""

        End Try
    End Sub

    Private Sub sendErrorMessage(ByVal sbody As String)

    End Sub

    ''' <summary>
    ''' Holds a lastModified date and a hashtable of exception dates; exceptionList is the instance
    ''' created with this class.
    ''' </summary>
    Private Class EventExceptions

        Public lastModified As Date
        Public exDates As New Hashtable

    End Class

#End Region

#Region " SharedMethods "

    ''' <summary>
    ''' Levels used by logMessage: a message is kept when its level is at or below miLoggingLevel.
    ''' </summary>
    Public Enum loggingLevel
        errors = 0
        abbreviated = 1
        detail = 2
        extreme = 3
    End Enum

    ''' <summary>
    ''' The folder type stored for a sync folder: 1 a user's folder, 2 a calendar.
    ''' </summary>
    Public Enum folderTypeEnum
        tabUser = 1
        tabCalendar = 2
    End Enum

    ''' <summary>
    ''' Routes a message by level. Level 0 goes to the file only, level 1 to the file and to the
    ''' screen in manual mode, and level 2 to a named detail file or the main file. Any failure is
    ''' written to ErrorsGoogleSync.txt.
    ''' </summary>
    Public Sub logMessage(message As String, level As Integer, Optional fileName As String = "")
        If level <= miLoggingLevel Then
            Try

                ' A level 3 message passes the filter when miLoggingLevel is 3 but matches no
                ' Case, so it is not written anywhere.
                Select Case level
                    Case 0
                        writeToFile(message)

                    Case 2
                        ' Messages that have a detail file name, such as full requests and
                        ' replies, are kept off the screen even in manual mode.
                        If manualMode And fileName = "" Then
                            writeToScreen(message)
                        End If

                        writeToFile(message, False, fileName)

                    Case 1
                        If manualMode Then
                            writeToScreen(message)
                        End If

                        writeToFile(message)

                End Select


            Catch ex As Exception

                ' Opened in append mode in the application base directory; an exception here is
                ' not caught and leaves logMessage.
                Dim dorlemexLog As New StreamWriter(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "ErrorsGoogleSync.txt", True)

                dorlemexLog.WriteLine("Unable to write to GoogleSync Log file.  " & message)

                dorlemexLog.Close()

                dorlemexLog = Nothing

                sendErrorMessage("Error trying to write GoogleSync Log file. " & ex.Message)
            End Try
        End If
    End Sub

    Private Sub writeToFile(ByVal ms As String, Optional ByVal ForceWrite As Boolean = False, Optional ByVal fName As String = "")
        ' Nothing is written unless an AllLogging.txt file exists in the application base
        ' directory or ForceWrite is True, so removing that file silences all file logging.
        If u.FileExists(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Or ForceWrite = True Then
            If fName.Length > 0 Then
                ' Detail logs go to the GoogleDetailLogs folder, which is created on first use,
                ' with one .txt file per name, appended to.
                If u.FolderExists(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "\GoogleDetailLogs") = False Then
                    System.IO.Directory.CreateDirectory(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "\GoogleDetailLogs")
                End If

                Dim dorlemexLog As New StreamWriter(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "\GoogleDetailLogs\" & fName & ".txt", True)

                dorlemexLog.WriteLine(ms)
                dorlemexLog.Close()
                dorlemexLog = Nothing
            Else

                ' Messages without a file name are appended to MessagesGoogleSync.txt.
                Dim dorlemexLog As New StreamWriter(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesGoogleSync.txt", True)

                dorlemexLog.WriteLine(ms)

                dorlemexLog.Close()

                dorlemexLog = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends the message and a line break to txtWatch when one is set, then calls DoEvents
    ''' late-bound on the object held in this, so the box can repaint during a long run.
    ''' </summary>
    Private Sub writeToScreen(ByVal message As String)
        If txtWatch Is Nothing Then Exit Sub
        txtWatch.Text = u.OverrideBlank(txtWatch.Text) & message & vbCrLf
        Call this.DoEvents()
    End Sub

    ''' <summary>
    ''' Sends one plain email through Chilkat's MailMan using the SMTP settings from loadSettings,
    ''' with the site ID prefixed to the subject. The outcome is logged at level 1.
    ''' </summary>
    Private Sub sendEmail(ByVal emailToAddress As String, ByVal emailFromAddress As String, ByVal emailSubject As String, ByVal emailBody As String)

        Try

            'Unlock the component.  When using a fully-functional
            'version of the component, you may unlock the component
            'in any way (the code below is fine).  If using the trial
            'version of the component, your unlock code is always
            'guaranteed to be just a substring of the 30-day trial
            'unlock code.  This allows you to unlock the component
            'once in your code, but run both fully functional and trial
            'versions
            Dim ck As New Chilkat.Global()
            Dim success As Boolean = ck.UnlockBundle("YOUR_CHILKAT_UNLOCK_CODE")

            Dim mailman As New Chilkat.MailMan
            mailman.SmtpHost = msSMTPServer
            mailman.SmtpUsername = msSMTPUserID
            mailman.SmtpPassword = msSMTPPassword
            mailman.SmtpAuthMethod = msSMTPAuthMethod
            mailman.SmtpPort = msSMTPPort
            ' An SMTPSSL of "1" selects an SSL connection and "2" selects STARTTLS; any other
            ' value uses neither.
            mailman.SmtpSsl = (msSMTPSSL = "1")
            mailman.StartTLS = (msSMTPSSL = "2")

            Dim email As New Chilkat.Email
            email.AddTo(emailToAddress, emailToAddress)
            email.From = emailFromAddress
            email.Subject = msSiteID & " - " & emailSubject
            email.Body = emailBody

            ' A failed send logs the mailer's LastErrorText instead of throwing.
            If mailman.SendEmail(email) Then
                Call logMessage("Email Sent", 1)
            Else
                Call logMessage(mailman.LastErrorText, 1)
            End If

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Posts strPostData to the googlesync.aspx data exchange page at the endpoint through
    ''' Utilities.MS_HTTPPost and returns the reply text. It is Shared, so it creates its own
    ''' Utilities instead of using the field u.
    ''' </summary>
    Shared Function HTTPSend(ByVal strEndPoint As String, Optional ByVal strPostData As String = "", Optional ByVal strPort As String = "", Optional ByVal strUseSSL As String = "", Optional ByVal oSendHeaders As WebHeaderCollection = Nothing, Optional ByVal strMethod As String = "POST", Optional strUID As String = "", Optional strPWD As String = "") As String

        Dim u As New Utilities()

        Try

            ' Empty port and SSL arguments default to "80" and False, which makes the second
            ' constructor's empty msWebSSL a plain HTTP request.
            If strPort = "" Then

                strPort = "80"

            End If

            If strUseSSL = "" Then

                strUseSSL = False

            End If

            ' CInt throws when the port text is not a number; that is wrapped by the Catch below.
            Return u.MS_HTTPPost(strEndPoint, strPostData, "/dataExchange/googlesync.aspx", CInt(strPort), strUseSSL)

        Catch ex As Exception

            ' Every failure is rethrown as a COMMUNICATIONS exception with the original message
            ' and the Erl() value appended.
            Throw New Exception("COMMUNICATIONS: " + ex.Message + " " & Erl())

        End Try

    End Function

#End Region

End Class

End Namespace
