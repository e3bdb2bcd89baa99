' Sends scheduled notification emails and creates due recurring transactions for every unlocked
' company. MainLoop runs each reminder check in its own Try block. Each check then follows the
' same cycle: query tPreference joined to tCompany for companies whose stored UTC send time has
' passed, take the first row, move that time forward with GetNewUTCDate, write it back, send the
' emails, and query again until no company is due. GenerateRecurringTransactions runs separately
' through stored procedures. All database work goes through the single DAL in d, whose parameters
' are cleared before each call, and LogMessage writes progress and caught exceptions to a text
' file.
Imports System.Collections
Imports System.IO
Imports System.Reflection
Imports System.Web

Imports nsoftware.IPWorksSSL
Imports nsoftware.InEBank

Namespace Support
    Partial Public Class Notification
        ''' <summary>
        ''' Shared data access object used by every method here. Each call follows the same order:
        ''' RemoveParameters, then any AddParameter calls, then execute, and Populated and
        ''' ReturnValue are read right after.
        ''' </summary>
        Dim d As DAL
        Dim u As New Utilities
        ''' <summary>
        ''' The public SMTP and site fields are plain fields that the caller assigns. The
        ''' constructor leaves them at their empty or zero defaults.
        ''' </summary>
        Public SMTPServer As String = ""
        Public SMTPUserID As String = ""
        Public SMTPPassword As String = ""
        Public SMTPAuthMethod As String = ""
        Public SMTPPort As String = ""
        Public SMTPSSL As Short = 0
        Public WebPublicSiteAddress As String = ""
        Public SiteID As String = ""
        Private msSenderEmail As String
        Private msEmailBody As String
        Private msSubject As String
        Private s As CompanySettings
        ''' <summary>
        ''' Copied from TMSettings in the constructor, so the caller must not pass Nothing for
        ''' TMSettings.
        ''' </summary>
        Private nonSSOPrefix As String = ""

        Dim connectionString As String = ""

        Dim TMSettings As Config
        Dim tzs As Hashtable

        ''' <summary>
        ''' Builds the DAL from the connection string and also keeps the raw string, because
        ''' AvalaraConnect is built from the string rather than from d. TMSettings and tzs are
        ''' stored by reference. LogMessage reads TMSettings.loggingActive on every call.
        ''' </summary>
        Public Sub New(ByVal sConn As String, ByRef oCompanySettings As CompanySettings, ByVal TMSettings As Config, ByVal tzs As Hashtable)
            d = New DAL(sConn)
            connectionString = sConn
            s = oCompanySettings
            nonSSOPrefix = TMSettings.NonSSOPrefix
            Me.TMSettings = TMSettings
            Me.tzs = tzs
        End Sub

        ''' <summary>
        ''' Appends one line, prefixed with the current local time, to MessagesNotification.txt in
        ''' the application base directory. Any exception, such as a locked file, is swallowed so
        ''' that logging can never break the caller. Error handlers pass ForceWrite True so that
        ''' failures are recorded even when routine logging is off.
        ''' </summary>
        Public Sub LogMessage(ByVal ms As String, Optional ByVal ForceWrite As Boolean = False)
            Try
                ' Or does not short-circuit, so the file-existence check runs on every call.
                ' Writing happens if AllLogging.txt exists, if ForceWrite is set, or if
                ' loggingActive is on.
                If u.FileExists(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Or ForceWrite Or TMSettings.loggingActive Then
                    Dim oStreamWriter As StreamWriter
                    oStreamWriter = New StreamWriter(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesNotification.txt", True)
                    oStreamWriter.WriteLine(Now.ToString & " - " & ms)
                    oStreamWriter.Close()
                    oStreamWriter = Nothing
                End If
            Catch ex As Exception
                'intentionally left blank
            End Try
        End Sub

        ''' <summary>
        ''' Runs the reminder checks in a fixed order, and each check has its own Try block so that
        ''' an exception in one still lets the later ones run. Several checks have no handler of
        ''' their own, so an exception there ends that check for all remaining companies in this
        ''' run. GenerateRecurringTransactions is not called from here.
        ''' </summary>
        Public Sub MainLoop()
            Try
                LogMessage("Checking for Missing Time")
                MissingTimeEmail()
            Catch ex As Exception
                LogMessage(ex.Message & ex.StackTrace, True)
            End Try

            Try
                LogMessage("Checking for Missing Timesheet")
                MissingTimeSheetEmail()
            Catch ex As Exception
                LogMessage(ex.Message & ex.StackTrace, True)

            End Try

            Try
                LogMessage("Checking for Unsubmitted Timesheet")
                UnsubmittedTimeSheetEmail()
            Catch ex As Exception
                LogMessage(ex.Message & ex.StackTrace, True)

            End Try

            Try
                LogMessage("Checking for Overbudget")
                OverBudgetEmail()
            Catch ex As Exception
                LogMessage(ex.Message & ex.StackTrace, True)
            End Try

            Try
                LogMessage("Checking for Missing Approval")
                MissingApproval()
            Catch ex As Exception
                LogMessage(ex.Message & ex.StackTrace, True)
            End Try

            Try
                LogMessage("Checking for Task Reminder")
                TaskReminder()
            Catch ex As Exception
                LogMessage(ex.Message & ex.StackTrace, True)
            End Try

            Try
                LogMessage("Checking for To Do Reminder")
                ToDoReminder()
            Catch ex As Exception
                LogMessage(ex.Message & ex.StackTrace, True)
            End Try

            Try
                LogMessage("Checking for Art Review Reminders")
                ArtReviewReminder()
            Catch ex As Exception
                LogMessage(ex.Message & ex.StackTrace, True)

            End Try

            Try
                LogMessage("Checking for Daily Deliverables Status")
                DailyDeliverableStatus()
            Catch ex As Exception
                LogMessage(ex.Message & ex.StackTrace, True)
            End Try

            Try
                LogMessage("Checking for Items To Approve")
                DailyItemsToApprove()
            Catch ex As Exception
                LogMessage(ex.Message & ex.StackTrace, True)
            End Try
        End Sub

        ''' <summary>
        ''' Works in two phases. The first creates the transactions marked for automatic creation
        ''' and emails the users on the "Automatically Create" list. The second gathers the
        ''' transactions marked "Show Reminder" and emails their users. Each phase has its own Try
        ''' block, so a failure in the first still lets the reminders go out.
        ''' </summary>
        Public Sub GenerateRecurringTransactions()
            LogMessage("Checking for Recurring Transactions")
            Dim dvList As DataView
            Dim dvNotify As DataView
            Dim drList As DataRowView
            Dim drNotify As DataRowView
            Dim lRecurTranKey As Long
            Dim lCompanyKey As Long
            Dim sEntity As String
            Dim lReturn As Long
            Dim lEntityKey As Long
            Dim lTranCompanyKey As Long
            Dim sEmail As String
            Dim sTrans As String
            Dim bCreateAsApproved As Boolean = False
            ' Built over the same DAL as d. It is used only for the per-company AvalaraEnabled
            ' preference lookup.
            Dim oFunctions As New Functions(d)

            Try
                'first get the list of transactions that will automatically generate
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", 0)
                d.AddParameter("@UserKey", 0)
                d.AddParameter("@AutomaticMode", 1)
                ' CompanyKey 0 and UserKey 0 with AutomaticMode 1 ask for the list at the highest
                ' level, as the comment in the second phase explains.
                dvList = d.ExecuteDataView("sptRecurTranGetList")

                If d.Populated Then
                    'get list of people to notify
                    d.RemoveParameters()
                    d.AddParameter("@ReminderOption", "Automatically Create")
                    ' Fetched once for the whole phase. The same view is then narrowed for each
                    ' transaction by resetting its RowFilter.
                    dvNotify = d.ExecuteDataView("sptRecurTranGetNotifyList")

                    For Each drList In dvList
                        lRecurTranKey = drList("RecurTranKey")
                        sEntity = drList("Entity")
                        ' Blank values fall back to company key 0 and to not approved.
                        ' TransactionReference is used only to build log messages for failures.
                        lTranCompanyKey = u.OverrideBlank(drList("CompanyKey"), 0, "")
                        sTrans = u.OverrideNull(drList("TransactionReference"))
                        bCreateAsApproved = u.OverrideBlank(drList("CreateAsApproved"), False, "")

                        ' A Try block for each row, so one failed generation is logged and the
                        ' loop moves on to the next transaction.
                        Try
                            'generate the transaction
                            d.RemoveParameters()
                            d.AddParameter("@RecurTranKey", lRecurTranKey)
                            d.ExecNonQuery("sptRecurTranGenerate")
                            ' The procedure's return value carries the outcome. A positive value
                            ' is the key of the new entity. Zero or a negative value is a status
                            ' code, mapped to text below.
                            lEntityKey = d.ReturnValue

                            If lEntityKey > 0 Then
                                ' The filter is replaced, not added to, on each pass. For example,
                                ' key 42 gives "RecurTranKey = 42", which hides the rows left over
                                ' from the previous transaction.
                                dvNotify.RowFilter = "RecurTranKey = " & lRecurTranKey
                                If dvNotify.Count > 0 Then
                                    'notify users
                                    For Each drNotify In dvNotify
                                        lCompanyKey = u.OverrideNull(drNotify("CompanyKey"))
                                        sEmail = u.OverrideNull(drNotify("Email"), "")

                                        If u.ValidateEMail(sEmail, "") Then
                                            ' Automatic creation passes the new entity key and
                                            ' user key 0. Rows whose address fails ValidateEMail
                                            ' are skipped without any log entry.
                                            SendRecurringTransactionEmail(lCompanyKey, sEmail, sEntity, lEntityKey, "Automatically Create", 0)
                                        End If
                                    Next drNotify
                                End If

                                'Tax Code.  If automated Avalara invoice recurring invoices need to get tax calculated.
                                Dim lAvalaraActive As Long = u.OverrideBlank(oFunctions.GetPreference(lTranCompanyKey, "AvalaraEnabled"), 0, "")
                                ' This is a bitwise And of a Long with a Boolean, where True
                                ' converts to -1 and False to 0. With preference 1 and entity
                                ' "INVOICE", 1 And -1 gives 1, which is true, so tax is
                                ' calculated. With any other entity, 1 And 0 gives 0, so no tax is
                                ' calculated. A blank preference becomes 0 and always skips tax.
                                If (lAvalaraActive And u.OverrideBlank(sEntity, "") = "INVOICE") Then
                                    Dim oAvalaraConnect As New AvalaraConnect(connectionString, s, TMSettings)
                                    oAvalaraConnect.calculateTaxesAvalara(lEntityKey, bCreateAsApproved)
                                End If
                            Else
                                ' sEmail is reused here to hold a log message, not an address.
                                ' Each known negative code names the kind of transaction that
                                ' failed. 0 produces no message, and any other value gets the
                                ' generic text.
                                Select Case lEntityKey
                                    Case -5010
                                        sEmail = "An unexpected error occurred for journal entry " & sTrans
                                    Case -4010
                                        sEmail = "An unexpected error occurred for receipt " & sTrans
                                    Case -4001
                                        sEmail = "The receipt " & sTrans & " has been applied to vendor invoices"
                                    Case -3010
                                        sEmail = "An unexpected error occurred for payment " & sTrans
                                    Case -3001
                                        sEmail = "The payment " & sTrans & " has been applied to vendor invoices"
                                    Case -2015
                                        sEmail = "The project for the client invoice " & sTrans & " is closed"
                                    Case -2010
                                        sEmail = "An unexpected error occurred for client invoice " & sTrans
                                    Case -2002
                                        sEmail = "An error occurred  while generating a transaction number for " & sTrans
                                    Case -2001
                                        sEmail = "The client invoice " & sTrans & " is linked to a detailed transactions"
                                    Case -1020
                                        sEmail = "An error occurred while generating an expense for a project status that does not accept expenses " & sTrans
                                    Case -1010
                                        sEmail = "An unexpected error occurred for vendor invoice " & sTrans
                                    Case -1001
                                        sEmail = "The vendor invoice " & sTrans & " is linked to a PO"
                                    Case 0
                                        sEmail = ""
                                    Case Else
                                        sEmail = "An unexpected error occurred for " & sTrans
                                End Select

                                ' Failures are only written to the log; no email goes to the
                                ' notify list for them.
                                If Len(sEmail) > 0 Then
                                    LogMessage(sEmail)
                                End If

                            End If
                        Catch ex As Exception
                            LogMessage(ex.Message & ex.StackTrace, True)
                        End Try

                    Next drList
                Else
                    LogMessage("No recurring transactions to generate")
                End If
            Catch ex As Exception
                LogMessage(ex.Message & ex.StackTrace, True)
            End Try

            'show reminder option
            Try
                'because of the security checks, set these at the highest level
                'so that we are sure to have access to generate the recurring invoice.
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", 0)
                d.AddParameter("@UserKey", 0)
                d.AddParameter("@AutomaticMode", 1)
                d.AddParameter("@ReminderOption", "Show Reminder")
                ' Adds @ReminderOption "Show Reminder" to the same highest-level parameters. No
                ' Populated check is made here, so an empty view simply runs the loop zero times.
                dvList = d.ExecuteDataView("sptRecurTranGetList")

                For Each drList In dvList
                    lRecurTranKey = drList("RecurTranKey")
                    sEntity = drList("Entity")
                    lCompanyKey = u.OverrideNull(drList("CompanyKey"))
                    ' The entity key comes from the list row, because nothing is generated in this
                    ' phase.
                    lReturn = drList("EntityKey")

                    d.RemoveParameters()
                    d.AddParameter("@ReminderOption", "Show Reminder")
                    ' Unlike the first phase, the notify list is queried again for each
                    ' transaction row before it is filtered.
                    dvNotify = d.ExecuteDataView("sptRecurTranGetNotifyList")

                    'notify users
                    dvNotify.RowFilter = "RecurTranKey = " & lRecurTranKey
                    If dvNotify.Count > 0 Then
                        For Each drNotify In dvNotify
                            ' Overwrites the company key read from the list row, so the email uses
                            ' the company of the notify row.
                            lCompanyKey = u.OverrideNull(drNotify("CompanyKey"))
                            sEmail = u.OverrideNull(drNotify("Email"), "")

                            If u.ValidateEMail(sEmail, "") Then
                                ' Reminders pass the notify row's UserKey, where the automatic
                                ' phase passes 0.
                                SendRecurringTransactionEmail(lCompanyKey, sEmail, sEntity, lReturn, "Show Reminder", drNotify("UserKey"))
                            End If
                        Next drNotify
                    End If

                Next drList

            Catch ex As Exception
                LogMessage(ex.Message & ex.StackTrace, True)
            End Try
        End Sub

        ''' <summary>
        ''' Finds companies whose MissingTime send time has passed. For each one it moves
        ''' MissingTime forward before sending, so a failed send is not retried on every run. The
        ''' loop ends only when no unlocked company has MissingTime at or before dtCurrentUtc. If
        ''' GetNewUTCDate returned a value not later than dtCurrentUtc, the same company would be
        ''' selected again.
        ''' </summary>
        Public Sub MissingTimeEmail()
            Dim lCompanyKey As Long
            Dim iTimeZoneIndex As Integer
            Dim dTime As Date
            Dim sSQL As String
            Dim dv As DataView
            Dim dr As DataRowView
            Dim dNow As Date = Now
            Dim dtCurrentUtc As Date = dNow.ToUniversalTime
            Dim dNewUTCDate As Date

            ' The current time is converted to UTC once and compared as text in month-first,
            ' 12-hour form. For example, 14:05 UTC becomes "h:mm tt" as "2:05 PM". dtCurrentUtc
            ' stays fixed for the whole loop.
            sSQL = " SELECT * FROM tPreference (NOLOCK) inner join tCompany (NOLOCK) on tPreference.CompanyKey = tCompany.CompanyKey WHERE tCompany.Locked = 0 and MissingTime <= '" & Format(dtCurrentUtc, "MM/dd/yyyy h:mm tt") & "'"

            LogMessage(sSQL)
            Try
                d.RemoveParameters()
                dv = d.ExecuteDataView(CommandType.Text, sSQL)
                If d.Populated Then
                    ' Only the first row is used. The query is run again after each company, so
                    ' the other due companies are picked up on later passes.
                    dr = dv.Item(0)
                    LogMessage("Missing Time Found " & dv.Count())
                Else
                    dv = Nothing
                    LogMessage("No Companies Found where the Missing Time send time has passed")
                    Exit Sub
                End If
                ' Nulls fall back to company key 0, time zone index 35, and the current UTC time
                ' as the old send time.
                Do While Not IsNothing(dv)
                    'first step needs to be updating the record to the next day's date to keep this from breaking in the event the email portion fails.
                    lCompanyKey = u.OverrideNull(dr("CompanyKey"), 0)
                    iTimeZoneIndex = u.OverrideNull(dr("TimeZoneIndex"), 35)
                    dTime = u.OverrideNull(dr("MissingTime"), dtCurrentUtc)

                    ' True with frequency 0 asks for the daily schedule, the same arguments that
                    ' OverBudgetEmail and TaskReminder use.
                    dNewUTCDate = GetNewUTCDate(dTime, dtCurrentUtc, True, 0, iTimeZoneIndex)

                    ' dNewUTCDate is joined into the SQL through an implicit Date-to-String
                    ' conversion. The text written therefore follows the current culture's date
                    ' format, unlike the explicit Format used in the SELECT.
                    sSQL = "UPDATE tPreference " &
                        "SET MissingTime ='" & dNewUTCDate & "' " &
                        "WHERE CompanyKey = " & lCompanyKey

                    LogMessage("Missing Time for " & lCompanyKey)


                    d.RemoveParameters()
                    d.ExecNonQuery(CommandType.Text, sSQL)
                    ' Today has no time part, so the round trip through ToShortDateString keeps
                    ' midnight. Subtracting one day gives the start of the previous local day. For
                    ' example, a run on Tuesday reports Monday 00:00 to SendRequiredTime.
                    Dim dToday As Date = DateAndTime.Today
                    dToday = CDate(dToday.ToShortDateString)
                    dNow = dToday.AddDays(-1)
                    SendRequiredTime(dNow, lCompanyKey)
                    SendMissingTime(lCompanyKey)

                    sSQL = " SELECT * FROM tPreference (NOLOCK) inner join tCompany (NOLOCK) on tPreference.CompanyKey = tCompany.CompanyKey WHERE tCompany.Locked = 0 and MissingTime <= '" & Format(dtCurrentUtc, "MM/dd/yyyy h:mm tt") & "'"

                    d.RemoveParameters()
                    dv = d.ExecuteDataView(CommandType.Text, sSQL)
                    If d.Populated Then
                        dr = dv.Item(0)
                        LogMessage("Missing Time Found " & dv.Count())
                    Else
                        dv = Nothing
                        LogMessage("No Companies Found where the Missing Time send time has passed")
                    End If
                Loop
            Catch ex As Exception
                LogMessage(ex.Message & ex.StackTrace, True)
            End Try
        End Sub
        ''' <summary>
        ''' Follows the same select, advance, send and requery cycle for the MissingTimeSheet
        ''' column. It has no Try block of its own, so an exception ends the loop and is logged by
        ''' MainLoop. MissingTimeSheetFreq decides whether the send is daily or tied to one weekday.
        ''' </summary>
        Public Sub MissingTimeSheetEmail()
            Dim lCompanyKey As Long
            Dim iTimeZoneIndex As Integer
            Dim dTime As Date
            Dim sSQL As String
            Dim dv As DataView
            Dim dr As DataRowView
            Dim iMissingTimeSheetFreq As Short = 0
            Dim bSend As Boolean
            Dim dtCurrentUtc As Date = Now.ToUniversalTime
            Dim dNewUTCDate As Date

            sSQL = " SELECT * FROM tPreference (NOLOCK) inner join tCompany (NOLOCK) on tPreference.CompanyKey = tCompany.CompanyKey WHERE tCompany.Locked = 0 and MissingTimeSheet <= '" & Format(dtCurrentUtc, "MM/dd/yyyy h:mm tt") & "'"
            LogMessage(sSQL)
            d.RemoveParameters()
            dv = d.ExecuteDataView(CommandType.Text, sSQL)

            If d.Populated Then
                LogMessage("Company Found for Missing TimeSheet check")
                dr = dv.Item(0)
            Else
                dv = Nothing
            End If

            Do While Not IsNothing(dv)
                lCompanyKey = u.OverrideNull(dr("CompanyKey"), 0)
                iTimeZoneIndex = u.OverrideNull(dr("TimeZoneIndex"), 35)
                dTime = u.OverrideNull(dr("MissingTimeSheet"), dtCurrentUtc)
                ' A value of 0 means send on every pass. A value above 0 is one more than a
                ' DayOfWeek number. For example, 2 becomes 1, so the send happens only when the
                ' server's local day is Monday, since Sunday is 0. In both cases the send time is
                ' still advanced.
                iMissingTimeSheetFreq = u.OverrideNull(dr("MissingTimeSheetFreq"), 0)
                'if Frequency > 0 then they have a weekly check here.
                If iMissingTimeSheetFreq > 0 Then
                    bSend = False
                    iMissingTimeSheetFreq -= 1
                Else
                    bSend = True
                    iMissingTimeSheetFreq = 0
                End If

                ' The weekday and bSend are also passed to GetNewUTCDate, so the next due time can
                ' depend on the weekly setting.
                dNewUTCDate = GetNewUTCDate(dTime, dtCurrentUtc, bSend, iMissingTimeSheetFreq, iTimeZoneIndex)

                sSQL = "UPDATE tPreference " &
                    "SET MissingTimeSheet ='" & dNewUTCDate & "' " &
                    "WHERE CompanyKey = " & lCompanyKey

                d.RemoveParameters()
                d.ExecNonQuery(CommandType.Text, sSQL)
                LogMessage(sSQL)
                ' bSend is passed on to SendMissingTimeSheet, so the receiver can tell a daily run
                ' from a weekly one.
                If bSend Then
                    LogMessage("Sending Missing Timesheets " & lCompanyKey)
                    SendMissingTimeSheet(lCompanyKey, bSend)
                Else
                    ' Now is the server's local time, not the company's time zone from
                    ' iTimeZoneIndex. Near midnight the weekday can therefore differ from the
                    ' company's own.
                    If Now.DayOfWeek = iMissingTimeSheetFreq Then
                        LogMessage("Sending Missing Timesheets " & lCompanyKey)
                        SendMissingTimeSheet(lCompanyKey, bSend)
                    End If

                End If

                sSQL = " SELECT * FROM tPreference (NOLOCK) inner join tCompany (NOLOCK) on tPreference.CompanyKey = tCompany.CompanyKey WHERE tCompany.Locked = 0 and MissingTimeSheet <= '" & Format(dtCurrentUtc, "MM/dd/yyyy h:mm tt") & "'"

                d.RemoveParameters()
                dv = d.ExecuteDataView(CommandType.Text, sSQL)
                If d.Populated Then
                    LogMessage("Company Found for Missing TimeSheet check")
                    dr = dv.Item(0)
                Else
                    dv = Nothing
                End If
            Loop
        End Sub
        ''' <summary>
        ''' Follows the same cycle as MissingTimeSheetEmail for the UnsubmittedTimeSheet column,
        ''' with the same weekly frequency rule and the same server-local weekday test. It also
        ''' reads the company's timesheet period size and passes it on to SendUnsubmittedTimeSheet.
        ''' </summary>
        Public Sub UnsubmittedTimeSheetEmail()
            Dim lCompanyKey As Long
            Dim iTimeZoneIndex As Integer
            Dim dTime As Date
            Dim sSQL As String
            Dim dv As DataView
            Dim dr As DataRowView
            Dim iUnsubmittedTimeSheetFreq As Short = 0
            Dim bSend As Boolean
            Dim dtCurrentUtc As Date = Now.ToUniversalTime
            Dim dNewUTCDate As Date
            sSQL = " SELECT * FROM tPreference (nolock) INNER JOIN tCompany (nolock) ON tPreference.CompanyKey = tCompany.CompanyKey WHERE tCompany.Locked = 0 AND UnsubmittedTimeSheet <= '" & Format(dtCurrentUtc, "MM/dd/yyyy h:mm tt") & "'"
            LogMessage(sSQL)
            d.RemoveParameters()
            dv = d.ExecuteDataView(CommandType.Text, sSQL)

            If d.Populated Then
                LogMessage("Company Found for Unsubmitted TimeSheet check")
                dr = dv.Item(0)
            Else
                dv = Nothing
            End If

            Do While Not IsNothing(dv)
                lCompanyKey = u.OverrideNull(dr("CompanyKey"), 0)
                'get the correct date by setting the period size from the company
                Dim TimePeriodSize As Short = 1
                ' tTimeOption is read with a separate query for each company before the preference
                ' row's other fields are read.
                Dim drOption As DataRow
                sSQL = " SELECT * FROM tTimeOption (nolock) WHERE tTimeOption.CompanyKey = " & lCompanyKey
                LogMessage(sSQL)
                d.RemoveParameters()
                drOption = d.ExecuteDataRow(CommandType.Text, sSQL)
                ' A blank TimeSheetPeriod falls back to a period size of 1.
                TimePeriodSize = u.OverrideBlank(drOption("TimeSheetPeriod"), 1, "")

                iTimeZoneIndex = u.OverrideNull(dr("TimeZoneIndex"), 35)
                dTime = u.OverrideNull(dr("UnsubmittedTimeSheet"), dtCurrentUtc)
                iUnsubmittedTimeSheetFreq = u.OverrideNull(dr("UnsubmittedTimeSheetFreq"), 0)
                'if Frequency > 0 then they have a weekly check here.
                If iUnsubmittedTimeSheetFreq > 0 Then
                    bSend = False
                    iUnsubmittedTimeSheetFreq -= 1
                Else
                    bSend = True
                    iUnsubmittedTimeSheetFreq = 0
                End If

                ' As in MissingTimeSheetEmail, a stored frequency of 1 becomes weekday 0, Sunday,
                ' and 0 means a daily send.
                dNewUTCDate = GetNewUTCDate(dTime, dtCurrentUtc, bSend, iUnsubmittedTimeSheetFreq, iTimeZoneIndex)

                sSQL = "UPDATE tPreference " &
                    "SET UnsubmittedTimeSheet ='" & dNewUTCDate & "' " &
                    "WHERE CompanyKey = " & lCompanyKey

                d.RemoveParameters()
                d.ExecNonQuery(CommandType.Text, sSQL)
                LogMessage(sSQL)
                If bSend Then
                    LogMessage("Sending Unsubmitted Timesheets " & lCompanyKey)
                    ' The period size is passed whether the send is daily or weekly.
                    SendUnsubmittedTimeSheet(lCompanyKey, bSend, TimePeriodSize)
                Else
                    If Now.DayOfWeek = iUnsubmittedTimeSheetFreq Then
                        LogMessage("Sending Unsubmitted Timesheets " & lCompanyKey)
                        SendUnsubmittedTimeSheet(lCompanyKey, bSend, TimePeriodSize)
                    End If
                End If

                sSQL = " SELECT * FROM tPreference (NOLOCK) inner join tCompany (NOLOCK) on tPreference.CompanyKey = tCompany.CompanyKey WHERE tCompany.Locked = 0 and UnsubmittedTimeSheet <= '" & Format(dtCurrentUtc, "MM/dd/yyyy h:mm tt") & "'"

                d.RemoveParameters()
                dv = d.ExecuteDataView(CommandType.Text, sSQL)
                If d.Populated Then
                    LogMessage("Company Found for Unsubmitted TimeSheet check")
                    dr = dv.Item(0)
                Else
                    dv = Nothing
                End If
            Loop
        End Sub

        ''' <summary>
        ''' Follows the daily cycle for the BudgetUpdate column. For each due company it sends the
        ''' budget update first and then the overworked update. It has no Try block of its own, so
        ''' an exception stops the loop.
        ''' </summary>
        Public Sub OverBudgetEmail()
            Dim lCompanyKey As Long
            Dim iTimeZoneIndex As Integer
            Dim dTime As Date
            Dim iBudgetUpdateFreq As Short = 0
            Dim sSQL As String
            Dim dv As DataView
            Dim dr As DataRowView
            Dim dtCurrentUtc As Date = Now.ToUniversalTime
            Dim dNewUTCDate As Date

            ' The comparison uses the same month-first UTC text form as the other checks.
            sSQL = " SELECT * FROM tPreference (NOLOCK) inner join tCompany (NOLOCK) on tPreference.CompanyKey = tCompany.CompanyKey WHERE tCompany.Locked = 0 and BudgetUpdate <= '" & Format(dtCurrentUtc, "MM/dd/yyyy h:mm tt") & "'"

            LogMessage(sSQL)
            d.RemoveParameters()
            dv = d.ExecuteDataView(CommandType.Text, sSQL)
            If d.Populated Then
                dr = dv.Item(0)
                ' Only the first company found is named in the log. Later passes requery without
                ' logging.
                LogMessage("Overbudget Notification: " & dr("CompanyName"))
            Else
                dv = Nothing
                LogMessage("No Companies Found where the Overbudget send time has passed")
            End If

            Do While Not IsNothing(dv)
                'first step needs to be updating the record to the next day's date to keep this from breaking in the event the email portion fails.
                lCompanyKey = u.OverrideNull(dr("CompanyKey"), 0)
                iTimeZoneIndex = u.OverrideNull(dr("TimeZoneIndex"), 35)
                dTime = u.OverrideNull(dr("BudgetUpdate"), dtCurrentUtc)

                ' Always daily: bSend True and frequency 0, with the company's time zone index or
                ' the default 35.
                dNewUTCDate = GetNewUTCDate(dTime, dtCurrentUtc, True, 0, iTimeZoneIndex)

                sSQL = "UPDATE tPreference " &
                    "SET BudgetUpdate ='" & dNewUTCDate & "' " &
                    "WHERE CompanyKey = " & lCompanyKey

                d.RemoveParameters()
                d.ExecNonQuery(CommandType.Text, sSQL)
                ' Both sends run only after the UPDATE has committed the next due time. An
                ' exception in either send leaves that company already advanced.
                SendBudgetUpdate(lCompanyKey)
                SendOverworkedUpdate(lCompanyKey)
                sSQL = " SELECT * FROM tPreference (NOLOCK) inner join tCompany (NOLOCK) on tPreference.CompanyKey = tCompany.CompanyKey WHERE tCompany.Locked = 0 and BudgetUpdate <= '" & Format(dtCurrentUtc, "MM/dd/yyyy h:mm tt") & "'"

                d.RemoveParameters()
                dv = d.ExecuteDataView(CommandType.Text, sSQL)
                If d.Populated Then
                    dr = dv.Item(0)
                Else
                    dv = Nothing
                End If
            Loop
        End Sub

        ''' <summary>
        ''' Follows the daily cycle for the TaskReminder column. The time zone index is also handed
        ''' to SendTaskReminder, so the reminder content can use the company's local time.
        ''' </summary>
        Public Sub TaskReminder()
            Dim lCompanyKey As Long
            Dim iTimeZoneIndex As Integer
            Dim dTime As Date
            Dim sSQL As String
            Dim dv As DataView
            Dim dr As DataRowView
            Dim dtCurrentUtc As Date = Now.ToUniversalTime
            Dim dNewUTCDate As Date

            ' The column is qualified as tPreference.TaskReminder here. The requery inside the
            ' loop uses the unqualified name.
            sSQL = " SELECT * FROM tPreference (NOLOCK) inner join tCompany (NOLOCK) on tPreference.CompanyKey = tCompany.CompanyKey WHERE tCompany.Locked = 0 and tPreference.TaskReminder <= '" & Format(dtCurrentUtc, "MM/dd/yyyy h:mm tt") & "'"

            d.RemoveParameters()
            dv = d.ExecuteDataView(CommandType.Text, sSQL)
            If d.Populated Then
                dr = dv.Item(0)
                LogMessage("Task Reminder: " & dr("CompanyName"))
            Else
                dv = Nothing
                LogMessage("No Companies Found where the Task Reminder send time has passed")
            End If

            Do While Not IsNothing(dv)
                'first step needs to be updating the record to the next day's date to keep this from breaking in the event the email portion fails.
                lCompanyKey = u.OverrideNull(dr("CompanyKey"), 0)
                iTimeZoneIndex = u.OverrideNull(dr("TimeZoneIndex"), 35)
                ' When the stored TaskReminder is null, the current UTC time is used as the old
                ' send time. GetNewUTCDate then works forward from now.
                dTime = u.OverrideNull(dr("TaskReminder"), dtCurrentUtc)

                dNewUTCDate = GetNewUTCDate(dTime, dtCurrentUtc, True, 0, iTimeZoneIndex)

                sSQL = "UPDATE tPreference " &
                    "SET TaskReminder ='" & dNewUTCDate & "' " &
                    "WHERE CompanyKey = " & lCompanyKey

                d.RemoveParameters()
                d.ExecNonQuery(CommandType.Text, sSQL)
                ' The company's time zone index goes to SendTaskReminder, as well as to
                ' GetNewUTCDate above.
                SendTaskReminder(lCompanyKey, iTimeZoneIndex)
                sSQL = " SELECT * FROM tPreference (NOLOCK) inner join tCompany (NOLOCK) on tPreference.CompanyKey = tCompany.CompanyKey WHERE tCompany.Locked = 0 and TaskReminder <= '" & Format(dtCurrentUtc, "MM/dd/yyyy h:mm tt") & "'"

                d.RemoveParameters()
                dv = d.ExecuteDataView(CommandType.Text, sSQL)
                If d.Populated Then
                    dr = dv.Item(0)
                Else
                    dv = Nothing
                End If
            Loop
        End Sub

    End Class
End Namespace
