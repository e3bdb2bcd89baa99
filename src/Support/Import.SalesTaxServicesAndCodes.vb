' Validates and imports six kinds of setup records (sales taxes, services, billing items, project
' types, classes and project status codes) from the rows of the shared Data table. Each kind has a
' Validate function and an Import sub. The Validate function walks every row, records row errors
' through Required, ValidLength and similar helpers, and returns True only when LineErrorCount is
' zero. The Import sub sends each row to a stored procedure through the shared data object d,
' keyed by mlCompanyKey. Import subs report progress through the MoveLine event, turn negative
' procedure return values into row errors, and add rows whose SystemErrors column is empty to
' ToDelete. Exceptions inside a row's database call are appended to that row, while exceptions
' outside it are only logged.
Imports WelneLio.Support.Utilities
Imports WelneLio.Support.DAL

Namespace Support
Partial Public Class Import

#Region "Variables"
#End Region
#Region "Import Sales Tax"
    ''' <summary>
    ''' Checks every row rather than stopping at the first failure, so each bad row gets its own
    ''' message. If an exception escapes the loop, it is logged and the function ends without a
    ''' Return, which in VB yields False, the same result as failed validation.
    ''' </summary>
    Private Function ValidateSalesTax() As Boolean
        Try
            u.ErrorClearAll()

            Dim dr As DataRow
            Dim count As Long = 1
            For Each dr In Data.Rows
                count += 1
                Required(dr, GetField(dr, "SalesTaxID"), " A Sales Tax ID is required")
                Required(dr, GetField(dr, "SalesTaxName"), " A Sales Tax Name is required")
                Required(dr, GetField(dr, "Description"), " An Invoice Description is required")
                ' TaxRate is optional. A blank or missing value skips the number check, because
                ' Len returns 0 for an empty string or Nothing. Any text that is present must pass
                ' ValidateNumber.
                If Len(GetField(dr, "TaxRate")) > 0 Then
                    ValidateNumber(dr, GetField(dr, "TaxRate"), " The tax rate is not a valid number")
                End If
            Next
            ' LineErrorCount is read only after the loop, so one failing row out of, say, 50 makes
            ' the whole set return False.
            If LineErrorCount > 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            LogMessage("ValidateSalesTax: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Makes one stored procedure call per row. A failure on one row is caught by the inner Try and
    ''' recorded on that row, so the loop moves on to the next row; only the outer Catch, which
    ''' logs, ends the import early.
    ''' </summary>
    Private Sub ImportSalesTax()
        Try
            Dim dr As DataRow
            Dim count As Long = 0
            For Each dr In Data.Rows
                count += 1
                ' Progress is reported as label, total and current, with current counting from 1,
                ' so the third of 20 rows raises MoveLine("Sales Tax", 20, 3).
                RaiseEvent MoveLine("Sales Tax", Data.Rows.Count, count)

                ' d is reused for every row, so clearing its parameters first keeps the previous
                ' row's values from being sent again or duplicated.
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", mlCompanyKey)
                d.AddParameter("@SalesTaxID", u.DBValue(GetField(dr, "SalesTaxID")))
                d.AddParameter("@SalesTaxName", u.DBValue(GetField(dr, "SalesTaxName")))
                d.AddParameter("@Description", u.DBValue(GetField(dr, "Description")))
                d.AddParameter("@PayTo", u.DBValue(GetField(dr, "PayTo")))
                d.AddParameter("@PayableGLAccount", u.DBValue(GetField(dr, "PayableGLAccount")))
                d.AddParameter("@APPayableGLAccount", u.DBValue(GetField(dr, "APPayableGLAccount")))
                ' TaxRate goes through OverrideBlank with 0.0 and 2 before DBValue. Validation
                ' lets a blank rate through, so this call is what handles it.
                d.AddParameter("@TaxRate", u.DBValue(u.OverrideBlank(GetField(dr, "TaxRate"), 0.0, "", 2)))
                d.AddParameter("@Active", u.DBValue(GetYesNo(dr, "Active", 1)))

                Try
                    d.ExecNonQuery("spImportSalesTax")
                    ' Any negative return from spImportSalesTax is reported as a duplicate Sales
                    ' Tax ID, because no other error code is mapped for this procedure.
                    If d.ReturnValue < 0 Then
                        AppendError(dr, "The Sales Tax ID " & GetField(dr, "SalesTaxID") & " already exists")
                    End If
                Catch ex As Exception
                    ' msSystemError is put in front of the exception text, so database failures
                    ' read differently from the mapped return-code messages.
                    AppendError(dr, msSystemError & ex.Message)
                End Try

                ' Length is an Integer used as a condition, so any non-zero length counts as True.
                ' Any text in the row's SystemErrors column keeps the row off ToDelete, and only
                ' rows with no text there are queued.
                If u.OverrideNull(dr("SystemErrors")).Length Then
                    'This means we have errors
                Else
                    ToDelete.Add(dr)  'This import row is good - put it on the delete list
                End If
            Next
        Catch ex As Exception
            LogMessage("ImportSalesTax: " & ex.Message)
        End Try
    End Sub
