' Drains the burn chart queue: processQueue repeatedly calls processNextItem, which takes the next
' queued entity from the database and runs the burn chart procedure for it. The loop ends when the
' queue reports nothing, when five minutes have passed since the start, or after 50 items.
' Progress is written through LogMessage to a text file in the application base folder.
Namespace Support
Public Class BurnChart
    Private d As DAL
    Private u As Utilities
    Private loggingActive As Boolean = False
    Public Sub New(ByVal connectionString As String, ByVal loggingActive As Boolean)
        d = New DAL(connectionString)
        d.CommandTimeOut = 0
        u = New Utilities
        Me.loggingActive = loggingActive
    End Sub
    Public Sub processQueue()
        LogMessage("Beginning Burn Chart queue process")
        Dim sTime As DateTime = Now
        Dim i As Integer = 0
        ' The counter passed in is the number of items already processed, so at most 50 run per
        ' call; for example, after 50 successes the next call gets counter 50 and returns False.
        Do While processNextItem(sTime, i)
            i += 1
        Loop
        If Now >= sTime.AddMinutes(5) Then
            LogMessage("Process took longer than 5 minutes, loop exited")
        End If
        If i >= 50 Then
            LogMessage("Counter >= 50, loop exited")
        End If
        LogMessage("Burn Chart queue completed")
    End Sub
    Public Function processNextItem(startTime As DateTime, counter As Integer) As Boolean
        If Now > startTime.AddMinutes(5) Or counter >= 50 Then
            Return False
        End If
        d.RemoveParameters()
        d.AddReturnValue()
        Dim dr As DataRow = d.ExecuteDataRow("sptBurnChartQueueGetNext")
        ' A return value of zero or less, or no row, means nothing is queued and ends the loop.
        If d.ReturnValue > 0 Then
            If dr IsNot Nothing Then
                ' A null Entity is treated as a project, and lowercasing makes the entity match
                ' case-insensitive.
                Dim sEntity As String = u.OverrideNull(dr.Item("Entity"), "tProject").ToLower
                Dim lEntityKey As Long = u.OverrideNull(dr.Item("EntityKey"), 0L)
                Dim sKeyParameter As String = ""
                Select Case sEntity
                    Case "tproject"
                        sKeyParameter = "@ProjectKey"
                    Case "tretainer"
                        sKeyParameter = "@RetainerKey"
                    Case "tcampaign"
                        sKeyParameter = "@CampaignKey"
                End Select
                d.RemoveParameters()
                d.AddParameter(sKeyParameter, lEntityKey, 0, 0)
                d.AddParameter("@FromQueue", 1, 0, 0)
                d.AddParameter("@RollupOption", 1, 0, 0)
                d.ExecNonQuery("spBurnChart")
                Return True
            End If
        End If
        Return False
    End Function


    Public Sub LogMessage(ByVal sMessage As String, Optional ForceWrite As Boolean = False)
        Try
            ' Writing happens if any of the three conditions holds; any failure is swallowed so
            ' logging cannot stop the queue.
            If u.FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Or ForceWrite Or loggingActive Then
                Dim sw As New System.IO.StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesProjectRollup.txt", True)
                sw.WriteLine(sMessage)
                sw.Close()
                sw = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
End Namespace
