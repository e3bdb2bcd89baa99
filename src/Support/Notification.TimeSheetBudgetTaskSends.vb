' Sends scheduled notification emails for one company: reminders about timesheets not yet
' submitted, a daily budget alert digest, an overworked alert and daily task reminders. Each
' routine returns at once when SMTPServer is empty, loads a per-company user list from a stored
' procedure through the shared data helper d, and calls sendEmail once per qualifying user. The
' budget, overworked and task routines act on the first row of each UserKey, filter a copy of the
' list to that user's rows, and pick a message builder by NotificationID. The timesheet routine
' keeps d's connection open so its session temp table survives across calls.
Imports System
Imports System.Collections
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Mail
Imports WelneLio.Support
Imports nsoftware.InEBank
Imports nsoftware.IPWorksSSH
Imports nsoftware.IPWorksSSL
Imports ITHit.WebDAV.Client
Imports Google
Imports Google.GData.Calendar
Imports Google.GData.Client
Imports Google.GData.Extensions
Imports Google.GData.Contacts
Imports PreMailer.Net
Imports System.Math
Imports WelneLio.Support.EmailV2

Namespace Support
Partial Public Class Notification

#Region " Unsubmitted TimeSheet Notifications"

    ''' <summary>
    ''' Emails users whose previous time period has no timesheet in status 2 or 4. Weekly mode (not
    ''' bDaily and companyTimeOption 1) gathers every period that began in the past week and sends
    ''' one email listing the unsubmitted ones. Otherwise it finds the period containing today,
    ''' steps back to the period before it, and checks that one period.
    ''' </summary>
    Private Sub SendUnsubmittedTimeSheet(ByVal lCompanyKey As Long, bDaily As Boolean, companyTimeOption As Short)
        Dim dv As DataView
        Dim dvr As DataRowView
        Dim dvPeriods As DataView
        Dim sSQL As String = ""
        Dim sToDate As String
        Dim dBeginPeriod As Date
        Dim sMsg As String
        Dim oSMTP As SMTP
        Dim sJustification As String = ""
        Dim hours As Short = -1
        Dim sCheckJust As String
        Dim newUser As String

        ' checkDate is today's UTC date with the time part removed by round-tripping through the
        ' short date string; it drives the Monday test and the weekly-mode window.
        Dim dd As Date = Now
        dd = dd.ToUniversalTime()

        Dim checkDate As Object = CDate(dd.ToShortDateString())

        ' With no SMTP server configured nothing is queried or sent.
        If SMTPServer.Length = 0 Then Exit Sub
        Dim ev1 As New EmailV2(connectionString, s, TMSettings, lCompanyKey, 0)
        ' #TimePeriods is a SQL Server local temp table, which exists only for the connection that
        ' created it, so the connection must stay open between the create, truncate and
        ' spLoadTimePeriods calls; the Finally block restores auto-close.
        d.AutoCloseConnection = False
        Try

        'Clean up - Drop this local temp table if it exists
        sSQL = "DROP TABLE #TimePeriods"
        d.RemoveParameters()
        ' The drop fails when no earlier run left the table on this connection, so the error is
        ' swallowed.
        Try
            d.ExecNonQuery(CommandType.Text, sSQL)
        Catch
        End Try

        d.RemoveParameters()
        d.AddParameter("@WorkDate", Now, 0, 0)
        d.AddParameter("@CompanyKey", lCompanyKey, 0, 0)
        ' The rows returned supply UserKey, DateAdded, Email, UserName and one Hours column per
        ' weekday, all read below.
        dv = d.ExecuteDataView("sptUserPreferenceRequiredTime")

        LogMessage("Sending Unsubmitted Timesheet " & lCompanyKey, False)
        ' Exiting inside the Try still runs the Finally, so auto-close is restored even when no
        ' users are returned.
        If Not d.Populated Then
            Exit Sub
        Else
            'Create the temp table
            sSQL = "CREATE TABLE #TimePeriods"
            sSQL += " (BeginPeriod smalldatetime NULL,"
            sSQL += " EndPeriod smalldatetime NULL,"
            sSQL += " AlreadyCreated varchar(50) NULL)"
            d.AutoCloseConnection = False
            d.RemoveParameters()
            d.ExecNonQuery(CommandType.Text, sSQL)
            ' In daily mode on a Monday the look-back is three days so it lands on Friday rather
            ' than Sunday; in every other case it stays at one day.
            If bDaily And DateAndTime.Weekday(checkDate) = vbMonday Then
                hours = -3
            End If
            For Each dvr In dv
                'Truncate the temp table
                d.RemoveParameters()
                ' Clearing the table per user keeps one user's periods from mixing into the next
                ' user's load.
                d.ExecNonQuery(CommandType.Text, "TRUNCATE TABLE #TimePeriods")
                sToDate = u.DBDateValue(Date.Today.ToString)
                LogMessage("UserKey " & dvr("UserKey"), False)
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", lCompanyKey, 0, 0)
                d.AddParameter("@UserKey", dvr("UserKey"), 0, 0)
                d.AddParameter("@MustInclude", u.DBDateValue(Now), 0, 0)
                d.AddParameter("@ExcludeWeekends", True, 0, 0)
                dvPeriods = d.ExecuteDataView("spLoadTimePeriods")

                ' Weekly mode. Example: checkDate Wednesday the 10th gives fromDate the 3rd and
                ' sToDate the 9th, so periods beginning from the 3rd through the 9th are checked.
                If Not bDaily And companyTimeOption = 1 Then
                    Dim sPeriodList As String = ""
                    Dim checkJustification As Boolean = False
                    sToDate = u.DBDateValue(DateAdd(DateInterval.Day, hours, checkDate)).ToString
                    Dim fromDate As String = u.DBDateValue(DateAdd(DateInterval.Day, -7, checkDate)).ToString
                    dvPeriods.RowFilter = "'" & fromDate & "' <= BeginPeriod AND '" & sToDate & "' >= BeginPeriod" 'ASC sorted by begin date should be the latest one for unsubmitted the week before
                    dvPeriods.Sort = "BeginPeriod" 'For these purposes we need the most recent period only
                    If dvPeriods.Count = 0 Then
                        LogMessage("Current Period '" & sToDate & "' Not found", False)
                    Else
                        For Each dvRow As DataRowView In dvPeriods
                            dBeginPeriod = u.OverrideNull(dvRow("BeginPeriod"), "")
                            ' A null DateAdded defaults to one day before the period start, so
                            ' users with no added date always pass the check below.
                            newUser = u.OverrideNull(dvr("DateAdded"), u.DBDateValue(DateAdd(DateInterval.Day, hours, dBeginPeriod))) 'If this is a new user and the week number they were added ends on the beginning of the current check period, bypass them just for this time.
                            sCheckJust = u.OverrideNull(dvRow("BeginPeriod"), "")
                            ' Users added after the period began are not warned about that period.
                            If CDate(newUser) <= CDate(sCheckJust) Then
                                d.RemoveParameters()
                                sSQL = "SELECT * FROM tTimeSheet WHERE UserKey = @UserKey AND @CheckDate BETWEEN StartDate AND EndDate AND Status in (2, 4)"
                                d.AddParameter("@UserKey", dvr("UserKey"), 0, 0)
                                d.AddParameter("@CheckDate", sCheckJust, 0, 0)
                                dv = d.ExecuteDataView(CommandType.Text, sSQL)
                                'Check if the last time period for a user having warning is in submitted or approved status
                                If d.Populated Then
                                    LogMessage("Prior Approved Found " & sSQL, False)
                                Else
                                    If companyTimeOption = 1 Then
                                        sCheckJust = u.DBDateValue(sCheckJust).ToString
                                        'Check daily time hours defined for the week day
                                        sJustification = "Hours" & WeekdayName(Weekday(sCheckJust), False, FirstDayOfWeek.Sunday)

                                        ' A null hours value counts as zero; a day with no
                                        ' required hours is skipped with Continue For, which moves
                                        ' on to the next period, not the next user.
                                        If u.OverrideNull(dvr(sJustification), 0.0, 2) = 0 Then
                                            LogMessage("Daily Submission: 0 hours are defined in the Employee setup for '" & sCheckJust & "' .  Timesheet submission for approval not required.", False)
                                            Continue For
                                        End If
                                    End If

                                    ' Set once any period is found unsubmitted, so at most one
                                    ' email is sent per user in weekly mode.
                                    If checkJustification = False Then checkJustification = True

                                    ' Builds a comma-separated list of the unsubmitted period
                                    ' start dates for the message body.
                                    If sPeriodList.Length = 0 Then
                                        sPeriodList = dBeginPeriod.ToShortDateString
                                    Else
                                        sPeriodList = sPeriodList & ", " & dBeginPeriod.ToShortDateString
                                    End If
                                End If
                            End If
                        Next
                        If checkJustification Then
                            LogMessage("Sending Unsubmitted Time email to " & u.OverrideNull(dvr("Email")), False)
                            LogMessage(sSQL, False)
                            sMsg = "You are receiving this message because your timesheet for the previous time period (" & sPeriodList & ") has not been submitted for approval." & vbCrLf
                            sMsg += "Please submit your timesheet as soon as possible."
                            ' Users with no email address are logged above but receive nothing.
                            If Len(u.OverrideNull(dvr("Email"))) > 0 Then
                                sendEmail(lCompanyKey, u.OverrideNull(dvr("UserKey"), 0), dvr("Email"), dvr("Email"), ev1.localizeSubject("|0|You have a missing timesheet|", EmailV2.EmailType.Notifications), "", sMsg, False)
                            End If
                        End If
                    End If
                Else
                    ' Here sToDate still holds today from the top of the loop, so the filter picks
                    ' the period that contains today.
                    dvPeriods.RowFilter = "'" & sToDate & "' >= BeginPeriod AND '" & sToDate & "' <= EndPeriod"
                    dvPeriods.Sort = "BeginPeriod" 'For these purposes we need the most recent period only
                    If dvPeriods.Count = 0 Then
                        LogMessage("Current Period '" & sToDate & "' Not found", False)
                    Else
                        dBeginPeriod = dvPeriods(0)("BeginPeriod") 'This had better be the most recent period and unsubmitted
                        ' A null DateAdded defaults to the look-back date itself, which passes the
                        ' comparison below.
                        newUser = u.OverrideNull(dvr("DateAdded"), u.DBDateValue(DateAdd(DateInterval.Day, hours, dBeginPeriod))) 'If the start of their first full week (hire date + 7 days) is after the last time period that ended, bypass them just for this time.
                        ' Example: a weekly period beginning Monday the 8th with hours -1 gives
                        ' Sunday the 7th, which falls in the prior period; in daily mode on Monday
                        ' the 8th, hours -3 gives Friday the 5th.
                        sToDate = u.DBDateValue(DateAdd(DateInterval.Day, hours, dBeginPeriod)).ToString
                        ' The filter is cleared and re-applied with the look-back date, so row 0
                        ' becomes the prior period; if none exists, the user is skipped.
                        If CDate(newUser) <= CDate(sToDate) Then             'Reset back and go add the report
                            dvPeriods.RowFilter = ""
                            dvPeriods.RowFilter = "'" & sToDate & "' >= BeginPeriod AND '" & sToDate & "' <= EndPeriod"
                            If dvPeriods.Count = 0 Then
                                LogMessage("Prior Period '" & sToDate & "' Not found", False)
                                Continue For
                            End If
                        Else
                            ' Only a log entry; execution still falls through, so row 0 is then
                            ' the current period rather than the prior one.
                            LogMessage(u.OverrideNull(dvr("UserName")) & " was bypassed because their hire/date added date of " & u.OverrideNull(dvr("DateAdded"), u.DBDateValue(DateAdd(DateInterval.Day, hours, dBeginPeriod))).ToShortDateString & " is later than the time period of " & u.DBDateValue(DateAdd(DateInterval.Day, hours, dBeginPeriod)).ToString & vbCrLf, False)
                        End If

                        ' Reads whichever period the filter now holds, prior or current, depending
                        ' on the branch above.
                        dBeginPeriod = dvPeriods(0)("BeginPeriod") 'This had better be the most recent period and unsubmitted
                        newUser = u.OverrideNull(dvr("DateAdded"), dBeginPeriod) 'If this is a new user and the week number they were added ends on the beginning of the current check period, bypass them just for this time.
                        ' Users added after this period began are bypassed for it.
                        If newUser <= dBeginPeriod Then
                            sToDate = u.DBDateValue(dBeginPeriod).ToString
                            d.RemoveParameters()
                            sSQL = "SELECT * FROM tTimeSheet WHERE UserKey = @UserKey AND @CheckDate BETWEEN StartDate AND EndDate AND Status in (2, 4)"
                            d.AddParameter("@UserKey", dvr("UserKey"), 0, 0)
                            d.AddParameter("@CheckDate", sToDate, 0, 0)
                            ' dvPeriods is reused for the query result; only d.Populated is
                            ' examined.
                            dvPeriods = d.ExecuteDataView(CommandType.Text, sSQL)
                            'Check if the last time period for a user having warning is in submitted or approved status
                            If d.Populated Then
                                LogMessage("Prior Approved Found " & sSQL, False)
                            Else
                                ' Continue For here leaves the current user entirely, because this
                                ' branch has no inner loop.
                                If bDaily Then
                                    'Check daily time hours defined for the week day
                                    sJustification = "Hours" & WeekdayName(Weekday(sToDate), False, FirstDayOfWeek.Sunday)

                                    ' Same rule as the weekly branch: zero required hours on that
                                    ' weekday means no submission is expected.
                                    If u.OverrideNull(dvr(sJustification), 0.0, 2) = 0 Then
                                        LogMessage("Daily Submission: 0 hours are defined in the Employee setup for the previous day.  Timesheet submission for approval not required.", False)
                                        Continue For
                                    End If
                                End If

                                LogMessage("Sending Unsubmitted Time email to " & u.OverrideNull(dvr("Email")), False)
                                LogMessage(sSQL, False)
                                sMsg = "You are receiving this message because your timesheet for the previous time period (" & dBeginPeriod.ToShortDateString & ") has not been submitted for approval." & vbCrLf
                                sMsg += "Please submit your timesheet as soon as possible."
                                If Len(u.OverrideNull(dvr("Email"))) > 0 Then
                                    sendEmail(lCompanyKey, u.OverrideNull(dvr("UserKey"), 0), dvr("Email"), dvr("Email"), ev1.localizeSubject("|0|You have a missing timesheet|", EmailV2.EmailType.Notifications), "", sMsg, False)
                                End If
                            End If
                        Else
                            LogMessage(u.OverrideNull(dvr("UserName")) & " was bypassed because their hire/date added date of " & u.OverrideNull(dvr("DateAdded"), dBeginPeriod).ToShortDateString & " is later than the time period of " & dBeginPeriod.ToShortDateString & vbCrLf, False)
                        End If
                    End If
                End If
            Next
        End If

        Finally
        ' Restores normal connection closing whether the loop finished, exited early or threw.
        d.AutoCloseConnection = True
        End Try
        oSMTP = Nothing
    End Sub

#End Region

#Region " Daily Budget Update"

    ''' <summary>
    ''' Builds one HTML digest per user from their budget notification preferences and emails it
    ''' when any section has content.
    ''' </summary>
    Private Sub SendBudgetUpdate(ByVal lCompanyKey As Long)
        If SMTPServer.Length = 0 Then Exit Sub
        Dim dv As DataView
        Dim dvr As DataRowView
        Dim dvBudgets As DataView
        Dim drBudgets As DataRowView
        Dim lUserKey As Long
        Dim lCurrentUserKey As Long
        Dim sMsg As String
        Dim ev1 As New EmailV2(connectionString, s, TMSettings, lCompanyKey, 0)
        Dim budgetProj As String
        Dim budgetTask As String
        Dim budgetService As String
        Dim budgetItem As String
        Dim budgetCampaign As String

        d.RemoveParameters()
        d.AddParameter("@CompanyKey", lCompanyKey, 0, 0)
        ' Returns one row per user per notification preference, with Email, CompanyKey,
        ' NotificationID, Value and Value2 columns.
        dv = d.ExecuteDataView("sptUserPreferenceDailyEmailList")
        If Not d.Populated Then Exit Sub

        ' Filtering a separate copy leaves the view being enumerated by the outer loop unchanged.
        dvBudgets = dv.Table.Copy.DefaultView
        lUserKey = 0
        For Each dvr In dv
            ' Only the first row of each UserKey triggers work, so a user's rows must be adjacent;
            ' a user whose rows were split would be processed and emailed again.
            If lUserKey <> u.OverrideNull(dvr("UserKey"), 0) Then
                lUserKey = u.OverrideNull(dvr("UserKey"), 0)
                ' This variable holds the row's CompanyKey column and is passed as the last
                ' argument to each builder.
                lCurrentUserKey = u.OverrideNull(dvr("CompanyKey"), 0)
                dvBudgets.RowFilter = "UserKey=" & lUserKey
                budgetProj = ""
                budgetTask = ""
                budgetService = ""
                budgetItem = ""
                budgetCampaign = ""
                For Each drBudgets In dvBudgets
                    ' A null Value defaults to 1 and a null Value2 to 0; if a user had two rows
                    ' with the same NotificationID, the later one's result replaces the earlier.
                    Select Case drBudgets("NotificationID")
                        Case "OVERBUDGET"
                            budgetProj = OVERBUDGET(lUserKey, u.OverrideNull(drBudgets("Value"), 1), u.OverrideNull(drBudgets("Value2"), 0), lCurrentUserKey)
                        Case "OVERBUDGETTASK"
                            budgetTask = OVERBUDGETTASK(lUserKey, u.OverrideNull(drBudgets("Value"), 1), u.OverrideNull(drBudgets("Value2"), 0), lCurrentUserKey)
                        Case "OVERBUDGETSERVICE"
                            budgetService = OVERBUDGETSERVICE(lUserKey, u.OverrideNull(drBudgets("Value"), 1), u.OverrideNull(drBudgets("Value2"), 0), lCurrentUserKey)
                        Case "OVERBUDGETITEM"
                            budgetItem = OVERBUDGETITEM(lUserKey, u.OverrideNull(drBudgets("Value"), 1), u.OverrideNull(drBudgets("Value2"), 0), lCurrentUserKey)
                        Case "OVERBUDGETCAMPAIGN"
                            budgetCampaign = OVERBUDGETCAMPAIGN(lUserKey, u.OverrideNull(drBudgets("Value"), 1), u.OverrideNull(drBudgets("Value2"), 0), lCurrentUserKey)
                    End Select
                Next
                ' Sections appear in a fixed order, each under a bold heading, and a builder
                ' returning an empty string omits its section.
                sMsg = ""
                If Len(budgetProj) > 0 Then
                    sMsg += "<br><b>Project Budget Alert</b><br>"
                    sMsg += budgetProj
                End If
                If Len(budgetTask) > 0 Then
                    sMsg += "<br><b>Task Budget Alert</b><br>"
                    sMsg += budgetTask
                End If
                If Len(budgetService) > 0 Then
                    sMsg += "<br><b>Service Budget Alert</b><br>"
                    sMsg += budgetService
                End If
                If Len(budgetItem) > 0 Then
                    sMsg += "<br><b>Overbudget by Item</b><br>"
                    sMsg += budgetItem
                End If
                If Len(budgetCampaign) > 0 Then
                    sMsg += "<br><b>Campaign Budget Alert</b><br>"
                    sMsg += budgetCampaign
                End If
                ' Sends only when at least one section has content and the user has an email
                ' address.
                If Len(sMsg) > 0 And Len(u.OverrideNull(dvr("Email"))) > 0 Then
                    sendEmail(lCompanyKey, u.OverrideNull(dvr("UserKey"), 0), dvr("Email"), dvr("Email"), ev1.localizeSubject("|0|Your Daily Budget Update|", EmailV2.EmailType.Notifications), "Daily Budget Update", sMsg, False)
                End If
            End If
        Next
    End Sub

#End Region

#Region " Daily OverWorked Alert"

    ''' <summary>
    ''' Emails each user the output of OVERWORKEDALLOCATED when their preferences include
    ''' OVERWORKED, using the same first-row-per-user and filtered-copy pattern as the budget
    ''' digest.
    ''' </summary>
    Private Sub SendOverworkedUpdate(ByVal lCompanyKey As Long)
        If SMTPServer.Length = 0 Then Exit Sub
        Dim dv As DataView
        Dim dvr As DataRowView
        Dim dvOverworked As DataView
        Dim drOverworked As DataRowView
        Dim lUserKey As Long
        Dim lCurrentUserKey As Long
        Dim sMsg As String
        Dim overworked As String

        d.RemoveParameters()
        d.AddParameter("@CompanyKey", lCompanyKey, 0, 0)
        dv = d.ExecuteDataView("sptUserPreferenceDailyEmailList")
        If Not d.Populated Then Exit Sub

        ' A separate copy is filtered per user so the outer enumeration is undisturbed.
        dvOverworked = dv.Table.Copy.DefaultView
        lUserKey = 0
        For Each dvr In dv
            If lUserKey <> u.OverrideNull(dvr("UserKey"), 0) Then
                lUserKey = u.OverrideNull(dvr("UserKey"), 0)
                lCurrentUserKey = u.OverrideNull(dvr("CompanyKey"), 0)
                dvOverworked.RowFilter = "UserKey=" & lUserKey
                overworked = ""
                For Each drOverworked In dvOverworked
                    Select Case drOverworked("NotificationID")
                        Case "OVERWORKED"
                            ' A null Value defaults to 1 and a null Value2 to 0, as in the budget
                            ' digest.
                            overworked = OVERWORKEDALLOCATED(lUserKey, u.OverrideNull(drOverworked("Value"), 1), u.OverrideNull(drOverworked("Value2"), 0), lCurrentUserKey)
                    End Select
                Next
                sMsg = ""
                If Len(overworked) > 0 Then
                    sMsg = overworked
                End If
                If Len(sMsg) > 0 And Len(u.OverrideNull(dvr("Email"))) > 0 Then
                    ' The first argument is the CompanyKey read from the user's row, and the
                    ' fourth falls back to the company system address when the row's email is
                    ' blank.
                    sendEmail(lCurrentUserKey, lUserKey, dvr("Email"), u.OverrideBlank(dvr("Email"), s.SystemEmail(lCompanyKey, "do-not-reply@evrebex.com")), "Your Daily Overworked Update", "Overworked Alert", sMsg, True)
                End If
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Sends each user's task reminders, optionally suppressed on weekends, using the company's
    ''' local time to decide what day it is.
    ''' </summary>
    Private Sub SendTaskReminder(ByVal lCompanyKey As Long, ByVal TimeZoneIndex As Integer)
        ' The current UTC time is converted to the company's zone so the weekend test uses the
        ' company's day, not the server's.
        Dim d_local As System.DateTime = u.ToLocalTime(DateAndTime.Now().ToUniversalTime(), TimeZoneIndex, tzs, -1, #1/1/1900#)

        Dim oFunctions As New Functions()
        ' The helper shares this class's data object, so the preference lookup runs through the
        ' same connection settings.
        oFunctions.d = d
        If SMTPServer.Length = 0 Then Exit Sub
        ' A blank preference becomes 1, so weekend sending is on unless the preference is
        ' explicitly 0.
        Dim onWeekend As Integer = u.OverrideBlank(oFunctions.GetPreference(lCompanyKey, "TaskReminderSendOnWeekEnd"), 1, "")

        LogMessage("Task Reminder Send On WeekEnd Option:  " & onWeekend & " for CompanyKey: " & lCompanyKey & " Date: " & Date.Today.ToShortDateString & " Time: " & Now.ToShortTimeString, False)
        If onWeekend = 0 Then
            LogMessage("Task Reminder weekday number: " & Weekday(d_local) & " for CompanyKey: " & lCompanyKey & " Date: " & Date.Today.ToShortDateString & " Time: " & Now.ToShortTimeString, False)
            ' Weekday counts from Sunday as 1 and Saturday as 7, matching the FirstDayOfWeek
            ' values it is compared with.
            If Weekday(d_local) = FirstDayOfWeek.Sunday Or Weekday(d_local) = FirstDayOfWeek.Saturday Then
                ' These log lines stamp the server's date and time, not the company-local time
                ' used for the test.
                LogMessage("Task Reminder Emails not sent on Saturday or Sunday.  CompanyKey: " & lCompanyKey & " Date: " & Date.Today.ToShortDateString & " Time: " & Now.ToShortTimeString, False)
                Exit Sub
            End If
        End If

        Dim dv As DataView
        Dim dvr As DataRowView
        Dim dvReminders As DataView
        Dim drTaskReminders As DataRowView
        Dim lUserKey As Long
        Dim lCurrentUserKey As Long
        Dim bClientVendor As Boolean
        Dim sFirstName As String
        Dim sMsg As String
        Dim TaskRems As String

        d.RemoveParameters()
        d.AddParameter("@CompanyKey", lCompanyKey, 0, 0)
        dv = d.ExecuteDataView("sptUserPreferenceDailyEmailList")
        If Not d.Populated Then Exit Sub

        ' Filtering a copy keeps the view being enumerated intact while each user's rows are
        ' selected.
        dvReminders = dv.Table.Copy.DefaultView
        LogMessage("Beginning Task Reminder process for " & lCompanyKey & " sent on weekend option : " & onWeekend, False)
        lUserKey = 0
        For Each dvr In dv
            If lUserKey <> u.OverrideNull(dvr("UserKey"), 0) Then
                lUserKey = u.OverrideNull(dvr("UserKey"), 0)
                lCurrentUserKey = u.OverrideNull(dvr("CompanyKey"), 0)
                sFirstName = u.OverrideNull(dvr("UserName"))
                ' A null ClientVendorLogin is treated as 0, i.e. False.
                bClientVendor = u.DBBool(u.OverrideNull(dvr("ClientVendorLogin"), 0))
                dvReminders.RowFilter = "UserKey=" & lUserKey
                TaskRems = ""
                For Each drTaskReminders In dvReminders
                    Select Case drTaskReminders("NotificationID")
                        Case "TASKREMINDER"
                            ' Value3 defaults to "NO" when null, alongside the same defaults of 1
                            ' and 0 for Value and Value2.
                            TaskRems = TaskReminder(lUserKey, u.OverrideNull(drTaskReminders("Value"), 1), u.OverrideNull(drTaskReminders("Value2"), 0), lCurrentUserKey, sFirstName, bClientVendor, u.OverrideNull(drTaskReminders("Value3"), "NO"))
                    End Select
                Next
                sMsg = ""
                If Len(TaskRems) > 0 Then
                    sMsg += TaskRems
                End If

                ' Nothing is sent when TaskReminder returned no text or the user has no email
                ' address.
                If Len(sMsg) > 0 And Len(u.OverrideNull(dvr("Email"))) > 0 Then
                    sendEmail(lCurrentUserKey, lUserKey, dvr("Email"), u.OverrideBlank(dvr("Email"), s.SystemEmail(lCompanyKey, "do-not-reply@evrebex.com")), "Your Daily Task Reminders", "Task Reminder Alert", sMsg, True)
                End If
            End If
        Next
    End Sub

End Class
End Namespace
