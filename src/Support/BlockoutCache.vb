' Rebuilds a per-company cache of calendar blockout days from queued refresh requests, saves it as
' JSON through stored procedures, and reads it back for schedulers. processQueue pulls queue items
' one at a time and passes each to processNextItem. processNextItem picks company-only rebuilds,
' per-user rebuilds or both, and runs getBlockoutDays for each. getBlockoutDays loads events
' through a MobileCalendarManager and expands each event into one row per date it touches; on
' minor refreshes it merges them with the stored cache via mingleNewData, then saves, logs and
' rebuilds the calendar rollup table. Every step shares the one DAL in d, so parameters are
' cleared before each new command.
Imports WelneLio.Framework
Imports WelneLio.Framework.Converters
Imports com.CylaTro.SharedFunctions

Imports System.Web
Imports com.TheSilentGroup.Fluorine
Imports MM = com.CylaTro.SharedFunctions.MobileCalendarManager
Namespace Support
Public Class BlockoutCache
    Dim d As DAL
    Dim u As Utilities
    Dim TMSettings As Config
    ''' <summary>
    ''' Time zone table handed unchanged to each MobileCalendarManager built in getBlockoutDays.
    ''' </summary>
    Dim tzs As Hashtable

    Sub New(connectionString As String, TMSettings As Config, tzs As Hashtable)
        d = New DAL(connectionString)
        d.CommandTimeOut = 0
        u = New Utilities
        Me.TMSettings = TMSettings
        Me.tzs = tzs
    End Sub

    ''' <summary>
    ''' Typed view of the integer return value of sptBlockoutCacheGetNextQueueItem. processQueue
    ''' treats any value above NotFound as a real item, and processNextItem maps each value to a
    ''' company-only rebuild, a full rebuild, or a merge into the existing cache.
    ''' </summary>
    Private Enum RefreshOption
        NotFound = 0
        UIRequested = 1
        LastUpdateCleared = 2
        CompanyOnlyExpired = 3
        AllExipred = 4
        MinorRefresh = 5
    End Enum
    ''' <summary>
    ''' Result of mingleNewData: the merged rows plus two counts for the log, the rows already
    ''' cached and the freshly built rows. A count of -1 means it was not measured.
    ''' </summary>
    Private Class MinorUpdate
        Public arrEvents As Array
        Public startingEvents As Long
        Public minorUpdateEvents As Long
    End Class

    ''' <summary>
    ''' Drains the refresh queue in one bounded pass. Every exception is caught and logged here, so
    ''' an error in any item ends the whole pass instead of reaching the caller.
    ''' </summary>
    Public Sub processQueue()
        LogMessage("Beginning Blockout Cache queue process------" & Now.ToString & "(local server time)")
        Try
            Dim startTime As Date = Now
            Dim counter As Integer = 0

            ' Both limits are checked only at the top of each pass, so an item fetched just before
            ' the two minutes run out still runs to completion. The 50 counts every fetched item,
            ' including those with an empty list.
            While Now < startTime.AddMinutes(2) And counter < 50 'Max 2 minutes only
                Dim queueItems As ArrayList
                Dim found As RefreshOption

                d.RemoveParameters()
                ' The stored procedure reports the refresh kind through its return value, so the
                ' return slot must be registered before the call and read right after it.
                d.AddReturnValue()
                queueItems = d.ExecuteArrayList("sptBlockoutCacheGetNextQueueItem")
                found = d.ReturnValue

                LogMessage("Found value: " & found.ToString)
                If found > RefreshOption.NotFound And Not queueItems Is Nothing Then
                    ' The counter is 4 on the fifth fetch, so from then on only UI-requested items
                    ' are processed, and any other kind ends the pass.
                    If counter > 3 AndAlso found <> RefreshOption.UIRequested Then
                        Exit While 'exit out on minor updates after 3 tries
                    End If
                    If queueItems.Count > 0 Then
                        LogMessage("QueueItems.count: " & queueItems.Count)
                        processNextItem(found, queueItems)
                    End If
                Else
                    Exit While
                End If
                counter = counter + 1
            End While

            ' Now is read again here, so this message also appears when the loop ended for another
            ' reason but the run still took two minutes or more.
            If Not Now < startTime.AddMinutes(2) Then
                LogMessage("Process took longer than 2 minutes, loop exited")
            End If
            If Not counter < 50 Then
                LogMessage("Counter >= 50, loop exited")

            End If
            LogMessage("Blockout Cache queue completed------" & Now.ToString & "(local server time)")
        Catch ex As Exception
            LogMessage("Error during blockout cache " & Now.ToString & "(local server time): " & ex.Message & "..." & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Handles one dequeued item. The CompanyKey comes only from the first row, so every row is
    ''' treated as belonging to that company. A fresh uid is created for each item, and each rebuild
    ''' it triggers sends that uid in its notification.
    ''' </summary>
    Private Sub processNextItem(found As RefreshOption, queueItems As ArrayList)
        Dim uid As String = Guid.NewGuid.ToString
        Dim companyKey As Long = u.OverrideBlank(queueItems(0).Item("CompanyKey"), 0)
        Dim updateCompanyOnly As Boolean
        Dim updateAll As Boolean

        ' Minor refresh: one queue row with UserKey zero or below is enough to run a single
        ' company-only rebuild first. After that, a user rebuild always runs with the queue rows
        ' as a filter, and that filter makes getBlockoutDays merge into the stored cache.
        If found = RefreshOption.MinorRefresh Then
            For Each queueItem As ASObject In queueItems
                If queueItem("UserKey") <= 0 Then
                    getBlockoutDays(companyKey, True, uid, found)
                    LogMessage("Get Company Only (from Minor Refresh area) for companyKey " & companyKey & " completed.")
                    Exit For
                End If
            Next
            getBlockoutDays(companyKey, False, uid, found, queueItems)
            LogMessage("Get Blockout Days for list of users for companyKey " & companyKey & " completed.")
        Else
            ' In the remaining cases no queue rows are passed on, so those rebuilds replace the
            ' cache. UI requests read CompanyOnly from the first row (true means company only,
            ' otherwise all). Company-expired means company only, all-expired means all, and a
            ' cleared last update runs both, company first.
            If found = RefreshOption.UIRequested Then
                updateCompanyOnly = u.DBBool(u.OverrideBlank(queueItems(0).Item("CompanyOnly"), 0))
                updateAll = Not updateCompanyOnly
            End If
            If found = RefreshOption.CompanyOnlyExpired Then updateCompanyOnly = True
            If found = RefreshOption.AllExipred Then updateAll = True
            If found = RefreshOption.LastUpdateCleared Then
                updateAll = True
                updateCompanyOnly = True
            End If

            If updateCompanyOnly Then
                getBlockoutDays(companyKey, True, uid, found)
                LogMessage("Get Company Only for companyKey " & companyKey & " completed.")
            End If
            If updateAll Then
                getBlockoutDays(companyKey, False, uid, found)
                LogMessage("Get All for companyKey " & companyKey & " completed.")
            End If
        End If
        LogMessage("Blockout Cache queue completed")
    End Sub

    ''' <summary>
    ''' Builds a set keyed "U" plus UserKey, with a blank key giving "U0". For example, UserKey 42
    ''' becomes "U42". The filter in getBlockoutDays looks up company calendars as "U-1", so in this
    ''' path a company calendar passes only if a queue row carries UserKey -1.
    ''' </summary>
    Private Function getUserListFromQueue(queueItems As ArrayList) As ASObject
        Dim userList As New ASObject

        For Each queueItem As ASObject In queueItems
            userList("U" & u.OverrideBlank(queueItem.Item("UserKey"), 0).ToString) = True
        Next

        Return userList
    End Function

    ''' <summary>
    ''' Rebuilds one slice of the cache: company calendars when companyOnly is set, user calendars
    ''' otherwise. It reads the company's settings, loads events over a window of years and expands
    ''' them into rows. It then saves them through sptBlockoutCacheUpdate (merged first when
    ''' queueItems is given) and logs the run. Finally it rebuilds the calendar rollup on its own
    ''' error path. A missing company or a failed getEvents ends it early with nothing saved.
    ''' </summary>
    Private Sub getBlockoutDays(companyKey As Long, companyOnly As Boolean, uid As String, found As RefreshOption, Optional queueItems As ArrayList = Nothing)
        Dim nowUTC As Date = Now.ToUniversalTime
        Dim dtBlockout As New DataTable
        Dim drBlockout As DataRow
        Dim userList As ASObject = Nothing
        Dim drCompany As DataRow
        Dim saveOffice As Boolean = False
        Dim prefData As DataRow
        ' Default window is two years either side of today; the user count check below may narrow
        ' it.
        Dim startAdj As Integer = -2
        Dim endAdj As Integer = 2
        Dim drUserCount As DataRow
        Dim startYear As Date
        Dim endYear As Date
        Dim saveStartYear As Date
        Dim companyTZI As Long
        Dim calendarTZI As Long
        Dim drDefaultUser As DataRow
        Dim dtDefaultUser As DataTable

        ' Row shape of the cache. The same column names are read back out of the stored JSON by
        ' mingleNewData (FolderKey) and by getBlockoutOnScheduleAll.
        With dtBlockout.Columns
            .Add("CalendarDate", Type.GetType("System.String"))
            .Add("UserKey", Type.GetType("System.Int64"))
            .Add("Subject", Type.GetType("System.String"))
            .Add("EventStart", Type.GetType("System.DateTime"))
            .Add("EventEnd", Type.GetType("System.DateTime"))
            .Add("TimeZoneIndex", Type.GetType("System.Int64"))
            .Add("AllDayEvent", Type.GetType("System.Int64"))
            .Add("CalendarKey", Type.GetType("System.Int64"))
            .Add("CompanyKey", Type.GetType("System.Int64"))
            .Add("OfficeKey", Type.GetType("System.Int64"))
            .Add("FolderKey", Type.GetType("System.Int64"))
            .Add("ProjectKey", Type.GetType("System.Int64"))
            .Add("ProjectTaskKey", Type.GetType("System.Int64"))
        End With

        If Not queueItems Is Nothing Then
            userList = getUserListFromQueue(queueItems)
        End If

        d.RemoveParameters()
        drCompany = d.ExecuteDataRow(CommandType.Text, "SELECT TimeZoneIndex FROM tCompany (nolock) WHERE CompanyKey=" & companyKey.ToString)
        ' An unknown company ends the rebuild with no save, log row or rollup.
        If drCompany Is Nothing Then
            Exit Sub
        End If
        ' saveOffice only matters for the per-user rows below, so the preference lookup is skipped
        ' for company-only rebuilds.
        If Not companyOnly Then 'only check for vsa calendar if we are wanting to get calendar by user
            d.RemoveParameters()
            prefData = d.ExecuteDataRow(CommandType.Text, "SELECT Customizations FROM tPreference (nolock) WHERE CompanyKey = " & companyKey.ToString)
            If Not prefData Is Nothing Then
                ' Case-insensitive substring test on the whole Customizations text.
                If u.OverrideNull(prefData("Customizations")).ToLower.IndexOf("vsacalendar") >= 0 Then
                    'this is an VSA calendar customer and their office calendars have a userKey of 0 in CMEvent table
                    'to allow blockout by office
                    saveOffice = True
                End If
            End If
        End If
        'For efficiency, if there are more than 100 users for the company don't go back more than 1 year.
        'Two years isn't going to provide us that much better benefit of having a larger cache than the usual user wants
        'but does have a big performance hit to the live server
        d.RemoveParameters()
        drUserCount = d.ExecuteDataRow(CommandType.Text, "SELECT COUNT(*) AS UserCount FROM tUser (nolock)  WHERE CompanyKey = " & companyKey.ToString & " AND Active = 1 AND UserID IS NOT NULL")
        If Not drUserCount Is Nothing Then
            ' More than 100 active users narrows the window to one year either side, and the same
            ' bounds go to the save as MinDate and MaxDate.
            If u.OverrideNull(drUserCount("UserCount"), 0) > 100 Then
                startAdj = -1
                endAdj = 1
            End If
        End If
        saveStartYear = Today.AddYears(startAdj)
        ' The start goes one extra month back. With the default adjustment, the window runs from
        ' two years and one month before today to two years after today.
        startYear = saveStartYear.AddMonths(-1)

        endYear = Today().AddYears(endAdj) 'create an endYear

        ' Time zone order: the company's own index, then the first administrator row's index, then
        ' the fixed fallback below.
        companyTZI = u.OverrideNull(drCompany("TimeZoneIndex"), 0)
        'if a company TimeZoneindex isn't set, use the Administrator's value
        d.RemoveParameters()
        dtDefaultUser = d.ExecuteDataTable(CommandType.Text, "SELECT TimeZoneIndex, UserKey FROM tUser (nolock) WHERE CompanyKey=" & companyKey.ToString & " AND Active = 1 AND Administrator = 1")
        If dtDefaultUser.Rows.Count > 0 Then
            If companyTZI = 0 Then companyTZI = u.OverrideNull(dtDefaultUser.Rows(0)("TimeZoneIndex"), 0)
            ' calendarTZI takes the first administrator row's UserKey and becomes the manager's
            ' second constructor argument; it stays 0 when no active administrator exists.
            calendarTZI = u.OverrideNull(dtDefaultUser.Rows(0)("UserKey"), 0)
        End If
        If companyTZI = 0 Then companyTZI = 35 'Mountain Time

        Dim mgr As MobileCalendarManager
        mgr = New MobileCalendarManager(companyKey, calendarTZI, "TM_BlockoutCache", tzs, companyTZI, 1033, False, "", "")
        ' The manager runs its queries on this same DAL, so its commands share d's parameter list
        ' and connection with the code here.
        mgr.setD(d, TMSettings)

        'get enabled calendars and build tempCalList for use in getEvents
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", companyKey)
        d.AddParameter("@CompanyOnly", u.DBBoolValue(companyOnly))
        Dim allCalendars As Array = u.getArrayFromDataTable(d.ExecuteDataTable("spCalendarManagerGetAllCompanyCalendars"))
        Dim companyCalendars As ArrayList = New ArrayList
        Dim usesThisCalendar As Boolean = False
        Dim robj As New ASObject
        'building tempCalList
        'the number of calendars gotten is the same for companyOnly and otherwise (with or without userKeys)
        'All Company calendars should be included OR calendars for users in the user list.
        'the allCalendars array has junk data for personal calendars where the user wasn't in our userlist.  This serves as a filter if we have a userList.
        For Each userCal As ASObject In allCalendars
            usesThisCalendar = False
            If userList Is Nothing Then
                'If we have no userList this is a minor, and companyOnly, update or an expired Enterprise
                usesThisCalendar = True
            Else
                'set to -1 for Company Calendars
                Dim userKey As Long
                userKey = u.OverrideBlank(userCal.Item("UserKey"), 0)
                ' Company calendars have UserKey 0 here; they are looked up as -1 so they can be
                ' told apart from a real user entry.
                If userKey = 0 Then userKey = -1
                If Not userList.Item("U" & userKey.ToString) Is Nothing Then
                    usesThisCalendar = True
                End If
            End If
            If usesThisCalendar Then
                Dim folderKey As Long = u.OverrideBlank(userCal.Item("CMFolderKey"), 0)
                robj.Item("F" & folderKey.ToString) = New ASObject
                MobileCalendarManager.updateDisplayCalendar(companyCalendars, folderKey, True, userCal)
            End If
        Next
        Dim events As Array
        Try
            ' If event loading fails, the method exits after logging, so there is no cache save,
            ' no log row and no rollup for this pass.
            events = mgr.getEvents(companyCalendars.ToArray, startYear, endYear, True, False, False, False, True, False, False) 'getEvents
        Catch ex As Exception
            LogMessage("Error in getEvents from getBlockoutDays:" & ex.Message & ";" & ex.StackTrace)
            Exit Sub
        End Try

        'getOffice events or default to userKey = 0 if none (Looper and Basic Setups)
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", companyKey)
        ' Folders listed here are office-backed and get per-office rows below instead of per-user
        ' rows.
        Dim dvOfficeUsers As DataView = d.ExecuteDataView("sptCMFolderOfficeGetOfficeUsers")
        'break out into userKeys by folder for non-VSAcalendar and officeKeys for VSAcalendar
        Dim outerKey As ASObject = New ASObject
        Dim systemOffices As ASObject = New ASObject
        Dim outerKeyVal As String = ""
        If Not dvOfficeUsers Is Nothing Then
            For Each drv As DataRowView In dvOfficeUsers
                Dim cmFolderKey As Long = u.OverrideNull(drv("CMFolderKey"), 0)
                ' Rows are grouped by comparing with the previous row's folder only, so they must
                ' come ordered by CMFolderKey. A folder key that reappears after a different one
                ' starts a fresh list and set.
                If cmFolderKey.ToString <> outerKeyVal Then
                    outerKeyVal = cmFolderKey.ToString
                    outerKey.Item(outerKeyVal) = New ArrayList()
                    systemOffices.Item(outerKeyVal) = New ASObject
                End If
                outerKey.Item(outerKeyVal).Add(u.OverrideNull(drv("UserKey"), 0))
                ' Office keys are stored as set members, so repeated OfficeKey values for a folder
                ' collapse into one row per office later.
                systemOffices.Item(outerKeyVal).Item(u.OverrideNull(drv("OfficeKey"), 0).ToString) = True
            Next
        End If
        ' Each entry is one calendar bucket carrying userKey, folderKey, blockoutAttendees and its
        ' events list. A UserKey of 0 is turned into -1, the same company marker used in the
        ' filter above.
        For Each eventData As ASObject In events
            Dim uk As Long = u.OverrideBlank(eventData("userKey"), 0)
            If uk = 0 Then uk = -1
            Dim eventList As Array
            eventList = eventData("events")
            If Not eventList Is Nothing Then
                For Each eventEntry As ASObject In eventList
                    Dim ed As ASObject
                    ed = eventEntry("data")
                    If Not ed Is Nothing Then
                        Dim edStartLoc As Date
                        Dim edEndLoc As Date
                        Dim eventStart As Date
                        Dim eventEnd As Date
                        Dim eventSubject As String
                        Dim eventProjectKey As Long
                        Dim eventProjectTaskKey As Long
                        Dim numDaysOut As Long
                        Dim eventDate As Date
                        Dim eventLastDate As Date
                        Dim dbDayFormat As String
                        ' The stored rows keep the original start and end, while eventStart and
                        ' eventEnd are working copies used only to work out which dates to emit.
                        edStartLoc = ed.Item("EventStart")
                        edEndLoc = ed.Item("EventEnd")
                        eventStart = ed.Item("EventStart")
                        eventEnd = ed.Item("EventEnd")
                        eventSubject = ed.Item("Subject")
                        eventProjectKey = u.OverrideBlank(ed.Item("ProjectKey"), 0)
                        eventProjectTaskKey = u.OverrideBlank(ed.Item("TaskKey"), 0)
                        'for all day events adjust start and end if necessary
                        'Otherwise they show up on the wrong day
                        'The data stored in the database for all day events is set to start at 12:00am
                        'and end at 11:59pm, the same times that they show regardless of the UI timezone
                        If u.OverrideBlank(ed("AllDayEvent"), 0) = 1 Then
                            'If an AllDayEvent starts after noon, move it up a day
                            If Hour(CType(ed("EventStart"), Date)) > 12 Then
                                ' Hour above 12 means 13:00 or later; 12:xx is not moved. For
                                ' example, an all-day event stored from 18:00 on one day to 17:59
                                ' the next starts a day later, its end stays, and it yields one
                                ' row, for the second day.
                                eventStart = DateAdd(DateInterval.Day, 1, CType(ed("EventStart"), Date))
                            End If
                            'If an AllDayEvent ends before noon, move it back a day
                            If Hour(CType(ed("EventEnd"), Date)) < 12 Then
                                eventEnd = DateAdd(DateInterval.Day, -1, CType(ed("EventEnd"), Date))
                            End If
                        End If
                        ' Day count is every date the event touches, taken after the all-day shifts
                        ' above. A 23:00 to 01:00 event gives 2 rows; an end exactly at midnight does
                        ' not count its date, and a stored all-day event from 12:00am to 11:59pm gives
                        ' 1 row. An end before the start still gives 1 row for the start date.
                        numDaysOut = DateDiff(DateInterval.Day, eventStart.Date, eventEnd.AddTicks(-1).Date) + 1
                        If numDaysOut <= 0 Then numDaysOut = 1
                        ' Drops the time by round-tripping through the current culture's short
                        ' date text, so the loop below steps over whole dates.
                        eventStart = CDate(eventStart.ToShortDateString) 'this will help with the calcuation for multiple day entries.  Set time to 12:00am for start
                        ' With eventStart at midnight, eventEnd becomes midnight of the last date,
                        ' so the loop runs exactly numDaysOut times.
                        eventEnd = DateAdd(DateInterval.Day, numDaysOut - 1, eventStart) 'this helps with the calculation for multiple day entries.  Set to last day with 12:00am time
                        eventDate = eventStart
                        While eventDate <= eventEnd
                            ' CalendarDate holds the date as yyyyMMdd text, which
                            ' getBlockoutOnScheduleAll copies back as stored.
                            dbDayFormat = getDayFormat(eventDate)
                            ' Folders without office users produce one row per date for the
                            ' bucket's user. Office-backed folders produce one row per date for
                            ' each office of that folder.
                            If outerKey.Item(eventData("folderKey").ToString) Is Nothing Then
                                'blockouts for all attendees with no officeKey (not VSA calendar)
                                drBlockout = dtBlockout.NewRow()
                                drBlockout("CalendarDate") = dbDayFormat
                                'eventStart info from Looper and Basic setups is stored with 0, and in the system
                                'the 0 userkey of office calendars for non-vsacalendar solos is translated to the administrator at runtime
                                'to present the customer the correct data for blockout information.
                                'this can be done here by translating 0 to the administrator's userkey if not found (of course for 0 or -1 userKey)
                                'and saving the data to that userKey.
                                If saveOffice And uk = -1 And u.OverrideBlank(eventData("blockoutAttendees"), 0) = 1 Then '-1 means this is a blockoutAttendees entry
                                    drBlockout("UserKey") = u.OverrideBlank(ed("OrganizerKey"), -1) 'The organizerKey will be -1 until the organizer accesses the calendar,
                                    '                                                               'but that is ok because the attendee will just be unavailable if they have that other user's event on their schedule.

                                Else
                                    ' Per-user rows leave OfficeKey empty; only the office branch
                                    ' fills it.
                                    drBlockout("UserKey") = uk
                                End If
                                drBlockout("Subject") = eventSubject
                                drBlockout("EventStart") = edStartLoc
                                drBlockout("EventEnd") = edEndLoc
                                drBlockout("TimeZoneIndex") = u.OverrideBlank(ed("TimeZoneIndex"), 35) 'default to Mountain Time if for some reason it wasn't set like Looper blank
                                drBlockout("AllDayEvent") = u.OverrideBlank(ed("AllDayEvent"), 0)
                                drBlockout("CalendarKey") = u.OverrideBlank(ed("CalendarKey"), 0)
                                drBlockout("CompanyKey") = companyKey
                                drBlockout("FolderKey") = u.OverrideBlank(eventData("folderKey"), 0)
                                drBlockout("ProjectKey") = eventProjectKey
                                drBlockout("ProjectTaskKey") = eventProjectTaskKey
                                dtBlockout.Rows.Add(drBlockout)
                            Else
                                'for VSA calendar
                                'Blockout office information Using enumOffices from list generated and copy event for all offices in the system itself
                                'Only do if there is a folderKey to pay attention to.  Places like public events folder won't be counted
                                'if we are showing Users, so this is acceptable.  For StandAlone calendars, this isn't an issue and will
                                'generate the users of that calendar blockout for all offices of that system
                                If Not systemOffices.Item(eventData("folderKey").ToString) Is Nothing Then

                                    ' For example, a two-day event in a folder with offices 3 and
                                    ' 8 gives four rows.
                                    For Each kvp As DictionaryEntry In systemOffices.Item(eventData("folderKey").ToString)
                                        drBlockout = dtBlockout.NewRow()
                                        drBlockout("CalendarDate") = dbDayFormat
                                        ' Rows with -2 are the ones getBlockoutOnScheduleAll keeps
                                        ' only when no office is asked for or when their OfficeKey
                                        ' matches the one asked for.
                                        drBlockout("UserKey") = -2 'reserved for this process
                                        drBlockout("Subject") = eventSubject
                                        drBlockout("EventStart") = edStartLoc
                                        drBlockout("EventEnd") = edEndLoc
                                        drBlockout("TimeZoneIndex") = u.OverrideBlank(ed("TimeZoneIndex"), 35) 'default to Mountain Time if for some reason it wasn't set like Looper blank
                                        drBlockout("AllDayEvent") = u.OverrideBlank(ed("AllDayEvent"), 0)
                                        drBlockout("CalendarKey") = u.OverrideBlank(ed("CalendarKey"), 0)
                                        drBlockout("CompanyKey") = companyKey
                                        drBlockout("OfficeKey") = u.OverrideBlank(kvp.Key, 0)
                                        drBlockout("FolderKey") = u.OverrideBlank(eventData("folderKey"), 0)
                                        drBlockout("ProjectKey") = eventProjectKey
                                        drBlockout("ProjectTaskKey") = eventProjectTaskKey
                                        dtBlockout.Rows.Add(drBlockout)
                                    Next
                                End If
                            End If
                            eventDate = DateAdd(DateInterval.Day, 1, eventDate) 'add a day
                        End While
                    End If
                Next
            End If
        Next

        ' -1 marks counts that were not measured, which is the case for full rebuilds that skip
        ' the merge.
        Dim startingEvents As Long = -1
        Dim minorUpdateEvents As Long = -1
        Dim numEvents As Long
        Try
            Dim arrEvents As Array
            ' A user filter means this is the minor-refresh path: fresh rows replace only the
            ' rebuilt folders inside the stored cache. Otherwise the fresh rows alone become the
            ' saved data for this slice.
            If Not userList Is Nothing Then
                Dim minorUpdate As MinorUpdate = mingleNewData(companyKey, robj, dtBlockout)
                arrEvents = minorUpdate.arrEvents
                startingEvents = minorUpdate.startingEvents
                minorUpdateEvents = minorUpdate.minorUpdateEvents
            Else
                arrEvents = u.getArrayFromDataTable(dtBlockout)
            End If

            Dim jsonSerializer As New WJsonSerializer
            ' With no array there is no save and no notification, but the log row below is still
            ' written with numEvents left at 0.
            If Not arrEvents Is Nothing Then
                numEvents = arrEvents.Length
                Dim arrString As String = jsonSerializer.SerializeArray(arrEvents)
                If arrString.Length > 0 Then
                    d.RemoveParameters()
                    d.AddParameter("@CompanyKey", companyKey)
                    d.AddParameter("@CompanyOnly", u.DBBoolValue(companyOnly))
                    d.AddParameter("@BlockoutData", arrString)
                    d.AddParameter("@MinDate", startYear)
                    d.AddParameter("@MaxDate", endYear)
                    d.AddParameter("@TimeZoneIndex", companyTZI)
                    ' The flag is only added for minor refreshes; other kinds send no MinorUpdate
                    ' parameter at all.
                    If found = RefreshOption.MinorRefresh Then
                        d.AddParameter("@MinorUpdate", 1)
                    End If
                    d.ExecNonQuery("sptBlockoutCacheUpdate")

                    'notify clients that the blockout cache was updated, with the companyOnly and uid data from queueItem
                    Dim rtData As New ASObject
                    rtData("companyOnly") = companyOnly
                    rtData("uid") = uid
                    ' Clients receive which slice changed and the uid. A company-only rebuild and
                    ' a full rebuild run for the same queue item share that uid.
                    u.realTimeNotification(TMSettings.WebPublicSiteAddress, TMSettings.SiteID, companyKey, "blockoutCacheUpdated", rtData, 0)
                End If
            End If

            Dim minorUpdateLog As String = ""
            If found = RefreshOption.MinorRefresh Then
                If Not robj Is Nothing Then
                    ' On minor refreshes, robj now holds the per-folder removedCount and
                    ' addedCount written by mingleNewData, and it is logged in this serialized
                    ' form.
                    minorUpdateLog = jsonSerializer.SerializeASObject(robj, "yyyy'-'MM'-'dd'T'HH':'mm':'ss")
                End If
            End If

            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            ' nowUTC was taken at the start of the method, so the logged span also covers event
            ' loading and row building.
            d.AddParameter("@StartTime", nowUTC)
            d.AddParameter("@EndTime", Now.ToUniversalTime)
            d.AddParameter("@CompanyOnly", u.DBBoolValue(companyOnly))
            d.AddParameter("@BlockoutStartDate", startYear)
            d.AddParameter("@BlockoutEndDate", endYear)
            d.AddParameter("@NumEvents", numEvents)
            d.AddParameter("@StartingEvents", u.DBValue(startingEvents, -1))
            d.AddParameter("@MinorUpdateEvents", u.DBValue(minorUpdateEvents, -1))
            d.AddParameter("@RefreshOption", found)
            d.AddParameter("@MinorUpdateLog", u.DBValue(minorUpdateLog))
            d.ExecNonQuery("sptBlockoutCacheLogUpdate")
        Catch ex As Exception
            ' A failure in the merge, save or notification still writes a log row, with the error
            ' text and zero events. If this logging call itself throws, the exception passes
            ' through processNextItem to processQueue's handler, which ends the whole pass.
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@StartTime", nowUTC)
            d.AddParameter("@EndTime", Now.ToUniversalTime)
            d.AddParameter("@CompanyOnly", u.DBBoolValue(companyOnly))
            d.AddParameter("@BlockoutStartDate", startYear)
            d.AddParameter("@BlockoutEndDate", endYear)
            d.AddParameter("@NumEvents", 0)
            d.AddParameter("@ProcessError", ex.Message)
            d.AddParameter("@RefreshOption", found)
            d.ExecNonQuery("sptBlockoutCacheLogUpdate")
        End Try
        ' Runs whether or not the cache save above succeeded, because that block's errors are
        ' absorbed by its own handler.
        Try
            'Add company calendars to companyCalendars and Build Calendar Rollup Table
            For Each folder As ASObject In allCalendars
                If u.OverrideBlank(folder.Item("UserKey"), 0) = 0 Then
                    MobileCalendarManager.updateDisplayCalendar(companyCalendars, u.OverrideBlank(folder.Item("CMFolderKey"), 0), False, folder)
                End If
            Next

            ' The rollup window starts one month back but keeps the cache's end bound.
            startYear = Today().AddMonths(-1) 'go back one month
            'use getEvents to get events from folders to build rollup table
            Dim eventList As Array = mgr.getEvents(companyCalendars.ToArray, startYear, endYear, True, False, False, False, True, True, True) 'getEvents
            If eventList.Length > 0 Then
                ' The temp table exists only on the session that created it, so the connection is
                ' kept open until sptCalendarRollupUpdate has read the rows.
                d.AutoCloseConnection = False
                d.RemoveParameters()
                ' The WHERE 1 = 2 clause copies the column layout of tCalendarRollup and an
                ' integer AllDayEvent column into an empty temp table.
                d.ExecNonQuery(CommandType.Text, "SELECT CMFolderKey, ScheduleDate, ClientKey, ProjectKey, GLCompanyKey, Hours, 0 AS AllDayEvent INTO #tCalendarRollup FROM tCalendarRollup (nolock) WHERE 1 = 2")
                Dim listCalendarRollup As ArrayList = New ArrayList
                Dim folderKey As Long
                For Each folderObj As ASObject In eventList
                    folderKey = u.OverrideBlank(folderObj("folderKey"), 0)
                    Dim eventArray As Array = folderObj.Item("events")
                    If Not eventArray Is Nothing Then
                        For Each eventData As ASObject In eventArray
                            Dim ed As ASObject = eventData("data")
                            If Not ed Is Nothing Then
                                'ignore public events that are not vacations
                                If u.OverrideBlank(ed.Item("IsPublicEvent"), 0) = 1 And u.OverrideBlank(ed.Item("IsVacation"), 0) = 0 Then
                                    Continue For
                                End If
                                Dim clientKey As Long
                                Dim projectKey As Long
                                Dim glCompanyKey As Long
                                Dim eventStart As Date
                                Dim eventDate As Date
                                Dim eventEnd As Date
                                Dim AllDayEvent As Int16
                                clientKey = u.OverrideBlank(ed.Item("ClientKey"), 0)
                                projectKey = u.OverrideBlank(ed.Item("ProjectKey"), 0)
                                glCompanyKey = u.OverrideBlank(ed.Item("GLCompanyKey"), 0)
                                eventStart = CType(ed.Item("EventStart"), Date)
                                eventEnd = CType(ed.Item("EventEnd"), Date)
                                AllDayEvent = u.OverrideBlank(ed.Item("AllDayEvent"), 0)
                                ' Same noon shifts as the cache rows, plus a clamp so an all-day
                                ' event always yields at least one day.
                                If AllDayEvent = 1 Then
                                    If Hour(eventStart) > 12 Then
                                        eventStart = DateAdd(DateInterval.Day, 1, eventStart)
                                    End If
                                    If Hour(eventEnd) < 12 Then
                                        eventEnd = DateAdd(DateInterval.Day, -1, eventEnd)
                                    End If
                                    If eventEnd < eventStart Then eventEnd = eventStart
                                End If
                                eventDate = eventStart
                                ' Emits one rollup row per date. For example, 10:00 on day one to
                                ' 14:00 on day three gives 14, 24 and 14 hours: after the first
                                ' pass eventDate is reset to midnight, and the last date counts up
                                ' to the end time. A 09:00 to 11:30 event gives one row of 2.5
                                ' hours.
                                While eventDate <= eventEnd
                                    'add record(s) for each day in event including the first and last day
                                    Dim fieldList As ASObject = New ASObject()
                                    fieldList("CMFolderKey") = folderKey
                                    fieldList("ScheduleDate") = CType(u.ShortDate(eventDate, "MM/dd/yy"), Date)
                                    fieldList("ClientKey") = clientKey
                                    fieldList("ProjectKey") = projectKey
                                    fieldList("GLCompanyKey") = glCompanyKey
                                    If AllDayEvent = 1 Then
                                        fieldList("AllDayEvent") = 1 'make all hours user has set on the client
                                    Else
                                        fieldList("AllDayEvent") = 0
                                        If eventStart < eventDate Then eventDate = New Date(eventDate.Year, eventDate.Month, eventDate.Day, 0, 0, 0)
                                        If eventDate.AddDays(1) > eventEnd Then 'add the partial day up to the end of the event
                                            If eventStart < eventDate Then
                                                eventDate = New Date(eventDate.Year, eventDate.Month, eventDate.Day, 0, 0, 0)
                                                fieldList("Hours") = u.Round(DateDiff(DateInterval.Minute, eventDate, eventEnd) / 60, 2)
                                            Else
                                                fieldList("Hours") = u.Round(DateDiff(DateInterval.Minute, eventDate, eventEnd) / 60, 2)
                                            End If
                                        Else 'add the rest of the day
                                            Dim nextDay As DateTime
                                            nextDay = New Date(eventDate.Year, eventDate.Month, eventDate.Day, 0, 0, 0).AddDays(1)
                                            fieldList("Hours") = u.Round(DateDiff(DateInterval.Minute, eventDate, nextDay) / 60, 2)
                                        End If
                                    End If
                                    listCalendarRollup.Add(fieldList)
                                    eventDate = eventDate.AddDays(1)
                                End While
                            End If
                        Next
                    End If

                Next
                d.RemoveParameters()
                ' Rows are loaded into the temp table; sptCalendarRollupUpdate then applies them
                ' for the given date range.
                d.bulkCopyFromArray(listCalendarRollup.ToArray, "#tCalendarRollup", "")
                d.RemoveParameters()
                d.AddParameter("@StartDate", startYear)
                d.AddParameter("@EndDate", endYear)
                d.ExecNonQuery("sptCalendarRollupUpdate")
                d.AutoCloseConnection = True
            End If

        Catch ex As Exception
            LogMessage("Error building calendar rollup:" & ex.Message & ";" & ex.StackTrace)
            Try
                d.AutoCloseConnection = True
                d.RemoveParameters()
                ' Dropping the temp table keeps a later SELECT INTO on the same session from
                ' failing because the table already exists. Errors from this cleanup are ignored.
                d.ExecNonQuery(CommandType.Text, "IF OBJECT_ID('tempdb..#tCalendarRollup') IS NOT NULL DROP TABLE #tCalendarRollup")
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Merges a partial rebuild into the stored company cache. Old rows whose folder is a key in
    ''' folderUpdateList are dropped and counted, and new rows are added only for those same
    ''' folders. The caller's robj entries are changed in place. For example, 10 cached rows with 4
    ''' in F7 plus 3 fresh F7 rows give 9 rows: startingEvents 10, minorUpdateEvents 3, removedCount
    ''' 4 and addedCount 3.
    ''' </summary>
    Private Function mingleNewData(companyKey As Long, folderUpdateList As ASObject, calTable As DataTable) As MinorUpdate
        Dim updateInfo As New MinorUpdate
        updateInfo.startingEvents = -1
        updateInfo.minorUpdateEvents = -1
        Dim newData As New ArrayList
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", companyKey)
        Dim arrOldData As Array
        Dim drBothData As DataRow = d.ExecuteDataRow("sptBlockoutCacheGetForCompany")

        If Not drBothData Is Nothing Then
            Dim AllBlockout As String = u.OverrideNull(drBothData("AllBlockout"))
            If AllBlockout.Length > 0 Then
                Dim jsonSerializer As New WJsonSerializer
                arrOldData = jsonSerializer.DeserializeArray(AllBlockout)
            End If
        End If
        If arrOldData Is Nothing Then
            ' With no stored cache, the merge starts from an empty array, so startingEvents is 0.
            arrOldData = New ArrayList().ToArray()
        End If
        Dim folderKey As Long
        updateInfo.startingEvents = arrOldData.Length
        For Each oldEvent As ASObject In arrOldData
            folderKey = u.OverrideBlank(oldEvent.Item("FolderKey"), 0)
            If folderUpdateList.Item("F" & folderKey.ToString) Is Nothing Then
                newData.Add(oldEvent)
            Else
                'add to deleted counter for this folder
                If folderUpdateList.Item("F" & folderKey.ToString).Item("removedCount") Is Nothing Then
                    folderUpdateList.Item("F" & folderKey.ToString).Item("removedCount") = 0
                End If
                folderUpdateList.Item("F" & folderKey.ToString).Item("removedCount") = folderUpdateList.Item("F" & folderKey.ToString).Item("removedCount") + 1
            End If
        Next
        Dim arrNewData As Array = u.getArrayFromDataTable(calTable)
        If Not arrNewData Is Nothing Then
            updateInfo.minorUpdateEvents = arrNewData.Length
            For Each newEvent As ASObject In arrNewData
                'we can add all of the new events to the mix
                'we already deleted the data from these folder areas above
                folderKey = u.OverrideBlank(newEvent.Item("FolderKey"), 0)
                ' Fresh rows from folders not in the update list are left out of the merged
                ' result.
                If Not folderUpdateList.Item("F" & folderKey.ToString) Is Nothing Then
                    newData.Add(newEvent)
                    'add to added counter for this folder
                    If folderUpdateList.Item("F" & folderKey.ToString).Item("addedCount") Is Nothing Then
                        folderUpdateList.Item("F" & folderKey.ToString).Item("addedCount") = 0
                    End If
                    folderUpdateList.Item("F" & folderKey.ToString).Item("addedCount") = folderUpdateList.Item("F" & folderKey.ToString).Item("addedCount") + 1
                End If
            Next
        End If
        updateInfo.arrEvents = newData.ToArray
        Return updateInfo
    End Function

    ''' <summary>
    ''' Builds yyyyMMdd text by zero-padding month and day to two digits. For example, month 3 and
    ''' day 7 become "03" and "07" after the year digits.
    ''' </summary>
    Public Function getDayFormat(dte As Date) As String
        Dim sTemp As String = ""
        Dim sTemp2 As String = ""
        sTemp = dte.Year
        sTemp2 = dte.Month
        If Len(sTemp2) = 1 Then sTemp2 = "0" & sTemp2
        sTemp = sTemp & sTemp2
        sTemp2 = dte.Day
        If Len(sTemp2) = 1 Then sTemp2 = "0" & sTemp2
        sTemp = sTemp & sTemp2
        Return sTemp
    End Function

    ''' <summary>
    ''' Reads the saved cache back and returns only rows with UserKey 0 or below, which are the
    ''' office and company rows. cacheStatus comes from the stored procedure's return value, and
    ''' rows are only built when it is -1 or higher. Any exception sets ErrorOccurred. blockoutCache
    ''' stays unset when the data is empty or cannot be read.
    ''' </summary>
    Public Function getBlockoutOnScheduleAll(companyKey As Long, Optional application As String = "Not specified", Optional officeKey As Long = 0) As BlockoutDays

        Dim dtBlockout As New DataTable
        Dim drBlockout As DataRow
        Dim projectKey As Long
        Dim projectTaskKey As Long
        With dtBlockout.Columns
            .Add("CalendarDate", Type.GetType("System.String"))
            .Add("UserKey", Type.GetType("System.Int64"))
            .Add("Subject", Type.GetType("System.String"))
            .Add("EventStart", Type.GetType("System.DateTime"))
            .Add("EventEnd", Type.GetType("System.DateTime"))
            .Add("TimeZoneIndex", Type.GetType("System.Int64"))
            .Add("AllDayEvent", Type.GetType("System.Int64"))
            .Add("CalendarKey", Type.GetType("System.Int64"))
            .Add("CompanyKey", Type.GetType("System.Int64"))
            .Add("OfficeKey", Type.GetType("System.Int64"))
            .Add("ProjectKey", Type.GetType("System.Int64"))
            .Add("ProjectTaskKey", Type.GetType("System.Int64"))
        End With
        Dim ret As New BlockoutDays
        Try
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            ' A positive officeKey asks for the combined data, otherwise only the company slice is
            ' requested.
            d.AddParameter("@CompanyOnly", IIf(officeKey > 0, 0, 1))
            d.AddParameter("@Application", "TM:" & u.OverrideBlank(CType(application, Object)))
            Dim drInfo = d.ExecuteDataRow("sptBlockoutCacheGet")
            ret.cacheStatus = d.ReturnValue
            If ret.cacheStatus >= -1 And Not drInfo Is Nothing Then
                Dim BlockOutData As String = u.OverrideNull(drInfo("BlockoutData"))
                If BlockOutData.Length > 0 Then
                    Dim jsonSerializer As New WJsonSerializer
                    Dim arrBlockout As Array
                    arrBlockout = jsonSerializer.DeserializeArray(BlockOutData)
                    Dim userKey As Long
                    Dim blockoutOfficeKey As Long
                    If Not arrBlockout Is Nothing Then
                        For Each blockout As ASObject In arrBlockout
                            userKey = u.OverrideBlank(blockout("UserKey"), 0)
                            blockoutOfficeKey = u.OverrideBlank(blockout("OfficeKey"), 0)
                            projectKey = u.OverrideBlank(blockout("ProjectKey"), 0)
                            projectTaskKey = u.OverrideBlank(blockout("ProjectTaskKey"), 0)
                            If userKey <= 0 Then
                                ' Rows with UserKey 0 or -1 always pass. Other negative keys, such
                                ' as the -2 office rows, pass when no office was asked for or when
                                ' their OfficeKey matches. For example, with officeKey 5, a -2 row
                                ' for office 8 is skipped.
                                If userKey = 0 Or userKey = -1 Or officeKey = 0 Or blockoutOfficeKey = officeKey Then 'this is an Office schedule event
                                    drBlockout = dtBlockout.NewRow()
                                    drBlockout("CalendarDate") = u.OverrideBlank(blockout("CalendarDate"))
                                    drBlockout("UserKey") = userKey
                                    drBlockout("Subject") = u.OverrideBlank(blockout("Subject"))
                                    drBlockout("EventStart") = blockout("EventStart")
                                    drBlockout("EventEnd") = blockout("EventEnd")
                                    drBlockout("TimeZoneIndex") = u.OverrideBlank(blockout("TimeZoneIndex"), 35)
                                    drBlockout("AllDayEvent") = u.OverrideBlank(blockout("AllDayEvent"), 0)
                                    drBlockout("CalendarKey") = u.OverrideBlank(blockout("CalendarKey"), 0)
                                    drBlockout("CompanyKey") = companyKey
                                    drBlockout("OfficeKey") = blockoutOfficeKey
                                    drBlockout("ProjectKey") = projectKey
                                    drBlockout("ProjectTaskKey") = projectTaskKey
                                    dtBlockout.Rows.Add(drBlockout)
                                End If
                            End If
                        Next
                        ' Set as soon as the array is read, so it can be an empty table when no
                        ' row matched.
                        ret.blockoutCache = dtBlockout
                    End If
                End If
            End If
        Catch ex As Exception
            ret.cacheStatus = BlockoutDays.BlockoutCacheStatus.ErrorOccurred
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Refreshes each pulled calendar feed the stored procedure returns. Rows without a positive
    ''' folder key are skipped, and each valid row gets its own CalendarManager on the shared DAL.
    ''' Any exception stops the remaining rows and is only logged.
    ''' </summary>
    Public Sub processPullCalendars()
        Try
            Dim dtItems As DataTable
            Dim folderKey As Long
            d.RemoveParameters()
            dtItems = d.ExecuteDataTable("sptPullCalendarFeedGetNextItems")
            If d.Populated Then
                For Each dr As DataRow In dtItems.Rows
                    folderKey = u.OverrideNull(dr("CMFolderKey"), 0)
                    If folderKey > 0 Then
                        Dim mgr As New CalendarManager(d, TMSettings)
                        mgr.companyKey = u.OverrideNull(dr("CompanyKey"), 0)
                        mgr.getPullCalendar(folderKey, False, False)
                    End If
                Next
            End If
        Catch ex As Exception
            LogMessage("Error processing pull calendars: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a line to MessagesApiWebHooks.txt in the application folder. This happens only when
    ''' AllLogging.txt exists there, when ForceWrite is set, or when the logging setting is on. Or
    ''' does not short-circuit, so the file check runs on every call. Write errors are absorbed so
    ''' logging never breaks the caller.
    ''' </summary>
    Public Sub LogMessage(sMessage As String, Optional ForceWrite As Boolean = False)
        Try
            If u.FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Or ForceWrite Or TMSettings.loggingActive Then
                Dim writer As New System.IO.StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesApiWebHooks.txt", True)

                writer.WriteLine(sMessage)
                writer.Close()
                writer = Nothing
            End If
        Catch ex As Exception
            '-- No reason to throw an error, we just won't write to the log
        End Try
    End Sub

End Class
End Namespace
