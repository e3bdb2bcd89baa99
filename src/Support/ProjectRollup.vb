' Runs one stored procedure that updates the project rollup queue, and appends messages to a text
' file in the application folder.
Option Explicit On

Imports System.Data
Imports System.Net.Mail

Namespace Support
Public Class ProjectRollup

#Region "Properties"

    Private d As DAL
    Private u As Utilities
    Private loggingActive As Boolean = False

#End Region

#Region "Queue Processing"

    Public Sub New(ByVal sConn As String, loggingActive As Boolean)

        u = New Utilities
        d = New DAL(sConn)

        Me.loggingActive = loggingActive

    End Sub

    Public Sub ProcessQueue()

        Try
            ' The queue update gets a command timeout of 240; any failure is logged with
            ' ForceWrite, so it is written whatever the logging settings are.
            d.CommandTimeOut = 240
            d.RemoveParameters()
            d.ExecNonQuery(CommandType.StoredProcedure, "sptProjectRollupQueueUpdate")
        Catch ex As Exception

            LogMessage(ex.Message + ex.StackTrace, True)

        End Try

    End Sub

    Public Sub LogMessage(ms As String, Optional ForceWrite As Boolean = False)
        Try
            ' Writes when an AllLogging.txt marker file exists, when the write is forced, or when
            ' logging was turned on in the constructor; errors while writing are discarded.
            If u.FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Or ForceWrite Or loggingActive Then
                Dim sw = New System.IO.StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesProjectRollup.txt", True)
                sw.WriteLine(ms)
                sw.Close()
                sw = Nothing
            End If
        Catch ex As Exception

        End Try

    End Sub

#End Region

End Class
End Namespace
