''' <summary>
''' The start of the Task Manager. Loads TaskManagerConfig.xml (or its template) from the program's folder, checks each
''' site's registration key, and runs one Process per job for every site whose key is valid, until the input ends or
''' Ctrl+C is pressed.
''' </summary>
Public Module Program
    ''' <summary>
    ''' Either the Ctrl+C handler or the input-reading thread sets this event, and Main blocks on it
    ''' before stopping the jobs.
    ''' </summary>
    Private moStopped As New Threading.ManualResetEvent(False)

    Function Main() As Integer
        ' These culture settings apply to the main thread.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("en-US")
        Dim oConfigMgr As New ConfigMgr(AppDomain.CurrentDomain.BaseDirectory)
        ' If the configuration fails to load, Main returns exit code 1 before any job is started.
        If Not oConfigMgr.LoadConfig() Then
            Console.WriteLine("The configuration could not be loaded from " & AppDomain.CurrentDomain.BaseDirectory)
            Return 1
        End If
        Console.WriteLine("Sites loaded: " & Join(oConfigMgr.SiteNames, ", "))

        Dim colJobs As New List(Of Support.Process)
        For Each sSiteID As String In oConfigMgr.SiteNames
            Dim oSettings As Config = oConfigMgr.GetSiteConfig(sSiteID)
            ' A site whose key is refused gets no jobs at all, and the loop moves on to the next
            ' site.
            If Not RegistrationValid(oConfigMgr, oSettings) Then Continue For
            ' One job is started for each enService value, so two valid sites and three services
            ' give six threads.
            For Each eService As Support.Process.enService In [Enum].GetValues(GetType(Support.Process.enService))
                Dim oJob As New Support.Process(eService, 1)
                oJob.Name = eService.ToString()
                oJob.objSettings = oSettings
                oJob.moConfigMgr = oConfigMgr
                Dim oThread As New Threading.Thread(AddressOf oJob.JobStart)
                ' Background threads do not keep the process alive once Main returns.
                oThread.IsBackground = True
                oThread.Start()
                colJobs.Add(oJob)
                Console.WriteLine(oSettings.SiteName & ": job " & oJob.Name & " started")
            Next
        Next

        AddHandler Console.CancelKeyPress, Sub(sender As Object, e As ConsoleCancelEventArgs)
                                               ' Cancelling the event stops Ctrl+C from ending the
                                               ' process at once, so the stop path below still runs
                                               ' JobStop for each job.
                                               e.Cancel = True
                                               moStopped.Set()
                                           End Sub
        Dim oInput As New Threading.Thread(Sub()
                                               ' ReadLine returns Nothing only when the input ends,
                                               ' and any lines read before that are discarded.
                                               While Console.In.ReadLine() IsNot Nothing
                                               End While
                                               moStopped.Set()
                                           End Sub)
        oInput.IsBackground = True
        oInput.Start()
        Console.WriteLine("Running. End the input (Ctrl+D) or press Ctrl+C to stop.")
        moStopped.WaitOne()

        ' Each started job is stopped in turn, and only then does Main return 0.
        For Each oJob As Support.Process In colJobs
            oJob.JobStop()
        Next
        Console.WriteLine("Stopped " & colJobs.Count & " jobs.")
        Return 0
    End Function

    ''' <summary>
    ''' Checks the site's registration key against its database, with the connection string built as
    ''' Process.VerifyDBConnection builds it, and reports the result.
    ''' </summary>
    Public Function RegistrationValid(oConfigMgr As ConfigMgr, oSettings As Config) As Boolean
        Dim u As New Support.Utilities
        Dim sConn As String
        ' When the database settings are stored encrypted, each of the four parts is decrypted
        ' before the connection string is built.
        If oSettings.TMEncryptDB Then
            sConn = Support.Common.BuildConnString(u.Decrypt(u.OverrideNull(oSettings.DBServer), True), u.Decrypt(u.OverrideNull(oSettings.DBDatabase), True), u.Decrypt(u.OverrideNull(oSettings.DBUserID), True), u.Decrypt(u.OverrideNull(oSettings.DBPassword), True))
        Else
            sConn = Support.Common.BuildConnString(u.OverrideNull(oSettings.DBServer), u.OverrideNull(oSettings.DBDatabase), u.OverrideNull(oSettings.DBUserID), u.OverrideNull(oSettings.DBPassword))
        End If
        If oConfigMgr.ValidateRegistration(oSettings.RegistrationKey, sConn) Then
            Console.WriteLine(oSettings.SiteName & ": registration valid")
            Return True
        End If
        ' msRegistrationError is read only after ValidateRegistration has returned False.
        Console.WriteLine(oSettings.SiteName & ": registration refused: " & oConfigMgr.msRegistrationError)
        Return False
    End Function
End Module
