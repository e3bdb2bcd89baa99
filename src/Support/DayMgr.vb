' Decides which calendar dates count as working days, and moves dates or measures spans across
' those days. LoadIdleDays fills a company or personal blockout table keyed by short date strings,
' either from a blockout cache or by expanding calendar events. The LoadProjectWorkDays overloads
' fill an eight-slot weekday mask. IsWorkDay combines these three sources. CalcDuration, both
' FindNextDate overloads, FindNextWorkDate and MoveDate step through dates and call IsWorkDay with
' only the company and project checks. The load methods must run first for blockouts to take
' effect; until then the tables are Nothing and the mask holds the Monday-to-Friday default set in
' the constructor.
Imports System.Web
Imports com.TheSilentGroup.Fluorine

Namespace Support

    ''' <summary>
    ''' Each instance keeps its own blockout tables and weekday mask, so load calls on one instance
    ''' affect only that instance's date calculations.
    ''' </summary>
    Public Class DayMgr
        ''' <summary>
        ''' Company blockout dates, with each key and value being the same ToShortDateString text.
        ''' It stays Nothing until LoadIdleDays runs with bCompany True, and while it is Nothing,
        ''' IsWorkDay treats every date as clear.
        ''' </summary>
        Private mhCompanyIdleDay As Hashtable
        ''' <summary>
        ''' Personal blockout dates, in the same format as the company table. IsWorkDay treats
        ''' Nothing as no blockouts, but IsPersonalDayOff needs this table loaded.
        ''' </summary>
        Private mhPersonalIdleDay As Hashtable
        ''' <summary>
        ''' Eight slots, 0 to 7. Slots 1 to 7 are indexed by Weekday's default numbering, 1 for
        ''' Sunday through 7 for Saturday. IsWorkDay never reads slot 0.
        ''' </summary>
        Private mabProjectWorkDay(7) As Boolean
        Private d As DAL = New DAL
        Private u As New Utilities
        Private f As New Functions
        Private bc As BlockoutCache
        Private TMSettings As Config
        ''' <summary>
        ''' Passed on to MobileCalendarManager, BlockoutCache and f.ToLocalTime in LoadIdleDays.
        ''' </summary>
        Private tzs As Hashtable

        ''' <summary>
        ''' Reason for the last IsWorkDay failure. It is cleared on every IsWorkDay call, so the
        ''' date-stepping methods leave it describing only the last date they tested.
        ''' </summary>
        Public ErrMsg As String = ""

        ''' <summary>
        ''' These match Weekday's default numbering, which starts at Sunday, so IsWorkDay can index
        ''' mabProjectWorkDay directly with the result.
        ''' </summary>
        Const kSUN As Integer = 1
        Const kMON As Integer = 2
        Const kTUE As Integer = 3
        Const kWED As Integer = 4
        Const kTHU As Integer = 5
        Const kFRI As Integer = 6
        Const kSAT As Integer = 7

        ''' <summary>
        ''' Builds the company table (bCompany True, lKey a company key) or the personal table (lKey
        ''' a user key), then replaces the matching field wholesale. A company load tries the
        ''' blockout cache first. Otherwise, and always for a user, it expands calendar events into
        ''' every date they touch.
        ''' </summary>
        Public Sub LoadIdleDays(ByVal lKey As Long, ByVal bCompany As Boolean, Optional ByVal officeKey As Long = 0)

            Dim h As Hashtable = New Hashtable
            Dim dtCalendarDate As Date
            Dim dtEventStart As Date
            Dim dtEventEnd As Date
            Dim lDays As Long
            Dim iTimeZoneIndex As Short

            h.Clear()

            Dim dvView As DataView
            Dim rvRowView As DataRowView
            Dim sDate As String

            Dim r As New RemoteObjectRequest
            Dim oCalendarEvents As Array
            Dim alConvertedEvents As ArrayList

            Dim lTimeZoneIndex As Long = 0
            Dim lCompanyKey, lUserKey As Long

            If bCompany Then

                lCompanyKey = lKey

                ' Get all the blockouts for company
                Dim bod As BlockoutDays = bc.getBlockoutOnScheduleAll(lCompanyKey, "DayMgr/LoadIdleDays", officeKey)
                Dim dtCalendarCache As DataTable = bod.blockoutCache

                ' With a usable cache, the dates come straight from it and the method exits.
                ' Otherwise a time-zone index is found for the event lookup below: first the
                ' company row, then the first active administrator row, then the fixed value 35.
                If Not bod.cacheExists Or dtCalendarCache Is Nothing Then

                    Dim dtCompany As DataRow = d.ExecuteDataRow(CommandType.[Text], "SELECT TimeZoneIndex FROM tCompany (nolock) WHERE CompanyKey=" & lCompanyKey.ToString)
                    lTimeZoneIndex = u.OverrideNull(dtCompany("TimeZoneIndex"), 0)

                    If lTimeZoneIndex = 0 Then
                        Dim dt As DataTable = d.ExecuteDataTable(CommandType.[Text], "SELECT TimeZoneIndex FROM tUser (nolock) WHERE CompanyKey=" & lCompanyKey.ToString & " AND Active = 1 AND Administrator = 1")
                        If dt.Rows.Count > 0 Then
                            lTimeZoneIndex = u.OverrideNull(dt.Rows(0)("TimeZoneIndex"), 0)
                        End If
                        If lTimeZoneIndex = 0 Then
                            lTimeZoneIndex = 35
                        End If
                    End If

                Else
                    For Each dRow As DataRow In dtCalendarCache.Rows

                        Dim sCalendarDate As String = u.OverrideNull(dRow("CalendarDate"))

                        If sCalendarDate.Length > 0 Then

                            ' Characters 1 to 4 are read as the year, 5 to 6 as the month and 7 to
                            ' 8 as the day. An empty value is skipped.
                            dtCalendarDate = New Date(CInt(sCalendarDate.Substring(0, 4)), CInt(sCalendarDate.Substring(4, 2)), CInt(sCalendarDate.Substring(6, 2)))

                            ' Add to Hashtable
                            sDate = dtCalendarDate.ToShortDateString
                            ' Keys use ToShortDateString so they match the lookups in IsWorkDay
                            ' and IsPersonalDayOff, which format dates the same way under the same
                            ' culture.
                            Try
                                If Not h.ContainsKey(sDate) Then
                                    h.Add(sDate, sDate)
                                End If
                            Catch ex As Exception
                            End Try

                        End If

                    Next

                    ' Set the company table
                    mhCompanyIdleDay = h

                    ' The cache path returns here and never queries calendar events.
                    Exit Sub
                End If

            Else
                lUserKey = lKey

                ' If the user row is missing, both the time-zone index and the company key stay 0,
                ' and the queries below run with those values. A user load gets no fallback to 35.
                Dim dtUser As DataRow = d.ExecuteDataRow(CommandType.[Text], "SELECT TimeZoneIndex, CompanyKey FROM tUser (nolock) WHERE UserKey=" & lUserKey.ToString)

                If Not dtUser Is Nothing Then
                    lTimeZoneIndex = u.OverrideNull(dtUser("TimeZoneIndex"), 0)
                    lCompanyKey = u.OverrideNull(dtUser("CompanyKey"), 0)

                End If

            End If


            ' Since we are now using event structure, get arumentation data from MobileCalendarManager
            ' Define the callendar manager
            Dim cm As New MobileCalendarManager(lCompanyKey, lUserKey, "DayMgrGetBlockoutDays", tzs, lTimeZoneIndex, 1033, False, "", "")
            ' For a company load, lUserKey is still 0 when it is passed here and to the query
            ' below.
            cm.setD(d, TMSettings)

            d.RemoveParameters()

            d.AddParameter("@CompanyKey", lCompanyKey, 0, 0)
            d.AddParameter("@CompanyOnly", u.DBBoolValue(bCompany), 0, 0)
            d.AddParameter("@UserKey", lUserKey, 0, 0)
            d.AddParameter("@OfficeKey", officeKey, 0, 0)
            ' Calendars are fetched for the company, user and office. Each returned row then
            ' becomes a display filter in alConvertedEvents, which getEvents receives as an array.
            oCalendarEvents = r.getArrayFromDataTable(d.ExecuteDataTable("spCalendarManagerGetAllCompanyCalendars"))

            ' Get an array of filters for individual calendars user can access
            alConvertedEvents = New ArrayList
            For Each al As ASObject In oCalendarEvents
                MobileCalendarManager.updateDisplayCalendar(alConvertedEvents, u.OverrideBlank(al("CMFolderKey"), 0, ""), True, al)
            Next

            ' Start a month back so events that began before today are included
            Dim dtStartDateGetEvents As Date = Today().AddMonths(-1)
            dtStartDateGetEvents = dtStartDateGetEvents.AddDays(-1)
            Dim dtEndDateGetEvents As Date

            ' For companies:
            ' look 2 years back for existing blockouts that were scheduled long ago
            ' and several years ahead for blockouts scheduled far in advance.
            ' For users, we only look one year ahead.
            If bCompany Then
                ' The start is today minus one month and one day. For a company it moves back two
                ' more years, and the end is ten years after that start, about eight years ahead
                ' of today. For a user, the end is one year after the start, about eleven months
                ' ahead.
                dtStartDateGetEvents = dtStartDateGetEvents.AddYears(-2)
                dtEndDateGetEvents = dtStartDateGetEvents.AddYears(10)
            Else
                dtEndDateGetEvents = dtStartDateGetEvents.AddYears(1)
            End If

            Dim oEventList As Array = cm.getEvents(alConvertedEvents.ToArray(), dtStartDateGetEvents, dtEndDateGetEvents, True, False, False, False, True, False, False)
            Dim aEvents As Array


            ' Get the blockout days and mark accordingly
            ' aEvents is just an array of hashtables, not a hashtable containing the array
            For Each ev As ASObject In oEventList
                ' Get list of events
                aEvents = ev("events")

                If Not aEvents Is Nothing Then
                    For Each eventAS As ASObject In aEvents

                        ' Get the event data
                        Dim data As ASObject = eventAS("data")
                        If Not data Is Nothing Then

                            ' Get timezone index
                            iTimeZoneIndex = u.OverrideBlank(data("TimeZoneIndex"), 35, "")


                            ' Both ends go through the same conversion with the event's index
                            ' before any days are counted.
                            dtEventStart = f.ToLocalTime(CDate(data("DBEventStart")), iTimeZoneIndex, Me.tzs)
                            dtEventEnd = f.ToLocalTime(CDate(data("DBEventEnd")), iTimeZoneIndex, Me.tzs)

                            ' Get number of days
                            ' Count every calendar date the event touches. An end exactly at
                            ' midnight does not count the date it ends on.
                            lDays = DateDiff(DateInterval.Day, dtEventStart.Date, dtEventEnd.AddTicks(-1).Date) + 1
                            ' Example: 09:00 on day 1 to 17:00 on day 3 gives 2 + 1 = 3 days.
                            ' Ending at 00:00 on day 3 gives 2. A zero-length event at midnight
                            ' gives -1 + 1 = 0, which this clamps to 1 so its date is still
                            ' marked.
                            If lDays <= 0 Then
                                lDays = 1
                            End If

                            ' Set dates to midnight - the rest is assumed
                            dtEventStart = CDate(dtEventStart.ToShortDateString)

                            ' Set non-time end date
                            dtEventEnd = DateAdd(DateInterval.Day, lDays - 1, dtEventStart)

                            ' Add dates to the hashtable so we can indicate them as blockout days
                            dtCalendarDate = dtEventStart
                            ' dtEventStart lost its time in the string round trip above, and
                            ' dtEventEnd was rebuilt as start plus lDays - 1, so this loop marks
                            ' exactly lDays dates. Dates already added by other events are
                            ' skipped.
                            Do While dtCalendarDate <= dtEventEnd
                                sDate = dtCalendarDate.ToShortDateString
                                If Not h.ContainsKey(sDate) Then
                                    h.Add(sDate, sDate)
                                End If
                                dtCalendarDate = DateAdd(DateInterval.Day, 1, dtCalendarDate)
                            Loop

                        End If

                    Next
                End If
            Next

            ' Only the table matching bCompany is replaced; the other keeps whatever an earlier
            ' call loaded.
            If bCompany Then
                mhCompanyIdleDay = h
            Else
                mhPersonalIdleDay = h
            End If

        End Sub
        ''' <summary>
        ''' Reads the seven Work flags of one project row into the mask. A missing row leaves the
        ''' mask as it was. Slot 0 is set True, but IsWorkDay reads only slots 1 to 7.
        ''' </summary>
        Public Sub LoadProjectWorkDays(ByVal lProjectKey As Long)

            Dim dr As DataRow

            d.RemoveParameters()
            d.AddParameter("@ProjectKey", lProjectKey, 0, 0)
            dr = d.ExecuteDataRow("sptProjectGet")
            If dr Is Nothing Then Exit Sub

            mabProjectWorkDay(0) = True
            mabProjectWorkDay(kSUN) = u.DBBool(dr("WorkSun"))
            mabProjectWorkDay(kMON) = u.DBBool(dr("WorkMon"))
            mabProjectWorkDay(kTUE) = u.DBBool(dr("WorkTue"))
            mabProjectWorkDay(kWED) = u.DBBool(dr("WorkWed"))
            mabProjectWorkDay(kTHU) = u.DBBool(dr("WorkThur"))
            mabProjectWorkDay(kFRI) = u.DBBool(dr("WorkFri"))
            mabProjectWorkDay(kSAT) = u.DBBool(dr("WorkSat"))

            ' When the seven flags sum to zero, the project has no working weekday, so Monday to
            ' Friday are switched on while Sunday and Saturday stay as read. The mask therefore
            ' always has at least one working day.
            If u.OverrideNull(dr("WorkSun"), 0) +
                        u.OverrideNull(dr("WorkMon"), 0) +
                        u.OverrideNull(dr("WorkTue"), 0) +
                        u.OverrideNull(dr("WorkWed"), 0) +
                        u.OverrideNull(dr("WorkThur"), 0) +
                        u.OverrideNull(dr("WorkFri"), 0) +
                        u.OverrideNull(dr("WorkSat"), 0) = 0 Then
                mabProjectWorkDay(kMON) = True
                mabProjectWorkDay(kTUE) = True
                mabProjectWorkDay(kWED) = True
                mabProjectWorkDay(kTHU) = True
                mabProjectWorkDay(kFRI) = True
            End If

        End Sub


        ''' <summary>
        ''' Copies slots 0 to 7 from a caller-built mask with the same layout, so the array needs at
        ''' least eight elements or the copy throws IndexOutOfRangeException. An all-false week
        ''' again becomes Monday to Friday.
        ''' </summary>
        Public Sub LoadProjectWorkDays(ByVal abProjectWorkDay() As Boolean)

            mabProjectWorkDay(0) = abProjectWorkDay(0)
            mabProjectWorkDay(kSUN) = abProjectWorkDay(kSUN)
            mabProjectWorkDay(kMON) = abProjectWorkDay(kMON)
            mabProjectWorkDay(kTUE) = abProjectWorkDay(kTUE)
            mabProjectWorkDay(kWED) = abProjectWorkDay(kWED)
            mabProjectWorkDay(kTHU) = abProjectWorkDay(kTHU)
            mabProjectWorkDay(kFRI) = abProjectWorkDay(kFRI)
            mabProjectWorkDay(kSAT) = abProjectWorkDay(kSAT)

            If Not mabProjectWorkDay(kSUN) And _
                        Not mabProjectWorkDay(kMON) And _
                        Not mabProjectWorkDay(kTUE) And _
                        Not mabProjectWorkDay(kWED) And _
                        Not mabProjectWorkDay(kTHU) And _
                        Not mabProjectWorkDay(kFRI) And _
                        Not mabProjectWorkDay(kSAT) Then
                mabProjectWorkDay(kMON) = True
                mabProjectWorkDay(kTUE) = True
                mabProjectWorkDay(kWED) = True
                mabProjectWorkDay(kTHU) = True
                mabProjectWorkDay(kFRI) = True
            End If

        End Sub
        ''' <summary>
        ''' Returns True only when the date passes each requested check: not a company blockout, a
        ''' project working weekday, and not a personal blockout. A check whose flag is False, or
        ''' whose table is Nothing, passes. ErrMsg gets the message of the first failing check in
        ''' that order, so a company blockout on a non-working Sunday reports only the company
        ''' message.
        ''' </summary>
        Public Function IsWorkDay(ByVal dteDate As Date, ByVal bCompany As Boolean, ByVal bProject As Boolean, ByVal bPersonal As Boolean) As Boolean

            Dim sDate As String
            Dim lWeekDay As Integer
            Dim bValidWorkDay As Boolean
            Dim bPersonalWorkDay As Boolean

            ' Check company idle days
            ErrMsg = ""
            If bCompany Then
                sDate = dteDate.ToShortDateString
                If Not mhCompanyIdleDay Is Nothing Then
                    If mhCompanyIdleDay.ContainsKey(sDate) Then
                        IsWorkDay = False
                    Else
                        IsWorkDay = True
                    End If
                Else
                    IsWorkDay = True
                End If
            Else
                IsWorkDay = True
            End If
            If IsWorkDay = False Then
                ErrMsg = "This date is a company blocked out day."
            End If

            ' Validate against project work days
            If bProject Then
                ' Weekday returns 1 for Sunday through 7 for Saturday, matching the kSUN to kSAT
                ' slots.
                lWeekDay = Weekday(dteDate)
                bValidWorkDay = mabProjectWorkDay(lWeekDay)
            Else
                bValidWorkDay = True
            End If
            If bValidWorkDay = False Then
                If Len(ErrMsg) = 0 Then
                    ErrMsg = "This date is not a working day for the project."
                End If
            End If

            ' Check personal idle days
            If bPersonal Then
                sDate = dteDate.ToShortDateString
                If Not mhPersonalIdleDay Is Nothing Then
                    If mhPersonalIdleDay.ContainsKey(sDate) Then
                        bPersonalWorkDay = False
                    Else
                        bPersonalWorkDay = True
                    End If
                Else
                    bPersonalWorkDay = True
                End If
            Else
                bPersonalWorkDay = True
            End If
            If bPersonalWorkDay = False Then
                If Len(ErrMsg) = 0 Then
                    ErrMsg = "This date is not a working day for the user."
                End If
            End If

            ' Get final ruling - must be a possitive on all 3
            IsWorkDay = IsWorkDay And bValidWorkDay And bPersonalWorkDay

        End Function

        ''' <summary>
        ''' Counts the calendar days from dteStart to dteEnd inclusive that pass the company and
        ''' project checks, or every day when bWorkAnyDay is True. Example with a Monday-to-Friday
        ''' mask and no blockouts: Friday to the next Monday gives lDiff 3, tests four dates and
        ''' returns 2. An end before the start makes lDiff negative, so the loop never runs and the
        ''' result is 0.
        ''' </summary>
        Public Function CalcDuration(ByVal dteStart As Date, ByVal dteEnd As Date, ByVal lOrigDur As Long, Optional ByVal bWorkAnyDay As Boolean = False) As Long

            Dim lDiff As Long
            Dim i As Long
            Dim lDuration As Long

            ' Handle the zero case
            If lOrigDur = 0 And dteStart = dteEnd Then
                ' Without this, the same start and end date would count as one day whenever that
                ' date qualifies. A zero lOrigDur keeps such an item at 0.
                Return 0
            End If

            ' Get the date diff
            lDiff = DateDiff(DateInterval.Day, dteStart, dteEnd)

            ' Validate against project idle days
            For i = 0 To lDiff
                If bWorkAnyDay Then
                    lDuration = lDuration + 1
                ElseIf IsWorkDay(DateAdd(DateInterval.Day, i, dteStart), True, True, False) Then
                    lDuration = lDuration + 1
                End If

            Next i

            Return lDuration

        End Function
        ''' <summary>
        ''' Steps from dteDate by iDirection days at a time, skipping dates that fail the company or
        ''' project check unless bWorkAnyDay is True. With iPush 0 it finds the last date of a span
        ''' of lDur working days that starts on dteDate. With a push it moves lDur working days and,
        ''' going forward, one more. dteDate itself is never tested.
        ''' </summary>
        Public Function FindNextDate(ByVal lDur As Long, ByVal dteDate As Date, ByVal iDirection As Short, ByVal iPush As Short, ByVal bWorkAnyDay As Boolean) As Date

            Dim i As Long
            Dim dteNew As Date

            dteNew = dteDate
            ' lDur 0 with no push returns the date as given. lDur 0 with iPush 1 moves to the
            ' nearest qualifying date in iDirection. A zero lDur with any other iPush value falls
            ' through to the last branch.
            If lDur = 0 And iPush = 0 Then
                FindNextDate = dteNew
            ElseIf lDur = 0 And iPush = 1 Then
                dteNew = dteNew.AddDays(iDirection)
                If bWorkAnyDay = False Then
                    Do Until IsWorkDay(dteNew, True, True, False) = True
                        dteNew = dteNew.AddDays(iDirection)
                    Loop
                End If
                FindNextDate = dteNew
            ElseIf iPush = 0 Then
                If lDur = 1 Then
                    FindNextDate = dteNew
                    Exit Function
                End If
                For i = 2 To lDur
                    dteNew = dteNew.AddDays(iDirection)
                    If bWorkAnyDay = False Then
                        Do Until IsWorkDay(dteNew, True, True, False) = True
                            dteNew = dteNew.AddDays(iDirection)
                        Loop
                    End If
                Next i
                FindNextDate = dteNew
            Else
                ' With a push, forward moves take one extra step past the lDur working days, while
                ' backward moves do not. From a Monday with lDur 1, forward lands on Wednesday and
                ' backward on the previous Friday.
                If lDur = 1 Then
                    dteNew = dteNew.AddDays(iDirection)
                    If bWorkAnyDay = False Then
                        Do Until IsWorkDay(dteNew, True, True, False) = True
                            dteNew = dteNew.AddDays(iDirection)
                        Loop
                    End If
                    If iDirection > 0 Then
                        dteNew = dteNew.AddDays(iDirection)
                        If bWorkAnyDay = False Then
                            Do Until IsWorkDay(dteNew, True, True, False) = True
                                dteNew = dteNew.AddDays(iDirection)
                            Loop
                        End If
                    End If
                    FindNextDate = dteNew
                Else
                    For i = 1 To lDur
                        dteNew = dteNew.AddDays(iDirection)
                        If bWorkAnyDay = False Then
                            Do Until IsWorkDay(dteNew, True, True, False) = True
                                dteNew = dteNew.AddDays(iDirection)
                            Loop
                        End If
                    Next i
                    If iDirection > 0 Then
                        dteNew = dteNew.AddDays(iDirection)
                        If bWorkAnyDay = False Then
                            Do Until IsWorkDay(dteNew, True, True, False) = True
                                dteNew = dteNew.AddDays(iDirection)
                            Loop
                        End If
                    End If
                    FindNextDate = dteNew
                End If
            End If

        End Function

        ''' <summary>
        ''' Same as the no-push path of the Date overload, except that a zero direction is taken as
        ''' forward and the result is a short date string. lDur 0, lDur 1 and any negative lDur
        ''' return dteDate unchanged.
        ''' </summary>
        Public Function FindNextDate(ByVal lDur As Long, ByVal dteDate As Date, ByVal iDirection As Short, ByVal bWorkAnyDay As Boolean) As String

            Dim i As Long
            Dim dteNew As Date
            If iDirection = 0 Then
                iDirection = 1
            End If

            dteNew = dteDate
            Select Case lDur
                Case 0
                    Return dteNew.ToShortDateString()

                Case 1
                    Return dteNew.ToShortDateString()

                Case Else
                    For i = 2 To lDur
                        dteNew = dteNew.AddDays(iDirection)
                        If bWorkAnyDay = False Then
                            Do Until IsWorkDay(dteNew, True, True, False) = True
                                dteNew = dteNew.AddDays(iDirection)
                            Loop
                        End If
                    Next i

                    Return dteNew.ToShortDateString()

            End Select

        End Function
        ''' <summary>
        ''' Returns dteDate when it passes the company and project checks; otherwise returns the
        ''' first date in iDirection that does, as a short date string. A zero direction counts as
        ''' forward.
        ''' </summary>
        Public Function FindNextWorkDate(ByVal dteDate As Date, ByVal iDirection As Integer) As String

            Dim dteNew As Date

            If iDirection = 0 Then
                iDirection = 1
            End If

            dteNew = dteDate
            If IsWorkDay(dteNew, True, True, False) Then
                Return dteNew.ToShortDateString()
            End If

            Do Until IsWorkDay(dteNew, True, True, False) = True
                dteNew = dteNew.AddDays(iDirection)
            Loop

            Return dteNew.ToShortDateString()

        End Function

        ''' <summary>
        ''' Moves lMoveBy counted steps of one day, or of seven days when bMoveByWeeks is True:
        ''' forward when lDirection is 1 and backward for any other value. A step counts only when
        ''' its landing date passes the company and project checks, unless bWorkAnyDay is True. A
        ''' negative lMoveBy skips the stepping loop and returns the date after the initial
        ''' adjustment.
        ''' </summary>
        Public Function MoveDate(ByVal dteDate As Date, ByVal lMoveBy As Integer, Optional ByVal lDirection As Short = 1, _
         Optional ByVal bWorkAnyDay As Boolean = False, Optional ByVal bMoveByWeeks As Boolean = False, Optional skipInitialWorkDayCheck As Boolean = False) As String

            Dim i As Long
            Dim dteNew As Date

            dteNew = dteDate
            If lMoveBy = 0 Then
                Return dteNew.ToShortDateString()

            End If

            ' First move to the next workday
            Dim timeoutEndLoop = 0
            ' Unless skipInitialWorkDayCheck is set, a start date that fails the checks is first
            ' pushed forward, by week or by day, even when bWorkAnyDay is True. Only lDirection 1
            ' moves the date here. For any other direction the date stays put until the 500-pass
            ' cap ends the loop, and the same cap bounds a forward search through a long blockout.
            If Not skipInitialWorkDayCheck Then
                Do Until IsWorkDay(dteNew, True, True, False) Or timeoutEndLoop >= 500
                    If lDirection = 1 Then
                        If bMoveByWeeks Then
                            ' Move by one week
                            dteNew = dteNew.AddDays(7)
                        Else
                            dteNew = dteNew.AddDays(1)
                        End If
                    End If
                    timeoutEndLoop += 1
                Loop
            End If

            i = 0
            ' Example with a Monday-to-Friday mask, moving lMoveBy 2 forward from a Friday:
            ' Saturday and Sunday don't count, Monday is 1 and Tuesday is 2, so Tuesday is
            ' returned. With weeks, a step landing on a blocked date moves seven more days without
            ' counting.
            Do Until i >= lMoveBy
                If lDirection = 1 Then
                    If bMoveByWeeks Then
                        ' Move by one week
                        dteNew = dteNew.AddDays(7)
                    Else
                        ' Add a day
                        dteNew = dteNew.AddDays(1)
                    End If
                Else
                    If bMoveByWeeks Then
                        ' Move by one week
                        dteNew = dteNew.AddDays(-7)
                    Else
                        ' Subtract a day
                        dteNew = dteNew.AddDays(-1)
                    End If
                End If

                If bWorkAnyDay = False Then
                    If IsWorkDay(dteNew, True, True, False) Then
                        i = i + 1
                    End If
                Else
                    i = i + 1
                End If

            Loop

            Return dteNew.ToShortDateString()

        End Function

        ''' <summary>
        ''' True only for a Monday-to-Friday date that is a personal blockout but not a company
        ''' blockout; weekends are judged by DayOfWeek, not by the project mask. Both tables must be
        ''' loaded, because VB's And evaluates both ContainsKey calls and either one on Nothing
        ''' throws NullReferenceException.
        ''' </summary>
        Public Function IsPersonalDayOff(ByVal CurrDate As Date) As Boolean

            Dim currViewShortDate = CurrDate.ToShortDateString()

            If mhPersonalIdleDay.ContainsKey(currViewShortDate) And Not mhCompanyIdleDay.ContainsKey(currViewShortDate) Then
                Dim lWeekDay As Integer = CurrDate.DayOfWeek
                If lWeekDay = DayOfWeek.Saturday Or lWeekDay = DayOfWeek.Sunday Then
                    Return False
                Else
                    Return True
                End If
            End If

            Return False

        End Function
        ''' <summary>
        ''' Sets the default Monday-to-Friday mask, leaving slot 0 at its default False. It then
        ''' hands the same settings and time-zone table to a BlockoutCache, which LoadIdleDays reads
        ''' for company loads.
        ''' </summary>
        Public Sub New(ByVal sConn As String, ByVal TMSettings As Config, ByVal tzs As Hashtable)
            d = New DAL(sConn)
            d.AutoCloseConnection = True

            mabProjectWorkDay(kSUN) = False
            mabProjectWorkDay(kMON) = True
            mabProjectWorkDay(kTUE) = True
            mabProjectWorkDay(kWED) = True
            mabProjectWorkDay(kTHU) = True
            mabProjectWorkDay(kFRI) = True
            mabProjectWorkDay(kSAT) = False

            Me.TMSettings = TMSettings
            Me.tzs = tzs

            bc = New BlockoutCache(sConn, TMSettings, tzs)

        End Sub


    End Class

End Namespace
