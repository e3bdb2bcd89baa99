' Validates imported rows and writes AP vouchers, and also validates vendor payment rows; every
' check is made against the rows of Data. ImportVouchers walks the rows in order and treats each
' run of adjacent rows that share a VendorID and InvoiceNumber as one invoice. At the first row of
' a run it closes the previous run's transaction, starts a new one, and calls spImportVoucher for
' the header. It then calls spImportVoucherDetail for every row of the run while the header key is
' positive. TranRows, TranErrors and ToDelete carry each run's state from one row to the next and
' past the end of the loop.
Imports System.Data.SqlClient

Namespace Support
Partial Public Class Import

#Region "AP Vouchers"

  ''' <summary>
  ''' Checks each row and records any problem against that row. Returns True only when
  ''' LineErrorCount is zero after the loop. If an exception is caught, the message is logged and
  ''' the function reaches its end without a Return, so it yields the Boolean default False.
  ''' </summary>
  Private Function ValidateVouchers() As Boolean

    Try
      u.ErrorClearAll()

      Dim dr As DataRow
      ' x starts at 1 and is incremented before each row is checked, so the first row is numbered
      ' 2 when passed to ValidLength.
      Dim x As Long = 1
      For Each dr In Data.Rows
        x += 1

        'Requires a vendor id field
        Required(dr, GetField(dr, "VendorID"), " A Vendor ID is required")

        'Requires an invoice number
        Required(dr, GetField(dr, "InvoiceNumber"), " An Invoice Number is required")

        'Requires an invoice date
        Required(dr, GetField(dr, "InvoiceDate"), " An Invoice Date is required")

        ' TaskID is required only when a project number is present and mbRequireTasks is set; a
        ' row with no project skips this rule.
        If Len(GetField(dr, "ProjectNumber")) > 0 Then
          If mbRequireTasks Then
            Required(dr, GetField(dr, "TaskID"), " A Task ID is required if a project is specified")
          End If
        End If

        If mbRequireClasses Then
          Required(dr, GetField(dr, "APClassID"), " A AP Class ID is required")
          Required(dr, GetField(dr, "ExpenseClassID"), " A ExpenseClass ID is required")
        End If

        ValidLength(dr, x, "GLCompanyID", 50)

        ' The format check runs only on a non-empty value, so a blank InvoiceDate gets only the
        ' Required error rather than a second format error.
        If Len(GetField(dr, "InvoiceDate")) > 0 Then
          ValidateDate(dr, GetField(dr, "InvoiceDate"), " The Invoice date is not a valid date format.")
        End If

        If Len(GetField(dr, "DateReceived")) > 0 Then
          ValidateDate(dr, GetField(dr, "DateReceived"), " The date received is not a valid date format.")
        End If

        If Len(GetField(dr, "TermsPercent")) > 0 Then
          ' The range check runs only when ValidateNumber returned True, so CInt never sees
          ' non-numeric text. Example: "150" passes as a number but fails the 0 to 100 check, and
          ' "-5" fails it too.
          If ValidateNumber(dr, GetField(dr, "TermsPercent"), " The terms percentage is not a valid number.") Then
            If CInt(GetField(dr, "TermsPercent")) < 0 Or CInt(GetField(dr, "TermsPercent")) > 100 Then
              AppendError(dr, "The terms percentage must be between 0 and 100")
            End If
          End If
        End If

        ' TermsDays and TermsNet have a lower bound of 0 and no upper bound.
        If Len(GetField(dr, "TermsDays")) > 0 Then
          If ValidateNumber(dr, GetField(dr, "TermsDays"), " The termsdays field is not a valid number.") Then
            If CInt(GetField(dr, "TermsDays")) < 0 Then
              AppendError(dr, "The terms days field must be between greater than or equal to 0")
            End If
          End If
        End If

        If Len(GetField(dr, "TermsNet")) > 0 Then
          If ValidateNumber(dr, GetField(dr, "TermsNet"), " The termsnet field is not a valid number.") Then
            If CInt(GetField(dr, "TermsNet")) < 0 Then
              AppendError(dr, "The terms net field must be between greater than or equal to 0")
            End If
          End If
        End If

        If Len(GetField(dr, "Quantity")) > 0 Then
          ValidateNumber(dr, GetField(dr, "Quantity"), " The quantity field is not a valid number.")
        End If

        If Len(GetField(dr, "UnitCost")) > 0 Then
          ValidateNumber(dr, GetField(dr, "UnitCost"), " The unit cost field is not a valid number.")
        End If

        ' Unlike the other numeric fields, TotalCost is mandatory: a blank value is an error, and
        ' a non-blank value must be numeric.
        If Len(GetField(dr, "TotalCost")) > 0 Then
          ValidateNumber(dr, GetField(dr, "TotalCost"), " The total cost field is not a valid number.")
        Else
          AppendError(dr, "The total cost is required")
        End If

        If Len(GetField(dr, "Markup")) > 0 Then
          ValidateNumber(dr, GetField(dr, "Markup"), " The markup field is not a valid number.")
        End If

        If Len(GetField(dr, "BillableAmount")) > 0 Then
          ValidateNumber(dr, GetField(dr, "BillableAmount"), " The billable amount field is not a valid number.")
        End If

      Next

      If LineErrorCount > 0 Then Return False Else Return True

    Catch ex As Exception
      LogMessage("ValidateVouchers: " & ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Writes vouchers one invoice at a time, each in its own transaction. A run's rows are committed
  ''' and added to ToDelete only if at least one row was collected and no header or detail call
  ''' reported an error; otherwise the whole invoice is rolled back. Rows of one invoice must be
  ''' adjacent, because a split invoice starts a second run and calls spImportVoucher again.
  ''' </summary>
  Private Sub ImportVouchers()

    Try

      Dim dr As DataRow
      Dim lHeaderKey As Integer = 0
      Dim lVoucherKey As Long = 0

      Dim sLastVendor As String = ""
      Dim sLastInvoice As String = ""

      '' added project roll up support
      ProjectRollupInit()

      Dim x As Long = 1
      For Each dr In Data.Rows
        ' The event fires before x is incremented, so it reports 1 for the first row and
        ' Data.Rows.Count for the last.
        RaiseEvent MoveLine("Vendor Invoices", Data.Rows.Count, x)

        x += 1

        'Create the header if not exist
          If sLastVendor <> GetField(dr, "VendorID") Or sLastInvoice <> GetField(dr, "InvoiceNumber") Then
            'Check the transaction rows
            If TranRows.Count > 0 Then
              If Not TranErrors Then
                'Add Tran Rows to Data for deletion if GenRef is created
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
            ' The new transaction starts before the header insert, so the header and all of its
            ' detail lines commit or roll back together.
            d.BeginTransaction()

            d.RemoveParameters()
            d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
            d.AddParameter("@UserKey", mlUserKey, 0, 0)
            d.AddParameter("@VendorID", u.DBValue(GetField(dr, "VendorID")), 0, 0)
            d.AddParameter("@InvoiceNumber", u.DBValue(GetField(dr, "InvoiceNumber")), 0, 0)
            d.AddParameter("@InvoiceDate", u.DBValue(GetField(dr, "InvoiceDate")), 0, 0)
            d.AddParameter("@DateReceived", u.DBValue(GetField(dr, "DateReceived")), 0, 0)
            d.AddParameter("@APAccountNumber", u.DBValue(GetField(dr, "APAccountNumber")), 0, 0)
            d.AddParameter("@ClassID", u.DBValue(GetField(dr, "APClassID")), 0, 0)
            d.AddParameter("@OfficeID", u.DBValue(GetField(dr, "APOfficeID")), 0, 0)
            d.AddParameter("@GLCompanyID", u.DBValue(GetField(dr, "GLCompanyID")), 0, 0)
            ' Blank terms fields are sent as 0 instead of a null.
            d.AddParameter("@TermsPercent", u.OverrideBlank(GetField(dr, "TermsPercent"), 0L, ""), 0, 0)
            d.AddParameter("@TermsDays", u.OverrideBlank(GetField(dr, "TermsDays"), 0L, ""), 0, 0)
            d.AddParameter("@TermsNet", u.OverrideBlank(GetField(dr, "TermsNet"), 0L, ""), 0, 0)
            d.AddParameter("@DueDate", u.DBValue(GetField(dr, "DueDate")), 0, 0)
            d.AddParameter("@Description", u.DBValue(GetField(dr, "Description")), 0, 0)
            d.AddParameter("@ApprovedBy", u.DBValue(GetField(dr, "ApprovedBy")), 0, 0)
            d.AddParameter("@SalesTaxID", u.DBValue(GetField(dr, "SalesTaxID")), 0, 0)
            d.AddParameter("@SalesTax2ID", u.DBValue(GetField(dr, "SalesTax2ID")), 0, 0)
            d.AddParameter("@OpeningTransaction", iGetYesNo(dr, "OpeningTransaction", 0), 0, 0)

            Try
              d.ExecNonQuery("spImportVoucher")

              ' A negative return is an error code that is mapped to a message below, and a
              ' positive return is the new voucher key. A return of 0 leaves lVoucherKey at 0 with
              ' no error, so the run's detail lines are skipped.
              If d.ReturnValue < 0 Then
                Select Case d.ReturnValue
                  Case -1
                    AppendError(dr, "The vendor ID is not valid")
                  Case -2
                    AppendError(dr, "The invoice number already exists for this vendor")
                  Case -3
                    AppendError(dr, "The AP Account number is not valid")
                  Case -4
                    AppendError(dr, "The AP Class ID is not valid")
                  Case -5
                    AppendError(dr, "The approver is not a valid user")
                  Case -6
                    AppendError(dr, "The sales tax ID is not a valid user")
                  Case -7
                    AppendError(dr, "The sales tax ID 2 is not a valid user")
                  Case -8
                    AppendError(dr, "The GLCompany ID is invalid or required")
                  Case -9
                    AppendError(dr, "The AP Office ID is invalid or required")
                End Select
                ' With the key at 0, every later row of the same invoice also skips its detail
                ' insert, because the header block does not run again until the vendor or invoice
                ' changes.
                lVoucherKey = 0
                TranErrors = True
              Else
                lVoucherKey = d.ReturnValue

              End If
            Catch ex As Exception
              ' This path appends an error but does not set TranErrors. Whether the run commits
              ' then depends on the other rows collected in TranRows.
              lVoucherKey = 0
              AppendError(dr, msSystemError & ex.Message)
            End Try

          End If

          ' Each row of a run, including the row that created the header, adds one detail line
          ' under the current voucher key.
          If lVoucherKey > 0 Then

            d.RemoveParameters()
            d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
            d.AddParameter("@VoucherKey", lVoucherKey, 0, 0)
            d.AddParameter("@ProjectNumber", u.DBValue(GetField(dr, "ProjectNumber")), 0, 0)
            d.AddParameter("@TaskID", u.DBValue(GetField(dr, "TaskID")), 0, 0)
            d.AddParameter("@LineDescription", u.DBValue(GetField(dr, "LineDescription")), 0, 0)
            d.AddParameter("@ItemID", u.DBValue(GetField(dr, "ItemID")), 0, 0)
            ' Blank numeric detail fields are sent as 0.0.
            d.AddParameter("@Quantity", u.OverrideBlank(GetField(dr, "Quantity"), 0.0, "", 2), 0, 0)
            d.AddParameter("@UnitCost", u.OverrideBlank(GetField(dr, "UnitCost"), 0.0, "", 2), 0, 0)
            d.AddParameter("@UnitDescription", u.DBValue(GetField(dr, "UnitDescription")), 0, 0)
            d.AddParameter("@TotalCost", u.OverrideBlank(GetField(dr, "TotalCost"), 0.0, "", 2), 0, 0)
            ' Billable defaults to 1 when not given, while Billed, WriteOff, Taxable and Taxable2
            ' default to 0.
            d.AddParameter("@Billable", GetYesNo(dr, "Billable", 1), 0, 0)
            d.AddParameter("@Markup", u.OverrideBlank(GetField(dr, "Markup"), 0.0, "", 2), 0, 0)
            d.AddParameter("@BillableAmount", u.OverrideBlank(GetField(dr, "BillableAmount"), 0.0, "", 2), 0, 0)
            d.AddParameter("@AmountBilled", u.OverrideBlank(GetField(dr, "AmountBilled"), 0.0, "", 2), 0, 0)
            d.AddParameter("@ExpenseAccountNumber", u.DBValue(GetField(dr, "ExpenseAccountNumber")), 0, 0)
            d.AddParameter("@ExpenseClassID", u.DBValue(GetField(dr, "ExpenseClassID")), 0, 0)
            d.AddParameter("@ExpenseOfficeID", u.DBValue(GetField(dr, "ExpenseOfficeID")), 0, 0)
            d.AddParameter("@Billed", GetYesNo(dr, "Billed", 0), 0, 0)
            d.AddParameter("@WriteOff", GetYesNo(dr, "WriteOff", 0), 0, 0)
            d.AddParameter("@Taxable", GetYesNo(dr, "Taxable", 0), 0, 0)
            d.AddParameter("@Taxable2", GetYesNo(dr, "Taxable2", 0), 0, 0)

            Try
              d.ExecNonQuery("spImportVoucherDetail")

              ' A negative return value is an error code from spImportVoucherDetail. The row's
              ' error text is set and the invoice is marked to roll back.
              If d.ReturnValue < 0 Then
                Select Case d.ReturnValue
                  Case -1
                    AppendError(dr, "The project number is not valid")
                  Case -2
                    AppendError(dr, "The Task ID is not valid")
                  Case -3
                    AppendError(dr, "The Task ID can not be blank if the project number is given")
                  Case -4
                    AppendError(dr, "The project number can not be blank if a Task ID is given")
                  Case -5
                    AppendError(dr, "The Item ID was not valid")
                  Case -6
                    AppendError(dr, "Expense Account number was not valid")
                  Case -7
                    AppendError(dr, "The Expense Class ID was not valid")
                  Case -8
                    AppendError(dr, "The selected project is closed or does not allow expenses to be added")
                  Case -9
                    AppendError(dr, "The Expense Office ID was not valid")
                End Select
                ' One failed detail line marks the whole invoice for rollback when the run is
                ' closed at the next header or after the loop.
                TranErrors = True

              End If

            Catch ex As Exception
              AppendError(dr, msSystemError & ex.Message)

            End Try
          End If

          ' The pair is saved even when the header failed, so the following rows of the same
          ' invoice are treated as part of the failed run.
          sLastVendor = GetField(dr, "VendorID")
          sLastInvoice = GetField(dr, "InvoiceNumber")

          ' Only rows whose SystemErrors value is empty join TranRows. These rows are the ones
          ' added to ToDelete if the run commits.
          If u.OverrideNull(dr("SystemErrors")).Length = 0 Then
            TranRows.Add(dr)
          End If
      Next

      ' The loop closes a run only when the next run starts, so the last invoice is committed or
      ' rolled back here under the same rule.
      If TranRows.Count > 0 And Not TranErrors Then
        'Add Tran Rows to Data for deletion if GenRef is created
        ToDelete.AddRange(TranRows)
        d.CommitTransaction()
      Else
        d.RollbackTransaction()
      End If

      ' This runs after the final commit or rollback and is skipped if an exception reaches the
      ' outer handler.
      ProjectRollup(4)

    Catch ex As Exception
      ' An unexpected exception rolls back whichever invoice is open, logs the message, and stops
      ' the remaining rows.
      d.RollbackTransaction()
      LogMessage("ImportVouchers: " & ex.Message)
    End Try


  End Sub

#End Region

#Region "Vendor Payments"

  ''' <summary>
  ''' Checks vendor payment rows in the same way as vouchers and applies the same LineErrorCount
  ''' return rule. The date and number validators get an empty message, and a fixed message is
  ''' appended when they return False.
  ''' </summary>
  Private Function ValidateVendorPayments() As Boolean

    Try
      u.ErrorClearAll()

      Dim dr As DataRow
      Dim x As Long = 1
      For Each dr In Data.Rows
        x += 1

        'Requires a vendor id field
        Required(dr, GetField(dr, "VendorID"), " A Vendor ID is required")

        'Requires an check date
        Required(dr, GetField(dr, "CheckDate"), " A Payment Date is required")

        Required(dr, GetField(dr, "CashAccountNumber"), " A Cash Account Number is required")

        If mbRequireClasses Then
          Required(dr, GetField(dr, "ClassID"), " A Class ID is required")
        End If

        ' The format check runs only on a non-empty CheckDate, so a blank date produces only the
        ' Required error.
        If Len(GetField(dr, "CheckDate")) > 0 Then
          If Not ValidateDate(dr, GetField(dr, "CheckDate"), "") Then
            AppendError(dr, "The Check Date is not valid")
          End If
        End If

        If Len(GetField(dr, "Quantity")) > 0 Then
          If Not ValidateNumber(dr, GetField(dr, "Quantity"), "") Then
            AppendError(dr, "The Quantity is not a valid number")
          End If
        End If

        If Len(GetField(dr, "UnitAmount")) > 0 Then
          If Not ValidateNumber(dr, GetField(dr, "UnitAmount"), "") Then
            AppendError(dr, "The Unit Amount is not a valid number")
          End If
        End If

        If Len(GetField(dr, "DiscountAmount")) > 0 Then
          If Not ValidateNumber(dr, GetField(dr, "DiscountAmount"), "") Then
            AppendError(dr, "The Discount Amount is not a valid number")
          End If
        End If

        If Len(GetField(dr, "PaymentAmount")) > 0 Then
          If Not ValidateNumber(dr, GetField(dr, "PaymentAmount"), "") Then
            AppendError(dr, "The Payment Amount is not a valid number")
          End If
        End If

        'vc_VendorID nvarchar (100) INPUT
        'vc_CashAccountNumber nvarchar (100) INPUT
        'vc_ClassID nvarchar (50) INPUT
        'vc_CheckNumber nvarchar (50) INPUT
        'vc_PayToName nvarchar (300) INPUT
        'vc_PayToAddress1 nvarchar (300) INPUT
        'vc_PayToAddress2 nvarchar (300) INPUT
        'vc_PayToAddress3 nvarchar (300) INPUT
        'vc_PayToAddress4 nvarchar (300) INPUT
        'vc_PayToAddress5 nvarchar (300) INPUT
        'vc_Memo nvarchar (500) INPUT
        'vc_ExpenseAccountNumber nvarchar (100) INPUT
        'vc_ExpenseClassID nvarchar (100) INPUT
        'vc_InvoiceNumber nvarchar (50) INPUT

        ValidLength(dr, x, "VendorID", 100)
        ' Each length check gets the row number x, the field name and the field's maximum length.
        ValidLength(dr, x, "CashAccountNumber", 100)
        ValidLength(dr, x, "ClassID", 50)
        ValidLength(dr, x, "CheckNumber", 50)
        ValidLength(dr, x, "PayToName", 300)
        ValidLength(dr, x, "PayToAddress1", 300)
        ValidLength(dr, x, "PayToAddress2", 300)
        ValidLength(dr, x, "PayToAddress3", 300)
        ValidLength(dr, x, "PayToAddress4", 300)
        ValidLength(dr, x, "PayToAddress5", 300)
        ValidLength(dr, x, "Memo", 500)
        ValidLength(dr, x, "ExpenseAccountNumber", 100)
        ValidLength(dr, x, "ExpenseClassID", 100)
        ValidLength(dr, x, "InvoiceNumber", 50)


      Next

      ' Any error recorded on any row makes the whole validation fail; on a caught exception the
      ' function returns False after logging.
      If LineErrorCount > 0 Then Return False Else Return True

    Catch ex As Exception
      LogMessage("ValidateVendorPayments: " & ex.Message)
    End Try

  End Function

  ' no multi line import code -- just single line
#End Region

End Class
End Namespace
