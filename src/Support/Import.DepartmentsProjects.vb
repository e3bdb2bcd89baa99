' Checks and loads imported rows from the shared Data table for project billing statuses,
' departments and projects, and checks rows for project tasks. Each Validate function clears
' earlier errors, walks every row, attaches messages through Required, ValidLength, ValidateDate
' or AppendError, and returns True only when LineErrorCount is zero afterward. Each Import routine
' reuses the shared d object for every row: it rebuilds the parameter list, runs one stored
' procedure, turns a negative return value into a row error and queues rows with empty
' SystemErrors in ToDelete. Project import also creates custom field records through moCFH when
' the table has any column whose name starts with CF_.
Imports DORLEMEX.CustomFields.Custom
Imports DORLEMEX.Call
Namespace Support
Partial Public Class Import
	#Region "Project Billing Status"
	''' <summary>
	''' lineCount starts at 1 and is raised before use, so the first row is numbered 2 for
	''' ValidLength. If anything throws, the message is logged and the function ends without a
	''' Return, which gives the Boolean default False.
	''' </summary>
	Private Function ValidateProjectBillingStatus() As Boolean
    '----------------------------------------------------------
    Try
      u.ErrorClearAll()

			Dim row As DataRow
			Dim lineCount As Int64 = 1
			For Each row In Data.Rows
        lineCount += 1
				Required(row, GetField(row, "ProjectBillingStatusID"), " A Project Billing Status ID is required")
        Required(row, GetField(row, "ProjectBillingStatus"), " A Project Billing Status is required")
        ' DisplayOrder is optional, so a blank value skips the numeric test, and
        ' ImportProjectBillingStatus then sends 0 in its place.
        If Len(GetField(row, "DisplayOrder")) > 0 Then
          If Not IsNumeric(GetField(row, "DisplayOrder")) Then AppendError(row, "The Display Order Field is not numeric")
        End If
        ValidLength(row, lineCount, "ProjectBillingStatusID", 30)
        ValidLength(row, lineCount, "ProjectBillingStatus", 200)
      Next

      ' The result is decided only after the loop has run over all rows, so every row gets its
      ' messages rather than stopping at the first bad one.
      If LineErrorCount > 0 Then
        Return False
      End If

      Return True
    Catch ex As Exception
      LogMessage("ValidateProjectBillingStatus: " & ex.Message)
    End Try

  End Function
  ''' <summary>
  ''' lLineCount starts at 0 and is raised before MoveLine, so progress reports run from 1 to
  ''' Data.Rows.Count.
  ''' </summary>
  Private Sub ImportProjectBillingStatus()
    '-------------------------------------
    Try
      Dim row As DataRow
      Dim lLineCount As Int64 = 0
      For Each row In Data.Rows
				lLineCount += 1
				RaiseEvent MoveLine("Project Billing Status", Data.Rows.Count, lLineCount)
        ' d is shared by every row, so the parameters from the previous row are cleared before
        ' this row's are added.
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
        d.AddParameter("@ProjectBillingStatusID", u.DBValue(GetField(row, "ProjectBillingStatusID")), 0, 0)
        d.AddParameter("@ProjectBillingStatus", u.DBValue(GetField(row, "ProjectBillingStatus")), 0, 0)
        ' A blank DisplayOrder becomes 0L, for example "" gives 0 while "5" is passed on as given.
        d.AddParameter("@DisplayOrder", u.OverrideBlank(GetField(row, "DisplayOrder"), 0L, ""), 0, 0)
        ' The inner Try keeps a database failure on this row as an error on this row, and the loop
        ' carries on with the next one.
        Try
          d.ExecNonQuery("spImportProjectBillingStatus")
          ' Every negative return value from spImportProjectBillingStatus is reported as a
          ' duplicate ID; a zero or positive value leaves the row without an error.
          If d.ReturnValue < 0 Then AppendError(row, "The Project Billing Status ID " & GetField(row, "ProjectBillingStatusID") & " already exists")
        Catch ex As Exception
          AppendError(row, msSystemError & ex.Message)
        End Try
        ' Only rows whose SystemErrors text is still empty after the call are queued in ToDelete,
        ' so rows that failed are left out of it with their messages.
        If u.OverrideNull(row.Item("SystemErrors")).Length = 0 Then ToDelete.Add(row)
      Next
			Exit Sub
		Catch ex As Exception
			' An exception outside the per-row Try ends the whole import, so rows after the
			' failing one are not processed.
			LogMessage("ImportProjectBillingStatus: " & ex.Message)
		End Try
	End Sub
#End Region
#Region "Departments"
	''' <summary>
	''' Only DepartmentName is checked: it must be present and at most 200 characters long.
	''' </summary>
	Private Function ValidateDepartments() As Boolean
		'----------------------------------------------------------
		Try
			u.ErrorClearAll()

			Dim row As DataRow
			Dim lineCount As Int64 = 1
			For Each row In Data.Rows
				lineCount += 1
				Required(row, GetField(row, "DepartmentName"), " A Department Name is required")
				ValidLength(row, lineCount, "DepartmentName", 200)
			Next

			If LineErrorCount > 0 Then
				Return False
			End If

			Return True
		Catch ex As Exception
			LogMessage("ValidateDepartments: " & ex.Message)
		End Try
	End Function

  ''' <summary>
  ''' Follows the same per-row pattern as ImportProjectBillingStatus, with the company key and the
  ''' department name as its only parameters.
  ''' </summary>
  Private Sub ImportDepartments()
    '----------------------------
    Try
      Dim row As DataRow
      Dim lLineCount As Int64 = 0
      For Each row In Data.Rows
        lLineCount += 1
        RaiseEvent MoveLine("Departments", Data.Rows.Count, lLineCount)
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
        d.AddParameter("@DepartmentName", u.DBValue(GetField(row, "DepartmentName")), 0, 0)
        Try
          d.ExecNonQuery("spImportDepartment")
          ' Any negative return from spImportDepartment is reported as an existing department
          ' name.
          If d.ReturnValue < 0 Then AppendError(row, "The Department Name " & GetField(row, "DepartmentName") & " already exists")
        Catch ex As Exception
          AppendError(row, msSystemError & ex.Message)
        End Try
        If u.OverrideNull(row.Item("SystemErrors")).Length = 0 Then ToDelete.Add(row)
      Next
			Exit Sub
		Catch ex As Exception
			LogMessage("ImportDepartments: " & ex.Message)
		End Try
	End Sub
