' Imports spreadsheet-style rows from Data as project change orders or purchase orders, and checks
' purchase order rows before they are imported. Both import routines treat consecutive rows that
' share a header key as one group. When the key changes, the previous group is committed or rolled
' back, a new transaction begins, and a header procedure returns an identity key. The following
' rows of that group attach detail lines to that key. TranRows, TranErrors and ToDelete carry the
' group's state between rows, and grouping only compares each row with the one before it, so rows
' for one header must be contiguous.
Imports System.Web
Imports DDay.iCal
Imports WelneLio.Constants
Imports System.Data.SqlClient
Imports com.TheSilentGroup.Fluorine
Imports PreMailer.Net
Imports nsoftware.InEBank

Namespace Support
Partial Public Class Import

#Region "Variables"

	' Added to abort a transaction set when an error occurs

#End Region

#Region "Subs"

#Region "Import Project Change Orders"

	''' <summary>
	''' Groups rows by project number plus change order number. For example, rows (P1,CO1),
	''' (P1,CO1), (P1,CO2) create two headers, the first with two detail lines. If CO1 appears again
	''' after CO2, a second header call is made for it.
	''' </summary>
	Private Sub ImportProjectChangeOrders()

		Dim dr As DataRow
		' Zero means there is no usable current header. While it is zero, both the detail insert
		' and the budget update are skipped.
		Dim lChangeOrderKey As Int64 = 0
		Dim lProjectKey As Int64
		Dim sChangeOrderNumber As String = ""
		Dim sOriginalChangeOrderNumber As String = ""
		Dim sProjectNumber As String = ""
		Dim sOriginalProjectNumber As String = ""
		Dim lCount As Int64 = 1

		For Each dr In Data.Rows

			' lCount starts at 1, so the first event reports row 1 of Data.Rows.Count.
			RaiseEvent MoveLine("Project Change Orders", Data.Rows.Count, lCount)
			lCount += 1

			'* Make sure keys with "0" are treated as the same
			sChangeOrderNumber = u.OverrideBlank(GetField(dr, "ChangeOrderNumber"), "0")
			sProjectNumber = u.OverrideBlank(GetField(dr, "ProjectNumber"), "0")

			' Both originals start as empty strings, so the first row opens a group unless both
			' keys are empty. Or here is not short-circuit, but both sides are plain string
			' comparisons.
			If sProjectNumber <> sOriginalProjectNumber Or sOriginalChangeOrderNumber <> sChangeOrderNumber Then
				' Closes out the previous change order by running the budget update. This happens
				' only if that header was inserted successfully.
				If lChangeOrderKey > 0 Then
					d.RemoveParameters()
					d.AddParameter("@ChangeOrderKey", lChangeOrderKey)
					d.ExecNonQuery("spImportChangeOrderUpdateBudget")
				End If

				' The previous group is committed only if it gathered at least one error-free row
				' and TranErrors is not set; otherwise it is rolled back. On the first row there
				' is no earlier group, but RollbackTransaction is still called before
				' BeginTransaction.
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

				' Resetting before BeginTransaction makes each header and its detail rows their
				' own unit of commit or rollback.
				TranRows.Clear()

				TranErrors = False

				d.BeginTransaction()

				sOriginalChangeOrderNumber = sChangeOrderNumber
				sOriginalProjectNumber = sProjectNumber

				' Parameters are cleared before every procedure call because the same parameter
				' list is reused across procedures, and leftovers would be sent with the next
				' call.
				d.RemoveParameters()
				d.AddParameter("@CompanyKey", mlCompanyKey)
				d.AddParameter("@ProjectNumber", u.DBValue(GetField(dr, "ProjectNumber")))
				d.AddParameter("@ChangeOrderDate", u.DBValue(GetField(dr, "ChangeOrderDate")))
				d.AddParameter("@Subject", u.DBValue(GetField(dr, "Subject")))
				d.AddParameter("@Description", u.DBValue(GetField(dr, "Description")))
				d.AddParameter("@ApprovedByUserID", u.DBValue(GetField(dr, "ApprovedByUserID")))
				' The alternative value is today's date with the time dropped, because
				' ToShortDateString followed by CDate leaves midnight.
				d.AddParameter("@DateCreated", u.OverrideBlank(GetField(dr, "DateCreated"), CDate(Today.ToShortDateString), ""))
				d.AddParameter("@CreatedByUserID", u.DBValue(GetField(dr, "CreatedByUserID")))
				d.AddParameter("@DateApproved", u.DBValue(GetField(dr, "DateApproved")))
				d.AddParameter("@Approved", GetYesNo(dr, "Approved", 0))
				d.AddParameter("@UserKey", mlUserKey)
				' Both output parameters are read only when the return value is not negative.
				d.AddParameter("@oIdentity", SqlDbType.Int, ParameterDirection.Output)
				d.AddParameter("@ProjectKey", SqlDbType.Int, ParameterDirection.Output)

				d.ExecNonQuery("spImportChangeOrders")

				' Return -1 reports an invalid project and -2 a duplicate change order. Any other
				' negative value zeroes the key without a message, so every detail row of this
				' group is skipped.
				If d.ReturnValue < 0 Then

					Select Case d.ReturnValue
						Case -1
							AppendError(dr, "The Project Number " & GetField(dr, "ProjectNumber") & " is invalid")

						Case -2
							AppendError(dr, "The Change Order Number " & GetField(dr, "ChangeOrderNumber") & " already exists")

					End Select

					lChangeOrderKey = 0
				Else

					' These keys are used by the detail inserts of every following row in the same
					' group.
					lChangeOrderKey = d.GetParameterValue("@oIdentity")
					lProjectKey = d.GetParameterValue("@ProjectKey")

				End If

			End If

			'* Import the detail lines

			If lChangeOrderKey > 0 And Len(GetField(dr, "TaskID")) > 0 Then

				' A detail line is written only when the header succeeded and TaskID is non-blank,
				' so a header row with a blank TaskID adds no line. And is not short-circuit, so
				' GetField is evaluated even when the key is zero.
				d.RemoveParameters()
				d.AddParameter("@ChangeOrderKey", lChangeOrderKey)
				d.AddParameter("@ProjectKey", lProjectKey)
				d.AddParameter("@TaskID", u.DBValue(GetField(dr, "TaskID")))
				d.AddParameter("@Subject", u.DBValue(GetField(dr, "LineSubject")))
				d.AddParameter("@Description", u.DBValue(GetField(dr, "LineDescription")))
				' Each blank numeric column is given 0 with DataType.Number, so a detail row can
				' omit any amount.
				d.AddParameter("@Hours", u.OverrideBlank(GetField(dr, "Hours"), 0, "", DataType.Number))
				d.AddParameter("@Rate", u.OverrideBlank(GetField(dr, "Rate"), 0, "", DataType.Number))
				d.AddParameter("@EstLabor", u.OverrideBlank(GetField(dr, "EstLabor"), 0, "", DataType.Number))
				d.AddParameter("@BudgetExpenses", u.OverrideBlank(GetField(dr, "BudgetExpenses"), 0, "", DataType.Number))
				d.AddParameter("@Markup", u.OverrideBlank(GetField(dr, "Markup"), 0, "", DataType.Number))
				d.AddParameter("@EstExpenses", u.OverrideBlank(GetField(dr, "EstExpenses"), 0, "", DataType.Number))

				d.ExecNonQuery("spImportChangeOrderDetail")

				' Only -1 is turned into a message; any other result from the detail procedure is
				' ignored here.
				If d.ReturnValue = -1 Then
					AppendError(dr, "The Task ID " & GetField(dr, "TaskID") & " is invalid")
				End If
			End If

			' Rows that carry SystemErrors are kept out of TranRows, so they never reach ToDelete
			' even if the group commits. TranErrors is not set anywhere in these routines.
			If u.OverrideNull(dr("SystemErrors")).Length = 0 Then TranRows.Add(dr)

		Next

		' The last group never sees a key change, so its budget update and commit or rollback must
		' be repeated after the loop.
		If lChangeOrderKey > 0 Then
			d.RemoveParameters()
			d.AddParameter("@ChangeOrderKey", lChangeOrderKey)
			d.ExecNonQuery("spImportChangeOrderUpdateBudget")
		End If

		' This uses the same test as the nested check above: the group must have at least one
		' clean row and no TranErrors.
		If TranRows.Count > 0 And Not TranErrors Then
			ToDelete.AddRange(TranRows)
			d.CommitTransaction()
		Else
			d.RollbackTransaction()
		End If

		dr = Nothing

	End Sub

#End Region

#Region "Import Payables"


	''' <summary>
	''' Validates every row and returns True only when LineErrorCount is zero. If an exception is
	''' thrown, it is logged and the function returns the Boolean default, False.
	''' </summary>
	Private Function ValidatePurchaseOrders() As Boolean

		Dim dr As DataRow

		Const msDateFormat = ""

		Dim lCount As Int64

		Try

			u.ErrorClearAll()

			' lCount is incremented before it is used, so the first row is passed to ValidLength
			' as 2.
			lCount = 1

			For Each dr In Data.Rows

				lCount += 1

				' Header fields are required on every row, not only the first row of a purchase
				' order, because each row is checked on its own.
				Required(dr, GetField(dr, "PurchaseOrderNumber"), " A Purchase Order Number is required")
				Required(dr, GetField(dr, "VendorID"), " A Vendor ID is required")
				Required(dr, GetField(dr, "PODate"), " A PO Date is required")
				Required(dr, GetField(dr, "OrderedBy"), " An Ordered By is required")

				' POHeaderClassID is required only when mbRequireClasses is set; the same flag
				' also gates ClassID further down.
				If mbRequireClasses Then
					Required(dr, GetField(dr, "POHeaderClassID"), " A POHeaderClassID field is required")
				End If

				' Optional fields are checked only when they are non-blank, so a blank Revision or
				' date passes.
				If Len(GetField(dr, "Revision")) > 0 Then
					If Not IsNumeric(GetField(dr, "Revision")) Then
						AppendError(dr, "The revision is not numeric")
					End If
				End If

				If Len(GetField(dr, "DateCreated")) > 0 Then
					If Not ValidateDate(dr, GetField(dr, "DateCreated"), msDateFormat) Then
						AppendError(dr, "The Date Created is not valid")
					End If
				End If

				If Len(GetField(dr, "PODate")) > 0 Then
					If Not ValidateDate(dr, GetField(dr, "PODate"), msDateFormat) Then
						AppendError(dr, "The PO Date is not valid")
					End If
				End If

				If Len(GetField(dr, "DueDate")) > 0 Then
					If Not ValidateDate(dr, GetField(dr, "DueDate"), msDateFormat) Then
						AppendError(dr, "The Due Date is not valid")
					End If
				End If

				If Len(GetField(dr, "ApprovedDate")) > 0 Then
					If Not ValidateDate(dr, GetField(dr, "ApprovedDate"), msDateFormat) Then
						AppendError(dr, "The Approved Date is not valid")
					End If
				End If

				' The maximum lengths for header fields are checked on every row, which matches
				' the fact that header values repeat on each row.
				ValidLength(dr, lCount, "PurchaseOrderTypeName", 200)
				ValidLength(dr, lCount, "PurchaseOrderNumber", 30)
				ValidLength(dr, lCount, "VendorID", 50)
				ValidLength(dr, lCount, "POHeaderClassID", 50)
				ValidLength(dr, lCount, "Contact", 200)
				ValidLength(dr, lCount, "Address1", 100)
				ValidLength(dr, lCount, "Address2", 100)
				ValidLength(dr, lCount, "Address3", 100)
				ValidLength(dr, lCount, "City", 100)
				ValidLength(dr, lCount, "State", 50)
				ValidLength(dr, lCount, "PostalCode", 20)
				ValidLength(dr, lCount, "Country", 50)
				ValidLength(dr, lCount, "OrderedBy", 200)
				ValidLength(dr, lCount, "SpecialInstructions", 1000)
				ValidLength(dr, lCount, "DeliveryInstructions", 1000)
				ValidLength(dr, lCount, "DeliverTo1", 100)
				ValidLength(dr, lCount, "DeliverTo2", 100)
				ValidLength(dr, lCount, "DeliverTo3", 100)
				ValidLength(dr, lCount, "DeliverTo4", 100)
				ValidLength(dr, lCount, "ApprovedByID", 100)

				' A TaskID without a ProjectNumber is always an error. A ProjectNumber without a
				' TaskID is an error only when mbRequireTasks is set.
				If Len(GetField(dr, "TaskID")) > 0 And Len(GetField(dr, "ProjectNumber")) = 0 Then
					AppendError(dr, "A project number is required if a task id is supplied")
				End If

				If Len(GetField(dr, "TaskID")) = 0 And Len(GetField(dr, "ProjectNumber")) > 0 Then
					If mbRequireTasks Then
						AppendError(dr, "A Task ID is required if a Project Number is supplied")
					End If
				End If

				If mbRequireClasses Then
					Required(dr, GetField(dr, "ClassID"), " A Class ID is required")
				End If

				If Len(GetField(dr, "LineNumber")) > 0 Then
					If Not IsNumeric(GetField(dr, "LineNumber")) Then
						AppendError(dr, "The Line Number is not numeric")
					End If
				End If

				If Len(GetField(dr, "Quantity")) > 0 Then
					If Not IsNumeric(GetField(dr, "Quantity")) Then
						AppendError(dr, "The Quantity is not numeric")
					End If
				End If

				If Len(GetField(dr, "UnitCost")) > 0 Then
					If Not IsNumeric(GetField(dr, "UnitCost")) Then
						AppendError(dr, "The Unit Cost is not numeric")
					End If
				End If

				If Len(GetField(dr, "TotalCost")) > 0 Then
					If Not IsNumeric(GetField(dr, "TotalCost")) Then
						AppendError(dr, "The Total Cost is not numeric")
					End If
				End If

				If Len(GetField(dr, "Markup")) > 0 Then
					If Not IsNumeric(GetField(dr, "Markup")) Then
						AppendError(dr, "Markup is not numeric")
					End If
				End If

				If Len(GetField(dr, "BillableAmount")) > 0 Then
					If Not IsNumeric(GetField(dr, "BillableAmount")) Then
						AppendError(dr, "The Billable Amount is not numeric")
					End If
				End If

				ValidLength(dr, lCount, "ProjectNumber", 50)
				ValidLength(dr, lCount, "TaskID", 30)
				ValidLength(dr, lCount, "ClassID", 50)
				ValidLength(dr, lCount, "ShortDescription", 200)
				ValidLength(dr, lCount, "LongDescription", 1000)
				ValidLength(dr, lCount, "ItemID", 50)
				ValidLength(dr, lCount, "UnitDescription", 30)


			Next

			' The result depends on LineErrorCount, not on a count kept in this loop.
			If LineErrorCount > 0 Then
				ValidatePurchaseOrders = False
			Else
				ValidatePurchaseOrders = True
			End If

		Catch ex As Exception
			LogMessage("ValidatePurchaseOrders: " & ex.Message)
		End Try

	End Function

	''' <summary>
	''' Groups rows by purchase order number alone and commits each group separately.
	''' ProjectRollupInit runs before the loop and ProjectRollup(5) runs after the final commit.
	''' </summary>
	Private Sub ImportPurchaseOrders()

		Dim dr As DataRow
		Dim sPurchaseOrderNumber As String
		Dim sOriginalPurchaseOrderNumber As String
		Dim lPurchaseOrderKey As Int64
		Dim lCount As Int64

		Try

			ProjectRollupInit()

			sOriginalPurchaseOrderNumber = ""

			lCount = 1

			For Each dr In Data.Rows

				RaiseEvent MoveLine("Purchase Orders", Data.Rows.Count, lCount)
				lCount += 1

				' The group key is the DBValue of the number, and it is compared with the previous
				' row's key, which starts as an empty string.
				sPurchaseOrderNumber = u.DBValue(GetField(dr, "PurchaseOrderNumber"))

				If sOriginalPurchaseOrderNumber <> sPurchaseOrderNumber Then

					sOriginalPurchaseOrderNumber = sPurchaseOrderNumber

					' This closes the previous group with the same commit or rollback rule as the
					' change order import, then opens a new transaction.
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

					d.AddParameter("@CompanyKey", mlCompanyKey)
					d.AddParameter("@PurchaseOrderTypeName", u.DBValue(GetField(dr, "PurchaseOrderTypeName")))
					d.AddParameter("@PurchaseOrderNumber", u.DBValue(GetField(dr, "PurchaseOrderNumber")))
					d.AddParameter("@VendorID", u.DBValue(GetField(dr, "VendorID")))
					d.AddParameter("@Contact", u.DBValue(GetField(dr, "Contact")))
					d.AddParameter("@Address1", u.DBValue(GetField(dr, "Address1")))
					d.AddParameter("@Address2", u.DBValue(GetField(dr, "Address2")))
					d.AddParameter("@Address3", u.DBValue(GetField(dr, "Address3")))
					d.AddParameter("@City", u.DBValue(GetField(dr, "City")))
					d.AddParameter("@State", u.DBValue(GetField(dr, "State")))
					d.AddParameter("@PostalCode", u.DBValue(GetField(dr, "PostalCode")))
					d.AddParameter("@Country", u.DBValue(GetField(dr, "Country")))
					d.AddParameter("@DateCreated", u.OverrideBlank(GetField(dr, "DateCreated")))
					d.AddParameter("@PODate", u.DBValue(GetField(dr, "PODate")))
					d.AddParameter("@DueDate", u.DBValue(GetField(dr, "DueDate")))
					d.AddParameter("@OrderedBy", u.DBValue(GetField(dr, "OrderedBy")))
					d.AddParameter("@SpecialInstructions", u.DBValue(GetField(dr, "SpecialInstructions")))
					d.AddParameter("@DeliveryInstructions", u.DBValue(GetField(dr, "DeliveryInstructions")))
					d.AddParameter("@DeliverTo1", u.DBValue(GetField(dr, "DeliverTo1")))
					d.AddParameter("@DeliverTo2", u.DBValue(GetField(dr, "DeliverTo2")))
					d.AddParameter("@DeliverTo3", u.DBValue(GetField(dr, "DeliverTo3")))
					d.AddParameter("@DeliverTo4", u.DBValue(GetField(dr, "DeliverTo4")))
					' A blank Revision is replaced with the Long value 0.
					d.AddParameter("@Revision", u.OverrideBlank(GetField(dr, "Revision"), 0L, ""))
					d.AddParameter("@ApprovedDate", u.DBValue(GetField(dr, "ApprovedDate")))
					d.AddParameter("@ApprovedByUserID", u.DBValue(GetField(dr, "ApprovedByID")))
					d.AddParameter("@UserKey", mlUserKey)
					d.AddParameter("@ClassID", u.DBValue(GetField(dr, "POHeaderClassID")))

					d.AddParameter("@oIdentity", SqlDbType.Int, ParameterDirection.Output)

					' An exception from the header procedure becomes an error on this row. The key
					' is set to zero, so later rows with the same number add no detail lines.
					Try

						d.ExecNonQuery("spImportPurchaseOrders")

						' Return -1 reports a duplicate number, -2 an invalid type, -3 an invalid
						' vendor and -4 an invalid header class. Other negative values zero the
						' key silently.
						If d.ReturnValue < 0 Then

							Select Case d.ReturnValue
								Case -1 : AppendError(dr, "The Purchase Order Number " & GetField(dr, "PurchaseOrderNumber") & " already exists")
								Case -3 : AppendError(dr, "The Vendor ID " & GetField(dr, "VendorID") & " is invalid")
								Case -2 : AppendError(dr, "The Purchase Order Type " & GetField(dr, "PurchaseOrderTypeName") & " is invalid")
								Case -4 : AppendError(dr, "The POHeaderClassID " & GetField(dr, "POHeaderClassID") & " is invalid")
							End Select

							lPurchaseOrderKey = 0

						Else

							lPurchaseOrderKey = d.GetParameterValue("@oIdentity")

						End If

					Catch ex As Exception
						lPurchaseOrderKey = 0
						AppendError(dr, msSystemError & ex.Message)

					End Try

				End If

				' A detail line needs a valid header key and a non-blank ShortDescription, so a
				' header-only row adds nothing.
				If lPurchaseOrderKey > 0 Then

					If GetField(dr, "ShortDescription").Length > 0 Then

						d.RemoveParameters()

						d.AddParameter("@PurchaseOrderKey", lPurchaseOrderKey)
						d.AddParameter("@ProjectNumber", u.DBValue(GetField(dr, "ProjectNumber")))
						d.AddParameter("@TaskID", u.DBValue(GetField(dr, "TaskID")))
						d.AddParameter("@ClassID", u.DBValue(GetField(dr, "ClassID")))
						d.AddParameter("@ShortDescription", u.DBValue(GetField(dr, "ShortDescription")))
						d.AddParameter("@LongDescription", u.DBValue(GetField(dr, "LongDescription")))
						d.AddParameter("@ItemID", u.DBValue(GetField(dr, "ItemID")))
						d.AddParameter("@Quantity", u.OverrideBlank(GetField(dr, "Quantity"), 0, "", DataType.Number))
						d.AddParameter("@UnitCost", u.OverrideBlank(GetField(dr, "UnitCost"), 0, "", DataType.Number))
						d.AddParameter("@UnitDescription", u.DBValue(GetField(dr, "UnitDescription")))
						d.AddParameter("@TotalCost", u.OverrideBlank(GetField(dr, "TotalCost"), 0, "", DataType.Number))
						' A blank Billable defaults to 1, whereas Approved on change orders
						' defaults to 0.
						d.AddParameter("@Billable", (GetYesNo(dr, "Billable", 1)))
						d.AddParameter("@Markup", u.OverrideBlank(GetField(dr, "Markup"), 0, "", DataType.Number))
						d.AddParameter("@BillableCost", u.OverrideBlank(GetField(dr, "BillableAmount"), 0, "", DataType.Number))

						Try

							d.ExecNonQuery("spImportPurchaseOrderDetail")

							' Detail failures only add a message to the row. The header key is
							' kept, so later lines of the same order are still attempted.
							Select Case d.ReturnValue
								Case -1 : AppendError(dr, "The Project Number " & GetField(dr, "ProjectNumber") & " is invalid")
								Case -2 : AppendError(dr, "The Task ID " & GetField(dr, "TaskID") & " is invalid")
								Case -3 : AppendError(dr, "A Project Number is required if a Task ID is supplied")
								Case -4 : AppendError(dr, "A Task ID is required if a Project Number is supplied")
								Case -5 : AppendError(dr, "The Item ID " & GetField(dr, "ItemID") & " is invalid")
								Case -6 : AppendError(dr, "The selected project is closed or does not allow expenses to be added")
								Case -7 : AppendError(dr, "The Class ID " & GetField(dr, "ClassID") & " is invalid")

							End Select

						Catch ex As Exception
							AppendError(dr, msSystemError & ex.Message)

						End Try

					End If

				End If

				' Only rows without SystemErrors are added to TranRows; rows with errors are kept
				' out of ToDelete.
				If u.OverrideNull(dr("SystemErrors")).Length = 0 Then TranRows.Add(dr)

			Next

			' This flushes the last group, which no key change would otherwise close.
			If TranRows.Count > 0 And Not TranErrors Then
				ToDelete.AddRange(TranRows)
				d.CommitTransaction()
			Else
				d.RollbackTransaction()
			End If

			dr = Nothing

			' The rollup runs only after the loop and the final commit or rollback finish without
			' an exception.
			Me.ProjectRollup(5)

		Catch ex As Exception
			' An exception escaping the loop rolls back the open group and logs the message, and
			' ProjectRollup is skipped.
			d.RollbackTransaction()
			LogMessage("ImportPurchaseOrders: " & ex.Message)
		End Try

	End Sub

#End Region

#End Region

End Class
End Namespace
