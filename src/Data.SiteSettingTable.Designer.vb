Option Strict Off
Option Explicit On

Partial Public Class Data
    Inherits Global.System.Data.DataSet
    
    <Global.System.Serializable(),  _
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>  _
    Partial Public Class ReleaseDataTable
        Inherits Global.System.Data.TypedTableBase(Of ReleaseRow)
        
        Private columnReleaseKey As Global.System.Data.DataColumn
        
        Private columnReleaseID As Global.System.Data.DataColumn
        
        Private columnBackupDatabase As Global.System.Data.DataColumn
        
        Private columnPriority As Global.System.Data.DataColumn
        
        Private columnDescription As Global.System.Data.DataColumn
        
        Private columnInstallOrder As Global.System.Data.DataColumn
        
        Private columnDateDownloaded As Global.System.Data.DataColumn
        
        Private columnDateInstalled As Global.System.Data.DataColumn
        
        Private columnLogText As Global.System.Data.DataColumn
        
        Private columnPriorityName As Global.System.Data.DataColumn
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Event ReleaseRowChanging As ReleaseRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Event ReleaseRowChanged As ReleaseRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Event ReleaseRowDeleting As ReleaseRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Event ReleaseRowDeleted As ReleaseRowChangeEventHandler
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub New()
            MyBase.New
            Me.TableName = "Release"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
        
    End Class
    
    Partial Public Class SiteSettingDataTable
        Inherits Global.System.Data.TypedTableBase(Of SiteSettingRow)
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Friend  Sub InitVars()
            Me.columnSiteID = MyBase.Columns("SiteID")
            Me.columnSiteName = MyBase.Columns("SiteName")
            Me.columnWebPath = MyBase.Columns("WebPath")
            Me.columnFilePath = MyBase.Columns("FilePath")
            Me.columnDBServer = MyBase.Columns("DBServer")
            Me.columnDBDatabase = MyBase.Columns("DBDatabase")
            Me.columnDBUserID = MyBase.Columns("DBUserID")
            Me.columnDBPassword = MyBase.Columns("DBPassword")
            Me.columnSMTPServer = MyBase.Columns("SMTPServer")
            Me.columnSMTPUserID = MyBase.Columns("SMTPUserID")
            Me.columnSMTPPassword = MyBase.Columns("SMTPPassword")
            Me.columnSMTPPort = MyBase.Columns("SMTPPort")
            Me.columnSMTPAuthMethod = MyBase.Columns("SMTPAuthMethod")
            Me.columnSMTPSSL = MyBase.Columns("SMTPSSL")
            Me.columnPOPProcess = MyBase.Columns("POPProcess")
            Me.columnPOPServer = MyBase.Columns("POPServer")
            Me.columnPOPUserID = MyBase.Columns("POPUserID")
            Me.columnPOPPassword = MyBase.Columns("POPPassword")
            Me.columnPOPPort = MyBase.Columns("POPPort")
            Me.columnQAEmailAddress = MyBase.Columns("QAEmailAddress")
            Me.columnRegistrationKey = MyBase.Columns("RegistrationKey")
            Me.columnAutoScheduleRun = MyBase.Columns("AutoScheduleRun")
            Me.columnAutoScheduleTime = MyBase.Columns("AutoScheduleTime")
            Me.columnNotificationRun = MyBase.Columns("NotificationRun")
            Me.columnNotificationTime = MyBase.Columns("NotificationTime")
            Me.columnCalendarRun = MyBase.Columns("CalendarRun")
            Me.columnProcessAtStart = MyBase.Columns("ProcessAtStart")
            Me.columnAutoCheckUpdate = MyBase.Columns("AutoCheckUpdate")
            Me.columnAutoInstallUpdate = MyBase.Columns("AutoInstallUpdate")
            Me.columnCheckTime = MyBase.Columns("CheckTime")
            Me.columnNotifyEmail = MyBase.Columns("NotifyEmail")
            Me.columnIPAddress = MyBase.Columns("IPAddress")
            Me.columnWebDBServer = MyBase.Columns("WebDBServer")
            Me.columnWebDBDatabase = MyBase.Columns("WebDBDatabase")
            Me.columnWebDBUserID = MyBase.Columns("WebDBUserID")
            Me.columnWebDBPassword = MyBase.Columns("WebDBPassword")
            Me.columnWebSMTPServer = MyBase.Columns("WebSMTPServer")
            Me.columnWebSMTPUserID = MyBase.Columns("WebSMTPUserID")
            Me.columnWebSMTPPassword = MyBase.Columns("WebSMTPPassword")
            Me.columnWebSMTPPort = MyBase.Columns("WebSMTPPort")
            Me.columnWebSMTPAuthMethod = MyBase.Columns("WebSMTPAuthMethod")
            Me.columnWebSMTPSSL = MyBase.Columns("WebSMTPSSL")
            Me.columnWebFileRoot = MyBase.Columns("WebFileRoot")
            Me.columnWebTimeZoneIndex = MyBase.Columns("WebTimeZoneIndex")
            Me.columnWebDAFileIndex = MyBase.Columns("WebDAFileIndex")
            Me.columnWebPublicSiteAddress = MyBase.Columns("WebPublicSiteAddress")
            Me.columnWebInstallLocation = MyBase.Columns("WebInstallLocation")
            Me.columnWebHelpLocation = MyBase.Columns("WebHelpLocation")
            Me.columnWebDownLoadChunkSize = MyBase.Columns("WebDownLoadChunkSize")
            Me.columnProcID = MyBase.Columns("ProcID")
            Me.columnForeColor = MyBase.Columns("ForeColor")
            Me.columnBackColor = MyBase.Columns("BackColor")
            Me.columnCommonFilePath = MyBase.Columns("CommonFilePath")
            Me.columnWebFarm = MyBase.Columns("WebFarm")
            Me.columnImportRun = MyBase.Columns("ImportRun")
            Me.columnDiaryEmailsRun = MyBase.Columns("DiaryEmailsRun")
            Me.columnLDAPServer = MyBase.Columns("LDAPServer")
            Me.columnLDAPRootDN = MyBase.Columns("LDAPRootDN")
            Me.columnLDAPTimeout = MyBase.Columns("LDAPTimeout")
            Me.columnLDAPServerPort = MyBase.Columns("LDAPServerPort")
            Me.columnLDAPUserID = MyBase.Columns("LDAPUserID")
            Me.columnLDAPPassword = MyBase.Columns("LDAPPassword")
            Me.columnLDAPUseAD = MyBase.Columns("LDAPUseAD")
            Me.columnLDAPSearchAttr = MyBase.Columns("LDAPSearchAttr")
            Me.columnLDAPUseSSL = MyBase.Columns("LDAPUseSSL")
            Me.columnLDAPSSLMode = MyBase.Columns("LDAPSSLMode")
            Me.columnLDAPVersion = MyBase.Columns("LDAPVersion")
            Me.columnLDAPSearchScope = MyBase.Columns("LDAPSearchScope")
            Me.columnRegistrationKey2 = MyBase.Columns("RegistrationKey2")
            Me.columnAutoDailyTasksTime = MyBase.Columns("AutoDailyTasksTime")
            Me.columnWebDavFilePath = MyBase.Columns("WebDavFilePath")
            Me.columnTMEncryptDB = MyBase.Columns("TMEncryptDB")
            Me.columnWebEncryptDB = MyBase.Columns("WebEncryptDB")
            Me.columnSMTPPath = MyBase.Columns("SMTPPath")
            Me.columnNonSSOPrefix = MyBase.Columns("NonSSOPrefix")
            Me.columnGoogleCalendarOAuthClientID = MyBase.Columns("GoogleCalendarOAuthClientID")
            Me.columnGoogleCalendarOAuthClientSecret = MyBase.Columns("GoogleCalendarOAuthClientSecret")
            Me.columnGoogleEmailOAuthClientID = MyBase.Columns("GoogleEmailOAuthClientID")
            Me.columnGoogleEmailOAuthClientSecret = MyBase.Columns("GoogleEmailOAuthClientSecret")
            Me.columnGoogleSMTPOAuthClientID = MyBase.Columns("GoogleSMTPOAuthClientID")
            Me.columnGoogleSMTPOAuthClientSecret = MyBase.Columns("GoogleSMTPOAuthClientSecret")
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Private Sub InitClass()
            Me.columnSiteID = New Global.System.Data.DataColumn("SiteID", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSiteID)
            Me.columnSiteName = New Global.System.Data.DataColumn("SiteName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSiteName)
            Me.columnWebPath = New Global.System.Data.DataColumn("WebPath", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWebPath)
            Me.columnFilePath = New Global.System.Data.DataColumn("FilePath", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFilePath)
            Me.columnDBServer = New Global.System.Data.DataColumn("DBServer", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDBServer)
            Me.columnDBDatabase = New Global.System.Data.DataColumn("DBDatabase", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDBDatabase)
            Me.columnDBUserID = New Global.System.Data.DataColumn("DBUserID", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDBUserID)
            Me.columnDBPassword = New Global.System.Data.DataColumn("DBPassword", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDBPassword)
            Me.columnSMTPServer = New Global.System.Data.DataColumn("SMTPServer", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSMTPServer)
            Me.columnSMTPUserID = New Global.System.Data.DataColumn("SMTPUserID", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSMTPUserID)
            Me.columnSMTPPassword = New Global.System.Data.DataColumn("SMTPPassword", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSMTPPassword)
            Me.columnSMTPPort = New Global.System.Data.DataColumn("SMTPPort", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSMTPPort)
            Me.columnSMTPAuthMethod = New Global.System.Data.DataColumn("SMTPAuthMethod", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSMTPAuthMethod)
            Me.columnSMTPSSL = New Global.System.Data.DataColumn("SMTPSSL", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSMTPSSL)
            Me.columnPOPProcess = New Global.System.Data.DataColumn("POPProcess", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPOPProcess)
            Me.columnPOPServer = New Global.System.Data.DataColumn("POPServer", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPOPServer)
            Me.columnPOPUserID = New Global.System.Data.DataColumn("POPUserID", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPOPUserID)
            Me.columnPOPPassword = New Global.System.Data.DataColumn("POPPassword", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPOPPassword)
            Me.columnPOPPort = New Global.System.Data.DataColumn("POPPort", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPOPPort)
            Me.columnQAEmailAddress = New Global.System.Data.DataColumn("QAEmailAddress", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQAEmailAddress)
            Me.columnRegistrationKey = New Global.System.Data.DataColumn("RegistrationKey", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRegistrationKey)
            Me.columnAutoScheduleRun = New Global.System.Data.DataColumn("AutoScheduleRun", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAutoScheduleRun)
            Me.columnAutoScheduleTime = New Global.System.Data.DataColumn("AutoScheduleTime", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAutoScheduleTime)
            Me.columnNotificationRun = New Global.System.Data.DataColumn("NotificationRun", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNotificationRun)
            Me.columnNotificationTime = New Global.System.Data.DataColumn("NotificationTime", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNotificationTime)
            Me.columnCalendarRun = New Global.System.Data.DataColumn("CalendarRun", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCalendarRun)
            Me.columnProcessAtStart = New Global.System.Data.DataColumn("ProcessAtStart", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnProcessAtStart)
            Me.columnAutoCheckUpdate = New Global.System.Data.DataColumn("AutoCheckUpdate", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAutoCheckUpdate)
            Me.columnAutoInstallUpdate = New Global.System.Data.DataColumn("AutoInstallUpdate", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAutoInstallUpdate)
            Me.columnCheckTime = New Global.System.Data.DataColumn("CheckTime", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCheckTime)
            Me.columnNotifyEmail = New Global.System.Data.DataColumn("NotifyEmail", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNotifyEmail)
            Me.columnIPAddress = New Global.System.Data.DataColumn("IPAddress", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIPAddress)
            Me.columnWebDBServer = New Global.System.Data.DataColumn("WebDBServer", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWebDBServer)
            Me.columnWebDBDatabase = New Global.System.Data.DataColumn("WebDBDatabase", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWebDBDatabase)
            Me.columnWebDBUserID = New Global.System.Data.DataColumn("WebDBUserID", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWebDBUserID)
            Me.columnWebDBPassword = New Global.System.Data.DataColumn("WebDBPassword", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWebDBPassword)
            Me.columnWebSMTPServer = New Global.System.Data.DataColumn("WebSMTPServer", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWebSMTPServer)
            Me.columnWebSMTPUserID = New Global.System.Data.DataColumn("WebSMTPUserID", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWebSMTPUserID)
            Me.columnWebSMTPPassword = New Global.System.Data.DataColumn("WebSMTPPassword", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWebSMTPPassword)
            Me.columnWebSMTPPort = New Global.System.Data.DataColumn("WebSMTPPort", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWebSMTPPort)
            Me.columnWebSMTPAuthMethod = New Global.System.Data.DataColumn("WebSMTPAuthMethod", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWebSMTPAuthMethod)
            Me.columnWebSMTPSSL = New Global.System.Data.DataColumn("WebSMTPSSL", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWebSMTPSSL)
            Me.columnWebFileRoot = New Global.System.Data.DataColumn("WebFileRoot", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWebFileRoot)
            Me.columnWebTimeZoneIndex = New Global.System.Data.DataColumn("WebTimeZoneIndex", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWebTimeZoneIndex)
            Me.columnWebDAFileIndex = New Global.System.Data.DataColumn("WebDAFileIndex", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWebDAFileIndex)
            Me.columnWebPublicSiteAddress = New Global.System.Data.DataColumn("WebPublicSiteAddress", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWebPublicSiteAddress)
            Me.columnWebInstallLocation = New Global.System.Data.DataColumn("WebInstallLocation", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWebInstallLocation)
            Me.columnWebHelpLocation = New Global.System.Data.DataColumn("WebHelpLocation", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWebHelpLocation)
            Me.columnWebDownLoadChunkSize = New Global.System.Data.DataColumn("WebDownLoadChunkSize", GetType(Long), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWebDownLoadChunkSize)
            Me.columnProcID = New Global.System.Data.DataColumn("ProcID", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnProcID)
            Me.columnForeColor = New Global.System.Data.DataColumn("ForeColor", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnForeColor)
            Me.columnBackColor = New Global.System.Data.DataColumn("BackColor", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnBackColor)
            Me.columnCommonFilePath = New Global.System.Data.DataColumn("CommonFilePath", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCommonFilePath)
            Me.columnWebFarm = New Global.System.Data.DataColumn("WebFarm", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWebFarm)
            Me.columnImportRun = New Global.System.Data.DataColumn("ImportRun", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnImportRun)
            Me.columnDiaryEmailsRun = New Global.System.Data.DataColumn("DiaryEmailsRun", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDiaryEmailsRun)
            Me.columnLDAPServer = New Global.System.Data.DataColumn("LDAPServer", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLDAPServer)
            Me.columnLDAPRootDN = New Global.System.Data.DataColumn("LDAPRootDN", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLDAPRootDN)
            Me.columnLDAPTimeout = New Global.System.Data.DataColumn("LDAPTimeout", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLDAPTimeout)
            Me.columnLDAPServerPort = New Global.System.Data.DataColumn("LDAPServerPort", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLDAPServerPort)
            Me.columnLDAPUserID = New Global.System.Data.DataColumn("LDAPUserID", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLDAPUserID)
            Me.columnLDAPPassword = New Global.System.Data.DataColumn("LDAPPassword", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLDAPPassword)
            Me.columnLDAPUseAD = New Global.System.Data.DataColumn("LDAPUseAD", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLDAPUseAD)
            Me.columnLDAPSearchAttr = New Global.System.Data.DataColumn("LDAPSearchAttr", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLDAPSearchAttr)
            Me.columnLDAPUseSSL = New Global.System.Data.DataColumn("LDAPUseSSL", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLDAPUseSSL)
            Me.columnLDAPSSLMode = New Global.System.Data.DataColumn("LDAPSSLMode", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLDAPSSLMode)
            Me.columnLDAPVersion = New Global.System.Data.DataColumn("LDAPVersion", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLDAPVersion)
            Me.columnLDAPSearchScope = New Global.System.Data.DataColumn("LDAPSearchScope", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLDAPSearchScope)
            Me.columnRegistrationKey2 = New Global.System.Data.DataColumn("RegistrationKey2", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRegistrationKey2)
            Me.columnAutoDailyTasksTime = New Global.System.Data.DataColumn("AutoDailyTasksTime", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAutoDailyTasksTime)
            Me.columnWebDavFilePath = New Global.System.Data.DataColumn("WebDavFilePath", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWebDavFilePath)
            Me.columnTMEncryptDB = New Global.System.Data.DataColumn("TMEncryptDB", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTMEncryptDB)
            Me.columnWebEncryptDB = New Global.System.Data.DataColumn("WebEncryptDB", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWebEncryptDB)
            Me.columnSMTPPath = New Global.System.Data.DataColumn("SMTPPath", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSMTPPath)
            Me.columnNonSSOPrefix = New Global.System.Data.DataColumn("NonSSOPrefix", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNonSSOPrefix)
            Me.columnGoogleCalendarOAuthClientID = New Global.System.Data.DataColumn("GoogleCalendarOAuthClientID", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnGoogleCalendarOAuthClientID)
            Me.columnGoogleCalendarOAuthClientSecret = New Global.System.Data.DataColumn("GoogleCalendarOAuthClientSecret", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnGoogleCalendarOAuthClientSecret)
            Me.columnGoogleEmailOAuthClientID = New Global.System.Data.DataColumn("GoogleEmailOAuthClientID", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnGoogleEmailOAuthClientID)
            Me.columnGoogleEmailOAuthClientSecret = New Global.System.Data.DataColumn("GoogleEmailOAuthClientSecret", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnGoogleEmailOAuthClientSecret)
            Me.columnGoogleSMTPOAuthClientID = New Global.System.Data.DataColumn("GoogleSMTPOAuthClientID", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnGoogleSMTPOAuthClientID)
            Me.columnGoogleSMTPOAuthClientSecret = New Global.System.Data.DataColumn("GoogleSMTPOAuthClientSecret", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnGoogleSMTPOAuthClientSecret)
            Me.columnProcessAtStart.DefaultValue = CType(false,Boolean)
            Me.columnAutoCheckUpdate.DefaultValue = CType(false,Boolean)
            Me.columnAutoInstallUpdate.DefaultValue = CType(false,Boolean)
            Me.columnNotifyEmail.DefaultValue = CType("""""",String)
            Me.columnWebFarm.AllowDBNull = false
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function NewSiteSettingRow() As SiteSettingRow
            Return CType(Me.NewRow,SiteSettingRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New SiteSettingRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(SiteSettingRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            RaiseEvent SiteSettingRowChanged(Me, New SiteSettingRowChangeEvent(CType(e.Row,SiteSettingRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            RaiseEvent SiteSettingRowChanging(Me, New SiteSettingRowChangeEvent(CType(e.Row,SiteSettingRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            RaiseEvent SiteSettingRowDeleted(Me, New SiteSettingRowChangeEvent(CType(e.Row,SiteSettingRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            RaiseEvent SiteSettingRowDeleting(Me, New SiteSettingRowChangeEvent(CType(e.Row,SiteSettingRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub RemoveSiteSettingRow(ByVal row As SiteSettingRow)
            Me.Rows.Remove(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As Data = New Data()
            Dim any1 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            any1.MinOccurs = New Decimal(0)
            any1.MaxOccurs = Decimal.MaxValue
            any1.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            Dim any2 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            any2.MinOccurs = New Decimal(1)
            any2.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            Dim attribute1 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute1.Name = "namespace"
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute2.Name = "tableTypeName"
            attribute2.FixedValue = "SiteSettingDataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            Dim dsSchema As Global.System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
            If xs.Contains(dsSchema.TargetNamespace) Then
                Dim s1 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Dim s2 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Try 
                    Dim schema As Global.System.Xml.Schema.XmlSchema = Nothing
                    dsSchema.Write(s1)
                    Dim schemas As Global.System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                    Do While schemas.MoveNext
                        schema = CType(schemas.Current,Global.System.Xml.Schema.XmlSchema)
                        s2.SetLength(0)
                        schema.Write(s2)
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0
                            
                            Do While ((s1.Position <> s1.Length)  _
                                        AndAlso (s1.ReadByte = s2.ReadByte))
                                
                                
                            Loop
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If
                        
                    Loop
                Finally
                    If (Not (s1) Is Nothing) Then
                        s1.Close
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close
                    End If
                End Try
            End If
            xs.Add(dsSchema)
            Return type
        End Function
    End Class
    
End Class
