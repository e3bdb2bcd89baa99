' Runs one background job for a site on a one-minute System.Timers.Timer. The constructor fixes
' which enService job runs and how many ticks make a cycle, and ProcessTasks dispatches to that
' job's routine on the tick where the counter reaches the cycle length. JobStart must be called
' after objSettings is set: it blocks until VerifyDBConnection fills msConn and the SMTP check
' passes, then enables the timer, while JobStop disables it and sets bStopped. Routines share
' msConn, objSettings, lazily loaded company-settings and time-zone caches, and Boolean busy flags
' that keep overlapping ticks out of long jobs.
Imports WelneLio.CommonTools
Imports WelneLio.Framework
Imports WelneLio.ConfigEngine
Imports WelneLio.Framework.DateTimes
Imports System.IO
Imports System.Xml

Namespace Support
Public Class Process

    Public Enum enService
        Calendar = 1
        CheckWebsite = 2
        SendNotifications = 3
        DeleteWebFiles = 4
        ScheduleUpdate = 5
        Import = 6
        ReadEmails = 7
        ReverseJournalEntries = 8
        EmailMarketing = 9
        GoogleSync = 10
        DailyTasks = 11
        ArcManager = 12
        ApiWebHooks = 14
        ProjectRollup = 15
        SMTP = 16
        ProcessBase64Attachments = 17
        ProcessReviewDeliverableAttachments = 18
    End Enum

    ''' <summary>
    ''' Counts timer ticks toward the next cycle. ProcessTasks advances it on every call, including
    ''' calls made while stopped, and runs the job only when it equals miNumTicks.
    ''' </summary>
    Dim iTickCount As Short = 0

    Dim bProcessing As Boolean = False
    ''' <summary>
    ''' Connection string built by VerifyDBConnection from objSettings. Every DAL and helper object
    ''' in this class is created with it, so JobStart or Testing must run before any job.
    ''' </summary>
    Private msConn As String
    Private moThread As Threading.Thread
    Private msCurrentTask As String
    Private mlInstallCount As Integer = 0
    Private mbImporting As Boolean
    Private msCurrentProcess As String
    Private mbCanDispose As Boolean
    Private msStatusWindow As String
    ''' <summary>
    ''' Declared WithEvents so Timer1_Elapsed1 receives Elapsed. The constructor gives it a
    ''' one-minute interval and leaves it disabled until JobStart.
    ''' </summary>
    Private WithEvents Timer1 As System.Timers.Timer
    ''' <summary>
    ''' Shared helper for null defaults, encryption, dates and HTTP posts. ProcessTasks replaces it
    ''' with a fresh instance at the start of every tick.
    ''' </summary>
    Private u As New Utilities
    Private msRelease As Data
    Private bStopped As Boolean

    Public predCompanyKey As Long

    ''' <summary>
    ''' Last error text from VerifyDBConnection or VerifyMailSettings, prefixed with the site name.
    ''' mbError is raised with it, and AppErrorClear resets both.
    ''' </summary>
    Public msError As String
    Public mbError As Boolean = False
    Public bTimeEnabled As Boolean
    Public mbStart As Boolean
    Public msStatus As String
    Public Delegate Sub MyDelegate(ByVal name As String)
    ''' <summary>
    ''' Site configuration read by nearly every method: site ID, SMTP fields, paths, run switches
    ''' and next run times. This class never assigns it, so the owner must set it before JobStart or
    ''' Testing. ProcessTasks writes the advanced schedule times back into it.
    ''' </summary>
    Public objSettings As Config
    ''' <summary>
    ''' Created on demand in the EmailMarketing and DailyTasks branches to persist the next run
    ''' time, then set back to Nothing in the same branch.
    ''' </summary>
    Public moConfigMgr As ConfigMgr
    Public msName As String
    Public Property Name() As String
        Get
            Name = msName
        End Get
        Set(ByVal Value As String)
            msName = Value
        End Set
    End Property
    Public Property Status() As String
        Get
            Status = msStatus
        End Get
        Set(ByVal Value As String)
            msStatus = Value
        End Set
    End Property
    Public Property Running() As Boolean
        Get
            Running = mbStart
        End Get
        Set(ByVal Value As Boolean)
            mbStart = Value
        End Set
    End Property
    Public Property CurrentTask() As Boolean
        Get
            CurrentTask = msCurrentTask
        End Get
        Set(ByVal Value As Boolean)
            msCurrentTask = Value
        End Set
    End Property
    Public Property CurrentProcess() As String
        Get
            CurrentProcess = msCurrentProcess
        End Get
        Set(ByVal Value As String)
            msCurrentProcess = Value
        End Set
    End Property
    Public Property CanDispose() As Boolean
        Get
            CanDispose = mbCanDispose
        End Get
        Set(ByVal Value As Boolean)
            mbCanDispose = Value
        End Set
    End Property

    ''' <summary>
    ''' Initialised to the date one month back with the time part cleared, by round-tripping through
    ''' the short date string.
    ''' </summary>
    Public mdteNextReverse As Date = CDate(Now.AddMonths(-1).ToShortDateString)
    ''' <summary>
    ''' Start of the next reminder window. The current UTC time is formatted to minute precision and
    ''' parsed back with culture 1033, so seconds are dropped: a start at 10:03:41 UTC becomes
    ''' 10:03. SendReminders passes it as the window start and moves it to the window end after each
    ''' successful send. SendArtReviewReminders reads the same value.
    ''' </summary>
    Protected dteLastSend As Date = u.ParseStringToDate(Format(Now.ToUniversalTime, "MM/dd/yyyy hh:mm tt"), CultureIndex:=1033)
    Private tRestartIIS As Threading.Thread
    ''' <summary>
    ''' Busy flags for individual jobs. Where a ProcessTasks branch or a job checks one, it sets the
    ''' flag before the long work and clears it afterwards, so a tick that arrives meanwhile skips
    ''' that job instead of running it a second time.
    ''' </summary>
    Private mbCheckWebSite As Boolean
    Private mbCleanupWebFiles As Boolean
    Private mbSendNotification As Boolean
    Private mbReadEmails As Boolean
    Private mbUpdateSchedules As Boolean
    Private mbCheckForReleases As Boolean
    Private mbSendReminders As Boolean
    Private mbReverseEntries As Boolean

    Private mbAutoRollActivities As Boolean

    Private mbGoogleSync As Boolean

    Private mbDailyTasks As Boolean

    Private mbApiWebHooks As Boolean

    Private mbCrossProjectPreds As Boolean

    Private mbBurnChart As Boolean


    Private mbBlockoutCache As Boolean

    Private mbReminderCache As Boolean

    Private mbPullCalendars As Boolean

    Private mbCampaignRollup As Boolean

    Private mbSMTP As Boolean

    ''' <summary>
    ''' Date activities were last auto-rolled by CleanupWebFiles. The 1900 start value makes the
    ''' first call on any day pass the Today check. The value lives only in memory, so a restarted
    ''' service can roll again on the same day.
    ''' </summary>
    Private mdteLastActivityRoll As Date = New Date(1900, 1, 1)

    ''' <summary>
    ''' Number of one-minute ticks per processing cycle. JobStart treats 0 specially, and Testing
    ''' forces it to 1.
    ''' </summary>
    Private miNumTicks As Short

    ''' <summary>
    ''' Fixed per instance by the constructor; every branch choice and log file name keys off it.
    ''' </summary>
    Private mServiceName As enService

    Private _moCompanySettings As CompanySettings
    Private _atzs As Win32TimeZone()
    Private _tzs As Hashtable
    Private _tzLocal As Win32TimeZone
    Private mbScheduleUpdateRunning As Boolean

    ''' <summary>
    ''' Loads CompanySettings on first use and reloads it when the cached copy is 60 or more minutes
    ''' old by DateDiff minute count. For a copy loaded at 10:00, a read at 10:59 reuses it and a
    ''' read at 11:00 reloads it. When the load throws, the error is logged and emailed and the
    ''' getter returns Nothing. Any older copy stays in the field and is retried on the next read,
    ''' because its timestamp is still stale.
    ''' </summary>
    Private ReadOnly Property moCompanySettings() As CompanySettings
        Get
            Try
                If _moCompanySettings Is Nothing Then
                    _moCompanySettings = New CompanySettings(msConn)
                ElseIf Not (DateDiff(DateInterval.Minute, _moCompanySettings.settingsLoadedTimestamp, Now) < 60) Then
                    _moCompanySettings = New CompanySettings(msConn)
                End If
                moCompanySettings = _moCompanySettings
            Catch ex As Exception
                UpdateStatusWindow("Could not load company settings: " & ex.Message & "; " & ex.StackTrace, ForceWrite:=True, sendEmail:=True)
            End Try
        End Get
    End Property

    Private ReadOnly Property atzs() As Win32TimeZone()
        Get
            ' Read once from TimeZones and kept for the life of the instance.
            If _atzs Is Nothing Then _atzs = TimeZones.GetTimeZones()
            Return _atzs
        End Get
    End Property

    ''' <summary>
    ''' Builds the time-zone table once, keyed by Win32TimeZone.Index; when two zones share an
    ''' index, the first one read is kept. The same pass records as _tzLocal the zone whose
    ''' StandardName matches the machine's current zone, which is why tzLocal reads this property.
    ''' The table is handed to most helper objects.
    ''' </summary>
    Private ReadOnly Property tzs() As Hashtable
        Get
            If _tzs Is Nothing Then
                _tzs = New Hashtable
                For Each oZone As Win32TimeZone In atzs
                    If Not _tzs.ContainsKey(oZone.Index) Then _tzs.Add(oZone.Index, oZone)
                    If oZone.StandardName = TimeZone.CurrentTimeZone.StandardName Then _tzLocal = oZone
                Next
            End If
            Return _tzs
        End Get
    End Property

    ''' <summary>
    ''' Reading tzs runs the fill that sets _tzLocal. If no zone's StandardName matches the
    ''' machine's zone, this returns Nothing, and later reads return Nothing too because the table
    ''' is not rebuilt.
    ''' </summary>
    Private ReadOnly Property tzLocal() As Win32TimeZone
        Get
            If _tzLocal Is Nothing Then
                Dim loadedZones As Hashtable = tzs
            End If
            Return _tzLocal
        End Get
    End Property

    ''' <summary>
    ''' Only records the job kind and cycle length and prepares the timer with a 60000 ms
    ''' (one-minute) interval, disabled. No connection is made until JobStart or Testing.
    ''' </summary>
    Public Sub New(ByVal ServiceName As enService, ByVal NumTicks As Short)
        mServiceName = ServiceName
        miNumTicks = NumTicks
        Timer1 = New System.Timers.Timer
        Me.Timer1.Interval = 60000
        Timer1.Enabled = False
    End Sub
    ''' <summary>
    ''' Starts timed processing. The thread culture is fixed to 1033 so date strings and parsing
    ''' agree across methods. The database is checked first because VerifyDBConnection is what sets
    ''' msConn. Both checks retry without limit, blocking the caller until they pass. With
    ''' miNumTicks of 0 the count is raised to 1 but the timer stays off, so no timed cycles run.
    ''' </summary>
    Public Sub JobStart()
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(1033)
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(1033)
        UpdateStatusWindow(objSettings.SiteName & ": Job Started")
        msStatus = "Waiting for Next Processing Cycle " & Now().ToString()
        UpdateStatusWindow("Verifying Connections.")
        While Not VerifyDBConnection()

            UpdateStatusWindow(Now.ToString & ". Database Connection Failed. Will attempt again in 15 minutes.", ForceWrite:=True)
            ' 15 * 60 * 1000 milliseconds is 900000, a fifteen-minute pause before the next
            ' attempt.
            System.Threading.Thread.Sleep(15 * 60 * 1000)
        End While
        UpdateStatusWindow("Database Connection Succeeded")
        ' Returns True at once when neither NotificationRun nor CalendarRun is set, so sites
        ' without mail jobs do not wait here.
        While Not VerifyMailSettings()

            UpdateStatusWindow(Now.ToString & ". SMTP Mail Connection Failed. Will attempt again in 15 minutes.", ForceWrite:=True)
            System.Threading.Thread.Sleep(15 * 60 * 1000)
        End While
        UpdateStatusWindow("SMTP Mail Connection Succeeded")
        UpdateStatusWindow("Waiting for Next Processing Cycle " & Now.ToShortTimeString)
        If miNumTicks = 0 Then
            miNumTicks = 1
        Else
            Timer1.Enabled = True
        End If
        ' Cleared after enabling, so ProcessTasks runs its body again after an earlier JobStop.
        bStopped = False
    End Sub
    ''' <summary>
    ''' Disabling the timer stops new ticks, and bStopped makes any ProcessTasks call that starts
    ''' afterwards skip its body. A job already running is not interrupted.
    ''' </summary>
    Public Sub JobStop()
        msStatus = "Job Stopped"
        UpdateStatusWindow("Job Stopped at : " & Now.ToShortTimeString)
        Timer1.Enabled = False
        bStopped = True
    End Sub
    Private Sub Timer1_Elapsed1(sender As Object, e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        UpdateStatusWindow("Timer Tick " & Now.ToString & " Enabled " & Timer1.Enabled.ToString)
        ' Elapsed is raised on a thread-pool thread and can still arrive after the timer is
        ' disabled. The Enabled check keeps such a late event from starting a cycle after JobStop.
        If Timer1.Enabled = True Then
            ProcessTasks()
        End If
    End Sub

    ''' <summary>
    ''' Set only through Testing. When True, ScheduleUpdate only uploads usage data, and DailyTasks
    ''' only reports versions and recalculates company metrics.
    ''' </summary>
    Private mbCompPerfOnly As Boolean = False
    ''' <summary>
    ''' Runs one cycle on the caller's thread without the timer. With miNumTicks forced to 1, a
    ''' fresh instance moves iTickCount from 0 to 1 and runs; a second call moves it to 2 and skips,
    ''' and a third wraps it back to 1 and runs. entityKey reaches SendReminders only for the
    ''' Calendar job.
    ''' </summary>
    Public Sub Testing(Optional ByVal compPerfOnly As Boolean = False, Optional ByVal entityKey As Long = 0)
        VerifyDBConnection()
        bStopped = False
        miNumTicks = 1
        mbCompPerfOnly = compPerfOnly
        ProcessTasks(testing:=True, entityKey:=entityKey)
    End Sub
    ''' <summary>
    ''' Body of one tick. It fixes the thread culture, advances the tick counter, and on the cycle
    ''' tick refreshes the logging switch from the database and runs the branch for mServiceName.
    ''' Each branch wraps its job in its own Try, so a failure is logged and the tick ends normally.
    ''' The outer Try catches anything thrown outside those blocks.
    ''' </summary>
    Private Sub ProcessTasks(Optional ByVal testing As Boolean = False, Optional ByVal entityKey As Long = 0)
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(1033)
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(1033)
        u = New Utilities
        ' Cycle counter: with miNumTicks = 5, successive calls give 1, 2, 3, 4, 5 (run), 6, then
        ' wrap to 1. After the first run, the job therefore runs every sixth tick. With miNumTicks
        ' = 1 the values alternate between 1 (run) and 2.
        If iTickCount > miNumTicks Then
            iTickCount = 1
        Else
            iTickCount += 1
        End If

        Dim dv As DataView
        Try

            ' When stopped, the counter above has still advanced, but nothing else happens.
            If Not bStopped Then
                UpdateStatusWindow(" ********************  Processing Run " & Now & ". iTickCount=" & iTickCount & ". miNumTicks=" & miNumTicks & "************************ ")
                If iTickCount = miNumTicks Then
                    '************************** PROCESSING LOOP ************************************
                    Try
                        ' Asks the database whether logging is on for this service key. The return
                        ' value becomes objSettings.loggingActive, which gates log writes and is
                        ' passed to several helpers. A failure is ignored and the previous setting
                        ' stays.
                        Dim DAL As New DAL(msConn)
                        DAL.AddParameter("@TMServiceKey", mServiceName)
                        DAL.ExecNonQuery("sptTMLogServiceIsActive")
                        objSettings.loggingActive = u.DBBool(DAL.ReturnValue)
                    Catch ex As Exception
                    End Try
                    Select Case mServiceName

                        Case enService.Calendar
                            ' Skipped while SendReminders still holds mbSendReminders from an
                            ' earlier tick, and when the site's CalendarRun switch is off.
                            If objSettings.CalendarRun And mbSendReminders = False Then
                                Try
                                    UpdateStatusWindow("Sending Reminders")
                                    SendReminders(entityKey:=entityKey)
                                Catch ex As Exception
                                    UpdateStatusWindow("Error Sending Reminders", ForceWrite:=True)
                                End Try
                            End If
                        Case enService.CheckWebsite
                            Try
                                UpdateStatusWindow("Checking Web Site")
                                CheckWebSite()
                            Catch ex As Exception
                                UpdateStatusWindow("Error Checking Website", ForceWrite:=True)
                            End Try

                        Case enService.SendNotifications
                            Try
                                UpdateStatusWindow("Sending Notifications")
                                SendNotifications()
                            Catch ex As Exception
                                UpdateStatusWindow("Error Sending Notifications", ForceWrite:=True)
                            End Try
                        Case enService.DeleteWebFiles
                            Try
                                UpdateStatusWindow("Deleting Web Files")
                                CleanupWebFiles()
                            Catch ex As Exception
                                UpdateStatusWindow("Error Deleting Web Files", ForceWrite:=True)
                            End Try
                        Case enService.ScheduleUpdate

                            ' added logging here to track what's happening during this process, as many users upgrades this weekend to v13
                            '           had performance issue after initial spike in usage, scheduling seems to have been kicked off and thread not cleared before exit

                            UpdateStatusWindow("Now: " & Now)
                            UpdateStatusWindow("mbUpdateSchedules: " & mbUpdateSchedules)
                            ' added mbUpdateSchedules so that we don't start a secondary thread and try another update and potentially block calls
                            If mbCompPerfOnly Then
                                ' Usage-only run from Testing: no schedule update happens, and the
                                ' flag is cleared in Finally whatever the outcome.
                                Try
                                    updateUsage(msConn)
                                Catch ex As Exception
                                    UpdateStatusWindow("Error During Schedule Update (Usage Update): " & ex.Message, ForceWrite:=True)
                                Finally
                                    mbUpdateSchedules = False
                                End Try
                            Else
                                Try
                                    ' Ticks run on the thread pool and can overlap when a run
                                    ' lasts longer than the tick spacing. The flag stops a second
                                    ' schedule update from starting while one is in progress.
                                    ' UpdateSchedules clears it when it ends, and the Catch when
                                    ' the run throws; a pass that skips leaves it set.
                                    If mbUpdateSchedules = False Then
                                        mbUpdateSchedules = True

                                        UpdateStatusWindow("Schedule Update")
                                        ' testing is passed through, so a Testing run calls
                                        ' ScheduleAll(False) and a timed run calls
                                        ' ScheduleAll(True).
                                        UpdateSchedules(testing)
                                        UpdateStatusWindow("Finished Schedule Update")

                                    End If
                                Catch ex As Exception
                                    UpdateStatusWindow("Error During Schedule Update: " & ex.Message, ForceWrite:=True)
                                    mbUpdateSchedules = False
                                End Try
                            End If
                        Case enService.Import
                            ' Runs only when the site's ImportRun switch is set. ImportFiles works
                            ' through the open imports until none remain before returning, so a
                            ' long queue keeps this tick busy.
                            If objSettings.ImportRun Then
                                Try
                                    UpdateStatusWindow("Imports")
                                    ImportFiles("")
                                Catch ex As Exception
                                    UpdateStatusWindow("Error During Imports", ForceWrite:=True)
                                End Try
                            End If
                        Case enService.ReadEmails

                            ' Runs only when DiaryEmailsRun is set. mbReadEmails keeps a second
                            ' tick out while a read is in progress.
                            If objSettings.DiaryEmailsRun Then

                                Try

                                    UpdateStatusWindow("mbReadEmails: " & mbReadEmails)
                                    UpdateStatusWindow("Read Emails")
                                    If mbReadEmails = False Then
                                        mbReadEmails = True
                                        ReadEmails()

                                    End If
                                Catch ex As Exception
                                    UpdateStatusWindow("Error During Read Emails", ForceWrite:=True)
                                    mbReadEmails = False
                                End Try
                            End If
                        Case enService.ReverseJournalEntries
                            Try
                                UpdateStatusWindow("Reverse Journal Entries")
                                ReverseEntries()
                            Catch ex As Exception
                                UpdateStatusWindow("Error Reverse Journal Entries", ForceWrite:=True)
                            End Try
                        Case enService.EmailMarketing
                            Try
                                UpdateStatusWindow("Email Marketing")
                                If IsDate(objSettings.EmailMarketingScheduleTime) Then UpdateStatusWindow("AutoScheduleTime: " & FormatDateTime(objSettings.EmailMarketingScheduleTime, DateFormat.ShortDate) & " " & FormatDateTime(objSettings.EmailMarketingScheduleTime, DateFormat.ShortTime))
                                UpdateStatusWindow("Now: " & Now)
                                ' The stored schedule time is moved forward one day before the job
                                ' runs, so a failing EmailMarketing call is not retried on every
                                ' tick. The move is one day per run: a time of 02:00 seen at 02:05
                                ' becomes 02:00 tomorrow. A time three days behind advances a day
                                ' on each cycle, running the job each time, until it passes Now.
                                If objSettings.EmailMarketingScheduleTime < Now() Then
                                    If IsDate(objSettings.EmailMarketingScheduleTime) Then
                                        objSettings.EmailMarketingScheduleTime = objSettings.EmailMarketingScheduleTime.AddDays(1.0)
                                    Else
                                        objSettings.EmailMarketingScheduleTime = Now.AddDays(1.0)
                                    End If
                                    EmailMarketing()

                                    ' The new time is saved through a ConfigMgr rooted at the
                                    ' application folder so a restarted service keeps it. The
                                    ' in-memory value was already advanced, even if saving throws.
                                    moConfigMgr = New ConfigMgr(AppDomain.CurrentDomain.SetupInformation.ApplicationBase)
                                    If Not IsNothing(moConfigMgr) Then moConfigMgr.SaveEmailMarketingScheduleTime(objSettings.EmailMarketingScheduleTime)
                                End If
                                moConfigMgr = Nothing

                            Catch ex As Exception
                                UpdateStatusWindow("Error Email Marketing", ForceWrite:=True)
                            End Try
                        Case enService.GoogleSync

                            Try
                                UpdateStatusWindow("Google Sync")
                                ' The flag is cleared after the sync and again in the Catch, so an
                                ' exception does not leave it set. A tick that finds it set logs
                                ' the skip instead.
                                If mbGoogleSync = False Then
                                    mbGoogleSync = True
                                    GoogleSync()
                                    mbGoogleSync = False
                                Else
                                    UpdateStatusWindow("Google Sync actively running.  Skipping sync this pass.", ForceWrite:=True)
                                End If
                            Catch ex As Exception
                                mbGoogleSync = False
                                UpdateStatusWindow("Error Google Sync", ForceWrite:=True)
                            End Try
                        Case enService.ProjectRollup
                            'Time Rollup
                            Try
                                ' The five steps below each have their own Try, so a failure in
                                ' one is logged and the next still runs. On every cycle they run
                                ' in the order time, project, campaign, burn chart, bucket recalc.
                                UpdateStatusWindow("Processing Time Rollup Queue")
                                ProcessTimeRollupQueue()
                            Catch ex As Exception
                                UpdateStatusWindow("Error Processing Time Rollup Queue", ForceWrite:=True)
                            End Try
                            'Project Rollup
                            Try
                                UpdateStatusWindow("Processing Project Rollup Queue")
                                ProcessProjectRollupQueue()
                            Catch ex As Exception
                                UpdateStatusWindow("Error Processing Project Rollup Queue", ForceWrite:=True)
                            End Try
                            ' campaignRollup 
                            Try
                                UpdateStatusWindow("CampaignRollup")
                                ProcessCampaignRollupQueue()
                            Catch ex As Exception
                                UpdateStatusWindow("Error Processing Campaign Rollup Queue", ForceWrite:=True)
                            End Try
                            UpdateStatusWindow("CampaignRollup Complete")
                            'Burn Chart
                            Try

                                ' mbBurnChart stops an overlapping tick from starting a second
                                ' burn chart run. The run that set it clears it, also when it
                                ' throws. The Finally logs the finished line even when the queue
                                ' was skipped.
                                If mbBurnChart = False Then

                                    mbBurnChart = True
                                    UpdateStatusWindow("Processing Burn Chart Queue")
                                    ProcessBurnChartQueue()
                                    mbBurnChart = False
                                End If
                            Catch ex As Exception
                                UpdateStatusWindow("Error Processing Burn Chart Queue", ForceWrite:=True)
                                mbBurnChart = False
                            Finally
                                UpdateStatusWindow("Finished Processing Burn Chart Queue")
                            End Try
                            'Bucket Recalc
                            Try
                                UpdateStatusWindow("Bucket Recalc")
                                ProcessBucketRecalc()
                            Catch ex As Exception
                                UpdateStatusWindow("Error Processing Bucket Recalc", ForceWrite:=True)
                            End Try

                        Case enService.DailyTasks
                            ' Runs when the stored AutoDailyTasksTime has passed. Only the full
                            ' branch moves that time forward, so in the mbCompPerfOnly branch this
                            ' check stays true on later cycles.
                            If objSettings.AutoDailyTasksTime < Now() Then

                                UpdateStatusWindow("Running Daily Tasks")
                                Try

                                    ' Test-only path: the version report runs first, then metrics.
                                    ' A metrics failure is logged on its own and does not hide the
                                    ' version report.
                                    If mbCompPerfOnly Then
                                        '  capture .net framework version
                                        Try
                                            GetDotNetFrameworkVersions()

                                            Try
                                                calculateCompanyMetrics()
                                            Catch ex As Exception
                                                UpdateStatusWindow("Error during calculate Company Metrics: " & ex.Message, ForceWrite:=True)
                                            End Try

                                        Catch ex As Exception
                                            UpdateStatusWindow("Error when getting dot net framework version: " & ex.Message, ForceWrite:=True)
                                        End Try

                                    Else
                                        ' Full daily run. Each step sits in its own Try, so one
                                        ' failure is logged and the remaining steps continue. The
                                        ' flag is cleared after the last step or by the outer
                                        ' Catch.
                                        If mbDailyTasks = False Then
                                            mbDailyTasks = True

                                            ' Sync cc credit card statement
                                            Try
                                                SyncCCStatements()
                                            Catch ex As Exception
                                                UpdateStatusWindow("Error during SyncCCStatements: " & ex.Message, ForceWrite:=True)
                                            End Try

                                            ' Pr. 25002 - Ensure SafeWebDavFileNames
                                            Try
                                                EnsureWebDavSafeNames()
                                            Catch ex As Exception
                                                UpdateStatusWindow("Error during EnsureWebDavSafeNames: " & ex.Message, ForceWrite:=True)
                                            End Try

                                            ' Pr. 25819 - field ignore non-expired tokens 
                                            Try
                                                RefreshBoxTokens(msConn)
                                            Catch ex As Exception
                                                UpdateStatusWindow("Error during RefreshBoxTokens: " & ex.Message, ForceWrite:=True)
                                            End Try

                                            Try
                                                vPaymentProcess()
                                            Catch ex As Exception
                                                UpdateStatusWindow("Error during vPaymentReport: " & ex.Message, ForceWrite:=True)
                                            End Try

                                            Try
                                                GenerateRecurringTransactions()
                                            Catch ex As Exception
                                                UpdateStatusWindow("Error during Recurring Transactions: " & ex.Message, ForceWrite:=True)
                                            End Try

                                            ' Purge procedure on a fresh DAL with CommandTimeOut
                                            ' 1800, like the other heavy daily procedures below.
                                            Try
                                                Dim oDAL As New DAL(msConn)
                                                oDAL.CommandTimeOut = 1800
                                                oDAL.RemoveParameters()
                                                oDAL.ExecNonQuery("spCMPurge")
                                                oDAL = Nothing
                                            Catch ex As Exception
                                                UpdateStatusWindow("Error during Purging: " & ex.Message, ForceWrite:=True)
                                            End Try

                                            ' Pr. 25959 - clearout older than 30 days OR sent (by we, not previous process)
                                            Try
                                                cleanOldScheduledReports()
                                            Catch ex As Exception
                                                UpdateStatusWindow("Error during clean Old Scheduled Reports: " & ex.Message,
                                                                   ForceWrite:=True)
                                            End Try

                                            ' check and send any reports that haven't been sent
                                            Try
                                                sendNotSentScheduledReports()
                                            Catch ex As Exception
                                                UpdateStatusWindow("Error during sending Not Sent Scheduled Reports: " &
                                                                   ex.Message, ForceWrite:=True)
                                            End Try


                                            ' run company metrics calc
                                            Try
                                                calculateCompanyMetrics()
                                            Catch ex As Exception
                                                UpdateStatusWindow("Error during calculate Company Metrics: " & ex.Message,
                                                                   ForceWrite:=True)
                                            End Try

                                            ' validate LL project tasks at system level - if LL
                                            Try
                                                ValidateLLProjects(msConn, objSettings.loggingActive)
                                            Catch ex As Exception
                                                UpdateStatusWindow("Error during LL Project Validation: " & ex.Message, ForceWrite:=True)
                                            End Try

                                            '  capture .net framework version
                                            Try
                                                GetDotNetFrameworkVersions()
                                            Catch ex As Exception
                                                UpdateStatusWindow("Error when getting dot net framework version: " & ex.Message, ForceWrite:=True)
                                            End Try


                                            ' Next daily run: a valid time moves one day later, so
                                            ' 05:00 today becomes 05:00 tomorrow and the hour of
                                            ' day is kept. Otherwise the next run is set to 05:00
                                            ' on the next calendar day. This happens before the
                                            ' config save, so the in-memory time advances even
                                            ' when saving fails.
                                            If IsDate(objSettings.AutoDailyTasksTime) Then
                                                objSettings.AutoDailyTasksTime = objSettings.AutoDailyTasksTime.AddDays(1.0)
                                            Else
                                                objSettings.AutoDailyTasksTime = Now.AddDays(1).Date.AddHours(5)
                                            End If

                                            ' The new time is written to the site's entry, matched
                                            ' by SiteID, in the configuration file. Nothing is
                                            ' saved when LoadConfig returns False, and a failed
                                            ' SaveConfig is only logged.
                                            moConfigMgr = New ConfigMgr(AppDomain.CurrentDomain.SetupInformation.ApplicationBase)
                                            If Not IsNothing(moConfigMgr) Then
                                                ' Pr. 27413  - Update Web.config with daily tasks time
                                                If moConfigMgr.LoadConfig() Then
                                                    Dim oSiteConfig As Config = moConfigMgr.GetSiteConfig(objSettings.SiteID)
                                                    oSiteConfig.AutoDailyTasksTime = objSettings.AutoDailyTasksTime

                                                    If moConfigMgr.SaveConfig(False, False, True) Then
                                                        UpdateStatusWindow("Saving XML file completed.")
                                                    Else
                                                        UpdateStatusWindow("An error occurred while saving the XML file.")
                                                    End If
                                                    oSiteConfig = Nothing
                                                End If

                                            End If
                                            moConfigMgr = Nothing

                                            Try
                                                Dim oFunctions As New Functions(msConn)
                                                ' Project rollup on a new Functions object;
                                                ' ProjectRollupTranType.All selects every
                                                ' transaction type.
                                                oFunctions.ProjectRollup(-1, "", Functions.ProjectRollupTranType.All, 1, 1, 1, 1, 0, 0)
                                            Catch ex As Exception
                                                UpdateStatusWindow("Error during Project Rollup: " & ex.Message, ForceWrite:=True)
                                            End Try

                                            ' The following four stored procedures each run on
                                            ' their own DAL with CommandTimeOut 1800, in order:
                                            ' daily project metrics, burn chart rollup, then the
                                            ' daily loads of the time and campaign rollup queues.
                                            ' Each failure is logged and the next still runs.
                                            Try
                                                Dim oRollupDAL As New DAL(msConn)
                                                oRollupDAL.CommandTimeOut = 1800
                                                oRollupDAL.RemoveParameters()
                                                oRollupDAL.ExecNonQuery("sptProjectRollupDailyMetrics")
                                                oRollupDAL = Nothing

                                            Catch ex As Exception
                                                UpdateStatusWindow("Error during metrics Rollup: " & ex.Message, ForceWrite:=True)
                                            End Try

                                            Try
                                                UpdateStatusWindow("Beginning Burn Chart rollup", ForceWrite:=True)
                                                Dim oRollupDAL As New DAL(msConn)
                                                oRollupDAL.CommandTimeOut = 1800
                                                oRollupDAL.RemoveParameters()
                                                oRollupDAL.ExecNonQuery("spBurnChartRollup")
                                                oRollupDAL = Nothing
                                                UpdateStatusWindow("Burn Chart rollup completed", ForceWrite:=True)
                                            Catch ex As Exception
                                                UpdateStatusWindow("Error during Burn Chart Rollup: " & ex.Message, ForceWrite:=True)
                                            End Try

                                            Try
                                                UpdateStatusWindow("Beginning Time Rollup Queue daily load", ForceWrite:=True)
                                                Dim oDAL As New DAL(msConn)
                                                oDAL.CommandTimeOut = 1800
                                                oDAL.RemoveParameters()
                                                oDAL.ExecNonQuery("sptTimeRollupQueueUpdate")
                                                oDAL = Nothing
                                                UpdateStatusWindow("Time Rollup Queue daily load completed", ForceWrite:=True)
                                            Catch ex As Exception
                                                UpdateStatusWindow("Error during Time Rollup Queue daily load: " & ex.Message, ForceWrite:=True)
                                            End Try

                                            Try
                                                UpdateStatusWindow("Beginning Campaign Rollup Queue daily load", ForceWrite:=True)
                                                Dim oDAL As New DAL(msConn)
                                                oDAL.CommandTimeOut = 1800
                                                oDAL.RemoveParameters()
                                                oDAL.ExecNonQuery("sptCampaignRollupQueueUpdate")
                                                oDAL = Nothing
                                                UpdateStatusWindow("Campaign Rollup Queue daily load completed", ForceWrite:=True)
                                            Catch ex As Exception
                                                UpdateStatusWindow("Error during Campaign Rollup Queue daily load: " & ex.Message, ForceWrite:=True)
                                            End Try

                                            ' Currency rates are fetched from the admin site by
                                            ' CurrencyRates, which is given the time-zone table.
                                            Try
                                                UpdateStatusWindow("Beginning GetCurrencyRates", ForceWrite:=True)
                                                GetCurrencyRates()
                                                UpdateStatusWindow("Completed GetCurrencyRates", ForceWrite:=True)
                                            Catch ex As Exception
                                                UpdateStatusWindow("Error during GetCurrencyRates: " & ex.Message, ForceWrite:=True)
                                            End Try


                                            Try
                                                ' The daily usage and user upload. The same routine
                                                ' is the only work of ScheduleUpdate in a usage-only
                                                ' Testing run.
                                                updateUsage(msConn)
                                            Catch ex As Exception
                                                UpdateStatusWindow("Error during Usage Update: " & ex.Message, ForceWrite:=True)
                                            End Try

                                            ' placed process for updating planned time projects and their date columns
                                            Try
                                                ProcessProjectValidationPRIVEBEX()
                                            Catch ex As Exception
                                                UpdateStatusWindow("Error during PRIVEBEX project task validation: " & ex.Message, ForceWrite:=True)
                                            End Try

                                            Try
                                                ProcessPlannngProjects()
                                            Catch ex As Exception
                                                UpdateStatusWindow("Error Processing Planning Projects" & ex.Message, ForceWrite:=True)
                                            End Try

                                            mbDailyTasks = False
                                        End If
                                    End If
                                Catch ex As Exception
                                    UpdateStatusWindow("Error During Daily Tasks: " & ex.Message, ForceWrite:=True)
                                    mbDailyTasks = False
                                End Try
                            End If

                        ' Runs only on the site whose SiteID is APP4 in any letter case. On other
                        ' sites this branch does nothing each cycle.
                        Case enService.ArcManager
                            Try
                                If objSettings.SiteID.ToUpper = "APP4" Then
                                    UpdateStatusWindow("Processing Daily Files")
                                    Dim oArcMgr As New ArcManager(msConn)
                                    oArcMgr.process(objSettings)
                                End If
                            Catch ex As Exception
                                UpdateStatusWindow("Error while running Kestrel Arc Manager: " & ex.Message, ForceWrite:=True)
                            End Try
                        ' Five queue jobs run in order (webhooks, blockout cache, reminder cache,
                        ' calendar pulls, cross-project predecessors), then the open to-do rollup.
                        ' Webhooks and the to-do rollup have their own Try. An exception from the
                        ' middle jobs jumps to the outer Catch and skips the later ones. The
                        ' Finally clears the flags after each pass, so they only keep an
                        ' overlapping tick out while a pass is running.
                        Case enService.ApiWebHooks

                            ' Team request at end since flagging.
                            Try
                                If mbApiWebHooks = False Then
                                    Try
                                        mbApiWebHooks = True
                                        UpdateStatusWindow("ApiWebHooks")
                                        Dim oApiWebHooks As New ApiWebHooks(msConn)
                                        oApiWebHooks.process(objSettings)
                                        UpdateStatusWindow("ApiWebHooks Complete")
                                    Catch ex As Exception
                                        UpdateStatusWindow("Error processing API WebHooks", ForceWrite:=True)
                                    End Try
                                End If

                                'Pr. 28052
                                If mbBlockoutCache = False Then
                                    ' Blockout cache, reminder cache, calendar pulls and
                                    ' cross-project predecessors each set their flag here. None is
                                    ' cleared inside the block, so the Finally below is what
                                    ' releases them.
                                    mbBlockoutCache = True
                                    UpdateStatusWindow("BlockoutCache")
                                    ProcessBlockoutCache()
                                    UpdateStatusWindow("BlockoutCache Complete")
                                End If

                                If mbReminderCache = False Then


                                    ' changed to always buidl for login, not for next day

                                    mbReminderCache = True
                                    UpdateStatusWindow("ReminderCache")
                                    ProcessReminderCache()
                                    UpdateStatusWindow("ReminderCache Complete")

                                End If

                                'S55223
                                If mbPullCalendars = False Then
                                    mbPullCalendars = True
                                    UpdateStatusWindow("PullCalendars")
                                    ProcessPullCalendars()
                                    UpdateStatusWindow("PullCalendars Complete")
                                End If

                                ' added periodic pull check for cross-project
                                If mbCrossProjectPreds = False Then
                                    mbCrossProjectPreds = True
                                    UpdateStatusWindow("CrossProjectPreds")
                                    ProcessCrossProjectPredsQueue()
                                    UpdateStatusWindow("CrossProjectPreds Complete")
                                End If


                                ' added here because activated as a separate service, stoperator has been cancelled since 12/2021, API rollups not necessary.
                                UpdateStatusWindow("Rollup Open To Dos")
                                Try
                                    Dim oDAL As New DAL(msConn)
                                    oDAL.RemoveParameters()
                                    ' spRollupOpenToDos returns rows with ProjectKey and
                                    ' CompanyKey. For each row with a positive project key, a
                                    ' real-time notification named projects.openToDoRollup is sent
                                    ' through the public site for that company. A null ProjectKey
                                    ' becomes 0, and that row is skipped.
                                    Dim dt As DataTable = oDAL.ExecuteDataTable("spRollupOpenToDos")

                                    If Not dt Is Nothing Then
                                        Dim oPackage As com.TheSilentGroup.Fluorine.ASObject
                                        Dim companyKey As Long
                                        For Each dr As DataRow In dt.Rows
                                            oPackage = New com.TheSilentGroup.Fluorine.ASObject()
                                            oPackage("projectKey") = u.OverrideNull(dr("ProjectKey"), 0)
                                            companyKey = u.OverrideNull(dr("CompanyKey"), 0)
                                            If oPackage("projectKey") > 0 Then
                                                u.realTimeNotification(objSettings.WebPublicSiteAddress, objSettings.SiteID, companyKey, "projects.openToDoRollup", oPackage, 0)
                                            End If
                                        Next
                                    End If
                                Catch ex As Exception
                                    UpdateStatusWindow("Error running Open To Do Rollup: " & ex.Message)
                                End Try
                                UpdateStatusWindow("Rollup Open To Dos Complete")

                            Catch ex As Exception

                                UpdateStatusWindow("In API WebHooks service", ForceWrite:=True)
                            Finally
                                mbApiWebHooks = False
                                mbCrossProjectPreds = False

                                mbBlockoutCache = False
                                mbPullCalendars = False
                                mbReminderCache = False

                                'S55223
                                mbCampaignRollup = False
                            End Try
                        Case enService.SMTP
                            ' S52170:  Added
                            Try
                                ' The count query finds active companies with no owner company and
                                ' a non-blank SMTPServer preference; ISNULL(...,'') > '' holds
                                ' only for a non-empty value. SendSMTP runs only when at least one
                                ' such company exists. The flag is cleared in Finally on every
                                ' path.
                                If mbSMTP = False Then
                                    mbSMTP = True

                                    Dim sSQL As String = ""
                                    Dim oDAL As New DAL(msConn)
                                    sSQL = "select count(p.CompanyKey) as SMTPCount "
                                    sSQL &= "from tPreference p (nolock) "
                                    sSQL &= "inner join tCompany c (nolock) on p.CompanyKey = c.CompanyKey "
                                    sSQL &= "where c.OwnerCompanyKey is null "
                                    sSQL &= "and c.Active = 1 "
                                    sSQL &= "and ISNULL(p.SMTPServer, '') > ''"

                                    Dim dr As DataRow = oDAL.ExecuteDataRow(CommandType.Text, sSQL)
                                    If u.OverrideBlank(dr("SMTPCount"), 0) > 0 Then
                                        UpdateStatusWindow("SendSMTP")
                                        Dim oSendSMTP As New SendSMTP(msConn)
                                        oSendSMTP.process(objSettings)
                                    Else
                                        UpdateStatusWindow("No SMTP setup")
                                    End If
                                End If
                            Catch ex As Exception
                                UpdateStatusWindow("While processing SendSMTP", ForceWrite:=True)
                            Finally
                                mbSMTP = False
                            End Try
                        Case enService.ProcessBase64Attachments
                            Try
                                UpdateStatusWindow("Processing Base64 Attachments")
                                ProcessBase64Attachments()
                            Catch ex As Exception
                                UpdateStatusWindow("Error Processing Base64 Attachments", ForceWrite:=True)
                            End Try

                        Case enService.ProcessReviewDeliverableAttachments
                            Try
                                UpdateStatusWindow("Processing Base64 Review Deliverable Attachments")
                                ProcessBase64ReviewDeliverableAttachments()
                            Catch ex As Exception
                                UpdateStatusWindow("Error Processing Base64 Review Deliverable Attachments", ForceWrite:=True)
                            End Try

                    End Select
                End If
                ' The waiting message is logged only when a site ID is configured.
                If u.OverrideNull(objSettings.SiteID).Length > 0 Then
                    UpdateStatusWindow("Waiting for Next Processing Cycle " & Now.ToShortTimeString)
                End If
            End If
        Catch ex As Exception
            UpdateStatusWindow(ex.Message & ex.StackTrace, ForceWrite:=True)
        End Try
    End Sub

    Public Sub GetCurrencyRates()

        Dim oCurrencyRates As New CurrencyRates(msConn, objSettings, tzs)
        oCurrencyRates.GetRatesFromAdminSite()

    End Sub

    ' Sync cc credit card statement
    Public Sub SyncCCStatements()
        ' The credit-card helper gets the site's SMTP settings, with port 25 and SSL mode 0 when
        ' they are unset. Statements are downloaded first; if that throws, the stored procedure
        ' that records each account's last transaction date does not run.
        Dim oCC As New CreditCard(msConn, moCompanySettings, objSettings)
        oCC.SMTPServer = u.OverrideNull(objSettings.SMTPServer)
        oCC.SMTPUserID = u.OverrideNull(objSettings.SMTPUserID)
        oCC.SMTPPassword = u.OverrideNull(objSettings.SMTPPassword)
        oCC.SMTPAuthMethod = u.OverrideNull(objSettings.SMTPAuthMethod)
        oCC.SMTPPort = u.OverrideNull(objSettings.SMTPPort, 25)
        oCC.SMTPSSL = u.OverrideNull(objSettings.SMTPSSL, 0)

        'Call CC on Plaid to get Download
        oCC.GetCCStatementsPlaid()

        'This needs to be called to set the LastTransactionDate in tPlaidAccount table each night
        Dim dal As New DAL(msConn)
        dal.RemoveParameters()
        dal.ExecNonQuery("sptPlaidAccountLastTransactionDateUpdate")

    End Sub

    ''' <summary>
    ''' Reports the machine's .NET Framework, SQL Server and web DLL versions to the company
    ''' performance endpoint. The action XML is encrypted with u.Encrypt and wrapped in a request
    ''' whose authentication element carries an encrypted key, the same request shape updateUsage
    ''' uses. Nothing is posted when no framework version is found. The response is not read, and
    ''' any error is logged rather than thrown.
    ''' </summary>
    Public Sub GetDotNetFrameworkVersions()
        Try
            Dim frameworkVersions As New DotNetFrameworkVersion()
            Dim sRequest, sAction, sResponse As String


            Dim sEncryptedAuthentication As String = u.Encrypt("COMPANY_PERFORMANCE_AUTH_KEY", True)
            Dim sCompanyPerformanceAddress As String = "https://admin.vendor.example/companyPerformance.aspx"
            Dim oXML As New XmlDocument
            Dim siteId As String = objSettings.SiteID

            Dim DAL As New DAL(msConn)
            Dim frameworkStr As String = frameworkVersions.versionCheck()
            Dim sqlServerVersion As String = frameworkVersions.GetSQLServerVersion(DAL)
            Dim dllVersionStr As String = frameworkVersions.GetDllVersions(objSettings.WebPath)

            If frameworkStr.Length > 0 Then

                sAction = u.Encrypt("<action>UpdateDotNetFrameworkVersion</action>" &
                                              "<frameworkVersion>" & frameworkStr & "</frameworkVersion>" &
                                              "<sqlVersion>" & sqlServerVersion & "</sqlVersion>" &
                                              "<dllVersions>" & dllVersionStr & "</dllVersions>" &
                                              "<siteID>" & siteId & "</siteID>", True)
                sRequest = "<request><authentication>" & sEncryptedAuthentication & "</authentication>" &
                                   "<data>" & sAction & "</data></request>"

                sResponse = u.httpPostXML(sCompanyPerformanceAddress, sRequest, 180000, "POST", "application/xml", Nothing)

            End If

        Catch ex As Exception
            UpdateStatusWindow(ex.Message & ex.StackTrace, ForceWrite:=True)
        End Try
    End Sub

    ' Pr. 26304 -  Update the scheduled reports that are more than 30 days old and "Sent"
    Public Sub cleanOldScheduledReports()

        ' The Calendar helper gets the site and time-zone data; FilePath goes through
        ' OverrideBlank when the setting is blank.
        Dim oCal As New Calendar(msConn, moCompanySettings, objSettings, tzs, tzLocal)
        oCal.FilePath = u.OverrideBlank(objSettings.FilePath)

        Try

            ' The current UTC time is formatted, parsed, cut to its short date string and
            ' converted back to a Date. The cut-off is therefore midnight of today's UTC date:
            ' 23:30 UTC still gives that same day. The thread culture set in ProcessTasks keeps
            ' the string round-trip consistent.
            Dim currDate As Date = u.ParseStringToDate(Format(Now.ToUniversalTime, "MM/dd/yyyy hh:mm tt"), CultureIndex:=1033).ToShortDateString
            oCal.RemoveOldScheduledReports(currDate)

        Catch ex As Exception
            UpdateStatusWindow(ex.Message & ex.StackTrace, ForceWrite:=True)

        Finally
            oCal = Nothing
        End Try

    End Sub

    Public Sub sendNotSentScheduledReports()
        Dim oCal As New Calendar(msConn, moCompanySettings, objSettings, tzs, tzLocal)

        Try

            ' Same UTC-date cut-off as cleanOldScheduledReports, passed to the calendar helper's
            ' SendNotSentScheduledReports. Errors are logged here.
            Dim currDate As Date = u.ParseStringToDate(Format(Now.ToUniversalTime, "MM/dd/yyyy hh:mm tt"), CultureIndex:=1033).ToShortDateString
            oCal.SendNotSentScheduledReports(currDate)

        Catch ex As Exception
            UpdateStatusWindow(ex.Message & ex.StackTrace, ForceWrite:=True)

        Finally
            oCal = Nothing
        End Try


    End Sub

    ''' <summary>
    ''' Runs sptCompanyMetricsUpdate with CommandTimeOut 1800. Exceptions reach the caller, which
    ''' logs them.
    ''' </summary>
    Public Sub calculateCompanyMetrics()
        Dim DAL As New DAL(msConn)
        DAL.CommandTimeOut = 1800
        DAL.RemoveParameters()
        DAL.ExecNonQuery("sptCompanyMetricsUpdate")
        DAL = Nothing
    End Sub

    ' daily task to check and process LL validations if client is LL
    Public Sub ValidateLLProjects(conn As String, loggingActive As Boolean)
        ' Builds the validator with the given connection and logging switch and runs its task
        ' validation. Exceptions are left to the caller.
        Dim oValidationLL As New ProjectValidationPRIVEBEX(conn, loggingActive)
        oValidationLL.ValidateProjectTasks()
    End Sub

    ' Pr. 25819 - Update Box Tokens from tWebDavServer
    Private Sub RefreshBoxTokens(conn As String)
        ' Selects WebDav servers of Type 1 linked through tPreference to unlocked, active
        ' companies, with the database's UTC time as ServerDate. A row with a refresh token is
        ' renewed through the webdav service when the token date is more than five days before
        ' ServerDate. A token dated the 1st refreshes on the 7th (difference 6) but waits on the
        ' 6th (difference 5). Using the database clock makes the age independent of this machine's
        ' clock. A failed call is ignored, so the other rows still run.
        Dim DAL As DAL = New DAL(conn)
        Dim sQuery As String = "SELECT *, GETUTCDATE() AS ServerDate FROM tWebDavServer wd (nolock) "
        sQuery &= "INNER JOIN tPreference p (nolock) ON wd.WebDavServerKey = p.WebDavServerKey "
        sQuery &= "INNER Join tCompany c (nolock) ON p.CompanyKey = c.CompanyKey "
        sQuery &= "WHERE wd.Type = 1 AND c.Locked = 0 AND c.Active = 1"
        Dim dv As DataView = DAL.ExecuteDataView(CommandType.Text, sQuery)

        If DAL.Populated Then
            For Each drv As DataRowView In dv
                If u.OverrideNull(drv("RefreshToken")).Length > 0 Then
                    If DateDiff(DateInterval.Day, CDate(drv("RefreshTokenDate")), CDate(drv("ServerDate"))) > 5 Then
                        Dim paramTable As New Hashtable()
                        paramTable.Add("webDavServerKey", u.OverrideNull(drv("WebDavServerKey"), 0))

                        Try
                            callDORLEMEXWebDavService("getBoxAccessCode", u.OverrideNull(drv("CompanyKey"), 0), paramTable)

                        Catch ex As Exception
                            ' Do nothing
                        End Try
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Builds a GET URL on the public site from the method name and an encrypted auth token for the
    ''' company, then appends each table entry as &amp;key=value without encoding, in Hashtable
    ''' order. For method getBoxAccessCode and webDavServerKey 12, the tail is
    ''' ?m=getBoxAccessCode&amp;a=&lt;token&gt;&amp;webDavServerKey=12. The response is returned
    ''' through OverrideBlank.
    ''' </summary>
    Private Function callDORLEMEXWebDavService(method As String, companyKey As Long, parms As Hashtable) As String
        Dim oFunctions As New Functions
        Dim url As String = u.EndsWith(objSettings.WebPublicSiteAddress, "/") & "services/webdav.aspx?m=" & method _
            & "&a=" & u.getEncryptedAuthToken(0, companyKey, 5, "")

        For Each param As Object In parms
            Dim op As DictionaryEntry = param
            url &= "&" & op.Key & "=" & op.Value
        Next

        Return u.OverrideBlank(HTTPService.Send(url, "", HTTPService.HTTPMethod.HTTP_GET, "", "", False, "", "", False, True, True, True))
    End Function

    ''' <summary>
    ''' Not used by any branch of ProcessTasks. It measures WebDav storage under WebDavFilePath.
    ''' </summary>
    Public Sub GetWebDavSize()
        Dim oWebDavSize As New WebDavSize(msConn, objSettings.WebDavFilePath)
        oWebDavSize.getWebDavSize()
    End Sub

    ''' <summary>
    ''' Runs payment processing with argument False. Exceptions go to the daily-tasks caller, which
    ''' logs them.
    ''' </summary>
    Public Sub vPaymentProcess()
        Dim oPayments As New vPayment(msConn)
        oPayments.process(False)
    End Sub

    ' Pr. 25002 Ensure Unique file_names in tWebDav for WebDav safety
    Public Sub EnsureWebDavSafeNames()

        Dim DAL As DAL = New DAL(msConn)
        DAL.RemoveParameters()
        DAL.ExecNonQuery("spEnsureSafeWebDavNames")
    End Sub

    Public Sub ReverseEntries()
        ' Journal entry reversal, using the current logging switch.
        Dim oEntries As New JournalEntry(msConn, objSettings.loggingActive)
        oEntries.ReverseEntries()
    End Sub
    Public Sub EmailMarketing()
        Dim oEmailMarketing As New EmailMarketing(msConn, moCompanySettings, objSettings)
        oEmailMarketing.sync()
    End Sub

    ' this procedure is now run every day at 5am from the daily tasks service to update usage/company performance data. see ScheduleMgr for scheduled procedure called UpdateUsage
    ' the update updates all the data as well as the users and servers for a given machine every day. The updateUsage sub itself does the same procedure.
    Private Sub updateUsage(ByVal conn As String)
        ' Uploads usage data in two phases to the company performance endpoint. First it asks for
        ' the server key and the last usage date recorded there. If that date is before today, it
        ' builds one DataSet table per missing day and posts them with the key. Then it posts the
        ' full user list from sptUserGetTransfer. Any exception is logged and ends the routine.
        Dim DAL As New DAL(conn)
        Dim sRequest, sAction, sResponse As String
        Dim siteId As String = objSettings.SiteID

        Dim sEncryptedAuthentication As String = u.Encrypt("COMPANY_PERFORMANCE_AUTH_KEY", True, True)
        Dim sCompanyPerformanceAddress As String = "https://admin.vendor.example/companyPerformance.aspx"
        Dim UsageDate As String
        Dim oXML As New XmlDocument
        Dim sKey As String
        Try
            sAction = u.Encrypt("<action>CompanyUsageGetDate</action>" & _
                                "<siteID>" & siteId & "</siteID>", True, True)
            sRequest = "<request><authentication>" & sEncryptedAuthentication & "</authentication>" & _
                        "<data>" & sAction & "</data></request>"

            ' The reply is expected to hold response/sKey and response/usageDate. If either node
            ' is missing, UsageDate falls back to today, which skips the daily upload. An empty
            ' reply skips the whole first phase and leaves sKey unset for the user upload.
            sResponse = u.httpPostXML(sCompanyPerformanceAddress, sRequest, 180000, "POST", "application/x-www-form-urlencoded|application/xml", Nothing)
            If sResponse <> "" Then
                oXML.LoadXml(sResponse)

                Try
                    sKey = oXML.SelectSingleNode("response/sKey").InnerText
                    UsageDate = oXML.SelectSingleNode("response/usageDate").InnerText
                Catch e As Exception
                    UsageDate = Today.ToShortDateString
                End Try

                ' UsageDate is a string compared with a Date, converted in the thread culture.
                ' With a usage date three days back, the loop adds tables for that day, the next
                ' day and yesterday, three in all, each named Data_ plus its date. The loop stops
                ' when UsageDate reaches today.
                If UsageDate < Today Then
                    Dim oData As New DataSet
                    While UsageDate < Today
                        DAL.RemoveParameters()
                        DAL.AddParameter("@UsageDate", UsageDate)
                        Dim oDT As DataTable = DAL.ExecuteDataTable("spCompanyPerformanceDaily")
                        oDT.TableName = "Data_" & UsageDate
                        oData.Tables.Add(oDT.Copy)

                        ' Steps one day forward. The Date result is stored back in the string
                        ' variable, again through the thread culture.
                        UsageDate = CDate(UsageDate).AddDays(1)
                    End While

                    Dim oStringWriter As New StringWriter
                    oData.WriteXml(oStringWriter)

                    sAction = u.Encrypt("<action>CompanyUsageUpdate</action>" & _
                                        "<sKey>" & sKey & "</sKey>" & _
                                        "<usageData>" & oStringWriter.ToString & "</usageData>", True, True)
                    sRequest = "<request><authentication>" & sEncryptedAuthentication & "</authentication>" & _
                                       "<data>" & sAction & "</data></request>"

                    sResponse = u.httpPostXML(sCompanyPerformanceAddress, sRequest, 180000, "POST", "application/x-www-form-urlencoded|application/xml", Nothing)
                    If sResponse = "" Then UpdateStatusWindow("CompanyUsageUpdate response is empty", ForceWrite:=True)
                End If
            End If
            ' ***************************************************************************************
            Dim oDoc As New XmlDocument

            DAL.RemoveParameters()

            ' The user phase runs even when no usage days were sent. Each user row becomes a user
            ' element with profile, role, company and date fields, plus this server's key and site
            ' ID. Null values are replaced through OverrideNull with blanks or 0.
            Dim dv As DataView = DAL.ExecuteDataView("sptUserGetTransfer")

            Dim usersNode As XmlElement = oDoc.CreateElement("users")
            For Each drv As DataRowView In dv
                Dim userNode As XmlElement = oDoc.CreateElement("user")
                u.XMLAppendChild(oDoc, userNode, "firstName", u.OverrideNull(drv("FirstName")))
                u.XMLAppendChild(oDoc, userNode, "lastName", u.OverrideNull(drv("LastName")))
                u.XMLAppendChild(oDoc, userNode, "email", u.OverrideNull(drv("Email")))
                u.XMLAppendChild(oDoc, userNode, "userID", u.OverrideNull(drv("UserID")))
                u.XMLAppendChild(oDoc, userNode, "password", u.OverrideNull(drv("Password")))
                u.XMLAppendChild(oDoc, userNode, "administrator", u.OverrideNull(drv("Administrator"), 0))
                u.XMLAppendChild(oDoc, userNode, "phone", u.OverrideNull(drv("Phone")))
                u.XMLAppendChild(oDoc, userNode, "title", u.OverrideNull(drv("Title")))
                u.XMLAppendChild(oDoc, userNode, "active", u.OverrideNull(drv("Active"), 0))
                u.XMLAppendChild(oDoc, userNode, "userTimeZoneIndex", u.OverrideNull(drv("UserTimeZoneIndex"), 0))

                u.XMLAppendChild(oDoc, userNode, "userKey", drv("UserKey"))
                u.XMLAppendChild(oDoc, userNode, "serverKey", u.OverrideNull(sKey))
                u.XMLAppendChild(oDoc, userNode, "companyKey", u.OverrideNull(drv("CompanyKey")))
                u.XMLAppendChild(oDoc, userNode, "companyName", drv("CompanyName"), True)
                u.XMLAppendChild(oDoc, userNode, "companyTimeZoneIndex", u.OverrideNull(drv("CompanyTimeZoneIndex"), 0))
                u.XMLAppendChild(oDoc, userNode, "version", u.OverrideNull(drv("ProductVersion")))
                u.XMLAppendChild(oDoc, userNode, "securityGroupHeader", u.OverrideNull(drv("SecurityGroupHeader")))
                u.XMLAppendChild(oDoc, userNode, "updatedDate", u.OverrideNull(drv("DateUpdated")))
                u.XMLAppendChild(oDoc, userNode, "dateAdded", u.OverrideNull(drv("DateAdded")))
                u.XMLAppendChild(oDoc, userNode, "marketingRight", u.OverrideNull(drv("MarketingRight")))
                u.XMLAppendChild(oDoc, userNode, "siteID", siteId)
                u.XMLAppendChild(oDoc, userNode, "dateActivated", u.OverrideNull(drv("DateActivated")))
                u.XMLAppendChild(oDoc, userNode, "dateDeactivated", u.OverrideNull(drv("DateDeactivated")))
                u.XMLAppendChild(oDoc, userNode, "lastLogin", u.OverrideNull(drv("LastLogin")))
                u.XMLAppendChild(oDoc, userNode, "roleAccounting", u.OverrideNull(drv("RoleAccounting")))
                u.XMLAppendChild(oDoc, userNode, "roleMedia", u.OverrideNull(drv("RoleMedia")))
                u.XMLAppendChild(oDoc, userNode, "rolePurchasing", u.OverrideNull(drv("RolePurchasing")))
                u.XMLAppendChild(oDoc, userNode, "roleBilling", u.OverrideNull(drv("RoleBilling")))
                u.XMLAppendChild(oDoc, userNode, "roleTraffic", u.OverrideNull(drv("RoleTraffic")))
                u.XMLAppendChild(oDoc, userNode, "rolePM", u.OverrideNull(drv("RolePM")))
                u.XMLAppendChild(oDoc, userNode, "roleSales", u.OverrideNull(drv("RoleSales")))

                usersNode.AppendChild(userNode)
            Next
            oDoc.AppendChild(usersNode)

            sAction = u.Encrypt("<action>UpdateUsers</action>" &
                                "<userData>" & oDoc.OuterXml & "</userData>", True, True)
            sRequest = "<request><authentication>" & sEncryptedAuthentication & "</authentication>" & _
                        "<data>" & sAction & "</data></request>"

            sResponse = u.httpPostXML(sCompanyPerformanceAddress, sRequest, 180000, "POST", "application/x-www-form-urlencoded|application/xml", Nothing)

            If sResponse = "" Then UpdateStatusWindow("Done UserUpdate", ForceWrite:=True)


        Catch ex As Exception
            UpdateStatusWindow(ex.Message & ex.StackTrace, ForceWrite:=True)
            Exit Sub
        End Try


    End Sub

    ''' <summary>
    ''' The sync runs only when the engine reports its settings loaded. Errors are logged here, so
    ''' the GoogleSync branch in ProcessTasks normally clears its flag on the normal path.
    ''' </summary>
    Public Sub GoogleSync()
        Dim oSync As New GoogleSyncEngine(objSettings)
        Try
            If oSync.settingsLoaded = True Then
                oSync.synchronize(objSettings)
            End If

        Catch ex As Exception
            UpdateStatusWindow("GoogleSync Error: " & ex.Message & " " & ex.StackTrace, ForceWrite:=True)
        Finally
            oSync = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Deletes aged files under the web root: CommonFilePath on a web farm, WebPath otherwise,
    ''' skipping a set when its path is blank. Report files and their platinum copies use the
    ''' default timeframe, PDF thumbnails one week, then the report cache folders follow. It then
    ''' converts uploads under WebPath, prunes fixed log folders, and clears the temp download
    ''' folder named by the webdav service. Errors in the file part are logged and do not stop the
    ''' daily activity roll that follows.
    ''' </summary>
    Public Sub CleanupWebFiles()
        Try
            If objSettings.WebFarm Then
                If u.OverrideNull(objSettings.CommonFilePath).Length > 0 Then
                    Common.CleanupFiles(u.EndsWith(objSettings.CommonFilePath, "\") & "report_files\", Common.enCleanUpTimeFrame.DefaultTimeframe, True)
                    Common.CleanupFiles(u.EndsWith(objSettings.CommonFilePath, "\") & "platinum\report_files\", Common.enCleanUpTimeFrame.DefaultTimeframe, True)

                    ' removed wide reporting files
                    Common.CleanupFiles(u.EndsWith(objSettings.CommonFilePath, "\") & "pdf_thumbnails\", Common.enCleanUpTimeFrame.OneWeek, True)
                    Common.CleanupFiles(u.EndsWith(objSettings.CommonFilePath, "\") & "platinum\pdf_thumbnails\", Common.enCleanUpTimeFrame.OneWeek, True)
                End If
            Else
                If u.OverrideNull(objSettings.WebPath).Length > 0 Then
                    Common.CleanupFiles(u.EndsWith(objSettings.WebPath, "\") & "report_files\", Common.enCleanUpTimeFrame.DefaultTimeframe, True)
                    Common.CleanupFiles(u.EndsWith(objSettings.WebPath, "\") & "platinum\report_files\", Common.enCleanUpTimeFrame.DefaultTimeframe, True)

                    ' removed wide reporting files
                    Common.CleanupFiles(u.EndsWith(objSettings.WebPath, "\") & "pdf_thumbnails\", Common.enCleanUpTimeFrame.OneWeek, True)
                    Common.CleanupFiles(u.EndsWith(objSettings.WebPath, "\") & "platinum\pdf_thumbnails\", Common.enCleanUpTimeFrame.OneWeek, True)
                End If

            End If


            If objSettings.WebFarm Then
                If u.OverrideNull(objSettings.CommonFilePath).Length > 0 Then
                    Common.CleanupFiles(u.EndsWith(objSettings.CommonFilePath, "\") & "report_files\cache", Common.enCleanUpTimeFrame.DefaultTimeframe, True)
                    Common.CleanupFiles(u.EndsWith(objSettings.CommonFilePath, "\") & "platinum\report_files\cache", Common.enCleanUpTimeFrame.DefaultTimeframe, True)
                End If
            Else
                If u.OverrideNull(objSettings.WebPath).Length > 0 Then
                    Common.CleanupFiles(u.EndsWith(objSettings.WebPath, "\") & "report_files\cache", Common.enCleanUpTimeFrame.DefaultTimeframe, True)
                    Common.CleanupFiles(u.EndsWith(objSettings.WebPath, "\") & "platinum\report_files\cache", Common.enCleanUpTimeFrame.DefaultTimeframe, True)
                End If
            End If


            ' The upload conversion uses WebPath even on a web farm, and runs only when WebPath is
            ' set.
            If u.OverrideNull(objSettings.WebPath).Length > 0 Then Common.ConvertABCUpload(u.EndsWith(objSettings.WebPath, "\"))

            ' Implement clean up to dumps IIS logs, and metrics folders
            ' This clean up task will cascade to subfolders
            Common.CleanupFilesOlderThan("E:\dumps\", 30, True)
            Common.CleanupFilesOlderThan("E:\IISLogs\", 30, True)
            Common.CleanupFilesOlderThan("E:\Metrics\", 30, True)

            ' Temp download folder cleanup
            Dim sBoxDownloadFolder As String = callDORLEMEXWebDavService("getBoxDownloadPath")
            ' The parameterless overload returns an empty string on failure. Cleanup runs only
            ' when the returned folder exists.
            If u.FolderExists(sBoxDownloadFolder) Then
                Common.CleanupTempFiles(sBoxDownloadFolder, Common.enCleanUpTimeFrame.OneMonth)
            End If

        Catch ex As Exception
            UpdateStatusWindow("File Cleanup error: " & ex.Message & ex.StackTrace, ForceWrite:=True)
        Finally
            mbCleanupWebFiles = False
        End Try

        ' Add to Daily Tasks scheduled task at midnight

        If Not mbAutoRollActivities Then
            ' Runs once per calendar day. mdteLastActivityRoll is set to Today before the
            ' procedure runs, so a failed roll is logged and not retried until tomorrow. After a
            ' roll today, later calls find Today equal to mdteLastActivityRoll and skip; the first
            ' call after midnight passes.
            If Today > mdteLastActivityRoll Then  ' check if we haven't already rolled activities today
                Try
                    mbAutoRollActivities = True
                    mdteLastActivityRoll = Today

                    Dim oDAL As DAL = New DAL(msConn)
                    oDAL.RemoveParameters()
                    oDAL.AddParameter("@RollDate", mdteLastActivityRoll)
                    oDAL.ExecNonQuery("sptActivityAutoRoll")

                Catch ex As Exception
                    UpdateStatusWindow("Activity roll error: " & ex.Message & ex.StackTrace, ForceWrite:=True)
                Finally
                    mbAutoRollActivities = False
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Overload without parameters or auth token, used for the download path lookup. Unlike the
    ''' other overload, it logs its own failure to MessagesDeleteWebFiles.txt and returns an empty
    ''' string.
    ''' </summary>
    Private Function callDORLEMEXWebDavService(method As String) As String
        Try
            Dim oFunctions As New Functions
            Dim url As String = u.EndsWith(objSettings.WebPublicSiteAddress, "/") & "services/webdav.aspx?m=" & method
            Return u.OverrideBlank(HTTPService.Send(url, "", HTTPService.HTTPMethod.HTTP_GET, "", "", False, "", "", False, True, True, True))
        Catch ex As Exception
            LogMessage("     EXCEPTION callDORLEMEXWebDavService ERROR:  " & ex.Message, "MessagesDeleteWebFiles.txt")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Processes open imports one at a time. Each pass takes the first row of GetOpenImports, marks
    ''' it with status -1, runs the import, reports by email, then queries again; the loop ends when
    ''' GetOpenImports returns Nothing. Progress therefore depends on UpdateLog moving each import
    ''' out of the open set. A failure inside the inner blocks is logged and the loop continues; a
    ''' failure outside them ends the whole run.
    ''' </summary>
    Public Sub ImportFiles(ByVal sVal As String)
        Dim oImport As New Import(msConn, objSettings, tzs)
        Dim DA As DataView = oImport.GetOpenImports
        Dim oDV As DataRowView
        Dim s As String
        Dim EmailBody As String
        Try
            While Not IsNothing(DA)
                oDV = DA.Item(0)
                With oImport
                    .UpdateLog(oDV("ImportKey"), -1, "")
                    .CompanyKey = oDV("CompanyKey")
                    .UserKey = oDV("UserKey")
                    .Delimiter = oDV("Delimiter")
                    .StringQualifier = oDV("TextQualifier")
                    ' Import files sit in the imports folder under CommonFilePath on a web farm,
                    ' and under WebPath's dataexchange folder otherwise.
                    If objSettings.WebFarm Then
                        .FileName = u.EndsWith(objSettings.CommonFilePath, "\") & "imports\" & oDV("FileName")
                    Else
                        .FileName = u.EndsWith(objSettings.WebPath, "\") & "dataexchange\imports\" & oDV("FileName")
                    End If
                    Try
                        ' An exception from ImportFile records status 2 with the message and stack
                        ' trace. The reply email below is still attempted, using whatever error
                        ' counts the import left.
                        .ImportFile(oDV("ImportType"))
                    Catch ex As Exception
                        .UpdateLog(oDV("ImportKey"), 2, ex.Message & " " & ex.StackTrace)
                        UpdateStatusWindow(ex.Message & " " & ex.StackTrace, ForceWrite:=True)
                    End Try
                    Try
                        EmailBody = "Import " & ImportFileTypeName(oDV("ImportType")) & vbCrLf
                        s = u.OverrideNull(oDV("OriginalFileName"))
                        UpdateStatusWindow(s)
                        ' Drops the extension for the attachment name: report.final.csv gives
                        ' report.final. A name whose only dot is at position 0 is left unchanged.
                        If s.LastIndexOf(".") > 0 Then s = Mid(s, 1, s.LastIndexOf("."))
                        If Len(u.OverrideNull(objSettings.SMTPServer)) > 0 Then
                            Dim oEmail As New EmailV2(msConn, moCompanySettings, objSettings, oDV("CompanyKey"), oDV("UserKey"))
                            ' Success means no line errors, no file errors and passed validation,
                            ' which records status 3. Otherwise status 2 is written with the error
                            ' string. The body then explains file errors first, then a failed
                            ' validation, then a partial import.
                            If .LineErrorCount = 0 And .ErrorCount = 0 And .Validated = True Then
                                EmailBody &= "Your file was successfully imported"
                                .UpdateLog(oDV("ImportKey"), 3, "")
                            Else
                                .UpdateLog(oDV("ImportKey"), 2, u.OverrideBlank(.ErrorString))
                                If .ErrorCount > 0 Then
                                    EmailBody &= "The following errors were found when reading the " & u.OverrideNull(oDV("OriginalFileName")) & " file.<br>" & .ErrorString
                                Else
                                    If Not .Validated Then
                                        EmailBody &= "No data was imported. The file did not pass the inital data validation. " & _
                                        "<br>Attached is the your original data from " & u.OverrideNull(oDV("OriginalFileName")) & " that was not imported." & _
                                        "<br>You will find any error messages on the line where the error occurred." & _
                                        "<br>"
                                    Else
                                        EmailBody &= "All possible rows were imported. " & _
                                        "<br>Attached is the data from " & u.OverrideNull(oDV("OriginalFileName")) & " that was not imported. You will find any error messages on the line where the error occurred." & _
                                        "<br>"
                                    End If
                                End If
                                ' When the import kept its data table, its rows are attached as a
                                ' CSV named after the original file, built by WriteErrors.
                                If Not IsNothing(oImport.DataSource) Then
                                    Dim DT As DataTable = .DataSource
                                    UpdateStatusWindow("Data Table " & DT.Rows.Count & " File " & u.OverrideBlank(s, "Null Name"))
                                    oEmail.addDataAttachment(s & ".csv", WriteErrors(DT))
                                End If
                            End If
                            With oEmail
                                ' The reply goes only to a valid address on the import row. The
                                ' sender is the company's system address with a fixed fallback,
                                ' and the subject is localized.
                                If u.ValidateEMail(u.OverrideNull(oDV("Email"))) Then

                                    .addTo(oDV("Email"))
                                    UpdateStatusWindow("Sending Reply " & s & oDV("Email") & " " & EmailBody)
                                    .fromAddress = moCompanySettings.SystemEmail(u.OverrideNull(oDV("CompanyKey"), 0), "do-not-reply@vendor.example")

                                    Dim oPackage As New com.TheSilentGroup.Fluorine.ASObject
                                    oPackage("body") = EmailBody
                                    .subject = .localizeSubject("|0|File Import|", EmailV2.EmailType.Import)
                                    ' processEmailPage must return a positive value before
                                    ' sendMail is tried. Either failure is logged with the mail
                                    ' object's last error.
                                    If .processEmailPage(EmailV2.EmailType.Import, 0, Nothing, False, oPackage) > 0 Then

                                        If .sendMail() Then
                                            UpdateStatusWindow("Import Mail Sent" & u.OverrideNull(objSettings.SMTPServer))
                                        Else
                                            UpdateStatusWindow("Import Mail Failed:  Server:" & u.OverrideNull(objSettings.SMTPServer) & " Error: " & .lastError)
                                        End If
                                    Else
                                        UpdateStatusWindow("Import Mail Failed:  Server:" & u.OverrideNull(objSettings.SMTPServer) & " Error: " & .lastError)
                                    End If
                                Else
                                    UpdateStatusWindow("Not Sending Reply " & s & u.OverrideNull(oDV("Email"), "NULL EMAIL") & " " & EmailBody)
                                End If
                            End With
                        End If
                    Catch ex As Exception
                        UpdateStatusWindow(ex.Message & ex.StackTrace, ForceWrite:=True)
                    End Try
                End With
                DA = oImport.GetOpenImports
            End While
        Catch ex As Exception
            UpdateStatusWindow("Import Error: " & ex.Message & " " & ex.StackTrace, ForceWrite:=True)
        End Try
    End Sub
    ''' <summary>
    ''' Maps an import type to the label used in the reply email. A type not listed returns Nothing,
    ''' which concatenates as an empty string.
    ''' </summary>
    Private Function ImportFileTypeName(ByVal iImportType As ImportType) As String
        Select Case iImportType
            Case ImportType.BillingItems
                ImportFileTypeName = "Billing Items"
            Case ImportType.Calendar
                ImportFileTypeName = "Calendar Events"
            Case ImportType.Classes
                ImportFileTypeName = "Classes"
            Case ImportType.ClientPayments
                ImportFileTypeName = "Client Payments"
            Case ImportType.ContactHistory
                ImportFileTypeName = "Contact History"
            Case ImportType.Contacts
                ImportFileTypeName = "Contacts"
            Case ImportType.Departments
                ImportFileTypeName = "Departments"
            Case ImportType.Employees
                ImportFileTypeName = "Employees"
            Case ImportType.ExpenseReportItems
                ImportFileTypeName = "Expense Report Items"
            Case ImportType.ExpenseReports
                ImportFileTypeName = "Expense Reports"
            Case ImportType.GLAccounts
                ImportFileTypeName = "GL Accounts"
            Case ImportType.Invoices
                ImportFileTypeName = "Client Invoices"
            Case ImportType.JournalEntries
                ImportFileTypeName = "Journal Entries"
            Case ImportType.MiscProjectCosts
                ImportFileTypeName = "Misc Project Costs"
            Case ImportType.PaymentTerms
                ImportFileTypeName = "Payment Terms"
            Case ImportType.ProjectBillingStatus
                ImportFileTypeName = "Project Billing Status Codes"
            Case ImportType.ProjectChangeOrders
                ImportFileTypeName = "Project Change Orders"
            Case ImportType.ProjectCreativeBriefs
                ImportFileTypeName = "Project Creative Briefs"
            Case ImportType.ProjectEstimates
                ImportFileTypeName = "Project Estimates"
            Case ImportType.Projects
                ImportFileTypeName = "Projects"
            Case ImportType.ProjectStatus
                ImportFileTypeName = "Project Status Codes"
            Case ImportType.ProjectTasks
                ImportFileTypeName = "Project Tasks"
            Case ImportType.ProjectTypes
                ImportFileTypeName = "Project Types"
            Case ImportType.PurchaseItems
                ImportFileTypeName = "Purchase Items"
            Case ImportType.PurchaseOrders
                ImportFileTypeName = "Purchase Orders"
            Case ImportType.SalesTax
                ImportFileTypeName = "Sales Tax Codes"
            Case ImportType.Services
                ImportFileTypeName = "Services"
            Case ImportType.TimeSheets
                ImportFileTypeName = "Time Sheets"
            Case ImportType.VendorPayments
                ImportFileTypeName = "Vendor Payments"
            Case ImportType.Vouchers
                ImportFileTypeName = "Vendor Invoices"
        End Select
    End Function
    ''' <summary>
    ''' Builds a CSV in which every header and value is wrapped in double quotes and rows end with
    ''' CRLF. Columns A and B with one row 1, x give "A","B" then "1","x". u.ByteString turns the
    ''' text into bytes for the attachment.
    ''' </summary>
    Private Function WriteErrors(ByVal Data As DataTable) As Byte()
        Dim oSB As New Text.StringBuilder
        oSB.Append("""")
        Dim I As Integer
        Dim Ubound As Integer
        If Not IsNothing(Data) Then

            I = 0
            Ubound = Data.Columns.Count - 1
            For I = 0 To Ubound
                oSB.Append(Data.Columns.Item(I).ColumnName)
                If I < Ubound Then
                    oSB.Append(""",""")
                Else
                    oSB.Append("""")
                End If
            Next
            oSB.Append(vbCrLf)
            For Each oDR As DataRow In Data.Rows
                I = 0
                oSB.Append("""")
                For I = 0 To Ubound
                    oSB.Append(oDR(I))
                    If I < Ubound Then
                        oSB.Append("""" & "," & """")
                    Else
                        oSB.Append("""")
                    End If
                Next
                oSB.Append(vbCrLf)
            Next
        End If
        WriteErrors = u.ByteString(oSB.ToString)
    End Function
    ''' <summary>
    ''' Sends calendar reminders for the window from dteLastSend to the current UTC minute. With
    ''' entityKey above 0, only that entity is processed and art review reminders are skipped.
    ''' dteLastSend moves to the window end only when the send returns without error, so after a
    ''' failure the next tick covers the wider window from the old start. mbSendReminders stays True
    ''' throughout, so the Calendar branch skips overlapping ticks.
    ''' </summary>
    Public Sub SendReminders(Optional ByVal entityKey As Long = 0)
        Dim oCal As New Calendar(msConn, moCompanySettings, objSettings, tzs, tzLocal)
        If objSettings.CalendarRun Then
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(1033)
            System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(1033)
            oCal.SMTPServer = u.OverrideNull(objSettings.SMTPServer)
            oCal.SMTPUserID = u.OverrideNull(objSettings.SMTPUserID)
            oCal.SMTPPassword = u.OverrideNull(objSettings.SMTPPassword)
            oCal.SMTPAuthMethod = u.OverrideNull(objSettings.SMTPAuthMethod)
            oCal.SMTPPort = u.OverrideNull(objSettings.SMTPPort, 25)
            oCal.SMTPSSL = u.OverrideNull(objSettings.SMTPSSL, 0)
            oCal.PublicSiteAddress = u.OverrideNull(objSettings.WebPublicSiteAddress)
            Try
                mbSendReminders = True
                Dim dteReminderTime As Date = u.ParseStringToDate(Format(Now.ToUniversalTime, "MM/dd/yyyy hh:mm tt"), CultureIndex:=1033)
                If entityKey > 0 Then
                    oCal.sendReminders(dteLastSend, dteReminderTime, entityKey)
                Else
                    oCal.sendReminders(dteLastSend, dteReminderTime)

                    'Art Review Reminder
                    SendArtReviewReminders(dteReminderTime)
                End If
                dteLastSend = dteReminderTime
            Catch ex As Exception
                UpdateStatusWindow(ex.Message & ex.StackTrace, ForceWrite:=True)
            Finally
                oCal = Nothing
                mbSendReminders = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Uses dteLastSend as the window start. SendReminders calls this before advancing that field,
    ''' so art review reminders cover the same window as the calendar ones. Errors are logged here
    ''' and do not stop the caller.
    ''' </summary>
    Public Sub SendArtReviewReminders(ByVal ReminderTime As Date)
        Dim oArtReview As New ArtReview(msConn, moCompanySettings, objSettings, tzs)
        If objSettings.CalendarRun Then
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(1033)
            System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(1033)
            oArtReview.SMTPServer = u.OverrideNull(objSettings.SMTPServer)
            oArtReview.SMTPUserID = u.OverrideNull(objSettings.SMTPUserID)
            oArtReview.SMTPPassword = u.OverrideNull(objSettings.SMTPPassword)
            oArtReview.SMTPAuthMethod = u.OverrideNull(objSettings.SMTPAuthMethod)
            oArtReview.SMTPPort = u.OverrideNull(objSettings.SMTPPort, 25)
            oArtReview.SMTPSSL = u.OverrideNull(objSettings.SMTPSSL, 0)
            oArtReview.PublicSiteAddress = u.OverrideNull(objSettings.WebPublicSiteAddress)
            Try
                oArtReview.SendReminders(dteLastSend, ReminderTime)
            Catch ex As Exception
                UpdateStatusWindow(ex.Message & ex.StackTrace, ForceWrite:=True)
            Finally
                oArtReview = Nothing
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Converts activities, then user signatures. If the first conversion throws, the second is
    ''' skipped for this tick and the error is logged.
    ''' </summary>
    Public Sub ProcessBase64Attachments()
        Dim oConvert As New ConvertBase64Attachments(msConn, moCompanySettings, objSettings, tzs)
        oConvert.PublicSiteAddress = u.OverrideNull(objSettings.WebPublicSiteAddress)
        oConvert.FilePath = u.OverrideNull(objSettings.FilePath)
        Try
            oConvert.ConvertActivities()
            oConvert.ConvertUserSignatures()
        Catch ex As Exception
            UpdateStatusWindow(ex.Message & ex.StackTrace, ForceWrite:=True)
            Exit Sub
        Finally
            oConvert = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Converts only the deliverable image field; errors are logged and not rethrown.
    ''' </summary>
    Public Sub ProcessBase64ReviewDeliverableAttachments()
        Dim oConvert As New ConvertBase64Attachments(msConn, moCompanySettings, objSettings, tzs)
        oConvert.PublicSiteAddress = u.OverrideNull(objSettings.WebPublicSiteAddress)
        oConvert.FilePath = u.OverrideNull(objSettings.FilePath)
        Try
            oConvert.ConvertDeliverableImageField()
        Catch ex As Exception
            UpdateStatusWindow(ex.Message & ex.StackTrace, ForceWrite:=True)
            Exit Sub
        Finally
            oConvert = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Runs the notification loop with the site's SMTP settings, public address and site ID. Errors
    ''' from the loop are logged here, so the ProcessTasks branch only sees failures raised while
    ''' the helper is built.
    ''' </summary>
    Public Sub SendNotifications()
        Dim oNotify As New Notification(msConn, moCompanySettings, objSettings, tzs)
        oNotify.SMTPServer = u.OverrideNull(objSettings.SMTPServer)
        oNotify.SMTPUserID = u.OverrideNull(objSettings.SMTPUserID)
        oNotify.SMTPPassword = u.OverrideNull(objSettings.SMTPPassword)
        oNotify.SMTPAuthMethod = u.OverrideNull(objSettings.SMTPAuthMethod)
        oNotify.SMTPPort = u.OverrideNull(objSettings.SMTPPort, 25)
        oNotify.SMTPSSL = u.OverrideNull(objSettings.SMTPSSL, 0)
        oNotify.WebPublicSiteAddress = u.OverrideNull(objSettings.WebPublicSiteAddress)
        oNotify.SiteID = u.OverrideNull(objSettings.SiteID)
        Try


            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(1033)
            System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(1033)
            ' sending the mail from .Net 1.1 causes issues
            oNotify.MainLoop()
        Catch ex As Exception
            UpdateStatusWindow(ex.Message & ex.StackTrace, ForceWrite:=True)
            Exit Sub
        Finally
            oNotify = Nothing
            mbSendNotification = False
        End Try
    End Sub

    ' Recurring Splits
    Public Sub GenerateRecurringTransactions()
        ' Reuses the Notification helper, configured as in SendNotifications, to generate
        ' recurring transactions in the daily run. Errors are logged here.
        Dim oNotify As New Notification(msConn, moCompanySettings, objSettings, tzs)
        oNotify.SMTPServer = u.OverrideNull(objSettings.SMTPServer)
        oNotify.SMTPUserID = u.OverrideNull(objSettings.SMTPUserID)
        oNotify.SMTPPassword = u.OverrideNull(objSettings.SMTPPassword)
        oNotify.SMTPAuthMethod = u.OverrideNull(objSettings.SMTPAuthMethod)
        oNotify.SMTPPort = u.OverrideNull(objSettings.SMTPPort, 25)
        oNotify.SMTPSSL = u.OverrideNull(objSettings.SMTPSSL, 0)
        oNotify.SiteID = u.OverrideNull(objSettings.SiteID)
        oNotify.WebPublicSiteAddress = u.OverrideNull(objSettings.WebPublicSiteAddress)
        Try
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(1033)
            System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(1033)
            ' sending the mail from .Net 1.1 causes issues
            oNotify.GenerateRecurringTransactions()
        Catch ex As Exception
            UpdateStatusWindow(ex.Message & ex.StackTrace, ForceWrite:=True)
            Exit Sub
        Finally
            oNotify = Nothing
            mbSendNotification = False
        End Try
    End Sub

    ''' <summary>
    ''' Set once per instance, so web.config is read only on the first ReadEmails call. It is set
    ''' before reading, so a failed read is not retried and defaultWebDAVServer stays empty.
    ''' </summary>
    Private webDAVServerCheck As Boolean = False
    Private defaultWebDAVServer As String = ""

    ' May need to revert to def app DB in the future; this only applies to handling for DMS attachments in emails, but will force catch error if not available via webmail
    Public Sub ReadEmails()
        ' Finds the webdavserverurl key, in any case, among the add elements of the first
        ' appSettings section of web.config under WebPath, keeping the last match. The value is
        ' handed to DiaryEmails together with the site's SMTP settings and public address.
        If Not webDAVServerCheck Then
            Try
                webDAVServerCheck = True
                Dim oXML As New XmlDocument
                oXML.Load(u.EndsWith(objSettings.WebPath, "\") & "web.config")
                Dim oNode As XmlNode = oXML.GetElementsByTagName("appSettings").Item(0)
                Dim oNodes As XmlNodeList = oNode.ChildNodes
                For i As Integer = 0 To oNodes.Count
                    Dim onode2 As XmlNode = oNodes(i)
                    If Not onode2 Is Nothing Then

                        If onode2.Name = "add" Then
                            Dim sKey As String = u.XMLGetAttrValue(CType(onode2, XmlElement), "key")
                            If sKey.ToLower = "webdavserverurl" Then
                                defaultWebDAVServer = onode2.Attributes("value").Value
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception

            End Try
        End If


        Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(1033)
        Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(1033)
        Dim oDiaryEmails As New DiaryEmails(msConn, moCompanySettings, objSettings, defaultWebDAVServer, tzs)
        oDiaryEmails.SMTPServer = u.OverrideNull(objSettings.SMTPServer)
        oDiaryEmails.SMTPUserID = u.OverrideNull(objSettings.SMTPUserID)
        oDiaryEmails.SMTPPassword = u.OverrideNull(objSettings.SMTPPassword)
        oDiaryEmails.SMTPAuthMethod = u.OverrideNull(objSettings.SMTPAuthMethod)
        oDiaryEmails.SMTPPort = u.OverrideNull(objSettings.SMTPPort, 25)
        oDiaryEmails.SMTPSSL = u.OverrideNull(objSettings.SMTPSSL, 0)
        oDiaryEmails.PublicSiteAddress = u.OverrideNull(objSettings.WebPublicSiteAddress)
        Try

            ' Mail is read into objSettings.FilePath; errors are logged and not rethrown.
            oDiaryEmails.ReadEmails(objSettings.FilePath)

        Catch ex As Exception
            UpdateStatusWindow(ex.Message & ex.StackTrace, ForceWrite:=True)
            Exit Sub
        Finally
            oDiaryEmails = Nothing
            ' Cleared here, and by the caller's Catch when this throws before its Try.
            mbReadEmails = False
            UpdateStatusWindow("Set oDiaryEmails to Nothing")
        End Try


    End Sub
    ''' <summary>
    ''' Calls ScheduleAll(True) on timed runs and ScheduleAll(False) under Testing. Errors are
    ''' logged with the project key the scheduler was on. The busy flag is set at the start and
    ''' cleared in Finally on every path.
    ''' </summary>
    Private Sub UpdateSchedules(Optional ByVal testing As Boolean = False)

        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(1033)
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(1033)
        Dim oScheduler As New ScheduleMgr(msConn, objSettings, tzs)
        Try
            mbUpdateSchedules = True
            If testing Then
                oScheduler.ScheduleAll(False)
            Else
                oScheduler.ScheduleAll(True)
            End If
        Catch ex As Exception
            UpdateStatusWindow("Update Schedule Error in ScheduleAll. ProjectKey=" & oScheduler.mlProjectKey & ". " & ex.Message & ex.StackTrace, ForceWrite:=True)
        Finally
            oScheduler = Nothing
            mbUpdateSchedules = False

        End Try
    End Sub
    Private Sub CheckWebSite()
        If objSettings.ProcID.Length > 0 Then
            Dim sPostURL As String = u.EndsWith(objSettings.WebPublicSiteAddress, "/") & "sitetest.aspx?test=1&Site=" & objSettings.SiteName
            If Left(sPostURL, 7).ToLower <> "http://" And Left(sPostURL, 8).ToLower <> "https://" Then sPostURL = "http://" & sPostURL
            Dim s As String
            Dim oSMTP As SMTP
            Try
                Try

                    s = CStr(HTTPService.Send(sPostURL, "", HTTPService.HTTPMethod.HTTP_GET, "", "", False, "", "", False, True, True, True))
                Catch
                    s = CStr(HTTPService.Send(sPostURL, "", HTTPService.HTTPMethod.HTTP_GET, "", "", False, "", "", False, True, True, True)) 'Try Again

                End Try
                ' InStr returns 0 when the text is absent, so an empty reply also counts as a
                ' failure.
                If InStr(1, s, "Working") = 0 Then
                    UpdateStatusWindow("CheckWebSite is attempting to restart the server: " & objSettings.WebPublicSiteAddress, ForceWrite:=True, sendEmail:=True)

                    KillProcess()

                    If objSettings.NotifyEmail.Length > 0 Then
                        oSMTP = New SMTP(moCompanySettings.SystemEmail(0), False, objSettings.NonSSOPrefix, objSettings)
                        With oSMTP
                            .d = New DAL(msConn)
                            .SMTPServer = u.OverrideNull(objSettings.SMTPServer)
                            .SMTPUserID = u.OverrideNull(objSettings.SMTPUserID)
                            .SMTPPassword = u.OverrideNull(objSettings.SMTPPassword)
                            .SMTPAuthMethod = u.OverrideNull(objSettings.SMTPAuthMethod)
                            .SMTPPort = u.OverrideNull(objSettings.SMTPPort, 25)
                            .SMTPSSL = u.OverrideNull(objSettings.SMTPSSL, 0)
                            .Subject = objSettings.SiteName & " Worker Process Restarted"
                            .SetHTMLBody("<HTML><BODY>" & s & "</BODY></HTML>")
                            ' NotifyEmail holds either one plain address or, when it contains a
                            ' pipe, semicolon-separated entries. Each entry is split on the pipe,
                            ' and both parts are passed to AddTo.
                            If u.OverrideNull(objSettings.NotifyEmail, "").Contains("|") Then
                                For Each oMail As String In objSettings.NotifyEmail.Split(";")
                                    .AddTo(oMail.Split("|")(0), oMail.Split("|")(1))
                                Next
                            Else
                                .AddTo(objSettings.NotifyEmail)
                            End If
                            .FromAddress = "no-reply@vendor.example"
                            .FromName = "Check Website"
                            .SendMail(0)
                        End With
                        oSMTP = Nothing

                    End If
                Else
                    UpdateStatusWindow("Web Site Status: " & s)
                End If
            Catch ex As Exception
                UpdateStatusWindow(ex.Message & ex.StackTrace, ForceWrite:=True)
                If objSettings.ProcID.Length > 0 Then KillProcess()
                Exit Sub
            Finally
                mbCheckWebSite = False
                oSMTP = Nothing
            End Try


        End If
    End Sub

    ' moved in from ScheduleMgr to here so that can be called from multiple sources
    Public Sub ProcessBucketRecalc()
        ' Recalculates hour buckets for at most 50 task assignments flagged RecalcRequired, on
        ' scheduled tasks of active projects in unlocked companies, ordered by company. Rows
        ' beyond 50 wait for a later call. The ordering lets the per-company setup run once per
        ' company: rows for companies 7, 7, 9 set up 7 once, then 9. A failure on any row skips
        ' only that row.
        Dim oDAL As New DAL(msConn)
        oDAL.RemoveParameters()
        Dim oDT As DataTable = oDAL.ExecuteDataTable(CommandType.Text, "SELECT TOP 50 c.CompanyKey, tu.*, t.PlanStart, t.PlanComplete, t.PlanDuration, ISNULL(t.WorkAnyDay, 0) AS WorkAnyDay, p.ProjectKey, p.WorkSun, p.WorkMon, p.WorkTue, p.WorkWed, p.WorkThur, p.WorkFri FROM tTaskUser tu (NOLOCK) INNER JOIN tTask t (NOLOCK) ON tu.TaskKey = t.TaskKey INNER JOIN tProject p (NOLOCK) ON t.ProjectKey = p.ProjectKey INNER JOIN tCompany c (nolock) ON p.CompanyKey = c.CompanyKey AND c.Locked = 0 AND p.Active = 1 AND t.ScheduleTask = 1 AND tu.RecalcRequired = 1 ORDER BY CompanyKey")
        Dim lastCo As Long = -1
        Dim toDate As Date
        Dim tuh As TaskUserHour = Nothing
        Dim userKey As Long
        If oDT.Rows.Count > 0 Then
            For Each oRow In u.getArrayFromDataTable(oDT)

                Try
                    ' On a company change, the code reads the company's TimeZoneIndex (35 when
                    ' null) and takes today's date in that zone as defaultToday. It picks the
                    ' lowest-keyed active administrator as the acting user and builds a
                    ' TaskUserHour. If the company row is missing, tuh stays Nothing and that
                    ' company's rows are skipped.
                    If u.OverrideBlank(oRow("CompanyKey"), 0, "") <> lastCo Then
                        tuh = Nothing
                        lastCo = oRow("CompanyKey")

                        oDAL.RemoveParameters()
                        Dim ocDr As DataRow =
                                oDAL.ExecuteDataRow(CommandType.Text,
                                                    "SELECT TimeZoneIndex FROM tCompany (nolock) WHERE CompanyKey=" &
                                                    lastCo.ToString)
                        If ocDr IsNot Nothing Then
                            toDate =
                                u.ToLocalTime(Now.ToUniversalTime, u.OverrideNull(ocDr("TimeZoneIndex"), 35), tzs,
                                              organizerTimeZoneIndex:=-1).ToShortDateString

                            Try
                                Dim oadRow As DataRow =
                                        oDAL.ExecuteDataRow(CommandType.Text,
                                                            "SELECT MIN(UserKey) AS UserKey FROM tUser (nolock) WHERE CompanyKey=" &
                                                            lastCo & " AND Active = 1 AND Administrator = 1")
                                If oadRow IsNot Nothing Then
                                    userKey = u.OverrideNull(oadRow("UserKey"), 0)
                                End If
                            Catch
                                Continue For
                            End Try

                            ' TaskUserHour gets the connection string with Max Pool Size=1000
                            ' appended.
                            tuh = New TaskUserHour("TaskManager-ScheduleMgr", lastCo, userKey, tzs,
                                                   msConn & ";Max Pool Size=1000;", objSettings)

                        End If
                    End If
                    If Not tuh Is Nothing Then
                        ' Each row is loaded with actual hours and the company's local date before
                        ' its bucket is recalculated between PlanStart and PlanComplete; a blank
                        ' duration is read as 0.
                        TaskUserHour.loadForAssignment(oRow, includeActualHours:=True, defaultToday:=toDate,
                                                       connectionString:=msConn & ";Max Pool Size=1000;")
                        tuh.recalcBucketRow(oRow, oRow("PlanStart"), oRow("PlanComplete"),
                                            u.OverrideBlank(oRow("PlanDuration"), 0, ""))
                    End If
                Catch ex As Exception
                    Continue For
                End Try
            Next
        End If

    End Sub

    ''' <summary>
    ''' This and the following queue wrappers each build their helper with the connection and the
    ''' logging switch or settings, then drain its queue. Exceptions go to the calling branch in
    ''' ProcessTasks.
    ''' </summary>
    Public Sub ProcessProjectRollupQueue()
        Dim oProjectRollup As New ProjectRollup(msConn, objSettings.loggingActive)
        oProjectRollup.processQueue()
    End Sub

    Public Sub ProcessCrossProjectPredsQueue()
        Dim oProcessCrossProjectPred As New CrossProjectPredProcess(msConn, objSettings, tzs)
        oProcessCrossProjectPred.processQueue()
    End Sub

    Private Sub ProcessBurnChartQueue()
        Dim oProjectRollup As New BurnChart(msConn, objSettings.loggingActive)
        oProjectRollup.processQueue()
    End Sub
    Private Sub ProcessTimeRollupQueue()
        Dim oTimeRollup As New TimeRollup(msConn, objSettings.loggingActive)
        oTimeRollup.processQueue()
    End Sub

    Private Sub ProcessPlannngProjects()
        Dim oProjects As New PlanningProjects(msConn, objSettings.loggingActive)
        oProjects.ProcessPlanningProjects()
    End Sub


    Private Sub ProcessCampaignRollupQueue()
        Dim oCampaignRollup As New campaignRollup(msConn, objSettings.loggingActive)
        oCampaignRollup.processQueue()
    End Sub

    Private Sub ProcessBlockoutCache()

        Dim oBlockoutCache As New BlockoutCache(msConn, objSettings, tzs)
        oBlockoutCache.processQueue()

    End Sub

    Private Sub ProcessReminderCache()

        Dim oCal As New Calendar(msConn, moCompanySettings, objSettings, tzs, tzLocal)
        ' The reminder cache is built only when CalendarRun is set, the same switch that gates
        ' reminder sending.
        If objSettings.CalendarRun Then ' only produce reminder cache if sending reminders
            oCal.generateReminderCache()
        End If
    End Sub

    ''' <summary>
    ''' Calendar pulls reuse the BlockoutCache helper through processPullCalendars.
    ''' </summary>
    Private Sub ProcessPullCalendars()
        Dim oPullCalendars As New BlockoutCache(msConn, objSettings, tzs)
        oPullCalendars.processPullCalendars()
    End Sub
    Public Sub ProcessProjectValidationPRIVEBEX()
        Dim oProjectValidationPRIVEBEX As New ProjectValidationPRIVEBEX(msConn, objSettings.loggingActive)
        oProjectValidationPRIVEBEX.ValidateProjectTasks()
    End Sub

    ''' <summary>
    ''' Acts only when ProcID is longer than one character. IISRESET, in any case, runs IISReset.exe
    ''' hidden and waits for it to finish. Any other value kills every running process with that
    ''' name, logging each failed kill and continuing with the rest.
    ''' </summary>
    Private Sub KillProcess()
        Dim oProc As System.Diagnostics.Process
        Dim sRestartName As String = u.OverrideBlank(objSettings.ProcID, "")
        If Len(objSettings.ProcID) > 1 Then
            Try
                If sRestartName.ToUpper = "IISRESET" Then
                    ' server 2016
                    Dim iResult As Short = Shell("IISReset.exe", AppWinStyle.Hide, True)
                Else
                    Dim proc As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcessesByName(objSettings.ProcID)
                    For Each oProc In proc
                        Try
                            oProc.Kill()
                        Catch ex As Exception
                            UpdateStatusWindow("Halt IIS Failed : " & ex.Message & ex.StackTrace, ForceWrite:=True)
                        End Try
                    Next
                End If
            Catch ex As Exception
                UpdateStatusWindow("RestartIIS error: " & ex.Message & ex.StackTrace, ForceWrite:=True)
            Finally
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Checks the SMTP server only when notifications or calendar reminders are enabled, and
    ''' otherwise returns True. A blank server name or a failed connection sets msError and mbError
    ''' and returns False, which keeps JobStart waiting.
    ''' </summary>
    Private Function VerifyMailSettings() As Boolean
        Dim oChilkatUnlock As New Chilkat.Global
        oChilkatUnlock.UnlockBundle("CHILKAT_UNLOCK_CODE")
        Dim oMail As New Chilkat.MailMan
        If objSettings.NotificationRun Or objSettings.CalendarRun Then
            If u.OverrideNull(objSettings.SMTPServer).Length = 0 Then
                msError = objSettings.SiteName & "An SMTP Server name is required"
                mbError = True
                Return False
            End If
            With oMail
                .SmtpHost = u.OverrideNull(objSettings.SMTPServer)
                .SmtpUsername = u.OverrideNull(objSettings.SMTPUserID)
                .SmtpPassword = u.OverrideNull(objSettings.SMTPPassword)
                .SmtpAuthMethod = u.OverrideNull(objSettings.SMTPAuthMethod)
                .SmtpPort = u.OverrideNull(objSettings.SMTPPort, 25)
                ' SMTPSSL selects the transport: 1 is implicit SSL, 2 is STARTTLS, and anything
                ' else is plain. The port defaults to 25.
                Select Case u.OverrideNull(objSettings.SMTPSSL, 0)
                    Case 1
                        .SmtpSsl = True
                        .StartTLS = False
                    Case 2
                        .SmtpSsl = False
                        .StartTLS = True
                    Case Else
                        .SmtpSsl = False
                        .StartTLS = False
                End Select

                If .VerifySmtpConnection() = False Then
                    msError = objSettings.SiteName & "A connection could not be made with the SMTP server" & vbCrLf
                    mbError = True
                    Return False
                End If
            End With
        End If
        Return True

    End Function


    ''' <summary>
    ''' Builds the connection string from the four DB fields, decrypting each one when TMEncryptDB
    ''' is set. It stores the string in Common.gsConn and msConn before testing, so msConn holds it
    ''' even when the test fails. A failed test returns False with msError and mbError set.
    ''' </summary>
    Private Function VerifyDBConnection() As Boolean

        If objSettings.TMEncryptDB Then
            Common.gsConn = Common.BuildConnString(u.Decrypt(u.OverrideNull(objSettings.DBServer), True), u.Decrypt(u.OverrideNull(objSettings.DBDatabase), True), u.Decrypt(u.OverrideNull(objSettings.DBUserID), True), u.Decrypt(u.OverrideNull(objSettings.DBPassword), True))
        Else
            Common.gsConn = Common.BuildConnString((u.OverrideNull(objSettings.DBServer)), u.OverrideNull(objSettings.DBDatabase), u.OverrideNull(objSettings.DBUserID), u.OverrideNull(objSettings.DBPassword))
        End If


        msConn = Common.gsConn

        If Not Common.TestConnection(Common.gsConn) Then
            msError = objSettings.SiteName & "The system was unable to connect to the database" & vbCrLf
            mbError = True
            Return False

        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Prefixes the message with the site ID and appends it with a timestamp when AllLogging.txt
    ''' exists in the application folder, ForceWrite is set, or the service's logging switch is on.
    ''' With sendEmail and a non-blank NotifyEmail, it also mails the message. All failures are
    ''' swallowed, so logging does not throw into a job.
    ''' </summary>
    Public Sub UpdateStatusWindow(ByVal ms As String, Optional ByVal ForceWrite As Boolean = False,
                                  Optional ByVal sendEmail As Boolean = False)

        ' One log file per service, in the application folder.
        Dim sFileName As String = "ServiceMessages"
        ' A service kind not listed here leaves the bare name ServiceMessages, with no extension.
        Select Case mServiceName
            Case enService.ApiWebHooks
                sFileName &= "_ApiWebHooks.txt"
            Case enService.ArcManager
                sFileName &= "_ArcManager.txt"
            Case enService.Calendar
                sFileName &= "_Calendar.txt"
            Case enService.CheckWebsite
                sFileName &= "_CheckWebsite.txt"
            Case enService.DeleteWebFiles
                sFileName &= "_DeleteWebFiles.txt"
            Case enService.SendNotifications
                sFileName &= "_SendNotifications.txt"
            Case enService.ScheduleUpdate
                sFileName &= "_ScheduleUpdate.txt"
            Case enService.Import
                sFileName &= "_Imports.txt"
            Case enService.ReadEmails
                sFileName &= "_ReadEmails.txt"
            Case enService.ReverseJournalEntries
                sFileName &= "_ReverseJournalEntries.txt"
            Case enService.EmailMarketing
                sFileName &= "_EmailMarketing.txt"
            Case enService.GoogleSync
                sFileName &= "_GoogleSync.txt"
            Case enService.DailyTasks
                sFileName &= "_DailyTasks.txt"
            Case enService.SMTP
                sFileName &= "_SMTP.txt"
            Case enService.ProjectRollup
                sFileName &= "_ProjectRollup.txt"
            Case enService.ProcessBase64Attachments
                sFileName &= "_Base64.txt"
            Case enService.ProcessReviewDeliverableAttachments
                sFileName &= "_Base64ReviewDeliverable.txt"
        End Select
        Try
            ms = "Site ID: " & u.OverrideBlank(objSettings.SiteID) & ". " & u.OverrideBlank(ms)
            If (u.FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Or
                ForceWrite Or objSettings.loggingActive) Then ' service processing logging 
                ' The file is opened in append mode and closed again after each line.
                Dim writer As New StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & sFileName,
                                               True)

                writer.WriteLine(Now.ToString & " " & ms)
                writer.Close()
                writer = Nothing
            End If
            If sendEmail And Not u.OverrideNull(objSettings.NotifyEmail, "") = "" Then
                Dim oChilkatUnlock As New Chilkat.Global
                oChilkatUnlock.UnlockBundle("CHILKAT_UNLOCK_CODE")
                Dim oMail As New Chilkat.MailMan
                Dim oEmail As New Chilkat.Email

                Try
                    With oEmail
                        .Subject = objSettings.SiteName & " - Issue with task manager"
                        .SetHtmlBody("<HTML><BODY>" & ms & "</BODY></HTML>")
                        ' With a pipe, NotifyEmail holds semicolon-separated entries split on the
                        ' pipe. Without one, the whole value is passed as both arguments to AddTo.
                        If u.OverrideNull(objSettings.NotifyEmail, "").Contains("|") Then
                            For Each sMail As String In objSettings.NotifyEmail.Split(";")
                                .AddTo(sMail.Split("|")(1), sMail.Split("|")(0))
                            Next
                        Else
                            .AddTo(objSettings.NotifyEmail, objSettings.NotifyEmail)
                        End If
                        .FromAddress = "no-reply@vendor.example"
                        .FromName = "Task Manager Monitor"

                        .AddHeaderField("content-transfer-encoding", "base64")
                    End With

                    With oMail
                        .SmtpHost = u.OverrideNull(objSettings.SMTPServer)
                        .SmtpUsername = u.OverrideNull(objSettings.SMTPUserID)
                        .SmtpPassword = u.OverrideNull(objSettings.SMTPPassword)
                        .SmtpAuthMethod = u.OverrideNull(objSettings.SMTPAuthMethod)
                        .SmtpPort = u.OverrideNull(objSettings.SMTPPort, 25)
                        ' SMTPSSL 1 turns on implicit SSL and 2 turns on StartTLS; other values
                        ' leave both off.
                        .SmtpSsl = If(u.OverrideNull(objSettings.SMTPSSL, 0) = 1, True, False)
                        If u.OverrideNull(objSettings.SMTPSSL, 0) = 1 Then
                            .SmtpSsl = True
                        ElseIf u.OverrideNull(objSettings.SMTPSSL, 0) = 2 Then
                            .StartTLS = True
                        End If
                    End With

                    oMail.SendEmail(oEmail)


                Catch ex As Exception

                Finally
                    oMail = Nothing
                End Try

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Resets the error state raised by the verification functions.
    ''' </summary>
    Public Sub AppErrorClear()
        msError = ""
        mbError = False
    End Sub

    ' not wired to default - add optional param to update all logging
    Public Sub LogMessage(ByVal sMessage As String, ByVal sFileName As String, Optional ForceWrite As Boolean = False)
        ' Same logging gate as UpdateStatusWindow, but the message is written as given, with no
        ' timestamp or site prefix. It goes to sFileName, or to MessagesProcess.txt when that is
        ' blank. Failures are ignored.
        Try
            If (u.FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Or
                ForceWrite Or objSettings.loggingActive) Then ' service processing logging 
                Dim writer As New StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase &
                                               u.OverrideBlank(sFileName, "MessagesProcess.txt"),
                                               True)
                writer.WriteLine(sMessage)
                writer.Close()
                writer = Nothing
            End If

        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
