' Runs scheduled notification passes over companies and sends the emails each pass calls for. Each
' public pass takes one UTC cutoff and picks an unlocked company whose send time in tPreference is
' at or before that cutoff. It writes that company's next send time from GetNewUTCDate, calls the
' company's sender, then queries again until no company is due. The three private senders here
' read per-user rows from stored procedures and pass heading and body text to sendEmail, which
' renders them through EmailV2 and sends them. All database work shares the d object, so each
' query clears its parameters first.
Imports com.TheSilentGroup.Fluorine
Imports Newtonsoft

Namespace Support
Partial Public Class Notification

#Region "Notifications"

    'OverrideNull and OverrideBlank are used for any possible nulls returning from the database

    Public Sub ToDoReminder()
        ' Handles one company per loop turn, always taking the first due row, until a fresh query
        ' finds no due company.
        Dim sSQL As String = String.Empty
        Dim iCompanyKey As Long
        Dim iTimeZoneIndex As Integer
        Dim dCurrentToDoReminderTime As DateTime
        ' The cutoff is taken once, so every query in this pass compares against the same moment,
        ' and a company advanced past it drops out of later queries.
        Dim dUTCNow As DateTime = Now.ToUniversalTime
        Dim dResults As DataView
        Dim dNewToDoReminderTimeUTC As DateTime
        Dim drv As DataRowView

        ' The format keeps only hours and minutes, so for a run at 9:30:45 the cutoff text is
        ' "9:30 AM", and a row stored at 9:30:20 is not due until a later run.
        sSQL = " SELECT * FROM tPreference (NOLOCK) inner join tCompany (NOLOCK) on tPreference.CompanyKey = tCompany.CompanyKey WHERE tCompany.Locked = 0 and tPreference.ToDoReminder <= '" & Format(dUTCNow, "MM/dd/yyyy h:mm tt") & "'"
        d.RemoveParameters()
        dResults = d.ExecuteDataView(CommandType.Text, sSQL)
        ' Only the first row is used; the rest are found again by the re-query inside the loop.
        If d.Populated Then
            'There are companies where the send time has passed.
            drv = dResults(0)
            LogMessage("To Do Reminder: " & drv.Item("CompanyName"), False)
        Else
            'No companies where the send time has passed.
            dResults = Nothing
            LogMessage("No Companies Found where the To Do Reminder send time has passed", False)
        End If

        ' The loop ends only when a re-query comes back empty, so it depends on the UPDATE moving
        ' this company's time past dUTCNow; a new time still at or before the cutoff would select
        ' the same company again.
        Do Until IsNothing(dResults)
            'There are companies where the send time has passed.
            iCompanyKey = u.OverrideNull(drv.Item("CompanyKey"), 0)
            iTimeZoneIndex = u.OverrideNull(drv.Item("TimeZoneIndex"), 35)
            ' The stored send time, not the current time, is the base passed to GetNewUTCDate,
            ' with dUTCNow as the reference; a null falls back to the cutoff itself.
            dCurrentToDoReminderTime = u.OverrideNull(drv.Item("ToDoReminder"), dUTCNow)
            dNewToDoReminderTimeUTC = GetNewUTCDate(dCurrentToDoReminderTime, dUTCNow, True, 0, iTimeZoneIndex)
            ' The next time is written before the send, so if SendToDoReminder throws, the time
            ' has already advanced and the exception ends the whole pass, leaving other due
            ' companies for a later call.
            sSQL = "UPDATE tPreference SET ToDoReminder ='" & dNewToDoReminderTimeUTC & "' WHERE CompanyKey = " & iCompanyKey
            d.RemoveParameters()
            d.ExecNonQuery(CommandType.Text, sSQL)
            ' This sender also receives the time zone index; the other passes give their senders
            ' only the company key.
            SendToDoReminder(iCompanyKey, iTimeZoneIndex)
            'Check to see if any more companies where send time has passed
            sSQL = " SELECT * FROM tPreference (NOLOCK) inner join tCompany (NOLOCK) on tPreference.CompanyKey = tCompany.CompanyKey WHERE tCompany.Locked = 0 and ToDoReminder <= '" & Format(dUTCNow, "MM/dd/yyyy h:mm tt") & "'"
            d.RemoveParameters()
            dResults = d.ExecuteDataView(CommandType.Text, sSQL)
            If d.Populated Then
                'There are companies where the send time has passed.
                drv = dResults(0)
            Else
                'No companies where the send time has passed.
                dResults = Nothing
            End If
        Loop
    End Sub

    Public Sub ArtReviewReminder()
        Dim sSQL As String = String.Empty
        Dim iCompanyKey As Long
        Dim iTimeZoneIndex As Integer
        Dim dCurrentSendTime As DateTime
        Dim dUTCNow As DateTime = Now.ToUniversalTime
        Dim dResults As DataView
        Dim dNewSendTimeUTC As DateTime
        Dim drv As DataRowView

        ' With Sunday as the first day, Weekday returns 1 for Sunday and 7 for Saturday; the test
        ' uses the UTC date, so near midnight it can differ from a company's local day.
        If Weekday(dUTCNow, FirstDayOfWeek.Sunday) = 1 Or Weekday(dUTCNow, FirstDayOfWeek.Sunday) = 7 Then
            LogMessage("Skipping Art Review Reminders - Weekend day", False)
            Exit Sub
        End If

        ' ISNULL swaps a missing time for the cutoff text, so a company with no stored time counts
        ' as due and then gets a time written by the UPDATE below.
        sSQL = " SELECT * FROM tPreference (NOLOCK) inner join tCompany (NOLOCK) on tPreference.CompanyKey = tCompany.CompanyKey WHERE tCompany.Locked = 0 and ISNULL(tPreference.ArtReviewReminder, ' " & Format(dUTCNow, "MM/dd/yyyy h:mm tt") & "') <= '" & Format(dUTCNow, "MM/dd/yyyy h:mm tt") & "'"
        d.RemoveParameters()
        dResults = d.ExecuteDataView(CommandType.Text, sSQL)
        If d.Populated Then
            'There are companies where the send time has passed.
            drv = dResults(0)
            LogMessage("Art Review Reminders: " & drv.Item("CompanyName"), False)
        Else
            'No companies where the send time has passed.
            dResults = Nothing
            LogMessage("No Companies Found where the Art Review Reminders (Task Reminder) send time has passed", False)
        End If

        Do Until IsNothing(dResults)
            'There are companies where the send time has passed.
            iCompanyKey = u.OverrideNull(drv.Item("CompanyKey"), 0)
            iTimeZoneIndex = u.OverrideNull(drv.Item("TimeZoneIndex"), 35)
            ' For a null column this falls back to dUTCNow, matching the ISNULL in the query.
            dCurrentSendTime = u.OverrideNull(drv.Item("ArtReviewReminder"), dUTCNow)
            dNewSendTimeUTC = GetNewUTCDate(dCurrentSendTime, dUTCNow, True, 0, iTimeZoneIndex)

            sSQL = "UPDATE tPreference SET ArtReviewReminder ='" & dNewSendTimeUTC & "' WHERE CompanyKey = " & iCompanyKey
            d.RemoveParameters()
            d.ExecNonQuery(CommandType.Text, sSQL)
            ' Runs after the UPDATE, so an exception here leaves the new time stored and ends the
            ' pass.
            SendArtReviewReminder(iCompanyKey)
            'Check to see if any more companies where send time has passed
            sSQL = " SELECT * FROM tPreference (NOLOCK) inner join tCompany (NOLOCK) on tPreference.CompanyKey = tCompany.CompanyKey WHERE tCompany.Locked = 0 and ISNULL(tPreference.ArtReviewReminder, ' " & Format(dUTCNow, "MM/dd/yyyy h:mm tt") & "') <= '" & Format(dUTCNow, "MM/dd/yyyy h:mm tt") & "'"
            d.RemoveParameters()
            dResults = d.ExecuteDataView(CommandType.Text, sSQL)
            If d.Populated Then
                'There are companies where the send time has passed.
                drv = dResults(0)
            Else
                'No companies where the send time has passed.
                dResults = Nothing
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Same loop pattern over the DeliverableStatus column, skipped on UTC weekend days.
    ''' </summary>
    Public Sub DailyDeliverableStatus()
        Dim sSQL As String = String.Empty
        Dim iCompanyKey As Long
        Dim iTimeZoneIndex As Integer
        Dim dCurrentSendTime As DateTime
        Dim dUTCNow As DateTime = Now.ToUniversalTime
        Dim dResults As DataView
        Dim dNewSendTimeUTC As DateTime
        Dim drv As DataRowView

        If Weekday(dUTCNow, FirstDayOfWeek.Sunday) = 1 Or Weekday(dUTCNow, FirstDayOfWeek.Sunday) = 7 Then
            LogMessage("Skipping Art Deliverable Summary - Weekend day", False)
            Exit Sub
        End If

        ' Without ISNULL, a company whose DeliverableStatus is null never matches and so never
        ' gets this email.
        sSQL = " SELECT * FROM tPreference (NOLOCK) inner join tCompany (NOLOCK) on tPreference.CompanyKey = tCompany.CompanyKey WHERE tCompany.Locked = 0 and DeliverableStatus <= '" & Format(dUTCNow, "MM/dd/yyyy h:mm tt") & "'"
        d.RemoveParameters()
        dResults = d.ExecuteDataView(CommandType.Text, sSQL)
        If d.Populated Then
            'There are companies where the send time has passed.
            drv = dResults(0)
            LogMessage("Daily Deliverable Status: " & drv.Item("CompanyName"), False)
        Else
            'No companies where the send time has passed.
            dResults = Nothing
            LogMessage("No Companies Found where the Art Review Reminders (Task Reminder) send time has passed", False)
        End If

        Do Until IsNothing(dResults)
            'There are companies where the send time has passed.
            iCompanyKey = u.OverrideNull(drv.Item("CompanyKey"), 0)
            iTimeZoneIndex = u.OverrideNull(drv.Item("TimeZoneIndex"), 35)
            dCurrentSendTime = u.OverrideNull(drv.Item("DeliverableStatus"), dUTCNow)
            dNewSendTimeUTC = GetNewUTCDate(dCurrentSendTime, dUTCNow, True, 0, iTimeZoneIndex)

            sSQL = "UPDATE tPreference SET DeliverableStatus ='" & dNewSendTimeUTC & "' WHERE CompanyKey = " & iCompanyKey
            d.RemoveParameters()
            d.ExecNonQuery(CommandType.Text, sSQL)
            ' The time is already advanced when this runs.
            SendDailyDeliverableStatus(iCompanyKey)
            'Check to see if any more companies where send time has passed
            sSQL = " SELECT * FROM tPreference (NOLOCK) inner join tCompany (NOLOCK) on tPreference.CompanyKey = tCompany.CompanyKey WHERE tCompany.Locked = 0 and DeliverableStatus <= '" & Format(dUTCNow, "MM/dd/yyyy h:mm tt") & "'"
            d.RemoveParameters()
            dResults = d.ExecuteDataView(CommandType.Text, sSQL)
            If d.Populated Then
                'There are companies where the send time has passed.
                drv = dResults(0)
            Else
                'No companies where the send time has passed.
                dResults = Nothing
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Same loop over the MissingApproval column, with no weekend check, so it runs on any day the
    ''' pass is called.
    ''' </summary>
    Public Sub MissingApproval()
        Dim sSQL As String = String.Empty
        Dim iCompanyKey As Long
        Dim iTimeZoneIndex As Integer
        Dim dCurrentSendTime As DateTime
        Dim dUTCNow As DateTime = Now.ToUniversalTime
        Dim dResults As DataView
        Dim dNewSendTimeUTC As DateTime
        Dim drv As DataRowView

        ' A null MissingApproval never matches the comparison, so such companies are left out.
        sSQL = " SELECT * FROM tPreference (NOLOCK) inner join tCompany (NOLOCK) on tPreference.CompanyKey = tCompany.CompanyKey WHERE tCompany.Locked = 0 and MissingApproval <= '" & Format(dUTCNow, "MM/dd/yyyy h:mm tt") & "'"
        d.RemoveParameters()
        dResults = d.ExecuteDataView(CommandType.Text, sSQL)
        If d.Populated Then
            'There are companies where the send time has passed.
            drv = dResults(0)
            LogMessage("Overdue Approvals: " & drv.Item("CompanyName"), False)
        Else
            'No companies where the send time has passed.
            dResults = Nothing
            LogMessage("No Companies Found where the Overdue Approvals send time has passed", False)
        End If

        Do Until IsNothing(dResults)
            'There are companies where the send time has passed.
            iCompanyKey = u.OverrideNull(drv.Item("CompanyKey"), 0)
            iTimeZoneIndex = u.OverrideNull(drv.Item("TimeZoneIndex"), 35)
            dCurrentSendTime = u.OverrideNull(drv.Item("MissingApproval"), dUTCNow)
            dNewSendTimeUTC = GetNewUTCDate(dCurrentSendTime, dUTCNow, True, 0, iTimeZoneIndex)

            sSQL = "UPDATE tPreference SET MissingApproval ='" & dNewSendTimeUTC & "' WHERE CompanyKey = " & iCompanyKey
            d.RemoveParameters()
            d.ExecNonQuery(CommandType.Text, sSQL)
            'TRY/CATCH blocks keep a failure in the first block from preventing the 2nd block from executing.
            Try
                SendOverdueEstimate(iCompanyKey)
            Catch ex As Exception
                ' Unlike the plain log calls, failures here pass True as the second argument.
                LogMessage(ex.Message & ex.StackTrace, True)
            End Try

            Try
                SendOverdueBilling(iCompanyKey)
            Catch ex As Exception
                LogMessage(ex.Message & ex.StackTrace, True)
            End Try

            'Check to see if any more companies where send time has passed
            sSQL = " SELECT * FROM tPreference (NOLOCK) inner join tCompany (NOLOCK) on tPreference.CompanyKey = tCompany.CompanyKey WHERE tCompany.Locked = 0 and MissingApproval <= '" & Format(dUTCNow, "MM/dd/yyyy h:mm tt") & "'"
            d.RemoveParameters()
            dResults = d.ExecuteDataView(CommandType.Text, sSQL)
            If d.Populated Then
                'There are companies where the send time has passed.
                drv = dResults(0)
            Else
                'No companies where the send time has passed.
                dResults = Nothing
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Same loop over the MyItemsToApprove column, skipped on UTC weekend days.
    ''' </summary>
    Public Sub DailyItemsToApprove()
        Dim sSQL As String = String.Empty
        Dim iCompanyKey As Long
        Dim iTimeZoneIndex As Integer
        Dim dCurrentSendTime As DateTime
        Dim dUTCNow As DateTime = Now.ToUniversalTime
        Dim dResults As DataView
        Dim dNewSendTimeUTC As DateTime
        Dim drv As DataRowView


        If Weekday(dUTCNow, FirstDayOfWeek.Sunday) = 1 Or Weekday(dUTCNow, FirstDayOfWeek.Sunday) = 7 Then
            LogMessage("Skipping Items To Approve - Weekend day", False)
            Exit Sub
        End If

        ' A null MyItemsToApprove never matches, so those companies are left out.
        sSQL = " SELECT * FROM tPreference (NOLOCK) inner join tCompany (NOLOCK) on tPreference.CompanyKey = tCompany.CompanyKey WHERE tCompany.Locked = 0 and tPreference.MyItemsToApprove <= '" & Format(dUTCNow, "MM/dd/yyyy h:mm tt") & "'"
        d.RemoveParameters()
        dResults = d.ExecuteDataView(CommandType.Text, sSQL)
        If d.Populated Then
            'There are companies where the send time has passed.
            drv = dResults(0)
            LogMessage("Daily Items To Approve: " & drv.Item("CompanyName"), False)
        Else
            'No companies where the send time has passed.
            dResults = Nothing
            LogMessage("No Companies Found where Items To Approve send time has passed", False)
        End If

        Do Until IsNothing(dResults)
            'There are companies where the send time has passed.
            iCompanyKey = u.OverrideNull(drv.Item("CompanyKey"), 0)
            iTimeZoneIndex = u.OverrideNull(drv.Item("TimeZoneIndex"), 35)
            dCurrentSendTime = u.OverrideNull(drv.Item("MyItemsToApprove"), dUTCNow)
            dNewSendTimeUTC = GetNewUTCDate(dCurrentSendTime, dUTCNow, True, 0, iTimeZoneIndex)

            sSQL = "UPDATE tPreference SET MyItemsToApprove ='" & dNewSendTimeUTC & "' WHERE CompanyKey = " & iCompanyKey
            d.RemoveParameters()
            d.ExecNonQuery(CommandType.Text, sSQL)
            ' Runs after the UPDATE, so the company's new time is kept even if this throws.
            SendItemsToApprove(iCompanyKey)
            'Check to see if any more companies where send time has passed
            sSQL = " SELECT * FROM tPreference (NOLOCK) inner join tCompany (NOLOCK) on tPreference.CompanyKey = tCompany.CompanyKey WHERE tCompany.Locked = 0 and MyItemsToApprove <= '" & Format(dUTCNow, "MM/dd/yyyy h:mm tt") & "'"
            d.RemoveParameters()
            dResults = d.ExecuteDataView(CommandType.Text, sSQL)
            If d.Populated Then
                'There are companies where the send time has passed.
                drv = dResults(0)
            Else
                'No companies where the send time has passed.
                dResults = Nothing
            End If
        Loop
    End Sub
    ''' <summary>
    ''' Shared send helper for the three senders here: builds a notification page from heading and
    ''' body and mails it to one address.
    ''' </summary>
    Private Sub sendEmail(ByVal companyKey As Long, ByVal userKey As Long,
                          ByVal toUser As String, ByVal fromUser As String,
                          ByVal subject As String, ByVal heading As String,
                          ByVal body As String, Optional ByVal bodyInEmailBaseFormat As Boolean = False)

        ' A new EmailV2 is built for each message, bound to the given company and user.
        Dim em As New EmailV2(Me.connectionString, Me.s, Me.TMSettings, companyKey, userKey)

        Dim eTo As New ASObject
        ' Line breaks become HTML breaks, so "a" & vbCrLf & "b" is sent as "a<br>b".
        body = u.OverrideBlank(body).Replace(Chr(13) & Chr(10), "<br>")
        eTo("heading") = heading
        eTo("body") = body

        ' These three keys are the values handed to processEmailPage for the Notifications
        ' template.
        eTo("bodyInEmailBaseFormat") = bodyInEmailBaseFormat
        With em
            .subject = subject


            .addTo(toUser, "")
            ' A blank sender falls back to the company's system address.
            .from = u.OverrideBlank(fromUser, s.SystemEmail(companyKey, "do-not-reply@notifications.example")) 'default to the system email


            ' Mail is sent only when this returns a positive value; zero or less skips the send
            ' without a log entry.
            Dim r = .processEmailPage(EmailV2.EmailType.Notifications, 0, Nothing, False, eTo)
            If r > 0 Then
                ' A failed send is logged with the EmailV2 error text and does not throw.
                If Not .sendMail("dailyEmails", "", 0, "") Then
                    LogMessage("Error sending notification email to " & toUser & ". " & .lastError, False)
                End If
            End If
        End With
    End Sub


    ''' <summary>
    ''' Emails each user in the company whose entered hours for dteDate are below that weekday's
    ''' required hours, when the row asks for minimum hours; dteDate is not changed here despite
    ''' ByRef.
    ''' </summary>
    Private Sub SendRequiredTime(ByRef dteDate As DateTime, ByVal lCompanyKey As Long)
        Dim dvResults As DataView
        Dim drvResults As DataRowView
        Dim sDate As String
        Dim sHeading As String
        Dim sBody As String
        Dim sDayOfWeekColumn As String

        ' No server configured means no query and no mail.
        If SMTPServer.Length = 0 Then Exit Sub

        d.RemoveParameters()
        d.AddParameter("@WorkDate", dteDate, 0, 0)
        d.AddParameter("@CompanyKey", lCompanyKey, 0, 0)
        ' The stored procedure returns one row per user for the given work date and company.
        dvResults = d.ExecuteDataView("sptUserPreferenceRequiredTime")
        LogMessage("Sending Required Time " & lCompanyKey, False)
        If d.Populated <> True Then Exit Sub

        ' Picks the required-hours column by weekday: a Monday gives Weekday 2, and under an
        ' English culture WeekdayName(2) is "Monday", so the column is "HoursMonday".
        sDayOfWeekColumn = "Hours" & WeekdayName(Weekday(dteDate, FirstDayOfWeek.Sunday), False, FirstDayOfWeek.Sunday)
        Dim em As New EmailV2(Me.connectionString, Me.s, Me.TMSettings, lCompanyKey, 0)
        For Each drvResults In dvResults
            ' A null DateAdded falls back to dteDate, which fails the "earlier than" test and
            ' sends the user to the bypass log below.
            sDate = CDate(u.OverrideNull(drvResults("DateAdded"), dteDate))
            If sDate < dteDate Then
                ' Users with zero required hours for that weekday are skipped without a log entry.
                If u.OverrideNull(drvResults(sDayOfWeekColumn), 0) > 0 Then
                    ' All three must hold: required above actual, both read with a third argument
                    ' of 2, and RequireMinimumHours equal to 1.
                    If u.OverrideNull(drvResults(sDayOfWeekColumn), 0, 2) > u.OverrideNull(drvResults("ActualHours"), 0, 2) And u.OverrideNull(drvResults("RequireMinimumHours"), 0) = 1 Then
                        LogMessage("Sending Required Time email to " & u.OverrideNull(drvResults("Email")), False)
                        LogMessage("Required hours = " & u.OverrideNull(drvResults(sDayOfWeekColumn), 0, 2).ToString, False)
                        LogMessage("Actual hours = " & u.OverrideNull(drvResults("ActualHours"), 0, 2).ToString, False)
                        sHeading = "You have not entered the required amount of hours on your timesheet yesterday"
                        sBody = "You must enter at least " & u.OverrideNull(drvResults(sDayOfWeekColumn), 0, 2) & " hours. You only entered " & u.OverrideNull(drvResults("ActualHours"), 0, 2) & "." & vbCrLf
                        sBody = sBody & "Please update your timesheet as soon as possible"

                        ' Rows without an email are skipped silently, though the hour lines above
                        ' are still logged.
                        If Len(u.OverrideNull(drvResults("Email"))) > 0 Then
                            'The sender is the user's email rather than the company name
                            sendEmail(lCompanyKey, u.OverrideNull(drvResults("UserKey"), 0), drvResults("Email"), drvResults("Email"), em.localizeSubject("|0|There are missing hours on your timesheet|", EmailV2.EmailType.Notifications), sHeading, sBody, False)
                        End If
                    End If
                End If
            Else
                ' Users added on or after the work date are logged as bypassed and not emailed.
                Dim userName As String = u.OverrideNull(drvResults("UserName"))
                Dim dateAdded As String = u.OverrideNull(drvResults("DateAdded"), dteDate).ToShortDateString
                LogMessage(userName & " was bypassed because their hire/date added date of " & dateAdded & _
                           " is later than the time period of " & dteDate.ToShortDateString & Chr(13) & Chr(10), False)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sends each user in the company one Missing Time email whose body comes from NOHOURS.
    ''' </summary>
    Private Sub SendMissingTime(ByVal lCompanyKey As Long)
        Dim dvResults As DataView
        Dim drvResults As System.Data.DataRowView
        Dim sBodyHeader As String
        Dim sBody As String
        Dim dvResultsOne As DataView
        Dim drvResultsOne As DataRowView
        Dim lCurrentUserKey As Long
        Dim lRowCompanyKey As Long

        ' No server configured means nothing is queried or sent.
        If SMTPServer.Length = 0 Then Exit Sub


        d.RemoveParameters()
        d.AddParameter("@CompanyKey", lCompanyKey, 0, 0)
        dvResults = d.ExecuteDataView("sptUserPreferenceDailyEmailList")
        If d.Populated <> True Then Exit Sub

        Dim em As New EmailV2(Me.connectionString, Me.s, Me.TMSettings, lCompanyKey, 0)

        ' The filter runs on a copy, so narrowing it to one user does not disturb the outer loop
        ' over all rows.
        dvResultsOne = dvResults.Table.Copy.DefaultView

        LogMessage("Beginning Missing Time process for " & lCompanyKey, False)

        ' Users are found by a change of UserKey between rows, so each user's rows must come back
        ' together; a user whose rows are split would be emailed twice, and rows with UserKey 0 or
        ' null never start a user.
        lCurrentUserKey = 0
        For Each drvResults In dvResults
            If lCurrentUserKey <> u.OverrideNull(drvResults.Item("UserKey"), 0) Then
                'This is a new user
                lCurrentUserKey = u.OverrideNull(drvResults.Item("UserKey"), 0)
                lRowCompanyKey = u.OverrideNull(drvResults.Item("CompanyKey"), 0)
                dvResultsOne.RowFilter = "UserKey=" & lCurrentUserKey
                sBody = ""
                For Each drvResultsOne In dvResultsOne
                    ' Only NOHOURS rows build a body; if a user has more than one, the last one's
                    ' text is kept.
                    Select Case drvResultsOne.Item("NotificationID")
                        Case "NOHOURS"
                            ' Value falls back to 1 when null, and NOHOURS takes the user key
                            ' first and the company last.
                            sBody = NOHOURS(lCurrentUserKey, u.OverrideNull(drvResultsOne.Item("Value"), 1), lRowCompanyKey)
                    End Select
                Next
                sBodyHeader = ""
                If Len(sBody) > 0 Then sBodyHeader = sBodyHeader & sBody


                LogMessage("About to send Missing Time. Date: " & Date.Today.ToShortDateString & " Time: " & Now.ToShortTimeString & "sBody Length: " & Len(sBodyHeader).ToString & "; UserEmail: " & u.OverrideNull(drvResults.Item("Email")), False)


                ' Mail goes out only when NOHOURS returned text and the user has an email.
                If Len(sBodyHeader) > 0 And Len(u.OverrideNull(drvResults.Item("Email"))) > 0 Then


                    LogMessage("Date: " & Date.Today.ToShortDateString & " Time: " & Now.ToShortTimeString & "Sending Missing Time. To: " & u.OverrideNull(drvResults.Item("Email")) & "; From: " & u.OverrideBlank(drvResults.Item("Email"), s.SystemEmail(lCompanyKey, "do-not-reply@notifications.example")) & "; Body: " & sBody, False)

                    ' The user's own address is both recipient and sender.
                    sendEmail(lCompanyKey, u.OverrideNull(drvResults.Item("UserKey"), 0), drvResults.Item("Email"), drvResults.Item("Email"), em.localizeSubject("|0|Your Daily Missing Time Update|", EmailV2.EmailType.Notifications), "Missing Hours from Yesterday", sBodyHeader, False)

                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sends each user in the company an Overdue Timesheets email built from ODTIME, with a daily
    ''' or weekly subject chosen by bDaily.
    ''' </summary>
    Private Sub SendMissingTimeSheet(ByVal lCompanyKey As Long, ByVal bDaily As Boolean)
        Dim dvResults As DataView
        Dim drvResults As DataRowView
        Dim sBodyHeader As String
        Dim sBody As String
        ' Round-trips through a short date string to drop the time of day, leaving today at
        ' midnight.
        Dim dtToday As Date = CDate(Today.ToShortDateString)
        Dim dvResultsOne As DataView
        Dim drvResultsOne As DataRowView
        Dim lCurrentUserKey As Long
        Dim lRowCompanyKey As Long

        If SMTPServer.Length = 0 Then Exit Sub
        ' Created before the query so both subjects below can be localized with it.
        Dim em As New EmailV2(Me.connectionString, Me.s, Me.TMSettings, lCompanyKey, 0)

        d.RemoveParameters()
        d.AddParameter("@CompanyKey", lCompanyKey, 0, 0)
        dvResults = d.ExecuteDataView("sptUserPreferenceDailyEmailList")
        If d.Populated <> True Then Exit Sub

        ' This weekend test uses the server's local date, not UTC, and runs only after the list
        ' query has been made.
        If Weekday(dtToday, vbSunday) = 1 Or Weekday(dtToday, vbSunday) = 7 Then
            LogMessage("Missing Timesheet Emails not sent on Saturday or Sunday.  CompanyKey: " & lCompanyKey.ToString & " Date: " & Date.Today.ToShortDateString & " Time: " & Now.ToShortTimeString, False)
            Exit Sub
        End If

        ' The copy lets each user's rows be filtered without changing the outer loop, which has
        ' the same grouping rule as SendMissingTime.
        dvResultsOne = dvResults.Table.Copy.DefaultView

        LogMessage("Beginning Missing Timesheet for " & lCompanyKey, False)

        lCurrentUserKey = 0
        For Each drvResults In dvResults
            If lCurrentUserKey <> u.OverrideNull(drvResults.Item("UserKey"), 0) Then
                'This is a new user
                lCurrentUserKey = u.OverrideNull(drvResults.Item("UserKey"), 0)
                lRowCompanyKey = u.OverrideNull(drvResults.Item("CompanyKey"), 0)
                dvResultsOne.RowFilter = "UserKey=" & lCurrentUserKey
                sBody = ""
                For Each drvResultsOne In dvResultsOne
                    Select Case drvResultsOne.Item("NotificationID")
                        Case "ODTIME"
                            ' ODTIME takes the company first, then the user and the Value, which
                            ' falls back to 1 when null.
                            sBody = ODTIME(lRowCompanyKey, lCurrentUserKey, u.OverrideNull(drvResultsOne.Item("Value"), 1))
                    End Select
                Next
                sBodyHeader = ""
                ' The two trailing line breaks become two HTML breaks in sendEmail.
                If Len(sBody) > 0 Then sBodyHeader = sBodyHeader & sBody & vbNewLine & vbNewLine

                LogMessage("About to send Overdue Timesheets. Date: " & Date.Today.ToShortDateString & " Time: " & Now.ToShortTimeString & "sBody Length: " & Len(sBodyHeader).ToString & "; UserEmail: " & u.OverrideNull(drvResults.Item("Email")), False)
                If Len(sBodyHeader) > 0 And Len(u.OverrideNull(drvResults.Item("Email"))) > 0 Then
                    LogMessage("Date: " & Date.Today.ToShortDateString & " Time: " & Now.ToShortTimeString & "Sending Missing Timesheet. To: " & u.OverrideNull(drvResults.Item("Email")) & "; From: " & u.OverrideBlank(drvResults.Item("Email"), s.SystemEmail(lCompanyKey, "do-not-reply@notifications.example")), False)
                    ' IIf evaluates both localizeSubject calls before choosing one, so both
                    ' subjects are always built.
                    sendEmail(lCompanyKey, u.OverrideNull(drvResults.Item("UserKey"), 0), drvResults.Item("Email"), drvResults.Item("Email"), IIf(bDaily, em.localizeSubject("|0|Your Daily Overdue Timesheets Update|", EmailV2.EmailType.Notifications), em.localizeSubject("|0|Your Weekly Overdue Timesheets Update|", EmailV2.EmailType.Notifications)), "Overdue Timesheets", sBodyHeader, False)

                Else
                    ' Logged for a user with no ODTIME text or no email address.
                    LogMessage("Not sending email", False)
                End If
            End If
        Next
    End Sub

#End Region

End Class
End Namespace
