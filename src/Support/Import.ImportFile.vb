Imports System.IO

Namespace Support
Partial Public Class Import

#Region " Import File "

    ''' <summary>
    ''' Reads FileName with SetupTable and AddData, then validates and imports it for the given
    ''' type. Nothing is imported when validation fails. Rows that were saved are dropped from Data
    ''' afterwards, so DataSource holds only the rows that failed, each with its SystemErrors text.
    ''' The object is reused for each open import, so the state of the previous file is cleared
    ''' first.
    ''' </summary>
    Public Sub ImportFile(ByVal iImportType As ImportType)
        Dim oText As StreamReader
        Dim row As DataRow
        Try
            ' Validators such as ValidateProjectCreativeBriefs pass only when LineErrorCount is 0
            ' after their loop, so the count from the previous file must be cleared before any
            ' validation runs.
            LineErrorCount = 0
            ' ToDelete collects rows to drop after the import. Clearing it keeps rows from the
            ' previous file's table out of the delete loop below.
            ToDelete.Clear()
            TranRows.Clear()
            TranErrors = False
            ' The error count checked after reading must start at 0, or errors left from the
            ' previous call would stop this file before validation.
            u.ErrorClearAll()
            ' InsertCompany creates a custom field record only while mbHasCFHeader is True, so the
            ' flags from the previous file are reset before the new header is read.
            mbHasCFHeader = False
            mbHasCFDetail = False
            ' mbValidated stays False when the import type matches no case below.
            mbValidated = False
            ' Data is dropped so that nothing from the previous file survives. The reading calls
            ' below must supply a new table before Data.Columns is used.
            Data = Nothing

            LogMessage("Importing " & msFileName)
            ' A missing or locked file throws here and is reported through the outer Catch with
            ' the msSystemError prefix.
            oText = New StreamReader(msFileName)
            Try
                ' The first line of the file is passed as the header, and AddData then reads the
                ' remaining lines from the same reader.
                SetupTable(oText.ReadLine)
                ' A header error stops the read. AddData reports an open field at the end.
                If u.ErrorCount = 0 Then AddData(oText)
            Finally
                oText.Close()
            End Try
            ' Reading errors are sent back to the user through ErrorString.
            If u.ErrorCount > 0 Then Return

            ' Validators and importers append text to SystemErrors on each row, so the column is
            ' added when the file did not supply one; a file column with that name is reused.
            If Not Data.Columns.Contains("SystemErrors") Then
                Data.Columns.Add("SystemErrors", System.Type.GetType("System.String"))
            End If

            ' Each case validates the whole table first and runs the matching import only when the
            ' validator returns True. A type with no case here changes nothing in Data beyond the
            ' added column.
            Select Case iImportType
                Case ImportType.Contacts
                    mbValidated = ValidateContacts()
                    If mbValidated Then ImportContact()
                Case ImportType.ContactHistory
                    mbValidated = ValidateContactHistory()
                    If mbValidated Then ImportContactHistory()
                Case ImportType.Employees
                    mbValidated = ValidateEmployee()
                    If mbValidated Then ImportEmployee()
                Case ImportType.ExpenseReportItems
                    mbValidated = ValidateExpenseType()
                    If mbValidated Then ImportExpenseType()
                Case ImportType.PurchaseItems
                    mbValidated = ValidatePurchaseItem()
                    If mbValidated Then ImportPurchaseItem()
                Case ImportType.GLAccounts
                    mbValidated = ValidateGLAccount()
                    If mbValidated Then ImportGLAccount()
                Case ImportType.PaymentTerms
                    mbValidated = ValidatePaymentTerms()
                    If mbValidated Then ImportPaymentTerms()
                Case ImportType.SalesTax
                    mbValidated = ValidateSalesTax()
                    If mbValidated Then ImportSalesTax()
                Case ImportType.Services
                    mbValidated = ValidateService()
                    If mbValidated Then ImportService()
                Case ImportType.BillingItems
                    mbValidated = ValidateBillingItem()
                    If mbValidated Then ImportBillingItem()
                Case ImportType.Invoices
                    mbValidated = ValidateInvoices()
                    If mbValidated Then ImportInvoices()
                Case ImportType.Vouchers
                    mbValidated = ValidateVouchers()
                    If mbValidated Then ImportVouchers()
                Case ImportType.Projects
                    mbValidated = ValidateProjects()
                    If mbValidated Then ImportProjects()
                Case ImportType.ProjectTasks
                    mbValidated = ValidateProjectTasks()
                    If mbValidated Then ImportProjectTasks()
                Case ImportType.ProjectCreativeBriefs
                    mbValidated = ValidateProjectCreativeBriefs()
                    If mbValidated Then ImportProjectCreativeBriefs()
                Case ImportType.ProjectEstimates
                    mbValidated = ValidateProjectEstimates()
                    ' Change orders have their own import, so estimates pass 0.
                    If mbValidated Then ImportProjectEstimates(0)
                Case ImportType.ProjectChangeOrders
                    mbValidated = ValidateProjectChangeOrders()
                    If mbValidated Then ImportProjectChangeOrders()
                Case ImportType.PurchaseOrders
                    mbValidated = ValidatePurchaseOrders()
                    If mbValidated Then ImportPurchaseOrders()
                Case ImportType.ClientPayments
                    mbValidated = ValidateClientPayments()
                    If mbValidated Then ImportClientPayments()
                Case ImportType.VendorPayments
                    mbValidated = ValidateVendorPayments()
                    If mbValidated Then ImportVendorPayments()
                Case ImportType.TimeSheets
                    mbValidated = ValidateTimeSheets()
                    If mbValidated Then ImportTimeSheets()
                Case ImportType.ExpenseReports
                    mbValidated = ValidateExpenseReports()
                    If mbValidated Then ImportExpenseReports()
                Case ImportType.MiscProjectCosts
                    mbValidated = ValidateProjectMiscCost()
                    If mbValidated Then ImportProjectMiscCosts()
                Case ImportType.JournalEntries
                    mbValidated = ValidateJournalEntries()
                    If mbValidated Then ImportJournalEntries()
                Case ImportType.ProjectTypes
                    mbValidated = ValidateProjectTypes()
                    If mbValidated Then ImportProjectTypes()
                Case ImportType.Classes
                    mbValidated = ValidateClasses()
                    If mbValidated Then ImportClasses()
                Case ImportType.ProjectStatus
                    mbValidated = ValidateProjectStatus()
                    If mbValidated Then ImportProjectStatus()
                Case ImportType.Departments
                    mbValidated = ValidateDepartments()
                    If mbValidated Then ImportDepartments()
                Case ImportType.ProjectBillingStatus
                    mbValidated = ValidateProjectBillingStatus()
                    If mbValidated Then ImportProjectBillingStatus()
                Case ImportType.Calendar
                    mbValidated = ValidateCalendarEvents()
                    If mbValidated Then ImportCalendarEvents()
            End Select

            ' Delete rather than Rows.Remove: a row queued twice, or from a copy of Data, is
            ' skipped instead of failing the rest.
            For Each row In ToDelete
                row.Delete()
            Next
            ' AcceptChanges removes the rows marked Deleted and marks every remaining row
            ' Unchanged, which commits the SystemErrors text written during the import.
            Data.AcceptChanges()

        Catch ex As Exception
            ' Any exception, including one thrown by a validator or importer, ends the import
            ' here. Rows already queued in ToDelete are then left in Data.
            LogMessage("ImportFile: " & ex.Message)
            ' The message is added to the user error list read back through ErrorString, prefixed
            ' with msSystemError.
            u.ErrorAdd(msSystemError & ex.Message)
        End Try
    End Sub

#End Region

End Class
End Namespace
