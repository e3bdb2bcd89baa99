Imports System.IO

Namespace Support
Public Class ArtReview
    Public d As New DAL

    Public u As Utilities
    Public SMTPServer As String = ""
    Public SMTPUserID As String = ""
    Public SMTPPassword As String = ""
    Public SMTPAuthMethod As String = ""
    Public SMTPPort As Integer = 25
    Public SMTPSSL As Int16 = 0
    Public PublicSiteAddress As String = ""

    Private TMSettings As Config
    Private s As CompanySettings
    Private warningMessage As String
    Private nonSSOPrefix As String = ""
    Private connectionString As String
    Private siteID As String = ""

    Private tzs As Hashtable

    Public Sub New(sConnection As String, ByRef oCompanySettings As CompanySettings, TMSettings As Config, tzs As Hashtable)
        d = New DAL(sConnection)
        u = New Utilities
        s = oCompanySettings
        nonSSOPrefix = TMSettings.NonSSOPrefix
        Me.TMSettings = TMSettings
        connectionString = sConnection
        siteID = TMSettings.SiteID
        PublicSiteAddress = TMSettings.WebPublicSiteAddress
        Me.tzs = tzs
    End Sub

    ''' <summary>
    ''' Runs one reminder pass: fetches due reminder rows, emails each recipient and writes back
    ''' when their next reminder is due. The SMTP fields are not set by the constructor, so the
    ''' caller must fill them first.
    ''' </summary>
    Public Sub SendReminders(dteStartIn As DateTime, dteEndIn As DateTime)
        Dim dteStart As DateTime = dteStartIn
        Dim dteEnd As DateTime = dteEndIn
        LogError(vbCrLf & Now.ToString & "Checking for Reminders: Server " & SMTPServer)
        ' When no SMTP server is configured, nothing is queried or sent; only the log line above
        ' is written.
        If Len(SMTPServer) = 0 Then Exit Sub

        Try
            LogError("Reminder Parameters. StartDate: " & dteStart & ". EndDate: " & dteEnd)

            ' The DAL object is shared with getFromAddress, the mail object and the update below,
            ' so leftover parameters are cleared before every command.
            d.RemoveParameters()
            Dim dvNotifs As DataView = d.ExecuteDataView("sptApprovalStepGetReminders")
            If Not d.Populated Then
                LogError("No Art Review Reminders Found")
                Exit Sub
            End If
            LogError("Got Reminders " & d.Connection.Database)

            Dim drvNotif As DataRowView
            For Each drvNotif In dvNotifs
              ' Each row has its own Try, so a failure is logged and the loop moves on to the next
              ' row. The NextReminder update is skipped for that row, so it comes back on the next
              ' pass.
              Try
                Dim companyKey As Long = u.OverrideNull(drvNotif("CompanyKey"), 0)

                Dim html As String = "<html>"
                html &= "<body>"
                html &= "<table style=""width:100%;font-family:Arial;""><tr><td>"

                html &= "<table style=""width:100%;padding:10px;margin-bottom:20px;"">"
                ' Database text is HTML-encoded before it goes into the markup. The subject line
                ' further down uses the same values without encoding.
                html &= "<tr><td colspan=""2""><h2 style=""font-family:Tahoma;font-size:20pt;margin-bottom:5px;display:inline;"">" & System.Net.WebUtility.HtmlEncode(u.OverrideBlank(drvNotif("ProjectNumber")).ToUpper) & " - " & System.Net.WebUtility.HtmlEncode(u.OverrideBlank(drvNotif("ProjectName")).ToUpper) & "</h2></td></tr>"
                html &= "<tr><td colspan=""2""><h2 style=""font-family:Tahoma;font-size:18pt;margin-bottom:5px;width:400px;margin-top:5px;"">" & System.Net.WebUtility.HtmlEncode(u.OverrideBlank(drvNotif("DeliverableName"))) & " - " & System.Net.WebUtility.HtmlEncode(u.OverrideBlank(drvNotif("RoundName"))) & "</h2></td></tr>"
                Dim dueDate As String
                Dim nextReminder As DateTime
                ' VB evaluates And before Or, so this reads (midnight due time) Or (reminder type
                ' 0). Both branches choose a daily cadence with a date-only due text ("D").
                ' Otherwise the cadence is hourly and the due text includes the time ("f").
                If CDate(drvNotif("DueDate")).Hour = 0 And CDate(drvNotif("DueDate")).Minute = 0 Or u.OverrideBlank(drvNotif("ReminderType"), 0, "") = 0 Then
                    dueDate = u.ToLocalTime(CDate(drvNotif("DueDate")), drvNotif("TimeZoneIndex"), Me.tzs, -1, #12/30/1899#).ToString("D")
                    If Not IsDBNull(drvNotif("NextReminder")) Then
                        nextReminder = CDate(drvNotif("NextReminder")).AddDays(1)
                    Else
                        nextReminder = CDate(drvNotif("StartReminder")).AddDays(1)
                    End If
                    'shouldn't normally need the While it just prevent the possiblity of sending old reminders.
                    Do While nextReminder < dteStart
                        ' This steps forward a day at a time until the reminder is no earlier than
                        ' the run start. Example: NextReminder Mon 09:00 gives Tue 09:00. With
                        ' dteStart Wed 08:00 the loop stops at Wed 09:00.
                        nextReminder = nextReminder.AddDays(1)
                    Loop
                Else
                    dueDate = u.ToLocalTime(CDate(drvNotif("DueDate")), drvNotif("TimeZoneIndex"), Me.tzs, -1, #12/30/1899#).ToString("f")
                    If Not IsDBNull(drvNotif("NextReminder")) Then
                        nextReminder = CDate(drvNotif("NextReminder")).AddHours(1)
                    Else
                        nextReminder = CDate(drvNotif("StartReminder")).AddHours(1)
                    End If
                    'shouldn't normally need the While it just prevent the possiblity of sending old reminders.
                    Do While nextReminder < dteStart
                        ' This is the hourly version of the same catch-up. Example: NextReminder
                        ' 10:00 gives 11:00. With dteStart 13:30 it moves through 12:00 and 13:00
                        ' and stops at 14:00.
                        nextReminder = nextReminder.AddHours(1)
                    Loop
                End If
                html &= "<tr><td colspan=""2""><span style=""font-family:Tahoma;font-size:14pt;margin-bottom:5px;margin-top:5px"">Your decision is due by " & dueDate & "</span></td></tr>"
                ' GenerateURL also sets warningMessage as a side effect. It must run before the
                ' next line appends that field, or the previous row's warning would be reused.
                html &= "<tr><td colspan=""2""><span style=""font-family:Tahoma;font-size:12pt;margin-bottom:2px;margin-top:0px;color:Gray;display:block;"">Click <a href=""" & GenerateURL(drvNotif) & """>here</a> to make a decision and/or add a comment.</span></td></tr>"
                html &= warningMessage

                If u.OverrideBlank(drvNotif("Description")).Length > 0 Then
                    html &= "<tr><td colspan=""2""><h2 style=""font-family:Tahoma;font-size:16pt;margin-bottom:5px;margin-top:5px"">Description:</h2></td></tr>"
                    html &= "<tr><td colspan=""2""><span style=""font-family:Tahoma;font-size:12pt;margin-bottom:20px;margin-top:5px"">" & System.Net.WebUtility.HtmlEncode(u.OverrideBlank(drvNotif("Description"))) & "</span></td></tr>"
                End If

                html &= "</table>"

                html &= "</td></tr></table>"
                html &= "</body>"
                html &= "</html>"
                ' The system sender address and the force-from flag are looked up per company.
                Dim s1 As New SMTP(s.SystemEmail(companyKey, "do-not-reply@evrebex.com"), s.ForceSystemAsFrom(companyKey), nonSSOPrefix, TMSettings)
                s1.d = d
                With s1
                    .SMTPServer = SMTPServer
                    .SMTPUserID = SMTPUserID
                    .SMTPPassword = SMTPPassword
                    .SMTPAuthMethod = SMTPAuthMethod
                    .SMTPPort = SMTPPort
                    .SMTPSSL = SMTPSSL
                    .Subject = u.OverrideBlank(drvNotif("ProjectNumber")).ToUpper & " - " & u.OverrideBlank(drvNotif("ProjectName")).ToUpper & "  (REMINDER)"
                    ' getFromAddress runs its own query on the shared DAL while the mail object is
                    ' being filled in.
                    .From = getFromAddress(drvNotif("ReviewRoundKey"), drvNotif("Email"), s.SystemEmail(companyKey, "do-not-reply@evrebex.com"))
                    .AddTo(drvNotif("Email"), "")
                    .SetHTMLBody(html)
                End With
                ' The stored NextReminder is advanced only after SendMail returns without
                ' throwing.
                s1.SendMail(companyKey, "")

                d.RemoveParameters()
                d.AddParameter("@nextReminder", nextReminder)
                d.AddParameter("@approvalStepUserKey", drvNotif("ApprovalStepUserKey"))
                d.ExecNonQuery(CommandType.Text, "UPDATE tApprovalStepUser SET NextReminder = @nextReminder WHERE ApprovalStepUserKey = @approvalStepUserKey")
              Catch exRow As Exception
                LogError(exRow.Message & exRow.StackTrace, True)
              End Try
            Next

        Catch ex As Exception
            LogError(ex.Message & ex.StackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' Picks the sender address from how many owner rows the pipe-separated round keys return. More
    ''' than one owner means the recipient's own email is used. Exactly one means that owner's
    ''' email, or "" if it is null. No rows keeps the system address.
    ''' </summary>
    Private Function getFromAddress(roundKeys As String, userEmail As String, systemEmail As String) As String
        getFromAddress = systemEmail 'default to this
        d.RemoveParameters()
        ' The stored procedure expects a comma-separated key list, so pipes are converted first.
        d.AddParameter("@keys", roundKeys.Replace("|", ","), 0, 0)
        Dim ds As DataView = d.ExecuteDataView("sptReviewDeliverableGetOwner")
        If d.Populated Then
            If ds.Table.Rows.Count > 1 Then
                getFromAddress = userEmail
            ElseIf ds.Table.Rows.Count = 1 Then
                getFromAddress = u.OverrideNull(ds.Table.Rows(0)("OwnerEmail"), "")
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds the review link for one row and sets warningMessage to match. The stored shortcut URL
    ''' is returned, not the full encrypted one.
    ''' </summary>
    Function GenerateURL(dr As DataRowView) As String
        Dim f As New Functions(connectionString)

        Dim PublicURL As String = ""
        Dim unsecureURL As String = ""
        Dim shortCutURL As String = ""
        Dim key As String = ""
        Dim moduleId As String = ""

        ' For a localhost site ID, a fixed local base address is used instead of the configured
        ' public address.
        If siteID = "localhost" Then
            PublicURL = "http://localhost/BELVIZA?QS="
        Else
            PublicURL = u.EndsWith(PublicSiteAddress, "/") & "platinum?QS="
        End If

        moduleId = "projects.deliverables.rounds.review"
        key = u.OverrideBlank(dr("ReviewRoundKey"), 0, "").ToString
        Dim toEncrypt As String = "aid=" & moduleId & "&k=" & key
        ' The module id and review round key are encrypted together into the QS value.
        toEncrypt = u.Encrypt(toEncrypt, True, False)
        ' When LoginRequired is 0, an encrypted auth token for the assigned user is appended so
        ' the link signs them in. That is why the forwarding warning is only produced in this
        ' branch.
        If u.OverrideBlank(dr("LoginRequired"), 0L, "") = 0 Then
            toEncrypt &= "&a=" & u.getEncryptedAuthToken(u.OverrideBlank(dr("AssignedUserKey"), 0L, ""), u.OverrideBlank(dr("CompanyKey"), 0L, ""), ExternalAuthTokenTypes.ActionNotificationReview, "")

            Dim secondaryWarning As String = "This email contains a private token for you only.  Use the ""Invite Others"" option within the review application if you wish to forward this email. If you forward this email to another person, that person can click this email link and log into Evrebex as you."
            warningMessage = "<tr><td colspan=""2""><span style=""font-family:Tahoma;font-size:8pt;margin-bottom:20px;margin-top:0px;color:#ccc;display:block;""><b>WARNING:</b>" & secondaryWarning & "</span></td></tr>"
        Else
            warningMessage = ""
        End If

        unsecureURL = PublicURL & toEncrypt

        Dim notificationExpirationDays As Date = f.getCompanyEmailExpirationDaysDefault(u.OverrideBlank(dr("CompanyKey"), 0L, ""))
        ' The full URL is stored with the company's default email expiration, and the shortcut
        ' address returned by insertUrl is what the email contains.
        shortCutURL = f.insertUrl(TMSettings, u.OverrideBlank(dr("CompanyKey"), 0L, ""), u.OverrideBlank(dr("AssignedUserKey"), 0L, ""), unsecureURL, notificationExpirationDays)

        GenerateURL = shortCutURL
    End Function

    ''' <summary>
    ''' Converts a time into a zone's local time using the Win32TimeZone objects in tzs. When an
    ''' organizer zone is given and differs, the time is converted into the organizer's zone and
    ''' then shifted by the offset difference between the two zones.
    ''' </summary>
    Public Function ToLocalTime(dteTime As DateTime, TimeZoneIndex As Integer, Optional organizerTimeZoneIndex As Integer = -1, Optional daylightCheckDate As DateTime = #12/30/1899#) As DateTime
        If organizerTimeZoneIndex >= 0 And organizerTimeZoneIndex <> TimeZoneIndex Then
            'adjust for the timezone difference between organizer and user as we will be using daylight savings time rules of the user
            If daylightCheckDate = #12/30/1899# Then daylightCheckDate = dteTime
            Dim tsTdelta As TimeSpan = getTimeZoneDelta(daylightCheckDate, organizerTimeZoneIndex, TimeZoneIndex)
            ' A non-zero tick count converts to True. A zero delta falls through to a plain
            ' conversion with TimeZoneIndex.
            If tsTdelta.Ticks Then Return ToLocalTime(dteTime, organizerTimeZoneIndex).Add(tsTdelta)
        End If

        'we just use the organizer check date for both timezones so that as the transition weeks occur each appt uses the same check day, and if any changes to rules only the settings should
        Dim tz1 As Win32TimeZone
        If tzs.ContainsKey(TimeZoneIndex) Then
            tz1 = tzs(TimeZoneIndex)
        Else
            ' An unknown zone index returns the input unchanged.
            Return dteTime
        End If
        ToLocalTime = tz1.ToLocalTime(dteTime)
        tz1 = Nothing
    End Function

    ''' <summary>
    ''' Returns zone 2's offset minus zone 1's offset on the given date, with each offset chosen as
    ''' daylight or standard for that date. Example: -5h and -8h give -3h. If either index is
    ''' missing from tzs, the result is zero.
    ''' </summary>
    Public Function getTimeZoneDelta(dte As DateTime, timeZoneIndex1 As Integer, timeZoneIndex2 As Integer) As TimeSpan
        Dim tz1 As Win32TimeZone
        If tzs.ContainsKey(timeZoneIndex1) Then
            tz1 = tzs(timeZoneIndex1)
        Else
            Return New TimeSpan(0)
        End If
        Dim tz2 As Win32TimeZone
        If tzs.ContainsKey(timeZoneIndex2) Then
            tz2 = tzs(timeZoneIndex2)
        Else
            Return New TimeSpan(0)
        End If

        Dim tz1Offset As TimeSpan
        Dim tz2Offset As TimeSpan
        If tz1.IsDaylightSavingTime(dte) Then tz1Offset = tz1.DaylightOffset Else tz1Offset = tz1.StandardOffset
        If tz2.IsDaylightSavingTime(dte) Then tz2Offset = tz2.DaylightOffset Else tz2Offset = tz2.StandardOffset
        getTimeZoneDelta = tz2Offset - tz1Offset
    End Function

    ''' <summary>
    ''' Appends to a log file in the application folder. Writing happens when the AllLogging marker
    ''' file exists, ForceWrite is set, or logging is active in config. Any exception is swallowed
    ''' so logging cannot stop a reminder run.
    ''' </summary>
    Public Sub LogError(sMessage As String, Optional ForceWrite As Boolean = False)
        Try
            If u.FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Or ForceWrite Or TMSettings.loggingActive Then
                Dim OutFile As StreamWriter
                OutFile = New StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesCalendarReminder.txt", True)
                OutFile.WriteLine(sMessage)
                OutFile.Close()
                OutFile = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
