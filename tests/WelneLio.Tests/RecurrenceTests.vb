Imports System.Xml.Linq

''' <summary>
''' Recurring calendar events (issue 13) as the reminder cache expands them: the ApiWebHooks job, on a site that sends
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
        Dim oEastern As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById("America/New_York")
        Dim dteLocal As Date = TimeZoneInfo.ConvertTimeFromUtc(Date.UtcNow, oEastern).AddHours(21)
        Dim tsTime As New TimeSpan(dteLocal.Hour, dteLocal.Minute, 0)
        Dim dteDay1 As Date = dteLocal.Date, dteDay2 As Date = dteLocal.Date.AddDays(1)
        Dim Utc As Func(Of Date, Date) = Function(dte) TimeZoneInfo.ConvertTimeToUtc(dte.Add(tsTime), oEastern)
        Dim asDays As String() = {"Su", "Mo", "Tu", "We", "Th", "Fr", "Sa"}
        Dim dteFirst As Date = Utc(dteDay1.AddDays(-10))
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
        Using h As New JobHarness(sSql)
            h.Settings.CalendarRun = True
            h.Run(Support.Process.enService.ApiWebHooks)

            Dim colInserts = h.Calls("sptReminderCacheInsert")
            Assert.Equal({"11 " & Sql(Utc(dteDay2)), "12 " & Sql(Utc(dteDay1)), "13 " & Sql(Utc(dteDay2))},
                         colInserts.Select(Function(r) r.Param("@CalendarKey") & " " & Sql(CDate(r.Param("@EventStart")))))
            Assert.All(colInserts, Sub(r)
                                       Assert.Equal(5, CInt(r.Param("@UserKey")))
                                       Assert.Equal(CDate(r.Param("@EventStart")).AddMinutes(-30), CDate(r.Param("@SendTime")))
                                       Assert.Equal(CDate(r.Param("@EventStart")).AddHours(1), CDate(r.Param("@EventEnd")))
                                   End Sub)
        End Using
    End Sub

    Private Shared Function Sql(dte As Date) As String
        Return dte.ToString("yyyy-MM-dd HH:mm:ss")
    End Function
End Class
