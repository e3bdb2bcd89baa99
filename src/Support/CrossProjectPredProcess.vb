' Drains a database-held queue of projects whose cross-project predecessors need rescheduling.
' processQueue calls processNextItem repeatedly. Each call takes the next project key from the
' queue, reschedules the project through ScheduleMgr, records a timeout or error through an error
' procedure, and then deletes the dequeued key. The other public methods add or remove queue
' entries through stored procedures. They all share one DAL instance whose parameter list carries
' over between calls, so every command first clears it with RemoveParameters.
Imports WelneLio.Framework

Namespace Support
Public Class CrossProjectPredProcess
	Private d As DAL
	Private u As Utilities
	Private s As CompanySettings
	Private connectionString As String
	Private TMSettings As Config
	''' <summary>
	''' Passed unchanged to each ScheduleMgr that processNextItem creates.
	''' </summary>
	Private tzs As Hashtable
	Private loggingActive As Boolean = False

	Public Sub New(connectionString As String, TMSettings As Config, tzs As Hashtable)
		d = New DAL(connectionString)
		u = New Utilities
		loggingActive = TMSettings.loggingActive
		Me.connectionString = connectionString
		Me.TMSettings = TMSettings
		Me.tzs = tzs
	End Sub


	''' <summary>
	''' Handles at most 50 items per call. It stops sooner when processNextItem returns False, which
	''' happens when the queue is empty or an item failed, so a failing item cannot keep the loop
	''' spinning.
	''' </summary>
	Public Sub processQueue()
		LogMessage("Beginning CrossProjectPreds process")
		Dim ProcessCount As Integer = 0

		Do While ProcessCount < 50 AndAlso processNextItem()
			ProcessCount += 1
		Loop
		If ProcessCount >= 50 Then
			LogMessage("Counter >= 50, loop exited")
		End If
		LogMessage("CrossProjectPreds completed")
	End Sub

	Private Function processNextItem() As Boolean
		Dim result As Boolean = True 'used to bubble up errors so we don't get caught in a runaway loop
		d.RemoveParameters()
		d.AddReturnValue
		d.ExecNonQuery("sptCrossProjectPredsQueueGetNextItem")
		' The procedure reports the next key through its return value. Zero or negative means
		' nothing is queued, and in that case no removal is attempted.
		Dim projectKey As Long = d.ReturnValue
		If projectKey <= 0 Then Return False
		Try
			LogMessage("Processing ProjectKey: " & CStr(projectKey))
			d.RemoveParameters()
			d.AddParameter("@ProjectKey", projectKey, 0, 0)
			' If no project row is found, nothing is scheduled. The key is still removed in
			' Finally and True is returned, so the loop moves on.
			Dim dr As DataRow = d.ExecuteDataRow("sptProjectGetBasic")
			If dr IsNot Nothing Then
				LogMessage("Calling ScheduleManager ProjectKey: " & CStr(projectKey))
				Dim sched As New ScheduleMgr(connectionString, TMSettings, tzs)
				' Company settings must be loaded before ScheduleProject runs. A null CompanyKey
				' is passed as 0.
				sched.loadCompanyInfo(u.OverrideNull(dr("CompanyKey"), 0L))
				If sched.ScheduleProject(projectKey, 2, False) Then
					sched.RescheduleBuckets()
					' When fusionPastBucket is set after rescheduling, every task-user row
					' belonging to this project's tasks is flagged ManualAdjustment = 1.
					If sched.fusionPastBucket Then
						Dim sSQL As String = "UPDATE tTaskUser SET ManualAdjustment = 1 " & _
							"FROM tTaskUser tu " & _
							"INNER JOIN tTask t ON tu.TaskKey = t.TaskKey " & _
							"WHERE t.ProjectKey = " & CStr(projectKey)
						d.ExecNonQuery(CommandType.Text, sSQL)
					End If
					LogMessage("End ScheduleManager ProjectKey: " & CStr(projectKey))
				Else
					'Lets capture and do not retry if timed out...just log and fill in tCrossProjectPredsError
					d.RemoveParameters()
					d.AddParameter("@ProjectKey", projectKey, 0, 0)
					d.AddParameter("@ErrorMessage", "Timeout", 0, 0)
					d.ExecNonQuery("sptCrossProjectPredsErrorsAddFromQueue")
				End If
			End If
		Catch ex As Exception
			LogMessage("Error processing cross-project item:" & ex.Message & ". " & ex.StackTrace)
			d.RemoveParameters()
			d.AddParameter("@ProjectKey", projectKey, 0, 0)
			d.AddParameter("@ErrorMessage", ex.Message, 0, 0)
			d.ExecNonQuery("sptCrossProjectPredsErrorsAddFromQueue")
			' The error is recorded against the key, and False ends processQueue's loop for this
			' call.
			result = False
		Finally
			' Runs on success, timeout, error and missing project alike. A dequeued key therefore
			' leaves the queue whatever the outcome, and failures remain only through the error
			' procedure.
			removeFromQueue(projectKey)
		End Try
		Return result
	End Function

	''' <summary>
	''' The stored procedure decides whether the project needs queuing. The flag is sent as a
	''' database boolean via DBBoolValue.
	''' </summary>
	Public Sub addProjectIfNecessary(projectKey As Long, Optional includeIfProjectIsSuccessor As Boolean = False)
		d.RemoveParameters()
		d.AddParameter("@ProjectKey", projectKey, 0, 0)
		d.AddParameter("@IncludeIfProjectIsSuccessor", u.DBBoolValue(includeIfProjectIsSuccessor), 0, 0)
		d.ExecNonQuery("sptCrossProjectPredsQueueAddIfNeccessary")
	End Sub
	Public Sub addToQueue(projectKey As Long, Optional forceToBottom As Boolean = False, Optional scheduleLock As Boolean = True)
		d.RemoveParameters()
		d.AddParameter("@ProjectKey", projectKey, 0, 0)
		d.AddParameter("@ForceToBottom", u.DBBoolValue(forceToBottom), 0, 0)
		d.AddParameter("@ScheduleLock", u.DBBoolValue(scheduleLock), 0, 0)
		d.ExecNonQuery("sptCrossProjectPredsQueueUpdate")
	End Sub


	Public Sub removeFromQueue(projectKey As Long)
		d.RemoveParameters()
		d.AddParameter("@ProjectKey", projectKey, 0, 0)
		d.ExecNonQuery("sptCrossProjectPredsQueueDelete")
	End Sub

	Public Sub removeAllForCompany(companyKey As Long)
		d.RemoveParameters()
		d.AddParameter("@CompanyKey", companyKey, 0, 0)
		d.ExecNonQuery("sptCrossProjectPredsQueueDeleteForCompany")
	End Sub

	''' <summary>
	''' Appends to MessagesApiWebHooks.txt in the application base folder when AllLogging.txt exists
	''' there, ForceWrite is set, or Config enables logging. Because Or does not short-circuit, the
	''' file check runs every time. Any I/O error is swallowed so logging cannot interrupt queue
	''' processing.
	''' </summary>
	Public Sub LogMessage(sMessage As String, Optional ForceWrite As Boolean = False)
		Try
			If u.FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") _
				 Or ForceWrite Or loggingActive Then
				Dim objWriter As New System.IO.StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesApiWebHooks.txt", True)
				objWriter.WriteLine(sMessage)
				objWriter.Close()
				objWriter = Nothing
			End If
		Catch ex As Exception
		End Try
	End Sub
End Class

End Namespace
