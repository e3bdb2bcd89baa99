' Imports a project's pasted task data into the database and checks it around that import.
' InsertTasks puts every task of the task list into the temp table #tTask: as an 'I' row from
' pasted values when a pasted row has the same ProjectKey and TaskKey, otherwise as a 'U' row from
' task-list values with zero amounts. It then puts the predecessor rows into #tTaskPredecessor,
' runs spImportTasks and copies its errors back into the SystemErrors column of the pasted rows.
' Each step resets the RowFilter of the pasted view, so the view is left filtered to the project
' when the call ends. Both temp tables must exist on one session before the procedure runs, and
' #tTask must still exist while its errors are read back. The other functions build SQL literals,
' follow predecessor chains recursively to find loops, and check lengths in creative brief rows.
Imports System.ComponentModel

Imports WelneLio.Support
Imports WelneLio.Enumerations
Imports nsoftware.InEBank

Imports System.Text.RegularExpressions
Imports WelneLio.Models

Namespace Support
Partial Public Class Import

#Region "Variable Declaration"
#End Region

	''' <summary>
	''' The result is worked out only at the end, from the SystemErrors text of the project's pasted
	''' rows. Errors from single INSERTs, from the procedure and from earlier steps all lead to
	''' False the same way.
	''' </summary>
	Private Function InsertTasks(ProjectKey As Long, ByRef TaskList As Hashtable, ByRef dvData As DataView, _
		dvPred As DataView) As Boolean
		'************************************************************************************************
		'Description:	performs import of tasks, fills the temp tables #tTask and #tTaskPredecessor
		'				from the task list, the pasted data and the predecessors and then runs
		'				spImportTasks; errors are written to the SystemErrors column of the pasted data
		'Parameters:	ProjectKey - ProjectKey of the pasted data
		'				TaskList - task list of the project
		'				dvData - dataview of pasted data
		'				dvPred - dataview of predecessors
		'Returns:		True - all records processed, False - one or more record flagged with error
		'Created:		2003.11.05
		'************************************************************************************************
		Try
			Dim Task As TaskMgr
			Dim Row As DataRow
			Dim Str As String = ""
			Dim Cmd As String

			' The NOT NULL columns (TaskName, TaskType, DisplayOrder and the estimate and approved
			' change order amounts) are filled by both INSERT branches, with the amounts falling
			' back to 0. An empty task name or task type becomes NULL through
			' PrepareStringFieldForDB, and the column rejects it.
			Cmd = "CREATE TABLE #tTask ("
			Cmd = Cmd & "Operator char(1) NULL,"
			Cmd = Cmd & "SystemErrors varchar(500) NULL,"
			Cmd = Cmd & "TempTaskKey int NULL,"
			Cmd = Cmd & "TaskKey int NULL,"
			Cmd = Cmd & "ProjectKey int NOT NULL,"
			Cmd = Cmd & "TaskID varchar (30)  NULL,"
			Cmd = Cmd & "TaskName varchar (500)  NOT NULL,"
			Cmd = Cmd & "Description varchar (4000)  NULL,"
			Cmd = Cmd & "TaskType smallint NOT NULL,"
			Cmd = Cmd & "SummaryTaskKey int NULL,"
			Cmd = Cmd & "DisplayOrder int NOT NULL,"
			Cmd = Cmd & "HourlyRate money NULL,"
			Cmd = Cmd & "Markup decimal(24, 4) NULL,"
			Cmd = Cmd & "IOCommission decimal(24, 4) NULL,"
			Cmd = Cmd & "BCCommission decimal(24, 4) NULL,"
			Cmd = Cmd & "ShowDescOnEst tinyint NULL,"
			Cmd = Cmd & "Visibility smallint NULL,"
			Cmd = Cmd & "ServiceCode varchar(50) NULL,"
			Cmd = Cmd & "ServiceKey int NULL,"
			Cmd = Cmd & "Taxable tinyint NULL,"
			Cmd = Cmd & "Taxable2 tinyint NULL,"
			Cmd = Cmd & "WorkTypeID varchar(100) NULL,"
			Cmd = Cmd & "WorkTypeKey int NULL,"
			Cmd = Cmd & "PlanStart smalldatetime NULL,"
			Cmd = Cmd & "PlanComplete smalldatetime NULL,"
			Cmd = Cmd & "PlanDuration int NULL,"
			Cmd = Cmd & "ActStart smalldatetime NULL,"
			Cmd = Cmd & "ActComplete smalldatetime NULL,"
			Cmd = Cmd & "PercComp int NULL,"
			Cmd = Cmd & "TaskStatus smallint NULL,"
			Cmd = Cmd & "TaskConstraint smallint NULL,"
			Cmd = Cmd & "ScheduleNote varchar (200)  NULL,"
			Cmd = Cmd & "Comments varchar (1000)  NULL,"
			Cmd = Cmd & "BaseStart smalldatetime NULL,"
			Cmd = Cmd & "BaseComplete smalldatetime NULL,"
			Cmd = Cmd & "ScheduleTask tinyint NULL,"
			Cmd = Cmd & "MoneyTask tinyint NULL,"
			Cmd = Cmd & "TrackBudget tinyint NULL,"
			Cmd = Cmd & "HideFromClient tinyint NULL,"
			Cmd = Cmd & "ProjectOrder int NULL,"
			Cmd = Cmd & "TaskLevel int NULL,"
			Cmd = Cmd & "EstHours decimal(24, 4) NOT NULL,"
			Cmd = Cmd & "BudgetLabor money NULL,"
			Cmd = Cmd & "EstLabor money NOT NULL,"
			Cmd = Cmd & "BudgetExpenses money NOT NULL,"
			Cmd = Cmd & "EstExpenses money NOT NULL,"
			Cmd = Cmd & "ApprovedCOHours decimal(24, 4) NOT NULL,"
			Cmd = Cmd & "ApprovedCOLabor money NOT NULL,"
			Cmd = Cmd & "ApprovedCOBudgetLabor money NULL,"
			Cmd = Cmd & "ApprovedCOExpense money NOT NULL,"
			Cmd = Cmd & "ApprovedCOBudgetExp money NULL,"
			Cmd = Cmd & "Contingency money NULL,"
			Cmd = Cmd & "MasterTaskKey int NULL,"
			Cmd = Cmd & "AllowAnyone tinyint NULL,"
			Cmd = Cmd & "ConstraintDate datetime NULL,"
			Cmd = Cmd & "PercCompSeparate tinyint NULL,"
			Cmd = Cmd & "WorkAnyDay tinyint NULL,"
			Cmd = Cmd & "PredecessorsComplete tinyint NULL,"
			Cmd = Cmd & "TaskAssignmentTypeKey int NULL,"
			Cmd = Cmd & "CustomFieldKey int NULL,"
			Cmd = Cmd & "ReviewedByTraffic tinyint NULL,"
			Cmd = Cmd & "ReviewedByDate smalldatetime NULL,"
			Cmd = Cmd & "ReviewedByKey int NULL,"
			Cmd = Cmd & "EventStart datetime NULL,"
			Cmd = Cmd & "EventEnd datetime NULL,"
			Cmd = Cmd & "ShowOnCalendar tinyint NULL,"
			Cmd = Cmd & "TaskAssignmentType varchar(200) NULL,"
			Cmd = Cmd & "TaskAssignmentKey int NULL,"
			Cmd = Cmd & "Priority smallint NULL,"
			Cmd = Cmd & "ShowEstimateDetail smallint NULL,"
			Cmd = Cmd & "RollupOnEstimate smallint NULL,"
			Cmd = Cmd & "RollupOnInvoice smallint NULL,"
			Cmd = Cmd & "TimeZoneIndex int NULL,"
			Cmd = Cmd & "DueBy varchar (200)  NULL,"
			Cmd = Cmd & "BudgetTaskKey int NULL)"
			' The # tables last only for their session, so every statement from here to the DROP
			' has to share one. The flag is set back to True only after the DROP.
			d.AutoCloseConnection = False
			d.RemoveParameters()
			' CREATE fails when the table is left over from an earlier call on the same session.
			' That error is ignored, and the TRUNCATE below empties the old table instead.
			Try
				d.ExecNonQuery(CommandType.Text, Cmd)
			Catch ex As Exception
			End Try
			Try
				d.ExecNonQuery(CommandType.Text, "TRUNCATE TABLE #tTask")
			Catch ex As Exception
			End Try

			Cmd = "CREATE TABLE #tTaskPredecessor ("
			Cmd = Cmd & "TaskPredecessorKey int NULL,"
			Cmd = Cmd & "TempTaskKey int NULL,"
			Cmd = Cmd & "TaskKey int NULL,"
			Cmd = Cmd & "TempPredecessorKey int NULL,"
			Cmd = Cmd & "PredecessorKey int NULL)"
			d.RemoveParameters()
			Try
				d.ExecNonQuery(CommandType.Text, Cmd)
			Catch ex As Exception
			End Try
			Try
				d.ExecNonQuery(CommandType.Text, "TRUNCATE TABLE #tTaskPredecessor")
			Catch ex As Exception
			End Try

			' A Hashtable enumerates in no set order, so rows go into #tTask in arbitrary order.
			' Their sequence is carried by DisplayOrder, ProjectOrder and TaskLevel instead.
			With TaskList.GetEnumerator()
				Do While .MoveNext()
					Task = CType(.Value, TaskMgr)
					With Task
						' This filter also decides which row the Catch further down can flag,
						' because the INSERT runs while it is still in place.
						dvData.RowFilter = "ProjectKey = " & ProjectKey & " AND TaskKey = " & .lTaskKey
						If dvData.Count > 0 Then
							Row = dvData(0).Row
							Cmd = "INSERT #tTask ("
							Cmd = Cmd & "Operator,"
							Cmd = Cmd & "TempTaskKey,"
							Cmd = Cmd & "ProjectKey,"
							Cmd = Cmd & "TaskID,"
							Cmd = Cmd & "TaskName,"
							Cmd = Cmd & "Description,"
							Cmd = Cmd & "TaskType,"
							Cmd = Cmd & "SummaryTaskKey,"
							Cmd = Cmd & "DisplayOrder,"
							Cmd = Cmd & "HourlyRate,"
							Cmd = Cmd & "Markup,"
							Cmd = Cmd & "IOCommission,"
							Cmd = Cmd & "BCCommission,"
							Cmd = Cmd & "ShowDescOnEst,"
							Cmd = Cmd & "Visibility,"
							Cmd = Cmd & "ServiceCode,"
							Cmd = Cmd & "Taxable,"
							Cmd = Cmd & "Taxable2,"
							Cmd = Cmd & "WorkTypeID,"
							Cmd = Cmd & "PlanStart,"
							Cmd = Cmd & "PlanComplete,"
							Cmd = Cmd & "PlanDuration,"
							Cmd = Cmd & "ActStart,"
							Cmd = Cmd & "ActComplete,"
							Cmd = Cmd & "PercComp,"
							Cmd = Cmd & "TaskStatus,"
							Cmd = Cmd & "TaskConstraint,"
							Cmd = Cmd & "ScheduleNote,"
							Cmd = Cmd & "Comments,"
							Cmd = Cmd & "BaseStart,"
							Cmd = Cmd & "BaseComplete,"
							Cmd = Cmd & "ScheduleTask,"
							Cmd = Cmd & "MoneyTask,"
							Cmd = Cmd & "TrackBudget,"
							Cmd = Cmd & "HideFromClient,"
							Cmd = Cmd & "ProjectOrder,"
							Cmd = Cmd & "TaskLevel,"
							Cmd = Cmd & "EstHours,"
							Cmd = Cmd & "BudgetLabor,"
							Cmd = Cmd & "EstLabor,"
							Cmd = Cmd & "BudgetExpenses,"
							Cmd = Cmd & "EstExpenses,"
							Cmd = Cmd & "ApprovedCOHours,"
							Cmd = Cmd & "ApprovedCOLabor,"
							Cmd = Cmd & "ApprovedCOBudgetLabor,"
							Cmd = Cmd & "ApprovedCOExpense,"
							Cmd = Cmd & "ApprovedCOBudgetExp,"
							Cmd = Cmd & "Contingency,"
							Cmd = Cmd & "MasterTaskKey,"
							Cmd = Cmd & "AllowAnyone,"
							Cmd = Cmd & "ConstraintDate,"
							Cmd = Cmd & "PercCompSeparate,"
							Cmd = Cmd & "WorkAnyDay,"
							Cmd = Cmd & "TaskAssignmentType,"
							Cmd = Cmd & "EventStart,"
							Cmd = Cmd & "EventEnd,"
							Cmd = Cmd & "ShowOnCalendar,"
							Cmd = Cmd & "Priority,"
							Cmd = Cmd & "TimeZoneIndex,"
							Cmd = Cmd & "DueBy,"
							Cmd = Cmd & "BudgetTaskKey)"
							' Every value below must stay in the same position as its column in
							' the list above. A new column needs an entry in both places. This
							' branch leaves TaskKey NULL, so for task 15 the row has TempTaskKey
							' 15 and TaskKey NULL.
							Cmd = Cmd & " VALUES ('I',"
							Cmd = Cmd & .lTaskKey & ", "
							Cmd = Cmd & ProjectKey & ", "
							Cmd = Cmd & PrepareStringFieldForDB(u.OverrideBlank(.sTaskID)) & ", "
							Cmd = Cmd & PrepareStringFieldForDB(u.OverrideBlank(.sTaskName)) & ", "
							Cmd = Cmd & PrepareStringFieldForDB(u.OverrideBlank(GetField(Row, "Description"))) & ", "
							Cmd = Cmd & PrepareStringFieldForDB(u.OverrideBlank(GetField(Row, "TaskType"))) & ", "
							' The parent key, display order and task-list flags are joined in
							' without quotes, so they must already be numeric text. A blank parent
							' key becomes 0.
							Cmd = Cmd & u.OverrideBlank(.sParentKey, "0") & ", "
							Cmd = Cmd & u.OverrideBlank(.dDisplayOrder, 0) & ", "
							' SqlNumber passes "NULL" and numeric text through unchanged and
							' replaces anything else with its fallback. For example, "12.5" stays
							' 12.5, while "abc" becomes NULL here or 0 for the NOT NULL amount
							' columns further down.
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "HourlyRate"), "NULL"), "NULL") & ", "
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "Markup"), "NULL"), "NULL") & ", "
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "IOCommission"), "NULL"), "NULL") & ", "
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "BCCommission"), "NULL"), "NULL") & ", "
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "ShowDescOnEst"), "NULL"), "NULL") & ", "
							Cmd = Cmd & iGetYesNo(Row, "Visibility") & ", "
							Cmd = Cmd & PrepareStringFieldForDB(u.OverrideBlank(GetField(Row, "ServiceCode"))) & ", "
							Cmd = Cmd & iGetYesNo(Row, "Taxable") & ", "
							Cmd = Cmd & iGetYesNo(Row, "Taxable2") & ", "
							Cmd = Cmd & PrepareStringFieldForDB(u.OverrideBlank(GetField(Row, "WorkTypeID"))) & ", "
							' Dates go in as quoted text, and SQL Server converts them to
							' smalldatetime on insert. Text it cannot convert makes this row's
							' INSERT fail, and the message is recorded in the row's SystemErrors.
							Cmd = Cmd & PrepareStringFieldForDB(u.OverrideBlank(GetField(Row, "PlanStart"))) & ", "
							Cmd = Cmd & PrepareStringFieldForDB(u.OverrideBlank(GetField(Row, "PlanComplete"))) & ", "
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "PlanDuration"), "NULL"), "NULL") & ", "
							Cmd = Cmd & PrepareStringFieldForDB(u.OverrideBlank(GetField(Row, "ActStart"))) & ", "
							Cmd = Cmd & PrepareStringFieldForDB(u.OverrideBlank(GetField(Row, "ActComplete"))) & ", "
							' The pasted column PercComplete feeds the table column PercComp.
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "PercComplete"), "NULL"), "NULL") & ", "
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "TaskStatus"), "NULL"), "NULL") & ", "
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "TaskConstraint"), "NULL"), "NULL") & ", "
							Cmd = Cmd & PrepareStringFieldForDB(u.OverrideBlank(GetField(Row, "ScheduleNote"))) & ", "
							Cmd = Cmd & PrepareStringFieldForDB(u.OverrideBlank(GetField(Row, "Comments"))) & ", "
							Cmd = Cmd & PrepareStringFieldForDB(u.OverrideBlank(GetField(Row, "BaseStart"))) & ", "
							Cmd = Cmd & PrepareStringFieldForDB(u.OverrideBlank(GetField(Row, "BaseComplete"))) & ", "
							' The fallback is 1 for ScheduleTask and 0 for the other task-list
							' flags.
							Cmd = Cmd & u.OverrideBlank(.iScheduleTask, 1) & ", "
							Cmd = Cmd & u.OverrideBlank(.iMoneyTask, 0) & ", "
							Cmd = Cmd & u.OverrideBlank(.iTrackBudget, 0) & ", "
							Cmd = Cmd & iGetYesNo(Row, "HideFromClient") & ", "
							Cmd = Cmd & u.OverrideBlank(.iProjectOrder, 0) & ", "
							Cmd = Cmd & u.OverrideBlank(.iTaskLevel, 0) & ", "
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "EstHours"), "0"), "0") & ", "
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "BudgetLabor"), "NULL"), "NULL") & ", "
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "EstLabor"), "0"), "0") & ", "
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "BudgetExpenses"), "0"), "0") & ", "
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "EstExpenses"), "0"), "0") & ", "
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "ApprovedCOHours"), "0"), "0") & ", "
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "ApprovedCOLabor"), "0"), "0") & ", "
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "ApprovedCOBudgetLabor"), "NULL"), "NULL") & ", "
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "ApprovedCOExpense"), "0"), "0") & ", "
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "ApprovedCOBudgetExp"), "NULL"), "NULL") & ", "
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "Contingency"), "NULL"), "NULL") & ", "
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "MasterTaskKey"), "NULL"), "NULL") & ", "
							Cmd = Cmd & iGetYesNo(Row, "AllowAnyone") & ", "
							Cmd = Cmd & PrepareStringFieldForDB(u.OverrideBlank(GetField(Row, "ConstraintDate"))) & ", "
							Cmd = Cmd & iGetYesNo(Row, "PercCompSeparate") & ", "
							Cmd = Cmd & iGetYesNo(Row, "WorkAnyDay") & ", "
							Cmd = Cmd & PrepareStringFieldForDB(u.OverrideBlank(GetField(Row, "TaskAssignmentType"))) & ", "
							Cmd = Cmd & PrepareStringFieldForDB(u.OverrideBlank(GetField(Row, "EventStart"))) & ", "
							Cmd = Cmd & PrepareStringFieldForDB(u.OverrideBlank(GetField(Row, "EventEnd"))) & ", "
							Cmd = Cmd & iGetYesNo(Row, "ShowOnCalendar") & ", "
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "Priority"), "NULL"), "NULL") & ", "
							Cmd = Cmd & SqlNumber(u.OverrideBlank(GetField(Row, "TimeZoneIndex"), "NULL"), "NULL") & ", "
							Cmd = Cmd & PrepareStringFieldForDB(u.OverrideBlank(GetField(Row, "DueBy"))) & ", "
							Cmd = Cmd & u.OverrideBlank(.sBudgetTaskKey, "0") & ")"
						Else
							' With no pasted row, only task-list values are available. The task
							' type therefore comes from the task itself, and TaskKey is set to the
							' same key as TempTaskKey.
							Cmd = "INSERT #tTask ("
							Cmd = Cmd & "Operator,"
							Cmd = Cmd & "TempTaskKey,"
							Cmd = Cmd & "TaskKey,"
							Cmd = Cmd & "ProjectKey,"
							Cmd = Cmd & "TaskID,"
							Cmd = Cmd & "TaskName,"
							Cmd = Cmd & "TaskType,"
							Cmd = Cmd & "SummaryTaskKey,"
							Cmd = Cmd & "DisplayOrder,"
							Cmd = Cmd & "ScheduleTask,"
							Cmd = Cmd & "MoneyTask,"
							Cmd = Cmd & "TrackBudget,"
							Cmd = Cmd & "ProjectOrder,"
							Cmd = Cmd & "TaskLevel,"
							Cmd = Cmd & "BudgetTaskKey,"
							Cmd = Cmd & "EstHours,"
							Cmd = Cmd & "EstLabor,"
							Cmd = Cmd & "BudgetExpenses,"
							Cmd = Cmd & "EstExpenses,"
							Cmd = Cmd & "ApprovedCOHours,"
							Cmd = Cmd & "ApprovedCOLabor,"
							Cmd = Cmd & "ApprovedCOExpense)"
							Cmd = Cmd & " VALUES ('U',"
							Cmd = Cmd & .lTaskKey & ", "
							Cmd = Cmd & .lTaskKey & ", "
							Cmd = Cmd & ProjectKey & ", "
							Cmd = Cmd & PrepareStringFieldForDB(u.OverrideBlank(.sTaskID)) & ", "
							Cmd = Cmd & PrepareStringFieldForDB(u.OverrideBlank(.sTaskName)) & ", "
							Cmd = Cmd & u.OverrideBlank(.iTaskType, 0) & ", "
							Cmd = Cmd & u.OverrideBlank(.sParentKey, "0") & ", "
							Cmd = Cmd & u.OverrideBlank(.dDisplayOrder, 0) & ", "
							Cmd = Cmd & u.OverrideBlank(.iScheduleTask, 1) & ", "
							Cmd = Cmd & u.OverrideBlank(.iMoneyTask, 0) & ", "
							Cmd = Cmd & u.OverrideBlank(.iTrackBudget, 0) & ", "
							Cmd = Cmd & u.OverrideBlank(.iProjectOrder, 0) & ", "
							Cmd = Cmd & u.OverrideBlank(.iTaskLevel, 0) & ", "
							Cmd = Cmd & u.OverrideBlank(.sBudgetTaskKey, "0") & ","
							' These seven zeros fill EstHours through ApprovedCOExpense in the
							' listed order, and their count must match those columns.
							Cmd = Cmd & "0, 0, 0, 0, 0, 0, 0)"
						End If

						' A failing single INSERT flags the task's pasted row, if it has one.
						Try
							' The recorded message is appended to any text already in SystemErrors
							' rather than replacing it.
							Str = Str & Cmd & vbNewLine & "GO" & vbNewLine
							d.ExecNonQuery(CommandType.Text, Cmd)
						Catch ex As Exception
							' The filter from the lookup above still applies, so only an 'I' row's
							' failure reaches SystemErrors. A failing 'U' row leaves no message.
							If dvData.Count > 0 Then dvData(0).Row("SystemErrors") &= ex.Message
						End Try
					End With
				Loop
			End With

			' dvPred is used with whatever filter it already has, and its TaskKey and
			' PredecessorKey go into the Temp columns. A null key becomes 0. A failed INSERT here
			' is not recorded anywhere.
			With dvPred.GetEnumerator()
				Do While .MoveNext()
					With CType(.Current, DataRowView)
						Cmd = "INSERT #tTaskPredecessor (TaskPredecessorKey, TempTaskKey, TempPredecessorKey) VALUES ("
						Cmd = Cmd & u.OverrideNull(.Item("TaskPredecessorKey"), 0) & ", "
						Cmd = Cmd & u.OverrideNull(.Item("TaskKey"), 0) & ", "
						Cmd = Cmd & u.OverrideNull(.Item("PredecessorKey"), 0) & ")"
						Try
							Str = Str & Cmd & vbNewLine & "GO" & vbNewLine
							d.ExecNonQuery(CommandType.Text, Cmd)
						Catch ex As Exception
						End Try
					End With
				Loop
			End With

			' spImportTasks reads both staged tables, so it has to run after both loops and before
			' #tTask is dropped.
			Try
				d.AddReturnValue()
				d.ExecNonQuery("spImportTasks")
				' On -2, errors are read back per row from #tTask and appended to the pasted row
				' whose TaskKey is that TempTaskKey. On -1, every pasted row of the project gets one
				' general message. Other return values leave the pasted data unchanged.
				If d.ReturnValue < 0 Then
					Select Case d.ReturnValue
						Case -2
							d.RemoveParameters()
							' The errors are read from #tTask itself, which must still exist at
							' this point.
							Dim dvErrors As DataView = d.ExecuteDataView(CommandType.Text, "SELECT TempTaskKey, SystemErrors FROM #tTask WHERE SystemErrors IS NOT NULL")
							With dvErrors
								If d.Populated Then
									With .GetEnumerator()
										Do While .MoveNext()
											Dim ErrorRow As DataRowView = CType(.Current, DataRowView)
											' A null TempTaskKey becomes 0 and is skipped, because
											' no pasted row can be matched to it.
											Dim lTempTaskKey As Long = u.OverrideNull(ErrorRow.Item("TempTaskKey"), 0)
											If lTempTaskKey <> 0 Then
												dvData.RowFilter = "ProjectKey = " & ProjectKey & " AND TaskKey = " & lTempTaskKey
												If dvData.Count > 0 Then
													With dvData(0)
														.BeginEdit()
														.Item("SystemErrors") &= u.OverrideNull(ErrorRow.Item("SystemErrors"))
													End With
												End If
											End If
										Loop
									End With
								End If
							End With
						Case -1
							dvData.RowFilter = "ProjectKey = " & ProjectKey
							With dvData.GetEnumerator()
								Do While .MoveNext()
									With CType(.Current, DataRowView)
										.BeginEdit()
										.Item("SystemErrors") &= "There were errors when the tasks for this project were added to the database."
										.EndEdit()
									End With
								Loop
							End With
					End Select
				End If
			Catch ex As Exception
				' An exception from the procedure or from mapping its errors marks every pasted
				' row of the project, just as the -1 return does.
				dvData.RowFilter = "ProjectKey = " & ProjectKey
				With dvData.GetEnumerator()
					Do While .MoveNext()
						With CType(.Current, DataRowView)
							.BeginEdit()
							.Item("SystemErrors") &= "There were errors when the tasks for this project were added to the database."
							.EndEdit()
						End With
					Loop
				End With
			End Try

			' #tTask is dropped only after its errors have been read. A failure to drop it is
			' ignored.
			Try
				d.ExecNonQuery(CommandType.Text, "DROP TABLE #tTask")
			Catch ex As Exception
			End Try
			d.AutoCloseConnection = True

			' The result comes from the SystemErrors text, so any message already on a row of the
			' project also makes the call return False.
			dvData.RowFilter = "ProjectKey = " & ProjectKey
			With dvData.GetEnumerator()
				Do While .MoveNext()
					With CType(.Current, DataRowView)
						If u.OverrideNull(.Item("SystemErrors")).Length > 0 Then
							Return False
						End If
					End With
				Loop
			End With

			Return True
		Catch ex As Exception
			' An exception that reaches this point skips the DROP and the flag reset. It returns
			' False without writing to SystemErrors, so the caller sees only the logged message.
			LogMessage("InsertTasks: " & ex.Message)
			Return False
		End Try
	End Function

	''' <summary>
	''' For example, an empty Val returns OverrideText ("NULL", or "0" when passed), and abc comes
	''' back as 'abc'. A Nothing Val makes Length throw, and the logged exception makes the function
	''' return Nothing.
	''' </summary>
	Public Function PrepareStringFieldForDB(Val As String, Optional OverrideText As String = "NULL") As String
		'************************************************************************************************
		'Description:	prepare the string field for fixed string, returns OverrideText if the incoming
		'				string is zero length, otherwise the quoted string gets returned
		'				bugfix 2006.09.18 - must double all apostrophes in string since we're now 
		'				qualifying miscsql with N in DAL
		'Parameters:	Val - string variable
		'				OverrideText = "NULL" - default override text, can be string "0"
		'Returns:		string
		'Created:		2006.05.12
		'History:		2013.02.15 - Adapted
		'************************************************************************************************
		Try
			If Val.Length = 0 Then
				Return OverrideText
			Else
				Return "'" & u.DBSafe(Val) & "'"
			End If
		Catch ex As Exception
			LogMessage("PrepareStringFieldForDB: " & ex.Message)
		End Try
	End Function

	''' <summary>
	''' Returns True when adding sPredecessorID as a predecessor of the task would close a loop. It
	''' fetches the task's predecessor list and follows chains from the new predecessor back toward
	''' sTaskID. Any failure returns False, which means no loop was found.
	''' </summary>
	Public Function CheckCircularPredecessor(lTaskKey As Long, sTaskID As String, sPredecessorID As String) As Boolean
		'************************************************************************************************
		'Description:	checks for circular predecessor loops
		'Parameters:	lTaskKey - task for which to check for predecessor loops
		'				sTaskID - ID of the task
		'				sPredecessorID - predecessor that's going to be added
		'Returns:		True - circular predecessor found
		'				False - no circular predecessor found
		'Created:		2001.04.24
		'************************************************************************************************   
		Try
			' A task named as its own predecessor is a loop at once, so no list needs to be
			' fetched.
			If sTaskID = sPredecessorID Then
				Return True
			End If
			d.RemoveParameters()
			d.AddParameter("@TaskKey", lTaskKey)
			Dim dvPred As DataView = d.ExecuteDataView("sptTaskGetPredecessorList")
			If d.Populated Then
				Return FindTaskKey(sTaskID, sPredecessorID, dvPred)
			Else
				Return False
			End If
		Catch ex As Exception
			LogMessage("CheckCircularPredecessor: " & ex.Message)
			Return False
		End Try
	End Function

	''' <summary>
	''' This is a depth-first search. It starts at sPredID, moves from each row's TaskID to its
	''' PredecessorTaskID, and stops on the first match with sFindID. For example, with rows (P, Q)
	''' and (Q, T), a search for T from P goes to Q and then finds T.
	''' </summary>
	Private Function FindTaskKey(sFindID As String, sPredID As String, dv As DataView) As Boolean
		'************************************************************************************************
		'Description:	looks through dataview for predecessor and if any match the TaskID, true gets returned
		'Parameters:	sFindID - taskID to find
		'				sPredID - predecessor task to start search with
		'				dv - dataview to look through
		'Returns:		True - Key found
		'				False - No Key Found
		'Created:		2001.04.24
		'************************************************************************************************   
		Try
			' The apostrophe doubling keeps an ID with an apostrophe from breaking the filter
			' expression.
			dv.RowFilter = "TaskID = '" & Replace(sPredID, "'", "''") & "'"
			If dv.Count = 0 Then
				Return False
			End If
			With dv.GetEnumerator()
				Do While .MoveNext()
					With CType(.Current, DataRowView)
						If u.OverrideNull(.Item("PredecessorTaskID")) = sFindID Then
							Return True
						Else
							' Each recursive call gets a fresh copy of the table as its view.
							' Filtering dv itself would change the rows this loop is still
							' enumerating.
							If FindTaskKey(sFindID, CStr(.Item("PredecessorTaskID")), dv.Table.Copy.DefaultView) Then
								Return True
							End If
						End If
					End With
				Loop
			End With
			Return False
		Catch ex As Exception
			LogMessage("FindTaskKey: " & ex.Message)
			Return False
		End Try
	End Function

	''' <summary>
	''' Checks every row of Data for a project number and for the field lengths. The result is read
	''' from LineErrorCount once all rows are done. An exception is logged and leaves the default
	''' result, False.
	''' </summary>
	Private Function ValidateProjectCreativeBriefs() As Boolean
		'************************************************************************************************
		'Description:	check required fields, field lengths
		'Parameters:	
		'Returns:		True - Validation Passed
		'				False - Validation Failed
		'Created:		2015.03.06
		'************************************************************************************************
		Try
			u.ErrorClearAll()

			Dim Row As DataRow
			Dim lLine As Long = 1
			For Each Row In Data.Rows
				With Row
					lLine = lLine + 1
					'check required fields
					Required(Row, GetField(Row, "ProjectNumber"), " A Project Number is required")

					' The limits are 50 for the project number, 200 for each subject and 2000 for
					' each description, across eight subject and description pairs.
					ValidLength(Row, lLine, "ProjectNumber", 50)
					ValidLength(Row, lLine, "Subject1", 200)
					ValidLength(Row, lLine, "Description1", 2000)
					ValidLength(Row, lLine, "Subject2", 200)
					ValidLength(Row, lLine, "Description2", 2000)
					ValidLength(Row, lLine, "Subject3", 200)
					ValidLength(Row, lLine, "Description3", 2000)
					ValidLength(Row, lLine, "Subject4", 200)
					ValidLength(Row, lLine, "Description4", 2000)
					ValidLength(Row, lLine, "Subject5", 200)
					ValidLength(Row, lLine, "Description5", 2000)
					ValidLength(Row, lLine, "Subject6", 200)
					ValidLength(Row, lLine, "Description6", 2000)
					ValidLength(Row, lLine, "Subject7", 200)
					ValidLength(Row, lLine, "Description7", 2000)
					ValidLength(Row, lLine, "Subject8", 200)
					ValidLength(Row, lLine, "Description8", 2000)
				End With
			Next

			If LineErrorCount > 0 Then
				Return False
			Else
				Return True
			End If
		Catch ex As Exception
			LogMessage("ValidateProjectCreativeBriefs: " & ex.Message)
		End Try
	End Function

	''' <summary>
	''' The checked text itself is returned, not the parsed Decimal. With NumberStyles.Float and the
	''' invariant culture, a sign, a decimal point, an exponent and surrounding spaces pass, so
	''' "1.5E3" is returned as it is. Thousands separators fail, so "1,234" gets the fallback.
	''' </summary>
	Private Function SqlNumber(Value As String, Fallback As String) As String
		'returns the value only if it is NULL or a plain number, otherwise the fallback
		Dim Number As Decimal
		If Value = "NULL" OrElse Decimal.TryParse(Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Number) Then
			Return Value
		End If
		Return Fallback
	End Function

End Class
End Namespace
