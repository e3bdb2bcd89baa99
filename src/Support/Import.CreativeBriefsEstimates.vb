' Imports rows from the shared Me.Data table into the database for project creative briefs and
' project estimates, and checks estimate and change order rows before import. Each import walks
' the rows in order, raises MoveLine for progress, refills the shared d command's parameters and
' calls a stored procedure. Negative return codes and exceptions become row messages through
' AppendError. A row whose SystemErrors column stays empty is queued in ToDelete. Estimates are
' grouped into one database transaction per estimate, using the shared TranRows and TranErrors
' state to decide between commit and rollback.
Namespace Support

Partial Public Class Import

    ''' <summary>
    ''' Sends each row to spImportProjectCreativeBrief as a single call with no transaction, so each
    ''' row succeeds or fails on its own. Only a negative return value counts as a failure, and it
    ''' is reported as an invalid project number.
    ''' </summary>
    Private Sub ImportProjectCreativeBriefs()
        Try
            Dim drImport As DataRow
            Dim lLine As Long = 0
            For Each drImport In Me.Data.Rows
                lLine = lLine + 1
                ' lLine is incremented before the event is raised, so progress reports 1 for the
                ' first row and Rows.Count for the last.
                RaiseEvent MoveLine("Creative Briefs", Me.Data.Rows.Count, lLine)
                ' d is shared by every import, so its parameters are cleared on each row;
                ' otherwise the previous row's parameters would be sent again.
                d.RemoveParameters()
                ' The eight subject/description pairs map column for column onto the procedure's
                ' parameters, each passed through u.DBValue.
                d.AddParameter("@CompanyKey", mlCompanyKey)
                d.AddParameter("@ProjectNumber", u.DBValue(GetField(drImport, "ProjectNumber")))
                d.AddParameter("@Subject1", u.DBValue(GetField(drImport, "Subject1")))
                d.AddParameter("@Description1", u.DBValue(GetField(drImport, "Description1")))
                d.AddParameter("@Subject2", u.DBValue(GetField(drImport, "Subject2")))
                d.AddParameter("@Description2", u.DBValue(GetField(drImport, "Description2")))
                d.AddParameter("@Subject3", u.DBValue(GetField(drImport, "Subject3")))
                d.AddParameter("@Description3", u.DBValue(GetField(drImport, "Description3")))
                d.AddParameter("@Subject4", u.DBValue(GetField(drImport, "Subject4")))
                d.AddParameter("@Description4", u.DBValue(GetField(drImport, "Description4")))
                d.AddParameter("@Subject5", u.DBValue(GetField(drImport, "Subject5")))
                d.AddParameter("@Description5", u.DBValue(GetField(drImport, "Description5")))
                d.AddParameter("@Subject6", u.DBValue(GetField(drImport, "Subject6")))
                d.AddParameter("@Description6", u.DBValue(GetField(drImport, "Description6")))
                d.AddParameter("@Subject7", u.DBValue(GetField(drImport, "Subject7")))
                d.AddParameter("@Description7", u.DBValue(GetField(drImport, "Description7")))
                d.AddParameter("@Subject8", u.DBValue(GetField(drImport, "Subject8")))
                d.AddParameter("@Description8", u.DBValue(GetField(drImport, "Description8")))

                Try
                    d.ExecNonQuery("spImportProjectCreativeBrief")
                    If d.ReturnValue < 0 Then
                        AppendError(drImport, "The Project Number " & GetField(drImport, "ProjectNumber") & " is invalid.")
                    End If
                Catch ex As Exception
                    ' An exception from the call is recorded on this row instead of ending the
                    ' loop, so later rows are still imported.
                    AppendError(drImport, msSystemError & ex.Message)
                End Try

                ' A row is queued in ToDelete only when no error has been appended to it, here or
                ' earlier; failed rows are left out of ToDelete with their messages.
                If u.OverrideNull(drImport("SystemErrors")).Length = 0 Then
                    ToDelete.Add(drImport)
                End If


            Next
        Catch ex As Exception
            ' Only failures outside the per-row call land here, and they stop the loop, so the
            ' remaining rows are neither imported nor queued.
            LogMessage("ImportProjectCreativeBriefs: " & ex.Message)
        End Try
    End Sub

#Region " Project Estimates "

    ''' <summary>
    ''' Checks each estimate row without touching the database: required fields, maximum lengths,
    ''' and that optional numeric columns parse. Messages accumulate on the rows, and the result is
    ''' True only when LineErrorCount is zero after the whole pass.
    ''' </summary>
    Private Function ValidateProjectEstimates() As Boolean
        Try
            Dim drImport As DataRow
            Dim lLine As Long = 1
            u.ErrorClearAll()

            For Each drImport In Me.Data.Rows
                lLine = lLine + 1

                Required(drImport, GetField(drImport, "ProjectNumber"), " A Project Number is required")
                Required(drImport, GetField(drImport, "EstimateName"), " A Name for the estimate is required")

                ' Length limits are ProjectNumber 50, EstimateName 100 and Description 1000
                ' characters; TaskID is checked against 30 further down.
                ValidLength(drImport, lLine, "ProjectNumber", 50)
                ValidLength(drImport, lLine, "EstimateName", 100)
                ValidLength(drImport, lLine, "Description", 1000)
                Required(drImport, GetField(drImport, "TaskID"), " A Task ID is required")

                ' Numeric checks apply only when the field has text. A blank Revision passes here
                ' and is later sent as 0 by ImportProjectEstimates, as are blank Hours, Rate and
                ' the expense columns.
                If Len(GetField(drImport, "Revision")) > 0 Then
                    If Not (IsNumeric(GetField(drImport, "Revision"))) Then
                        AppendError(drImport, "The Revision is not numeric")
                    End If
                End If

                If Len(GetField(drImport, "Hours")) > 0 Then
                    If Not (IsNumeric(GetField(drImport, "Hours"))) Then
                        AppendError(drImport, "The Hours is not numeric")
                    End If
                End If
                If Len(GetField(drImport, "Rate")) > 0 Then
                    If Not (IsNumeric(GetField(drImport, "Rate"))) Then
                        AppendError(drImport, "The Rate is not numeric")
                    End If
                End If
                If Len(GetField(drImport, "EstLabor")) > 0 Then
                    If Not (IsNumeric(GetField(drImport, "EstLabor"))) Then
                        AppendError(drImport, "The Est Labor is not numeric")
                    End If
                End If
                If Len(GetField(drImport, "NetExpenses")) > 0 Then
                    If Not (IsNumeric(GetField(drImport, "NetExpenses"))) Then
                        AppendError(drImport, "The Net Expenses is not numeric")
                    End If
                End If
                If Len(GetField(drImport, "Markup")) > 0 Then
                    If Not (IsNumeric(GetField(drImport, "Markup"))) Then
                        AppendError(drImport, "The Markup is not numeric")
                    End If
                End If
                If Len(GetField(drImport, "GrossExpenses")) > 0 Then
                    If Not (IsNumeric(GetField(drImport, "GrossExpenses"))) Then
                        ' GrossExpenses is reported as "Est Expenses" because the import sends it
                        ' as the @EstExpenses parameter.
                        AppendError(drImport, "The Est Expenses is not numeric")
                    End If
                End If
                ValidLength(drImport, lLine, "TaskID", 30)

                ' LaborTaxable must be numeric when present; the import passes it through
                ' u.DBValue without a default.
                If Len(GetField(drImport, "LaborTaxable")) > 0 Then
                    If Not IsNumeric(GetField(drImport, "LaborTaxable")) Then
                        AppendError(drImport, "The LaborTaxable field is not numeric")
                    End If
                End If
            Next
            ' Every row is checked before deciding, so all messages are collected in one pass
            ' rather than stopping at the first bad row.
            If LineErrorCount > 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            LogMessage("ValidateProjectEstimates: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Imports estimate headers and their task lines, then rolls up totals by project. iChangeOrder
    ''' is passed unchanged to every header.
    ''' </summary>
    Private Sub ImportProjectEstimates(ByVal iChangeOrder As Integer)
        Try
            Dim drImport As DataRow
            Dim sProjectNumber As String = ""
            Dim sEstimateName As String = ""
            Dim sRevision As String = ""
            Dim lEstimateKey As Long = 0
            Dim lProjectKey As Long = 0
            Dim lLine As Long = 1
            For Each drImport In Me.Data.Rows
                ' Progress is raised before lLine is incremented, so the first row reports 1.
                RaiseEvent MoveLine("Project Estimates", Me.Data.Rows.Count, lLine)
                lLine = lLine + 1
                ' A new estimate header starts whenever the project number, estimate name or
                ' revision differs from the previous row, with a blank revision compared as "0".
                ' Example: rows (P1, Base, blank), (P1, Base, blank), (P1, Base, 2) give two
                ' headers. The first two rows share one transaction and the third opens another.
                ' Rows must arrive grouped by these three fields, or one estimate is split into
                ' several headers.
                If sProjectNumber <> GetField(drImport, "ProjectNumber") Or sEstimateName <> GetField(drImport, "EstimateName") Or sRevision <> u.OverrideBlank(GetField(drImport, "Revision"), "0") Then
                    ' Closes the previous group's transaction. It commits only if the group
                    ' produced at least one error-free row and TranErrors is not set, and in that
                    ' case queues those rows in ToDelete. Otherwise it rolls back, so none of that
                    ' group's task lines are kept.
                    If TranRows.Count > 0 Then
                        If Not TranErrors Then
                            ToDelete.AddRange(TranRows)
                            d.CommitTransaction()
                        Else
                            d.RollbackTransaction()
                        End If
                    Else
                        d.RollbackTransaction()
                    End If
                    ' The group state is reset before the new transaction begins, so rows from the
                    ' previous group cannot be committed twice.
                    TranRows.Clear()
                    TranErrors = False

                    ' Each estimate header and all of its task lines share this transaction.
                    d.BeginTransaction()

                    d.RemoveParameters()
                    d.AddParameter("@CompanyKey", mlCompanyKey)
                    d.AddParameter("@ProjectNumber", u.DBValue(GetField(drImport, "ProjectNumber")))
                    d.AddParameter("@EstimateName", u.DBValue(GetField(drImport, "EstimateName")))
                    ' A blank Revision is sent as 0, matching the "0" used in the group
                    ' comparison.
                    d.AddParameter("@Revision", u.OverrideBlank(GetField(drImport, "Revision"), 0L, ""))
                    d.AddParameter("@EstDescription", u.DBValue(GetField(drImport, "EstimateDescription")))
                    d.AddParameter("@SalesTaxID", u.DBValue(GetField(drImport, "SalesTaxID")))
                    d.AddParameter("@SalesTax2ID", u.DBValue(GetField(drImport, "SalesTax2ID")))
                    d.AddParameter("@ChangeOrder", iChangeOrder)
                    d.AddParameter("@LaborTaxable", u.DBValue(GetField(drImport, "LaborTaxable")))
                    d.AddParameter("@Contingency", u.DBValue(GetField(drImport, "Contingency")))
                    d.AddParameter("@ApprovedByUserID", u.DBValue(GetField(drImport, "ApprovedByUserID")))
                    d.AddParameter("@DateApproved", u.DBValue(GetField(drImport, "DateApproved")))
                    d.AddParameter("@CreatedByUserID", u.DBValue(GetField(drImport, "CreatedByUserID")))
                    ' A blank DateCreated defaults to today, converted through a short date string
                    ' so no time part is kept.
                    d.AddParameter("@DateCreated", u.OverrideBlank(GetField(drImport, "DateCreated"), CDate(Today.ToShortDateString), ""))
                    ' Approved is read as a yes/no value and defaults to 0.
                    d.AddParameter("@Approved", GetYesNo(drImport, "Approved", 0))
                    d.AddParameter("@UserKey", mlUserKey)
                    ' These output parameters receive the new estimate key and its project key.
                    ' They are read only after a non-negative return.
                    d.AddParameter("@oIdentity", SqlDbType.Int, ParameterDirection.Output)
                    d.AddParameter("@ProjectKey", SqlDbType.Int, ParameterDirection.Output)

                    ' If this call throws, the inner handler records the error on the row and the
                    ' open transaction is closed at the next group boundary or after the loop.
                    Try
                        d.ExecNonQuery("spImportEstimate")
                        ' Codes -1, -2 and -3 name the failing field. Any other negative code adds
                        ' no message but still zeroes the key.
                        If d.ReturnValue < 0 Then
                            Select Case d.ReturnValue
                                Case -1
                                    AppendError(drImport, "The Project Number " & GetField(drImport, "ProjectNumber") & " is invalid")
                                Case -2
                                    AppendError(drImport, "The SalesTaxID field " & GetField(drImport, "SalesTaxID") & " is invalid")
                                Case -3
                                    AppendError(drImport, "The SalesTax2ID field  " & GetField(drImport, "SalesTax2ID") & " is invalid")
                            End Select
                            ' A zero key makes every remaining row of this group skip task detail
                            ' and rollup. The header is not attempted again until the group
                            ' changes.
                            lEstimateKey = 0
                        Else
                            lEstimateKey = d.GetParameterValue("@oIdentity")
                            lProjectKey = d.GetParameterValue("@ProjectKey")
                        End If
                    Catch ex As Exception
                        lEstimateKey = 0
                        AppendError(drImport, msSystemError & ex.Message)
                    End Try
                End If

                ' Every row of a group, including the one that created the header, adds one task
                ' detail line under the current estimate.
                If lEstimateKey > 0 Then
                    d.RemoveParameters()
                    d.AddParameter("@EstimateKey", lEstimateKey)
                    d.AddParameter("@ProjectKey", lProjectKey)
                    d.AddParameter("@TaskID", u.DBValue(GetField(drImport, "TaskID")))
                    d.AddParameter("@Hours", u.OverrideBlank(GetField(drImport, "Hours"), CDbl(0), "", 2))
                    d.AddParameter("@Rate", u.OverrideBlank(GetField(drImport, "Rate"), CDbl(0), "", 2))
                    d.AddParameter("@EstLabor", u.OverrideBlank(GetField(drImport, "EstLabor"), CDbl(0), "", 2))
                    d.AddParameter("@BudgetExpenses", u.OverrideBlank(GetField(drImport, "NetExpenses"), CDbl(0), "", 2))
                    d.AddParameter("@Markup", u.OverrideBlank(GetField(drImport, "Markup"), CDbl(0), "", 2))
                    d.AddParameter("@EstExpenses", u.OverrideBlank(GetField(drImport, "GrossExpenses"), CDbl(0), "", 2))
                    Try
                        d.ExecNonQuery("spImportEstimateTaskDetail")
                        ' -1 means an unknown task ID and -2 a duplicate task for this estimate;
                        ' other values add no message.
                        Select Case d.ReturnValue
                            Case -1
                                AppendError(drImport, "The Task ID " & GetField(drImport, "TaskID") & " is invalid")
                            Case -2
                                AppendError(drImport, "An Entry already exists for this Task and Estimate")
                        End Select
                    Catch ex As Exception
                        AppendError(drImport, msSystemError & ex.Message)
                    End Try
                End If

                ' This row's key fields are kept for the group comparison on the next row.
                sProjectNumber = GetField(drImport, "ProjectNumber")
                sEstimateName = GetField(drImport, "EstimateName")
                sRevision = u.OverrideBlank(GetField(drImport, "Revision"), 0L, "")

                ' Only error-free rows are collected in TranRows, and TranRows decides what the
                ' group's commit queues in ToDelete.
                If u.OverrideNull(drImport("SystemErrors")).Length = 0 Then
                    TranRows.Add(drImport)
                End If

                ' The rollup runs after every row whose group header succeeded, so the totals
                ' include every task line added so far.
                If lEstimateKey > 0 Then
                    ' sptEstimateRollupDetail is keyed by project only.
                    d.RemoveParameters()
                    d.AddParameter("@ProjectKey", lProjectKey)
                    d.ExecNonQuery("sptEstimateRollupDetail")
                End If
            Next

            ' The last group has no following row to trigger a boundary, so it is closed here.
            ' This rollup repeats the one already run after the last row.
            If lEstimateKey > 0 Then
                d.RemoveParameters()
                d.AddParameter("@ProjectKey", lProjectKey)
                d.ExecNonQuery("sptEstimateRollupDetail")
            End If

            ' The same commit rule as at a group boundary is applied to the final group.
            If TranRows.Count > 0 And Not TranErrors Then
                ToDelete.AddRange(TranRows)
                d.CommitTransaction()
            Else
                d.RollbackTransaction()
            End If
        Catch ex As Exception
            ' An unexpected error rolls back only the currently open group; groups committed at
            ' earlier boundaries stay committed.
            d.RollbackTransaction()
            LogMessage("ImportProjectEstimates: " & ex.Message)
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Checks change order rows the same way as estimate rows and adds date checks. The result is
    ''' True only when LineErrorCount is zero after all rows are checked.
    ''' </summary>
    Private Function ValidateProjectChangeOrders() As Boolean
        Try
            Dim drImport As DataRow
            Dim lLine As Long = 1
            u.ErrorClearAll()

            For Each drImport In Me.Data.Rows
                lLine = lLine + 1

                Required(drImport, GetField(drImport, "ProjectNumber"), " A Project Number is required")
                ' ChangeOrderDate is both required and, when present, checked by ValidateDate.
                ' DateCreated and DateApproved are optional and checked only when filled.
                Required(drImport, GetField(drImport, "ChangeOrderDate"), " A Change Order Date is required")
                Required(drImport, GetField(drImport, "Subject"), " A Subject is required")

                If Len(GetField(drImport, "ChangeOrderDate")) > 0 Then
                    If Not ValidateDate(drImport, GetField(drImport, "ChangeOrderDate"), "") Then
                        AppendError(drImport, "The Change Order Date is not valid")
                    End If
                End If
                If Len(GetField(drImport, "DateCreated")) > 0 Then
                    If Not ValidateDate(drImport, GetField(drImport, "DateCreated"), "") Then
                        AppendError(drImport, "The Date Created is not valid")
                    End If
                End If
                If Len(GetField(drImport, "DateApproved")) > 0 Then
                    If Not ValidateDate(drImport, GetField(drImport, "DateApproved"), "") Then
                        AppendError(drImport, "The Date Approved is not valid")
                    End If
                End If

                ' Length limits are ProjectNumber 50, Subject 300, Description 1000, and 100 for
                ' both user ID columns.
                ValidLength(drImport, lLine, "ProjectNumber", 50)
                ValidLength(drImport, lLine, "Subject", 300)
                ValidLength(drImport, lLine, "Description", 1000)
                ValidLength(drImport, lLine, "ApprovedByUserID", 100)
                ValidLength(drImport, lLine, "CreatedByUserID", 100)
                If Len(GetField(drImport, "Hours")) > 0 Then
                    If Not (IsNumeric(GetField(drImport, "Hours"))) Then
                        AppendError(drImport, "The Hours is not numeric")
                    End If
                End If
                If Len(GetField(drImport, "Rate")) > 0 Then
                    If Not (IsNumeric(GetField(drImport, "Rate"))) Then
                        AppendError(drImport, "The Rate is not numeric")
                    End If
                End If
                If Len(GetField(drImport, "EstLabor")) > 0 Then
                    If Not (IsNumeric(GetField(drImport, "EstLabor"))) Then
                        AppendError(drImport, "The Est Labor is not numeric")
                    End If
                End If
                ' Change order rows carry BudgetExpenses and EstExpenses columns directly, where
                ' estimate rows use NetExpenses and GrossExpenses.
                If Len(GetField(drImport, "BudgetExpenses")) > 0 Then
                    If Not (IsNumeric(GetField(drImport, "BudgetExpenses"))) Then
                        AppendError(drImport, "The Budget Expenses is not numeric")
                    End If
                End If
                If Len(GetField(drImport, "Markup")) > 0 Then
                    If Not (IsNumeric(GetField(drImport, "Markup"))) Then
                        AppendError(drImport, "The Markup is not numeric")
                    End If
                End If
                If Len(GetField(drImport, "EstExpenses")) > 0 Then
                    If Not (IsNumeric(GetField(drImport, "EstExpenses"))) Then
                        AppendError(drImport, "The Est Expenses is not numeric")
                    End If
                End If
                ' Line-level fields have their own limits: TaskID 30, LineSubject 300 and
                ' LineDescription 1000 characters.
                ValidLength(drImport, lLine, "TaskID", 30)
                ValidLength(drImport, lLine, "LineSubject", 300)
                ValidLength(drImport, lLine, "LineDescription", 1000)
            Next
            ' Any error on any row fails the whole file, even though every row was checked.
            If LineErrorCount > 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            LogMessage("ValidatePropjectChangeOrders: " & ex.Message)
        End Try
    End Function

End Class

End Namespace
