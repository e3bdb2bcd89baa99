Namespace Support
''' <summary>
''' Expands one recurring event (a series master row) into its occurrences between dteStartDate
''' and dteEndDate. The rule is read from the row's columns: Freq (DAILY, WEEKLY, MONTHLY, YEARLY),
''' Interval, the weekday flags Su..Sa, ByMonthDay, ByMonth, BySetPos (1-4, -1 = last) and
''' RecurringEndType with RecurringCount or RecurringEndDate. EventStart and EventEnd are stored in
''' UTC; the series is laid out in the event's zone (its TimeZoneIndex, else mlTimeZoneIndex), so
''' 09:00 every Monday stays 09:00 there across daylight-saving changes, and each occurrence is
''' given back in UTC. dteStartDate and dteEndDate are taken in that same zone.
''' </summary>
Public Class Recurrence
    ''' <summary>
    ''' The rows beside the master. A row whose ParentKey is the master's CalendarKey and whose
    ''' OriginalStart is set is a modified or deleted occurrence: the master's occurrence on that
    ''' date is left out (the date of the UTC start is compared, as the calendar cache does).
    ''' </summary>
    Public mdvEvents As DataView
    Public dteStartDate As Date
    Public dteEndDate As Date
    ''' <summary>The zone for rows without a TimeZoneIndex of their own.</summary>
    Public mlTimeZoneIndex As Integer = 35
    ''' <summary>
    ''' Set by MobileCalendarManager before a long expansion: GetEvents then replaces the event's
    ''' rows in tCalendarCache with the occurrences (UTC) and sets its CacheStart and CacheEnd in
    ''' tCalendar to dteStartDate and dteEndDate, which MobileCalendarManager reads back.
    ''' </summary>
    Public cacheEvents As Boolean
    Public mobileCM As MobileCalendarManager
    ''' <summary>
    ''' One row per occurrence: a copy of the master row with EventStart and EventEnd set to the
    ''' occurrence's UTC times, in start order.
    ''' </summary>
    Public dtResult As DataTable

    Private tzs As Hashtable
    Private d As DAL

    ''' <summary>
    ''' d writes the cache when cacheEvents is set; the expansion itself runs no query.
    ''' </summary>
    Public Sub New(ByVal d As DAL, ByVal tzs As Hashtable)
        Me.d = d
        Me.tzs = tzs
    End Sub

    ''' <summary>
    ''' Fills dtResult with the occurrences of row that overlap dteStartDate..dteEndDate. Counted
    ''' series count from the first occurrence, whatever the window. Example: WEEKLY, Interval 1,
    ''' Mo and We, from Monday 2026-03-02 09:00 Eastern gives Mondays and Wednesdays at 09:00
    ''' local, 14:00 UTC before 2026-03-08 and 13:00 UTC after it.
    ''' </summary>
    Public Sub GetEvents(ByVal row As DataRowView)
        dtResult = row.Row.Table.Clone()
        Try
            Dim lIndex As Integer = u.OverrideNull(ColumnValue(row, "TimeZoneIndex"), CLng(mlTimeZoneIndex))
            If Not tzs.ContainsKey(lIndex) Then lIndex = mlTimeZoneIndex

            Dim dteFirst As Date = u.ToLocalTime(CDate(row("EventStart")), lIndex, tzs)
            Dim tsLength As TimeSpan = u.ToLocalTime(CDate(row("EventEnd")), lIndex, tzs) - dteFirst
            Dim sFreq As String = u.OverrideNull(ColumnValue(row, "Freq"), "").Trim.ToUpper
            Dim lInterval As Long = u.OverrideNull(ColumnValue(row, "Interval"), 0L)
            Dim lByMonthDay As Long = u.OverrideNull(ColumnValue(row, "ByMonthDay"), 0L)
            Dim lByMonth As Long = u.OverrideNull(ColumnValue(row, "ByMonth"), 0L)
            Dim lBySetPos As Long = u.OverrideNull(ColumnValue(row, "BySetPos"), 0L)
            ' Indexed by DayOfWeek: Sunday = 0 .. Saturday = 6.
            Dim abDays(6) As Boolean
            Dim asDays As String() = {"Su", "Mo", "Tu", "We", "Th", "Fr", "Sa"}
            Dim bAnyDay As Boolean = False
            For i As Integer = 0 To 6
                abDays(i) = u.OverrideNull(ColumnValue(row, asDays(i)), 0L) = 1
                If abDays(i) Then bAnyDay = True
            Next

            Dim lCount As Long = 0
            Dim dteUntil As Date = Date.MaxValue
            Select Case u.OverrideNull(ColumnValue(row, "RecurringEndType"), "")
                Case MobileCalendarManager.END_TYPE_OCCURRENCE
                    lCount = u.OverrideNull(ColumnValue(row, "RecurringCount"), 0L)
                Case MobileCalendarManager.END_TYPE_DATE
                    ' The end date itself is the last day with occurrences.
                    If IsDate(ColumnValue(row, "RecurringEndDate")) Then dteUntil = CDate(row("RecurringEndDate")).Date.AddDays(1)
            End Select

            Dim alSkip As New ArrayList
            If mdvEvents IsNot Nothing AndAlso mdvEvents.Table.Columns.Contains("ParentKey") AndAlso mdvEvents.Table.Columns.Contains("OriginalStart") Then
                Dim lKey As Long = u.OverrideNull(ColumnValue(row, "CalendarKey"), 0L)
                For Each rowOther As DataRowView In mdvEvents
                    If lKey > 0 AndAlso u.OverrideNull(rowOther("ParentKey"), 0L) = lKey AndAlso IsDate(rowOther("OriginalStart")) Then alSkip.Add(CDate(rowOther("OriginalStart")).Date)
                Next
            End If

            ' Each pass takes one period (day, week, month or year) of the series and its dates.
            Dim lStep As Integer = CInt(Math.Max(lInterval, 1))
            Dim lFound As Long = 0
            Dim dtePeriod As Date
            Select Case sFreq
                Case MobileCalendarManager.FREQ_WEEKLY
                    dtePeriod = dteFirst.Date.AddDays(-CInt(dteFirst.DayOfWeek))
                Case MobileCalendarManager.FREQ_MONTHLY
                    dtePeriod = New Date(dteFirst.Year, dteFirst.Month, 1)
                Case MobileCalendarManager.FREQ_YEARLY
                    dtePeriod = New Date(dteFirst.Year, 1, 1)
                Case Else
                    dtePeriod = dteFirst.Date
            End Select
            Do While dtePeriod <= dteEndDate And dtePeriod < dteUntil
                Dim alDates As New ArrayList
                Select Case sFreq
                    Case MobileCalendarManager.FREQ_DAILY
                        ' Interval 0 with no weekday flags means every weekday.
                        If bAnyDay Then
                            If abDays(dtePeriod.DayOfWeek) Then alDates.Add(dtePeriod)
                        ElseIf lInterval > 0 Or (dtePeriod.DayOfWeek <> DayOfWeek.Saturday And dtePeriod.DayOfWeek <> DayOfWeek.Sunday) Then
                            alDates.Add(dtePeriod)
                        End If
                        dtePeriod = dtePeriod.AddDays(lStep)
                    Case MobileCalendarManager.FREQ_WEEKLY
                        For i As Integer = 0 To 6
                            If abDays(i) Or (Not bAnyDay And i = dteFirst.DayOfWeek) Then alDates.Add(dtePeriod.AddDays(i))
                        Next
                        dtePeriod = dtePeriod.AddDays(7 * lStep)
                    Case MobileCalendarManager.FREQ_MONTHLY
                        alDates = MonthDates(dtePeriod.Year, dtePeriod.Month, dteFirst.Day, lByMonthDay, lBySetPos, abDays, bAnyDay)
                        dtePeriod = dtePeriod.AddMonths(lStep)
                    Case MobileCalendarManager.FREQ_YEARLY
                        alDates = MonthDates(dtePeriod.Year, CInt(IIf(lByMonth > 0, lByMonth, dteFirst.Month)), dteFirst.Day, lByMonthDay, lBySetPos, abDays, bAnyDay)
                        dtePeriod = dtePeriod.AddYears(lStep)
                    Case Else
                        ' No rule: the event itself is the only occurrence.
                        alDates.Add(dteFirst.Date)
                        dtePeriod = Date.MaxValue
                End Select
                alDates.Sort()
                For Each dteDay As Date In alDates
                    Dim dteOccStart As Date = dteDay.Add(dteFirst.TimeOfDay)
                    If dteOccStart < dteFirst Then Continue For
                    If dteOccStart >= dteUntil Or dteOccStart > dteEndDate Or (lCount > 0 And lFound >= lCount) Then
                        dtePeriod = Date.MaxValue
                        Exit For
                    End If
                    lFound += 1
                    Dim dteOccEnd As Date = dteOccStart.Add(tsLength)
                    If dteOccEnd >= dteStartDate Then
                        Dim dteUtcStart As Date = u.ToUTCTime(dteOccStart, lIndex, tzs)
                        If Not alSkip.Contains(dteUtcStart.Date) Then
                            dtResult.ImportRow(row.Row)
                            Dim rowNew As DataRow = dtResult.Rows(dtResult.Rows.Count - 1)
                            rowNew("EventStart") = dteUtcStart
                            rowNew("EventEnd") = u.ToUTCTime(dteOccEnd, lIndex, tzs)
                        End If
                    End If
                Next
            Loop
            If cacheEvents Then
                ' The bounds are set last, so a failed insert leaves the old window in tCalendar.
                d.RemoveParameters()
                d.AddParameter("@CalendarKey", row("CalendarKey"))
                d.ExecNonQuery(CommandType.Text, "DELETE tCalendarCache WHERE CalendarKey = @CalendarKey")
                For Each rowOccurrence As DataRow In dtResult.Rows
                    d.RemoveParameters()
                    d.AddParameter("@CalendarKey", row("CalendarKey"))
                    d.AddParameter("@EventStart", rowOccurrence("EventStart"))
                    d.AddParameter("@EventEnd", rowOccurrence("EventEnd"))
                    d.ExecNonQuery(CommandType.Text, "INSERT tCalendarCache (CalendarKey, EventStart, EventEnd) VALUES (@CalendarKey, @EventStart, @EventEnd)")
                Next
                d.RemoveParameters()
                d.AddParameter("@CalendarKey", row("CalendarKey"))
                d.AddParameter("@CacheStart", dteStartDate)
                d.AddParameter("@CacheEnd", dteEndDate)
                d.ExecNonQuery(CommandType.Text, "UPDATE tCalendar SET CacheStart = @CacheStart, CacheEnd = @CacheEnd WHERE CalendarKey = @CalendarKey")
            End If
        Catch ex As Exception
            LogMessage("Recurrence.GetEvents error for CalendarKey " & u.OverrideNull(ColumnValue(row, "CalendarKey"), "") & ": " & ex.Message & "; " & ex.StackTrace, "MessagesCalendar.txt", True)
        End Try
    End Sub

    ''' <summary>
    ''' Forgets the last expansion.
    ''' </summary>
    Public Sub Clear()
        dtResult = Nothing
    End Sub

    ''' <summary>
    ''' The dates of one month of a MONTHLY or YEARLY series: day ByMonthDay (none when the month is
    ''' shorter); else the flagged weekdays, all of them with no BySetPos, or the BySetPos-th of
    ''' each (-1 the last), where Mo-Fr together or Sa+Su together count as one set ("the first
    ''' weekday"); else the start's day of month.
    ''' </summary>
    Private Function MonthDates(ByVal lYear As Integer, ByVal lMonth As Integer, ByVal lStartDay As Integer, ByVal lByMonthDay As Long, ByVal lBySetPos As Long, ByVal abDays As Boolean(), ByVal bAnyDay As Boolean) As ArrayList
        Dim alDates As New ArrayList
        Dim lDays As Integer = Date.DaysInMonth(lYear, lMonth)
        If lByMonthDay > 0 Or Not bAnyDay Then
            Dim lDay As Integer = CInt(IIf(lByMonthDay > 0, lByMonthDay, lStartDay))
            If lDay <= lDays Then alDates.Add(New Date(lYear, lMonth, lDay))
            Return alDates
        End If
        Dim bWeekdays As Boolean = Not abDays(0) And abDays(1) And abDays(2) And abDays(3) And abDays(4) And abDays(5) And Not abDays(6)
        Dim bWeekend As Boolean = abDays(0) And Not abDays(1) And Not abDays(2) And Not abDays(3) And Not abDays(4) And Not abDays(5) And abDays(6)
        For lDayOfWeek As Integer = 0 To 6
            If abDays(lDayOfWeek) Then
                Dim alSet As New ArrayList
                For lDay As Integer = 1 To lDays
                    Dim dte As New Date(lYear, lMonth, lDay)
                    If bWeekdays Or bWeekend Then
                        If abDays(dte.DayOfWeek) Then alSet.Add(dte)
                    ElseIf dte.DayOfWeek = lDayOfWeek Then
                        alSet.Add(dte)
                    End If
                Next
                If lBySetPos = 0 Then
                    alDates.AddRange(alSet)
                ElseIf lBySetPos > 0 And lBySetPos <= alSet.Count Then
                    alDates.Add(alSet(CInt(lBySetPos) - 1))
                ElseIf lBySetPos < 0 And -lBySetPos <= alSet.Count Then
                    alDates.Add(alSet(alSet.Count + CInt(lBySetPos)))
                End If
                If bWeekdays Or bWeekend Then Exit For
            End If
        Next
        Return alDates
    End Function

    Private Function ColumnValue(ByVal row As DataRowView, ByVal sColumn As String) As Object
        If Not row.Row.Table.Columns.Contains(sColumn) Then Return DBNull.Value
        Return row(sColumn)
    End Function
End Class
End Namespace
