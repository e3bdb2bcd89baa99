''' <summary>
''' The Calendar job: each cached reminder due in the window since the last pass is mailed to its user, the subject
''' giving the event's times in the user's zone, and the send is logged against the cache row.
''' </summary>
Public Class CalendarTests
    ''' <summary>
    ''' The first pass's window runs from the job's start to now, cut to the minute in UTC; the cached reminder the
    ''' database gives for it goes to the user from the organizer, with the times in Eastern time (index 35).
    ''' </summary>
    <Fact>
    Public Sub DueReminderIsMailedInUsersZoneAndLogged()
        Dim sTo As String = "ann-" & Guid.NewGuid.ToString("N") & "@example.com"
        Dim dteSend As Date = Date.UtcNow.Date.AddHours(Date.UtcNow.Hour).AddMinutes(Date.UtcNow.Minute)
        Dim dteStart As Date = dteSend.AddMinutes(15)
        Dim sSql As String = <script>
                <reply proc="sptReminderCacheGet">
                    <result>
                        <col name="CompanyKey" type="int"/><col name="CalendarKey" type="int"/><col name="ActivityKey" type="int"/>
                        <col name="IsReport" type="int"/><col name="UserKey" type="int"/><col name="SendTime" type="datetime"/>
                        <col name="EventStart" type="datetime"/><col name="EventEnd" type="datetime"/>
                        <row CompanyKey="7" CalendarKey="41" IsReport="0" UserKey="5" SendTime=<%= Sql(dteSend) %>
                            EventStart=<%= Sql(dteStart) %> EventEnd=<%= Sql(dteStart.AddMinutes(90)) %>/>
                    </result>
                </reply>
                <reply proc="sptCalendarGetReminders">
                    <result>
                        <col name="CalendarKey" type="int"/><col name="OrganizerKey" type="int"/><col name="Email" type="nvarchar(100)"/>
                        <col name="AuthorName" type="nvarchar(100)"/><col name="Subject" type="nvarchar(100)"/><col name="AllDayEvent" type="int"/>
                        <row CalendarKey="41" OrganizerKey="3" Email="bob@example.com" AuthorName="Bob Organizer" Subject="Design review" AllDayEvent="0"/>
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
                <reply proc="sptPreferenceGet">
                    <result>
                        <col name="SMTPServer" type="nvarchar(50)"/><col name="SSOURLPrefix" type="nvarchar(50)"/><col name="EmailFooter" type="nvarchar(50)"/>
                        <row SMTPServer="" SSOURLPrefix="" EmailFooter=""/>
                    </result>
                </reply>
                <reply proc="sptEmailDataInsert" return="55"/>
                <reply proc="sptUrlInsert" return="901"/>
            </script>.ToString()
        Dim sHttp As String = <script>
                                  <reply method="GET" path="/platinum/launch.aspx"><body>&lt;p&gt;Design review starts soon&lt;/p&gt;</body></reply>
                              </script>.ToString()
        Using h As New JobHarness(sSql, sHttp)
            h.Settings.CalendarRun = True
            h.Run(Support.Process.enService.Calendar)

            Dim oWindow As SqlServerStandIn.Request = Assert.Single(h.Calls("sptReminderCacheGet"))
            Dim dteNow As Date = Date.UtcNow
            Assert.InRange(CDate(oWindow.Param("@StartTime")), dteSend, CDate(oWindow.Param("@EndTime")))
            Assert.InRange(CDate(oWindow.Param("@EndTime")), dteSend, dteNow)
            Assert.Equal(0, CDate(oWindow.Param("@EndTime")).Second)

            ' the page the web application built for the reminder is the body; the subject gives Eastern time
            Dim oEastern As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById("America/New_York")
            Dim sSubject As String = "Meeting Reminder: Design review " &
                TimeZoneInfo.ConvertTimeFromUtc(dteStart, oEastern).ToString("h:mm tt", New Globalization.CultureInfo("en-US")) & " - " &
                TimeZoneInfo.ConvertTimeFromUtc(dteStart.AddMinutes(90), oEastern).ToString("h:mm tt", New Globalization.CultureInfo("en-US"))
            Dim oMail As MimeKit.MimeMessage = MimeKit.MimeMessage.Load(Assert.Single(JobHarness.MailFiles(sTo)))
            Assert.Equal(sSubject, oMail.Subject)
            Assert.Equal("bob@example.com", oMail.From.Mailboxes.Single().Address)
            Assert.Contains("Design review starts soon", oMail.HtmlBody)

            Dim oLog As SqlServerStandIn.Request = Assert.Single(h.Calls("sptReminderCacheLogInsert"))
            Assert.Equal(41, CInt(oLog.Param("@CalendarKey")))
            Assert.Equal(5, CInt(oLog.Param("@UserKey")))
            Assert.Equal(dteSend, CDate(oLog.Param("@SendTime")))
            Assert.Equal(sTo, oLog.Param("@EmailToAddress"))
            Assert.Equal(sSubject, oLog.Param("@EmailSubject"))
        End Using
    End Sub

    Private Shared Function Sql(dte As Date) As String
        Return dte.ToString("yyyy-MM-dd HH:mm:ss")
    End Function
End Class