#End Region
#Region "Projects"
  ''' <summary>
  ''' Only ProjectNumber, ProjectName and ProjectStatusID are required; dates, rates and GetRateFrom
  ''' are checked only when present, and the length limits cover the text columns sent by
  ''' ImportProjects.
  ''' </summary>
  Private Function ValidateProjects() As Boolean
    '----------------------------------------------------------
    Try
      u.ErrorClearAll()

			Dim row As DataRow
			Dim lineCount As Int64 = 1
			For Each row In Data.Rows
        lineCount += 1
				Required(row, GetField(row, "ProjectNumber"), " A Project Number is required")
        Required(row, GetField(row, "ProjectName"), " A Project Name is required")
        Required(row, GetField(row, "ProjectStatusID"), " A Project Status ID is required")
        ' ValidateDate gets an empty format string here, as the existing comment on the next line
        ' notes, so no particular date format is asked for.
        If Len(GetField(row, "StartDate")) > 0 Then
          If Not ValidateDate(row, GetField(row, "StartDate"), "") Then    'projects validate date.  projects don't need a date format => WP-75 
            AppendError(row, "The Starting Date is not a valid date format")
          End If
        End If
        If Len(GetField(row, "CompleteDate")) > 0 Then
          If Not ValidateDate(row, GetField(row, "CompleteDate"), "") Then    'projects validate date.  projects don't need a date format => WP-75 
            AppendError(row, "The Due Date is not a valid date format")
          End If
        End If
				If Len(GetField(row, "HourlyRate")) > 0 Then
					If Not IsNumeric(GetField(row, "HourlyRate")) Then AppendError(row, "The hourly rate is not numeric")
				End If
        ' GetRateFrom must be numeric when given; when blank, ImportProjects sends 2.
        If Len(GetField(row, "GetRateFrom")) > 0 Then
					If Not IsNumeric(GetField(row, "GetRateFrom")) Then AppendError(row, "The GetRateFrom Field is not numeric")
				End If
        ValidLength(row, lineCount, "ProjectName", 100)
        ' The 25-character limit matches the fallback in ImportProjects, which cuts ProjectName to
        ' 25 characters when ProjectShortName is blank.
        ValidLength(row, lineCount, "ProjectShortName", 25)
        ValidLength(row, lineCount, "ProjectNumber", 50)
        ValidLength(row, lineCount, "ProjectType", 100)
        ValidLength(row, lineCount, "ClientID", 50)
        ValidLength(row, lineCount, "ClientProjectNumber", 20)
        ValidLength(row, lineCount, "RateSheet", 100)
        ValidLength(row, lineCount, "Office", 200)
        ValidLength(row, lineCount, "AccountManagerID", 50)
        ValidLength(row, lineCount, "ProjectStatusID", 30)
        ValidLength(row, lineCount, "ProjectBillingStatusID", 30)
        ValidLength(row, lineCount, "StatusNotes", 100)
        ValidLength(row, lineCount, "DetailedNotes", 4000)
        ValidLength(row, lineCount, "TeamName", 200)

      Next

      If LineErrorCount > 0 Then
        Return False
      End If

      Return True
    Catch ex As Exception
      LogMessage("ValidateProjects: " & ex.Message)
    End Try

  End Function
  ''' <summary>
  ''' LineCount starts at 1 and MoveLine is raised before it is raised, so progress runs from 1 to
  ''' the row count while error messages use the raised value. For example, errors on the first row
  ''' read "Line Number: 2", the same numbering the Validate functions use.
  ''' </summary>
  Private Sub ImportProjects()
    '-------------------------
    Try
			Dim row As DataRow
			Dim LineCount As Int64 = 1
			Dim lProjectKey As Int64
			Dim i As Int16
      'check for CFs
			For i = 0 To Data.Columns.Count - 1
				If Left(Data.Columns.Item(i).ColumnName, 3).ToUpper = "CF_" Then mbHasCFHeader = True
			Next
			' The custom field object is built once, given the connection, pointed at the
			' "Project" field set for this company and loaded, before any project row is sent.
			If mbHasCFHeader Then
				moCFH = New CustomFields
				moCFH.Connection = msConn
				moCFH.GetFieldSetKey("Project", mlCompanyKey)
				moCFH.GetData()
			End If
			For Each row In Data.Rows
				RaiseEvent MoveLine("Projects", Data.Rows.Count, LineCount)
				LineCount += 1
        '9/23/15 add Closed switch and status.
        'Add @AccountManagerID and @ClientProjectNumber
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
        d.AddParameter("@UserKey", mlUserKey, 0, 0)
        d.AddParameter("@ProjectName", u.DBValue(GetField(row, "ProjectName")), 0, 0)
        ' With ProjectShortName blank, a 30-character ProjectName gives its first 25 characters as
        ' the short name; a shorter name is used whole.
        d.AddParameter("@ProjectShortName", u.OverrideBlank(GetField(row, "ProjectShortName"), Left(GetField(row, "ProjectName"), 25)), 0, 0)
        d.AddParameter("@ProjectNumber", u.DBValue(GetField(row, "ProjectNumber")), 0, 0)
				d.AddParameter("@ProjectType", u.DBValue(GetField(row, "ProjectType")), 0, 0)
        d.AddParameter("@ClientID", u.DBValue(GetField(row, "ClientID")), 0, 0)
        d.AddParameter("@ClientProjectNumber", u.DBValue(GetField(row, "ClientProjectNumber")), 0, 0)

        ' A blank GetRateFrom is sent as 2 and a blank HourlyRate as 0.0.
        d.AddParameter("@GetRateFrom", u.OverrideBlank(GetField(row, "GetRateFrom"), 2, ""), 0, 0)
        d.AddParameter("@HourlyRate", u.OverrideBlank(GetField(row, "HourlyRate"), 0.0, ""), 0, 0)
        d.AddParameter("@RateSheet", u.DBValue(GetField(row, "RateSheet")), 0, 0)
				' GetYesNo gets 0 as its third argument for OverrideRate, NonBillable, WorkSat,
				' WorkSun and Closed, and 1 for Monday to Friday.
				d.AddParameter("@OverrideRate", GetYesNo(row, "OverrideRate", 0), 0, 0)
        d.AddParameter("@NonBillable", GetYesNo(row, "NonBillable", 0), 0, 0)
        d.AddParameter("@StartDate", u.DBValue(GetField(row, "StartDate")), 0, 0)
        d.AddParameter("@CompleteDate", u.DBValue(GetField(row, "CompleteDate")), 0, 0)
        d.AddParameter("@WorkMon", GetYesNo(row, "WorkMon", 1), 0, 0)
        d.AddParameter("@WorkTue", GetYesNo(row, "WorkTue", 1), 0, 0)
        d.AddParameter("@WorkWed", GetYesNo(row, "WorkWed", 1), 0, 0)
        d.AddParameter("@WorkThur", GetYesNo(row, "WorkThur", 1), 0, 0)
        d.AddParameter("@WorkFri", GetYesNo(row, "WorkFri", 1), 0, 0)
        d.AddParameter("@WorkSat", GetYesNo(row, "WorkSat", 0), 0, 0)
        d.AddParameter("@WorkSun", GetYesNo(row, "WorkSun", 0), 0, 0)
        d.AddParameter("@Office", u.DBValue(GetField(row, "Office")), 0, 0)
        d.AddParameter("@AccountManagerID", u.DBValue(GetField(row, "AccountManagerID")), 0, 0)
        d.AddParameter("@Closed", GetYesNo(row, "Closed", 0), 0, 0)
        d.AddParameter("@ProjectStatusID", u.DBValue(GetField(row, "ProjectStatusID")), 0, 0)
        d.AddParameter("@ProjectBillingStatusID", u.DBValue(GetField(row, "ProjectBillingStatusID")), 0, 0)
        d.AddParameter("@StatusNotes", u.DBValue(GetField(row, "StatusNotes")), 0, 0)
        d.AddParameter("@DetailedNotes", u.DBValue(GetField(row, "DetailedNotes")), 0, 0)
        d.AddParameter("@TeamName", u.DBValue(GetField(row, "TeamName")), 0, 0)
				Try
					d.ExecNonQuery("spImportProject")
					' Only the return codes -1 to -10 map to messages. Any other negative value
					' adds no error, so the row still reaches ToDelete, and no custom fields are
					' written for it.
					If d.ReturnValue < 0 Then
            Select Case d.ReturnValue
              Case -1
                AppendError(row, "Line Number: " & CStr(LineCount) & " The Project Number " & GetField(row, "ProjectNumber") & " already exists")
              Case -2
                AppendError(row, "Line Number: " & CStr(LineCount) & " The Project Status Code was not found")
              Case -3
                AppendError(row, "Line Number: " & CStr(LineCount) & " The Client ID was not found")
              Case -4
                AppendError(row, "Line Number: " & CStr(LineCount) & " The Rate Sheet was not found")
              Case -5
                AppendError(row, "Line Number: " & CStr(LineCount) & " The Office was not found")
              Case -6
                AppendError(row, "Line Number: " & CStr(LineCount) & " The Account Manager ID was not found")
              Case -7
                AppendError(row, "Line Number: " & CStr(LineCount) & " The Billing Status was not found")
              Case -8
                AppendError(row, "Line Number: " & CStr(LineCount) & " The Project Type was not found")
              Case -9
                AppendError(row, "Line Number: " & CStr(LineCount) & " The Production status must have an inactive status to close the project.")
              Case -10
                AppendError(row, "Line Number: " & CStr(LineCount) & " The Team Name was not found.")
            End Select
					Else
						' A zero or positive return is kept as the new project key, and custom
						' fields are written only on this branch.
						lProjectKey = d.ReturnValue
						'Add the Cforms
						If mbHasCFHeader Then
							' A new custom field record is created for each project imported, and
							' then each CF_ column of the row is written to it.
							mlCFHKey = moCFH.CreateNew()
							For i = 0 To Data.Columns.Count - 1
								' Names of 3 characters or fewer are skipped, because Mid from
								' position 4 would leave no field name.
								If Data.Columns.Item(i).ColumnName.Length > 3 Then
									If Left(Data.Columns.Item(i).ColumnName, 3).ToUpper = "CF_" Then
										' Mid from position 4 drops the CF_ prefix of the column
										' name, and the rest is passed as the custom field name.
										moCFH.UpdateField(Mid(Data.Columns.Item(i).ColumnName, 4), GetField(row, Data.Columns.Item(i).ColumnName))
									End If
								End If
							Next
							' Validated and ForceUpdate are set on moCFH just before
							' UpdateDatabase is called for this project.
							moCFH.Validated = True
							moCFH.ForceUpdate = True
							moCFH.UpdateDatabase()
						End If
          End If
        Catch ex As Exception
          ' Exceptions raised by the custom field calls also land here, so a project the procedure
          ' accepted but whose custom fields failed still gets an error and is not queued in
          ' ToDelete.
          AppendError(row, msSystemError & ex.Message)
        End Try
        If u.OverrideNull(row.Item("SystemErrors")).Length = 0 Then ToDelete.Add(row)   'this is a bad way to do it.  we loop thru twice!
      Next
    Catch ex As Exception
      LogMessage("ImportProjects: " & ex.Message)
    End Try
  End Sub
