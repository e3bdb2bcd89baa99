''' <summary>
''' The SendNotifications job: for each company whose missing-time send time has passed, the time moves on to the
''' next day at the same hour of the company's zone, and the users who logged fewer than their required hours
''' yesterday are mailed.
''' </summary>
Public Class SendNotificationsTests
    ''' <summary>
    ''' A company at index 35 (Eastern) whose send time, 08:00 local, was stored on the other side of a daylight-saving
    ''' change from tomorrow: the next time is tomorrow 08:00 Eastern in UTC, not the stored UTC hour. The
    ''' user short of hours gets the notification, which is logged as sent.
    ''' </summary>
    <Fact>
    Public Sub DueMissingTimeIsMailedAndNextTimeKeepsLocalHourAcrossDaylightChange()
        ' The expected times come from the system zone looked up by its IANA id, so they do not
        ' depend on how the job converts the company's zone index 35.
        Dim oEastern As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById("America/New_York")
        ' Date.UtcNow.Date has Kind Utc, and ConvertTimeToUtc with a non-UTC source zone throws
        ' ArgumentException on a Utc-kind value, so the kind is cleared and the value is read as
        ' an Eastern wall-clock time; "tomorrow" is taken from the UTC date.
        Dim dteTomorrow As Date = Date.SpecifyKind(Date.UtcNow.Date.AddDays(1), DateTimeKind.Unspecified)
        ' stored in the season tomorrow is not in: January when tomorrow is in daylight time, else July
        Dim dteStored As Date = TimeZoneInfo.ConvertTimeToUtc(New Date(2026, If(oEastern.IsDaylightSavingTime(dteTomorrow.AddHours(8)), 1, 7), 6, 8, 0, 0), oEastern)
        ' A fresh address per run lets MailFiles(sTo) and Assert.Single see only the mail this
        ' test causes.
        Dim sTo As String = "kim-" & Guid.NewGuid.ToString("N") & "@example.com"
        ' Scripted database replies: the due-company query, matched by its text (&lt; is the XML
        ' escape for <), is answered once with company 7 and the stored time. Then kim has 5.5
        ' actual hours against 8 required every day, so she is short (5.5 < 8). Language EN
        ' follows, then the harness's mail replies.
        Dim sSql As String = <script>
                <reply sql="and MissingTime &lt;=" times="1">
                    <result>
                        <col name="CompanyKey" type="int"/><col name="TimeZoneIndex" type="int"/><col name="MissingTime" type="datetime"/>
                        <row CompanyKey="7" TimeZoneIndex="35" MissingTime=<%= dteStored.ToString("yyyy-MM-dd HH:mm:ss") %>/>
                    </result>
                </reply>
                <reply proc="sptUserPreferenceRequiredTime">
                    <result>
                        <col name="UserKey" type="int"/><col name="UserName" type="nvarchar(50)"/><col name="Email" type="nvarchar(100)"/>
                        <col name="DateAdded" type="datetime"/><col name="ActualHours" type="decimal(9,2)"/><col name="RequireMinimumHours" type="int"/>
                        <col name="HoursSunday" type="decimal(9,2)"/><col name="HoursMonday" type="decimal(9,2)"/><col name="HoursTuesday" type="decimal(9,2)"/>
                        <col name="HoursWednesday" type="decimal(9,2)"/><col name="HoursThursday" type="decimal(9,2)"/><col name="HoursFriday" type="decimal(9,2)"/>
                        <col name="HoursSaturday" type="decimal(9,2)"/>
                        <row UserKey="5" UserName="kim" Email=<%= sTo %> DateAdded="2020-01-01 00:00:00" ActualHours="5.5" RequireMinimumHours="1"
                            HoursSunday="8" HoursMonday="8" HoursTuesday="8" HoursWednesday="8" HoursThursday="8" HoursFriday="8" HoursSaturday="8"/>
                    </result>
                </reply>
                <reply proc="sptUserGet">
                    <result><col name="LanguageID" type="nvarchar(5)"/><row LanguageID="EN"/></result>
                </reply>
                <%= JobHarness.MailReplies() %>
            </script>.ToString()
        ' The launch page's HTML becomes the mail body, which is checked for "Please update your
        ' timesheet" below.
        Using h As New JobHarness(sSql, JobHarness.LaunchPage("<p>Please update your timesheet</p>"))
            h.Run(Support.Process.enService.SendNotifications)

            ' For example, the stored January 6 08:00 EST is 13:00 UTC; if tomorrow is in daylight
            ' time, 08:00 EDT is 12:00 UTC, so simply adding a day to the stored UTC value would
            ' be an hour off.
            Dim dteNext As Date = TimeZoneInfo.ConvertTimeToUtc(dteTomorrow.AddHours(8), oEastern)
            ' Assert.Single fails if the company's time is updated zero times or more than once.
            Dim oUpdate As SqlServerStandIn.Request = Assert.Single(h.Calls("UPDATE tPreference SET MissingTime"))
            ' The job writes the date into the SQL text in en-US general form, e.g. 12:00 UTC as
            ' "12:00:00 PM", so the text is compared exactly.
            Assert.Equal("UPDATE tPreference SET MissingTime ='" & dteNext.ToString("M/d/yyyy h:mm:ss tt", New Globalization.CultureInfo("en-US")) & "' WHERE CompanyKey = 7", oUpdate.Text)

            ' The required daily hours, 8, appear in the stored email data.
            Assert.Contains("You must enter at least 8", CStr(Assert.Single(h.Calls("sptEmailDataInsert")).Param("@EmailData")))
            Dim sFile As String = Assert.Single(JobHarness.MailFiles(sTo))
            ' The mail file is parsed with MimeKit so the subject and HTML body can be checked.
            Dim oMail As MimeKit.MimeMessage = MimeKit.MimeMessage.Load(sFile)
            Assert.Equal("There are missing hours on your timesheet", oMail.Subject)
            Assert.Contains("Please update your timesheet", oMail.HtmlBody)
            ' Several send-log rows may be written, so only the success message is filtered, and
            ' exactly one must exist.
            Dim oSent As SqlServerStandIn.Request = Assert.Single(h.Calls("sptEmailSendLogInsert").Where(Function(r) CStr(r.Param("@Message")) = "Email successfully sent"))
            Assert.Equal(sTo, oSent.Param("@EmailToAddress"))
        End Using
    End Sub

    ''' <summary>
    ''' Task reminders of company 7 for kim (a task with two assignees, then "Write copy" with none) and lee (one task
    ''' with none): each task shows its own assignees or the not-assigned text, and lee's reminder still goes out.
    ''' </summary>
    <Fact>
    Public Sub TaskReminderShowsEachTasksOwnAssignees()
        ' Unique addresses keep each user's mail files apart from other runs and tests.
        Dim sKim As String = "kim-" & Guid.NewGuid.ToString("N") & "@example.com"
        Dim sLee As String = "lee-" & Guid.NewGuid.ToString("N") & "@example.com"
        ' Company 7 is due for task reminders, and the daily list yields kim (5) then lee (6). The
        ' reply conditioned on @UserKey 5 serves kim with two tasks, and assignees only for task
        ' 21. The unconditioned reply serves lee with one task and an empty assignee set. Both
        ' replies have an empty subject set, and the mail replies get an extra
        ' TaskReminderSendOnWeekEnd column.
        Dim sSql As String = <script>
                <reply sql="and tPreference.TaskReminder &lt;=" times="1">
                    <result>
                        <col name="CompanyKey" type="int"/><col name="CompanyName" type="nvarchar(50)"/><col name="TimeZoneIndex" type="int"/>
                        <col name="TaskReminder" type="datetime"/>
                        <row CompanyKey="7" CompanyName="Acme" TimeZoneIndex="35" TaskReminder="2026-01-06 13:00:00"/>
                    </result>
                </reply>
                <reply proc="sptUserPreferenceDailyEmailList">
                    <result>
                        <col name="UserKey" type="int"/><col name="CompanyKey" type="int"/><col name="UserName" type="nvarchar(50)"/>
                        <col name="ClientVendorLogin" type="int"/><col name="Email" type="nvarchar(100)"/><col name="NotificationID" type="nvarchar(50)"/>
                        <col name="Value" type="int"/><col name="Value2" type="int"/><col name="Value3" type="nvarchar(10)"/>
                        <row UserKey="5" CompanyKey="7" UserName="kim" ClientVendorLogin="0" Email=<%= sKim %> NotificationID="TASKREMINDER"/>
                        <row UserKey="6" CompanyKey="7" UserName="lee" ClientVendorLogin="0" Email=<%= sLee %> NotificationID="TASKREMINDER"/>
                    </result>
                </reply>
                <reply proc="sptUserPreferenceTASKREMINDER">
                    <when name="@UserKey" value="5"/>
                    <result>
                        <col name="DueDate" type="datetime"/><col name="ProjectKey" type="int"/><col name="FullProjectName" type="nvarchar(50)"/><col name="TaskKey" type="int"/>
                        <col name="FullTaskName" type="nvarchar(50)"/><col name="Description" type="nvarchar(50)"/><col name="PercComp" type="int"/>
                        <row DueDate="2026-01-07 00:00:00" ProjectKey="2" FullProjectName="Launch" TaskKey="21" FullTaskName="Plan" PercComp="10"/>
                        <row DueDate="2026-01-08 00:00:00" ProjectKey="2" FullProjectName="Launch" TaskKey="22" FullTaskName="Write copy" PercComp="0"/>
                    </result>
                    <result>
                        <col name="TaskKey" type="int"/><col name="UserKey" type="int"/><col name="FirstName" type="nvarchar(50)"/><col name="LastName" type="nvarchar(50)"/>
                        <row TaskKey="21" UserKey="11" FirstName="Tara" LastName="Smith"/><row TaskKey="21" UserKey="12" FirstName="Ben" LastName="Ode"/>
                    </result>
                    <result><col name="TaskKey" type="int"/><col name="Subject" type="nvarchar(50)"/></result>
                </reply>
                <reply proc="sptUserPreferenceTASKREMINDER">
                    <result>
                        <col name="DueDate" type="datetime"/><col name="ProjectKey" type="int"/><col name="FullProjectName" type="nvarchar(50)"/><col name="TaskKey" type="int"/>
                        <col name="FullTaskName" type="nvarchar(50)"/><col name="Description" type="nvarchar(50)"/><col name="PercComp" type="int"/>
                        <row DueDate="2026-01-07 00:00:00" ProjectKey="3" FullProjectName="Print" TaskKey="31" FullTaskName="Order paper" PercComp="0"/>
                    </result>
                    <result><col name="TaskKey" type="int"/><col name="UserKey" type="int"/></result>
                    <result><col name="TaskKey" type="int"/><col name="Subject" type="nvarchar(50)"/></result>
                </reply>
                <reply proc="sptUserGet">
                    <result><col name="LanguageID" type="nvarchar(5)"/><row LanguageID="EN"/></result>
                </reply>
                <%= JobHarness.MailReplies(<col name="TaskReminderSendOnWeekEnd" type="int"/>) %>
            </script>.ToString()
        ' The launch page supplies the body text of each reminder mail.
        Using h As New JobHarness(sSql, JobHarness.LaunchPage("<p>Your tasks</p>"))
            h.Run(Support.Process.enService.SendNotifications)

            ' Email data is taken in call order, so index 0 is kim's and index 1 is lee's,
            ' following the list rows.
            Dim colData = h.Calls("sptEmailDataInsert").Select(Function(r) CStr(r.Param("@EmailData"))).ToList()
            ' One email-data insert is expected per user, and none for the company as a whole.
            Assert.Equal(2, colData.Count)
            ' Kim's data is split at the second task's title: text before it belongs to "Plan"
            ' (task 21), text after it to "Write copy" (task 22). If the title is missing, IndexOf
            ' returns -1 and Substring throws, failing the test.
            Dim iWrite As Integer = colData(0).IndexOf("Write copy")
            Assert.Contains("Tara Smith, Ben Ode", colData(0).Substring(0, iWrite))
            Assert.Contains("kim is not assigned to this task.", colData(0).Substring(iWrite))
            ' This checks that task 21's assignees do not carry over into the next task's section.
            Assert.DoesNotContain("Tara", colData(0).Substring(iWrite))
            ' Lee's only task has an empty assignee set, so the not-assigned text uses lee's name.
            Assert.Contains("lee is not assigned to this task.", colData(1))
            ' Each user gets exactly one mail file, including lee, whose task has no assignees.
            Assert.Single(JobHarness.MailFiles(sKim))
            Assert.Single(JobHarness.MailFiles(sLee))
        End Using
    End Sub
End Class
