' Validates and imports staged rows from Data for client payments and time sheets, and validates
' expense report rows. Each Validate function walks every row, records problems against the row
' through Required, ValidateDate, ValidLength and AppendError, and returns True only when
' LineErrorCount ends at zero. Each Import procedure groups consecutive rows by a header key:
' client and reference for payments, system id and work date for time sheets. For each group it
' opens a transaction on d, inserts a header through a stored procedure, then inserts one detail
' per row against the returned identity. A group commits only when TranRows holds rows and
' TranErrors is False, and only committed rows are added to ToDelete.
Imports Microsoft.VisualBasic.FileIO
Imports WelneLio.Support

Namespace Support
Partial Public Class Import

#Region "Client Payments"

    ''' <summary>
    ''' Returns True when no row has errors and False otherwise; if an exception is caught it is
    ''' logged and the function falls through to the default Boolean result, False.
    ''' </summary>
    Private Function ValidateClientPayments() As Boolean
        Try
            u.ErrorClearAll()
            ' The counter is incremented before each row is checked, so the first data row is
            ' numbered 2 when passed to ValidLength.
            Dim lLineNum As Long = 1
            For Each row As DataRow In Data.Rows
                lLineNum = lLineNum + 1
                Required(row, GetField(row, "ClientID"), " A Customer ID is required")
                Required(row, GetField(row, "CheckAmount"), " A Check Amount is required")
                Required(row, GetField(row, "CheckDate"), " A Check Date is required")
                Required(row, GetField(row, "ReferenceNumber"), " A Reference Number is required")
                Required(row, GetField(row, "CashAccountNumber"), " A Cash Account Number is required")
                Required(row, GetField(row, "PrepayAccountNumber"), " A Prepay Account Number is required")
                ' Class IDs are only required when mbRequireClasses is set, but their lengths are
                ' still checked further down in every case.
                If mbRequireClasses Then
                    Required(row, GetField(row, "ClassID"), " A Class ID is required")
                    Required(row, GetField(row, "SalesClassID"), " A Sales Class ID is required")
                End If
                ' Blank amounts are skipped here because the Required call above already reports
                ' them. A value like "abc" gets only the non-numeric message, and "-5" gets only
                ' the negative message.
                If Len(GetField(row, "CheckAmount")) > 0 Then
                    If Not IsNumeric(GetField(row, "CheckAmount")) Then
                        AppendError(row, "The Check Amount is not numeric")
                    Else
                        If CDbl(GetField(row, "CheckAmount")) < 0 Then
                            AppendError(row, "The Check Amount must not be negative")
                        End If
                    End If
                End If
                If Len(GetField(row, "CheckDate")) > 0 Then
                    ' ValidateDate is given an empty message here, so the text recorded for a bad
                    ' date comes from the AppendError call below instead.
                    If Not ValidateDate(row, GetField(row, "CheckDate"), "") Then
                        AppendError(row, "The Check Date is not valid")
                    End If
                End If
                ValidLength(row, lLineNum, "ClientID", 50)
                ValidLength(row, lLineNum, "ReferenceNumber", 100)
                ValidLength(row, lLineNum, "Description", 500)
                ValidLength(row, lLineNum, "CashAccountNumber", 100)
                ValidLength(row, lLineNum, "ClassID", 50)
                ValidLength(row, lLineNum, "PrepayAccountNumber", 100)
                ValidLength(row, lLineNum, "DepositID", 50)
                ValidLength(row, lLineNum, "CheckMethod", 100)
                ' The applied Amount is optional and only checked for being numeric; negative
                ' values pass this check.
                If Len(GetField(row, "Amount")) > 0 Then
                    If Not IsNumeric(GetField(row, "Amount")) Then
                        AppendError(row, "The Amount is not numeric")
                    End If
                End If
                ValidLength(row, lLineNum, "InvoiceNumber", 35)
                ValidLength(row, lLineNum, "SalesAccountNumber", 100)
                ValidLength(row, lLineNum, "SalesClassID", 50)
            Next
            ' LineErrorCount is read after the loop, so every row is checked and all its errors
            ' are recorded before the result is decided.
            If LineErrorCount > 0 Then
                Return False
            End If
            Return True

        Catch ex As Exception
            LogMessage("ValidateClientPayments: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Rows with the same ClientID and ReferenceNumber must be adjacent to share one check header.
    ''' If they are split apart, spImportChecks is called again with the same reference, and it can
    ''' return -2.
    ''' </summary>
    Private Sub ImportClientPayments()
        Try
            Dim row As DataRow
            ' Holds the identity of the current group's check header; zero means the header insert
            ' failed, so every detail row in that group is skipped.
            Dim lCheckKey As Long = 0
            Dim sLastReference As String = ""
            ' Starts as Nothing, which VB string comparison treats as empty, so the first row with
            ' a ClientID breaks into a new group.
            Dim sLastUserID As String

            Dim lLineNum As Long = 1
            For Each row In Data.Rows

                RaiseEvent MoveLine("Client Payments", Data.Rows.Count, lLineNum)
                lLineNum = lLineNum + 1
                ' Or evaluates both comparisons. A change in either key closes the previous group
                ' and opens a new header for this row.
                If sLastUserID <> GetField(row, "ClientID") Or sLastReference <> GetField(row, "ReferenceNumber") Then
                    ' When the previous group collected no rows, including at the very first
                    ' break, its transaction is rolled back rather than committed.
                    If TranRows.Count > 0 Then
                        If TranErrors = False Then
                            ' Rows are queued in ToDelete only once their group commits, so rows
                            ' from a rolled-back group stay in Data.
                            ToDelete.AddRange(TranRows)
                            d.CommitTransaction()
                        Else
                            d.RollbackTransaction()
                        End If
                    Else
                        d.RollbackTransaction()
                    End If
                    TranRows.Clear()
                    ' TranErrors is reset for each group here and read only when the group is
                    ' closed.
                    TranErrors = False
                    d.BeginTransaction()
                    d.RemoveParameters()
                    d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
                    d.AddParameter("@CustomerID", u.DBValue(GetField(row, "ClientID")), 0, 0)
                    ' A blank CheckAmount is sent as 0 instead of failing the conversion.
                    d.AddParameter("@CheckAmount", u.OverrideBlank(GetField(row, "CheckAmount"), CDbl(0), "", 2), 0, 0)
                    d.AddParameter("@CheckDate", u.DBValue(GetField(row, "CheckDate")), 0, 0)
                    d.AddParameter("@ReferenceNumber", u.DBValue(GetField(row, "ReferenceNumber")), 0, 0)
                    d.AddParameter("@Description", u.DBValue(GetField(row, "Description")), 0, 0)
                    d.AddParameter("@CashAccountNumber", u.DBValue(GetField(row, "CashAccountNumber")), 0, 0)
                    d.AddParameter("@ClassID", u.DBValue(GetField(row, "ClassID")), 0, 0)
                    d.AddParameter("@PrepayAccountNumber", u.DBValue(GetField(row, "PrepayAccountNumber")), 0, 0)
                    d.AddParameter("@DepositID", u.DBValue(GetField(row, "DepositID")), 0, 0)
                    d.AddParameter("@CheckMethod", u.DBValue(GetField(row, "CheckMethod")), 0, 0)
                    d.AddParameter("@OpeningTransaction", iGetYesNo(row, "OpeningTransaction", 0), 0, 0)
                    ' Registers the output parameter that returns the new check's key, which is
                    ' read after a non-negative return value.
                    d.AddIdentity("@oIdentity")
                    Try
                        d.ExecNonQuery("spImportChecks")
                        ' Each known negative return code becomes a row message. Any other
                        ' negative code records no message but still zeroes the key, so the
                        ' group's details are skipped.
                        If d.ReturnValue < 0 Then
                            Select Case d.ReturnValue
                                Case -1
                                    AppendError(row, "The client ID is invalid")
                                Case -2
                                    AppendError(row, "A Check with this reference number already exists")
                                Case -3
                                    AppendError(row, "The Cash Account Number is invalid")
                                Case -4
                                    AppendError(row, "The Prepay Account Number is invalid")
                                Case -5
                                    AppendError(row, "The Class ID is invalid")
                                Case -6
                                    AppendError(row, "The Payment Method is invalid")
                                Case -7
                                    AppendError(row, "A deposit with this ID already exists and has been cleared")
                            End Select
                            lCheckKey = 0
                        Else
                            lCheckKey = CLng(d.GetParameterValue("@oIdentity"))
                        End If
                    Catch ex As Exception
                        ' A database exception is recorded on the row that opened the group, and
                        ' the key is zeroed so no details are written under a missing header.
                        lCheckKey = 0
                        AppendError(row, msSystemError & ex.Message)
                    End Try
                End If
                ' Runs for every row of a group with a valid header, including the row that
                ' created it. Rows after the first in a failed group carry no error of their own.
                If lCheckKey > 0 Then
                    d.RemoveParameters()
                    d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
                    d.AddParameter("@CheckKey", lCheckKey, 0, 0)
                    d.AddParameter("@InvoiceNumber", u.DBValue(GetField(row, "InvoiceNumber")), 0, 0)
                    d.AddParameter("@SalesAccountNumber", u.DBValue(GetField(row, "SalesAccountNumber")), 0, 0)
                    ' The row's SalesClassID is sent under the procedure's @ClassID name, separate
                    ' from the header's ClassID.
                    d.AddParameter("@ClassID", u.DBValue(GetField(row, "SalesClassID")), 0, 0)
                    d.AddParameter("@Description", u.DBValue(GetField(row, "Description")), 0, 0)
                    d.AddParameter("@Amount", u.OverrideBlank(GetField(row, "Amount"), CDbl(0), "", 2), 0, 0)
                    Try
                        d.ExecNonQuery("spImportCheckAppl")
                        ' There is no sign check here; only the listed codes -1 to -5 produce
                        ' messages, and any other return value is treated as success.
                        Select Case d.ReturnValue
                            Case -1
                                AppendError(row, "The invoice number is invalid for this client")
                            Case -2
                                AppendError(row, "The sales account number is invalid")
                            Case -3
                                AppendError(row, "The Class ID is invalid")
                            Case -4
                                AppendError(row, "The amount applied to the invoice is greater than the invoice amount")
                            Case -5
                                AppendError(row, "The amount applied on the check is greater than the amount of the check")
                        End Select
                    Catch ex As Exception
                        AppendError(row, msSystemError & ex.Message)
                    End Try
                End If
                ' The keys are remembered only after the row is processed, so the next row's
                ' group-break test compares against this row.
                sLastReference = GetField(row, "ReferenceNumber")
                sLastUserID = GetField(row, "ClientID")
                ' A row joins the group's commit list only when its SystemErrors text is empty, so
                ' rows with errors are never queued for deletion.
                If u.OverrideNull(row("SystemErrors")).Length = 0 Then
                    TranRows.Add(row)
                End If
            Next
            ' Closes the last group, which the loop never closes itself. For rows A/R1, A/R1,
            ' B/R2, the third row commits the first two, and this step commits the third.
            If TranRows.Count > 0 And TranErrors = False Then
                ToDelete.AddRange(TranRows)
                d.CommitTransaction()
            Else
                d.RollbackTransaction()
            End If
            row = Nothing
        Catch ex As Exception
            ' Any unexpected failure rolls back the open group; groups committed earlier stay
            ' committed and remain in ToDelete.
            d.RollbackTransaction()
            LogMessage("ImportClientPayments: " & ex.Message)
        End Try
    End Sub

#End Region
#Region "Time Sheets"

    ''' <summary>
    ''' Follows the same pattern as ValidateClientPayments: all rows are checked, then True is
    ''' returned only when LineErrorCount is zero.
    ''' </summary>
    Private Function ValidateTimeSheets() As Boolean
        Try
            u.ErrorClearAll()
            Dim lLineNum As Long = 1
            For Each row As DataRow In Data.Rows
                lLineNum = lLineNum + 1
                Required(row, GetField(row, "SystemID"), " A System ID is required")
                ' WorkDate is required. Here the message is passed to ValidateDate itself and its
                ' Boolean result is ignored.
                If Len(GetField(row, "WorkDate")) > 0 Then
                    ValidateDate(row, GetField(row, "WorkDate"), " The work date is not a valid date format")
                Else
                    AppendError(row, "A work date is required")
                End If
                ' RateLevel is optional but must be numeric and, after CLng rounding, between 1
                ' and 5. "5.4" rounds to 5 and passes, while "5.6" and "0" fail.
                If Len(GetField(row, "RateLevel")) > 0 Then
                    If Not IsNumeric(GetField(row, "RateLevel")) Then
                        AppendError(row, "The rate level is not numeric")
                    Else
                        If CLng(GetField(row, "RateLevel")) > 5 Or CLng(GetField(row, "RateLevel")) < 1 Then
                            AppendError(row, "The rate level must be 1, 2, 3, 4 or 5")
                        End If
                    End If
                End If
                ' The hour and rate fields are optional and only checked for being numeric, so
                ' negative values pass.
                If Len(GetField(row, "ActualHours")) > 0 Then
                    If Not IsNumeric(GetField(row, "ActualHours")) Then
                        AppendError(row, "The actual hours is not numeric")
                    End If
                End If
                If Len(GetField(row, "ActualRate")) > 0 Then
                    If Not IsNumeric(GetField(row, "ActualRate")) Then
                        AppendError(row, "The actual rate is not numeric")
                    End If
                End If
                If Len(GetField(row, "CostRate")) > 0 Then
                    If Not IsNumeric(GetField(row, "CostRate")) Then
                        ' The CostRate check reuses the wording about cost hours, so its message
                        ' names a different field than the one it checks.
                        AppendError(row, "The cost hours is not numeric")
                    End If
                End If
                If Len(GetField(row, "BilledHours")) > 0 Then
                    If Not IsNumeric(GetField(row, "BilledHours")) Then
                        AppendError(row, "The billed hours is not numeric")
                    End If
                End If
                If Len(GetField(row, "BilledRate")) > 0 Then
                    If Not IsNumeric(GetField(row, "BilledRate")) Then
                        AppendError(row, "The billed rate is not numeric")
                    End If
                End If
                ValidLength(row, lLineNum, "SystemID", 50)
                ValidLength(row, lLineNum, "ProjectNumber", 50)
                ValidLength(row, lLineNum, "TaskID", 30)
                ValidLength(row, lLineNum, "ServiceID", 50)
                ValidLength(row, lLineNum, "Comments", 300)
            Next
            If LineErrorCount > 0 Then
                Return False
            End If
            Return True

        Catch ex As Exception
            LogMessage("ValidateTimeSheets: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Groups rows by SystemID and WorkDate into one time sheet header per group, with one time
    ''' detail per row, committing each group separately.
    ''' </summary>
    Private Sub ImportTimeSheets()
        Try
            Dim row As DataRow
            Dim sLastUserID As String
            Dim sLastDate As String
            Dim lTimeSheetKey As Long
            sLastUserID = ""
            sLastDate = ""
            lTimeSheetKey = 0
            ' Paired with ProjectRollup(1) after the loop. If an exception is caught first, the
            ' rollup call is skipped.
            ProjectRollupInit()
            Dim lLineNum As Long = 1
            For Each row In Data.Rows

                RaiseEvent MoveLine("Time Entries", Data.Rows.Count, lLineNum)
                lLineNum = lLineNum + 1
                ' Both keys are compared as raw strings, so two spellings of the same date start
                ' separate groups, each with its own header.
                If sLastUserID <> GetField(row, "SystemID") Or sLastDate <> GetField(row, "WorkDate") Then
                    If TranRows.Count > 0 Then
                        If TranErrors = False Then
                            ' Same commit rule as client payments: only a non-empty group with
                            ' TranErrors False is committed and queued in ToDelete.
                            ToDelete.AddRange(TranRows)
                            d.CommitTransaction()
                        Else
                            d.RollbackTransaction()
                        End If
                    Else
                        d.RollbackTransaction()
                    End If
                    TranRows.Clear()
                    TranErrors = False
                    d.BeginTransaction()
                    d.RemoveParameters()
                    d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
                    d.AddParameter("@SystemID", u.DBValue(GetField(row, "SystemID")), 0, 0)
                    d.AddParameter("@WorkDate", u.DBValue(GetField(row, "WorkDate")), 0, 0)
                    ' The create date is taken from the local clock and formatted as a short date
                    ' string using the current culture.
                    d.AddParameter("@CreateDate", Now.ToShortDateString, 0, 0)
                    ' Unlike the payments import, the identity output is declared as an explicit
                    ' Int output parameter.
                    d.AddParameter("@oIdentity", SqlDbType.Int, ParameterDirection.Output)
                    Try
                        d.ExecNonQuery("spImportTimeSheet")
                        ' Only -1 is treated as a header failure. Any other return value,
                        ' including other negatives, is taken as success and the identity is read.
                        If d.ReturnValue = -1 Then
                            AppendError(row, "The system id was not valid")
                            lTimeSheetKey = 0
                        Else
                            lTimeSheetKey = CLng(d.GetParameterValue("@oIdentity"))
                        End If
                    Catch ex As Exception
                        ' A database exception zeroes the key so the rest of this group's detail
                        ' rows are not inserted.
                        lTimeSheetKey = 0
                        AppendError(row, msSystemError & ex.Message)
                    End Try
                End If
                If lTimeSheetKey > 0 Then
                    d.RemoveParameters()
                    d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
                    d.AddParameter("@TimeSheetKey", lTimeSheetKey, 0, 0)
                    ' SystemID and WorkDate are sent again on each detail row, along with the
                    ' header key.
                    d.AddParameter("@SystemID", u.DBValue(GetField(row, "SystemID")), 0, 0)
                    d.AddParameter("@ProjectNumber", u.DBValue(GetField(row, "ProjectNumber")), 0, 0)
                    d.AddParameter("@TaskID", u.DBValue(GetField(row, "TaskID")), 0, 0)
                    d.AddParameter("@ServiceID", u.DBValue(GetField(row, "ServiceID")), 0, 0)
                    d.AddParameter("@WorkDate", u.DBValue(GetField(row, "WorkDate")), 0, 0)
                    ' Blank numeric fields are sent as 0, matching validation, which allows them
                    ' to be empty.
                    d.AddParameter("@ActualHours", u.OverrideBlank(GetField(row, "ActualHours"), CDbl(0), "", 2), 0, 0)
                    d.AddParameter("@ActualRate", u.OverrideBlank(GetField(row, "ActualRate"), CDbl(0), "", 2), 0, 0)
                    d.AddParameter("@CostRate", u.OverrideBlank(GetField(row, "CostRate"), CDbl(0), "", 2), 0, 0)
                    d.AddParameter("@BilledHours", u.OverrideBlank(GetField(row, "BilledHours"), CDbl(0), "", 2), 0, 0)
                    d.AddParameter("@BilledRate", u.OverrideBlank(GetField(row, "BilledRate"), CDbl(0), "", 2), 0, 0)
                    d.AddParameter("@Comments", u.DBValue(GetField(row, "Comments")), 0, 0)
                    ' A blank RateLevel defaults to 1, the lowest level accepted by validation.
                    d.AddParameter("@RateLevel", u.OverrideBlank(GetField(row, "RateLevel"), 1L, ""), 0, 0)
                    d.AddParameter("@Billed", GetYesNo(row, "Billed", 0), 0, 0)
                    d.AddParameter("@WriteOff", GetYesNo(row, "WriteOff", 0), 0, 0)
                    Try
                        d.ExecNonQuery("spImportTimeDetail")
                        ' Negative detail codes map to messages about the user, project, task and
                        ' service; unlisted negative codes record nothing.
                        If d.ReturnValue < 0 Then
                            Select Case d.ReturnValue
                                Case -1
                                    AppendError(row, "The user specified was not found or is not an active user ")
                                Case -2
                                    AppendError(row, "The project specified was not valid or has been closed ")
                                Case -3
                                    AppendError(row, "There was not task id specified for the project ")
                                Case -4
                                    AppendError(row, "The task id specified was not valid for the project ")
                                Case -5
                                    AppendError(row, "The service id was not found ")
                                Case -6
                                    AppendError(row, "The User is not assigned to the specified project ")
                                Case -7
                                    AppendError(row, "The selected project is closed or does not allow time to be added")
                            End Select
                        End If
                    Catch ex As Exception
                        AppendError(row, msSystemError & ex.Message)
                    End Try
                End If
                ' The group keys are updated after the row is processed, as in the payments
                ' import.
                sLastUserID = GetField(row, "SystemID")
                sLastDate = GetField(row, "WorkDate")
                If u.OverrideNull(row("SystemErrors")).Length = 0 Then
                    TranRows.Add(row)
                End If
            Next
            ' Commits or rolls back the final group that the loop left open.
            If TranRows.Count > 0 And TranErrors = False Then
                ToDelete.AddRange(TranRows)
                d.CommitTransaction()
            Else
                d.RollbackTransaction()
            End If
            ' Runs only after the last group is settled.
            ProjectRollup(1)
        Catch ex As Exception
            ' Rolls back the open group on any unexpected error; groups committed earlier are
            ' kept.
            d.RollbackTransaction()
            LogMessage("ImportTimeSheets: " & ex.Message)
        End Try
    End Sub

#End Region
#Region "Expenses"
    ''' <summary>
    ''' Checks expense rows with the same pattern as the other validators and returns True only when
    ''' LineErrorCount is zero.
    ''' </summary>
    Private Function ValidateExpenseReports() As Boolean
        Try
            u.ErrorClearAll()
            Dim lLineNum As Long = 1
            For Each row As DataRow In Data.Rows
                lLineNum = lLineNum + 1
                Required(row, GetField(row, "SystemID"), " A system id is required")
                Required(row, GetField(row, "ExpenseTypeID"), " An expense type ID is required")
                Required(row, GetField(row, "Description"), " A description of the expense is required")
                ' The start, end and expense dates are each required, and each is checked on its
                ' own through ValidateDate with its own message.
                If Len(GetField(row, "StartDate")) > 0 Then
                    ValidateDate(row, GetField(row, "StartDate"), " The expense report start date is not a valid date")
                Else
                    AppendError(row, "An starting date is required")
                End If
                If Len(GetField(row, "EndDate")) > 0 Then
                    ValidateDate(row, GetField(row, "EndDate"), " The expense report end date is not a valid date")
                Else
                    AppendError(row, "An ending date is required")
                End If
                If Len(GetField(row, "ExpenseDate")) > 0 Then
                    ValidateDate(row, GetField(row, "ExpenseDate"), " The expense date is not a valid date format")
                Else
                    AppendError(row, "An expense date is required")
                End If
                ' TaskID becomes required only when a ProjectNumber is present and mbRequireTasks
                ' is set; otherwise a missing task is accepted.
                If Len(GetField(row, "ProjectNumber")) > 0 Then
                    If mbRequireTasks Then
                        Required(row, GetField(row, "TaskID"), " A task ID is required if a project is specified")
                    End If
                End If
                If Len(GetField(row, "ActualQty")) > 0 Then
                    If Not IsNumeric(GetField(row, "ActualQty")) Then
                        AppendError(row, "The actual quantity is not numeric")
                    End If
                End If
                If Len(GetField(row, "ActualUnitCost")) > 0 Then
                    If Not IsNumeric(GetField(row, "ActualUnitCost")) Then
                        AppendError(row, "The actual unit cost is not numeric")
                    End If
                End If
                ' ActualCost is the only required numeric field; the quantity, unit cost, markup
                ' and billed amounts may be blank.
                If Len(GetField(row, "ActualCost")) > 0 Then
                    If Not IsNumeric(GetField(row, "ActualCost")) Then
                        AppendError(row, "The total cost is not numeric")
                    End If
                Else
                    AppendError(row, "The total cost is required")
                End If
                If Len(GetField(row, "Markup")) > 0 Then
                    If Not IsNumeric(GetField(row, "Markup")) Then
                        AppendError(row, "The markup is not numeric")
                    End If
                End If
                If Len(GetField(row, "BillableAmount")) > 0 Then
                    If Not IsNumeric(GetField(row, "BillableAmount")) Then
                        AppendError(row, "The Billable Amount is not numeric")
                    End If
                End If
                If Len(GetField(row, "AmountBilled")) > 0 Then
                    If Not IsNumeric(GetField(row, "AmountBilled")) Then
                        AppendError(row, "The Amount Billed is not numeric")
                    End If
                End If
                ' Description is limited to 100 characters here, less than the 500 allowed for
                ' payment descriptions.
                ValidLength(row, lLineNum, "ReportNumber", 30)
                ValidLength(row, lLineNum, "SystemID", 50)
                ValidLength(row, lLineNum, "ExpenseTypeID", 50)
                ValidLength(row, lLineNum, "ProjectNumber", 50)
                ValidLength(row, lLineNum, "TaskID", 30)
                ValidLength(row, lLineNum, "Description", 100)
                ValidLength(row, lLineNum, "Comments", 300)
            Next
            ' An exception in this function is logged and falls through to the default Boolean
            ' result, False.
            If LineErrorCount > 0 Then
                Return False
            End If
            Return True

        Catch ex As Exception
            LogMessage("ValidateExpenseReports: " & ex.Message)
        End Try
    End Function

#End Region
End Class
End Namespace
