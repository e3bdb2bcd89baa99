' Imports task rows from the Data table into existing projects, one project number at a time. A
' first pass resolves each project number, builds an ImportScheduleMgr for it and adds every row
' as a task. It then applies summary tasks, predecessors, track budget and schedule flags in that
' order, stopping at the first failure and marking the project's rows. A second pass inserts the
' tasks of each project whose rows carry no SystemErrors and schedules it. The managers built in
' the first pass are handed to the second through htMgrs, keyed by project number.
Imports WelneLio.Support

Namespace Support
	Partial Public Class Import

		Private Sub ImportProjectTasks()

			Try

				Dim c As Long
				Dim dr As DataRow
				Dim lProjectKey As Long
				Dim mgr As ImportScheduleMgr
				Dim lTaskKey As Long
				Dim dv As DataView
				Dim drv As DataRowView
				Dim iStatus As Short
				Dim bDataError As Boolean
				Dim de As IDictionaryEnumerator
				Dim sNumberKey As String
				Dim htMgrs As Hashtable
				Dim dr2 As DataRow
				Dim lDbVal As Long

				c = 0
				dv = Data.DefaultView
				htMgrs = New Hashtable
				bDataError = False
				' TaskKey receives each row's temporary negative key and ProjectKey the resolved
				' project key, so the later passes and InsertTasks can read them from the rows.
				Data.Columns.Add("TaskKey", GetType(System.Int64))
				Data.Columns.Add("ProjectKey", GetType(System.Int64))
				mhProjectNumbers.Clear()

				'Create Project Number Hash Table
				For Each dr In Data.Rows
					' mhProjectNumbers holds each distinct project number once, as both key and
					' value, and both passes walk it.
					sNumberKey = u.DBValue(GetField(dr, "ProjectNumber"))
					If Not mhProjectNumbers.ContainsKey(sNumberKey) Then
						mhProjectNumbers.Add(sNumberKey, sNumberKey)
					End If
				Next

				de = mhProjectNumbers.GetEnumerator

				'Determine if Project Number is valid
				While de.MoveNext

					sNumberKey = de.Value
					' Quotes are doubled so a number such as O'Neil becomes 'O''Neil' in the
					' filter; dv stays filtered, so every later loop over dv sees only this
					' project's rows.
					dv.RowFilter = "ProjectNumber = '" & sNumberKey.Replace("'", "''") & "'"
					d.RemoveParameters()
					d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
					d.AddParameter("@UserKey", 0, 0, 0)
					d.AddParameter("@ProjectNumber", sNumberKey, 0, 0)
					' A Nothing result means no project with this number exists for mlCompanyKey,
					' and the else branch marks all its rows.
					dr2 = d.ExecuteDataRow("sptProjectGetByNumber")

					'Determine if Project Number is Valid
					If Not IsNothing(dr2) Then
						bDataError = False
						lProjectKey = u.OverrideNull(dr2("ProjectKey"), 0)
						mgr = New ImportScheduleMgr(msConn, TMSettings, tzs)

						With mgr
							'Insert All Tasks except Predecessors and calendar information
							lTaskKey = .LoadProject(lProjectKey)
							lDbVal = 0
							For Each drv In dv
								dr = drv.Row
								lTaskKey = lTaskKey + 1
								lDbVal = lDbVal - 1
								iStatus = .AddTask(lDbVal, lTaskKey, 2, "", GetField(dr, "TaskID"), GetField(dr, "TaskName"))
								' A failed AddTask does not end the loop, so every bad row gets
								' its own message; a negative code outside -1 to -3 sets the flag
								' without text.
								If iStatus < 0 Then
									bDataError = True

									Select Case iStatus

										Case -1
											dr("SystemErrors") = dr("SystemErrors") & "The TaskID is invalid. "

										Case -2
											dr("SystemErrors") = dr("SystemErrors") & "The SummaryTaskID is invalid. "

										Case -3
											dr("SystemErrors") = dr("SystemErrors") & "At least one Predecessor TaskID is invalid. "

									End Select

								Else
									dr("TaskKey") = lDbVal
									dr("ProjectKey") = lProjectKey
								End If
							Next

							'Set SummaryTaskID
							If Not bDataError Then
								' Summary tasks are linked before predecessors, budget and
								' scheduling flags, and each of these passes ends at its first
								' failure.
								For Each drv In dv
									dr = drv.Row
									If u.OverrideNull(dr("SystemErrors")).Length = 0 Then
										lDbVal = GetField(dr, "TaskKey")
										If GetField(dr, "SummaryTaskID").Length > 0 Then
											' GetTaskKey resolves the SummaryTaskID text to a task
											' key, which is then passed along with the TrackBudget
											' and ScheduleTask flags (defaults 0 and 1).
											If Not .SetSummaryTask(lProjectKey, lDbVal, .GetTaskKey(GetField(dr, "SummaryTaskID")), iGetYesNo(dr, "TrackBudget", 0), iGetYesNo(dr, "ScheduleTask", 1)) Then
												bDataError = True
												dr("SystemErrors") &= .ErrorString
											End If
										End If
									End If
									If bDataError Then
										Exit For
									End If
								Next

								'Set Predecessors
								If Not bDataError Then
									For Each drv In dv
										dr = drv.Row
										If u.OverrideNull(dr("SystemErrors")).Length = 0 Then
											lDbVal = GetField(dr, "TaskKey")
											If GetField(dr, "Predecessors").Length > 0 Then
												If Not .ImportTaskPredecessors(lProjectKey, lDbVal, GetField(dr, "Predecessors")) Then
													bDataError = True
													dr("SystemErrors") = dr("SystemErrors") & "The predecessors could not be imported. "
												End If
											End If
										End If
										If bDataError Then
											Exit For
										End If
									Next
								End If

								'Track Budget Set to Yes
								If Not bDataError Then
									For Each drv In dv
										dr = drv.Row
										If u.OverrideNull(dr("SystemErrors")).Length = 0 Then
											lDbVal = GetField(dr, "TaskKey")

											'Track Budget
											If iGetYesNo(dr, "TrackBudget", 0) = 1 Then
												If Not .SetTrackBudget(lProjectKey, lDbVal, 1, iGetYesNo(dr, "ScheduleTask", 1)) Then
													bDataError = True
													dr("SystemErrors") &= .ErrorString
												End If
											End If

										End If
										If bDataError Then
											Exit For
										End If
									Next
								End If

								'Schedule Task Set to Yes
								If Not bDataError Then
									For Each drv In dv
										dr = drv.Row
										If u.OverrideNull(dr("SystemErrors")).Length = 0 Then
											lDbVal = GetField(dr, "TaskKey")

											'Schedule Task
											If iGetYesNo(dr, "ScheduleTask", 1) = 1 Then
												If Not .SetScheduleTask(lProjectKey, lDbVal, 1) Then
													bDataError = True
													dr("SystemErrors") &= .ErrorString
												End If
											End If

										End If
										If bDataError Then
											Exit For
										End If
									Next
								End If

								'Correct outline numbers
								If Not bDataError Then
									' Outline order is fixed only when every earlier pass
									' succeeded.
									.ImportSetProjectOrder()
								End If
							End If

							'Add error message to all rows in the project if a data error
							If bDataError Then
								' Every row of the project gets this message, including rows that
								' already carry their own error, so the second pass skips the
								' whole project.
								For Each drv In dv
									dr = drv.Row
									dr("SystemErrors") &= "The project contained at least one invalid TaskID, the entire project was not imported. "
								Next
							End If

						End With

					Else
						u.ErrorAdd("The Project Number: " & sNumberKey & " is not valid.")

						'Add error message to all rows in the project
						For Each drv In dv
							dr = drv.Row
							dr("SystemErrors") = dr("SystemErrors") & "The Project Number: " & sNumberKey & " is not valid."
						Next

					End If

					' Keys cannot repeat here because they come from the de-duplicated
					' mhProjectNumbers.
					htMgrs.Add(sNumberKey, mgr)

				End While

				'Chunk through the datatable grouped by project number, insert new rows on a per project basis.

				de = mhProjectNumbers.GetEnumerator
				While de.MoveNext

					bDataError = False
					sNumberKey = de.Value

					d.RemoveParameters()
					d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
					d.AddParameter("@UserKey", 0, 0, 0)
					d.AddParameter("@ProjectNumber", sNumberKey, 0, 0)
					' The project is looked up again, and a number that fails now is skipped
					' without further messages.
					dr2 = d.ExecuteDataRow("sptProjectGetByNumber")

					If Not IsNothing(dr2) Then
						lProjectKey = u.OverrideNull(dr2("ProjectKey"), 0)
						dv.RowFilter = "ProjectNumber = '" & sNumberKey.Replace("'", "''") & "'"

						'Check if any data errors
						For Each drv In dv
							dr = drv.Row
							If u.OverrideNull(dr("SystemErrors")).Length > 0 Then
								bDataError = True
								Exit For
							End If
						Next

						'Insert Project Tasks
						If Not bDataError Then
							mgr = htMgrs.Item(sNumberKey)
							If Not IsNothing(mgr) Then
								' After a successful insert, all of the project's rows are queued
								' in ToDelete; a failed insert leaves them and sends the project
								' to error reporting.
								If Me.InsertTasks(lProjectKey, mgr.TaskList, dv, mgr.PredList) Then
									For Each dr In Data.Select("ProjectNumber = '" & sNumberKey.Replace("'", "''") & "'")
										ToDelete.Add(dr)
									Next
								Else
									bDataError = True
								End If
							End If
						End If

						'Schedule Project
						If Not bDataError Then
							' Scheduling uses a fresh manager rather than the one that built the
							' task list.
							mgr = New ImportScheduleMgr(msConn, TMSettings, tzs)
							mgr.ScheduleProject(lProjectKey, 0, False)
						Else
							' Each row with an error is reported as its own entry after the
							' project-level message.
							u.ErrorAdd("Project Number: " & sNumberKey & " had errors.")
							For Each drv In dv
								dr = drv.Row
								If u.OverrideNull(dr("SystemErrors")).Length > 0 Then
									u.ErrorAdd("Task ID: " & u.OverrideNull(dr("TaskID")) & ". Error: " & u.OverrideNull(dr("SystemErrors")))
								End If
							Next
						End If
					End If
				End While

			Catch exc As Exception
				' Exceptions are only logged, so any project already inserted or scheduled keeps
				' its changes.
				LogMessage("ImportProjectTasks: " & exc.Message)
			End Try

		End Sub

	End Class

End Namespace
