' Abstract base for sync modules: subclasses must implement the folder, event, delete-check,
' credential and XML-building operations, while the contact operations default to empty bodies
' that a subclass may override. Both kinds of module share one logging path: logMessage filters
' each message by level, then routes it to log files under the application base folder and, in
' manual mode, to a status text box.
Imports System.Security.Cryptography
Imports System.Web
Imports System.IO
Imports System.Data.SqlClient
Imports System.Xml
Namespace Support
  Public MustInherit Class GoogleSyncBase
    Public d As New DAL
    ' get a handle to the status window to write to
    Private txtWatch As System.Windows.Forms.TextBox

    ''' <summary>
    ''' logMessage drops any message whose level is above this threshold; the default, abbreviated,
    ''' lets errors and abbreviated messages through and drops detail and extreme ones.
    ''' </summary>
    Private miLoggingLevel As Integer = loggingLevel.abbreviated
    Private mbInstallSiteDebug As Boolean = False ' just the minimum debugging
    Private exceptionList As New EventExceptions

    ' global attributes for sync modules
    Public manualMode As Boolean = False

    Public u As New Utilities
    Public inProcess As Boolean = False


    ''' <summary>
    ''' The numeric order matters because logMessage compares with &lt;=, so a higher value means
    ''' more verbose output.
    ''' </summary>
    Public Enum loggingLevel As Integer
      errors = 0
      abbreviated = 1
      detail = 2
      extreme = 3
    End Enum
    Public Class EventExceptions
      Public exDates As New Hashtable
      Public exUpdated As New Hashtable
      Public lastModified As Date
    End Class

    Private mbGooglePerformanceLog As Boolean = False
    Private mlLoginAttempts As Integer
    Public mbSuccessfulLogin As Boolean
    Private mlApplicationFolderKey As Long = 0
    Private Const MODE_CONTACT As Integer = 1
    Private Const MODE_EVENT As Integer = 2

    Public MustOverride Sub getGoogleFolders()
    Public MustOverride Sub getEvents(ByVal folder As XmlNode, Optional ByVal pageToken As String = "")
    Public MustOverride Sub addEvents(ByVal responseItemsXML As XmlDocument)
    Public MustOverride Sub updateEvents(ByVal responseItemsXML As XmlDocument)
    Public MustOverride Sub deleteEvents(ByVal responseItemsXML As XmlDocument, Optional ByVal immediateDelete As Boolean = False, Optional eventUri As String = "")

    Private Const AUTH_KEY As String = "YOUR_AUTH_KEY"

    Public MustOverride Sub initGoogleCred(ByVal folder As XmlNode)
    Public MustOverride Sub getCheckForDeletes(ByVal folder As XmlNode, ByVal mode As String)
    Public MustOverride Function getEventsXML() As String
    Public MustOverride Function getAllDSEventsXML() As String

    Public MustOverride Function getExceptionXML() As String

    ''' <summary>
    ''' These empty Overridable bodies mean a module that syncs only events inherits harmless no-ops
    ''' for the contact calls.
    ''' </summary>
    Public Overridable Sub getContactFolders()
    End Sub

    Public Overridable Sub getContacts(ByVal folder As XmlNode)
    End Sub

    Public Overridable Sub addContacts(ByVal responseItemsXML As XmlDocument)
    End Sub

    Public Overridable Sub updateContacts(ByVal responseItemsXML As XmlDocument)
    End Sub

    Public Overridable Sub deleteContacts(ByVal responseItemsXML As XmlDocument)
    End Sub

    Public Overridable Sub batchContactsSend()
    End Sub


    ''' <summary>
    ''' For example, with the threshold at abbreviated (1), a detail (2) message is skipped and an
    ''' errors (0) message reaches writeToFile. An extreme message that passes the filter matches no
    ''' Case, so nothing is written.
    ''' </summary>
    Public Sub logMessage(ByVal message As String, ByVal level As Integer, Optional ByVal fileName As String = "")
      If level <= miLoggingLevel Then
        Try
          Select Case level
            Case loggingLevel.errors
              If manualMode Then
              End If
              ' Error messages still go through the AllLogging.txt check in writeToFile, because
              ' ForceWrite is left False.
              Call writeToFile(message)
            Case loggingLevel.detail
              ' A detail message with a fileName goes only to that per-item file; without one, it
              ' also reaches the screen in manual mode.
              If manualMode And fileName = "" Then
                Call writeToScreen(message)
              End If
              Call writeToFile(message, False, fileName)
            Case loggingLevel.abbreviated
              If manualMode Then
                Call writeToScreen(message)
              End If
              Call writeToFile(message)
          End Select
        Catch ex As Exception
          ' If logging fails, the message is appended to this fallback file and the original
          ' exception is discarded. A failure here propagates to the caller.
          Dim writer As StreamWriter = New StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "ErrorsGoogleSync.txt", True)
          writer.WriteLine("Unable to write to GoogleSync Log file.  " & message)
          writer.Close()
          writer = Nothing

        End Try
      End If
    End Sub

    Private Sub writeToFile(ByVal ms As String, Optional ByVal ForceWrite As Boolean = False, Optional ByVal fName As String = "")
      ' File logging is opt-in: nothing is written unless AllLogging.txt exists in the application
      ' base folder or the caller forces the write.
      If u.FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Or ForceWrite Then


        ' A non-empty name sends the line to its own appended file, named after fName, in a
        ' subfolder that is created on first use.
        If fName.Length > 0 Then
          If Not u.FolderExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "\GoogleDetailLogs") Then
            Directory.CreateDirectory(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "\GoogleDetailLogs")
          End If
          Dim writer As StreamWriter = New StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "\GoogleDetailLogs\" & fName & ".txt", True)
          writer.WriteLine(ms)
          writer.Close()
          writer = Nothing
        Else
          Dim writer As StreamWriter = New StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesGoogleSync.txt", True)
          writer.WriteLine(ms)
          writer.Close()
          writer = Nothing
        End If


      End If
    End Sub

    Private Sub writeToScreen(ByVal message As String)
      If txtWatch IsNot Nothing Then
        ' Appends the message plus a newline to the box's current text; without an attached box,
        ' screen output is silently skipped.
        txtWatch.Text = u.OverrideBlank(txtWatch.Text) & message & vbNewLine
      End If
    End Sub

  End Class

End Namespace
