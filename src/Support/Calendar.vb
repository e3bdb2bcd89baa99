' Builds and sends reminder emails for calendar events, activities and scheduled reports, and
' removes stored report files once they are due for deletion. generateReminderCache reads a queue
' of company, calendar or activity keys, clears the cached reminders for each entry and rebuilds
' rows for sends due in the next two days, expanding recurring items through Recurrence.
' sendReminders later reads the cached rows for a time range and emails each user, handing report
' rows to sendScheduledReport, which asks the public site to build the report and mails its
' recipients. Sends and failures are written back through sptReminderCacheLogInsert. Every method
' shares the single d instance and its parameter list, and all time zone work goes through the tzs
' table via ToLocalTime and getTimeZoneDelta.
Imports WelneLio.Support

Imports System.Data
Imports System.Data.SqlClient
Imports System.IO

Imports com.TheSilentGroup.Fluorine

Namespace Support
Public Class Calendar

    ''' <summary>
    ''' One reminder waiting to be written to the cache: when to send it and the start and end of
    ''' the occurrence it announces. A recurring item can produce several of these before any row is
    ''' inserted.
    ''' </summary>
    Private Class ReminderItem
        Public reminderTime As Date
        Public eventStart As Date
        Public eventEnd As Date
    End Class

    ''' <summary>
    ''' Kinds of item a reminder can belong to. In generateReminderCache the values fill a
    ''' per-queue-row list of types to rebuild, and in sendReminders they pick the message wording
    ''' and the lookup to run.
    ''' </summary>
    Public Enum ReminderEntities As Integer
        CalendarEvent = 1
        Activity = 2
        [Report] = 3
    End Enum
    ''' <summary>
    ''' Maps a kind to a label. Report, and any value not listed, falls out of the Select and gets
    ''' the same label as CalendarEvent.
    ''' </summary>
    Private Function getEntityName(ByVal entity As ReminderEntities) As String

        Select Case entity
            Case ReminderEntities.CalendarEvent
                Return "Calendar"
            Case ReminderEntities.Activity
                Return "Activity"
        End Select
        Return "Calendar"
    End Function


    ''' <summary>
    ''' Shared by every method in the class. Each database call below starts with RemoveParameters
    ''' so that values added for an earlier procedure do not reach the next one.
    ''' </summary>
    Public d As DAL
    Public u As Utilities

    ''' <summary>
    ''' Company settings, kept as passed in. They supply the system sender address and the culture
    ''' used when dates and times are formatted for email subjects.
    ''' </summary>
    Private s As CompanySettings

    ''' <summary>
    ''' Mail settings that the caller assigns after construction. sendReminders returns at once,
    ''' reading nothing, while SMTPServer is empty.
    ''' </summary>
    Public SMTPServer As String = ""
    Public SMTPUserID As String = ""
    Public SMTPPassword As String = ""
    Public SMTPAuthMethod As String = ""
    Public SMTPPort As Integer = 25
    Public SMTPSSL As Short = 0
    ''' <summary>
    ''' Base address of the public site. It serves as the server for the createScheduledReports call
    ''' and as the root of the report link stored with each successful result.
    ''' </summary>
    Public PublicSiteAddress As String = ""
    ''' <summary>
    ''' Root folder holding one subfolder per company, each with a scheduled_reports folder of
    ''' per-report subfolders, which RemoveOldScheduledReports walks.
    ''' </summary>
    Public FilePath As String = ""

    ''' <summary>
    ''' TMSettings provides nonSSOPrefix and the loggingActive flag read by LogError, and it is
    ''' passed to every EmailV2 created here.
    ''' </summary>
    Private TMSettings As Config, nonSSOPrefix As String = ""
    Dim connectionString As String = ""
    ''' <summary>
    ''' tzs maps a time zone index to its Win32TimeZone. tzLocal is used wherever a row or user has
    ''' no TimeZoneIndex.
    ''' </summary>
    Dim tzs As Hashtable, tzLocal As Win32TimeZone

    ''' <summary>
    ''' Only stores the connection string and the shared lookups; nothing is queried here. The tzs
    ''' table must already be filled when the first reminder method runs, because every zone lookup
    ''' reads it.
    ''' </summary>
    Public Sub New(ByVal sConnection As String, ByRef oCompanySettings As CompanySettings, _
                   ByVal TMSettings As Config, ByVal tzs As Hashtable, ByVal tzLocal As Win32TimeZone)

        connectionString = sConnection

        d = New DAL(sConnection)
        u = New Utilities()
        s = oCompanySettings

        Me.TMSettings = TMSettings : nonSSOPrefix = TMSettings.NonSSOPrefix

        Me.tzs = tzs : Me.tzLocal = tzLocal

    End Sub

    ''' <summary>
    ''' Rebuilds cached reminder rows for every queued item. For each queue row, the list of types
    ''' is chosen from the keys that are set, and the cache is cleared for that scope. Each type's
    ''' items are then read, filtered to the window and expanded for recurrence, and one row is
    ''' written per attendee and occurrence. Any exception ends the whole run and is force-logged.
    ''' </summary>
    Public Sub generateReminderCache()
        Try
            ' Clears parameters left from an earlier call, so the queue query runs without any.
            d.RemoveParameters()
            Dim dt As DataTable = d.ExecuteDataTable("sptReminderCacheGetQueueItems")

            If Not dt Is Nothing Then

                ' The window of sends to cache runs from now to two days ahead, both ends in UTC.
                ' The same bounds go to each reminder query and are checked again for each
                ' occurrence below.
                Dim dteStart As Date = Now.ToUniversalTime(), dteEnd As Date = Now.AddDays(2).ToUniversalTime()
                ' A single Recurrence is reused for all queue rows. Its event view, date range and
                ' result are reset before or after each use, so no state is carried from one row
                ' to the next.
                Dim oRecurrence As New Recurrence(d, Me.tzs)
                ' Set whenever any reminder item is collected for the current row, whether
                ' recurring or single. It gates all of the cache inserts further down.
                Dim hasRecurring As Boolean = False

                Dim oFun As Functions = New Functions(d)
                Dim arrayListType As ArrayList = New ArrayList
                Dim reminderItems As ArrayList = New ArrayList

                For Each rowQueue As DataRow In dt.Rows

                    Dim companyKey As Long = u.OverrideNull(rowQueue("CompanyKey"), 0)
                    Dim calendarKey As Long = u.OverrideNull(rowQueue("CalendarKey"), 0)
                    Dim activityKey As Long = u.OverrideNull(rowQueue("ActivityKey"), 0)

                    ' The list of types is rebuilt for each queue row, so types queued for a
                    ' previous row are never processed again.
                    arrayListType.Clear()

                    Dim hasReports As Boolean = False

                    ' The parameters added in the branches below are the ones
                    ' sptReminderCacheClear receives. A calendar key scopes the clear to calendar
                    ' and report entries, an activity key to activity entries, and a company key
                    ' on its own to all three.
                    d.RemoveParameters()
                    ' When both item keys are set, both parameters are added and all three types
                    ' are queued. The company key scopes the work only when neither item key is
                    ' set. When all three keys are zero the list stays empty, so only the clear
                    ' runs, with no parameters.
                    If calendarKey > 0 Or activityKey > 0 Then
                        If calendarKey > 0 Then
                            d.AddParameter("@CalendarKey", calendarKey)
                            arrayListType.Add(ReminderEntities.CalendarEvent)
                            arrayListType.Add(ReminderEntities.Report)

                            Me.LogError("Clearing Reminder Cache for CalendarKey= " & calendarKey.ToString() & " for " & _
                                                        "Start Date: " & dteStart.ToString() & " for End Date: " & dteEnd.ToString())
                        End If
                        If activityKey > 0 Then
                            d.AddParameter("@ActivityKey", activityKey)
                            arrayListType.Add(ReminderEntities.Activity)

                            Me.LogError("Clearing Reminder Cache for ActivityKey= " & activityKey.ToString() & " for " & _
                                                         "Start Date: " & dteStart.ToString() & " for End Date: " & dteEnd.ToString())
                        End If
                    Else
                        If companyKey > 0 Then
                            d.AddParameter("@CompanyKey", companyKey)
                            arrayListType.Add(ReminderEntities.CalendarEvent)
                            arrayListType.Add(ReminderEntities.Activity)
                            arrayListType.Add(ReminderEntities.Report)
                            ' Only a whole-company rebuild marks the company afterwards through
                            ' sptReminderCacheCompanyUpdate.
                            hasReports = True
                            Me.LogError("Clearing Reminder Cache for CompanyKey= " & companyKey.ToString() & " for " & _
                                                        "Start Date: " & dteStart.ToString() & " for End Date: " & dteEnd.ToString())
                        End If
                    End If

                    Dim dv As DataView, dvAttendees As DataView, iNumEvents As Integer, iNumAttendees As Integer

                    ' Runs with whatever scoping parameter was added above, before any new rows
                    ' for this queue row are inserted.
                    d.ExecNonQuery("sptReminderCacheClear")


                    ' Each type resets the parameters and sends the window and the company key.
                    ' The item key is added only for the type it belongs to.
                    For Each itemType As ReminderEntities In arrayListType

                        d.RemoveParameters()
                        d.AddParameter("@StartDate", dteStart)
                        d.AddParameter("@EndDate", dteEnd)
                        d.AddParameter("@CompanyKey", companyKey)

                        Select Case itemType
                            Case ReminderEntities.CalendarEvent
                                If calendarKey > 0 Then d.AddParameter("@CalendarKey", calendarKey)


                                ' d.Populated decides whether any rows came back. When none did,
                                ' this type is skipped for the queue row.
                                dv = d.ExecuteDataView("sptCalendarGetReminders")

                                If Not d.Populated Then
                                    iNumEvents = 0
                                    Me.LogError("No Calendar Reminders Found for CompanyKey= " & companyKey.ToString())
                                    Continue For
                                Else
                                    iNumEvents = dv.Count
                                End If

                                Me.LogError(iNumEvents.ToString() & " Got Events " & d.Connection.ConnectionString & " for CompanyKey= " & companyKey.ToString())


                                ' Runs with the same parameters as the events query, so the
                                ' attendees cover the same set of events. They are later narrowed
                                ' to one event at a time by RowFilter.
                                dvAttendees = d.ExecuteDataView("sptCalendarGetRemindersAttendees")
                                iNumAttendees = dvAttendees.Count

                                Me.LogError(iNumAttendees & " Got Event Attendees " & d.Connection.ConnectionString)
                            Case ReminderEntities.Activity
                                If activityKey > 0 Then d.AddParameter("@ActivityKey", activityKey)

                                dv = d.ExecuteDataView("sptActivityGetReminders")

                                If Not d.Populated Then
                                    iNumEvents = 0
                                    Me.LogError("No Activity Reminders Found for CompanyKey=" & companyKey.ToString())

                                    Continue For
                                Else
                                    iNumEvents = dv.Count
                                End If

                                Me.LogError(iNumEvents.ToString() & " Got Activities " & d.Connection.ConnectionString & " for CompanyKey= " & companyKey.ToString())
                                ' we do not have attendies for activities so instead wew get them frm the events dv 
                                dvAttendees = dv.Table.Copy.DefaultView
                            Case ReminderEntities.Report
                                If calendarKey > 0 Then d.AddParameter("@CalendarKey", calendarKey)
                                dv = d.ExecuteDataView("sptCalendarScheduledReportGetReports")
                                If Not d.Populated Then
                                    iNumEvents = 0
                                    Me.LogError("No Scheduled Reports Found for CompanyKey= " & companyKey.ToString())
                                    Continue For
                                Else
                                    iNumEvents = dv.Count
                                End If
                                Me.LogError(iNumEvents.ToString() & " Got Scheduled Reports " & d.Connection.ConnectionString & " for CompanyKey= " & companyKey.ToString())
                                ' Having no attendee view is what marks report rows. The insert
                                ' step below then writes one cache row for the report's creator,
                                ' with @IsReport set to 1.
                                dvAttendees = Nothing

                        End Select

                        ' Recurrence reads its own copy of the rows, so expanding a series does
                        ' not disturb the loop over dv.
                        oRecurrence.mdvEvents = dv.Table.Copy.DefaultView

                        For Each rowDV As DataRowView In dv


                            Dim isOKReminder As Boolean = False
                            Dim isOKRecurrence As Boolean = False
                            Dim lCompanyKey As Long = u.OverrideNull(rowDV("CompanyKey"), 0)
                            Dim win32Tz As Win32TimeZone

                            ' A row without a zone uses tzLocal. An index missing from tzs yields
                            ' Nothing, which the next block replaces with entry 35 of tzs.
                            If IsDBNull(rowDV("TimeZoneIndex")) Then

                                win32Tz = tzLocal
                            Else

                                win32Tz = CType(Me.tzs(rowDV("TimeZoneIndex")), Win32TimeZone)
                            End If

                            Dim tzIndex As Integer

                            If Not win32Tz Is Nothing Then
                                tzIndex = win32Tz.Index
                            Else
                                tzIndex = 35
                                win32Tz = CType(Me.tzs(tzIndex), Win32TimeZone)
                            End If

                            ' Activities are pre-filtered on their reminder time in UTC, against a
                            ' window that includes both ends. For example, a start of 15:00 UTC
                            ' with ReminderTime 60 gives 14:00, and the row is kept only if 14:00
                            ' lies between dteStart and dteEnd. Calendar events and reports all
                            ' pass here; their checks happen per occurrence.
                            If (itemType = ReminderEntities.Activity) Then

                                Dim eventStart As Date = win32Tz.ToUniversalTime(CDate(rowDV("EventStart")))
                                eventStart = eventStart.AddMinutes(u.OverrideNull(rowDV("ReminderTime"), 0L) * -1)

                                If (eventStart >= dteStart And eventStart <= dteEnd) Then
                                    isOKReminder = True
                                End If

                            ElseIf (itemType = ReminderEntities.CalendarEvent) Then

                                isOKReminder = True

                            Else
                                'For the report we already have what we want
                                isOKReminder = True

                            End If

                            If isOKReminder Then

                                ' Both are reset for each item so that no items are carried into
                                ' the next row's inserts.
                                hasRecurring = False
                                reminderItems.Clear()
                                Dim minutes As Integer

                                ' Deleted items collect no reminder items, so nothing is inserted
                                ' for them.
                                If u.OverrideNull(rowDV("Deleted"), 0) = 0 Then

                                    minutes = u.OverrideNull(rowDV("ReminderTime"), 0)
                                    ' For a recurring row, Recurrence expands the series over the
                                    ' window converted into the item's zone, and each occurrence
                                    ' becomes a candidate reminder.
                                    If (rowDV("Recurring") = 1) Then

                                        oRecurrence.dteStartDate = win32Tz.ToLocalTime(dteStart)
                                        ' Extra days are added to the expansion end so that
                                        ' occurrences after the window whose reminder falls inside
                                        ' it are still produced. For example, 30 minutes gives
                                        ' floor(0.02)+1 = 1 day, and 2880 minutes gives 2+1 = 3
                                        ' days. The end is then pulled back one minute.
                                        Dim dayPlus As Double = System.Math.Floor(minutes / 1440.0) + 1
                                        oRecurrence.dteEndDate = win32Tz.ToLocalTime(dteEnd).AddDays(dayPlus).AddMinutes(-1)
                                        oRecurrence.GetEvents(rowDV)

                                        Dim reminderTime As Date
                                        Dim eventStart As Date
                                        Dim eventEnd As Date

                                        For Each rowRecurrence As DataRow In oRecurrence.dtResult.Rows

                                            ' Each expanded occurrence's start and end are read
                                            ' from the Recurrence result table as they are
                                            ' returned.
                                            eventStart = CDate(rowRecurrence("EventStart"))
                                            eventEnd = CDate(rowRecurrence("EventEnd"))

                                            ' The reminder time is the occurrence start minus the
                                            ' item's minutes; for example, 60 minutes before a
                                            ' 10:00 start gives 09:00.
                                            reminderTime = eventStart.AddMinutes(-1 * minutes)

                                            Me.LogError("CalendarKey= " & u.OverrideNull(rowDV("CalendarKey"), 0).ToString() & " Reminder Time= " & reminderTime.ToString() & " Start=" & dteStart.ToString() & " End= " & dteEnd.ToString())

                                            ' Unlike the activity pre-filter, this start bound is
                                            ' exclusive, so a reminder exactly at dteStart is not
                                            ' collected. The end bound is inclusive.
                                            If (reminderTime > dteStart And reminderTime <= dteEnd) Then
                                                hasRecurring = True
                                                Me.LogError("CalendarKey= " & u.OverrideNull(rowDV("CalendarKey"), 0).ToString() & " recurring event added ")
                                                Dim oReminderItem As New ReminderItem()
                                                With oReminderItem
                                                    .reminderTime = reminderTime
                                                    .eventStart = eventStart
                                                    .eventEnd = eventEnd
                                                End With
                                                reminderItems.Add(oReminderItem)
                                            End If
                                        Next
                                        ' Clears the expansion so the next recurring row starts
                                        ' from an empty result.
                                        oRecurrence.Clear()
                                    Else

                                        Dim reminderTime As Date
                                        Dim eventStart As Date
                                        Dim eventEnd As Date


                                        ' Activity times are converted from the item's zone to UTC
                                        ' here. Calendar event and report times are used as they
                                        ' were read.
                                        If itemType = ReminderEntities.Activity Then
                                            eventStart = win32Tz.ToUniversalTime(CDate(rowDV("EventStart")))
                                            eventEnd = win32Tz.ToUniversalTime(CDate(rowDV("EventEnd")))
                                            reminderTime = eventStart.AddMinutes(-1 * minutes)
                                            Me.LogError("ActivityKey= " & u.OverrideNull(rowDV("ActivityKey"), 0).ToString() & " Reminder Time= " & reminderTime.ToString() & " Start=" & dteStart.ToString() & " End= " & dteEnd.ToString())
                                        Else
                                            eventStart = CDate(rowDV("EventStart"))
                                            eventEnd = CDate(rowDV("EventEnd"))
                                            reminderTime = eventStart.AddMinutes(-1 * minutes)
                                            Me.LogError("CalendarKey= " & u.OverrideNull(rowDV("CalendarKey"), 0).ToString() & " Reminder Time= " & reminderTime.ToString() & " Start=" & dteStart.ToString() & " End= " & dteEnd.ToString())
                                        End If

                                        ' Same window test as for recurring occurrences: later
                                        ' than dteStart and no later than dteEnd. A single item
                                        ' yields at most one reminder item.
                                        If (reminderTime > dteStart And reminderTime <= dteEnd) Then
                                            hasRecurring = True
                                            Dim oReminderItem As New ReminderItem
                                            With oReminderItem
                                                .reminderTime = reminderTime
                                                .eventStart = eventStart
                                                .eventEnd = eventEnd
                                            End With

                                            reminderItems.Add(oReminderItem)

                                            Select Case itemType
                                                Case ReminderEntities.CalendarEvent
                                                    Me.LogError("CalendarKey= " & u.OverrideNull(rowDV("CalendarKey"), 0).ToString() & " scheduled report added ")
                                                Case ReminderEntities.Activity
                                                    Me.LogError("ActivityKey= " & u.OverrideNull(rowDV("ActivityKey"), 0).ToString() & " single event added ")

                                            End Select
                                        End If

                                    End If

                                End If

                                ' Nothing is written unless at least one item was collected for
                                ' this row.
                                If hasRecurring Then
                                    ' For report rows, one cache row is written per collected item
                                    ' for the report's creator, with no attendee fan-out and
                                    ' @IsReport set to 1.
                                    If dvAttendees Is Nothing Then
                                        For Each oReminderItem As ReminderItem In reminderItems
                                            d.RemoveParameters()
                                            d.AddParameter("@CalendarKey", u.OverrideNull(rowDV("CalendarKey"), 0))
                                            d.AddParameter("@UserKey", u.OverrideNull(rowDV("CreatedBy"), 0))
                                            d.AddParameter("@SendTime", oReminderItem.reminderTime)
                                            d.AddParameter("@EventStart", oReminderItem.eventStart)
                                            d.AddParameter("@EventEnd", oReminderItem.eventEnd)
                                            d.AddParameter("@IsReport", 1)
                                            d.ExecNonQuery("sptReminderCacheInsert")
                                        Next
                                    Else

                                        ' Items with a ReminderTime of zero or less get no
                                        ' attendee rows, even if items were collected for them.
                                        If (u.OverrideNull(rowDV("ReminderTime"), 0) > 0) Then

                                            If (itemType = ReminderEntities.CalendarEvent) Then
                                                ' When the company preference
                                                ' CalendarNotificationsToStaffOnly is 1, attendees
                                                ' are limited to those with no owner company, or
                                                ' with an owner company, a non-empty UserID and
                                                ' ClientVendorLogin = 0. Otherwise every attendee of
                                                ' the event is kept. The preference is read again
                                                ' for every item.
                                                If (u.OverrideBlank(oFun.GetPreference(lCompanyKey, "CalendarNotificationsToStaffOnly"), 0) = 1) Then
                                                    dvAttendees.RowFilter = "CalendarKey = " & u.OverrideNull(rowDV("CalendarKey"), 0) & " AND (ISNULL(OwnerCompanyKey, 0) = 0 OR (ISNULL(OwnerCompanyKey, 0) > 0 AND LEN(ISNULL(UserID, '')) > 0 AND ClientVendorLogin = 0)) "
                                                Else
                                                    dvAttendees.RowFilter = "CalendarKey = " & u.OverrideNull(rowDV("CalendarKey"), 0)
                                                End If

                                            ElseIf (itemType = ReminderEntities.Activity) Then
                                                ' Same rule for activities, keyed on ActivityKey.
                                                ' The filtered view is the activity table's own
                                                ' copy, so a match is the activity row itself.
                                                If (u.OverrideBlank(oFun.GetPreference(lCompanyKey, "CalendarNotificationsToStaffOnly"), 0) = 1) Then
                                                    dvAttendees.RowFilter = "ActivityKey = " & u.OverrideNull(rowDV("ActivityKey"), 0) & " AND (ISNULL(OwnerCompanyKey, 0) = 0 OR (ISNULL(OwnerCompanyKey, 0) > 0 AND LEN(ISNULL(UserID, '')) > 0 AND ClientVendorLogin = 0)) "
                                                Else
                                                    dvAttendees.RowFilter = "ActivityKey = " & u.OverrideNull(rowDV("ActivityKey"), 0)
                                                End If
                                            End If


                                            ' Counted after the filter is applied. The filter
                                            ' stays on the shared view until the next item
                                            ' replaces it.
                                            iNumAttendees = dvAttendees.Count

                                            Select Case itemType
                                                Case ReminderEntities.CalendarEvent
                                                    Me.LogError(iNumAttendees & " Got Event Filtered Attendees for added CalendarKey= " & u.OverrideNull(rowDV("CalendarKey"), 0).ToString())
                                                Case ReminderEntities.Activity
                                                    Me.LogError(iNumAttendees & " Got Event Filtered Attendees for added ActivityKey= " & u.OverrideNull(rowDV("ActivityKey"), 0).ToString())
                                            End Select

                                            ' Writes one cache row per attendee for each collected
                                            ' item; three attendees and two occurrences give six
                                            ' inserts.
                                            For Each rowAttendees As DataRowView In dvAttendees

                                                For Each oReminderItem As ReminderItem In reminderItems
                                                    d.RemoveParameters()
                                                    ' Only the key of the current type is sent; the user
                                                    ' comes from the attendee row's EntityKey, not from
                                                    ' the item.
                                                    Select Case itemType
                                                        Case ReminderEntities.CalendarEvent
                                                            d.AddParameter("@CalendarKey", u.OverrideNull(rowDV("CalendarKey"), 0))
                                                        Case ReminderEntities.Activity
                                                            d.AddParameter("@ActivityKey", u.OverrideNull(rowDV("ActivityKey"), 0))
                                                    End Select
                                                    d.AddParameter("@UserKey", u.OverrideNull(rowAttendees("EntityKey"), 0))
                                                    d.AddParameter("@SendTime", oReminderItem.reminderTime)
                                                    d.AddParameter("@EventStart", oReminderItem.eventStart)
                                                    d.AddParameter("@EventEnd", oReminderItem.eventEnd)
                                                    d.ExecNonQuery("sptReminderCacheInsert")
                                                Next
                                            Next
                                        End If
                                    End If
                                End If
                            End If

                        Next
                    Next
                    ' Runs once per queue row, after all of its types have been processed, and
                    ' only for a company-wide rebuild.
                    If hasReports Then
                        d.RemoveParameters()
                        d.AddParameter("@CompanyKey", companyKey)
                        d.ExecNonQuery("sptReminderCacheCompanyUpdate")
                    End If
                Next
            End If

        Catch ex As Exception
            ' The stack trace is included, and ForceWrite keeps the message even when logging is
            ' turned off.
            Me.LogError(ex.Message & ex.StackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Emails each cached reminder whose send time falls in the given range, optionally limited to
    ''' one calendar key. For each row it resolves the item, loads attendee and resource names for
    ''' calendar events, looks up the user, builds a subject in the user's time zone and sends the
    ''' email. The outcome of each send is written to the reminder log. An error on one row is
    ''' logged against that row, and the loop continues.
    ''' </summary>
    Public Sub sendReminders(ByVal dteStartIn As Date, ByVal dteEndIn As Date, Optional ByVal entityKey As Long = 0)

        Dim dteStart As Date = dteStartIn, dteEnd As Date = dteEndIn

        ' The range is passed to sptReminderCacheGet as strings from u.getSQLDate rather than as
        ' Date values.
        Dim sDateStart As String = u.getSQLDate(dteStart, True), sDateEnd As String = u.getSQLDate(dteEnd, True)

        If Len(SMTPServer) = 0 Then Return

        Dim reminderType As ReminderEntities
        Dim rowMeeting As DataRow, rowOChek As DataRow
        Dim sCalendarMessage As String, sAllDayMessage As String

        Dim sAuthorEmail As String, sAuthorName As String
        Dim calendarKey As Long, lastCalendarKey As Long, companyKey As Long
        ' attendees and resources persist across rows and are cleared only when a row's key
        ' differs from lastCalendarKey.
        Dim attendees As ArrayList, resources As ArrayList
        Dim organizerTimeZoneIndex As Integer
        Dim dteEventStart As Date, dteEventEnd As Date
        Dim win32Tz As Win32TimeZone
        Dim tzIndex As Integer
        Try
            attendees = New ArrayList
            resources = New ArrayList

            d.RemoveParameters()
            d.AddParameter("@StartTime", sDateStart)
            d.AddParameter("@EndTime", sDateEnd)
            If entityKey > 0 Then d.AddParameter("@CalendarKey", entityKey)

            ' Rows come back with a company, calendar or activity key, a user, a send time, the
            ' occurrence bounds and an IsReport flag; each row is handled in its own Try.
            Dim dtReminders As DataTable = d.ExecuteDataTable("sptReminderCacheGet")

            If Not dtReminders Is Nothing Then
                For Each rowTime As DataRow In dtReminders.Rows
                    Try

                        companyKey = u.OverrideNull(rowTime("CompanyKey"), 0)

                        ' A positive CalendarKey means a calendar event, or a report when IsReport
                        ' is 1. Otherwise the ActivityKey is read, and it is held in calendarKey
                        ' from here on.
                        If u.OverrideNull(rowTime("CalendarKey"), 0) > 0 Then
                            calendarKey = CLng(rowTime("CalendarKey"))
                            If rowTime("IsReport") = 1 Then
                                reminderType = ReminderEntities.Report
                            Else
                                reminderType = ReminderEntities.CalendarEvent
                            End If
                        Else
                            calendarKey = CLng(rowTime("ActivityKey"))
                            reminderType = ReminderEntities.Activity
                        End If

                        ' The occurrence bounds come from the cache row rather than from the item,
                        ' so each occurrence of a recurring item reports its own times.
                        dteEventStart = CDate(rowTime("EventStart"))
                        dteEventEnd = CDate(rowTime("EventEnd"))

                        If Not calendarKey = lastCalendarKey Then

                            attendees.Clear()
                            resources.Clear()
                            ' Reset so that an item with no attendee rows passes 0 as the
                            ' organizer index.
                            organizerTimeZoneIndex = 0

                            Select Case reminderType
                                Case ReminderEntities.CalendarEvent
                                    sCalendarMessage = "Meeting Reminder: "
                                    sAllDayMessage = "All Day Meeting: "

                                    d.RemoveParameters()
                                    d.AddParameter("@CalendarKey", calendarKey)

                                    ' The item is looked up again by key. If it no longer returns
                                    ' a row, the cache row is skipped with no log entry.
                                    rowMeeting = d.ExecuteDataRow("sptCalendarGetReminders")

                                    If rowMeeting Is Nothing Then
                                        Continue For
                                    End If

                                    d.RemoveParameters()
                                    d.AddParameter("@CalendarKey", calendarKey)

                                    Dim dvAttendees As DataView = d.ExecuteDataView("sptCalendarGetAttendees")

                                    ' Every attendee's name is collected. organizerTimeZoneIndex
                                    ' keeps the value from the last attendee row.
                                    For Each attendee As DataRowView In dvAttendees
                                        organizerTimeZoneIndex = u.OverrideNull(attendee("OrganizerTimeZoneIndex"), 0)
                                        attendees.Add(u.OverrideNull(attendee("ContactName")))
                                    Next

                                    d.RemoveParameters()
                                    d.AddParameter("@CalendarKey", u.OverrideNull(calendarKey))

                                    ' Resource names go into resourceList; an event with none
                                    ' leaves the list empty.
                                    Dim dvResource As DataView = d.ExecuteDataView("sptCalendarGetAttendingResources")

                                    If dvResource.Count > 0 Then
                                        For Each resource As DataRowView In dvResource
                                            resources.Add(u.OverrideNull(resource("ResourceName")))
                                        Next
                                    End If
                                Case ReminderEntities.Activity
                                    sCalendarMessage = "Activity Reminder: "
                                    sAllDayMessage = "All Day Activity: "

                                    d.RemoveParameters()
                                    d.AddParameter("@ActivityKey", calendarKey)

                                    ' Activities have no attendee or resource lookups, so their
                                    ' lists stay empty.
                                    rowMeeting = d.ExecuteDataRow("sptActivityGetReminders")
                                    If rowMeeting Is Nothing Then
                                        Continue For
                                    End If

                                ' Report rows are handled entirely by sendScheduledReport, which
                                ' skips the user lookup and reminder email below.
                                Case ReminderEntities.Report

                                    sendScheduledReport(calendarKey, rowTime)
                                    Continue For
                            End Select
                        End If


                        d.RemoveParameters()
                        d.AddParameter("@UserKey", u.OverrideNull(rowTime("UserKey"), 0))

                        ' The recipient is the cache row's UserKey. A user that cannot be found
                        ' skips the row silently.
                        Dim rowUser As DataRow = d.ExecuteDataRow("sptUserGet")

                        If rowUser Is Nothing Then
                            Continue For
                        End If

                        Dim sEmailAddress As String = u.OverrideNull(rowUser("Email"))
                        ' The display name joins first and last name with a space, so a user with
                        ' neither gets a single space.
                        Dim sFirstName As String = u.OverrideNull(rowUser("FirstName")) & " " & u.OverrideNull(rowUser("LastName"))


                        ' A row whose user has an invalid address is skipped with no log entry.
                        If u.ValidateEMail(sEmailAddress) Then

                            Dim timeZoneIndex As Integer

                            ' The user's zone index comes from tzLocal when the value is unset.
                            ' Otherwise the index read from the row is looked up in tzs, and the
                            ' index is taken from the zone found.
                            If IsDBNull(rowUser("TimeZoneIndex")) Then

                                Dim win32Tz2 As Win32TimeZone = tzLocal

                                timeZoneIndex = win32Tz2.Index
                            Else

                                Dim win32Tz2 As Win32TimeZone = CType(tzs(rowUser("TimeZoneIndex")), Win32TimeZone)

                                timeZoneIndex = win32Tz2.Index
                            End If


                            ' The organizer key falls back to 0 when blank, and the company key
                            ' comes from the cache row.
                            Dim oEmail As EmailV2 = New EmailV2(connectionString, s, TMSettings, companyKey, u.OverrideBlank(rowMeeting("OrganizerKey"), 0, ""))
                            With oEmail
                                ' The sender is the item's own Email and AuthorName when the
                                ' address is valid. Otherwise it is the company's system address
                                ' with the name Calendar.
                                If u.ValidateEMail(u.OverrideNull(rowMeeting("Email"))) Then
                                    .fromAddress = u.OverrideNull(rowMeeting("Email"))
                                    .fromName = u.OverrideNull(rowMeeting("AuthorName"))
                                Else
                                    .fromAddress = s.SystemEmail(companyKey)
                                    .fromName = "Calendar"
                                End If


                                ' asoData carries what the reminder template is given: the kind,
                                ' the item row, the name lists, both zone indexes and the
                                ' occurrence bounds.
                                Dim asoData As New ASObject
                                asoData("entity") = reminderType
                                asoData("meeting") = u.getASObjectFromDataRow(rowMeeting)
                                asoData("attendeeList") = attendees.ToArray
                                asoData("resourceList") = resources.ToArray
                                asoData("organizerTimeZoneIndex") = organizerTimeZoneIndex
                                asoData("attendeeTimeZoneIndex") = timeZoneIndex
                                asoData("dteEventStart") = dteEventStart
                                asoData("dteEventEnd") = dteEventEnd


                                ' Nothing is sent unless processEmailPage returns a positive
                                ' value. The recipient and subject are set only after that check.
                                If .processEmailPage(EmailV2.EmailType.CalendarReminders, 0, , , asoData) > 0 Then
                                    .addTo(sEmailAddress, sFirstName)
                                    If u.OverrideNull(rowMeeting("AllDayEvent"), 0) = 1 Then

                                        Dim blnPartialAllDay As Boolean = False

                                        ' A multi-day all-day item is detected by comparing the
                                        ' start and end dates in the organizer's zone. Assigning
                                        ' the short-date string to a Date drops the time of day.
                                        ' For example, a start at 23:00 and an end at 23:00 the
                                        ' next day in that zone give dates one day apart, so the
                                        ' subject shows a range. Dates on the same day fall
                                        ' through to the single-date subject.
                                        If organizerTimeZoneIndex > 0 Then


                                            win32Tz = Nothing
                                            win32Tz = CType(tzs(organizerTimeZoneIndex), Win32TimeZone)

                                            If Not win32Tz Is Nothing Then
                                                Dim dteStartLocal As Date = win32Tz.ToLocalTime(dteEventStart).ToShortDateString()
                                                Dim dteEndLocal As Date = win32Tz.ToLocalTime(dteEventEnd).ToShortDateString()

                                                If dteStartLocal < dteEndLocal Then
                                                    .subject = sCalendarMessage & u.OverrideNull(rowMeeting("Subject")) & " " & sAllDayMessage & u.FormatDate(ToLocalTime(dteEventStart, timeZoneIndex, organizerTimeZoneIndex), s.Culture(companyKey), u.dateStyles.LongDate) & " to " & u.FormatDate(ToLocalTime(dteEventEnd, timeZoneIndex, organizerTimeZoneIndex), s.Culture(companyKey), u.dateStyles.LongDate)
                                                    blnPartialAllDay = True
                                                End If
                                            End If
                                        End If

                                        If blnPartialAllDay = False Then
                                            ' Used when the organizer's zone is unknown, or when
                                            ' start and end fall on the same local date. The date
                                            ' shown is the start only, in long form.
                                            .subject = sCalendarMessage & u.OverrideNull(rowMeeting("Subject")) & " " & sAllDayMessage & u.FormatDate(ToLocalTime(dteEventStart, timeZoneIndex, organizerTimeZoneIndex), s.Culture(companyKey), u.dateStyles.LongDate)
                                        End If

                                    Else
                                        ' Timed items show start and end times converted for the
                                        ' user, shifted through the organizer's zone when it
                                        ' differs.
                                        .subject = sCalendarMessage & u.OverrideNull(rowMeeting("Subject")) & " " & u.FormatTime(ToLocalTime(dteEventStart, timeZoneIndex, organizerTimeZoneIndex), s.Culture(companyKey)) & " - " & u.FormatTime(ToLocalTime(dteEventEnd, timeZoneIndex, organizerTimeZoneIndex), s.Culture(companyKey))
                                    End If

                                    ' A successful send is logged with the address and the final
                                    ' subject, keyed by the cache row's calendar, activity, user
                                    ' and send time.
                                    If .sendMail() Then
                                        d.RemoveParameters()
                                        d.AddParameter("@CalendarKey", u.OverrideNull(rowTime("CalendarKey"), 0))
                                        d.AddParameter("@ActivityKey", u.OverrideNull(rowTime("ActivityKey"), 0))
                                        d.AddParameter("@UserKey", u.OverrideNull(rowTime("UserKey"), 0))
                                        d.AddParameter("@SendTime", rowTime("SendTime"))
                                        d.AddParameter("@EmailToAddress", sEmailAddress)
                                        d.AddParameter("@EmailSubject", .subject)
                                        d.ExecNonQuery("sptReminderCacheLogInsert")
                                    Else
                                        ' A failed send is logged with no address or subject and
                                        ' with the email's lastError, and it is also written to
                                        ' the file log.
                                        d.RemoveParameters()
                                        d.AddParameter("@CalendarKey", u.OverrideNull(rowTime("CalendarKey"), 0))
                                        d.AddParameter("@ActivityKey", u.OverrideNull(rowTime("ActivityKey"), 0))
                                        d.AddParameter("@UserKey", u.OverrideNull(rowTime("UserKey"), 0))
                                        d.AddParameter("@SendTime", rowTime("SendTime"))
                                        d.AddParameter("@EmailToAddress", DBNull.Value)
                                        d.AddParameter("@EmailSubject", DBNull.Value)
                                        d.AddParameter("@CompanyKey", companyKey)
                                        d.AddParameter("@ErrorText", .lastError)
                                        d.ExecNonQuery("sptReminderCacheLogInsert")

                                        LogError(.lastError)
                                    End If
                                End If

                            End With
                        End If


                    Catch ex As Exception
                        ' An exception on this row is recorded against the row's keys and send
                        ' time, with the message and stack trace, and then force-logged. The next
                        ' row still runs.
                        d.RemoveParameters()
                        d.AddParameter("@CalendarKey", u.OverrideNull(rowTime("CalendarKey"), 0))
                        d.AddParameter("@ActivityKey", u.OverrideNull(rowTime("ActivityKey"), 0))
                        d.AddParameter("@UserKey", u.OverrideNull(rowTime("UserKey"), 0))
                        d.AddParameter("@SendTime", rowTime("SendTime"))
                        d.AddParameter("@EmailToAddress", DBNull.Value)
                        d.AddParameter("@EmailSubject", DBNull.Value)
                        d.AddParameter("@CompanyKey", companyKey)
                        d.AddParameter("@ErrorText", ex.Message & ex.StackTrace)
                        d.ExecNonQuery("sptReminderCacheLogInsert")

                        LogError(ex.Message & ex.StackTrace, True)
                    End Try
                Next
            End If
        Catch ex As Exception
            ' Catches failures outside the per-row handler, such as the initial cache query, which
            ' end the whole send.
            LogError(ex.Message & ex.StackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Produces one scheduled report for a calendar key and emails the result. A calendar report
    ''' record is created first, then the public site's createScheduledReports builds the report,
    ''' and the outcome selects one of three paths. Top-level errors are only recorded. Report-data
    ''' errors are recorded and may send a no-data or error notice. Success sends a link to the
    ''' file. Each path that records a result also moves the report to its next schedule date, and
    ''' rowReminder supplies the user key and send time for the log entries.
    ''' </summary>
    Private Sub sendScheduledReport(ByVal calendarKey As Long, ByVal rowReminder As DataRow)
        Try

            Dim Win32Tz As Win32TimeZone, returnValue As Boolean
            Dim rowReport As DataRow, ds As DataSet, aoUsers As Array

            returnValue = True

            d.RemoveParameters()
            d.AddParameter("@CalendarKey", calendarKey)
            rowReport = d.ExecuteDataRow("sptCalendarScheduledReportGetReports")

            ' No RemoveParameters precedes this call, so it runs with the same @CalendarKey. Its
            ' second table lists the recipients.
            ds = d.ExecuteDataset("sptCalendarGetScheduleReport")
            aoUsers = u.getArrayFromDataTable(ds.Tables(1))

            ' The report's own zone, or tzLocal when the value is unset, is used only to format
            ' the creation date in subjects.
            If IsDBNull(rowReport("TimeZoneIndex")) Then
                Win32Tz = tzLocal
            Else

                Win32Tz = CType(tzs(rowReport("TimeZoneIndex")), Win32TimeZone)
            End If
            ' tzIndex is passed as both zones when formatting dateCreated, so ToLocalTime skips
            ' its organizer branch and converts directly.
            Dim tzIndex As Integer = Win32Tz.Index

            Dim lCompanyKey As Long, lCreatedBy As Long, sendNoData As Integer, asoCriteria As ASObject, asoReportData As ASObject

            lCompanyKey = u.OverrideNull(rowReport("CompanyKey"), 0)
            lCreatedBy = u.OverrideNull(rowReport("CreatedBy"), 0)
            ' SendNoData defaults to 1 when null, so a report without the setting still sends the
            ' no-data notice.
            sendNoData = u.OverrideNull(rowReport("SendNoData"), 1)

            asoCriteria = New ASObject()
            asoReportData = New ASObject()

            ' The current UTC time is formatted to the minute and parsed back, which drops the
            ' seconds from the recorded creation time.
            Dim dateCreated As Date = u.ParseStringToDate(Format(Now.ToUniversalTime(), "MM/dd/yyyy hh:mm tt"))

            ' Retention is DaysToKeep days after creation (21 when blank), cut back to the date
            ' alone.
            Dim deletedBy As Date = dateCreated.AddDays(u.OverrideBlank(rowReport("DaysToKeep"), 21, "")).ToShortDateString()

            Dim oFunctions As New Functions(d)

            Dim rowUser As DataRow = oFunctions.GetUserRow(lCreatedBy)

            Dim authorEmail As String = u.OverrideBlank(rowUser("Email"), "")


            Dim newlCalendarReportKey As Long
            Dim reportLink As String = ""

            ' The new record's key is read from d.ReturnValue after this call is made with
            ' @CalendarReportKey set to 0. A negative value ends the method before any report is
            ' built.
            d.RemoveParameters()
            d.AddParameter("@CalendarReportKey", 0)
            d.AddParameter("@CalendarKey", u.OverrideBlank(rowReport("CalendarKey"), 0, ""))
            d.AddParameter("@DateCreated", u.DBDateValue(dateCreated))
            d.AddParameter("@DeletedBy", u.DBDateValue(deletedBy))
            d.AddParameter("@FolderName", "")
            d.AddParameter("@ReportID", "")
            d.AddParameter("@CompanyKey", lCompanyKey)
            d.AddParameter("@Deleted", 0)
            d.AddParameter("@ReportName", "")
            d.AddParameter("@ExportType", u.OverrideBlank(rowReport("ExportType"), 0, ""))
            d.ExecNonQuery("sptCalendarReportUpdate")

            newlCalendarReportKey = d.ReturnValue

            If newlCalendarReportKey < 0 Then Return

            asoCriteria("CalendarKey") = rowReport("CalendarKey")
            asoCriteria("CreatedBy") = rowReport("CreatedBy")
            asoCriteria("CalendarReportKey") = newlCalendarReportKey

            LogError("Before Report: " & " CalendarKey =" & asoCriteria("CalendarKey"))

            ' Times the server call. The duration in seconds is stored with the result on every
            ' path.
            Dim scheduleReportStartTime As Date = Now
            ' Runs as the report's creator, using that user's RequestToken.
            Dim asoResult As ASObject = u.callServer(PublicSiteAddress, "Modules.Admin.ReportSchedule", "createScheduledReports", lCreatedBy _
                                   , lCompanyKey, u.OverrideBlank(rowUser("RequestToken")), asoCriteria)

            Dim scheduleReportEndTime As Date = Now

            Dim dateEndDuration As TimeSpan = scheduleReportEndTime - scheduleReportStartTime
            Dim reportResults As String = ""

            LogError("After Report: " & " results returned")

            ' Errors at the top of the result mean no report data came back. The messages are
            ' joined with commas and stored, the schedule advances, and no email is sent.
            If Not DirectCast(asoResult, Hashtable)("errors") Is Nothing Then
                LogError("After Report: " & " results had Errors on CalendarKey =" & asoCriteria("CalendarKey"))
                reportResults = "Result Error: "


                Dim sMessages As String = ""
                Dim aoErrors As Array

                aoErrors = DirectCast(asoResult, Hashtable)("errors")

                Dim Message As ASObject
                For Each Message In aoErrors
                    If sMessages.Length = 0 Then
                        sMessages = Message("message")
                    Else
                        sMessages &= ", " & Message("message")
                    End If
                Next

                d.RemoveParameters()
                d.AddParameter("@CalendarReportKey", newlCalendarReportKey)
                d.AddParameter("@Results", reportResults & sMessages)
                d.AddParameter("@Link", DBNull.Value)
                d.AddParameter("@DurationInSeconds", dateEndDuration.TotalSeconds)

                d.ExecuteDataRow("sptCalendarReportResultUpdate")

                ' returnValue stays True throughout, so the schedule advances whenever calendarKey
                ' is positive.
                If returnValue And u.OverrideBlank(calendarKey, 0, "") > 0 Then


                    ' update the schedule for next report
                    d.RemoveParameters()
                    d.AddParameter("@CalendarKey", calendarKey)
                    d.ExecuteDataRow("sptCalendarScheduledReportUpdateNextScheduleDate")
                End If

            Else
                ' Without top-level errors, reportData is read, and its own errors key decides
                ' between the failure and success paths.
                asoReportData = DirectCast(asoResult, Hashtable)("reportData")
                If Not DirectCast(asoReportData, Hashtable)("errors") Is Nothing Then
                    LogError("After Report: " & " report data had Errors on CalendarKey =" & asoCriteria("CalendarKey"))

                    reportResults = "Report Error: "

                    Dim sMessages As String = ""
                    Dim aoErrors As Array

                    aoErrors = DirectCast(asoReportData, Hashtable)("errors")

                    Dim sendEmail As Boolean = False
                    Dim Message As ASObject
                    ' Any message exactly equal to No Data Found marks the failure as empty data
                    ' rather than an error. All messages are still joined for the stored result.
                    For Each Message In aoErrors
                        If (u.OverrideBlank(Message("message"), "") = "No Data Found") Then

                            If Not sendEmail Then
                                sendEmail = True
                            End If
                        End If
                        If sMessages.Length = 0 Then
                            sMessages = Message("message")
                        Else
                            sMessages &= ", " & Message("message")
                        End If

                    Next

                    d.RemoveParameters()
                    d.AddParameter("@CalendarReportKey", newlCalendarReportKey)
                    d.AddParameter("@Results", reportResults & sMessages)
                    d.AddParameter("@Link", DBNull.Value)
                    d.AddParameter("@DurationInSeconds", dateEndDuration.TotalSeconds)

                    d.ExecuteDataRow("sptCalendarReportResultUpdate")

                    If returnValue And u.OverrideBlank(calendarKey, 0, "") > 0 Then
                        ' update the schedule for next report
                        d.RemoveParameters()
                        d.AddParameter("@CalendarKey", calendarKey)
                        d.ExecuteDataRow("sptCalendarScheduledReportUpdateNextScheduleDate")
                    End If

                    ' With SendNoData set to 1, a notice is always sent: with the no-data subject
                    ' when sendEmail is set, and with the errors subject otherwise. With any other
                    ' value, only real errors are sent, and an empty-data result sends nothing.
                    If sendNoData = 1 Then

                        Dim oEmailNoData As EmailV2 = New EmailV2(connectionString, s, TMSettings, lCompanyKey, lCreatedBy)

                        Dim asoReportDataNoData = New ASObject
                        asoReportDataNoData("hasReportData") = False
                        asoReportDataNoData("description") = u.OverrideNull(rowReport("Description"))
                        asoReportDataNoData("fileQS") = ""
                        asoReportDataNoData("ErrorData") = sMessages


                        Dim sTo As String = ""

                        Dim sNonUserNames As String = ""

                        Dim sAuthorEmail2 As String = ""
                        With oEmailNoData
                            Dim sFromAddress As String = ""


                            Dim dtPref As DataRow
                            Dim bSystemAsFrom As Boolean = False

                            d.RemoveParameters()
                            d.AddParameter("@CompanyKey", lCompanyKey)
                            dtPref = d.ExecuteDataRow("sptPreferenceGet")

                            ' The sender rule is repeated in each sending branch.
                            ' ForceSystemAsFrom = 1 uses the company's SystemEmail, or a fixed
                            ' fallback when that is blank. Otherwise the report creator's address
                            ' is used, or another fixed fallback when the creator has none.
                            If u.OverrideBlank(dtPref("ForceSystemAsFrom"), 0, "") = 1 Then
                                bSystemAsFrom = True
                            End If

                            If bSystemAsFrom Then
                                sFromAddress = u.OverrideBlank(dtPref("SystemEmail"), "do-not-reply@mailer.example")
                            End If
                            If sFromAddress.Length = 0 Then
                                If authorEmail.Length = 0 Then
                                    authorEmail = "no-reply@mailer.example"
                                End If
                                sFromAddress = authorEmail
                            End If

                            LogError("After Report: " & "about to send emails on CalendarKey =" & asoCriteria("CalendarKey"))

                            ' Clears anything already on the email before the from fields and
                            ' recipients are set.
                            .clearAll()

                            Dim toUser As ASObject
                            Dim sEmailAddress As String
                            ' Recipients with valid addresses are added and named in sTo. The rest
                            ' are named only in sNonUserNames.
                            For Each toUser In aoUsers
                                .fromAddress = sFromAddress
                                .fromName = "Scheduled Report"

                                sEmailAddress = u.OverrideNull(toUser("Email"))
                                If u.ValidateEMail(sEmailAddress) Then

                                    .addTo(sEmailAddress, u.OverrideNull(toUser("UserName")))
                                    If sTo.Length = 0 Then
                                        sTo = u.OverrideNull(toUser("UserName"))
                                    Else
                                        sTo &= ", " & u.OverrideNull(toUser("UserName"))
                                    End If
                                Else
                                    If sNonUserNames.Length = 0 Then
                                        sNonUserNames = u.OverrideNull(toUser("UserName"))
                                    Else
                                        sNonUserNames &= ", " & u.OverrideNull(toUser("UserName"))
                                    End If

                                End If

                            Next

                            .sendIndividual = False

                            If sendEmail Then
                                ' HasErrors is False for the no-data notice and True for the error
                                ' notice, so the template data differs between the two.
                                asoReportDataNoData("HasErrors") = False
                                .subject = .localizeSubject("|0|Scheduled Report No Data Found: |", EmailV2.EmailType.ScheduledReports) & u.OverrideNull(rowReport("Subject")) & .localizeSubject("|0| has been created for |", EmailV2.EmailType.ScheduledReports) & u.FormatDate(ToLocalTime(dateCreated, tzIndex, tzIndex), s.Culture(lCompanyKey))

                            Else
                                asoReportDataNoData("HasErrors") = True

                                .subject = .localizeSubject("|0|Scheduled Report Errors: |", EmailV2.EmailType.ScheduledReports) & u.OverrideNull(rowReport("Subject")) & .localizeSubject("|0| has been created for |", EmailV2.EmailType.ScheduledReports) & u.FormatDate(ToLocalTime(dateCreated, tzIndex, tzIndex), s.Culture(lCompanyKey))
                            End If

                            If .processEmailPage(EmailV2.EmailType.ScheduledReports, newlCalendarReportKey, , , asoReportDataNoData) > 0 Then
                                LogError("Sending " & .subject & " " & d.Connection.ConnectionString)
                                ' On success, one log row is written for each user in aoUsers,
                                ' including users whose addresses were not valid. All rows carry
                                ' the reminder's UserKey and the same subject.
                                If .sendMail Then

                                    Dim toUserForLogging As ASObject
                                    For Each toUserForLogging In aoUsers
                                        d.RemoveParameters()
                                        d.AddParameter("@CalendarKey", calendarKey)
                                        d.AddParameter("@ActivityKey", 0)
                                        d.AddParameter("@UserKey", u.OverrideNull(rowReminder("UserKey"), 0))
                                        d.AddParameter("@SendTime", rowReminder("SendTime"))
                                        d.AddParameter("@EmailToAddress", u.OverrideNull(toUserForLogging("Email")))
                                        d.AddParameter("@EmailSubject", .subject)
                                        d.ExecNonQuery("sptReminderCacheLogInsert")
                                    Next

                                Else
                                    LogError(.lastError)
                                End If

                            Else
                                LogError("Error generating email for CalendarReportKey: " & newlCalendarReportKey)
                            End If

                        End With
                    Else

                        ' Reached only when SendNoData is not 1; a no-data result skips the email
                        ' here.
                        If Not sendEmail Then

                            Dim oEmailHasError As EmailV2 = New EmailV2(connectionString, s, TMSettings, lCompanyKey, lCreatedBy)

                            Dim asoReportDataHasError = New ASObject
                            asoReportDataHasError("hasReportData") = False
                            asoReportDataHasError("description") = u.OverrideNull(rowReport("Description"))
                            asoReportDataHasError("fileQS") = ""
                            asoReportDataHasError("HasErrors") = True
                            asoReportDataHasError("ErrorData") = sMessages


                            Dim sTo As String = ""

                            Dim sNonUserNames As String = ""

                            Dim sAuthorEmail2 As String = ""
                            With oEmailHasError
                                Dim sFromAddress As String = ""


                                Dim dtPref As DataRow
                                Dim bSystemAsFrom As Boolean = False

                                d.RemoveParameters()
                                d.AddParameter("@CompanyKey", lCompanyKey)
                                dtPref = d.ExecuteDataRow("sptPreferenceGet")

                                If u.OverrideBlank(dtPref("ForceSystemAsFrom"), 0, "") = 1 Then
                                    bSystemAsFrom = True
                                End If

                                If bSystemAsFrom Then
                                    sFromAddress = u.OverrideBlank(dtPref("SystemEmail"), "do-not-reply@mailer.example")
                                End If
                                If sFromAddress.Length = 0 Then
                                    If authorEmail.Length = 0 Then
                                        authorEmail = "no-reply@mailer.example"
                                    End If
                                    sFromAddress = authorEmail
                                End If

                                LogError("After Report: " & "about to send emails on CalendarKey =" & asoCriteria("CalendarKey"))

                                .clearAll()

                                Dim toUser As ASObject
                                Dim sEmailAddress As String
                                For Each toUser In aoUsers
                                    .fromAddress = sFromAddress
                                    .fromName = "Scheduled Report"

                                    sEmailAddress = u.OverrideNull(toUser("Email"))
                                    If u.ValidateEMail(sEmailAddress) Then

                                        .addTo(sEmailAddress, u.OverrideNull(toUser("UserName")))
                                        If sTo.Length = 0 Then
                                            sTo = u.OverrideNull(toUser("UserName"))
                                        Else
                                            sTo &= ", " & u.OverrideNull(toUser("UserName"))
                                        End If
                                    Else
                                        If sNonUserNames.Length = 0 Then
                                            sNonUserNames = u.OverrideNull(toUser("UserName"))
                                        Else
                                            sNonUserNames &= ", " & u.OverrideNull(toUser("UserName"))
                                        End If

                                    End If

                                Next

                                .sendIndividual = False
                                .subject = .localizeSubject("|0|Scheduled Report Errors: |", EmailV2.EmailType.ScheduledReports) & u.OverrideNull(rowReport("Subject")) & .localizeSubject("|0| has been created for |", EmailV2.EmailType.ScheduledReports) & u.FormatDate(ToLocalTime(dateCreated, tzIndex, tzIndex), s.Culture(lCompanyKey))

                                If .processEmailPage(EmailV2.EmailType.ScheduledReports, newlCalendarReportKey, , , asoReportDataHasError) > 0 Then
                                    LogError("Sending " & .subject & " " & d.Connection.ConnectionString)
                                    If .sendMail Then

                                        Dim toUserForLogging As ASObject
                                        For Each toUserForLogging In aoUsers
                                            d.RemoveParameters()
                                            d.AddParameter("@CalendarKey", calendarKey)
                                            d.AddParameter("@ActivityKey", 0)
                                            d.AddParameter("@UserKey", u.OverrideNull(rowReminder("UserKey"), 0))
                                            d.AddParameter("@SendTime", rowReminder("SendTime"))
                                            d.AddParameter("@EmailToAddress", u.OverrideNull(toUserForLogging("Email")))
                                            d.AddParameter("@EmailSubject", .subject)
                                            d.ExecNonQuery("sptReminderCacheLogInsert")
                                        Next

                                    Else
                                        LogError(.lastError)
                                    End If

                                Else
                                    LogError("Error generating email for CalendarReportKey: " & newlCalendarReportKey)
                                End If

                            End With
                        End If
                    End If
                Else
                    Dim bFirstSendEmail As Boolean = True

                    Dim fileLink As String = u.OverrideBlank(asoReportData("fileQS"))
                    ' An empty fileQS means the server returned no file. The stored link stays
                    ' empty, and the email uses the no-data subject with hasReportData set to
                    ' False.
                    If fileLink.Length = 0 Then
                        LogError("After Report: " & " report data had no File QS on CalendarKey =" & asoCriteria("CalendarKey"))
                        bFirstSendEmail = False
                    End If

                    If bFirstSendEmail Then
                        ' The link is the site root followed by fileQS. An extra path segment is
                        ' inserted unless the address contains localhost.
                        If PublicSiteAddress.IndexOf("localhost") > -1 Then
                            reportLink = u.EndsWith(PublicSiteAddress, "/") & fileLink
                        Else
                            reportLink = u.EndsWith(PublicSiteAddress, "/") & "platinum/" & fileLink
                        End If

                    End If


                    Dim oEmail As EmailV2 = New EmailV2(connectionString, s, TMSettings, lCompanyKey, lCreatedBy)

                    Dim asoReportData2 = New ASObject
                    asoReportData2("hasReportData") = bFirstSendEmail
                    asoReportData2("description") = u.OverrideNull(rowReport("Description"))
                    asoReportData2("fileQS") = fileLink


                    Dim sTo As String = ""

                    Dim sNonUserNames As String = ""

                    Dim sAuthorEmail2 As String = ""
                    With oEmail
                        Dim sFromAddress As String = ""


                        Dim dtPref As DataRow
                        Dim bSystemAsFrom As Boolean = False

                        d.RemoveParameters()
                        d.AddParameter("@CompanyKey", lCompanyKey)
                        dtPref = d.ExecuteDataRow("sptPreferenceGet")

                        If u.OverrideBlank(dtPref("ForceSystemAsFrom"), 0, "") = 1 Then
                            bSystemAsFrom = True
                        End If

                        If bSystemAsFrom Then
                            sFromAddress = u.OverrideBlank(dtPref("SystemEmail"), "do-not-reply@mailer.example")
                        End If
                        If sFromAddress.Length = 0 Then
                            If authorEmail.Length = 0 Then
                                authorEmail = "no-reply@mailer.example"
                            End If
                            sFromAddress = authorEmail
                        End If

                        LogError("After Report: " & "about to send emails on CalendarKey =" & asoCriteria("CalendarKey"))

                        .clearAll()

                        Dim toUser As ASObject
                        Dim sEmailAddress As String
                        For Each toUser In aoUsers
                            .fromAddress = sFromAddress
                            .fromName = "Scheduled Report"

                            sEmailAddress = u.OverrideNull(toUser("Email"))
                            If u.ValidateEMail(sEmailAddress) Then

                                .addTo(sEmailAddress, u.OverrideNull(toUser("UserName")))
                                If sTo.Length = 0 Then
                                    sTo = u.OverrideNull(toUser("UserName"))
                                Else
                                    sTo &= ", " & u.OverrideNull(toUser("UserName"))
                                End If
                            Else
                                If sNonUserNames.Length = 0 Then
                                    sNonUserNames = u.OverrideNull(toUser("UserName"))
                                Else
                                    sNonUserNames &= ", " & u.OverrideNull(toUser("UserName"))
                                End If

                            End If

                        Next

                        ' The subject depends only on whether a file link exists; the recipients
                        ' and sender are the same either way.
                        .sendIndividual = False
                        If bFirstSendEmail Then
                            .subject = .localizeSubject("|0|Scheduled Report: |", EmailV2.EmailType.ScheduledReports) & u.OverrideNull(rowReport("Subject")) & .localizeSubject("|0| has been created for |", EmailV2.EmailType.ScheduledReports) & u.FormatDate(ToLocalTime(dateCreated, tzIndex, tzIndex), s.Culture(lCompanyKey))

                        Else
                            .subject = .localizeSubject("|0|Scheduled Report: No Data Found |", EmailV2.EmailType.ScheduledReports) & u.OverrideNull(rowReport("Subject")) & .localizeSubject("|0| has been created for |", EmailV2.EmailType.ScheduledReports) & u.FormatDate(ToLocalTime(dateCreated, tzIndex, tzIndex), s.Culture(lCompanyKey))
                        End If
                        ' On this path the fourth processEmailPage argument is True, and the
                        ' report key is passed so the page can refer to this record.
                        If .processEmailPage(EmailV2.EmailType.ScheduledReports, newlCalendarReportKey, , True, asoReportData2) > 0 Then
                            LogError("Sending " & .subject & " " & d.Connection.ConnectionString)
                            If .sendMail Then

                                Dim toUserForLogging As ASObject
                                For Each toUserForLogging In aoUsers
                                    d.RemoveParameters()
                                    d.AddParameter("@CalendarKey", calendarKey)
                                    d.AddParameter("@ActivityKey", 0)
                                    d.AddParameter("@UserKey", u.OverrideNull(rowReminder("UserKey"), 0))
                                    d.AddParameter("@SendTime", rowReminder("SendTime"))
                                    d.AddParameter("@EmailToAddress", u.OverrideNull(toUserForLogging("Email")))
                                    d.AddParameter("@EmailSubject", .subject)
                                    d.ExecNonQuery("sptReminderCacheLogInsert")
                                Next

                            Else
                                LogError(.lastError)
                            End If

                        Else
                            LogError("Error generating email for CalendarReportKey: " & newlCalendarReportKey)
                        End If

                    End With
                    ' The stored result names the recipients and lists those skipped for invalid
                    ' addresses, whether or not the email was sent.
                    Dim resultMessage As String

                    resultMessage = "Scheduled report sent to " & sTo

                    If sNonUserNames.Length > 0 Then
                        resultMessage &= "; Failed for users: " & sNonUserNames & " due to invalid address"
                    End If

                    d.RemoveParameters()
                    d.AddParameter("@CalendarReportKey", newlCalendarReportKey)
                    d.AddParameter("@Results", resultMessage)
                    d.AddParameter("@Link", reportLink)
                    d.AddParameter("@DurationInSeconds", dateEndDuration.TotalSeconds)

                    d.ExecuteDataRow("sptCalendarReportResultUpdate")

                    If returnValue And u.OverrideBlank(calendarKey, 0, "") > 0 Then

                        ' update the schedule for next report
                        d.RemoveParameters()
                        d.AddParameter("@CalendarKey", calendarKey)
                        d.ExecuteDataRow("sptCalendarScheduledReportUpdateNextScheduleDate")
                    End If
                    ' Logged after the result is stored and the schedule advanced, listing only
                    ' the recipients with valid addresses.
                    LogError("After Report: " & " CalendarKey =" & asoCriteria("CalendarKey") & " list of users getting emails =" & sTo)
                End If
            End If

        Catch ex As Exception
            ' Any failure, including one before the record is created, is force-logged, and no
            ' result is stored for it.
            LogError(ex.Message & ex.StackTrace, True)
        End Try

    End Sub


    ''' <summary>
    ''' Deletes the stored files of reports due for removal as of dteStartIn and marks their records
    ''' deleted. It then prunes empty report folders for every company that has no owner company.
    ''' </summary>
    Public Sub RemoveOldScheduledReports(ByVal dteStartIn As Date)

        Dim dteStart As Date = dteStartIn


        Dim dvReports As DataView, DrvReport As DataRowView, sMessage As String = ""

        LogError("Schedule Report To Delete Parameters. StartDate: " & dteStart & ". ")
        Try


            d.RemoveParameters()
            d.AddParameter("@StartDate", dteStart)
            ' The view drives the per-report loop, and d.Populated decides whether there is
            ' anything to delete.
            dvReports = d.ExecuteDataView("sptCalendarScheduledReportGetReportsToDelete")

            If d.Populated Then
                Dim lCompanyKey As Long, lCalendarReportKey As Long

                For Each DrvReport In dvReports


                    Try
                        ' Blank keys become 0 before they are used in the folder path and in the
                        ' update.
                        lCompanyKey = u.OverrideBlank(DrvReport("CompanyKey"), 0, "")
                        lCalendarReportKey = u.OverrideBlank(DrvReport("CalendarReportKey"), 0, "")


                        ' The folder path is built from FilePath, the company key, the
                        ' scheduled_reports folder and the report key.
                        sMessage = u.EndsWith(FilePath, "\") & u.EndsWith(lCompanyKey.ToString, "\") & "scheduled_reports\" & u.EndsWith(lCalendarReportKey.ToString, "\")

                        ' The record is marked only when the folder is gone, so a failed delete
                        ' leaves the record unchanged.
                        If removeOldScheduleReportFiles(sMessage) Then

                            d.RemoveParameters()
                            d.AddParameter("@CalendarReportKey", lCalendarReportKey)
                            d.AddParameter("@CalendarKey", u.OverrideBlank(DrvReport("CalendarKey"), 0, ""))
                            ' The existing fields are sent back as they were read, with @Deleted
                            ' set to 1.
                            d.AddParameter("@DateCreated", u.DBDateValue(u.OverrideBlank(DrvReport("DateCreated"))))
                            d.AddParameter("@DeletedBy", u.DBDateValue(u.OverrideBlank(DrvReport("DeletedBy"))))

                            d.AddParameter("@FolderName", u.OverrideBlank(DrvReport("FolderName")))
                            d.AddParameter("@ReportID", u.OverrideBlank(DrvReport("ReportID")))
                            d.AddParameter("@CompanyKey", lCompanyKey)
                            d.AddParameter("@Deleted", 1)
                            d.AddParameter("@ReportName", u.OverrideBlank(DrvReport("ReportName")))
                            d.AddParameter("@ExportType", u.OverrideBlank(DrvReport("ExportType"), 0, ""))
                            d.ExecNonQuery("sptCalendarReportUpdate")
                        End If

                    Catch ex As Exception
                        ' An error on one report is force-logged with its stack trace, and the
                        ' loop moves on to the next report.
                        LogError("Scheduled Report Cleanup error: " & ex.Message & ex.StackTrace, True)
                    End Try
                Next


            End If


            ' Companies with a null OwnerCompanyKey are all visited, even those with no reports
            ' deleted above.
            Dim dtCompanies As DataTable = d.ExecuteDataTable(CommandType.Text, "Select CompanyKey from tCompany Where OwnerCompanyKey is null")
            Dim lCompanyKey2 As Long

            For Each Row As DataRow In dtCompanies.Rows
                lCompanyKey2 = CLng(Row("CompanyKey"))

                sMessage = u.EndsWith(FilePath, "\") & u.EndsWith(lCompanyKey2.ToString, "\") & "scheduled_reports\"

                removeOldCompanyScheduleReportFolders(sMessage)

            Next

            dvReports.Dispose()
            DrvReport = Nothing

        Catch ex As Exception
            LogError(ex.Message & ex.StackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one report's folder with its files. True when the folder is gone afterwards, so a
    ''' folder already missing counts as removed.
    ''' </summary>
    Private Function removeOldScheduleReportFiles(ByVal sPath As String) As Boolean
        ' The delete is recursive, so the report's files go with its folder. Any error is logged
        ' with the path, and the function returns False.
        Try
            If IO.Directory.Exists(sPath) Then IO.Directory.Delete(sPath, True)
            Return True
        Catch ex As Exception
            LogError("Scheduled Report Cleanup error: " & sPath & " " & ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the report folders left empty under a company's scheduled_reports folder.
    ''' </summary>
    Private Sub removeOldCompanyScheduleReportFolders(ByVal sPath As String)
        ' Nothing is done for a company without a scheduled_reports folder. Each subfolder is
        ' deleted only when it holds no files or folders, and an error on one subfolder is logged
        ' without stopping the others.
        If Not IO.Directory.Exists(sPath) Then Exit Sub
        For Each sDir As String In IO.Directory.GetDirectories(sPath)
            Try
                If IO.Directory.GetFileSystemEntries(sDir).Length = 0 Then IO.Directory.Delete(sDir)
            Catch ex As Exception
                LogError("Scheduled Report Cleanup error: " & sDir & " " & ex.Message, True)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Finds scheduled reports not sent as of dteStartIn and passes each one's calendar and company
    ''' key to sptCalendarScheduledReportSetReminderCache, one call per report. A failure on one
    ''' report is logged, and the rest still run.
    ''' </summary>
    Public Sub SendNotSentScheduledReports(ByVal dteStartIn As Date)


        Dim dteStart As Date = dteStartIn


        Dim dvReports As DataView, DrvReport As DataRowView

        LogError("Schedule Report To Send Not Sent Parameters. StartDate: " & dteStart & ". ")
        Try


            d.RemoveParameters()
            d.AddParameter("@StartDate", dteStart)
            dvReports = d.ExecuteDataView("sptCalendarScheduledReportGetReportsNotSent")

            If d.Populated Then
                Dim lCompanyKey As Long, lCalendarKey As Long

                For Each DrvReport In dvReports


                    Try
                        ' Blank keys are passed as 0 rather than skipped.
                        lCompanyKey = u.OverrideBlank(DrvReport("CompanyKey"), 0, "")
                        lCalendarKey = u.OverrideBlank(DrvReport("CalendarKey"), 0, "")

                        d.RemoveParameters()
                        d.AddParameter("@CalendarKey", lCalendarKey)
                        d.AddParameter("@CompanyKey", lCompanyKey)
                        d.ExecNonQuery("sptCalendarScheduledReportSetReminderCache")

                    Catch ex As Exception
                        LogError("Scheduled Report To Send Not Sent Error: " & ex.Message & ex.StackTrace, True)
                    End Try
                Next


            End If

            dvReports.Dispose()
            DrvReport = Nothing

        Catch ex As Exception
            LogError(ex.Message & ex.StackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Converts a time to a zone's local time. When the organizer's index differs from the target,
    ''' the time is first converted to the organizer's local time and then shifted by the offset
    ''' difference between the two zones on daylightCheckDate. That date defaults to the time itself
    ''' when left at its sentinel. For example, if the organizer's zone reports -5 hours and the
    ''' target zone -8 hours, the delta is -3 hours, so 17:00 becomes organizer-local 12:00 and then
    ''' 09:00. A zero delta falls through to a direct conversion, and an unknown target index
    ''' returns the time unchanged.
    ''' </summary>
    Public Function ToLocalTime(ByVal dteTime As Date, ByVal TimeZoneIndex As Integer,
                                Optional ByVal organizerTimeZoneIndex As Integer = -1,
                                Optional ByVal daylightCheckDate As Date = #1/1/1900#) As Date

        Dim win32Tz As Win32TimeZone


        ' Organizer

        If organizerTimeZoneIndex >= 0 And organizerTimeZoneIndex <> TimeZoneIndex Then
            If daylightCheckDate = #1/1/1900# Then daylightCheckDate = dteTime

            ' The delta is taken on one date for both zones, so near a switch between daylight and
            ' standard time the shift follows the zones' status on that date.
            Dim span As TimeSpan = getTimeZoneDelta(daylightCheckDate, organizerTimeZoneIndex, TimeZoneIndex)

            If Not span.Ticks = 0 Then
                ' The recursive call passes no organizer index, so it takes the direct path and
                ' cannot recurse again.
                Return ToLocalTime(dteTime, organizerTimeZoneIndex).Add(span)
            End If

        End If


        ' An organizer index of 0 still enters the branch above, because the test is >= 0. A zero
        ' span from getTimeZoneDelta then leads here.
        If Me.tzs.ContainsKey(TimeZoneIndex) Then


            win32Tz = CType(Me.tzs(TimeZoneIndex), Win32TimeZone)
        Else

            Return dteTime
        End If


        Dim localTime As Date = win32Tz.ToLocalTime(dteTime)

        win32Tz = Nothing

        Return localTime

    End Function

    ''' <summary>
    ''' Returns the second zone's offset minus the first zone's, both at dte. Each zone uses its
    ''' daylight or standard offset depending on whether dte falls in its daylight time. If either
    ''' index is missing from tzs, the result is zero.
    ''' </summary>
    Public Function getTimeZoneDelta(ByVal dte As Date, ByVal timeZoneIndex1 As Integer, ByVal timeZoneIndex2 As Integer) As TimeSpan

        Dim win32Tz1 As Win32TimeZone


        If Me.tzs.ContainsKey(timeZoneIndex1) Then


            win32Tz1 = CType(Me.tzs(timeZoneIndex1), Win32TimeZone)
        Else

            Return New TimeSpan(0)
        End If

        Dim win32Tz2 As Win32TimeZone


        If Me.tzs.ContainsKey(timeZoneIndex2) Then


            win32Tz2 = CType(Me.tzs(timeZoneIndex2), Win32TimeZone)
        Else

            Return New TimeSpan(0)
        End If


        Dim daylightOffset As TimeSpan
        ' Each zone decides independently whether the same dte falls in its daylight time, so two
        ' zones that switch on different dates can differ by an extra hour between the two
        ' switches.
        If win32Tz1.IsDaylightSavingTime(dte) Then
            daylightOffset = win32Tz1.DaylightOffset
        Else
            daylightOffset = win32Tz1.StandardOffset
        End If

        Dim daylightOffset2 As TimeSpan
        If win32Tz2.IsDaylightSavingTime(dte) Then
            daylightOffset2 = win32Tz2.DaylightOffset
        Else
            daylightOffset2 = win32Tz2.StandardOffset
        End If

        ' The sign follows the argument order: ToLocalTime passes organizer first and target
        ' second, so the result shifts organizer-local time to target-local time.
        Return daylightOffset2 - daylightOffset

    End Function

    ''' <summary>
    ''' Appends a line to MessagesCalendarReminder.txt in the application folder when AllLogging.txt
    ''' exists there, when ForceWrite is set, or when TMSettings.loggingActive is on. Or evaluates
    ''' all three, so the file check runs on every call. Any failure while writing is swallowed, so
    ''' logging never stops the caller.
    ''' </summary>
    Public Sub LogError(ByVal sMessage As String, Optional ByVal ForceWrite As Boolean = False)
        Try
            If u.FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Or ForceWrite Or TMSettings.loggingActive Then

                ' The writer opens in append mode and is closed after each line, so each call
                ' reopens the file.
                Dim sw As New StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesCalendarReminder.txt", True)
                sw.WriteLine(sMessage)
                sw.Close()
                sw = Nothing
            End If

        Catch ex As Exception
            'hard to write errors in an error function 
        End Try

    End Sub
End Class
End Namespace
