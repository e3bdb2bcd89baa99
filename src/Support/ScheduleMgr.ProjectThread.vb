' Reschedules the active projects of one company, or of one office when the company row has
' ScheduleByOffice set. ScheduleProjectThread lists the project keys and reads the company time
' zone index. It then moves the stored RescheduleProjects times forward one day, clamped into a
' 1:00 to 6:00 window. Next it builds a separate ScheduleMgr, loads the company into it, and runs
' each project through ScheduleProject, RescheduleBuckets and a rolldown procedure; failed
' projects are queued instead of stopping the run. setTimeout and isBeyondTimeout share the
' timeoutTime field as a deadline check.
Imports WelneLio.Support

Imports System.Globalization
Imports System.Threading
Imports System.Threading.Thread
Imports System.Data.SqlClient
Imports WelneLio.Support.StringFunctions
Imports WelneLio.Support.FileFunctions

Imports System.Collections


Imports Newtonsoft.Json


Namespace Support

Partial Public Class ScheduleMgr

	''' <summary>
	''' company is indexed by column name (CompanyKey, OfficeKey, ScheduleByOffice,
	''' RescheduleProjects, CompanyRescheduleProjects); a Nothing argument returns at once without
	''' logging, and every exception below is caught and logged rather than passed to the caller.
	''' </summary>
	Public Sub ScheduleProjectThread(ByVal company As Object)
		Try
			If company Is Nothing Then
				Exit Sub
			End If
			' Fixes the thread culture to LCID 1033 (en-US), so the DateTime.ToString values
			' written into SQL and the "1:00"/"6:00" strings parsed below share one format.
			Thread.CurrentThread.CurrentCulture = New CultureInfo(1033)
			Thread.CurrentThread.CurrentUICulture = New CultureInfo(1033)

			' Only the ScheduleMgr built below gets this pooled connection string; LoopD keeps
			' using msConn as it is.
			Dim connString As String = msConn & ";Max Pool Size=1000;"
			Dim StartTime As DateTime
			' StartTime is UTC, and its calendar date is the base day for the new reschedule
			' times.
			StartTime = Now.ToUniversalTime
			Dim ProjectKey As Long = -1


			Dim LoopD As New DAL(msConn)
			Dim dt As DataTable
			' In office mode only projects whose OfficeKey matches are listed, with a null
			' OfficeKey counted as 0. Either way the keys come newest first, so higher ProjectKey
			' values are scheduled earlier.
			If u.OverrideBlank(company("ScheduleByOffice"), 0, "") = 1 Then
				dt = LoopD.ExecuteDataTable(CommandType.Text, "Select ProjectKey from tProject (nolock) Where Active = 1 and CompanyKey = " & company("CompanyKey") & " and ISNULL(OfficeKey, 0) = " & company("OfficeKey") & " Order By ProjectKey DESC")
				LogMessage("Company " & company("CompanyKey") & " Office " & company("OfficeKey") & " started " & dt.Rows.Count & " projects " & FormatDateTime(StartTime, DateFormat.ShortDate) & " " & FormatDateTime(StartTime, DateFormat.LongTime), False)
			Else
				dt = LoopD.ExecuteDataTable(CommandType.Text, "Select ProjectKey from tProject (nolock) Where Active = 1 and CompanyKey = " & company("CompanyKey") & " Order By ProjectKey DESC")
				LogMessage("Company " & company("CompanyKey") & " started " & dt.Rows.Count & " projects " & FormatDateTime(StartTime, DateFormat.ShortDate) & " " & FormatDateTime(StartTime, DateFormat.LongTime), False)
			End If

			' Fallback zone index, kept when sptCompanyGet fails, returns no row or has a null
			' TimeZoneIndex; a lookup error is logged and processing continues.
			Dim TimeZoneIndex As Long = 35

			' Get Company TZID
			Try
				LoopD.RemoveParameters()
				LoopD.AddParameter("@CompanyKey", company("CompanyKey"), 0, 0)
				Dim dr As DataRow

				dr = LoopD.ExecuteDataRow("sptCompanyGet")
				If dr IsNot Nothing Then
					TimeZoneIndex = u.OverrideNull(dr("TimeZoneIndex"), 35)
				End If
			Catch ex As Exception
				LogMessage("3: " & ex.Message, True)
			End Try

			' EndTime marks the start of the rescheduling phase and is the first time shown in the
			' closing "Rescheduling Time" log line.
			Dim EndTime As DateTime
			EndTime = Now.ToUniversalTime
			Dim timeSpanTicks As Double = StartTime.Ticks - EndTime.Ticks

			Dim elapsed As New TimeSpan(timeSpanTicks)

			If u.OverrideBlank(company("ScheduleByOffice"), 0, "") = 1 Then

				' Office mode writes the office time to tOffice and, separately, the company time
				' to tPreference; each write is skipped when its column is DBNull.
				If Not IsDBNull(company("RescheduleProjects")) Then
					' Reschedule Projects Reschedule time is set
					Dim dtRescheduleProjectsSchedDt As DateTime = company("RescheduleProjects")
					' Keeps only the time of day from the stored value and puts it on tomorrow's
					' UTC date, so the next run is always one day after today whatever date was
					' stored.
					Dim RescheduleTime As New DateTime(StartTime.Year, StartTime.Month, StartTime.Day, dtRescheduleProjectsSchedDt.Hour, dtRescheduleProjectsSchedDt.Minute, dtRescheduleProjectsSchedDt.Second)
					RescheduleTime = RescheduleTime.AddDays(1)

					Dim localRescheduleTime = u.ToLocalTime(RescheduleTime, TimeZoneIndex, tzs, -1, #1/1/1900#)
					Dim offHoursMin = DateTime.Parse(u.ToLocalTime(RescheduleTime, TimeZoneIndex, tzs, -1, #1/1/1900#).ToShortDateString + " 1:00")
					Dim offHoursMax = DateTime.Parse(u.ToLocalTime(RescheduleTime, TimeZoneIndex, tzs, -1, #1/1/1900#).ToShortDateString + " 6:00")
					' Clamps to 1:00–6:00 on the date of the u.ToLocalTime result. Example: if it
					' returns 23:30, that is past 6:00, so 6:00 that day is passed back through
					' u.ToUTCTime. A result of 0:15 becomes 1:00, and 3:00 stays unchanged.
					If localRescheduleTime < offHoursMin Then
						RescheduleTime = u.ToUTCTime(offHoursMin, TimeZoneIndex, tzs)
					ElseIf localRescheduleTime > offHoursMax Then
						RescheduleTime = u.ToUTCTime(offHoursMax, TimeZoneIndex, tzs)
					End If

					LogMessage("Updating Office RescheduleProjects time. CompanyKey=" & company("CompanyKey") & ", OfficeKey=" & company("OfficeKey").ToString & ", NewRescheduleDate=" & RescheduleTime.ToString, False)
					' The timestamp goes into the SQL text in the en-US string form set at the
					' start of the method.
					Dim updateSQL As String = "Update tOffice Set " _
					   & " RescheduleProjects = '" & RescheduleTime.ToString & "'" _
					   & " Where OfficeKey = " & company("OfficeKey").ToString _
					   & " And CompanyKey = " & company("CompanyKey").ToString

					LoopD.ExecNonQuery(CommandType.Text, updateSQL)
					LogMessage("Updating Office RescheduleProjects time complete. CompanyKey=" & company("CompanyKey") & ", OfficeKey=" & company("OfficeKey").ToString, False)

				End If
				' Company Reschedule projects
				If Not IsDBNull(company("CompanyRescheduleProjects")) Then
				' Applies the same one-day advance and 1:00–6:00 clamp to the company-level time
				' and saves it to tPreference.
				Dim CompanydtRescheduleProjectsSchedDt As DateTime = company("CompanyRescheduleProjects")
				Dim CompanyRescheduleTime As New DateTime(StartTime.Year, StartTime.Month, StartTime.Day, CompanydtRescheduleProjectsSchedDt.Hour, CompanydtRescheduleProjectsSchedDt.Minute, CompanydtRescheduleProjectsSchedDt.Second)
				CompanyRescheduleTime = CompanyRescheduleTime.AddDays(1)

				Dim CompanylocalRescheduleTime = u.ToLocalTime(CompanyRescheduleTime, TimeZoneIndex, tzs, -1, #1/1/1900#)
				Dim CompanyoffHoursMin = DateTime.Parse(u.ToLocalTime(CompanyRescheduleTime, TimeZoneIndex, tzs, -1, #1/1/1900#).ToShortDateString + " 1:00")
				Dim CompanyoffHoursMax = DateTime.Parse(u.ToLocalTime(CompanyRescheduleTime, TimeZoneIndex, tzs, -1, #1/1/1900#).ToShortDateString + " 6:00")
				If CompanylocalRescheduleTime < CompanyoffHoursMin Then
					CompanyRescheduleTime = u.ToUTCTime(CompanyoffHoursMin, TimeZoneIndex, tzs)
				ElseIf CompanylocalRescheduleTime > CompanyoffHoursMax Then
					CompanyRescheduleTime = u.ToUTCTime(CompanyoffHoursMax, TimeZoneIndex, tzs)
				End If

				LogMessage("Updating Company RescheduleProjects time. CompanyKey=" & company("CompanyKey").ToString & ", NewRescheduleDate=" & CompanyRescheduleTime.ToString, False)
				Dim updateCompanySQL As String = "Update tPreference Set " _
				   & " RescheduleProjects = '" & CompanyRescheduleTime.ToString & "'" _
				   & " Where  CompanyKey = " & company("CompanyKey").ToString

				LoopD.ExecNonQuery(CommandType.Text, updateCompanySQL)
				LogMessage("Updating Company RescheduleProjects time complete. CompanyKey=" & company("CompanyKey"), False)
				End If
			Else
				' Company mode has only the RescheduleProjects time, and it is saved to
				' tPreference, not tOffice.
				If Not IsDBNull(company("RescheduleProjects")) Then
					' Reschedule Projects Reschedule time is set
					Dim dtRescheduleProjectsSchedDt As DateTime = company("RescheduleProjects")
					Dim RescheduleTime As New DateTime(StartTime.Year, StartTime.Month, StartTime.Day, dtRescheduleProjectsSchedDt.Hour, dtRescheduleProjectsSchedDt.Minute, dtRescheduleProjectsSchedDt.Second)
					RescheduleTime = RescheduleTime.AddDays(1)

					Dim localRescheduleTime = u.ToLocalTime(RescheduleTime, TimeZoneIndex, tzs, -1, #1/1/1900#)
					Dim offHoursMin = DateTime.Parse(u.ToLocalTime(RescheduleTime, TimeZoneIndex, tzs, -1, #1/1/1900#).ToShortDateString + " 1:00")
					Dim offHoursMax = DateTime.Parse(u.ToLocalTime(RescheduleTime, TimeZoneIndex, tzs, -1, #1/1/1900#).ToShortDateString + " 6:00")
					If localRescheduleTime < offHoursMin Then
						RescheduleTime = u.ToUTCTime(offHoursMin, TimeZoneIndex, tzs)
					ElseIf localRescheduleTime > offHoursMax Then
						RescheduleTime = u.ToUTCTime(offHoursMax, TimeZoneIndex, tzs)
					End If

					LogMessage("Updating Company RescheduleProjects time. CompanyKey=" & company("CompanyKey").ToString & ", NewRescheduleDate=" & RescheduleTime.ToString, False)
					Dim updateCompanySQL As String = "Update tPreference Set " _
					   & " RescheduleProjects = '" & RescheduleTime.ToString & "'" _
					   & " Where  CompanyKey = " & company("CompanyKey").ToString

					LoopD.ExecNonQuery(CommandType.Text, updateCompanySQL)
					LogMessage("Updating Company RescheduleProjects time complete. CompanyKey=" & company("CompanyKey"), False)
				End If
			End If


			LogMessage("Loading Company Info. CompanyKey=" & company("CompanyKey"), False)
			' loadCompanyInfo must run before the loop, because the customization flags tested
			' below are read from this instance after the load.
			Dim newSched As ScheduleMgr = New ScheduleMgr(connString, TMSettings, tzs)
			newSched.loadCompanyInfo(company("CompanyKey"))
			LogMessage("Loading Company Info Complete. CompanyKey=" & company("CompanyKey"), False)

			' When this flag is set, a fix-up procedure runs once before any project, through d
			' rather than LoopD; any error it raises is ignored.
			If newSched.galbetroPercCompCustomization Then
				Try
					d.RemoveParameters()
					d.ExecNonQuery("spGalbetroTaskUserPercCompFix")
				Catch
				End Try
			End If

			' Each project has its own Try, so one failure queues that project and the loop moves
			' on to the next.
			For Each dr As DataRow In dt.Rows

				Try
					Dim shouldSchedule As Boolean = True
					Try
						LoopD.RemoveParameters()

						' QA 3147
						Dim maxRow As DataRow = LoopD.ExecuteDataRow(CommandType.Text, "SELECT MAX(PlanComplete) AS MaxPlanComplete FROM tTask (nolock) WHERE ProjectKey = " & dr("ProjectKey").ToString() & " AND ScheduleTask = 1 AND PlanComplete IS NOT NULL")
						If maxRow Is Nothing Then
							LogMessage("No Task PlanComplete date row returned. Skipping schedule. ProjectKey=" & dr("ProjectKey").ToString(), False)
							shouldSchedule = False
						Else
							If Not IsDate(maxRow("MaxPlanComplete")) Then
								LogMessage("No Max Task PlanComplete dates. Skipping schedule. ProjectKey=" & dr("ProjectKey").ToString(), False)
								shouldSchedule = False
							Else
								Dim maxPlanComplete As Date = CType(maxRow("MaxPlanComplete"), Date)

								' DateDiff counts month boundaries, not days. A latest date of Jan
								' 31 with today May 1 gives 4, so the project is skipped; Apr 30
								' gives 3, so it is still scheduled.
								If (DateDiff(DateInterval.Month, maxPlanComplete, Today()) > 3) Then
									LogMessage("Max PlanComplete is more than 3 months ago. Skipping schedule. ProjectKey=" & dr("ProjectKey").ToString(), False)
									shouldSchedule = False
								End If
							End If
						End If

					Catch ex As Exception
						' An error in this check is only logged. shouldSchedule is normally still
						' True at that point, so the project is scheduled as if the check had
						' passed.
						LogMessage("Error checking for Max Task PlanComplete date. ProjectKey=" & dr("ProjectKey").ToString(), False)
					End Try


					If shouldSchedule Then
						LogMessage("Calling ScheduleProject. ProjectKey=" & dr("ProjectKey").ToString(), False)
						' Each project goes through ScheduleProject, then the optional
						' ManualAdjustment update, then RescheduleBuckets, then
						' spScheduleRolldownAssignments, in that order.
						newSched.ScheduleProject(dr("ProjectKey"), 0, True)
						LogMessage("Call To ScheduleProject Complete. ProjectKey=" & dr("ProjectKey").ToString(), False)

						If newSched.fusionPastBucket Then
							LogMessage("Updating ManualAdjustment For Fusion Past Bucket Customization. ProjectKey=" & dr("ProjectKey").ToString(), False)
							' With this flag set, every task assignment on the project is marked
							' ManualAdjustment = 1 after scheduling and before RescheduleBuckets
							' runs.
							Dim sUpdateSql As String = "UPDATE tTaskUser Set ManualAdjustment = 1 FROM tTaskUser tu INNER JOIN tTask t On tu.TaskKey = t.TaskKey WHERE t.ProjectKey = " & dr("ProjectKey")
							LoopD.RemoveParameters()
							LoopD.ExecNonQuery(CommandType.Text, sUpdateSql)
							LogMessage("Updating ManualAdjustment For Fusion Past Bucket Customization Complete. ProjectKey=" & dr("ProjectKey").ToString(), False)
						End If

						LogMessage("Calling RescheduleBuckets. ProjectKey=" & dr("ProjectKey").ToString(), False)
						' RescheduleBuckets takes no project key; it works on whatever state
						' newSched holds after this project's ScheduleProject call.
						newSched.RescheduleBuckets()
						LogMessage("Call To RescheduleBuckets Complete. ProjectKey=" & dr("ProjectKey").ToString(), False)


						LogMessage("Call To RolldownAssignments SP. ProjectKey=" & dr("ProjectKey").ToString(), False)

						LoopD.RemoveParameters()
						LoopD.AddParameter("@ProjectKey", dr("ProjectKey"), 0, 0)
						LoopD.ExecNonQuery("spScheduleRolldownAssignments")
						LogMessage("Call To RolldownAssignments SP Complete. ProjectKey=" & dr("ProjectKey").ToString(), False)
					End If

				Catch ex As Exception
					' Any failure in the steps above lands here, and steps already finished for
					' this project stay in place.
					LogMessage("Error In ScheduleProjectThread, Project schedule loop. ProjectKey=" & dr("ProjectKey").ToString() & ". " & ex.Message & "." & ex.StackTrace, False)
					' Add the error project to the queue. 
					Try
						LogMessage("Added Error Project to Queue. ProjectKey=" & dr("ProjectKey").ToString(), False)
						LoopD.RemoveParameters()
						LoopD.AddParameter("@ProjectKey", dr("ProjectKey"), 0, 0)
						' The failed project is recorded with ScheduleLock 2. If this call fails
						' as well, that is only logged, so the loop still continues.
						LoopD.AddParameter("@ScheduleLock", 2, 0, 0)
						LoopD.ExecNonQuery("sptCrossProjectPredsQueueUpdate")
						LogMessage("Add Error Project to Queue Completed. ProjectKey=" & dr("ProjectKey").ToString(), False)
					Catch error_ As Exception
						LogMessage("Error adding project to queue. ProjectKey=" & dr("ProjectKey").ToString() & ". " & error_.Message, False)
					End Try

				End Try
			Next


			If u.OverrideBlank(company("ScheduleByOffice"), 0, "") = 1 Then
				LogMessage("Company " & company("CompanyKey") & " Office " & company("OfficeKey") & " Rescheduling Time:  " & FormatDateTime(EndTime, DateFormat.LongTime) & " - " & FormatDateTime(Now.ToUniversalTime, DateFormat.LongTime), False)
			Else
				LogMessage("Company " & company("CompanyKey") & " Rescheduling Time: " & FormatDateTime(EndTime, DateFormat.LongTime) & " - " & FormatDateTime(Now.ToUniversalTime, DateFormat.LongTime), False)
			End If


		Catch SqlEx As SqlException
			' For SQL errors, the procedure name of each error in the collection is logged too.
			LogMessage("Error in ScheduleProjectThread: " & SqlEx.Message & " " & SqlEx.StackTrace, False)
			For procedureError As Int16 = 0 To SqlEx.Errors.Count - 1
				LogMessage("SQL Error Procedure: " & SqlEx.Errors(procedureError).Procedure, False)
			Next
		Catch ex As Exception
			LogMessage("Error in ScheduleProjectThread: " & ex.Message & " " & ex.StackTrace, False)
		End Try
	End Sub

	''' <summary>
	''' Sets the deadline that isBeyondTimeout tests, counted from local Now.
	''' </summary>
	Private Sub setTimeout(ByVal timeoutMinutes As Integer)
		timeoutTime = Now.AddMinutes(timeoutMinutes)
	End Sub

	Private Function isBeyondTimeout() As Boolean
		' An unset timeoutTime equals Nothing (DateTime.MinValue), which means no deadline, so the
		' result is False. Example: setTimeout(30) at 10:00 makes this True once Now passes 10:30.
		If Date.Compare(timeoutTime, Nothing) = 0 Then
			Return False
		ElseIf Date.Compare(Now, timeoutTime) > 0 Then
			Return True
		End If

		Return False
	End Function

End Class

End Namespace
