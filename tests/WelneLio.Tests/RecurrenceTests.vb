''' <summary>
''' Recurring calendar events as the reminder cache expands them: the ApiWebHooks job, on a site that sends
''' calendar reminders, queues one reminder per attendee for each occurrence whose reminder falls in the next two days.
''' </summary>
Public Class RecurrenceTests
    ''' <summary>
    ''' A daily, a weekly (two weekdays) and a monthly event of an Eastern company, all at the same local time. Of the
    ''' two days in the window, the daily event gives the second only (the first is a deleted occurrence), the weekly
    ''' one the first only (its other weekday is two days on), and the monthly one its day of the month.
    ''' </summary>
    <Fact>
    Public Sub QueuesOccurrencesOfDailyWeeklyAndMonthlyEventsInWindow()
        ' The expected UTC values are computed in this zone, so they match only if the job
        ' converts the rows' TimeZoneIndex 35 with the same rules; the summary calls that the
        ' company's Eastern zone.
        Dim oEastern As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById("America/New_York")
        ' Eastern now plus 21 hours fixes the window's two days and the events' clock time.
        ' Example: at 14:10 Eastern on the 3rd this gives 11:10 on the 4th, so day 1 is the 4th
        ' and day 2 the 5th. With a 30-minute reminder, the occurrences on the 4th and 5th remind
        ' 20.5 and 44.5 hours ahead, inside two days, while the 3rd's reminder lies 3.5 hours in
        ' the past and the 6th's lies 68.5 hours ahead.
        Dim dteLocal As Date = TimeZoneInfo.ConvertTimeFromUtc(Date.UtcNow, oEastern).AddHours(21)
        ' Seconds are dropped so each occurrence sits on a whole minute, which the
        ' second-precision Sql strings in the script and the assertions reproduce exactly.
        Dim tsTime As New TimeSpan(dteLocal.Hour, dteLocal.Minute, 0)
        Dim dteDay1 As Date = dteLocal.Date, dteDay2 As Date = dteLocal.Date.AddDays(1)
        ' Each occurrence keeps the local clock time, so its UTC instant is converted day by day;
        ' across a daylight-saving change it differs by an hour from dteFirst's, and the
        ' expectations below follow that.
        Dim Utc As Func(Of Date, Date) = Function(dte) TimeZoneInfo.ConvertTimeToUtc(dte.Add(tsTime), oEastern)
        ' Ordered like the DayOfWeek values, with Sunday as 0, so indexing by a date's DayOfWeek
        ' yields the weekday column that the weekly row sets.
        Dim asDays As String() = {"Su", "Mo", "Tu", "We", "Th", "Fr", "Sa"}
        ' All three series start ten days before day 1, so each is already running when the window
        ' opens.
        Dim dteFirst As Date = Utc(dteDay1.AddDays(-10))
        ' Row 14 is an exception of series 11: ParentKey 11, OriginalStart at day 1's occurrence
        ' and Deleted 1, which removes that occurrence from the series. Only events 11 to 13 have
        ' an attendee, entity 5. The weekly row flags day 1's weekday and the weekday two days on,
        ' whose occurrence (68.5 hours ahead in the example above) falls past the window.
        Dim sSql As String = <script>
                <reply proc="sptReminderCacheGetQueueItems">
                    <result>
                        <col name="CompanyKey" type="int"/><col name="CalendarKey" type="int"/><col name="ActivityKey" type="int"/>
                        <row CompanyKey="7"/>
                    </result>
                </reply>
                <reply proc="sptCalendarGetReminders">
                    <result>
                        <col name="CalendarKey" type="int"/><col name="ParentKey" type="int"/><col name="OriginalStart" type="datetime"/>
                        <col name="CompanyKey" type="int"/><col name="TimeZoneIndex" type="int"/><col name="Deleted" type="int"/>
                        <col name="Recurring" type="int"/><col name="ReminderTime" type="int"/><col name="CreatedBy" type="int"/>
                        <col name="EventStart" type="datetime"/><col name="EventEnd" type="datetime"/>
                        <col name="Freq" type="nvarchar(20)"/><col name="Interval" type="int"/><col name="ByMonthDay" type="int"/>
                        <col name="RecurringEndType" type="nvarchar(20)"/>
                        <col name="Su" type="int"/><col name="Mo" type="int"/><col name="Tu" type="int"/><col name="We" type="int"/>
                        <col name="Th" type="int"/><col name="Fr" type="int"/><col name="Sa" type="int"/>
                        <row CalendarKey="11" CompanyKey="7" TimeZoneIndex="35" Deleted="0" Recurring="1" ReminderTime="30" CreatedBy="3"
                            EventStart=<%= Sql(dteFirst) %> EventEnd=<%= Sql(dteFirst.AddHours(1)) %>
                            Freq="DAILY" Interval="1" RecurringEndType="NoEndDate"/>
                        <row CalendarKey="12" CompanyKey="7" TimeZoneIndex="35" Deleted="0" Recurring="1" ReminderTime="30" CreatedBy="3"
                            EventStart=<%= Sql(dteFirst) %> EventEnd=<%= Sql(dteFirst.AddHours(1)) %>
                            Freq="WEEKLY" Interval="1" RecurringEndType="NoEndDate"
                            <%= New XAttribute(asDays(dteDay1.DayOfWeek), 1) %> <%= New XAttribute(asDays(dteDay1.AddDays(2).DayOfWeek), 1) %>/>
                        <row CalendarKey="13" CompanyKey="7" TimeZoneIndex="35" Deleted="0" Recurring="1" ReminderTime="30" CreatedBy="3"
                            EventStart=<%= Sql(dteFirst) %> EventEnd=<%= Sql(dteFirst.AddHours(1)) %>
                            Freq="MONTHLY" Interval="1" ByMonthDay=<%= dteDay2.Day %> RecurringEndType="NoEndDate"/>
                        <row CalendarKey="14" ParentKey="11" OriginalStart=<%= Sql(Utc(dteDay1)) %> CompanyKey="7" TimeZoneIndex="35"
                            Deleted="1" Recurring="0" ReminderTime="30" CreatedBy="3"
                            EventStart=<%= Sql(Utc(dteDay1)) %> EventEnd=<%= Sql(Utc(dteDay1).AddHours(1)) %>/>
                    </result>
                </reply>
                <reply proc="sptCalendarGetRemindersAttendees">
                    <result>
                        <col name="CalendarKey" type="int"/><col name="EntityKey" type="int"/>
                        <row CalendarKey="11" EntityKey="5"/><row CalendarKey="12" EntityKey="5"/><row CalendarKey="13" EntityKey="5"/>
                    </result>
                </reply>
                <reply proc="sptPreferenceGet">
                    <result><col name="CalendarNotificationsToStaffOnly" type="int"/><row CalendarNotificationsToStaffOnly="0"/></result>
                </reply>
            </script>.ToString()
        ' CalendarRun turns on the reminder part of the job; the harness answers each call with
        ' the matching reply of the script and keeps the calls for h.Calls.
        Using h As New JobHarness(sSql)
            h.Settings.CalendarRun = True
            h.Run(Support.Process.enService.ApiWebHooks)

            ' Assert.Equal on sequences checks order, so the inserts must come in key order 11,
            ' 12, 13. Series 11 gives only day 2 because its day 1 occurrence is deleted, 12 gives
            ' only day 1, and 13 gives day 2 through ByMonthDay.
            Dim colInserts = h.Calls("sptReminderCacheInsert")
            Assert.Equal({"11 " & Sql(Utc(dteDay2)), "12 " & Sql(Utc(dteDay1)), "13 " & Sql(Utc(dteDay2))},
                         colInserts.Select(Function(r) r.Param("@CalendarKey") & " " & Sql(CDate(r.Param("@EventStart")))))
            ' Each insert goes to attendee 5, sends 30 minutes before the start (ReminderTime 30)
            ' and ends one hour after it, the length of the series' EventStart to EventEnd.
            Assert.All(colInserts, Sub(r)
                                       Assert.Equal(5, CInt(r.Param("@UserKey")))
                                       Assert.Equal(CDate(r.Param("@EventStart")).AddMinutes(-30), CDate(r.Param("@SendTime")))
                                       Assert.Equal(CDate(r.Param("@EventStart")).AddHours(1), CDate(r.Param("@EventEnd")))
                                   End Sub)
        End Using
    End Sub

    ''' <summary>
    ''' The blockout-day cache of the ApiWebHooks job expands a recurring event of a company calendar through
    ''' MobileCalendarManager.getEvents: its three daily occurrences replace the event's rows in tCalendarCache (UTC), the
    ''' expanded window (26 months either side of today) goes to tCalendar, and the same days make the blockout data.
    ''' </summary>
    <Fact>
    Public Sub BlockoutCacheStoresExpandedOccurrencesInCalendarCache()
        Dim oEastern As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById("America/New_York")
        ' This is tomorrow's Eastern date, so every occurrence of the daily series lies ahead of
        ' now.
        Dim dteDay As Date = TimeZoneInfo.ConvertTimeFromUtc(Date.UtcNow, oEastern).Date.AddDays(1)
        ' These are three 9:00 Eastern occurrences on days 0, 1 and 2, as RecurringCount 3 with
        ' the occurrence end type allows; each is converted to UTC on its own day.
        Dim adteUtc As Date() = Enumerable.Range(0, 3).Select(Function(i) TimeZoneInfo.ConvertTimeToUtc(dteDay.AddDays(i).AddHours(9), oEastern)).ToArray()
        ' The one-off shift runs from 22:00 on day 4 to 02:00 on day 5 local time, so it touches
        ' both days and leaves day 3 free.
        Dim dteNight As Date = TimeZoneInfo.ConvertTimeToUtc(dteDay.AddDays(4).AddHours(22), oEastern)
        ' The queue reply is given once, so only company 7 is processed. The user query returns no
        ' rows, and the one company calendar, folder 40, yields both events.
        Dim sSql As String = <script>
                <reply proc="sptBlockoutCacheGetNextQueueItem" times="1" return="1">
                    <result><col name="CompanyKey" type="int"/><col name="CompanyOnly" type="int"/><row CompanyKey="7" CompanyOnly="1"/></result>
                </reply>
                <reply sql="SELECT TimeZoneIndex FROM tCompany">
                    <result><col name="TimeZoneIndex" type="int"/><row TimeZoneIndex="35"/></result>
                </reply>
                <reply sql="SELECT TimeZoneIndex, UserKey FROM tUser">
                    <result><col name="TimeZoneIndex" type="int"/><col name="UserKey" type="int"/></result>
                </reply>
                <reply proc="spCalendarManagerGetAllCompanyCalendars">
                    <result><col name="CMFolderKey" type="int"/><col name="UserKey" type="int"/><row CMFolderKey="40" UserKey="0"/></result>
                </reply>
                <reply proc="spCalendarManagerGetEvents">
                    <result>
                        <col name="CalendarKey" type="int"/><col name="ParentKey" type="int"/><col name="OriginalStart" type="datetime"/>
                        <col name="Subject" type="nvarchar(50)"/><col name="EventStart" type="datetime"/><col name="EventEnd" type="datetime"/>
                        <col name="TimeZoneIndex" type="int"/><col name="AllDayEvent" type="int"/><col name="Recurring" type="int"/>
                        <col name="Freq" type="nvarchar(20)"/><col name="Interval" type="int"/><col name="RecurringEndType" type="nvarchar(20)"/>
                        <col name="RecurringCount" type="int"/><col name="CacheStart" type="datetime"/><col name="CacheEnd" type="datetime"/>
                        <col name="AttendeeStatus" type="int"/><col name="Deleted" type="int"/><col name="CanView" type="int"/><col name="CanEdit" type="int"/>
                        <col name="OrganizerKey" type="int"/><col name="Private" type="int"/><col name="IsAttendee" type="int"/>
                        <row CalendarKey="11" Subject="Site visit" EventStart=<%= Sql(adteUtc(0)) %> EventEnd=<%= Sql(adteUtc(0).AddHours(1)) %>
                            TimeZoneIndex="35" AllDayEvent="0" Recurring="1" Freq="DAILY" Interval="1"
                            RecurringEndType=<%= Support.MobileCalendarManager.END_TYPE_OCCURRENCE %> RecurringCount="3"
                            AttendeeStatus="0" Deleted="0" CanView="1" CanEdit="0" OrganizerKey="3" Private="0" IsAttendee="0"/>
                        <row CalendarKey="12" Subject="Night shift" EventStart=<%= Sql(dteNight) %> EventEnd=<%= Sql(dteNight.AddHours(4)) %>
                            TimeZoneIndex="35" AllDayEvent="0" Recurring="0"
                            AttendeeStatus="0" Deleted="0" CanView="1" CanEdit="0" OrganizerKey="3" Private="0" IsAttendee="0"/>
                    </result>
                </reply>
            </script>.ToString()
        Using h As New JobHarness(sSql)
            h.Run(Support.Process.enService.ApiWebHooks)

            ' Only the recurring event 11 has its cache rows deleted and rewritten; the one-off
            ' event 12 gets no delete.
            Assert.Equal(11, CInt(Assert.Single(h.Calls("DELETE tCalendarCache")).Param("@CalendarKey")))
            Dim colInserts = h.Calls("INSERT tCalendarCache")
            ' There is one insert per occurrence, in order, with the UTC start and an end one hour
            ' later.
            Assert.Equal(adteUtc.Select(Function(dte) "11 " & Sql(dte) & " " & Sql(dte.AddHours(1))),
                         colInserts.Select(Function(r) CStr(r.Param("@CalendarKey")) & " " & Sql(CDate(r.Param("@EventStart"))) & " " & Sql(CDate(r.Param("@EventEnd")))))
            Dim oBounds As SqlServerStandIn.Request = Assert.Single(h.Calls("UPDATE tCalendar SET CacheStart"))
            Assert.Equal(11, CInt(oBounds.Param("@CalendarKey")))
            ' Today minus 2 years and 2 months gives the 26 months of the summary; Today is the
            ' machine's local date, not the Eastern one.
            Assert.Equal(Today.AddYears(-2).AddMonths(-2), CDate(oBounds.Param("@CacheStart")))
            Assert.Equal(Today.AddYears(2).AddMonths(2), CDate(oBounds.Param("@CacheEnd")))
            ' The update of the window bounds must come after the last cache insert in the call
            ' log.
            Assert.True(h.Sql.Log.IndexOf(oBounds) > h.Sql.Log.IndexOf(colInserts.Last()))

            Dim sBlockout As String = CStr(Assert.Single(h.Calls("sptBlockoutCacheUpdate")).Param("@BlockoutData"))
            ' Days 0, 1 and 2 come from event 11, and days 4 and 5 come from the shift that
            ' crosses midnight; day 3 must be absent. Each date is an Eastern local yyyyMMdd
            ' string, and the days must appear in this order.
            Assert.Equal({0, 1, 2, 4, 5}.Select(Function(i) dteDay.AddDays(i).ToString("yyyyMMdd")),
                         Text.RegularExpressions.Regex.Matches(sBlockout, """CalendarDate"":""(\d+)""").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value))
        End Using
    End Sub

    ''' <summary>
    ''' The format is 24-hour and precise to the second. It is used both to write script values and
    ''' to compare results, so a sub-second part of a value read back never affects equality.
    ''' </summary>
    Private Shared Function Sql(dte As Date) As String
        Return dte.ToString("yyyy-MM-dd HH:mm:ss")
    End Function
End Class
