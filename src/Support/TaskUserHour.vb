Imports WelneLio.Framework.Converters
Imports com.TheSilentGroup.Fluorine

Namespace Support

Public Class TaskUserHour

    Private d As DAL
    Private u As New Utilities
    Private connectionString As String = ""
    Private TMSettings As Config
    Private application As String = "NOT SET"
    Private companyKey As Long
    Private userKey As Long
    Private blockoutDays As ASObject

    Private tzs As Hashtable
    Private list As New Hashtable

    Private customizationsLoaded As Boolean = False
    Private _fusionPastBucketCustomization As Boolean = False
    Private _companyToday As Date = Today
    Private projectWorkDays As New ASObject
    Private projectWeekEndBuckets As New ASObject

    ''' <summary>
    ''' The company's date is fixed here and is not refreshed for the life of the instance.
    ''' </summary>
    Public Sub New(application As String, companyKey As Long, userKey As Long, ByVal tzs As Hashtable, Optional connectionString As String = "", Optional TMSettings As Config = Nothing)
        Me.connectionString = connectionString
        Me.application = application
        Me.companyKey = companyKey
        Me.userKey = userKey
        d = getDAL(connectionString)
        Me.TMSettings = TMSettings
        Me.tzs = tzs
        loadCompanyTimeZone()
    End Sub

    Private Sub loadCompanyTimeZone()
        _companyToday = getCompanyToday(companyKey, tzs, connectionString)
    End Sub

    Public Shared Function getCompanyToday(companyKey As Long, tzs As Hashtable, Optional connectionString As String = "") As Date
        Try
            Dim d = getDAL(connectionString)
            Dim u As New Utilities
            ' 35 is the fallback index when the company row or its value is missing.
            Dim companyTimeZoneOffset As Integer = 35
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            Dim row As DataRow = d.ExecuteDataRow("sptCompanyGet")
            If row IsNot Nothing Then
                companyTimeZoneOffset = u.OverrideNull(row("TimeZoneIndex"), 35)
            End If
            Dim co As Date = u.ToLocalTime(Now.ToUniversalTime, companyTimeZoneOffset, tzs, -1, #1/1/1900#)
            ' Returning the short date string drops the time of day when it converts back to Date.
            Return co.ToShortDateString
        Catch ex As Exception
            ' Any failure falls back to the server's date.
            Return Today
        End Try
    End Function

    Private ReadOnly Property fusionPastBucketCustomization As Boolean
        Get
            If Not customizationsLoaded Then
                loadCustomizations()
            End If
            Return _fusionPastBucketCustomization
        End Get
    End Property

    Private Sub loadCustomizations()
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", companyKey)
        Dim row As DataRow = d.ExecuteDataRow("sptPreferenceGet")
        ' With no preference row, the flag stays unloaded and the query repeats on the next read,
        ' which returns False.
        If row Is Nothing Then
            Return
        End If
        Dim customizations = u.OverrideBlank(row("Customizations"))
        _fusionPastBucketCustomization = customizations.IndexOf("fusionPastBucket") >= 0
        customizationsLoaded = True
    End Sub

    Private ReadOnly Property companyToday
        Get
            Return _companyToday
        End Get
    End Property

    ''' <summary>
    ''' An empty connection string uses the DAL's default constructor.
    ''' </summary>
    Private Shared Function getDAL(Optional connectionString As String = "") As DAL
        If connectionString.Length > 0 Then
            Return New DAL(connectionString)
        Else
            Return New DAL()
        End If
    End Function

    Public Shared Function getBlockoutDays(companyKey As Long, userKey As Long, ByVal tzs As Hashtable, Optional connectionString As String = "", Optional TMSettings As Config = Nothing) As ASObject
        Dim d = getDAL(connectionString)
        Dim u As New Utilities
        Dim dtBlockout As New DataTable
        Dim blockoutRow As DataRow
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
        End With

        Dim retVal As Long
        Try
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@CompanyOnly", 0)
            d.AddParameter("@Application", "TaskUserHour/getBlockoutDays")
            Dim cachedBlockout As DataRow = d.ExecuteDataRow("sptBlockoutCacheGet")
            retVal = d.ReturnValue
            ' Cache rows are read only for a return value of -1 or more and a non-empty
            ' BlockoutData string.
            If retVal >= -1 And cachedBlockout IsNot Nothing Then
                Dim cachedBlockoutData As String = u.OverrideNull(cachedBlockout("BlockoutData"))
                If cachedBlockoutData.Length > 0 Then
                    Dim js As WJsonSerializer = New WJsonSerializer
                    Dim arrBlockoutData As Array = js.DeserializeArray(cachedBlockoutData)
                    If arrBlockoutData IsNot Nothing Then
                        For Each bod As ASObject In arrBlockoutData
                            blockoutRow = dtBlockout.NewRow
                            blockoutRow("CalendarDate") = u.OverrideBlank(bod("CalendarDate"))
                            blockoutRow("UserKey") = u.OverrideBlank(bod("UserKey"), 0, "")
                            blockoutRow("Subject") = u.OverrideBlank(bod("Subject"))
                            blockoutRow("EventStart") = bod("EventStart")
                            blockoutRow("EventEnd") = bod("EventEnd")
                            blockoutRow("TimeZoneIndex") = u.OverrideBlank(bod("TimeZoneIndex"), 35, "")
                            blockoutRow("AllDayEvent") = u.OverrideBlank(bod("AllDayEvent"), 0, "")
                            blockoutRow("CalendarKey") = u.OverrideBlank(bod("CalendarKey"), 0, "")
                            blockoutRow("CompanyKey") = companyKey
                            blockoutRow("OfficeKey") = u.OverrideBlank(bod("OfficeKey"), 0, "")
                            dtBlockout.Rows.Add(blockoutRow)
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            retVal = -3
        End Try

        ' The calendars are rebuilt when the cache call returned less than 1 or threw (-3). Rows
        ' already read from the cache for a return of 0 or -1 are discarded here.
        If retVal < 1 Then
            dtBlockout.Rows.Clear()
            Dim userTimeZone As Long = 35
            d.RemoveParameters()
            d.AddParameter("@UserKey", userKey)
            Dim user As DataRow = d.ExecuteDataRow("sptUserGet")
            If user IsNot Nothing Then
                userTimeZone = u.OverrideNull(user("TimeZoneIndex"), 35)
            End If
            Dim mcm As MobileCalendarManager = New MobileCalendarManager(companyKey, userKey, "ListManagerGetBlockoutDays", tzs, userTimeZone, 1033, False, "", "")

            If connectionString.Length > 0 Then
                mcm.setD(d, TMSettings)
            End If

            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@CompanyOnly", 0)
            Dim arrCals As Array = u.getArrayFromDataTable(d.ExecuteDataTable("spCalendarManagerGetAllCompanyCalendars"))
            Dim arrDisplayCalendars As ArrayList = New ArrayList
            For Each row As ASObject In arrCals
                MobileCalendarManager.updateDisplayCalendar(arrDisplayCalendars, u.OverrideBlank(row("CMFolderKey"), 0, ""), True, row)
            Next

            '4/20/2020 - date range limited due to a timeout
            Dim prevStart As Date = Today.AddYears(-2).AddMonths(-1)
            Dim futureEnd As Date = Today.AddYears(5)
            Dim blockoutEvents As Array = mcm.getEvents(arrDisplayCalendars.ToArray, prevStart, futureEnd, True, False, False, False, True, False, False)
            Dim evtUserKey As Long
            For Each row As ASObject In blockoutEvents
                evtUserKey = u.OverrideBlank(row("userKey"), 0, "")
                ' Events with no user are stored under -1. isBlockoutDay treats a "-1" entry as
                ' blocking the day for every user.
                If evtUserKey = 0 Then
                    evtUserKey = -1
                End If
                Dim events As Array = row("events")
                If events IsNot Nothing Then
                    Dim dw As DateTime
                    Dim dayFmt As String
                    Dim dayCount As Long
                    Dim fromDate As DateTime
                    Dim toDate As DateTime
                    Dim subj As String
                    Dim evtStart As DateTime
                    Dim evtEnd As DateTime
                    For Each evt As ASObject In events
                        Dim d1 As ASObject = evt("data")
                        If d1 IsNot Nothing Then
                            evtStart = d1("EventStart")
                            evtEnd = d1("EventEnd")
                            fromDate = d1("EventStart")
                            toDate = d1("EventEnd")
                            subj = d1("Subject")
                            If u.OverrideBlank(d1("AllDayEvent"), 0, "") = 1 Then
                                If Hour(d1("EventStart")) > 12 Then
                                    'event start is at the very end of the day
                                    fromDate = DateAdd(DateInterval.Day, 1, d1("EventStart"))
                                End If
                                If Hour(d1("EventEnd")) < 12 Then
                                    'event end is on the very beginning of the day
                                    toDate = DateAdd(DateInterval.Day, -1, d1("EventEnd"))
                                End If
                            End If
                            ' Every date the event touches, taken after the all-day shifts above. For
                            ' example, 09:00 Monday to 17:00 Wednesday is 3 days, 23:00 to 01:00 is 2, and
                            ' an end exactly at midnight does not count its date.
                            dayCount = DateDiff(DateInterval.Day, fromDate.Date, toDate.AddTicks(-1).Date) + 1
                            If dayCount <= 0 Then
                                dayCount = 1
                            End If
                            ' The round trip through a short date string drops the time of day, so
                            ' dw steps at midnight.
                            fromDate = fromDate.ToShortDateString
                            ' toDate is recomputed from fromDate and dayCount, so the range always
                            ' covers exactly dayCount days starting at fromDate.
                            toDate = DateAdd(DateInterval.Day, dayCount - 1, fromDate)
                            dw = fromDate
                            Do While dw <= toDate
                                dayFmt = getDayFormat(dw)
                                blockoutRow = dtBlockout.NewRow
                                blockoutRow("CalendarDate") = dayFmt
                                blockoutRow("UserKey") = evtUserKey
                                blockoutRow("Subject") = subj
                                blockoutRow("EventStart") = evtStart
                                blockoutRow("EventEnd") = evtEnd
                                blockoutRow("TimeZoneIndex") = u.OverrideBlank(d1("TimeZoneIndex"), 35, "")
                                blockoutRow("AllDayEvent") = u.OverrideBlank(d1("AllDayEvent"), 0, "")
                                blockoutRow("CalendarKey") = u.OverrideBlank(d1("CalendarKey"), 0, "")
                                blockoutRow("CompanyKey") = companyKey
                                dtBlockout.Rows.Add(blockoutRow)
                                dw = DateAdd(DateInterval.Day, 1, dw)
                            Loop
                        End If
                    Next
                End If
            Next
        End If

        Dim retArr As Array = u.getArrayFromDataTable(dtBlockout)
        Dim retVar As New ASObject
        Dim dt As String
        Dim uk As Long
        Dim key As String
        For Each row As ASObject In retArr
            dt = u.OverrideBlank(row("CalendarDate"))
            ' The result maps each yyyyMMdd day to a set of keys (user key, "-1" or "-2|office"),
            ' each set to True. Duplicate rows for the same day and key collapse into one entry.
            If retVar(dt) Is Nothing Then
                retVar(dt) = New ASObject
            End If
            uk = u.OverrideBlank(row("UserKey"), 0, "")
            ' Rows with user key -2 are keyed per office as "-2|officeKey", which matches the
            ' office lookup in isBlockoutDay.
            If uk = -2 Then
                key = "-2|" & u.OverrideBlank(row("OfficeKey"), 0, "").ToString
            Else
                key = uk.ToString
            End If
            retVar(dt)(key) = True
        Next
        Return retVar
    End Function

    ''' <summary>
    ''' Builds the yyyyMMdd day key with zero padding, e.g. 5 March of a year gives year &amp;
    ''' "0305".
    ''' </summary>
    Private Shared Function getDayFormat(dte As Date) As String
        Dim s As String = ""
        Dim p As String = ""
        s = dte.Year
        p = dte.Month
        If Len(p) = 1 Then
            p = "0" & p
        End If
        s &= p
        p = dte.Day
        If Len(p) = 1 Then
            p = "0" & p
        End If
        s &= p
        Return s
    End Function

    Public Shared Function loadForAssignment(ByRef taskUser As ASObject, Optional setOffsetColumns As Boolean = True, Optional includeActualHours As Boolean = True, Optional connectionString As String = "", Optional actualHourPrevCutoffDate As Date = Nothing, Optional list As Array = Nothing, Optional hours As Array = Nothing, Optional defaultToday As Date = Nothing) As Array
        'CREATED: 8/5/2011
        Dim d = getDAL(connectionString)
        Dim u As New Utilities

        'set when any actual hour rows are present
        Dim areActualHoursPresent As Boolean = False

        ' Passing a list skips the query. hours must then also be passed, or actual hours are not
        ' totalled.
        If list Is Nothing Then
            d.RemoveParameters()
            d.AddParameter("@TaskUserKey", u.OverrideBlank(taskUser("TaskUserKey"), 0, ""))
            d.AddParameter("@IncludeActualHours", u.DBBoolValue(includeActualHours))
            '5/28/2013 - running both queries simultaneously
            Dim ds As DataSet = d.ExecuteDataset("sptTaskUserHourGet")
            list = u.getArrayFromDataTable(ds.Tables(0))
            If includeActualHours Then
                hours = u.getArrayFromDataTable(ds.Tables(1))
            End If
        End If
        If setOffsetColumns Then
            For Each row As ASObject In list
                taskUser("Offset_" & u.OverrideBlank(row("Offset"), 0, "").ToString) = u.OverrideBlank(row("Hours"), 0, "", 2)
            Next
        End If

        ' Any failure here is ignored, and ProjectKey and WorkAnyDay keep their previous values.
        Try
            'taskUser may already have these keys, if the call is coming from within the recalc structure.  otherwise, we have to go to the database to get a ProjectKey
            If u.OverrideBlank(taskUser("ProjectKey"), 0, "") = 0 Or taskUser("WorkAnyDay") Is Nothing Then
                d.RemoveParameters()
                d.AddParameter("@TaskUserKey", u.OverrideBlank(taskUser("TaskUserKey"), 0, ""))
                Dim tuRow = d.ExecuteDataRow("sptTaskUserGet")
                If tuRow IsNot Nothing Then
                    taskUser("ProjectKey") = u.OverrideNull(tuRow("ProjectKey"), 0)
                    taskUser("WorkAnyDay") = u.OverrideNull(tuRow("WorkAnyDay"), 0)
                End If
            End If
        Catch ex As Exception
        End Try

        'calculate total actual hours

        If includeActualHours And (Not hours Is Nothing) Then
            Dim actualHourList As ASObject = New ASObject
            ' An unset date equals #12:00:00 AM#, so both cutoffs default to the server's today.
            Dim actualHourCutoff As DateTime = IIf(actualHourPrevCutoffDate = #12:00:00 AM#, Today, actualHourPrevCutoffDate)
            Dim defaultRefDate As DateTime = IIf(defaultToday = #12:00:00 AM#, Today, defaultToday)
            Dim lngPrevCutRef As Long = getPreviousMonday(actualHourCutoff).Ticks
            Dim prevHours As Double = 0
            Dim cutval As String
            Dim ah As Double
            Dim totalActualHours As Double = 0
            Dim workDate As DateTime
            Dim workWk As Long
            areActualHoursPresent = hours.Length > 0
            For Each ahrow As ASObject In hours
                workDate = ahrow("WorkDate")
                ' Hours on or after the reference date count as 0 but still create their week
                ' entry.
                If (workDate < defaultRefDate) Then
                    ah = u.OverrideBlank(ahrow("ActualHours"), 0, "", 2)
                Else
                    ah = 0
                End If
                totalActualHours += ah
                workWk = getPreviousMonday(workDate).Ticks
                ' PrevHours sums weeks before the cutoff's week. With a Wednesday cutoff, hours on
                ' the previous Friday count and hours on that Monday do not.
                If workWk < lngPrevCutRef Then
                    prevHours += ah
                End If
                cutval = workWk.ToString
                If actualHourList.Contains(cutval) Then
                    actualHourList(cutval) = u.OverrideBlank(actualHourList(cutval), 0, "", 2) + ah
                Else
                    actualHourList(cutval) = ah
                End If
            Next

            taskUser("TotActualHours") = totalActualHours
            ' RemainingHours goes negative when actuals exceed the planned hours.
            taskUser("RemainingHours") = u.OverrideBlank(taskUser("Hours"), 0, "", 2) - totalActualHours
            taskUser("ActualHoursList") = actualHourList
            taskUser("PrevHours") = prevHours
            taskUser("ActualHoursPresent") = areActualHoursPresent

        End If
        Return list

    End Function

    Public Shared Function loadBucketListForTaskUserList(list As Array, Optional taskUserKeyField As String = "TaskUserKey", Optional connectionString As String = "") As Array
        Dim d = getDAL(connectionString)
        Dim u As New Utilities
        ' The leading 0 keeps the IN list valid when the input list is empty.
        Dim txt As String = "0"
        For Each row As ASObject In list
            txt &= "," & u.OverrideBlank(row(taskUserKeyField), 0, "").ToString
        Next
        ' Rows come back grouped by task user with offsets ascending.
        Dim sql As String = "SELECT" & vbTab & "* FROM" & vbTab & "tTaskUserHour  (nolock) WHERE" & vbTab & "TaskUserKey IN (" & txt & ") ORDER BY TaskUserKey, Offset"
        Return u.getArrayFromDataTable(d.ExecuteDataTable(CommandType.Text, sql))
    End Function

    Public Shared Function recalcRequired(taskUser As DataRowView, Optional forceCheckActualRecalcDate As Boolean = False) As Boolean
        Return recalcRequired(taskUser.Row, forceCheckActualRecalcDate)
    End Function

    Public Shared Function recalcRequired(taskUser As DataRow, Optional forceCheckActualRecalcDate As Boolean = False) As Boolean
        Dim u As New Utilities
        Return recalcRequired(u.getASObjectFromDataRow(taskUser), forceCheckActualRecalcDate)
    End Function

    ''' <summary>
    ''' Nothing is never due. A set RecalcRequired flag always is. Otherwise the date check applies
    ''' only when actuals are present or the check is forced.
    ''' </summary>
    Public Shared Function recalcRequired(taskUser As ASObject, Optional forceCheckActualRecalcDate As Boolean = False) As Boolean
        If taskUser Is Nothing Then
            Return False
        End If
        Dim u As New Utilities
        If u.OverrideBlank(taskUser("RecalcRequired"), 0, "") = 1 Then
            Return True
        Else
            If forceCheckActualRecalcDate Or u.OverrideBlank(taskUser("ActualHoursPresent"), False, "") Then
                If Not IsDate(taskUser("ActualHourRecalcDate")) Then
                    Return True
                End If
                ' Actuals are re-spread once per week. A recalculation date before this week's
                ' Monday, by server date, forces a recalculation.
                If taskUser("ActualHourRecalcDate") < getPreviousMonday(Today) Then
                    Return True
                End If
            End If
            Return False
        End If
    End Function

    ''' <summary>
    ''' Weeks run Monday to Sunday, and the time of day is kept.
    ''' </summary>
    Public Shared Function getPreviousMonday(dte As Date) As Date
        Select Case dte.DayOfWeek
            Case DayOfWeek.Sunday
                ' Sunday closes the week, so it maps back 6 days rather than forward.
                Return dte.AddDays(-6)
            Case Else
                ' For example, a Wednesday (DayOfWeek 3) moves back 2 days.
                Return dte.AddDays(1 - dte.DayOfWeek)
        End Select
    End Function

    Public Shared Function thisMonday(Optional companyToday As Date = Nothing) As Date
        If companyToday = Nothing Then
            companyToday = Today
        End If

        Return getPreviousMonday(companyToday)
    End Function

    ''' <summary>
    ''' Arrays are indexed by DayOfWeek, with Sunday at 0. A WeekendBucket of 0 means Monday to
    ''' Friday.
    ''' </summary>
    Private Sub addProjectWorkDay(projRow As DataRow)
        If u.OverrideNull(projRow("WeekendBucket"), 0) = 0 Then
            projectWorkDays.Item(u.OverrideNull(projRow("ProjectKey"), 0).ToString) = {0, 1, 1, 1, 1, 1, 0}
        Else
            Dim newArray(6) As Int16
            newArray(0) = u.OverrideNull(projRow("WorkSun"), 0)
            newArray(1) = u.OverrideNull(projRow("WorkMon"), 0)
            newArray(2) = u.OverrideNull(projRow("WorkTue"), 0)
            newArray(3) = u.OverrideNull(projRow("WorkWed"), 0)
            newArray(4) = u.OverrideNull(projRow("WorkThur"), 0)
            newArray(5) = u.OverrideNull(projRow("WorkFri"), 0)
            newArray(6) = u.OverrideNull(projRow("WorkSat"), 0)
            projectWorkDays.Item(u.OverrideNull(projRow("ProjectKey"), 0).ToString) = newArray
        End If

    End Sub

    Private Sub createWorkDays(row As AssignmentRow)
        'Note: This is only a sub do not add order by statements as this isn't how we obtain projects levels order of precedence

        Dim projWeekEndBucket As Boolean = False
        Dim projKey As Long = u.OverrideBlank(row.taskUserRow("ProjectKey"), 0, "")
        If projKey > 0 Then
            ' Each project's days and WeekendBucket are fetched once per instance and reused for later rows.
            If projectWorkDays.Item(projKey.ToString) Is Nothing Then
                d.RemoveParameters()
                d.AddParameter("@ProjectKey", projKey)
                Dim projRow As DataRow = d.ExecuteDataRow("sptProjectGetWorkDays")
                If projRow IsNot Nothing Then
                    projectWeekEndBuckets.Item(projKey.ToString) = u.DBBool(u.OverrideNull(projRow("WeekendBucket"), 0))
                    addProjectWorkDay(projRow)
                    row.bucketPerWeek = u.OverrideNull(projRow("BucketPerWeek"), 0) = 1
                End If
            End If
            projWeekEndBucket = projectWeekEndBuckets.Item(projKey.ToString)

        Else
            ' Without a project, the company-level WeekendBucket preference decides.
            Dim f As New Functions(d)
            projWeekEndBucket = u.DBBool(u.OverrideNull(f.GetPreference(companyKey, "WeekendBucket"), 0))

        End If

        ' Precedence: WorkAnyDay gives all seven days, then the project's own days, then Monday to
        ' Friday.
        If projWeekEndBucket Then
            If u.OverrideBlank(row.taskUserRow("WorkAnyDay"), 0, "") = 1 Then
                row.workDays = {1, 1, 1, 1, 1, 1, 1}
            Else
                If projectWorkDays.Item(projKey.ToString) Is Nothing Then
                    row.workDays = {0, 1, 1, 1, 1, 1, 0}
                Else
                    row.workDays = projectWorkDays.Item(projKey.ToString)
                End If
            End If
        Else
            'old school!
            row.workDays = {0, 1, 1, 1, 1, 1, 0}
        End If
        ' Covers rows whose project was already cached, or that have no project, so bucketPerWeek
        ' is still unset.
        If row.bucketPerWeek = TriState.UseDefault Then
            d.RemoveParameters()
            d.AddParameter("@ProjectKey", projKey)
            Dim cRow As DataRow = d.ExecuteDataRow("sptProjectGetWorkDays")
            If cRow IsNot Nothing Then
                row.bucketPerWeek = u.OverrideNull(cRow("BucketPerWeek"), 0) = 1
            End If
        End If
        If row.bucketPerWeek = TriState.UseDefault Then
            'finally, default to false
            row.bucketPerWeek = TriState.False
        End If
    End Sub

    Public Sub recalcBucketRow(rowItem As ASObject, planStart As Date, planComplete As Date, planDuration As Long, Optional setOffsetColumns As Boolean = False)
        loadBlockoutDays()
        Dim arow As New AssignmentRow(rowItem, planStart, planComplete, planDuration, blockoutDays, companyToday, connectionString)
        ' createWorkDays has to run after the constructor and before calcHours. The constructor's
        ' loadForAssignment call fills ProjectKey and WorkAnyDay on the row when they are missing,
        ' and calcHours indexes workDays by day of week.
        createWorkDays(arow) 'MUST indicate no order by statement in sub or perform order by above
        Dim arrBuckets() As Bucket = arow.calcHours()
        ' With no change only the recalculation flag and its date are reset, and the stored
        ' buckets stay as they are.
        If arrBuckets IsNot Nothing Then
            saveRow(u.OverrideBlank(arow.taskUserRow("TaskUserKey"), 0, ""), arrBuckets, arow.manualAdjustment, True)
            If setOffsetColumns Then
                Dim totalHours As Double = 0
                For Each bkt As Bucket In arrBuckets
                    With bkt
                        arow.taskUserRow("Offset_" & .offset.ToString) = .hours
                        totalHours += .hours
                        ' Actual_ columns are set only for past weeks with nonzero actuals.
                        If .prevWeek And Not .actualHours = 0 Then
                            'Corrupt actuals in the list
                            arow.taskUserRow("Actual_" & .offset.ToString) = .actualHours
                        End If
                    End With
                Next
            End If
        Else
            clearRecalcRequired(u.OverrideBlank(arow.taskUserRow("TaskUserKey"), 0, ""))
        End If
    End Sub

    ''' <summary>
    ''' Also stamps ActualHourRecalcDate, which recalcRequired compares against the current week's
    ''' Monday.
    ''' </summary>
    Private Sub clearRecalcRequired(taskUserKey As Long)
        d.RemoveParameters()
        d.ExecNonQuery(CommandType.Text, "UPDATE tTaskUser SET RecalcRequired = 0, ActualHourRecalcDate = GETDATE() WHERE TaskUserKey = " & taskUserKey)
    End Sub

    Private Sub loadBlockoutDays()
        ' Blockout days are loaded once per instance and reused for every row.
        If blockoutDays Is Nothing Then
            blockoutDays = getBlockoutDays(companyKey, userKey, tzs, connectionString, TMSettings)
        End If
    End Sub

    Private Class AssignmentRow
        Public taskUserRow As ASObject
        Public manualAdjustment As Boolean
        Public planStart As Date = Nothing
        Public planComplete As Date = Nothing
        Public aPlanStart As Date = Nothing
        Public aPlanComplete As Date = Nothing
        Public planDuration As Long = 0
        Public taskBuckets() As Bucket
        Public actualHoursPresent As Boolean = False
        Public actualHoursList As ASObject

        Public workDays As Array
        Public bucketPerWeek As TriState = TriState.UseDefault

        Private existingBuckets() As Bucket
        Private blockoutDays As ASObject
        Private companyToday As Date
        Private u As New Utilities

        Public Sub New(taskUserRow As ASObject, planStart As Date, planComplete As Date, planDuration As Long, blockoutDays As ASObject, companyToday As Date, Optional connectionString As String = "")
            Me.taskUserRow = taskUserRow
            Me.planStart = planStart
            Me.planComplete = planComplete
            Me.planDuration = planDuration
            Me.blockoutDays = blockoutDays
            Me.companyToday = companyToday
            If IsDate(taskUserRow("APlanStart")) Then
                aPlanStart = taskUserRow("APlanStart")
            End If
            If IsDate(taskUserRow("APlanComplete")) Then
                aPlanComplete = taskUserRow("APlanComplete")
            End If
            manualAdjustment = u.DBBool(u.OverrideBlank(taskUserRow("ManualAdjustment"), 0, ""))

            actualHoursPresent = u.OverrideBlank(taskUserRow("ActualHoursPresent"), False, "")
            actualHoursList = taskUserRow("ActualHoursList")

            ' Existing buckets are read without actual hours and without offset columns. The
            ' manual-adjustment matching in calcHours assumes they arrive in ascending offset
            ' order.
            Dim arrExistingBuckets As Array = loadForAssignment(taskUserRow, False, False, connectionString, #12:00:00 AM#, Nothing, Nothing, companyToday)
            ' An empty result gives ReDim (-1), an empty array.
            ReDim existingBuckets(arrExistingBuckets.Length - 1)
            Dim ix As Long = 0
            For Each b As ASObject In arrExistingBuckets
                existingBuckets(ix) = New Bucket(u.OverrideBlank(b("Offset"), 0, ""), u.OverrideBlank(b("Hours"), 0, "", 2))
                ix += 1
            Next
            Dim arrBuckets() As Bucket = createBuckets(planStart, planComplete, companyToday)
            ReDim taskBuckets(arrBuckets.Length - 1)
            taskBuckets = arrBuckets
        End Sub

        Private Function createBuckets(localPlanStart As Date, localPlanComplete As Date, Optional companyToday As Date = Nothing) As Bucket()
            Dim buckets As New ArrayList
            If localPlanStart <> #12:00:00 AM# Then
                Dim d As Date = localPlanStart
                Dim dw As DayOfWeek = d.DayOfWeek
                Dim bucketStart As Date = getPreviousMonday(localPlanStart)
                Dim bucketEnd As Date = bucketStart.AddDays(6)

                ' Offsets are 0-based week indexes from the week containing the start date.
                buckets.Add(New Bucket(bucketStart, bucketEnd, buckets.Count, thisMonday(companyToday)))
                If localPlanComplete <> #12:00:00 AM# Then
                    ' Weeks are added until one ends after completion. For example, a start on
                    ' Wednesday and a completion on the following Tuesday give two
                    ' Monday-to-Sunday buckets.
                    Do While bucketEnd <= localPlanComplete
                        bucketStart = bucketEnd.AddDays(1)
                        bucketEnd = bucketStart.AddDays(6)
                        buckets.Add(New Bucket(bucketStart, bucketEnd, buckets.Count, thisMonday(companyToday)))
                    Loop
                End If
            End If
            ' With no start date, buckets.Count is 0 and this declares an empty array, not
            ' Nothing.
            Dim bucketArr(buckets.Count - 1) As Bucket
            Dim ix As Long = 0
            For Each bkt As Bucket In buckets
                bucketArr(ix) = bkt
                ix += 1
            Next
            Return bucketArr
        End Function

        Public Function calcHours() As Bucket()
            Dim needToUpdateTUH As Boolean = False 'if false, hours are the same, no point in continuing on this specific row

            Dim totHours As Double = u.OverrideBlank(taskUserRow("Hours"), 0, "", 2)
            Dim percComp As Long = u.OverrideBlank(taskUserRow("PercComp"), 0, "")
            Dim workDaysTot As Long = 1
            Dim bkt As Bucket
            Dim buckets() As Bucket = taskBuckets
            Dim calcStart As Date
            Dim calcComplete As Date
            Dim hoursPerDay As Double
            Dim startIx As Long
            Dim ix As Long
            Dim wasActual As Boolean
            Dim ah As Double
            Dim ebIx As Long = 0
            If taskBuckets.Length > 0 Then
                calcStart = planStart
                calcComplete = planComplete
                ' APlanStart and APlanComplete are clamped into the plan range. When work
                ' continues past the company's today, calculation starts at today.
                If aPlanStart <> #12:00:00 AM# Or aPlanComplete <> #12:00:00 AM# Then
                    'actual plan dates narrow the range that is recalculated
                    If aPlanStart <> #12:00:00 AM# Then
                        If aPlanStart < planStart Then
                            aPlanStart = planStart
                        End If
                        calcStart = aPlanStart
                        If companyToday > calcStart Then
                            If aPlanComplete <> #12:00:00 AM# And aPlanComplete > companyToday Then
                                calcStart = companyToday
                            Else
                                If planComplete > companyToday Then
                                    calcStart = companyToday
                                End If
                            End If
                        End If
                    End If
                    If aPlanComplete <> #12:00:00 AM# Then
                        If aPlanComplete > planComplete Then
                            aPlanComplete = planComplete
                        End If
                        calcComplete = aPlanComplete
                    End If
                    buckets = createBuckets(calcStart, calcComplete, companyToday)
                End If
                ' Days before the company's today never receive planned hours.
                If companyToday > calcStart Then
                    calcStart = companyToday
                End If

                'count the working days that the hours are spread over
                If bucketPerWeek Then
                    ' Per-week buckets count five days for each week, and percent complete does
                    ' not reduce the total here.
                    workDaysTot = buckets.Length * 5
                Else
                    If percComp > 0 Then
                        ' Only the unfinished share is spread. For example, 40 hours at 25 percent
                        ' complete leaves 30 hours.
                        totHours = (1 - percComp / 100) * totHours
                    End If
                    ' The day count is inclusive of both ends. Only configured work days that are
                    ' not blocked out are counted.
                    Dim dayCount As Long = DateDiff(DateInterval.Day, calcStart, calcComplete) + 1
                    Dim dayDate As Date = calcStart
                    Dim dow As DayOfWeek
                    workDaysTot = 0
                    For dayIx As Long = 0 To dayCount - 1
                        dow = dayDate.DayOfWeek
                        If workDays(dow) = 1 Then
                            If Not isBlockoutDay(dayDate) Then
                                workDaysTot += 1
                            End If
                        End If
                        dayDate = dayDate.AddDays(1)
                    Next
                End If
                ' Keeps the division defined when no working day is left. The whole total then
                ' becomes the per-day rate.
                If workDaysTot = 0 Then
                    workDaysTot = 1
                End If
                ' For example, 30 hours over 12 working days gives 2.5 hours per day.
                hoursPerDay = totHours / workDaysTot

                'keep the offsets of the original buckets when the recalculated range starts later
                startIx = 0
                ix = 0
                For Each bkt In taskBuckets
                    ' Aligns the narrowed buckets with the full plan range. If the narrowed range
                    ' starts in the third week of the plan, startIx is 2 and the offsets become 2,
                    ' 3, and so on. When no start date matches, the offsets stay 0-based.
                    If buckets(0).startDate = bkt.startDate Then
                        startIx = ix
                        Exit For
                    End If
                    ix += 1
                Next
                If startIx > 0 Then
                    ix = startIx
                    For Each bkt In buckets
                        bkt.offset = ix
                        ix += 1
                    Next
                End If

                needToUpdateTUH = True
                If manualAdjustment Then
                    'if manualAdjustment is true, we are not resetting hours for an existing bucket
                    'we only want to add or delete buckets from the existing bucket set
                    needToUpdateTUH = buckets.Length < existingBuckets.Length
                    ' With a manual adjustment only a shrinking bucket set forces a save. The
                    ' actual-hours section below can still set needToUpdateTUH.
                    Dim eb As Bucket
                    ' ebIx is not reset between buckets. Both arrays are walked once in ascending
                    ' offset order, and an existing bucket whose offset has been passed is not
                    ' revisited.
                    For bix As Long = 0 To buckets.Length - 1
                        bkt = buckets(bix)
                        'find the matching existing bucket
                        For ebIx = ebIx To existingBuckets.Length - 1
                            eb = existingBuckets(ebIx)
                            If eb.offset = bkt.offset Then
                                bkt.hours = eb.hours
                                ebIx += 1
                                Exit For
                            End If
                            If eb.offset > bkt.offset Then
                                Exit For
                            End If
                        Next
                    Next
                Else 'manual adjustment not set
                    Dim totHoursAssigned As Double = 0
                    Dim defaultBucketHours As Double = IIf(((bucketPerWeek) And (buckets.Length > 0)), totHours / buckets.Length, 0)
                    Dim bucketHours As Double
                    ' At 100 percent or more no hours are assigned, and every bucket keeps its
                    ' initial 0.
                    If percComp < 100 Then
                        For bix As Long = 0 To buckets.Length - 1
                            bkt = buckets(bix)
                            If bix = buckets.Length - 1 Then
                                'last bucket, set bucket hours to difference between total hours and total hours used for previous buckets
                                bucketHours = totHours - totHoursAssigned
                                bkt.bucketDays = calcBucketDays(calcStart, calcComplete, bkt.startDate, bkt.endDate)
                            Else
                                'any bucket except the last one
                                If bucketPerWeek Then
                                    'equally divide hours between weeks
                                    bucketHours = defaultBucketHours
                                Else
                                    ' With partial completion, past weeks get no planned hours,
                                    ' since the total was already reduced by the completed share.
                                    If percComp > 0 And bkt.prevWeek Then
                                        bucketHours = 0
                                    Else
                                        With bkt
                                            .bucketDays = calcBucketDays(calcStart, calcComplete, .startDate, .endDate)
                                            ' Rounding can leave a remainder that the last bucket
                                            ' absorbs. For example, 10 hours over 3 days is 3.3333
                                            ' per day: a 2-day bucket gets 6.67 and the last 1-day
                                            ' bucket gets 10 - 6.67 = 3.33.
                                            bucketHours = Math.Round(hoursPerDay * .bucketDays.count, 2)
                                        End With
                                    End If
                                End If
                                ' Caps each bucket so the running total never exceeds totHours.
                                If totHoursAssigned + bucketHours > totHours Then
                                    bucketHours = totHours - totHoursAssigned
                                End If
                                totHoursAssigned += bucketHours
                            End If
                            bkt.hours = bucketHours
                        Next
                    End If
                End If

                Dim totHoursUsed As Double
                Dim totActHours As Double
                Dim ahMatchesBucket As Boolean
                Dim wh As Double
                Dim remainingHours As Double
                wasActual = False
                ' Actual hours replace planned hours only for daily spreading, not for per-week
                ' buckets.
                If actualHoursPresent And Not bucketPerWeek Then
                    totActHours = 0
                    Dim locTotDays As Long = 0
                    totHoursUsed = 0
                    If manualAdjustment Then
                        For bix As Long = 0 To buckets.Length - 1
                            bkt = buckets(bix)
                            With bkt
                                If .prevWeek Then
                                    ' With a manual adjustment the planned hours stay as they are.
                                    ' Actuals go into actualHours, which saveRow uses for past
                                    ' weeks.
                                    .actualHours = getActualHoursForWeek(.startDate, bix = 0)
                                    needToUpdateTUH = True
                                End If
                            End With
                        Next
                    Else
                        Dim conversionDone As Boolean = False
                        Dim locDays As Integer
                        For bix As Long = 0 To buckets.Length - 1
                            bkt = buckets(bix)
                            ahMatchesBucket = False
                            With bkt
                                wh = .hours
                                ' For the first bucket (bix = 0), actuals from all earlier weeks
                                ' are folded in, so hours logged before the calculated range still
                                ' count.
                                If .prevWeek Then
                                    'past weeks take the actual hours
                                    .hours = getActualHoursForWeek(.startDate, bix = 0)
                                    ahMatchesBucket = True
                                    needToUpdateTUH = True
                                    totActHours += .hours
                                    wasActual = True
                                Else
                                    If percComp = 0 Then
                                        If Not conversionDone Then
                                            'first future week: spread the remaining hours over the remaining days
                                            hoursPerDay = 0
                                            ' If no past week took actuals, this first future week
                                            ' also absorbs all earlier actuals.
                                            ah = getActualHoursForWeek(.startDate, Not wasActual)
                                            totHoursUsed += ah
                                            totActHours += ah
                                            remainingHours = totHours - totActHours
                                            conversionDone = True
                                            ' The rest is spread over the bucket days of this and
                                            ' later buckets. For example, 40 total with 22 actual
                                            ' leaves 18; with 3 days in this week and 5 in the
                                            ' next, that is 2.25 per day, giving 6.75 and 11.25.
                                            If remainingHours > 0 Then
                                                locDays = bkt.bucketDays.count
                                                ' locTotDays starts from this bucket's days only
                                                ' when that count is positive, and later buckets are
                                                ' added on top.
                                                If locDays > 0 Then locTotDays = locDays
                                                For buckTot As Long = bix + 1 To buckets.Length - 1
                                                    locTotDays += u.OverrideBlank(buckets(buckTot).bucketDays.count, 0, "")
                                                Next
                                                If locTotDays > 0 Then
                                                    hoursPerDay = remainingHours / locTotDays
                                                End If
                                            Else
                                                remainingHours = 0
                                            End If
                                            .hours = Math.Round(hoursPerDay * u.OverrideBlank(locDays, 0, ""), 2)
                                            ahMatchesBucket = True
                                        Else
                                            .hours = Math.Round(hoursPerDay * .bucketDays.count, 2)
                                            ahMatchesBucket = True
                                        End If
                                    End If
                                End If
                                If bix < buckets.Length - 1 Or percComp > 0 Then
                                    If Not .prevWeek Then
                                        'do not let a bucket go over the hours that are left
                                        If .hours > totHours - totHoursUsed Then
                                            .hours = Math.Round(totHours - totHoursUsed, 2)
                                            ahMatchesBucket = True
                                            needToUpdateTUH = True
                                        End If
                                    End If
                                    ' With partial completion, past-week actuals are left out of
                                    ' the running total used to cap later buckets.
                                    If percComp = 0 Or Not .prevWeek Then
                                        If ahMatchesBucket Then
                                            totHoursUsed += bkt.hours
                                        Else
                                            totHoursUsed += wh
                                        End If
                                    End If
                                Else
                                    'last bucket takes whatever is left
                                    If bix > 0 And (percComp = 0 Or ahMatchesBucket) And Not .prevWeek Then
                                        ' The last bucket gets the remainder so bucket hours sum
                                        ' to totHours. A negative remainder is stored as 0 by the
                                        ' hours setter.
                                        .hours = Math.Round(totHours - totHoursUsed, 2)
                                        ahMatchesBucket = True
                                        needToUpdateTUH = True
                                    End If
                                End If
                            End With
                        Next
                    End If
                End If
            End If
            ' Nothing tells the caller that no bucket changed, so no save is needed.
            If needToUpdateTUH Then
                Return buckets
            Else
                Return Nothing
            End If
        End Function

        Private Function calcBucketDays(localPlanStart As Date, localPlanComplete As Date, bucketStart As Date, bucketEnd As Date) As BucketDays
            Dim bd As BucketDays
            Dim bDt As Date
            ' A bucket entirely inside the plan range starts from the configured work days, and
            ' blocked-out days are then turned off.
            If localPlanStart <= bucketStart And localPlanComplete >= bucketEnd Then
                bd = New BucketDays(workDays)
                For ix As Integer = 0 To DateDiff(DateInterval.Day, bucketStart, bucketEnd)
                    bDt = bucketStart.AddDays(ix)
                    If isBlockoutDay(bDt) Then
                        bd.setBlockoutDay(bDt.DayOfWeek)
                    End If
                Next
            Else 'plan start is later in the bucket and/or plan complete is earlier in the bucket
                If localPlanStart > bucketStart Then
                    bucketStart = localPlanStart
                End If
                If localPlanComplete < bucketEnd Then
                    bucketEnd = localPlanComplete
                End If
                'Upon any changes here below, please see sptTaskUserHourGet and sptTaskUserHourRecalc. Should match.
                'a bucket ending on a weekend day that is not worked ends on the Friday before
                Dim wDay As DayOfWeek = bucketEnd.DayOfWeek
                ' For example, a range from Wednesday to a Sunday that is not worked ends on
                ' Friday, giving 3 bucket days.
                If wDay = DayOfWeek.Sunday And workDays(DayOfWeek.Sunday) <> 1 Then bucketEnd = bucketEnd.AddDays(-2)
                If wDay = DayOfWeek.Saturday And workDays(DayOfWeek.Saturday) <> 1 Then bucketEnd = bucketEnd.AddDays(-1)

                bd = New BucketDays
                ' The loop bound is inclusive, so both clipped ends are counted.
                For ix As Integer = 0 To DateDiff(DateInterval.Day, bucketStart, bucketEnd)
                    bDt = bucketStart.AddDays(ix)
                    If workDays(bDt.DayOfWeek) = 1 Then
                        If Not isBlockoutDay(bDt) Then
                            bd.setWorkingDay(bDt.DayOfWeek)
                        End If
                    End If
                Next
            End If
            If bd IsNot Nothing Then
                Return bd
            Else
                Return New BucketDays
            End If
        End Function

        Private Function isBlockoutDay(dte As Date) As Boolean
            ' Blockout keys come from getDayFormat as yyyyMMdd, so a day is found only when
            ' FormatICSDate with these arguments yields that same string.
            Dim dayKey As String = u.FormatICSDate(dte, False, "", "")
            Dim ofKey As Long = u.OverrideBlank(taskUserRow("OfficeKey"), 0, "")

            If blockoutDays(dayKey) IsNot Nothing Then
                ' A "-1" entry blocks the day for all users, before the office and user checks.
                If blockoutDays(dayKey)("-1") IsNot Nothing Then
                    Return True
                End If
                If ofKey > 0 Then
                    If blockoutDays(dayKey)("-2|" & ofKey.ToString) IsNot Nothing Then
                        Return True
                    End If
                End If

                If blockoutDays(dayKey)(u.OverrideBlank(taskUserRow("UserKey"))) IsNot Nothing Then
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Needs actualHoursList from loadForAssignment with actual hours included; it is reached
        ''' only when actualHoursPresent is set.
        ''' </summary>
        Private Function getActualHoursForWeek(dte As Date, Optional includePreviousWeeks As Boolean = False) As Double
            'can be exactly the week or a total of all prev hours
            'Scenario 1 -  hours in the week of the plan start
            'Scenario 2 -  total the sum of all previous hours
            Dim hours As Double = 0
            ' Week keys are Monday ticks as strings. Matches are exact, so the bucket start and
            ' the WorkDate-derived Monday must carry the same time of day.
            Dim cutVal As Long = dte.Ticks
            Dim vl As Long
            For Each itmHash As DictionaryEntry In actualHoursList
                vl = u.OverrideBlank(itmHash.Key, 0, "")
                If includePreviousWeeks Then
                    'get all hours present till the current week
                    If vl < cutVal Then
                        hours += itmHash.Value
                    ElseIf vl = cutVal Then
                        hours += itmHash.Value
                    End If
                Else
                    'get the current week's hours only
                    If vl = cutVal Then
                        Return itmHash.Value
                    End If
                End If
            Next
            Return hours
        End Function

    End Class

    Private Class Bucket
        Public startDate As Date
        Public endDate As Date
        Public offset As Long
        Public prevWeek As Boolean = False
        Public actualHours As Double = 0
        Private _bucketDays As BucketDays
        Private _hours As Double

        Public Property hours As Double
            Get
                Return _hours
            End Get
            Set(value As Double)
                ' Negative values are stored as 0, so subtracted remainders never go below zero.
                If value < 0 Then
                    _hours = 0
                Else
                    _hours = value
                End If
            End Set
        End Property

        Public Property bucketDays As BucketDays
            Get
                ' An unset value returns a new empty object with count 0, and changes to it are
                ' not kept.
                If _bucketDays Is Nothing Then
                    Return New BucketDays
                Else
                    Return _bucketDays
                End If
            End Get
            Set(value As BucketDays)
                _bucketDays = value
            End Set
        End Property

        Public Sub New(offset As Long, hours As Double)
            Me.offset = offset
            Me.hours = hours
        End Sub

        Public Sub New(startDate As Date, endDate As Date, offset As Long, thisMonday As Date)
            Me.startDate = startDate
            Me.endDate = endDate
            Me.offset = offset
            ' A bucket is a past week when it starts before the Monday of the company's current
            ' week.
            prevWeek = startDate < thisMonday
        End Sub

    End Class

    Private Class BucketDays
        Private workDays As New ASObject
        Private u As New Utilities

        Public Sub New()

        End Sub

        Public Sub New(arrWorkDays As Array)
            ' Nothing means Monday to Friday.
            If arrWorkDays Is Nothing Then
                setWorkingDay(DayOfWeek.Monday)
                setWorkingDay(DayOfWeek.Tuesday)
                setWorkingDay(DayOfWeek.Wednesday)
                setWorkingDay(DayOfWeek.Thursday)
                setWorkingDay(DayOfWeek.Friday)
            Else
                For ix As Integer = 0 To 6
                    If arrWorkDays(ix) = 1 Then
                        setWorkingDay(ix)
                    End If
                Next
            End If
        End Sub

        Public Sub setWorkingDay(day As DayOfWeek)
            setDay(day, True)
        End Sub

        Public Sub setBlockoutDay(day As DayOfWeek)
            setDay(day, False)
        End Sub

        Private Sub setDay(day As DayOfWeek, value As Boolean)
            ' Days are keyed by name, so each weekday counts at most once, and a blockout
            ' overrides a working flag.
            workDays(day.ToString) = value
        End Sub

        Public Function isWorkingDay(day As DayOfWeek) As Boolean
            Return u.OverrideBlank(workDays(day.ToString), False, "")
        End Function

        Public ReadOnly Property count As Integer
            Get
                Dim cnt As Integer = 0
                For Each itmHash As DictionaryEntry In workDays
                    If u.OverrideBlank(workDays(itmHash.Key), False, "") Then
                        cnt += 1
                    End If
                Next
                Return cnt
            End Get
        End Property

    End Class

    Public Sub save(Optional keyMap As Array = Nothing)
        Dim keyIx As Long
        Dim arrBuckets As Array
        Dim keyMapTable As Hashtable
        If keyMap IsNot Nothing Then
            keyMapTable = New Hashtable
            For Each itm As ASObject In keyMap
                keyMapTable.Add(itm("OldKey").ToString, itm("NewKey"))
            Next
        End If
        For Each kvp As DictionaryEntry In list
            keyIx = u.OverrideBlank(kvp.Key)
            'new rows have negative keys, map them to the saved keys
            If keyIx < 0 Then
                ' Negative keys without a mapping are saved as they are.
                If keyMapTable IsNot Nothing AndAlso keyMapTable.Contains(keyIx.ToString) Then
                    keyIx = keyMapTable(keyIx.ToString)
                End If
            End If
            ' Each list value must be an ArrayList of Bucket. Saves go through the full rewrite
            ' path.
            saveRow(keyIx, CType(kvp.Value, ArrayList).ToArray)
        Next
    End Sub

    Private Sub saveRow(taskUserKey As Long, buckets As Array, Optional manualAdjustment As TriState = TriState.UseDefault, Optional fromRecalc As Boolean = False)
        ' A Boolean argument converts to TriState.True (-1) or TriState.False (0), so this lookup
        ' runs only when no value is passed, as in save.
        If manualAdjustment = TriState.UseDefault Then
            d.RemoveParameters()
            Dim cmd As String = "SELECT ManualAdjustment FROM tTaskUser (nolock) WHERE TaskUserKey = " & taskUserKey
            Dim row As DataRow = d.ExecuteDataRow(CommandType.Text, cmd)
            If row IsNot Nothing Then
                If u.OverrideNull(row("ManualAdjustment"), 0) = 1 Then
                    manualAdjustment = TriState.True
                End If
            End If
        End If
        ' Only a manual-adjustment row coming from a recalculation takes this path. save always
        ' passes fromRecalc False and therefore rewrites the buckets in the Else branch.
        If manualAdjustment = TriState.True And fromRecalc Then
            'All we want to do for manual adjustment is update the 1 and only hour value for task user
            'No preserving of buckets needs to occur!
            Dim newHoursValue As Double = 0
            For Each bkt As Bucket In buckets
                With bkt
                    ' For example, past weeks with 6 actual hours and future buckets of 4 and 5
                    ' planned hours give a new total of 15.
                    If .prevWeek And Not fusionPastBucketCustomization Then
                        'past weeks only add in the actual hours, unless the fusionPastBucket customization is set
                        newHoursValue += .actualHours
                    Else
                        newHoursValue += .hours
                    End If
                End With
            Next
            'just reset the task user, ignore the existing buckets with recalc in use
            d.RemoveParameters()
            ' Invariant culture keeps the decimal point in the SQL text regardless of the server
            ' culture, e.g. 12.5 is written as "12.5" and never "12,5".
            d.ExecNonQuery(CommandType.Text, "UPDATE tTaskUser SET Hours = " & newHoursValue.ToString(System.Globalization.CultureInfo.InvariantCulture) & " WHERE TaskUserKey = " & taskUserKey)

            'the actuals are in the new hour total, now erase any buckets that start after the plan complete date
            d.RemoveParameters()
            ' Runs after the total is updated, so buckets past the plan completion are gone while
            ' their hours are already in the total.
            d.ExecNonQuery(CommandType.Text, "DELETE tTaskUserHour FROM tTaskUserHour tuh INNER JOIN vTaskUserHour v ON tuh.TaskUserKey = v.TaskUserKey AND tuh.Offset = v.Offset WHERE" & vbTab & "v.BucketStart > v.TaskPlanComplete AND tuh.TaskUserKey = " & taskUserKey)

        Else
            d.RemoveParameters()
            d.AddParameter("@TaskUserKey", taskUserKey)
            d.AddParameter("@Application", application)
            d.AddParameter("@TaskUserHourLogKey", SqlDbType.UniqueIdentifier, ParameterDirection.Output)
            d.ExecNonQuery("sptTaskUserHourDelete")
            ' The log key returned by the delete is needed by the cleanup call after all buckets
            ' are written.
            Dim hourLogKey As Guid = d.GetParameterValue("@TaskUserHourLogKey")

            Dim t1 As Date = Now
            For Each bkt As Bucket In buckets
                d.RemoveParameters()
                d.AddParameter("@TaskUserKey", taskUserKey)
                d.AddParameter("@Offset", bkt.offset)
                d.AddParameterDec("@Hours", bkt.hours)
                d.ExecNonQuery("sptTaskUserHourUpdate")
            Next
            Dim t2 As Date = Now
            ' The elapsed time is written in seconds (ticks / 10,000,000).
            Debug.WriteLine("TaskUserKey:" & taskUserKey & " Count:" & buckets.Length & " / " & (t2.Ticks - t1.Ticks) / 10000000)

            d.RemoveParameters()
            d.AddParameter("@TaskUserKey", taskUserKey)
            d.AddParameter("@BucketCalcApplication", application)
            d.ExecNonQuery("sptTaskUserUpdateBucketCalcApplication")

            d.RemoveParameters()
            d.AddParameter("@TaskUserHourLogKey", SqlDbType.UniqueIdentifier, hourLogKey)
            ' Runs only after every bucket row and the application stamp have been written.
            d.ExecNonQuery("sptTaskUserHourLogCleanup")
        End If

        ' Both paths clear the recalculation flag, including a manual row whose buckets were not
        ' rewritten.
        clearRecalcRequired(taskUserKey)

    End Sub

End Class

End Namespace