#End Region
#Region "Tasks"

  ''' <summary>
  ''' Checks task rows only, following the same row loop and LineErrorCount result as the other
  ''' Validate functions.
  ''' </summary>
  Private Function ValidateProjectTasks() As Boolean
    '----------------------------------------------------------
    'Originally copied from ValidateTasks
    Try
      u.ErrorClearAll()
      Dim row As DataRow
      Dim lineCount As Int64 = 1
      For Each row In Data.Rows
        lineCount += 1

        'TaskID is not required if TrackBudget = False. This was causing problems with our Projects
        'importing ProjectTask. If TrackBudget is true we require a task ID.
        If GetYesNo(row, "TrackBudget", 0) = 1 Then
          Required(row, GetField(row, "TaskID"), "A Task ID is required")
        End If

        Required(row, GetField(row, "TaskName"), "A Task Name is required")
        Required(row, GetField(row, "ProjectNumber"), "A Project Number is required")
        Required(row, GetField(row, "TaskType"), "A Task Type is required")


        ValidLength(row, lineCount, "ProjectNumber", 50)
        ValidLength(row, lineCount, "TaskID", 30)
        ValidLength(row, lineCount, "TaskName", 300)
        ValidLength(row, lineCount, "Description", 4000)
        ValidLength(row, lineCount, "SummaryTaskID", 30)
        ValidLength(row, lineCount, "WorkTypeID", 100)
        ValidLength(row, lineCount, "ScheduleNote", 200)
        ValidLength(row, lineCount, "Comments", 1000)
        ValidLength(row, lineCount, "ServiceCode", 50)
        ValidLength(row, lineCount, "MasterTaskID", 30)
				ValidLength(row, lineCount, "TaskAssignmentType", 200)
        ValidLength(row, lineCount, "BudgetTaskID", 30)
        ValidLength(row, lineCount, "DueBy", 30)

        ' Each numeric and date check below runs only when the column has a value, so blank
        ' optional fields pass.
        If Len(GetField(row, "HourlyRate")) > 0 Then     'We use len > 0 because HourlyRate can be a negative number
          If Not IsNumeric(GetField(row, "HourlyRate")) Then AppendError(row, "The Hourly Rate Field is not numeric")
        End If
        If Len(GetField(row, "Markup")) > 0 Then      'We use len > 0 because Markup can be a negative number
          If Not IsNumeric(GetField(row, "Markup")) Then AppendError(row, "The Markup Field is not numeric")
        End If
        ' PlanDuration uses the same blank-skipping IsNumeric test as HourlyRate and Markup.
        If Len(GetField(row, "PlanDuration")) > 0 Then
          If Not IsNumeric(GetField(row, "PlanDuration")) Then AppendError(row, "The Plan Duration Field is not numeric")
        End If
        If Len(GetField(row, "PercComplete")) > 0 Then    'We use len > 0 because PercComplete can be a negative number
          If Not IsNumeric(GetField(row, "PercComplete")) Then AppendError(row, "The PercComplete Field is not numeric")
        End If
				' The six date columns go through ValidateDate with an empty format, as project
				' dates do.
				If Len(GetField(row, "PlanStart")) > 0 Then
          If Not ValidateDate(row, GetField(row, "PlanStart"), "") Then AppendError(row, "The Plan Start Date is not a valid date format")
        End If
        If Len(GetField(row, "PlanComplete")) > 0 Then
          If Not ValidateDate(row, GetField(row, "PlanComplete"), "") Then AppendError(row, "The Plan Complete Date is not a valid date format")
        End If
        If Len(GetField(row, "ActStart")) > 0 Then
          If Not ValidateDate(row, GetField(row, "ActStart"), "") Then AppendError(row, "The Actual Start Date is not a valid date format")
        End If
        If Len(GetField(row, "ActComplete")) > 0 Then
          If Not ValidateDate(row, GetField(row, "ActComplete"), "") Then AppendError(row, "The Actual Complete Date is not a valid date format")
        End If
        If Len(GetField(row, "BaseStart")) > 0 Then
          If Not ValidateDate(row, GetField(row, "BaseStart"), "") Then AppendError(row, "The Base Start Date is not a valid date format")
        End If
        If Len(GetField(row, "BaseComplete")) > 0 Then
          If Not ValidateDate(row, GetField(row, "BaseComplete"), "") Then AppendError(row, "The Base Complete Date is not a valid date format")
        End If

				' The remaining columns are checked by ValidateImportField, with
				' ValidateType.Numeric, ValidateType.YesNo or ValidateType.DateTime naming the
				' kind of check for each.
				ValidateImportField(row, "TaskType", ValidateType.Numeric)
        ValidateImportField(row, "IOCommission", ValidateType.Numeric)
        ValidateImportField(row, "BCCommission", ValidateType.Numeric)
				ValidateImportField(row, "ShowDescOnEst", ValidateType.Numeric)
        ValidateImportField(row, "Visibility", ValidateType.YesNo)
        ValidateImportField(row, "Taxable", ValidateType.YesNo)
        ValidateImportField(row, "Taxable2", ValidateType.YesNo)
        ValidateImportField(row, "TaskStatus", ValidateType.Numeric)
        ValidateImportField(row, "TaskConstraint", ValidateType.Numeric)
        ValidateImportField(row, "ScheduleTask", ValidateType.YesNo)
        ValidateImportField(row, "MoneyTask", ValidateType.YesNo)
        ValidateImportField(row, "TrackBudget", ValidateType.YesNo)
                ValidateImportField(row, "HideFromClient", ValidateType.YesNo)
                ValidateImportField(row, "EstHours", ValidateType.Numeric)
        ValidateImportField(row, "BudgetLabor", ValidateType.Numeric)
        ValidateImportField(row, "EstLabor", ValidateType.Numeric)
        ValidateImportField(row, "BudgetExpenses", ValidateType.Numeric)
        ValidateImportField(row, "EstExpenses", ValidateType.Numeric)
        ValidateImportField(row, "ApprovedCOHours", ValidateType.Numeric)
				ValidateImportField(row, "ApprovedCOLabor", ValidateType.Numeric)
				ValidateImportField(row, "ApprovedCOBudgetLabor", ValidateType.Numeric)
        ValidateImportField(row, "ApprovedCOExpense", ValidateType.Numeric)
        ValidateImportField(row, "ApprovedCOBudgetExp", ValidateType.Numeric)
        ValidateImportField(row, "Contingency", ValidateType.Numeric)
        ValidateImportField(row, "AllowAnyone", ValidateType.YesNo)
        ValidateImportField(row, "ConstraintDate", ValidateType.DateTime)
        ValidateImportField(row, "PercCompSeparate", ValidateType.YesNo)
        ValidateImportField(row, "WorkAnyDay", ValidateType.YesNo)
        ValidateImportField(row, "EventStart", ValidateType.DateTime)
        ValidateImportField(row, "EventEnd", ValidateType.DateTime)
        ValidateImportField(row, "ShowOnCalendar", ValidateType.YesNo)
        ValidateImportField(row, "Priority", ValidateType.Numeric)
        ValidateImportField(row, "TimeZoneIndex", ValidateType.Numeric)

      Next
      ' As in the other Validate functions, any error on any row makes the whole set fail.
      If LineErrorCount > 0 Then
        Return False
      End If
      Return True
    Catch ex As Exception
      LogMessage("ValidateProjectTasks: " & ex.Message)
    End Try

  End Function
#End Region


End Class
End Namespace
