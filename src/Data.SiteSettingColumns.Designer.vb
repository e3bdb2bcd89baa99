Partial Public Class Data
    Inherits Global.System.Data.DataSet
    
    Partial Public Class SiteSettingDataTable
        Inherits Global.System.Data.TypedTableBase(Of SiteSettingRow)
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property AutoCheckUpdateColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAutoCheckUpdate
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property AutoInstallUpdateColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAutoInstallUpdate
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property CheckTimeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCheckTime
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property NotifyEmailColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNotifyEmail
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property IPAddressColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIPAddress
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property WebDBServerColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWebDBServer
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property WebDBDatabaseColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWebDBDatabase
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property WebDBUserIDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWebDBUserID
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property WebDBPasswordColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWebDBPassword
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property WebSMTPServerColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWebSMTPServer
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property WebSMTPUserIDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWebSMTPUserID
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property WebSMTPPasswordColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWebSMTPPassword
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property WebSMTPPortColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWebSMTPPort
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property WebSMTPAuthMethodColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWebSMTPAuthMethod
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property WebSMTPSSLColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWebSMTPSSL
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property WebFileRootColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWebFileRoot
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property WebTimeZoneIndexColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWebTimeZoneIndex
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property WebDAFileIndexColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWebDAFileIndex
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property WebPublicSiteAddressColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWebPublicSiteAddress
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property WebInstallLocationColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWebInstallLocation
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property WebHelpLocationColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWebHelpLocation
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property WebDownLoadChunkSizeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWebDownLoadChunkSize
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property ProcIDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnProcID
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property ForeColorColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnForeColor
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property BackColorColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnBackColor
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property CommonFilePathColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCommonFilePath
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property WebFarmColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWebFarm
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property ImportRunColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnImportRun
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property DiaryEmailsRunColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDiaryEmailsRun
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property LDAPServerColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLDAPServer
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property LDAPRootDNColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLDAPRootDN
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property LDAPTimeoutColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLDAPTimeout
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property LDAPServerPortColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLDAPServerPort
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property LDAPUserIDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLDAPUserID
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property LDAPPasswordColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLDAPPassword
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property LDAPUseADColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLDAPUseAD
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property LDAPSearchAttrColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLDAPSearchAttr
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property LDAPUseSSLColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLDAPUseSSL
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property LDAPSSLModeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLDAPSSLMode
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property LDAPVersionColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLDAPVersion
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property LDAPSearchScopeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLDAPSearchScope
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property RegistrationKey2Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnRegistrationKey2
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property AutoDailyTasksTimeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAutoDailyTasksTime
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property WebDavFilePathColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWebDavFilePath
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property TMEncryptDBColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTMEncryptDB
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property WebEncryptDBColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWebEncryptDB
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property SMTPPathColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSMTPPath
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property NonSSOPrefixColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNonSSOPrefix
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property GoogleCalendarOAuthClientIDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnGoogleCalendarOAuthClientID
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property GoogleCalendarOAuthClientSecretColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnGoogleCalendarOAuthClientSecret
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property GoogleEmailOAuthClientIDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnGoogleEmailOAuthClientID
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property GoogleEmailOAuthClientSecretColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnGoogleEmailOAuthClientSecret
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property GoogleSMTPOAuthClientIDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnGoogleSMTPOAuthClientID
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property GoogleSMTPOAuthClientSecretColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnGoogleSMTPOAuthClientSecret
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0"), _
         Global.System.ComponentModel.Browsable(False)>  _
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Default ReadOnly Property Item(ByVal index As Integer) As SiteSettingRow
            Get
                Return CType(Me.Rows(index),SiteSettingRow)
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Overloads Sub AddSiteSettingRow(ByVal row As SiteSettingRow)
            Me.Rows.Add(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Overloads Function AddSiteSettingRow(ByVal SiteID As String, ByVal SiteName As String, ByVal WebPath As String, ByVal FilePath As String, ByVal DBServer As String, ByVal DBDatabase As String, ByVal DBUserID As String, ByVal DBPassword As String, ByVal SMTPServer As String, ByVal SMTPUserID As String, ByVal SMTPPassword As String, ByVal SMTPPort As String, ByVal SMTPAuthMethod As String, ByVal SMTPSSL As String, ByVal POPProcess As Boolean, ByVal POPServer As String, ByVal POPUserID As String, ByVal POPPassword As String, ByVal POPPort As String, ByVal QAEmailAddress As String, ByVal RegistrationKey As String, ByVal AutoScheduleRun As Boolean, ByVal AutoScheduleTime As Date, ByVal NotificationRun As Boolean, ByVal NotificationTime As Date, ByVal CalendarRun As Boolean, ByVal ProcessAtStart As Boolean, ByVal AutoCheckUpdate As Boolean, ByVal AutoInstallUpdate As Boolean, ByVal CheckTime As Date, ByVal NotifyEmail As String, ByVal IPAddress As String, ByVal WebDBServer As String, ByVal WebDBDatabase As String, ByVal WebDBUserID As String, ByVal WebDBPassword As String, ByVal WebSMTPServer As String, ByVal WebSMTPUserID As String, ByVal WebSMTPPassword As String, ByVal WebSMTPPort As String, ByVal WebSMTPAuthMethod As String, ByVal WebSMTPSSL As String, ByVal WebFileRoot As String, ByVal WebTimeZoneIndex As Integer, ByVal WebDAFileIndex As String, ByVal WebPublicSiteAddress As String, ByVal WebInstallLocation As String, ByVal WebHelpLocation As String, ByVal WebDownLoadChunkSize As Long, ByVal ProcID As String, ByVal ForeColor As String, ByVal BackColor As String, ByVal CommonFilePath As String, ByVal WebFarm As Boolean, ByVal ImportRun As Boolean, ByVal DiaryEmailsRun As Boolean, ByVal LDAPServer As String, ByVal LDAPRootDN As String, ByVal LDAPTimeout As String, ByVal LDAPServerPort As String, ByVal LDAPUserID As String, ByVal LDAPPassword As String, ByVal LDAPUseAD As Boolean, ByVal LDAPSearchAttr As String, ByVal LDAPUseSSL As String, ByVal LDAPSSLMode As String, ByVal LDAPVersion As String, ByVal LDAPSearchScope As String, ByVal RegistrationKey2 As String, ByVal AutoDailyTasksTime As String, ByVal WebDavFilePath As String, ByVal TMEncryptDB As String, ByVal WebEncryptDB As String, ByVal SMTPPath As String, ByVal NonSSOPrefix As String, ByVal GoogleCalendarOAuthClientID As String, ByVal GoogleCalendarOAuthClientSecret As String, ByVal GoogleEmailOAuthClientID As String, ByVal GoogleEmailOAuthClientSecret As String, ByVal GoogleSMTPOAuthClientID As String, ByVal GoogleSMTPOAuthClientSecret As String) As SiteSettingRow
            Dim rowSiteSettingRow As SiteSettingRow = CType(Me.NewRow,SiteSettingRow)
            Dim columnValuesArray() As Object = New Object() {SiteID, SiteName, WebPath, FilePath, DBServer, DBDatabase, DBUserID, DBPassword, SMTPServer, SMTPUserID, SMTPPassword, SMTPPort, SMTPAuthMethod, SMTPSSL, POPProcess, POPServer, POPUserID, POPPassword, POPPort, QAEmailAddress, RegistrationKey, AutoScheduleRun, AutoScheduleTime, NotificationRun, NotificationTime, CalendarRun, ProcessAtStart, AutoCheckUpdate, AutoInstallUpdate, CheckTime, NotifyEmail, IPAddress, WebDBServer, WebDBDatabase, WebDBUserID, WebDBPassword, WebSMTPServer, WebSMTPUserID, WebSMTPPassword, WebSMTPPort, WebSMTPAuthMethod, WebSMTPSSL, WebFileRoot, WebTimeZoneIndex, WebDAFileIndex, WebPublicSiteAddress, WebInstallLocation, WebHelpLocation, WebDownLoadChunkSize, ProcID, ForeColor, BackColor, CommonFilePath, WebFarm, ImportRun, DiaryEmailsRun, LDAPServer, LDAPRootDN, LDAPTimeout, LDAPServerPort, LDAPUserID, LDAPPassword, LDAPUseAD, LDAPSearchAttr, LDAPUseSSL, LDAPSSLMode, LDAPVersion, LDAPSearchScope, RegistrationKey2, AutoDailyTasksTime, WebDavFilePath, TMEncryptDB, WebEncryptDB, SMTPPath, NonSSOPrefix, GoogleCalendarOAuthClientID, GoogleCalendarOAuthClientSecret, GoogleEmailOAuthClientID, GoogleEmailOAuthClientSecret, GoogleSMTPOAuthClientID, GoogleSMTPOAuthClientSecret}
            rowSiteSettingRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowSiteSettingRow)
            Return rowSiteSettingRow
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As SiteSettingDataTable = CType(MyBase.Clone,SiteSettingDataTable)
            cln.InitVars
            Return cln
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New SiteSettingDataTable()
        End Function
        
    End Class
    
End Class
