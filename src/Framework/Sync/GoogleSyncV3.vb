' Synchronizes calendar events and contacts between the application's data-exchange service and
' Google. Outgoing requests are assembled from string fragment fields: initRequestXML blanks them,
' the generate* helpers append to them, buildRequest joins them in a fixed order, and HTTPSend
' posts the result. getEvents and getContacts read Google's Calendar v3 JSON and Contacts Atom
' feeds and add event, contact, exception and checkForDelete fragments to those same fields, which
' callers read through the getters. In the other direction, the add, update and delete methods
' take a server response document and replay its items against Google, calling getToken before
' each Google request. initGoogleCred must fill the OAuth fields before any getToken call, and
' exceptionList collects recurrence exceptions across every page that getEvents reads.
Imports System.IO
Imports System.Net.Security
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml
Imports com.TheSilentGroup.Fluorine
Imports DDay.iCal
Imports WelneLio.Framework.Converters
Imports WelneLio.Support

Namespace Framework.Sync
Partial Public Class GoogleSyncV3
    Inherits GoogleSyncBase

    ''' <summary>
    ''' Verbosity threshold for logMessage, which writes a message only when its level is at or
    ''' below miLoggingLevel, so a higher setting lets more through. Level extreme passes that
    ''' filter but matches no case in logMessage, so messages sent at that level are dropped.
    ''' </summary>
    Public Enum loggingLevel As Integer
        errors = 0
        abbreviated = 1
        detail = 2
        extreme = 3
    End Enum

    ''' <summary>
    ''' Chooses the rel value that createAddress and createFormattedAddress match on
    ''' gd:structuredPostalAddress: business maps to the work rel, home to home and other to other.
    ''' </summary>
    Private Enum AddressType As Integer
        business = 1
        home = 2
        other = 3
    End Enum

    Private Const MODE_CONTACT As Integer = 1
    Private Const MODE_EVENT As Integer = 2
    ''' <summary>
    ''' generateAuth passes this constant through u.Encrypt and places the result in the
    ''' authentication element of every data-exchange request.
    ''' </summary>
    Private Const AUTH_KEY As String = "YOUR_AUTH_KEY"

#Region "XML Results from GoogleSync"

    ' COMMENT: EventDetails - small object to hold values as the relate to DORLEMEX to GoogleSync to evenutally dorlemexUpdateEvents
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
    ''' Identity and change stamp of one Google item, which appendCheckForDeletes writes into a
    ''' checkForDelete element. getContacts fills all three properties. getEvents sets no etag, so
    ''' that property stays Nothing and becomes an empty CDATA section when concatenated.
    ''' </summary>
    Private Class EntityCheck
        Private _permUrl As String
        Private _lastMod As Date
        Private _etag As String

        Public Property permanentURL As String
            Get
                Return _permUrl
            End Get
            Set(value As String)
                _permUrl = value
            End Set
        End Property

        Public Property lastModified As Date
            Get
                Return _lastMod
            End Get
            Set(value As Date)
                _lastMod = value
            End Set
        End Property

        Public Property etag As String
            Get
                Return _etag
            End Get
            Set(value As String)
                _etag = value
            End Set
        End Property
    End Class

#End Region

    ' COMMENT: Main class generating XML doc that is sent to DORLEMEX via dorlemexUpdateEvents and/or dorlemexUpdateContacts.

#Region "XML Strings utilized to build and send to DORLEMEX"
    Private responseItemsXML As XmlDocument
    Private user As XmlElement
    Private folder As XmlElement
    Private settingsXML As XmlDocument = New XmlDocument
    ''' <summary>
    ''' Holds the parsed reply of the last ping or requestUsers call. initRequestXML creates it only
    ''' when it is Nothing, so the previous reply stays readable until the next LoadXml.
    ''' appendExFolder reads user credentials from it, so requestUsers must succeed before
    ''' appendExFolder runs.
    ''' </summary>
    Private responseXML As XmlDocument
    ''' <summary>
    ''' Holds the complete request text produced by buildRequest. The fragment fields that follow
    ''' are the pieces buildRequest joins. Every generate* helper appends with &amp;=, which is why
    ''' each request must begin with initRequestXML.
    ''' </summary>
    Private requestXML As String
    Private foldersXML As String
    Private actionXML As String
    Private authXML As String
    Private keysXML As String
    Private versionXML As String
    Private folderXML As String
    ''' <summary>
    ''' Reset by initRequestXML and filled by getEvents or getContacts. eventsXML, allDSEventsXML
    ''' and exceptionsXML are returned by the getters below, so a caller must read them before the
    ''' next initRequestXML clears them.
    ''' </summary>
    Private eventsXML As String
    Private allDSEventsXML As String
    Private exceptionsXML As String
#End Region


#Region "Local Property Vars"

    ''' <summary>
    ''' Set only by initMode("manual"). When it is True, logMessage also echoes abbreviated
    ''' messages, and detail messages without a file name, to txtWatch.
    ''' </summary>
    Private manualMode As Boolean = False
    Private msLoggingKey As String = ""
    ''' <summary>
    ''' Sent by generateKeys and used in log file names. It also filters the folders node that
    ''' appendExFolder reads, through its applicationUserKey attribute.
    ''' </summary>
    Private mlUserKey As Long
    ''' <summary>
    ''' Filled by requestUsers from the companyKey attribute of response/folders after u.Decrypt and
    ''' CLng.
    ''' </summary>
    Private mlCompanyKey As Long
    ''' <summary>
    ''' Index passed to TimeZones.GetTimeZone, u.ToUTCTime and related calls whenever a Google date
    ''' is shifted. The constructor sets it, with a default of 35.
    ''' </summary>
    Private mlTimeZoneIndex As Long
    Private mlCMFolderKey As Long
    Private u As Support.Utilities = New Support.Utilities
    Private mbDebug As Boolean = False
    ''' <summary>
    ''' The constructor overwrites both values. msWebURL loses its scheme and is the endpoint given
    ''' to HTTPSend. msWebFullURL keeps the scheme and is sent as the server element by
    ''' generateKeys.
    ''' </summary>
    Private msWebURL As String = "localhost/dorlemex105"
    Private msWebFullURL As String = "localhost/dorlemex105"
    ''' <summary>
    ''' Passed to HTTPSend as the SSL flag. HTTPSend treats an empty string as False and the default
    ''' "80" as the port.
    ''' </summary>
    Private msWebSSL As String = ""
    Private msWebPort As String = "80"
    Private msSystemEmail As String = ""
    Private mbExSSL As Boolean = False
    Private msGoogleClientID As String = ""
    Private msGoogleClientSecret As String = ""
    Private msGoogleRedirectURI As String = ""
    ''' <summary>
    ''' OAuth inputs copied from the server response by initGoogleCred. getToken uses
    ''' msGoogleRefreshToken when it is non-empty; otherwise it exchanges msGoogleAccessCode for a
    ''' new token pair.
    ''' </summary>
    Private msGoogleAccessCode As String = ""
    Private msGoogleRefreshToken As String = ""
    ''' <summary>
    ''' Bearer token from the most recent getToken call. Every Google request builds its
    ''' Authorization header from this field right after calling getToken.
    ''' </summary>
    Private msGoogleAccessToken As String = ""
    Private msDORLEMEXUserID As String = ""
    Private this As Object
    ''' <summary>
    ''' writeToScreen appends to txtWatch and calls DoEvents late-bound on this. If either is
    ''' Nothing, the exception is caught in logMessage and the message goes to ErrorsGoogleSync.txt
    ''' instead.
    ''' </summary>
    Private txtWatch As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Compared with the level of each message in logMessage. It starts at abbreviated, and the
    ''' constructor replaces it.
    ''' </summary>
    Private miLoggingLevel As Integer = loggingLevel.abbreviated
    ''' <summary>
    ''' Shared by every page of getEvents. exDates maps a recurring parent id to a pipe-separated
    ''' list of excluded start times, and exUpdated is checked for an update time later than
    ''' Google's. Nothing here clears either map between folders.
    ''' </summary>
    Private exceptionList As GoogleSyncBase.EventExceptions = New GoogleSyncBase.EventExceptions
    Private mbInstallSiteDebug As Boolean = False
    Private mbGooglePerformanceLog As Boolean = False
    Private mlLoginAttempts As Integer
    ''' <summary>
    ''' When above zero, requestUsers asks for getSingleUser instead of getUsers, and buildRequest
    ''' adds a singleFolderKey element.
    ''' </summary>
    Private mlApplicationFolderKey As Long = 0
    Private gSync As GoogleSyncBase
    ''' <summary>
    ''' addContacts appends insert entries to addContactsXML, and batchContactsSend wraps and posts
    ''' them. batchContactsSend starts when any of the three strings is non-empty, but it includes
    ''' only addContactsXML in the feed.
    ''' </summary>
    Private addContactsXML As String = ""
    Private updateContactsXML As String = ""
    Private deleteContactsXML As String = ""
    ''' <summary>
    ''' Tracks one address group in updateContacts. createAddress sets it when it writes any
    ''' non-empty field, createFormattedAddress reads it, and updateContacts resets it to False
    ''' after each group.
    ''' </summary>
    Private updateFormattedAddress As Boolean = False
    Public inProcess As Boolean = False
    Private certPolicy As New CertAllPolicy
#End Region

    Public Sub New(webPublicSiteAddress As String, Optional applicationFolderKey As Long = 0, Optional loggingKey As String = "", Optional loggingLevel As Integer = 1, Optional timeZoneIndex As Integer = 35)
        msWebFullURL = webPublicSiteAddress
        ' Both Replace calls run on every address, so only those exact lower-case prefixes are
        ' removed. An address with no scheme is stored unchanged.
        msWebURL = webPublicSiteAddress.Replace("http://", "").Replace("https://", "")
        msLoggingKey = loggingKey
        miLoggingLevel = loggingLevel
        mlApplicationFolderKey = applicationFolderKey
        mlTimeZoneIndex = timeZoneIndex
    End Sub

    ''' <summary>
    ''' These three getters return the fragments exactly as getEvents, getContacts or a request
    ''' builder left them. They return empty strings after initRequestXML and before anything
    ''' appends.
    ''' </summary>
    Public Overrides Function getEventsXML() As String
        Return eventsXML
    End Function

    Public Overrides Function getAllDSEventsXML() As String
        Return allDSEventsXML
    End Function

    Public Overrides Function getExceptionXML() As String
        Return exceptionsXML
    End Function

#Region "Local Methods"
    ''' <summary>
    ''' Only "manual", in any letter case, has an effect. Any other mode leaves manualMode as it was
    ''' rather than setting it back to False.
    ''' </summary>
    Private Sub initMode(mode As String)
        Select Case mode.ToLower
            Case "manual"
                manualMode = True
        End Select
    End Sub

#End Region


    ''' <summary>
    ''' Builds year, zero-padded month and zero-padded day, joined by dateSep. When IncludeTime is
    ''' set, it adds "T", zero-padded hour and minute joined by timeSep, and a fixed seconds part.
    ''' For example, month 9, day 2, hour 7, minute 5 with "-" and ":" gives yyyy-09-02T07:05:00,
    ''' and the same date without time or separators gives yyyy0902. generateEventDetails uses both
    ''' forms for Google start, end and UNTIL values.
    ''' </summary>
    Public Function FormatICSDate(Value As Date, Optional IncludeTime As Boolean = True, Optional dateSep As String = "", Optional timeSep As String = "") As String
        Dim sVal As String = ""

        ' The 1/1/1900 value is treated as "no date", and the function returns an empty string for
        ' it. generateEventDetails passes #1/1/1900# to u.ToLocalTime, so that value can come back
        ' here.
        If Value <> CDate("1/1/1900") Then
            sVal = Value.Year & dateSep
            If Value.Month < 10 Then
                sVal += "0" & Value.Month & dateSep
            Else
                sVal += Value.Month & dateSep
            End If
            If Value.Day < 10 Then
                sVal += "0" & Value.Day
            Else
                sVal &= Value.Day
            End If

            ' The year is never padded, and no zone designator is added. Google receives the zone
            ' separately through the timeZone property.
            If IncludeTime Then
                sVal += "T"
                If Value.Hour < 10 Then
                    sVal += "0" & Value.Hour & timeSep
                Else
                    sVal += Value.Hour & timeSep
                End If

                If Value.Minute < 10 Then
                    sVal += "0" & Value.Minute & timeSep
                Else
                    sVal += Value.Minute & timeSep
                End If

                ' Seconds are always written as 00, so the seconds of Value are dropped.
                sVal += "00"
            End If
        End If

        'YYYYMMDDT000000
        Return sVal
    End Function


#Region "Requests"

    ''' <summary>
    ''' Runs the standard request sequence: validate the URL, clear the fragments, append action,
    ''' auth and version, build, then send. It returns True only when the reply parses and holds no
    ''' response/errors/error node. An empty reply, an error node, a bad URL or any exception gives
    ''' False, and the cause is logged.
    ''' </summary>
    Public Function ping() As Boolean
        Dim sResult As String = ""
        Dim alEvents As New ArrayList
        Dim hshEvent As New Hashtable
        Try
            ' validateConnection throws when msWebURL is blank. The general Catch below turns that
            ' into False.
            validateConnection()
            initRequestXML()
            generateAction("ping")
            generateAuth()
            generateVersion()

            logMessage("    STARTING - HTTPSend in ping", loggingLevel.detail)
            buildRequest()
            ' ping sends no keys or folders, so the request holds only action, auth and version.
            ' Port and SSL come from msWebPort and msWebSSL.
            sResult = HTTPSend(msWebURL, requestXML, msWebPort, msWebSSL)
            logMessage("    COMPLETED - HTTPSend in ping - response: " & sResult, loggingLevel.detail)

            logMessage("    Loading response XML", loggingLevel.detail)
            ' An empty reply is checked before LoadXml, because LoadXml would throw on an empty
            ' string and hide the connectivity cause.
            If sResult = "" Then
                logMessage("ERROR: ping -  the response variable is empty. Cannot proceed. Verify connectivity to server.", loggingLevel.errors)
                Return False
            End If
            ' A malformed reply raises XmlException, which the first Catch handles separately from
            ' other failures.
            responseXML.LoadXml(sResult)

            logMessage("    Response XML Loaded", loggingLevel.detail)

            ' The server reports refusal through response/errors/error. Only the first such node
            ' is logged, at abbreviated level.
            If responseXML.SelectSingleNode("response/errors/error") IsNot Nothing Then
                logMessage("    WARNING: " & responseXML.SelectSingleNode("response/errors/error").InnerText, loggingLevel.abbreviated)
                Return False
            End If

            Return True

        Catch ex As XmlException
            logMessage("ERROR XMLException - Method:ping Message: " & ex.Message, loggingLevel.errors)
            addError(ex.Message)
            Return False
        Catch ex As Exception
            logMessage("ERROR Exception - Method:ping Message: " & ex.Message, loggingLevel.errors)
            addError(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same request sequence as ping, with a different action. On success it keeps the
    ''' reply in responseXML for appendExFolder and takes msSystemEmail and mlCompanyKey from the
    ''' response/folders element. Every failure path returns False.
    ''' </summary>
    Private Function requestUsers() As Boolean
        Dim sResult As String = ""
        Dim alEvents As New ArrayList
        Dim hshEvent As New Hashtable
        Try
            validateConnection()
            initRequestXML()
            ' A positive mlApplicationFolderKey narrows the request to one user. buildRequest then
            ' adds the same key as singleFolderKey.
            If mlApplicationFolderKey > 0 Then
                generateAction("getSingleUser")
            Else
                generateAction("getUsers")
            End If

            generateAuth()
            generateVersion()
            logMessage("    STARTING - HTTPSend in requestUsers", loggingLevel.detail)
            buildRequest()
            sResult = HTTPSend(msWebURL, requestXML, msWebPort, msWebSSL)
            ' The third argument gives the reply its own log file, named with the user key and the
            ' current tick count, so each call writes a separate file when detail logging is on.
            logMessage("    COMPLETED - HTTPSend in requestUsers - response: " & sResult, loggingLevel.detail, "requestUsersXML_" & mlUserKey & "_" & Now.Ticks.ToString)

            logMessage("    Loading response XML", loggingLevel.detail)
            If sResult = "" Then
                logMessage("ERROR: requestUsers -  the response variable is empty. Cannot proceed. Verify connectivity to server.", loggingLevel.errors)
                Return False
            End If
            responseXML.LoadXml(sResult)

            logMessage("    Response XML Loaded", loggingLevel.detail)

            If responseXML.SelectSingleNode("response/errors/error") IsNot Nothing Then
                logMessage("    WARNING: " & responseXML.SelectSingleNode("response/errors/error").InnerText, loggingLevel.abbreviated)
                Return False
            End If
            ' Reads attributes from the first response/folders node. If that node is missing, the
            ' outcome depends on u.XMLGetAttrValue.
            msSystemEmail = u.XMLGetAttrValue(responseXML.SelectSingleNode("response/folders"), "systemEmail")
            ' CLng throws on a non-numeric result. That lands in the general Catch, so
            ' requestUsers returns False even though the reply itself was valid.
            mlCompanyKey = CLng(u.Decrypt(u.XMLGetAttrValue(responseXML.SelectSingleNode("response/folders"), "companyKey"), True, False))
            Return True

        Catch ex As XmlException
            logMessage("ERROR XMLException - Method:requestUsers Message: " & ex.Message, loggingLevel.errors)
            addError(ex.Message)
            Return False
        Catch ex As Exception
            logMessage("ERROR Exception - Method:requestUsers Message: " & ex.Message, loggingLevel.errors)
            addError(ex.Message)
            Return False
        End Try
    End Function

#End Region

