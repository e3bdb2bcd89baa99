Imports nsoftware.IPWorksSSL
Imports System.Globalization
Imports System.Xml
Imports System.Security.Cryptography
Imports System.IO
Imports System.Math
Imports System.Net
Imports System.Web
Imports System.Web.HttpUtility
Imports WelneLio.Support
Imports WelneLio.Support.Common
Imports WelneLio.Framework.sStatus
Imports com.TheSilentGroup.Fluorine
Imports nsoftware.InEBank
Imports DDay.iCal
Imports DDay.iCal.Serialization
Imports DDay.iCal.Serialization.iCalendar

Namespace Framework.Sync
''' <summary>
''' Synchronises calendar folders with Google's CalDAV service through the IPWorks Caldavs
''' component. getEvents pulls events into an XML string of &lt;event&gt; and &lt;checkForDelete&gt;
''' elements, and addEvents pushes events described in a response document back as iCalendar PUTs.
''' All report results arrive through the component's OnEventDetails event, so the handler, the flag
''' mbCheckDeletesEnabled and the shared folder, token and string fields decide where each event
''' lands. A token must be loaded, by initGoogleCred or getEvents, before addEvents runs.
''' </summary>
Public Class GoogleSyncCalDAV


#Region "Declarations"

    Public Const URL As String = "https://apidata.googleusercontent.com/caldav/v2/"

    Public Const GOOGLE_CLIENT_ID As String = "<GOOGLE_CLIENT_ID>"
    Public Const GOOGLE_CLIENT_SECRET As String = "<GOOGLE_CLIENT_SECRET>"
    Public Const GOOGLE_REDIRECT_URI As String = "urn:ietf:wg:oauth:2.0:oob"

    Public Const nSoftware_RUNTIME_LICENSE As String = "<NSOFTWARE_RUNTIME_LICENSE>"

    ''' <summary>
    ''' Grows across every getEvents call on this instance, because each call appends its
    ''' calEventXML here; getEventsXML returns it as is.
    ''' </summary>
    Private eventsXML As String
    ''' <summary>
    ''' Holds the XML produced by one getEvents call; it is emptied before the first report, and
    ''' both report passes (changed events, then delete checks) append to it.
    ''' </summary>
    Private calEventXML As String
    ''' <summary>
    ''' Receives one checkForDelete for each event appended by appendEvent and is only ever added to
    ''' in this class, so the count getEvents logs covers every appended event on this instance.
    ''' </summary>
    Private checkForDeleteArray As New ArrayList
    ''' <summary>
    ''' Keys of the form UID|RecurrenceId for instance overrides already emitted during the current
    ''' getEvents call; cleared when each call starts.
    ''' </summary>
    Private exceptionsArray As New ArrayList
    Private manualMode As Boolean = False
    ''' <summary>
    ''' Index passed to TimeZones.GetTimeZone; its offsets convert all-day and floating (no trailing
    ''' Z) times in appendEvent.
    ''' </summary>
    Private mlTimeZoneIndex As Long
    Private mlUserKey As Long
    Private u As New Support.Utilities
    ''' <summary>
    ''' Used for every ParseExact, so the fixed iCalendar patterns parse the same under any machine
    ''' culture.
    ''' </summary>
    Private provider As System.Globalization.CultureInfo = CultureInfo.InvariantCulture
    Private WithEvents calDAVEvents As Caldavs = New Caldavs
    ''' <summary>
    ''' Lower bound of the current report, in yyyyMMddTHHmmssZ form; the event handler skips events
    ''' whose LastModified is not later than it.
    ''' </summary>
    Private sLastSyncDate As String
    ''' <summary>
    ''' Report filter type for getEvents; only initGoogleCred sets it, so that call must come first
    ''' for the filter to be vtEvent.
    ''' </summary>
    Private msGoogleEventType As VEventTypes
    ''' <summary>
    ''' Routes OnEventDetails: False sends events to appendEvent, True turns them into
    ''' &lt;checkForDelete&gt; elements. getEvents sets it True before appendDeletes, and only
    ''' initGoogleCred sets it back to False.
    ''' </summary>
    Private mbCheckDeletesEnabled As Boolean = False
    ''' <summary>
    ''' Folder node of the running getEvents call; the handler and appendEvent read its folderID to
    ''' build each event's resource path.
    ''' </summary>
    Private currentFolder As System.Xml.XmlNode
    ''' <summary>
    ''' Set True when getEvents or appendEvent catch an error; reset to False at the start of
    ''' getEvents.
    ''' </summary>
    Protected Friend exceptionRaised As Boolean = False
    Private d As New DAL
    Public mlCompanyKey As Long

    Private [this] As Object
    Private txtWatch As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Highest loggingLevel that logMessage writes; the constructor replaces this default with its
    ''' loggingLevel argument.
    ''' </summary>
    Private miLoggingLevel As Integer = loggingLevel.detail

    ''' <summary>
    ''' The instance whose OnEventDetails is handled below; because it is declared WithEvents,
    ''' assigning a new instance (as addEvents does) moves the handler to that instance.
    ''' </summary>
    Private WithEvents _cDAV As Caldavs = New Caldavs

    ''' <summary>
    ''' OAuth token shared by all calls: initToken loads it lazily, getEvents discards it for each
    ''' folder, and addEvents renews it when expired.
    ''' </summary>
    Private token As GoogleToken

#End Region

    ''' <summary>
    ''' Builds and configures a component only when the field is Nothing, and that path reads
    ''' token.authToken, so token must already be set. An existing instance is returned with its
    ''' settings untouched, which is why callers set RuntimeLicense and Authorization themselves.
    ''' </summary>
    Public ReadOnly Property cDAV As Caldavs
        Get
            If _cDAV Is Nothing Then
                _cDAV = New Caldavs
                With _cDAV
                    .RuntimeLicense = nSoftware_RUNTIME_LICENSE
                    .AuthScheme = CaldavsAuthSchemes.authOAuth
                    .Authorization = token.authToken
                End With
            End If
            Return _cDAV
        End Get
    End Property

    ''' <summary>
    ''' Loads the token for mlUserKey only when none is held, then returns its authentication state;
    ''' getEvents stops early on False.
    ''' </summary>
    Private Function initToken() As Boolean
        If token Is Nothing Then
            token = getToken(mlUserKey)
        End If
        Return token.isAuthenticated
    End Function

    ''' <summary>
    ''' Shared, so nothing is stored on an instance; each call loads a new token for userKey and
    ''' returns its toASObject form.
    ''' </summary>
    Public Shared Function getUserAuthValues(userKey As Long) As ASObject
        Return getToken(userKey).toASObject
    End Function

    Public Shared Function getToken(userKey As Long) As GoogleToken
        Dim t As GoogleToken = New GoogleToken(userKey)
        Return t
    End Function

    ''' <summary>
    ''' Joins URL and calendarID, each passed through u.EndsWith, with endsWith supplied as the
    ''' ending for the calendar part.
    ''' </summary>
    Public Function getPath(calendarID As String, Optional endsWith As String = "/") As String
        Return u.EndsWith(URL, "/") & u.EndsWith(u.OverrideBlank(calendarID), endsWith)
    End Function


    ''' <summary>
    ''' logMessage compares levels as numbers, so the declaration order is the verbosity order:
    ''' errors 0, abbreviated 1, detail 2, extreme 3.
    ''' </summary>
    Public Enum loggingLevel
        errors
        abbreviated
        detail
        extreme
    End Enum

    ''' <summary>
    ''' Only the logging level and the time zone index are kept; the connection used by
    ''' getDORLEMEXEvent is set here from Common.gsConn.
    ''' </summary>
    Public Sub New(ByVal webPublicSiteAddress As String, Optional ByVal applicationFolderKey As Long = 0, Optional ByVal loggingKey As String = "", _
                   Optional ByVal loggingLevel As Integer = loggingLevel.abbreviated, Optional timeZoneIndex As Integer = 35)
        miLoggingLevel = loggingLevel
        mlTimeZoneIndex = timeZoneIndex
        d.SetConnection(Common.gsConn)
    End Sub

    'This function returns the tag (<tagName>value</tagName>) for XML posting.
    Private Function generateChildNode(ByVal elementName As String, Optional ByVal value As String = "", Optional useCData As Boolean = False) As String
        Dim s As String = "<" & elementName & ">"
        ' An empty value yields an empty element pair such as <x></x>.
        If value <> "" Then
            If useCData Then
                ' CDATA markers already inside the value are removed first, so text such as a]]>b
                ' becomes ab and cannot close the section early.
                Dim sIntersectionString As String = value.Replace("<![CDATA[", "")
                sIntersectionString = sIntersectionString.Replace("]]>", "")
                s &= "<![CDATA["
                s &= sIntersectionString
                s &= "]]>"
            Else
                ' Without CDATA the value goes in unescaped; the only such call in this class
                ' passes an empty string, which gives <recurrenceID></recurrenceID>.
                s &= value
            End If
        End If
        s &= "</" & elementName & ">"
        Return s
    End Function

#Region "Main Functions"
    ''' <summary>
    ''' Prepares the component and token from a response element. The userKey child selects the
    ''' token, and the userID attribute becomes the CalDAV user. It also fixes the report event type
    ''' and clears mbCheckDeletesEnabled, so the next getEvents routes events to appendEvent. Errors
    ''' are logged, not rethrown, and mlUserKey is left unchanged.
    ''' </summary>
    Public Sub initGoogleCred(ByVal responseElement As System.Xml.XmlNode)
        Try

            With cDAV
                ' The userKey text is converted implicitly to Long; non-numeric text throws into
                ' the catch below.
                token = getToken(responseElement.SelectSingleNode("userKey").InnerText)
                .RuntimeLicense = nSoftware_RUNTIME_LICENSE
                .User = responseElement.SelectSingleNode("@userID").InnerText
                .AuthScheme = CaldavsAuthSchemes.authOAuth
                .Authorization = token.authToken
                msGoogleEventType = VEventTypes.vtEvent
                mbCheckDeletesEnabled = False
            End With
        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION: initGoogleCred " & ex.Message, loggingLevel.errors)
        End Try
    End Sub


    ''' <summary>
    ''' Runs two CalDAV reports for one folder. The first runs while mbCheckDeletesEnabled is still
    ''' False, and appendEvent turns its recently modified events into &lt;event&gt; elements. The
    ''' second, in appendDeletes, lists every event in a fixed window as &lt;checkForDelete&gt;
    ''' elements. Both outputs collect in calEventXML, which is then added to eventsXML. Any error
    ''' sets exceptionRaised and is logged instead of thrown.
    ''' </summary>
    Public Sub getEvents(ByVal folder As System.Xml.XmlNode)
        Try
            exceptionRaised = False
            exceptionsArray.Clear()
            logMessage("    STARTING - getEvents (CalDAV)", loggingLevel.detail)
            currentFolder = folder
            ' A folder with a positive userKey syncs with that user's token; otherwise the
            ' googleCalDAVPublicUserKey node supplies the user.
            If u.OverrideBlank(currentFolder.SelectSingleNode("userKey").InnerText, "0") > 0 Then
                mlUserKey = currentFolder.SelectSingleNode("userKey").InnerText
            Else
                mlUserKey = currentFolder.SelectSingleNode("googleCalDAVPublicUserKey").InnerText
            End If
            ' Dropping the token forces initToken to load this folder's user instead of reusing
            ' the previous folder's token.
            token = Nothing
            If Not initToken() Then Exit Sub

            With cDAV
                .RuntimeLicense = nSoftware_RUNTIME_LICENSE
                .ReportFilter.EventType = msGoogleEventType
                .ReportFilter.ReturnCalendarData = True
                .ReportFilter.StartDate = ""
                .ReportFilter.Property = ""
                .ReportFilter.CustomFilter = ""
                .Authorization = token.authToken

                ' First sync starts 24 months back. The backslashes make T and Z literal
                ' characters; the digits come from Now, the local clock.
                If currentFolder.SelectSingleNode("lastSync").InnerText = "" Then
                    sLastSyncDate = Now.AddMonths(-24).ToString("yyyyMMdd\THHmmss\Z")
                    .ReportFilter.StartDate = sLastSyncDate
                Else
                    Dim lastSyncDate As DateTime = DateTime.Parse(currentFolder.SelectSingleNode("lastSync").InnerText)
                    ' Later syncs reach 14 days before lastSync, so events edited shortly before
                    ' the previous run are seen again; a lastSync on the 20th gives a start on the
                    ' 6th at the same time of day.
                    Dim newSyncDate As DateTime = lastSyncDate.AddDays(-14)
                    sLastSyncDate = newSyncDate.ToString("yyyyMMdd\THHmmss\Z")
                    .ReportFilter.StartDate = sLastSyncDate
                End If
                ' The largest DateTime is used as the end, so the report has no practical upper
                ' bound.
                .ReportFilter.EndDate = DateTime.MaxValue.ToString("yyyyMMdd\THHmmss\Z")

                .Timeout = 0
                calEventXML = ""
                logMessage("resourceURI = https://apidata.googleusercontent.com/caldav/v2/" & currentFolder.SelectSingleNode("folderID").InnerText & "/events/", loggingLevel.abbreviated)
                ' Each event in the report raises OnEventDetails; sLastSyncDate and currentFolder
                ' must already be set, because the handler reads both.
                .GetCalendarReport(URL & currentFolder.SelectSingleNode("folderID").InnerText & "/events/")
            End With
            ' Must be set before appendDeletes, otherwise the second report would send its events
            ' through appendEvent again instead of producing checkForDelete entries.
            mbCheckDeletesEnabled = True
            logMessage("Starting appendDeletes (CalDAV)", loggingLevel.abbreviated)
            appendDeletes(currentFolder)
            eventsXML += calEventXML
            ' Counts checkForDeleteArray, so the figure is the number of events appendEvent has
            ' appended on this instance, not the number of checkForDelete elements.
            logMessage("          - GetEvents ... Number of Records: " & checkForDeleteArray.Count, loggingLevel.abbreviated)
        Catch ex As Exception
            exceptionRaised = True
            logMessage("      ERROR - in getEvents ... " & ex.Message, loggingLevel.errors)
        End Try
    End Sub

    ''' <summary>
    ''' Called once per event in a report; mbCheckDeletesEnabled chooses the output form. A parse or
    ''' lookup error is logged with the partial XML, and that event is dropped.
    ''' </summary>
    Private Sub _cDAV_OnEventDetails(sender As Object, e As CaldavsEventDetailsEventArgs) Handles _cDAV.OnEventDetails
        Dim xEventDoc As String = ""
        Try


            ' Delete-check pass: records only the resource path, built the same way as the id in
            ' appendEvent, and the raw LastModified string.
            If mbCheckDeletesEnabled Then
                'insert new record into collection (for later deleting)
                xEventDoc += "<checkForDelete>"

                xEventDoc += generateChildNode("dataStoreItemID", URL & currentFolder.SelectSingleNode("folderID").InnerText & "/events/" & cDAV.UID & ".ics", True)
                xEventDoc += generateChildNode("lastModified", cDAV.LastModified, True)
                xEventDoc += "</checkForDelete>"
                calEventXML += xEventDoc
            ElseIf cDAV.UID.ToString() > "" And Not hasExceptionBeenProcessed(cDAV.UID & "|" & cDAV.Recurrence.RecurrenceId) Then
                'insert all other events
                If Date.Compare(DateTime.ParseExact(cDAV.LastModified, "yyyyMMddTHHmmssZ", provider), DateTime.ParseExact(sLastSyncDate, "yyyyMMddTHHmmssZ", provider)) > 0 Then
                    ' Reached for events with a non-empty UID whose UID|RecurrenceId key is not
                    ' yet in exceptionsArray, and whose LastModified is strictly later than
                    ' sLastSyncDate under the same yyyyMMddTHHmmssZ pattern. VB And does not
                    ' short-circuit, so hasExceptionBeenProcessed runs even for an empty UID. A
                    ' LastModified in any other form makes ParseExact throw, and the event is
                    ' logged and skipped.
                    appendEvent(sender, e)
                End If
            End If

        Catch ex As Exception
            logMessage("********** ERROR EXCEPTION _cDAV_OnEventDetails:  " & xEventDoc & " -- " & ex.Message, loggingLevel.errors)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the component's current event into one &lt;event&gt; element appended to calEventXML,
    ''' and records it in checkForDeleteArray. Dates are first normalised to yyyyMMddTHHmmss with an
    ''' optional Z, then converted according to whether the event is all-day, UTC or floating. If
    ''' any step throws, the whole element is dropped, exceptionRaised is set and the partial XML is
    ''' logged.
    ''' </summary>
    Private Sub appendEvent(ByVal sender As Object, ByVal e As CaldavsEventDetailsEventArgs)
        Dim sStartDateTime As String = ""
        Dim sEndDateTime As String = ""
        Dim bAllDayEvent As Boolean = False
        Dim xEventDoc As String = ""

        Try
            logMessage("      STARTING - appendEvent CalDAV", loggingLevel.detail)

            xEventDoc = "<event>"
            ' An 8-character StartDate is date-only (yyyyMMdd); T000000 is appended so it parses
            ' as midnight.
            If cDAV.StartDate.Length > 8 Then
                sStartDateTime = cDAV.StartDate
            Else
                sStartDateTime = cDAV.StartDate & "T000000"
            End If

            If cDAV.EndDate.Length > 8 Then
                sEndDateTime = cDAV.EndDate
            Else
                ' A missing end is taken as equal to the start, giving a zero-length event.
                If cDAV.EndDate.Length = 0 Then
                    sEndDateTime = sStartDateTime
                Else
                    sEndDateTime = cDAV.EndDate & "T000000"
                End If
            End If

            'Don't think that Start and End dates are always the same
            If cDAV.StartDate.Length = 8 Then
                ' A date-only start marks the event all-day, whatever form the end date has.
                bAllDayEvent = True
                xEventDoc += generateChildNode("allDayEvent", "True", True)

                ' Daylight or standard offset is chosen once, from the start, and subtracted from
                ' both ends; with an offset of -300 minutes, midnight becomes 05:00.
                If TimeZones.GetTimeZone(mlTimeZoneIndex).IsDaylightSavingTime(DateTime.ParseExact(sStartDateTime, "yyyyMMddTHHmmss", provider)) Then
                    xEventDoc += generateChildNode("startDate", DateTime.ParseExact(sStartDateTime, "yyyyMMddTHHmmss", provider).AddMinutes(TimeZones.GetTimeZone(mlTimeZoneIndex).DaylightOffset.TotalMinutes * -1), True)
                    ' The end also loses one minute, so with that offset an exclusive next-day
                    ' midnight end becomes 04:59 of the next day rather than 05:00.
                    xEventDoc += generateChildNode("endDate", DateTime.ParseExact(sEndDateTime, "yyyyMMddTHHmmss", provider).AddMinutes(TimeZones.GetTimeZone(mlTimeZoneIndex).DaylightOffset.TotalMinutes * -1).AddMinutes(-1), True)
                Else
                    xEventDoc += generateChildNode("startDate", DateTime.ParseExact(sStartDateTime, "yyyyMMddTHHmmss", provider).AddMinutes(TimeZones.GetTimeZone(mlTimeZoneIndex).StandardOffset.TotalMinutes * -1), True)
                    xEventDoc += generateChildNode("endDate", DateTime.ParseExact(sEndDateTime, "yyyyMMddTHHmmss", provider).AddMinutes(TimeZones.GetTimeZone(mlTimeZoneIndex).StandardOffset.TotalMinutes * -1).AddMinutes(-1), True)
                End If
            Else
                xEventDoc += generateChildNode("allDayEvent", "False", True)
                ' A trailing Z marks UTC. Both values are parsed with the Z pattern, so
                ' sEndDateTime must also end in Z, or ParseExact throws and the event is dropped.
                If Right(sStartDateTime, 1) = "Z" Then
                    xEventDoc += generateChildNode("startDate", DateTime.ParseExact(sStartDateTime, "yyyyMMddTHHmmssZ", provider).ToUniversalTime, True)
                    xEventDoc += generateChildNode("endDate", DateTime.ParseExact(sEndDateTime, "yyyyMMddTHHmmssZ", provider).ToUniversalTime, True)
                Else
                    ' Without Z the time is floating. It is converted with the configured zone's
                    ' offset as in the all-day case, but without the one-minute trim.
                    If TimeZones.GetTimeZone(mlTimeZoneIndex).IsDaylightSavingTime(DateTime.ParseExact(sStartDateTime, "yyyyMMddTHHmmss", provider)) Then
                        xEventDoc += generateChildNode("startDate", DateTime.ParseExact(sStartDateTime, "yyyyMMddTHHmmss", provider).AddMinutes(TimeZones.GetTimeZone(mlTimeZoneIndex).DaylightOffset.TotalMinutes * -1), True)
                        xEventDoc += generateChildNode("endDate", DateTime.ParseExact(sEndDateTime, "yyyyMMddTHHmmss", provider).AddMinutes(TimeZones.GetTimeZone(mlTimeZoneIndex).DaylightOffset.TotalMinutes * -1), True)
                    Else
                        xEventDoc += generateChildNode("startDate", DateTime.ParseExact(sStartDateTime, "yyyyMMddTHHmmss", provider).AddMinutes(TimeZones.GetTimeZone(mlTimeZoneIndex).StandardOffset.TotalMinutes * -1), True)
                        xEventDoc += generateChildNode("endDate", DateTime.ParseExact(sEndDateTime, "yyyyMMddTHHmmss", provider).AddMinutes(TimeZones.GetTimeZone(mlTimeZoneIndex).StandardOffset.TotalMinutes * -1), True)
                    End If
                End If
            End If

            ' A non-empty RRULE is passed through unchanged inside <recurrenceRules>.
            If cDAV.Recurrence.Rule.Length > 0 Then
                xEventDoc += generateChildNode("isRecurring", "True", True)
                xEventDoc += "<recurrenceRules>"
                xEventDoc += generateChildNode("recurrenceRule", cDAV.Recurrence.Rule, True)
                xEventDoc += "</recurrenceRules>"
            Else
                xEventDoc += generateChildNode("isRecurring", "False", True)
            End If

            ' A RECURRENCE-ID marks an overridden instance (instanceType 3; otherwise 1). It is
            ' either date-only (8 characters) or a date-time whose Z is removed before parsing.
            If cDAV.Recurrence.RecurrenceId.Length > 0 Then
                xEventDoc += generateChildNode("instanceType", 3, True)
                If cDAV.Recurrence.RecurrenceId.Length = 8 Then
                    xEventDoc += generateChildNode("recurrenceID", DateTime.ParseExact(cDAV.Recurrence.RecurrenceId, "yyyyMMdd", provider).ToUniversalTime, True)
                Else
                    xEventDoc += generateChildNode("recurrenceID", DateTime.ParseExact(cDAV.Recurrence.RecurrenceId.Replace("Z", ""), "yyyyMMddTHHmmss", provider).ToUniversalTime, True)
                End If

                ' Remembering the key makes the handler skip any later report entry with the same
                ' UID and RECURRENCE-ID during this getEvents call.
                exceptionsArray.Add(cDAV.UID & "|" & cDAV.Recurrence.RecurrenceId)
            Else
                xEventDoc += generateChildNode("instanceType", 1, True)
                xEventDoc += generateChildNode("recurrenceID", "")
            End If
            ' Reverses iCalendar TEXT escaping: \, and \; become a comma and a semicolon, \n
            ' becomes a line break, and \\ becomes one backslash.
            xEventDoc += generateChildNode("body", cDAV.Description.Replace("\,", ",").Replace("\;", ";").Replace("\n", vbNewLine).Replace("\\", "\").ToString(), True)

            xEventDoc += generateChildNode("dateCreated", DateTime.ParseExact(cDAV.Created, "yyyyMMddTHHmmssZ", provider).ToUniversalTime, True)

            ' A master that carries EXDATEs is always stamped with the current UTC time rather
            ' than its LastModified.
            If cDAV.Recurrence.ExceptionDates.Length > 0 Then
                xEventDoc += generateChildNode("lastModified", Now.ToUniversalTime, True)
            Else
                xEventDoc += generateChildNode("lastModified", DateTime.ParseExact(cDAV.LastModified, "yyyyMMddTHHmmssZ", provider).ToUniversalTime, True)
            End If
            xEventDoc += generateChildNode("location", cDAV.Location, True)
            xEventDoc += generateChildNode("subject", cDAV.Summary, True)
            xEventDoc += generateChildNode("uid", cDAV.UID, True)

            ' CONFIRMED and both spellings of cancelled give attendeeStatus 2, TENTATIVE gives 3,
            ' and any other value, including an empty status, gives 1.
            Select Case cDAV.Status
                Case "CONFIRMED"
                    xEventDoc += generateChildNode("attendeeStatus", "2", True)
                Case "TENTATIVE"
                    xEventDoc += generateChildNode("attendeeStatus", "3", True)
                Case "CANCELED", "CANCELLED"
                    xEventDoc += generateChildNode("attendeeStatus", "2", True)
                Case Else
                    xEventDoc += generateChildNode("attendeeStatus", "1", True)
            End Select

            ' EXDATE values arrive comma separated, each date-only, UTC with a Z, or floating.
            ' Each becomes a Date in its default string form, and the results are joined by pipes;
            ' empty pieces, such as one after a trailing comma, are skipped.
            If cDAV.Recurrence.ExceptionDates.Length > 0 Then
                Dim deletedExceptions As String = ""
                Dim arrExceptions() As String = cDAV.Recurrence.ExceptionDates.ToString.Split(",")
                For thisException As Integer = 0 To arrExceptions.Length - 1
                    If arrExceptions(thisException).ToString.Length > 0 Then
                        If arrExceptions(thisException).ToString.Length = 8 Then
                            deletedExceptions &= CDate(DateTime.ParseExact(arrExceptions(thisException).ToString, "yyyyMMdd", provider)) & "|"
                        ElseIf Right(arrExceptions(thisException).ToString, 1) = "Z" Then
                            deletedExceptions &= CDate(DateTime.ParseExact(arrExceptions(thisException).ToString, "yyyyMMddTHHmmssZ", provider)) & "|"
                        Else
                            deletedExceptions &= CDate(DateTime.ParseExact(arrExceptions(thisException).ToString, "yyyyMMddTHHmmss", provider)) & "|"
                        End If
                    End If

                Next
                ' Drops the pipe after the last date, so two dates give date|date.
                If Right(deletedExceptions, 1) = "|" Then deletedExceptions = deletedExceptions.Substring(0, deletedExceptions.Length - 1)
                xEventDoc += generateChildNode("deletedExceptions", deletedExceptions, True)
            End If

            ' The same string is stored in checkForDelete below and written back by addEvents:
            ' URL, folderID, /events/, UID and .ics. One event therefore carries one identifier
            ' everywhere.
            xEventDoc += generateChildNode("id", URL & currentFolder.SelectSingleNode("folderID").InnerText & "/events/" & cDAV.UID & ".ics", True)

            ' OPAQUE gives busyStatus 3 and anything else gives 1; addEvents maps showTimeAs 3 and
            ' 4 back to OPAQUE.
            If cDAV.Transparency = "OPAQUE" Then
                xEventDoc += generateChildNode("busyStatus", "3", True)
            Else
                xEventDoc += generateChildNode("busyStatus", "1", True)
            End If

            Dim iMinutes As Integer
            Dim tsDiff As TimeSpan
            Try
                ' Only the first alarm counts. An AUDIO alarm gives 0, and a duration trigger
                ' starting with +, - or P goes to calculateTriggerTime. Anything else is read as
                ' an absolute UTC timestamp, and the offset is the minutes from it to the start.
                If cDAV.Alarms.Count > 0 Then
                    If cDAV.Alarms(0).Action = Actions.AUDIO Then
                        iMinutes = 0
                    ElseIf cDAV.Alarms(0).Trigger.Substring(0, 1) = "+" Or cDAV.Alarms(0).Trigger.Substring(0, 1) = "-" Or cDAV.Alarms(0).Trigger.Substring(0, 1) = "P" Then
                        iMinutes = calculateTriggerTime(cDAV.Alarms(0).Trigger)
                    Else
                        ' sStartDateTime is parsed with the Z pattern here, so floating and
                        ' all-day starts throw and the catch below yields 0.
                        tsDiff = DateTime.ParseExact(sStartDateTime, "yyyyMMddTHHmmssZ", provider) - DateTime.ParseExact(cDAV.Alarms(0).Trigger, "yyyyMMddTHHmmssZ", provider).ToLocalTime
                        iMinutes = CInt(tsDiff.TotalMinutes)
                    End If

                Else
                    iMinutes = 0
                End If
            Catch ex As Exception
                ' A failure while reading the alarm leaves reminderOffset at 0 instead of dropping
                ' the event.
                iMinutes = 0
            End Try
            xEventDoc += generateChildNode("reminderOffset", iMinutes, True)

            If cDAV.Classification = "PRIVATE" Then
                xEventDoc += generateChildNode("isPrivate", "1", True)
            Else
                xEventDoc += generateChildNode("isPrivate", "0", True)
            End If
            ' Recorded only after every element field has been written, so an event that fails
            ' earlier never reaches checkForDeleteArray.
            Dim thisForDelete As checkForDelete = New checkForDelete
            thisForDelete.dataStoreItemID = URL & currentFolder.SelectSingleNode("folderID").InnerText & "/events/" & cDAV.UID & ".ics"
            thisForDelete.lastModified = DateTime.ParseExact(cDAV.LastModified, "yyyyMMddTHHmmssZ", provider).ToUniversalTime
            checkForDeleteArray.Add(thisForDelete)
            xEventDoc += "</event>"
            calEventXML += xEventDoc
        Catch ex As Exception
            exceptionRaised = True
            logMessage("********** ERROR EXCEPTION (appendEvent CalDAV):  " & xEventDoc & " -- " & ex.Message, loggingLevel.errors)
        End Try

    End Sub

    ''' <summary>
    ''' Writes each response/folder/add/event element to Google with one PUT. Elements with a
    ''' positive parentApplicationItemKey change one instance of a recurring master: the master is
    ''' fetched and then gets either an EXDATE (deleted) or an overriding instance. Other elements,
    ''' and instances whose master returned 404, are written as standalone events with rules built
    ''' from the recur* nodes. After a successful PUT the element's dataStoreItemID and googleUID
    ''' nodes are updated in place. Each element has its own try block, so one failure does not stop
    ''' the rest.
    ''' </summary>
    Public Sub addEvents(ByVal responseItemsXML As System.Xml.XmlDocument)
        Dim deleteException As Boolean = False
        logMessage("    STARTING - addEvents", loggingLevel.detail)
        Dim responseFolder As XmlElement = responseItemsXML.SelectSingleNode("response/folder/details")
        For Each eventElement As XmlElement In responseItemsXML.SelectNodes("response/folder/add/event")
            Try
                ' Each element's XML is logged at detail level to its own file, named with the
                ' current tick count.
                logMessage("      eventElement: " & eventElement.OuterXml, loggingLevel.detail, "_addEvents_eventElement_" & Now.Ticks)
                ' token must already be loaded (by initGoogleCred or getEvents); an expired token
                ' is renewed before each element.
                If token.authTokenExpires < Now Then
                    token.getNewToken()
                End If
                ' A fresh component for each element keeps the previous element's fields, alarms
                ' and recurrence out of this PUT. The cDAV getter returns it without configuring
                ' it, hence the explicit license and authorization below.
                _cDAV = New Caldavs
                deleteException = False
                ' Node text compared with a number is converted to a number, so an empty
                ' parentApplicationItemKey throws, and the element is logged and skipped.
                If eventElement.SelectSingleNode("parentApplicationItemKey").InnerText > 0 Then
                    Dim thisEventRow As DataRow = getDORLEMEXEvent(eventElement.SelectSingleNode("parentApplicationItemKey").InnerText)
                    With cDAV
                        getToken(mlUserKey)
                        .RuntimeLicense = nSoftware_RUNTIME_LICENSE
                        .Authorization = token.authToken
                        Try
                            ' Loads the master into the component, addressed by the row's
                            ' GoogleUID or, through u.OverrideBlank, its OriginalUID.
                            .GetCalendarEvent(URL & responseFolder.SelectSingleNode("folderID").InnerText & "/events/" & u.OverrideBlank(thisEventRow("GoogleUID"), thisEventRow("OriginalUID")) & ".ics")
                        Catch ex As Exception
                            ' A 404 means the master no longer exists on Google; the element then
                            ' falls through to the standalone branch below and gets a composite
                            ' UID.
                            If ex.Message.Contains("HTTP protocol error. 404") Then
                                deleteException = True
                            Else
                                Throw
                            End If
                        End Try
                        If Not deleteException Then
                            ' Deleting one instance adds its originalStart to the master's
                            ' EXDATEs, after a comma when some already exist. All-day events use
                            ' the date only; others use FormatICSDate with time, which yields a
                            ' THHmm00Z suffix.
                            If eventElement.SelectSingleNode("deleted").InnerText = 1 Then
                                If .Recurrence.ExceptionDates.Length > 0 Then .Recurrence.ExceptionDates &= ","
                                If eventElement.SelectSingleNode("allDayEvent").InnerText = 1 Then
                                    .Recurrence.ExceptionDates &= FormatICSDate(eventElement.SelectSingleNode("originalStart").InnerText, False) & "," & FormatICSDate(eventElement.SelectSingleNode("originalStart").InnerText, False)
                                Else
                                    .Recurrence.ExceptionDates &= FormatICSDate(eventElement.SelectSingleNode("originalStart").InnerText, True) & "," & FormatICSDate(eventElement.SelectSingleNode("originalStart").InnerText, True)
                                End If
                            Else
                                ' Otherwise an override is composed on the loaded master. The
                                ' order is StartCalendar, then BuildEvent before and again after
                                ' the field changes, then EndCalendar.
                                .Config("StartCalendar")
                                .Config("BuildEvent")

                                If eventElement.SelectSingleNode("allDayEvent").InnerText = 1 Then
                                    .StartDate = FormatICSDate(eventElement.SelectSingleNode("startDateTime").InnerText, False)
                                    .EndDate = FormatICSDate(eventElement.SelectSingleNode("endDateTime").InnerText, False)
                                Else
                                    .StartDate = FormatICSDate(eventElement.SelectSingleNode("startDateTime").InnerText, True)
                                    .EndDate = FormatICSDate(eventElement.SelectSingleNode("endDateTime").InnerText, True)
                                End If
                                .Summary = eventElement.SelectSingleNode("subject").InnerText
                                .Description = eventElement.SelectSingleNode("body").InnerText.Replace(vbNewLine, "\n")
                                .Location = eventElement.SelectSingleNode("location").InnerText
                                ' Sequence is raised by one over the fetched master's value.
                                .Sequence = .Sequence + 1
                                .EventType = CaldavsEventTypes.vtEvent
                                ' appendEvent reads OPAQUE back as busyStatus 3, so a showTimeAs
                                ' of 4 returns as 3.
                                If eventElement.SelectSingleNode("showTimeAs").InnerText = 3 Or eventElement.SelectSingleNode("showTimeAs").InnerText = 4 Then
                                    .Transparency = "OPAQUE"
                                Else
                                    .Transparency = "TRANSPARENT"
                                End If
                                If u.DBBool(eventElement.SelectSingleNode("isPrivate").InnerText) Then
                                    .Classification = "PRIVATE"
                                Else
                                    .Classification = ""
                                End If
                                ' A positive reminder adds a DISPLAY alarm when the event has no
                                ' alarms; otherwise only the first DISPLAY alarm is retimed. If
                                ' none of the existing alarms is DISPLAY, nothing changes. A
                                ' reminder of 0 leaves the alarms untouched.
                                If eventElement.SelectSingleNode("reminder").InnerText > 0 Then
                                    If .Alarms.Count = 0 Then
                                        Dim reminderAlarm As CalAlarm = New CalAlarm
                                        reminderAlarm.Action = Actions.DISPLAY
                                        reminderAlarm.Message = "This is an event reminder"
                                        ' A reminder of 15 gives -P0DT0H15M0S, which
                                        ' calculateTriggerTime reads back as 15.
                                        reminderAlarm.Trigger = "-P0DT0H" & eventElement.SelectSingleNode("reminder").InnerText & "M0S"
                                        .Alarms.Add(reminderAlarm)
                                    Else
                                        For thisAlarm As Integer = 0 To .Alarms.Count - 1
                                            If .Alarms(thisAlarm).Action = Actions.DISPLAY Then
                                                .Alarms(thisAlarm).Trigger = "-P0DT0H" & eventElement.SelectSingleNode("reminder").InnerText & "M0S"
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                                ' CDate parses with the current culture, so startDateTime and
                                ' EventStart must be in a form that culture accepts.
                                Dim sdStartDate As DateTime = CDate(eventElement.SelectSingleNode("startDateTime").InnerText)
                                Dim sdEventStartDate As DateTime = CDate(thisEventRow("EventStart"))
                                .Recurrence.Rule = ""  'since this will be used for an exception definition, the rule is "nothing" so we do NOT want another one
                                If eventElement.SelectSingleNode("allDayEvent").InnerText = 1 Then
                                    ' The RECURRENCE-ID takes its date from the new start but its
                                    ' time from the master row's EventStart; a new start at 14:00
                                    ' with EventStart at 09:30 gives that day's yyyyMMdd followed
                                    ' by T093000Z.
                                    .Recurrence.RecurrenceId = sdStartDate.ToString("yyyyMMdd")
                                Else
                                    .Recurrence.RecurrenceId = sdStartDate.ToString("yyyyMMdd") & "T" & sdEventStartDate.ToString("HHmmss") & "Z"
                                End If

                                .Config("BuildEvent")

                                .Config("EndCalendar")
                            End If

                            Try
                                .Authorization = token.authToken
                                .RuntimeLicense = nSoftware_RUNTIME_LICENSE
                                ' The PUT targets the master's UID, so the EXDATE or override is
                                ' stored in the master's resource. Only IPWorksSSLException is
                                ' caught here; other errors reach the element's outer catch.
                                .PutCalendarEvent(URL & responseFolder.SelectSingleNode("folderID").InnerText & "/events/" & .UID & ".ics")
                                ' The path matches the id appendEvent emits for this UID.
                                eventElement.SelectSingleNode("dataStoreItemID").InnerText = URL & responseFolder.SelectSingleNode("folderID").InnerText & "/events/" & .UID & ".ics"
                                eventElement.SelectSingleNode("googleUID").InnerText = cDAV.UID

                            Catch ex As IPWorksSSLException
                                logMessage("********** ERROR EXCEPTION: (addEvents-child CalDAV) " & ex.Message & vbNewLine & eventElement.OuterXml, loggingLevel.errors)
                            End Try
                        End If
                    End With
                End If

                ' Standalone branch: runs for elements without a parent and for instances whose
                ' master returned 404. Deleted elements get no PUT here.
                If eventElement.SelectSingleNode("parentApplicationItemKey").InnerText <= 0 Or deleteException Then
                    If eventElement.SelectSingleNode("deleted").InnerText = 1 Then
                    Else
                        Dim thisUID As String = ""
                        With cDAV
                            If eventElement.SelectSingleNode("allDayEvent").InnerText = 1 Then
                                .StartDate = FormatICSDate(eventElement.SelectSingleNode("startDateTime").InnerText, False)
                                .EndDate = FormatICSDate(eventElement.SelectSingleNode("endDateTime").InnerText, False)
                            Else
                                .StartDate = FormatICSDate(eventElement.SelectSingleNode("startDateTime").InnerText, True)
                                .EndDate = FormatICSDate(eventElement.SelectSingleNode("endDateTime").InnerText, True)
                            End If
                            If deleteException Then
                                ' For an orphaned instance the UID joins the uid (or googleUID),
                                ' the new StartDate and three keys with underscores; uid abc,
                                ' start S, item 7, folder 3 and sync folder 9 give abc_S_7_3_9.
                                thisUID = u.OverrideBlank(eventElement.SelectSingleNode("uid").InnerText, eventElement.SelectSingleNode("googleUID").InnerText) & "_" & .StartDate & "_" & eventElement.SelectSingleNode("applicationItemKey").InnerText & "_" & responseFolder.SelectSingleNode("applicationCMFolderKey").InnerText & "_" & responseFolder.SelectSingleNode("syncFolderKey").InnerText
                            Else
                                thisUID = u.OverrideBlank(eventElement.SelectSingleNode("uid").InnerText, eventElement.SelectSingleNode("googleUID").InnerText)
                            End If
                            .Summary = eventElement.SelectSingleNode("subject").InnerText
                            .Description = eventElement.SelectSingleNode("body").InnerText.Replace(vbNewLine, "\n")
                            .Location = eventElement.SelectSingleNode("location").InnerText
                            .UID = thisUID
                            ' The sequence node must hold a number; its value plus one becomes the
                            ' new sequence.
                            .Sequence = eventElement.SelectSingleNode("sequence").InnerText + 1
                            .EventType = CaldavsEventTypes.vtEvent
                            If eventElement.SelectSingleNode("showTimeAs").InnerText = 3 Or eventElement.SelectSingleNode("showTimeAs").InnerText = 4 Then
                                .Transparency = "OPAQUE"
                            Else
                                .Transparency = "TRANSPARENT"
                            End If
                            If u.DBBool(eventElement.SelectSingleNode("isPrivate").InnerText) Then
                                .Classification = "PRIVATE"
                            Else
                                .Classification = ""
                            End If
                            If eventElement.SelectSingleNode("reminder").InnerText > 0 Then
                                If .Alarms.Count = 0 Then
                                    Dim reminderAlarm As CalAlarm = New CalAlarm
                                    reminderAlarm.Action = Actions.DISPLAY
                                    reminderAlarm.Message = "This is an event reminder"
                                    reminderAlarm.Trigger = "-P0DT0H" & eventElement.SelectSingleNode("reminder").InnerText & "M0S"
                                    .Alarms.Add(reminderAlarm)
                                Else
                                    For thisAlarm As Integer = 0 To .Alarms.Count - 1
                                        If .Alarms(thisAlarm).Action = Actions.DISPLAY Then
                                            .Alarms(thisAlarm).Trigger = "-P0DT0H" & eventElement.SelectSingleNode("reminder").InnerText & "M0S"
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                            ' RRULE parts are built separately and then joined in a fixed order:
                            ' FREQ, BYDAY, INTERVAL with any BYMONTHDAY, BYSETPOS, then UNTIL or
                            ' COUNT.
                            If u.BoolToDB(eventElement.SelectSingleNode("isRecurring").InnerText) > 0 Then
                                'work on recurrence
                                Dim sFrequency As String = ""
                                ' recurFrequency is copied verbatim, so it must already be an
                                ' RRULE frequency word such as MONTHLY.
                                If eventElement.SelectSingleNode("recurFrequency").InnerText.Length > 0 Then sFrequency = "FREQ=" & eventElement.SelectSingleNode("recurFrequency").InnerText & ";"
                                Dim sUntil As String = ""
                                ' An end type of occurence gives COUNT and date gives UNTIL; any
                                ' other value leaves the rule with no end.
                                Select Case eventElement.SelectSingleNode("recurEndType").InnerText.ToLower
                                    Case "occurence"
                                        sUntil = "COUNT=" & eventElement.SelectSingleNode("recurCount").InnerText & ";"
                                    Case "date"
                                        If eventElement.SelectSingleNode("allDayEvent").InnerText = 1 Then
                                            sUntil = "UNTIL=" & FormatICSDate(eventElement.SelectSingleNode("recurrenceRangeEnd").InnerText, False) & ";"
                                        Else
                                            ' Timed series end on the day after recurrenceRangeEnd
                                            ' at the event's start time; a range end on day N with
                                            ' a 09:00 start gives day N+1 with T090000Z.
                                            sUntil = "UNTIL=" & CDate(eventElement.SelectSingleNode("recurrenceRangeEnd").InnerText).AddDays(1).ToString("yyyyMMdd") & "T" & CDate(eventElement.SelectSingleNode("startDateTime").InnerText).ToString("HHmmss") & "Z;"
                                        End If
                                End Select
                                Dim sInterval As String = ""
                                ' recurInterval must be numeric, and recurByMonthDay must be text
                                ' that CBool accepts; otherwise the element is logged and skipped.
                                If eventElement.SelectSingleNode("recurInterval").InnerText > 0 Then sInterval = "INTERVAL=" & eventElement.SelectSingleNode("recurInterval").InnerText & ";"
                                ' A non-zero recurByMonthDay is copied as the BYMONTHDAY value and
                                ' appended to sInterval, so it follows INTERVAL.
                                If CBool(eventElement.SelectSingleNode("recurByMonthDay").InnerText) Then sInterval &= "BYMONTHDAY=" & eventElement.SelectSingleNode("recurByMonthDay").InnerText & ";"
                                Dim sBySetPos As String = ""
                                Dim sByDay As String = ""
                                ' Each flagged weekday, in order from SU to SA, adds its code,
                                ' prefixed by recurBySetPos when that is positive. MO and WE with
                                ' position 0 give BYDAY=MO,WE; with position 2 they give
                                ' BYDAY=2MO,2WE.
                                If eventElement.SelectSingleNode("recur_SU").InnerText = 1 Then
                                    If sByDay <> "" Then
                                        sByDay &= ","
                                    ElseIf sByDay = "" Then
                                        sByDay = "BYDAY="
                                    End If
                                    If eventElement.SelectSingleNode("recurBySetPos").InnerText = 0 Then
                                        sByDay &= "SU"
                                    ElseIf eventElement.SelectSingleNode("recurBySetPos").InnerText > 0 Then
                                        sByDay &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "SU"
                                    End If
                                End If
                                If eventElement.SelectSingleNode("recur_MO").InnerText = 1 Then
                                    If sByDay <> "" Then
                                        sByDay &= ","
                                    ElseIf sByDay = "" Then
                                        sByDay = "BYDAY="
                                    End If
                                    If eventElement.SelectSingleNode("recurBySetPos").InnerText = 0 Then
                                        sByDay &= "MO"
                                    ElseIf eventElement.SelectSingleNode("recurBySetPos").InnerText > 0 Then
                                        sByDay &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "MO"
                                    End If
                                End If
                                If eventElement.SelectSingleNode("recur_TU").InnerText = 1 Then
                                    If sByDay <> "" Then
                                        sByDay &= ","
                                    ElseIf sByDay = "" Then
                                        sByDay = "BYDAY="
                                    End If
                                    If eventElement.SelectSingleNode("recurBySetPos").InnerText = 0 Then
                                        sByDay &= "TU"
                                    ElseIf eventElement.SelectSingleNode("recurBySetPos").InnerText > 0 Then
                                        sByDay &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "TU"
                                    End If
                                End If
                                If eventElement.SelectSingleNode("recur_WE").InnerText = 1 Then
                                    If sByDay <> "" Then
                                        sByDay &= ","
                                    ElseIf sByDay = "" Then
                                        sByDay = "BYDAY="
                                    End If
                                    If eventElement.SelectSingleNode("recurBySetPos").InnerText = 0 Then
                                        sByDay &= "WE"
                                    ElseIf eventElement.SelectSingleNode("recurBySetPos").InnerText > 0 Then
                                        sByDay &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "WE"
                                    End If
                                End If
                                If eventElement.SelectSingleNode("recur_TH").InnerText = 1 Then
                                    If sByDay <> "" Then
                                        sByDay &= ","
                                    ElseIf sByDay = "" Then
                                        sByDay = "BYDAY="
                                    End If
                                    If eventElement.SelectSingleNode("recurBySetPos").InnerText = 0 Then
                                        sByDay &= "TH"
                                    ElseIf eventElement.SelectSingleNode("recurBySetPos").InnerText > 0 Then
                                        sByDay &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "TH"
                                    End If
                                End If
                                If eventElement.SelectSingleNode("recur_FR").InnerText = 1 Then
                                    If sByDay <> "" Then
                                        sByDay &= ","
                                    ElseIf sByDay = "" Then
                                        sByDay = "BYDAY="
                                    End If
                                    If eventElement.SelectSingleNode("recurBySetPos").InnerText = 0 Then
                                        sByDay &= "FR"
                                    ElseIf eventElement.SelectSingleNode("recurBySetPos").InnerText > 0 Then
                                        sByDay &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "FR"
                                    End If
                                End If
                                If eventElement.SelectSingleNode("recur_SA").InnerText = 1 Then
                                    If sByDay <> "" Then
                                        sByDay &= ","
                                    ElseIf sByDay = "" Then
                                        sByDay = "BYDAY="
                                    End If
                                    If eventElement.SelectSingleNode("recurBySetPos").InnerText = 0 Then
                                        sByDay &= "SA"
                                    ElseIf eventElement.SelectSingleNode("recurBySetPos").InnerText > 0 Then
                                        sByDay &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "SA"
                                    End If
                                End If
                                If sByDay <> "" Then sByDay &= ";"
                                ' Monthly rules on all five weekdays, or on both weekend days,
                                ' with a positive position are rebuilt as a plain BYDAY list plus
                                ' BYSETPOS, replacing the prefixed codes built above. Position 1
                                ' turns 1MO through 1FR into the first weekday of the month.
                                If eventElement.SelectSingleNode("recur_SA").InnerText = 0 And eventElement.SelectSingleNode("recur_SU").InnerText = 0 And eventElement.SelectSingleNode("recur_MO").InnerText = 1 And eventElement.SelectSingleNode("recur_TU").InnerText = 1 And eventElement.SelectSingleNode("recur_WE").InnerText = 1 And eventElement.SelectSingleNode("recur_TH").InnerText = 1 And eventElement.SelectSingleNode("recur_FR").InnerText = 1 And eventElement.SelectSingleNode("recurFrequency").InnerText = "MONTHLY" And eventElement.SelectSingleNode("recurBySetPos").InnerText > 0 Then
                                    sByDay = "BYDAY=MO,TU,WE,TH,FR;"
                                    sBySetPos = "BYSETPOS=" & eventElement.SelectSingleNode("recurBySetPos").InnerText & ";"
                                ElseIf eventElement.SelectSingleNode("recur_SA").InnerText = 1 And eventElement.SelectSingleNode("recur_SU").InnerText = 1 And eventElement.SelectSingleNode("recur_MO").InnerText = 0 And eventElement.SelectSingleNode("recur_TU").InnerText = 0 And eventElement.SelectSingleNode("recur_WE").InnerText = 0 And eventElement.SelectSingleNode("recur_TH").InnerText = 0 And eventElement.SelectSingleNode("recur_FR").InnerText = 0 And eventElement.SelectSingleNode("recurFrequency").InnerText = "MONTHLY" And eventElement.SelectSingleNode("recurBySetPos").InnerText > 0 Then
                                    sByDay = "BYDAY=SU,SA;"
                                    sBySetPos = "BYSETPOS=" & eventElement.SelectSingleNode("recurBySetPos").InnerText & ";"
                                End If
                                ' MONTHLY, interval 1, all weekdays, position 1, ending after 5
                                ' occurrences and no month day gives
                                ' FREQ=MONTHLY;BYDAY=MO,TU,WE,TH,FR;INTERVAL=1;BYSETPOS=1;COUNT=5;
                                .Recurrence.Rule = sFrequency & sByDay & sInterval & sBySetPos & sUntil
                            End If
                            Try
                                .Authorization = token.authToken
                                .RuntimeLicense = nSoftware_RUNTIME_LICENSE
                                ' Standalone events are PUT under their own UID; a failure of any
                                ' type is logged here, and the element's nodes stay unchanged.
                                .PutCalendarEvent(URL & responseFolder.SelectSingleNode("folderID").InnerText & "/events/" & .UID & ".ics")
                                eventElement.SelectSingleNode("dataStoreItemID").InnerText = URL & responseFolder.SelectSingleNode("folderID").InnerText & "/events/" & .UID & ".ics"
                                eventElement.SelectSingleNode("googleUID").InnerText = .UID

                            Catch ex As Exception
                                logMessage("********** ERROR EXCEPTION: (addEvents-parent CalDAV) " & ex.Message & vbNewLine & eventElement.OuterXml, loggingLevel.errors)
                            End Try
                        End With
                    End If
                End If
                logMessage("    COMPLETED - addEvents" & vbNewLine, loggingLevel.detail)
            Catch ex As Exception
                ' Catches conversion errors from node text and anything rethrown above, logs the
                ' element and moves on to the next one.
                logMessage("********** ERROR EXCEPTION: (addEvents-main CalDAV) " & ex.Message & vbNewLine & eventElement.OuterXml, loggingLevel.errors)
            End Try
        Next
    End Sub


    ''' <summary>
    ''' Scans exceptionsArray for an exact key match, continuing after a hit; an empty list gives
    ''' False.
    ''' </summary>
    Private Function hasExceptionBeenProcessed(ByVal recurrenceID As String) As Boolean
        Dim bExceptionProcessed As Boolean = False
        If exceptionsArray.Count > 0 Then
            For thisCount As Integer = 0 To exceptionsArray.Count - 1
                If exceptionsArray(thisCount) = recurrenceID Then
                    bExceptionProcessed = True
                End If
            Next
        Else
            bExceptionProcessed = False
        End If
        Return bExceptionProcessed
    End Function

    ''' <summary>
    ''' Second report of getEvents. Because mbCheckDeletesEnabled is already True, the handler turns
    ''' each returned event into a &lt;checkForDelete&gt; element instead of a full event.
    ''' </summary>
    Private Sub appendDeletes(ByVal folder As System.Xml.XmlNode)
        With cDAV
            .RuntimeLicense = nSoftware_RUNTIME_LICENSE
            .ReportFilter.EventType = msGoogleEventType
            .ReportFilter.ReturnCalendarData = True
            .ReportFilter.StartDate = ""
            .ReportFilter.Property = ""
            .ReportFilter.CustomFilter = ""
            ' The window runs from 3 months back to 12 months ahead of now, regardless of
            ' lastSync, so events outside it are not listed.
            .ReportFilter.StartDate = Now.AddMonths(-3).ToString("yyyyMMdd\THHmmss\Z")
            .ReportFilter.EndDate = Now.AddMonths(12).ToString("yyyyMMdd\THHmmss\Z")
            .Timeout = 0
            .GetCalendarReport(URL & folder.SelectSingleNode("folderID").InnerText & "/events/")

        End With
    End Sub
#End Region

#Region "Helper functions"
    ''' <summary>
    ''' Turns a negative iCalendar duration such as -P0DT0H15M0S into whole minutes, returned as a
    ''' string that appendEvent converts to Integer. Triggers starting with + or P give 0. Only the
    ''' digits before D, H and M are read.
    ''' </summary>
    Private Function calculateTriggerTime(ByVal aTriggerTime As String) As String

        Dim iReplyMins As Integer

        Dim aDays As String
        Dim aTime As String
        Dim aHours As String
        If aTriggerTime.Substring(0, 1) = "-" Then
            aDays = "0"
            aTime = "0"
            aHours = "0"
            iReplyMins = 0
            ' InStr is 1-based and Substring is 0-based, so starting at the P position skips the P
            ' itself; in -P2DT0H0M0S the digit between P and D gives aDays 2.
            If InStr(aTriggerTime, "P", CompareMethod.Text) > 0 And InStr(aTriggerTime, "D", CompareMethod.Text) > 0 Then aDays = aTriggerTime.Substring(InStr(aTriggerTime, "P"), InStr(aTriggerTime, "D") - InStr(aTriggerTime, "P") - 1)
            ' aTime takes the digits between T and H and is weighted by 60 below.
            If InStr(aTriggerTime, "T", CompareMethod.Text) > 0 And InStr(aTriggerTime, "H", CompareMethod.Text) > 0 Then aTime = aTriggerTime.Substring(InStr(aTriggerTime, "T"), InStr(aTriggerTime, "H") - InStr(aTriggerTime, "T") - 1)
            ' aHours takes the digits between H and M and is added unweighted below.
            If InStr(aTriggerTime, "H", CompareMethod.Text) > 0 And InStr(aTriggerTime, "M", CompareMethod.Text) > 0 Then aHours = aTriggerTime.Substring(InStr(aTriggerTime, "H"), InStr(aTriggerTime, "M") - InStr(aTriggerTime, "H") - 1)
            ' Without an H, as in -PT30M, the digits between T and M are taken instead, giving 30.
            If InStr(aTriggerTime, "H", CompareMethod.Text) = 0 And InStr(aTriggerTime, "T", CompareMethod.Text) > 0 And InStr(aTriggerTime, "M", CompareMethod.Text) > 0 Then aHours = aTriggerTime.Substring(InStr(aTriggerTime, "T"), InStr(aTriggerTime, "M") - InStr(aTriggerTime, "T") - 1)
            ' -P1DT2H15M0S gives 1*1440 + 2*60 + 15 = 1575.
            iReplyMins = (CInt(aDays) * 1440) + (CInt(aTime) * 60) + (CInt(aHours))

            Return iReplyMins
        Else
            Return "0"
        End If
    End Function

    ''' <summary>
    ''' Builds yyyyMMdd, or with IncludeTime yyyyMMddTHHmm00Z, with optional separators. Seconds are
    ''' always 00, and Z is appended without any zone conversion. 9:05 on day 3 of month 7 of year Y
    ''' gives Y0703T090500Z. Callers pass node text, which is converted to DateTime with the current
    ''' culture.
    ''' </summary>
    Public Function FormatICSDate(ByVal Value As DateTime, Optional ByVal IncludeTime As Boolean = True, Optional ByVal dateSep As String = "", Optional ByVal timeSep As String = "") As String
        Dim Ret As String = ""
        ' A value equal to the sentinel returns an empty string; the sentinel string is converted
        ' to a Date for this comparison.
        If Value <> "1/1/1900" Then
            Ret = Value.Year & dateSep
            If Value.Month < 10 Then
                Ret &= "0" & Value.Month & dateSep
            Else
                Ret &= Value.Month & dateSep
            End If
            If Value.Day < 10 Then
                Ret &= "0" & Value.Day
            Else
                Ret &= Value.Day
            End If
            If IncludeTime Then
                Ret &= "T"
                If Value.Hour < 10 Then
                    Ret &= "0" & Value.Hour & timeSep
                Else
                    Ret &= Value.Hour & timeSep
                End If
                If Value.Minute < 10 Then
                    Ret &= "0" & Value.Minute & timeSep
                Else
                    Ret &= Value.Minute & timeSep
                End If
                ' timeSep follows both the hour and the minute, so ':' gives HH:mm:00Z.
                Ret &= "00Z"
            End If
        End If
        Return Ret
    End Function
    ''' <summary>
    ''' Clears d's parameters, adds CalendarKey and returns the row d.ExecuteDataRow gives for
    ''' sptCalendarGet; addEvents reads its GoogleUID, OriginalUID and EventStart columns.
    ''' </summary>
    Private Function getDORLEMEXEvent(ByVal calendarKey As Long) As DataRow
        d.RemoveParameters()
        d.AddParameter("CalendarKey", calendarKey)
        Dim row As DataRow = d.ExecuteDataRow("sptCalendarGet")
        Return row
    End Function

    ''' <summary>
    ''' Pairs an event's resource path with its LastModified; the UTC DateTime is converted to a
    ''' string on assignment.
    ''' </summary>
    Private Class checkForDelete
        Public dataStoreItemID As String
        Public lastModified As String
    End Class

    ''' <summary>
    ''' Returns the output of every getEvents call on this instance; it stays Nothing until a call
    ''' reaches the append step.
    ''' </summary>
    Public Function getEventsXML() As String
        Return Me.eventsXML
    End Function

    ''' <summary>
    ''' Writes the message only if level is at or below miLoggingLevel. errors and abbreviated
    ''' messages go to the shared log file, while detail messages go to the fName file when fileName
    ''' is given. Screen output is used only in manualMode. If writing throws, a line is appended to
    ''' ErrorsGoogleSync.txt instead.
    ''' </summary>
    Public Sub logMessage(ByVal message As String, ByVal level As Integer, Optional ByVal fileName As String = "")
        ' With miLoggingLevel at abbreviated (1), errors (0) and abbreviated (1) messages are
        ' written, and detail (2) messages are dropped.
        If level > miLoggingLevel Then Return ' This is to high a level, don't log it.
        Try
            Select Case level
                Case loggingLevel.errors
                    If manualMode Then
                        ' Leave this here in case we want to patch into the execution log when it exists.
                    End If
                    writeToFile(message)
                Case loggingLevel.detail
                    If manualMode And fileName = "" Then
                        writeToScreen(message)
                    End If
                    writeToFile(message, , fileName)
                Case loggingLevel.abbreviated
                    If manualMode Then
                        writeToScreen(message)
                    End If
                    writeToFile(message)
            End Select
        Catch ex As Exception
            Dim fileWriter As StreamWriter = New StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "ErrorsGoogleSync.txt", True)
            fileWriter.WriteLine("Unable to write to GoogleSync Log file.  " & message)
            fileWriter.Close()
            fileWriter = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes nothing unless LogMessages.txt exists in the application base folder or ForceWrite is
    ''' True, so that file switches all file logging on or off. A non-empty fName routes the line to
    ''' GoogleDetailLogs\fName.txt, creating the folder when it is absent; otherwise the line is
    ''' appended to MessagesGoogleSync.txt.
    ''' </summary>
    Private Sub writeToFile(ByVal ms As String, Optional ByVal ForceWrite As Boolean = False, Optional ByVal fName As String = "")
        If u.FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "LogMessages.txt") Or ForceWrite Then
            If fName.Length > 0 Then
                If Not u.FolderExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "\GoogleDetailLogs") Then
                    System.IO.Directory.CreateDirectory(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "\GoogleDetailLogs")
                End If
                Dim fileWriter As StreamWriter = New StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "\GoogleDetailLogs\" & fName & ".txt", True)
                fileWriter.WriteLine(ms)
                fileWriter.Close()
                fileWriter = Nothing
            Else
                Dim fileWriter As StreamWriter = New StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesGoogleSync.txt", True)
                fileWriter.WriteLine(ms)
                fileWriter.Close()
                fileWriter = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Appends the line to txtWatch, then calls DoEvents late-bound on [this].
    ''' </summary>
    Private Sub writeToScreen(ByVal message As String)

        txtWatch.Text = u.OverrideBlank(txtWatch.Text) & message & vbNewLine
        [this].DoEvents()
    End Sub

#End Region

End Class
End Namespace
