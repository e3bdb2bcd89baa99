' Sends the company's scheduled daily e-mails: to-do reminders, art review reminders, deliverable
' status, items to approve, overdue billing worksheets and overdue estimates. It also holds two
' helpers, one for the next run time and one for missed-hours text. Each sender exits first when
' SMTPServer is empty. It then runs a stored procedure keyed by @CompanyKey, exits when
' d.Populated is false, walks the returned rows and asks a per-user builder for a body. Mail goes
' out only when both that body and the row's Email are non-empty. The senders that group by user
' copy the result table into a second view and filter it by UserKey, so all of one user's
' preference rows can be read while the outer loop runs over the unfiltered view. GetNewUTCDate
' computes the next due time for a daily or weekly schedule, and NOHOURS lists people who logged
' fewer hours yesterday than they were scheduled for.
Imports com.bribenor
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext
Imports System.Xml.Serialization
Imports com.evrebex.common
Imports Google.GData.Client
Imports Google.GData.Extensions
Imports Google.GData.Calendar


Namespace Support
    Partial Public Class Notification

        ''' <summary>
        ''' Sends one to-do reminder e-mail per user for the company, honouring the company's
        ''' weekend preference in the time zone selected by TimeZoneIndex.
        ''' </summary>
        Private Sub SendToDoReminder(lCompanyKey As Long, TimeZoneIndex As Integer)
            Dim dvUsers As DataView
            Dim drUsers As DataRowView

            Dim drUserPrefs As DataRowView

            Dim lUserKey As Long
            Dim lCompanyUserKey As Long
            Dim sUserName As String
            Dim bCVLogin As Boolean

            Dim sBody As String
            Dim sToDoReminder As String
            Dim dteLocal As DateTime

            ' The weekend test below uses this converted local time, so Saturday or Sunday is
            ' judged by the company's clock rather than the server's.
            dteLocal = u.ToLocalTime(Now.ToUniversalTime, TimeZoneIndex, tzs)


            Dim f As New Functions
            f.d = d

            ' Without a mail server there is nothing to send through, so leave before any
            ' preference lookup, logging or database work.
            If SMTPServer.Length = 0 Then Exit Sub

            Dim ToDoReminderSendOnWeekEnd As Integer

            ' A blank preference falls back to 1, so weekend sending stays on unless the company
            ' has explicitly stored 0.
            ToDoReminderSendOnWeekEnd = u.OverrideBlank(f.GetPreference(lCompanyKey, "ToDoReminderSendOnWeekEnd"), 1) '0 is no (block on weekends) and 1 is yes (send on weekends)

            LogMessage("To Do Reminder Send On WeekEnd Option:  " & ToDoReminderSendOnWeekEnd & " for CompanyKey: " & lCompanyKey & " Date: " & Today.ToShortDateString & " Time: " & Now.ToShortTimeString, False)

            If ToDoReminderSendOnWeekEnd = 0 Then ' 0 = block

                LogMessage("To Do Reminder weekday number: " & Weekday(dteLocal) & " for CompanyKey: " & lCompanyKey & " Date: " & Today.ToShortDateString & " Time: " & Now.ToShortTimeString, False)

                ' Weekday: Sunday = 1, Saturday = 7
                If Weekday(dteLocal) = 1 Or Weekday(dteLocal) = 7 Then
                    LogMessage("To Do Reminder Emails not sent on Saturday or Sunday.  CompanyKey: " & lCompanyKey & " Date: " & Today.ToShortDateString & " Time: " & Now.ToShortTimeString, False)
                    Exit Sub
                End If

            End If

            ' Get the users for this company
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", lCompanyKey)
            ' The list can hold one row per user preference, so a user may appear on several rows.
            dvUsers = d.ExecuteDataView("sptUserPreferenceDailyEmailList")

            ' No rows means nobody to notify; the method exits without logging.
            If Not d.Populated Then Exit Sub

            Dim dv As DataView
            ' A separate copy is filtered per user below; setting RowFilter on dvUsers itself
            ' would change the rows the outer loop is enumerating.
            dv = dvUsers.Table.Copy.DefaultView

            LogMessage("Beginning To Do Reminder process for " & lCompanyKey & " sent on weekend option : " & ToDoReminderSendOnWeekEnd, False)

            ' Tracks the last user handled so that repeated rows for the same user are skipped.
            ' This relies on a user's rows arriving next to each other. A first row with UserKey 0
            ' is skipped because it matches this start value.
            lUserKey = 0

            For Each drUsers In dvUsers
                If Not lUserKey = u.OverrideNull(drUsers("UserKey"), 0) Then
                    lUserKey = u.OverrideNull(drUsers("UserKey"), 0)
                    lCompanyUserKey = u.OverrideNull(drUsers("CompanyKey"), 0)
                    sUserName = u.OverrideNull(drUsers("UserName"))
                    bCVLogin = u.DBBool(u.OverrideNull(drUsers("ClientVendorLogin"), 0))

                    dv.RowFilter = "UserKey=" & lUserKey
                    sToDoReminder = ""
                    For Each drUserPrefs In dv
                        Select Case drUserPrefs("NotificationID")
                            Case "TODOREMINDER"
                                sToDoReminder = ToDoReminder(lUserKey, u.OverrideNull(drUserPrefs("Value2"), 0), lCompanyUserKey, sUserName, bCVLogin)
                        End Select
                    Next

                    sBody = ""
                    If Len(sToDoReminder) > 0 Then
                        sBody = sBody & sToDoReminder
                    End If

                    ' Mail goes out only when the reminder text and the user's Email are both
                    ' non-empty. The same Email is also passed as the fourth argument, with the
                    ' company's system address as fallback when blank.
                    If Len(sBody) > 0 And Len(u.OverrideNull(drUsers("Email"))) > 0 Then
                        sendEmail(lCompanyUserKey, lUserKey, drUsers("Email"), u.OverrideBlank(drUsers("Email"), s.SystemEmail(lCompanyKey, "do-not-reply@evrebex.com")), "Your Daily To Do Reminders", "To Do Reminder Alert", sBody, True)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Sends a daily art review reminder to each user returned for the company, building the
        ''' SMTP message here instead of going through sendEmail.
        ''' </summary>
        Private Sub SendArtReviewReminder(lCompanyKey As Long)
            Dim dvUsers As DataView
            Dim drUsers As DataRowView

            Dim drUserPrefs As DataRowView

            Dim lUserKey As Long
            Dim lCompanyUserKey As Long

            Dim sBody As String
            Dim sReviewReminder As String

            If SMTPServer.Length = 0 Then Exit Sub

            ' Get the users for this company
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", lCompanyKey)
            dvUsers = d.ExecuteDataView("sptCompanyGetUserList")

            If Not d.Populated Then Exit Sub

            Dim dv As DataView
            dv = dvUsers.Table.Copy.DefaultView

            LogMessage("Beginning Art Review Reminder process for " & lCompanyKey, False)

            lUserKey = 0

            For Each drUsers In dvUsers
                If Not lUserKey = u.OverrideNull(drUsers("UserKey"), 0) Then
                    lUserKey = u.OverrideNull(drUsers("UserKey"), 0)
                    lCompanyUserKey = u.OverrideNull(drUsers("CompanyKey"), 0)
                    ' The inner loop runs once per row of this user in the copy, and
                    ' ArtReviewReminder gets the same keys each time, so the body is the last
                    ' call's result.
                    dv.RowFilter = "UserKey=" & lUserKey
                    sReviewReminder = ""
                    For Each drUserPrefs In dv
                        sReviewReminder = ArtReviewReminder(lUserKey, lCompanyUserKey)
                    Next

                    sBody = ""
                    If Len(sReviewReminder) > 0 Then
                        sBody = sBody & sReviewReminder
                    End If

                    If Len(sBody) > 0 And Len(u.OverrideNull(drUsers("Email"))) > 0 Then

                        ' The message takes every SMTP setting from this class, so it goes through
                        ' the same server as the other daily mails, and it is sent for the company
                        ' under the "dailyEmails" tag.
                        Dim oMail As New SMTP(s.SystemEmail(lCompanyKey, "do-not-reply@evrebex.com"), s.ForceSystemAsFrom(lCompanyKey), nonSSOPrefix, TMSettings)
                        oMail.d = d

                        With oMail
                            .Subject = "Your Daily Review Reminders"
                            .SetHTMLBody(sBody)
                            .AddTo(u.OverrideNull(drUsers("Email")), "")
                            .SMTPServer = SMTPServer
                            .SMTPPassword = SMTPPassword
                            .SMTPUserID = SMTPUserID
                            .SMTPAuthMethod = SMTPAuthMethod
                            .SMTPPort = SMTPPort
                            .SMTPSSL = SMTPSSL
                            .From = u.OverrideBlank(drUsers("Email"), s.SystemEmail(lCompanyKey, "do-not-reply@evrebex.com"))
                            .SendMail(lCompanyKey, "dailyEmails")
                        End With

                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Sends deliverable status mail for every row returned under the DELIVERABLE notification
        ''' filter. There is no grouping by user here, so each row triggers its own build and send.
        ''' </summary>
        Private Sub SendDailyDeliverableStatus(lCompanyKey As Long)
            Dim dvUsers As DataView
            Dim drUsers As DataRowView

            Dim lUserKey As Long
            Dim lCompanyUserKey As Long

            Dim sBody As String
            Dim sDeliverableStatus As String

            If SMTPServer.Length = 0 Then Exit Sub

            ' Get the users for this company
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", lCompanyKey)
            d.AddParameter("@Notification", "DELIVERABLE")
            dvUsers = d.ExecuteDataView("sptUserPreferenceDailyEmailList")

            If Not d.Populated Then Exit Sub

            LogMessage("Beginning deliverable Status process for " & lCompanyKey, False)

            lUserKey = 0


            For Each drUsers In dvUsers

                lUserKey = u.OverrideNull(drUsers("UserKey"), 0)
                lCompanyUserKey = u.OverrideNull(drUsers("CompanyKey"), 0)
                ' Null Value and Value2 fall back to 1 and 2 before they reach
                ' DailyDeliverableStatusEmail.
                sDeliverableStatus = DailyDeliverableStatusEmail(lUserKey, lCompanyUserKey, u.OverrideNull(drUsers("Value"), 1), u.OverrideNull(drUsers("Value2"), 2))


                sBody = ""
                If Len(sDeliverableStatus) > 0 Then
                    sBody = sBody & sDeliverableStatus
                End If

                If Len(sBody) > 0 And Len(u.OverrideNull(drUsers("Email"))) > 0 Then

                    ' Sent with user key 0 and the method's lCompanyKey, not the row's CompanyKey.
                    Call sendEmail(lCompanyKey, 0, drUsers("Email"), u.OverrideBlank(drUsers("Email"), s.SystemEmail(lCompanyKey, "do-not-reply@evrebex.com")), "Daily Deliverables Status", "Deliverables Status Update", sBody, True)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Same flow as SendDailyDeliverableStatus but filtered on ITEMSTOAPPROVE; each returned
        ''' row is built and sent on its own.
        ''' </summary>
        Private Sub SendItemsToApprove(lCompanyKey As Long)
            Dim dvUsers As DataView
            Dim drUsers As DataRowView

            Dim lUserKey As Long
            Dim lCompanyUserKey As Long

            Dim sBody As String
            Dim sItemsToApprove As String

            If SMTPServer.Length = 0 Then Exit Sub

            ' Get the users for this company
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", lCompanyKey)
            d.AddParameter("@Notification", "ITEMSTOAPPROVE")
            dvUsers = d.ExecuteDataView("sptUserPreferenceDailyEmailList")

            If Not d.Populated Then Exit Sub

            LogMessage("Beginning Items To Approve for " & lCompanyKey, False)

            lUserKey = 0


            For Each drUsers In dvUsers

                lUserKey = u.OverrideNull(drUsers("UserKey"), 0)
                lCompanyUserKey = u.OverrideNull(drUsers("CompanyKey"), 0)
                ' Value and Value2 default to 1 and 2 when null.
                sItemsToApprove = DailyItemsToApproveEmail(lUserKey, lCompanyUserKey, u.OverrideNull(drUsers("Value"), 1), u.OverrideNull(drUsers("Value2"), 2))


                sBody = ""
                If Len(sItemsToApprove) > 0 Then
                    sBody = sBody & sItemsToApprove
                End If

                If Len(sBody) > 0 And Len(u.OverrideNull(drUsers("Email"))) > 0 Then

                    Call sendEmail(lCompanyKey, 0, drUsers("Email"), u.OverrideBlank(drUsers("Email"), s.SystemEmail(lCompanyKey, "do-not-reply@evrebex.com")), "Daily Items To Approve", "You Have Items To Approve", sBody, True)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Sends each user's overdue billing worksheet summary, using the same per-user grouping on
        ''' a filtered copy as SendToDoReminder.
        ''' </summary>
        Private Sub SendOverdueBilling(lCompanyKey As Long)
            Dim dvUsers As DataView
            Dim drUsers As DataRowView

            Dim drUserPrefs As DataRowView

            Dim lUserKey As Long

            Dim sBody As String
            Dim sODBilling As String

            If SMTPServer.Length = 0 Then Exit Sub

            ' Get the users for this company
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", lCompanyKey)
            dvUsers = d.ExecuteDataView("sptUserPreferenceDailyEmailList")

            If Not d.Populated Then Exit Sub

            Dim dv As DataView
            dv = dvUsers.Table.Copy.DefaultView

            LogMessage("Beginning Overdue Billing Worksheet process for " & lCompanyKey, False)

            lUserKey = 0

            For Each drUsers In dvUsers
                If Not lUserKey = u.OverrideNull(drUsers("UserKey"), 0) Then
                    lUserKey = u.OverrideNull(drUsers("UserKey"), 0)
                    dv.RowFilter = "UserKey=" & lUserKey
                    sODBilling = ""
                    For Each drUserPrefs In dv
                        Select Case drUserPrefs("NotificationID")
                            Case "ODBILLING"
                                ' Value defaults to 1 when null, and the method's company key is
                                ' passed rather than the row's CompanyKey.
                                sODBilling = ODBILLING(lUserKey, u.OverrideNull(drUserPrefs("Value"), 1), lCompanyKey)
                        End Select
                    Next

                    ' The body is the builder's text alone, so a user without an ODBILLING row
                    ' gets an empty body and no e-mail.
                    sBody = sODBilling

                    If Len(sBody) > 0 And Len(u.OverrideNull(drUsers("Email"))) > 0 Then

                        Call sendEmail(lCompanyKey, lUserKey, drUsers("Email"), u.OverrideBlank(drUsers("Email"), s.SystemEmail(lCompanyKey, "do-not-reply@evrebex.com")), "Your Daily Overdue Billing Worksheets Update", "", sBody, True)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Overdue estimate counterpart of SendOverdueBilling: only ODESTIMATE rows contribute, and
        ''' users without one receive nothing.
        ''' </summary>
        Private Sub SendOverdueEstimate(lCompanyKey As Long)
            Dim dvUsers As DataView
            Dim drUsers As DataRowView

            Dim drUserPrefs As DataRowView

            Dim lUserKey As Long

            Dim sBody As String
            Dim sODEstimate As String

            If SMTPServer.Length = 0 Then Exit Sub

            ' Get the users for this company
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", lCompanyKey)
            dvUsers = d.ExecuteDataView("sptUserPreferenceDailyEmailList")

            If Not d.Populated Then Exit Sub

            Dim dv As DataView
            dv = dvUsers.Table.Copy.DefaultView

            LogMessage("Beginning Overdue Estimates process for " & lCompanyKey, False)

            lUserKey = 0

            For Each drUsers In dvUsers
                If Not lUserKey = u.OverrideNull(drUsers("UserKey"), 0) Then
                    lUserKey = u.OverrideNull(drUsers("UserKey"), 0)
                    dv.RowFilter = "UserKey=" & lUserKey
                    sODEstimate = ""
                    For Each drUserPrefs In dv
                        Select Case drUserPrefs("NotificationID")
                            Case "ODESTIMATE"
                                ' Value defaults to 1 when null; the result replaces any earlier
                                ' ODESTIMATE text for this user.
                                sODEstimate = ODESTIMATE(lUserKey, u.OverrideNull(drUserPrefs("Value"), 1), lCompanyKey)
                        End Select
                    Next

                    sBody = sODEstimate

                    If Len(sBody) > 0 And Len(u.OverrideNull(drUsers("Email"))) > 0 Then

                        Call sendEmail(lCompanyKey, lUserKey, drUsers("Email"), u.OverrideBlank(drUsers("Email"), s.SystemEmail(lCompanyKey, "do-not-reply@evrebex.com")), "Your Daily Overdue Estimates Update", "", sBody, True)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns the next scheduled time after dteCurrentDate, taking only the hour and minute
        ''' from dteCompanyDate. Daily schedules land on the following day. Weekly ones land on the
        ''' next day whose DayOfWeek (Sunday = 0 to Saturday = 6) equals MissingTimeSheetFreq, and
        ''' always strictly after the current day.
        ''' </summary>
        Private Function GetNewUTCDate(ByVal dteCompanyDate As Date, ByVal dteCurrentDate As Date, ByVal bDaily As Boolean, ByVal MissingTimeSheetFreq As Short, ByVal TimeZoneIndex As Integer) As Date
            Dim sHour As String
            Dim sMinute As String

            sHour = dteCompanyDate.Hour.ToString
            sMinute = dteCompanyDate.Minute.ToString

            If bDaily Then
                ' ToShortDateString and Date.Parse both use the current culture, so the round trip
                ' keeps day and month order. Example: current date 10 March with company time
                ' 08:30 gives 10 March 08:30, then 11 March 08:30 after the next line.
                GetNewUTCDate = Date.Parse(dteCurrentDate.ToShortDateString & " " & sHour & ":" & sMinute)
                GetNewUTCDate = GetNewUTCDate.AddDays(1) 'return the next time
                'midnight boundary issue; timezone accounts for daylight savings change
                GetNewUTCDate = u.calOriginalDaylightOffset(GetNewUTCDate, dteCompanyDate, TimeZoneIndex, False) 'Midnight boundary issue
                Exit Function
            Else
                Dim dteTemp As Date
                dteTemp = dteCurrentDate

                ' Example: a Wednesday (3) with frequency 5 adds 5 - 3 = 2 days and reaches
                ' Friday.
                If dteTemp.DayOfWeek < MissingTimeSheetFreq Then
                    'move this date forward to the next day the time sheet would be due.
                    dteTemp = dteTemp.AddDays(MissingTimeSheetFreq - dteTemp.DayOfWeek)
                Else
                    ' Example: a Saturday (6) with frequency 1 adds 1 - 6 + 7 = 2 days and reaches
                    ' Monday.
                    If dteTemp.DayOfWeek > MissingTimeSheetFreq Then
                        'move this date forward to the next day the time sheet would be due.
                        dteTemp = dteTemp.AddDays(MissingTimeSheetFreq - dteTemp.DayOfWeek + 7)
                    Else
                        dteTemp = dteTemp.AddDays(7) 'else they are the same day.  We need next week's day, not today
                    End If
                End If
                ' Same rebuild as the daily branch: the chosen due date with the company's hour
                ' and minute, then the daylight offset adjustment.
                GetNewUTCDate = Date.Parse(dteTemp.ToShortDateString & " " & sHour & ":" & sMinute)
                GetNewUTCDate = u.calOriginalDaylightOffset(GetNewUTCDate, dteCompanyDate, TimeZoneIndex, False) 'Midnight boundary issue
                Exit Function
            End If
        End Function

        Private Function NOHOURS(ByRef lUserKey As Long, ByRef lMode As Long, lCompanyKey As Long) As String
            Dim dv As DataView
            Dim drv As DataRowView
            Dim sColumn As String
            Dim sMissingNames As String
            Dim dteWorkDate As Date
            Dim dteDisplayDate As Date
            Dim sDateAdded As String

            dteWorkDate = Today
            dteWorkDate = dteWorkDate.AddDays(-1)
            ' Round-tripping through the short date string drops the time part, so @WorkDate is
            ' yesterday at midnight.
            dteDisplayDate = CDate(dteWorkDate.ToShortDateString)

            d.RemoveParameters()
            d.AddParameter("@WorkDate", dteDisplayDate)
            d.AddParameter("@Value", lMode)
            d.AddParameter("@UserKey", lUserKey)
            dv = d.ExecuteDataView("sptUserPreferenceNOHOURS")

            If Not d.Populated Then
                Return ""
            End If

            ' The column name comes from the weekday name of the work date. For a Monday work
            ' date, Weekday gives 2 and the column read is HoursMonday.
            sColumn = "Hours" & WeekdayName(Weekday(dteDisplayDate), False, FirstDayOfWeek.Sunday)
            sMissingNames = ""

            For Each drv In dv
                ' If DateAdded yields the fallback work date, it fails the strict earlier-than
                ' test below, so that person is logged as bypassed rather than checked.
                sDateAdded = u.OverrideNull(drv("DateAdded"), dteDisplayDate)
                If CDate(sDateAdded) < dteDisplayDate Then
                    ' Rows with no scheduled hours for the day are ignored; otherwise any
                    ' shortfall is reported. For example, 8 scheduled and 6 actual adds "should
                    ' have entered 8 hours ... but only entered 6."
                    If u.OverrideNull(drv(sColumn), 0.0, 2) > 0 Then
                        If u.OverrideNull(drv(sColumn), 0.0, 2) > u.OverrideNull(drv("ActualHours"), 0.0, 2) Then
                            sMissingNames = sMissingNames & u.OverrideNull(drv("UserName")) & " should have entered " & u.OverrideNull(drv(sColumn), 0.0, 2) & " hours on " & dteDisplayDate.ToShortDateString & ", but only entered " & u.OverrideNull(drv("ActualHours"), 0.0, 2) & "." & vbNewLine
                        End If
                    End If
                Else
                    LogMessage(u.OverrideNull(drv("UserName")) & " was bypassed because their hire/date added date of " & u.OverrideNull(drv("DateAdded"), dteDisplayDate).ToShortDateString & " is later than the time period of " & dteDisplayDate.ToShortDateString & vbNewLine, False)
                End If
            Next

            If Len(sMissingNames) > 0 Then
                ' The heading formats the date with the company's culture, while each per-person
                ' line uses the server's short date format.
                sMissingNames = "These people did not put in the required number of hours on " & u.FormatDate(dteDisplayDate.ToShortDateString, s.Culture(lCompanyKey)) & vbNewLine & sMissingNames
                Return sMissingNames
            Else
                Return ""
            End If
        End Function

    End Class
End Namespace