#End Region
#Region "Import Service"
    ''' <summary>
    ''' Service Code and Description are always required; ClassID becomes required only when
    ''' mbRequireClasses is set.
    ''' </summary>
    Private Function ValidateService() As Boolean
        Try
            u.ErrorClearAll()

            Dim dr As DataRow
            Dim count As Long = 1
            For Each dr In Data.Rows
                count += 1
                Required(dr, GetField(dr, "ServiceCode"), " A Service Code is required")
                Required(dr, GetField(dr, "Description"), " A Description is required")

                If mbRequireClasses Then Required(dr, GetField(dr, "ClassID"), " A Class ID is required")
            Next
            If LineErrorCount > 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            LogMessage("ValidateService: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Follows the same per-row flow as ImportSalesTax, but calls spImportService, sends more
    ''' fields and maps several error codes.
    ''' </summary>
    Private Sub ImportService()
        Try
            Dim dr As DataRow
            Dim count As Long = 0
            For Each dr In Data.Rows
                count += 1
                RaiseEvent MoveLine("Services", Data.Rows.Count, count)
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", mlCompanyKey)
                d.AddParameter("@ServiceCode", u.DBValue(GetField(dr, "ServiceCode")))
                d.AddParameter("@Description", u.DBValue(GetField(dr, "Description")))
                ' The five hourly rates are passed straight from OverrideBlank with 0.0 and 2,
                ' without the DBValue wrapper that the text fields use.
                d.AddParameter("@HourlyRate1", u.OverrideBlank(GetField(dr, "HourlyRate1"), 0.0, "", 2))
                d.AddParameter("@HourlyRate2", u.OverrideBlank(GetField(dr, "HourlyRate2"), 0.0, "", 2))
                d.AddParameter("@HourlyRate3", u.OverrideBlank(GetField(dr, "HourlyRate3"), 0.0, "", 2))
                d.AddParameter("@HourlyRate4", u.OverrideBlank(GetField(dr, "HourlyRate4"), 0.0, "", 2))
                d.AddParameter("@HourlyRate5", u.OverrideBlank(GetField(dr, "HourlyRate5"), 0.0, "", 2))
                d.AddParameter("@Active", u.DBValue(GetYesNo(dr, "Active", 1)))
                d.AddParameter("@Description1", u.DBValue(GetField(dr, "Description1")))
                d.AddParameter("@Description2", u.DBValue(GetField(dr, "Description2")))
                d.AddParameter("@Description3", u.DBValue(GetField(dr, "Description3")))
                d.AddParameter("@Description4", u.DBValue(GetField(dr, "Description4")))
                d.AddParameter("@Description5", u.DBValue(GetField(dr, "Description5")))
                ' The BillingItemID column is sent as @WorkTypeID, the same parameter name that
                ' ImportBillingItem uses for that column when calling spImportWorkType.
                d.AddParameter("@WorkTypeID", u.DBValue(GetField(dr, "BillingItemID")))
                d.AddParameter("@GLAccountNumber", u.DBValue(GetField(dr, "GLAccountNumber")))
                d.AddParameter("@ClassID", u.DBValue(GetField(dr, "ClassID")))
                Try
                    d.ExecNonQuery("spImportService")
                    If d.ReturnValue < 0 Then
                        ' -1 means a duplicate code, -2 a bad or missing class and -3 a bad GL
                        ' account. A negative value other than these adds no message, so unless
                        ' the row already carries an error it is still queued on ToDelete.
                        Select Case d.ReturnValue
                            Case -1
                                AppendError(dr, "The Service ID " & GetField(dr, "ServiceCode") & " already exists")
                            Case -2
                                AppendError(dr, "Invalid or missing Class ID for " & GetField(dr, "ServiceCode"))
                            Case -3
                                AppendError(dr, "Invalid GL account " & GetField(dr, "GLAccountNumber"))
                        End Select
                    End If
                Catch ex As Exception
                    AppendError(dr, msSystemError & ex.Message)
                End Try

                If u.OverrideNull(dr("SystemErrors")).Length Then
                    'This means we have errors
                Else
                    ToDelete.Add(dr)  'This import row is good - put it on the delete list
                End If
            Next
        Catch ex As Exception
            LogMessage("ImportService: " & ex.Message)
        End Try
    End Sub
#End Region
#Region "Import BillingItem"
    ''' <summary>
    ''' Requires BillingItemID and BillingItemName on every row, and requires ClassID only when
    ''' mbRequireClasses is set.
    ''' </summary>
    Private Function ValidateBillingItem() As Boolean
        Try
            u.ErrorClearAll()

            Dim dr As DataRow
            Dim count As Long = 1
            For Each dr In Data.Rows
                count += 1
                Required(dr, GetField(dr, "BillingItemID"), " A Billing Item ID is required")
                Required(dr, GetField(dr, "BillingItemName"), " A Name is required for each billing item")
                If mbRequireClasses Then Required(dr, GetField(dr, "ClassID"), " A Class ID is required")
            Next
            If LineErrorCount > 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            LogMessage("ValidateBillingItem: " & ex.Message)
        End Try
    End Function
    Private Sub ImportBillingItem()
        Dim dr As DataRow
        Try
            Dim count As Long = 0
            For Each dr In Data.Rows
                count += 1
                RaiseEvent MoveLine("Billing Items", Data.Rows.Count, count)
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", mlCompanyKey)
                d.AddParameter("@WorkTypeID", u.DBValue(GetField(dr, "BillingItemID")))
                d.AddParameter("@WorkTypeName", u.DBValue(GetField(dr, "BillingItemName")))
                d.AddParameter("@Description", u.DBValue(GetField(dr, "Description")))
                ' StandardPrice is the only parameter in this file given an explicit SqlDbType
                ' (Money) instead of leaving the type to the value passed.
                d.AddParameter("@StandardPrice", SqlDbType.Money, u.DBValue(GetField(dr, "StandardPrice")))
                d.AddParameter("@GLAccount", u.DBValue(GetField(dr, "GLAccount")))
                d.AddParameter("@ClassID", u.DBValue(GetField(dr, "ClassID")))
                Try
                    d.ExecNonQuery("spImportWorkType")
                    ' The return value is tested here without a < 0 guard. The Select acts only on
                    ' -1 and -2, so zero, positive and other negative values add no error.
                    Select Case d.ReturnValue
                        Case -1
                            AppendError(dr, "The Billing Item " & GetField(dr, "BillingItemID") & " already exists")
                        Case -2
                            AppendError(dr, "The Class ID " & GetField(dr, "ClassID") & " is invalid")
                    End Select
                Catch ex As Exception
                    AppendError(dr, msSystemError & ex.Message)
                End Try

                If u.OverrideNull(dr("SystemErrors")).Length Then
                    'This means we have errors
                Else
                    ToDelete.Add(dr)  'This import row is good - put it on the delete list
                End If
            Next
        Catch ex As Exception
            LogMessage("ImportBillingItem: " & ex.Message)
        End Try
    End Sub
#End Region
#Region "Import Project Types"
    ''' <summary>
    ''' Only ProjectTypeName is required. The other text columns are only limited in length, and
    ''' NextProjectNumber is only checked as a number.
    ''' </summary>
    Private Function ValidateProjectTypes() As Boolean
        Try
            u.ErrorClearAll()

            Dim dr As DataRow
            ' count starts at 1 and is incremented before use, so the first data row is passed to
            ' ValidLength as 2, the second as 3, and so on.
            Dim count As Long = 1
            For Each dr In Data.Rows
                count += 1
                Required(dr, GetField(dr, "ProjectTypeName"), " A Project Type Name is required")
                ValidLength(dr, count, "ProjectTypeName", 100)
                ValidLength(dr, count, "Description", 500)
                ValidLength(dr, count, "Subject1", 200)
                ValidLength(dr, count, "Subject2", 200)
                ValidLength(dr, count, "Subject3", 200)
                ValidLength(dr, count, "Subject4", 200)
                ValidLength(dr, count, "Subject5", 200)
                ValidLength(dr, count, "Subject6", 200)
                ValidLength(dr, count, "Subject7", 200)
                ValidLength(dr, count, "Subject8", 200)
                ValidLength(dr, count, "ProjectNumberPrefix", 20)
                ' NextProjectNumber is optional. When present, it is checked by u.ValidateNumber,
                ' which is given only the value and the message, not the row.
                If GetField(dr, "NextProjectNumber").Length > 0 Then
                    u.ValidateNumber(GetField(dr, "NextProjectNumber"), "The next number is not a valid number")
                End If
            Next
            If LineErrorCount > 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            LogMessage("ValidateProjectTypes: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sends each project type to spImportProjectType. No ID column is sent, and a negative return
    ''' is reported as a duplicate name.
    ''' </summary>
    Private Sub ImportProjectTypes()
        Try
            Dim dr As DataRow
            Dim count As Long = 0
            For Each dr In Data.Rows
                count += 1
                RaiseEvent MoveLine("Project Types", Data.Rows.Count, count)
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", mlCompanyKey)
                d.AddParameter("@ProjectTypeName", u.DBValue(GetField(dr, "ProjectTypeName")))
                d.AddParameter("@Description", u.DBValue(GetField(dr, "Description")))
                d.AddParameter("@Subject1", u.DBValue(GetField(dr, "Subject1")))
                d.AddParameter("@Subject2", u.DBValue(GetField(dr, "Subject2")))
                d.AddParameter("@Subject3", u.DBValue(GetField(dr, "Subject3")))
                d.AddParameter("@Subject4", u.DBValue(GetField(dr, "Subject4")))
                d.AddParameter("@Subject5", u.DBValue(GetField(dr, "Subject5")))
                d.AddParameter("@Subject6", u.DBValue(GetField(dr, "Subject6")))
                d.AddParameter("@Subject7", u.DBValue(GetField(dr, "Subject7")))
                d.AddParameter("@Subject8", u.DBValue(GetField(dr, "Subject8")))
                d.AddParameter("@ProjectNumPrefix", u.DBValue(GetField(dr, "ProjectNumberPrefix")))
                ' NextProjectNumber is sent as text through DBValue with no numeric fallback,
                ' unlike the rates and display order elsewhere in this file.
                d.AddParameter("@NextProjectNum", u.DBValue(GetField(dr, "NextProjectNumber")))
                Try
                    d.ExecNonQuery("spImportProjectType")
                    If d.ReturnValue < 0 Then
                        AppendError(dr, "The Project Type Name " & GetField(dr, "ProjectTypeName") & " already exists")
                    End If
                Catch ex As Exception
                    AppendError(dr, msSystemError & ex.Message)
                End Try

                If u.OverrideNull(dr("SystemErrors")).Length Then
                    'This means we have errors
                Else
                    ToDelete.Add(dr)  'This import row is good - put it on the delete list
                End If
            Next
        Catch ex As Exception
            LogMessage("ImportProjectTypes: " & ex.Message)
        End Try
    End Sub
#End Region
#Region "Import Class"
    ''' <summary>
    ''' ClassID and ClassName are required and length-checked (50 and 200); Description is only
    ''' length-checked, up to 1000 characters.
    ''' </summary>
    Private Function ValidateClasses() As Boolean
        Try
            u.ErrorClearAll()

            Dim dr As DataRow
            Dim count As Long = 1
            For Each dr In Data.Rows
                count += 1
                Required(dr, GetField(dr, "ClassID"), " A Class ID is required")
                Required(dr, GetField(dr, "ClassName"), " A Class Name is required")
                ValidLength(dr, count, "ClassID", 50)
                ValidLength(dr, count, "ClassName", 200)
                ValidLength(dr, count, "Description", 1000)
            Next
            If LineErrorCount > 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            LogMessage("ValidateClasses: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Imports classes with spImportClass and treats any negative return as a duplicate Class ID.
    ''' </summary>
    Private Sub ImportClasses()
        Try
            Dim dr As DataRow
            Dim count As Long = 0
            For Each dr In Data.Rows
                count += 1
                RaiseEvent MoveLine("Classes", Data.Rows.Count, count)
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", mlCompanyKey)
                d.AddParameter("@ClassID", u.DBValue(GetField(dr, "ClassID")))
                d.AddParameter("@ClassName", u.DBValue(GetField(dr, "ClassName")))
                d.AddParameter("@Description", u.DBValue(GetField(dr, "Description")))
                ' Active goes to the procedure straight from GetYesNo, without the DBValue wrapper
                ' that the other Import subs put around it.
                d.AddParameter("@Active", GetYesNo(dr, "Active", 1))
                Try
                    d.ExecNonQuery("spImportClass")
                    If d.ReturnValue < 0 Then
                        AppendError(dr, "The Class ID " & GetField(dr, "ClassID") & " already exists")
                    End If
                Catch ex As Exception
                    AppendError(dr, msSystemError & ex.Message)
                End Try

                If u.OverrideNull(dr("SystemErrors")).Length Then
                    'This means we have errors
                Else
                    ToDelete.Add(dr)  'This import row is good - put it on the delete list
                End If
            Next
        Catch ex As Exception
            LogMessage("ImportClasses: " & ex.Message)
        End Try
    End Sub
#End Region
#Region "Import ProjectStatus"
    ''' <summary>
    ''' Requires ProjectStatusID and ProjectStatus and limits them to 30 and 200 characters;
    ''' DisplayOrder is optional but must be numeric when given.
    ''' </summary>
    Private Function ValidateProjectStatus() As Boolean
        Try
            u.ErrorClearAll()

            Dim dr As DataRow
            Dim count As Long = 1
            For Each dr In Data.Rows
                count += 1
                Required(dr, GetField(dr, "ProjectStatusID"), " A Project Status ID is required")
                Required(dr, GetField(dr, "ProjectStatus"), " A Project Status is required")
                ' When DisplayOrder is present, it is tested with VB's IsNumeric, and a failure is
                ' appended straight to the row with AppendError instead of through a helper.
                If Len(GetField(dr, "DisplayOrder")) > 0 Then
                    If IsNumeric(GetField(dr, "DisplayOrder")) = False Then
                        AppendError(dr, "The Display Order Field is not numeric")
                    End If
                End If
                ValidLength(dr, count, "ProjectStatusID", 30)
                ValidLength(dr, count, "ProjectStatus", 200)
            Next
            If LineErrorCount > 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            LogMessage("ValidateProjectStatus: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Follows the same per-row flow against spImportProjectStatus, where any negative return is
    ''' reported as a duplicate Project Status ID.
    ''' </summary>
    Private Sub ImportProjectStatus()
        Try
            Dim dr As DataRow
            Dim count As Long = 0
            For Each dr In Data.Rows
                count += 1
                RaiseEvent MoveLine("Project Status Codes", Data.Rows.Count, count)
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", mlCompanyKey)
                d.AddParameter("@ProjectStatusID", u.DBValue(GetField(dr, "ProjectStatusID")))
                d.AddParameter("@ProjectStatus", u.DBValue(GetField(dr, "ProjectStatus")))
                ' DisplayOrder goes through OverrideBlank with 0L, a Long fallback, and no fourth
                ' argument, unlike the decimal fields that pass 0.0 and 2.
                d.AddParameter("@DisplayOrder", u.OverrideBlank(GetField(dr, "DisplayOrder"), 0L, ""))
                ' StatusCategory is not read from the import row; it is always sent as DBNull.
                d.AddParameter("@StatusCategory", DBNull.Value)
                ' The active flag comes from the IsActive column here, not the Active column that
                ' the sales tax, service and class imports read.
                d.AddParameter("@IsActive", u.DBValue(GetYesNo(dr, "IsActive", 1)))
                Try
                    d.ExecNonQuery("spImportProjectStatus")
                    If d.ReturnValue < 0 Then
                        AppendError(dr, "The Project Status ID " & GetField(dr, "ProjectStatusID") & " already exists")
                    End If
                Catch ex As Exception
                    AppendError(dr, msSystemError & ex.Message)
                End Try

                If u.OverrideNull(dr("SystemErrors")).Length Then
                    'This means we have errors
                Else
                    ToDelete.Add(dr)  'This import row is good - put it on the delete list
                End If
            Next
        Catch ex As Exception
            LogMessage("ImportProjectStatus: " & ex.Message)
        End Try
    End Sub
#End Region

End Class
End Namespace
