' Runs a batch sync between the web application and Google calendar folders over an XML
' request/response protocol. Settings come from a site config file or from constructor arguments.
' synchronize fetches the users and their folders, then for each CalDAV-enabled folder it gathers
' Google events through GoogleSyncCalDAV, posts them with the folder details, applies the returned
' items, and posts a commit. Requests are built as string parts that initRequestXML resets, the
' generate methods and appendExFolder fill, and buildRequest joins. responseXML holds the users
' list and is shared by the whole run. Each folder's IsProcessing flag is set in the database
' before its work and cleared after it.
Imports WelneLio.Support

Imports System.Xml
Imports Google.GData.Calendar
Imports Google.GData.Contacts
Imports Google.GData.Client
Imports Google.GData.Extensions
Imports DDay.iCal
Imports System.IO
Imports System.Net
Imports System.Web.Mail

Namespace Framework.Sync
''' <summary>
''' Holds all run state in instance fields, so methods pass data to each other through those fields
''' rather than through parameters. inProcess is set by loadSettings and cleared when synchronize
''' ends or when loading fails; nothing in this class reads it.
''' </summary>
Public Class GoogleSyncEngine

    ''' <summary>
    ''' Parsed reply to the "Sync" request for the current folder; its response body is handed to
    ''' gSyncCalDAV.addEvents and echoed back in the "Commit" request.
    ''' </summary>
    Private responseItemsXML As XmlDocument
    ''' <summary>
    ''' Serves as the loop variable over the users, so the current user element stays readable by
    ''' other members while its folders are processed.
    ''' </summary>
    Private user As XmlElement
    ''' <summary>
    ''' Serves as the loop variable over the current user's folders; appendExFolder and the flag
    ''' updates read the folder from here.
    ''' </summary>
    Private folder As XmlElement
    Private settingsXML As New XmlDocument
    ''' <summary>
    ''' Holds the users list from requestUsers or the debug file. initRequestXML creates it only
    ''' when it is Nothing, so later requests keep its content, and appendExFolder and the fragments
    ''' built in synchronize depend on that. ping and requestUsers reload it.
    ''' </summary>
    Private responseXML As XmlDocument
    ''' <summary>
    ''' The request parts below are emptied by initRequestXML, appended to by the generate methods
    ''' and appendExFolder, and joined into requestXML by buildRequest.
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
    ''' Set only by initMode for mode "manual" and never reset; while set, logMessage also writes
    ''' levels 1 and 2 to the screen.
    ''' </summary>
    Private manualMode As Boolean = False
    Private mbSuccessfulLogin As Boolean
    ''' <summary>
    ''' When non-empty, synchronize processes only the user whose applicationUserKey attribute
    ''' equals this text; when empty, every user is processed.
    ''' </summary>
    Private msLoggingKey As String = ""
    ''' <summary>
    ''' When True, synchronize only logs that sync is disabled and does nothing else.
    ''' </summary>
    Private mbDisableGoogleSync As Boolean = False
    Private mlUserKey As Long
    Private mlCompanyKey As Long
    Private mlTimeZoneIndex As Long
    Private mlCMFolderKey As Long
    Private u As New Support.Utilities
    Private mbDebug As Boolean = False
    ''' <summary>
    ''' The host and path with the scheme stripped, sent to HTTPSend as the endpoint;
    ''' validateConnection requires it to be non-blank.
    ''' </summary>
    Private msWebURL As String = "localhost/dorlemex105"
    Private msWebFullURL As String = "localhost/dorlemex105"
    ''' <summary>
    ''' Kept as strings because HTTPSend takes them as text and converts them with CBool and CInt;
    ''' "" for SSL and "80" for the port mean a plain HTTP post.
    ''' </summary>
    Private msWebSSL As [String] = ""
    Private msWebPort As [String] = "80"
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
    Private myService As CalendarService = New CalendarService("DORLEMEXGoogleSync")
    Private [this] As Object
    Private txtWatch As System.Windows.Forms.TextBox
    ''' <summary>
    ''' logMessage writes only messages whose level is at most this value, so the default of 1 drops
    ''' the level 2 request and response detail.
    ''' </summary>
    Private miLoggingLevel As Integer = 1
    Private mbInstallSiteDebug As Boolean = False
    Private exceptionList As EventExceptions = New EventExceptions
    Private mbGooglePerformanceLog As Boolean = False
    ''' <summary>
    ''' Login attempt count of the current folder: below 30 the folder is synced, at exactly 30 a
    ''' notice email request is sent at most once a day, and above 30 only the IsProcessing flag is
    ''' toggled.
    ''' </summary>
    Private mlLoginAttempts As Integer
    ''' <summary>
    ''' A value above 0 makes requestUsers ask for a single user and makes buildRequest add a
    ''' singleFolderKey element to every request.
    ''' </summary>
    Private mlApplicationFolderKey As Long = 0
    Private mbGoogleCalDAVEnabled As Boolean = False

    Private gSync As GoogleSyncBase
    ''' <summary>
    ''' Non-Nothing only while a CalDAV folder is being processed; buildRequest appends its events
    ''' XML whenever it is set.
    ''' </summary>
    Private gSyncCalDAV As GoogleSyncCalDAV

    Public settingsLoaded As Boolean = False
    Public inProcess As Boolean = False

    ''' <summary>
    ''' Reads TaskManagerConfig.xml from the application base folder and copies the SiteSetting
    ''' entry whose SiteID equals obSettings.SiteID into the fields. obSettings is late-bound and
    ''' must expose WebPublicSiteAddress and SiteID. If the file is absent, True is returned,
    ''' obSettings is never read and all defaults stay; if obSettings is Nothing while the file
    ''' exists, the member access throws and False is returned.
    ''' </summary>
    Private Function loadSettings(ByVal obSettings) As Boolean

        Dim configReader As StreamReader = Nothing

        Try
            ' Stays True after a successful load; only a failure here or the end of synchronize
            ' sets it back to False.
            Me.inProcess = True

            Dim configFileName = AppDomain.CurrentDomain.BaseDirectory.ToString & "TaskManagerConfig.xml"
            Dim configFile As New IO.FileInfo(configFileName)

            If configFile.Exists Then

                configReader = New StreamReader(configFileName)
                Dim xmConfig As String = configReader.ReadToEnd

                If xmConfig IsNot Nothing Then
                    Me.settingsXML = New XmlDocument
                    Me.settingsXML.LoadXml(xmConfig)
                    Dim mgr As New XmlNamespaceManager(Me.settingsXML.NameTable)
                    ' The config elements live in this namespace, so every XPath below needs the
                    ' "s" prefix or it would match nothing.
                    mgr.AddNamespace("s", "http://tempuri.org/Data.xsd")

                    Me.msWebFullURL = obSettings.WebPublicSiteAddress
                    ' Only the leading scheme text is removed, so a host with a path keeps the
                    ' path, and HTTPSend later adds its fixed page path to it.
                    Me.msWebURL = obSettings.WebPublicSiteAddress.Replace("http://", "").Replace("https://", "")
                    If obSettings.WebPublicSiteAddress.Contains("https://") Then
                        ' Boolean and numeric values are converted to text here, giving "True" and
                        ' "443", which HTTPSend turns back into an SSL flag and a port number.
                        Me.msWebSSL = True
                        Me.msWebPort = 443
                    End If

                    ' Each setting is optional: a missing node leaves the field at its default.
                    ' SiteID is placed inside a quoted XPath literal, so it is expected to contain
                    ' no single quote.
                    If settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleLoggingLevel", mgr) IsNot Nothing Then
                        ' CInt throws on non-numeric text, which makes the whole load return False
                        ' even though the fields read before it are already set.
                        Me.miLoggingLevel = CInt(settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleLoggingLevel", mgr).InnerText)
                    End If

                    If settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleLoggingKey", mgr) IsNot Nothing Then
                        Me.msLoggingKey = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleLoggingKey", mgr).InnerText
                    End If

                    If settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:DisableGoogleSync", mgr) IsNot Nothing Then
                        ' CBool accepts "True"/"False" and numeric text such as "1"; the next
                        ' setting uses Convert.ToBoolean, which accepts only "True" or "False" in
                        ' any case and throws on "1".
                        Me.mbDisableGoogleSync = CBool(settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:DisableGoogleSync", mgr).InnerText)
                    End If
                    If settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleInstallSiteDebug", mgr) IsNot Nothing Then
                        Me.mbInstallSiteDebug = Convert.ToBoolean(settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleInstallSiteDebug", mgr).InnerText)
                    End If
                    If settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleSyncErrorEmail", mgr) IsNot Nothing Then
                        Me.msGoogleSyncErrorEmail = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleSyncErrorEmail", mgr).InnerText
                    End If
                    If settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SiteID", mgr) IsNot Nothing Then
                        ' Becomes the subject prefix of error emails and appears in the "sync
                        ' disabled" log line.
                        Me.msSiteID = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SiteID", mgr).InnerText
                    End If
                    If settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPServer", mgr) IsNot Nothing Then
                        Me.msSMTPServer = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPServer", mgr).InnerText
                    End If
                    If settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPUserID", mgr) IsNot Nothing Then
                        Me.msSMTPUserID = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPUserID", mgr).InnerText
                    End If
                    If settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPPassword", mgr) IsNot Nothing Then
                        Me.msSMTPPassword = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPPassword", mgr).InnerText
                    End If
                    If settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPAuthMethod", mgr) IsNot Nothing Then
                        Me.msSMTPAuthMethod = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPAuthMethod", mgr).InnerText
                    End If
                    If settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPPort", mgr) IsNot Nothing Then
                        Me.msSMTPPort = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPPort", mgr).InnerText
                    End If
                    If settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPSSL", mgr) IsNot Nothing Then
                        Me.msSMTPSSL = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:SMTPSSL", mgr).InnerText
                    End If
                End If

                ' Closing here and again in Finally is harmless, and the reader is set to Nothing
                ' next so Finally skips it on the success path.
                configReader.Close()
            End If
            configReader = Nothing
            configFile = Nothing

        Catch ex As Exception
            ' Level 0 passes any logging level of 0 or more, but the message is still written only
            ' when the LogMessages.txt marker file exists.
            logMessage("LoadSettings" & ex.Message, 0)
            Me.inProcess = False
            Return False
        Finally
            If configReader IsNot Nothing Then configReader.Close()

        End Try

        Return True

    End Function

    Public Sub New(Optional ByVal obSettings As Object = Nothing)

        ' settingsLoaded records whether loading succeeded; a missing config file still counts as
        ' success.
        Me.settingsLoaded = Me.loadSettings(obSettings)

    End Sub

    ''' <summary>
    ''' Skips the config file entirely, so the SMTP, debug and disable settings keep their defaults
    ''' and SSL stays off with port 80 even for an https address. settingsLoaded stays False, and a
    ''' Nothing folder key becomes 0, which means all folders.
    ''' </summary>
    Public Sub New(ByVal webPublicSiteAddress As String, Optional ByVal applicationFolderKey As Long = Nothing, Optional ByVal loggingKey As String = "", Optional ByVal loggingLevel As Integer = 1)

        Me.msWebFullURL = webPublicSiteAddress
        Me.msWebURL = webPublicSiteAddress.Replace("http://", "").Replace("https://", "")
        Me.msLoggingKey = loggingKey
        Me.miLoggingLevel = loggingLevel
        Me.mlApplicationFolderKey = applicationFolderKey

    End Sub

    ''' <summary>
    ''' Runs one full pass over every user and folder. Per-folder steps are Sync request, apply
    ''' response, then Commit request; the order matters because the commit echoes the items the
    ''' Sync response returned. Errors matching the known messages skip only the current user; any
    ''' other error is emailed if configured and ends the pass.
    ''' </summary>
    Public Sub synchronize(Optional ByVal Mode As String = "", Optional ByRef functionPtr As Object = vbNullString, Optional ByVal level As Integer = 1)

        If Not Me.mbDisableGoogleSync Then

            Try

                ' A Nothing Mode throws on ToLower here, and that exception ends in the outer
                ' Catch as a hard error.
                Me.initMode(Mode)

                Me.logMessage("* STARTING Validating Connection Info", 1)
                ' validateConnection returns True or throws, so an empty URL reaches the outer
                ' Catch rather than the "Validation Failed" branch.
                If Me.validateConnection() Then

                    Me.logMessage("* COMPLETED Validating Connection Info" & vbCrLf, 1)

                    Me.logMessage("* STARTING requestUsers function", 1)
                    ' In install-site debug mode the users list is read from requestUsers.xml in
                    ' the application base folder instead of the server, and the HTTP sends
                    ' further down are skipped.
                    If (Me.mbInstallSiteDebug) Then
                        Dim reader As New StreamReader(System.AppDomain.CurrentDomain.BaseDirectory.ToString & "requestUsers.xml")
                        Dim Text As String
                        Text = reader.ReadToEnd()
                        reader.Close()
                        ' Makes sure responseXML exists before LoadXml and clears the request
                        ' parts.
                        Me.initRequestXML()
                        Me.responseXML.LoadXml(Text)
                        Me.msSystemEmail = Me.u.XMLGetAttrValue(Me.responseXML.SelectSingleNode("response/folders"), "systemEmail")
                        ' The companyKey attribute is decrypted and must yield a number, or CLng
                        ' throws into the outer Catch.
                        Me.mlCompanyKey = CLng(Me.u.Decrypt(Me.u.XMLGetAttrValue(Me.responseXML.SelectSingleNode("response/folders"), "companyKey"), True))
                    Else
                        ' Returning here still runs the outer Finally, so inProcess is cleared.
                        If Not Me.requestUsers() Then
                            Me.logMessage(" ERROR: Cannot retrieve users from the web site.  No folder mappings.", 0)
                            Exit Sub
                        End If
                    End If

                    If Me.responseXML IsNot Nothing Then

                        If Len(Me.responseXML.OuterXml) > 0 Then

                            Me.logMessage("* COMPLETED requestUsers function" & vbCrLf, 1)

                            ' Each response/folders element describes one user, with its folders
                            ' as child "folder" elements.
                            Dim usersNode As XmlNodeList = responseXML.SelectNodes("response/folders")
                            For Each Me.user In usersNode

                                Try

                                    ' VB Or evaluates both sides, and a user element without an
                                    ' applicationUserKey attribute throws here, which is not one
                                    ' of the skip messages and therefore ends the pass.
                                    If (Me.user.SelectSingleNode("@applicationUserKey").Value = Me.msLoggingKey Or Me.msLoggingKey.Length = 0) Then

                                        Me.mlUserKey = CLng(Me.u.Decrypt(Me.u.XMLGetAttrValue(Me.user, "userKey"), True))
                                        Me.msDORLEMEXUserID = Me.u.XMLGetAttrValue(Me.user, "dorlemexID")
                                        ' Passed to GoogleSyncCalDAV so event times are converted
                                        ' for this user.
                                        Me.mlTimeZoneIndex = CLng(Me.u.XMLGetAttrValue(Me.user, "timeZoneIndex"))

                                        Me.logMessage("START~~~~~~~~~~~~~~~" & Now.ToString & "~~~~~~~~~~~~~~~~~~~~~" & Me.mlUserKey.ToString, 1)

                                        ' loop the folderS
                                        If Me.user.SelectSingleNode("folder") IsNot Nothing Then
                                            ' Only folders with a login count below 30 and CalDAV
                                            ' enabled are synced; other folders still have their
                                            ' IsProcessing flag set and cleared.
                                            Me.logMessage("   STARTING (GoogleSyncEngine) - Folder Loop ( " & Me.user.SelectNodes("folder").Count.ToString & " Folders )", 1)

                                            For Each Me.folder In user.SelectNodes("folder")
                                                Me.mlCMFolderKey = CLng(Me.u.XMLGetNodeValue(Me.folder.SelectSingleNode("."), "applicationCMFolderKey"))
                                                ' loginAttempts is read as an attribute of the
                                                ' folder element, while the other folder values are
                                                ' child element values; blank becomes 0.
                                                Me.mlLoginAttempts = Me.u.OverrideBlank(Me.u.XMLGetAttrValue(Me.folder.SelectSingleNode("."), "loginAttempts"), 0)

                                                ' And binds tighter than Or, so CalDAV is enabled
                                                ' when (syncFolderKey > 0 and googleAuthToken is
                                                ' non-blank) or googleCalDAVPublicUserKey is
                                                ' non-blank. For example, key 0 with a token and no
                                                ' public key gives False, while any public key gives
                                                ' True.
                                                If Me.u.OverrideBlank(Me.u.XMLGetNodeValue(Me.folder.SelectSingleNode("."), "syncFolderKey"), 0) > 0 And Me.u.OverrideBlank(Me.u.XMLGetNodeValue(Me.folder.SelectSingleNode("."), "googleAuthToken"), "") > "" Or Me.u.OverrideBlank(Me.u.XMLGetNodeValue(Me.folder.SelectSingleNode("."), "googleCalDAVPublicUserKey"), "") > "" Then
                                                    Me.mbGoogleCalDAVEnabled = True
                                                Else
                                                    Me.mbGoogleCalDAVEnabled = False
                                                End If

                                                ' The flag is set before the Try so that its Finally
                                                ' always clears it; a failed update is only logged
                                                ' and the folder is still processed.
                                                If Me.updateIsProcessingFlag(Me.u.XMLGetNodeValue(Me.folder.SelectSingleNode("."), "syncFolderKey"), True) Then
                                                    Me.logMessage("   IsProcessing flag enabled for: " & Me.u.XMLGetNodeValue(Me.folder.SelectSingleNode("."), "folderName", "======="), 1)
                                                Else
                                                    Me.logMessage("   Set IsProcessing flag FAILED for: " & Me.u.XMLGetNodeValue(Me.folder.SelectSingleNode("."), "folderName", "======="), 1)
                                                End If

                                                Try

                                                If Me.mlLoginAttempts < 30 Then

                                                    Me.logMessage("======= Current Folder: " & Me.u.XMLGetNodeValue(Me.folder.SelectSingleNode("."), "folderName") & " =======", 1)

                                                    If Me.mbGoogleCalDAVEnabled Then

                                                        Me.logMessage("* GoogleCalDAV enabled", 1)

                                                        Me.logMessage("* STARTING sync", 1)

                                                        ' initRequestXML must come first because the
                                                        ' generate methods append with +=, and parts left
                                                        ' from an earlier request would otherwise be
                                                        ' repeated.
                                                        Me.initRequestXML()
                                                        Me.generateAction("Sync")
                                                        Me.generateAuth()
                                                        Me.generateKeys()
                                                        Me.generateVersion()
                                                        Me.appendExFolder(Me.folder)

                                                        Me.logMessage("   Current Folder Type CalDAV: " & Me.u.XMLGetNodeValue(Me.folder.SelectSingleNode("."), "folderType", "MISSING - folderType node"), 1)
                                                        ' A new instance is created per folder with folder
                                                        ' key 0, no logging key and logging level 1; only
                                                        ' the company key is copied in afterwards.
                                                        gSyncCalDAV = New GoogleSyncCalDAV(Me.msWebFullURL, 0, "", 1, Me.mlTimeZoneIndex)
                                                        gSyncCalDAV.mlCompanyKey = Me.mlCompanyKey

                                                        Me.logMessage("* Started Google CalDAV getEvents", 1)
                                                        ' Credentials are set up from the folder element
                                                        ' before getEvents reads that folder's events.
                                                        gSyncCalDAV.initGoogleCred(Me.folder)
                                                        gSyncCalDAV.getEvents(Me.folder)
                                                        Me.logMessage("* Finished Google CalDAV getEvents", 1)

                                                        ' When getEvents reports an exception, nothing is
                                                        ' sent for this folder and processing moves on to
                                                        ' the Finally.
                                                        If Not gSyncCalDAV.exceptionRaised Then

                                                            ' folderXML and gSyncCalDAV are both set here, so
                                                            ' the request carries the folder details and the
                                                            ' collected events inside one folder element.
                                                            Me.buildRequest()

                                                            If Not Me.mbInstallSiteDebug Then

                                                                ' A level 2 message with a file name goes to its own
                                                                ' file under GoogleDetailLogs, named from the user
                                                                ' key, a step letter and the current ticks.
                                                                Me.logMessage("    B --> REQUEST: " & Me.requestXML, 2, Me.mlUserKey & "_B_Request_" & Now.Ticks)

                                                                Me.logMessage("    STARTING - HTTPSend in sync", 1)
                                                                ' Only the endpoint, data, port and SSL arguments
                                                                ' affect HTTPSend; the headers, method and
                                                                ' credentials are accepted but not used.
                                                                Dim responseString As String = HTTPSend(Me.msWebURL, Me.requestXML, Me.msWebPort, Me.msWebSSL, Nothing, "POST", "", "")
                                                                Me.logMessage("    COMPLETED - HTTPSend in sync" & vbCrLf, 1)

                                                                Me.logMessage("    B --> RESPONSE: " & responseString, 2, Me.mlUserKey & "_B_Response_" & Now.Ticks)

                                                                Me.responseItemsXML = New XmlDocument

                                                                ' The reply must start exactly with "<response>"; a
                                                                ' leading XML declaration, whitespace or attributes
                                                                ' on that element send it to the error branch.
                                                                If responseString.StartsWith("<response>") Then

                                                                    Me.responseItemsXML.LoadXml(responseString)
                                                                    ' Applies the items returned by the server to Google
                                                                    ' before the commit is sent.
                                                                    gSyncCalDAV.addEvents(Me.responseItemsXML)

                                                                    Me.initRequestXML()
                                                                    Me.generateAction("Commit")
                                                                    Me.generateAuth()
                                                                    Me.generateKeys()
                                                                    Me.generateVersion()

                                                                    ' The fragment is owned by responseXML but filled
                                                                    ' with the children of the Sync reply, so the commit
                                                                    ' request repeats the server's items. gSyncCalDAV is
                                                                    ' still set, so buildRequest also appends its events
                                                                    ' XML again, outside any folders element because
                                                                    ' folderXML was reset.
                                                                    Dim au As XmlDocumentFragment = Me.responseXML.CreateDocumentFragment
                                                                    au.InnerXml = Me.responseItemsXML.SelectSingleNode("response").InnerXml
                                                                    Me.buildRequest(au.OuterXml)

                                                                    'comitt all the changes done in the server
                                                                    Me.logMessage("    STARTING - HTTPSend in sync for commit", 1)

                                                                    Me.logMessage("       C --> REQUEST: " & Me.requestXML, 2, Me.mlUserKey & "_C_Request_" & Now.Ticks)
                                                                    ' The commit reply is only logged; its content is
                                                                    ' not checked.
                                                                    responseString = HTTPSend(Me.msWebURL, Me.requestXML, Me.msWebPort, Me.msWebSSL, Nothing, "POST", "", "")
                                                                    Me.logMessage("       C --> RESPONSE: " & responseString, 2, Me.mlUserKey & "_C_Response_" & Now.Ticks)

                                                                    Me.logMessage("    COMPLETED - HTTPSend in sync for commit" & vbCrLf, 1)

                                                                    Me.logMessage("* COMPLETED sync" & vbCrLf, 1)

                                                                Else
                                                                    Me.logMessage("********** ERROR EXCEPTION: Response from DORLEMEX - " & responseString, 1)

                                                                End If

                                                            End If

                                                        Else
                                                            Me.logMessage("********** ERROR EXCEPTION - PROCESS STOPPED", 1)
                                                        End If

                                                    End If

                                                Else 'Me.mlLoginAttempts < 30 then
                                                    ' Exactly 30 triggers the notice; counts above 30
                                                    ' fall through and do nothing for the folder.
                                                    If Me.mlLoginAttempts = 30 Then

                                                        ' lastEmailSent is converted to a date, and the
                                                        ' notice goes out only when DateDiff reports at
                                                        ' least one day since then.
                                                        If DateDiff(DateInterval.Day, Me.u.XMLGetAttrValue(Me.folder.SelectSingleNode("."), "lastEmailSent"), Now()) > 0 Then

                                                            ' A non-zero length counts as True here, so a user
                                                            ' without an email attribute gets no request.
                                                            If Me.u.XMLGetAttrValue(Me.user, "email").Length Then
                                                                Me.initRequestXML()
                                                                Me.generateAction("email")
                                                                Me.generateAuth()
                                                                ' Passing the email adds the email, folder key,
                                                                ' server and login count elements, but only while
                                                                ' mlUserKey is above 0.
                                                                Me.generateKeys(Me.u.XMLGetAttrValue(Me.user, "email"))
                                                                Me.generateVersion()
                                                                ' The empty fragment serializes to an empty string,
                                                                ' so no extra body is appended to this request.
                                                                Dim au As XmlDocumentFragment = Me.responseXML.CreateDocumentFragment

                                                                Me.buildRequest(au.OuterXml)

                                                                Me.logMessage("       E --> REQUEST: " & Me.requestXML, 2, Me.mlUserKey & "_D_Request_" & Now.Ticks)
                                                                Dim responseString As String = HTTPSend(Me.msWebURL, Me.requestXML, Me.msWebPort, Me.msWebSSL, Nothing, "POST", "", "")
                                                                Me.logMessage("       E --> RESPONSE: " & responseString, 2, Me.mlUserKey & "_D_Response_" & Now.Ticks)

                                                            End If

                                                            ' This warning is logged whether or not a request
                                                            ' was sent above.
                                                            Me.logMessage(" --- WARNING: Authentication Failed ... user being notified via email of login failure", 1)

                                                        Else
                                                            Me.logMessage(" --- WARNING: Authentication Failed ... user has already been sent an email today", 1)

                                                        End If

                                                    End If

                                                End If

                                                Finally
                                                ' This runs for every folder, whatever its login
                                                ' count, also when the steps above throw. An
                                                ' exception then goes on to the per-user handler
                                                ' after the flag is cleared.
                                                gSyncCalDAV = Nothing
                                                ' Clears the flag set before the Try; it runs even
                                                ' when the folder's work throws, before the
                                                ' exception reaches the per-user handler.
                                                If Me.updateIsProcessingFlag(Me.u.XMLGetNodeValue(Me.folder.SelectSingleNode("."), "syncFolderKey"), False) Then
                                                    Me.logMessage("   IsProcessing flag disabled for: " & Me.u.XMLGetNodeValue(Me.folder.SelectSingleNode("."), "folderName", "======="), 1)
                                                Else
                                                    Me.logMessage("   Set IsProcessing flag FAILED for: " & Me.u.XMLGetNodeValue(Me.folder.SelectSingleNode("."), "folderName", "======="), 1)
                                                End If
                                                End Try

                                            Next

                                        Else
                                            Me.logMessage(" --- NO FOLDERS MAPPED TO SYNC", 1)

                                        End If

                                        Me.logMessage("END  ~~~~~~~~~~~~~~~~" & Now.ToString & "~~~~~~~~~~~~~~~~~~~~" & Me.mlUserKey.ToString & vbCrLf, 1)
                                    End If

                                Catch ex As Exception

                                    ' These messages, and the ones in the next branches, are
                                    ' logged and only the current user is skipped; the For Each
                                    ' then continues with the next user.
                                    If ex.Message = "The remote server returned an error: (401) Unauthorized." Or ex.Message = "Root element is missing." Or ex.Message = "Error Trying to getEventsDelete - process should skip current userkey" Or ex.Message.Contains("Execution resulted in a redirect from") Then
                                        Me.logMessage("********** ERROR EXCEPTION: (GoogleSyncEngine.synchronize (1)) " & ex.Message, 0)
                                    ElseIf ex.Message.Contains("ERROR - in getEvents ...  Execution of request failed:") Then 'Google could not authenticate for one of its reasons.. move on
                                        Me.logMessage("********** ERROR EXCEPTION: (GoogleSyncEngine.synchronize (2)) " & ex.Message, 0)
                                        Me.logMessage("********** <<< PROBLEM >>> (SKIP USER)", 0)
                                    ElseIf ex.Message.Contains("The query argument MUST contain a valid Uri") Then
                                        Me.logMessage("********** ERROR EXCEPTION: (GoogleSyncEngine.synchronize (3)) " & ex.Message, 0)
                                        Me.logMessage("********** <<< PROBLEM >>> (SKIP USER)", 0)
                                    ElseIf ex.Message.Contains("HTTP protocol error. 401 Unauthorized.") Then
                                        Me.logMessage("********** ERROR EXCEPTION: (GoogleSyncEngine.synchronize (4)) " & ex.Message, 0)
                                        Me.logMessage("********** <<< PROBLEM >>> (SKIP USER)", 0)
                                    ElseIf ex.Message.Contains("HTTP protocol error. 404 Not Found.") Then
                                        Me.logMessage("********** ERROR EXCEPTION: (GoogleSyncEngine.synchronize (5)) " & ex.Message, 0)
                                        Me.logMessage("********** <<< PROBLEM >>> (SKIP USER)", 0)
                                    Else
                                        ' For any other error an email is sent when an error
                                        ' address is configured. A failure inside sendEmail
                                        ' propagates in place of the rethrow and also ends up in
                                        ' the outer Catch.
                                        If Me.msGoogleSyncErrorEmail.Length > 0 Then
                                            Me.sendEmail(Me.msGoogleSyncErrorEmail, "mail", "Google Sync Error", "UserID: " + Me.mlUserKey.ToString() + vbCrLf + ex.Message)
                                        End If
                                        ' Only the message is carried into the new exception; the
                                        ' outer Catch logs it as a hard error and the remaining
                                        ' users are not processed.
                                        Throw New Exception(ex.Message)
                                    End If

                                End Try

                            Next
                        Else
                            Me.logMessage("    Response XML len is not greater than 0 - " & Me.responseXML.OuterXml, 1)
                        End If
                    Else
                        Me.logMessage("    Response XML object is empty", 1)
                    End If
                Else
                    Me.logMessage("    Validation Failed", 1)

                End If

            Catch ex As Exception
                Me.logMessage("********** HARD ERROR EXCEPTION: " & ex.Message, 0)

            Finally
                ' Runs for every outcome of an enabled sync, including the early Exit Sub.
                Me.inProcess = False
            End Try

        Else
            ' In this branch inProcess is left as loadSettings set it.
            Me.logMessage("~~~~~~~~~~~~~~~Google Sync Disabled for " & Me.msSiteID & " - " & Now.ToString & "~~~~~~~~~~~~~~~", 1)
        End If

    End Sub

    ''' <summary>
    ''' Only "manual", in any case, changes the mode; any other value leaves manualMode as it was.
    ''' </summary>
    Private Sub initMode(ByVal mode As String)

        Select Case mode.ToLower
            Case "manual"
                Me.manualMode = True
        End Select

    End Sub

    ''' <summary>
    ''' Builds an iCalendar-style date text: single-digit month, day, hour and minute are
    ''' zero-padded, so month 3 and minute 7 give "03" and "07". Seconds are always "00" and "Z" is
    ''' appended without converting the value to UTC. With dateSep "-" and timeSep ":" the shape is
    ''' yyyy-MM-ddTHH:mm:00Z; the 1/1/1900 value returns "".
    ''' </summary>
    Public Function FormatICSDate(ByVal Value As Date, Optional ByVal IncludeTime As Boolean = True, Optional ByVal dateSep As String = "", Optional ByVal timeSep As String = "") As String

        Dim ReturnVal As String = ""

        If Value <> CDate("1/1/1900") Then
            'Year is always 4 digits
            ReturnVal = Value.Year & dateSep

            '2-digit month
            If Value.Month < 10 Then
                ReturnVal = ReturnVal & "0" & Value.Month & dateSep
            Else
                ReturnVal = ReturnVal & Value.Month & dateSep
            End If
            '2-digit day
            If Value.Day < 10 Then
                ReturnVal = ReturnVal & "0" & Value.Day
            Else
                ReturnVal = ReturnVal & Value.Day
            End If
            If IncludeTime Then
                ReturnVal = ReturnVal & "T"
                '2-digit hour
                If Value.Hour < 10 Then
                    ReturnVal = ReturnVal & "0" & Value.Hour & timeSep
                Else
                    ReturnVal = ReturnVal & Value.Hour & timeSep
                End If
                '2-digit minute
                If Value.Minute < 10 Then
                    ReturnVal = ReturnVal & "0" & Value.Minute & timeSep
                Else
                    ReturnVal = ReturnVal & Value.Minute & timeSep
                End If
                ' timeSep was already added after the minutes, so the seconds follow it directly.
                ReturnVal = ReturnVal & "00" & "Z"
            End If

        End If
        Return ReturnVal
    End Function

    ''' <summary>
    ''' Sends a "ping" request without keys and returns True when the reply parses and has no
    ''' response/errors/error node. Every failure, including an empty URL from validateConnection,
    ''' is caught and returned as False. The reply replaces the content of responseXML.
    ''' </summary>
    Public Function ping() As Boolean

        Dim responseString As String = ""
        Dim logF As New ArrayList
        Dim subResults As New Hashtable

        Try

            Me.validateConnection()
            'initialize the request xml
            Me.initRequestXML()
            Me.generateAction("ping")
            Me.generateAuth()
            Me.generateVersion()

            Me.logMessage("    STARTING - HTTPSend in ping", 2)
            Me.buildRequest()
            responseString = HTTPSend(Me.msWebURL, Me.requestXML, Me.msWebPort, Me.msWebSSL)
            Me.logMessage("    COMPLETED - HTTPSend in ping - response: " & responseString, 2)

            Me.logMessage("    Loading response XML", 2)

            If responseString = "" Then
                Me.logMessage("ERROR: ping -  the response variable is empty. Cannot proceed. Verify connectivity to server.", 0)
                Return False
            Else
                ' Text that is not XML raises an XmlException, which the first Catch turns into
                ' False.
                Me.responseXML.LoadXml(responseString)
            End If

            Me.logMessage("    Response XML Loaded", 2)

            'check if there is an errors node.
            If Me.responseXML.SelectSingleNode("response/errors/error") IsNot Nothing Then
                Me.logMessage("    WARNING: " & Me.responseXML.SelectSingleNode("response/errors/error").InnerText, 1)
                Return False

            End If

            Return True

        Catch ex As XmlException
            Me.logMessage("ERROR XMLException - Method:ping Message: " & ex.Message, 0)
            addError(ex.Message)
            Return False

        Catch ex As Exception
            Me.logMessage("ERROR Exception - Method:ping Message: " & ex.Message, 0)
            addError(ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Asks the server for the users and their folders, or for one user when mlApplicationFolderKey
    ''' is above 0, and loads the reply into responseXML for synchronize. The system email and
    ''' company key are taken from the first response/folders element, so every user in the pass
    ''' shares that company key.
    ''' </summary>
    Private Function requestUsers() As Boolean

        Dim responseString As String = ""
        Dim logF As New ArrayList
        Dim subResults As New Hashtable

        Try

            Me.validateConnection()

            'initialize the request xml
            Me.initRequestXML()
            If Me.mlApplicationFolderKey > 0 Then
                Me.generateAction("getSingleUser")
            Else
                Me.generateAction("getUsers")
            End If
            Me.generateAuth()
            Me.generateVersion()

            Me.logMessage("    STARTING - HTTPSend in requestUsers", 2)
            Me.buildRequest()
            responseString = HTTPSend(Me.msWebURL, Me.requestXML, Me.msWebPort, Me.msWebSSL)
            ' mlUserKey here is 0 on the first pass or the last processed user's key, so the
            ' detail file name does not identify a user.
            Me.logMessage("    COMPLETED - HTTPSend in requestUsers - response: " & responseString, 2, "requestUsersXML_" & Me.mlUserKey & "_" & Now.Ticks.ToString)

            Me.logMessage("    Loading response XML", 2)

            ' An empty reply returns False, which makes synchronize stop before touching any
            ' folder.
            If responseString = "" Then
                Me.logMessage("ERROR: requestUsers -  the response variable is empty. Cannot proceed. Verify connectivity to server.", 0)
                Return False
            Else
                Me.responseXML.LoadXml(responseString)
            End If

            Me.logMessage("    Response XML Loaded", 2)

            'check if there is an errors node.
            If Me.responseXML.SelectSingleNode("response/errors/error") IsNot Nothing Then
                Me.logMessage("    WARNING: " & Me.responseXML.SelectSingleNode("response/errors/error").InnerText, 1)
                Return False

            End If

            Me.msSystemEmail = Me.u.XMLGetAttrValue(Me.responseXML.SelectSingleNode("response/folders"), "systemEmail")
            Me.mlCompanyKey = CLng(Me.u.Decrypt(Me.u.XMLGetAttrValue(Me.responseXML.SelectSingleNode("response/folders"), "companyKey"), True))


            Return True

        Catch ex As XmlException
            Me.logMessage("ERROR XMLException - Method:requestUsers Message: " & ex.Message, 0)
            addError(ex.Message)
            Return False

        Catch ex As Exception
            Me.logMessage("ERROR Exception - Method:requestUsers Message: " & ex.Message, 0)
            addError(ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Clears only the string parts; responseXML keeps its loaded users list because later steps
    ''' query it and create fragments from it.
    ''' </summary>
    Private Sub initRequestXML()

        Me.logMessage("    STARTED - initRequestXML", 2)

        Me.foldersXML = ""
        Me.eventsXML = ""
        Me.requestXML = ""
        Me.actionXML = ""
        Me.authXML = ""
        Me.keysXML = ""
        Me.versionXML = ""
        Me.folderXML = ""
        Me.allDSEventsXML = ""

        If Me.settingsXML Is Nothing Then Me.settingsXML = New XmlDocument
        If Me.responseXML Is Nothing Then Me.responseXML = New XmlDocument
        Me.logMessage("    COMPLETED - initRequestXML", 2)

    End Sub

    ''' <summary>
    ''' The value is inserted without XML escaping; the shown callers pass fixed action words.
    ''' </summary>
    Private Sub generateAction(ByVal value As String)

        Me.logMessage("    STARTING - generateAction - action: " & value, 2)

        Me.actionXML += "<action>" & value & "</action>"

        Me.logMessage("    COMPLETED - generateAction - action: " & value, 2)

    End Sub

    Private Sub generateAuth()

        Me.logMessage("    STARTING - generateAuth ", 2)

        ' The constant is encrypted on each call and sent as the request's authentication element.
        Me.authXML += "<authentication>" & Me.u.Encrypt(AUTH_KEY, True) & "</authentication>"

        Me.logMessage("    COMPLETED - generateAuth ", 2)

    End Sub

    ''' <summary>
    ''' Always writes the user key, company key and user ID from the current fields, so it must run
    ''' after synchronize has set them for the current user. The email is inserted without escaping.
    ''' </summary>
    Private Sub generateKeys(Optional ByVal email As String = "")

        Me.logMessage("    STARTING - generateKeys ", 2)
        Me.keysXML += "<userKey>" & Me.mlUserKey & "</userKey>"
        Me.keysXML += "<companyKey>" & Me.mlCompanyKey & "</companyKey>"
        Me.keysXML += "<dorlemexUserID>" & Me.msDORLEMEXUserID & "</dorlemexUserID>"

        If email.Length > 0 And Me.mlUserKey > 0 Then
            Me.keysXML += "<email>" & email & "</email>"
            Me.keysXML += "<applicationCMFolderKey>" & Me.mlCMFolderKey & "</applicationCMFolderKey>"
            Me.keysXML += "<server>" & Me.msWebFullURL & "</server>"
            Me.keysXML += "<loginAttempts>" & Me.mlLoginAttempts & "</loginAttempts>"
        End If

        Me.logMessage("    COMPLETED - generateKeys ", 2)

    End Sub

    Private Sub generateVersion()

        Me.logMessage("    STARTING - generateVersion ", 2)

        Me.versionXML += "<requiredVersion>" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString.Replace(".", "") & "</requiredVersion>"

        Me.logMessage("    COMPLETED - generateVersion ", 2)

    End Sub

    Private Function generateConnection(ByVal msURL As String) As String

        Return msURL & "/dataexchange"

    End Function

    ''' <summary>
    ''' Joins the parts in a fixed order: action, authentication, keys, version, optional
    ''' singleFolderKey, optional folders, then value. folderXML opens a folder element and ends
    ''' after its details, so events XML is placed inside that folder and the closing tags are
    ''' written afterwards.
    ''' </summary>
    Private Sub buildRequest(Optional ByVal value As String = "")

        Me.logMessage("    STARTING - buildRequest ", 2)

        Me.requestXML = "<request>"
        Me.requestXML += Me.actionXML
        Me.requestXML += Me.authXML
        Me.requestXML += Me.keysXML
        Me.requestXML += Me.versionXML

        If Me.mlApplicationFolderKey > 0 Then
            Me.requestXML += "<singleFolderKey>" & Me.mlApplicationFolderKey & "</singleFolderKey>"
        End If

        If Me.folderXML.Length > 0 Then
            Me.requestXML += "<folders>"
            Me.requestXML += Me.folderXML
        End If

        ' gSyncCalDAV is set back to Nothing when each folder finishes, so only the requests
        ' built for the current CalDAV folder append its events XML.
        If Me.gSyncCalDAV IsNot Nothing Then
            Me.requestXML += Me.gSyncCalDAV.getEventsXML()
        ElseIf Me.gSync IsNot Nothing Then
            Me.requestXML += Me.gSync.getEventsXML()
            Me.requestXML += Me.gSync.getAllDSEventsXML()
            Me.requestXML += Me.gSync.getExceptionXML()
        End If

        If Me.folderXML.Length > 0 Then
            Me.requestXML += "</folder>"
            Me.requestXML += "</folders>"
        End If

        ' Extra body passed by the caller, such as the echoed Sync reply in the commit request,
        ' goes after the folders and before the closing tag.
        Me.requestXML += value
        Me.requestXML += "</request>"

        Me.logMessage("    COMPLETED - buildRequest ", 2)

    End Sub

    ''' <summary>
    ''' Checks only that msWebURL is non-blank. The inner exception is caught by the method's own
    ''' Catch and replaced, so callers always see the "error validating connection object" message.
    ''' </summary>
    Private Function validateConnection() As Boolean

        Try
            Me.logMessage("    STARTING - validateConnection", 2)

            If Len(Me.msWebURL.Trim) < 1 Then
                Me.logMessage("    ERROR: Web Url is required", 0)
                Throw New Exception("COMMUNICATIONS: application url cannot be empty")
            End If

            Me.logMessage("    COMPLETED - validateConnection", 2)

            Return True

        Catch ex As Exception
            Me.logMessage("    ERROR: Exception - " & ex.Message, 0)
            Throw New Exception("COMMUNICATIONS: error validating connection object")

        End Try

    End Function

    ''' <summary>
    ''' Wraps a value in an element, optionally inside a CDATA section. Existing CDATA markers are
    ''' removed first so the value cannot end the section early; for example "a]]&gt;b" becomes
    ''' &lt;x&gt;&lt;![CDATA[ab]]&gt;&lt;/x&gt;. An empty value gives &lt;x&gt;&lt;/x&gt;, and the
    ''' element name is used as given.
    ''' </summary>
    Private Function generateChildNode(ByVal elementName As String, Optional ByVal value As String = "", Optional ByVal useCData As Boolean = False) As String

        Dim returnValue As String

        returnValue = "<" & elementName & ">"

        If value <> "" Then

            If useCData Then
                Dim tmpValue As String = value.Replace("<![CDATA[", "")
                tmpValue = tmpValue.Replace("]]>", "")
                returnValue += "<![CDATA["
                returnValue += tmpValue
                returnValue += "]]>"
            Else
                returnValue += value
            End If

        End If

        returnValue += "</" & elementName & ">"

        Return returnValue

    End Function

    Private Sub clearErrors()

    End Sub

    Private Sub addError(ByVal value As String)

    End Sub

    ''' <summary>
    ''' Maps the folder type text, in any case, to the number sent in folder details: "tuser" gives
    ''' 1, "tcalendar" gives 2, and anything else gives 0.
    ''' </summary>
    Private Function dbFolderType(ByVal folderType As String) As Long

        Select Case folderType.ToLower
            Case "tuser"
                Return 1
            Case "tcalendar"
                Return 2
            Case Else
                Return 0
        End Select

    End Function

    ''' <summary>
    ''' An empty string returns Nothing, which for Date is the type's default value; any other text
    ''' goes through CDate and throws when it cannot be parsed.
    ''' </summary>
    Private Function formatDate(ByVal inputdate As String) As Date

        formatDate = Nothing

        If inputdate = "" Then
            formatDate = Nothing
        Else
            formatDate = CDate(inputdate)
        End If

    End Function

    ''' <summary>
    ''' VB treats a Nothing string as equal to "", so both Nothing and empty input return
    ''' currentValue.
    ''' </summary>
    Private Function overrideExistingStr(ByVal newValue As String, ByVal currentValue As String) As String
        If newValue = "" Or newValue Is Nothing Then
            Return currentValue
        Else
            Return newValue
        End If
    End Function

    Private Class EventExceptions
        Public exDates As New Hashtable
        Public lastModified As Date
    End Class

    ''' <summary>
    ''' Sets or clears a sync folder's IsProcessing flag through the sptSyncFolderIsProcessing
    ''' stored procedure, with the Boolean converted by DBBool for the tinyint parameter. Success is
    ''' reported only when the procedure's return value is 1. Each call tests the connection first,
    ''' so a folder costs two connection tests.
    ''' </summary>
    Private Function updateIsProcessingFlag(ByVal folderKeyValue As Long, ByVal processingFlagValue As Boolean) As Boolean

        Dim DB As New Support.DAL

        If Me.verifyDBConnection() Then

            DB.SetConnection(Common.gsConn)
            DB.RemoveParameters()
            DB.AddParameter("SyncFolderKey", SqlDbType.Int, folderKeyValue)
            DB.AddParameter("IsProcessing", SqlDbType.TinyInt, Me.u.DBBool(processingFlagValue))
            DB.ExecNonQuery("sptSyncFolderIsProcessing")

            If DB.ReturnValue = 1 Then
                Return True
            Else
                Me.logMessage("Set IsProcessing flag failed.  Return value = " & DB.ReturnValue, 1)
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' An empty connection string fails without a test; otherwise Common.TestConnection decides,
    ''' and both outcomes are logged at level 1.
    ''' </summary>
    Private Function verifyDBConnection() As Boolean

        If Common.gsConn.Length > 0 Then
            If Not Common.TestConnection(Common.gsConn) Then
                Me.logMessage("TestConnection failed.", 1)
                Return False
            Else
                Me.logMessage("TestConnection successful", 1)
                Return True
            End If
        Else
            Me.logMessage("VerifyDBConnection failed.  No connection string.", 1)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Writes the current folder's details into folderXML, opening a folder element that
    ''' buildRequest closes. Any missing attribute or child element throws a NullReferenceException,
    ''' which is logged and rethrown; its message is not one of synchronize's skip messages, so it
    ''' ends the pass.
    ''' </summary>
    Private Sub appendExFolder(ByRef folder As XmlNode)

        Try

            Me.logMessage("      STARTED - appendExFolder", 2)

            Me.folderXML = "<folder>"
            Me.folderXML += "<details>"
            ' The user is looked up by matching mlUserKey against applicationUserKey. userID and
            ' password come from the folder passed in. Exceptions in this method are logged and
            ' rethrown, so a partial folderXML is not sent.
            Me.folderXML += generateChildNode("applicationUserKey", Me.responseXML.SelectSingleNode("response/folders[@applicationUserKey='" & Me.mlUserKey & "']/@applicationUserKey").InnerText, True)
            Me.folderXML += generateChildNode("userId", folder.SelectSingleNode("@userID").InnerText, True)
            Me.folderXML += generateChildNode("password", folder.SelectSingleNode("@password").InnerText, True)
            ' The folder type is sent as its number converted to text, for example "tCalendar"
            ' becomes "2".
            Me.folderXML += generateChildNode("folderType", dbFolderType(folder.SelectSingleNode("folderType").InnerText), True)
            Me.folderXML += generateChildNode("applicationCMFolderKey", folder.SelectSingleNode("applicationCMFolderKey").InnerText, True)
            Me.folderXML += generateChildNode("folderName", folder.SelectSingleNode("folderName").InnerText, True)
            Me.folderXML += generateChildNode("folderID", folder.SelectSingleNode("folderID").InnerText, True)
            Me.folderXML += generateChildNode("syncDirection", folder.SelectSingleNode("syncDirection").InnerText, True)
            Me.folderXML += generateChildNode("syncFolderKey", folder.SelectSingleNode("syncFolderKey").InnerText, True)
            Me.folderXML += generateChildNode("lastSync", folder.SelectSingleNode("lastSync").InnerText, True)

            Me.folderXML += "</details>"

            ' mbDebug is False by default, so the folder details are written to their own detail
            ' file at level 2.
            If Not Me.mbDebug Then
                Me.logMessage("        folderXML: " & Me.folderXML, 2, Me.mlUserKey & "_appendEXFolderXML_" & Now.Ticks)
            End If

            Me.logMessage("      COMPLETED - appendExFolder", 2)

        Catch ex As Exception
            Me.logMessage("********** ERROR EXCEPTION (appendExFolder): " & ex.Message, 0)
            Throw
        End Try

    End Sub

    Private Sub sendErrorMessage(ByVal sbody As String)


    End Sub

    ''' <summary>
    ''' Level 0 goes only to the file, level 1 goes to the file and to the screen in manual mode,
    ''' and level 2 goes to the screen only when no file name is given. A level above 2 passes the
    ''' filter but matches no Case, so nothing is written.
    ''' </summary>
    Public Sub logMessage(ByVal message As String, ByVal level As Integer, Optional ByVal fileName As String = "")

        If level <= Me.miLoggingLevel Then

            Try

                Select Case level
                    Case 0
                        If manualMode Then
                        End If
                        Me.writeToFile(message)

                    Case 2
                        If manualMode And fileName = "" Then
                            Me.writeToScreen(message)
                        End If

                        Me.writeToFile(message, False, fileName)

                    Case 1
                        If manualMode Then
                            Me.writeToScreen(message)
                        End If
                        Me.writeToFile(message)

                End Select

            Catch ex As Exception

                ' If writing the log fails, the message goes to ErrorsGoogleSync.txt; a failure
                ' here propagates to the caller.
                Dim e_writer As IO.StreamWriter = New IO.StreamWriter(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase + "ErrorsGoogleSync.txt", True)
                e_writer.WriteLine("Unable to write to GoogleSync Log file.  " + message)
                e_writer.Close()
                e_writer = Nothing

                Me.sendErrorMessage("Error trying to write GoogleSync Log file. " & ex.Message)

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Writes only when the marker file LogMessages.txt exists in the application base folder or
    ''' ForceWrite is True. A file name routes the message to GoogleDetailLogs, creating that folder
    ''' when needed, and every call opens, appends and closes its file.
    ''' </summary>
    Private Sub writeToFile(ByVal ms As String, Optional ByVal ForceWrite As Boolean = False, Optional ByVal fName As String = "")

        If (u.FileExists(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase + "LogMessages.txt") Or ForceWrite) Then
            If fName.Length > 0 Then
                If Not u.FolderExists(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase + "\GoogleDetailLogs") Then
                    System.IO.Directory.CreateDirectory(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase + "\GoogleDetailLogs")
                End If

                Dim f_writer As IO.StreamWriter = New IO.StreamWriter(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase + "\GoogleDetailLogs\" + fName + ".txt", True)
                f_writer.WriteLine(ms)
                f_writer.Close()
                f_writer = Nothing

            Else
                Dim f_writer As IO.StreamWriter = New IO.StreamWriter(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase + "MessagesGoogleSync.txt", True)
                f_writer.WriteLine(ms)
                f_writer.Close()
                f_writer = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Appends the message to txtWatch and calls DoEvents late-bound on [this], so both must be set
    ''' before manual mode writes to the screen.
    ''' </summary>
    Private Sub writeToScreen(ByVal message As String)

        Me.txtWatch.Text = Me.u.OverrideBlank(Me.txtWatch.Text) & message & vbCrLf
        [this].DoEvents()

    End Sub

    ''' <summary>
    ''' Sends one email through Chilkat with the SMTP settings from the config file, prefixing the
    ''' subject with the site ID. Empty port or SSL settings make CInt or CBool throw, and with no
    ''' Catch that exception reaches the caller. The send result is logged at level 1.
    ''' </summary>
    Private Sub sendEmail(ByVal emailToAddress As String, ByVal emailFromAddress As String, ByVal emailSubject As String, ByVal emailBody As String)

        Try

            Dim myMailMan As New Chilkat.MailMan()
            myMailMan.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")

            myMailMan.SmtpHost = Me.msSMTPServer
            myMailMan.SmtpUsername = Me.msSMTPUserID
            myMailMan.SmtpPassword = Me.msSMTPPassword
            myMailMan.SmtpAuthMethod = Me.msSMTPAuthMethod
            myMailMan.SmtpPort = CInt(Me.msSMTPPort)
            myMailMan.SmtpSsl = CBool(Me.msSMTPSSL)


            Dim myEmail As New Chilkat.Email()
            myEmail.AddTo(emailToAddress, emailToAddress)
            myEmail.From = emailFromAddress
            myEmail.Subject = Me.msSiteID + " - " + emailSubject
            myEmail.Body = emailBody

            If myMailMan.SendEmail(myEmail) Then
                Me.logMessage("Email Sent", 1)
            Else
                Me.logMessage(myMailMan.LastErrorText, 1)
            End If

        Finally

        End Try

    End Sub
#Region "Various Functions"


    ''' <summary>
    ''' Posts the XML to the fixed page /dataExchange/googlesync.aspx on the given host. Blank port
    ''' and SSL arguments default to 80 and False, so "True" with "443" gives an SSL post to port
    ''' 443. Any failure is rethrown with a "COMMUNICATIONS:" prefix on its message.
    ''' </summary>
    Public Shared Function HTTPSend(ByVal strEndPoint As String, Optional ByVal strPostData As String = "", Optional ByVal strPort As String = "", Optional ByVal strUseSSL As String = "", Optional ByVal oSendHeaders As System.Net.WebHeaderCollection = Nothing, Optional ByVal strMethod As String = "POST", Optional ByVal strUID As String = "", Optional ByVal strPWD As String = "") As String

        Dim u As New Support.Utilities

        Try

            If strPort = "" Then strPort = "80"
            If strUseSSL = "" Then strUseSSL = CStr(False)

            Return u.MS_HTTPPost(strEndPoint, strPostData, "/dataExchange/googlesync.aspx", CInt(strPort), CBool(strUseSSL))

        Catch ex As Exception
            Throw New Exception("COMMUNICATIONS: " & ex.Message & " " & Erl())

        End Try

    End Function

    ''' <summary>
    ''' The values match the level numbers that logMessage compares against miLoggingLevel;
    ''' logMessage has no Case for extreme.
    ''' </summary>
    Enum loggingLevel
        errors = 0
        abbreviated = 1
        detail = 2
        extreme = 3
    End Enum

    Const MODE_CONTACT As Integer = 1
    Const MODE_EVENT As Integer = 2

    ''' <summary>
    ''' Encrypted by generateAuth and sent in every request's authentication element.
    ''' </summary>
    Const AUTH_KEY As String = "YOUR_AUTH_KEY"

#End Region


End Class
End Namespace
