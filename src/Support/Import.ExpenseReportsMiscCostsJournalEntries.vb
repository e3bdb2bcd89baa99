' Imports rows held in Data into the database through stored procedures called on d, covering
' expense reports with their receipts, project miscellaneous costs, and journal entries with their
' detail lines. The two Validate functions check every row first, attach messages to failing rows,
' and return False when LineErrorCount is above zero. Each Import routine then sends rows one at a
' time and turns negative stored procedure return values into row errors. Expense reports and
' journal entries group consecutive rows under one header record and wrap each group in its own
' transaction, tracked through the shared TranRows and TranErrors. Rows that import without a
' recorded error end up in ToDelete.
Imports System.ServiceModel.Security
Imports System.Web.Mail
Imports WelneLio.Support.LogUtil
Imports WelneLio.Support.CommandLine
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Linq
Imports System.Net.Mail
Imports Microsoft.VisualBasic.FileIO
Imports System.Data.SqlClient
Imports WelneLio.Models

Namespace Support
Partial Public Class Import

    ''' <summary>
    ''' Creates one expense report header for each group of consecutive rows and one receipt per row
    ''' beneath it, with each group in its own transaction. The table is sorted first so that rows
    ''' of one report sit together, because a group boundary is found only by comparing each row
    ''' with the one before it. Data must hold at least one row: Rows.Item(0) on an empty table
    ''' throws, and the outer Catch turns that into a rollback and a log entry, skipping
    ''' ProjectRollup.
    ''' </summary>
    Private Sub ImportExpenseReports()
        ' The three key strings hold the previous row's grouping values and start empty, so the
        ' first row opens a report unless its ReportNumber, SystemID and StartDate are all blank;
        ' in that case oEnvelopeKey stays 0 and the row gets no receipt.
        Dim oRow, oSampleRow As DataRow, sReportNumber, SystemId, sStartDate As String
        ' oEnvelopeKey carries the identity of the current report header across all rows of its
        ' group; 0 means there is no usable header, and the receipt step then skips the row.
        Dim oEnvelopeKey As Long
        Try

            ' initialize variables
            sReportNumber = ""
            SystemId = ""
            sStartDate = ""
            oEnvelopeKey = 0

            ' sort the rows to minimize errors
            Dim oView As DataView = Data.DefaultView
            Dim sSort As String = ""
            ' The sort expression only includes columns whose value in the first row is non-empty,
            ' so a column blank on row one is left out even if later rows fill it. Example: a
            ' first row with ReportNumber ER1, blank SystemID and StartDate 1/5 gives
            ' "ReportNumber, StartDate".
            oSampleRow = Data.Rows.Item(0)
            If GetField(oSampleRow, "ReportNumber").Length > 0 Then
                If sSort.Length > 0 Then
                    sSort = sSort + ", "
                End If
                sSort = sSort + "ReportNumber"
            End If
            If GetField(oSampleRow, "SystemID").Length > 0 Then
                If sSort.Length > 0 Then
                    sSort = sSort + ", "
                End If
                sSort = sSort + "SystemID"
            End If
            If GetField(oSampleRow, "StartDate").Length > 0 Then
                If sSort.Length > 0 Then
                    sSort = sSort + ", "
                End If
                sSort = sSort + "StartDate"
            End If

            ' With no usable column the original order is kept; otherwise Data is replaced by the
            ' sorted table from ToTable, so the loop below reads rows in the new order.
            If sSort.Length > 0 Then
                oView.Sort = sSort
                Data = oView.ToTable
            End If

            ' Pairs with ProjectRollup(3) after the loop; the Catch path skips that second call.
            ProjectRollupInit()

            ' loop through the rows
            Dim oRowCount As Long = 1
            For Each oRow In Data.Rows
                ' The progress event gets the total row count and the 1-based position of the
                ' current row.
                RaiseEvent MoveLine("Expense Reports", Data.Rows.Count, oRowCount)
                ' The test below starts a new report when ReportNumber differs from the previous
                ' row's, or, when ReportNumber is blank, when SystemID or StartDate differs.
                ' Example: blank-numbered rows U1 1/5, U1 1/5, U2 1/5 give two reports, the first
                ' holding two receipts.
                oRowCount = oRowCount + 1
                ' check to see if we need a new expense report entry
                If (sReportNumber <> GetField(oRow, "ReportNumber")) Or (GetField(oRow, "ReportNumber").Length = 0 And (SystemId <> GetField(oRow, "SystemID") Or sStartDate <> GetField(oRow, "StartDate"))) Then
                    ' create a new report line

                    ' we do not have any transaction set up for this or committed transaction -- we need to commit existing before starting this one
                    If TranRows.Count > 0 Then
                        ' Closing the previous group: its rows are committed and queued in
                        ' ToDelete only when TranRows has rows and TranErrors is still False; an
                        ' empty TranRows, as at the first boundary, or a set TranErrors takes the
                        ' rollback path instead.
                        If TranErrors = False Then
                            ToDelete.AddRange(TranRows)
                            d.CommitTransaction()
                        Else
                            d.RollbackTransaction()
                        End If
                    Else
                        d.RollbackTransaction()
                    End If

                    ' Group state is reset before BeginTransaction so that the new header and all
                    ' of its receipts run inside one transaction.
                    TranRows.Clear()
                    TranErrors = False
                    d.BeginTransaction()

                    ' add the expense report number
                    d.RemoveParameters()
                    d.AddParameter("@SystemID", u.DBValue(GetField(oRow, "SystemID")), 0, 0)
                    d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
                    d.AddParameter("@EnvelopeNumber", u.DBValue(GetField(oRow, "ReportNumber")), 0, 0)
                    ' The header dates pair columns through u.OverrideBlank: StartDate with
                    ' ExpenseDate, and EndDate with StartDate.
                    d.AddParameter("@StartDate", u.DBValue(u.OverrideBlank(GetField(oRow, "StartDate"), GetField(oRow, "ExpenseDate"))), 0, 0)
                    d.AddParameter("@EndDate", u.DBValue(u.OverrideBlank(GetField(oRow, "EndDate"), GetField(oRow, "StartDate"))), 0, 0)
                    ' Output parameter read back after the call to get the key of the new header.
                    d.AddParameter("@oIdentity", SqlDbType.Int, ParameterDirection.Output)

                    Try

                        d.ExecNonQuery("spImportExpenseReport")

                        ' A negative return value means the header was refused. Codes -1 to -3 add
                        ' a row message, any other negative value adds none, and in every negative
                        ' case the key drops to 0, so no receipts in this group are inserted.
                        If d.ReturnValue < 0 Then
                            Select Case d.ReturnValue
                                Case -1
                                    AppendError(oRow, "The user specified was not found or is not an active user ")
                                Case -2
                                    AppendError(oRow, "Expense Report Number specified already exists")
                                Case -3
                                    AppendError(oRow, "The system could not determine the next expense report number ")
                            End Select
                            oEnvelopeKey = 0
                        Else
                            ' Later rows in the same group reuse this key, since this block runs
                            ' only at a group boundary.
                            oEnvelopeKey = d.GetParameterValue("@oIdentity")

                        End If

                    Catch ex As Exception
                        ' An exception while creating the header is recorded on the row with
                        ' msSystemError in front and handled like a refused header.
                        oEnvelopeKey = 0
                        AppendError(oRow, msSystemError & ex.Message)
                    End Try

                End If

                ' The receipt insert runs for every row of a group whose header succeeded,
                ' including the row that created the header.
                If oEnvelopeKey > 0 Then
                    ' import the expense receipt
                    d.RemoveParameters()
                    d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
                    d.AddParameter("@ExpenseEnvelopeKey", oEnvelopeKey, 0, 0)
                    d.AddParameter("@SystemID", u.DBValue(GetField(oRow, "SystemID")), 0, 0)
                    d.AddParameter("@ExpenseDate", u.DBValue(GetField(oRow, "ExpenseDate")), 0, 0)
                    d.AddParameter("@ExpenseTypeID", u.DBValue(GetField(oRow, "ExpenseTypeID")), 0, 0)
                    d.AddParameter("@ProjectNumber", u.DBValue(GetField(oRow, "ProjectNumber")), 0, 0)
                    d.AddParameter("@TaskID", u.DBValue(GetField(oRow, "TaskID")), 0, 0)
                    ' Numeric cells go through u.OverrideBlank with 0 as the second argument
                    ' before being sent as typed Decimal, Money or Int parameters.
                    d.AddParameter("@ActualQty", SqlDbType.Decimal, 16, u.OverrideBlank(GetField(oRow, "ActualQty"), 0, "", 2), 9, 3)
                    d.AddParameter("@ActualUnitCost", SqlDbType.Money, u.OverrideBlank(GetField(oRow, "ActualUnitCost"), 0, "", 2))
                    d.AddParameter("@ActualCost", SqlDbType.Money, u.OverrideBlank(GetField(oRow, "ActualCost"), 0, "", 2))
                    d.AddParameter("@Description", u.DBValue(GetField(oRow, "Description")), 0, 0)
                    d.AddParameter("@Comments", u.DBValue(GetField(oRow, "Comments")), 0, 0)
                    d.AddParameter("@Markup", SqlDbType.Int, u.OverrideBlank(GetField(oRow, "Markup"), 0, "", 2))
                    d.AddParameter("@BillableAmount", SqlDbType.Money, u.OverrideBlank(GetField(oRow, "BillableAmount"), 0, "", 2))
                    ' An empty AmountBilled cell is sent as database NULL, rather than going
                    ' through OverrideBlank with 0 like the other amounts.
                    If Len(GetField(oRow, "AmountBilled")) > 0 Then
                        d.AddParameter("@AmountBilled", SqlDbType.Money, u.OverrideBlank(GetField(oRow, "AmountBilled"), 0, "", 2))
                    Else
                        d.AddParameter("@AmountBilled", SqlDbType.Money, DBNull.Value)
                    End If
                    ' GetYesNo turns the Billed and WriteOff cells into flags, with 0 passed as
                    ' the default.
                    d.AddParameter("@Billed", GetYesNo(oRow, "Billed", 0), 0, 0)
                    d.AddParameter("@WriteOff", GetYesNo(oRow, "WriteOff", 0), 0, 0)

                    Try

                        d.ExecNonQuery("spImportExpenseReceipt")

                        ' Receipt codes -1 to -7 map to row messages. oEnvelopeKey is left
                        ' unchanged, so a refused receipt does not stop the next rows of the group
                        ' from being tried.
                        If d.ReturnValue < 0 Then
                            Select Case d.ReturnValue
                                Case -1
                                    AppendError(oRow, "The user specified was not found or is not an active user ")
                                Case -2
                                    AppendError(oRow, "The project specified was not valid or has been closed ")
                                Case -3
                                    AppendError(oRow, "There was not task id specified for the project ")
                                Case -4
                                    AppendError(oRow, "The task id specified was not valid for the project ")
                                Case -5
                                    AppendError(oRow, "The expense type ID was not found ")
                                Case -6
                                    AppendError(oRow, "The user is not assigned to the specified project ")
                                Case -7
                                    AppendError(oRow, "The selected project is closed or does not allow expenses to be added")
                            End Select
                        End If
                    Catch ex As Exception
                        AppendError(oRow, msSystemError & ex.Message)
                    End Try

                End If

                ' The current row's keys are stored for the boundary test on the next row, whether
                ' or not this row imported.
                SystemId = GetField(oRow, "SystemID")
                sStartDate = GetField(oRow, "StartDate")
                sReportNumber = GetField(oRow, "ReportNumber")
                ' Only rows with an empty SystemErrors column join TranRows, so a row with a
                ' recorded error is not queued in ToDelete when its group commits.
                If u.OverrideNull(oRow.Item("SystemErrors")).Length = 0 Then
                    TranRows.Add(oRow)
                End If
            Next
            ' see if there are any outstanding rows that need deletes
            If TranRows.Count > 0 And TranErrors = False Then
                ToDelete.AddRange(TranRows)
                d.CommitTransaction()
            Else
                d.RollbackTransaction()
            End If
            ProjectRollup(3)
        Catch ex As Exception
            ' An unexpected exception, including the one from an empty Data table, rolls back only
            ' the open group and is logged; groups committed earlier stay committed and stay in
            ' ToDelete.
            d.RollbackTransaction()
            LogMessage("ImportExpenseReports: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Checks every misc cost row before import and attaches messages to failing rows. Returns True
    ''' only when LineErrorCount is zero after the pass, and returns False when an exception is
    ''' logged.
    ''' </summary>
    Private Function ValidateProjectMiscCost() As Boolean

        Try
            u.ErrorClearAll()

            Dim oRow As DataRow
            Dim oRowCount As Long = 1
            For Each oRow In Data.Rows
                ' oRowCount is increased before it is used, so the first data row reaches
                ' ValidLength as 2, the second as 3, and so on.
                oRowCount = oRowCount + 1
                ' Class and task IDs are required only when mbRequireClasses and mbRequireTasks
                ' are set; project number and description are required on every row.
                If mbRequireClasses = True Then Required(oRow, GetField(oRow, "ClassID"), " A Class ID is required")
                If mbRequireTasks = True Then Required(oRow, GetField(oRow, "TaskID"), " A task ID is required")
                Required(oRow, GetField(oRow, "ProjectNumber"), " A project number is required")
                Required(oRow, GetField(oRow, "Description"), " A description of the expense is required")
                ' ExpenseDate must be present and must parse as a date; a blank gets its own
                ' message instead of the format message.
                If Len(GetField(oRow, "ExpenseDate")) > 0 Then
                    ValidateDate(oRow, GetField(oRow, "ExpenseDate"), " The expense date is not a valid date format")
                Else
                    AppendError(oRow, "An expense date is required")
                End If

                ' Quantity, UnitCost, Markup, BillableAmount and AmountBilled are optional and are
                ' checked as numbers only when filled, while TotalCost is required.
                If Len(GetField(oRow, "Quantity")) > 0 Then ValidateNumber(oRow, GetField(oRow, "Quantity"), " The Quantity is not numeric")
                If Len(GetField(oRow, "UnitCost")) > 0 Then ValidateNumber(oRow, GetField(oRow, "UnitCost"), " The unit cost is not numeric")
                If Len(GetField(oRow, "TotalCost")) > 0 Then
                    ValidateNumber(oRow, GetField(oRow, "TotalCost"), " The total cost is not numeric")
                Else
                    AppendError(oRow, "The total cost is required")
                End If
                If Len(GetField(oRow, "Markup")) > 0 Then ValidateNumber(oRow, GetField(oRow, "Markup"), " The markup field is not a valid number.")
                If Len(GetField(oRow, "BillableAmount")) > 0 Then ValidateNumber(oRow, GetField(oRow, "BillableAmount"), " The billable amount field is not a valid number.")
                If Len(GetField(oRow, "AmountBilled")) > 0 Then ValidateNumber(oRow, GetField(oRow, "AmountBilled"), " The amount billed field is not a valid number.")
                ' ValidLength receives the row, its reported number, the column name and the
                ' limit; for example, Description has a limit of 200 and Comments has a limit of
                ' 1000.
                ValidLength(oRow, oRowCount, "ReportNumber", 30)
                ValidLength(oRow, oRowCount, "ProjectNumber", 50)
                ValidLength(oRow, oRowCount, "TaskID", 30)
                ValidLength(oRow, oRowCount, "ItemID", 50)
                ValidLength(oRow, oRowCount, "ClassID", 50)
                ValidLength(oRow, oRowCount, "Description", 200)
                ValidLength(oRow, oRowCount, "Comments", 1000)
                ValidLength(oRow, oRowCount, "UnitDescription", 30)
            Next

            If LineErrorCount > 0 Then
                ValidateProjectMiscCost = False
            Else
                ValidateProjectMiscCost = True
            End If

        Catch ex As Exception
            LogMessage("ValidateProjectMiscCost: " & ex.Message)
            ValidateProjectMiscCost = False
        End Try

    End Function

    ''' <summary>
    ''' Inserts each misc cost row on its own through spImportMiscCost, with no grouping and no
    ''' transaction, so a failing row is only marked and the remaining rows continue. Rows that end
    ''' with an empty SystemErrors column go straight to ToDelete. ProjectRollupInit and
    ''' ProjectRollup(2) bracket the loop; an exception outside the per-row Try ends the loop, is
    ''' logged, and skips the rollup.
    ''' </summary>
    Private Sub ImportProjectMiscCosts()
        Try
            Dim oRow As DataRow
            Dim oRowCount As Long
            ProjectRollupInit()

            oRowCount = 1
            For Each oRow In Data.Rows
                RaiseEvent MoveLine("Misc Costs", Data.Rows.Count, oRowCount)
                oRowCount = oRowCount + 1


                ' Parameters are cleared for each row so that no value carries over from the
                ' previous call.
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
                d.AddParameter("@ProjectNumber", u.DBValue(GetField(oRow, "ProjectNumber")), 0, 0)
                d.AddParameter("@TaskID", u.DBValue(GetField(oRow, "TaskID")), 0, 0)
                d.AddParameter("@ExpenseDate", u.DBValue(GetField(oRow, "ExpenseDate")), 0, 0)
                d.AddParameter("@ShortDescription", u.DBValue(GetField(oRow, "Description")), 0, 0)
                d.AddParameter("@LongDescription", u.DBValue(GetField(oRow, "Comments")), 0, 0)
                d.AddParameter("@ItemID", u.DBValue(GetField(oRow, "ItemID")), 0, 0)
                ' The source columns here are Quantity, UnitCost and TotalCost, the names
                ' ValidateProjectMiscCost checks, not the ActualQty-style names used for receipts.
                d.AddParameter("@Quantity", SqlDbType.Decimal, 16, u.OverrideBlank(GetField(oRow, "Quantity"), 0, "", 2), 9, 3)
                d.AddParameter("@UnitCost", SqlDbType.Money, u.OverrideBlank(GetField(oRow, "UnitCost"), 0, "", 2))
                d.AddParameter("@UnitDescription", u.DBValue(GetField(oRow, "UnitDescription")), 0, 0)
                d.AddParameter("@TotalCost", SqlDbType.Money, u.OverrideBlank(GetField(oRow, "TotalCost"), 0, "", 2))
                d.AddParameter("@UnitRate", SqlDbType.Money, u.OverrideBlank(GetField(oRow, "UnitRate"), 0, "", 2))
                ' Markup uses the 0L form of OverrideBlank without the trailing 2, unlike the
                ' money fields around it.
                d.AddParameter("@Markup", SqlDbType.Int, u.OverrideBlank(GetField(oRow, "Markup"), 0L, ""))
                d.AddParameter("@BillableAmount", SqlDbType.Money, u.OverrideBlank(GetField(oRow, "BillableAmount"), 0, "", 2))
                If Len(GetField(oRow, "AmountBilled")) > 0 Then
                    d.AddParameter("@AmountBilled", SqlDbType.Money, u.OverrideBlank(GetField(oRow, "AmountBilled"), 0, "", 2))
                Else
                    d.AddParameter("@AmountBilled", SqlDbType.Money, DBNull.Value)
                End If
                ' The entering user comes from mlUserKey, not from the row.
                d.AddParameter("@EnteredByKey", mlUserKey, 0, 0)
                d.AddParameter("@Billed", GetYesNo(oRow, "Billed", 0), 0, 0)
                d.AddParameter("@WriteOff", GetYesNo(oRow, "WriteOff", 0), 0, 0)
                d.AddParameter("@ClassID", u.DBValue(GetField(oRow, "ClassID")), 0, 0)

                Try
                    d.ExecNonQuery("spImportMiscCost")
                    ' Codes -1 to -6 map to messages; any other negative value leaves the row
                    ' without a message, so the row still passes the SystemErrors check below.
                    If d.ReturnValue < 0 Then
                        Select Case d.ReturnValue
                            Case -1
                                AppendError(oRow, "The project specified was not valid or has been closed ")
                            Case -2
                                AppendError(oRow, "There was not task id specified for the project ")
                            Case -3
                                AppendError(oRow, "The task id specified was not valid for the project ")
                            Case -4
                                AppendError(oRow, "The Item ID was not found ")
                            Case -5
                                AppendError(oRow, "The project specified is closed or does not allow expenses to be added")
                            Case -6
                                AppendError(oRow, "The class ID is invalid")
                        End Select
                    End If
                Catch ex As Exception
                    AppendError(oRow, msSystemError & ex.Message)
                End Try

                ' With no transaction here, a successful row is queued in ToDelete straight away.
                If u.OverrideNull(oRow.Item("SystemErrors")).Length = 0 Then
                    ToDelete.Add(oRow)
                End If
            Next
            ProjectRollup(2)
        Catch ex As Exception
            LogMessage("ImportProjectMiscCosts: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Checks journal rows: PostingDate and GLAccountNumber are required, filled dates must parse,
    ''' filled amounts must be numeric, and a row may carry a nonzero debit or a nonzero credit but
    ''' not both. Returns False when LineErrorCount is above zero or when an exception is logged.
    ''' </summary>
    Private Function ValidateJournalEntries() As Boolean
        Try
            u.ErrorClearAll()

            Dim oRow As DataRow
            Dim oRowCount As Long = 1
            For Each oRow In Data.Rows
                oRowCount = oRowCount + 1
                If mbRequireClasses Then Required(oRow, GetField(oRow, "ClassID"), " A Class ID is required")
                Required(oRow, GetField(oRow, "PostingDate"), " A Posting Date is required")
                ' Both amounts default to 0 and are filled only after ValidateNumber returns True,
                ' so a non-numeric cell is never converted here.
                Dim dDebitAmount As Double = 0
                Dim dCreditAmount As Double = 0
                ' The format check runs only when PostingDate is filled, so a blank gets only the
                ' Required message above.
                If Len(GetField(oRow, "PostingDate")) > 0 Then
                    ValidateDate(oRow, GetField(oRow, "PostingDate"), " The Posting Date is not a valid date format")
                End If
                ' EntryDate is optional and is only checked for format.
                If Len(GetField(oRow, "EntryDate")) > 0 Then
                    ValidateDate(oRow, GetField(oRow, "EntryDate"), " The Entry Date is not a valid date format")
                End If
                Required(oRow, GetField(oRow, "GLAccountNumber"), " A GL Account Number is required")
                If Len(GetField(oRow, "DebitAmount")) > 0 Then
                    If ValidateNumber(oRow, GetField(oRow, "DebitAmount"), " The Debit amount is not a valid number") Then
                        dDebitAmount = GetField(oRow, "DebitAmount")
                    End If
                End If
                If Len(GetField(oRow, "CreditAmount")) > 0 Then
                    If ValidateNumber(oRow, GetField(oRow, "CreditAmount"), " The Credit amount is not a valid number") Then
                        dCreditAmount = GetField(oRow, "CreditAmount")
                    End If
                End If
                ' Example: a debit of 100 with a credit of 0 or blank passes; a debit of 100 with
                ' a credit of 50 fails; both blank also passes this check.
                If (dDebitAmount <> 0) And (dCreditAmount <> 0) Then AppendError(oRow, "You can only specify either a debit or credit amount")

                ' Length limits per column, with oRowCount counting from 2 as in
                ' ValidateProjectMiscCost.
                ValidLength(oRow, oRowCount, "JournalNumber", 50)
                ValidLength(oRow, oRowCount, "GLAccountNumber", 100)
                ValidLength(oRow, oRowCount, "ClassID", 50)
                ValidLength(oRow, oRowCount, "Memo", 500)
                ValidLength(oRow, oRowCount, "GLCompanyID", 50)
                ValidLength(oRow, oRowCount, "ClientID", 50)
                ValidLength(oRow, oRowCount, "ProjectNumber", 50)
                ValidLength(oRow, oRowCount, "OfficeID", 50)
                ValidLength(oRow, oRowCount, "DepartmentName", 200)
            Next


            If LineErrorCount > 0 Then
                ValidateJournalEntries = False
            Else
                ValidateJournalEntries = True
            End If
        Catch ex As Exception
            LogMessage("ValidateJournalEntries: " & ex.Message)
            ValidateJournalEntries = False
        End Try
    End Function

    ''' <summary>
    ''' Imports journal entries as one header per run of consecutive rows that share JournalNumber
    ''' and PostingDate, adds a detail line for each row, and keeps each run in its own transaction.
    ''' Unlike ImportExpenseReports, this routine does not sort the rows, so a journal number whose
    ''' rows are split by other rows opens a second header. No project rollup is done here.
    ''' </summary>
    Private Sub ImportJournalEntries()
        Dim oRow As DataRow
        ' sPrevNumber and sPrevDate start empty, so the first row opens a header unless both its
        ' JournalNumber and its PostingDate are blank.
        Dim sPrevNumber As String = ""
        Dim sPrevDate As String = ""
        Dim oKey As Long = 0

        Try

            Dim bNewTransaction As Boolean

            Dim oRowCount As Long = 1
            For Each oRow In Data.Rows
                RaiseEvent MoveLine("Journal Entries", Data.Rows.Count, oRowCount)
                oRowCount = oRowCount + 1
                ' see if we have a new transaction
                bNewTransaction = False
                ' Example: rows J1 1/1, J1 1/1, J1 1/2, J2 1/2 open three headers, because a
                ' change in either JournalNumber or PostingDate starts a new one.
                If sPrevNumber <> GetField(oRow, "JournalNumber") Then
                    bNewTransaction = True
                Else
                    If sPrevDate <> GetField(oRow, "PostingDate") Then
                        bNewTransaction = True
                    End If
                End If

                If bNewTransaction Then

                    'Add existing transaction to be deleted if successfully imported
                    ' we do not have any transaction set up for this or committed transaction -- we need to commit existing before starting this one
                    If TranRows.Count > 0 Then
                        ' Same boundary rule as for expense reports: the previous run is committed
                        ' and queued in ToDelete only when it has rows and TranErrors is False;
                        ' otherwise it is rolled back.
                        If TranErrors = False Then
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

                    ' create a Journal entry
                    d.RemoveParameters()
                    d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
                    ' EntryDate is always today's date as a short date string; the row's EntryDate
                    ' column is only validated and is never sent.
                    d.AddParameter("@EntryDate", Today.ToShortDateString, 0, 0)
                    d.AddParameter("@PostingDate", u.DBValue(GetField(oRow, "PostingDate")), 0, 0)
                    d.AddParameter("@EnteredBy", mlUserKey, 0, 0)
                    d.AddParameter("@JournalNumber", u.DBValue(GetField(oRow, "JournalNumber")), 0, 0)
                    d.AddParameter("@GLCompanyID", u.DBValue(GetField(oRow, "GLCompanyID")), 0, 0)
                    d.AddParameter("@oIdentity", SqlDbType.Int, ParameterDirection.Output)

                    Try

                        d.ExecNonQuery("spImportJournalEntry")

                        ' Header codes -1 and -2 map to messages. Any negative value sets oKey to
                        ' 0, so every detail line of this run is skipped until the next boundary.
                        If d.ReturnValue < 0 Then
                            Select Case d.ReturnValue
                                Case -2
                                    AppendError(oRow, "The GL Company ID specified is not valid")
                                Case -1
                                    AppendError(oRow, "The journal number already exists")
                            End Select
                            oKey = 0
                        Else
                            ' Later rows of the run reuse this key for their detail lines.
                            oKey = d.GetParameterValue("@oIdentity")
                        End If

                    Catch ex As Exception
                        oKey = 0
                        AppendError(oRow, msSystemError & ex.Message)
                    End Try

                End If

                If oKey > 0 Then
                    ' add detail line
                    d.RemoveParameters()
                    d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
                    d.AddParameter("@JournalEntryKey", oKey, 0, 0)
                    d.AddParameter("@GLAccountNumber", u.DBValue(GetField(oRow, "GLAccountNumber")), 0, 0)
                    d.AddParameter("@ClassID", u.DBValue(GetField(oRow, "ClassID")), 0, 0)
                    d.AddParameter("@Memo", u.DBValue(GetField(oRow, "Memo")), 0, 0)
                    ' Debit and credit pass through OverrideBlank with 0 and are sent without an
                    ' explicit SqlDbType, unlike the money parameters in the other imports.
                    d.AddParameter("@DebitAmount", u.OverrideBlank(GetField(oRow, "DebitAmount"), 0, "", 2), 0, 0)
                    d.AddParameter("@CreditAmount", u.OverrideBlank(GetField(oRow, "CreditAmount"), 0, "", 2), 0, 0)
                    ' The row's ClientID column feeds the @CustomerID parameter.
                    d.AddParameter("@CustomerID", u.DBValue(GetField(oRow, "ClientID")), 0, 0)
                    d.AddParameter("@ProjectNumber", u.DBValue(GetField(oRow, "ProjectNumber")), 0, 0)
                    d.AddParameter("@OfficeID", u.DBValue(GetField(oRow, "OfficeID")), 0, 0)
                    d.AddParameter("@DepartmentName", u.DBValue(GetField(oRow, "DepartmentName")), 0, 0)

                    Try

                        d.ExecNonQuery("spImportJournalEntryDetail")

                        ' Detail codes -1 to -6 map to messages. oKey is kept, so the following
                        ' rows of the run still attempt their detail lines.
                        If d.ReturnValue < 0 Then
                            Select Case d.ReturnValue
                                Case -1
                                    AppendError(oRow, "The GL Account specified was not valid ")
                                Case -2
                                    AppendError(oRow, "The Class ID specified is not valid ")
                                Case -3
                                    AppendError(oRow, "The Client ID specified is not valid ")
                                Case -4
                                    AppendError(oRow, "The Project Number specified is not valid ")
                                Case -5
                                    AppendError(oRow, "The Office ID specified is not valid ")
                                Case -6
                                    AppendError(oRow, "The Department specified is not valid ")
                            End Select
                        End If
                    Catch ex As Exception
                        AppendError(oRow, msSystemError & ex.Message)
                    End Try

                End If

                ' This row's keys are stored for the next boundary test, whether or not the row
                ' imported.
                sPrevNumber = GetField(oRow, "JournalNumber")
                sPrevDate = GetField(oRow, "PostingDate")
                ' Rows with a recorded error stay out of TranRows and are not queued in ToDelete.
                If u.OverrideNull(oRow.Item("SystemErrors")).Length = 0 Then
                    TranRows.Add(oRow)
                End If
            Next

            ' see if there are any outstanding rows that need deletes
            If TranRows.Count > 0 And TranErrors = False Then
                ' The final run never meets a boundary inside the loop, so it is committed here if
                ' it has rows and TranErrors is False, and rolled back otherwise.
                ToDelete.AddRange(TranRows)
                d.CommitTransaction()
            Else
                d.RollbackTransaction()
            End If

        Catch ex As Exception
            ' An unexpected exception rolls back only the open run; runs committed earlier stay in
            ' the database and in ToDelete.
            d.RollbackTransaction()
            LogMessage("ImportJournalEntries: " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