#Region "XML Construction Methods"
    ''' <summary>
    ''' Every generate* helper and getEvents append with &amp;=, so this reset keeps one request's
    ''' pieces out of the next. It keeps the existing responseXML and settingsXML objects and
    ''' creates them only when they are Nothing.
    ''' </summary>
    Private Sub initRequestXML()
        logMessage("    STARTED - initRequestXML", loggingLevel.detail)
        foldersXML = ""
        eventsXML = ""
        requestXML = ""
        actionXML = ""
        authXML = ""
        keysXML = ""
        versionXML = ""
        folderXML = ""
        allDSEventsXML = ""
        exceptionsXML = ""
        ' settingsXML is also created at declaration, so this branch applies only if the field has
        ' been set to Nothing.
        If settingsXML Is Nothing Then
            settingsXML = New XmlDocument
        End If
        If responseXML Is Nothing Then
            responseXML = New XmlDocument
        End If
        logMessage("    COMPLETED - initRequestXML", loggingLevel.detail)
    End Sub

    ''' <summary>
    ''' Appends an action element with value inserted as given. Callers in this class pass fixed
    ''' words such as ping, getUsers and getSingleUser.
    ''' </summary>
    Private Sub generateAction(value As String)
        logMessage("    STARTING - generateAction - action: " & value, loggingLevel.detail)
        actionXML &= "<action>" & value & "</action>"
        logMessage("    COMPLETED - generateAction - action: " & value, loggingLevel.detail)
    End Sub

    ''' <summary>
    ''' Repeated calls without initRequestXML would add further authentication elements, because the
    ''' helper appends.
    ''' </summary>
    Private Sub generateAuth()
        logMessage("    STARTING - generateAuth ", loggingLevel.detail)
        authXML &= "<authentication>" & u.Encrypt(AUTH_KEY, True, False) & "</authentication>"
        logMessage("    COMPLETED - generateAuth ", loggingLevel.detail)
    End Sub

    ''' <summary>
    ''' Always writes userKey, companyKey and dorlemexUserID from the fields. The email, folder,
    ''' server and login-attempt elements are added only when both conditions below hold.
    ''' </summary>
    Private Sub generateKeys(Optional email As String = "")
        logMessage("    STARTING - generateKeys ", loggingLevel.detail)
        keysXML &= "<userKey>" & mlUserKey & "</userKey>"
        keysXML &= "<companyKey>" & mlCompanyKey & "</companyKey>"
        keysXML &= "<dorlemexUserID>" & msDORLEMEXUserID & "</dorlemexUserID>"

        ' And evaluates both sides. An email of Nothing would therefore throw on Length even when
        ' mlUserKey is zero; the default empty string avoids that.
        If email.Length > 0 And mlUserKey > 0 Then
            keysXML &= "<email>" & email & "</email>"
            keysXML &= "<applicationCMFolderKey>" & mlCMFolderKey & "</applicationCMFolderKey>"
            keysXML &= "<server>" & msWebFullURL & "</server>"
            keysXML &= "<loginAttempts>" & mlLoginAttempts & "</loginAttempts>"
        End If
        logMessage("    COMPLETED - generateKeys ", loggingLevel.detail)
    End Sub

    Private Sub generateVersion()
        logMessage("    STARTING - generateVersion ", loggingLevel.detail)
        versionXML &= "<requiredVersion>" & Assembly.GetExecutingAssembly().GetName.Version.ToString().Replace(".", "") & "</requiredVersion>"
        logMessage("    COMPLETED - generateVersion ", loggingLevel.detail)
    End Sub

    Private Function generateConnection(msURL As String) As String
        Return msURL & "/dataexchange"
    End Function


    ''' <summary>
    ''' Fixed order: action, auth, keys, version, optional singleFolderKey, then a folders block
    ''' when folderXML is non-empty, and finally value. events, allDSEvents and exceptions fragments
    ''' go inside that block, after the folder text. With no folderXML, they sit directly under the
    ''' request element.
    ''' </summary>
    Private Sub buildRequest(Optional value As String = "")
        logMessage("    STARTING - buildRequest ", loggingLevel.detail)
        requestXML = "<request>"
        requestXML &= actionXML
        requestXML &= authXML
        requestXML &= keysXML
        requestXML &= versionXML
        ' Repeats mlApplicationFolderKey, the same key that made requestUsers ask for a single
        ' user.
        If mlApplicationFolderKey > 0 Then
            requestXML &= "<singleFolderKey>" & mlApplicationFolderKey & "</singleFolderKey>"
        End If
        ' appendExFolder writes an opening folder and details but no closing folder tag. The
        ' closing tag below is what ends it, after the event and exception fragments have been
        ' placed inside it.
        If folderXML.Length > 0 Then
            requestXML &= "<folders>"
            requestXML &= folderXML
        End If
        requestXML &= eventsXML
        requestXML &= allDSEventsXML
        requestXML &= exceptionsXML
        ' Uses the same test as the opening branch, so the folders element and the closing tag are
        ' added only together.
        If folderXML.Length > 0 Then
            requestXML &= "</folder>"
            requestXML &= "</folders>"
        End If

        ' value lets a caller attach extra raw XML before the closing request tag. Nothing in this
        ' class passes one.
        requestXML &= value

        requestXML &= "</request>"

        logMessage("    COMPLETED - buildRequest ", loggingLevel.detail)
    End Sub

    ''' <summary>
    ''' Checks only that msWebURL is non-blank after trimming. The inner throw is caught by its own
    ''' Catch and replaced, so callers see "error validating connection object" and the original
    ''' reason appears only in the log.
    ''' </summary>
    Private Function validateConnection() As Boolean
        Try
            logMessage("    STARTING - validateConnection", loggingLevel.detail)
            If Len(msWebURL.Trim) < 1 Then
                logMessage("    ERROR: Web Url is required", loggingLevel.errors)
                Throw New Exception("COMMUNICATIONS: application url cannot be empty")
            End If
            logMessage("    COMPLETED - validateConnection", loggingLevel.detail)
            Return True
        Catch ex As Exception
            logMessage("    ERROR: Exception - " & ex.Message, loggingLevel.errors)
            ' Every failure, including the empty-URL case above, leaves this method as this
            ' generic exception. The method never returns False.
            Throw New Exception("COMMUNICATIONS: error validating connection object")
        End Try

    End Function

    ''' <summary>
    ''' Builds an element through the implicit function-name variable. For example, ("subject",
    ''' "Lunch", True) gives a subject element wrapping a CDATA section holding Lunch. Without CDATA
    ''' the value is inserted as given.
    ''' </summary>
    Private Function generateChildNode(elementName As String, Optional value As String = "", Optional useCData As Boolean = False) As String
        generateChildNode = "<" & elementName & ">"
        ' Comparing a Nothing string with "" is True in Visual Basic. A missing JSON property
        ' converted to Nothing therefore yields an empty element, not an exception.
        If value <> "" Then
            If useCData Then
                generateChildNode &= "<![CDATA["
                generateChildNode &= value
                generateChildNode &= "]]>"
            Else
                generateChildNode &= value
            End If
        End If
        generateChildNode &= "</" & elementName & ">"
    End Function

    ''' <summary>
    ''' Returns the InnerText of the first node matched by the XPath, using nsMgr when given.
    ''' override is returned when the element is Nothing, when there is no match, or when the match
    ''' has empty text. Without an override, those cases give "". updateContacts reads the CDATA
    ''' text of googleData through this method.
    ''' </summary>
    Public Function getNodeValue(ByVal xNode As XmlElement, ByVal sNodeName As String, Optional ByVal nsMgr As XmlNamespaceManager = Nothing, Optional ByVal override As Object = Nothing) As String
        Dim xResult As XmlNode

        If xNode Is Nothing Then
            If override Is Nothing Then
                Return ""
            Else
                Return override
            End If
        End If

        If nsMgr Is Nothing Then
            xResult = xNode.SelectSingleNode(sNodeName)
        Else
            xResult = xNode.SelectSingleNode(sNodeName, nsMgr)
        End If

        If xResult Is Nothing Then
            If override Is Nothing Then
                Return ""
            Else
                Return override
            End If
        Else
            ' Or evaluates both sides. With no override, an empty match still returns its empty
            ' InnerText, which is the same as "".
            If xResult.InnerText <> "" Or override Is Nothing Then
                Return xResult.InnerText
            Else
                Return override
            End If
        End If
    End Function

    ''' <summary>
    ''' Meant for XPaths ending in an attribute. It returns the matched node's Value, and an element
    ''' match has Value Nothing, which the comparison below treats as empty and turns into "".
    ''' getContacts relies on the "" result to stop paging when no next link exists.
    ''' </summary>
    Public Function getAttrValue(ByVal xNode As XmlElement, ByVal sNodeName As String, Optional ByVal nsMgr As XmlNamespaceManager = Nothing) As String
        Dim xResult As XmlNode

        If xNode Is Nothing Then
            Return ""
        End If

        If nsMgr Is Nothing Then
            xResult = xNode.SelectSingleNode(sNodeName)
        Else
            xResult = xNode.SelectSingleNode(sNodeName, nsMgr)
        End If

        If xResult Is Nothing Then
            Return ""
        Else
            ' Value is returned only when non-empty, so both a missing attribute and an empty
            ' attribute come back as "".
            If xResult.Value <> "" Then
                Return xResult.Value
            Else
                Return ""
            End If
        End If
    End Function

    Private Sub clearErrors()

    End Sub

    Private Sub addError(value As String)

    End Sub

#End Region

#Region "Support Methods"
    ''' <summary>
    ''' Maps folder type names to the numbers sent in folderType, ignoring case. For example,
    ''' "tCalendar" gives 2, which is the type appendFolder writes, and any unknown name gives 0.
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
    ''' An empty input gives Nothing, which for a Date is DateTime.MinValue. Any other text goes
    ''' through CDate, which uses the current culture and throws on text it cannot parse.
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
    ''' The new value wins unless it is empty. The first test already covers Nothing, because a
    ''' Nothing string equals "" in Visual Basic.
    ''' </summary>
    Private Function overrideExistingStr(ByVal newValue As String, ByVal currentValue As String) As String
        If newValue = "" Or newValue Is Nothing Then
            Return currentValue
        Else
            Return newValue
        End If
    End Function


#End Region

#Region "Get Google Authentication Credentials"
    ''' <summary>
    ''' Chooses the OAuth grant from the stored state. With a refresh token it requests a new access
    ''' token; otherwise it exchanges the access code and keeps the refresh token it receives. The
    ''' access_token from either reply becomes msGoogleAccessToken. Every Google call runs this
    ''' first, so each Google request costs an extra token round trip.
    ''' </summary>
    Private Sub getToken()

        Dim aoResult As ASObject

        ' The refresh token comes from initGoogleCred or from an earlier exchange in this object,
        ' so after the first code exchange, later calls use the refresh grant.
        If msGoogleRefreshToken.Length > 0 Then
            aoResult = getAccessToken()
        Else
            aoResult = getRefreshToken()
            msGoogleRefreshToken = aoResult("refresh_token")
        End If
        If aoResult Is Nothing Then
            Throw (New Exception("100 - oauth response is nothing ... can't get access token"))
        End If

        ' A reply without access_token, such as a token error reply, raises exception 101, which
        ' stops the calling Google operation.
        If aoResult("access_token") IsNot Nothing Then
            msGoogleAccessToken = aoResult("access_token")
        Else
            Throw (New Exception("101 - Can't get access token"))
        End If

    End Sub

    ''' <summary>
    ''' Builds a form body for the authorization_code grant from the stored access code, client id,
    ''' secret and redirect URI. It posts the body to the token endpoint over SSL on port 443 and
    ''' returns the JSON reply deserialized into an ASObject.
    ''' </summary>
    Private Function getRefreshToken() As ASObject
        Dim body As String = "code=" & msGoogleAccessCode & "&"
        body &= "client_id=" & msGoogleClientID & "&"
        body &= "client_secret=" & msGoogleClientSecret & "&"
        body &= "redirect_uri=" & msGoogleRedirectURI & "&"
        body &= "grant_type=authorization_code"

        Dim aoDeserializer As WJsonSerializer
        Dim sResult As String = MS_HTTPPost("accounts.google.com", body, "/o/oauth2/token", 443, True)

        aoDeserializer = New WJsonSerializer

        Return aoDeserializer.DeserializeObject(sResult)

    End Function

    ''' <summary>
    ''' Same as getRefreshToken, but uses the refresh_token grant. getToken reads only access_token
    ''' from its reply.
    ''' </summary>
    Private Function getAccessToken() As ASObject
        Dim body As String = "client_id=" & msGoogleClientID & "&"
        body &= "client_secret=" & msGoogleClientSecret & "&"
        body &= "refresh_token=" & msGoogleRefreshToken & "&"
        body &= "grant_type=refresh_token"
        Dim aoDeserializer As WJsonSerializer
        Dim sResult As String = MS_HTTPPost("accounts.google.com", body, "/o/oauth2/token", 443, True)
        aoDeserializer = New WJsonSerializer

        Return aoDeserializer.DeserializeObject(sResult)

    End Function

    Private Function MS_HTTPPost(server As String, body As String, Optional page As String = "/services/utilities.aspx",
                                        Optional Port As Int16 = 80, Optional UseSSL As Boolean = False) As String
        Dim prot, port_str As String
        port_str = ""

        If UseSSL = True Then
            prot = "https://"
        Else
            prot = "http://"
        End If

        ' Port is an Int16, so the port values passed here must fit a 16-bit signed range.
        If Port <> 80 Then port_str = ":" & Port.ToString

        Return httpPostXML(prot & server & port_str & page, body, 180000, "POST")

    End Function

#End Region

#Region "Calendar Sync Methods"

    ''' <summary>
    ''' Reads the user's calendar list from Google and appends one folder element per calendar to
    ''' folderXML. Without a stored refresh token it first exchanges the access code and saves the
    ''' new refresh token on the folder record. Missing tokens end the method quietly, and other
    ''' errors are logged and swallowed.
    ''' </summary>
    Public Overrides Sub getGoogleFolders()
        Dim sBody As String = ""
        Dim sParameters As String = ""
        Dim sConid, sAuth, sCalendarList As String
        Dim aoResult As New ASObject
        Dim aoCalendars As ASObject
        Dim sRefreshToken As String = ""
        Dim aoDeserializer As WJsonSerializer
        Dim i As Integer

        If u Is Nothing Then u = New Support.Utilities
        logMessage("    STARTING - getGoogleFolders", loggingLevel.detail)
        Try
            ' An empty refresh token means this is the first authorization, so the one-time access
            ' code is exchanged here.
            If msGoogleRefreshToken.Length = 0 Then
                aoResult = getRefreshToken()
                If aoResult Is Nothing OrElse aoResult("refresh_token") Is Nothing Then
                    Return
                End If
                sRefreshToken = aoResult("refresh_token")
                msGoogleRefreshToken = sRefreshToken
                d.RemoveParameters()
                ' Single quotes in the token are doubled so that the value stays inside the quoted
                ' SQL literal. The row is chosen by mlCMFolderKey.
                d.ExecNonQuery(CommandType.Text, "UPDATE tCMFolder SET GoogleRefreshToken = '" & Replace(CStr(aoResult("refresh_token")), "'", "''") & "' WHERE CMFolderKey = " & mlCMFolderKey)
            Else
                aoResult = getAccessToken()
                If aoResult Is Nothing Then
                    Return
                End If
            End If

            sConid = "key=" & aoResult("access_token")
            sAuth = "Authorization: Bearer " & aoResult("access_token")
            ' The bearer header comes from the token reply of this method directly, not from
            ' msGoogleAccessToken, because this path does not call getToken.
            sCalendarList = HTTPService.Send("https://www.googleapis.com/calendar/v3/users/me/calendarList", "", HTTPService.HTTPMethod.HTTP_GET, "application/x-www-form-urlencoded", sAuth, False, "", "", False)
            aoDeserializer = New WJsonSerializer
            aoCalendars = aoDeserializer.DeserializeObject(sCalendarList)

            ' An empty items list adds no folders. A reply without items makes the indexing throw,
            ' and the Catch logs it.
            For i = 0 To aoCalendars("items").length - 1
                folderXML &= appendFolder(aoCalendars("items")(i), CInt(mlUserKey))
            Next
        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION (getGoogleFolders): " & ex.Message, loggingLevel.errors)
        End Try
        logMessage("    COMPLETED - getGoogleFolders", loggingLevel.detail)
    End Sub

    ''' <summary>
    ''' Writes a folder element with the calendar summary as name, the calendar id as permanentURL
    ''' and the fixed type tCalendar. On any failure it returns "", so that calendar is left out
    ''' rather than aborting the list.
    ''' </summary>
    Private Function appendFolder(folder As ASObject, userKey As Integer) As String
        Dim oResult As String
        Dim sResult As String
        Try
            logMessage("      STARTING - appendFolder", loggingLevel.detail)
            sResult = "<folder>"
            sResult &= generateChildNode("name", folder("summary"))
            sResult &= generateChildNode("permanentURL", folder("id"))
            sResult &= generateChildNode("type", "tCalendar")
            sResult &= "</folder>"
            logMessage("        folderXML: " & sResult, loggingLevel.detail, mlUserKey & "_appendFolderXML_" & Now.Ticks)
            logMessage("      COMPLETED - appendFolder", loggingLevel.detail)
            oResult = sResult
        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION (appendFolder): " & ex.Message, loggingLevel.errors)
            oResult = ""
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Replaces folderXML, without appending, with an open folder element and its details. User id,
    ''' password and application user key come from the requestUsers reply; the folder fields come
    ''' from the given folder node. The folder tag is left open for buildRequest to close. Failures
    ''' are logged and leave whatever text was built before the error.
    ''' </summary>
    Private Sub appendExFolder(ByRef folder As XmlNode)
        Try
            logMessage("      STARTED - appendExFolder", loggingLevel.detail)
            ' Plain assignment, unlike the other builders, so each call discards any previously
            ' queued folder text.
            folderXML = "<folder>"
            folderXML &= "<details>"
            ' Selects the folders node whose applicationUserKey equals mlUserKey. If none matches,
            ' SelectSingleNode returns Nothing and InnerText throws into the Catch.
            folderXML &= generateChildNode("applicationUserKey", responseXML.SelectSingleNode("response/folders[@applicationUserKey='" & mlUserKey & "']/@applicationUserKey").InnerText, True)
            folderXML &= generateChildNode("userId", responseXML.SelectSingleNode("response/folders[@applicationUserKey='" & mlUserKey & "']/folder/@userID").InnerText, True)
            folderXML &= generateChildNode("password", responseXML.SelectSingleNode("response/folders[@applicationUserKey='" & mlUserKey & "']/folder/@password").InnerText, True)
            ' The folder's type name is sent as the number from dbFolderType, so an unknown type
            ' is sent as 0.
            folderXML &= generateChildNode("folderType", CStr(dbFolderType(folder.SelectSingleNode("folderType").InnerText)), True)
            folderXML &= generateChildNode("applicationCMFolderKey", folder.SelectSingleNode("applicationCMFolderKey").InnerText, True)
            folderXML &= generateChildNode("folderName", folder.SelectSingleNode("folderName").InnerText, True)
            folderXML &= generateChildNode("folderID", folder.SelectSingleNode("folderID").InnerText, True)
            folderXML &= generateChildNode("syncDirection", folder.SelectSingleNode("syncDirection").InnerText, True)
            folderXML &= generateChildNode("syncFolderKey", folder.SelectSingleNode("syncFolderKey").InnerText, True)
            folderXML &= generateChildNode("lastSync", folder.SelectSingleNode("lastSync").InnerText, True)
            folderXML &= "</details>"
            If mbDebug = False Then
                ' The password is masked before logging. The non-greedy pattern with Singleline
                ' stops at the first closing password tag, even across line breaks. Nothing is
                ' logged at all when mbDebug is True.
                logMessage("        folderXML: " & Regex.Replace(folderXML, "<password>.*?</password>", "<password>***</password>", RegexOptions.Singleline), loggingLevel.detail, mlUserKey & "_appendEXFolderXML_" & Now.Ticks)
            End If
            logMessage("      COMPLETED - appendExFolder", loggingLevel.detail)
        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION (appendExFolder): " & ex.Message, loggingLevel.errors)
        End Try
    End Sub

    ''' <summary>
    ''' Copies five OAuth attributes from the server element into the Google fields. A missing
    ''' attribute makes InnerText throw. Values assigned before that point stay set, and
    ''' mbSuccessfulLogin is cleared.
    ''' </summary>
    Public Overrides Sub initGoogleCred(responseElement As XmlNode)
        Try
            msGoogleAccessCode = responseElement.SelectSingleNode("@accessCode").InnerText
            msGoogleClientID = responseElement.SelectSingleNode("@clientID").InnerText
            msGoogleClientSecret = responseElement.SelectSingleNode("@clientSecret").InnerText
            msGoogleRedirectURI = responseElement.SelectSingleNode("@redirectURI").InnerText
            msGoogleRefreshToken = responseElement.SelectSingleNode("@refreshToken").InnerText
        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION: InitExCred " & ex.Message, loggingLevel.errors)
            ' Clearing this flag is the only failure signal from this method; no exception reaches
            ' the caller.
            mbSuccessfulLogin = False
        End Try
    End Sub

    ''' <summary>
    ''' Reads one page of a calendar and recurses for the next, sharing all fragment fields. A first
    ''' pass records cancelled series instances in exceptionList before the second pass, so parents
    ''' read in the second pass already carry their exception dates. The second pass adds changed
    ''' events, exception entries and a checkForDelete for each live event. Errors are rethrown.
    ''' </summary>
    Public Overrides Sub getEvents(folder As XmlNode, Optional pageToken As String = "")
        Dim bHasEvents As Boolean = False
        Dim dtLastSync As Date
        Dim aoEvents As ASObject
        Dim oEvent As Object
        Dim i As Integer
        Dim gEvent As Object
        Dim j As Integer
        Dim entity As EntityCheck
        Try
            logMessage("    STARTING - getEvents", loggingLevel.detail)
            ' With no recorded last sync, events updated in the last three months count as
            ' changed. Now is local time, and it is compared below with UTC update stamps.
            If folder.SelectSingleNode("lastSync").InnerText = "" Then
                dtLastSync = Now.AddMonths(-3)
            Else
                dtLastSync = CDate(folder.SelectSingleNode("lastSync").InnerText)
            End If

            aoEvents = getEventsSend(folder, pageToken)
            System.Diagnostics.Debug.Print("------- Events -------")

            ' First pass: only cancelled items that have originalStartTime, meaning single
            ' instances removed from a series, become exception dates.
            For i = 0 To aoEvents("items").length - 1
                oEvent = aoEvents("items")(i)
                ' Contains is a substring test on the status string, so any status containing the
                ' text counts as cancelled.
                If oEvent("status").Contains("cancelled") Then
                    If oEvent("originalStartTime") IsNot Nothing Then
                        createExceptionPipe(oEvent)
                    End If
                End If
            Next

            ' Second pass over the same items. Cancelled items are skipped entirely, so they
            ' produce no event and no checkForDelete.
            For j = 0 To aoEvents("items").length - 1
                gEvent = aoEvents("items")(j)
                If Not gEvent("status").Contains("cancelled") Then
                    ' An event counts as changed when Google's update time is after lastSync, or
                    ' when exceptionList records a later update for its id. Or evaluates both
                    ' conditions.
                    If CDate(gEvent("updated")).ToUniversalTime > dtLastSync Or CDate(exceptionList.exUpdated(gEvent("id"))) > CDate(gEvent("updated")).ToUniversalTime Then
                        logMessage(aoEvents("items")(j)("id"), loggingLevel.detail)
                        eventsXML &= appendEvent(aoEvents("items")(j), folder)
                        bHasEvents = True
                    End If

                    ' An underscore in the id is treated as marking an instance of a series, and
                    ' its parent id is recurringEventId. The parent's dates are recorded and an
                    ' exception entry is emitted only the first time that parent is seen.
                    If gEvent("id").ToString().Contains("_") Then
                        If exceptionList.exDates(gEvent("recurringEventId")) Is Nothing Then
                            createExceptionPipe(gEvent)
                            exceptionsXML &= appendExceptionEvents(gEvent, True)
                        End If
                    Else
                        ' A series parent that already has recorded exception dates gets an
                        ' exception entry under its own id.
                        If exceptionList.exDates(gEvent("id")) IsNot Nothing Then
                            exceptionsXML &= appendExceptionEvents(gEvent, False)
                        End If
                    End If

                    ' A checkForDelete is written for every live event, changed or not, so
                    ' allDSEventsXML lists every event id on every page.
                    entity = New EntityCheck
                    entity.lastModified = CDate(gEvent("updated")).ToUniversalTime
                    entity.permanentURL = gEvent("id")
                    allDSEventsXML &= appendCheckForDeletes(entity)
                End If
            Next

            ' Recursion handles paging. Each page re-reads lastSync and fetches with a fresh
            ' token, and its fragments are appended after the current page's.
            If aoEvents("nextPageToken") IsNot Nothing Then
                getEvents(folder, aoEvents("nextPageToken"))
            End If

            ' Runs after the recursive call returns, so each page logs its own item count, the
            ' deepest page first.
            logMessage("          - GetEvents ... Number of Records: " & aoEvents("items").length, loggingLevel.abbreviated)
        Catch ex As Exception
            logMessage("      ERROR - in getEvents ... " & ex.Message, loggingLevel.errors)
            Throw New Exception(" ERROR - in getEvents ...  " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' GETs the events of the calendar named by folderID, adding pageToken when given, and returns
    ''' the deserialized JSON. With no page token sParameters stays Nothing, which adds nothing to
    ''' the URL.
    ''' </summary>
    Private Function getEventsSend(folder As XmlElement, pageToken As String) As ASObject
        Dim sCalendarID, sAuth As String
        Dim aoDeserializer As WJsonSerializer
        Dim sParameters As String
        ' The token is appended as given, without URL encoding.
        If pageToken.Length > 0 Then sParameters = "?pageToken=" & pageToken
        getToken()
        sAuth = "Authorization: Bearer " & msGoogleAccessToken
        sCalendarID = folder.SelectSingleNode("folderID").InnerText
        Dim sResult As String = HTTPService.Send("https://www.googleapis.com/calendar/v3/calendars/" & sCalendarID & "/events" & sParameters, "", HTTPService.HTTPMethod.HTTP_GET, "application/x-www-form-urlencoded", sAuth, False, "", "", False)
        aoDeserializer = New WJsonSerializer
        Return aoDeserializer.DeserializeObject(sResult)
    End Function

    ''' <summary>
    ''' Appends one original start time to the exception list of the item's parent series. Entries
    ''' are separated by pipes, so two exceptions produce "t1|t2". All-day dates are shifted by the
    ''' negated offset of the configured zone; timed starts go through u.ToUTCTime.
    ''' </summary>
    Private Sub createExceptionPipe(ByRef gEvent As ASObject)
        ' The separator is added only when the list already has text, so the first entry has no
        ' leading pipe.
        If exceptionList.exDates(gEvent("recurringEventId")) <> "" Then
            exceptionList.exDates(gEvent("recurringEventId")) &= "|"
        End If

        ' Only the Hours part of the offset is used. A standard offset of -5 hours moves midnight
        ' to 05:00, while a 5:30 offset contributes 5 hours.
        If gEvent("originalStartTime")("date") IsNot Nothing Then
            If TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).IsDaylightSavingTime(CDate(gEvent("originalStartTime")("date"))) Then
                exceptionList.exDates(gEvent("recurringEventId")) &= CDate(gEvent("originalStartTime")("date")).AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).DaylightOffset.Hours * -1).ToString
            Else
                exceptionList.exDates(gEvent("recurringEventId")) &= CDate(gEvent("originalStartTime")("date")).AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).StandardOffset.Hours * -1).ToString
            End If
        Else
            ' Timed starts are converted with the zone index, not by the hour arithmetic used for
            ' all-day dates.
            exceptionList.exDates(gEvent("recurringEventId")) &= u.ToUTCTime(CDate(gEvent("originalStartTime")("dateTime")), CInt(mlTimeZoneIndex))
        End If
    End Sub

    ''' <summary>
    ''' Turns one Google event into an event element. Non-recurring timed events are converted with
    ''' ToUniversalTime, while all-day and recurring ones are shifted by the configured zone's
    ''' offset. It adds the raw RRULE, instance detection, reminder, privacy and busy status. Any
    ''' exception returns "", so the event is left out of eventsXML.
    ''' </summary>
    Private Function appendEvent(gEvent As Object, folder As XmlNode) As String
        Dim oResult As String
        Dim bDone As Boolean
        Dim sResult As String
        Dim dtInstance As Date
        Dim arrID() As String
        Dim bAllDay, bIsInstance As Boolean
        Dim iRecurring As Integer
        Dim lReminder As Long
        Dim oCalendar As iCalendar
        Dim sRule As String
        Dim oReader As TextReader
        Dim sEvent As String
        Dim sTimeZone As String
        Try
            logMessage("      STARTING - appendEvent v3", loggingLevel.detail)
            bDone = False
            bAllDay = False
            sResult = "<event>"

            ' Google gives all-day events a start date and timed events a start dateTime, so the
            ' presence of date decides bAllDay.
            If gEvent("start")("date") IsNot Nothing Then bAllDay = True

            ' Non-recurring events need no rule, so only their flag and dates are written here.
            If gEvent("recurrence") Is Nothing Then
                sResult &= generateChildNode("allDayEvent", CStr(bAllDay), True)
                If bAllDay Then
                    If TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).IsDaylightSavingTime(CDate(gEvent("start")("date"))) Then
                        sResult &= generateChildNode("startDate", CStr(CDate(gEvent("start")("date")).AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).DaylightOffset.Hours * -1)), True)
                        ' The end date of an all-day event is the following day, so one minute is
                        ' subtracted after the shift, putting the end at 23:59 of the last day
                        ' before shifting.
                        sResult &= generateChildNode("endDate", CStr(CDate(gEvent("end")("date")).AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).DaylightOffset.Hours * -1).AddMinutes(-1)), True)
                    Else
                        sResult &= generateChildNode("startDate", CStr(CDate(gEvent("start")("date")).AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).StandardOffset.Hours * -1)), True)
                        sResult &= generateChildNode("endDate", CStr(CDate(gEvent("end")("date")).AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).StandardOffset.Hours * -1).AddMinutes(-1)), True)
                    End If
                Else
                    ' Uses the local zone of the machine running this code, unlike the recurring
                    ' branch, which uses mlTimeZoneIndex.
                    sResult &= generateChildNode("startDate", CStr(CDate(gEvent("start")("dateTime")).ToUniversalTime), True)
                    sResult &= generateChildNode("endDate", CStr(CDate(gEvent("end")("dateTime")).ToUniversalTime), True)
                End If
            Else
                ' An empty recurrence array writes no flag, dates or rule. Only the common fields
                ' below follow.
                If gEvent("recurrence").Length > 0 Then
                    oReader = New StringReader("BEGIN:VCALENDAR" & vbCrLf & "BEGIN:VEVENT" & vbCrLf & gEvent("recurrence")(0).ToString & vbCrLf & "END:VEVENT" & vbCrLf & "END:VCALENDAR")
                    Try
                        ' The first rule line is wrapped in a minimal calendar and parsed. The
                        ' parsed calendar is not used afterwards, so the parse works as a check: a
                        ' second failure reaches the outer Catch and drops the event.
                        oCalendar = iCalendar.LoadFromStream(oReader)
                    Catch exParse As Exception
                        ' Retry path: the VTIMEZONE block is split off, trailing semicolons before
                        ' line breaks are removed, and the event and zone are reassembled in
                        ' separate components. With no VTIMEZONE, IndexOf returns -1 and Substring
                        ' throws.
                        sEvent = gEvent("recurrence")(0).ToString.Substring(0, gEvent("recurrence")(0).ToString.IndexOf("BEGIN:VTIMEZONE"))
                        sEvent = sEvent.Replace(";" & vbCrLf, vbCrLf)
                        sTimeZone = gEvent("recurrence")(0).ToString.Substring(gEvent("recurrence")(0).ToString.IndexOf("BEGIN:VTIMEZONE"), gEvent("recurrence")(0).Length - gEvent("recurrence")(0).ToString.IndexOf("BEGIN:VTIMEZONE"))
                        oReader = New StringReader("BEGIN:VCALENDAR" & vbCrLf & "BEGIN:VEVENT" & vbCrLf & sEvent & vbCrLf & "END:VEVENT" & vbCrLf & sTimeZone & vbCrLf & "END:VCALENDAR")
                        oCalendar = iCalendar.LoadFromStream(oReader)
                    End Try

                    ' Recurring events get their own flag and isRecurring here, in the rule
                    ' branch, before the shared fields.
                    sResult &= generateChildNode("allDayEvent", CStr(bAllDay), True)
                    sResult &= generateChildNode("isRecurring", "True", True)

                    If bAllDay Then
                        If TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).IsDaylightSavingTime(CDate(gEvent("start")("date"))) Then
                            sResult &= generateChildNode("startDate", CStr(CDate(gEvent("start")("date")).AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).DaylightOffset.Hours * -1)), True)
                            sResult &= generateChildNode("endDate", CStr(CDate(gEvent("end")("date")).AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).DaylightOffset.Hours * -1).AddMinutes(-1)), True)
                        Else
                            sResult &= generateChildNode("startDate", CStr(CDate(gEvent("start")("date")).AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).StandardOffset.Hours * -1)), True)
                            sResult &= generateChildNode("endDate", CStr(CDate(gEvent("end")("date")).AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).StandardOffset.Hours * -1).AddMinutes(-1)), True)
                        End If
                    Else
                        ' Recurring timed events use the configured zone's daylight or standard
                        ' hours, chosen by the event's own start date.
                        If TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).IsDaylightSavingTime(CDate(gEvent("start")("dateTime"))) Then
                            sResult &= generateChildNode("startDate", CStr(CDate(gEvent("start")("dateTime")).AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).DaylightOffset.Hours * -1)), True)
                            sResult &= generateChildNode("endDate", CStr(CDate(gEvent("end")("dateTime")).AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).DaylightOffset.Hours * -1)), True)
                        Else
                            sResult &= generateChildNode("startDate", CStr(CDate(gEvent("start")("dateTime")).AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).StandardOffset.Hours * -1)), True)
                            sResult &= generateChildNode("endDate", CStr(CDate(gEvent("end")("dateTime")).AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).StandardOffset.Hours * -1)), True)
                        End If
                    End If

                    sResult &= "<recurrenceRules>"
                    ' Takes everything after "RRULE:" to the end of the first recurrence line. For
                    ' example, "RRULE:FREQ=WEEKLY;BYDAY=MO" yields "FREQ=WEEKLY;BYDAY=MO".
                    sRule = gEvent("recurrence")(0).Substring(gEvent("recurrence")(0).IndexOf("RRULE:") + 6, gEvent("recurrence")(0).Length - (gEvent("recurrence")(0).IndexOf("RRULE:") + 6))
                    ' When zone text follows the rule, the cut also removes the character just
                    ' before BEGIN:VTIMEZONE, normally the line break.
                    If sRule.Contains("BEGIN:VTIMEZONE") Then sRule = sRule.Substring(0, sRule.IndexOf("BEGIN:VTIMEZONE") - 1)
                    sResult &= generateChildNode("recurrenceRule", sRule, True)
                    sResult &= "</recurrenceRules>"
                End If
            End If

            sResult &= generateChildNode("body", gEvent("description"), True)
            sResult &= generateChildNode("dateCreated", CStr(CDate(gEvent("created")).ToUniversalTime), True)
            ' A later update time recorded in exceptionList wins, so a parent whose instance
            ' changed is reported as modified when that change happened.
            If CDate(exceptionList.exUpdated(gEvent("id"))) > CDate(gEvent("updated")).ToUniversalTime Then
                sResult &= generateChildNode("lastModified", CStr(CDate(exceptionList.exUpdated(gEvent("id")))), True)
            Else
                sResult &= generateChildNode("lastModified", CStr(CDate(gEvent("updated")).ToUniversalTime), True)
            End If
            sResult &= generateChildNode("location", gEvent("location"), True)
            sResult &= generateChildNode("subject", gEvent("summary"), True)
            sResult &= generateChildNode("uid", gEvent("iCalUID"), True)

            ' The suffix after the last underscore identifies an instance: 8 characters such as
            ' yyyymmdd for all-day instances, 16 for date-time stamps. Other suffix lengths, or
            ' ids without an underscore, are not instances.
            arrID = gEvent("id").Split("_")
            bIsInstance = False
            If arrID.Length > 1 Then
                ' Or evaluates both lengths. A suffix of any other length leaves bIsInstance False
                ' and writes no deletedExceptions.
                If arrID(arrID.Length - 1).ToString.Length = 8 Or arrID(arrID.Length - 1).ToString.Length = 16 Then
                    Try
                        If bAllDay Then
                            dtInstance = New Date(CInt(arrID(arrID.Length - 1).Substring(0, 4)), CInt(arrID(arrID.Length - 1).Substring(4, 2)), CInt(arrID(arrID.Length - 1).Substring(6, 2)))
                        Else
                            ' Timed instances use originalStartTime, shifted by daylight or
                            ' standard hours chosen from the event's current start, not from the
                            ' original one.
                            dtInstance = CDate(gEvent("originalStartTime")("dateTime"))
                            If TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).IsDaylightSavingTime(CDate(gEvent("start")("dateTime"))) Then
                                dtInstance = dtInstance.AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).DaylightOffset.Hours * -1)
                            Else
                                dtInstance = dtInstance.AddHours(TimeZones.GetTimeZone(CInt(mlTimeZoneIndex)).StandardOffset.Hours * -1)
                            End If
                        End If
                        bIsInstance = True
                    Catch exDate As Exception
                        bIsInstance = False
                    End Try
                End If
            Else
                ' Only series parents, whose ids have no underscore, can carry deletedExceptions,
                ' taken from the pipe list built by createExceptionPipe.
                If exceptionList.exDates.Count > 0 Then
                    If exceptionList.exDates.Contains(gEvent("id")) Then
                        sResult &= generateChildNode("deletedExceptions", exceptionList.exDates(gEvent("id")), True)
                    End If
                End If
            End If

            ' Instances get instanceType 3 and a recurrenceID from their original start.
            ' Everything else gets instanceType 1 and an empty recurrenceID. addEvents uses the
            ' same value 3 to route incoming exceptions.
            If bIsInstance Then
                If gEvent("originalStartTime")("date") IsNot Nothing Then
                    ' A date-only original start parses to midnight and is converted with
                    ' ToUniversalTime, so it depends on the local zone of the machine.
                    If CDate(gEvent("originalStartTime")("date")).Hour = 0 And CDate(gEvent("originalStartTime")("date")).Minute = 0 Then
                        sResult &= generateChildNode("recurrenceID", CDate(gEvent("originalStartTime")("date")).ToUniversalTime.ToString, True)
                    Else
                        sResult &= generateChildNode("recurrenceID", gEvent("originalStartTime")("date"), True)
                    End If
                Else
                    sResult &= generateChildNode("recurrenceID", CStr(u.ToUTCTime(CDate(gEvent("originalStartTime")("dateTime")), CInt(mlTimeZoneIndex))), True)
                End If
                ' Uses the same numeric code that addEvents tests for incoming exception
                ' instances.
                sResult &= generateChildNode("instanceType", CStr(3), True)
            Else
                sResult &= generateChildNode("instanceType", CStr(1), True)
                sResult &= generateChildNode("recurrenceID", "", False)
            End If

            sResult &= generateChildNode("id", gEvent("id").ToString, True)

            If gEvent("recurrence") Is Nothing Then
                iRecurring = 0
            Else
                iRecurring = 1
            End If
            sResult &= generateChildNode("isRecurring", CStr(iRecurring), True)

            ' With useDefault set, the offset stays 0, the default of lReminder. With overrides,
            ' the last popup entry wins. For example, email 10 then popup 15 gives 15, and email
            ' entries are ignored.
            If gEvent("reminders")("useDefault") Then
            ElseIf gEvent("reminders")("overrides") IsNot Nothing Then
                lReminder = 0
                For Each oOverride As Object In gEvent("reminders")("overrides")
                    If oOverride("method") = "popup" Then lReminder = CLng(oOverride("minutes"))
                Next
            Else
                lReminder = 0
            End If
            sResult &= generateChildNode("reminderOffset", CStr(lReminder), True)

            ' Only Google's "private" visibility maps to 1; every other value maps to 0.
            If gEvent("visibility") = "private" Then
                sResult &= generateChildNode("isPrivate", "1", True)
            Else
                sResult &= generateChildNode("isPrivate", "0", True)
            End If

            ' Transparent, meaning the event shows as free, maps to busyStatus 2 and anything else
            ' maps to 3. generateEventDetails sets transparent whenever showTimeAs is neither 3
            ' nor 4.
            If gEvent("transparency") = "transparent" Then
                sResult &= generateChildNode("busyStatus", "2", True)
            Else
                sResult &= generateChildNode("busyStatus", "3", True)
            End If

            sResult &= "</event>"
            oResult = sResult
        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION (appendEvent v3): " & ex.Message, loggingLevel.errors)
            oResult = ""
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Creates each event under response/folder/add on Google and writes the new Google id and
    ''' iCalUID back into the same element. Routing exceptions read a parent's dataStoreItemID from
    ''' this document, so a parent must come before its exceptions. A failure is logged for that
    ''' element and the loop continues.
    ''' </summary>
    Public Overrides Sub addEvents(responseItemsXML As XmlDocument)
        Dim aoExisting As ASObject
        Dim sEventID As String
        Dim sCalendarID As String
        Dim aoDeserializer As WJsonSerializer = Nothing
        logMessage("    STARTING - addEvents", loggingLevel.detail)
        Dim aoResult As ASObject
        For Each eventElement As XmlElement In responseItemsXML.SelectNodes("response/folder/add/event")
            Try
                logMessage("      eventElement: " & eventElement.OuterXml, loggingLevel.detail, mlUserKey & "_addEvents_eventElement_" & Now.Ticks)
                If aoDeserializer Is Nothing Then aoDeserializer = New WJsonSerializer
                ' The calendar id always comes from the first folder's details, so every added
                ' event goes to that one calendar.
                sCalendarID = responseItemsXML.SelectSingleNode("response/folder/details/folderID").InnerText
                ' The string InnerText is compared with the integer 3 through Visual Basic
                ' conversion. A non-numeric value throws, and the element is logged and skipped.
                If eventElement.SelectSingleNode("instanceType").InnerText = 3 Then
                    aoResult = addEventExceptions(responseItemsXML, eventElement, sCalendarID)
                Else
                    aoResult = addEventsSend(eventElement, aoExisting, sCalendarID, sEventID)
                End If
                ' When addEventExceptions returns Nothing, as after a deletion or when no instance
                ' matches, this indexing throws. The element is then logged as an error and left
                ' unchanged.
                eventElement.SelectSingleNode("dataStoreItemID").InnerText = aoResult("id")
                eventElement.SelectSingleNode("googleUID").InnerText = aoResult("iCalUID")
                logMessage("    COMPLETED - addEvents" & vbNewLine, loggingLevel.detail)
            Catch ex As Exception
                logMessage("********** ERROR EXCEPTION: (addEvents v3) " & ex.Message, loggingLevel.errors)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Builds a new event from the element and POSTs it as JSON to the calendar's events
    ''' collection. It returns Google's reply, which holds the new id and iCalUID. oExistingEvent
    ''' and eventID do not affect the result.
    ''' </summary>
    Private Function addEventsSend(eventElement As XmlElement, ByRef oExistingEvent As ASObject, calendarID As String, eventID As String) As ASObject
        Dim oEvent As ASObject
        Dim sAuth As String
        Dim aoSerializer As New WJsonSerializer
        oEvent = generateEventDetails(eventElement, Nothing)
        getToken()
        sAuth = "Authorization: Bearer " & msGoogleAccessToken
        Dim sResult As String = HTTPService.Send("https://www.googleapis.com/calendar/v3/calendars/" & calendarID & "/events", aoSerializer.SerializeASObject(oEvent), HTTPService.HTTPMethod.HTTP_POST, "application/json", sAuth, False, "", "", False)
        Return aoSerializer.DeserializeObject(sResult)
    End Function

    ''' <summary>
    ''' Finds the Google instance of a parent series whose original start equals the element's
    ''' originalStart. It then deletes that instance when deleted is 1, or overwrites it with the
    ''' element's details. It returns the updated instance, or Nothing for a deletion, for no match,
    ''' or on a logged error.
    ''' </summary>
    Private Function addEventExceptions(responseItemsXML As XmlDocument, eventElement As XmlElement, calendarID As String) As ASObject
        Dim aoResult As ASObject
        Dim sParentID As String
        Dim dtOriginalStart As Date
        Dim sAuth As String
        Dim aoDeserializer As WJsonSerializer = Nothing
        ' The parent's iCalUID minus its "@google.com" suffix is used as the Google event id of
        ' the parent.
        sParentID = eventElement.SelectSingleNode("parentGoogleUID").InnerText.Replace("@google.com", "")
        logMessage("    STARTING - addEventsExceptions", loggingLevel.detail)
        Dim aoInstances As ASObject
        Dim sResult As String
        Dim parentElement As XmlElement
        Dim aoInstance As ASObject
        Try
            If aoDeserializer Is Nothing Then aoDeserializer = New WJsonSerializer
            ' Without a stored parent UID, the parent is looked up among the added events by
            ' applicationItemKey. Its dataStoreItemID was filled in earlier by addEvents.
            If sParentID.Length = 0 Then
                If responseItemsXML.SelectSingleNode("response/folder/add/event[applicationItemKey='" & eventElement.SelectSingleNode("parentApplicationItemKey").InnerText & "']") IsNot Nothing Then
                    parentElement = responseItemsXML.SelectSingleNode("response/folder/add/event[applicationItemKey='" & eventElement.SelectSingleNode("parentApplicationItemKey").InnerText & "']")
                    sParentID = parentElement.SelectSingleNode("dataStoreItemID").InnerText
                End If
            End If
            getToken()
            sAuth = "Authorization: Bearer " & msGoogleAccessToken
            ' Lists the parent's instances. An empty sParentID still builds a request, which fails
            ' and is logged by the Catch.
            sResult = HTTPService.Send("https://www.googleapis.com/calendar/v3/calendars/" & calendarID & "/events/" & sParentID & "/instances", "", HTTPService.HTTPMethod.HTTP_GET, "application/json", sAuth, False, "", "", False)
            aoInstances = aoDeserializer.DeserializeObject(sResult)

            For Each aoInstance In aoInstances("items")
                If aoInstance("originalStartTime")("date") IsNot Nothing Then
                    dtOriginalStart = CDate(aoInstance("originalStartTime")("date"))
                Else
                    dtOriginalStart = CDate(aoInstance("originalStartTime")("dateTime"))
                End If

                ' The match needs the instance's original start in UTC to equal the parsed
                ' originalStart exactly, to the tick.
                If dtOriginalStart.ToUniversalTime = CDate(eventElement.SelectSingleNode("originalStart").InnerText) Then
                    ' The default indexer returns the first child element named deleted. A missing
                    ' element makes InnerText throw into the Catch.
                    If eventElement("deleted").InnerText = 1 Then
                        deleteEvents(responseItemsXML, True, aoInstance("id"))
                    Else
                        ' Exit Try leaves the loop after the first update and skips the completion
                        ' log line.
                        aoResult = updateEventsSend(eventElement, aoInstance, calendarID, aoInstance("id"))
                        Exit Try
                    End If
                End If
            Next
            logMessage("    COMPLETED - addEventsExceptions" & vbNewLine, loggingLevel.detail)
        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION: (addEventsExceptions) " & ex.Message, loggingLevel.errors)
        End Try
        Return aoResult
    End Function

    ''' <summary>
    ''' For each update element, GETs the current Google event, merges the element's fields into it
    ''' and PUTs it back. Fields that generateEventDetails does not set keep Google's values. The
    ''' whole loop sits in one Try, so the first failure is logged and ends the remaining updates.
    ''' </summary>
    Public Overrides Sub updateEvents(responseItemsXML As XmlDocument)
        Dim sCalendarID As String
        Dim eventElement As XmlElement
        Dim sEventID, sAuth As String
        Dim bDone As Boolean = False
        Dim aoDeserializer As WJsonSerializer = Nothing
        Dim aoEvent As ASObject
        Dim sResult As String
        Try
            logMessage("    STARTING - updateEvents v3", loggingLevel.detail)
            For Each eventElement In responseItemsXML.SelectNodes("response/folder/update/event")
                If aoDeserializer Is Nothing Then aoDeserializer = New WJsonSerializer
                sCalendarID = responseItemsXML.SelectSingleNode("response/folder/details/folderID").InnerText
                sEventID = eventElement.SelectSingleNode("dataStoreItemID").InnerText
                getToken()
                sAuth = "Authorization: Bearer " & msGoogleAccessToken
                ' Fetching first means the PUT below carries a complete event rather than only the
                ' fields this code knows about.
                sResult = HTTPService.Send("https://www.googleapis.com/calendar/v3/calendars/" & sCalendarID & "/events/" & sEventID, "", HTTPService.HTTPMethod.HTTP_GET, "application/json", sAuth, False, "", "", False)
                aoEvent = aoDeserializer.DeserializeObject(sResult)
                aoEvent = updateEventsSend(eventElement, aoEvent, sCalendarID, sEventID)
            Next
            logMessage("    COMPLETED - updateEvents v3" & vbNewLine, loggingLevel.detail)
        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION: (updateEvents v3) " & ex.Message, loggingLevel.errors)
        End Try
    End Sub

    ''' <summary>
    ''' generateEventDetails writes into the existing object when one is given, so oExistingEvent
    ''' itself is changed. The merged event replaces the stored one through a PUT.
    ''' </summary>
    Private Function updateEventsSend(eventElement As XmlElement, ByRef oExistingEvent As ASObject, calendarID As String, eventID As String) As ASObject
        Dim oEvent As ASObject
        Dim sAuth As String
        Dim aoSerializer As New WJsonSerializer
        ' Passing Nothing here, as addEventsSend does, starts from an empty event instead.
        oEvent = generateEventDetails(eventElement, oExistingEvent)
        getToken()
        sAuth = "Authorization: Bearer " & msGoogleAccessToken
        Dim sResult As String = HTTPService.Send("https://www.googleapis.com/calendar/v3/calendars/" & calendarID & "/events/" & eventID, aoSerializer.SerializeASObject(oEvent), HTTPService.HTTPMethod.HTTP_PUT, "application/json", sAuth, False, "", "", False)
        Return aoSerializer.DeserializeObject(sResult)
    End Function

    ''' <summary>
    ''' Two modes. With immediateDelete and an eventUri it deletes that single event or instance.
    ''' Otherwise it deletes every delete/event that has a non-empty dataStoreItemID. Known
    ''' already-gone replies are tolerated, and any other failure is logged by the outer Catch,
    ''' which also ends the loop.
    ''' </summary>
    Public Overrides Sub deleteEvents(responseItemsXML As XmlDocument, Optional immediateDelete As Boolean = False, Optional eventUri As String = "")
        Dim sAuth As String
        Dim eventElement As XmlElement
        Dim aoDeserializer As WJsonSerializer = Nothing
        Dim aoResult As ASObject
        Dim sResult As String
        Try
            ' addEventExceptions calls this mode with an instance id. responseItemsXML is then
            ' used only for the calendar id.
            If immediateDelete And eventUri <> "" Then
                logMessage("    STARTING - deleteEvents v3 [immediateDelete] ", loggingLevel.detail)
                Try
                    If aoDeserializer Is Nothing Then aoDeserializer = New WJsonSerializer
                    getToken()
                    sAuth = "Authorization: Bearer " & msGoogleAccessToken
                    sResult = HTTPService.Send("https://www.googleapis.com/calendar/v3/calendars/" & responseItemsXML.SelectSingleNode("response/folder/details/folderID").InnerText & "/events/" & eventUri, "", HTTPService.HTTPMethod.HTTP_DELETE, "application/json", sAuth, False, "", "", False)
                    aoResult = aoDeserializer.DeserializeObject(sResult)
                Catch exSend As Exception
                    ' A failure without an inner exception is tolerated only when its message
                    ' mentions a redirect from http; with an inner exception, only a 404 is
                    ' tolerated.
                    If exSend.InnerException Is Nothing Then
                        If Not exSend.Message.Contains("Execution resulted in a redirect from http") Then
                            logMessage("********** ERROR INNER EXCEPTION NOTHING: (deleteEvents v3) " & exSend.Message, loggingLevel.errors)
                            Throw New Exception("********** ERROR INNER EXCEPTION NOTHING: (deleteEvents v3) " & exSend.Message)
                        End If
                    Else
                        If exSend.InnerException.Message <> "The remote server returned an error: (404) Not Found." Then
                            logMessage("********** ERROR INNER EXCEPTION: (deleteEvents v3) " & exSend.Message, loggingLevel.errors)
                            Throw New Exception(exSend.Message)
                        End If
                    End If
                End Try
                logMessage("    COMPLETED - deleteEvents v3  [immediateDelete]" & vbNewLine, loggingLevel.detail)
            Else
                logMessage("    STARTING - deleteEvents v3", loggingLevel.detail)
                ' Elements without a dataStoreItemID, or with an empty one, are skipped because
                ' they were never created on Google.
                For Each eventElement In responseItemsXML.SelectNodes("response/folder/delete/event")
                    If eventElement.SelectSingleNode("dataStoreItemID") IsNot Nothing Then
                        If eventElement.SelectSingleNode("dataStoreItemID").InnerText <> "" Then
                            Try
                                If aoDeserializer Is Nothing Then aoDeserializer = New WJsonSerializer
                                getToken()
                                sAuth = "Authorization: Bearer " & msGoogleAccessToken
                                sResult = HTTPService.Send("https://www.googleapis.com/calendar/v3/calendars/" & responseItemsXML.SelectSingleNode("response/folder/details/folderID").InnerText & "/events/" & eventElement.SelectSingleNode("dataStoreItemID").InnerText, "", HTTPService.HTTPMethod.HTTP_DELETE, "application/json", sAuth, False, "", "", False)
                                aoResult = aoDeserializer.DeserializeObject(sResult)
                            Catch exSend As Exception
                                ' The exception message is treated as a JSON error body. "Resource
                                ' has been deleted" counts as success, and a message that is not
                                ' JSON makes the deserializer throw into the outer Catch.
                                If exSend.InnerException Is Nothing Then
                                    aoResult = aoDeserializer.DeserializeObject(exSend.Message)
                                    If Not aoResult("error")("message").Contains("Resource has been deleted") Then
                                        logMessage("********** ERROR INNER EXCEPTION NOTHING: (deleteEvents v3) " & exSend.Message, loggingLevel.errors)
                                        Throw New Exception("********** ERROR INNER EXCEPTION NOTHING: (deleteEvents v3) " & exSend.Message)
                                    End If
                                Else
                                    If exSend.InnerException.Message <> "The remote server returned an error: (404) Not Found." Then
                                        logMessage("********** ERROR INNER EXCEPTION: (deleteEvents v3) " & exSend.Message, loggingLevel.errors)
                                        Throw New Exception(exSend.Message)
                                    End If
                                End If
                            End Try
                        End If
                    End If
                Next
                logMessage("    COMPLETED - deleteEvents v3" & vbNewLine, loggingLevel.detail)
            End If
        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION: (deleteEvents v3) " & ex.Message, loggingLevel.errors)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an exception element: the series id and its pipe-separated exception dates from
    ''' exceptionList. With isException set, the item is an instance and its recurringEventId is
    ''' used; otherwise the item's own id. A failure returns Nothing, which adds nothing when
    ''' concatenated.
    ''' </summary>
    Private Function appendExceptionEvents(item As Object, Optional isException As Boolean = False) As String
        Dim oResult As String
        Dim sResult As String = ""
        Dim bDone As Boolean = False
        Try
            If mbDebug = False Then logMessage("      STARTING - appendExceptionEvents", loggingLevel.detail)
            sResult &= "<exception>"
            ' IIf evaluates both branches before choosing, so both recurringEventId and id are
            ' read from the item whichever one is used.
            sResult &= "<dataStoreItemID>" & IIf(isException, item("recurringEventId"), item("id")) & "</dataStoreItemID>"
            sResult &= "<exceptionDates>" & exceptionList.exDates(IIf(isException, item("recurringEventId"), item("id"))) & "</exceptionDates>"
            sResult &= "</exception>"
            oResult = sResult
        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION (appendExceptionEvents) : " & ex.Message, loggingLevel.errors)
        End Try
        Return oResult
    End Function

#End Region

#Region "Contact Sync Methods"
    ''' <summary>
    ''' Accepts a certificate only when the reported policy errors are None.
    ''' </summary>
    Public Class CertAllPolicy
        Public Function CheckValidationResult(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
            Return sslPolicyErrors = SslPolicyErrors.None
        End Function
    End Class

    ''' <summary>
    ''' Fetches the user's contact groups as an Atom feed and writes each group title to the debug
    ''' output. Nothing is added to folderXML, and parse or network failures propagate to the
    ''' caller.
    ''' </summary>
    Public Overrides Sub getContactFolders()
        Dim sBody As String = ""
        Dim sParameters As String = ""
        Dim sConid, sAuth As String
        Dim ns1 As XmlNamespaceManager
        Dim xResponse As XmlDocument
        Dim sContactFolders As String = ""

        getToken()
        sConid = "access_token=" & msGoogleAccessToken

        ' The bearer token and extra header lines are joined into one string, which is passed to
        ' HTTPService.Send as its header argument.
        sAuth = "Authorization: Bearer " & msGoogleAccessToken & ",Host: googleapis.com,GData-Version:3"
        sContactFolders = HTTPService.Send("https://www.google.com/m8/feeds/groups/default/full?" & sConid, "", HTTPService.HTTPMethod.HTTP_GET, "application/x-www-form-urlencoded", sAuth, False, "", "", False)
        xResponse = New XmlDocument()
        xResponse.LoadXml(sContactFolders)
        ns1 = New XmlNamespaceManager(xResponse.NameTable)
        ns1.AddNamespace("s", "http://www.w3.org/2005/Atom")
        ns1.AddNamespace("s1", "http://a9.com/-/spec/opensearchrss/1.0/")
        ns1.AddNamespace("s2", "http://schemas.google.com/contact/2008")
        ns1.AddNamespace("s3", "http://schemas.google.com/gdata/batch")
        ns1.AddNamespace("s4", "http://schemas.google.com/g/2005")

        ' The prefixes registered above exist only for these XPath queries. s stands for the Atom
        ' namespace of the feed and its entries.
        For Each folder In xResponse.SelectNodes("s:feed/s:entry", ns1)
            System.Diagnostics.Debug.WriteLine(folder.SelectSingleNode("s:title", ns1).InnerText)
        Next

    End Sub

    ''' <summary>
    ''' Contacts share eventsXML and allDSEventsXML with events, so one request carries one kind of
    ''' item. Every page of the feed is read. Errors are logged and swallowed, unlike
    ''' getEvents.
    ''' </summary>
    Public Overrides Sub getContacts(folder As XmlNode)
        Dim sParameters As String = ""
        Dim sAuth As String
        Dim ns1 As XmlNamespaceManager
        Dim xResponse As XmlDocument
        Dim sContacts As String = ""
        Dim dtLastSync As Date

        Try
            getToken()
            sAuth = "Authorization: Bearer " & msGoogleAccessToken & ", GData-Version: 3.0"
            ' With no recorded last sync, every contact changed in the last ten years counts as
            ' changed.
            If folder.SelectSingleNode("lastSync").InnerText = "" Then
                dtLastSync = Now.Date.AddYears(-10)
            Else
                dtLastSync = CDate(folder.SelectSingleNode("lastSync").InnerText)
            End If

            ' The group id is URL-encoded because it is passed as a query value.
            sParameters = "?v=3.0&group=" & HttpUtility.UrlEncode(folder.SelectSingleNode("folderID").InnerText)
            ' Each feed page names the following page in its next link; the last page has none.
            Dim sPageUrl As String = "https://www.google.com/m8/feeds/contacts/default/full" & sParameters
            Dim iRecords As Integer = 0
            Do While sPageUrl.Length > 0
                sContacts = HTTPService.Send(sPageUrl, "", HTTPService.HTTPMethod.HTTP_GET, "application/x-www-form-urlencoded", sAuth, False, "", "", False)
                xResponse = New XmlDocument()
                xResponse.LoadXml(sContacts)
                ns1 = New XmlNamespaceManager(xResponse.NameTable)
                ns1.AddNamespace("a", "http://www.w3.org/2005/Atom")
                ns1.AddNamespace("gContact", "http://schemas.google.com/contact/2008")
                ns1.AddNamespace("batch", "http://schemas.google.com/gdata/batch")
                ns1.AddNamespace("gd", "http://schemas.google.com/g/2005")

                Dim dtModified As Date
                For Each contact As XmlElement In xResponse.SelectNodes("a:feed/a:entry", ns1)
                    Dim hasFolder As Boolean = False
                    ' A contact is processed only when one of its group memberships has an href
                    ' containing folderID. That is a substring test, and two matching memberships
                    ' would emit the contact twice.
                    For Each gMemInfo As XmlElement In contact.SelectNodes("gContact:groupMembershipInfo", ns1)
                        If gMemInfo.SelectSingleNode("@href").Value.Contains(folder.SelectSingleNode("folderID").InnerText) Then
                            dtModified = CDate(contact.SelectSingleNode("a:updated", ns1).InnerText)
                            ' Only contacts updated after lastSync are sent in full, but every
                            ' member of the group gets a checkForDelete entry below.
                            If dtModified.ToUniversalTime > dtLastSync Then
                                eventsXML &= appendContact(xResponse, ns1, contact)
                            End If
                            ' The etag is kept here so that deleteContacts can later send it in
                            ' If-Match.
                            Dim entity As New EntityCheck
                            entity.lastModified = CDate(getNodeValue(contact, "a:updated", ns1))
                            entity.permanentURL = getNodeValue(contact, "a:id", ns1)
                            entity.etag = getNodeValue(contact, "@gd:etag", ns1)
                            allDSEventsXML &= appendCheckForDeletes(entity)
                        End If
                    Next
                Next

                ' Counts every entry on the page, including contacts outside the group, so the
                ' logged total can exceed the number processed.
                iRecords += xResponse.SelectNodes("a:feed/a:entry", ns1).Count
                ' getAttrValue returns "" when the feed has no next link, which ends the loop.
                sPageUrl = getAttrValue(xResponse.DocumentElement, "a:link[@rel='next']/@href", ns1)
            Loop

            logMessage("          - GetEvents ... Number of Records: " & iRecords, loggingLevel.abbreviated)
        Catch ex As Exception
            logMessage("      ERROR - in getContats ... " & ex.Message, loggingLevel.errors)
        End Try
    End Sub

    'COMMENT: appendContact - this method formulates the XML fragment the represents an individual dorlemexUpdateContact sync
    Private Function appendContact(ByRef oResponse As XmlDocument, ByRef nsMgr As XmlNamespaceManager, ByVal contact As XmlElement, Optional ByVal folder As XmlNode = Nothing) As String
        Dim oResult As String
        Dim sResult As String
        Try
            logMessage("      STARTING - appendContact", loggingLevel.detail)
            sResult = "<contact>"
            ' The full Atom id goes into dataStoreItemID. updateContacts and deleteContacts later
            ' keep only the text after its last slash.
            sResult &= generateChildNode("dataStoreItemID", getNodeValue(contact, "a:id", nsMgr))
            sResult &= generateChildNode("birthday", getAttrValue(contact, "gContact:birthday/@when", nsMgr))
            sResult &= generateChildNode("body", getNodeValue(contact, "BodyPlainText"))
            sResult &= generateChildNode("businessHomepage", getNodeValue(contact, "BusinessHomePage", nsMgr))
            ' Notes go in CDATA because they are free text. The other fields are inserted as
            ' returned by getNodeValue.
            sResult &= generateChildNode("notes", getNodeValue(contact, "a:content", nsMgr), True)
            sResult &= generateChildNode("company", getNodeValue(contact, "gd:organization/gd:orgName", nsMgr))
            sResult &= generateChildNode("email", getAttrValue(contact, "gd:email[@primary='true']/@address", nsMgr))
            sResult &= generateChildNode("givenName", getNodeValue(contact, "gd:name/gd:givenName", nsMgr))
            sResult &= generateChildNode("surname", getNodeValue(contact, "gd:name/gd:familyName", nsMgr))
            sResult &= generateChildNode("title", getNodeValue(contact, "gd:organization/gd:orgTitle", nsMgr))
            sResult &= generateChildNode("lastModified", getNodeValue(contact, "a:updated", nsMgr))

            Dim sPostalAddressRel As String
            ' Each address is mapped by its rel to the business, home or other field set, and
            ' other rels are ignored. Two addresses with the same rel produce repeated elements.
            For Each structuredPostalAddress As XmlElement In contact.SelectNodes("gd:structuredPostalAddress", nsMgr)
                ' An address without a rel attribute makes Value throw. The Catch then leaves
                ' oResult Nothing, so the whole contact contributes nothing.
                sPostalAddressRel = structuredPostalAddress.SelectSingleNode("@rel").Value
                If sPostalAddressRel = "http://schemas.google.com/g/2005#work" Then
                    sResult &= generateChildNode("businessCity", getNodeValue(structuredPostalAddress, "gd:city", nsMgr))
                    sResult &= generateChildNode("businessCountry", getNodeValue(structuredPostalAddress, "gd:country", nsMgr))
                    sResult &= generateChildNode("businessPostalCode", getNodeValue(structuredPostalAddress, "gd:postcode", nsMgr))
                    sResult &= generateChildNode("businessState", getNodeValue(structuredPostalAddress, "gd:region", nsMgr))
                    sResult &= generateChildNode("businessStreet", getNodeValue(structuredPostalAddress, "gd:street", nsMgr))
                    sResult &= generateChildNode("businessStreet2", getNodeValue(structuredPostalAddress, "gd:pobox", nsMgr))
                    sResult &= generateChildNode("businessStreet3", getNodeValue(structuredPostalAddress, "gd:neighborhood", nsMgr))
                ElseIf sPostalAddressRel = "http://schemas.google.com/g/2005#home" Then
                    sResult &= generateChildNode("homeCity", getNodeValue(structuredPostalAddress, "gd:city", nsMgr))
                    sResult &= generateChildNode("homeCountry", getNodeValue(structuredPostalAddress, "gd:country", nsMgr))
                    sResult &= generateChildNode("homePostalCode", getNodeValue(structuredPostalAddress, "gd:postcode", nsMgr))
                    sResult &= generateChildNode("homeState", getNodeValue(structuredPostalAddress, "gd:region", nsMgr))
                    sResult &= generateChildNode("homeStreet", getNodeValue(structuredPostalAddress, "gd:street", nsMgr))
                    sResult &= generateChildNode("homeStreet2", getNodeValue(structuredPostalAddress, "gd:pobox", nsMgr))
                    sResult &= generateChildNode("homeStreet3", getNodeValue(structuredPostalAddress, "gd:neighborhood", nsMgr))
                ElseIf sPostalAddressRel = "http://schemas.google.com/g/2005#other" Then
                    sResult &= generateChildNode("otherCity", getNodeValue(structuredPostalAddress, "gd:city", nsMgr))
                    sResult &= generateChildNode("otherCountry", getNodeValue(structuredPostalAddress, "gd:country", nsMgr))
                    sResult &= generateChildNode("otherPostalCode", getNodeValue(structuredPostalAddress, "gd:postcode", nsMgr))
                    sResult &= generateChildNode("otherState", getNodeValue(structuredPostalAddress, "gd:region", nsMgr))
                    sResult &= generateChildNode("otherStreet", getNodeValue(structuredPostalAddress, "gd:street", nsMgr))
                    sResult &= generateChildNode("otherStreet2", getNodeValue(structuredPostalAddress, "gd:pobox", nsMgr))
                    sResult &= generateChildNode("otherStreet3", getNodeValue(structuredPostalAddress, "gd:neighborhood", nsMgr))
                End If
            Next

            Dim sPhoneNumberRel As String
            ' Phones are mapped by rel in the same way, and the mobile rel is sent as cell.
            ' Unknown rels are dropped.
            For Each phoneNumber As XmlElement In contact.SelectNodes("gd:phoneNumber", nsMgr)
                sPhoneNumberRel = phoneNumber.SelectSingleNode("@rel").Value
                If sPhoneNumberRel = "http://schemas.google.com/g/2005#work" Then
                    sResult &= generateChildNode("businessPhone", phoneNumber.SelectSingleNode(".").InnerText)
                ElseIf sPhoneNumberRel = "http://schemas.google.com/g/2005#home" Then
                    sResult &= generateChildNode("homePhone", phoneNumber.SelectSingleNode(".").InnerText)
                ElseIf sPhoneNumberRel = "http://schemas.google.com/g/2005#other" Then
                    sResult &= generateChildNode("otherPhone", phoneNumber.SelectSingleNode(".").InnerText)
                ElseIf sPhoneNumberRel = "http://schemas.google.com/g/2005#home_fax" Then
                    sResult &= generateChildNode("homeFax", phoneNumber.SelectSingleNode(".").InnerText)
                ElseIf sPhoneNumberRel = "http://schemas.google.com/g/2005#work_fax" Then
                    sResult &= generateChildNode("businessFax", phoneNumber.SelectSingleNode(".").InnerText)
                ElseIf sPhoneNumberRel = "http://schemas.google.com/g/2005#mobile" Then
                    sResult &= generateChildNode("cell", phoneNumber.SelectSingleNode(".").InnerText)
                ElseIf sPhoneNumberRel = "http://schemas.google.com/g/2005#pager" Then
                    sResult &= generateChildNode("pager", phoneNumber.SelectSingleNode(".").InnerText)
                End If
            Next

            ' The whole Google entry travels with the contact as googleData. When it comes back,
            ' updateContacts edits it in place instead of fetching the contact again.
            sResult &= "<googleData><![CDATA[" & contact.OuterXml & "]]></googleData>"

            sResult &= "</contact>"
            oResult = sResult
        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION: " & ex.Message, loggingLevel.errors)
        End Try

        Return oResult
    End Function

    ''' <summary>
    ''' Only queues batch insert entries in addContactsXML; nothing is sent until batchContactsSend.
    ''' A contact that fails to build is skipped and logged.
    ''' </summary>
    Public Overrides Sub addContacts(responseItemsXML As XmlDocument)
        Dim sData As String
        ' Each contact becomes a batch insert entry, with the folder id passed so that the new
        ' contact joins the synced group.
        For Each contact As XmlElement In responseItemsXML.SelectNodes("response/folder/add/contact")
            Try
                sData = ""
                sData &= "<entry>"
                ' Every entry uses the same batch id, create.
                sData &= "<batch:id>create</batch:id>"
                sData &= "<batch:operation type='insert'/>"
                ' Reads folderID from the first folder's details for each contact. A missing
                ' details node throws, and only that contact is skipped.
                sData &= generateContactDetails(contact, responseItemsXML.SelectSingleNode("response/folder/details/folderID").InnerText)
                sData &= "</entry>"
                addContactsXML &= sData
            Catch ex As Exception
                logMessage("********** ERROR EXCEPTION: (addContacts) " & ex.Message, loggingLevel.errors)
            End Try

        Next

    End Sub

    ''' <summary>
    ''' For each update/contact, loads the Google entry from googleData, or fetches it when that is
    ''' empty. It edits the entry field by field: a field is set when it has a value, created when
    ''' absent, and removed when the value is empty. It then PUTs the entry back. Any failure ends
    ''' the loop and is rethrown with the same message.
    ''' </summary>
    Public Overrides Sub updateContacts(responseItemsXML As XmlDocument)
        Dim oXMLDoc As XmlDocument
        Dim sData, sResult As String
        Dim stemp, stemp2 As String
        Dim sAuth As String
        Dim ns1 As XmlNamespaceManager

        Try
            For Each contact As XmlElement In responseItemsXML.SelectNodes("response/folder/update/contact")
                ' stemp2 becomes the contact id. stemp is trimmed to the path segment after the
                ' contacts feed prefix and is not used afterwards.
                stemp2 = u.XMLGetNodeValue(contact, "dataStoreItemID", Nothing)
                stemp = stemp2
                sData = ""
                ' Keeps the text after the last slash, so a/b/c gives c. An id with no slash is
                ' kept whole, because LastIndexOf returns -1.
                stemp2 = stemp2.Substring(stemp2.LastIndexOf("/") + 1, stemp2.Length - (stemp2.LastIndexOf("/") + 1))
                ' When the id does not start with the removed prefix, the next Substring uses the
                ' first slash of whatever remains. With no slash at all, IndexOf returns -1 and
                ' Substring throws.
                stemp = stemp.Replace("http://www.google.com/m8/feeds/contacts/", "")
                stemp = stemp.Substring(0, stemp.IndexOf("/"))
                oXMLDoc = New XmlDocument
                ' googleData holds the entry inside CDATA, and InnerText returns that text
                ' unchanged, so LoadXml receives the original entry XML.
                If getNodeValue(contact, "googleData").Length > 0 Then
                    oXMLDoc.LoadXml(getNodeValue(contact, "googleData"))
                Else
                    ' Without stored entry text the current entry is fetched, so edits start from
                    ' Google's latest version.
                    getToken()
                    sAuth = "Authorization: Bearer " & msGoogleAccessToken & ", GData-Version: 3.0 "
                    sResult = HTTPService.Send("https://www.google.com/m8/feeds/contacts/default/full/" & stemp2 & "?v=3.0", "", HTTPService.HTTPMethod.HTTP_GET, "application/x-www-form-urlencoded", sAuth, False, "", "", False)
                    oXMLDoc.LoadXml(sResult)
                End If

                ns1 = New XmlNamespaceManager(oXMLDoc.NameTable)
                ns1.AddNamespace("a", "http://www.w3.org/2005/Atom")
                ns1.AddNamespace("os", "http://a9.com/-/spec/opensearchrss/1.0/")
                ns1.AddNamespace("gContact", "http://schemas.google.com/contact/2008")
                ns1.AddNamespace("batch", "http://schemas.google.com/gdata/batch")
                ns1.AddNamespace("gd", "http://schemas.google.com/g/2005")

                ' Each helper below follows the same rule: a non-empty field overwrites or creates
                ' its Google node, and an empty one removes it.
                createBirthday(contact, oXMLDoc, ns1)

                ' Each call pairs the field name from the update element with an XPath in the
                ' Google entry. For example, jobTitle maps to gd:organization/gd:orgTitle.
                updateContactElement(oXMLDoc, contact, "notes", "a:entry", "a:content", ns1)

                updateContactElement(oXMLDoc, contact, "company", "a:entry", "gd:organization/gd:orgName", ns1)

                updateContactElement(oXMLDoc, contact, "jobTitle", "a:entry", "gd:organization/gd:orgTitle", ns1)

                updateContactElement(oXMLDoc, contact, "firstName", "a:entry", "gd:name/gd:givenName", ns1)
                updateContactElement(oXMLDoc, contact, "lastName", "a:entry", "gd:name/gd:familyName", ns1)

                createEmail(contact, oXMLDoc, ns1)

                ' fullName is rebuilt only when the entry already has one. It starts with the
                ' first name and adds the last name after a space, so A and B give "A B", and an
                ' empty first name gives just "B".
                If oXMLDoc.SelectSingleNode("a:entry/gd:name/gd:fullName", ns1) IsNot Nothing Then
                    If oXMLDoc.SelectSingleNode("a:entry/gd:name/gd:givenName", ns1) IsNot Nothing Then
                        oXMLDoc.SelectSingleNode("a:entry/gd:name/gd:fullName", ns1).InnerText = u.XMLGetNodeValue(contact, "firstName", Nothing)
                    End If
                    If oXMLDoc.SelectSingleNode("a:entry/gd:name/gd:familyName", ns1) IsNot Nothing Then
                        If u.XMLGetNodeValue(contact, "firstName", Nothing).Length > 0 Then
                            oXMLDoc.SelectSingleNode("a:entry/gd:name/gd:fullName", ns1).InnerText &= " " & u.XMLGetNodeValue(contact, "lastName", Nothing)
                        Else
                            oXMLDoc.SelectSingleNode("a:entry/gd:name/gd:fullName", ns1).InnerText = u.XMLGetNodeValue(contact, "lastName", Nothing)
                        End If
                    End If

                End If


                '********************************************************************
                '*** Business Address

                createAddress(contact, oXMLDoc, ns1, AddressType.business, "street", "businessAddressStreet")
                createAddress(contact, oXMLDoc, ns1, AddressType.business, "pobox", "businessAddressStreet2")
                createAddress(contact, oXMLDoc, ns1, AddressType.business, "neighborhood", "businessAddressStreet3")
                createAddress(contact, oXMLDoc, ns1, AddressType.business, "city", "businessAddressCity")
                createAddress(contact, oXMLDoc, ns1, AddressType.business, "region", "businessAddressState")
                createAddress(contact, oXMLDoc, ns1, AddressType.business, "postcode", "businessAddressPostalCode")
                createAddress(contact, oXMLDoc, ns1, AddressType.business, "country", "businessAddressCountry")
                ' The formatted address is rebuilt only when one of the business fields above was
                ' non-empty. The flag is then reset so that the home group starts clean.
                createFormattedAddress(oXMLDoc, ns1, AddressType.business, contact, "business")
                updateFormattedAddress = False

                ' The home group follows the same pattern, and its formatted-address flag starts
                ' False because of the reset above.
                createAddress(contact, oXMLDoc, ns1, AddressType.home, "street", "homeAddressStreet")
                createAddress(contact, oXMLDoc, ns1, AddressType.home, "pobox", "homeAddressStreet2")
                createAddress(contact, oXMLDoc, ns1, AddressType.home, "neighborhood", "homeAddressStreet3")
                createAddress(contact, oXMLDoc, ns1, AddressType.home, "city", "homeAddressCity")
                createAddress(contact, oXMLDoc, ns1, AddressType.home, "region", "homeAddressState")
                createAddress(contact, oXMLDoc, ns1, AddressType.home, "postcode", "homeAddressPostalCode")
                createAddress(contact, oXMLDoc, ns1, AddressType.home, "country", "homeAddressCountry")
                createFormattedAddress(oXMLDoc, ns1, AddressType.home, contact, "home")
                updateFormattedAddress = False

                createAddress(contact, oXMLDoc, ns1, AddressType.other, "street", "otherAddressStreet")
                createAddress(contact, oXMLDoc, ns1, AddressType.other, "pobox", "otherAddressStreet2")
                createAddress(contact, oXMLDoc, ns1, AddressType.other, "neighborhood", "otherAddressStreet3")
                createAddress(contact, oXMLDoc, ns1, AddressType.other, "city", "otherAddressCity")
                createAddress(contact, oXMLDoc, ns1, AddressType.other, "region", "otherAddressState")
                createAddress(contact, oXMLDoc, ns1, AddressType.other, "postcode", "otherAddressPostalCode")
                createAddress(contact, oXMLDoc, ns1, AddressType.other, "country", "otherAddressCountry")
                createFormattedAddress(oXMLDoc, ns1, AddressType.other, contact, "other")
                updateFormattedAddress = False
                ' Each phone kind is set, created or removed through its rel. The update element
                ' must use these exact names, such as mobilePhone.
                createPhoneNumber(contact, oXMLDoc, ns1, "businessPhone")
                createPhoneNumber(contact, oXMLDoc, ns1, "homePhone")
                createPhoneNumber(contact, oXMLDoc, ns1, "homeFax")
                createPhoneNumber(contact, oXMLDoc, ns1, "businessFax")
                createPhoneNumber(contact, oXMLDoc, ns1, "mobilePhone")
                createPhoneNumber(contact, oXMLDoc, ns1, "pager")

                getToken()
                sAuth = "Authorization: Bearer " & msGoogleAccessToken

                ' The edited entry replaces the stored contact through an atom+xml PUT to the
                ' contact's own URL. The reply is only printed to the debug output.
                sResult = HTTPService.Send("https://www.google.com/m8/feeds/contacts/default/full/" & stemp2 & "?v=3.0", oXMLDoc.OuterXml, HTTPService.HTTPMethod.HTTP_PUT, "application/atom+xml", sAuth, False, "", "", False)

                System.Diagnostics.Debug.Print(sResult)
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors one field of the update element onto an XPath under gRoot in the Google entry. A
    ''' non-empty value overwrites an existing node, or else builds the missing path part by part
    ''' through createElement and then sets the text. An empty value removes the node from its
    ''' parent.
    ''' </summary>
    Private Sub updateContactElement(ByRef contactDoc As XmlDocument, ByRef contactElement As XmlElement,
                                    ByVal dorlemexElement As String, ByVal gRoot As String,
                                    ByVal gElement As String, ByRef nsMgr As XmlNamespaceManager)
        Dim tempElement As XmlElement
        Dim arrElements() As String
        Dim fLast As Boolean
        Dim i As Integer

        ' u.XMLGetNodeValue is called again for every read below, so the field is looked up
        ' several times per call.
        If u.XMLGetNodeValue(contactElement, dorlemexElement, Nothing).Length > 0 Then
            If contactDoc.SelectSingleNode(gRoot & "/" & gElement, nsMgr) IsNot Nothing Then
                contactDoc.SelectSingleNode(gRoot & "/" & gElement, nsMgr).InnerText = u.XMLGetNodeValue(contactElement, dorlemexElement, Nothing)
            Else
                fLast = False
                ' The path is split on slashes. Only the last part is created as the leaf; earlier
                ' parts become the parent chain through the ByRef tempElement.
                arrElements = gElement.Split("/"c)

                For i = 0 To arrElements.Length - 1
                    If i = arrElements.Length - 1 Then
                        fLast = True
                    Else
                        fLast = False
                    End If
                    createElement(arrElements(i), contactDoc, tempElement, nsMgr, fLast, dorlemexElement)

                Next
                ' Selects the leaf again after creation, so a path that createElement did not
                ' attach under gRoot would make InnerText throw.
                contactDoc.SelectSingleNode(gRoot & "/" & gElement, nsMgr).InnerText = u.XMLGetNodeValue(contactElement, dorlemexElement, Nothing)
            End If
        Else
            ' An empty value removes the node. The emptied parent element, for example
            ' gd:organization, is left in place.
            If contactDoc.SelectSingleNode(gRoot & "/" & gElement, nsMgr) IsNot Nothing Then
                Dim pElement As XmlNode = contactDoc.SelectSingleNode(gRoot & "/" & gElement, nsMgr).ParentNode
                pElement.RemoveChild(contactDoc.SelectSingleNode(gRoot & "/" & gElement, nsMgr))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Creates or reuses one path part and attaches it. A part that exists as a direct child of the
    ''' entry root is reused; otherwise a new element is created in the namespace of its prefix, and
    ''' gd:organization gets the work rel. The caller receives the built chain through the ByRef
    ''' parent; the return value is not used.
    ''' </summary>
    Private Function createElement(unparsedElement As String, ByRef contactDoc As XmlDocument, ByRef parent As XmlElement, ByRef nsMgr As XmlNamespaceManager, fini As Boolean, dorlemexElement As String) As XmlElement
        Dim gElement As String = unparsedElement
        Dim newElement As XmlElement
        Dim arrParsed() As String = gElement.Split(":"c)
        Dim contactRoot As XmlNode = contactDoc.DocumentElement
        ' The lookup is made from the entry root, so a leaf such as gd:orgName is searched only
        ' among the root's direct children and is normally created new.
        If contactRoot.SelectSingleNode(unparsedElement, nsMgr) Is Nothing Then
            newElement = contactDoc.CreateElement(arrParsed(0), arrParsed(1), nsMgr.LookupNamespace(arrParsed(0)))
            Select Case arrParsed(1)
                Case "organization"
                    newElement.SetAttribute("rel", "http://schemas.google.com/g/2005#work")
            End Select

        Else
            newElement = contactRoot.SelectSingleNode(unparsedElement, nsMgr)
        End If

        ' For the last part the chain is attached. With a parent, the leaf goes under it and the
        ' parent is appended to the root, which moves an existing organization element to the end
        ' of the entry.
        If fini Then
            If parent Is Nothing Then
                contactRoot.AppendChild(newElement)
            Else
                parent.AppendChild(newElement)
                contactRoot.AppendChild(parent)
            End If
        Else
            ' For an inner part, the first becomes the parent. A later inner part is appended
            ' under it and then becomes the parent itself.
            If parent Is Nothing Then
                parent = newElement
            Else
                parent.AppendChild(newElement)
                parent = parent.SelectSingleNode(unparsedElement, nsMgr)
            End If

        End If

    End Function

    ''' <summary>
    ''' Keeps one phone element per rel in sync with a field of the update element: it updates the
    ''' first matching element, creates one when none exists, or removes one when the field is
    ''' empty. The field name picks the rel, and the six names updateContacts passes are all listed.
    ''' </summary>
    Private Sub createPhoneNumber(ByRef contactElement As XmlElement,
                                ByRef rootDoc As XmlDocument,
                                ByRef nsMgr As XmlNamespaceManager,
                                dorlemexElement As String)
        Dim contactRoot As XmlNode = rootDoc.DocumentElement
        Dim gooAddElement As String
        Dim phoneNumber As XmlElement

        ' A name outside this list leaves gooAddElement Nothing, and the XPath then looks for an
        ' empty rel.
        Select Case dorlemexElement
            Case "businessFax"
                gooAddElement = "http://schemas.google.com/g/2005#work_fax"
            Case "businessPhone"
                gooAddElement = "http://schemas.google.com/g/2005#work"
            Case "homePhone"
                gooAddElement = "http://schemas.google.com/g/2005#home"
            Case "mobilePhone"
                gooAddElement = "http://schemas.google.com/g/2005#mobile"
            Case "pager"
                gooAddElement = "http://schemas.google.com/g/2005#pager"
            Case "homeFax"
                gooAddElement = "http://schemas.google.com/g/2005#home_fax"
        End Select

        ' Only the first phone element with this rel is updated or removed; any further ones stay.
        If u.XMLGetNodeValue(contactElement, dorlemexElement, Nothing).Length > 0 Then
            If contactRoot.SelectSingleNode("gd:phoneNumber[@rel='" & gooAddElement & "']", nsMgr) IsNot Nothing Then
                contactRoot.SelectSingleNode("gd:phoneNumber[@rel='" & gooAddElement & "']", nsMgr).InnerText = u.XMLGetNodeValue(contactElement, dorlemexElement, Nothing)
            Else
                phoneNumber = rootDoc.CreateElement("gd", "phoneNumber", nsMgr.LookupNamespace("gd"))
                phoneNumber.SetAttribute("rel", gooAddElement)
                phoneNumber.InnerText = u.XMLGetNodeValue(contactElement, dorlemexElement, Nothing)
                contactRoot.AppendChild(phoneNumber)
            End If
        Else
            If contactRoot.SelectSingleNode("gd:phoneNumber[@rel='" & gooAddElement & "']", nsMgr) IsNot Nothing Then
                contactRoot.RemoveChild(contactRoot.SelectSingleNode("gd:phoneNumber[@rel='" & gooAddElement & "']", nsMgr))
            End If
        End If
    End Sub

    Private Sub createBirthday(ByRef contactElement As XmlElement,
                                ByRef rootDoc As XmlDocument,
                                ByRef nsMgr As XmlNamespaceManager)
        Dim contactRoot As XmlNode = rootDoc.DocumentElement
        Dim d As Date
        Dim mon As String
        Dim dd As String
        Dim node As XmlElement

        Try
            If u.XMLGetNodeValue(contactElement, "birthday", Nothing).Length > 0 Then
                d = CDate(u.XMLGetNodeValue(contactElement, "birthday", Nothing))
                mon = ""
                dd = ""

                ' The month is zero-padded, but the day below is not, so month 3 day 7 becomes
                ' yyyy-03-7.
                If d.Month.ToString.Length = 1 Then
                    mon = "0" & d.Month
                Else
                    mon = d.Month
                End If

                ' Uses the same year-month-day layout as generateContactDetails, so created and
                ' updated contacts get identical birthday text.
                dd = d.Year & "-" & mon & "-" & d.Day

                If contactRoot.SelectSingleNode("gContact:birthday/@when", nsMgr) IsNot Nothing Then
                    contactRoot.SelectSingleNode("gContact:birthday/@when", nsMgr).Value = dd
                Else
                    node = rootDoc.CreateElement("gContact", "birthday", nsMgr.LookupNamespace("gContact"))
                    node.SetAttribute("when", dd)
                    contactRoot.AppendChild(node)
                End If

            Else
                ' Removal is tested through the when attribute, but the whole birthday element is
                ' removed.
                If contactRoot.SelectSingleNode("gContact:birthday/@when", nsMgr) IsNot Nothing Then
                    contactRoot.RemoveChild(contactRoot.SelectSingleNode("gContact:birthday", nsMgr))
                End If
            End If
        Catch ex As Exception
            Throw New Exception("createBirthday: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one field of one address group, for example city of the business group, into
    ''' gd:structuredPostalAddress with the matching rel. It updates an existing field element, adds
    ''' a field element to an existing address, or creates a new address for it. An empty value
    ''' removes only the field element.
    ''' </summary>
    Private Sub createAddress(ByRef contactElement As XmlElement,
                                ByRef rootDoc As XmlDocument,
                                ByRef nsMgr As XmlNamespaceManager,
                                type As AddressType,
                                gooAddElement As String,
                                dorlemexElement As String)
        Dim sGooType As String = ""
        Dim contactRoot As XmlNode = rootDoc.DocumentElement
        Dim gElement As XmlElement
        Dim addrNode As XmlElement
        Try
            logMessage("    STARTING - createAddress", loggingLevel.detail)
            Select Case type
                Case AddressType.business
                    sGooType = "http://schemas.google.com/g/2005#work"
                Case AddressType.home
                    sGooType = "http://schemas.google.com/g/2005#home"
                Case AddressType.other
                    sGooType = "http://schemas.google.com/g/2005#other"
            End Select

            ' A non-empty value also raises updateFormattedAddress, which tells
            ' createFormattedAddress to rebuild the group's formatted text.
            If u.XMLGetNodeValue(contactElement, dorlemexElement, Nothing).Length > 0 Then
                If contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:" & gooAddElement, nsMgr) IsNot Nothing Then
                    contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:" & gooAddElement, nsMgr).InnerText = u.XMLGetNodeValue(contactElement, dorlemexElement, Nothing)
                Else
                    ' A new field element is appended at the end of the address element, after any
                    ' fields already there.
                    If contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']", nsMgr) IsNot Nothing Then
                        addrNode = contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']", nsMgr)
                        gElement = rootDoc.CreateElement("gd", gooAddElement, nsMgr.LookupNamespace("gd"))
                        gElement.InnerText = u.XMLGetNodeValue(contactElement, dorlemexElement, Nothing)
                        addrNode.AppendChild(gElement)
                    Else
                        addrNode = rootDoc.CreateElement("gd", "structuredPostalAddress", nsMgr.LookupNamespace("gd"))
                        addrNode.SetAttribute("rel", sGooType)
                        gElement = rootDoc.CreateElement("gd", gooAddElement, nsMgr.LookupNamespace("gd"))
                        gElement.InnerText = u.XMLGetNodeValue(contactElement, dorlemexElement, Nothing)
                        addrNode.AppendChild(gElement)
                        contactRoot.AppendChild(addrNode)
                    End If
                End If
                ' The flag is set but never cleared here, so one non-empty field anywhere in the
                ' group is enough.
                updateFormattedAddress = True
            Else
                ' Removing the last field leaves an empty structuredPostalAddress element behind.
                If contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:" & gooAddElement, nsMgr) IsNot Nothing Then
                    contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:" & gooAddElement, nsMgr).ParentNode.RemoveChild(contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:" & gooAddElement, nsMgr))
                End If
            End If
            logMessage("    COMPLETED - createAddress" & vbNewLine, loggingLevel.detail)
        Catch ex As Exception
            Throw New Exception("createAddress: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds gd:formattedAddress of one address group from the update element's fields when
    ''' updateFormattedAddress is set, and removes it when the flag is clear. The text is laid out
    ''' as the street lines, a "city state postcode" line, then the country. For example, street S,
    ''' city C, state T, postcode P and no country give S, a line break, then "C T P".
    ''' </summary>
    Private Sub createFormattedAddress(ByRef rootDoc As XmlDocument,
                                ByRef nsMgr As XmlNamespaceManager,
                                type As AddressType,
                                ByRef contactElement As XmlElement,
                                dorlemexElement As String)
        Dim sGooType As String = ""
        Dim contactRoot As XmlNode = rootDoc.DocumentElement
        Dim gElement As XmlElement
        Dim addrNode As XmlElement

        Try
            logMessage("    STARTING - createFormattedAddress", loggingLevel.detail)
            Select Case type
                Case AddressType.business
                    sGooType = "http://schemas.google.com/g/2005#work"
                Case AddressType.home
                    sGooType = "http://schemas.google.com/g/2005#home"
                Case AddressType.other
                    sGooType = "http://schemas.google.com/g/2005#other"
            End Select

            ' The flag comes from the createAddress calls just made for this group, so a group
            ' whose fields were all empty loses its formatted address.
            If updateFormattedAddress Then
                If contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:formattedAddress", nsMgr) IsNot Nothing Then
                    contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:formattedAddress", nsMgr).InnerText = u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressStreet", Nothing)
                    If u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressStreet2", Nothing).Length > 0 Then
                        contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:formattedAddress", nsMgr).InnerText &= vbNewLine & u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressStreet2", Nothing)
                    End If
                    If u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressStreet3", Nothing).Length > 0 Then
                        contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:formattedAddress", nsMgr).InnerText &= vbNewLine & u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressStreet3", Nothing)
                    End If
                    ' Any one of city, state or postcode adds the whole line, so a city alone
                    ' gives "C" followed by two spaces.
                    If u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressCity", Nothing).Length > 0 Or
                        u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressState", Nothing).Length > 0 Or
                        u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressPostalCode", Nothing).Length > 0 Then
                        contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:formattedAddress", nsMgr).InnerText &= vbNewLine & u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressCity", Nothing)
                        contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:formattedAddress", nsMgr).InnerText &= " " & u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressState", Nothing)
                        contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:formattedAddress", nsMgr).InnerText &= " " & u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressPostalCode", Nothing)
                    End If
                    If u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressCountry", Nothing).Length > 0 Then
                        contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:formattedAddress", nsMgr).InnerText &= vbNewLine & u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressCountry", Nothing)
                    End If
                Else
                    ' With no formatted element yet, the address element is reused or created with
                    ' its rel, an empty formatted element is appended, and the text is then built
                    ' the same way as above.
                    If contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']", nsMgr) IsNot Nothing Then
                        addrNode = contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']", nsMgr)
                        gElement = rootDoc.CreateElement("gd", "formattedAddress", nsMgr.LookupNamespace("gd"))
                        addrNode.AppendChild(gElement)
                    Else
                        addrNode = rootDoc.CreateElement("gd", "structuredPostalAddress", nsMgr.LookupNamespace("gd"))
                        addrNode.SetAttribute("rel", sGooType)
                        gElement = rootDoc.CreateElement("gd", "formattedAddress", nsMgr.LookupNamespace("gd"))
                        addrNode.AppendChild(gElement)
                        contactRoot.AppendChild(addrNode)
                    End If
                    contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:formattedAddress", nsMgr).InnerText = u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressStreet", Nothing)
                    If u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressStreet2", Nothing).Length > 0 Then
                        contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:formattedAddress", nsMgr).InnerText &= vbNewLine & u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressStreet2", Nothing)
                    End If
                    If u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressStreet3", Nothing).Length > 0 Then
                        contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:formattedAddress", nsMgr).InnerText &= vbNewLine & u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressStreet3", Nothing)
                    End If
                    If u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressCity", Nothing).Length > 0 Or
                        u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressState", Nothing).Length > 0 Or
                        u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressPostalCode", Nothing).Length > 0 Then
                        contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:formattedAddress", nsMgr).InnerText &= vbNewLine & u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressCity", Nothing)
                        contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:formattedAddress", nsMgr).InnerText &= " " & u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressState", Nothing)
                        contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:formattedAddress", nsMgr).InnerText &= " " & u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressPostalCode", Nothing)
                    End If
                    If u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressCountry", Nothing).Length > 0 Then
                        contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:formattedAddress", nsMgr).InnerText &= vbNewLine & u.XMLGetNodeValue(contactElement, dorlemexElement & "AddressCountry", Nothing)
                    End If

                End If
            Else
                ' Only the formatted element is removed; the address element and its fields stay.
                If contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:formattedAddress", nsMgr) IsNot Nothing Then
                    contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']", nsMgr).RemoveChild(contactRoot.SelectSingleNode("gd:structuredPostalAddress[@rel='" & sGooType & "']/gd:formattedAddress", nsMgr))
                End If
            End If
            logMessage("    COMPLETED - createFormattedAddress" & vbNewLine, loggingLevel.detail)

        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION: (createFormattedAddress) " & ex.Message, loggingLevel.errors)
            Throw New Exception("createFormattedAddress: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Syncs only the email with the work rel. A value updates that element's address attribute or
    ''' creates a new work email; an empty value removes it. Emails with other rels are untouched.
    ''' </summary>
    Private Sub createEmail(ByRef contactElement As XmlElement,
                            ByRef rootDoc As XmlDocument,
                            ByRef nsMgr As XmlNamespaceManager)
        Dim contactRoot As XmlNode = rootDoc.DocumentElement
        Dim eAttr As XmlElement
        Try
            logMessage("    STARTING - createEmail", loggingLevel.detail)
            If u.XMLGetNodeValue(contactElement, "email", Nothing).Length > 0 Then
                ' The created element has no primary attribute, while appendContact reads the
                ' email marked primary='true'.
                If contactRoot.SelectSingleNode("gd:email[@rel='http://schemas.google.com/g/2005#work']/@address", nsMgr) IsNot Nothing Then
                    contactRoot.SelectSingleNode("gd:email[@rel='http://schemas.google.com/g/2005#work']/@address", nsMgr).Value = u.XMLGetNodeValue(contactElement, "email", Nothing)
                Else
                    eAttr = rootDoc.CreateElement("gd", "email", nsMgr.LookupNamespace("gd"))
                    eAttr.SetAttribute("address", u.XMLGetNodeValue(contactElement, "email", Nothing))
                    eAttr.SetAttribute("rel", "http://schemas.google.com/g/2005#work")
                    contactRoot.AppendChild(eAttr)
                End If
            Else
                ' Only the first work email is removed.
                If contactRoot.SelectSingleNode("gd:email[@rel='http://schemas.google.com/g/2005#work']", nsMgr) IsNot Nothing Then
                    contactRoot.RemoveChild(contactRoot.SelectSingleNode("gd:email[@rel='http://schemas.google.com/g/2005#work']", nsMgr))
                End If
            End If
            logMessage("    COMPLETED - createEmail" & vbNewLine, loggingLevel.detail)
        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION: (createEmail) " & ex.Message, loggingLevel.errors)
            Throw New Exception("createEmail: " & ex.Message)
        End Try
    End Sub

    ' COMMENT: deleteContacts - this method deletes the contacts flagged for deletion from Google
    Public Overrides Sub deleteContacts(responseItemsXML As XmlDocument)
        Dim sOut As String = ""
        Dim sData As String = ""
        Dim sResult As String = ""
        Dim stemp2, sAuth As String
        Try
            logMessage("    STARTING - deleteContacts", loggingLevel.detail)
            ' Deletes each contact whose dataStoreItemID is non-empty. Any failure is logged,
            ' rethrown with a deleteContacts prefix, and ends the loop.
            For Each contact As XmlElement In responseItemsXML.SelectNodes("response/folder/delete/contact")
                If contact.SelectSingleNode("dataStoreItemID") IsNot Nothing Then
                    If contact.SelectSingleNode("dataStoreItemID").InnerText <> "" Then
                        stemp2 = contact.SelectSingleNode("dataStoreItemID").InnerText
                        ' Keeps the text after the last slash of the stored Atom id as the contact
                        ' id, as updateContacts does.
                        stemp2 = stemp2.Substring(stemp2.LastIndexOf("/") + 1, stemp2.Length - (stemp2.LastIndexOf("/") + 1))
                        getToken()
                        ' The etag stored by getContacts is sent in If-Match. This header string
                        ' is joined with ^, unlike the comma used elsewhere, and a missing etag
                        ' element throws.
                        sAuth = "Authorization: Bearer " & msGoogleAccessToken & "^If-Match: " & contact.SelectSingleNode("etag").InnerText

                        sResult = HTTPService.Send("https://www.google.com/m8/feeds/contacts/default/full/" & stemp2 & "?v=3.0", "", HTTPService.HTTPMethod.HTTP_DELETE, "application/atom+xml", sAuth, True, "", "", False)
                    End If
                End If

            Next
            logMessage("    COMPLETED - deleteContacts" & vbNewLine, loggingLevel.detail)
        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION: (deleteContacts) " & ex.Message, loggingLevel.errors)
            Throw New Exception("deleteContacts: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the inner XML of one Atom contact entry from the update element's fields. It writes
    ''' elements only for non-empty fields and escapes every value with escapeXml. The gd and
    ''' gContact prefixes, and the Atom default namespace, are declared on the feed that
    ''' batchContactsSend builds, so the fragment is valid only inside that feed.
    ''' </summary>
    Private Function generateContactDetails(contactElement As XmlElement, Optional folderID As String = "") As String
        Dim birthday As Date
        Dim sTemp As String
        Dim sResult As String = ""
        sTemp = ""
        ' The category marks the entry as a contact. Its unprefixed name takes the Atom default
        ' namespace from the batch feed.
        sResult &= "<category scheme='http://schemas.google.com/g/2005#kind' term='http://schemas.google.com/contact/2008#contact' />"
        ' The title is always written as first name, a space, then last name, so a missing first
        ' name leaves a leading space.
        sResult = sResult & "<title>" & escapeXml(u.XMLGetNodeValue(contactElement, "firstName", Nothing)) & " " & escapeXml(u.XMLGetNodeValue(contactElement, "lastName", Nothing)) & "</title>"

        If u.XMLGetNodeValue(contactElement, "notes", Nothing).Length > 0 Then
            sResult &= "<content>" & escapeXml(u.XMLGetNodeValue(contactElement, "notes", Nothing)) & "</content>"
        End If

        If u.XMLGetNodeValue(contactElement, "firstName", Nothing).Length > 0 Or u.XMLGetNodeValue(contactElement, "lastName", Nothing).Length > 0 Then
            sResult &= "<gd:name>"
            If u.XMLGetNodeValue(contactElement, "firstName", Nothing).Length > 0 Then
                sResult &= "<gd:givenName>" & escapeXml(u.XMLGetNodeValue(contactElement, "firstName", Nothing)) & "</gd:givenName>"
            End If
            If u.XMLGetNodeValue(contactElement, "lastName", Nothing).Length > 0 Then
                sResult &= "<gd:familyName>" & escapeXml(u.XMLGetNodeValue(contactElement, "lastName", Nothing)) & "</gd:familyName>"
            End If
            sResult &= "</gd:name>"
        End If

        ' The birthday is parsed with CDate, so an unparseable value throws into the Catch in
        ' addContacts, which skips this contact.
        If u.XMLGetNodeValue(contactElement, "birthday", Nothing).Length > 0 Then
            birthday = CDate(u.XMLGetNodeValue(contactElement, "birthday", Nothing))
            If birthday.Month.ToString.Length = 1 Then
                sTemp = "0" & birthday.Month
            Else
                sTemp = birthday.Month
            End If
            sResult = sResult & "<gContact:birthday when='" & birthday.Year & "-" & sTemp & "-" & birthday.Day & "'/>"
        End If

        ' One organization element with the work rel holds both company and job title. It is
        ' written when either one is present.
        If u.XMLGetNodeValue(contactElement, "company", Nothing).Length > 0 Or
            u.XMLGetNodeValue(contactElement, "jobTitle", Nothing).Length > 0 Then
            sResult &= "<gd:organization rel='http://schemas.google.com/g/2005#work'>"

            If u.XMLGetNodeValue(contactElement, "company", Nothing).Length > 0 Then
                sResult &= "<gd:orgName>" & escapeXml(u.XMLGetNodeValue(contactElement, "company", Nothing)) & "</gd:orgName>"
            End If

            If u.XMLGetNodeValue(contactElement, "jobTitle", Nothing).Length > 0 Then
                sResult &= "<gd:orgTitle>" & escapeXml(u.XMLGetNodeValue(contactElement, "jobTitle", Nothing)) & "</gd:orgTitle>"
            End If
            sResult &= "</gd:organization>"
        End If

        ' The email is written with the work rel and primary='true', which matches what
        ' appendContact reads back.
        If u.XMLGetNodeValue(contactElement, "email", Nothing).Length > 0 Then
            sResult &= "<gd:email rel='http://schemas.google.com/g/2005#work' address='" & escapeXml(u.XMLGetNodeValue(contactElement, "email", Nothing)) & "' primary='true'/>"
        End If

        If u.XMLGetNodeValue(contactElement, "businessPhone", Nothing).Length > 0 Then
            sResult &= "<gd:phoneNumber rel='http://schemas.google.com/g/2005#work'>" & escapeXml(u.XMLGetNodeValue(contactElement, "businessPhone", Nothing)) & "</gd:phoneNumber>"
        End If

        If u.XMLGetNodeValue(contactElement, "mobilePhone", Nothing).Length > 0 Then
            sResult &= "<gd:phoneNumber rel='http://schemas.google.com/g/2005#mobile'>" & escapeXml(u.XMLGetNodeValue(contactElement, "mobilePhone", Nothing)) & "</gd:phoneNumber>"
        End If

        If u.XMLGetNodeValue(contactElement, "homePhone", Nothing).Length > 0 Then
            sResult &= "<gd:phoneNumber rel='http://schemas.google.com/g/2005#home'>" & escapeXml(u.XMLGetNodeValue(contactElement, "homePhone", Nothing)) & "</gd:phoneNumber>"
        End If

        If u.XMLGetNodeValue(contactElement, "pager", Nothing).Length > 0 Then
            sResult &= "<gd:phoneNumber rel='http://schemas.google.com/g/2005#pager'>" & escapeXml(u.XMLGetNodeValue(contactElement, "pager", Nothing)) & "</gd:phoneNumber>"
        End If

        If u.XMLGetNodeValue(contactElement, "otherPhone", Nothing).Length > 0 Then
            sResult &= "<gd:phoneNumber rel='http://schemas.google.com/g/2005#other'>" & escapeXml(u.XMLGetNodeValue(contactElement, "otherPhone", Nothing)) & "</gd:phoneNumber>"
        End If

        If u.XMLGetNodeValue(contactElement, "homeFax", Nothing).Length > 0 Then
            sResult &= "<gd:phoneNumber rel='http://schemas.google.com/g/2005#home_fax'>" & escapeXml(u.XMLGetNodeValue(contactElement, "homeFax", Nothing)) & "</gd:phoneNumber>"
        End If

        If u.XMLGetNodeValue(contactElement, "businessFax", Nothing).Length > 0 Then
            sResult &= "<gd:phoneNumber rel='http://schemas.google.com/g/2005#work_fax'>" & escapeXml(u.XMLGetNodeValue(contactElement, "businessFax", Nothing)) & "</gd:phoneNumber>"
        End If

        ' Each group passes street, city, state, postcode and country. Street2 and Street3 are not
        ' included in new contacts.
        sResult &= generateAddress("http://schemas.google.com/g/2005#work",
                                        u.XMLGetNodeValue(contactElement, "businessAddressStreet", Nothing),
                                        u.XMLGetNodeValue(contactElement, "businessAddressCity", Nothing),
                                        u.XMLGetNodeValue(contactElement, "businessAddressState", Nothing),
                                        u.XMLGetNodeValue(contactElement, "businessAddressPostalCode", Nothing),
                                        u.XMLGetNodeValue(contactElement, "businessAddressCountry", Nothing))

        sResult &= generateAddress("http://schemas.google.com/g/2005#home",
                                        u.XMLGetNodeValue(contactElement, "homeAddressStreet", Nothing),
                                        u.XMLGetNodeValue(contactElement, "homeAddressCity", Nothing),
                                        u.XMLGetNodeValue(contactElement, "homeAddressState", Nothing),
                                        u.XMLGetNodeValue(contactElement, "homeAddressPostalCode", Nothing),
                                        u.XMLGetNodeValue(contactElement, "homeAddressCountry", Nothing))

        sResult &= generateAddress("http://schemas.google.com/g/2005#other",
                                        u.XMLGetNodeValue(contactElement, "otherAddressStreet", Nothing),
                                        u.XMLGetNodeValue(contactElement, "otherAddressCity", Nothing),
                                        u.XMLGetNodeValue(contactElement, "otherAddressState", Nothing),
                                        u.XMLGetNodeValue(contactElement, "otherAddressPostalCode", Nothing),
                                        u.XMLGetNodeValue(contactElement, "otherAddressCountry", Nothing))

        ' A non-empty folder id adds group membership, placing the new contact in the synced
        ' group.
        If folderID.Length > 0 Then
            sResult &= "<gContact:groupMembershipInfo deleted=""false"" href=""" & escapeXml(folderID) & """/>"
        End If

        Return sResult
    End Function

    ''' <summary>
    ''' SecurityElement.Escape replaces &lt;, &gt;, &amp;, " and ' with entities, so values stay
    ''' well-formed both inside attributes and in text. Nothing becomes "".
    ''' </summary>
    Private Function escapeXml(value As String) As String
        If value Is Nothing Then Return ""
        Return System.Security.SecurityElement.Escape(value)
    End Function

    ''' <summary>
    ''' Builds one gd:structuredPostalAddress from the non-empty parts, in the order street, city,
    ''' region, country, postcode. When every part is empty it returns "", so no empty address is
    ''' sent. For example, a city alone gives an address element holding only gd:city.
    ''' </summary>
    Private Function generateAddress(type As String, street As String, city As String, state As String, postalCode As String, country As String) As String
        Dim sResult As String = ""

        Dim sStreet As String = ""
        Dim sPostalCode As String = ""
        Dim sCity As String = ""
        Dim sState As String = ""
        Dim sCountry As String = ""

        Dim bisEmpty As Boolean = True

        If street.Length > 0 Then
            sStreet = "<gd:street>" & escapeXml(street) & "</gd:street>"
            bisEmpty = False
        End If

        If postalCode.Length > 0 Then
            sPostalCode = "<gd:postcode>" & escapeXml(postalCode) & "</gd:postcode>"
            bisEmpty = False
        End If

        If city.Length > 0 Then
            sCity = "<gd:city>" & escapeXml(city) & "</gd:city>"
            bisEmpty = False
        End If

        If state.Length > 0 Then
            sState = "<gd:region>" & escapeXml(state) & "</gd:region>"
            bisEmpty = False
        End If

        If country.Length > 0 Then
            sCountry = "<gd:country>" & escapeXml(country) & "</gd:country>"
            bisEmpty = False
        End If

        ' bisEmpty is cleared by any non-empty part, so a single field is enough to emit the
        ' address.
        If Not bisEmpty Then
            sResult = "<gd:structuredPostalAddress rel='" & escapeXml(type) & "'>" & sStreet & sCity & sState & sCountry & sPostalCode & "</gd:structuredPostalAddress>"
        End If

        Return sResult
    End Function

    ''' <summary>
    ''' Wraps the queued insert entries in an Atom feed that declares the gContact, gd and batch
    ''' namespaces, then POSTs it to the contacts batch endpoint. The reply is not examined, and
    ''' failures are logged and swallowed.
    ''' </summary>
    Public Overrides Sub batchContactsSend()
        Dim sData As String = ""
        Dim sAuth As String
        Dim sConid As String = ""
        sAuth = ""

        Try
            If addContactsXML.Length > 0 Or
                updateContactsXML.Length > 0 Or
                deleteContactsXML.Length > 0 Then
                logMessage("    STARTING - batchContactsSend", loggingLevel.detail)
                ' The feed declares every prefix that generateContactDetails uses without
                ' declaring it.
                sData &= "<feed xmlns='http://www.w3.org/2005/Atom'"
                sData &= " xmlns:gContact='http://schemas.google.com/contact/2008'"
                sData &= " xmlns:gd='http://schemas.google.com/g/2005'"
                sData &= " xmlns:batch='http://schemas.google.com/gdata/batch'>"

                sData &= addContactsXML

                sData &= "</feed>"

                getToken()
                sAuth = "Authorization: Bearer " & msGoogleAccessToken & ", GData-Version: 3.0"
                sConid = "?v=3.0"
                ' The result is not read, so per-entry batch failures inside a successful reply go
                ' unnoticed here.
                Dim sResult As String = HTTPService.Send("https://www.google.com/m8/feeds/contacts/default/full/batch" & sConid, sData, HTTPService.HTTPMethod.HTTP_POST, "application/atom+xml", sAuth, False, "", "", False)

                logMessage("    COMPLETED - batchContactsSend" & vbNewLine, loggingLevel.detail)
            End If
        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION: (batchContactsSend) " & ex.Message, loggingLevel.errors)
        End Try

    End Sub

#End Region

#Region "Exception Methods "

    Public Overrides Sub getCheckForDeletes(folder As XmlNode, mode As String)
    End Sub

#End Region


    ''' <summary>
    ''' Builds one checkForDelete element from an EntityCheck: its id, its modification time in UTC
    ''' and its etag. item is an Object, so the properties are resolved late-bound, and Visual Basic
    ''' matches names without regard to case. A failure returns Nothing, which adds nothing to
    ''' allDSEventsXML.
    ''' </summary>
    Private Function appendCheckForDeletes(item As Object) As String
        Dim sResult As String
        Try
            If mbDebug = False Then logMessage("      STARTING - appendCheckForDeletes", loggingLevel.detail)
            ' Event times were converted to UTC before this call, and ToUniversalTime leaves a
            ' value already marked UTC unchanged. The time is written with the default string
            ' conversion of the current culture.
            sResult = "<checkForDelete>" &
                        "<dataStoreItemID><![CDATA[" & item.PermanentUrl & "]]></dataStoreItemID>" &
                        "<lastModified><![CDATA[" & item.LastModified.ToUniversalTime & "]]></lastModified>" &
                        "<etag><![CDATA[" & item.etag & "]]></etag>" &
                        "</checkForDelete>"

        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION (appendCheckForDeletes) : " & ex.Message, loggingLevel.errors)
        End Try

        Return sResult
    End Function

    Private Sub sendErrorMessage(sbody As String)

    End Sub

#Region "Logging and Output"

    ''' <summary>
    ''' Writes a message whose level is at or below miLoggingLevel. Errors and abbreviated messages
    ''' go to the default log file. Detail messages go to fileName when one is given, and are echoed
    ''' to the screen in manual mode only when there is no file name. If writing fails, the message
    ''' is appended to ErrorsGoogleSync.txt in the application base directory.
    ''' </summary>
    Public Sub logMessage(message As String, level As Integer, Optional fileName As String = "")
        ' The filter uses the numeric order of loggingLevel, so errors pass at every setting and
        ' detail passes only at detail or extreme.
        If level <= miLoggingLevel Then
            Try
                Select Case level
                    Case loggingLevel.errors
                        If manualMode Then
                        End If
                        writeToFile(message, False, "")
                    Case loggingLevel.detail
                        ' Detail messages with a file name usually carry large XML bodies, so they
                        ' go only to their own file.
                        If manualMode And fileName = "" Then
                            writeToScreen(message)
                        End If
                        writeToFile(message, False, fileName)
                    Case loggingLevel.abbreviated
                        If manualMode Then
                            writeToScreen(message)
                        End If
                        writeToFile(message, False, "")
                End Select
            Catch ex As Exception
                ' The fallback writer opens the file in append mode. A failure here is not caught
                ' and reaches the caller of logMessage.
                Dim sw As StreamWriter
                sw = New StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "ErrorsGoogleSync.txt", True)
                sw.WriteLine("Unable to write to GoogleSync Log file.  " & message)
                sw.Close()
                sw = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Appends the message and a line break to txtWatch, then calls DoEvents late-bound on this so
    ''' the text is repainted during a long sync.
    ''' </summary>
    Private Sub writeToScreen(message As String)
        txtWatch.Text = u.OverrideBlank(txtWatch.Text) & message & vbNewLine
        Me.this.DoEvents()
    End Sub

    Public Function getFoldersXML() As String
        Return folderXML
    End Function

    ''' <summary>
    ''' Returns the text from the last buildRequest, which ping and requestUsers have just sent.
    ''' </summary>
    Public Function getRequestXML() As String
        Return requestXML
    End Function

    ''' <summary>
    ''' Shared so it can be used without an instance. It creates a new Support.Utilities and posts
    ''' the data to the fixed page /dataExchange/googlesync.aspx on the given endpoint. An empty
    ''' port becomes "80" and an empty SSL flag becomes False. Every failure is rethrown with a
    ''' COMMUNICATIONS prefix.
    ''' </summary>
    Public Shared Function HTTPSend(strEndPoint As String, Optional strPostData As String = "", Optional strPort As String = "", Optional strUseSSL As String = "", Optional oSendHeaders As System.Net.WebHeaderCollection = Nothing, Optional strMethod As String = "POST", Optional strUID As String = "", Optional strPWD As String = "") As String
        Dim oUtilities As New Support.Utilities
        Try
            ' The port travels as a string and is later converted with CInt and CShort. A
            ' non-numeric port, or one above 32767, throws and is wrapped below.
            If strPort = "" Then strPort = "80"
            If strUseSSL = "" Then strUseSSL = CStr(False)
            ' oSendHeaders, strMethod, strUID and strPWD are accepted but not passed on, so every
            ' call is the same POST.
            Return oUtilities.MS_HTTPPost(strEndPoint, strPostData, "/dataExchange/googlesync.aspx", CShort(CInt(strPort)), CBool(strUseSSL))
        Catch ex As Exception
            Throw New Exception("COMMUNICATIONS: " & ex.Message & " " & Erl())
        End Try
    End Function

#End Region

#Region "Utility Functions"

    ''' <summary>
    ''' Adds the field when it is absent and replaces it otherwise. This lets generateEventDetails
    ''' write into an event fetched from Google while keeping every field it does not touch.
    ''' </summary>
    Private Sub generateEventProperty(ByRef eventObj As ASObject, field As String, value As Object)
        If eventObj(field) Is Nothing Then
            eventObj.Add(field, value)
        Else
            eventObj(field) = value
        End If
    End Sub

    ''' <summary>
    ''' Builds or updates a Google event object from a server event element: summary, description,
    ''' location, start and end with the zone name, an RRULE when isRecurring is set, fixed
    ''' reminders, transparency and visibility. It has no Try, so a missing child element or a bad
    ''' number throws to addEvents or updateEvents.
    ''' </summary>
    Private Function generateEventDetails(eventElement As XmlElement, Optional existingEvent As ASObject = Nothing) As ASObject
        Dim endDate As Date
        Dim oEvent As New ASObject
        Dim isAllDay As Boolean
        Dim oEnd As New ASObject
        Dim oStart As New ASObject
        Dim oReminderItem As ASObject
        Dim oReminders() As ASObject
        Dim oReminder As ASObject
        Dim startDate As Date
        Dim doc As New XmlDocument
        ' timeZoneInfo holds XML as text. It is parsed into its own document so that timeZone/tzid
        ' can supply the zone name sent with start and end.
        doc.LoadXml(eventElement.SelectSingleNode("timeZoneInfo").InnerText)
        Dim sByRule, sBySetPos, sFreq, sInterval, recurrenceRule, sEndTypeOpts, sEndType As String

        ' With an existing event the same object is filled, so the caller's ASObject is changed in
        ' place.
        If existingEvent IsNot Nothing Then
            oEvent = existingEvent
        End If
        generateEventProperty(oEvent, "summary", eventElement.SelectSingleNode("subject").InnerText)
        generateEventProperty(oEvent, "description", eventElement.SelectSingleNode("body").InnerText)
        generateEventProperty(oEvent, "location", eventElement.SelectSingleNode("location").InnerText)

        ' The element's times pass through u.ToLocalTime with the element's own timeZoneIndex
        ' before formatting. The zone name from tzid is sent next to them.
        If CBool(eventElement.SelectSingleNode("allDayEvent").InnerText) Then
            startDate = u.ToLocalTime(CDate(eventElement.SelectSingleNode("startDateTime").InnerText), CInt(eventElement.SelectSingleNode("timeZoneIndex").InnerText), -1, #1/1/1900#)
            endDate = u.ToLocalTime(CDate(eventElement.SelectSingleNode("endDateTime").InnerText), CInt(eventElement.SelectSingleNode("timeZoneIndex").InnerText), -1, #1/1/1900#)

            ' All-day events send date values such as yyyy-09-02, without a time part.
            oStart.Add("date", FormatICSDate(startDate, False, "-"))
            oStart.Add("timeZone", doc.SelectSingleNode("timeZone/tzid").InnerText)
            oEnd.Add("date", FormatICSDate(endDate, False, "-"))
            oEnd.Add("timeZone", doc.SelectSingleNode("timeZone/tzid").InnerText)
        Else
            startDate = u.ToLocalTime(CDate(eventElement.SelectSingleNode("startDateTime").InnerText), CInt(eventElement.SelectSingleNode("timeZoneIndex").InnerText), -1, #1/1/1900#)
            endDate = u.ToLocalTime(CDate(eventElement.SelectSingleNode("endDateTime").InnerText), CInt(eventElement.SelectSingleNode("timeZoneIndex").InnerText), -1, #1/1/1900#)

            ' Timed events send dateTime values such as yyyy-09-02T07:05:00, with seconds always
            ' 00 and no offset, leaving the zone to the timeZone property.
            oStart.Add("dateTime", FormatICSDate(startDate, True, "-", ":"))
            oStart.Add("timeZone", doc.SelectSingleNode("timeZone/tzid").InnerText)
            oEnd.Add("dateTime", FormatICSDate(endDate, True, "-", ":"))
            oEnd.Add("timeZone", doc.SelectSingleNode("timeZone/tzid").InnerText)
        End If

        generateEventProperty(oEvent, "start", oStart)
        generateEventProperty(oEvent, "end", oEnd)

        ' The RRULE is assembled as FREQ, BYDAY, INTERVAL, BYSETPOS, then COUNT or UNTIL. For
        ' example, weekly on Monday and Wednesday, interval 2, 5 occurrences and set position 0
        ' give RRULE:FREQ=WEEKLY;BYDAY=MO,WE;INTERVAL=2;COUNT=5.
        If CBool(eventElement.SelectSingleNode("isRecurring").InnerText) Then
            If CBool(eventElement.SelectSingleNode("allDayEvent").InnerText) Then
                isAllDay = False
            Else
                isAllDay = True
            End If

            'To build our recurrence string for google, we basically need to build a string like this:
            ' FREQ=MONTHLY;UNTIL=20110902;INTERVAL=1
            'FREQ is the frequency of the recurrence type (which for DORLEMEX corresponds to DAILY, WEEKLY, MONTHLY, or YEARLY)
            sFreq = "FREQ=" & eventElement.SelectSingleNode("recurFrequency").InnerText.ToString.ToUpper & ";"
            ' The end type is matched in lower case. "occurence" selects COUNT, "date" selects
            ' UNTIL, and any other value leaves the rule without an end.
            sEndTypeOpts = ""
            sEndType = eventElement.SelectSingleNode("recurEndType").InnerText.ToString.ToLower
            Select Case sEndType
                Case "occurence"
                    sEndTypeOpts = "COUNT=" & eventElement.SelectSingleNode("recurCount").InnerText
                Case "date"
                    ' UNTIL is the day after the range end, written as a date only with no
                    ' separators, so an end on day 2 gives a value ending in 03.
                    sEndTypeOpts = "UNTIL=" & FormatICSDate(CDate(eventElement.SelectSingleNode("recurrenceRangeEnd").InnerText).AddDays(1), False)
            End Select

            sInterval = ""

            ' AndAlso keeps CDbl from running on an empty interval. An empty value or zero writes
            ' no INTERVAL, which Google treats as 1.
            If eventElement.SelectSingleNode("recurInterval").InnerText.Length > 0 AndAlso CDbl(eventElement.SelectSingleNode("recurInterval").InnerText) <> 0 Then
                sInterval = "INTERVAL=" & eventElement.SelectSingleNode("recurInterval").InnerText & ";"
            End If

            sBySetPos = ""
            sByRule = ""

            'The RRULE: definition string supports limiting the rule to certain days of the week (BYDAY),
            ' optionally prefixed with the position of the day within the month.
            If CDbl(eventElement.SelectSingleNode("recur_SU").InnerText) = 1 Then
                ' Days are added in the fixed order Sunday to Saturday. The first one starts
                ' BYDAY= and each later one adds a comma.
                If sByRule <> "" Then
                    sByRule &= ","
                ElseIf sByRule = "" Then
                    sByRule = "BYDAY="
                End If
                ' A positive set position prefixes each day, so position 2 with Monday gives 2MO.
                ' An empty recurBySetPos makes CDbl throw once any day flag is 1.
                If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                    sByRule &= "SU"
                ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                    sByRule &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "SU"
                End If
            End If

            If CDbl(eventElement.SelectSingleNode("recur_MO").InnerText) = 1 Then
                If sByRule <> "" Then
                    sByRule &= ","
                ElseIf sByRule = "" Then
                    sByRule = "BYDAY="
                End If
                If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                    sByRule &= "MO"
                ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                    sByRule &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "MO"
                End If
            End If

            If CDbl(eventElement.SelectSingleNode("recur_TU").InnerText) = 1 Then
                If sByRule <> "" Then
                    sByRule &= ","
                ElseIf sByRule = "" Then
                    sByRule = "BYDAY="
                End If
                If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                    sByRule &= "TU"
                ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                    sByRule &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "TU"
                End If
            End If

            If CDbl(eventElement.SelectSingleNode("recur_WE").InnerText) = 1 Then
                If sByRule <> "" Then
                    sByRule &= ","
                ElseIf sByRule = "" Then
                    sByRule = "BYDAY="
                End If
                If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                    sByRule &= "WE"
                ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                    sByRule &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "WE"
                End If
            End If

            If CDbl(eventElement.SelectSingleNode("recur_TH").InnerText) = 1 Then
                If sByRule <> "" Then
                    sByRule &= ","
                ElseIf sByRule = "" Then
                    sByRule = "BYDAY="
                End If
                If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                    sByRule &= "TH"
                ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                    sByRule &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "TH"
                End If
            End If

            If CDbl(eventElement.SelectSingleNode("recur_FR").InnerText) = 1 Then
                If sByRule <> "" Then
                    sByRule &= ","
                ElseIf sByRule = "" Then
                    sByRule = "BYDAY="
                End If
                If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                    sByRule &= "FR"
                ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                    sByRule &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "FR"
                End If
            End If

            If CDbl(eventElement.SelectSingleNode("recur_SA").InnerText) = 1 Then
                If sByRule <> "" Then
                    sByRule &= ","
                ElseIf sByRule = "" Then
                    sByRule = "BYDAY="
                End If
                If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                    sByRule &= "SA"
                ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                    sByRule &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "SA"
                End If
            End If

            ' The semicolon is added only when at least one day was set, so a rule without days
            ' has no BYDAY part.
            If sByRule <> "" Then sByRule &= ";"

            'Monthly recurrences on the nth weekday or on the nth weekend day are written with BYSETPOS:
            '  MO,TU,WE,TH,FR with setpos (aka nth weekday of the month)
            '  SA,SU with setpos (aka nth weekend day of the month)
            If (CDbl(eventElement.SelectSingleNode("recur_SA").InnerText) = 0 And
                    CDbl(eventElement.SelectSingleNode("recur_SU").InnerText) = 0 And
                    CDbl(eventElement.SelectSingleNode("recur_MO").InnerText) = 1 And
                    CDbl(eventElement.SelectSingleNode("recur_TU").InnerText) = 1 And
                    CDbl(eventElement.SelectSingleNode("recur_WE").InnerText) = 1 And
                    CDbl(eventElement.SelectSingleNode("recur_TH").InnerText) = 1 And
                    CDbl(eventElement.SelectSingleNode("recur_FR").InnerText) = 1 And
                    eventElement.SelectSingleNode("recurFrequency").InnerText = "MONTHLY" And
                    eventElement.SelectSingleNode("recurBySetPos").InnerText <> "") Then
                ' All five weekdays with MONTHLY and a set position are sent as a weekday set
                ' narrowed by BYSETPOS, replacing the per-day prefixes built above. For example,
                ' position 1 yields BYDAY=MO,TU,WE,TH,FR;BYSETPOS=1.
                sByRule = "BYDAY=MO,TU,WE,TH,FR;"
                sBySetPos = "BYSETPOS=" & eventElement.SelectSingleNode("recurBySetPos").InnerText & ";"
            ElseIf (CDbl(eventElement.SelectSingleNode("recur_SA").InnerText) = 1 And
                    CDbl(eventElement.SelectSingleNode("recur_SU").InnerText) = 1 And
                    CDbl(eventElement.SelectSingleNode("recur_MO").InnerText) = 0 And
                    CDbl(eventElement.SelectSingleNode("recur_TU").InnerText) = 0 And
                    CDbl(eventElement.SelectSingleNode("recur_WE").InnerText) = 0 And
                    CDbl(eventElement.SelectSingleNode("recur_TH").InnerText) = 0 And
                    CDbl(eventElement.SelectSingleNode("recur_FR").InnerText) = 0 And
                    eventElement.SelectSingleNode("recurFrequency").InnerText = "MONTHLY" And
                    CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0) Then
                ' Both weekend days with MONTHLY and a positive set position are sent in the same
                ' way, as BYDAY=SU,SA;BYSETPOS=n.
                sByRule = "BYDAY=SU,SA;"
                sBySetPos = "BYSETPOS=" & eventElement.SelectSingleNode("recurBySetPos").InnerText & ";"
            End If

            ' The empty parts add nothing, so the order stays valid however many parts were built.
            recurrenceRule = "RRULE:" & sFreq & sByRule & sInterval & sBySetPos & sEndTypeOpts

            ' Google takes recurrence as an array of rule lines, and this code always sends
            ' exactly one.
            generateEventProperty(oEvent, "recurrence", New String() {CStr(recurrenceRule)})
        End If

        oReminderItem = New ASObject
        oReminder = New ASObject
        ' Visual Basic array bounds are inclusive, so upper bound 1 gives two slots: a fixed email
        ' reminder and a popup reminder.
        oReminders = New ASObject(1) {}
        oReminderItem = New ASObject
        oReminderItem.Add("method", "email")
        oReminderItem.Add("minutes", "10")
        oReminders.SetValue(oReminderItem, 0)
        oReminderItem = New ASObject
        oReminderItem.Add("method", "popup")
        ' The popup minutes come straight from the reminder element, which appendEvent fills from
        ' the last popup override when reading back.
        oReminderItem.Add("minutes", eventElement.SelectSingleNode("reminder").InnerText)
        oReminders.SetValue(oReminderItem, 1)
        oReminder.Add("overrides", oReminders)
        oReminder.Add("useDefault", "false")
        generateEventProperty(oEvent, "reminders", oReminder)

        ' Any showTimeAs other than 3 or 4 makes the event transparent. Nothing is written
        ' otherwise, so an updated event keeps whatever transparency Google already had.
        If CDbl(eventElement.SelectSingleNode("showTimeAs").InnerText) <> 3 And CDbl(eventElement.SelectSingleNode("showTimeAs").InnerText) <> 4 Then
            generateEventProperty(oEvent, "transparency", "transparent")
        End If

        ' Like transparency, visibility is only ever set to private here and never cleared, so on
        ' an update a non-private flag leaves Google's current visibility unchanged.
        If u.DBBool(eventElement.SelectSingleNode("isPrivate").InnerText) Then
            generateEventProperty(oEvent, "visibility", "private")
        End If

        ' Returns the filled object. With an existing event this is the same reference the caller
        ' passed in.
        Return oEvent
    End Function

#End Region


End Class
End Namespace
