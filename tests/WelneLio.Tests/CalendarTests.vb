''' <summary>
''' The Calendar job: each cached reminder due in the window since the last pass is mailed to its user, the subject
''' giving the event's times in the user's zone, and the send is logged against the cache row.
''' </summary>
Public Class CalendarTests
    ''' <summary>
    ''' The first pass's window runs from the job's start to now, cut to the minute in UTC; the cached reminder the
    ''' database gives for it goes to the user from the organizer, with the times in Eastern time (index 35). Two
    ''' all-day activity reminders, one day and three days, take the all-day text after the subject and a space.
    ''' </summary>
    <Fact>
    Public Sub DueReminderIsMailedInUsersZoneAndLogged()
        ' The GUID makes the address unique, so MailFiles(sTo) picks up only this run's mails and
        ' none left by other runs.
        Dim sTo As String = "ann-" & Guid.NewGuid.ToString("N") & "@example.com"
        ' This is UTC now cut to the minute: 14:37:52 becomes 14:37:00. Every cached row is due at
        ' this time, which falls inside the job's first window.
        Dim dteSend As Date = Date.UtcNow.Date.AddHours(Date.UtcNow.Hour).AddMinutes(Date.UtcNow.Minute)
        ' The event starts 15 minutes after the send time and lasts 90 minutes, so the subject
        ' shows a range such as 10:52 AM - 12:22 PM.
        Dim dteStart As Date = dteSend.AddMinutes(15)
        ' There are three cache rows: calendar event 41 and activities 61 and 62, all for user 5.
        ' The lookups below answer for the event's organizer, the activity's organizer, the
        ' attendees, the resources and the user.
        Dim sSql As String = <script>
                <reply proc="sptReminderCacheGet">
                    <result>
                        <col name="CompanyKey" type="int"/><col name="CalendarKey" type="int"/><col name="ActivityKey" type="int"/>
                        <col name="IsReport" type="int"/><col name="UserKey" type="int"/><col name="SendTime" type="datetime"/>
                        <col name="EventStart" type="datetime"/><col name="EventEnd" type="datetime"/>
                        <row CompanyKey="7" CalendarKey="41" IsReport="0" UserKey="5" SendTime=<%= Sql(dteSend) %>
                            EventStart=<%= Sql(dteStart) %> EventEnd=<%= Sql(dteStart.AddMinutes(90)) %>/>
                        <row CompanyKey="7" ActivityKey="61" IsReport="0" UserKey="5" SendTime=<%= Sql(dteSend) %>
                            EventStart="2026-03-10 05:00:00" EventEnd="2026-03-10 20:00:00"/>
                        <row CompanyKey="7" ActivityKey="62" IsReport="0" UserKey="5" SendTime=<%= Sql(dteSend) %>
                            EventStart="2026-03-11 12:00:00" EventEnd="2026-03-13 12:00:00"/>
                    </result>
                </reply>
                <reply proc="sptCalendarGetReminders">
                    <result>
                        <col name="CalendarKey" type="int"/><col name="OrganizerKey" type="int"/><col name="Email" type="nvarchar(100)"/>
                        <col name="AuthorName" type="nvarchar(100)"/><col name="Subject" type="nvarchar(100)"/><col name="AllDayEvent" type="int"/>
                        <row CalendarKey="41" OrganizerKey="3" Email="bob@example.com" AuthorName="Bob Organizer" Subject="Design review" AllDayEvent="0"/>
                    </result>
                </reply>
                <reply proc="sptActivityGetReminders">
                    <result>
                        <col name="OrganizerKey" type="int"/><col name="Email" type="nvarchar(100)"/><col name="AuthorName" type="nvarchar(100)"/>
                        <col name="Subject" type="nvarchar(100)"/><col name="AllDayEvent" type="int"/>
                        <row OrganizerKey="3" Email="bob@example.com" AuthorName="Bob Organizer" Subject="Call supplier" AllDayEvent="1"/>
                    </result>
                </reply>
                <reply proc="sptCalendarGetAttendees">
                    <result>
                        <col name="OrganizerTimeZoneIndex" type="int"/><col name="ContactName" type="nvarchar(100)"/>
                        <row OrganizerTimeZoneIndex="35" ContactName="Ann Lee"/>
                    </result>
                </reply>
                <reply proc="sptCalendarGetAttendingResources">
                    <result><col name="ResourceName" type="nvarchar(100)"/><row ResourceName="Room 2"/></result>
                </reply>
                <reply proc="sptUserGet">
                    <result>
                        <col name="Email" type="nvarchar(100)"/><col name="FirstName" type="nvarchar(50)"/><col name="LastName" type="nvarchar(50)"/>
                        <col name="TimeZoneIndex" type="int"/><col name="LanguageID" type="nvarchar(5)"/>
                        <row Email=<%= sTo %> FirstName="Ann" LastName="Lee" TimeZoneIndex="35" LanguageID="EN"/>
                    </result>
                </reply>
                <%= JobHarness.MailReplies() %>
            </script>.ToString()
        ' LaunchPage gives the HTML that the web application returns for the reminder, and this
        ' HTML becomes the mail body.
        Using h As New JobHarness(sSql, JobHarness.LaunchPage("<p>Design review starts soon</p>"))
            h.Settings.CalendarRun = True
            h.Run(Support.Process.enService.Calendar)

            ' One pass asks the cache for exactly one window.
            Dim oWindow As SqlServerStandIn.Request = Assert.Single(h.Calls("sptReminderCacheGet"))
            Dim dteNow As Date = Date.UtcNow
            ' The window opens no earlier than dteSend, because the job started after that minute.
            ' It closes at or before now, and its end has no seconds.
            Assert.InRange(CDate(oWindow.Param("@StartTime")), dteSend, CDate(oWindow.Param("@EndTime")))
            Assert.InRange(CDate(oWindow.Param("@EndTime")), dteSend, dteNow)
            Assert.Equal(0, CDate(oWindow.Param("@EndTime")).Second)

            ' the page the web application built for the reminder is the body; the subject gives Eastern time
            Dim oEastern As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById("America/New_York")
            ' The expected subject is "Meeting Reminder: ", then the subject, then start and end
            ' in the user's zone in en-US h:mm tt. For example, 14:52 UTC on a January day gives
            ' 9:52 AM.
            Dim sSubject As String = "Meeting Reminder: Design review " &
                TimeZoneInfo.ConvertTimeFromUtc(dteStart, oEastern).ToString("h:mm tt", New Globalization.CultureInfo("en-US")) & " - " &
                TimeZoneInfo.ConvertTimeFromUtc(dteStart.AddMinutes(90), oEastern).ToString("h:mm tt", New Globalization.CultureInfo("en-US"))
            ' All three reminders go to the same address, so the mails are loaded and the meeting
            ' mail is found by its subject.
            Dim colMail = JobHarness.MailFiles(sTo).Select(Function(f) MimeKit.MimeMessage.Load(f)).ToList()
            Dim oMail As MimeKit.MimeMessage = Assert.Single(colMail, Function(m) m.Subject = sSubject)
            ' The sender is the organizer's email from sptCalendarGetReminders, not the user's
            ' address.
            Assert.Equal("bob@example.com", oMail.From.Mailboxes.Single().Address)
            Assert.Contains("Design review starts soon", oMail.HtmlBody)

            ' fDay formats the Eastern date as an en-US long date. For example, 2026-03-10 05:00
            ' UTC is 1:00 AM EDT and gives "Tuesday, March 10, 2026".
            Dim fDay = Function(dte As Date) TimeZoneInfo.ConvertTimeFromUtc(dte, oEastern).ToString("D", New Globalization.CultureInfo("en-US"))
            ' Activity 61 covers one day and activity 62 covers three days. Both expected subjects
            ' carry only the start day, so a multi-day activity shows no date range. The start of
            ' activity 62, 12:00 UTC on 3/11, gives "Wednesday, March 11, 2026".
            Dim colSubjects = {sSubject, "Activity Reminder: Call supplier All Day Activity: " & fDay(#3/10/2026 5:00 AM#),
                "Activity Reminder: Call supplier All Day Activity: " & fDay(#3/11/2026 12:00 PM#)}
            ' The log order follows the cache rows: first the calendar event, then the two
            ' activities.
            Assert.Equal(colSubjects, h.Calls("sptReminderCacheLogInsert").Select(Function(r) CStr(r.Param("@EmailSubject"))))
            Dim oLog As SqlServerStandIn.Request = h.Calls("sptReminderCacheLogInsert")(0)
            Assert.Equal(41, CInt(oLog.Param("@CalendarKey")))
            Assert.Equal(5, CInt(oLog.Param("@UserKey")))
            ' The logged SendTime is the cache row's due time, not the moment the mail went out.
            Assert.Equal(dteSend, CDate(oLog.Param("@SendTime")))
            Assert.Equal(sTo, oLog.Param("@EmailToAddress"))
            Assert.Equal(sSubject, oLog.Param("@EmailSubject"))
        End Using
    End Sub

    ''' <summary>
    ''' Dates are written as yyyy-MM-dd HH:mm:ss text for the script's datetime columns, with hours
    ''' in 24-hour form.
    ''' </summary>
    Private Shared Function Sql(dte As Date) As String
        Return dte.ToString("yyyy-MM-dd HH:mm:ss")
    End Function
End Class
