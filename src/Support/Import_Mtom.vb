Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports WelneLio.Support

Namespace Support
Partial Public Class Import


    ''' <summary>
    ''' Builds an UPDATE for tUser from only those row fields whose stripped value is non-empty, so
    ''' blank cells leave the stored columns unchanged. Text fields are wrapped in single quotes,
    ''' while HourlyRate and HourlyCost go in unquoted and only when IsNumeric accepts them. Any
    ''' failure is logged under the method name and also appended to the row's own error text, so
    ''' the caller can see the row failed.
    ''' </summary>
    Private Sub UpdateUser(ByVal UserKey As Long, ByVal row As DataRow)
        Dim lsSQL As String
        ' Starts as Nothing, and the & operator treats Nothing as an empty string, so the first
        ' appended assignment needs no special case.
        Dim lsValues As String
        Dim liReturn As Integer
        Dim lbValueFound As Boolean

        Try

            With row
                If Len(GetStrippedField(row, "FirstName")) > 0 _
                    Then lsValues = lsValues & "FirstName = '" & GetStrippedField(row, "FirstName") & "' ,"
                If Len(GetStrippedField(row, "LastName")) > 0 _
                    Then lsValues = lsValues & "LastName = '" & GetStrippedField(row, "LastName") & "' ,"
                If Len(GetStrippedField(row, "Salutation")) > 0 _
                    Then lsValues = lsValues & "Salutation = '" & GetStrippedField(row, "Salutation") & "' ,"
                If Len(GetStrippedField(row, "Phone1")) > 0 _
                    Then lsValues = lsValues & "Phone1 = '" & GetStrippedField(row, "Phone1") & "' ,"
                If Len(GetStrippedField(row, "Phone2")) > 0 _
                    Then lsValues = lsValues & "Phone2 = '" & GetStrippedField(row, "Phone2") & "' ,"
                If Len(GetStrippedField(row, "Cell")) > 0 _
                    Then lsValues = lsValues & "Cell = '" & GetStrippedField(row, "Cell") & "' ,"
                If Len(GetStrippedField(row, "Fax")) > 0 _
                    Then lsValues = lsValues & "Fax = '" & GetStrippedField(row, "Fax") & "' ,"
                If Len(GetStrippedField(row, "Pager")) > 0 _
                    Then lsValues = lsValues & "Pager = '" & GetStrippedField(row, "Pager") & "' ,"
                If Len(GetStrippedField(row, "Title")) > 0 _
                    Then lsValues = lsValues & "Title = '" & GetStrippedField(row, "Title") & "' ,"
                If Len(GetStrippedField(row, "Email")) > 0 _
                    Then lsValues = lsValues & "Email = '" & GetStrippedField(row, "Email") & "' ,"
                If Len(GetStrippedField(row, "SystemID")) > 0 _
                    Then lsValues = lsValues & "SystemID = '" & GetStrippedField(row, "SystemID") & "' ,"
                ' A non-numeric rate is skipped without any error being added to the row, because
                ' the value is written into the SQL text unquoted.
                If Len(GetStrippedField(row, "HourlyRate")) > 0 AndAlso IsNumeric(GetStrippedField(row, "HourlyRate")) _
                    Then lsValues = lsValues & "HourlyRate = " & GetStrippedField(row, "HourlyRate") & " ,"
                If Len(GetStrippedField(row, "HourlyCost")) > 0 AndAlso IsNumeric(GetStrippedField(row, "HourlyCost")) _
                    Then lsValues = lsValues & "HourlyCost = " & GetStrippedField(row, "HourlyCost") & " ,"
                If Len(GetStrippedField(row, "UserDefined1")) > 0 _
                    Then lsValues = lsValues & "UserDefined1 = '" & GetStrippedField(row, "UserDefined1") & "' ,"
                If Len(GetStrippedField(row, "UserDefined2")) > 0 _
                    Then lsValues = lsValues & "UserDefined2 = '" & GetStrippedField(row, "UserDefined2") & "' ,"
                If Len(GetStrippedField(row, "UserDefined3")) > 0 _
                    Then lsValues = lsValues & "UserDefined3 = '" & GetStrippedField(row, "UserDefined3") & "' ,"
                If Len(GetStrippedField(row, "UserDefined4")) > 0 _
                    Then lsValues = lsValues & "UserDefined4 = '" & GetStrippedField(row, "UserDefined4") & "' ,"
                If Len(GetStrippedField(row, "UserDefined5")) > 0 _
                    Then lsValues = lsValues & "UserDefined5 = '" & GetStrippedField(row, "UserDefined5") & "' ,"
                If Len(GetStrippedField(row, "UserDefined6")) > 0 _
                    Then lsValues = lsValues & "UserDefined6 = '" & GetStrippedField(row, "UserDefined6") & "' ,"
                If Len(GetStrippedField(row, "UserDefined7")) > 0 _
                    Then lsValues = lsValues & "UserDefined7 = '" & GetStrippedField(row, "UserDefined7") & "' ,"
                If Len(GetStrippedField(row, "UserDefined8")) > 0 _
                    Then lsValues = lsValues & "UserDefined8 = '" & GetStrippedField(row, "UserDefined8") & "' ,"
                If Len(GetStrippedField(row, "UserDefined9")) > 0 _
                    Then lsValues = lsValues & "UserDefined9 = '" & GetStrippedField(row, "UserDefined9") & "' ,"
                If Len(GetStrippedField(row, "UserDefined10")) > 0 _
                    Then lsValues = lsValues & "UserDefined10 = '" & GetStrippedField(row, "UserDefined10") & "' ,"


                ' CompanyKey is always appended last and without a comma, so it takes up the
                ' trailing " ," left by whichever field was added before it. This also keeps the
                ' SET list valid when every optional field is blank. For example, FirstName "Ann"
                ' and HourlyRate "12.5" with company 7 give "FirstName = 'Ann' ,HourlyRate = 12.5
                ' , CompanyKey = 7".
                lsValues = lsValues & " CompanyKey = " & CStr(mlCompanyKey)
                lsSQL = "Update tUser" & " Set " & lsValues _
                & " Where UserKey = " & CStr(UserKey)

                d.ExecNonQuery(CommandType.Text, lsSQL)

            End With
        Catch ex As Exception
            LogMessage("UpdateUser: " & ex.Message)
            AppendError(row, msSystemError & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Checks every expense-type row before anything is saved, passing each required value and its
    ''' message to Required against that row. The result comes from LineErrorCount after the whole
    ''' pass, so problems on all rows are collected rather than stopping at the first bad one. If an
    ''' exception is caught, the function falls off its end and returns the Boolean default, False.
    ''' </summary>
    Private Function ValidateExpenseType() As Boolean

        Dim row As DataRow

        Try

            ' Error state from a previous validation is cleared first, so LineErrorCount reflects
            ' only this pass.
            u.ErrorClearAll()

            Dim lineCounter As Long
            lineCounter = 1

            For Each row In Data.Rows
                lineCounter = lineCounter + 1

                ' Must have a key
                Required(row, GetField(row, "ExpenseID"), " An expense ID must be specified")
                Required(row, GetField(row, "Description"), " A description must be specified")
                ' ClassID is demanded only when the mbRequireClasses setting is on; otherwise a
                ' blank ClassID passes here.
                If mbRequireClasses Then
                    Required(row, GetField(row, "ClassID"), " A Class ID is required")
                End If

            Next

            If LineErrorCount > 0 Then Return False

            Return True
        Catch ex As Exception
            LogMessage("ValidateExpenseType: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Saves each row through spImportExpenseType and reports progress through the MoveLine event,
    ''' giving the section name, the total row count and the 1-based current row. Rows that end with
    ''' no SystemErrors text are queued in ToDelete. Rows that failed stay in Data with their
    ''' messages attached.
    ''' </summary>
    Private Sub ImportExpenseType()

        Dim row As DataRow

        Try

            Dim liCount As Long
            liCount = 0

            For Each row In Data.Rows
                liCount = liCount + 1
                RaiseEvent MoveLine("Expense Types", Data.Rows.Count, liCount)

                ' Save it.
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", mlCompanyKey,,)
                d.AddParameter("@Description", u.DBValue(GetField(row, "Description")),,)
                d.AddParameter("@ExpenseID", u.DBValue(GetField(row, "ExpenseID")),,)
                d.AddParameter("@ExpenseGLAccount", u.DBValue(GetField(row, "ExpenseGLAccount")),,)
                d.AddParameter("@SalesGLAccount", u.DBValue(GetField(row, "SalesGLAccount")),,)
                d.AddParameter("@ClassID", u.DBValue(GetField(row, "ClassID")),,)
                d.AddParameter("@BillingItemID", u.DBValue(GetField(row, "BillingItemID")),,)
                Try
                    d.ExecNonQuery("spImportExpenseType")
                    ' Negative return values are the procedure's rejection codes: -1 means the ID
                    ' already exists and -2 means the Class ID is bad. Any other negative value
                    ' adds no message, so that row counts as imported.
                    If d.ReturnValue < 0 Then
                        Select Case d.ReturnValue
                            Case -1
                                AppendError(row, "The Expense Type ID " & GetField(row, "ExpenseID") & " already exists")
                            Case -2
                                AppendError(row, "Invalid or missing Class ID  for " & GetField(row, "ExpenseID"))
                        End Select
                    End If
                Catch ex As Exception
                    AppendError(row, msSystemError & ex.Message)
                End Try
                ' Successful rows are collected instead of removed here, because removing rows
                ' from Data.Rows inside this For Each would break the enumeration.
                If u.OverrideNull(row("SystemErrors")).Length = 0 Then ToDelete.Add(row)
            Next

        Catch ex As Exception
            LogMessage("ImportExpenseType: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Validates purchased-item rows in the same single pass as the other validators. ItemID and
    ''' ItemName are required, and ClassID is required when class checking is on. UnitCost,
    ''' UnitRate, QuantityOnHand and ItemType are optional, but each one must be numeric when it is
    ''' present.
    ''' </summary>
    Private Function ValidatePurchaseItem() As Boolean

        Dim row As DataRow
        Dim oType As Integer

        Try

            u.ErrorClearAll()

            Dim lineCounter As Long
            lineCounter = 1

            For Each row In Data.Rows
                lineCounter = lineCounter + 1

                ' Must have a key
                Required(row, GetField(row, "ItemID"), " An Item ID must be specified")
                Required(row, GetField(row, "ItemName"), " An Item Name must be specified")
                If mbRequireClasses Then
                    Required(row, GetField(row, "ClassID"), " A Class ID is required")
                End If

                If Len(GetField(row, "UnitCost")) > 0 Then
                    If Not IsNumeric(GetField(row, "UnitCost")) Then
                        AppendError(row, "The unit cost is not numeric")
                    End If
                End If
                If Len(GetField(row, "UnitRate")) > 0 Then
                    If Not IsNumeric(GetField(row, "UnitRate")) Then
                        AppendError(row, "The unit rate is not numeric")
                    End If
                End If
                If Len(GetField(row, "QuantityOnHand")) > 0 Then
                    If Not IsNumeric(GetField(row, "QuantityOnHand")) Then
                        AppendError(row, "The quantity on hand is not numeric")
                    End If
                End If
                ' A non-numeric ItemType gets only the numeric error. The range test runs only
                ' after the value has been converted to Integer.
                If Len(GetField(row, "ItemType")) > 0 Then
                    'not sure on the value of this, the code gets translated on export
                    ' but we aren't exporting brackets
                    If Not IsNumeric(GetField(row, "ItemType")) Then
                        AppendError(row, "The item type is not numeric")
                    Else
                        oType = GetField(row, "ItemType")
                        ' The test accepts 0 through 3 inclusive, so "3" passes while "4" and "-1"
                        ' are rejected.
                        If oType < 0 Or oType > 3 Then
                            AppendError(row, "The item type can only be 0, 1, 2")
                        End If
                    End If
                End If

            Next

            If LineErrorCount > 0 Then Return False

            Return True
        Catch ex As Exception
            LogMessage("ValidatePurchaseItem: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Saves each item row through spImportItem, following the same progress, per-row error and
    ''' ToDelete pattern as the other import routines. Rows are expected to have passed
    ''' ValidatePurchaseItem first, since the numeric fields are sent without being checked again
    ''' here.
    ''' </summary>
    Private Sub ImportPurchaseItem()

        Dim row As DataRow
        Dim liCount As Long

        Try

            liCount = 0
            For Each row In Data.Rows
                liCount = liCount + 1
                RaiseEvent MoveLine("Purchased Items", Data.Rows.Count, liCount)

                ' Save it.
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", mlCompanyKey,,)
                d.AddParameter("@ItemID", u.DBValue(GetField(row, "ItemID")),,)
                d.AddParameter("@ItemName", u.DBValue(GetField(row, "ItemName")),,)
                ' UnitCost, UnitRate and ItemType go through u.OverrideBlank with a numeric
                ' argument, unlike the text fields, which use u.DBValue. ItemType passes a Long
                ' (0L) where the two money fields pass a Double.
                d.AddParameter("@UnitCost", u.OverrideBlank(GetField(row, "UnitCost"), 0.0, "", 2),,)
                d.AddParameter("@UnitRate", u.OverrideBlank(GetField(row, "UnitRate"), 0.0, "", 2),,)
                d.AddParameter("@UnitDescription", u.DBValue(GetField(row, "UnitDescription")),,)
                d.AddParameter("@StandardDescription", u.DBValue(GetField(row, "StandardDescription")),,)
                d.AddParameter("@BillingItemID", u.DBValue(GetField(row, "BillingItemID")),,)
                d.AddParameter("@ExpenseAccountNumber", u.DBValue(GetField(row, "ExpenseAccountNumber")),,)
                d.AddParameter("@SalesAccountNumber", u.DBValue(GetField(row, "SalesAccountNumber")),,)
                d.AddParameter("@ClassID", u.DBValue(GetField(row, "ClassID")),,)
                d.AddParameter("@QuantityOnHand", u.DBValue(GetField(row, "QuantityOnHand")),,)
                d.AddParameter("@ItemType", u.OverrideBlank(GetField(row, "ItemType"), 0L, ""),,)
                Try
                    d.ExecNonQuery("spImportItem")
                    ' The procedure uses -1 for a duplicate ItemID and -2 for a missing Class ID.
                    ' Other negative values leave the row without an error message.
                    If d.ReturnValue < 0 Then
                        Select Case d.ReturnValue
                            Case -1
                                AppendError(row, "The Item ID " & GetField(row, "ItemID") & " already exists")
                            Case -2
                                AppendError(row, "Missing Class ID for item " & GetField(row, "ItemID"))
                        End Select
                    End If
                Catch ex As Exception
                    AppendError(row, msSystemError & ex.Message)
                End Try
                If u.OverrideNull(row("SystemErrors")).Length = 0 Then ToDelete.Add(row)
            Next

        Catch ex As Exception
            LogMessage("ImportPurchaseItem: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Checks GL-account rows: AccountNumber and AccountName are required. AccountType is optional,
    ''' but when it is present it must exactly match one of the listed codes.
    ''' </summary>
    Private Function ValidateGLAccount() As Boolean

        Dim row As DataRow

        Try

            u.ErrorClearAll()

            Dim lineCounter As Long
            lineCounter = 1

            For Each row In Data.Rows
                lineCounter = lineCounter + 1

                ' Must have a key
                Required(row, GetField(row, "AccountNumber"), " An account number must be specified")
                Required(row, GetField(row, "AccountName"), " An account name must be specified")

                If Len(u.OverrideNull(GetField(row, "AccountType"))) > 0 Then
                    ' The codes are compared as strings, so "10" passes while "010" and "15" are
                    ' rejected. A listed code falls into an empty Case and needs no action.
                    Select Case u.OverrideNull(GetField(row, "AccountType"))
                        Case "0", "10", "11", "12", "13", "14", "20", "21", "22", "30", "31", "32", "40", "41", "50", "51", "52"
                        Case Else
                            AppendError(row, "The specified account type is not valid")
                    End Select
                End If


            Next

            If LineErrorCount > 0 Then Return False

            Return True
        Catch ex As Exception
            LogMessage("ValidateGLAccount: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Saves each GL account through spImportGLAccount. The procedure's negative return codes are
    ''' turned into row messages, and rows that stay free of errors are queued in ToDelete.
    ''' </summary>
    Private Sub ImportGLAccount()

        Dim row As DataRow

        Try

            Dim liCount As Long
            liCount = 0

            For Each row In Data.Rows
                liCount = liCount + 1
                RaiseEvent MoveLine("GL Accounts", Data.Rows.Count, liCount)

                ' Save it.
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", mlCompanyKey,,)
                d.AddParameter("@AccountNumber", u.DBValue(GetField(row, "AccountNumber")),,)
                d.AddParameter("@AccountName", u.DBValue(GetField(row, "AccountName")),,)
                d.AddParameter("@AccountType", u.DBValue(GetField(row, "AccountType")),,)
                ' Rollup goes through GetYesNo with "0" as its third argument, rather than through
                ' u.DBValue like the other fields.
                d.AddParameter("@Rollup", GetYesNo(row, "Rollup", "0"),,)
                d.AddParameter("@ParentAccountNumber", u.DBValue(GetField(row, "ParentAccountNumber")),,)
                d.AddParameter("@Description", u.DBValue(GetField(row, "Description")),,)
                Try
                    d.ExecNonQuery("spImportGLAccount")
                    ' The known codes are -1 for a duplicate account, -2 for an existing retainer
                    ' account, -3 for an invalid type, -4 and -5 for the rollup parent being the
                    ' wrong kind or not found, and -12 for a parent of a different type. Any code
                    ' not listed here adds no message, so that row is still queued in ToDelete.
                    If d.ReturnValue < 0 Then
                        Select Case d.ReturnValue
                            Case -1
                                AppendError(row, "The GL Account " & GetField(row, "AccountNumber") & " already exists")
                            Case -2
                                AppendError(row, "A Retainer Account already exists")
                            Case -3
                                AppendError(row, "The GL Account " & GetField(row, "AccountNumber") & " is not a valid type")
                            Case -4
                                AppendError(row, "The rollup account specified for " & GetField(row, "AccountNumber") & " is not a rollup account")
                            Case -5
                                AppendError(row, "The rollup account specified for " & GetField(row, "AccountNumber") & " was not found")
                            Case -12
                                AppendError(row, "The Rollup account for " & GetField(row, "AccountNumber") & " is not the same type of account")
                        End Select
                    End If
                Catch ex As Exception
                    AppendError(row, msSystemError & ex.Message)
                End Try
                If u.OverrideNull(row("SystemErrors")).Length = 0 Then ToDelete.Add(row)
            Next

        Catch ex As Exception
            LogMessage("ImportGLAccount: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Payment-term rows need only a Description. The result comes from the error count, as in the
    ''' other validators.
    ''' </summary>
    Private Function ValidatePaymentTerms() As Boolean

        Dim row As DataRow

        Try

            u.ErrorClearAll()

            Dim lineCounter As Long
            lineCounter = 1

            For Each row In Data.Rows
                lineCounter = lineCounter + 1

                ' Must have a key
                Required(row, GetField(row, "Description"), " A description for the term is required")

            Next

            If LineErrorCount > 0 Then Return False

            Return True
        Catch ex As Exception
            LogMessage("ValidatePaymentTerms: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Inserts each payment term through sptPaymentTermsInsert. No return value is checked here, so
    ''' a row is marked failed only when the call throws. Otherwise it is queued in ToDelete.
    ''' </summary>
    Private Sub ImportPaymentTerms()

        Dim row As DataRow
        Dim liCount As Long

        Try

            liCount = 0

            For Each row In Data.Rows
                liCount = liCount + 1
                RaiseEvent MoveLine("Payment Terms", Data.Rows.Count, liCount)

                ' Save it.
                d.RemoveParameters()
                ' The row's Description column is sent as @TermsDescription.
                d.AddParameter("@TermsDescription", u.DBValue(GetField(row, "Description")),,)
                d.AddParameter("@CompanyKey", mlCompanyKey,,)
                ' @oIdentity is declared as an Int output parameter, which the procedure's
                ' signature expects. Its returned value is not read by this method.
                d.AddParameter("@oIdentity", SqlDbType.Int, ParameterDirection.Output)
                Try
                    d.ExecNonQuery("sptPaymentTermsInsert")
                Catch ex As Exception
                    AppendError(row, msSystemError & ex.Message)
                End Try
                If u.OverrideNull(row("SystemErrors")).Length = 0 Then ToDelete.Add(row)
            Next

        Catch ex As Exception
            LogMessage("ImportPaymentTerms: " & ex.Message)
        End Try

    End Sub

End Class

End Namespace
