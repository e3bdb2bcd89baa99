' Serves calendar data to a mobile client: it lists the calendars a user may show, fetches the
' events in a date window, expands recurring events into occurrences, describes recurrence rules
' in English, classifies them for the mobile editor, and converts times between UTC and a user's
' Windows time zone. Each request is built on ro with clearParams and addParam and handed to a
' CalendarManager. The returned tables are reshaped into ASObject hashtables. A caller constructs
' the class and then calls setD before any method that reaches calMgr or d, because only setD
' creates them. ro is cleared and refilled inside each call, so overlapping calls on one instance
' would mix their parameters.
Imports System
Imports System.Collections
Imports System.Globalization
Imports com.TheSilentGroup.Fluorine
Imports WelneLio.Support.CalendarHelper

Namespace Support
Public Class MobileCalendarManager
	Dim u As Utilities = New Utilities
	''' <summary>
	''' Both keys come from the constructor. userKey is also compared with each event's OrganizerKey
	''' to decide whether a private event is masked, and companyKey becomes a new event's CompanyKey
	''' in getMeetingDetails.
	''' </summary>
	Dim companyKey As Long
	Dim userKey As Long
	''' <summary>
	''' Windows time zone index of the viewing user, used as a key into tzs. Every UTC conversion in
	''' getEvents, getEvent and setDBStartEnd uses it.
	''' </summary>
	Dim timeZoneIndex As Long
	''' <summary>
	''' Locale identifier given to CultureInfo in formatTimeDisplay to pick the short time pattern
	''' when military time is off.
	''' </summary>
	Dim cultureIndex As Integer
	Dim useMilitaryTime As Boolean
	''' <summary>
	''' Folder colors as pipe-separated folderKey*color pairs, parsed again on each getFolderColor
	''' call; an empty string means no folder has a chosen color.
	''' </summary>
	Dim folderColorSessionVals As String = ""
	Dim userDefaultCalendarColor As String = ""
	Dim loggingApplication As String = ""
	''' <summary>
	''' The constructor sets this to SEND_NOTIFICATIONS_NEVER, and getEvents and getEvent copy it
	''' into every returned event's SendNotification field.
	''' </summary>
	Dim sendNotification As Integer = 0		'This Is an App settings version of the TM session SendNotifications Setting
	''' <summary>
	''' Created only by setD, so it is Nothing until setD has run.
	''' </summary>
	Dim calMgr As CalendarManager
	Dim ro As RemoteObjectRequest
	''' <summary>
	''' Each flag defaults to True and is sent as a parameter by getAvailableCalendarList. A caller
	''' that wants a narrower list changes the flag after construction and before that call.
	''' </summary>
	Public includePublicCalendars As Boolean = True			'Override variables (not sent in from Mobile app)
	Public includePublicBlockoutAttendeeCalendars As Boolean = True			'Override variables (not sent in from Mobile app)
	Public includePersonalCalendars As Boolean = True		'Override variables (not sent in from Mobile app)
	Dim d As DAL
	''' <summary>
	''' Maps a time zone index to a Win32TimeZone and is read by the four time zone helpers. An
	''' index missing from it makes them fall back instead of failing.
	''' </summary>
	Dim tzs As Hashtable			'System Timezone objects

	''' <summary>
	''' Compared against the lowercased Section of each calendar row in getAvailableCalendarList,
	''' where only the my calendars value changes the color rule.
	''' </summary>
	Public Const FOLDER_TYPE_MY_CALENDARS As String = "my calendars"
	Public Const FOLDER_TYPE_OTHER_PEOPLE As String = "other people"
	Public Const FOLDER_TYPE_RESOURCES As String = "resources"
	Public Const FOLDER_TYPE_PUBLIC_CALENDARS As String = "public calendars"
	Public Const FOLDER_NODE_TYPE_EVENT_FOLDER As Short = 0
	Public Const FOLDER_NODE_TYPE_ACTIVITY_FOLDER As Short = 1
	Public Const FOLDER_NODE_TYPE_RESOURCE_FOLDER As Short = 2
	Public Const FOLDER_NODE_TYPE_PUBLIC_FOLDER As Short = 3
	Public Const FOLDER_NODE_TYPE_TASK_FOLDER As Short = 4
	Public Const FOLDER_NODE_TYPE_FORM_FOLDER As Short = 5
	Public Const FOLDER_NODE_TYPE_TIME_FOLDER As Short = 6
	Public Const FOLDER_NODE_TYPE_HEADERS As Short = 100
	Public Const FOLDER_NODE_TYPE_MY_CALENDAR_HEADER As Short = 101
	Public Const FOLDER_NODE_TYPE_OTHER_PEOPLE_HEADER As Short = 102
	Public Const FOLDER_NODE_TYPE_OTHER_PEOPLE_GROUP As Short = 103
	Public Const FOLDER_NODE_TYPE_OTHER_PEOPLE_NAME As Short = 104
	Public Const FOLDER_NODE_TYPE_RESOURCE_HEADER As Short = 105
	Public Const FOLDER_NODE_TYPE_PUBLIC_HEADER As Short = 106
	Public Const SESSION_PROPERTY_CALENDAR_COLOR As String = "CalendarColors"
	Public Const SESSION_PROPERTY_CALENDAR_VIEW As String = "MobileCalendarView"
	Public Const SESSION_PROPERTY_SEND_NOTIFICATIONS As String = "SendNotifications"
	Public Const DEFAULT_CALENDAR_COLOR As String = "#dbedf5"
	''' <summary>
	''' Freq values read from event data. WEEKDAY, MONTHLYSPECIAL and CUSTOM are never read from
	''' Freq here; getMobileRecurrenceSetting only produces them as labels for the mobile editor.
	''' </summary>
	Public Const FREQ_DAILY As String = "DAILY"
	Public Const FREQ_WEEKLY As String = "WEEKLY"
	Public Const FREQ_MONTHLY As String = "MONTHLY"
	Public Const FREQ_YEARLY As String = "YEARLY"
	Public Const FREQ_WEEKDAY As String = "WEEKDAY"
	Public Const FREQ_MONTHLY_SPECIAL As String = "MONTHLYSPECIAL"
	Public Const FREQ_CUSTOM As String = "CUSTOM"
	''' <summary>
	''' BySetPos values naming the week within the month. WEEK_LAST is -1, so any test of BySetPos
	''' &gt; 0 leaves it out.
	''' </summary>
	Public Const WEEK_FIRST As Integer = 1
	Public Const WEEK_SECOND As Integer = 2
	Public Const WEEK_THIRD As Integer = 3
	Public Const WEEK_FOURTH As Integer = 4
	Public Const WEEK_LAST As Integer = -1
	''' <summary>
	''' DaysOption values, as set by setDaysOption: one per day from Sunday (1) to Saturday (7),
	''' then 8 for all five weekdays and 9 for the weekend pair.
	''' </summary>
	Public Const DAYS_OPTION_SUNDAY As Integer = 1
	Public Const DAYS_OPTION_MONDAY As Integer = 2
	Public Const DAYS_OPTION_TUESDAY As Integer = 3
	Public Const DAYS_OPTION_WEDNESDAY As Integer = 4
	Public Const DAYS_OPTION_THURSDAY As Integer = 5
	Public Const DAYS_OPTION_FRIDAY As Integer = 6
	Public Const DAYS_OPTION_SATURDAY As Integer = 7
	Public Const DAYS_OPTION_WEEKDAY As Integer = 8
	Public Const DAYS_OPTION_WEEKEND_DAY As Integer = 9
	''' <summary>
	''' Pattern selectors that setupRecurrence writes into event data. DayPattern, MonthPattern and
	''' YearPattern each choose between a fixed-number rule and a weekday-based rule.
	''' </summary>
	Public Const DAILY_DAY_PATTERN_DAY_NUMBER As Integer = 0
	Public Const DAILY_DAY_PATTERN_WEEK_DAY As Integer = 1
	Public Const MONTHLY_MONTH_PATTERN_DAY As Integer = 0
	Public Const MONTHLY_MONTH_PATTERN_WEEK As Integer = 1
	Public Const YEARLY_YEAR_PATTERN_DATE As Integer = 0
	Public Const YEARLY_YEAR_PATTERN_WEEK As Integer = 1
	''' <summary>
	''' RecurringEndType values. setupRecurrence matches them as exact strings, so the stored text
	''' must equal these spellings.
	''' </summary>
	Public Const END_TYPE_NO_END_DATE As String = "NoEndDate"
	Public Const END_TYPE_OCCURRENCE As String = "Occurence"
	Public Const END_TYPE_DATE As String = "Date"
	''' <summary>
	''' Attendee status values. getEvents hides rows whose AttendeeStatus is 3, and
	''' clearAttendeeSentFlags rewrites 2 and 3 to 1, using the same numbers as literals.
	''' </summary>
	Public Const RESPONSE_TENTATIVE As Integer = 1
	Public Const RESPONSE_WILL_ATTEND As Integer = 2
	Public Const RESPONSE_CANNOT_ATTEND As Integer = 3
	''' <summary>
	''' ShowTimeAs values; getMeetingDetails gives a new event 3, the busy setting.
	''' </summary>
	Public Const SHOW_TIME_AS_FREE As Integer = 1
	Public Const SHOW_TIME_AS_TENTATIVE As Integer = 2
	Public Const SHOW_TIME_AS_BUSY As Integer = 3
	Public Const SHOW_TIME_AS_OUT_OF_OFFICE As Integer = 4
	''' <summary>
	''' Notification modes; only NEVER is ever assigned in this class.
	''' </summary>
	Public Const SEND_NOTIFICATIONS_ALWAYS As Integer = 0
	Public Const SEND_NOTIFICATIONS_ASK As Integer = 1
	Public Const SEND_NOTIFICATIONS_NEVER As Integer = 2
	
	''' <summary>
	''' Must run after the constructor and before any data call. It stores d and builds the
	''' CalendarManager from d and TMSettings, and every fetch method uses that CalendarManager.
	''' </summary>
	Sub setD(ByVal d As DAL, ByVal TMSettings As Config)
		Me.d = d
		calMgr = New CalendarManager(d, TMSettings)
	End Sub

	''' <summary>
	''' Stores the settings and builds ro from the company and user keys. An empty
	''' loggingApplication throws. A timeZoneIndex of 0 is replaced by the SystemTimeZoneIndex app
	''' setting, with 35 passed to OverrideBlank alongside it.
	''' </summary>
	Sub New(ByVal companyKey As Long, ByVal userKey As Long, ByVal loggingApplication As String, ByVal tzs As Hashtable, Optional ByVal timeZoneIndex As Long = 0, Optional ByVal cultureIndex As Integer = 1033, Optional ByVal useMilitaryTime As Boolean = False, Optional ByVal folderColorSessionVals As String = "", Optional ByVal userDefaultCalendarColor As String = "")
		Me.companyKey = companyKey
		Me.userKey = userKey
		Me.cultureIndex = cultureIndex
		Me.useMilitaryTime = useMilitaryTime
		Me.folderColorSessionVals = folderColorSessionVals
		Me.userDefaultCalendarColor = userDefaultCalendarColor
		Me.tzs = tzs
		If u.OverrideBlank(loggingApplication).Length = 0 Then Throw New Exception("loggingApplication variable not set for MobileCalendarManager class")
		Me.loggingApplication = loggingApplication
		If timeZoneIndex = 0 Then
			timeZoneIndex = u.OverrideBlank(Of Long)(u.GetAppSetting("SystemTimeZoneIndex"), 35, "")
		End If
		Me.timeZoneIndex = timeZoneIndex
		sendNotification = SEND_NOTIFICATIONS_NEVER
		ro = New RemoteObjectRequest(companyKey, userKey)
	End Sub
	''' <summary>
	''' Asks CalendarManager for the calendars the user may display, then sets a color on each row.
	''' entity and entityKey are sent only when given (non-empty, positive), groupBy is fixed at 0,
	''' and the four inclusion flags go through BoolToDB. An error in the response yields an empty
	''' array rather than an exception.
	''' </summary>
	Function getAvailableCalendarList(Optional ByVal includeOtherUserCalendars As Boolean = True, Optional ByVal entity As String = "", Optional ByVal entityKey As Long = 0) As Array
		Dim dto As ASObject
		Dim arr As Array
		Dim calendar As ASObject
		Dim folderKey As Long
		Dim section As String
		Dim defaultColor As String
		Dim sectionColor As String
		Dim folderColor As String
		
		ro.clearParams()
		If entity.Length > 0 Then ro.addParam("entity", entity)
		If entityKey > 0 Then ro.addParam("entityKey", entityKey)
		ro.addParam("groupBy", 0)
		ro.addParam("includeOtherUserCalendars", u.BoolToDB(includeOtherUserCalendars))
		ro.addParam("includePersonalCalendars", u.BoolToDB(includePersonalCalendars))
		ro.addParam("includePublicCalendars", u.BoolToDB(includePublicCalendars))
		ro.addParam("includePublicBlockoutAttendeeCalendars", u.BoolToDB(includePublicBlockoutAttendeeCalendars))
		dto = calMgr.getAvailableCalendarList(ro)
		If ro.responseErrorsExist(dto) Then Return New ArrayList().ToArray
		arr = ro.getArrayFromDataTable(ro.getDataTable(dto, "table"))
		'Mobile app doesn't pay attention to user color selections for other folder types. They have a default color and that is it.
		'Only the MyCalendars section allows the user the ability to set a folder color choice and have that carry over to Mobile/Tablet
		defaultColor = userDefaultCalendarColor
		' Color precedence under my calendars is the user's chosen folder color, then
		' userDefaultCalendarColor, then the color the row came with. Elsewhere it is the folder
		' color, then the row's color. Example: folder 7 under my calendars, with no entry in
		' folderColorSessionVals and a default of teal, gets teal. The result is written under the
		' lowercase key color, while the row's own color is read from Color.
		For Each calendar In arr
			folderKey = u.OverrideBlank(Of Long)(CType(calendar, Hashtable)("CMFolderKey"), 0, "")
			section = u.OverrideBlank(CType(calendar, Hashtable)("Section"))
			sectionColor = u.OverrideBlank(CType(calendar, Hashtable)("Color"))	'Default color for the section that was already assigned to the calendar row
			folderColor = getFolderColor(folderKey, "")
			Select Case section.ToLower
				Case FOLDER_TYPE_MY_CALENDARS
					CType(calendar, Hashtable)("color") = IIf(folderColor <> "", folderColor, IIf(defaultColor <> "", defaultColor, sectionColor))		'pass in the section color to return
				Case Else
					CType(calendar, Hashtable)("color") = IIf(folderColor <> "", folderColor, sectionColor)
			End Select
		Next
		Return arr
	End Function
	''' <summary>
	''' Looks up folderKey in folderColorSessionVals, a string of segments such as 12*red|15*, and
	''' the first segment whose key matches decides. That segment returns its color, or defaultColor
	''' when the color part is blank. With that string, key 12 gives red, key 15 gives defaultColor,
	''' and key 20, found nowhere, also gives defaultColor. An empty string returns defaultColor at
	''' once, without splitting.
	''' </summary>
	Function getFolderColor(ByVal folderKey As Long, Optional ByVal defaultColor As String = "") As String
		Dim s() As String
		Dim a As Array
		Dim i As Integer
		Dim f As Long
		Dim v As String
		
		If folderColorSessionVals.Length = 0 Then Return defaultColor
		s = folderColorSessionVals.Split("|"c)
		For i = 0 To s.Length - 1
			f = 0
			If u.OverrideBlank(s(i)).Length > 0 Then
				' Only a segment with exactly one asterisk yields a key and a color.
				a = s(i).Split("*"c)
				If a.Length = 2 Then
					f = u.OverrideBlank(Of Long)(a(0), 0, "")
					v = u.OverrideBlank(a(1))
				End If
			End If
			If f = folderKey Then
				If v.Length > 0 Then Return v
				Return defaultColor
			End If
		Next
		Return defaultColor
	End Function
	''' <summary>
	''' Returns one entry per display calendar that has at least one visible event, each holding
	''' folder details and an events array. The window is converted to UTC before the request, and
	''' the event rows come back per folder as Cal_ tables. Recurring masters are expanded into
	''' occurrences from tCalendarCache or from Recurrence. Every kept event is converted back to
	''' local time, labelled, permission-checked and masked where private. A response error gives an
	''' empty array.
	''' </summary>
	Function getEvents(ByVal displayCalendars As Array, ByVal startDate As Date, ByVal endDate As Date, Optional ByVal createRecurringEvents As Boolean = True, Optional ByVal includeAddresses As Boolean = False, Optional ByVal includeWillNotAttend As Boolean = False, Optional ByVal checkDisplayCalendarSecurity As Boolean = True, Optional ByVal blockOutOnly As Boolean = False, Optional allowPartialDayBlockouts As Boolean = False, Optional useOrganizerTimeZoneIndexForAllDay As Boolean = False) As Array
		Dim accumCalArray As New ArrayList
		Dim folderCalArray As New ArrayList
		Dim dto, dtoData, dtoCalendar As ASObject
		Dim dataTable As DataTable
		Dim dataView As DataView
		Dim folderKey As Long
		Dim calendarKey As Long
		Dim canView As Boolean
		Dim eventTimeZoneIndex As Long
		Dim recurring As Recurrence
		Dim dvRecurringAndModified As DataView
		Dim arr As Array
		Dim dtCache As DataTable
		Dim arrCache As Array
		
		' The dates arrive in the user's local time. The request, the cache query and the overlap
		' test below all compare them with stored UTC times, so these conversions must come first.
		startDate = toUTCTime(startDate, timeZoneIndex)
		endDate = toUTCTime(endDate, timeZoneIndex)
		ro.clearParams()
		ro.addParam("displayCalendars", displayCalendars)
		ro.addParam("startDate", startDate)
		ro.addParam("endDate", endDate)
		ro.addParam("includeAddresses", includeAddresses)
		ro.addParam("blockOutOnly", blockOutOnly)
		ro.addParam("allowPartialDayBlockouts", allowPartialDayBlockouts)
		dto = calMgr.getEvents(ro)
		If ro.responseErrorsExist(dto) Then Return folderCalArray.ToArray
		' AutoCloseConnection stays False for the whole loop and is restored in Finally even if an
		' exception escapes. SQL Server #-tables last only as long as the session that made them,
		' and every folder reuses the same ones.
		d.AutoCloseConnection = False
		Try
		d.RemoveParameters()
		' Scratch tables reused for every folder, each emptied with DELETE before reuse.
		' #CacheLookup holds the keys of recurring masters. #CalendarCache takes the
		' tCalendarCache columns, and WHERE 1 = 2 copies the structure without rows. #Modified
		' holds the modified occurrences.
		d.ExecNonQuery(CommandType.Text, "CREATE TABLE #CacheLookup (CalendarKey int NULL)")
		d.ExecNonQuery(CommandType.Text, "SELECT * INTO #CalendarCache FROM tCalendarCache (nolock) WHERE 1 = 2")
		d.ExecNonQuery(CommandType.Text, "CREATE NONCLUSTERED INDEX IX_Cache ON #CalendarCache (CalendarKey)")
		d.ExecNonQuery(CommandType.Text, "CREATE TABLE #Modified (ParentKey int NULL, OriginalStart smalldatetime NULL)")
		d.ExecNonQuery(CommandType.Text, "CREATE NONCLUSTERED INDEX IX_Modified ON #Modified (ParentKey)")
		' dtoCalendar is reassigned inside this loop for each outgoing event. That does not
		' disturb the enumeration, and folderKey and dtoData have already captured this folder's
		' values.
		For Each dtoCalendar In displayCalendars
			folderCalArray.Clear()
			folderKey = u.OverrideBlank(Of Long)(CType(dtoCalendar, Hashtable)("folderKey"), 0, "")
			dtoData = New ASObject
			CType(dtoData, Hashtable)("folderKey") = folderKey
			' Folder details are copied only when the display entry carries a data object; without
			' one, the folder entry holds just folderKey.
			If CType(dtoCalendar, Hashtable)("data") IsNot Nothing Then
				CType(dtoData, Hashtable)("folderName") = u.OverrideBlank(CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("FolderName"))
				CType(dtoData, Hashtable)("section") = u.OverrideBlank(CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("Section"))
				CType(dtoData, Hashtable)("userKey") = u.OverrideBlank(Of Long)(CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("UserKey"), 0, "")
				CType(dtoData, Hashtable)("userName") = u.OverrideBlank(CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("UserName"))
				CType(dtoData, Hashtable)("blockoutAttendees") = u.OverrideBlank(Of Long)(CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("BlockoutAttendees"), 0, "")
			End If
			' The response holds one table per folder, named Cal_ plus the key, so folder 42 reads
			' Cal_42. A missing table leaves this folder with no events, and the folder is then
			' dropped from the result.
			dataTable = ro.getDataTable(dto, "Cal_" & folderKey)
			If dataTable IsNot Nothing Then
				dataView = dataTable.DefaultView
				If dataView.Count > 0 Then
					'Check for recurring events
					Dim recurringEventExists As Boolean = False
					' Recurrence is given its own copy of the rows, so the RowFilter changes made
					' to dataView below do not alter the view it works from. cacheEvents is set
					' again before each expansion.
					recurring = New Recurrence(d, tzs)
					recurring.mobileCM = Me
					recurring.mdvEvents = dataView.Table.Copy.DefaultView
					recurring.mlTimeZoneIndex = timeZoneIndex
					recurring.cacheEvents = True
					' Recurring masters are rows flagged Recurring that have no parent, and their
					' keys seed the cache lookup. If there are none, dvRecurringAndModified is
					' never built and recurringEventExists stays False, so recurring rows take the
					' single-event path below.
					dataView.RowFilter = "Recurring = 1 AND ISNULL(ParentKey, 0) = 0"
					If dataView.Count > 0 Then
						recurringEventExists = True
						arr = u.getArrayFromDataTable(dataView.ToTable)
						d.RemoveParameters()
						d.ExecNonQuery(CommandType.Text, "DELETE #CacheLookup")
						d.bulkCopyFromArray(arr, "#CacheLookup", "")
						d.RemoveParameters()
						d.ExecNonQuery(CommandType.Text, "DELETE #CalendarCache")
						' Copies the cached occurrences of those masters whose start and end lie
						' wholly inside the UTC window. The dates are formatted with the invariant
						' culture, so the text does not depend on the thread's culture.
						d.ExecNonQuery(CommandType.Text, "INSERT #CalendarCache SELECT * FROM tCalendarCache (nolock) WHERE CalendarKey IN (SELECT CalendarKey FROM #CacheLookup) AND EventStart >= '" & startDate.ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture) & "' AND EventEnd <= '" & endDate.ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture) & "'")
						' This filter replaces the previous one, so it looks at every row again. A
						' modified occurrence carries its master's key in ParentKey and the date
						' it replaced in OriginalStart.
						dataView.RowFilter = "ParentKey > 0 AND OriginalStart IS NOT NULL"
						arrCache = u.getArrayFromDataTable(dataView.ToTable)
						d.RemoveParameters()
						d.ExecNonQuery(CommandType.Text, "DELETE #Modified")
						d.bulkCopyFromArray(arrCache, "#Modified", "")
						d.RemoveParameters()
						' Drops each cached occurrence of a master that falls on the same day as a
						' modified occurrence's OriginalStart, comparing both through
						' dbo.fFormatDateNoTime. The modified row is itself a row of this folder's
						' table, so the day is not shown twice.
						d.ExecNonQuery(CommandType.Text, "DELETE #CalendarCache FROM #Modified m WHERE #CalendarCache.CalendarKey = m.ParentKey AND dbo.fFormatDateNoTime(#CalendarCache.EventStart) = dbo.fFormatDateNoTime(m.OriginalStart)")
						d.RemoveParameters()
						' Sorted per master, so that a RowFilter on CalendarKey below can pull out
						' one master's occurrences.
						dvRecurringAndModified = d.ExecuteDataView(CommandType.Text, "SELECT DISTINCT CalendarKey, EventStart, EventEnd FROM #CalendarCache ORDER BY CalendarKey, EventStart")
					End If
					'Check criteria for all events
					dataView.RowFilter = ""	'Clear recurring event filter
					' Each row is handled inside its own Try. An exception on one row skips only
					' that row, and the folder keeps the rest.
					For Each dataRowView As DataRowView In dataView
						Try
							calendarKey = u.OverrideNull(Of Long)(dataRowView("CalendarKey"), 0)
							canView = False
							'Check attendee response
							If u.OverrideNull(Of Long)(dataRowView("AttendeeStatus"), 0) <> 3 Or includeWillNotAttend Then
								' All-day events take the organizer's zone from the row's
								' TimeZoneIndex, falling back to the user's zone.
								' eventTimeZoneIndex only matters below when
								' useOrganizerTimeZoneIndexForAllDay is set.
								If u.OverrideNull(Of Long)(dataRowView("AllDayEvent"), 0) = 1 Then
									'All day event.  Set the displayed time based on the organizer's timeZoneIndex
									eventTimeZoneIndex = u.OverrideNull(Of Long)(dataRowView("TimeZoneIndex"), timeZoneIndex)
								Else
									eventTimeZoneIndex = timeZoneIndex
								End If
								'Check Deleted flag
								If u.OverrideNull(Of Long)(dataRowView("Deleted"), 0) = 0 Then
									'Check permissions
									If blockOutOnly Or u.OverrideNull(dataRowView("CanView")) > 0 Or u.OverrideNull(dataRowView("CanEdit")) > 0 Then
										canView = True
									End If
								End If
							End If
							If canView Then
								' Recurring masters are expanded into occurrences only when
								' createRecurringEvents is set and a master was found above;
								' otherwise the row is handled as one event.
								If recurringEventExists And u.OverrideNull(Of Long)(dataRowView("Recurring"), 0) = 1 And createRecurringEvents Then
									dtCache = Nothing
									If IsDate(dataRowView("CacheStart")) And IsDate(dataRowView("CacheEnd")) Then
										' The cached occurrences are used only when the requested
										' window lies strictly inside the row's CacheStart to
										' CacheEnd span. A window that touches or passes either
										' edge falls through to Recurrence.
										If startDate > dataRowView("CacheStart") And endDate < dataRowView("CacheEnd") Then
											dvRecurringAndModified.RowFilter = "CalendarKey = " & calendarKey.ToString
											dtCache = dvRecurringAndModified.ToTable	'gets reset below each time so use existing table
										End If
									End If
									' The expansion range runs from two years and two months
									' before today to two years and two months after, widened when
									' the requested window reaches further. For a window ending
									' three years ahead, cacheEnd becomes the window's end.
									If dtCache Is Nothing Then
										recurring.cacheEvents = True
										Dim cacheStart, cacheEnd As Date
										cacheEnd = Today()
										cacheEnd = cacheEnd.AddYears(-2)
										cacheStart = cacheEnd.AddMonths(-2)
										cacheEnd = Today()
										cacheEnd = cacheEnd.AddYears(2)
										cacheEnd = cacheEnd.AddMonths(2)
										If startDate < cacheStart Then cacheStart = startDate
										If endDate > cacheEnd Then cacheEnd = endDate
										recurring.dteStartDate = cacheStart
										recurring.dteEndDate = cacheEnd
										recurring.GetEvents(dataRowView)
										dtCache = recurring.dtResult
									End If
									' Each occurrence becomes its own event entry built from the
									' master row. The occurrence's stored UTC times are kept in
									' DBEventStart and DBEventEnd, and the displayed times are
									' converted to local.
									For Each dataRow As DataRow In dtCache.Rows
										dtoCalendar = New ASObject
										CType(dtoCalendar, Hashtable)("calendarKey") = calendarKey
										CType(dtoCalendar, Hashtable)("folderKey") = folderKey
										CType(dtoCalendar, Hashtable)("data") = ro.buildASObjectFromDataRow(dataRowView.Row)
										With CType(CType(dtoCalendar, Hashtable)("data"), ASObject)
											CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("DBEventStart") = dataRow("EventStart")		'So we can write back the correct DB time
											CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("DBEventEnd") = dataRow("EventEnd")
											'For relationship integration
											If useOrganizerTimeZoneIndexForAllDay = True And u.OverrideNull(Of Long)(dataRowView("AllDayEvent"), 0) = 1 Then 'translate to organizer timezone
												CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("EventStart") = toLocalTime(dataRow("EventStart"), eventTimeZoneIndex)
												CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("EventEnd") = toLocalTime(dataRow("EventEnd"), eventTimeZoneIndex)
											Else 	'translate to desired timezone
												CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("EventStart") = toLocalTime(dataRow("EventStart"), timeZoneIndex)
												CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("EventEnd") = toLocalTime(dataRow("EventEnd"), timeZoneIndex)
											End If
											CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("RecurringEventStart") = CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("EventStart")
											CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("RecurringEventEnd") = CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("EventEnd")
											' The reminder label comes from the fixed reminderDD
											' list, so a ReminderTime not in that list gives an
											' empty label.
											CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("ReminderLabel") = getReminderLabel(u.OverrideBlank(Of Long)(CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("ReminderTime"), 0, ""))
											CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("MobileRecurrence") = getMobileRecurrenceSetting(CType(dtoCalendar, Hashtable)("data"))
											' With checkDisplayCalendarSecurity set and a positive
											' folder key, editLevel comes from the display
											' calendar entry: 2 when CanAdd is 1, 1 otherwise, and
											' 0 if the folder is not among displayCalendars.
											' Otherwise it comes from the row's CanEdit and
											' CanView.
											If checkDisplayCalendarSecurity And folderKey > 0 Then
												CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("editLevel") = setEditLevel(displayCalendars, folderKey)
											Else	'Check recordmanager perms instead
												If u.OverrideNull(Of Long)(dataRowView("CanEdit"), 0) > 0 Then
													CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("editLevel") = CalendarManager.EVENT_EDIT_LEVEL_EDIT	'full edit access
												Else
													If u.OverrideNull(Of Long)(dataRowView("CanView"), 0) > 0 Then
														CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("editLevel") = CalendarManager.EVENT_EDIT_LEVEL_VIEW	'view access only
													Else
														CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("editLevel") = CalendarManager.EVENT_EDIT_LEVEL_NONE
													End If
												End If
											End If
											' Blockout-only rows the user has no right to see keep
											' their times but lose their subject and get editLevel
											' 1. Otherwise, a Private event organized by someone
											' else where the user is not an attendee has its
											' subject replaced and editLevel capped at 1, so a 2
											' becomes 1 and a 0 stays 0.
											If blockOutOnly And u.OverrideNull(dataRowView("CanView")) = 0 And u.OverrideNull(dataRowView("CanEdit")) = 0 Then
												CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("Subject") = "Private Meeting"
												CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("editLevel") = 1
											Else
												If u.OverrideNull(Of Long)(dataRowView("OrganizerKey"), 0) <> userKey And u.OverrideNull(Of Long)(dataRowView("Private"), 0) = 1 And u.OverrideNull(Of Long)(dataRowView("IsAttendee"), 0) = 0 Then
													CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("Subject") = "Private Meeting"
													CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("editLevel") = Math.Min(CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("editLevel"), 1)
												End If
											End If
											CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("SendNotification") = sendNotification
											' Only entries with an editLevel of at least 1 are
											' returned. A folder missing from displayCalendars
											' under the security check yields 0, so it contributes
											' nothing.
											If CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("editLevel") >= 1 Then
												folderCalArray.Add(dtoCalendar)
											End If
										End With
									Next dataRow
									' Resets Recurrence before the next master row reuses it.
									recurring.Clear()
								Else
									' Single events, modified occurrences, and recurring masters
									' left unexpanded come through here.
									dtoCalendar = New ASObject
									CType(dtoCalendar, Hashtable)("calendarKey") = calendarKey
									CType(dtoCalendar, Hashtable)("folderKey") = folderKey
									CType(dtoCalendar, Hashtable)("data") = ro.buildASObjectFromDataRow(dataRowView.Row)
									With CType(CType(dtoCalendar, Hashtable)("data"), ASObject)
										' The overlap test runs in UTC with both ends inclusive.
										' For a window of 09:00 to 17:00, an event from 08:00 to
										' 09:00 is kept because its end equals the window start.
										If CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("EventEnd") >= startDate And CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("EventStart") <= endDate Then
											CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("DBEventStart") = CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("EventStart")		'So we can write back the correct DB time
											CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("DBEventEnd") = CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("EventEnd")
											If useOrganizerTimeZoneIndexForAllDay = True And u.OverrideNull(Of Long)(dataRowView("AllDayEvent"), 0) = 1 Then 'translate to organizer timezone
												' Here the row's TimeZoneIndex is passed as the
												' organizer zone, so toLocalTime may convert through
												' that zone and then shift by the offset difference.
												CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("EventStart") = toLocalTime(CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("EventStart"), eventTimeZoneIndex, u.OverrideBlank(Of Long)(CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("TimeZoneIndex"), 0, ""))
												CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("EventEnd") = toLocalTime(CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("EventEnd"), eventTimeZoneIndex, u.OverrideBlank(Of Long)(CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("TimeZoneIndex"), 0, ""))
											Else 'translate to desired timezone
												CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("EventStart") = toLocalTime(CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("EventStart"), timeZoneIndex, u.OverrideBlank(Of Long)(CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("TimeZoneIndex"), 0, ""))
												CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("EventEnd") = toLocalTime(CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("EventEnd"), timeZoneIndex, u.OverrideBlank(Of Long)(CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("TimeZoneIndex"), 0, ""))
											End If
											CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("RecurringEventStart") = CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("EventStart")
											CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("RecurringEventEnd") = CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("EventEnd")
											' An unexpanded master gets its description and
											' pattern fields from setupRecurrence. Other rows keep
											' whatever RecurrenceDescription came back, with a
											' null turned into a string on the next line.
											If u.OverrideNull(Of Long)(dataRowView("Recurring"), 0) = 1 Then
												setupRecurrence(CType(dtoCalendar, Hashtable)("data"))
											End If
											CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("RecurrenceDescription") = u.OverrideBlank(CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("RecurrenceDescription"))
											CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("ReminderLabel") = getReminderLabel(u.OverrideBlank(Of Long)(CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("ReminderTime"), 0, ""))
											CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("MobileRecurrence") = getMobileRecurrenceSetting(CType(CType(dtoCalendar, Hashtable)("data"), Hashtable))
											If checkDisplayCalendarSecurity And folderKey > 0 Then
												CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("editLevel") = setEditLevel(displayCalendars, folderKey)
											Else	'Check recordmanager perms instead
												If u.OverrideNull(Of Long)(dataRowView("CanEdit"), 0) > 0 Then
													CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("editLevel") = CalendarManager.EVENT_EDIT_LEVEL_EDIT	'full edit access
												Else
													If u.OverrideNull(Of Long)(dataRowView("CanView"), 0) > 0 Then
														CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("editLevel") = CalendarManager.EVENT_EDIT_LEVEL_VIEW	'view access only
													Else
														CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("editLevel") = CalendarManager.EVENT_EDIT_LEVEL_NONE
													End If
												End If
											End If
											If blockOutOnly And u.OverrideNull(dataRowView("CanView")) = 0 And u.OverrideNull(dataRowView("CanEdit")) = 0 Then
												CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("Subject") = "Private Meeting"
												CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("editLevel") = 1
											Else
												If u.OverrideNull(Of Long)(dataRowView("OrganizerKey"), 0) <> userKey And u.OverrideNull(Of Long)(dataRowView("Private"), 0) = 1 And u.OverrideNull(Of Long)(dataRowView("IsAttendee"), 0) = 0 Then
													CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("Subject") = "Private Meeting"
													CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("editLevel") = Math.Min(CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("editLevel"), 1)
												End If
											End If
											CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("SendNotification") = sendNotification
											If CType(CType(dtoCalendar, Hashtable)("data"), Hashtable)("editLevel") >= 1 Then
												folderCalArray.Add(dtoCalendar)
											End If
										End If
									End With
								End If
							End If
						Catch ex As Exception
						End Try
					Next dataRowView
					'Add Calendar events
					CType(dtoData, Hashtable)("events") = folderCalArray.ToArray
				End If
			End If
			' Folders with no visible events are left out entirely rather than returned with an
			' empty events array. ToArray made a separate array, so clearing folderCalArray for
			' the next folder leaves it intact.
			If folderCalArray.Count > 0 Then
				accumCalArray.Add(dtoData)
			End If
		Next
		Finally
		' Runs on every exit from the loop, including an exception.
		d.AutoCloseConnection = True
		End Try
		Return accumCalArray.ToArray
	End Function
	''' <summary>
	''' Fetches one event in abbreviated form, fills in the recurrence, reminder and
	''' mobile-recurrence fields, and converts its times to the user's zone. It returns Nothing when
	''' the response has no first row. editLevel is taken from the response object itself, not from
	''' the event row.
	''' </summary>
	Function getEvent(ByVal calendarKey As Long, Optional ByVal includeAddresses As Boolean = True) As ASObject
		Dim dtoData, dtoEvent As ASObject
		Dim dataRow As DataRow

		ro.clearParams()
		ro.addParam("calendarKey", calendarKey)
		ro.addParam("abbreviated", True)
		dtoData = calMgr.getEvent(ro)
		dtoEvent = ro.getASObjectFromFirstRow(dtoData, "table")
		dataRow = ro.getDataRow(dtoData, "table")
		If dtoEvent IsNot Nothing Then
			'Setup recurring event properties if necessary
			If u.OverrideBlank(Of Long)(CType(dtoEvent, Hashtable)("Recurring"), 0, "") = 1 Or u.OverrideBlank(Of Long)(CType(dtoEvent, Hashtable)("ParentKey"), 0, "") > 0 Then
				setupRecurrence(dtoEvent)	'Set up the recurrence information
			End If
			CType(dtoEvent, Hashtable)("RecurrenceDescription") = u.OverrideBlank(CType(dtoEvent, Hashtable)("RecurrenceDescription"))	'Clear a null string
			CType(dtoEvent, Hashtable)("ReminderLabel") = getReminderLabel(u.OverrideBlank(Of Long)(CType(dtoEvent, Hashtable)("ReminderTime"), 0, ""))
			CType(dtoEvent, Hashtable)("MobileRecurrence") = getMobileRecurrenceSetting(CType(dtoEvent, Hashtable))

			'Convert back to the time zone desired
			If CType(dtoEvent, Hashtable)("EventStart") IsNot Nothing Then
				' Duration is computed after both times are converted, in whole minutes: 09:00 to
				' 10:30 gives 90.
				CType(dtoEvent, Hashtable)("EventStart") = toLocalTime(CType(dtoEvent, Hashtable)("EventStart"), timeZoneIndex, u.OverrideBlank(Of Long)(CType(dtoEvent, Hashtable)("TimeZoneIndex"), 0, ""))
				CType(dtoEvent, Hashtable)("EventEnd") = toLocalTime(CType(dtoEvent, Hashtable)("EventEnd"), timeZoneIndex, u.OverrideBlank(Of Long)(CType(dtoEvent, Hashtable)("TimeZoneIndex"), 0, ""))
				CType(dtoEvent, Hashtable)("Duration") = DateDiff(DateInterval.Minute, CType(CType(dtoEvent, Hashtable)("EventStart"), Date), CType(CType(dtoEvent, Hashtable)("EventEnd"), Date))
			End If
			'For the Action Bar to work
			CType(dtoEvent, Hashtable)("SendNotification") = sendNotification
			CType(dtoEvent, Hashtable)("editLevel") = CType(dtoData, Hashtable)("editLevel")
		End If
		Return dtoEvent
	End Function
	''' <summary>
	''' Returns the attendees of one event as an array of rows; any exception on the way yields an
	''' empty array instead.
	''' </summary>
	Function getAttendees(ByVal calendarKey As Long) As Array
		Dim dtoData As ASObject
		Dim arr As Array
		
		Try
			ro.clearParams()
			ro.addParam("calendarKey", calendarKey)
			dtoData = calMgr.getAttendees(ro)
			arr = ro.getArrayFromDataTable(ro.getDataTable(dtoData, "table"))
		Catch ex As Exception
			arr = New ArrayList().ToArray
		End Try
		Return arr
	End Function
	''' <summary>
	''' Returns folder, contact and type details for an existing event, or defaults for a new one
	''' when calendarKey is 0 or less. Either way, the result is the ASObject built from one query
	''' row.
	''' </summary>
	Function getMeetingDetails(ByVal calendarKey As Long) As ASObject
		Dim folderKey As Long
		Dim sql As String
		Dim row As DataRow
		
		If calendarKey > 0 Then
			sql = "SELECT CASE " & _
				"    WHEN c.CMFolderKey IS NOT NULL THEN c.CMFolderKey " & _
				"    ELSE " & _
				"      (SELECT MIN(cca.CMFolderKey) " & _
				"        FROM tCalendarAttendee cca (nolock) " & _
				"         WHERE c.CalendarKey = cca.CalendarKey " & _
				"         AND  cca.Entity = 'Organizer') " & _
				"    END AS ActualFolderKey " & _
				"FROM tCalendar c (nolock) " & _
				"WHERE c.CalendarKey = " & calendarKey
			' The event's folder is its own CMFolderKey, or failing that the lowest folder key
			' among its Organizer attendee rows. When the query returns no row, folderKey stays 0
			' and the next query reports 0 as ActualFolderKey.
			d.RemoveParameters()
			row = d.ExecuteDataRow(CommandType.Text, sql)
			If d.Populated Then
				folderKey = u.OverrideNull(Of Long)(row("ActualFolderKey"), 0)
			End If
			sql = "SELECT " & folderKey & " AS ActualFolderKey, " & _
				"  (SELECT f.FolderName " & _
				"  FROM tCMFolder f (nolock) " & _
				"  WHERE f.CMFolderKey = " & folderKey & ") AS ActualFolderName, " & _
				"c.ContactCompanyKey, co.CompanyName AS ContactCompanyName, c.ContactUserKey, con.UserName AS ContactName, " & _
				"c.ShowTimeAs, c.BlockOutOnSchedule, c.Private, c.CalendarTypeKey,  " & _
				"ct.TypeName,  " & _
				"l.Subject AS OpportunitySubject, " & _
				"CASE WHEN c.CMFolderKey IS NOT NULL THEN 1 ELSE 0 END AS IsPublic " & _
				"FROM" & vbTab & "tCalendar c (nolock) " & _
				"LEFT JOIN tCompany co (nolock) ON c.ContactCompanyKey = co.CompanyKey " & _
				"LEFT JOIN vUserName con (nolock) ON c.ContactUserKey = con.UserKey " & _
				"LEFT JOIN tLead l (nolock) ON c.ContactLeadKey = l.LeadKey " & _
				"LEFT JOIN tCalendarType ct (nolock) ON c.CalendarTypeKey = ct.CalendarTypeKey " & _
				"WHERE c.CalendarKey = " & calendarKey
			d.RemoveParameters()
			' IsPublic is 1 exactly when the event row has its own CMFolderKey.
			Return ro.buildASObjectFromDataRow(d.ExecuteDataRow(CommandType.Text, sql))
		Else
			'New event, grab the user default calendar
			folderKey = calMgr.getUserDefaultCalendar(userKey)
			' A new event starts in the user's default calendar with ShowTimeAs 3 and
			' BlockOutOnSchedule 1. This instance's company and user become CompanyKey and
			' OrganizerKey.
			sql = "SELECT " & folderKey & " AS ActualFolderKey, " & _
				"FolderName AS ActualFolderName, " & _
				"3 AS ShowTimeAs, " & _
				"1 AS BlockOutOnSchedule, " & _
				companyKey & " AS CompanyKey, " & _
				userKey & " AS OrganizerKey " & _
				"FROM tCMFolder (nolock) " & _
				"WHERE CMFolderKey = " & folderKey
			d.RemoveParameters()
			Return ro.buildASObjectFromDataRow(d.ExecuteDataRow(CommandType.Text, sql))
		End If
	End Function
	''' <summary>
	''' Builds an English RecurrenceDescription and writes the pattern fields back into eventData:
	''' DayPattern, MonthPattern with IntervalA or IntervalB, YearPattern with ByMonthA or ByMonthB,
	''' and DaysOption. Rows that are neither recurring nor modified occurrences get No recurrence.
	''' Freq and Interval are normalized first, so later readers see a string and a number.
	''' </summary>
	Sub setupRecurrence(ByRef eventData As ASObject)
		Dim sRecurrenceDescription As String = ""
		Dim iInterval As Integer
		
		iInterval = u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Interval"), 0, "")
		If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Recurring"), 0, "") = 1 Or u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("ParentKey"), 0, "") > 0 Then
			sRecurrenceDescription = "Occurs"
			CType(eventData, Hashtable)("Freq") = u.OverrideBlank(CType(eventData, Hashtable)("Freq"))
			CType(eventData, Hashtable)("Interval") = iInterval
			Select Case u.OverrideBlank(CType(eventData, Hashtable)("Freq"))
				Case FREQ_DAILY
					sRecurrenceDescription &= " every"
					' DAILY: a positive interval means every N days, so 2 gives Occurs every 2
					' days. An interval of 0 means every weekday and gives Occurs every weekday.
					If iInterval > 0 Then
						CType(eventData, Hashtable)("DayPattern") = DAILY_DAY_PATTERN_DAY_NUMBER
						If iInterval = 1 Then
							sRecurrenceDescription &= " day"
						Else
							sRecurrenceDescription &= " " & iInterval.ToString & " days"
						End If
					Else
						CType(eventData, Hashtable)("DayPattern") = DAILY_DAY_PATTERN_WEEK_DAY
						sRecurrenceDescription &= " weekday"
					End If
				Case FREQ_WEEKLY
					sRecurrenceDescription &= " every"
					' WEEKLY: an interval of 0 is stored as 1, and the count appears only above 1.
					' Interval 1 with Monday and Wednesday gives Occurs every Monday and
					' Wednesday; interval 2 gives Occurs every 2 weeks Monday and Wednesday.
					If iInterval = 0 Then
						CType(eventData, Hashtable)("Interval") = 1
						iInterval = 1
					End If
					If iInterval > 1 Then
						sRecurrenceDescription &= " " & iInterval.ToString & " weeks"
					End If
					sRecurrenceDescription &= " " & setupDayString(eventData)
				Case FREQ_MONTHLY
					' MONTHLY: a positive ByMonthDay means a fixed day, so 15 with interval 1
					' gives Occurs every day 15 of every month. Otherwise BySetPos and the day
					' flags name a weekday, so 2 with Tuesday and interval 3 gives Occurs the
					' second Tuesday of every 3 months.
					If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("ByMonthDay"), 0, "") > 0 Then
						CType(eventData, Hashtable)("MonthPattern") = MONTHLY_MONTH_PATTERN_DAY
						CType(eventData, Hashtable)("IntervalA") = iInterval
						sRecurrenceDescription &= " every day " & u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("ByMonthDay"), 0, "").ToString & " of every"
						If iInterval = 1 Then
							sRecurrenceDescription &= " month"
						Else
							sRecurrenceDescription &= " " & iInterval.ToString & " months"
						End If
					Else
						CType(eventData, Hashtable)("MonthPattern") = MONTHLY_MONTH_PATTERN_WEEK
						CType(eventData, Hashtable)("IntervalB") = iInterval
						setDaysOption(eventData)
						sRecurrenceDescription &= " the"
						' A BySetPos or DaysOption outside the listed values adds no word to the
						' description.
						Select Case u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("BySetPos"), 0, "")
							Case WEEK_FIRST
								sRecurrenceDescription &= " first"
							Case WEEK_SECOND
								sRecurrenceDescription &= " second"
							Case WEEK_THIRD
								sRecurrenceDescription &= " third"
							Case WEEK_FOURTH
								sRecurrenceDescription &= " fourth"
							Case WEEK_LAST
								sRecurrenceDescription &= " last"
						End Select
						Select Case u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("DaysOption"), 0, "")
							Case DAYS_OPTION_SUNDAY
								sRecurrenceDescription &= " Sunday"
							Case DAYS_OPTION_MONDAY
								sRecurrenceDescription &= " Monday"
							Case DAYS_OPTION_TUESDAY
								sRecurrenceDescription &= " Tuesday"
							Case DAYS_OPTION_WEDNESDAY
								sRecurrenceDescription &= " Wednesday"
							Case DAYS_OPTION_THURSDAY
								sRecurrenceDescription &= " Thursday"
							Case DAYS_OPTION_FRIDAY
								sRecurrenceDescription &= " Friday"
							Case DAYS_OPTION_SATURDAY
								sRecurrenceDescription &= " Saturday"
							Case DAYS_OPTION_WEEKDAY
								sRecurrenceDescription &= " weekday"
							Case DAYS_OPTION_WEEKEND_DAY
								sRecurrenceDescription &= " weekend day"
						End Select
						sRecurrenceDescription &= " of every"
						If iInterval = 1 Then
							sRecurrenceDescription &= " month"
						Else
							sRecurrenceDescription &= " " & iInterval.ToString & " months"
						End If
					End If
				Case FREQ_YEARLY
					' YEARLY: with a ByMonthDay the text uses the month name, so ByMonth 3 and day
					' 15 give Occurs every March 15 under an English culture. Otherwise BySetPos
					' -1 with Friday and ByMonth 11 gives Occurs the last Friday of November.
					If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("ByMonthDay"), 0, "") > 0 Then
						CType(eventData, Hashtable)("YearPattern") = YEARLY_YEAR_PATTERN_DATE
						CType(eventData, Hashtable)("ByMonthA") = u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("ByMonth"), 0, "")
						CType(eventData, Hashtable)("ByMonthDay") = u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("ByMonthDay"), 0, "")
						sRecurrenceDescription &= " every " & MonthName(u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("ByMonth"), 0, ""), False) & " " & u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("ByMonthDay"), 0, "")
					Else
						CType(eventData, Hashtable)("YearPattern") = YEARLY_YEAR_PATTERN_WEEK
						CType(eventData, Hashtable)("ByMonthB") = u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("ByMonth"), 0, "")
						CType(eventData, Hashtable)("BySetPos") = u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("BySetPos"), 0, "")
						setDaysOption(eventData)
						sRecurrenceDescription &= " the"
						Select Case u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("BySetPos"), 0, "")
							Case WEEK_FIRST
								sRecurrenceDescription &= " first"
							Case WEEK_SECOND
								sRecurrenceDescription &= " second"
							Case WEEK_THIRD
								sRecurrenceDescription &= " third"
							Case WEEK_FOURTH
								sRecurrenceDescription &= " fourth"
							Case WEEK_LAST
								sRecurrenceDescription &= " last"
						End Select
						Select Case u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("DaysOption"), 0, "")
							Case DAYS_OPTION_SUNDAY
								sRecurrenceDescription &= " Sunday"
							Case DAYS_OPTION_MONDAY
								sRecurrenceDescription &= " Monday"
							Case DAYS_OPTION_TUESDAY
								sRecurrenceDescription &= " Tuesday"
							Case DAYS_OPTION_WEDNESDAY
								sRecurrenceDescription &= " Wednesday"
							Case DAYS_OPTION_THURSDAY
								sRecurrenceDescription &= " Thursday"
							Case DAYS_OPTION_FRIDAY
								sRecurrenceDescription &= " Friday"
							Case DAYS_OPTION_SATURDAY
								sRecurrenceDescription &= " Saturday"
							Case DAYS_OPTION_WEEKDAY
								sRecurrenceDescription &= " weekday"
							Case DAYS_OPTION_WEEKEND_DAY
								sRecurrenceDescription &= " weekend day"
						End Select
						sRecurrenceDescription &= " of " & MonthName(u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("ByMonth"), 0, ""), False)
					End If
			End Select
			' End clause: RecurringCount 1 adds for 1 occurrence and 3 adds for 3 occurrences. An
			' end date adds until and the date from ToLocalDate, and no end adds nothing. A Freq
			' matching no case still yields Occurs plus this clause.
			Select Case u.OverrideBlank(CType(eventData, Hashtable)("RecurringEndType"))
				Case END_TYPE_OCCURRENCE
					sRecurrenceDescription &= " for " & u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("RecurringCount"), 0, "")
					sRecurrenceDescription &= " occurrence"
					If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("RecurringCount"), 0, "") > 1 Then
						sRecurrenceDescription &= "s"
					End If
				Case END_TYPE_DATE
					If CType(eventData, Hashtable)("RecurringEndDate") IsNot Nothing Then
						sRecurrenceDescription &= " until " & u.ToLocalDate(CType(eventData, Hashtable)("RecurringEndDate"), -1)
					End If
			End Select
			If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("ParentKey"), 0, "") > 0 Then sRecurrenceDescription &= " (modified occurrence)"
		End If
		If sRecurrenceDescription.Length = 0 Then
			CType(eventData, Hashtable)("RecurrenceDescription") = "No recurrence"
		Else
			CType(eventData, Hashtable)("RecurrenceDescription") = sRecurrenceDescription
		End If
	End Sub
	''' <summary>
	''' Finds the first entry in displayCalendars for folderKey that has a data object, and returns
	''' 2 when its CanAdd is 1, else 1. Entries without data are passed over. No match at all
	''' returns 0, which getEvents treats as hidden.
	''' </summary>
	Private Function setEditLevel(ByVal displayCalendars As Array, ByVal folderKey As Long) As Short
		Dim dto, dtoData As ASObject
		Dim canAdd As Short
		
		For Each dto In displayCalendars
			If u.OverrideBlank(Of Long)(CType(dto, Hashtable)("folderKey"), 0, "") = folderKey Then
				dtoData = CType(CType(dto, Hashtable)("data"), ASObject)
				If dtoData IsNot Nothing Then
					canAdd = u.OverrideBlank(Of Long)(CType(dtoData, Hashtable)("CanAdd"), 0, "")
					If canAdd = 1 Then Return 2 Else Return 1
				End If
			End If
		Next
		Return 0
	End Function
	''' <summary>
	''' Lists the flagged days starting from Sunday and joins them with commas, then turns the last
	''' comma into and. Mo, We and Fr set give Monday, Wednesday and Friday; one day gives just its
	''' name; none gives an empty string.
	''' </summary>
	Private Function setupDayString(ByRef eventData As ASObject) As String
		Dim days As New ArrayList
		Dim s As String
		Dim index As Integer
		
		If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Su"), 0, "") = 1 Then days.Add("Sunday")
		If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Mo"), 0, "") = 1 Then days.Add("Monday")
		If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Tu"), 0, "") = 1 Then days.Add("Tuesday")
		If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("We"), 0, "") = 1 Then days.Add("Wednesday")
		If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Th"), 0, "") = 1 Then days.Add("Thursday")
		If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Fr"), 0, "") = 1 Then days.Add("Friday")
		If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Sa"), 0, "") = 1 Then days.Add("Saturday")
		s = Join(days.ToArray, ", ")
		' LastIndexOf finds the final separator, and the text after it keeps its leading space, so
		' Monday, Friday becomes Monday and Friday.
		index = s.LastIndexOf(",")
		If index >= 0 Then
			'Replace the last comma with "and"
			s = s.Substring(0, index) & " and" & s.Substring(index + 1)
		End If
		Return s
	End Function
	''' <summary>
	''' Sets DaysOption from the day flags. All five weekdays give WEEKDAY even if weekend days are
	''' also set, and Saturday plus Sunday gives WEEKEND_DAY. Otherwise the last flagged day in
	''' Sunday-to-Saturday order wins, so Monday and Thursday give THURSDAY. With no flags set,
	''' DaysOption is not written and keeps any earlier value.
	''' </summary>
	Private Sub setDaysOption(ByRef eventData As ASObject)
		If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Mo"), 0, "") = 1 And u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Tu"), 0, "") = 1 And u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("We"), 0, "") = 1 And u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Th"), 0, "") = 1 And u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Fr"), 0, "") = 1 Then
			'weekday 
			CType(eventData, Hashtable)("DaysOption") = DAYS_OPTION_WEEKDAY
		ElseIf u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Sa"), 0, "") = 1 And u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Su"), 0, "") = 1 Then
			'weekend day
			CType(eventData, Hashtable)("DaysOption") = DAYS_OPTION_WEEKEND_DAY
		Else
			If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Su"), 0, "") = 1 Then CType(eventData, Hashtable)("DaysOption") = DAYS_OPTION_SUNDAY
			If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Mo"), 0, "") = 1 Then CType(eventData, Hashtable)("DaysOption") = DAYS_OPTION_MONDAY
			If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Tu"), 0, "") = 1 Then CType(eventData, Hashtable)("DaysOption") = DAYS_OPTION_TUESDAY
			If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("We"), 0, "") = 1 Then CType(eventData, Hashtable)("DaysOption") = DAYS_OPTION_WEDNESDAY
			If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Th"), 0, "") = 1 Then CType(eventData, Hashtable)("DaysOption") = DAYS_OPTION_THURSDAY
			If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Fr"), 0, "") = 1 Then CType(eventData, Hashtable)("DaysOption") = DAYS_OPTION_FRIDAY
			If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Sa"), 0, "") = 1 Then CType(eventData, Hashtable)("DaysOption") = DAYS_OPTION_SATURDAY
		End If
	End Sub
	''' <summary>
	''' Passes the organizer key and flag to CalendarManager and returns its response unchanged.
	''' </summary>
	Function getOrganizerCalendars(ByVal organizerKey As Long, Optional ByVal includeUserCalendar As Boolean = True) As ASObject
		ro.clearParams()
		ro.addParam("organizerKey", organizerKey)
		ro.addParam("includeUserCalendar", includeUserCalendar)
		Return calMgr.getOrganizerCalendars(ro)
	End Function
	''' <summary>
	''' Sends the current list and the chosen groups to CalendarManager and returns the response
	''' table named table as an array.
	''' </summary>
	Function getDistributionGroupUsers(ByVal currentList As Array, ByVal selectedGroups As Array) As Array
		ro.clearParams()
		ro.addParam("currentList", currentList)
		ro.addParam("selectedGroups", selectedGroups)
		Return ro.getArrayFromDataTable(calMgr.getDistributionGroupUsers(ro), "table")
	End Function
	''' <summary>
	''' Sorts a recurrence into one of the simple kinds, or CUSTOM when it needs more. Non-recurring
	''' events give an empty string, and any interval above 1 is CUSTOM. A Long used in an If counts
	''' as True when nonzero, so any set BySetPos, ByMonthDay or ByMonth forces CUSTOM in those
	''' tests. A Freq outside the four cases falls out of the Select with no Return, and the
	''' function yields Nothing.
	''' </summary>
	Private Function getMobileRecurrenceSetting(ByVal eventData As ASObject) As String
		If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Recurring"), 0, "") = 0 Then
			Return ""
		ElseIf u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Interval"), 1, "") > 1 Then
			Return FREQ_CUSTOM
		Else
			Select Case u.OverrideBlank(CType(eventData, Hashtable)("Freq"))
				Case FREQ_DAILY
					'Every x # of days or every weekday (M-F)
					If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("BySetPos"), 0, "") Then Return FREQ_CUSTOM
					If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("ByMonthDay"), 0, "") Then Return FREQ_CUSTOM
					If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("ByMonth"), 0, "") Then Return FREQ_CUSTOM
					If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Su"), 0, "") Then Return FREQ_CUSTOM
					If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Sa"), 0, "") Then Return FREQ_CUSTOM
					' Daily: all five weekday flags give WEEKDAY, none gives DAILY (every X days),
					' and any other count is CUSTOM. Monday to Thursday alone sums to 4 and is
					' CUSTOM.
					Select Case CInt(u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Mo"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Tu"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("We"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Th"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Fr"), 0, ""))
						Case 5
							Return FREQ_WEEKDAY
						Case 0
							Return FREQ_DAILY	'Every X days
						Case Else
							Return FREQ_CUSTOM
					End Select
				Case FREQ_WEEKLY
					If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("BySetPos"), 0, "") Then Return FREQ_CUSTOM
					If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("ByMonthDay"), 0, "") Then Return FREQ_CUSTOM
					If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("ByMonth"), 0, "") Then Return FREQ_CUSTOM
					' Weekly: exactly one flagged day gives WEEKLY, while Monday and Wednesday sum
					' to 2 and give CUSTOM.
					Select Case CInt(u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Su"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Mo"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Tu"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("We"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Th"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Fr"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Sa"), 0, ""))
						Case 1
							Return FREQ_WEEKLY
						Case Else
							Return FREQ_CUSTOM
					End Select
				Case FREQ_MONTHLY
					'Day X of every month, or the Xth DaysOption pattern of every month
					If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("ByMonth"), 0, "") Then Return FREQ_CUSTOM
					' Monthly: a positive BySetPos with no ByMonthDay and exactly one day gives
					' MONTHLYSPECIAL. A positive ByMonthDay with no BySetPos and no days gives
					' MONTHLY. BySetPos -1 (last) fails the > 0 test, so a last Friday rule is
					' CUSTOM, as are rules that set several day flags.
					Dim monthlyDayCount As Integer = u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Su"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Mo"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Tu"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("We"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Th"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Fr"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Sa"), 0, "")
					If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("BySetPos"), 0, "") > 0 And u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("ByMonthDay"), 0, "") = 0 Then
						'DaysOption
						If monthlyDayCount = 1 Then Return FREQ_MONTHLY_SPECIAL
					End If
					If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("BySetPos"), 0, "") = 0 And u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("ByMonthDay"), 0, "") > 0 Then
						'Regular monthly on day XXX of month XXX
						If monthlyDayCount = 0 Then Return FREQ_MONTHLY
					End If
					Return FREQ_CUSTOM
				Case FREQ_YEARLY
					'Every year on Month XX, day XX
					If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("BySetPos"), 0, "") Then Return FREQ_CUSTOM
					' Yearly: only a month and a day, with no weekday flags and no BySetPos,
					' counts as YEARLY.
					Dim yearlyDayCount As Integer = u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Su"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Mo"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Tu"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("We"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Th"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Fr"), 0, "") + _
						u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("Sa"), 0, "")
					If yearlyDayCount > 0 Then Return FREQ_CUSTOM
					If u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("ByMonth"), 0, "") > 0 And u.OverrideBlank(Of Long)(CType(eventData, Hashtable)("ByMonthDay"), 0, "") > 0 Then
						'Regular yearly on day XXX of Month XXX
						Return FREQ_YEARLY
					End If
					Return FREQ_CUSTOM
			End Select
		End If
	End Function
	''' <summary>
	''' Returns the contact company's details as the first row of the response table.
	''' </summary>
	Function getCompanyData(ByVal contactCompanyKey As Long) As ASObject
		ro.clearParams()
		ro.addParam("companyKey", contactCompanyKey)
		Return ro.getASObjectFromFirstRow(calMgr.getCompanyData(ro), "table")
	End Function
	''' <summary>
	''' Reverses the display conversion in getEvents: it turns the local EventStart and EventEnd
	''' into UTC DBEventStart and DBEventEnd using the user's zone, and leaves the local fields as
	''' they are.
	''' </summary>
	Sub setDBStartEnd(ByRef eventData As ASObject)
		CType(eventData, Hashtable)("DBEventStart") = toUTCTime(CType(eventData, Hashtable)("EventStart"), timeZoneIndex)
		CType(eventData, Hashtable)("DBEventEnd") = toUTCTime(CType(eventData, Hashtable)("EventEnd"), timeZoneIndex)
	End Sub
	''' <summary>
	''' Resets DisplaySent to 0 on every attendee except the Organizer row, changing the array's
	''' items in place. It can also turn replies into tentative (1): will attend (2) only for
	''' non-organizers, and cannot attend (3) for every row, the organizer included.
	''' </summary>
	Sub clearAttendeeSentFlags(ByRef attendees As Array, Optional setCannotAttendToTentative As Boolean = False, Optional setWillAttendToTentative As Boolean = False)
		Dim attendee As ASObject
		
		For i As Short = 0 To attendees.Length - 1
			attendee = attendees(i)	'Works on both users and companies (attribute name same for all entity types)
			If u.OverrideBlank(CType(attendee, Hashtable)("Entity")) <> "Organizer" Then
				If setWillAttendToTentative Then
					If u.OverrideBlank(Of Long)(CType(attendee, Hashtable)("Status"), 0, "") = 2 Then CType(attendee, Hashtable)("Status") = 1	'will attend = 2, tentative = 1
				End If
				CType(attendee, Hashtable)("DisplaySent") = 0
			End If
			If setCannotAttendToTentative Then
				If u.OverrideBlank(Of Long)(CType(attendee, Hashtable)("Status"), 0, "") = 3 Then CType(attendee, Hashtable)("Status") = 1	'cannot attend = 3, tentative = 1
			End If
		Next i
	End Sub
	Function toLocalTime(ByVal dteTime As Date, ByVal TimeZoneIndex As Integer, Optional ByVal organizerTimeZoneIndex As Integer = -1, Optional ByVal daylightCheckDate As Date = #1/1/1900#) As Date
		'Summary:  Calculate the difference between the organizer's time zone and the timezone in which the event is being viewed.  Then take the organizer's date
		'Parameters: dteTime = organizer's scheduling time
		'			TimeZoneIndex = time zone attempting to view the event in
		'			organizerTimeZoneIndex = the timezone of organizer
		Dim lTimeZone As Win32TimeZone
		' With an organizer zone given that differs from the viewing zone, the time is converted
		' in the organizer's zone and shifted by the delta from getTimeZoneDelta, taken at
		' daylightCheckDate, whose default means dteTime. Example: organizer offset -5 h and
		' viewer -8 h give a delta of -3 h, so UTC 17:00 becomes 12:00 and then 09:00. A zero
		' delta, equal zones or no organizer use the viewing zone directly.
		Dim timeDelta As TimeSpan
		
		If organizerTimeZoneIndex >= 0 And organizerTimeZoneIndex <> TimeZoneIndex Then
			If daylightCheckDate = #1/1/1900# Then daylightCheckDate = dteTime
			timeDelta = getTimeZoneDelta(daylightCheckDate, organizerTimeZoneIndex, TimeZoneIndex)
			If timeDelta.Ticks <> 0 Then
				'Convert in the organizer's time zone, then offset by the difference in organizer and user time zones
				Return toLocalTime(dteTime, organizerTimeZoneIndex).Add(timeDelta)
			End If
		End If
		' tzs is searched with an Integer key, and a Hashtable compares boxed keys with Equals, so
		' entries stored under Long keys would never match. A zone missing here returns dteTime
		' unchanged.
		If tzs.ContainsKey(TimeZoneIndex) Then
			lTimeZone = CType(tzs(TimeZoneIndex), Win32TimeZone)
		Else
			Return dteTime
		End If
		Dim d As Date = lTimeZone.ToLocalTime(dteTime)
		lTimeZone = Nothing
		Return d
	End Function
	
	''' <summary>
	''' Converts a local time in the given zone to UTC, telling ToUniversalTime whether that local
	''' time falls in daylight saving. An unknown zone returns the time unchanged.
	''' </summary>
	Function toUTCTime(ByVal dteTime As Date, ByVal TimeZoneIndex As Integer) As Date
		Dim lTimeZone As Win32TimeZone
		
		If tzs.ContainsKey(TimeZoneIndex) Then
			lTimeZone = CType(tzs(TimeZoneIndex), Win32TimeZone)
		Else
			Return dteTime
		End If
		Dim d As Date = lTimeZone.ToUniversalTime(dteTime, lTimeZone.IsDaylightSavingTime(dteTime))
		lTimeZone = Nothing
		Return d
	End Function
	''' <summary>
	''' Gives the zone name as of the current moment, so it follows whether daylight saving applies
	''' now rather than at any event's date. An index not in tzs gives ???.
	''' </summary>
	Public Function timeZoneName(ByVal TimeZoneIndex As Integer) As String
		Dim lTimeZone As Win32TimeZone
		
		If tzs.ContainsKey(TimeZoneIndex) Then
			lTimeZone = CType(tzs(TimeZoneIndex), Win32TimeZone)
		Else
			Return "???"
		End If
		Return lTimeZone.GetNameLocalTime(Now)
	End Function
	
	''' <summary>
	''' Returns zone 2's offset minus zone 1's, each offset chosen as daylight or standard for dte.
	''' With offsets of -4 h for zone 1 and -7 h for zone 2 picked that way, the result is -3 h.
	''' Either zone missing from tzs gives zero, which makes toLocalTime skip the shift.
	''' </summary>
	Function getTimeZoneDelta(ByVal dte As Date, ByVal timeZoneIndex1 As Integer, ByVal timeZoneIndex2 As Integer) As TimeSpan
		Dim tz1, tz2 As Win32TimeZone
		Dim tzOffset1, tzOffset2 As TimeSpan
		
		'using on/off daylight savings time based on dte.
		If tzs.ContainsKey(timeZoneIndex1) Then
			tz1 = CType(tzs(timeZoneIndex1), Win32TimeZone)
		Else
			Return New TimeSpan(0)
		End If
		If tzs.ContainsKey(timeZoneIndex2) Then
			tz2 = CType(tzs(timeZoneIndex2), Win32TimeZone)
		Else
			Return New TimeSpan(0)
		End If
		If tz1.IsDaylightSavingTime(dte) Then
			tzOffset1 = tz1.DaylightOffset
		Else
			tzOffset1 = tz1.StandardOffset
		End If
		If tz2.IsDaylightSavingTime(dte) Then
			tzOffset2 = tz2.DaylightOffset
		Else
			tzOffset2 = tz2.StandardOffset
		End If
		Return tzOffset2 - tzOffset1
	End Function
	''' <summary>
	''' Uses 24-hour HH:mm when useMilitaryTime is set, else the short time pattern of the culture
	''' from cultureIndex. When that text splits on spaces into exactly two parts, the second part
	''' is wrapped in a span and the space is dropped, so 9:05 PM becomes
	''' 9:05&lt;span&gt;PM&lt;/span&gt;. Other shapes are returned as formatted.
	''' </summary>
	Function formatTimeDisplay(ByVal dte As Date) As String
		Dim culture, str() As String
		Dim ci As CultureInfo
		
		If useMilitaryTime Then
			Return Format(dte, "HH:mm")
		Else
			ci = New CultureInfo(cultureIndex)
			culture = Format(dte, ci.DateTimeFormat.ShortTimePattern)
			If culture.IndexOf(" ") >= 0 Then
				'Try to put the final "AM/PM" in a span so CSS can be applied to it
				str = culture.Split(" "c)
				If str.Length = 2 Then
					Return str(0) & "<span>" & str(1) & "</span>"
				End If
			End If
		End If
		Return culture
	End Function
	
	''' <summary>
	''' Selects which half of a formatted time the second formatTimeDisplay overload returns.
	''' </summary>
	Enum timeParts
		TIME
		AMPM
	End Enum
	
	''' <summary>
	''' Returns one part of the culture-formatted time: with 9:05 PM, TIME gives 9:05 and AMPM gives
	''' PM. Military time gives HH:mm for TIME and an empty string for AMPM. If the formatted text
	''' does not split into exactly two parts on spaces, both parts come back empty.
	''' </summary>
	Function formatTimeDisplay(ByVal dte As Date, ByVal part As timeParts) As String
		Dim culture, str() As String
		Dim ci As CultureInfo
		
		If useMilitaryTime Then
			If part = timeParts.TIME Then Return Format(dte, "HH:mm") Else Return ""
		Else
			ci = New CultureInfo(cultureIndex)
			culture = Format(dte, ci.DateTimeFormat.ShortTimePattern)
			If culture.IndexOf(" ") >= 0 Then
				str = culture.Split(" "c)
				'Should only be 1 space, with 2 parts "HH:mm AM"
				If str.Length = 2 Then
					If part = timeParts.TIME Then Return str(0) Else Return str(1)
				End If
			End If
		End If
		Return ""
	End Function
	''' <summary>
	''' Sets display on the first entry whose folderKey matches, then stops. With no match it
	''' appends a new entry holding folderKey, display and, when given, calendarItem as data. A
	''' Nothing list is left alone.
	''' </summary>
	Shared Sub updateDisplayCalendar(ByRef displayCalendars As ArrayList, ByVal folderKey As Long, ByVal display As Boolean, Optional ByVal calendarItem As ASObject = Nothing)
		Dim dto As ASObject
		
		'Null mean legacy or no (TMNet) change
		If displayCalendars Is Nothing Then Exit Sub
		Dim u As New Utilities
		For Each dto In displayCalendars
			If u.OverrideBlank(Of Long)(CType(dto, Hashtable)("folderKey"), 0, "") = folderKey Then
				CType(dto, Hashtable)("display") = display	'Found the match, modify the display and exit out
				Exit Sub
			End If
		Next
		dto = New ASObject
		CType(dto, Hashtable)("folderKey") = folderKey
		CType(dto, Hashtable)("display") = display
		If calendarItem IsNot Nothing Then CType(dto, Hashtable)("data") = calendarItem
		displayCalendars.Add(dto)
	End Sub
	''' <summary>
	''' Returns the display flag of the first entry for folderKey; False when the list is Nothing or
	''' when no entry matches.
	''' </summary>
	Shared Function isCalendarDisplayed(ByRef displayCalendars As ArrayList, ByVal folderKey As Long) As Boolean
		Dim dto As ASObject
		
		'Null mean legacy or no (TMNet) change
		If displayCalendars Is Nothing Then Return False
		Dim u As New Utilities
		For Each dto In displayCalendars
			If u.OverrideBlank(Of Long)(CType(dto, Hashtable)("folderKey"), 0, "") = folderKey Then
				'Found the match
				Return u.OverrideBlank(Of Boolean)(CType(dto, Hashtable)("display"), False, "")
			End If
		Next
		Return False
	End Function
	''' <summary>
	''' Shared list of 26 reminder choices, each pairing data in minutes before the event with its
	''' label, from 0 for no reminder to 20160 for two weeks. A new list is built on every call.
	''' </summary>
	Shared Function reminderDD() As Array
		Dim arr As New ArrayList
		
		arr.Add(reminderItem(0, "No Reminder"))
		arr.Add(reminderItem(5, "5 Minutes Before"))
		arr.Add(reminderItem(10, "10 Minutes Before"))
		arr.Add(reminderItem(15, "15 Minutes Before"))
		arr.Add(reminderItem(30, "30 Minutes Before"))
		arr.Add(reminderItem(60, "1 Hour Before"))
		arr.Add(reminderItem(120, "2 Hours Before"))
		arr.Add(reminderItem(180, "3 Hours Before"))
		arr.Add(reminderItem(240, "4 Hours Before"))
		arr.Add(reminderItem(300, "5 Hours Before"))
		arr.Add(reminderItem(360, "6 Hours Before"))
		arr.Add(reminderItem(420, "7 Hours Before"))
		arr.Add(reminderItem(480, "8 Hours Before"))
		arr.Add(reminderItem(540, "9 Hours Before"))
		arr.Add(reminderItem(600, "10 Hours Before"))
		arr.Add(reminderItem(660, "11 Hours Before"))
		arr.Add(reminderItem(720, "0.5 Days Before"))
		arr.Add(reminderItem(1080, "18 Hours Before"))
		arr.Add(reminderItem(1440, "1 Day Before"))
		arr.Add(reminderItem(2880, "2 Days Before"))
		arr.Add(reminderItem(4320, "3 Days Before"))
		arr.Add(reminderItem(5760, "4 Days Before"))
		arr.Add(reminderItem(7200, "5 Days Before"))
		arr.Add(reminderItem(8640, "6 Days Before"))
		arr.Add(reminderItem(10080, "1 Week Before"))
		arr.Add(reminderItem(20160, "2 Weeks Before"))
		Return arr.ToArray
	End Function
	''' <summary>
	''' Builds one reminder choice with data and label keys, the shape getReminderLabel scans.
	''' </summary>
	Private Shared Function reminderItem(ByVal data As Integer, ByVal label As String) As ASObject
		Dim dto As New ASObject
		
		CType(dto, Hashtable)("data") = data
		CType(dto, Hashtable)("label") = label
		Return dto
	End Function
	''' <summary>
	''' Gives the label for a reminder time in minutes by scanning a freshly built reminderDD list.
	''' A value not in the list, such as 45, returns an empty string. getEvents calls this for every
	''' event it returns.
	''' </summary>
	Public Shared Function getReminderLabel(ByVal reminderTime As Integer) As String
		Dim a As Array
		
		a = reminderDD()
		For Each dto As ASObject In a
			If CType(dto, Hashtable)("data") = reminderTime Then Return CType(dto, Hashtable)("label")
		Next
		Return ""
	End Function
End Class
End Namespace
