Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Mail
Imports System.Web
Imports Google.GData.Client
Imports Google.GData.Contacts
Imports Google.GData.Extensions
Imports System.Xml
Namespace Framework.Sync
''' <summary>
''' Shared base for Google sync jobs. It holds the logging they use and declares the event
''' operations each subclass must implement. The contact operations default to doing nothing, so a
''' subclass overrides only what it syncs.
''' </summary>
Public MustInherit Class GoogleSyncBase
    Private txtWatch As System.Windows.Forms.TextBox
    ''' <summary>
    ''' This is the threshold for logMessage. It defaults to abbreviated (1), so detail (2) and
    ''' extreme (3) messages are dropped unless it is raised.
    ''' </summary>
    Private miLoggingLevel As Integer = loggingLevel.abbreviated
    Private mbInstallSiteDebug As Boolean = False
    Private exceptionList As New EventExceptions
    Private mbGooglePerformanceLog As Boolean = False
    Private mlLoginAttempts As Integer
    Private mlApplicationFolderKey As Long = 0
    Public d As New DAL
    Public manualMode As Boolean = False
    Public u As New Utilities
    Public inProcess As Boolean = False
    Public mbSuccessfulLogin As Boolean

    Const MODE_CONTACT As Integer = 1
    Const MODE_EVENT As Integer = 2
    Const AUTH_KEY As String = "YOUR_AUTH_KEY"

    Public Enum loggingLevel
        errors
        abbreviated
        detail
        extreme
    End Enum

    Public Class EventExceptions
        Public exDates As New Hashtable
        Public exUpdated As New Hashtable
        Public lastModified As Date
    End Class

    ''' <summary>
    ''' Messages above the threshold are dropped. Level 0 goes to the file only, and level 1 also
    ''' goes to the screen in manual mode. Level 2 goes to the screen only when no file name is
    ''' given, then to the named detail file or the main log. A level 3 message that passes the
    ''' threshold matches no case and is written nowhere.
    ''' </summary>
    Public Sub logMessage(message As String, level As Integer, Optional fileName As String = "")
        If level > miLoggingLevel Then Exit Sub
        Try
            Select Case level
                Case 0
                    writeToFile(message)
                Case 2
                    If manualMode And fileName = "" Then writeToScreen(message)
                    writeToFile(message, fName:=fileName)
                Case 1
                    If manualMode Then writeToScreen(message)
                    writeToFile(message)
            End Select
        Catch ex As Exception
            ' This fallback runs when writing fails, so a logging error never reaches the sync
            ' code.
            Dim objWriter As New System.IO.StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "ErrorsGoogleSync.txt", True)
            objWriter.WriteLine("Unable to write to GoogleSync Log file.  " & message)
            objWriter.Close()
            objWriter = Nothing
        End Try
    End Sub

    Private Sub writeToFile(ms As String, Optional ForceWrite As Boolean = False, Optional fName As String = "")
        ' Nothing is written unless LogMessages.txt exists in the application folder or ForceWrite
        ' is set. That file acts as the on switch for file logging.
        If u.FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "LogMessages.txt") Or ForceWrite Then
            ' A file name sends the message to its own file under GoogleDetailLogs, so fName
            ' "cal1" appends to GoogleDetailLogs\cal1.txt. Without a file name, the message goes
            ' to MessagesGoogleSync.txt.
            If fName.Length > 0 Then
                If Not u.FolderExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "\GoogleDetailLogs") Then
                    Directory.CreateDirectory(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "\GoogleDetailLogs")
                End If

                Dim objWriter As New System.IO.StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "\GoogleDetailLogs\" & fName & ".txt", True)
                objWriter.WriteLine(ms)
                objWriter.Close()
                objWriter = Nothing
            Else
                Dim objWriter As New System.IO.StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesGoogleSync.txt", True)
                objWriter.WriteLine(ms)
                objWriter.Close()
                objWriter = Nothing
            End If
        End If
    End Sub

    Private Sub writeToScreen(message As String)
        ' Appends the message and a line break to the watch text box.
        txtWatch.Text = u.OverrideBlank(txtWatch.Text) & message & vbNewLine
    End Sub

    Public MustOverride Sub getGoogleFolders()

    Public MustOverride Sub getEvents(folder As XmlNode, Optional pageToken As String = "")
    Public MustOverride Sub addEvents(responseItemsXML As XmlDocument)
    Public MustOverride Sub updateEvents(responseItemsXML As XmlDocument)
    Public MustOverride Sub deleteEvents(responseItemsXML As XmlDocument, Optional immediateDelete As Boolean = False, Optional eventUri As String = "")

    ''' <summary>
    ''' Empty by default, so subclasses that sync only events need not implement any contact member.
    ''' </summary>
    Public Overridable Sub getContactFolders()
    End Sub

    Public Overridable Sub getContacts(folder As XmlNode)
    End Sub

    Public Overridable Sub addContacts(responseItemsXML As XmlDocument)
    End Sub

    Public Overridable Sub updateContacts(responseItemsXML As XmlDocument)
    End Sub

    Public Overridable Sub deleteContacts(responseItemsXML As XmlDocument)
    End Sub

    Public Overridable Sub batchContactsSend()
    End Sub

    Public MustOverride Sub initGoogleCred(folder As XmlNode)
    Public MustOverride Sub getCheckForDeletes(folder As XmlNode, mode As String)

    Public MustOverride Function getEventsXML() As String
    Public MustOverride Function getAllDSEventsXML() As String
    Public MustOverride Function getExceptionXML() As String

End Class
End Namespace
