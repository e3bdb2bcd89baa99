' Syncs calendar events in both directions between Google Calendar over CalDAV and a local XML and
' database model. getEvents reads one folder with two CalDAV reports. Each event returned raises
' OnEventDetails. In the first pass that handler writes changed events as <event> XML through
' appendEvent; in the second, run by appendDeletes once mbCheckDeletesEnabled is set, it writes
' <checkForDelete> stubs. The output collects in calEventXML and then eventsXML, which
' getEventsXML returns. addEvents goes the other way: it turns each <event> of a response document
' into an iCalendar event, PUTs it either as an override inside its series or as a standalone or
' recurring event, and writes the resulting URL and UID back into that document.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data
Imports System.Xml
Imports nsoftware
Imports System.Web
Imports nsoftware.IPWorksSSL
Imports WelneLio.Support
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Web.UI
Imports System.Windows.Forms
Imports Google.GData.Client
Imports Google.GData.Extensions
Imports Google.GData.Contacts
Imports Google.GData.Calendar
Namespace Support
Public Class GoogleSyncCalDAV

	'Initialize Globals...
	Private eventsXML As String
	''' <summary>
	''' Per-call buffer, reset at the start of each getEvents and appended to by the OnEventDetails
	''' handler during both reports before being added to eventsXML. eventsXML itself is never
	''' cleared in this class, so it keeps growing across getEvents calls.
	''' </summary>
	Private calEventXML As String
  ''' <summary>
  ''' Filled by appendEvent with one checkForDelete per emitted event, holding the resource URL and
  ''' the UTC last-modified time. It is never cleared here, so the count logged at the end of
  ''' getEvents is cumulative across calls.
  ''' </summary>
  Private checkForDeleteArray As Collections.ArrayList = New ArrayList
  ''' <summary>
  ''' Holds keys of the form "UID|RecurrenceId" for overridden instances already serialized, which
  ''' OnEventDetails checks so the same instance is not emitted twice. Master events have an empty
  ''' RecurrenceId and are never added.
  ''' </summary>
  Private exceptionsArray As Collections.ArrayList = New ArrayList

	Private oConfig As Config
  ''' <summary>
  ''' The initializer uses the shared connection string; the constructor replaces this object with
  ''' one built from the sConn it receives.
  ''' </summary>
  Private d As DAL = New DAL(Support.Common.gsConn)
  Dim u As New Utilities
	Private provider As CultureInfo = CultureInfo.InvariantCulture
  Private WithEvents calDAVEvents As New Caldavs
	''' <summary>
	''' Entry stored in checkForDeleteArray. lastModified receives a DateTime, so it holds that
	''' value converted to text with the current culture.
	''' </summary>
	Private Class checkForDelete
		Public dataStoreItemID As String
		Public lastModified As String
	End Class
	''' <summary>
	''' Report start in "yyyyMMddTHHmmssZ" form. getEvents sets it and OnEventDetails reads it to
	''' skip events not modified since then.
	''' </summary>
	Private sLastSyncDate As String
	Private msGoogleEventType As VEventTypes
	''' <summary>
	''' Switches OnEventDetails between full event XML (False) and checkForDelete stubs (True).
	''' initGoogleCred clears it and getEvents sets it after its first report, so a second getEvents
	''' without a fresh initGoogleCred runs both reports in stub mode.
	''' </summary>
	Private mbCheckDeletesEnabled As Boolean = False
	''' <summary>
	''' Folder being read. The event handler and appendEvent read its folderID to build resource
	''' URLs, so it must be set before any report runs.
	''' </summary>
	Private currentFolder As XmlNode
	''' <summary>
	''' Reset at the start of each getEvents and set when getEvents or appendEvent fails, so the
	''' caller can tell whether the folder read completed.
	''' </summary>
	Protected Friend exceptionRaised As Boolean = False
	''' <summary>
	''' Base of every resource URL: base &amp; folderID &amp; "/events/" for a collection, plus UID
	''' &amp; ".ics" for a single event.
	''' </summary>
	Public Const URL As String = "https://apidata.googleusercontent.com/caldav/v2/"
	Public Const GOOGLE_CLIENT_ID As String = "YOUR_GOOGLE_CLIENT_ID"
	Public Const GOOGLE_CLIENT_SECRET As String = "YOUR_GOOGLE_CLIENT_SECRET"
	Public Const GOOGLE_REDIRECT_URI As String = "urn:ietf:wg:oauth:2.0:oob"
	Public Const nSoftware_RUNTIME_LICENSE as String = "YOUR_NSOFTWARE_RUNTIME_LICENSE"

  Private mlCompanyKey As Long
	Private mlUserKey As Long
	''' <summary>
	''' Index passed to TimeZones.GetTimeZone when appendEvent shifts floating and all-day times.
	''' </summary>
	Private mlTimeZoneIndex As Long
	Private manualMode As Boolean = False
	Dim this
	Private txtWatch As TextBox
	Enum loggingLevel
		[errors] = 0
		abbreviated = 1
		detail = 2
		extreme = 3
	End Enum
	''' <summary>
	''' Threshold for logMessage: a message is written only when its level is at or below this
	''' value, so errors (0) pass at any non-negative setting and extreme (3) passes only at 3.
	''' </summary>
	Private miLoggingLevel As Int32 = loggingLevel.detail
	''' <summary>
	''' Component whose OnEventDetails events the handler below receives. addEvents replaces it for
	''' every event, and because it is declared WithEvents the handler follows the new instance.
	''' </summary>
	Private WithEvents _cDAV As New Caldavs

  ''' <summary>
  ''' The loggingLevel parameter shadows the enum of the same name inside this constructor. No token
  ''' is built here; initToken or initGoogleCred creates one on demand.
  ''' </summary>
  Public Sub New(objSettings As Config, sConn As String, companyKey As Long, webPublicSiteAddress As String, Optional applicationFolderKey As Long = 0, Optional loggingKey As String = "", Optional loggingLevel As Integer = 1, Optional timeZoneIndex As Integer = 35)
    oConfig = objSettings
    d = New DAL(sConn)
    mlCompanyKey = companyKey
		miLoggingLevel = loggingLevel
		mlTimeZoneIndex = timeZoneIndex
	End Sub

	''' <summary>
	''' Builds a Caldavs with OAuth from the current token only when the field is Nothing. The token
	''' must already be set, or reading token.authToken throws.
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
	Dim token As GoogleCalendarToken
	''' <summary>
	''' Builds the token only when none is cached, using the current mlUserKey, and returns whether
	''' it authenticated, so mlUserKey must be set first.
	''' </summary>
	Private Function initToken() As Boolean
    If token Is Nothing Then
      token = getToken(oConfig, mlCompanyKey, mlUserKey)
    End If
    Return token.isAuthenticated
  End Function
  ''' <summary>
  ''' The token is always built on Support.Common.gsConn, not on the connection string given to the
  ''' constructor.
  ''' </summary>
  Public Shared Function getToken(objSettings As Config, companyKey As Long, userKey As Long) As GoogleCalendarToken
		Return New GoogleCalendarToken(objSettings, Support.Common.gsConn,companyKey, userKey)
  End Function
  Public Function getPath(calendarID As String, Optional endsWith As String = "/") As String
    Return u.EndsWith(URL, "/") & u.EndsWith(u.OverrideBlank(calendarID), endsWith)
  End Function

  ''' <summary>
  ''' Builds "&lt;name&gt;value&lt;/name&gt;"; an empty value gives an empty element. With useCData,
  ''' any CDATA markers already in the value are removed first so they cannot end the section early:
  ''' ("a", "x]]&gt;y", True) gives "&lt;a&gt;&lt;![CDATA[xy]]&gt;&lt;/a&gt;". Without CDATA the
  ''' value is inserted unescaped; in this class only the empty recurrenceID is written that way.
  ''' Integer and DateTime arguments arrive converted to String.
  ''' </summary>
  Private Function generateChildNode(elementName As String, Optional value As String = "", Optional useCData As Boolean = False) As String
    Dim result As String = "<" & elementName & ">"
    If Not value = "" Then
      If useCData Then
        Dim tempValue As String = value.Replace("<![CDATA[", "")
        tempValue = tempValue.Replace("]]>", "")
        result &= "<![CDATA["
        result &= tempValue
        result &= "]]>"
      Else
        result &= value
      End If
    End If
    result &= "</" & elementName & ">"
    Return result
  End Function

  ''' <summary>
  ''' Binds the component to one user: the token comes from the response's userKey node and User
  ''' from its userID attribute. The event type filter and the delete-check flag are reset ahead of
  ''' getEvents. A failure is only logged, so earlier state stays in place.
  ''' </summary>
  Public Sub initGoogleCred(responseElement As XmlNode)
    Try
      With cDAV
        token = getToken(oConfig, mlCompanyKey, responseElement.SelectSingleNode("userKey").InnerText)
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
  Public sub getEvents(folder As XmlNode)
    Try
      exceptionRaised = False
      logMessage("    STARTING - getEvents (CalDAV)", loggingLevel.detail)
      currentFolder = folder
      ' A blank or zero userKey falls back to googleCalDAVPublicUserKey, so a folder without its
      ' own user is read with the public user's token.
      If u.OverrideBlank(currentFolder.SelectSingleNode("userKey").InnerText, 0) > 0 then
        mlUserKey = CLng(currentFolder.SelectSingleNode("userKey").InnerText)
      Else
        mlUserKey = CLng(currentFolder.SelectSingleNode("googleCalDAVPublicUserKey").InnerText)
      End If
      ' Dropping the cached token makes initToken rebuild it for this folder's user.
      token = Nothing
      If initToken() Then
  			With cDAV
          .RuntimeLicense = nSoftware_RUNTIME_LICENSE
					' The filter is reset on every call because the component is reused;
					' appendDeletes sets the same fields for its own report.
					.ReportFilter.EventType = msGoogleEventType
          .ReportFilter.ReturnCalendarData = True
          .ReportFilter.StartDate = ""
          .ReportFilter.Property = ""
          .ReportFilter.CustomFilter = ""
          .Authorization = token.authToken

          ' A first sync looks back 24 months. Later syncs start 14 days before the stored
          ' lastSync, which is parsed with the current culture, so recent changes are read again.
          ' The T and Z are literal characters written around local time values.
          If CStr(currentFolder.SelectSingleNode("lastSync").InnerText) = "" then
            sLastSyncDate = Now.AddMonths(-24).ToString("yyyyMMdd\THHmmss\Z")
            .ReportFilter.StartDate = sLastSyncDate
          Else
            Dim tmpdt as DateTime = DateTime.Parse(currentFolder.SelectSingleNode("lastSync").InnerText)
            Dim tmpdtminus as DateTime = tmpdt.AddDays(-14)
            sLastSyncDate = tmpdtminus.ToString("yyyyMMdd\THHmmss\Z")
            .ReportFilter.StartDate = sLastSyncDate
          End If
          logMessage("Last Sync Date = " & sLastSyncDate.ToString(), loggingLevel.abbreviated)
          ' Date.MaxValue formats as 99991231T235959Z, which leaves the report range open-ended.
          .ReportFilter.EndDate = Date.MaxValue.ToString("yyyyMMdd\THHmmss\Z")
          .Timeout = 0
          calEventXML = ""
          logMessage("resourceURI = " & URL & currentFolder.SelectSingleNode("folderID").InnerText & "/events/", loggingLevel.abbreviated)
          ' Each event in the report raises OnEventDetails. In this first pass the flag is False,
          ' so the handler appends full <event> XML to calEventXML.
          .GetCalendarReport(URL & currentFolder.SelectSingleNode("folderID").InnerText & "/events/")
        End With

        ' The flag has to flip before appendDeletes so that its report produces checkForDelete
        ' stubs instead of events.
        mbCheckDeletesEnabled = True
        logMessage("Starting appendDeletes (CalDAV)", loggingLevel.abbreviated)
        appendDeletes(currentFolder)
        ' Both passes have written into calEventXML by now; the result is added to the running
        ' eventsXML that getEventsXML returns.
        eventsXML &= calEventXML
        logMessage("          - GetEvents ... Number of Records: " & checkForDeleteArray.Count, loggingLevel.abbreviated)
      End If
    Catch ex As Exception
      exceptionRaised = True
      logMessage("      ERROR - in getEvents ... " & ex.Message, loggingLevel.errors)
    End Try
  End sub

	Private Sub _cDAV_OnEventDetails(sender As Object, e As CaldavsEventDetailsEventArgs) handles _cDAV.OnEventDetails
    Dim result As String = ""
    Try
      ' Delete-check mode: every event in the appendDeletes window yields a stub with its resource
      ' URL and raw LastModified, whatever sLastSyncDate is.
      If mbCheckDeletesEnabled Then
        result = "<checkForDelete>"
        result &= generateChildNode("dataStoreItemID", URL & currentFolder.SelectSingleNode("folderID").InnerText & "/events/" & cDAV.UID & ".ics", True)
        result &= generateChildNode("lastModified", cDAV.LastModified, True)
        result &= "</checkForDelete>"
        calEventXML &= result
      Else
        ' Only events that have a UID, whose instance key has not been emitted yet, and whose
        ' LastModified is later than sLastSyncDate are serialized. And evaluates both sides, so
        ' the instance lookup runs even for an empty UID. Both timestamps are parsed with the
        ' literal T and Z pattern; a value in another form throws and is logged below.
        If cDAV.UID.ToString > "" _
        And hasExceptionBeenProcessed(cDAV.UID & "|" & cDAV.Recurrence.RecurrenceId) = False Then
          If DateTime.ParseExact(cDAV.LastModified,"yyyyMMddTHHmmssZ",provider) > DateTime.ParseExact(sLastSyncDate,"yyyyMMddTHHmmssZ",provider) Then appendEvent(sender, e)
        end if
      End If
    Catch ex As Exception
      logMessage("********** ERROR EXCEPTION _cDAV_OnEventDetails:  " & result & " -- " & ex.Message, loggingLevel.errors)
		End Try
	End Sub

	''' <summary>
	''' Turns the component's current event into one &lt;event&gt; element on calEventXML and
	''' records a checkForDelete entry for it. Nothing is appended until the very end, so any
	''' failure only logs the partial XML, sets exceptionRaised and drops the event.
	''' </summary>
	Private Sub appendEvent(sender As Object, e As CaldavsEventDetailsEventArgs)
		Dim dtStart, dtEnd As String
    dtStart = ""
    dtEnd = ""
    Dim blnIsAllDayEvent As Boolean = False

    Dim result as String = ""
    Try
      logMessage("      STARTING - appendEvent CalDAV", loggingLevel.detail)
      result = "<event>"
      ' A value longer than 8 characters already carries a time. An 8-character date gets T000000
      ' appended so every value parses with one pattern, and a missing end takes the start.
      If cDAV.StartDate.Length > 8 Then
        dtStart = cDAV.StartDate
      Else
        dtStart = cDAV.StartDate & "T000000"
      End If
			If cDAV.EndDate.Length > 8 Then
        dtEnd = cDAV.EndDate
      Else
        If cDAV.EndDate.Length = 0 Then
          dtEnd = dtStart
        Else
          dtEnd = cDAV.EndDate & "T000000"
        End If
      End If
			' An 8-character start marks an all-day event. Midnight is shifted by minus the zone's
			' offset, daylight or standard as chosen by the start date, and the end loses a
			' minute. With a standard offset of -300 minutes, the start moves from midnight to
			' 05:00, and the next-day midnight end becomes 04:59 of that next day.
			If cDAV.StartDate.Length = 8 Then
        blnIsAllDayEvent = True
        result &= generateChildNode("allDayEvent", "True", True)
        If TimeZones.GetTimeZone(mlTimeZoneIndex).IsDaylightSavingTime(DateTime.ParseExact(dtStart, "yyyyMMddTHHmmss", provider)) Then
          result &= generateChildNode("startDate", DateTime.ParseExact(dtStart, "yyyyMMddTHHmmss", provider).AddMinutes((TimeZones.GetTimeZone(mlTimeZoneIndex).DaylightOffset.TotalMinutes * -1)), True)
          result &= generateChildNode("endDate", DateTime.ParseExact(dtEnd, "yyyyMMddTHHmmss", provider).AddMinutes((TimeZones.GetTimeZone(mlTimeZoneIndex).DaylightOffset.TotalMinutes * -1)).AddMinutes(-1), True)
        Else
          result &= generateChildNode("startDate", DateTime.ParseExact(dtStart, "yyyyMMddTHHmmss", provider).AddMinutes((TimeZones.GetTimeZone(mlTimeZoneIndex).StandardOffset.TotalMinutes * -1)), True)
          result &= generateChildNode("endDate", DateTime.ParseExact(dtEnd, "yyyyMMddTHHmmss", provider).AddMinutes((TimeZones.GetTimeZone(mlTimeZoneIndex).StandardOffset.TotalMinutes * -1)).AddMinutes(-1), True)
        End If
      Else
          result &= generateChildNode("allDayEvent", "False", True)
          ' A start ending in Z is parsed with the Z as a literal, and the end is expected in the
          ' same form. Floating times get the same zone shift as all-day ones, but no minute is
          ' taken off the end.
          If Right(dtStart,1) = "Z" Then
          result &= generateChildNode("startDate",DateTime.ParseExact(dtStart,"yyyyMMddTHHmmssZ",provider).ToUniversalTime(),True)
          result &= generateChildNode("endDate",DateTime.ParseExact(dtEnd,"yyyyMMddTHHmmssZ",provider).ToUniversalTime(),True)
          Else
            If TimeZones.GetTimeZone(mlTimeZoneIndex).IsDaylightSavingTime(DateTime.ParseExact(dtStart, "yyyyMMddTHHmmss", provider)) Then
              result &= generateChildNode("startDate", DateTime.ParseExact(dtStart, "yyyyMMddTHHmmss", provider).AddMinutes((TimeZones.GetTimeZone(mlTimeZoneIndex).DaylightOffset.TotalMinutes * -1)), True)
              result &= generateChildNode("endDate", DateTime.ParseExact(dtEnd, "yyyyMMddTHHmmss", provider).AddMinutes((TimeZones.GetTimeZone(mlTimeZoneIndex).DaylightOffset.TotalMinutes * -1)), True)
            Else
              result &= generateChildNode("startDate", DateTime.ParseExact(dtStart, "yyyyMMddTHHmmss", provider).AddMinutes((TimeZones.GetTimeZone(mlTimeZoneIndex).StandardOffset.TotalMinutes * -1)), True)
              result &= generateChildNode("endDate", DateTime.ParseExact(dtEnd, "yyyyMMddTHHmmss", provider).AddMinutes((TimeZones.GetTimeZone(mlTimeZoneIndex).StandardOffset.TotalMinutes * -1)), True)
            End If
          End If
      End If

      ' The RRULE text is copied unchanged into a single recurrenceRule element.
      If cDAV.Recurrence.Rule.Length > 0 Then
        result &= generateChildNode("isRecurring", "True", True)
        result &= "<recurrenceRules>"
        result &= generateChildNode("recurrenceRule", cDAV.Recurrence.Rule, True)
        result &= "</recurrenceRules>"
      Else
        result &= generateChildNode("isRecurring", "False", True)
      End If

      ' A RecurrenceId marks an overridden instance (instanceType 3). Its key goes into
      ' exceptionsArray so a repeat report of that instance in this run is skipped. An 8-character
      ' id is read as a date; anything else is read as a date-time with its Z removed.
      If cDAV.Recurrence.RecurrenceId.Length > 0 Then
        result &= generateChildNode("instanceType", 3, True)
        If cDAV.Recurrence.RecurrenceId.Length = 8 Then
          result &= generateChildNode("recurrenceID", DateTime.ParseExact(cDAV.Recurrence.RecurrenceId, "yyyyMMdd", provider).ToUniversalTime(), True)
        Else
          result &= generateChildNode("recurrenceID", DateTime.ParseExact(cDAV.Recurrence.RecurrenceId.Replace("Z", ""), "yyyyMMddTHHmmss", provider).ToUniversalTime(), True)
        End If
        exceptionsArray.Add(cDAV.UID & "|" & cDAV.Recurrence.RecurrenceId)
      Else
        result &= generateChildNode("instanceType", 1, True)
        result &= generateChildNode("recurrenceID", "", False)
      End If

			' Reverses iCalendar text escaping (\, \; \n \\), the inverse of the escaping
			' addEvents applies before a PUT.
			result &= generateChildNode("body", cDAV.Description.Replace("\,", ",").Replace("\;", ";").Replace("\n", vbCrLf).Replace("\\", "\").ToString(), True)
      result &= generateChildNode("dateCreated", DateTime.ParseExact(cDAV.Created, "yyyyMMddTHHmmssZ", provider).ToUniversalTime(), True)
      ' When the event carries exception dates, lastModified is the current UTC time instead of
      ' the server's value.
      If cDAV.Recurrence.ExceptionDates.Length > 0 Then
        result &= generateChildNode("lastModified", Now.ToUniversalTime(), True)
      Else
        result &= generateChildNode("lastModified", DateTime.ParseExact(cDAV.LastModified, "yyyyMMddTHHmmssZ", provider).ToUniversalTime(), True)
      End If
      result &= generateChildNode("location", cDAV.Location, True)
			result &= generateChildNode("subject", cDAV.Summary, True)
      result &= generateChildNode("uid", cDAV.UID, True)

      ' Maps the VEVENT STATUS to numeric codes: CONFIRMED is 2, CANCELLED is 3, and TENTATIVE or
      ' any other value is 1.
      Select Case cDAV.Status
        Case "CONFIRMED"
          result &= generateChildNode("attendeeStatus", "2", True)
        Case "TENTATIVE"
          result &= generateChildNode("attendeeStatus", "1", True)
        Case "CANCELLED"
          result &= generateChildNode("attendeeStatus", "3", True)
        Case Else
          result &= generateChildNode("attendeeStatus", "1", True)
      End Select

      ' EXDATE values arrive comma-separated. Each is parsed by its form (8-character date, or
      ' date-time with or without Z), turned into text with the current culture and joined with
      ' "|". The trailing "|" is then cut, so two dates give "first|second". Empty entries from
      ' doubled commas are skipped.
      If cDAV.Recurrence.ExceptionDates.Length > 0 Then
			  Dim retval As String = ""
			  Dim splitVariableExceptions() As String = cDAV.Recurrence.ExceptionDates.ToString().Split(",")
			  For iexpDateCount As Integer = 0 To splitVariableExceptions.Length - 1
          If splitVariableExceptions(iexpDateCount).ToString().Length > 0 Then
            If splitVariableExceptions(iexpDateCount).ToString().Length = 8 Then
              retval += CDate(DateTime.ParseExact(splitVariableExceptions(iexpDateCount).ToString(), "yyyyMMdd", provider)) & "|"
            Else
              If Right(splitVariableExceptions(iexpDateCount).ToString(),1) = "Z" Then
                retval += CDate(DateTime.ParseExact(splitVariableExceptions(iexpDateCount).ToString(), "yyyyMMddTHHmmssZ", provider)) & "|"
              Else
                retval += CDate(DateTime.ParseExact(splitVariableExceptions(iexpDateCount).ToString(), "yyyyMMddTHHmmss", provider)) & "|"
              End If
            end if
          End If
        Next
        If Right(retval, 1) = "|" Then retval = retval.Substring(0, retval.Length - 1)
        result &= generateChildNode("deletedExceptions", retval, True)
      End If

      ' Same resource URL as the one stored in the checkForDelete entry, so the two can be
      ' matched.
      result &= generateChildNode("id", URL & currentFolder.SelectSingleNode("folderID").InnerText & "/events/" & cDAV.UID & ".ics", True)

      ' OPAQUE maps to busyStatus 3 and anything else to 1. addEvents maps showTimeAs 3 or 4 back
      ' to OPAQUE.
      If cDAV.Transparency = "OPAQUE" Then
        result &= generateChildNode("busyStatus", "3", True)
      Else
        result &= generateChildNode("busyStatus", "1", True)
      End If

      ' Reminder minutes come from the first alarm only. Audio alarms give 0, relative triggers go
      ' through calculateTriggerTime, and an absolute trigger gives the minutes between start and
      ' trigger. Any parse failure here yields 0 instead of dropping the event.
      Dim i As Integer = 0
      Try
        If cDAV.Alarms.Count > 0 Then
          If cDAV.Alarms(0).Action = Actions.aAudio Then
            i = 0
          ElseIf cDAV.Alarms(0).Trigger.Substring(0, 1) = "+" Or cDAV.Alarms(0).Trigger.Substring(0, 1) = "-" Or cDAV.Alarms(0).Trigger.Substring(0, 1) = "P" Then
            i = CInt(calculateTriggerTime(cDAV.Alarms(0).Trigger))
          Else
            Dim alarmSpan As TimeSpan = DateTime.ParseExact(dtStart, "yyyyMMddTHHmmssZ", provider) - DateTime.ParseExact(cDAV.Alarms(0).Trigger, "yyyyMMddTHHmmssZ", provider).ToLocalTime()
            i = CInt(alarmSpan.TotalMinutes)
          End If
        Else
          i = 0
        End If
      Catch ex As Exception
        i = 0
      End Try
      result &= generateChildNode("reminderOffset", i, True)

      ' Only CLASS PRIVATE maps to 1; any other classification, or none, gives 0.
      If cDAV.Classification = "PRIVATE" Then
        result &= generateChildNode("isPrivate", "1", True)
      Else
        result &= generateChildNode("isPrivate", "0", True)
      End If

      ' Recorded only after every field above succeeded, so checkForDeleteArray holds just the
      ' events that were emitted.
      Dim checkForDeleteStruct As New GoogleSyncCalDAV.checkForDelete
      With checkForDeleteStruct
        .dataStoreItemID = URL & currentFolder.SelectSingleNode("folderID").InnerText & "/events/" & cDAV.UID & ".ics"
        .lastModified = DateTime.ParseExact(cDAV.LastModified, "yyyyMMddTHHmmssZ", provider).ToUniversalTime()
      End With
      checkForDeleteArray.Add(checkForDeleteStruct)
      result &= "</event>"
      calEventXML &= result
    Catch ex As Exception
      exceptionRaised = True
      logMessage("********** ERROR EXCEPTION (appendEvent CalDAV):  " & result & " -- " & ex.Message, loggingLevel.errors)
      GoTo ExitThisFunction
    End Try
    Exit Sub
    ExitThisFunction:
  End Sub

  ''' <summary>
  ''' Pushes each &lt;event&gt; under response/folder/add to the server and writes dataStoreItemID
  ''' and googleUID back into the same XmlDocument, so the caller reads the results from the
  ''' document it passed in. A failure in one event is logged and the loop moves on to the next.
  ''' </summary>
  Public Sub addEvents(responseItemsXML As XmlDocument)

    Dim eventElement As XmlElement
    Dim folderElement As XmlElement
    Dim currentDORLEMEXEvent As DataRow
    Dim modifiedException As Boolean = False

    logMessage("    STARTING - addEvents", loggingLevel.detail)
    folderElement = responseItemsXML.SelectSingleNode("response/folder/details")
		For Each eventElement In responseItemsXML.SelectNodes("response/folder/add/event")
      Try
        logMessage("      eventElement: " & eventElement.OuterXml, loggingLevel.detail, "_addEvents_eventElement_" & Now.Ticks)
        ' An expired token is renewed before each event, so a long batch does not run on an old
        ' token.
        If token.authTokenExpires < Now Then token.getNewToken()

        '*****NOTES ABOUT DELETING EVENTS
        'When deleting an event within a recurring series, the RecurrenceId property should be the date of the actual event instance
        ' being deleted.  Also, Sequence should be incremented.

				_cDAV = New Caldavs
        ' Reset for each event; it decides whether a child event falls through to the standalone
        ' path further down.
        modifiedException = False
        ' Child path: a positive parent key means the event belongs to a series. The series is
        ' fetched by the row's GoogleUID, or by OriginalUID when that is blank. A 404, recognised
        ' from the exception message, sets modifiedException; any other error ends this event
        ' through the outer Catch.
        If CDbl(eventElement.SelectSingleNode("parentApplicationItemKey").InnerText) > 0 Then
          currentDORLEMEXEvent = getDORLEMEXEvent(CLng(eventElement.SelectSingleNode("parentApplicationItemKey").InnerText))

          ' The component created at 382 has no license or authorization, so both are set before
          ' the GET.
          With cDAV
            getToken(oConfig, mlCompanyKey, mlUserKey)
            .RuntimeLicense = nSoftware_RUNTIME_LICENSE
            .Authorization = token.authToken

            Try
              .GetCalendarEvent(URL & folderElement.SelectSingleNode("folderID").InnerText & "/events/" & u.OverrideBlank(currentDORLEMEXEvent("GoogleUID"), currentDORLEMEXEvent("OriginalUID")) & ".ics")
            Catch ex As Exception
              If ex.Message.Contains("HTTP protocol error. 404") Then
                modifiedException = True
              Else
                Throw
              End If
            End Try

            If Not modifiedException Then
              ' Deleting one occurrence: originalStart is appended to the series' EXDATE list, as
              ' a date only for all-day events and a date-time otherwise, comma-separated from
              ' existing entries. The whole series is then PUT back.
              If CDbl(eventElement.SelectSingleNode("deleted").InnerText) = 1 Then
                'THIS MODIFIED EVENT IS A DELETE
                If .Recurrence.ExceptionDates.Length > 0 Then .Recurrence.ExceptionDates += ","
                If CDbl(eventElement.SelectSingleNode("allDayEvent").InnerText) = 1 Then
                  .Recurrence.ExceptionDates += FormatICSDate(eventElement.SelectSingleNode("originalStart").InnerText, False) & "," & FormatICSDate(eventElement.SelectSingleNode("originalStart").InnerText, False)
                Else
                  .Recurrence.ExceptionDates += FormatICSDate(eventElement.SelectSingleNode("originalStart").InnerText, True) & "," & FormatICSDate(eventElement.SelectSingleNode("originalStart").InnerText, True)
                End If
              Else
                ' Editing one occurrence: the instance's fields are set on the component that
                ' still holds the fetched series. RecurrenceId points at the instance, Rule is
                ' cleared, and Sequence is the server's value plus one.
                .Config("StartCalendar")
                .Config("BuildEvent")

                If CDbl(eventElement.SelectSingleNode("allDayEvent").InnerText) = 1 Then
                  .StartDate = FormatICSDate(eventElement.SelectSingleNode("startDateTime").InnerText, False)
                  .EndDate = FormatICSDate(eventElement.SelectSingleNode("endDateTime").InnerText, False)
                Else
                  .StartDate = FormatICSDate(eventElement.SelectSingleNode("startDateTime").InnerText, True)
                  .EndDate = FormatICSDate(eventElement.SelectSingleNode("endDateTime").InnerText, True)
                End If
                .Summary = eventElement.SelectSingleNode("subject").InnerText
                ' Backslash is escaped first so that the escapes added for ; , and line breaks are
                ' not doubled; appendEvent reverses this on read.
                .Description = eventElement.SelectSingleNode("body").InnerText.Replace("\", "\\").Replace(";", "\;").Replace(",", "\,").Replace(vbCrLf, "\n").Replace(vbLf, "\n").ToString()
                .Location = eventElement.SelectSingleNode("location").InnerText
                .Sequence = cDAV.Sequence + 1
                'CONFIRMED, TENTATIVE, CANCELED
                .EventType = CaldavsEventTypes.vtEvent
                ' showTimeAs 3 or 4 becomes OPAQUE; every other value becomes TRANSPARENT.
                If CDbl(eventElement.SelectSingleNode("showTimeAs").InnerText) = 3 Or CDbl(eventElement.SelectSingleNode("showTimeAs").InnerText) = 4 Then .Transparency = "OPAQUE" Else .Transparency = "TRANSPARENT"
                If u.DBBool(eventElement.SelectSingleNode("isPrivate").InnerText) Then
                  .Classification = "PRIVATE"
                Else
                  .Classification = ""
                End If


                ' Reminder minutes become a relative trigger: 15 gives "-P0DT0H15M0S", which
                ' calculateTriggerTime reads back as 15. A series with alarms has only its first
                ' email alarm retimed; one with none gets a new email alarm.
                If CDbl(eventElement.SelectSingleNode("reminder").InnerText) > 0 Then
                  If .Alarms.Count = 0 Then
                    Dim alarm As New CalAlarm
                    alarm.Action = Actions.aEmail
                    alarm.Message = "This is an event reminder"
                    alarm.Trigger = "-P0DT0H" & eventElement.SelectSingleNode("reminder").InnerText & "M0S"
                    .Alarms.Add(alarm)
                  Else
                    For i As Integer = 0 To .Alarms.Count - 1
                      If .Alarms(i).Action = Actions.aEmail Then
                        .Alarms(i).Trigger = "-P0DT0H" & eventElement.SelectSingleNode("reminder").InnerText & "M0S"
                        Exit For
                      End If
                    Next
                  End If
                End If

                ' The RecurrenceId takes its date from the incoming start and its time from the
                ' stored EventStart. An EventStart of 14:30:00 gives "yyyyMMddT143000Z" for the
                ' incoming start's day; all-day instances use the date alone.
                Dim DORLEMEXStartDate As DateTime = CStr(eventElement.SelectSingleNode("startDateTime").InnerText)
                Dim DORLEMEXStartDateTime As DateTime = CDate(currentDORLEMEXEvent("EventStart"))

                .Recurrence.Rule = ""
                If CDbl(eventElement.SelectSingleNode("allDayEvent").InnerText) = 1 Then
                  .Recurrence.RecurrenceId = DORLEMEXStartDate.ToString("yyyyMMdd")
                Else
                  .Recurrence.RecurrenceId = DORLEMEXStartDate.ToString("yyyyMMdd") & "T" & DORLEMEXStartDateTime.ToString("HHmmss") & "Z"
                End If

                .Config("BuildEvent")
                .Config("EndCalendar")
              End If

              ' Only IPWorksSSLException is caught here; other exceptions reach the outer Catch.
              ' On success the series' URL and UID are written into the event node.
              Try
								.Authorization = token.authToken
								.RuntimeLicense = nSoftware_RUNTIME_LICENSE

                .PutCalendarEvent(URL & folderElement.SelectSingleNode("folderID").InnerText & "/events/" & cDAV.UID & ".ics")
                eventElement.SelectSingleNode("dataStoreItemID").InnerText = URL & folderElement.SelectSingleNode("folderID").InnerText & "/events/" & cDAV.UID & ".ics"
                eventElement.SelectSingleNode("googleUID").InnerText = cDAV.UID

              Catch ex As nsoftware.IPWorksSSL.IPWorksSSLException
                logMessage("********** ERROR EXCEPTION: (addEvents-child CalDAV) " & ex.Message & vbCrLf & eventElement.OuterXml, loggingLevel.errors)
              End Try
            End If
          End With
        End If

        ' Standalone path: events without a parent, and children whose series returned 404. A
        ' delete on this path does nothing, as the note below says.
        If CDbl(eventElement.SelectSingleNode("parentApplicationItemKey").InnerText) <= 0 Or modifiedException Then
          If CDbl(eventElement.SelectSingleNode("deleted").InnerText) = 1 Then
            '2 Options....the EVENT is deleted or the OCCURENCE is deleted...
            'Let's only worry about the occurence level for now....

            '***********************************************************************************************************************************************************************
            'IMPORTANT
            'All DELETES are handled in the .Put process, not the .Delete process
            '***********************************************************************************************************************************************************************
          Else
            Dim tempUID As String = ""
            With cDAV

              If CDbl(eventElement.SelectSingleNode("allDayEvent").InnerText) = 1 Then
                .StartDate = FormatICSDate(eventElement.SelectSingleNode("startDateTime").InnerText, False)
                .EndDate = FormatICSDate(eventElement.SelectSingleNode("endDateTime").InnerText, False)
              Else
                .StartDate = FormatICSDate(eventElement.SelectSingleNode("startDateTime").InnerText, True)
                .EndDate = FormatICSDate(eventElement.SelectSingleNode("endDateTime").InnerText, True)
              End If

              ' A child written standalone gets a composite UID: base UID, ICS start,
              ' applicationItemKey, applicationCMFolderKey and syncFolderKey joined by "_". The
              ' base UID is uid, or googleUID when uid is blank.
              If modifiedException Then
                tempUID = u.OverrideBlank(eventElement.SelectSingleNode("uid").InnerText, eventElement.SelectSingleNode("googleUID").InnerText) & "_" & .StartDate & "_" & eventElement.SelectSingleNode("applicationItemKey").InnerText & "_" & folderElement.SelectSingleNode("applicationCMFolderKey").InnerText & "_" & folderElement.SelectSingleNode("syncFolderKey").InnerText
              Else
                tempUID = u.OverrideBlank(eventElement.SelectSingleNode("uid").InnerText, eventElement.SelectSingleNode("googleUID").InnerText)
              End If

              .Summary = eventElement.SelectSingleNode("subject").InnerText
              .Description = eventElement.SelectSingleNode("body").InnerText.Replace("\", "\\").Replace(";", "\;").Replace(",", "\,").Replace(vbCrLf, "\n").Replace(vbLf, "\n").ToString()
              .Location = eventElement.SelectSingleNode("location").InnerText
              .UID = tempUID
              ' Here Sequence comes from the event's own XML plus one, not from a server copy.
              .Sequence = CDbl(eventElement.SelectSingleNode("sequence").InnerText) + 1
              'CONFIRMED, TENTATIVE, CANCELED
              .EventType = CaldavsEventTypes.vtEvent
              If CDbl(eventElement.SelectSingleNode("showTimeAs").InnerText) = 3 Or CDbl(eventElement.SelectSingleNode("showTimeAs").InnerText) = 4 Then .Transparency = "OPAQUE" Else .Transparency = "TRANSPARENT"
              If u.DBBool(eventElement.SelectSingleNode("isPrivate").InnerText) Then
                .Classification = "PRIVATE"
              Else
                .Classification = ""
              End If


              If CDbl(eventElement.SelectSingleNode("reminder").InnerText) > 0 Then
                If .Alarms.Count = 0 Then
                  Dim alarm As New CalAlarm
                  alarm.Action = Actions.aEmail
                  alarm.Message = "This is an event reminder"
                  alarm.Trigger = "-P0DT0H" & eventElement.SelectSingleNode("reminder").InnerText & "M0S"
                  .Alarms.Add(alarm)
                Else
                  For i As Integer = 0 To .Alarms.Count - 1
                    If .Alarms(0).Action = Actions.aEmail Then
                      .Alarms(0).Trigger = "-P0DT0H" & eventElement.SelectSingleNode("reminder").InnerText & "M0S"
                      Exit For
                    End If
                  Next
                End If
              End If

              ' The RRULE is assembled as FREQ, BYDAY, INTERVAL and BYMONTHDAY, BYSETPOS, then
              ' COUNT or UNTIL, and every part ends in ";". Weekly on Monday and Wednesday,
              ' interval 2, 10 occurrences gives "FREQ=WEEKLY;BYDAY=MO,WE;INTERVAL=2;COUNT=10;".
              If u.BoolToDB(eventElement.SelectSingleNode("isRecurring").InnerText) > 0 Then
                'Example:  FREQ=YEARLY;INTERVAL=5;BYMONTHDAY=10;BYMONTH=6;UNTIL=20000131T080000Z;WKST=SU
                Dim sFreq As String = ""
                If eventElement.SelectSingleNode("recurFrequency").InnerText.Length > 0 Then sFreq = "FREQ=" & eventElement.SelectSingleNode("recurFrequency").InnerText & ";"
                Dim sUntil As String = ""
                ' recurEndType is compared in lower case against "occurence" (COUNT) and "date"
                ' (UNTIL); any other value leaves the rule without an end.
                Select Case eventElement.SelectSingleNode("recurEndType").InnerText.ToLower
                  Case "occurence"
                    sUntil = "COUNT=" & eventElement.SelectSingleNode("recurCount").InnerText & ";"

                  Case "date"
                    If CDbl(eventElement.SelectSingleNode("allDayEvent").InnerText) = 1 Then
                      sUntil = "UNTIL=" & FormatICSDate(eventElement.SelectSingleNode("recurrenceRangeEnd").InnerText, False) & ";"
                    Else
                      ' A timed UNTIL is the day after recurrenceRangeEnd, at the start's clock
                      ' time, with a literal Z; an all-day UNTIL is the range end date alone.
                      sUntil = "UNTIL=" & CDate(eventElement.SelectSingleNode("recurrenceRangeEnd").InnerText).AddDays(1).ToString("yyyyMMdd") & "T" & CDate(eventElement.SelectSingleNode("startDateTime").InnerText).ToString("HHmmss") & "Z;"
                    End If
                End Select

                Dim sInterval As String = ""
                If CDbl(eventElement.SelectSingleNode("recurInterval").InnerText) > 0 Then sInterval = "INTERVAL=" & eventElement.SelectSingleNode("recurInterval").InnerText & ";"
                ' CBool on the node text means 0 skips BYMONTHDAY, while any other number, such as
                ' 15, adds BYMONTHDAY=15.
                If CBool(eventElement.SelectSingleNode("recurByMonthDay").InnerText) Then sInterval &= "BYMONTHDAY=" & eventElement.SelectSingleNode("recurByMonthDay").InnerText & ";"

                'ByDay is tricky.....
                '9/3/2015...appears ByDay is the same for:  Google, DORLEMEX, Outlook
                'ByDay should look like:  MO,TU,WE....or 2MO,2WE
                'ByDaay can be:
                '  BYDAY=SA,SU
                '  BYDAY=MO,TU,WE,TH;BYSETPOS=4
                '  BYDAY=MO	Mondays	2SU	Second Sunday of the month
                '  BYDAY=WE	Wednesdays	-1SU	Last Sunday of the month
                '  BYDAY=WE,TH	Wednesdays and Thursdays
                Dim sByDay As String = ""
                Dim sBySetPos As String = ""
                ' Days are scanned from Sunday to Saturday. Each selected day is prefixed with
                ' recurBySetPos when that is positive, so position 2 with Monday and Wednesday
                ' gives "BYDAY=2MO,2WE".
                If CDbl(eventElement.SelectSingleNode("recur_SU").InnerText) = 1 Then
                  If sByDay <> "" Then
                    sByDay &= ","
                  ElseIf sByDay = "" Then
                    sByDay = "BYDAY="
                  End If
                  If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                    sByDay &= "SU"
                  ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                    sByDay &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "SU"
                  End If
                End If
                If CDbl(eventElement.SelectSingleNode("recur_MO").InnerText) = 1 Then
                  If sByDay <> "" Then
                    sByDay &= ","
                  ElseIf sByDay = "" Then
                    sByDay = "BYDAY="
                  End If
                  If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                    sByDay &= "MO"
                  ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                    sByDay &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "MO"
                  End If
                End If

                If CDbl(eventElement.SelectSingleNode("recur_TU").InnerText) = 1 Then
                  If sByDay <> "" Then
                    sByDay &= ","
                  ElseIf sByDay = "" Then
                    sByDay = "BYDAY="
                  End If
                  If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                    sByDay &= "TU"
                  ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                    sByDay &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "TU"
                  End If
                End If
                If CDbl(eventElement.SelectSingleNode("recur_WE").InnerText) = 1 Then
                  If sByDay <> "" Then
                    sByDay &= ","
                  ElseIf sByDay = "" Then
                    sByDay = "BYDAY="
                  End If
                  If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                    sByDay &= "WE"
                  ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                    sByDay &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "WE"
                  End If
                End If

                If CDbl(eventElement.SelectSingleNode("recur_TH").InnerText) = 1 Then
                  If sByDay <> "" Then
                    sByDay &= ","
                  ElseIf sByDay = "" Then
                    sByDay = "BYDAY="
                  End If
                  If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                    sByDay &= "TH"
                  ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                    sByDay &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "TH"
                  End If
                End If
                If CDbl(eventElement.SelectSingleNode("recur_FR").InnerText) = 1 Then
                  If sByDay <> "" Then
                    sByDay &= ","
                  ElseIf sByDay = "" Then
                    sByDay = "BYDAY="
                  End If
                  If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                    sByDay &= "FR"
                  ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                    sByDay &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "FR"
                  End If
                End If
                If CDbl(eventElement.SelectSingleNode("recur_SA").InnerText) = 1 Then
                  If sByDay <> "" Then
                    sByDay &= ","
                  ElseIf sByDay = "" Then
                    sByDay = "BYDAY="
                  End If
                  If CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) = 0 Then
                    sByDay &= "SA"
                  ElseIf CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                    sByDay &= eventElement.SelectSingleNode("recurBySetPos").InnerText & "SA"
                  End If
                End If
                If sByDay <> "" Then sByDay &= ";"
                ' Two monthly patterns replace the per-day result. All five weekdays with a
                ' position become BYDAY=MO,TU,WE,TH,FR plus BYSETPOS, for example the second
                ' weekday of the month. Saturday with Sunday becomes BYDAY=SU,SA plus BYSETPOS.
                ' Because And evaluates every operand, all seven day nodes and recurBySetPos must
                ' be present and numeric.
                If CDbl(eventElement.SelectSingleNode("recur_SA").InnerText) = 0 And _
                   CDbl(eventElement.SelectSingleNode("recur_SU").InnerText) = 0 And _
                   CDbl(eventElement.SelectSingleNode("recur_MO").InnerText) = 1 And CDbl(eventElement.SelectSingleNode("recur_TU").InnerText) = 1 And CDbl(eventElement.SelectSingleNode("recur_WE").InnerText) = 1 And CDbl(eventElement.SelectSingleNode("recur_TH").InnerText) = 1 And CDbl(eventElement.SelectSingleNode("recur_FR").InnerText) = 1 And _
                   eventElement.SelectSingleNode("recurFrequency").InnerText = "MONTHLY" And _
                   CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                  sByDay = "BYDAY=MO,TU,WE,TH,FR;"
                  sBySetPos = "BYSETPOS=" & eventElement.SelectSingleNode("recurBySetPos").InnerText & ";"
                ElseIf CDbl(eventElement.SelectSingleNode("recur_SA").InnerText) = 1 And CDbl(eventElement.SelectSingleNode("recur_SU").InnerText) = 1 And _
                    CDbl(eventElement.SelectSingleNode("recur_MO").InnerText) = 0 And CDbl(eventElement.SelectSingleNode("recur_TU").InnerText) = 0 And CDbl(eventElement.SelectSingleNode("recur_WE").InnerText) = 0 And CDbl(eventElement.SelectSingleNode("recur_TH").InnerText) = 0 And CDbl(eventElement.SelectSingleNode("recur_FR").InnerText) = 0 And _
                    eventElement.SelectSingleNode("recurFrequency").InnerText = "MONTHLY" And _
                    CDbl(eventElement.SelectSingleNode("recurBySetPos").InnerText) > 0 Then
                  sByDay = "BYDAY=SU,SA;"
                  sBySetPos = "BYSETPOS=" & eventElement.SelectSingleNode("recurBySetPos").InnerText & ";"
                End If
                .Recurrence.Rule = sFreq & sByDay & sInterval & sBySetPos & sUntil
              End If

              Try
                .Authorization = token.authToken
                .RuntimeLicense = nSoftware_RUNTIME_LICENSE

                ' The PUT target uses the UID just set, so a composite UID also becomes the
                ' resource name.
                .PutCalendarEvent(URL & folderElement.SelectSingleNode("folderID").InnerText & "/events/" & cDAV.UID & ".ics")
                eventElement.SelectSingleNode("dataStoreItemID").InnerText = URL & folderElement.SelectSingleNode("folderID").InnerText & "/events/" & cDAV.UID & ".ics"
                eventElement.SelectSingleNode("googleUID").InnerText = cDAV.UID
              Catch ex As Exception
                logMessage("********** ERROR EXCEPTION: (addEvents-parent CalDAV) " & ex.Message & vbCrLf & eventElement.OuterXml, loggingLevel.errors)
              End Try
            End With
          End If
        End If
        logMessage("    COMPLETED - addEvents" & vbCrLf, loggingLevel.detail)
      Catch ex As Exception
        logMessage("********** ERROR EXCEPTION: (addEvents-main CalDAV) " & ex.Message & vbCrLf & eventElement.OuterXml, loggingLevel.errors)
      End Try
    Next
  End Sub

  ''' <summary>
  ''' Linear scan for an exact string match against the stored "UID|RecurrenceId" keys; an empty
  ''' list gives False.
  ''' </summary>
  Private Function hasExceptionBeenProcessed(recurrenceID As String) As Boolean
    Dim result As Boolean = False
    If exceptionsArray.Count > 0 Then
      For i As Integer = 0 To exceptionsArray.COunt - 1
        If exceptionsArray(i) = recurrenceID Then
          result = True
        End If
      Next
    Else
      result = False
    End If
    Return result
  End Function
	''' <summary>
	''' Second report, used only for delete checks. It covers three months back to twelve months
	''' ahead of now, whatever the last sync date, and depends on mbCheckDeletesEnabled being True
	''' so the handler writes stubs.
	''' </summary>
	Private Sub appendDeletes(folder As XmlNode)
    With cDAV
      .RuntimeLicense = nSoftware_RUNTIME_LICENSE

      .ReportFilter.EventType = msGoogleEventType
      .ReportFilter.ReturnCalendarData = True
      .ReportFilter.StartDate = ""
      .ReportFilter.Property = ""
      .ReportFilter.CustomFilter = ""
      .ReportFilter.StartDate = Now.AddMonths(-3).ToString("yyyyMMdd\THHmmss\Z")
      .ReportFilter.EndDate = Now.AddMonths(12).ToString("yyyyMMdd\THHmmss\Z")
      .Timeout = 0

      .GetCalendarReport(URL & folder.SelectSingleNode("folderID").InnerText & "/events/")
    End With
  End Sub
	''' <summary>
	''' Only triggers starting with "-" are parsed; all others return "0". Minutes are read after
	''' the H, or after the T when there is no H. "-P0DT0H15M0S", the form addEvents writes, gives
	''' 0*1440 + 0*60 + 15 = 15, and "-PT15M" gives 15 as well.
	''' </summary>
	Private Function calculateTriggerTime(aTriggerTime As String) As String
    Dim TheReturn As String = "0"
    If aTriggerTime.Substring(0, 1) = "-" Then
      Dim TriggerDays As String = "0"
      Dim TriggerHours As String = "0"
      Dim TriggerMinutes As String = "0"
      Dim TotalTriggerMinutes As Int32 = 0
      ' InStr positions are 1-based while Substring is 0-based, so each InStr result used as a
      ' start lands just after that letter. For "-P1DT2H30M0S", P=2 and D=4 give days "1"; T=5 and
      ' H=7 give hours "2"; M=10 after max(T,H)=7 gives minutes "30". The total is 1440 + 120 + 30
      ' = 1590.
      If InStr(aTriggerTime, "P", CompareMethod.Text) > 0 And InStr(aTriggerTime, "D", CompareMethod.Text) > 0 Then TriggerDays = aTriggerTime.Substring(InStr(aTriggerTime, "P"), InStr(aTriggerTime, "D") - InStr(aTriggerTime, "P") - 1)
      If InStr(aTriggerTime, "T", CompareMethod.Text) > 0 And InStr(aTriggerTime, "H", CompareMethod.Text) > 0 Then TriggerHours = aTriggerTime.Substring(InStr(aTriggerTime, "T"), InStr(aTriggerTime, "H") - InStr(aTriggerTime, "T") - 1)
      If InStr(aTriggerTime, "T", CompareMethod.Text) > 0 And InStr(aTriggerTime, "M", CompareMethod.Text) > 0 Then TriggerMinutes = aTriggerTime.Substring(Math.Max(InStr(aTriggerTime, "T"), InStr(aTriggerTime, "H")), InStr(aTriggerTime, "M") - Math.Max(InStr(aTriggerTime, "T"), InStr(aTriggerTime, "H")) - 1)
      ' A non-numeric piece makes CInt throw; the Try around the call in appendEvent turns that
      ' into a reminder of 0.
      TotalTriggerMinutes = (CInt(TriggerDays) * 1440) + (CInt(TriggerHours) * 60)	+ CInt(TriggerMinutes)
      TheReturn = TotalTriggerMinutes
    End If
    Return TheReturn
  End Function
  ''' <summary>
  ''' Produces the iCalendar basic form yyyyMMdd. When IncludeTime is set it adds "T", hour, minute
  ''' and a fixed "00Z", so 9:05 gives "...T090500Z". The time is written as given, not converted to
  ''' UTC. dateSep and timeSep insert separators, and timeSep also follows the minute. The value
  ''' 1/1/1900 returns an empty string.
  ''' </summary>
  Public Function FormatICSDate(Value As DateTime, Optional IncludeTime As Boolean = True, Optional dateSep As String = "", Optional timeSep As String = "") As String
    Dim result As String = ""
			If Value <> CDate("1/1/1900") Then
				result = Value.Year & dateSep
				If Value.Month < 10 Then
          result &= "0" & Value.Month & dateSep
        Else
          result &= Value.Month & dateSep
        End If
				If Value.Day < 10 Then
          result &= "0" & Value.Day
        Else
          result &= Value.Day
        End If

        If IncludeTime Then
          result &= "T"
          If Value.Hour < 10 Then
            result &= "0" & Value.Hour & timeSep
          Else
            result &= Value.Hour & timeSep
          End If
          If Value.Minute < 10 Then
            result &= "0" & Value.Minute & timeSep
          Else
            result &= Value.Minute & timeSep
          End If

          result &= "00Z"
        End If
      End If
		Return result
  End Function

  ''' <summary>
  ''' Loads the local calendar row for a parent key through the stored procedure sptCalendarGet;
  ''' addEvents reads GoogleUID, OriginalUID and EventStart from it.
  ''' </summary>
  Private Function getDORLEMEXEvent(calendarKey As Long) As DataRow

    d.RemoveParameters()
    d.AddParameter("CalendarKey", calendarKey, 0, 0)
    Return d.ExecuteDataRow("sptCalendarGet")
  End Function

	''' <summary>
	''' Returns everything getEvents has accumulated on this instance, or Nothing if no getEvents
	''' call has appended yet.
	''' </summary>
	Public Function getEventsXML() As String
		Return eventsXML
  End Function
  ''' <summary>
  ''' Levels above miLoggingLevel are dropped. Errors go to the shared file only. Detail goes to the
  ''' screen in manual mode when no file name is given, and to the named detail file or else the
  ''' shared file. Abbreviated goes to the screen in manual mode and to the shared file. Extreme has
  ''' no case, so it is never written. If writing fails, the message goes to ErrorsGoogleSync.txt
  ''' instead.
  ''' </summary>
  Public Sub logMessage(message As String, level As Int32, Optional fileName As String = "")
    If level <= miLoggingLevel Then
      Try
        Select Case level
        Case loggingLevel.errors
          writeToFile(message)
        Case loggingLevel.detail
          If manualMode And fileName = "" Then
            writeToScreen(message)
          End If
              writeToFile(message, False, fileName)
            Case loggingLevel.abbreviated
              If manualMode Then
                writeToScreen(message)
              End If
              writeToFile(message)
          End Select

      Catch ex As Exception
        Dim objErrStream As New System.IO.StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "ErrorsGoogleSync.txt", True)
        objErrStream.WriteLine("Unable to write to GoogleSync Log file.  " & message)
        objErrStream.Close()
        objErrStream = Nothing
      End Try
    End If
  End Sub
  ''' <summary>
  ''' Nothing is written unless AllLogging.txt exists in the application folder or ForceWrite is
  ''' passed, so that file's presence turns file logging on. With a file name, the text goes to its
  ''' own file under GoogleDetailLogs, created on demand; otherwise it goes to
  ''' MessagesGoogleSync.txt. Each call opens, appends to and closes its file.
  ''' </summary>
  Private Sub writeToFile(ms As String, Optional ForceWrite As Boolean = False, Optional fName As String = "")
    If u.FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Or ForceWrite Then
      If fName.Length > 0 Then
        If Not u.FolderExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "\GoogleDetailLogs") Then System.IO.Directory.CreateDirectory(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "\GoogleDetailLogs")
        Dim objStreamWriter As StreamWriter = New StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "\GoogleDetailLogs\" & fName & ".txt", True)
        objStreamWriter.WriteLine(ms)
        objStreamWriter.Close()
        objStreamWriter = Nothing
      Else
        Dim objStreamWriter As StreamWriter = New StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesGoogleSync.txt", True)
        objStreamWriter.WriteLine(ms)
        objStreamWriter.Close()
        objStreamWriter = Nothing
      End If
    End If
  End Sub
  ''' <summary>
  ''' Appends the message to the watch TextBox, then calls DoEvents on the untyped this, resolved
  ''' late-bound at run time, so the text can repaint during a long sync.
  ''' </summary>
  Private Sub writeToScreen(message As String)
    txtWatch.Text = u.OverrideBlank(txtWatch.Text) & message & vbCrLf
    this.DoEvents()
  End Sub

End Class
End Namespace
