''' <summary>
''' Loads, edits and saves per-site settings and writes them into each site's web.config. LoadConfig
''' must run first: it reads the settings dataset (or its template) and the three schedule XML
''' files, then fills a hashtable of Config objects keyed by site ID and a parallel array of IDs
''' whose position is the site index used by GetSiteConfig, IDUnique and DeleteSite. NewSite and
''' DeleteSite keep that hashtable and array in step, SaveConfig turns the hashtable back into
''' dataset rows and schedule XML and can write them to disk, and SaveWebConfig copies each site's
''' values into its web.config appSettings. ValidateRegistration checks a registration key against
''' the machine name, a stop date, an online service and database counts. Failures return False and
''' leave their message in an error field.
''' </summary>
Public Class ConfigMgr
    Private u As Support.Utilities = New Support.Utilities()

    Private msApplicationRoot As String
    ''' <summary>
    ''' Site configurations keyed by SiteID. SaveConfig replaces this table with one rebuilt from
    ''' the current SiteID values, so a renamed site is re-keyed there.
    ''' </summary>
    Private mhSites As Hashtable = New Hashtable()
    ''' <summary>
    ''' Site IDs in load order; the position in this array is the site index taken by GetSiteConfig,
    ''' IDUnique and DeleteSite, so it must be kept the same length as mhSites.
    ''' </summary>
    Private marrSiteNames As String()
    Private msFileName As String
    Private mbAutoCheck As Boolean = False
    Private mdtCheckTime As Date
    Private mbAutoInstall As Boolean = False
    Private msNotifyEmail As String = ""
    ''' <summary>
    ''' Typed dataset whose SiteSetting table is read by LoadConfig and cleared and rebuilt by
    ''' SaveConfig.
    ''' </summary>
    Private mdsData As Data
    ''' <summary>
    ''' Per-site schedule times as a sites root with site children carrying an id attribute; Nothing
    ''' when the file failed to load, in which case the save and new-site paths create an empty
    ''' document first.
    ''' </summary>
    Private mXMLScheduleUpdate As Xml.XmlDocument
    Private mXMLDailyTasks As Xml.XmlDocument
    Private mXMLEmailMarketingSchedule As Xml.XmlDocument
    ''' <summary>
    ''' Shared document that SaveWebConfig reloads for each site; GetAppSetting and
    ''' SetAppSettingValue create nodes and attributes through it, so the node they are given must
    ''' belong to this document.
    ''' </summary>
    Private mxWebConfig As Xml.XmlDocument = New Xml.XmlDocument()
    Private msSaveWebConfigError As String = ""
    Private msSaveConfigError As String = ""
    Public msRegistrationError As String = ""

    Public Sub New(ApplicationRoot As String)
        ' The root is used as a direct prefix for every file name read or written below.
        msApplicationRoot = u.EndsWith(ApplicationRoot, "\")
        ' Fixing the thread culture means dates written with ToString into the schedule files and
        ' read back with CDate use one format whatever the machine's regional settings are.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("en-US")
    End Sub

    Public ReadOnly Property Sites() As Hashtable
        Get
            Return mhSites
        End Get
    End Property

    Public ReadOnly Property SiteNames As String()
        Get
            Return marrSiteNames
        End Get
    End Property

    ReadOnly Property SaveWebConfigError As String
        Get
            Return msSaveWebConfigError
        End Get
    End Property

    ReadOnly Property SaveConfigError As String
        Get
            Return msSaveConfigError
        End Get
    End Property

    ''' <summary>
    ''' Returns True once every SiteSetting row has been turned into a Config; a failure on any row
    ''' returns False straight away and leaves the sites added so far in mhSites and the array.
    ''' </summary>
    Public Function LoadConfig() As Boolean
        Dim oRows As Data.SiteSettingDataTable
        Dim oRow As DataRow
        Dim sSiteId As String
        Dim c As Config
        Dim i As Int16 = 0

        ' A fresh dataset is created on each call, so earlier unsaved rows are discarded.
        mdsData = New Data()

        ' The template is read only until SaveConfig first writes TaskManagerConfig.xml; after
        ' that the saved file always wins.
        If u.FileExists(msApplicationRoot & "TaskManagerConfig.xml") Then
            mdsData.ReadXml(msApplicationRoot & "TaskManagerConfig.xml")
        Else
            mdsData.ReadXml(msApplicationRoot & "TaskManagerConfig-Template.xml")
        End If

        ' The schedule documents are loaded before the rows because GetAutoScheduleTime,
        ' GetAutoDailyTasksTime and GetEmailMarketingScheduleTime read them while each Config is
        ' filled.
        LoadScheduleUpdateFile()

        LoadDailyTasksFile()

        LoadEmailMarketingScheduleFile()

        oRows = mdsData.Tables("SiteSetting")
        ' Sizes the ID array to the row count; with zero rows this gives an empty array.
        ReDim marrSiteNames(oRows.Count - 1)

        For Each oRow In oRows
            Try
                sSiteId = u.OverrideNull(oRow("SiteID"))
                c = New Config()

                With c
                    .SiteID = sSiteId
                    .SiteName = u.OverrideNull(oRow("SiteName"))
                    .WebPath = u.OverrideNull(oRow("WebPath"))
                    .FilePath = u.OverrideNull(oRow("FilePath"))
                    .DBServer = u.OverrideNull(oRow("DBServer"))
                    .DBDatabase = u.OverrideNull(oRow("DBDatabase"))
                    .DBUserID = u.OverrideNull(oRow("DBUserID"))
                    .DBPassword = u.OverrideNull(oRow("DBPassword"))
                    .SMTPServer = u.OverrideNull(oRow("SMTPServer"))
                    .SMTPUserID = u.OverrideNull(oRow("SMTPUserID"))
                    .SMTPPassword = u.OverrideNull(oRow("SMTPPassword"))
                    .SMTPPort = u.OverrideNull(oRow("SMTPPort"), "25")
                    .SMTPAuthMethod = u.OverrideNull(oRow("SMTPAuthMethod"))
                    ' A numeric SSL value is kept as stored, so "2" stays 2; any other value is
                    ' treated as a boolean, giving 1 for true and 0 for false or missing.
                    If IsNumeric(u.OverrideNull(oRow("SMTPSSL"))) Then
                        .SMTPSSL = u.OverrideNull(oRow("SMTPSSL"), 0)
                    Else
                        If u.OverrideNull(oRow("SMTPSSL"), False) = True Then
                            .SMTPSSL = 1
                        Else
                            .SMTPSSL = 0
                        End If
                    End If
                    .SMTPPath = u.OverrideNull(oRow("SMTPPath"))
                    .AutoScheduleRun = u.OverrideNull(oRow("AutoScheduleRun"))
                    ' Schedule times come from the separate schedule XML files, matched by site
                    ' ID, not from the settings row.
                    .AutoScheduleTime = GetAutoScheduleTime(sSiteId)
                    .AutoDailyTasksTime = GetAutoDailyTasksTime(sSiteId)
                    .NotificationTime = u.OverrideNull(oRow("NotificationTime"))
                    .NotificationRun = u.OverrideNull(u.OverrideNull(oRow("NotificationRun"), False))
                    .CalendarRun = u.OverrideNull(u.OverrideNull(oRow("CalendarRun"), False))
                    .ImportRun = u.OverrideNull(u.OverrideNull(oRow("ImportRun"), False))
                    .DiaryEmailsRun = u.OverrideNull(u.OverrideNull(oRow("DiaryEmailsRun"), False))
                    .ProcessAtStart = u.OverrideNull(u.OverrideNull(oRow("ProcessAtStart"), False))
                    .AutoCheckUpdate = u.OverrideNull(u.OverrideNull(oRow("AutoCheckUpdate"), False))
                    .AutoInstallUpdate = u.OverrideNull(u.OverrideNull(oRow("AutoInstallUpdate"), False))
                    .CheckTime = u.OverrideNull(oRow("CheckTime"))
                    .NotifyEmail = u.OverrideNull(oRow("NotifyEmail"))
                    .WebDBServer = u.OverrideNull(oRow("WebDBServer"))
                    .WebDBDatabase = u.OverrideNull(oRow("WebDBDatabase"))
                    .WebDBUserID = u.OverrideNull(oRow("WebDBUserID"))
                    .WebDBPassword = u.OverrideNull(oRow("WebDBPassword"))
                    .WebSMTPServer = u.OverrideNull(oRow("WebSMTPServer"))
                    .WebSMTPUserID = u.OverrideNull(oRow("WebSMTPUserID"))
                    .WebSMTPPassword = u.OverrideNull(oRow("WebSMTPPassword"))
                    .WebSMTPPort = u.OverrideNull(oRow("WebSMTPPort"), "25")
                    .WebSMTPAuthMethod = u.OverrideNull(oRow("WebSMTPAuthMethod"))
                    If IsNumeric(u.OverrideNull(oRow("WebSMTPSSL"))) Then
                        .WebSMTPSSL = u.OverrideNull(oRow("WebSMTPSSL"), 0)
                    Else
                        If u.DBBool(u.OverrideNull(oRow("WebSMTPSSL"), False)) Then
                            .WebSMTPSSL = 1
                        Else
                            .WebSMTPSSL = 0
                        End If
                    End If
                    .WebFileRoot = u.OverrideNull(oRow("WebFileRoot"))
                    .WebTimeZoneIndex = u.OverrideNull(oRow("WebTimeZoneIndex"))
                    .WebDAFileIndex = u.OverrideNull(oRow("WebDAFileIndex"))
                    .WebPublicSiteAddress = u.OverrideNull(oRow("WebPublicSiteAddress"))
                    .WebInstallLocation = u.OverrideNull(oRow("WebInstallLocation"))
                    .WebHelpLocation = u.OverrideNull(oRow("WebHelpLocation"))
                    .WebDownLoadChunkSize = u.OverrideNull(oRow("WebDownLoadChunkSize"))
                    .RegistrationKey = u.OverrideNull(oRow("RegistrationKey"))
                    .RegistrationKey2 = u.OverrideNull(oRow("RegistrationKey2"))
                    .ProcID = u.OverrideNull(oRow("ProcID"))
                    .WebFarm = u.OverrideNull(u.OverrideNull(oRow("WebFarm"), False))
                    .CommonFilePath = u.OverrideNull(oRow("CommonFilePath"))
                    .LDAPServer = u.OverrideNull(oRow("LDAPServer"))
                    .LDAPRootDN = u.OverrideNull(oRow("LDAPRootDN"))
                    .LDAPTimeout = u.OverrideNull(oRow("LDAPTimeout"))
                    .LDAPServerPort = u.OverrideNull(oRow("LDAPServerPort"))
                    .LDAPUserID = u.OverrideNull(oRow("LDAPUserID"))
                    ' The password is held decrypted in memory; SaveConfig encrypts it again with
                    ' the same flags before writing it back to the row.
                    .LDAPPassword = u.Decrypt(u.OverrideNull(oRow("LDAPPassword")), True, False)
                    .LDAPUseAD = u.OverrideNull(oRow("LDAPUseAD"), False)
                    .LDAPSearchAttr = u.OverrideNull(oRow("LDAPSearchAttr"))
                    .LDAPUseSSL = u.OverrideNull(oRow("LDAPUseSSL"), False)
                    .LDAPSSLMode = u.OverrideNull(oRow("LDAPSSLMode"))
                    ' LDAP version and search scope both default to 2 when the column is null.
                    .LDAPVersion = u.OverrideNull(oRow("LDAPVersion"), 2)
                    .LDAPSearchScope = u.OverrideNull(oRow("LDAPSearchScope"), 2)
                    ' The email marketing time is a single value from one file, so every site
                    ' receives the same time.
                    .EmailMarketingScheduleTime = GetEmailMarketingScheduleTime()
                    .WebDavFilePath = u.OverrideNull(oRow("WebDavFilePath"))
                    .TMEncryptDB = u.OverrideNull(oRow("TMEncryptDB"), False)
                    .WebEncryptDB = u.OverrideNull(oRow("WebEncryptDB"), False)
                    .NonSSOPrefix = u.OverrideNull(oRow("NonSSOPrefix"))

                    .GoogleCalendarOAuthClientID = u.OverrideNull(oRow("GoogleCalendarOAuthClientID"))
                    .GoogleCalendarOAuthClientSecret = u.OverrideNull(oRow("GoogleCalendarOAuthClientSecret"))

                    .GoogleEmailOAuthClientID = u.OverrideNull(oRow("GoogleEmailOAuthClientID"))
                    .GoogleEmailOAuthClientSecret = u.OverrideNull(oRow("GoogleEmailOAuthClientSecret"))

                    .GoogleSMTPOAuthClientID = u.OverrideNull(oRow("GoogleSMTPOAuthClientID"))
                    .GoogleSMTPOAuthClientSecret = u.OverrideNull(oRow("GoogleSMTPOAuthClientSecret"))
                End With

                ' Hashtable.Add throws on a duplicate SiteID; the Catch below then returns False,
                ' so two rows with the same ID stop the load at the second one.
                mhSites.Add(c.SiteID, c)
                ' The index i advances only after a successful add, so array position matches row
                ' order.
                marrSiteNames(i) = c.SiteID
            Catch ex As Exception
                Return False
            End Try
            i += 1
        Next
        Return True
    End Function

    ''' <summary>
    ''' Maps a site index to its ID through the array; an index outside the array throws.
    ''' </summary>
    Public Function GetSiteConfig(SiteIndex As Integer) As Config
        Return GetSiteConfig(marrSiteNames(SiteIndex))
    End Function

    ''' <summary>
    ''' An unknown SiteID gives Nothing, because a Hashtable returns Nothing for a missing key.
    ''' </summary>
    Public Function GetSiteConfig(SiteID As String) As Config
        If Not IsNothing(mhSites) Then
            Return CType(mhSites(SiteID), Config)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns False if any other slot in the ID array already holds IDTest; the slot at SiteIndex
    ''' is skipped so a site can keep its own ID. For IDs A, B, C, testing "B" at index 1 is True
    ''' and at index 0 is False.
    ''' </summary>
    Public Function IDUnique(IDTest As String, SiteIndex As Integer) As Boolean
        Dim nLow As Integer, nHigh As Integer, n As Integer

        nLow = marrSiteNames.GetLowerBound(0)
        nHigh = marrSiteNames.GetUpperBound(0)
        For n = nLow To nHigh
            If n <> SiteIndex Then
                If marrSiteNames(n) = IDTest Then
                    Return False
                End If
            End If
        Next n
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the SiteSetting table from mhSites and the schedule XML in memory, and writes the
    ''' settings and schedule files only when the matching flag is set. Returns False and sets
    ''' SaveConfigError on failure.
    ''' </summary>
    Public Function SaveConfig(Optional SaveToFile As Boolean = False, Optional SaveScheduleUpdate As Boolean = False, Optional SaveDailyTasksUpdate As Boolean = False) As Boolean
        Dim c As Config
        Dim oRows As Data.SiteSettingDataTable
        Dim oRow As Data.SiteSettingRow
        Dim e As IDictionaryEnumerator
        ' A new table is built in step with the rows so that, once the save succeeds, each site is
        ' keyed by its current SiteID.
        Dim newSites As Hashtable = New Hashtable()

        Try
            oRows = mdsData.Tables("SiteSetting")
            ' All existing rows are cleared, so sites deleted from mhSites drop out of the
            ' dataset.
            oRows.Rows.Clear()
            ' Hashtable order is not load order, so saved rows can come out in a different order
            ' from the ID array.
            e = mhSites.GetEnumerator()
            While e.MoveNext()
                c = CType(e.Value, Config)
                If Not IsNothing(c) Then
                    newSites.Add(c.SiteID, c)

                    oRow = oRows.NewSiteSettingRow()
                    With oRow
                        .BeginEdit()
                        .ProcessAtStart = c.ProcessAtStart
                        .AutoScheduleRun = c.AutoScheduleRun
                        .NotificationRun = c.NotificationRun
                        .CalendarRun = c.CalendarRun
                        .ImportRun = c.ImportRun
                        .DiaryEmailsRun = c.DiaryEmailsRun
                        ' Schedule times go into the in-memory schedule documents, not the row;
                        ' they reach disk only when SaveScheduleUpdate or SaveDailyTasksUpdate is
                        ' set.
                        SaveAutoScheduleTime(c.SiteID, c.AutoScheduleTime)
                        SaveAutoDailyTasksTime(c.SiteID, c.AutoDailyTasksTime)
                        .NotificationTime = c.NotificationTime
                        .DBDatabase = c.DBDatabase
                        .DBPassword = u.OverrideNull(c.DBPassword)
                        .DBServer = u.OverrideNull(c.DBServer)
                        .DBUserID = u.OverrideNull(c.DBUserID)
                        .SMTPPassword = u.OverrideNull(c.SMTPPassword)
                        .SMTPServer = u.OverrideNull(c.SMTPServer)
                        .SMTPUserID = u.OverrideNull(c.SMTPUserID)
                        ' A blank port is saved as "25", matching the default LoadConfig applies
                        ' to a null port.
                        .SMTPPort = u.OverrideBlank(c.SMTPPort, "25")
                        .SMTPAuthMethod = u.OverrideNull(c.SMTPAuthMethod)
                        .SMTPPath = u.OverrideNull(c.SMTPPath)
                        .SMTPSSL = u.OverrideNull(c.SMTPSSL)
                        .WebPath = u.OverrideNull(c.WebPath)
                        .FilePath = u.OverrideNull(c.FilePath)
                        .SiteID = u.OverrideNull(c.SiteID)
                        .SiteName = u.OverrideNull(c.SiteName)
                        .AutoCheckUpdate = u.OverrideNull(c.AutoCheckUpdate)
                        .AutoInstallUpdate = u.OverrideNull(c.AutoInstallUpdate)
                        .CheckTime = u.OverrideNull(c.CheckTime)
                        .NotifyEmail = u.OverrideNull(c.NotifyEmail)
                        .WebDBServer = u.OverrideNull(c.WebDBServer)
                        .WebDBDatabase = u.OverrideNull(c.WebDBDatabase)
                        .WebDBUserID = u.OverrideNull(c.WebDBUserID)
                        .WebDBPassword = u.OverrideNull(c.WebDBPassword)
                        .WebSMTPServer = u.OverrideNull(c.WebSMTPServer)
                        .WebSMTPUserID = u.OverrideNull(c.WebSMTPUserID)
                        .WebSMTPPassword = u.OverrideNull(c.WebSMTPPassword)
                        .WebSMTPPort = u.OverrideBlank(c.WebSMTPPort, "25")
                        .WebSMTPAuthMethod = u.OverrideNull(c.WebSMTPAuthMethod)
                        .WebSMTPSSL = u.OverrideNull(c.WebSMTPSSL)
                        .WebFileRoot = u.OverrideNull(c.WebFileRoot)
                        .WebTimeZoneIndex = u.OverrideNull(c.WebTimeZoneIndex)
                        .WebDAFileIndex = u.OverrideNull(c.WebDAFileIndex)
                        .WebPublicSiteAddress = u.OverrideNull(c.WebPublicSiteAddress)
                        .WebInstallLocation = u.OverrideNull(c.WebInstallLocation)
                        .WebHelpLocation = u.OverrideNull(c.WebHelpLocation)
                        .WebDownLoadChunkSize = u.OverrideNull(c.WebDownLoadChunkSize)
                        .RegistrationKey = u.OverrideNull(c.RegistrationKey)
                        .RegistrationKey2 = u.OverrideNull(c.RegistrationKey2)
                        .ProcID = u.OverrideNull(c.ProcID)
                        .CommonFilePath = u.OverrideNull(c.CommonFilePath)
                        .WebFarm = u.OverrideNull(c.WebFarm)
                        .LDAPServer = u.OverrideNull(c.LDAPServer)
                        .LDAPRootDN = u.OverrideNull(c.LDAPRootDN)
                        .LDAPTimeout = u.OverrideNull(c.LDAPTimeout)
                        .LDAPServerPort = u.OverrideNull(c.LDAPServerPort)
                        .LDAPUserID = u.OverrideNull(c.LDAPUserID)
                        ' Encrypting here reverses the Decrypt done in LoadConfig, so the file
                        ' never holds the plain password.
                        .LDAPPassword = u.Encrypt(u.OverrideNull(c.LDAPPassword), True, False)
                        .LDAPUseAD = u.OverrideNull(c.LDAPUseAD)
                        .LDAPSearchAttr = u.OverrideNull(c.LDAPSearchAttr)
                        .LDAPUseSSL = u.OverrideNull(c.LDAPUseSSL)
                        .LDAPSSLMode = u.OverrideNull(c.LDAPSSLMode)
                        .LDAPVersion = u.OverrideNull(c.LDAPVersion)
                        .LDAPSearchScope = u.OverrideNull(c.LDAPSearchScope)
                        .WebDavFilePath = u.OverrideNull(c.WebDavFilePath)
                        .TMEncryptDB = u.OverrideNull(c.TMEncryptDB)
                        .WebEncryptDB = u.OverrideNull(c.WebEncryptDB)
                        .NonSSOPrefix = u.OverrideNull(c.NonSSOPrefix)

                        .GoogleCalendarOAuthClientID = u.OverrideNull(c.GoogleCalendarOAuthClientID)
                        .GoogleCalendarOAuthClientSecret = u.OverrideNull(c.GoogleCalendarOAuthClientSecret)

                        .GoogleEmailOAuthClientID = u.OverrideNull(c.GoogleEmailOAuthClientID)
                        .GoogleEmailOAuthClientSecret = u.OverrideNull(c.GoogleEmailOAuthClientSecret)

                        .GoogleSMTPOAuthClientID = u.OverrideNull(c.GoogleSMTPOAuthClientID)
                        .GoogleSMTPOAuthClientSecret = u.OverrideNull(c.GoogleSMTPOAuthClientSecret)

                        .EndEdit()
                    End With

                    oRows.Rows.Add(oRow)
                End If
            End While

            If SaveToFile Then
                ' Without SaveToFile the rebuilt rows stay only in the dataset and are lost at the
                ' next LoadConfig.
                mdsData.WriteXml(msApplicationRoot & "TaskManagerConfig.xml")
            End If

            If SaveScheduleUpdate Then
                ' Returning here skips the rename of a "New" entry and the swap of mhSites further
                ' down.
                If Not WriteScheduleUpdateFile() Then
                    Return False
                End If
            End If

            If SaveDailyTasksUpdate Then
                If Not WriteDailyTasksFile() Then
                    Return False
                End If
            End If

            ' A site made by NewSite is always last in the array under the ID "New". It is
            ' replaced with whatever SiteID the user has since given it, read from mhSites before
            ' that table is swapped out. With an empty array the index is -1, which throws and
            ' ends in the Catch below.
            If marrSiteNames(marrSiteNames.Length - 1) = "New" Then
                marrSiteNames(marrSiteNames.Length - 1) = CType(mhSites("New"), Config).SiteID
            End If

            ' Swapping in the rebuilt table re-keys the "New" site under its real ID, so it lines
            ' up with the renamed array slot above.
            mhSites = newSites
        Catch ex As Exception
            msSaveConfigError = ex.Message & "; " & ex.StackTrace
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' For each site, loads WebPath\web.config into the shared document, rewrites its appSettings
    ''' from the Config and saves it. It stops with False at the first missing file or error, so
    ''' sites handled earlier keep their saved files.
    ''' </summary>
    Public Function SaveWebConfig() As Boolean
        Dim c As Config
        Dim e As IDictionaryEnumerator
        Dim xWebConfig As Xml.XmlDocument = New Xml.XmlDocument()
        Dim xWebAppSettings As Xml.XmlNode
        Dim xThis As Xml.XmlNode

        Try
            e = mhSites.GetEnumerator()
            While e.MoveNext()
                c = CType(e.Value, Config)
                If Not IsNothing(c) Then
                    With c
                        If Not u.FileExists(u.EndsWith(.WebPath, "\") & "web.config", False) Then
                            msSaveWebConfigError = u.EndsWith(.WebPath, "\") & "web.config does not exist."
                            Return False
                        End If
                        mxWebConfig.Load(u.EndsWith(.WebPath, "\") & "web.config")
                        ' Only the first appSettings element in the file is changed.
                        xWebAppSettings = mxWebConfig.GetElementsByTagName("appSettings").Item(0)

                        xThis = GetAppSetting(xWebAppSettings, "ConnectionString")
                        ' With WebEncryptDB, each database part is decrypted, the connection
                        ' string is built from the plain parts and the whole string is encrypted
                        ' again; the Encrypt setting is set to "true" only on this path.
                        If .WebEncryptDB Then
                            SetAppSettingValue(xThis, u.Encrypt(Support.Common.BuildConnString(u.Decrypt(u.OverrideNull(.DBServer), True, False),
                                                                    u.Decrypt(u.OverrideNull(.DBDatabase), True, False),
                                                                    u.Decrypt(u.OverrideNull(.DBUserID), True, False),
                                                                    u.Decrypt(u.OverrideNull(.DBPassword), True, False)), True, False))
                            xThis = GetAppSetting(xWebAppSettings, "Encrypt")
                            SetAppSettingValue(xThis, "true")
                        Else
                            SetAppSettingValue(xThis, Support.Common.BuildConnString(u.OverrideNull(.DBServer), u.OverrideNull(.DBDatabase), u.OverrideNull(.DBUserID), u.OverrideNull(.DBPassword)))
                        End If

                        xThis = GetAppSetting(xWebAppSettings, "RegistrationKey")
                        SetAppSettingValue(xThis, .RegistrationKey)

                        ' UserLevels is rewritten only when the second key is non-blank; otherwise
                        ' GetAppSetting is never called for it and the existing value stays as it
                        ' is.
                        If u.OverrideBlank(.RegistrationKey2).Length > 0 Then
                            xThis = GetAppSetting(xWebAppSettings, "UserLevels")
                            SetAppSettingValue(xThis, .RegistrationKey2)
                        End If

                        xThis = GetAppSetting(xWebAppSettings, "SMTPServer")
                        SetAppSettingValue(xThis, .SMTPServer)

                        xThis = GetAppSetting(xWebAppSettings, "SMTPUserID")
                        SetAppSettingValue(xThis, .SMTPUserID)

                        xThis = GetAppSetting(xWebAppSettings, "SMTPPassword")
                        SetAppSettingValue(xThis, .SMTPPassword)

                        xThis = GetAppSetting(xWebAppSettings, "SMTPPort")
                        SetAppSettingValue(xThis, .SMTPPort)

                        xThis = GetAppSetting(xWebAppSettings, "SMTPAuthMethod")
                        SetAppSettingValue(xThis, .SMTPAuthMethod)

                        xThis = GetAppSetting(xWebAppSettings, "SMTPSSL")
                        SetAppSettingValue(xThis, CStr(.SMTPSSL))

                        xThis = GetAppSetting(xWebAppSettings, "SMTPPath")
                        SetAppSettingValue(xThis, .SMTPPath)

                        xThis = GetAppSetting(xWebAppSettings, "FileRoot")
                        SetAppSettingValue(xThis, .FilePath)

                        xThis = GetAppSetting(xWebAppSettings, "SystemTimeZoneIndex")
                        SetAppSettingValue(xThis, .WebTimeZoneIndex)

                        xThis = GetAppSetting(xWebAppSettings, "DAFileIndex")
                        ' DAFileIndex is always written as the fixed text "CMDAFILES", not taken
                        ' from the site's WebDAFileIndex.
                        SetAppSettingValue(xThis, "CMDAFILES")

                        xThis = GetAppSetting(xWebAppSettings, "PublicSiteAddress")
                        SetAppSettingValue(xThis, .WebPublicSiteAddress)

                        xThis = GetAppSetting(xWebAppSettings, "InstallLocation")
                        ' InstallLocation is written from SiteID, not from WebInstallLocation.
                        SetAppSettingValue(xThis, .SiteID)

                        xThis = GetAppSetting(xWebAppSettings, "HelpLocation")
                        SetAppSettingValue(xThis, .WebHelpLocation)

                        xThis = GetAppSetting(xWebAppSettings, "DownloadChunkSize")
                        SetAppSettingValue(xThis, .WebDownLoadChunkSize)

                        xThis = GetAppSetting(xWebAppSettings, "CommonFilePath")
                        SetAppSettingValue(xThis, .CommonFilePath)

                        xThis = GetAppSetting(xWebAppSettings, "LDAPServer")
                        SetAppSettingValue(xThis, .LDAPServer)

                        xThis = GetAppSetting(xWebAppSettings, "LDAPRootDN")
                        SetAppSettingValue(xThis, .LDAPRootDN)

                        xThis = GetAppSetting(xWebAppSettings, "LDAPUserID")
                        SetAppSettingValue(xThis, .LDAPUserID)

                        xThis = GetAppSetting(xWebAppSettings, "LDAPPassword")
                        ' The password is held decrypted in memory, so it is encrypted before it
                        ' goes into the file.
                        SetAppSettingValue(xThis, u.Encrypt(.LDAPPassword, True, False))

                        xThis = GetAppSetting(xWebAppSettings, "LDAPTimeout")
                        SetAppSettingValue(xThis, .LDAPTimeout)

                        xThis = GetAppSetting(xWebAppSettings, "LDAPServerPort")
                        SetAppSettingValue(xThis, .LDAPServerPort)

                        xThis = GetAppSetting(xWebAppSettings, "LDAPUseAD")
                        SetAppSettingValue(xThis, .LDAPUseAD)

                        xThis = GetAppSetting(xWebAppSettings, "LDAPSearchAttr")
                        SetAppSettingValue(xThis, .LDAPSearchAttr)

                        xThis = GetAppSetting(xWebAppSettings, "LDAPUseSSL")
                        SetAppSettingValue(xThis, .LDAPUseSSL)

                        xThis = GetAppSetting(xWebAppSettings, "LDAPSSLMode")
                        SetAppSettingValue(xThis, .LDAPSSLMode)

                        xThis = GetAppSetting(xWebAppSettings, "LDAPVersion")
                        SetAppSettingValue(xThis, .LDAPVersion)

                        xThis = GetAppSetting(xWebAppSettings, "LDAPSearchScope")
                        ' The scope goes through CInt first so it is written as a whole number.
                        SetAppSettingValue(xThis, CStr(CInt(.LDAPSearchScope)))

                        xThis = GetAppSetting(xWebAppSettings, "NonSSOPrefix")
                        SetAppSettingValue(xThis, .NonSSOPrefix)

                        xThis = GetAppSetting(xWebAppSettings, "GoogleCalendarOAuthClientID")
                        SetAppSettingValue(xThis, .GoogleCalendarOAuthClientID)

                        xThis = GetAppSetting(xWebAppSettings, "GoogleCalendarOAuthClientSecret")
                        SetAppSettingValue(xThis, .GoogleCalendarOAuthClientSecret)

                        xThis = GetAppSetting(xWebAppSettings, "GoogleEmailOAuthClientID")
                        SetAppSettingValue(xThis, .GoogleEmailOAuthClientID)

                        xThis = GetAppSetting(xWebAppSettings, "GoogleEmailOAuthClientSecret")
                        SetAppSettingValue(xThis, .GoogleEmailOAuthClientSecret)

                        mxWebConfig.Save(u.EndsWith(.WebPath, "\") & "web.config")

                    End With
                End If
            End While
        Catch ex As Exception
            msSaveWebConfigError = ex.Message & "; Stack Trace: " & ex.StackTrace
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Decrypts the key and splits it on "|": part 0 is the machine name, part 1 the user limit,
    ''' part 2 the company limit, part 3 a flag (1 turns on the online check) and part 4 a stop
    ''' date. Returns True only when every check passes; msRegistrationError holds the last message
    ''' set.
    ''' </summary>
    Public Function ValidateRegistration(checkRegKey As String, connString As String) As Boolean
        Try
            Dim encrypt As New Support.Encryptor()
            Dim key As String
            Dim nIndex As Int16, nCompIndex As Int16 = -1
            Dim arrParts() As String
            Dim registrationOK As Boolean
            Dim compCount As Int16
            Dim rowUserLevel As DataRow

            msRegistrationError = ""

            ' An empty decryption result is taken as a key that does not decrypt.
            key = encrypt.Decrypt(checkRegKey, "", True)

            If key.Length = 0 Then
                msRegistrationError = "Invalid Registration Code"
                Return False
            End If

            ' Requiring a "|" means the split below always gives at least two parts, so parts 0
            ' and 1 can be read without a length check.
            nIndex = InStr(key, "|")
            If nIndex = 0 Then
                msRegistrationError = "Invalid Registration Code"
                Return False
            End If

            registrationOK = True

            arrParts = key.Split("|"c)

            Dim eTaskManagersUsed As Boolean = False
            Dim dtSubscriptionStopDate As Date
            Dim stopDate As String = ""

            If arrParts.Length >= 4 Then
                If CInt(arrParts(3)) = 1 Then
                    eTaskManagersUsed = True
                Else
                    eTaskManagersUsed = False
                End If
            End If
            ' The stop date is read only when there are exactly five parts; any other count leaves
            ' stopDate empty and the date at its default.
            If arrParts.Length = 5 Then
                stopDate = arrParts(4)
                If stopDate.Length > 0 Then
                    If Not IsDate(stopDate) Then
                        msRegistrationError = "Invalid Stop Date"
                        Return False
                    Else
                        dtSubscriptionStopDate = CDate(stopDate)
                    End If
                End If

            End If
            ''* If the key has no stop date, we are done here...
            '*  If it does and the current date is before now or before AT LEAST 5 days prior to the key end date..
            If stopDate.Length > 0 And eTaskManagersUsed Then
                ' The online check starts five days before the stop date: for a stop date of day
                ' D, it runs on D minus 5 and every day after.
                If Now >= dtSubscriptionStopDate.AddDays(-5) Then

                    Try

                        Dim xRequest, xResponse As Chilkat.Xml
                        xResponse = New Chilkat.Xml
                        xRequest = New Chilkat.Xml
                        xRequest.LoadXml("<Request></Request>")
                        xRequest.AddAttribute("Action", "ValidateSubscription")
                        xRequest.NewChild2("SiteID", u.GetAppSetting("InstallLocation"))
                        Try
                            ' The request carries this machine's InstallLocation app setting as
                            ' the site ID, and the reply is loaded as XML.
                            xResponse.LoadXml(Framework.HTTPService.Send("https://admin.vendor.example/services.aspx", "xml=" & xRequest.GetXml, Framework.HTTPService.HTTPMethod.HTTP_POST, "", "", False, "", "", False, True, True, True))
                            If IsNothing(xResponse) Then
                                msRegistrationError = "Unable to connect to the Evrebex Admin server."
                                registrationOK = False

                            Else
                                'check for an error element in the response
                                If xResponse.NumChildren > 0 Then
                                    msRegistrationError = xResponse.GetXml
                                    registrationOK = False
                                Else
                                    nCompIndex = -1
                                End If
                            End If
                        Catch ex As Exception
                            msRegistrationError = "Unable to connect to the Evrebex Admin server."
                            registrationOK = False
                            ' This block runs only when part 4 is non-empty, so a failed send
                            ' always sets registrationOK back to True while keeping the connection
                            ' message; a network outage alone does not fail registration.
                            If arrParts.Length = 5 Then
                                If arrParts(4).Length > 0 Then
                                    nCompIndex = -1
                                    registrationOK = True
                                End If
                            End If
                        End Try
                    Catch ex As Exception
                        msRegistrationError = "Unable to connect to the Evrebex Admin server."
                        registrationOK = False
                    End Try
                End If
            End If

            ''* Check stop date AFTER we check with the admin site
            ''* What if a customer pays later in the day than their stop date passes?
            ''* We don't want to lock them down too soon....
            If dtSubscriptionStopDate <> Nothing And Now > dtSubscriptionStopDate Then
                msRegistrationError = "In order to have continued access, a new key is required. Visit our <a href=""https://support.vendor.example/hc/en-us/articles/360022655272-Task-Manager-Registration-Key-Update"">help guide</a> to learn more. If you are still having difficulty please email support@vendor.example."
                Return False
            End If


            ' The machine name is compared without regard to case; a mismatch skips both count
            ' checks.
            If Environment.MachineName.ToUpper() = arrParts(0).ToUpper() Then
                ' A two-part key has no company part and is given a limit of 1.
                If arrParts.Length = 2 Then
                    compCount = 1
                Else
                    compCount = arrParts(2)
                End If

                ' A company limit of 0 or less turns off the company count check.
                If compCount > 0 Then
                    ' Check how many companies are in the database
                    Dim d As Support.DAL = New Support.DAL(connString)

                    d.RemoveParameters()
                    ' Only top-level companies (no owner company) that are not locked are counted.
                    rowUserLevel = d.ExecuteDataRow(CommandType.Text, "Select Count(*) as CompCount from tCompany (nolock) Where OwnerCompanyKey IS NULL and ISNULL(Locked, 0) = 0")
                    If u.OverrideNull(rowUserLevel("CompCount"), 0) > compCount Then
                        msRegistrationError = "You have exceeded your maximum company count of: " & compCount
                        registrationOK = False
                    End If

                End If

                ' A user limit of -1 turns off the user count check.
                If CInt(arrParts(1)) > -1 Then
                    ' Check how many people are in the database
                    Dim d As Support.DAL = New Support.DAL(connString)

                    d.RemoveParameters()
                    ' Counts active users with a user ID whose own or owner company is not locked,
                    ' leaving out client and vendor logins.
                    rowUserLevel = d.ExecuteDataRow(CommandType.Text, "Select Count(*) as CompCount from tUser u (nolock) inner join tCompany c (nolock) on ISNULL(u.OwnerCompanyKey, u.CompanyKey) = c.CompanyKey Where u.UserID is not null and u.Active = 1 and ISNULL(c.Locked, 0) = 0 and ISNULL(u.ClientVendorLogin, 0) = 0")

                    ' A blank user limit is treated as 0, so any counted user exceeds it.
                    If u.OverrideNull(rowUserLevel("CompCount"), 0) > u.OverrideBlank(arrParts(1), 0, "") Then
                        msRegistrationError = "You have exceeded your maximum user count of: " & u.OverrideBlank(arrParts(1), 0, "")
                        registrationOK = False
                    Else
                        nCompIndex = u.OverrideBlank(arrParts(1), 0, "")
                    End If

                End If

            Else
                msRegistrationError = "The Machine Name does not match the registration key."
                registrationOK = False
            End If

            Return registrationOK
        Catch ex As Exception
            msRegistrationError = ex.Message & ex.StackTrace
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the "add" child whose key attribute matches, after removing its value attribute so
    ''' the caller always sets a fresh value. When no child matches, a new "add" with that key is
    ''' appended to the shared web.config document and returned.
    ''' </summary>
    Public Function GetAppSetting(xAppSettings As Xml.XmlNode, key As String) As Xml.XmlNode
        Dim i As Int32
        Dim count As Int32
        Dim xAppSetting As Xml.XmlNode
        Dim sKey As String
        Dim nl As Xml.XmlNodeList

        nl = xAppSettings.ChildNodes
        count = nl.Count
        ' The loop runs one index past the last child; XmlNodeList.Item returns Nothing for that
        ' index, and the Nothing check skips it.
        For i = 0 To count
            xAppSetting = nl.Item(i)
            If Not IsNothing(xAppSetting) Then
                If xAppSetting.Name = "add" Then
                    sKey = u.XMLGetAttrValue(xAppSetting, "key")
                    If sKey = key Then
                        xAppSetting.Attributes.RemoveNamedItem("value")
                        Return xAppSetting
                    End If
                End If
            End If
        Next

        xAppSetting = u.XMLAppendChild(mxWebConfig, xAppSettings, "add", "", False)
        u.XMLSetAttrValue(mxWebConfig, xAppSetting, "key", key)
        Return xAppSetting
    End Function

    ''' <summary>
    ''' A Nothing or empty value is written as an empty value attribute, so the attribute is present
    ''' after every call.
    ''' </summary>
    Private Sub SetAppSettingValue(ByRef xAppSetting As Xml.XmlNode, Value As String)
        If Not IsNothing(Value) Then
            If Value.Length > 0 Then
                u.XMLSetAttrValue(mxWebConfig, xAppSetting, "value", Value)
            Else
                u.XMLSetAttrValue(mxWebConfig, xAppSetting, "value", "")
            End If
        Else
            u.XMLSetAttrValue(mxWebConfig, xAppSetting, "value", "")
        End If
    End Sub

    ''' <summary>
    ''' Adds a blank site under the ID "New" at the end of the array and gives it a schedule entry,
    ''' set to now, in both schedule documents. Calling it again before SaveConfig renames the first
    ''' one throws, because Hashtable.Add rejects a second "New" key.
    ''' </summary>
    Public Sub NewSite()
        Dim c As Config
        c = New Config()
        c.SiteID = "New"
        c.AutoScheduleTime = Now
        mhSites.Add("New", c)
        ' Growing the array to the new hashtable count puts "New" in the last slot, where
        ' SaveConfig looks for it.
        ReDim Preserve marrSiteNames(mhSites.Count - 1)
        marrSiteNames(mhSites.Count - 1) = "New"

        ' The schedule document is created empty if it failed to load, so the append below has a
        ' root to use.
        If IsNothing(mXMLScheduleUpdate) Then CreateAutoScheduleTime()
        Dim xRoot As Xml.XmlElement
        xRoot = mXMLScheduleUpdate.DocumentElement
        Dim xNode As Xml.XmlNode
        xNode = u.XMLAppendChild(mXMLScheduleUpdate, xRoot, "site", "", False)
        u.XMLSetAttrValue(mXMLScheduleUpdate, xNode, "id", "New")
        u.XMLAppendChild(mXMLScheduleUpdate, xNode, "AutoScheduleTime", Now.ToString, False)

        If IsNothing(mXMLDailyTasks) Then CreateAutoDailyTaskTime()

        xRoot = mXMLDailyTasks.DocumentElement
        xNode = u.XMLAppendChild(mXMLDailyTasks, xRoot, "site", "", False)
        u.XMLSetAttrValue(mXMLDailyTasks, xNode, "id", "New")
        ' The daily tasks entry uses the same AutoScheduleTime element name as the schedule file;
        ' GetAutoDailyTasksTime and SaveAutoDailyTasksTime read and write that name.
        u.XMLAppendChild(mXMLDailyTasks, xNode, "AutoScheduleTime", Now.ToString, False)

    End Sub

    ''' <summary>
    ''' Removes the site at SiteIndex from both collections, shifting later IDs down one slot. For
    ''' IDs A, B, C, deleting index 0 gives B, C, C, which is then cut to B, C.
    ''' </summary>
    Public Sub DeleteSite(SiteIndex As Object)
        Dim n As Integer

        mhSites.Remove(marrSiteNames(SiteIndex))
        For n = SiteIndex To marrSiteNames.GetUpperBound(0) - 1
            marrSiteNames(n) = marrSiteNames(n + 1)
        Next n
        ' Trimming to the new hashtable count drops the duplicate last slot left by the shift.
        ReDim Preserve marrSiteNames(mhSites.Count - 1)
    End Sub

    ''' <summary>
    ''' Loads the email marketing schedule, or creates one set to 23:00 today and saves it when the
    ''' file is missing. Any error is ignored and leaves whatever document exists at that point.
    ''' </summary>
    Private Sub LoadEmailMarketingScheduleFile()
        Dim sFile As String
        Dim xRoot As Xml.XmlElement
        Dim xNode As Xml.XmlElement

        sFile = msApplicationRoot & "DORLEMEXEmailMarketingSchedule.xml"

        Try
            mXMLEmailMarketingSchedule = New Xml.XmlDocument()
            If Microsoft.VisualBasic.FileIO.FileSystem.FileExists(sFile) Then
                mXMLEmailMarketingSchedule.Load(sFile)
            Else
                xRoot = mXMLEmailMarketingSchedule.CreateElement("emailMarketing")

                xNode = mXMLEmailMarketingSchedule.CreateElement("scheduledTime")
                xNode.InnerText = Now.Date.AddHours(23).ToString()
                xRoot.AppendChild(xNode)

                mXMLEmailMarketingSchedule.AppendChild(xRoot)
                mXMLEmailMarketingSchedule.Save(sFile)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LoadScheduleUpdateFile()
        Dim sFile As String

        sFile = msApplicationRoot & "DORLEMEXScheduleUpdate.xml"

        Try
            mXMLScheduleUpdate = New Xml.XmlDocument()
            ' A missing or unreadable file leaves the document Nothing; readers then fall back to
            ' now, and writers create an empty sites root.
            mXMLScheduleUpdate.Load(sFile)
        Catch ex As Exception
            mXMLScheduleUpdate = Nothing
        End Try
    End Sub

    Private Function WriteScheduleUpdateFile() As Boolean
        Try
            ' Errors are reported through SaveConfigError, the same field SaveConfig uses.
            mXMLScheduleUpdate.Save(msApplicationRoot & "DORLEMEXScheduleUpdate.xml")
            Return True
        Catch ex As Exception
            msSaveConfigError = ex.Message & "; " & ex.StackTrace
            Return False
        End Try
    End Function

    Private Sub LoadDailyTasksFile()
        Dim sFile As String

        sFile = msApplicationRoot & "DORLEMEXDailyTasks.xml"

        Try
            mXMLDailyTasks = New Xml.XmlDocument()
            ' Same pattern as the schedule file: any load failure leaves Nothing for the getter
            ' and saver to handle.
            mXMLDailyTasks.Load(sFile)
        Catch ex As Exception
            mXMLDailyTasks = Nothing
        End Try
    End Sub

    Private Function WriteDailyTasksFile() As Boolean
        Try
            mXMLDailyTasks.Save(msApplicationRoot & "DORLEMEXDailyTasks.xml")
            Return True
        Catch ex As Exception
            msSaveConfigError = ex.Message & "; " & ex.StackTrace
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored email marketing time, or now when the document or node is missing or its
    ''' text does not parse as a date.
    ''' </summary>
    Private Function GetEmailMarketingScheduleTime() As Date
        Dim dtTime As Date
        Dim i As Int16

        dtTime = Now
        If Not IsNothing(mXMLEmailMarketingSchedule) Then
            Try
                dtTime = u.OverrideBlank(CDate(mXMLEmailMarketingSchedule.SelectSingleNode("emailMarketing/scheduledTime").InnerText), Now, "")
            Catch ex As Exception

            Finally
                ' Runs on every path, so a failed parse in the Try still ends with a usable date.
                dtTime = u.OverrideBlank(dtTime, Now, "")
            End Try
        Else
            dtTime = Now()
        End If

        Return dtTime
    End Function

    ''' <summary>
    ''' Reloads the file first, which creates it when missing, so the scheduledTime node exists
    ''' before it is written. Errors are ignored.
    ''' </summary>
    Public Sub SaveEmailMarketingScheduleTime(timeValue As Date)
        Try
            LoadEmailMarketingScheduleFile()
            Dim xRoot As Xml.XmlElement
            xRoot = mXMLEmailMarketingSchedule.SelectSingleNode("emailMarketing/scheduledTime")
            ' The date is converted to text in the thread's culture, which the constructor fixed
            ' to en-US.
            xRoot.InnerText = timeValue
            mXMLEmailMarketingSchedule.Save(msApplicationRoot & "DORLEMEXEmailMarketingSchedule.xml")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the AutoScheduleTime of the first site child whose id matches, or now when there is
    ''' no document, no match or a read error.
    ''' </summary>
    Private Function GetAutoScheduleTime(SiteID As String) As Date
        Dim dtTime As Date
        Dim xRoot As Xml.XmlElement
        Dim xNode As Xml.XmlNode
        Dim i As Int16

        dtTime = Now
        If Not IsNothing(mXMLScheduleUpdate) Then
            Try
                xRoot = mXMLScheduleUpdate.DocumentElement
                If Not xRoot Is Nothing Then
                    For i = 0 To xRoot.ChildNodes.Count - 1
                        xNode = xRoot.ChildNodes(i)
                        If Not IsNothing(xNode) Then
                            If u.XMLGetAttrValue(xNode, "id") = SiteID Then
                                ' A blank node value falls back to now.
                                dtTime = u.OverrideBlank(u.XMLGetNodeValue(xNode, "AutoScheduleTime", Nothing), Now, "")
                                Exit For
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception

            Finally
                dtTime = u.OverrideBlank(dtTime, Now, "")
            End Try
        Else
            dtTime = Now()
        End If

        Return dtTime
    End Function

    ''' <summary>
    ''' Same lookup as GetAutoScheduleTime, but over the daily tasks document.
    ''' </summary>
    Private Function GetAutoDailyTasksTime(SiteID As String) As Date
        Dim dtTime As Date
        Dim xRoot As Xml.XmlElement
        Dim xNode As Xml.XmlNode
        Dim i As Int16

        dtTime = Now
        If Not IsNothing(mXMLDailyTasks) Then
            Try
                xRoot = mXMLDailyTasks.DocumentElement
                If Not xRoot Is Nothing Then
                    For i = 0 To xRoot.ChildNodes.Count - 1
                        xNode = xRoot.ChildNodes(i)
                        If Not IsNothing(xNode) Then
                            If u.XMLGetAttrValue(xNode, "id") = SiteID Then
                                dtTime = u.OverrideBlank(u.XMLGetNodeValue(xNode, "AutoScheduleTime", Nothing), Now, "")
                                Exit For
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception

            Finally
                dtTime = u.OverrideBlank(dtTime, Now, "")
            End Try
        Else
            dtTime = Now()
        End If

        Return dtTime
    End Function

    ''' <summary>
    ''' Writes the time into every site child whose id matches, since the loop does not stop at the
    ''' first, and appends a new site child when none matches. Errors are ignored.
    ''' </summary>
    Private Sub SaveAutoScheduleTime(SiteID As String, AutoScheduleTime As Date)
        If IsNothing(mXMLScheduleUpdate) Then CreateAutoScheduleTime()

        Try
            Dim xRoot As Xml.XmlElement
            xRoot = mXMLScheduleUpdate.DocumentElement

            Dim xNode As Xml.XmlNode
            Dim n As Int16
            Dim bFoundIt As Boolean

            For n = 0 To xRoot.ChildNodes.Count - 1
                xNode = xRoot.ChildNodes(n)
                If Not IsNothing(xNode) Then
                    If u.XMLGetAttrValue(xNode, "id") = SiteID Then
                        bFoundIt = True
                        u.XMLSetNodeValue(mXMLScheduleUpdate, xNode, "AutoScheduleTime", AutoScheduleTime.ToString, False)
                    End If
                End If
            Next

            If Not bFoundIt Then
                xNode = u.XMLAppendChild(mXMLScheduleUpdate, xRoot, "site", "", False)
                u.XMLSetAttrValue(mXMLScheduleUpdate, xNode, "id", SiteID)
                u.XMLAppendChild(mXMLScheduleUpdate, xNode, "AutoScheduleTime", AutoScheduleTime.ToString, False)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' An empty sites root is all the save and new-site code needs in order to append children.
    ''' </summary>
    Private Sub CreateAutoScheduleTime()
        mXMLScheduleUpdate = New Xml.XmlDocument()
        mXMLScheduleUpdate.LoadXml("<sites></sites>")
    End Sub
    ''' <summary>
    ''' Same update-or-append logic as SaveAutoScheduleTime, but on the daily tasks document.
    ''' </summary>
    Private Sub SaveAutoDailyTasksTime(SiteID As String, AutoDailyTasksTime As Date)
        If IsNothing(mXMLDailyTasks) Then CreateAutoDailyTaskTime()

        Try
            Dim xRoot As Xml.XmlElement
            xRoot = mXMLDailyTasks.DocumentElement

            Dim xNode As Xml.XmlNode
            Dim n As Int16
            Dim bFoundIt As Boolean

            For n = 0 To xRoot.ChildNodes.Count - 1
                xNode = xRoot.ChildNodes(n)
                If Not IsNothing(xNode) Then
                    If u.XMLGetAttrValue(xNode, "id") = SiteID Then
                        bFoundIt = True
                        u.XMLSetNodeValue(mXMLDailyTasks, xNode, "AutoScheduleTime", AutoDailyTasksTime.ToString, False)
                    End If
                End If
            Next

            If Not bFoundIt Then
                xNode = u.XMLAppendChild(mXMLDailyTasks, xRoot, "site", "", False)
                u.XMLSetAttrValue(mXMLDailyTasks, xNode, "id", SiteID)
                u.XMLAppendChild(mXMLDailyTasks, xNode, "AutoScheduleTime", AutoDailyTasksTime.ToString, False)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Empty sites root used when the daily tasks file failed to load.
    ''' </summary>
    Private Sub CreateAutoDailyTaskTime()
        mXMLDailyTasks = New Xml.XmlDocument()
        mXMLDailyTasks.LoadXml("<sites></sites>")
    End Sub
End Class
