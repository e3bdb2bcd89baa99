Namespace Support
''' <summary>
''' Process-wide settings and helpers: LoadSettings fills gsMain and grSettings and derives gsConn
''' from them, while the cleanup routines report each failure through LogMessage into text files in
''' the application folder.
''' </summary>
Public Module Common
	''' <summary>
	''' Chooses the age limit in CleanupFiles; OneDay and DefaultTimeframe have no case of their own
	''' there, so both keep the one-day default.
	''' </summary>
	Public Enum enCleanUpTimeFrame
		OneMonth = 1
		OneWeek = 2
		OneDay = 3
		OneHour = 4
		DefaultTimeframe = 5
	End Enum
	''' <summary>
	''' Settings dataset; LoadSettings reads into it and takes its first SiteSetting row, so it must
	''' be assigned before that call.
	''' </summary>
	Public gsMain As Data
	Public gsConn As String
	Public grSettings As Data.SiteSettingRow
	Public u As New Utilities
	Public gsNewStatusText As String = ""
	Public Const AdminSiteAddress As String = "http://admin.helpdesk.example/"
	Public isTestHarness As Boolean = False
	''' <summary>
	''' Deletes files last written more than days days ago, recurses into each subfolder, then
	''' removes any subfolder left empty; the starting folder itself is never removed. Each file and
	''' each subfolder has its own Try, so one failure is logged and the walk goes on.
	''' </summary>
	Public Sub CleanupFilesOlderThan(ByVal directory As String, ByVal days As Integer, Optional ByVal isRoot As Boolean = True)
		If IO.Directory.Exists(directory) Then
			' The offset is negative; with days = 7 at noon on the 10th the threshold is noon on
			' the 3rd, and only files written before that are deleted.
			Dim dtThreshold As DateTime = Now.AddDays(0 - days)
			Try
				'delete the files in this folder
				For Each filename As String In IO.Directory.GetFiles(directory)
					Try
						Dim fileInfo As New IO.FileInfo(filename)
						If fileInfo.LastWriteTime < dtThreshold Then
							fileInfo.Delete()
						End If
					Catch excError As Exception
						LogMessage("     EXCEPTION CleanupFilesOlderThan ERROR:  " & excError.Message, "MessagesDeleteWebFiles.txt")
					End Try
				Next
				'recurse into the folders under here
				For Each newDir As String In IO.Directory.GetDirectories(directory)
					Try
						CleanupFilesOlderThan(newDir, days, False)
						' Checked after the recursive call so a subfolder emptied by it is removed
						' in the same pass; one still holding newer files stays.
						If IO.Directory.GetFileSystemEntries(newDir).Length = 0 Then
							IO.Directory.Delete(newDir)
						End If
					Catch excError As Exception
						LogMessage("     EXCEPTION CleanupFilesOlderThan ERROR:  " & excError.Message, "MessagesDeleteWebFiles.txt")
					End Try
				Next
			Catch excError As Exception
				LogMessage("     EXCEPTION CleanupFilesOlderThan ERROR:  " & excError.Message, "MessagesDeleteWebFiles.txt")
			End Try
		End If
	End Sub
	''' <summary>
	''' Deletes the files in directory last written before the time frame (DefaultTimeframe is one
	''' day); with recursive, the files of every subfolder too. Folders are kept.
	''' </summary>
	Public Sub CleanupFiles(ByVal directory As String, ByVal timeFrame As enCleanUpTimeFrame, ByVal recursive As Boolean)
		If Not IO.Directory.Exists(directory) Then Exit Sub
		' Starts one day back so that OneDay, DefaultTimeframe and any value without a case keep
		' the one-day limit.
		Dim dtThreshold As DateTime = Now.AddDays(-1)
		Select Case timeFrame
			Case enCleanUpTimeFrame.OneMonth : dtThreshold = Now.AddMonths(-1)
			Case enCleanUpTimeFrame.OneWeek : dtThreshold = Now.AddDays(-7)
			Case enCleanUpTimeFrame.OneHour : dtThreshold = Now.AddHours(-1)
		End Select
		Try
			For Each filename As String In IO.Directory.GetFiles(directory)
				Try
					If IO.File.GetLastWriteTime(filename) < dtThreshold Then IO.File.Delete(filename)
				Catch excError As Exception
					LogMessage("     EXCEPTION CleanupFiles ERROR:  " & excError.Message, "MessagesDeleteWebFiles.txt")
				End Try
			Next
			' The same time frame is passed down; unlike CleanupTempFiles, no folder is deleted
			' here.
			If recursive Then
				For Each newDir As String In IO.Directory.GetDirectories(directory)
					CleanupFiles(newDir, timeFrame, True)
				Next
			End If
		Catch excError As Exception
			LogMessage("     EXCEPTION CleanupFiles ERROR:  " & excError.Message, "MessagesDeleteWebFiles.txt")
		End Try
	End Sub
	''' <summary>
	''' CleanupFiles through the whole tree of a temporary folder; subfolders left empty are removed.
	''' </summary>
	Public Sub CleanupTempFiles(ByVal directory As String, ByVal timeFrame As enCleanUpTimeFrame)
		' Cleans only this level's files; the loop below recurses so each subfolder can be tested
		' for emptiness after its own cleanup. If the folder is missing, CleanupFiles returns
		' quietly but GetDirectories throws, which the Catch logs.
		CleanupFiles(directory, timeFrame, False)
		Try
			For Each newDir As String In IO.Directory.GetDirectories(directory)
				CleanupTempFiles(newDir, timeFrame)
				' The Try wraps the whole loop, so an exception skips the remaining subfolders at
				' this level.
				If IO.Directory.GetFileSystemEntries(newDir).Length = 0 Then IO.Directory.Delete(newDir)
			Next
		Catch excError As Exception
			LogMessage("     EXCEPTION CleanupTempFiles ERROR:  " & excError.Message, "MessagesDeleteWebFiles.txt")
		End Try
	End Sub
	''' <summary>
	''' Acts only when both the version 5 and version 6 DLLs exist in bin: it rewrites web.config's
	''' assembly name, license string, version and token from old to new, saves through XmlDocument
	''' (so the edited text must still parse as XML), then deletes the old DLL. Any exception ends
	''' the routine without logging.
	''' </summary>
	Public Sub ConvertABCUpload(ByVal RootDir As String)
		Dim source As String
		Dim destination As String
		source = RootDir & "bin/ABCUpload5.dll"
		destination = RootDir & "bin/ABCUpload6.dll"
		Try
			If IO.File.Exists(source) = True And IO.File.Exists(destination) = True Then
				Dim sPath As String = RootDir & "web.config"
				Dim sr As New IO.StreamReader(sPath)
				Dim sSource As String = sr.ReadToEnd
				sr.Close()
				Dim fi As New IO.FileInfo(sPath)
				' The rewrite and the DLL deletion happen only while the config still names the
				' old assembly, so a second run changes nothing.
				If sSource.IndexOf("ABCUpload5") > 0 Then
					sSource = sSource.Replace("ABCUpload5", "ABCUpload6")
					sSource = sSource.Replace("OLD_ABCUPLOAD_LICENSE_KEY", "NEW_ABCUPLOAD_LICENSE_KEY")
					sSource = sSource.Replace("5.0.0.0", "6.0.0.0")
					sSource = sSource.Replace("1f89539196ce5fbf", "5788aa251b4c754f")
					' Clears read-only and other attributes so Save can overwrite the file.
					IO.File.SetAttributes(sPath, IO.FileAttributes.Normal)
					Dim doc As New Xml.XmlDocument
					doc.LoadXml(sSource)
					doc.Save(sPath)
					If IO.File.Exists(source) = True Then
						IO.File.SetAttributes(source, IO.FileAttributes.Normal)
						IO.File.Delete(source)
					End If
				End If
			End If
		Catch ex As Exception

		End Try

	End Sub
	''' <summary>
	''' Builds a SQL authentication string from the values as given, e.g. server S and database D
	''' give "Trusted_Connection=false;server=S;database=D;User ID=..;password=..".
	''' </summary>
	Public Function BuildConnString(ByVal Server As String, ByVal DB As String, ByVal UserID As String, ByVal Password As String) As String
		Dim sConn As String = "Trusted_Connection=false"
		sConn &= ";server=" & Server
		sConn &= ";database=" & DB
		sConn &= ";User ID=" & UserID
		sConn &= ";password=" & Password
		Return sConn
	End Function
	''' <summary>
	''' Returns False only for a SqlException from Open; other exceptions, such as a malformed
	''' connection string, reach the caller after Finally disposes the connection.
	''' </summary>
	Public Function TestConnection(ConnectionString As String) As Boolean
		Dim connection As New SqlClient.SqlConnection
		Try
			With connection
				.ConnectionString = ConnectionString
				.Open()
			End With
		Catch ex As SqlClient.SqlException
			Return False
		Finally
			connection.Dispose()
			connection = Nothing
		End Try
		Return True
	End Function
	''' <summary>
	''' Reads the settings file into gsMain when it exists; if that leaves no SiteSetting row, one
	''' is added with processing flags off, SMTP at localhost and other strings empty. Either way
	''' grSettings ends as row 0 and gsConn is rebuilt from its database fields.
	''' </summary>
	Public Sub LoadSettings(ByVal sPath As String)
		If u.FileExists(sPath, False) Then
			gsMain.ReadXml(sPath)
		End If
		If gsMain.SiteSetting.Count = 0 Then
			grSettings = gsMain.SiteSetting.NewSiteSettingRow
			With grSettings
				.BeginEdit()
				.ProcessAtStart = False
				.POPProcess = False
				.AutoScheduleRun = False
				.NotificationRun = False
				.CalendarRun = False
				' Times are stored as today's short date text plus a fixed clock time, so the
				' stored form follows the machine's date format.
				.AutoScheduleTime = Today.ToShortDateString & " 1:00 AM"
				.NotificationTime = Today.ToShortDateString & " 10:00 AM"
				.DBDatabase = ""
				.DBPassword = ""
				.DBServer = ""
				.DBUserID = ""
				.SMTPPassword = ""
				.SMTPServer = "localhost"
				.SMTPUserID = ""
				.WebPath = ""
				.FilePath = ""
				.SiteID = ""
				.SiteName = ""
				.AutoCheckUpdate = False
				.AutoInstallUpdate = False
				.CheckTime = Today.ToShortDateString & " 10:00 AM"
				.NotifyEmail = ""
				.NonSSOPrefix = ""
				.GoogleCalendarOAuthClientID = ""
				.GoogleCalendarOAuthClientSecret = ""
				.GoogleEmailOAuthClientID = ""
				.GoogleEmailOAuthClientSecret = ""
				.GoogleSMTPOAuthClientID = ""
				.GoogleSMTPOAuthClientSecret = ""
				.EndEdit()
				gsMain.SiteSetting.AddSiteSettingRow(grSettings)
			End With
		Else
			Dim dr As DataRow = gsMain.Tables("SiteSetting").Rows(0)
		End If
		' Set here for both branches, so a row read from file and the new default row are handled
		' alike.
		grSettings = gsMain.SiteSetting.Item(0)
		gsConn = Common.BuildConnString(u.OverrideNull(grSettings("DBServer")), u.OverrideNull(grSettings("DBDatabase")), u.OverrideNull(grSettings("DBUserID")), u.OverrideNull(grSettings("DBPassword")))
	End Sub
	''' <summary>
	''' Appends only when AllLogging.txt exists in the application base folder or ForceWrite is
	''' True; errors while writing are ignored, so logging never throws to the caller.
	''' </summary>
	Public Sub LogMessage(ByVal sMessage As String, ByVal sFileName As String, Optional ForceWrite As Boolean = False)
		Try
			If u.FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Or ForceWrite Then
				Dim sw As New System.IO.StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & u.OverrideBlank(sFileName, "MessagesCommon.txt"), True)
				sw.WriteLine(sMessage)
				sw.Close()
				sw = Nothing
			End If
		Catch ex As Exception
		End Try
	End Sub
End Module
End Namespace
