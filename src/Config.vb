''' <summary>
''' Holds the settings of one site as plain read-write properties, each backed by its own private
''' field, with no validation, no defaults beyond the field initializers, and no links between
''' properties. The settings fall into groups: site identity and paths, two parallel sets of
''' database and SMTP connection values (the second prefixed Web), schedule flags and times, update
''' options, display colors, LDAP options and OAuth client credentials. Constructing an instance
''' switches the calling thread's culture to en-US, so that thread's later formatting and parsing
''' follow en-US rules. Properties can be set in any order.
''' </summary>
Public Class Config

	Private msSiteID As String
	Private msOldSiteID As String
	Private msSiteName As String
	Private msWebPath As String
	Private msFilePath As String

	Private msDBServer As String
	Private msDBDatabase As String
	Private msDBUserID As String
	Private msDBPassword As String

	Private msSMTPServer As String
	Private msSMTPUserID As String
	Private msSMTPPassword As String
	Private msSMTPPort As String
	Private msSMTPAuthMethod As String
	''' <summary>
	''' Kept as an Integer rather than a Boolean and starts at 0. SMTPSSL passes any integer through
	''' unchanged, so the code that reads it decides which values mean anything.
	''' </summary>
	Private miSMTPSSL As Integer = 0

	Private msRegistrationKey As String
	Private msRegistrationKey2 As String


	Private mbAutoScheduleRun As Boolean
	Private mdteAutoScheduleTime As Date
	Private mdteAutoDailyTasksTime As Date
	Private mdteEmailMarketingScheduleTime As Date
	Private mbNotificationRun As Boolean
	Private mdteNotificationTime As Date
	Private mbCalendarRun As Boolean
	Private mbImportRun As Boolean
	Private mbDiaryEmailsRun As Boolean


	Private mbProcessAtStart As Boolean
	Private mbAutoCheckUpdate As Boolean
	Private mbAutoInstallUpdate As Boolean
	Private mdteCheckTime As Date
	Private msNotifyEmail As String
	Private msIPAddress As String

	''' <summary>
	''' Starts False explicitly, so NewInstance reads False until a caller sets it.
	''' </summary>
	Private mbNewInstance As Boolean = False

	Private msWebDBServer As String
	Private msWebDBDatabase As String
	Private msWebDBUserID As String
	Private msWebDBPassword As String

	Private msWebSMTPServer As String
	Private msWebSMTPUserID As String
	Private msWebSMTPPassword As String
	Private msWebSMTPPort As String
	Private msWebSMTPAuthMethod As String
	''' <summary>
	''' Starts at 0, like miSMTPSSL, but is a separate field, so changing one SSL setting never
	''' changes the other.
	''' </summary>
	Private miWebSMTPSSL As Integer = 0

	Private msSMTPPath As String
	Private msWebFileRoot As String
	Private miWebTimeZoneIndex As Integer
	Private msWebDAFileIndex As String
	Private msWebPublicSiteAddress As String
	Private msWebInstallLocation As String
	Private msWebHelpLocation As String

	''' <summary>
	''' This is the value WebDownLoadChunkSize returns until it is set. The setter accepts any Long,
	''' including zero or a negative number.
	''' </summary>
	Private mlWebDownLoadChunkSize As Long = 1024000

	Private msRelease As Data
	Private mbShowStatus As Boolean
	Private msAppPath As String
	Private msProcID As String
	Private mbRestartWeb As Boolean
	''' <summary>
	''' Despite the ms prefix, these fields hold Color values. Until set they hold the default
	''' Color, which is Color.Empty.
	''' </summary>
	Private msForeColor As Color
	Private msBackColor As Color
	Private mbUpdateWebConfig As Boolean

	Private msCommonFilePath As String

	Private mbWebFarm As Boolean
	''' <summary>
	''' The members take the implicit values 0, 1 and 2 in declaration order. The chosen value is
	''' stored in the Int16 field miLDAPSearchScope, so an unset scope reads back as BaseObject.
	''' </summary>
	Enum LDAPSearchScopeValues
		BaseObject
		SingleLevel
		WholeSubtree
	End Enum
	Private msLDAPServer As String
	Private msLDAPRootDN As String
	Private msLDAPTimeout As String
	Private msLDAPServerPort As String
	Private msLDAPUserID As String
	Private msLDAPPassword As String
	Private mbLDAPUseAD As Boolean
	Private msLDAPSearchAttr As String
	Private mbLDAPUseSSL As Boolean
	Private msLDAPSSLMode As String
	''' <summary>
	''' Stored as an Integer, although LDAPVersion exposes it as a String. The property converts the
	''' value in both directions.
	''' </summary>
	Private miLDAPVersion As Integer
	Private miLDAPSearchScope As Int16

	Private msWebDavFilePath As String

	Private mbTMEncryptDB As Boolean
	Private mbWebEncryptDB As Boolean

	Private msNonSSOPrefix As String

	Private msGoogleCalendarOAuthClientID As String
	Private msGoogleCalendarOAuthClientSecret As String
	Private msGoogleEmailOAuthClientID As String
	Private msGoogleEmailOAuthClientSecret As String
	Private msGoogleSMTPOAuthClientID As String
	Private msGoogleSMTPOAuthClientSecret As String

	''' <summary>
	''' A public field rather than a property, so callers read and write it directly. It starts
	''' False.
	''' </summary>
	Public loggingActive As Boolean = False

	''' <summary>
	''' Sets both cultures on the thread that runs the constructor and never restores them, so the
	''' change outlives this object. Other threads keep their own culture.
	''' </summary>
	Public Sub New()

		' CurrentCulture governs number and date formatting and parsing on this thread. With
		' en-US, for example, the decimal separator is a period and short dates put the month
		' before the day.
		System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
		' CurrentUICulture governs which localized resources the thread looks up.
		System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("en-US")
	End Sub

	Public Property UpdateWebConfig As Boolean
		Get
			Return mbUpdateWebConfig
		End Get
		Set(ByVal value As Boolean)
			mbUpdateWebConfig = value
		End Set
	End Property

	Public Property WebFarm As Boolean
		Get
			Return mbWebFarm
		End Get
		Set(ByVal value As Boolean)
			mbWebFarm = value
		End Set
	End Property

	''' <summary>
	''' Like every property here, the setter stores the value as given, including Nothing or an
	''' empty string, and the getter returns it unchanged.
	''' </summary>
	Public Property SiteID() As String
		Get
			Return msSiteID
		End Get
		Set(ByVal Value As String)
			msSiteID = Value
		End Set
	End Property
	Public Property ProcID() As String
		Get
			Return msProcID
		End Get
		Set(ByVal Value As String)
			msProcID = Value
		End Set
	End Property
	Public Property SiteName() As String
		Get
			Return msSiteName
		End Get
		Set(ByVal Value As String)
			msSiteName = Value
		End Set
	End Property
	Public Property WebPath() As String
		Get
			Return msWebPath
		End Get
		Set(ByVal Value As String)
			msWebPath = Value
		End Set
	End Property
	Public Property FilePath() As String
		Get
			Return msFilePath
		End Get
		Set(ByVal Value As String)
			msFilePath = Value
		End Set
	End Property
	Public Property DBServer() As String
		Get
			Return msDBServer
		End Get
		Set(ByVal Value As String)
			msDBServer = Value
		End Set
	End Property
	Public Property DBDatabase() As String
		Get
			Return msDBDatabase
		End Get
		Set(ByVal Value As String)
			msDBDatabase = Value
		End Set
	End Property
	Public Property DBUserID() As String
		Get
			Return msDBUserID
		End Get
		Set(ByVal Value As String)
			msDBUserID = Value
		End Set
	End Property
	Public Property DBPassword() As String
		Get
			Return msDBPassword
		End Get
		Set(ByVal Value As String)
			msDBPassword = Value
		End Set
	End Property
	Public Property SMTPServer() As String
		Get
			Return msSMTPServer
		End Get
		Set(ByVal Value As String)
			msSMTPServer = Value
		End Set
	End Property
	Public Property SMTPUserID() As String
		Get
			Return msSMTPUserID
		End Get
		Set(ByVal Value As String)
			msSMTPUserID = Value
		End Set
	End Property
	Public Property SMTPPassword() As String
		Get
			Return msSMTPPassword
		End Get
		Set(ByVal Value As String)
			msSMTPPassword = Value
		End Set
	End Property
	''' <summary>
	''' The port is kept as text. Nothing here checks that it is numeric or in range, so conversion
	''' is left to whoever reads it.
	''' </summary>
	Public Property SMTPPort() As String
		Get
			Return msSMTPPort
		End Get
		Set(ByVal Value As String)
			msSMTPPort = Value
		End Set
	End Property
	Public Property SMTPAuthMethod() As String
		Get
			Return msSMTPAuthMethod
		End Get
		Set(ByVal Value As String)
			msSMTPAuthMethod = Value
		End Set
	End Property
	''' <summary>
	''' Returns the raw integer from miSMTPSSL, which is 0 unless set.
	''' </summary>
	Public Property SMTPSSL() As Integer
		Get
			Return miSMTPSSL
		End Get
		Set(ByVal Value As Integer)
			miSMTPSSL = Value
		End Set
	End Property
	Public Property SMTPPath() As String
		Get
			Return msSMTPPath
		End Get
		Set(ByVal Value As String)
			msSMTPPath = Value
		End Set
	End Property
	''' <summary>
	''' The Run flags and the time properties near them are independent fields. Setting a flag
	''' neither sets nor requires its time, and an unset Date holds the default Date value.
	''' </summary>
	Public Property AutoScheduleRun() As Boolean
		Get
			Return mbAutoScheduleRun
		End Get
		Set(ByVal Value As Boolean)
			mbAutoScheduleRun = Value
		End Set
	End Property
	Public Property AutoScheduleTime() As Date
		Get
			Return mdteAutoScheduleTime
		End Get
		Set(ByVal Value As Date)
			mdteAutoScheduleTime = Value
		End Set
	End Property
	Public Property AutoDailyTasksTime() As Date
		Get
			Return mdteAutoDailyTasksTime
		End Get
		Set(ByVal Value As Date)
			mdteAutoDailyTasksTime = Value
		End Set
	End Property
	Public Property EmailMarketingScheduleTime() As Date
		Get
			Return mdteEmailMarketingScheduleTime
		End Get
		Set(ByVal Value As Date)
			mdteEmailMarketingScheduleTime = Value
		End Set
	End Property
	Public Property NotificationRun() As Boolean
		Get
			Return mbNotificationRun
		End Get
		Set(ByVal Value As Boolean)
			mbNotificationRun = Value
		End Set
	End Property
	Public Property NotificationTime() As Date
		Get
			Return mdteNotificationTime
		End Get
		Set(ByVal Value As Date)
			mdteNotificationTime = Value
		End Set
	End Property

	Public Property CalendarRun() As Boolean
		Get
			Return mbCalendarRun
		End Get
		Set(ByVal Value As Boolean)
			mbCalendarRun = Value
		End Set
	End Property
	Public Property ImportRun() As Boolean
		Get
			Return mbImportRun
		End Get
		Set(ByVal Value As Boolean)
			mbImportRun = Value
		End Set
	End Property
	Public Property DiaryEmailsRun() As Boolean
		Get
			Return mbDiaryEmailsRun
		End Get
		Set(ByVal Value As Boolean)
			mbDiaryEmailsRun = Value
		End Set
	End Property

	Public Property ProcessAtStart() As Boolean
		Get
			Return mbProcessAtStart
		End Get
		Set(ByVal Value As Boolean)
			mbProcessAtStart = Value
		End Set
	End Property

	'UPDATE
	Public Property AutoCheckUpdate() As Boolean
		Get
			Return mbAutoCheckUpdate
		End Get
		Set(ByVal Value As Boolean)
			mbAutoCheckUpdate = Value
		End Set
	End Property
	Public Property AutoInstallUpdate() As Boolean
		Get
			Return mbAutoInstallUpdate
		End Get
		Set(ByVal Value As Boolean)
			mbAutoInstallUpdate = Value
		End Set
	End Property
	''' <summary>
	''' Like the other Date settings, the whole Date value is kept, both its date and time parts,
	''' without rounding.
	''' </summary>
	Public Property CheckTime() As Date
		Get
			Return mdteCheckTime
		End Get
		Set(ByVal Value As Date)
			mdteCheckTime = Value
		End Set
	End Property

	Public Property NotifyEmail() As String
		Get
			Return msNotifyEmail
		End Get
		Set(ByVal Value As String)
			msNotifyEmail = Value
		End Set
	End Property

	Public Property IPAddress() As String
		Get
			Return msIPAddress
		End Get
		Set(ByVal Value As String)
			msIPAddress = Value
		End Set
	End Property

	''' <summary>
	''' The Web-prefixed database and SMTP settings live in their own fields. Changing DBServer
	''' leaves WebDBServer unchanged, so the two sets can differ.
	''' </summary>
	Public Property WebDBServer() As String
		Get
			Return msWebDBServer
		End Get
		Set(ByVal Value As String)
			msWebDBServer = Value
		End Set
	End Property
	Public Property WebDBDatabase() As String
		Get
			Return msWebDBDatabase
		End Get
		Set(ByVal Value As String)
			msWebDBDatabase = Value
		End Set
	End Property
	Public Property WebDBUserID() As String
		Get
			Return msWebDBUserID
		End Get
		Set(ByVal Value As String)
			msWebDBUserID = Value
		End Set
	End Property

	Public Property WebSMTPPort() As String
		Get
			Return msWebSMTPPort
		End Get
		Set(ByVal Value As String)
			msWebSMTPPort = Value
		End Set
	End Property

	Public Property WebDBPassword() As String
		Get
			Return msWebDBPassword
		End Get
		Set(ByVal Value As String)
			msWebDBPassword = Value
		End Set
	End Property
	Public Property WebSMTPServer() As String
		Get
			Return msWebSMTPServer
		End Get
		Set(ByVal Value As String)
			msWebSMTPServer = Value
		End Set
	End Property
	Public Property WebSMTPUserID() As String
		Get
			Return msWebSMTPUserID
		End Get
		Set(ByVal Value As String)
			msWebSMTPUserID = Value
		End Set
	End Property
	Public Property WebSMTPPassword() As String
		Get
			Return msWebSMTPPassword
		End Get
		Set(ByVal Value As String)
			msWebSMTPPassword = Value
		End Set
	End Property
	Public Property WebSMTPAuthMethod() As String
		Get
			Return msWebSMTPAuthMethod
		End Get
		Set(ByVal Value As String)
			msWebSMTPAuthMethod = Value
		End Set
	End Property
	Public Property WebSMTPSSL() As Integer
		Get
			Return miWebSMTPSSL
		End Get
		Set(ByVal Value As Integer)
			miWebSMTPSSL = Value
		End Set
	End Property

	Public Property WebFileRoot() As String
		Get
			Return msWebFileRoot
		End Get
		Set(ByVal Value As String)
			msWebFileRoot = Value
		End Set
	End Property
	''' <summary>
	''' Any integer is accepted and the index is not checked against a list of time zones here. An
	''' unset value reads 0.
	''' </summary>
	Public Property WebTimeZoneIndex() As Integer
		Get
			Return miWebTimeZoneIndex
		End Get
		Set(ByVal Value As Integer)
			miWebTimeZoneIndex = Value
		End Set
	End Property

	Public Property WebDAFileIndex() As String
		Get
			Return msWebDAFileIndex
		End Get
		Set(ByVal Value As String)
			msWebDAFileIndex = Value
		End Set
	End Property


	Public Property WebPublicSiteAddress() As String
		Get
			Return msWebPublicSiteAddress
		End Get
		Set(ByVal Value As String)
			msWebPublicSiteAddress = Value
		End Set
	End Property

	Public Property WebInstallLocation() As String
		Get
			Return msWebInstallLocation
		End Get
		Set(ByVal Value As String)
			msWebInstallLocation = Value
		End Set
	End Property

	Public Property WebHelpLocation() As String
		Get
			Return msWebHelpLocation
		End Get
		Set(ByVal Value As String)
			msWebHelpLocation = Value
		End Set
	End Property

	''' <summary>
	''' Returns 1024000, from the field initializer, until it is set.
	''' </summary>
	Public Property WebDownLoadChunkSize As Long
		Get
			Return mlWebDownLoadChunkSize
		End Get
		Set(value As Long)
			mlWebDownLoadChunkSize = value
		End Set
	End Property

	Public Property RegistrationKey() As String
		Get
			Return msRegistrationKey
		End Get
		Set(ByVal Value As String)
			msRegistrationKey = Value
		End Set
	End Property
	Public Property RegistrationKey2() As String
		Get
			Return msRegistrationKey2
		End Get
		Set(ByVal Value As String)
			msRegistrationKey2 = Value
		End Set
	End Property
	''' <summary>
	''' Reads False until set, because of the explicit initializer on mbNewInstance.
	''' </summary>
	Public Property NewInstance() As Boolean
		Get
			Return mbNewInstance
		End Get
		Set(ByVal Value As Boolean)
			mbNewInstance = Value
		End Set
	End Property

	Public Property RestartWeb As Boolean
		Get
			Return mbRestartWeb
		End Get
		Set(value As Boolean)
			mbRestartWeb = value
		End Set
	End Property
	Public Property AppPath As String
		Get
			Return msAppPath
		End Get
		Set(value As String)
			msAppPath = value
		End Set
	End Property

	Public Property ShowStatus() As Boolean
		Get
			Return mbShowStatus
		End Get
		Set(ByVal Value As Boolean)
			mbShowStatus = Value
		End Set
	End Property

	Public Property ForeColor() As Color
		Get
			Return msForeColor
		End Get
		Set(ByVal Value As Color)
			msForeColor = Value
		End Set
	End Property
	Public Property BackColor() As Color
		Get
			Return msBackColor
		End Get
		Set(ByVal Value As Color)
			msBackColor = Value
		End Set
	End Property

	Public Property CommonFilePath As String
		Get
			Return msCommonFilePath
		End Get
		Set(value As String)
			msCommonFilePath = value
		End Set
	End Property

	Public Property LDAPServer As String
		Get
			Return msLDAPServer
		End Get
		Set(value As String)
			msLDAPServer = value
		End Set
	End Property

	Public Property LDAPRootDN As String
		Get
			Return msLDAPRootDN
		End Get
		Set(value As String)
			msLDAPRootDN = value
		End Set
	End Property

	''' <summary>
	''' Timeout and port are kept as text, like SMTPPort, with no numeric check.
	''' </summary>
	Public Property LDAPTimeout As String
		Get
			Return msLDAPTimeout
		End Get
		Set(value As String)
			msLDAPTimeout = value
		End Set
	End Property

	Public Property LDAPServerPort As String
		Get
			Return msLDAPServerPort
		End Get
		Set(value As String)
			msLDAPServerPort = value
		End Set
	End Property

	Public Property LDAPUserID As String
		Get
			Return msLDAPUserID
		End Get
		Set(value As String)
			msLDAPUserID = value
		End Set
	End Property

	Public Property LDAPPassword As String
		Get
			Return msLDAPPassword
		End Get
		Set(value As String)
			msLDAPPassword = value
		End Set
	End Property

	Public Property LDAPUseAD As Boolean
		Get
			Return mbLDAPUseAD
		End Get
		Set(value As Boolean)
			mbLDAPUseAD = value
		End Set
	End Property

	Public Property LDAPSearchAttr As String
		Get
			Return msLDAPSearchAttr
		End Get
		Set(value As String)
			msLDAPSearchAttr = value
		End Set
	End Property

	Public Property LDAPUseSSL As Boolean
		Get
			Return mbLDAPUseSSL
		End Get
		Set(value As Boolean)
			mbLDAPUseSSL = value
		End Set
	End Property

	Public Property LDAPSSLMode As String
		Get
			Return msLDAPSSLMode
		End Get
		Set(value As String)
			msLDAPSSLMode = value
		End Set
	End Property

	''' <summary>
	''' The getter turns the Integer field into text, so an unset version reads "0". The setter
	''' converts the text back, so "3" is stored as 3. Text that cannot be read as a number raises
	''' InvalidCastException before the assignment, which leaves the field unchanged.
	''' </summary>
	Public Property LDAPVersion As String
		Get
			Return miLDAPVersion
		End Get
		Set(value As String)
			miLDAPVersion = value
		End Set
	End Property

	''' <summary>
	''' The getter widens the Int16 field to the enum, and the setter narrows the enum back to
	''' Int16. The values 0 to 2 fit without loss, but an enum value outside the Int16 range, such
	''' as 40000 cast to the enum, raises OverflowException.
	''' </summary>
	Public Property LDAPSearchScope As LDAPSearchScopeValues
		Get
			Return miLDAPSearchScope
		End Get
		Set(value As LDAPSearchScopeValues)
			miLDAPSearchScope = value
		End Set
	End Property

	Public Property WebDavFilePath As String
		Get
			Return msWebDavFilePath
		End Get
		Set(value As String)
			msWebDavFilePath = value
		End Set
	End Property

	''' <summary>
	''' TMEncryptDB and WebEncryptDB are separate flags, and setting one does not change the other.
	''' </summary>
	Public Property TMEncryptDB As Boolean
		Get
			Return mbTMEncryptDB
		End Get
		Set(value As Boolean)
			mbTMEncryptDB = value
		End Set
	End Property

	Public Property WebEncryptDB As Boolean
		Get
			Return mbWebEncryptDB
		End Get
		Set(value As Boolean)
			mbWebEncryptDB = value
		End Set
	End Property
	Public Property NonSSOPrefix As String
		Get
			Return msNonSSOPrefix
		End Get
		Set(value As String)
			msNonSSOPrefix = value
		End Set
	End Property

	''' <summary>
	''' Each OAuth client ID has its own secret property. The class does not require both halves of
	''' a pair to be set, and the calendar, email and SMTP pairs are independent of each other.
	''' </summary>
	Public Property GoogleCalendarOAuthClientID As String
		Get
			Return msGoogleCalendarOAuthClientID
		End Get
		Set(value As String)
			msGoogleCalendarOAuthClientID = value
		End Set
	End Property
	Public Property GoogleCalendarOAuthClientSecret As String
		Get
			Return msGoogleCalendarOAuthClientSecret
		End Get
		Set(value As String)
			msGoogleCalendarOAuthClientSecret = value
		End Set
	End Property
	Public Property GoogleEmailOAuthClientID As String
		Get
			Return msGoogleEmailOAuthClientID
		End Get
		Set(value As String)
			msGoogleEmailOAuthClientID = value
		End Set
	End Property
	Public Property GoogleEmailOAuthClientSecret As String
		Get
			Return msGoogleEmailOAuthClientSecret
		End Get
		Set(value As String)
			msGoogleEmailOAuthClientSecret = value
		End Set
	End Property
	Public Property GoogleSMTPOAuthClientID As String
		Get
			Return msGoogleSMTPOAuthClientID
		End Get
		Set(value As String)
			msGoogleSMTPOAuthClientID = value
		End Set
	End Property
	Public Property GoogleSMTPOAuthClientSecret As String
		Get
			Return msGoogleSMTPOAuthClientSecret
		End Get
		Set(value As String)
			msGoogleSMTPOAuthClientSecret = value
		End Set
	End Property

End Class
