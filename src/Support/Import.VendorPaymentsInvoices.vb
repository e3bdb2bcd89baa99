' Imports spreadsheet-style rows from Data into the database through stored procedures, for vendor
' payments and for client invoices. Each import walks the rows in order and treats each run of
' adjacent rows that share a key as one group: a header row plus detail lines. Each group gets its
' own transaction on d. The earlier group is committed or rolled back just before the next one
' begins. Rows committed without a system error are added to ToDelete. ValidateInvoices checks
' invoice rows for required fields, formats and lengths, and reports failure through
' LineErrorCount.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.Mail

Namespace Support
Partial Public Class Import

#Region "Vendor Invoices"
	''' <summary>
	''' Inserts one payment header per run of adjacent rows sharing VendorID, CheckNumber and
	''' CheckDate, then one detail per row. Each header and its details share a single
	''' transaction, committed only when the group ended with no errors.
	''' </summary>
	Private Sub ImportVendorPayments()
		Dim dr As DataRow
		Dim sVendorID As String
		Dim sCheckNumber As String
		Dim sPaymentDate As String
		' Identity of the current payment header. A value of 0 means the group has no usable
		' header, so its detail rows are skipped.
		Dim lPaymentKey As Long
		Dim iCount As Long

		Try
			' The previous-key fields start empty, so the first row differs from them unless its
			' three key fields are themselves empty.
			sVendorID = ""
			sCheckNumber = ""
			sPaymentDate = ""
			lPaymentKey = 0
			' Progress starts at 1 and goes up after each event, so MoveLine reports the row now
			' being handled as a 1-based position out of Data.Rows.Count.
			iCount = 1

			For Each dr In Data.Rows
				RaiseEvent MoveLine("Vendor Payments", Data.Rows.Count, iCount)
				iCount += 1

				' Grouping is by adjacency only. If rows for the same vendor, check and date are
				' split by another payment in the file, each run gets its own header and
				' transaction.
				If sVendorID <> GetField(dr, "VendorID") Or sCheckNumber <> GetField(dr, "CheckNumber") Or sPaymentDate <> GetField(dr, "CheckDate") Then
					' Closes the previous group before opening a new one. The transaction is
					' committed only when it collected error-free rows and TranErrors is clear.
					' Otherwise it is rolled back.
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
					' Resets the per-group state so errors and rows from the finished group do not
					' carry into the next transaction.
					TranRows.Clear()
					TranErrors = False

					d.BeginTransaction()

					' The header parameters come from the first row of the group only. Differing
					' header values on later rows of the same group are ignored.
					d.RemoveParameters()
					d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
					d.AddParameter("@CashAccountNumber", u.DBValue(GetField(dr, "CashAccountNumber")), 0, 0)
					d.AddParameter("@PaymentDate", u.DBValue(GetField(dr, "CheckDate")), 0, 0)
					d.AddParameter("@CheckNumber", u.DBValue(GetField(dr, "CheckNumber")), 0, 0)
					d.AddParameter("@VendorID", u.DBValue(GetField(dr, "VendorID")), 0, 0)
					d.AddParameter("@PayToName", u.DBValue(GetField(dr, "PayToName")), 0, 0)
					d.AddParameter("@PayToAddress1", u.DBValue(GetField(dr, "PayToAddress1")), 0, 0)
					d.AddParameter("@PayToAddress2", u.DBValue(GetField(dr, "PayToAddress2")), 0, 0)
					d.AddParameter("@PayToAddress3", u.DBValue(GetField(dr, "PayToAddress3")), 0, 0)
					d.AddParameter("@PayToAddress4", u.DBValue(GetField(dr, "PayToAddress4")), 0, 0)
					d.AddParameter("@PayToAddress5", u.DBValue(GetField(dr, "PayToAddress5")), 0, 0)
					d.AddParameter("@Memo", u.DBValue(GetField(dr, "Memo")), 0, 0)
					d.AddParameter("@ClassID", u.DBValue(GetField(dr, "ClassID")), 0, 0)
					d.AddParameter("@OpeningTransaction", iGetYesNo(dr, "OpeningTransaction", 0), 0, 0)

					d.AddIdentity("@oIdentity")
					Try
						d.ExecNonQuery("spImportPayment")
						' Negative return codes are turned into row messages. A negative code not
						' listed below adds no message, but it still sets the key to 0, so the
						' group's lines are skipped.
						If d.ReturnValue < 0 Then
							Select Case d.ReturnValue
								Case -1
									AppendError(dr, "The vendor ID is not valid")
								Case -2
									AppendError(dr, "The cash account number is not valid")
								Case -3
									AppendError(dr, "The check number already exists")
								Case -4
									AppendError(dr, "A pay to name was not supplied or could not be found")
								Case -5
									AppendError(dr, "The invoice on this line has not been approved")
								Case -6
									AppendError(dr, "The Class ID " & GetField(dr, "ClassID") & " is invalid")
							End Select
							lPaymentKey = 0
						Else
							' The new payment key comes from the identity output registered by
							' AddIdentity. Every following row with the same key attaches its
							' detail to this header.
							lPaymentKey = CLng(d.GetParameterValue("@oIdentity"))
						End If
					Catch ex As Exception
						' An exception from the header call is recorded on the row instead of
						' stopping the loop. The group simply has no header to attach details to.
						lPaymentKey = 0
						AppendError(dr, msSystemError & ex.Message)
					End Try
				End If

				' Runs for the header row itself and for every later row in its group, so each
				' row, the first included, adds one detail line.
				If lPaymentKey > 0 Then
					d.RemoveParameters()
					d.AddParameter("@PaymentKey", lPaymentKey, 0, 0)
					d.AddParameter("@ExpenseAccountNumber", u.DBValue(GetField(dr, "ExpenseAccountNumber")), 0, 0)
					d.AddParameter("@ClassID", u.DBValue(GetField(dr, "ClassID")), 0, 0)
					d.AddParameter("@InvoiceNumber", u.DBValue(GetField(dr, "InvoiceNumber")), 0, 0)
					d.AddParameter("@Description", u.DBValue(GetField(dr, "Description")), 0, 0)
					d.AddParameter("@Quantity", u.OverrideBlank(GetField(dr, "Quantity"), 0.0, "", 2), 0, 0)
					d.AddParameter("@UnitAmount", u.OverrideBlank(GetField(dr, "UnitAmount"), 0.0, "", 2), 0, 0)
					d.AddParameter("@DiscAmount", u.OverrideBlank(GetField(dr, "DiscountAmount"), 0.0, "", 2), 0, 0)
					' PaymentAmount goes in as @Amount. DiscountAmount is passed separately as
					' @DiscAmount.
					d.AddParameter("@Amount", u.OverrideBlank(GetField(dr, "PaymentAmount"), 0.0, "", 2), 0, 0)

					Try
						d.ExecNonQuery("spImportPaymentDetail")
						If d.ReturnValue < 0 Then
							Select Case d.ReturnValue
								Case -1
									AppendError(dr, "You can not overapply a payment to an invoice")
								Case -2
									AppendError(dr, "The Invoice was not found")
								Case -3
									AppendError(dr, "The expense account number was not found")
								Case -4
									AppendError(dr, "The class ID was not found")
								Case -5
									AppendError(dr, "The vendor invoice specified is not approved")
							End Select
						End If
					Catch ex As Exception
						AppendError(dr, msSystemError & ex.Message)
					End Try
				End If

				' Remembers this row's key so the next row can tell whether it starts a new
				' payment.
				sVendorID = GetField(dr, "VendorID")
				sCheckNumber = GetField(dr, "CheckNumber")
				sPaymentDate = GetField(dr, "CheckDate")

				' Only rows whose SystemErrors text is still empty join the group's row list. A
				' row with a message is never put into ToDelete, even if its group is committed.
				If u.OverrideNull(dr.Item("SystemErrors")).Length = 0 Then
					TranRows.Add(dr)
				End If

			Next

			' Closes the last group, which the loop never closes because no later row triggers the
			' key change.
			If TranRows.Count > 0 And Not TranErrors Then
				ToDelete.AddRange(TranRows)
				d.CommitTransaction()
			Else
				d.RollbackTransaction()
			End If

		Catch ex As Exception
			' An unexpected error ends the whole import. It rolls back only the group still open;
			' groups committed earlier stay committed.
			d.RollbackTransaction()
			LogMessage("ImportVendorPayments: " & ex.Message)
		End Try
	End Sub

#End Region

#Region "Client Invoices"

	''' <summary>
	''' Checks each invoice row and appends messages to the row instead of stopping. The result is
	''' False when LineErrorCount is above zero. If an exception is caught, the function also ends
	''' with False, the default Boolean value.
	''' </summary>
	Private Function ValidateInvoices() As Boolean
		Dim dr As DataRow
		Dim iLine As Long

		Try
			u.ErrorClearAll()
			iLine = 1
			For Each dr In Data.Rows
				iLine += 1

				Required(dr, GetField(dr, "ClientID"), " A Client ID is required")
				Required(dr, GetField(dr, "InvoiceNumber"), " An Invoice Number is required")
				Required(dr, GetField(dr, "InvoiceDate"), " An Invoice Date is required")
				Required(dr, GetField(dr, "DueDate"), " A Due Date is required")
				Required(dr, GetField(dr, "ApprovedByUserID"), " An Approving System ID is required")
				Required(dr, GetField(dr, "LineSubject"), " A subject for the line item is required")

				' Class IDs are required only when mbRequireClasses is set. Otherwise a blank
				' class is allowed through.
				If mbRequireClasses Then
					Required(dr, GetField(dr, "ClassID"), " A Class ID is required")
					Required(dr, GetField(dr, "SalesClassID"), " A Sales Class ID is required")
				End If

				' The format checks run only on non-blank values. Blank values are covered by
				' Required where a value is mandatory.
				If Len(GetField(dr, "AdvanceBillAmount")) > 0 Then
					If Not ValidateNumber(dr, GetField(dr, "AdvanceBillAmount"), "") Then
						AppendError(dr, "The Advance Billing amount is not numeric")
					End If
				End If

				If Len(GetField(dr, "WriteOffAmount")) > 0 Then
					If Not ValidateNumber(dr, GetField(dr, "WriteOffAmount"), "") Then
						AppendError(dr, "The Write Off Amount is not numeric")
					End If
				End If

				If Len(GetField(dr, "InvoiceDate")) > 0 Then
					If Not ValidateDate(dr, GetField(dr, "InvoiceDate"), "") Then
						AppendError(dr, "The Invoice Date is not valid")
					End If
				End If

				If Len(GetField(dr, "DueDate")) > 0 Then
					If Not ValidateDate(dr, GetField(dr, "DueDate"), "") Then
						AppendError(dr, "The Due Date is not valid")
					End If
				End If

				If Len(GetField(dr, "ApprovedDate")) > 0 Then
					If Not ValidateDate(dr, GetField(dr, "ApprovedDate"), "") Then
						AppendError(dr, "The Approved Date is not valid")
					End If
				End If

				' An advance billing may not also carry an advance bill amount. For example,
				' AdvanceBill set to yes with an AdvanceBillAmount of 50 is rejected, while an
				' amount of 0 or blank passes.
				If GetYesNo(dr, "AdvanceBill", 0) = 1 Then
					If u.OverrideBlank(GetField(dr, "AdvanceBillAmount"), 0.0, "", 2) > 0 Then
						AppendError(dr, "You can not apply an advance bill amount to an advance billing")
					End If
				End If

				' ValidLength gets the maximum length for each column. These appear to match the
				' sizes of the values later passed to spImportInvoices and spImportInvoiceLine.
				ValidLength(dr, iLine, "ClientID", 50)
				ValidLength(dr, iLine, "InvoiceNumber", 100)
				ValidLength(dr, iLine, "TermsDescription", 100)
				ValidLength(dr, iLine, "ARAccountNumber", 100)
				ValidLength(dr, iLine, "ClassID", 50)
				ValidLength(dr, iLine, "HeaderComment", 500)
				ValidLength(dr, iLine, "SalesTaxID", 100)
				ValidLength(dr, iLine, "ApprovedByUserID", 100)
				ValidLength(dr, iLine, "ApprovalComments", 500)
				ValidLength(dr, iLine, "UserDefined1", 250)
				ValidLength(dr, iLine, "UserDefined2", 250)
				ValidLength(dr, iLine, "UserDefined3", 250)
				ValidLength(dr, iLine, "UserDefined4", 250)
				ValidLength(dr, iLine, "UserDefined5", 250)
				ValidLength(dr, iLine, "UserDefined6", 250)
				ValidLength(dr, iLine, "UserDefined7", 250)
				ValidLength(dr, iLine, "UserDefined8", 250)
				ValidLength(dr, iLine, "UserDefined9", 250)
				ValidLength(dr, iLine, "UserDefined10", 250)
				ValidLength(dr, iLine, "GLCompanyID", 50)
				If Len(GetField(dr, "Quantity")) > 0 Then
					If Not IsNumeric(GetField(dr, "Quantity")) Then
						AppendError(dr, "The Quantity is not numeric")
					End If
				End If
				If Len(GetField(dr, "UnitAmount")) > 0 Then
					If Not IsNumeric(GetField(dr, "UnitAmount")) Then
						AppendError(dr, "The Unit Amount is not numeric")
					End If
				End If
				If Len(GetField(dr, "TotalAmount")) > 0 Then
					If Not IsNumeric(GetField(dr, "TotalAmount")) Then
						AppendError(dr, "The Total Amount is not numeric")
					End If
				End If
				ValidLength(dr, iLine, "ProjectNumber", 50)
				ValidLength(dr, iLine, "TaskID", 50)
				ValidLength(dr, iLine, "LineSubject", 100)
				ValidLength(dr, iLine, "LineDescription", 500)
				ValidLength(dr, iLine, "SalesAccountNumber", 100)
				ValidLength(dr, iLine, "SalesClassID", 50)
				ValidLength(dr, iLine, "BillingItemID", 200)
				ValidLength(dr, iLine, "TemplateName", 200)
			Next

			If LineErrorCount > 0 Then
				Return False
			Else
				Return True
			End If
		Catch ex As Exception
			LogMessage("ValidateInvoices: " & ex.Message)
		End Try

	End Function


	''' <summary>
	''' Imports client invoices grouped by adjacent InvoiceNumber. Each group makes one
	''' spImportInvoices header from its first row, then one spImportInvoiceLine per row that has a
	''' LineSubject. Before the group's transaction is closed, sptInvoiceRecalcAmounts is called on
	''' the header.
	''' </summary>
	Private Sub ImportInvoices()
		Dim dr As DataRow
		Dim sInvoiceNumber As String
		Dim lInvoiceKey As Long
		Dim sCurrentNumber As String
		Dim iCount As Long

		Try
			lInvoiceKey = 0
			sCurrentNumber = ""
			iCount = 1

			For Each dr In Data.Rows
				RaiseEvent MoveLine("Client Invoices", Data.Rows.Count, iCount)
				iCount += 1
				sInvoiceNumber = CStr(u.DBValue(GetField(dr, "InvoiceNumber")))
				' Grouping is by adjacent invoice number only. Rows of one invoice must be next to
				' each other, or a second header with the same number is attempted, which the
				' procedure can refuse with -2.
				If sCurrentNumber <> sInvoiceNumber Then
					' Totals for the finished invoice are recalculated inside its still-open
					' transaction, so they are committed or rolled back with it. This call is
					' outside the inner Try, so a failure here goes to the outer handler and ends
					' the import.
					If lInvoiceKey > 0 Then
						'  Now update the totals
						d.RemoveParameters()
						d.AddParameter("@InvoiceKey", lInvoiceKey, 0, 0)
						d.ExecNonQuery("sptInvoiceRecalcAmounts")
					End If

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
					TranRows.Clear()
					TranErrors = False

					d.BeginTransaction()

					d.RemoveParameters()
					d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
					d.AddParameter("@CustomerID", u.DBValue(GetField(dr, "ClientID")), 0, 0)
					d.AddParameter("@ContactName", u.DBValue(GetField(dr, "ContactName")), 0, 0)
					d.AddParameter("@AdvanceBill", GetYesNo(dr, "AdvanceBill", 0), 0, 0)
					d.AddParameter("@InvoiceNumber", u.DBValue(GetField(dr, "InvoiceNumber")), 0, 0)
					d.AddParameter("@InvoiceDate", u.DBValue(GetField(dr, "InvoiceDate")), 0, 0)
					d.AddParameter("@DueDate", u.DBValue(GetField(dr, "DueDate")), 0, 0)
					d.AddParameter("@TermsDescription", u.DBValue(GetField(dr, "TermsDescription")), 0, 0)
					d.AddParameter("@ARAccountNumber", u.DBValue(GetField(dr, "ARAccountNumber")), 0, 0)
					d.AddParameter("@ClassID", u.DBValue(GetField(dr, "ClassID")), 0, 0)
					d.AddParameter("@OfficeID", u.DBValue(GetField(dr, "OfficeID")), 0, 0)
					d.AddParameter("@GLCompanyID", u.DBValue(GetField(dr, "GLCompanyID")), 0, 0)
					' AdvanceBillAmount is sent as @RetainerAmount, which is the field
					' ValidateInvoices checks against the AdvanceBill flag.
					d.AddParameter("@RetainerAmount", u.OverrideBlank(GetField(dr, "AdvanceBillAmount"), 0.0, "", 2), 0, 0)
					d.AddParameter("@WriteoffAmount", u.OverrideBlank(GetField(dr, "WriteoffAmount"), 0.0, "", 2), 0, 0)
					d.AddParameter("@HeaderComment", u.DBValue(GetField(dr, "HeaderComment")), 0, 0)
					d.AddParameter("@SalesTaxID", u.DBValue(GetField(dr, "SalesTaxID")), 0, 0)
					d.AddParameter("@ApprovedDate", u.DBValue(GetField(dr, "ApprovedDate")), 0, 0)
					d.AddParameter("@ApprovedByUserID", u.DBValue(GetField(dr, "ApprovedByUserID")), 0, 0)
					d.AddParameter("@ApprovalComments", u.DBValue(GetField(dr, "ApprovalComments")), 0, 0)
					d.AddParameter("@UserDefined1", u.DBValue(GetField(dr, "UserDefined1")), 0, 0)
					d.AddParameter("@UserDefined2", u.DBValue(GetField(dr, "UserDefined2")), 0, 0)
					d.AddParameter("@UserDefined3", u.DBValue(GetField(dr, "UserDefined3")), 0, 0)
					d.AddParameter("@UserDefined4", u.DBValue(GetField(dr, "UserDefined4")), 0, 0)
					d.AddParameter("@UserDefined5", u.DBValue(GetField(dr, "UserDefined5")), 0, 0)
					d.AddParameter("@UserDefined6", u.DBValue(GetField(dr, "UserDefined6")), 0, 0)
					d.AddParameter("@UserDefined7", u.DBValue(GetField(dr, "UserDefined7")), 0, 0)
					d.AddParameter("@UserDefined8", u.DBValue(GetField(dr, "UserDefined8")), 0, 0)
					d.AddParameter("@UserDefined9", u.DBValue(GetField(dr, "UserDefined9")), 0, 0)
					d.AddParameter("@UserDefined10", u.DBValue(GetField(dr, "UserDefined10")), 0, 0)
					d.AddParameter("@UserKey", mlUserKey, 0, 0)
					d.AddParameter("@TemplateName", u.DBValue(GetField(dr, "TemplateName")), 0, 0)
					d.AddParameter("@OpeningTransaction", iGetYesNo(dr, "OpeningTransaction", 0), 0, 0)

					' The output parameter is read into lInvoiceKey after a non-negative return.
					' It then ties every following line of the group to this header.
					d.AddParameter("@oIdentity", SqlDbType.Int, ParameterDirection.Output)
					Try
						d.ExecNonQuery("spImportInvoices")
						If d.ReturnValue < 0 Then
							Select Case d.ReturnValue
								Case -1
									AppendError(dr, "The Client ID is invalid")
								Case -2
									AppendError(dr, "The invoice number already exists")
								Case -3
									AppendError(dr, "The Terms description is not found")
								Case -4
									AppendError(dr, "The AR Account number is invalid")
								Case -5
									AppendError(dr, "The AR Class ID is invalid")
								Case -6
									AppendError(dr, "The Sales Tax ID is invalid")
								Case -7
									AppendError(dr, "The ID of the approver is invalid")
								Case -8
									AppendError(dr, "The Template Name is invalid")
								Case -9
									AppendError(dr, "The GLCompany ID is invalid or required")
								Case -10
									AppendError(dr, "The AR Office ID is invalid")
							End Select
							' A failed header sets the key to 0. The lines of its group are then
							' skipped without messages of their own.
							lInvoiceKey = 0
						Else
							lInvoiceKey = CLng(d.GetParameterValue("@oIdentity"))
						End If
					Catch ex As Exception
						lInvoiceKey = 0
						AppendError(dr, msSystemError & ex.Message)
					End Try
				End If

				If lInvoiceKey > 0 Then
					' A row with a blank LineSubject adds no line. This lets a header be imported
					' without line items.
					If GetField(dr, "LineSubject").Length > 0 Then
						d.RemoveParameters()
						d.AddParameter("@InvoiceKey", lInvoiceKey, 0, 0)
						d.AddParameter("@ProjectNumber", u.DBValue(GetField(dr, "ProjectNumber")), 0, 0)
						d.AddParameter("@TaskID", u.DBValue(GetField(dr, "TaskID")), 0, 0)
						d.AddParameter("@LineSubject", u.DBValue(GetField(dr, "LineSubject")), 0, 0)
						d.AddParameter("@LineDescription", u.DBValue(GetField(dr, "LineDescription")), 0, 0)
						d.AddParameter("@Quantity", u.OverrideBlank(GetField(dr, "Quantity"), 0.0, "", 2), 0, 0)
						d.AddParameter("@UnitAmount", u.OverrideBlank(GetField(dr, "UnitAmount"), 0.0, "", 2), 0, 0)
						d.AddParameter("@TotalAmount", u.OverrideBlank(GetField(dr, "TotalAmount"), 0.0, "", 2), 0, 0)
						d.AddParameter("@SalesAccountNumber", u.DBValue(GetField(dr, "SalesAccountNumber")), 0, 0)
						d.AddParameter("@ClassID", u.DBValue(GetField(dr, "SalesClassID")), 0, 0)
						d.AddParameter("@OfficeID", u.DBValue(GetField(dr, "SalesOfficeID")), 0, 0)
						d.AddParameter("@Taxable", GetYesNo(dr, "Taxable", 0), 0, 0)
						d.AddParameter("@WorkTypeID", u.DBValue(GetField(dr, "BillingItemID")), 0, 0)

						Try
							d.ExecNonQuery("spImportInvoiceLine")
							' Only the listed negative codes add a message. Zero or positive
							' results, and any other code, add nothing.
							Select Case d.ReturnValue
								Case -1
									AppendError(dr, "The Project Number is invalid")
								Case -2
									AppendError(dr, "The Task ID is invalid")
								Case -3
									AppendError(dr, "The Sales Account Number is invalid")
								Case -4
									AppendError(dr, "The Sales Class ID is invalid")
								Case -5
									AppendError(dr, "The Billing Item ID is invalid")
								Case -6
									AppendError(dr, "The Client on the Project does not match the client on the invoice")
								Case -7
									AppendError(dr, "The Sales Office ID is invalid")
							End Select
						Catch ex As Exception
							AppendError(dr, msSystemError & ex.Message)
						End Try
					End If
				End If

				' Updated after every row, so the comparison on the next row is always against the
				' row just before it.
				sCurrentNumber = sInvoiceNumber

				' Rows with error text stay out of TranRows, so they are never added to ToDelete.
				If u.OverrideNull(dr.Item("SystemErrors")).Length = 0 Then
					TranRows.Add(dr)
				End If

			Next

			' The last invoice is recalculated before the final commit or rollback, like the
			' earlier invoices.
			If lInvoiceKey > 0 Then
				'  Now update the totals
				d.RemoveParameters()
				d.AddParameter("@InvoiceKey", lInvoiceKey, 0, 0)
				d.ExecNonQuery("sptInvoiceRecalcAmounts")
			End If

			If TranRows.Count > 0 And Not TranErrors Then
				ToDelete.AddRange(TranRows)
				d.CommitTransaction()
			Else
				d.RollbackTransaction()
			End If


			dr = Nothing

		Catch ex As Exception
			' Rolls back only the group still open. Invoices committed earlier, with their
			' recalculated totals, remain in place.
			d.RollbackTransaction()
			LogMessage("ImportInvoices: " & ex.Message)
		End Try

	End Sub

#End Region

End Class
End Namespace
