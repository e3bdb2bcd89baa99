Imports WelneLio.Utilities
Imports WelneLio.SupportConstants
Imports WelneLio.Support.DayMgr

Namespace Support
	Partial Public Class ScheduleMgr

		Protected Sub SchedulingSetTaskStatus(ByRef oTask As TaskMgr)

			Dim sConstraint As String
			Dim sToday As String

			' Today is taken in the company time zone when an index is set, otherwise in server
			' local time. Only the date part is kept, so all comparisons are by whole day.
			If companyTimeZoneIndex > 0 Then
				sToday = u.ToLocalTime(Now.ToUniversalTime(), companyTimeZoneIndex, tzs, -1, #1/1/1900#).ToShortDateString
			Else
				sToday = Now.ToShortDateString()
			End If

			'Set the task status to on schedule.
			oTask.iTaskStatus = 1
			oTask.sScheduleNote = ""

			'Determine if the task is behind schedule.
			sConstraint = UtilNamedConstraint(oTask.iTaskConstraint)
			' Unscheduled and excluded tasks keep status 1 with an empty note, and they skip the
			' project completion date check below.
			If oTask.bScheduled = False Then
				Exit Sub
			Else
				If oTask.bExcludeFromStatus = True Then
					Exit Sub
				Else
					If oTask.bParent = False Then

						Select Case sConstraint

							Case "As Soon As Possible", "As Late As Possible"

								'Has the task been started in accordance with the plan.
								If Len(oTask.sActStart) = 0 Then
									If CDate(oTask.sPlanStart) < CDate(sToday) Then
										oTask.iTaskStatus = 2
										oTask.sScheduleNote = "The task should have been started by today, but there is no actual start date."
									End If
									' The completion check runs after the start check, so when
									' both planned dates have passed, status 3 replaces 2.
									If CDate(oTask.sPlanComplete) < CDate(sToday) Then
										oTask.iTaskStatus = 3
										oTask.sScheduleNote = "The task should have been completed before today, but there is no actual completion date."
									End If
								Else
									If CDate(oTask.sActStart) > CDate(oTask.sPlanStart) Then
										oTask.iTaskStatus = 2
										oTask.sScheduleNote = "The task should have been started earlier."
									End If

									'Has the task been completed in accordance with the plan.
									If Len(oTask.sActComplete) = 0 Then
										If CDate(oTask.sPlanComplete) < CDate(sToday) Then
											oTask.iTaskStatus = 3
											oTask.sScheduleNote = "The task should have been completed before today, but there is no actual completion date."
										End If
									Else
										If CDate(oTask.sActComplete) > CDate(oTask.sPlanComplete) Then
											oTask.iTaskStatus = 3
											oTask.sScheduleNote = "The task should have been finished earlier."
										End If
									End If
								End If

							Case "Must Start On"

								If Len(oTask.sActStart) = 0 Then
									If CDate(oTask.sConstraintDate) < CDate(sToday) Then
										oTask.iTaskStatus = 2
										oTask.sScheduleNote = "The task should have been started by today, but there is no actual start date."
									Else
										'Check that the predecessors will be complete before the constraint date.
										Try
											If oTask.alPreds IsNot Nothing Then
												For Each oPred As TaskMgr.Predecessor In oTask.alPreds
													Dim oPredTask As TaskMgr
													oPredTask = mhTasks(oPred.sPredKey)
													If oPredTask IsNot Nothing Then
														If CDate(oPredTask.sPlanComplete) > CDate(oTask.sConstraintDate) Then
															oTask.iTaskStatus = 2
															oTask.sScheduleNote = "One or more predecessors of this task will not be complete before the constraint date."
														End If
													End If
												Next
											End If
										Catch ex As Exception
										End Try
									End If
								Else
									If CDate(oTask.sConstraintDate) <> CDate(oTask.sActStart) Then
										oTask.iTaskStatus = 2
										oTask.sScheduleNote = "The task start date has not been met."
									End If
								End If

							Case "Start No Earlier Than"

								If Len(oTask.sActStart) > 0 Then
									If CDate(oTask.sActStart) < CDate(oTask.sConstraintDate) Then
										oTask.iTaskStatus = 2
										oTask.sScheduleNote = "The task was started too early."
									End If
								End If

							Case "Start No Later Than"

								If Len(oTask.sActStart) = 0 Then
									If CDate(oTask.sConstraintDate) < CDate(sToday) Then
										oTask.iTaskStatus = 2
										oTask.sScheduleNote = "The task should have been started by today, but there is no actual start date."
									End If
								Else
									If CDate(oTask.sConstraintDate) < CDate(oTask.sActStart) Then
										oTask.iTaskStatus = 2
										oTask.sScheduleNote = "The task start date has not been met."
									End If
								End If

							Case "Must Finish On"

								If Len(oTask.sActComplete) = 0 Then
									If CDate(oTask.sConstraintDate) < CDate(sToday) Then
										oTask.iTaskStatus = 3
										oTask.sScheduleNote = "The task should have been completed by today, but there is no actual complete date."
									Else
										'Check the predecessors against this task in the scheduling direction.
										Try
											If oTask.alPreds IsNot Nothing Then
												For Each oPred As TaskMgr.Predecessor In oTask.alPreds
													Dim oPredTask As TaskMgr
													oPredTask = mhTasks(oPred.sPredKey)
													If oPredTask IsNot Nothing Then
														' Direction 1 compares each predecessor's planned
														' completion with this task's planned start. Any
														' other direction compares this task's planned
														' completion with that entry's planned start.
														If miScheduleDirection = kFROM_PROJECT_START Then
															If CDate(oPredTask.sPlanComplete) > CDate(oTask.sPlanStart) Then
																oTask.iTaskStatus = 2
																oTask.sScheduleNote = "One or more predecessors of this task will not be complete before this task must start in order for this task to be complete by the constraint date."
															End If
														Else
															If CDate(oTask.sPlanComplete) > CDate(oPredTask.sPlanStart) Then
																oTask.iTaskStatus = 2
																oTask.sScheduleNote = "This task will not be complete before the successor of this task must start."
															End If
														End If
													End If
												Next
											End If
										Catch ex As Exception
										End Try
									End If
								Else
									If CDate(oTask.sConstraintDate) <> CDate(oTask.sActComplete) Then
										oTask.iTaskStatus = 3
										oTask.sScheduleNote = "The task complete date has not been met."
									End If
								End If

							Case "Finish No Earlier Than"

								If Len(oTask.sActComplete) > 0 Then
									If CDate(oTask.sActComplete) < CDate(oTask.sConstraintDate) Then
										oTask.iTaskStatus = 3
										oTask.sScheduleNote = "The task was completed too early."
									End If
								End If

							Case "Finish No Later Than"

								If Len(oTask.sActComplete) = 0 Then
									If CDate(oTask.sConstraintDate) < CDate(sToday) Then
										oTask.iTaskStatus = 3
										oTask.sScheduleNote = "The task should have been completed by today, but there is no actual complete date."
									End If
								Else
									If CDate(oTask.sConstraintDate) < CDate(oTask.sActComplete) Then
										oTask.iTaskStatus = 3
										oTask.sScheduleNote = "The task complete date has not been met."
									End If
								End If

						End Select

						' This check runs after the constraint checks for every child task, so a
						' late or overdue completion overrides any status or note set above.
						' Status 3 wins over 2.
						If Len(oTask.sActComplete) > 0 Then
							If CDate(oTask.sActComplete) > CDate(oTask.sPlanComplete) Then
								oTask.iTaskStatus = 3
								oTask.sScheduleNote = "The task should have been completed earlier."
							End If
						Else
							If CDate(sToday) > CDate(oTask.sPlanComplete) Then
								oTask.iTaskStatus = 3
								oTask.sScheduleNote = "The task should have been completed earlier."
							End If
						End If

					End If

				End If

			End If

			'If this task is scheduled to complete after the project complete date, set the task to behind schedule.
			If Len(msProjectCompleteDate) > 0 Then
				If CDate(oTask.sPlanComplete) > CDate(msProjectCompleteDate) Then
					oTask.iTaskStatus = 3
					oTask.sScheduleNote = "The task will not be completed by the project completion date."
				End If
			End If

		End Sub

		Protected Sub SchedulingSetPercComp(ByRef oTask As TaskMgr)

			'This proc sets the perc comp value for a summary task to the average of the 
			'duration/perc comp values of its children.
			'oTask is passed by reference so that the parent task object will be updated
			'when the calling proc terminates.


			Dim i As Long
			Dim oChildTask As TaskMgr
			Dim iPercComp As Integer
			Dim dTaskPerc As Double = 0
			Dim dDurationTotal As Long = 0
			Dim lTaskDuration As Long
			Dim strTaskKey As String
			Dim sActStart As String
			Dim sActComplete As String

			If oTask.bParent = False Then
				Exit Sub
			End If

			If oTask.alChildren.Count = 0 Then
				Exit Sub
			End If

			For i = 0 To oTask.alChildren.Count - 1
				strTaskKey = oTask.alChildren(i)
				oChildTask = mhTasks(strTaskKey)
				lTaskDuration = oChildTask.lDuration
				' A zero duration counts as 1, so milestones still carry weight and the total is
				' never zero. For example, children of duration 0 at 100% and 4 at 50% give (1*100
				' + 4*50) / 5 = 60.
				If lTaskDuration = 0 Then
					lTaskDuration = 1
				End If

				dTaskPerc = dTaskPerc + (lTaskDuration * oChildTask.iPercComp)
				dDurationTotal = dDurationTotal + lTaskDuration

				'Get the min act start and max act complete
				If bribeliaSummaryActualDatesCustomization Then
					' sActStart and sActComplete start as Nothing, which is not a date, so the
					' first child with a valid date seeds the min and max.
					If IsDate(oChildTask.sActStart) Then
						If IsDate(sActStart) = False Then
							sActStart = oChildTask.sActStart
						Else
							If CDate(oChildTask.sActStart) < CDate(sActStart) Then
								sActStart = oChildTask.sActStart
							End If
						End If
					End If
					If IsDate(oChildTask.sActComplete) Then
						If IsDate(sActComplete) = False Then
							sActComplete = oChildTask.sActComplete
						Else
							If CDate(oChildTask.sActComplete) > CDate(sActComplete) Then
								sActComplete = oChildTask.sActComplete
							End If
						End If
					End If
				End If
			Next

			' With this customization on, the summary's actual dates are always replaced by its
			' children's earliest start and latest completion. They are cleared when no child has
			' one.
			If bribeliaSummaryActualDatesCustomization Then
				If IsDate(sActStart) Then
					oTask.sActStart = sActStart
				Else
					oTask.sActStart = ""
				End If
				If IsDate(sActComplete) Then
					oTask.sActComplete = sActComplete
				Else
					oTask.sActComplete = ""
				End If
			End If


			' An assignment percent adds the summary's own duration as one more weighted entry
			' alongside its children.
			If oTask.bHasAssignmentPercComp Then
				lTaskDuration = oTask.lDuration
				If lTaskDuration = 0 Then
					lTaskDuration = 1
				End If

				dTaskPerc = dTaskPerc + (lTaskDuration * oTask.dAssignmentPercComp)
				dDurationTotal = dDurationTotal + lTaskDuration
			End If

			'Set the task perc comp.
			Dim dPercComp As Double = u.SafeDiv(dTaskPerc, dDurationTotal, dTaskPerc)
			If dPercComp < 0 Then dPercComp = 0
			If dPercComp > 100 Then dPercComp = 100
			' The 99 to 100 band is held at 99 because the Integer conversion rounds. Without it,
			' 99.6 would report 100 for unfinished work.
			If dPercComp >= 99 And dPercComp < 100 Then
				iPercComp = 99
			Else
				iPercComp = dPercComp
			End If
			oTask.iPercComp = iPercComp

		End Sub

		Protected Sub SchedulingSetPredecessorsComplete()

			'Run a loop to determine which tasks have all of their 
			'predecessors complete (mark those that do.)

			Dim oTask As TaskMgr
			Dim sPred As String
			Dim ePred As TaskMgr
			Dim i As Long
			Dim bPredsComplete As Boolean
			Dim iPredPerComp As Long

			'Return if there are no tasks to process.
			If mhTasks.Count = 0 Then
				Exit Sub
			End If

			'If needed, push predecessors down through the task hierarchy.
			SchedulingPushPredecessorsDown(True)

			For Each oTask In mhTasks.Values

				'Exit the scheduling process after the alotted timeout since it can get out of hand.
				If isBeyondTimeout() Then
					Exit Sub
				End If

				' A recurring task (recurringFreq other than 0) starts False, and the loop can
				' only set False, so it is never marked predecessors complete. A non-recurring
				' task with no predecessors is complete.
				bPredsComplete = (oTask.recurringFreq = 0)

				If oTask.alEffPreds.Count > 0 Then

					For i = 0 To oTask.alEffPreds.Count - 1

						sPred = oTask.alEffPreds(i).sPredKey
						ePred = mhTasks(sPred)
						' A predecessor that is not in mhTasks is taken as cross-project and uses
						' the percent stored on the link.
						If ePred IsNot Nothing Then
							iPredPerComp = ePred.iPercComp
						Else
							iPredPerComp = oTask.alEffPreds(i).crossProjectPercComp
						End If

						' A negative percent does not block completion.
						If iPredPerComp < 0 Then
							'Skip negative numbers because they mean as of now the perco is not available.
						Else
							If iPredPerComp <> 100 Then
								bPredsComplete = False
								Exit For
							End If
						End If

					Next

				End If

				If bPredsComplete Then
					' The check against constraint 2 keeps the constraint date from being reset to
					' the planned completion on every run.
					If (oTask.bMustFinishOnPredComplete = True And oTask.iTaskConstraint <> 2) Then
						oTask.sConstraintDate = oTask.sPlanComplete
						oTask.iTaskConstraint = 2
					End If
				End If

				oTask.bPredecessorsComplete = bPredsComplete

			Next

		End Sub

		Protected Sub SchedulingSetEventDates()

			'Run a loop to determine which tasks are event tasks.
			'Update the start/end times for event tasks.

			Dim oTask As TaskMgr

			'Return if there are no tasks to process.
			If mhTasks.Count = 0 Then
				Exit Sub
			End If


			For Each oTask In mhTasks.Values

				'Exit the scheduling process after the alotted timeout since it can get out of hand.
				If isBeyondTimeout() Then
					Exit Sub
				End If

				If Len(oTask.sEventStart) > 0 And Len(oTask.sEventEnd) > 0 Then

					Try

						Dim dtmStart As DateTime
						Dim dtmTaskStart As DateTime
						Dim dtmEnd As DateTime
						Dim sHour As String
						Dim dblMinutes As Double
						Dim sMinutes As String

						'Figure out what the time gap is between the original start and end time.
						dtmStart = CDate(oTask.sPlanStart)
						dtmTaskStart = CDate(oTask.sEventStart)
						dtmEnd = CDate(oTask.sEventEnd)
						' The event keeps its time of day and length in minutes but moves to the
						' plan start date. For example, 9:30 to 11:00 becomes 9:30 to 11:00 on the
						' new plan start date, 90 minutes later.
						dblMinutes = DateDiff(DateInterval.Minute, dtmTaskStart, dtmEnd)

						'Reconstruct the new event start date/time.
						sHour = dtmTaskStart.Hour.ToString()
						sMinutes = dtmTaskStart.Minute.ToString()
						' ToShortDateString and Date.Parse both use the current culture, so the
						' date text parses back the same way.
						dtmTaskStart = Date.Parse(dtmStart.ToShortDateString & " " & sHour & ":" & sMinutes)

						'Set the new event end date/time.
						dtmEnd = dtmTaskStart
						dtmEnd = dtmEnd.AddMinutes(dblMinutes)
						oTask.sEventStart = dtmTaskStart.ToString()
						oTask.sEventEnd = dtmEnd.ToString()

					Catch ex As Exception
						oTask.sEventStart = ""
						oTask.sEventEnd = ""
					End Try

				End If

				' A task longer than one duration unit never keeps event times, even ones just
				' rebuilt above.
				If oTask.lDuration > 1 Then
					oTask.sEventStart = ""
					oTask.sEventEnd = ""
				End If

			Next

		End Sub

		Protected Sub SchedulingUpdateTasks(lProjectKey As Long)

			'Copies the contents of the Tasks hash table into
			'a temp work table and calls a sp to update the tTask table.

			Dim oTask As TaskMgr
			Dim sSQL As String

			'Return if there are no tasks to update.
			If mhTasks.Count = 0 Then
				Exit Sub
			End If

			'Create a temp work table.
			sSQL = "CREATE TABLE #tTask ( "
			sSQL = sSQL & " TaskType INT NULL, TaskKey INT NULL, SummaryTaskKey INT NULL "
			sSQL = sSQL & ", TaskConstraint INT NULL, ConstraintDate DATETIME NULL "
			sSQL = sSQL & ", PlanStart SMALLDATETIME NULL, PlanComplete SMALLDATETIME NULL "
			sSQL = sSQL & ", EventStart SMALLDATETIME NULL, EventEnd SMALLDATETIME NULL "
			sSQL = sSQL & ", Duration INT NULL, PercComp INT NULL, PredecessorsComplete INT NULL "
			sSQL = sSQL & ", TaskStatus INT NULL, ScheduleNote VARCHAR(200) NULL "
			sSQL = sSQL & ", ScheduleTask INT NULL, MoneyTask INT NULL "
			sSQL = sSQL & ", TrackBudget INT NULL, DisplayOrder INT NULL "
			sSQL = sSQL & ", ProjectOrder INT NULL, TaskLevel INT NULL "
			sSQL = sSQL & ", BudgetTaskKey INT NULL"
			sSQL = sSQL & " ) "

			'Do not close the database connection.
			d.AutoCloseConnection = False

			d.RemoveParameters()
			' Creation can fail when the table exists from an earlier run on the same session. The
			' truncate below clears any leftover rows.
			Try
				d.ExecNonQuery(CommandType.Text, sSQL)
			Catch
				'Can handle when this already exists
			End Try

			'Try to clear any tasks from a previous run, this temp table may have already been created.
			Try
				d.ExecNonQuery(CommandType.Text, "TRUNCATE TABLE #tTask")
			Catch
			End Try


			'Copy tasks from mhTasks into the temp table.
			For Each oTask In mhTasks.Values

				sSQL = "INSERT #tTask VALUES ( "
				sSQL = sSQL & oTask.iTaskType & ", " & oTask.lTaskKey

				' Top-level tasks are stored with summary key 0, not NULL.
				If Len(oTask.sParentKey) = 0 Then
					sSQL = sSQL & ", 0 "
				Else
					sSQL = sSQL & ", " & Val(oTask.sParentKey)
				End If

				sSQL = sSQL & ", " & oTask.iTaskConstraint

				If Len(oTask.sConstraintDate) = 0 Then
					sSQL = sSQL & ", NULL "
				Else
					sSQL = sSQL & ", '" & Replace(oTask.sConstraintDate, "'", "''") & "'"
				End If

				' Plan dates are written as MM/dd/yy text into SMALLDATETIME columns.
				sSQL = sSQL & ", '" & u.ShortDate(oTask.sPlanStart, "MM/dd/yy") & "', '" & u.ShortDate(oTask.sPlanComplete, "MM/dd/yy") & "'"

				If Len(oTask.sEventStart) = 0 Then
					sSQL = sSQL & ", NULL "
				Else
					sSQL = sSQL & ", '" & Replace(oTask.sEventStart, "'", "''") & "'"
				End If

				If Len(oTask.sEventEnd) = 0 Then
					sSQL = sSQL & ", NULL "
				Else
					sSQL = sSQL & ", '" & Replace(oTask.sEventEnd, "'", "''") & "'"
				End If

				sSQL = sSQL & "," & oTask.lDuration & ", " & oTask.iPercComp

				If oTask.bPredecessorsComplete = True Then
					sSQL = sSQL & ", 1"
				Else
					sSQL = sSQL & ", 0"
				End If

				sSQL = sSQL & "," & oTask.iTaskStatus

				If Len(oTask.sScheduleNote) = 0 Then
					sSQL = sSQL & ", NULL"
				Else
					sSQL = sSQL & ", '" & Replace(oTask.sScheduleNote, "'", "''") & "' "
				End If

				sSQL = sSQL & ", " & oTask.iScheduleTask
				sSQL = sSQL & ", " & oTask.iMoneyTask
				sSQL = sSQL & ", " & oTask.iTrackBudget
				' CInt rounds the display order to a whole number.
				sSQL = sSQL & ", " & CInt(oTask.dDisplayOrder)
				sSQL = sSQL & ", " & oTask.iProjectOrder
				sSQL = sSQL & ", " & oTask.iTaskLevel

				If Len(oTask.sBudgetTaskKey) = 0 Then
					sSQL = sSQL & ", NULL "
				Else
					sSQL = sSQL & ", " & Val(oTask.sBudgetTaskKey)
				End If

				sSQL = sSQL & " ) "
				' A failed insert leaves that task out of the update without raising.
				Try
					d.ExecNonQuery(CommandType.Text, sSQL)
				Catch
				End Try

			Next

			'Update tTask from #tTask.
			Dim exUpdate As Exception = Nothing
			Try
				d.AddParameter("@ProjectKey", lProjectKey, 0, 0)
				' spScheduleUpdateTasks reads #tTask, so it must run on the same open connection
				' before the drop.
				d.ExecNonQuery("spScheduleUpdateTasks")
			Catch ex As Exception
				exUpdate = ex
			End Try

			Try
				d.RemoveParameters()
				d.AddParameter("@ScheduleProcessKey", SqlDbType.UniqueIdentifier, scheduleProcessKey)
				d.ExecNonQuery("sptScheduleProcessCrossProjectLogInsert")
			Catch ex As Exception
			End Try

			'Drop the temp work table.
			Try
				d.RemoveParameters()
				d.ExecNonQuery(CommandType.Text, "DROP TABLE #tTask")
			Catch
			End Try

			'Reopen the database connection.
			d.AutoCloseConnection = True
			If exUpdate IsNot Nothing Then
				Throw exUpdate
			End If
			d.RemoveParameters()
			d.AddParameter("@ProjectKey", lProjectKey, 0, 0)
			d.ExecNonQuery("spScheduleValidateRecurring")

		End Sub

		Protected Sub SchedulingUpdateProject(lProjectKey As Long)

			'Process all of the parent level tasks to determine
			'the percent complete total and the start and complete dates
			'for the project.

			Dim sProjectPlanStart As String
			Dim sProjectPlanComplete As String
			Dim oTask As TaskMgr
			Dim iPercComp As Integer
			Dim dTaskPerc As Long = 0
			Dim dDurationTotal As Long = 0
			Dim lDuration As Long
			Dim bAllTasksCompleted As Boolean = True

			'Used to determine which set of tasks are used to roll up project complete.
			Dim bHasScheduleParentComplete As Boolean = False
			Dim bHasNonScheduleParent As Boolean = False

			' These are seed values for the UtilDateMin and UtilDateMax passes below.
			sProjectPlanStart = "1/1/2050"
			sProjectPlanComplete = "1/1/1900"

			'Perform this step in the Scheduling process - if we find one schedule parent task and all schedule parent tasks are 100% complete.
			'then set the Project Percent Complete to 100%
			For Each oTask In mhTasks.Values
				If Len(oTask.sParentKey) = 0 And oTask.iScheduleTask = 1 Then
					If oTask.iTaskConstraint = 7 Then
						bHasScheduleParentComplete = True

						'Only a record that is not 100% complete has an effect on this guy
						If oTask.iPercComp < 100 Then
							bAllTasksCompleted = False
							Exit For
						End If
					Else
						bAllTasksCompleted = False
						Exit For
					End If
				End If
			Next

			' bHasScheduleParentComplete stops a project with no top-level schedule tasks from
			' reporting 100% just because bAllTasksCompleted started True.
			If bHasScheduleParentComplete And bAllTasksCompleted Then
				iPercComp = 100
			Else
				'Loop through all of the records and find a project record that is not scheduleComplete - If present then we have
				'a record to consider valid to roll up in order to get the Project Percent Complete

				For Each oTask In mhTasks.Values
					' Only top-level schedule tasks without constraint 7 feed the weighted percent
					' and the date range.
					If Len(oTask.sParentKey) = 0 And oTask.iScheduleTask = 1 And oTask.iTaskConstraint <> 7 Then
						bHasNonScheduleParent = True

						lDuration = oTask.lDuration
						If lDuration = 0 Then
							lDuration = 1
						End If

						dTaskPerc = dTaskPerc + (lDuration * oTask.iPercComp)
						dDurationTotal = dDurationTotal + lDuration
						sProjectPlanStart = UtilDateMin(oTask.sPlanStart, sProjectPlanStart)
						sProjectPlanComplete = UtilDateMax(oTask.sPlanComplete, sProjectPlanComplete)
					End If
				Next

				'Set the project perc comp and duration.
				If bHasNonScheduleParent Then
					Dim dPercComp As Double = u.SafeDiv(dTaskPerc, dDurationTotal, dTaskPerc)
					If dPercComp >= 99 And dPercComp < 100 Then
						iPercComp = 99
					Else
						iPercComp = dPercComp
					End If
					' Clamping happens after the 99 hold, so out-of-range values still end at 0 to
					' 100.
					If iPercComp < 0 Then iPercComp = 0
					If iPercComp > 100 Then iPercComp = 100

					'Start should be less than or equal to the completion date.
					If CDate(sProjectPlanStart) > CDate(sProjectPlanComplete) Then
						sProjectPlanStart = sProjectPlanComplete
					End If
					lDuration = moDayMgr.CalcDuration(CDate(sProjectPlanStart), CDate(sProjectPlanComplete), 0, False)
				Else
					iPercComp = 0
					lDuration = 0
				End If

			End If

			'Call pUpdateProject to update the project table.
			d.RemoveParameters()
			d.AddParameter("@ProjectKey", lProjectKey, 0, 0)
			d.AddParameter("@PercComp", iPercComp, 0, 0)
			d.AddParameter("@Duration", lDuration, 0, 0)
			d.ExecNonQuery("sptProjectRollupSchedule")

		End Sub

		Protected Sub SchedulingPushPredecessorsDown(Optional bEffectivePredecessors As Boolean = False)
			'Called by SetPredecessorsComplete, passing True which means it is interested in the effective predecessors for the task.

			'Run a loop to ensure that all tasks have been pushed through the hierarchy.
			Dim dEnum As IDictionaryEnumerator = mhTasks.GetEnumerator()
			While dEnum.MoveNext()
				Dim task As TaskMgr = CType(dEnum.Value, TaskMgr)
				SchedulingPushPredecessorDown(task, bEffectivePredecessors)
			End While

		End Sub

	End Class

End Namespace
