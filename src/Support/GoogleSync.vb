Imports System.Xml
Imports Google.GData.Calendar
Imports Google.GData.Client
Imports Google.GData.Contacts
Imports Google.GData.Extensions
Imports System.IO
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json
Imports System.Net
Imports System.Reflection
Imports System.Windows.Forms
Imports ITHit.WebDAV.Client
Imports WelneLio.Support

Namespace Support
Partial Public Class GoogleSync
    ''' <summary>
    ''' Parsed reply to the "Sync" request. addEvents, updateEvents and deleteEvents read its add,
    ''' update and delete lists, and addEvents writes the new Google ids back into it. Its whole
    ''' response body is then echoed to the server in the "Commit" request.
    ''' </summary>
    Private responseItemsXML As XmlDocument
    ''' <summary>
    ''' Loop variables of synchronize's user and folder loops, held as fields. user is one
    ''' response/folders node and folder is one of its folder children; both still point at the last
    ''' node visited after the loops end.
    ''' </summary>
    Private user, folder As XmlElement

    ''' <summary>
    ''' Per-site settings document loaded by loadSettings. initRequestXML only creates a new one
    ''' when this is Nothing, so a loaded file survives later request resets.
    ''' </summary>
    Private settingsXML As New XmlDocument
    ''' <summary>
    ''' Reply to getUsers or ping, loaded by requestUsers or from requestUsers.xml in install-site
    ''' debug mode. synchronize iterates its response/folders nodes, and appendExFolder looks the
    ''' current user up in it. It is also the owner document for the fragments passed to
    ''' buildRequest. initRequestXML must have created it before LoadXml is called.
    ''' </summary>
    Private responseXML As XmlDocument
    ''' <summary>
    ''' Last request body assembled by buildRequest; HTTPSend posts it and getRequestXML exposes it.
    ''' </summary>
    Private requestXML As String
    ''' <summary>
    ''' Pieces of the next request. Each is appended to by its generate method and emptied by
    ''' initRequestXML, and buildRequest joins them in a fixed order. Without initRequestXML between
    ''' two requests, a second generate call would add a second element to the first one's text.
    ''' </summary>
    Private foldersXML, eventsXML, actionXML, authXML, keysXML, versionXML As String
    ''' <summary>
    ''' Folder part of the current request. appendExFolder leaves its folder element open and
    ''' buildRequest supplies the matching close tag, while getGoogleFolders instead appends
    ''' complete folder elements.
    ''' </summary>
    Private folderXML As String
    ''' <summary>
    ''' Filled by getCheckForDeletes with one checkForDelete element per live Google entry it finds.
    ''' buildRequest places it after eventsXML, inside the open folder element.
    ''' </summary>
    Private allDSEventsXML As String ' XML of all datstore items

    ''' <summary>
    ''' Set only by initMode("manual") and never reset. When True, logMessage also echoes messages
    ''' to the textbox, which requires the constructor that supplies one.
    ''' </summary>
    Private manualMode As Boolean = False

    ''' <summary>
    ''' Mode codes for getCheckForDeletes; only MODE_EVENT has a branch there.
    ''' </summary>
    Private Const MODE_CONTACT As Integer = 1
    Private Const MODE_EVENT As Integer = 2
    ''' <summary>
    ''' Encrypted by u.Encrypt into the authentication element of every request that calls
    ''' generateAuth.
    ''' </summary>
    Private Const AUTH_KEY As String = "YOUR_AUTH_KEY"

    ''' <summary>
    ''' Cleared by initGoogleCred when the Google sign-in check fails. synchronize sets it to True
    ''' before each folder's check, so one folder's failure does not carry over to the next.
    ''' </summary>
    Private mbSuccessfulLogin As Boolean
    ''' <summary>
    ''' When non-empty, synchronize processes only the user whose applicationUserKey attribute
    ''' equals this value; empty means every user. loadSettings can set it from GoogleLoggingKey.
    ''' </summary>
    Private msLoggingKey As String = ""
    ''' <summary>
    ''' Decrypted userKey of the user being synchronized. It is sent in every keys block and used in
    ''' log names. generateKeys adds the email block only when it is above zero.
    ''' </summary>
    Private mlUserKey As Long
    ''' <summary>
    ''' Decrypted companyKey read from the first response/folders node; the same value goes into
    ''' every user's keys block.
    ''' </summary>
    Private mlCompanyKey As Long
    ''' <summary>
    ''' timeZoneIndex of the current user. It is passed to TimeZones.GetTimeZone for all-day and
    ''' recurring conversions in getEvents and appendEvent, and to u.ToLocalTime for non-recurring
    ''' all-day events.
    ''' </summary>
    Private mlTimeZoneIndex As Long
    ''' <summary>
    ''' applicationCMFolderKey of the current folder; sent only with the email block of
    ''' generateKeys.
    ''' </summary>
    Private mlCMFolderKey As Long

    ''' <summary>
    ''' Helper used throughout for encryption, XML attribute reads, HTTP posting and time
    ''' conversion.
    ''' </summary>
    Private u As New Utilities
    ''' <summary>
    ''' When True, appendExFolder and appendCheckForDeletes skip some of their logging.
    ''' </summary>
    Private mbDebug As Boolean = False
    ''' <summary>
    ''' Server host and path without the scheme prefix; loadSettings derives it from the site's
    ''' public address.
    ''' </summary>
    Private msWebURL As String = "localhost/dorlemex105"
    ''' <summary>
    ''' Full public address including the scheme, sent as the server element of the email block.
    ''' </summary>
    Private msWebFullURL As String = "localhost/dorlemex105"
    ''' <summary>
    ''' SSL argument for HTTPSend. Empty means no SSL; loadSettings stores the text "True" for https
    ''' addresses, and HTTPSend converts it back with CBool.
    ''' </summary>
    Private msWebSSL As String = ""
    ''' <summary>
    ''' Port as text. It becomes 443 for https addresses, and HTTPSend treats an empty value as 80.
    ''' </summary>
    Private msWebPort As String = "80"
    ''' <summary>
    ''' systemEmail attribute of the first response/folders node in the users reply.
    ''' </summary>
    Private msSystemEmail As String = ""
    Private mbExSSL As Boolean = False
    ''' <summary>
    ''' Google account of the current folder. initGoogleCred sets the ID and the decrypted password,
    ''' and later calls reapply them whenever myService.Credentials is Nothing. appendEvent compares
    ''' participant emails against this ID.
    ''' </summary>
    Private msGoogleUserID As String = ""
    Private msGooglePassword As String = ""
    ''' <summary>
    ''' dorlemexID attribute of the current user, sent in each keys block.
    ''' </summary>
    Private msDORLEMEXUserID As String = ""
    ''' <summary>
    ''' One calendar service reused for every folder and user. initGoogleCred clears and resets its
    ''' credentials, so each folder queries Google with its own account.
    ''' </summary>
    Private myService As New CalendarService("DORLEMEXGoogleSync")
    ''' <summary>
    ''' Host application object; writeToScreen calls DoEvents on it late-bound so the textbox
    ''' repaints during a manual run.
    ''' </summary>
    Private this As Object
    Private txtWatch As TextBox
    ''' <summary>
    ''' Highest level that logMessage writes; messages with a larger level are dropped. The default
    ''' 1 keeps errors and abbreviated messages. loadSettings can override it from
    ''' GoogleLoggingLevel.
    ''' </summary>
    Dim miLoggingLevel As Integer = 1
    ''' <summary>
    ''' When True, synchronize reads the users list from requestUsers.xml in the application folder
    ''' and skips every HTTP send of the sync. Google is still read, but nothing is written back or
    ''' committed.
    ''' </summary>
    Dim mbInstallSiteDebug As Boolean = False

    ''' <summary>
    ''' Cancelled instances of recurring events found by getEvents, keyed by series Uid. appendEvent
    ''' reads it to emit deletedExceptions and a newer lastModified. The instance is created once
    ''' with the object and is not cleared between folders.
    ''' </summary>
    Private exceptionList As New EventExceptions
    Private mbGooglePerformanceLog As Boolean = False
    ''' <summary>
    ''' loginAttempts attribute of the current folder, with blank counted as 0. A value above five
    ''' skips the Google sign-in and switches to the once-a-day email path.
    ''' </summary>
    Private mlLoginAttempts As Integer
    ''' <summary>
    ''' Set by getEvents when the folder has no lastSync. getCheckForDeletes reads it to widen its
    ''' window, so getEvents must run first for the same folder.
    ''' </summary>
    Private mbFirstSync As Boolean = False

    ''' <summary>
    ''' Time-zone table supplied through the constructor and passed through to u.ToLocalTime.
    ''' </summary>
    Private tzs As Hashtable

    ''' <summary>
    ''' Busy flag for callers. loadSettings raises it, and synchronize's Finally clears it, as does
    ''' a failure inside loadSettings.
    ''' </summary>
    Public inProcess As Boolean = False

    ''' <summary>
    ''' Reads TaskManagerConfig.xml from the application folder and takes the site's public address
    ''' from obSettings. It then overrides logging level, logging key and install-site debug from
    ''' the SiteSetting whose SiteID equals obSettings.SiteID; a setting whose node is missing keeps
    ''' its default. If the file is absent, nothing changes (not even the URL fields) and True is
    ''' still returned. Any exception is logged and returns False.
    ''' </summary>
    Public Function loadSettings(obSettings As Config) As Boolean
        Try
            ' Raised before the read, so a caller polling the flag sees the instance as busy; on
            ' success it stays raised until synchronize finishes.
            inProcess = True

            Dim strPath As String = System.AppDomain.CurrentDomain.BaseDirectory.ToString & "TaskManagerConfig.xml"
            Dim strFileSettings As FileInfo = New FileInfo(strPath)
            Dim sr As StreamReader
            Dim strConfig As String
            Dim nmsp As XmlNamespaceManager

            'READING APPCONFIG FILE
            If strFileSettings.Exists Then
                sr = New StreamReader(strPath)
                strConfig = sr.ReadToEnd()
                sr.Close()
                ' ReadToEnd returns an empty string rather than Nothing for an empty file. Such a
                ' file reaches LoadXml, throws, and ends in the catch with False.
                If strConfig Is Nothing Then
                    'do nothing
                Else
                    settingsXML = New XmlDocument
                    settingsXML.LoadXml(strConfig)

                    ' Every XPath step below carries the s prefix, which this manager binds to the
                    ' dataset namespace; unprefixed steps would not match elements in that
                    ' namespace.
                    nmsp = New XmlNamespaceManager(settingsXML.NameTable)
                    nmsp.AddNamespace("s", "http://tempuri.org/Data.xsd")

                    msWebFullURL = obSettings.WebPublicSiteAddress
                    ' Example: an address with the https scheme and host/app gives msWebURL
                    ' host/app, msWebSSL "True" and port "443". An http address keeps port 80 and
                    ' no SSL. The https test looks anywhere in the text, not only at its start.
                    msWebURL = obSettings.WebPublicSiteAddress.Replace("http://", "").Replace("https://", "")
                    If obSettings.WebPublicSiteAddress.Contains("https://") Then
                        ' A Boolean and a number are assigned to String fields, so they are stored
                        ' as the text "True" and "443"; HTTPSend turns them back with CBool and
                        ' CInt.
                        msWebSSL = True
                        msWebPort = 443
                    End If


                    ' The SiteID is spliced into the XPath predicate, so only a SiteSetting whose
                    ' SiteID text matches exactly supplies values.
                    If settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleLoggingLevel", nmsp) Is Nothing Then

                    Else
                        ' The text is converted implicitly to Integer; non-numeric text throws and
                        ' makes the whole load return False.
                        miLoggingLevel = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleLoggingLevel", nmsp).InnerText
                    End If

                    If settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleLoggingKey", nmsp) Is Nothing Then

                    Else
                        msLoggingKey = settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleLoggingKey", nmsp).InnerText
                    End If

                    If settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleInstallSiteDebug", nmsp) Is Nothing Then

                    Else
                        ' Convert.ToBoolean accepts only True or False text, in any case; any
                        ' other value throws into the catch.
                        mbInstallSiteDebug = Convert.ToBoolean(settingsXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:GoogleInstallSiteDebug", nmsp).InnerText)
                    End If
                End If
            End If

            sr = Nothing
            strFileSettings = Nothing
        Catch ex As Exception
            ' Level 0 passes any non-negative logging level, so load failures are always written.
            logMessage("LoadSettings" & ex.Message, 0)
            inProcess = False
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Constructor for non-interactive use. txtWatch and this stay Nothing, so manual mode must not
    ''' be used with an instance made here.
    ''' </summary>
    Public Sub New(ByVal tzs As Hashtable)
        Me.tzs = tzs
    End Sub

    ''' <summary>
    ''' Constructor for interactive runs. textarea receives screen output, and app must expose a
    ''' DoEvents method, which writeToScreen calls late-bound.
    ''' </summary>
    Public Sub New(ByRef textarea As TextBox, ByRef app As Object, ByVal tzs As Hashtable)
        txtWatch = textarea
        Me.this = app
        Me.tzs = tzs
    End Sub

#Region "CalendarSyncMethods"

    ''' <summary>
    ''' Main entry point. It fetches the users and their mapped folders from the server, then for
    ''' each calendar folder signs into Google and sends a Sync request with changed events and the
    ''' list of live events. It applies the reply's add, update and delete lists to Google and sends
    ''' a Commit request echoing that reply. Folders whose sign-in fails instead notify the server
    ''' so the user can be emailed.
    ''' </summary>
    Public Sub synchronize(Optional ByVal mode As String = "", Optional ByRef functionPtr As Object = Nothing, Optional ByVal level As Integer = 1)

        Dim response As String ' Response XML recieved from HTTP Post

        Try

            ' mode "manual", in any case, turns on screen logging for the rest of this instance's
            ' life.
            initMode(mode)
            logMessage("* STARTING Validating Connection Info", 1)

            ' validateConnection returns True or throws. A blank web URL therefore lands in the
            ' outer catch and ends the run with a hard-error log.
            If validateConnection() Then
                logMessage("* COMPLETED Validating Connection Info" & vbCrLf, 1)

                logMessage("* STARTING requestUsers function", 1)
                ' Install-site debug reads the users list from requestUsers.xml beside the
                ' executable instead of the server. initRequestXML runs first because responseXML
                ' may still be Nothing.
                If mbInstallSiteDebug Then
                    Dim srdebug As System.IO.StreamReader
                    srdebug = New System.IO.StreamReader(System.AppDomain.CurrentDomain.BaseDirectory.ToString & "requestUsers.xml")
                    Dim getUserstring As String = srdebug.ReadToEnd
                    srdebug.Close()
                    initRequestXML()
                    responseXML.LoadXml(getUserstring)
                    msSystemEmail = u.XMLGetAttrValue(responseXML.SelectSingleNode("response/folders"), "systemEmail")
                    ' companyKey arrives encrypted; the decrypted text is converted implicitly to
                    ' Long.
                    mlCompanyKey = u.Decrypt(u.XMLGetAttrValue(responseXML.SelectSingleNode("response/folders"), "companyKey"), True, False)
                Else
                    ' requestUsers logs its own failure. Returning here skips every user, and the
                    ' Finally still clears inProcess.
                    If Not requestUsers() Then
                        logMessage(" ERROR: Cannot retrieve users from the web site.  No folder mappings.", 0)
                        Exit Sub
                    End If
                End If
                ' responseXML was filled either by requestUsers or from the debug file; an empty
                ' OuterXml means nothing usable was loaded, so no user is processed.
                If Not responseXML Is Nothing Then
                    If Len(responseXML.OuterXml) > 0 Then
                        logMessage("* COMPLETED requestUsers function" & vbCrLf, 1)

                        '------------------------ BUILD A LIST OF EVENTS FOR FOLDER
                        For Each user In responseXML.SelectNodes("response/folders")

                            ' Per-user try: known failures are logged and the loop moves on to the
                            ' next user, while any other failure is rethrown and ends the whole
                            ' run.
                            Try

                                ' With no logging key every user is processed; otherwise only the
                                ' user whose applicationUserKey attribute matches it.
                                If user.SelectSingleNode("@applicationUserKey").Value = msLoggingKey Or msLoggingKey.Length = 0 Then

                                    ' User-level values replace the previous user's before any
                                    ' request is built, because generateKeys reads them from the
                                    ' fields.
                                    mlUserKey = u.Decrypt(u.XMLGetAttrValue(user, "userKey"), True, False)
                                    msDORLEMEXUserID = u.XMLGetAttrValue(user, "dorlemexID")
                                    ' A missing or blank timeZoneIndex attribute makes CLng throw
                                    ' here.
                                    mlTimeZoneIndex = CLng(u.XMLGetAttrValue(user, "timeZoneIndex"))

                                    logMessage("START~~~~~~~~~~~~~~~" & Now.ToString & "~~~~~~~~~~~~~~~~~~~~~" & mlUserKey.ToString, 1)

                                    If user.SelectSingleNode("folder") IsNot Nothing Then
                                        logMessage("   STARTING - Folder Loop ( " & user.SelectNodes("folder").Count.ToString & " Folders )", 1)

                                        For Each folder In user.SelectNodes("folder")


                                            ' applicationCMFolderKey is read as a child element of
                                            ' the folder, while loginAttempts below is an
                                            ' attribute of it.
                                            mlCMFolderKey = u.XMLGetNodeValue(folder.SelectSingleNode("."), "applicationCMFolderKey", Nothing)
                                            ' A blank loginAttempts attribute counts as 0.
                                            mlLoginAttempts = u.OverrideBlank(u.XMLGetAttrValue(folder.SelectSingleNode("."), "loginAttempts"), 0, "")
                                            ' Up to five recorded failures still try Google. From
                                            ' six on, the folder is not signed into, and only the
                                            ' daily email notice below can be sent.
                                            If mlLoginAttempts <= 5 Then
                                                ' Reset before initGoogleCred, the only place that
                                                ' clears it, so each folder starts out as
                                                ' successful.
                                                mbSuccessfulLogin = True

                                                logMessage("======= Current Folder: " & u.XMLGetNodeValue(folder.SelectSingleNode("."), "folderName", Nothing) & " =======", 1)
                                                logMessage("* Initialize Google Credentials", 1)
                                                initGoogleCred(folder)
                                                If mbSuccessfulLogin Then

                                                    logMessage("* STARTING sync", 1)
                                                    ' The Sync request is built in this order: reset,
                                                    ' action, authentication, keys, version, then the
                                                    ' open folder element from appendExFolder. The
                                                    ' folder-type branch then adds events and
                                                    ' check-for-delete entries.
                                                    initRequestXML()
                                                    generateAction("Sync")
                                                    generateAuth()
                                                    generateKeys()
                                                    generateVersion()
                                                    appendExFolder(folder)
                                                    logMessage("   Current Folder Type: " & u.XMLGetNodeValue(folder.SelectSingleNode("."), "folderType", "MISSING - folderType node"), 1)
                                                    ' Only tcalendar folders gather events; a tuser
                                                    ' folder still sends a Sync request with folder
                                                    ' details and no events. getEvents must precede
                                                    ' getCheckForDeletes because it sets mbFirstSync,
                                                    ' which chooses the delete-check window.
                                                    Select Case folder.SelectSingleNode("folderType").InnerText.ToString.ToLower
                                                        Case "tuser"
                                                        Case "tcalendar"
                                                            getEvents(folder)
                                                            getCheckForDeletes(folder, MODE_EVENT)
                                                    End Select
                                                    logMessage("   COMPLETED - Folder Loop" & vbCrLf, 1)

                                                    ' Wraps everything in the request element; with
                                                    ' folderXML set, it opens folders before the folder
                                                    ' details and closes folder and folders after the
                                                    ' events.
                                                    buildRequest()
                                                    ' In install-site debug mode the sync ends here: no
                                                    ' request is posted, and nothing is applied to
                                                    ' Google or committed.
                                                    If Not mbInstallSiteDebug Then
                                                        ' Level-2 messages carry a name built from the user
                                                        ' key, a letter tag and the tick count, so each
                                                        ' request and response can be written under its own
                                                        ' name.
                                                        logMessage("    B --> REQUEST: " & requestXML, 2, mlUserKey & "_B_Request_" & Now.Ticks)

                                                        logMessage("    STARTING - HTTPSend in sync", 1)
                                                        response = HTTPSend(msWebURL, requestXML, msWebPort, msWebSSL)
                                                        logMessage("    COMPLETED - HTTPSend in sync" & vbCrLf, 1)
                                                        logMessage("    B --> RESPONSE: " & response, 2, mlUserKey & "_B_Response_" & Now.Ticks)

                                                        ' A reply that is not XML, such as an empty one,
                                                        ' throws from LoadXml with "Root element is
                                                        ' missing.", which the per-user catch logs and
                                                        ' skips.
                                                        responseItemsXML = New XmlDocument
                                                        responseItemsXML.LoadXml(response)

                                                        ' Adds run first so new events get their Google ids
                                                        ' written into responseItemsXML before the commit
                                                        ' copies it. An added event that is also flagged
                                                        ' deleted is removed right after insertion.
                                                        addEvents()
                                                        updateEvents()
                                                        deleteEvents()

                                                        'COMMIT SECTION
                                                        initRequestXML()
                                                        ' The commit repeats action, authentication, keys
                                                        ' and version. folderXML and the event strings are
                                                        ' empty after initRequestXML, so its body is the
                                                        ' sync reply's contents passed in as buildRequest's
                                                        ' value.
                                                        generateAction("Commit")
                                                        generateAuth()
                                                        generateKeys()
                                                        generateVersion()
                                                        ' A fragment of responseXML turns the reply's
                                                        ' children into one string. Those children include
                                                        ' the ids written by addEvents, which thereby travel
                                                        ' back to the server.
                                                        Dim frag As XmlDocumentFragment = responseXML.CreateDocumentFragment
                                                        frag.InnerXml = responseItemsXML.SelectSingleNode("response").InnerXml
                                                        buildRequest(frag.OuterXml)

                                                        logMessage("    STARTING - HTTPSend in sync for commit", 1)
                                                        logMessage("       C --> REQUEST: " & requestXML, 2, mlUserKey & "_C_Request_" & Now.Ticks)
                                                        response = HTTPSend(msWebURL, requestXML, msWebPort, msWebSSL)
                                                        logMessage("       C --> RESPONSE: " & response, 2, mlUserKey & "_C_Response_" & Now.Ticks)
                                                        logMessage("    COMPLETED - HTTPSend in sync for commit" & vbCrLf, 1)
                                                        logMessage("* COMPLETED sync" & vbCrLf, 1)
                                                    End If
                                                Else
                                                    ' Failed sign-in sends an "unauthorized" request
                                                    ' with the user's email block so the server can tell
                                                    ' the user. The fragment is empty, so the body
                                                    ' carries no folder or event data.
                                                    initRequestXML()
                                                    generateAction("unauthorized")
                                                    generateAuth()
                                                    ' Passing the email adds email, folder key, server
                                                    ' address and attempt count to the keys, provided
                                                    ' mlUserKey is above zero.
                                                    generateKeys(u.XMLGetAttrValue(user, "email"))
                                                    generateVersion()
                                                    Dim frag As XmlDocumentFragment = responseXML.CreateDocumentFragment
                                                    buildRequest(frag.OuterXml)
                                                    logMessage("       D --> REQUEST: " & requestXML, 2, mlUserKey & "_D_Request_" & Now.Ticks)
                                                    response = HTTPSend(msWebURL, requestXML, msWebPort, msWebSSL)
                                                    logMessage("       D --> RESPONSE: " & response, 2, mlUserKey & "_D_Response_" & Now.Ticks)

                                                    logMessage(" --- WARNING: Authentication Failed ... user being notified via email of login failure", 1)
                                                End If

                                            Else
                                                ' Notices past the attempt limit are limited by
                                                ' DateDiff in days. A notice sent 30 hours ago gives
                                                ' 1 and allows another; one sent an hour ago on the
                                                ' same day gives 0 and does not. A blank or invalid
                                                ' lastEmailSent makes CDate throw.
                                                If (DateDiff(DateInterval.Day, CDate(u.XMLGetAttrValue(folder.SelectSingleNode("."), "lastEmailSent")), Now()) > 0) Then
                                                    ' Without a user email no request is sent, but the
                                                    ' warning is still logged.
                                                    If u.XMLGetAttrValue(user, "email").Length > 0 Then
                                                        initRequestXML()
                                                        generateAction("email")
                                                        generateAuth()
                                                        generateKeys(u.XMLGetAttrValue(user, "email"))
                                                        generateVersion()
                                                        Dim frag As XmlDocumentFragment = responseXML.CreateDocumentFragment
                                                        buildRequest(frag.OuterXml)
                                                        logMessage("       E --> REQUEST: " & requestXML, 2, mlUserKey & "_D_Request_" & Now.Ticks)
                                                        response = HTTPSend(msWebURL, requestXML, msWebPort, msWebSSL)
                                                        logMessage("       E --> RESPONSE: " & response, 2, mlUserKey & "_D_Response_" & Now.Ticks)
                                                    End If
                                                    logMessage(" --- WARNING: Authentication Failed ... user being notified via email of login failure", 1)
                                                Else
                                                    logMessage(" --- WARNING: Authentication Failed ... user has already been sent an email today", 1)
                                                End If
                                            End If
                                        Next

                                    Else
                                        logMessage(" --- NO FOLDERS MAPPED TO SYNC", 1)
                                    End If

                                    logMessage("END  ~~~~~~~~~~~~~~~~" & Now.ToString & "~~~~~~~~~~~~~~~~~~~~" & mlUserKey.ToString & vbCrLf, 1)

                                End If


                                '-------END OF USER LOOP (user per company)
                            Catch ex As Exception
                                ' These messages mark failures confined to this user: a rejected
                                ' server call, an empty or non-XML reply, the failure raised by
                                ' getCheckForDeletes, or a redirect reported by the Google client.
                                ' They are logged, and the next user is processed.
                                If ex.Message = "The remote server returned an error: (401) Unauthorized." Or ex.Message = "Root element is missing." Or ex.Message = "Error Trying to getEventsDelete - process should skip current userkey" Or ex.Message.Contains("Execution resulted in a redirect from") Then
                                    logMessage("********** ERROR EXCEPTION: (GoogleSync.synchronize (1)) " & ex.Message, 0)
                                Else
                                    ' getEvents wraps its errors with this prefix, so a failed
                                    ' Google query also skips only the current user.
                                    If ex.Message.Contains("ERROR - in getEvents ...  Execution of request failed:") Then
                                        logMessage("********** ERROR EXCEPTION: (GoogleSync.synchronize (2)) " & ex.Message, 0)
                                        logMessage("********** <<< PROBLEM >>> (SKIP USER)", 0)
                                    Else
                                        ' Any other failure is rethrown with its message only. The
                                        ' outer catch logs it, and no further users are
                                        ' synchronized.
                                        Throw New Exception(ex.Message)
                                    End If
                                End If
                            End Try

                        Next

                    Else
                        logMessage("    Response XML len is not greater than 0 - " & responseXML.OuterXml, 1)
                    End If
                Else
                    logMessage("    Response XML object is empty", 1)
                End If
            Else
                logMessage("    Validation Failed", 1)
            End If
        Catch ex As Exception
            ' Last-resort handler: the run ends here for every remaining user, and Finally still
            ' clears inProcess.
            logMessage("********** HARD ERROR EXCEPTION: " & ex.Message, 0)
        Finally
            inProcess = False
        End Try

    End Sub


    ''' <summary>
    ''' Only "manual", in any case, changes state; any other mode, including the empty default,
    ''' leaves manualMode as it was.
    ''' </summary>
    Private Sub initMode(ByVal mode As String)
        Select Case mode.ToLower
            Case "manual"
                manualMode = True
        End Select
    End Sub

    Private Sub conflictHandler(ByVal element As XmlElement)
        Dim inConflict As Boolean = False
        Dim dorlemexModifiedDate As Date
    End Sub

#Region "Sync Methods"

    ''' <summary>
    ''' Formats a date as an iCalendar-style stamp: year, then two-digit month and day. With
    ''' IncludeTime it adds "T", a two-digit hour and minute, and a fixed "00Z" for the seconds.
    ''' Example: year 2012, month 3, day 5, 09:07 with "-" and ":" gives 2012-03-05T09:07:00Z, and
    ''' without separators 20120305T090700Z. The value is not converted to UTC before Z is added,
    ''' and seconds are dropped. The 1/1/1900 sentinel returns Nothing.
    ''' </summary>
    Public Function FormatICSDate(ByVal Value As Date, Optional ByVal IncludeTime As Boolean = True, Optional ByVal dateSep As String = "", Optional ByVal timeSep As String = "") As String
        ' The sentinel's day and month are equal, so CDate reads it the same under any day/month
        ' order of the current culture.
        If Value <> CDate("1/1/1900") Then
            FormatICSDate = CStr(Value.Year) & dateSep
            If Value.Month < 10 Then
                FormatICSDate &= "0" & CStr(Value.Month) & dateSep
            Else
                FormatICSDate &= CStr(Value.Month) & dateSep
            End If
            If Value.Day < 10 Then
                FormatICSDate &= "0" & CStr(Value.Day)
            Else
                FormatICSDate &= CStr(Value.Day)
            End If
            ' The time part is added only on request; UNTIL values and all-day DTSTART/DTEND use
            ' the date alone, such as 20120305.
            If IncludeTime = True Then
                FormatICSDate &= "T"
                If Value.Hour < 10 Then
                    FormatICSDate &= "0" & CStr(Value.Hour) & timeSep
                Else
                    FormatICSDate &= CStr(Value.Hour) & timeSep
                End If
                If Value.Minute < 10 Then
                    FormatICSDate &= "0" & CStr(Value.Minute) & timeSep
                Else
                    FormatICSDate &= CStr(Value.Minute) & timeSep
                End If
                FormatICSDate &= "00Z"
            End If
        End If


    End Function


    ''' <summary>
    ''' Health check that posts a "ping" request with action, authentication and version but no
    ''' keys. It returns True only when a non-empty reply parses and has no response/errors/error
    ''' node. Any exception, including a parse failure or a blank URL, is logged and returns False.
    ''' </summary>
    Public Function ping() As Boolean
        Dim response As String = "" ' Response XML recieved from HTTP Post
        Dim userList As New ArrayList ' ArrayList of all users mapped to sync.  Usually Grouped by companykey
        Dim dorlemexUserApp As New Hashtable

        Try
            '************************ VALIDATION
            validateConnection()

            '------------------------ START BUILD OF XML SEND Request Contacts
            initRequestXML()
            ' initRequestXML has just emptied every piece, so this request holds only the ping
            ' action.
            generateAction("ping")
            generateAuth()
            generateVersion()
            logMessage("    STARTING - HTTPSend in ping", 2)
            buildRequest()

            '-------------------------SEND XML and LOAD RESPONSE CONTACTS
            response = HTTPSend(msWebURL, requestXML, msWebPort, msWebSSL)

            logMessage("    COMPLETED - HTTPSend in ping - response: " & response, 2)

            logMessage("    Loading response XML", 2)

            ' An empty result from the post is treated as no connectivity rather than being
            ' parsed.
            If response = "" Then
                logMessage("ERROR: ping -  the response variable is empty. Cannot proceed. Verify connectivity to server.", 0)
                Return False
            End If

            ' initRequestXML guarantees responseXML exists. LoadXml replaces its content, so a
            ' ping overwrites any users list loaded earlier on this instance.
            responseXML.LoadXml(response)

            logMessage("    Response XML Loaded", 2)

            ' The server reports rejections as error elements inside the reply; the first one's
            ' text is logged as a warning.
            If responseXML.SelectSingleNode("response/errors/error") IsNot Nothing Then
                logMessage("    WARNING: " & responseXML.SelectSingleNode("response/errors/error").InnerText, 1)
                Return False
            End If

            Return True
        Catch ex As XmlException
            logMessage("ERROR XMLException - Method:ping Message: " & ex.Message, 0)
            addError(ex.Message)
            Return False
        Catch ex As Exception
            logMessage("ERROR Exception - Method:ping Message: " & ex.Message, 0)
            addError(ex.Message)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Same request pattern as ping, with the "getUsers" action. On success responseXML holds the
    ''' users and their folders, and systemEmail and the decrypted companyKey are read from the
    ''' first response/folders node. An empty reply, a server error element or any exception returns
    ''' False, which makes synchronize stop before processing anyone.
    ''' </summary>
    Private Function requestUsers() As Boolean
        Dim response As String = "" ' Response XML recieved from HTTP Post
        Dim userList As New ArrayList ' ArrayList of all users mapped to sync.  Usually Grouped by companykey
        Dim dorlemexUserApp As New Hashtable

        Try
            '************************ VALIDATION
            validateConnection()

            '------------------------ START BUILD OF XML SEND Request Contacts
            initRequestXML()
            generateAction("getUsers")
            generateAuth()
            generateVersion()
            logMessage("    STARTING - HTTPSend in requestUsers", 2)
            buildRequest()
            '-------------------------SEND XML and LOAD RESPONSE CONTACTS
            response = HTTPSend(msWebURL, requestXML, msWebPort, msWebSSL)

            ' mlUserKey here still holds the key of the last user processed on this instance, or
            ' 0.
            logMessage("    COMPLETED - HTTPSend in requestUsers - response: " & response, 2, "requestUsersXML_" & mlUserKey & "_" & Now.Ticks.ToString)

            logMessage("    Loading response XML", 2)

            If response = "" Then
                logMessage("ERROR: requestUsers -  the response variable is empty. Cannot proceed. Verify connectivity to server.", 0)
                Return False
            End If

            responseXML.LoadXml(response)

            logMessage("    Response XML Loaded", 2)

            If responseXML.SelectSingleNode("response/errors/error") IsNot Nothing Then
                logMessage("    WARNING: " & responseXML.SelectSingleNode("response/errors/error").InnerText, 1)
                Return False
            End If
            msSystemEmail = u.XMLGetAttrValue(responseXML.SelectSingleNode("response/folders"), "systemEmail")
            ' companyKey is encrypted in the reply. The decrypted value is converted implicitly to
            ' Long and shared by every user's keys block.
            mlCompanyKey = u.Decrypt(u.XMLGetAttrValue(responseXML.SelectSingleNode("response/folders"), "companyKey"), True, False)

            Return True
        Catch ex As XmlException
            logMessage("ERROR XMLException - Method:requestUsers Message: " & ex.Message, 0)
            addError(ex.Message)
            Return False
        Catch ex As Exception
            logMessage("ERROR Exception - Method:requestUsers Message: " & ex.Message, 0)
            addError(ex.Message)
            Return False
        End Try

    End Function


#End Region

#Region "Build JSON Request"

    ''' <summary>
    ''' Empties every request piece so the next generate calls start fresh, and makes sure both
    ''' documents exist without discarding their contents. Call it before the first generate call of
    ''' each request and before any LoadXml on responseXML.
    ''' </summary>
    Private Sub initRequestXML()

        logMessage("    STARTED - initRequestXML", 2)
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


        logMessage("    COMPLETED - initRequestXML", 2)
    End Sub

    Private Sub generateAction(ByVal value As String)

        logMessage("    STARTING - generateAction - action: " & value, 2)
        ' Appends rather than replaces, so two calls without initRequestXML put two action
        ' elements in the request.
        actionXML &= "<action>" & value & "</action>"
        logMessage("    COMPLETED - generateAction - action: " & value, 2)

    End Sub


    Private Sub generateAuth()

        logMessage("    STARTING - generateAuth ", 2)

        ' The key is encrypted on every call, and the result is inserted as text without escaping.
        authXML &= "<authentication>" & u.Encrypt(AUTH_KEY, True, False) & "</authentication>"

        logMessage("    COMPLETED - generateAuth ", 2)

    End Sub

    ''' <summary>
    ''' Adds user key, company key and application user ID. When an email is given and mlUserKey is
    ''' positive, it also adds email, folder key, full server address and login attempt count, which
    ''' the unauthorized and email notices carry. Values are concatenated without escaping.
    ''' </summary>
    Private Sub generateKeys(Optional ByVal email As String = "")

        logMessage("    STARTING - generateKeys ", 2)

        keysXML &= "<userKey>" & mlUserKey & "</userKey>"
        keysXML &= "<companyKey>" & mlCompanyKey & "</companyKey>"
        keysXML &= "<dorlemexUserID>" & msDORLEMEXUserID & "</dorlemexUserID>"

        ' A user key of 0 suppresses the email block even when an email is supplied.
        If email.Length > 0 And mlUserKey > 0 Then
            keysXML &= "<email>" & email & "</email>"
            keysXML &= "<applicationCMFolderKey>" & mlCMFolderKey & "</applicationCMFolderKey>"
            keysXML &= "<server>" & msWebFullURL & "</server>"
            keysXML &= "<loginAttempts>" & mlLoginAttempts & "</loginAttempts>"
        End If

        logMessage("    COMPLETED - generateKeys ", 2)

    End Sub

    Private Sub generateVersion()

        logMessage("    STARTING - generateVersion ", 2)

        versionXML &= "<requiredVersion>" & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString.Replace(".", "") & "</requiredVersion>"

        logMessage("    COMPLETED - generateVersion ", 2)

    End Sub


    ''' <summary>
    ''' Returns the address with /dataexchange appended, so host/app becomes host/app/dataexchange.
    ''' </summary>
    Private Function generateConnection(msURL As String) As String

        Return msURL + "/dataexchange"

    End Function


    ''' <summary>
    ''' Joins the pieces in a fixed order inside request: action, authentication, keys, version,
    ''' then the folders block and finally value. The folders block is an opening folders tag, the
    ''' open folder element, the events and check-for-delete entries, and closing folder and folders
    ''' tags. The folder close tag here matches the folder element that appendExFolder leaves open.
    ''' </summary>
    Private Sub buildRequest(Optional ByVal value As String = "")

        logMessage("    STARTING - buildRequest ", 2)
        requestXML = "<request>"
        requestXML &= actionXML
        requestXML &= authXML
        requestXML &= keysXML
        requestXML &= versionXML

        ' Events and check-for-delete entries are written even when folderXML is empty; they then
        ' sit directly under request.
        If folderXML.Length > 0 Then
            requestXML &= "<folders>"
            requestXML &= folderXML
        End If
        requestXML &= eventsXML
        requestXML &= allDSEventsXML

        If folderXML.Length > 0 Then
            requestXML &= "</folder>"
            requestXML &= "</folders>"
        End If

        ' Extra XML such as the commit payload goes after the folders block, just before the
        ' closing tag.
        requestXML &= value
        requestXML &= "</request>"

        logMessage("    COMPLETED - buildRequest ", 2)

    End Sub


    ''' <summary>
    ''' Checks only that the web URL is not blank. It returns True or throws, and a failure always
    ''' surfaces as the generic COMMUNICATIONS validation message.
    ''' </summary>
    Private Function validateConnection() As Boolean

        Try
            logMessage("    STARTING - validateConnection", 2)

            ' Trim comes first, so a URL made only of spaces counts as empty.
            If Len(msWebURL.Trim) < 1 Then
                logMessage("    ERROR: Web Url is required", 0)
                Throw New Exception("COMMUNICATIONS: application url cannot be empty")
            End If

            logMessage("    COMPLETED - validateConnection", 2)

            Return True

        Catch ex As Exception
            logMessage("    ERROR: Exception - " & ex.Message, 0)
            Throw New Exception("COMMUNICATIONS: error validating connection object")
        End Try
    End Function

    ''' <summary>
    ''' Wraps value in an element named elementName; an empty value gives an empty element such as
    ''' &lt;x&gt;&lt;/x&gt;. With useCData the value goes into a CDATA section after any CDATA start
    ''' and end markers already in it are removed, so "a]]&gt;b" becomes
    ''' &lt;x&gt;&lt;![CDATA[ab]]&gt;&lt;/x&gt;. Without it the value is inserted unescaped.
    ''' </summary>
    Private Function generateChildNode(ByVal elementName As String, Optional ByVal value As String = "", Optional ByVal useCData As Boolean = False) As String
        Dim buildString As String

        buildString = "<" & elementName & ">"

        If value <> "" Then
            If useCData Then
                Dim val As String = value.Replace("<![CDATA[", "")
                val = val.Replace("]]>", "")
                buildString &= "<![CDATA["
                buildString &= val
                buildString &= "]]>"
            Else
                buildString &= value
            End If
        End If

        buildString &= "</" & elementName & ">"

        Return buildString

    End Function

    Private Sub clearErrors()

    End Sub

    Private Sub addError(ByVal value As String)

    End Sub

#End Region


    ''' <summary>
    ''' Maps folder type text to the numeric code sent in folder details, ignoring case: tuser gives
    ''' 1, tcalendar 2, anything else 0.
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
    ''' Blank text gives Nothing, which as a Date is its default value; any other text goes through
    ''' CDate and throws if it is not a date.
    ''' </summary>
    Private Function formatDate(inputdate As String) As Date

        formatDate = Nothing

        If inputdate = "" Then
            formatDate = Nothing
        Else
            formatDate = CDate(inputdate)
        End If

    End Function

    ''' <summary>
    ''' Returns currentValue when newValue is empty or Nothing, otherwise newValue. VB string "="
    ''' treats Nothing as empty, so the first test already covers both cases.
    ''' </summary>
    Private Function overrideExistingStr(ByVal newValue As String, ByVal currentValue As String) As String

        If newValue = "" Or newValue Is Nothing Then
            Return currentValue
        Else
            Return newValue
        End If

    End Function

#End Region


#Region "Load Data"

#Region "Load Google Data"


    ''' <summary>
    ''' Lists the Google account's own calendars as folder elements in folderXML, for
    ''' manualGetGoogleFolders. The credentials are first checked with a ClientLogin post, and an
    ''' empty reply counts as rejection. Any failure is only logged, leaving folderXML with whatever
    ''' had been appended before it.
    ''' </summary>
    Private Sub getGoogleFolders()

        Dim params As String
        Dim response As String
        Dim calendarQuery As CalendarQuery
        Dim calendarFeed As CalendarFeed

        Try

            myService.setUserCredentials(msGoogleUserID, msGooglePassword)

            ' Uri.EscapeDataString keeps characters such as & or = in the email or password from
            ' splitting the form fields; a password a&b is sent as a%26b.
            params = "accountType=HOSTED_OR_GOOGLE&Email=" & Uri.EscapeDataString(msGoogleUserID) & "&Passwd=" & Uri.EscapeDataString(msGooglePassword) & "&source=Evrebex-syncApp-1&service=cl"
            response = u.MS_HTTPPost("www.google.com", params, "/accounts/ClientLogin", 443, True)
            If response = "" Then
                Throw New Exception("Evrebex can't log into Google with the current credentials. Please verify your credentials")
            End If

            ' Create a new CalendarQuery object and prepare to query the
            ' default "calendars owned" feed.

            calendarQuery = New CalendarQuery()
            ' The owned-calendars feed returns only calendars this account owns, not ones merely
            ' subscribed to.
            calendarQuery.Uri = New Uri("http://www.google.com/calendar/feeds/default/owncalendars/full")

            ' Query the "calendars owned" feed and store the resulting CalendarFeed object.


            calendarFeed = myService.Query(calendarQuery)


            logMessage("    STARTING - getGoogleFolders", 2)

            ' Each owned calendar adds one complete folder element, appended to whatever folderXML
            ' already holds.
            For Each entry As Google.GData.Calendar.CalendarEntry In calendarFeed.Entries
                folderXML &= appendFolder(entry, mlUserKey)
            Next

            logMessage("    COMPLETED - getGoogleFolders", 2)

        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION (getGoogleFolders): " & ex.Message, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Builds one complete folder element with the calendar's title, its content URI as
    ''' permanentURL, and the type tCalendar. On an error it logs and returns Nothing, which
    ''' concatenates as empty text.
    ''' </summary>
    Private Function appendFolder(ByVal folder As CalendarEntry, ByVal userKey As Integer) As String

        Try
            logMessage("      STARTING - appendFolder", 2)

            Dim returnValue As String
            returnValue = "<folder>"
            returnValue &= generateChildNode("name", folder.Title.Text)
            returnValue &= generateChildNode("permanentURL", folder.Content.AbsoluteUri.ToString)
            returnValue &= generateChildNode("type", "tCalendar")
            returnValue &= "</folder>"
            logMessage("        folderXML: " & returnValue, 2, mlUserKey & "_appendFolderXML_" & Now.Ticks)
            logMessage("      COMPLETED - appendFolder", 2)

            Return returnValue

        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION (appendFolder): " & ex.Message, 0)
        End Try

    End Function

    ''' <summary>
    ''' Starts the folder element of a Sync request from the server's folder node. The details are
    ''' the applicationUserKey found by matching mlUserKey in the users reply, plus the folder's
    ''' credentials, type code and identifiers, each in CDATA. The folder element is left open for
    ''' buildRequest to close after the events. The password attribute is copied as received, not
    ''' the decrypted value.
    ''' </summary>
    Private Sub appendExFolder(ByRef folder As XmlNode)

        Try
            logMessage("      STARTED - appendExFolder", 2)

            folderXML = "<folder>"
            folderXML &= "<details>"
            ' Selects the response/folders node whose applicationUserKey equals the decrypted
            ' userKey; when none matches, InnerText on Nothing throws into the catch.
            folderXML &= generateChildNode("applicationUserKey", responseXML.SelectSingleNode("response/folders[@applicationUserKey='" & mlUserKey & "']/@applicationUserKey").InnerText, True)
            folderXML &= generateChildNode("userId", folder.SelectSingleNode("@userID").InnerText, True)
            folderXML &= generateChildNode("password", folder.SelectSingleNode("@password").InnerText, True)
            ' The folder type is sent as its numeric code, so tCalendar becomes 2.
            folderXML &= generateChildNode("folderType", dbFolderType(folder.SelectSingleNode("folderType").InnerText), True)
            folderXML &= generateChildNode("applicationCMFolderKey", folder.SelectSingleNode("applicationCMFolderKey").InnerText, True)
            folderXML &= generateChildNode("folderName", folder.SelectSingleNode("folderName").InnerText, True)
            folderXML &= generateChildNode("folderID", folder.SelectSingleNode("folderID").InnerText, True)
            folderXML &= generateChildNode("syncDirection", folder.SelectSingleNode("syncDirection").InnerText, True)
            folderXML &= generateChildNode("syncFolderKey", folder.SelectSingleNode("syncFolderKey").InnerText, True)
            folderXML &= generateChildNode("lastSync", folder.SelectSingleNode("lastSync").InnerText, True)
            folderXML &= "</details>"

            If Not mbDebug Then
                logMessage("        folderXML: " & folderXML, 2, mlUserKey & "_appendEXFolderXML_" & Now.Ticks)
            End If
            logMessage("      COMPLETED - appendExFolder", 2)

        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION (appendExFolder): " & ex.Message, 0)
            ' Keeps details closed so buildRequest still produces balanced XML, though the
            ' children after the failing one are missing.
            If Not folderXML.EndsWith("</details>") Then folderXML &= "</details>"
        End Try

    End Sub

    ''' <summary>
    ''' Loads the folder's Google credentials into the fields and the calendar service, then checks
    ''' them with a direct ClientLogin post. Failure of any step, including a missing attribute or
    ''' an empty post reply, clears mbSuccessfulLogin, which makes synchronize take the unauthorized
    ''' path.
    ''' </summary>
    Private Sub initGoogleCred(ByVal responseElement As XmlElement)


        Try
            Dim params, response As String

            msGoogleUserID = responseElement.SelectSingleNode("@userID").InnerText
            msGooglePassword = u.Decrypt(responseElement.SelectSingleNode("@password").InnerText, True, False)
            ' Credentials are cleared first so a failure in the next call does not leave the
            ' previous folder's account on the shared service.
            myService.Credentials = Nothing
            myService.setUserCredentials(msGoogleUserID, msGooglePassword)

            params = "accountType=HOSTED_OR_GOOGLE&Email=" & Uri.EscapeDataString(msGoogleUserID) & "&Passwd=" & Uri.EscapeDataString(msGooglePassword) & "&source=Evrebex-syncApp-1&service=cl"
            response = u.MS_HTTPPost("www.google.com", params, "/accounts/ClientLogin", 443, True)
            If response = "" Then
                Throw New Exception("Evrebex can't log into Google with the current credentials. Please verify your credentials")
            End If
        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION: InitExCred " & ex.Message, 0)
            mbSuccessfulLogin = False
        End Try

    End Sub

    ''' <summary>
    ''' Collects the folder's Google events changed since the last sync into eventsXML. A first pass
    ''' records cancelled instances of recurring events in exceptionList; a second pass converts
    ''' every other entry with appendEvent, which reads that list, so the passes must stay in this
    ''' order. Any failure is rethrown with a prefix that synchronize recognises for skipping the
    ''' user.
    ''' </summary>
    Private Sub getEvents(ByVal folder As XmlNode)

        Dim lastSync As Date
        Dim hasEvents As Boolean = False

        Try
            logMessage("    STARTING - getEvents", 2)




            ' No lastSync means a first sync: changes from the last twelve months are fetched, and
            ' mbFirstSync is set for getCheckForDeletes.
            If folder.SelectSingleNode("lastSync").InnerText = "" Then
                mbFirstSync = True
                lastSync = Now.AddMonths(-12)
            Else
                mbFirstSync = False
                ' The lastSync text is converted implicitly to Date using the current culture.
                lastSync = folder.SelectSingleNode("lastSync").InnerText
            End If

            Dim feedUrl As String
            ' Five minutes are taken off lastSync so changes made shortly before the previous sync
            ' are fetched again. Example: lastSync 2012-03-05 09:07 gives
            ' updated-min=2012-03-05T09:02:00Z; the local value is sent with a Z but not
            ' converted.
            feedUrl = folder.SelectSingleNode("folderID").InnerText & "?updated-min=" & FormatICSDate(lastSync.AddMinutes(-5), True, "-", ":")
            Dim query As EventQuery = New EventQuery(feedUrl)
            ' At most 999 entries come back from this query, and no further pages are requested.
            query.NumberToRetrieve = 999

            ' Credentials are reapplied when the service has none, as for instances from
            ' manualGetEvents that never ran initGoogleCred.
            If myService.Credentials Is Nothing Then
                myService.setUserCredentials(msGoogleUserID, msGooglePassword)
            End If
            query.SortOrder = CalendarSortOrder.descending

            Dim eventsFeed As EventFeed = myService.Query(query)
            logMessage("          - Bulding Exception Hash", 2)
            logMessage("          - Exception Hash Count = " & eventsFeed.Entries.Count, 1)
            For n As Integer = 0 To eventsFeed.Entries.Count - 1
                Dim bEntry As EventEntry = eventsFeed.Entries(n)
                ' A cancelled entry with an OriginalEvent is a deleted instance of a recurring
                ' event. Its start is recorded under the series Uid so appendEvent can send it as
                ' deletedExceptions.
                If bEntry.Status.Value.Contains("canceled") Then
                    If bEntry.OriginalEvent IsNot Nothing Then
                        ' Values for one Uid are separated by "|", so two deleted instances give
                        ' first|second.
                        If exceptionList.exDates(bEntry.Uid.Value) <> "" Then
                            exceptionList.exDates(bEntry.Uid.Value) &= "|"
                        End If
                        If exceptionList.exDates.ContainsKey(bEntry.Uid.Value) Then
                            ' All-day instances are shifted by the negated daylight or standard
                            ' offset of the user's zone, chosen by whether the start falls in
                            ' daylight time; timed instances are converted to UTC. With a standard
                            ' offset of -6 hours, an all-day start at 00:00 becomes 06:00. Both
                            ' branches of the ContainsKey test build the value the same way.
                            If bEntry.Times(0).AllDay Then
                                If TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).IsDaylightSavingTime(bEntry.Times(0).StartTime) Then
                                    exceptionList.exDates(bEntry.Uid.Value) &= bEntry.Times(0).StartTime.AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).DaylightOffset.Hours * -1).ToString
                                Else
                                    exceptionList.exDates(bEntry.Uid.Value) &= bEntry.Times(0).StartTime.AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).StandardOffset.Hours * -1).ToString
                                End If
                            Else
                                exceptionList.exDates(bEntry.Uid.Value) &= bEntry.Times(0).StartTime.ToUniversalTime
                            End If
                        Else
                            If bEntry.Times(0).AllDay Then
                                If TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).IsDaylightSavingTime(bEntry.Times(0).StartTime) Then
                                    exceptionList.exDates(bEntry.Uid.Value) &= bEntry.Times(0).StartTime.AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).DaylightOffset.Hours * -1).ToString
                                Else

                                    exceptionList.exDates(bEntry.Uid.Value) &= bEntry.Times(0).StartTime.AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).StandardOffset.Hours * -1).ToString
                                End If
                            Else
                                exceptionList.exDates(bEntry.Uid.Value) &= bEntry.Times(0).StartTime.ToUniversalTime
                            End If

                        End If
                        ' Only the newest update time among all cancelled instances is kept.
                        ' appendEvent reports it as lastModified for a series with deletions when
                        ' it is newer than the series' own update time.
                        If bEntry.Updated.ToUniversalTime > exceptionList.lastModified Then
                            exceptionList.lastModified = bEntry.Updated.ToUniversalTime
                        End If
                    End If
                End If
            Next

            logMessage("          - GetEvents ... Number of Records: " & eventsFeed.Entries.Count, 1)

            ' Second pass: every entry that is not cancelled becomes one event element, including
            ' changed single instances of a series.
            For n As Integer = 0 To eventsFeed.Entries.Count - 1
                Dim bEntry As EventEntry = eventsFeed.Entries(n)
                If Not bEntry.Status.Value.Contains("canceled") Then
                    logMessage(eventsFeed.Entries(n).SelfUri.ToString, 2)
                    eventsXML &= appendEvent(eventsFeed.Entries(n), folder)
                    hasEvents = True
                End If

            Next

        Catch ex As Exception
            logMessage("      ERROR - in getEvents ... " & ex.Message, 0)
            ' synchronize looks for this prefix to decide that a failed Google query skips only
            ' the current user.
            Throw New Exception(" ERROR - in getEvents ...  " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Converts one Google event into an event element for the server. Timed events are sent in
    ''' UTC, while all-day events and recurring series are shifted by the negated offset of the
    ''' user's zone. A series without times is parsed from its recurrence text with DDay.iCal, and
    ''' its RRULE text is forwarded. Attendee status, instance type, busy state, reminder and
    ''' privacy become numeric codes. On any error it logs and returns Nothing, which concatenates
    ''' as empty text.
    ''' </summary>
    Private Function appendEvent(ByVal gEvent As EventEntry, ByVal folder As XmlNode) As String

        Try
            logMessage("      STARTING - appendEvent GS", 2)

            Dim returnValue As String
            Dim hasAttendee As Boolean = False
            Dim exceptionDate As Date
            Dim isAllDay As Boolean = False

            returnValue = "<event>"
            ' An entry with times is a single event or one instance; an entry without times is
            ' expected to carry recurrence text instead.
            If gEvent.Times.Count > 0 Then
                returnValue &= generateChildNode("allDayEvent", gEvent.Times(0).AllDay.ToString, True)

                If gEvent.Times(0).AllDay Then
                    isAllDay = True

                    If TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).IsDaylightSavingTime(gEvent.Times(0).StartTime) Then
                        returnValue &= generateChildNode("startDate", gEvent.Times(0).StartTime.AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).DaylightOffset.Hours * -1), True)
                        ' The end moves back one minute. Example: a one-day event ending at 00:00
                        ' of the next day, shifted +6 hours for a -6 hour standard offset, ends at
                        ' 05:59 of that next day instead of 06:00.
                        returnValue &= generateChildNode("endDate", gEvent.Times(0).EndTime.AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).DaylightOffset.Hours * -1).AddMinutes(-1), True)
                    Else
                        returnValue &= generateChildNode("startDate", gEvent.Times(0).StartTime.AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).StandardOffset.Hours * -1), True)
                        returnValue &= generateChildNode("endDate", gEvent.Times(0).EndTime.AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).StandardOffset.Hours * -1).AddMinutes(-1), True)
                    End If
                Else
                    returnValue &= generateChildNode("startDate", gEvent.Times(0).StartTime.ToUniversalTime, True)
                    returnValue &= generateChildNode("endDate", gEvent.Times(0).EndTime.ToUniversalTime, True)
                End If
            Else
                If gEvent.Recurrence.Value.Length > 0 Then
                    Dim reader As System.IO.TextReader
                    ' The recurrence text holds DTSTART, DTEND, RRULE and possibly a VTIMEZONE
                    ' block. It is wrapped in VCALENDAR and VEVENT lines so the parser can load it
                    ' as a calendar.
                    reader = New StringReader("BEGIN:VCALENDAR" & vbCr & vbLf & "BEGIN:VEVENT" & vbCr & vbLf & gEvent.Recurrence.Value.ToString & vbCr & vbLf & "END:VEVENT" & vbCr & vbLf & "END:VCALENDAR")
                    Dim vcal As DDay.iCal.iCalendar
                    Try
                        vcal = DDay.iCal.iCalendar.LoadFromStream(reader)
                    Catch ex As Exception
                        ' Fallback when parsing fails. The part before BEGIN:VTIMEZONE stays
                        ' inside VEVENT with any ";" at a line end removed, and the VTIMEZONE part
                        ' moves after END:VEVENT. Text without BEGIN:VTIMEZONE makes IndexOf
                        ' return -1 and Substring throw, which ends in the outer catch.
                        Dim recurrence1 As String = gEvent.Recurrence.Value.ToString.Substring(0, gEvent.Recurrence.Value.ToString.IndexOf("BEGIN:VTIMEZONE"))
                        recurrence1 = recurrence1.Replace(";" & vbCrLf, vbCrLf)
                        Dim recurrence2 As String = gEvent.Recurrence.Value.ToString.Substring(gEvent.Recurrence.Value.ToString.IndexOf("BEGIN:VTIMEZONE"), gEvent.Recurrence.Value.Length - gEvent.Recurrence.Value.ToString.IndexOf("BEGIN:VTIMEZONE"))

                        reader = New StringReader("BEGIN:VCALENDAR" & vbCr & vbLf & "BEGIN:VEVENT" & vbCr & vbLf & recurrence1 & vbCr & vbLf & "END:VEVENT" & vbCr & vbLf & recurrence2 & vbCr & vbLf & "END:VCALENDAR")
                        vcal = DDay.iCal.iCalendar.LoadFromStream(reader)
                    End Try

                    ' All values come from the first parsed event, and the series start alone
                    ' decides between daylight and standard offset for both start and end.
                    returnValue &= generateChildNode("allDayEvent", vcal.Events(0).IsAllDay.ToString, True)
                    returnValue &= generateChildNode("isRecurring", "True", True)
                    If TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).IsDaylightSavingTime(vcal.Events(0).DTStart.Value) Then
                        If vcal.Events(0).IsAllDay Then
                            returnValue &= generateChildNode("startDate", vcal.Events(0).DTStart.Value.AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).DaylightOffset.Hours * -1), True)
                            ' Only all-day series get the one-minute end adjustment; timed series
                            ' are shifted by the same offset without it.
                            returnValue &= generateChildNode("endDate", vcal.Events(0).DTEnd.Value.AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).DaylightOffset.Hours * -1).AddMinutes(-1), True)
                        Else
                            returnValue &= generateChildNode("startDate", vcal.Events(0).DTStart.Value.AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).DaylightOffset.Hours * -1), True)
                            returnValue &= generateChildNode("endDate", vcal.Events(0).DTEnd.Value.AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).DaylightOffset.Hours * -1), True)
                        End If
                    Else
                        If vcal.Events(0).IsAllDay Then
                            returnValue &= generateChildNode("startDate", vcal.Events(0).DTStart.Value.AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).StandardOffset.Hours * -1), True)
                            returnValue &= generateChildNode("endDate", vcal.Events(0).DTEnd.Value.AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).StandardOffset.Hours * -1).AddMinutes(-1), True)
                        Else
                            returnValue &= generateChildNode("startDate", vcal.Events(0).DTStart.Value.AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).StandardOffset.Hours * -1), True)
                            returnValue &= generateChildNode("endDate", vcal.Events(0).DTEnd.Value.AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).StandardOffset.Hours * -1), True)
                        End If
                    End If
                    returnValue &= "<recurrenceRules>"
                    ' Takes the text after the first "RRULE:" (6 characters). When a VTIMEZONE
                    ' block follows, the rule is cut one character before it, dropping a single
                    ' line-feed separator, so FREQ=WEEKLY;BYDAY=TH followed by a line feed and the
                    ' block yields FREQ=WEEKLY;BYDAY=TH.
                    Dim rules As String = gEvent.Recurrence.Value.Substring(gEvent.Recurrence.Value.IndexOf("RRULE:") + 6, gEvent.Recurrence.Value.Length - (gEvent.Recurrence.Value.IndexOf("RRULE:") + 6))
                    If rules.Contains("BEGIN:VTIMEZONE") Then
                        rules = rules.Substring(0, rules.IndexOf("BEGIN:VTIMEZONE") - 1)
                    End If
                    returnValue &= generateChildNode("recurrenceRule", rules, True)
                    returnValue &= "</recurrenceRules>"
                End If
            End If
            returnValue &= generateChildNode("body", gEvent.Content.Content, True)
            returnValue &= generateChildNode("dateCreated", gEvent.Published.ToUniversalTime, True)
            ' A series with deleted instances reports the newer of its own update time and the
            ' latest deletion, so removing an instance counts as a change to the series.
            If exceptionList.exDates.ContainsKey(gEvent.Uid.Value) AndAlso exceptionList.lastModified > gEvent.Updated.ToUniversalTime Then
                returnValue &= generateChildNode("lastModified", exceptionList.lastModified, True)
            Else
                returnValue &= generateChildNode("lastModified", gEvent.Updated.ToUniversalTime, True)
            End If
            returnValue &= generateChildNode("location", If(gEvent.Locations.Count > 0, gEvent.Locations(0).ValueString, ""), True)
            returnValue &= generateChildNode("subject", gEvent.Title.Text, True)
            returnValue &= generateChildNode("uid", gEvent.Uid.Value, True)

            ' The participant whose email equals the Google account sets the real status (2
            ' accepted, 3 declined, 1 otherwise). Other participants add a default status 1,
            ' without CDATA, only when no status has been written yet. An event with no
            ' participants gets no attendeeStatus element.
            For n As Integer = 0 To gEvent.Participants.Count - 1
                If gEvent.Participants(n).Email = msGoogleUserID Then
                    'RSVP opt status  1 = Chose not to respond 2 = Accepted 3 = Declined
                    Dim rsvpStatus As Integer = 1
                    If gEvent.Participants.Count > 0 Then
                        If gEvent.Participants(n).Attendee_Status IsNot Nothing Then
                            Select Case gEvent.Participants(n).Attendee_Status.Value
                                Case "http://schemas.google.com/g/2005#event.declined"
                                    rsvpStatus = 3
                                Case "http://schemas.google.com/g/2005#event.accepted"
                                    rsvpStatus = 2
                                Case Else
                                    rsvpStatus = 1
                            End Select

                        End If
                    End If
                    returnValue &= generateChildNode("attendeeStatus", rsvpStatus, True)
                    hasAttendee = True
                Else
                    If Not hasAttendee Then
                        returnValue &= generateChildNode("attendeeStatus", 1, False)
                        hasAttendee = True
                    End If
                End If
            Next
            ' An id with an underscore whose last part has 8 characters (date only) or 16 (date
            ' and time) is treated as a changed instance of a series. Example: abc_20120101 splits
            ' into abc and 20120101.
            Dim splitID() As String
            'GUID = <Year-4><Month-2><Day-2> 01/01/2012 = 20120101
            splitID = gEvent.EventId.Split("_"c)
            Dim bDateExceptionParse As Boolean = False
            If splitID.Length > 1 Then
                If splitID(splitID.Length - 1).ToString.Length = 8 Or splitID(splitID.Length - 1).ToString.Length = 16 Then
                    Try
                        If isAllDay Then
                            ' All-day instances take their date from the first eight characters,
                            ' so 20120101 gives year 2012, month 1, day 1. Timed ones take the
                            ' original start from OriginalEvent and shift it by the negated zone
                            ' offset chosen by the instance's own start. If parsing fails
                            ' (non-digits, or no OriginalEvent), the event is sent as a normal
                            ' one.
                            exceptionDate = New Date(CInt(splitID(splitID.Length - 1).Substring(0, 4)), CInt(splitID(splitID.Length - 1).Substring(4, 2)), CInt(splitID(splitID.Length - 1).Substring(6, 2)))
                        Else
                            exceptionDate = gEvent.OriginalEvent.OriginalStartTime.StartTime
                            'just translate the utc to the local for the exception
                            If TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).IsDaylightSavingTime(gEvent.Times(0).StartTime) Then
                                exceptionDate = exceptionDate.AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).DaylightOffset.Hours * -1)
                            Else
                                exceptionDate = exceptionDate.AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).StandardOffset.Hours * -1)
                            End If
                        End If
                        bDateExceptionParse = True
                    Catch ex As Exception
                        bDateExceptionParse = False
                    End Try

                End If
            Else
                ' Only ids without an underscore get the deletedExceptions list recorded for their
                ' Uid.
                If exceptionList.exDates.Count > 0 Then
                    If exceptionList.exDates.ContainsKey(gEvent.Uid.Value) Then
                        returnValue &= generateChildNode("deletedExceptions", exceptionList.exDates(gEvent.Uid.Value), True)
                    End If
                End If
            End If
            ' instanceType 3 marks a changed instance together with its recurrenceID; 1 marks a
            ' single event or series and carries an empty recurrenceID.
            If bDateExceptionParse Then
                returnValue &= generateChildNode("recurrenceID", exceptionDate.ToString, True)
                returnValue &= generateChildNode("instanceType", 3, True)
            Else
                returnValue &= generateChildNode("instanceType", 1, True)
                returnValue &= generateChildNode("recurrenceID", "", False)
            End If
            returnValue &= generateChildNode("id", gEvent.SelfUri.ToString, True)
            Dim isRecurring As Integer

            ' isRecurring is 1 whenever the entry has a Recurrence object, otherwise 0.
            If gEvent.Recurrence Is Nothing Then
                isRecurring = 0
            Else
                isRecurring = 1
            End If

            ' Opaque transparency, which means busy, maps to busyStatus 3 here, and anything else
            ' to 1.
            If gEvent.EventTransparency.Value = "http://schemas.google.com/g/2005#event.opaque" Then
                returnValue &= generateChildNode("busyStatus", 3, True)
            Else
                returnValue &= generateChildNode("busyStatus", 1, True)
            End If

            returnValue &= generateChildNode("isRecurring", isRecurring, True)

            Dim eReminder As Long

            ' Without a reminder the offset is sent as 0 minutes.
            If gEvent.Reminder Is Nothing Then
                eReminder = 0
            Else
                eReminder = gEvent.Reminder.Minutes
            End If

            returnValue &= generateChildNode("reminderOffset", eReminder, True)


            ' Private visibility gives 1; any other visibility gives 0.
            If gEvent.EventVisibility.Value = "http://schemas.google.com/g/2005#event.private" Then
                returnValue &= generateChildNode("isPrivate", "1", True)
            Else
                returnValue &= generateChildNode("isPrivate", "0", True)
            End If

            ' The same transparency test, mapped to 3 for busy and 2 otherwise.
            If gEvent.EventTransparency.Value = "http://schemas.google.com/g/2005#event.opaque" Then
                returnValue &= generateChildNode("busyStatus", "3", True)
            Else
                returnValue &= generateChildNode("busyStatus", "2", True)
            End If
            returnValue &= "</event>"

            Return returnValue

        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION (appendEvent GS): " & ex.Message, 0)
        End Try

    End Function


    ''' <summary>
    ''' Creates a Google event for each event in the reply's add list. Recurring events get an RRULE
    ''' built from the server's recur fields, single events get start and end times, and changed
    ''' instances are linked to their series through OriginalEvent. After insertion the new SelfUri
    ''' and Uid are written into the reply node, which the commit sends back. Each item has its own
    ''' try, so one failure is logged and the rest continue.
    ''' </summary>
    Private Sub addEvents()

        Dim isAllDay As Boolean
        logMessage("    STARTING - addEvents", 2)

        ' Values are read with SelectSingleNode(...).InnerText, so a missing child throws and
        ' fails only this item.
        For Each eventElement As XmlElement In responseItemsXML.SelectNodes("response/folder/add/event")
            Try
                logMessage("      eventElement: " & eventElement.OuterXml, 2, mlUserKey & "_addEvents_eventElement_" & Now.Ticks)

                Dim startTime, endTime As Date
                Dim where As Where
                Dim GEvent As New EventEntry
                GEvent.Title.Text = eventElement.SelectSingleNode("subject").InnerText
                GEvent.Content.Content = eventElement.SelectSingleNode("body").InnerText
                where = New Where
                where.ValueString = eventElement.SelectSingleNode("location").InnerText
                GEvent.Locations.Add(where)


                ' Recurring times are converted with the event's own timeZoneIndex, not the
                ' user's.
                If CBool(eventElement.SelectSingleNode("isRecurring").InnerText) Then


                    startTime = CDate(eventElement.SelectSingleNode("startDateTime").InnerText)
                    endTime = CDate(eventElement.SelectSingleNode("endDateTime").InnerText)
                    startTime = u.ToLocalTime(startTime, CInt(eventElement.SelectSingleNode("timeZoneIndex").InnerText), tzs, -1, #1/1/1900#)
                    endTime = u.ToLocalTime(endTime, CInt(eventElement.SelectSingleNode("timeZoneIndex").InnerText), tzs, -1, #1/1/1900#)

                    ' The flag is set to the opposite of allDayEvent and passed as IncludeTime, so
                    ' all-day series get date-only DTSTART and DTEND, such as TZID=zone:20120305,
                    ' and timed series get a time part.
                    If CBool(eventElement.SelectSingleNode("allDayEvent").InnerText) Then
                        isAllDay = False
                    Else
                        isAllDay = True
                    End If

                    Dim timeZoneInfo As New XmlDocument
                    ' timeZoneInfo arrives as XML text inside the element, so it is parsed as its
                    ' own document; only timeZone/tzid is used.
                    timeZoneInfo.LoadXml(eventElement.SelectSingleNode("timeZoneInfo").InnerText)

                    Dim dtStart As String = "DTSTART;TZID=" & timeZoneInfo.SelectSingleNode("timeZone/tzid").InnerText & ":" & FormatICSDate(startTime, isAllDay)
                    Dim dtEnd As String = "DTEND;TZID=" & timeZoneInfo.SelectSingleNode("timeZone/tzid").InnerText & ":" & FormatICSDate(endTime, isAllDay)
                    ' The rule is assembled as FREQ, BYDAY, INTERVAL, BYSETPOS, then COUNT or
                    ' UNTIL; every part except the last ends with ";".
                    Dim recurr1 As String = "FREQ=" & eventElement.SelectSingleNode("recurFrequency").InnerText.ToString.ToUpper & ";"
                    Dim recurr As String = ""

                    ' "occurence" ends after recurCount instances. "date" ends at
                    ' recurrenceRangeEnd plus one day as a date-only UNTIL, so the end day itself
                    ' is included. Any other end type gives no limit.
                    Select Case eventElement.SelectSingleNode("recurEndType").InnerText.ToString.ToLower
                        Case "occurence"
                            recurr = "COUNT=" & eventElement.SelectSingleNode("recurCount").InnerText
                        Case "date"
                            recurr = "UNTIL=" & FormatICSDate(CDate(eventElement.SelectSingleNode("recurrenceRangeEnd").InnerText).AddDays(1), False)
                    End Select

                    Dim recurrInterval As String = ""
                    ' A blank or zero interval is left out, which leaves the rule at its default
                    ' of every period.
                    If eventElement.SelectSingleNode("recurInterval").InnerText.Length > 0 AndAlso Not CDbl(eventElement.SelectSingleNode("recurInterval").InnerText) = 0 Then
                        recurrInterval = "INTERVAL=" & eventElement.SelectSingleNode("recurInterval").InnerText & ";"
                    End If

                    Dim recurrByMonth As String = ""
                    Dim recurrDays As String = ""

                    ' Each selected weekday is added to a BYDAY list, prefixed by recurBySetPos
                    ' when that is positive. Example: MO and WE with position 0 give BYDAY=MO,WE;
                    ' while TU alone with position 2 gives BYDAY=2TU;.
                    If CDbl(eventElement.SelectSingleNode("recur_SU").InnerText) = 1 Then
                        If recurrDays <> "" Then
                            recurrDays &= ","
                        ElseIf recurrDays = "" Then
                            recurrDays = "BYDAY="
                        End If
                        If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                            recurrDays &= "SU"
                        ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                            recurrDays &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "SU"
                        End If
                    End If

                    If CDbl(eventElement.SelectSingleNode("recur_MO").InnerText) = 1 Then
                        If recurrDays <> "" Then
                            recurrDays &= ","
                        ElseIf recurrDays = "" Then
                            recurrDays = "BYDAY="
                        End If
                        If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                            recurrDays &= "MO"
                        ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                            recurrDays &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "MO"
                        End If
                    End If

                    If CDbl(eventElement.SelectSingleNode("recur_TU").InnerText) = 1 Then
                        If recurrDays <> "" Then
                            recurrDays &= ","
                        ElseIf recurrDays = "" Then
                            recurrDays = "BYDAY="
                        End If
                        If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                            recurrDays &= "TU"
                        ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                            recurrDays &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "TU"
                        End If
                    End If

                    If CDbl(eventElement.SelectSingleNode("recur_WE").InnerText) = 1 Then
                        If recurrDays <> "" Then
                            recurrDays &= ","
                        ElseIf recurrDays = "" Then
                            recurrDays = "BYDAY="
                        End If
                        If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                            recurrDays = recurrDays & "WE"
                        ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                            recurrDays &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "WE"
                        End If
                    End If

                    If CDbl(eventElement.SelectSingleNode("recur_TH").InnerText) = 1 Then
                        If recurrDays <> "" Then
                            recurrDays = recurrDays & ","
                        ElseIf recurrDays = "" Then
                            recurrDays = "BYDAY="
                        End If
                        If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                            recurrDays = recurrDays & "TH"
                        ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                            recurrDays &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "TH"
                        End If
                    End If

                    If CDbl(eventElement.SelectSingleNode("recur_FR").InnerText) = 1 Then
                        If recurrDays <> "" Then
                            recurrDays = recurrDays & ","
                        ElseIf recurrDays = "" Then
                            recurrDays = "BYDAY="
                        End If
                        If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                            recurrDays = recurrDays & "FR"
                        ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                            recurrDays &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "FR"
                        End If
                    End If

                    If CDbl(eventElement.SelectSingleNode("recur_SA").InnerText) = 1 Then
                        If recurrDays <> "" Then
                            recurrDays = recurrDays & ","
                        ElseIf recurrDays = "" Then
                            recurrDays = "BYDAY="
                        End If
                        If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                            recurrDays = recurrDays & "SA"
                        ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                            recurrDays &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "SA"
                        End If
                    End If

                    If recurrDays <> "" Then
                        recurrDays &= ";"
                    End If

                    ' Two monthly patterns replace the list. All five weekdays become
                    ' BYDAY=MO,TU,WE,TH,FR with BYSETPOS, and both weekend days become BYDAY=SU,SA
                    ' with BYSETPOS; position 1 with all weekdays means the first weekday of the
                    ' month. recurFrequency must be exactly MONTHLY in upper case for either to
                    ' apply.
                    If CDbl(eventElement.SelectSingleNode("recur_SA").InnerText) = 0 And CDbl(eventElement.SelectSingleNode("recur_SU").InnerText) = 0 And CDbl(eventElement.SelectSingleNode("recur_MO").InnerText) = 1 And CDbl(eventElement.SelectSingleNode("recur_TU").InnerText) = 1 And CDbl(eventElement.SelectSingleNode("recur_WE").InnerText) = 1 And CDbl(eventElement.SelectSingleNode("recur_TH").InnerText) = 1 And CDbl(eventElement.SelectSingleNode("recur_FR").InnerText) = 1 And eventElement.SelectSingleNode("recurFrequency").InnerText = "MONTHLY" And eventElement.SelectSingleNode("recurBySetPos").InnerText <> "" Then
                        recurrDays = "BYDAY=" & "MO,TU,WE,TH,FR" & ";"
                        recurrByMonth = "BYSETPOS=" & eventElement.SelectSingleNode("recurBySetPos").InnerText & ";"
                    ElseIf CDbl(eventElement.SelectSingleNode("recur_SA").InnerText) = 1 And CDbl(eventElement.SelectSingleNode("recur_SU").InnerText) = 1 And CDbl(eventElement.SelectSingleNode("recur_MO").InnerText) = 0 And CDbl(eventElement.SelectSingleNode("recur_TU").InnerText) = 0 And CDbl(eventElement.SelectSingleNode("recur_WE").InnerText) = 0 And CDbl(eventElement.SelectSingleNode("recur_TH").InnerText) = 0 And CDbl(eventElement.SelectSingleNode("recur_FR").InnerText) = 0 And eventElement.SelectSingleNode("recurFrequency").InnerText = "MONTHLY" And CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                        recurrDays = "BYDAY=" & "SU,SA" & ";"
                        recurrByMonth = "BYSETPOS=" & eventElement.SelectSingleNode("recurBySetPos").InnerText & ";"
                    End If
                    ' Example: weekly on MO and WE, every 2 weeks, for 10 times gives
                    ' RRULE:FREQ=WEEKLY;BYDAY=MO,WE;INTERVAL=2;COUNT=10.
                    Dim recurrRule As String = "RRULE:" & recurr1 & recurrDays & recurrInterval & recurrByMonth & recurr
                    Dim giCal As String = dtStart & vbCrLf & dtEnd & vbCrLf & recurrRule & vbCrLf
                    Dim myRecurrence As New Recurrence
                    ' The whole text, including the TZID value, is upper-cased before it is
                    ' stored.
                    myRecurrence.Value = giCal.ToUpper
                    GEvent.Recurrence = myRecurrence
                Else
                    ' Single all-day events are converted with the user's zone and sent as
                    ' date-only times.
                    If CBool(eventElement.SelectSingleNode("allDayEvent").InnerText) Then
                        startTime = u.ToLocalTime(CDate(eventElement.SelectSingleNode("startDateTime").InnerText), mlTimeZoneIndex, tzs, -1, #1/1/1900#)
                        endTime = u.ToLocalTime(CDate(eventElement.SelectSingleNode("endDateTime").InnerText), mlTimeZoneIndex, tzs, -1, #1/1/1900#)
                        ' When start and end dates differ, the end date moves one day later, so
                        ' Monday to Wednesday is sent as Monday to Thursday. A one-day event keeps
                        ' its end equal to its start.
                        If startTime.ToShortDateString = endTime.ToShortDateString Then
                            GEvent.Times.Add(New [When](New Date(startTime.Year, startTime.Month, startTime.Day), New Date(endTime.Year, endTime.Month, endTime.Day), True))
                        Else
                            Dim localDate As Date = endTime.AddDays(1)
                            GEvent.Times.Add(New [When](New Date(startTime.Year, startTime.Month, startTime.Day), New Date(localDate.Year, localDate.Month, localDate.Day), True))
                        End If
                    Else
                        ' Timed values are treated as UTC and converted with the machine's zone,
                        ' not the user's.
                        startTime = System.TimeZone.CurrentTimeZone.ToLocalTime(CDate(eventElement.SelectSingleNode("startDateTime").InnerText))
                        endTime = System.TimeZone.CurrentTimeZone.ToLocalTime(CDate(eventElement.SelectSingleNode("endDateTime").InnerText))
                        GEvent.Times.Add(New [When](startTime, endTime, False))
                    End If
                End If

                ' The target calendar is the folderID in the details of the folder holding the
                ' reply's first add event, so every add in one reply goes to that calendar.
                Dim entryUri As New Uri(responseItemsXML.SelectSingleNode("response/folder/add/event").ParentNode.ParentNode.SelectSingleNode("details/folderID").InnerText)
                If myService.Credentials Is Nothing Then
                    myService.setUserCredentials(msGoogleUserID, msGooglePassword)
                End If

                ' Only a changed instance of a series (positive parentApplicationItemKey) that
                ' this user organised, or that was attended on the original, is linked to its
                ' parent; others are created as standalone events.
                If CDbl(eventElement.SelectSingleNode("parentApplicationItemKey").InnerText) > 0 And (CDbl(eventElement.SelectSingleNode("organizerKey").InnerText) = mlUserKey Or CDbl(eventElement.SelectSingleNode("isAttendeeOnOriginal").InnerText) = 1) Then

                    ' Prefers a parent added earlier in this same loop: its googleUID was
                    ' overwritten after insertion, so a differing value is the new Google id. This
                    ' works only when the parent comes before the instance in the add list.
                    Dim parentEventNode As XmlElement = responseItemsXML.SelectSingleNode("response/folder/add/event[applicationItemKey=" & eventElement.SelectSingleNode("parentApplicationItemKey").InnerText & "]")
                    Dim originalEvent As New OriginalEvent
                    If Not parentEventNode Is Nothing Then
                        If parentEventNode.SelectSingleNode("googleUID").InnerText <> eventElement.SelectSingleNode("parentGoogleUID").InnerText Then
                            ' The Google id used is the Uid without its "@google.com" suffix.
                            originalEvent.IdOriginal = parentEventNode.SelectSingleNode("googleUID").InnerText.ToString.Replace("@google.com", "")
                        Else
                            originalEvent.IdOriginal = eventElement.SelectSingleNode("parentGoogleUID").InnerText.ToString.Replace("@google.com", "")
                        End If
                    Else
                        originalEvent.IdOriginal = eventElement.SelectSingleNode("parentGoogleUID").InnerText.ToString.Replace("@google.com", "")
                    End If
                    Dim originalWhen As [When]
                    If CBool(eventElement.SelectSingleNode("allDayEvent").InnerText) Then
                        ' All-day original times are parsed as given. Timed originals are
                        ' converted from UTC with the machine's zone and then adjusted by
                        ' u.calOriginalDaylightOffset against the parent's start or end.
                        originalWhen = New [When](Date.Parse(eventElement.SelectSingleNode("originalStart").InnerText), Date.Parse(eventElement.SelectSingleNode("originalEnd").InnerText), True)
                    Else
                        Dim originalStart, originalEnd As Date
                        originalStart = System.TimeZone.CurrentTimeZone.ToLocalTime(CDate(eventElement.SelectSingleNode("originalStart").InnerText))
                        originalEnd = System.TimeZone.CurrentTimeZone.ToLocalTime(CDate(eventElement.SelectSingleNode("originalEnd").InnerText))
                        originalStart = u.calOriginalDaylightOffset(originalStart, CDate(eventElement.SelectSingleNode("parentStartTime").InnerText), CInt(eventElement.SelectSingleNode("timeZoneIndex").InnerText), False)
                        originalEnd = u.calOriginalDaylightOffset(originalEnd, CDate(eventElement.SelectSingleNode("parentEndTime").InnerText), CInt(eventElement.SelectSingleNode("timeZoneIndex").InnerText), False)
                        originalWhen = New [When](originalStart, originalEnd, False)
                    End If
                    originalEvent.OriginalStartTime = originalWhen
                    GEvent.OriginalEvent = originalEvent
                End If

                Dim reminder As New Reminder()
                ' The reminder must be whole minutes; a blank value throws and fails only this
                ' item.
                reminder.Minutes = CInt(eventElement.SelectSingleNode("reminder").InnerText)
                GEvent.Reminders.Add(reminder)
                Dim transp As New EventEntry.Transparency()
                ' showTimeAs 3 or 4 marks the event busy (opaque); any other value marks it free
                ' (transparent).
                If CDbl(eventElement.SelectSingleNode("showTimeAs").InnerText) = 3 Or CDbl(eventElement.SelectSingleNode("showTimeAs").InnerText) = 4 Then
                    transp.Value = "http://schemas.google.com/g/2005#event.opaque"
                Else
                    transp.Value = "http://schemas.google.com/g/2005#event.transparent"
                End If
                GEvent.EventTransparency = transp
                Dim privateValue As New EventEntry.Visibility
                If u.DBBool(eventElement.SelectSingleNode("isPrivate").InnerText) Then
                    privateValue.Value = "http://schemas.google.com/g/2005#event.private"
                Else
                    privateValue.Value = "http://schemas.google.com/g/2005#event.default"
                End If
                GEvent.EventVisibility = privateValue
                ' The entry returned by Insert supplies the SelfUri and Uid written into the
                ' reply, so the commit tells the server the new Google ids.
                Dim insertedEntry As EventEntry = myService.Insert(entryUri, GEvent)
                eventElement.SelectSingleNode("dataStoreItemID").InnerText = insertedEntry.SelfUri.ToString
                eventElement.SelectSingleNode("googleUID").InnerText = insertedEntry.Uid.Value

                ' An event the server marks both added and deleted is created and then removed at
                ' once, keeping its ids in the reply.
                If CDbl(eventElement.SelectSingleNode("deleted").InnerText) = 1 Then
                    deleteEvents(True, insertedEntry.SelfUri.ToString)
                End If

                logMessage("    COMPLETED - addEvents" & vbCrLf, 2)

            Catch ex As Exception
                ' A 409 Conflict is routed to conflictHandler; any other error is logged.
                If ex.Message = "The remote server returned an error: (409) Conflict." Then
                    conflictHandler(eventElement)
                Else
                    logMessage("********** ERROR EXCEPTION: (addEvents GS) " & ex.Message, 0)
                End If
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Applies the reply's update list. Each event is fetched from Google by its dataStoreItemID;
    ''' its subject, body, location, busy state, times or recurrence, reminder and privacy are
    ''' replaced; and the entry is saved with Update. Each item has its own try, and the outer try
    ''' only guards the loop itself.
    ''' </summary>
    Private Sub updateEvents()

        Dim isAllDay As Boolean = False

        Try
            logMessage("    STARTING - updateEvents GS", 2)

            For Each eventElement As XmlElement In responseItemsXML.SelectNodes("response/folder/update/event")
                Try

                ' dataStoreItemID holds the event's SelfUri; a blank or invalid value throws and
                ' fails only this item.
                Dim calendarUri As New Uri(eventElement.SelectSingleNode("dataStoreItemID").InnerText)
                Dim ev As EventEntry = myService.Get(calendarUri.ToString)
                ev.Title.Text = eventElement.SelectSingleNode("subject").InnerText
                ev.Content.Content = eventElement.SelectSingleNode("body").InnerText
                If CDbl(eventElement.SelectSingleNode("showTimeAs").InnerText) = 3 Or CDbl(eventElement.SelectSingleNode("showTimeAs").InnerText) = 4 Then
                    ev.EventTransparency.Value = "http://schemas.google.com/g/2005#event.opaque"
                Else
                    ev.EventTransparency.Value = "http://schemas.google.com/g/2005#event.transparent"
                End If
                Dim where As New Where()
                where.ValueString = eventElement.SelectSingleNode("location").InnerText
                ' Existing locations are cleared so the event ends with the single location from
                ' the server.
                If ev.Locations.Count > 0 Then
                    ev.Locations.Clear()
                End If
                ev.Locations.Add(where)

                ' Recurring events get a freshly built RRULE, constructed the same way as in
                ' addEvents, replacing the entry's recurrence.
                If CBool(eventElement.SelectSingleNode("isRecurring").InnerText) Then

                    Dim startTime, endTime As Date


                    startTime = u.ToLocalTime(CDate(eventElement.SelectSingleNode("startDateTime").InnerText), CInt(eventElement.SelectSingleNode("timeZoneIndex").InnerText), tzs, -1, #1/1/1900#)
                    endTime = u.ToLocalTime(CDate(eventElement.SelectSingleNode("endDateTime").InnerText), CInt(eventElement.SelectSingleNode("timeZoneIndex").InnerText), tzs, -1, #1/1/1900#)

                    ' As in addEvents, the flag holds the opposite of allDayEvent and is used as
                    ' IncludeTime.
                    If CBool(eventElement.SelectSingleNode("allDayEvent").InnerText) Then
                        isAllDay = False
                    Else
                        isAllDay = True
                    End If

                    Dim timeZoneInfo As New XmlDocument
                    timeZoneInfo.LoadXml(eventElement.SelectSingleNode("timeZoneInfo").InnerText)

                    Dim dtStart As String = "DTSTART;TZID=" & timeZoneInfo.SelectSingleNode("timeZone/tzid").InnerText & ":" & FormatICSDate(startTime, isAllDay)
                    Dim dtEnd As String = "DTEND;TZID=" & timeZoneInfo.SelectSingleNode("timeZone/tzid").InnerText & ":" & FormatICSDate(endTime, isAllDay)
                    Dim recurr1 As String = "FREQ=" & eventElement.SelectSingleNode("recurFrequency").InnerText.ToString.ToUpper & ";"
                    Dim recurr As String = ""


                    Select Case eventElement.SelectSingleNode("recurEndType").InnerText.ToString.ToLower
                        Case "occurence"
                            recurr = "COUNT=" & eventElement.SelectSingleNode("recurCount").InnerText
                        Case "date"
                            recurr = "UNTIL=" & FormatICSDate(CDate(eventElement.SelectSingleNode("recurrenceRangeEnd").InnerText).AddDays(1), False)
                    End Select

                    Dim recurrInterval As String = ""
                    If eventElement.SelectSingleNode("recurInterval").InnerText.Length > 0 AndAlso Not CDbl(eventElement.SelectSingleNode("recurInterval").InnerText) = 0 Then
                        recurrInterval = "INTERVAL=" & eventElement.SelectSingleNode("recurInterval").InnerText & ";"
                    End If

                    Dim recurrByMonth As String = ""
                    Dim recurrDays As String = ""

                    If CDbl(eventElement.SelectSingleNode("recur_SU").InnerText) = 1 Then
                        If recurrDays <> "" Then
                            recurrDays &= ","
                        ElseIf recurrDays = "" Then
                            recurrDays = "BYDAY="
                        End If
                        If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                            recurrDays &= "SU"
                        ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                            recurrDays &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "SU"
                        End If
                    End If

                    If CDbl(eventElement.SelectSingleNode("recur_MO").InnerText) = 1 Then
                        If recurrDays <> "" Then
                            recurrDays &= ","
                        ElseIf recurrDays = "" Then
                            recurrDays = "BYDAY="
                        End If
                        If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                            recurrDays &= "MO"
                        ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                            recurrDays &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "MO"
                        End If
                    End If

                    If CDbl(eventElement.SelectSingleNode("recur_TU").InnerText) = 1 Then
                        If recurrDays <> "" Then
                            recurrDays &= ","
                        ElseIf recurrDays = "" Then
                            recurrDays = "BYDAY="
                        End If
                        If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                            recurrDays &= "TU"
                        ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                            recurrDays &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "TU"
                        End If
                    End If

                    If CDbl(eventElement.SelectSingleNode("recur_WE").InnerText) = 1 Then
                        If recurrDays <> "" Then
                            recurrDays &= ","
                        ElseIf recurrDays = "" Then
                            recurrDays = "BYDAY="
                        End If
                        If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                            recurrDays = recurrDays & "WE"
                        ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                            recurrDays &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "WE"
                        End If
                    End If

                    If CDbl(eventElement.SelectSingleNode("recur_TH").InnerText) = 1 Then
                        If recurrDays <> "" Then
                            recurrDays = recurrDays & ","
                        ElseIf recurrDays = "" Then
                            recurrDays = "BYDAY="
                        End If
                        If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                            recurrDays = recurrDays & "TH"
                        ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                            recurrDays &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "TH"
                        End If
                    End If

                    If CDbl(eventElement.SelectSingleNode("recur_FR").InnerText) = 1 Then
                        If recurrDays <> "" Then
                            recurrDays = recurrDays & ","
                        ElseIf recurrDays = "" Then
                            recurrDays = "BYDAY="
                        End If
                        If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                            recurrDays = recurrDays & "FR"
                        ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                            recurrDays &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "FR"
                        End If
                    End If

                    If CDbl(eventElement.SelectSingleNode("recur_SA").InnerText) = 1 Then
                        If recurrDays <> "" Then
                            recurrDays = recurrDays & ","
                        ElseIf recurrDays = "" Then
                            recurrDays = "BYDAY="
                        End If
                        If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                            recurrDays = recurrDays & "SA"
                        ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                            recurrDays &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "SA"
                        End If
                    End If

                    If recurrDays <> "" Then
                        recurrDays &= ";"
                    End If

                    If CDbl(eventElement.SelectSingleNode("recur_SA").InnerText) = 0 And CDbl(eventElement.SelectSingleNode("recur_SU").InnerText) = 0 And CDbl(eventElement.SelectSingleNode("recur_MO").InnerText) = 1 And CDbl(eventElement.SelectSingleNode("recur_TU").InnerText) = 1 And CDbl(eventElement.SelectSingleNode("recur_WE").InnerText) = 1 And CDbl(eventElement.SelectSingleNode("recur_TH").InnerText) = 1 And CDbl(eventElement.SelectSingleNode("recur_FR").InnerText) = 1 And eventElement.SelectSingleNode("recurFrequency").InnerText = "MONTHLY" And eventElement.SelectSingleNode("recurBySetPos").InnerText <> "" Then
                        recurrDays = "BYDAY=" & "MO,TU,WE,TH,FR" & ";"
                        recurrByMonth = "BYSETPOS=" & eventElement.SelectSingleNode("recurBySetPos").InnerText & ";"
                    ElseIf CDbl(eventElement.SelectSingleNode("recur_SA").InnerText) = 1 And CDbl(eventElement.SelectSingleNode("recur_SU").InnerText) = 1 And CDbl(eventElement.SelectSingleNode("recur_MO").InnerText) = 0 And CDbl(eventElement.SelectSingleNode("recur_TU").InnerText) = 0 And CDbl(eventElement.SelectSingleNode("recur_WE").InnerText) = 0 And CDbl(eventElement.SelectSingleNode("recur_TH").InnerText) = 0 And CDbl(eventElement.SelectSingleNode("recur_FR").InnerText) = 0 And eventElement.SelectSingleNode("recurFrequency").InnerText = "MONTHLY" And CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                        recurrDays = "BYDAY=" & "SU,SA" & ";"
                        recurrByMonth = "BYSETPOS=" & eventElement.SelectSingleNode("recurBySetPos").InnerText & ";"
                    End If
                    Dim recurrRule As String = "RRULE:" & recurr1 & recurrDays & recurrInterval & recurrByMonth & recurr
                    Dim giCal As String = dtStart & vbCrLf & dtEnd & vbCrLf & recurrRule & vbCrLf
                    Dim myRecurrence As New Recurrence
                    myRecurrence.Value = giCal.ToUpper
                    ev.Recurrence = myRecurrence
                Else

                    Dim startTime, endTime As Date
                    startTime = CDate(eventElement.SelectSingleNode("startDateTime").InnerText)
                    endTime = CDate(eventElement.SelectSingleNode("endDateTime").InnerText)
                    If CBool(eventElement.SelectSingleNode("allDayEvent").InnerText) Then
                        startTime = u.ToLocalTime(startTime, mlTimeZoneIndex, tzs, -1, #1/1/1900#)
                        endTime = u.ToLocalTime(endTime, mlTimeZoneIndex, tzs, -1, #1/1/1900#)
                        ' Multi-day all-day events move the end date one day later, as in
                        ' addEvents. Existing times are cleared so only one time range remains.
                        If startTime.ToShortDateString <> endTime.ToShortDateString Then
                            endTime = endTime.AddDays(1)
                        End If
                        ev.Times.Clear()
                        ev.Times.Add(New [When](New Date(startTime.Year, startTime.Month, startTime.Day), New Date(endTime.Year, endTime.Month, endTime.Day), True))
                    Else
                        ' A timed instance with a parent gets an OriginalEvent pointing at the
                        ' series; organiser and attendee fields are not checked here.
                        If CDbl(eventElement.SelectSingleNode("parentApplicationItemKey").InnerText) > 0 Then

                            Dim originalEvent As New OriginalEvent
                            originalEvent.IdOriginal = eventElement.SelectSingleNode("parentGoogleUID").InnerText.ToString.Replace("@google.com", "")
                            Dim originalWhen As [When]
                            If CBool(eventElement.SelectSingleNode("allDayEvent").InnerText) Then
                                originalWhen = New [When](CDate(Date.Parse(eventElement.SelectSingleNode("originalStart").InnerText).ToShortDateString), CDate(Date.Parse(eventElement.SelectSingleNode("originalEnd").InnerText).ToShortDateString), True)
                            Else
                                Dim originalStart, originalEnd As Date
                                ' The original times are converted with u.ToLocalTime and the
                                ' event's zone, where addEvents uses the machine's zone.
                                originalStart = u.ToLocalTime(CDate(eventElement.SelectSingleNode("originalStart").InnerText), CInt(eventElement.SelectSingleNode("timeZoneIndex").InnerText), tzs, -1, #1/1/1900#)
                                originalEnd = u.ToLocalTime(CDate(eventElement.SelectSingleNode("originalEnd").InnerText), CInt(eventElement.SelectSingleNode("timeZoneIndex").InnerText), tzs, -1, #1/1/1900#)
                                originalStart = u.calOriginalDaylightOffset(originalStart, CDate(eventElement.SelectSingleNode("parentStartTime").InnerText), CInt(eventElement.SelectSingleNode("timeZoneIndex").InnerText), False)
                                originalEnd = u.calOriginalDaylightOffset(originalEnd, CDate(eventElement.SelectSingleNode("parentEndTime").InnerText), CInt(eventElement.SelectSingleNode("timeZoneIndex").InnerText), False)
                                originalWhen = New [When](originalStart, originalEnd, False)
                            End If
                            originalEvent.OriginalStartTime = originalWhen

                            ev.OriginalEvent = originalEvent
                        End If

                        ' Timed values are treated as UTC and converted with the machine's zone.
                        startTime = System.TimeZone.CurrentTimeZone.ToLocalTime(startTime)
                        endTime = System.TimeZone.CurrentTimeZone.ToLocalTime(endTime)

                        ev.Times.Clear()
                        ev.Times.Add(New [When](startTime, endTime, False))
                    End If
                End If


                Dim reminder As New Reminder()
                reminder.Minutes = CInt(eventElement.SelectSingleNode("reminder").InnerText)
                ' Reminders are cleared first so the event ends with the single reminder from the
                ' server.
                ev.Reminders.Clear()
                ev.Reminders.Add(reminder)
                If u.DBBool(eventElement.SelectSingleNode("isPrivate").InnerText) Then
                    ev.EventVisibility.Value = "http://schemas.google.com/g/2005#event.private"
                Else
                    ev.EventVisibility.Value = "http://schemas.google.com/g/2005#event.default"
                End If

                Dim updatedEntry As AtomEntry
                If myService.Credentials Is Nothing Then
                    myService.setUserCredentials(msGoogleUserID, msGooglePassword)
                End If
                ' Credentials are reapplied above when missing; Update then saves the changed
                ' entry to Google.
                updatedEntry = myService.Update(ev)
                Catch ex As Exception
                    logMessage("********** ERROR EXCEPTION: (updateEvents GS) " & ex.Message, 0)
                End Try

            Next
            logMessage("    COMPLETED - updateEvents GS" & vbCrLf, 2)
        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION: (updateEvents GS) " & ex.Message, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Removes events from Google. With immediateDelete and a URI it deletes that one event, as
    ''' addEvents does right after inserting one flagged deleted; otherwise it walks the reply's
    ''' delete list. A 404 from Google counts as already deleted and is ignored.
    ''' </summary>
    Private Sub deleteEvents(Optional ByVal immediateDelete As Boolean = False, Optional ByVal eventUri As String = "")
        Try
            If immediateDelete And eventUri <> "" Then
                logMessage("    STARTING - deleteEvents GS [immediateDelete] ", 2)
                Dim ev As EventEntry
                If myService.Credentials Is Nothing Then
                    myService.setUserCredentials(msGoogleUserID, msGooglePassword)
                End If
                Dim calendarUri As New Uri(eventUri)
                Try
                    ev = myService.Get(calendarUri.ToString)
                    ev.Delete()
                Catch ex As Exception
                    ' Not-found is recognised by the inner exception's message. Other failures are
                    ' logged and rethrown into this method's outer catch, which only logs, so
                    ' addEvents carries on.
                    If ex.InnerException.Message <> "The remote server returned an error: (404) Not Found." Then
                        logMessage("********** ERROR INNER EXCEPTION: (deleteEvents GS [immediateDelete] ) " & ex.Message, 0)
                        Throw New Exception(ex.Message)
                    End If
                End Try

                logMessage("    COMPLETED - deleteEvents GS  [immediateDelete]" & vbCrLf, 2)
            Else
                logMessage("    STARTING - deleteEvents GS", 2)
                For Each eventElement As XmlElement In responseItemsXML.SelectNodes("response/folder/delete/event")
                    Try
                    Dim ev As EventEntry
                    If myService.Credentials Is Nothing Then
                        myService.setUserCredentials(msGoogleUserID, msGooglePassword)
                    End If
                    ' Items without a dataStoreItemID, or with an empty one, have no Google entry
                    ' to remove and are skipped without logging.
                    If eventElement.SelectSingleNode("dataStoreItemID") IsNot Nothing Then
                        If eventElement.SelectSingleNode("dataStoreItemID").InnerText <> "" Then
                            Try

                                Dim calendarUri As New Uri(eventElement.SelectSingleNode("dataStoreItemID").InnerText)
                                ev = myService.Get(calendarUri.ToString)
                                ev.Delete()
                            Catch ex As Exception
                                If ex.InnerException Is Nothing Then
                                    ' With no inner exception, a redirect error is ignored and
                                    ' anything else is rethrown to the per-item catch.
                                    If ex.Message.Contains("Execution resulted in a redirect from http") Then
                                    Else
                                        logMessage("********** ERROR INNER EXCEPTION NOTHING: (deleteEvents GS) " & ex.Message, 0)
                                        Throw New Exception("********** ERROR INNER EXCEPTION NOTHING: (deleteEvents GS) " & ex.Message)
                                    End If

                                ElseIf ex.InnerException.Message <> "The remote server returned an error: (404) Not Found." Then
                                    logMessage("********** ERROR INNER EXCEPTION: (deleteEvents GS) " & ex.Message, 0)
                                    Throw New Exception(ex.Message)
                                End If
                                'Conflict handled earlier in process

                            End Try

                        End If


                    End If

                    Catch ex As Exception
                        ' Per-item catch: the error is logged and the next item is processed, so
                        ' one failure does not stop the other deletions.
                        logMessage("********** ERROR EXCEPTION: (deleteEvents GS item) " & ex.Message, 0)
                    End Try
                Next
                logMessage("    COMPLETED - deleteEvents GS" & vbCrLf, 2)
            End If
        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION: (deleteEvents GS) " & ex.Message, 0)
        End Try
    End Sub


    ''' <summary>
    ''' Queries the folder's contacts feed from lastSync and counts the returned entries. A first
    ''' sync starts from 1/1/1901 and takes up to 2500 entries; later syncs take up to 100. Errors
    ''' are only logged.
    ''' </summary>
    Private Sub getContacts(ByVal folder As XmlNode)
        Dim lastSync As Date
        Dim hasContacts As Boolean = False

        Try
            logMessage("    STARTING - getContacts", 2)

            Dim feed As CalendarFeed
            Dim query As New ContactsQuery(folder.SelectSingleNode("folderID").InnerText)

            If folder.SelectSingleNode("lastSync").InnerText = "" Then
                lastSync = #1/1/1901#
                query.NumberToRetrieve = 2500
            Else
                lastSync = folder.SelectSingleNode("lastSync").InnerText
                query.NumberToRetrieve = 100
            End If

            ' lastSync is converted from UTC with the machine's zone before it becomes the query
            ' start.
            query.StartDate = System.TimeZone.CurrentTimeZone.ToLocalTime(lastSync)
            query.ShowDeleted = False

            If myService.Credentials Is Nothing Then
                myService.setUserCredentials(msGoogleUserID, msGooglePassword)
            End If
            feed = myService.Query(query)

            logMessage("          - GetContacts ... Number of Records: " & feed.Entries.Count, 2)

            For n As Integer = 0 To feed.Entries.Count - 1
                hasContacts = True

            Next
            logMessage("    COMPLETED - getContacts", 2)
        Catch ex As Exception
            logMessage("      ERROR - in getContats ... " & ex.Message, 0)

        End Try

    End Sub

    Private Sub appendContact()

    End Sub

    Private Sub addContacts()

    End Sub

    Private Sub updateContacts()

    End Sub

    Private Sub deleteContacts()

    End Sub

    ''' <summary>
    ''' Holder for one entry's permanent URL and last-modified time, passed to
    ''' appendCheckForDeletes. getCheckForDeletes reuses one instance for every entry because each
    ''' is turned into text at once.
    ''' </summary>
    Private Class EntityCheck
        Private _permUrl As String
        Private _lastMod As Date

        Public Property permanentURL() As String
            Get
                Return _permUrl
            End Get
            Set(value As String)
                _permUrl = value
            End Set
        End Property

        Public Property lastModified() As Date
            Get
                Return _lastMod
            End Get
            Set(value As Date)
                _lastMod = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Builds allDSEventsXML, the list of live Google entries sent with the Sync request. A first
    ''' query expands series into single instances over a window around now. A second query pages
    ''' through all entries without expansion, adding recurring masters and anything not yet listed;
    ''' hashDups keeps each SelfUri once. Any failure is rethrown with the message that synchronize
    ''' uses to skip the user.
    ''' </summary>
    Private Sub getCheckForDeletes(ByVal folder As XmlNode, ByVal mode As String)
        Dim lastSync As Date
        Dim entityCheck As New EntityCheck
        Dim hashDups As New Hashtable


        Try
            logMessage("    STARTING - getEventsDelete", 2)

            Dim feed As EventFeed
            Dim query As New EventQuery(folder.SelectSingleNode("folderID").InnerText)
            Dim calendarItem As Google.GData.Calendar.EventEntry


            Dim bldEvents As New Text.StringBuilder

            ' First syncs look 24 months back and 2 years ahead, up to 5000 entries; later syncs
            ' look 3 months back and 1 year ahead, up to 2500. SingleEvents expands each series
            ' into its instances.
            If mbFirstSync Then
                query.StartTime = Now.AddMonths(-24)
                query.EndTime = Now.AddYears(2)
                query.SingleEvents = True
                query.NumberToRetrieve = 5000
            Else
                query.StartTime = Now.AddMonths(-3)
                query.EndTime = Now.AddYears(1)
                query.SingleEvents = True
                query.NumberToRetrieve = 2500
            End If

            If myService.Credentials Is Nothing Then
                myService.setUserCredentials(msGoogleUserID, msGooglePassword)
            End If
            feed = myService.Query(query)

            ' Only MODE_EVENT adds entries here; for any other mode the expanded list stays empty
            ' before the second query.
            Select Case mode
                Case MODE_EVENT
                    logMessage("    Check for delete count = " & feed.Entries.Count, 1)
                    For x As Integer = 0 To feed.Entries.Count - 1
                        logMessage("    " & x.ToString & " of " & feed.Entries.Count - 1, 2)
                        calendarItem = CType(feed.Entries(x), Google.GData.Calendar.EventEntry)

                        If Not calendarItem.Status.Value.Contains("canceled") Then
                            entityCheck.permanentURL = calendarItem.SelfUri.ToString
                            ' Updated is round-tripped through text with CDate, which drops
                            ' fractions of a second.
                            entityCheck.lastModified = CDate(calendarItem.Updated.ToString)
                            bldEvents.Append(appendCheckForDeletes(entityCheck))
                            ' Hashtable.Add throws on a repeated key, so a SelfUri seen twice in
                            ' this feed fails the whole check and skips the user.
                            hashDups.Add(entityCheck.permanentURL, entityCheck.permanentURL)
                        End If
                        calendarItem = Nothing
                    Next
            End Select

            ' The expanded instances are written once; the paged loop below appends to the string
            ' directly.
            allDSEventsXML = bldEvents.ToString

            Dim queryAll As EventQuery
            queryAll = New EventQuery(folder.SelectSingleNode("folderID").InnerText)
            queryAll.SingleEvents = False
            feed = myService.Query(queryAll)
            ' Follows NextChunk links until a page has none, so every page of the unexpanded feed
            ' is checked.
            Do
            logMessage("    Check for delete count (Add Recurring Events) = " & feed.Entries.Count, 1)
            For x As Integer = 0 To feed.Entries.Count - 1
                logMessage("    " & x.ToString & " of " & feed.Entries.Count - 1, 2)
                calendarItem = CType(feed.Entries(x), Google.GData.Calendar.EventEntry)
                If Not calendarItem.Status.Value.Contains("canceled") Then
                    ' Entries already listed from the expanded query are skipped; a single event
                    ' that appears in both feeds is sent once.
                    If Not hashDups.ContainsKey(calendarItem.SelfUri.ToString) Then
                        entityCheck.permanentURL = calendarItem.SelfUri.ToString
                        entityCheck.lastModified = CDate(calendarItem.Updated.ToString)
                        allDSEventsXML &= appendCheckForDeletes(entityCheck)
                        hashDups.Add(entityCheck.permanentURL, entityCheck.permanentURL)
                    End If
                End If
                calendarItem = Nothing

            Next
            If String.IsNullOrEmpty(feed.NextChunk) Then Exit Do
            feed = myService.Query(New EventQuery(feed.NextChunk))
            Loop
            queryAll = Nothing
            feed = Nothing

            logMessage("    COMPLETED - getEventsDelete", 2)

        Catch ex As Exception
            logMessage("      EXCEPTION ERROR - in getEventsDelete", 2)
            addError("ERROR - trying to get getEventsDelete")
            ' synchronize's per-user catch matches this exact message and moves on to the next
            ' user.
            Throw New Exception("Error Trying to getEventsDelete - process should skip current userkey")
        End Try

    End Sub

    ''' <summary>
    ''' Returns one checkForDelete element holding the URL and the last-modified time in UTC, both
    ''' in CDATA. item is late-bound, and VB's case-insensitive member lookup resolves PermanentUrl
    ''' and LastModified to EntityCheck's permanentURL and lastModified. On error it returns
    ''' Nothing, which appends as empty text.
    ''' </summary>
    Private Function appendCheckForDeletes(ByVal item As Object) As String

        Try
            If Not mbDebug Then logMessage("      STARTING - appendCheckForDeletes", 2)

            appendCheckForDeletes = "<checkForDelete><dataStoreItemID><![CDATA[" & item.PermanentUrl & "]]></dataStoreItemID><lastModified><![CDATA[" & item.LastModified.ToUniversalTime() & "]]></lastModified></checkForDelete>"

        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION (appendCheckForDeletes) : " & ex.Message, 0)
        End Try

    End Function

    Private Sub sendErrorMessage(ByVal sbody As String)

    End Sub

#End Region

#End Region

#Region "WriteTo"

    ''' <summary>
    ''' Writes message when level is at most miLoggingLevel. Errors (0) go only to the log file, and
    ''' abbreviated messages (1) also reach the textbox during manual runs. Detail messages (2)
    ''' reach the screen only in manual runs without a file name, and are passed to writeToFile with
    ''' that name. Level 3 can pass the filter but matches no case, so it is not written. If writing
    ''' fails, a line is appended to ErrorsGoogleSync.txt in the application folder.
    ''' </summary>
    Public Sub logMessage(ByVal message As String, ByVal level As Integer, Optional ByVal fileName As String = "")

        ' With the default level 1, every level-2 detail message is dropped here before any work
        ' is done.
        If level <= miLoggingLevel Then
            Try

                Select Case level
                    Case loggingLevel.errors
                        If manualMode Then
                        End If
                        writeToFile(message, False, "") ' Write message to the log file

                    Case loggingLevel.detail
                        If manualMode And fileName = "" Then
                            writeToScreen(message)
                        End If
                        writeToFile(message, False, fileName) ' Write message to the log file


                    Case loggingLevel.abbreviated
                        If manualMode Then ' Write message to the active textbox
                            writeToScreen(message)
                        End If
                        writeToFile(message, False, "") ' Write message to log file

                End Select



            Catch ex As Exception
                ' Fallback that does not go through writeToFile; the file is opened for appending,
                ' so earlier lines are kept.
                Dim objWriter As New System.IO.StreamWriter(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "ErrorsGoogleSync.txt", True)
                objWriter.WriteLine("Unable to write to GoogleSync Log file.  " & message)
                objWriter.Close()
                objWriter = Nothing
                sendErrorMessage("Error trying to write GoogleSync Log file. " & ex.Message)
            End Try

        End If

    End Sub


    ''' <summary>
    ''' Appends the message and a line break to the textbox, then calls DoEvents on the host object
    ''' so the window repaints during a long run. Needs the constructor that supplies both objects.
    ''' </summary>
    Private Sub writeToScreen(ByVal message As String)
        txtWatch.Text = u.OverrideBlank(txtWatch.Text) & message & vbCrLf
        this.DoEvents()
    End Sub


#End Region

#Region "Manual SYNC PROPERTY"

    ''' <summary>
    ''' Accessors for the pieces built by the last run, used by the shared manual helpers and other
    ''' callers.
    ''' </summary>
    Public Function getFoldersXML() As String
        Return folderXML
    End Function

    Public Function getRequestXML() As String
        Return requestXML
    End Function

    Public Function getEventsXML() As String
        Return eventsXML
    End Function


    ''' <summary>
    ''' Runs getEvents alone on a fresh instance with the given credentials and returns the event
    ''' XML. On failure it returns the exception message instead of XML, so callers must tell the
    ''' two apart. The fresh instance keeps time-zone index 0 and the default logging level.
    ''' </summary>
    Public Shared Function manualGetEvents(folder As XmlElement, uid As String, pwd As String, tzs As Hashtable) As String
        Try
            Dim mygoogleSync As New GoogleSync(tzs)
            ' initRequestXML empties eventsXML before getEvents appends to it.
            mygoogleSync.initRequestXML()
            mygoogleSync.msGoogleUserID = uid
            mygoogleSync.msGooglePassword = pwd
            mygoogleSync.getEvents(folder)
            Return mygoogleSync.getEventsXML()

        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Same pattern for the account's own calendars, returning folderXML from getGoogleFolders.
    ''' getGoogleFolders catches its own errors, so a failed sign-in yields an empty string rather
    ''' than a message.
    ''' </summary>
    Public Shared Function manualGetGoogleFolders(uid As String, pwd As String, tzs As Hashtable) As String
        Try
            Dim mygoogleSync As New GoogleSync(tzs)
            mygoogleSync.initRequestXML()
            mygoogleSync.msGoogleUserID = uid
            mygoogleSync.msGooglePassword = pwd
            mygoogleSync.getGoogleFolders()
            Return mygoogleSync.getFoldersXML()

        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Public Shared Function manualDelete(url As String, userID As String, password As String, server As String, ssl As Boolean, fba As Boolean, Optional mailbox As String = "") As String
    End Function

    ''' <summary>
    ''' Posts strPostData to the fixed page /dataExchange/googlesync.aspx on strEndPoint through
    ''' u.MS_HTTPPost. Port and SSL arrive as text: an empty port means 80 and empty SSL means none,
    ''' while "True" and "443" convert with CBool and CInt. Any failure is rethrown with a
    ''' COMMUNICATIONS prefix.
    ''' </summary>
    Public Shared Function HTTPSend(ByVal strEndPoint As String, Optional ByVal strPostData As String = "", Optional ByVal strPort As String = "", Optional ByVal strUseSSL As String = "", Optional ByVal oSendHeaders As WebHeaderCollection = Nothing, Optional ByVal strMethod As String = "POST", Optional ByVal strUID As String = "", Optional ByVal strPWD As String = "") As String

        Dim webReq As HttpWebRequest
        Dim cred As NetworkCredential
        Dim reqWrite As Byte()
        Dim reqStream As Stream
        Dim strReader As StreamReader
        Dim strResponse As String
        Dim u As New Utilities

        Try

            If strPort = "" Then strPort = "80"
            If strUseSSL = "" Then strUseSSL = False
            Return u.MS_HTTPPost(strEndPoint, strPostData, "/dataExchange/googlesync.aspx", CInt(strPort), CBool(strUseSSL))
        Catch ex As Exception
            Throw New Exception("COMMUNICATIONS: " & ex.Message & " " & Erl())
        End Try
    End Function

    ''' <summary>
    ''' Inserts a fixed test event, with fixed sample times, into calendar as a changed instance of
    ''' the series originalID, using a separate service; errors are shown in a message box.
    ''' </summary>
    Public Shared Sub createExceptionEvent(ByVal uid As String, ByVal pwd As String, ByVal calendar As String, ByVal originalID As String)
        Dim GEvent As New EventEntry
        Dim service As New CalendarService("example1")
        GEvent.Title.Text = "Tester Recurring Modified Event"
        GEvent.Content.Content = "Body"
        Dim where As New Where
        where.ValueString = "My Place"
        GEvent.Locations.Add(where)
        Dim eventTime As New [When](New Date(2010, 1, 29, 8, 0, 0), New Date(2010, 1, 29, 8, 30, 0), False)
        GEvent.Times.Add(eventTime)
        Dim entryUri As New Uri(calendar)
        If service.Credentials Is Nothing Then
            service.setUserCredentials(uid, pwd)
        End If
        Dim originalEvent As New OriginalEvent
        originalEvent.IdOriginal = originalID
        Dim originalWhen As New [When](New Date(2010, 1, 26, 8, 0, 0), New Date(2010, 1, 26, 8, 30, 0), False)
        originalEvent.OriginalStartTime = originalWhen
        GEvent.OriginalEvent = originalEvent
        Try
            Dim insertedEntry As AtomEntry = service.Insert(entryUri, GEvent)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a fixed weekly sample series with a hard-coded RRULE into calendar; errors are shown
    ''' in a message box.
    ''' </summary>
    Public Shared Sub createRecurringEvent(ByVal uid As String, ByVal pwd As String, ByVal calendar As String, ByVal tzs As Hashtable)
        Dim GEvent As New EventEntry
        Dim service As New CalendarService("example1")
        GEvent.Title.Text = "Tester Recurring"
        GEvent.Content.Content = "Body"
        Dim where As New Where
        where.ValueString = "My Place"
        GEvent.Locations.Add(where)
        Dim giCal As String = "DTSTART;TZID=America/Chicago:20100311T100000Z" & vbCrLf & "DTEND;TZID=America/Chicago:20100311T110000Z" & vbCrLf & "RRULE:FREQ=WEEKLY;WKST=SU;UNTIL=20100326;BYDAY=TH"
        Dim myRecurrence As New Recurrence
        myRecurrence.Value = giCal
        GEvent.Recurrence = myRecurrence
        Dim entryUri As New Uri(calendar)
        If service.Credentials Is Nothing Then
            service.setUserCredentials(uid, pwd)
        End If
        Try
            Dim insertedEntry As AtomEntry = service.Insert(entryUri, GEvent)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches one event by its URI and copies its main fields into an EventDetails as text. Events
    ''' without times leave the date fields empty. Exceptions from Get are not caught here.
    ''' </summary>
    Public Shared Function getEventDetails(ByVal uid As String, ByVal pwd As String, ByVal datastore As String) As EventDetails
        Dim service As New CalendarService("example1")
        If service.Credentials Is Nothing Then
            service.setUserCredentials(uid, pwd)
        End If
        Dim details As New EventDetails
        Dim entryUri As New Uri(datastore)
        Dim ev As EventEntry = service.Get(entryUri.ToString)
        If ev.Times.Count > 0 Then
            details.allDay = CStr(ev.Times(0).AllDay)
            details.startDate = ev.Times(0).StartTime.ToString
            details.endDate = ev.Times(0).EndTime.ToString
        Else
            details.allDay = ""
            details.startDate = ""
            details.endDate = ""
        End If
        details.createdDate = ev.Published.ToString
        details.location = If(ev.Locations.Count > 0, ev.Locations(0).ValueString, "")
        details.subject = ev.Title.Text
        details.updatedDate = ev.Updated.ToUniversalTime.ToString
        details.uid = ev.Uid.Value.ToString
        If ev.Recurrence Is Nothing Then
            details.recurrence = ""
        Else
            details.recurrence = ev.Recurrence.Value
        End If
        details.visibility = ev.EventVisibility.Value
        details.status = ev.EventTransparency.Value
        Return details
    End Function

#End Region

    ''' <summary>
    ''' Text snapshot of one Google event, returned by getEventDetails; status holds the
    ''' transparency value rather than a busy code.
    ''' </summary>
    Public Class EventDetails
        Public allDay As String = ""
        Public startDate As String = ""
        Public endDate As String = ""
        Public createdDate As String = ""
        Public location As String = ""
        Public subject As String = ""
        Public updatedDate As String = ""
        Public uid As String = ""
        Public recurrence As String = ""
        Public visibility As String = ""
        Public status As String = ""
    End Class

    ''' <summary>
    ''' Cancelled instances per series Uid as "|"-separated start times, plus the latest update time
    ''' among all of them.
    ''' </summary>
    Private Class EventExceptions
        Public exDates As New Hashtable
        Public lastModified As Date
    End Class

    ''' <summary>
    ''' Levels compared against miLoggingLevel in logMessage; higher numbers are more verbose.
    ''' </summary>
    Public Enum loggingLevel As Integer
        errors = 0
        abbreviated = 1
        detail = 2
        extreme = 3
    End Enum

End Class

End Namespace
