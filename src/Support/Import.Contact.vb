' Validates and imports contact rows from the import table, where each row names a company and may
' also name a person. ValidateContact reports whether one row passes its checks: required names,
' the 1099 designation and field lengths. ImportContact walks every row of Data. For each row it
' finds or creates the company, then finds or creates the contact under that company, all inside
' the row's own transaction. The resolved keys are written back into the row. Rows that commit are
' queued in ToDelete, and rows left with SystemErrors are rolled back.
Imports WelneLio.Support
Imports DORLEMEX.CustomField
Imports DORLEMEX.Crypto
Imports Newtonsoft.Json
Imports PreMailer.Net
Imports System.Web
Imports nsoftware.InEBank
Imports ITHit.WebDAV.Client
Imports ChilkatDotNet45
Imports DDay.iCal
Imports Google.GData.Client
Imports Google.GData.Contacts
Imports DORLEMEX.Export

Namespace Support

Partial Public Class Import

    ''' <summary>
    ''' Raised by ImportContact before each row, with the label "Contacts", the total row count and
    ''' the row's 1-based position, so a listener can show progress.
    ''' </summary>
    Public Event MoveLine As MoveLineEventHandler

#Region " Managers Section "

#End Region

#Region " Contact Section "
    ''' <summary>
    ''' Returns True only when LineErrorCount is zero after all checks. The checks add errors to the
    ''' row rather than stopping at the first one, so one call can report several problems for the
    ''' same row.
    ''' </summary>
    Public Function ValidateContact(ByVal row As DataRow) As Boolean
        Try

            u.ErrorClearAll()

            ' x is passed unchanged to every ValidLength call below.
            Dim x As Short = 1

            ' A row that gives a CompanyKey needs no names here. Without a key, either a company
            ' name or a full person name must be present: a blank CompanyName with FirstName 'Ann'
            ' and no LastName fails.
            If Len(u.OverrideNull(GetField(row, "CompanyKey"))) = 0 Then
                If Len(u.OverrideNull(GetField(row, "CompanyName"))) = 0 Then
                    Required(row, GetField(row, "Contact_FirstName"), " A First Name is required if no Company Name is specified")
                    Required(row, GetField(row, "Contact_LastName"), " A Last Name is required if no Company Name is specified")
                Else
                    Required(row, GetField(row, "CompanyName"), " A Company name must be specified")
                End If
            End If
            ' Without a UserKey, first and last names must come as a pair, both or neither. A row
            ' with only a company name and no person passes this check.
            If Len(u.OverrideNull(GetField(row, "UserKey"))) = 0 Then
                If Len(u.OverrideNull(GetField(row, "Contact_FirstName"))) > 0 Then
                    Required(row, GetField(row, "Contact_LastName"), " A Last Name is required if a First Name is specified")
                End If
                If Len(u.OverrideNull(GetField(row, "Contact_LastName"))) > 0 Then
                    Required(row, GetField(row, "Contact_FirstName"), " A First Name is required if a Last Name is specified")
                End If
            End If
            ' The 1099 checks run only when a form is given; an empty form skips them even if a
            ' box is filled.
            If Len(u.OverrideNull(GetField(row, "1099Form"))) > 0 Then
                ' Only a lowered value equal to one of the list's values passes.
                If Array.IndexOf(New String() {"none", "misc", "int"}, GetField(row, "1099Form").ToLower) < 0 Then
                    AppendError(row, "The 1099 Designation is not a valid value")
                End If
                ' Every non-empty form value, 'none' included, needs a box.
                If Len(u.OverrideNull(GetField(row, "1099Box"))) = 0 Then
                    AppendError(row, "A 1099 Box is required when importing a 1099 Form")
                End If
                ' Box codes are matched as two-digit strings, so '1' fails where '01' passes. A
                ' form of 'none', or one that failed the list above, gets no box-list check.
                If GetField(row, "1099Form").ToLower = "misc" Then
                    If Array.IndexOf(New String() {"01", "02", "03", "05", "06", "07", "08", "09", "13", "14"}, GetField(row, "1099Box").ToLower) < 0 Then
                        AppendError(row, "The 1099 Box is not a valid value for the form")
                    End If
                End If
                If GetField(row, "1099Form").ToLower = "int" Then
                    If Array.IndexOf(New String() {"01", "02", "03", "05", "06"}, GetField(row, "1099Box").ToLower) < 0 Then
                        AppendError(row, "The 1099 Box is not a valid value for the form")
                    End If
                End If
            End If
            ' Each call checks one column against its own maximum length, and the limits differ by
            ' column: Phone allows 20 but Contact_Phone1 allows 50.
            ValidLength(row, x, "CompanyName", 100)
            ValidLength(row, x, "VendorID", 50)
            ValidLength(row, x, "CustomerID", 50)
            ValidLength(row, x, "Address1", 100)
            ValidLength(row, x, "Address2", 100)
            ValidLength(row, x, "Address3", 100)
            ValidLength(row, x, "City", 100)
            ValidLength(row, x, "State", 50)
            ValidLength(row, x, "PostalCode", 50)
            ValidLength(row, x, "BAddress1", 100)
            ValidLength(row, x, "BAddress2", 100)
            ValidLength(row, x, "BAddress3", 100)
            ValidLength(row, x, "BCity", 100)
            ValidLength(row, x, "BState", 50)
            ValidLength(row, x, "BPostalCode", 50)
            ValidLength(row, x, "WebSite", 100)
            ValidLength(row, x, "DefaultSalesAccount", 100)
            ValidLength(row, x, "Phone", 20)
            ValidLength(row, x, "Fax", 20)
            ValidLength(row, x, "UserDefined1", 250)
            ValidLength(row, x, "UserDefined2", 250)
            ValidLength(row, x, "UserDefined3", 250)
            ValidLength(row, x, "UserDefined4", 250)
            ValidLength(row, x, "UserDefined5", 250)
            ValidLength(row, x, "UserDefined6", 250)
            ValidLength(row, x, "UserDefined7", 250)
            ValidLength(row, x, "UserDefined8", 250)
            ValidLength(row, x, "UserDefined9", 250)
            ValidLength(row, x, "UserDefined10", 250)
            ValidLength(row, x, "Comments", 2000)
            ValidLength(row, x, "EINNumber", 30)
            ValidLength(row, x, "CompanyType", 50)
            ValidLength(row, x, "Contact_FirstName", 100)
            ValidLength(row, x, "Contact_LastName", 100)
            ValidLength(row, x, "Contact_MiddleName", 100)
            ValidLength(row, x, "Contact_Salutation", 10)
            ValidLength(row, x, "Contact_Phone1", 50)
            ValidLength(row, x, "Contact_Phone2", 50)
            ValidLength(row, x, "Contact_Cell", 50)
            ValidLength(row, x, "Contact_Fax", 50)
            ValidLength(row, x, "Contact_Pager", 50)
            ValidLength(row, x, "Contact_Title", 200)
            ValidLength(row, x, "Contact_Email", 100)
            ValidLength(row, x, "Contact_SystemID", 100)
            ValidLength(row, x, "Contact_UserDefined1", 250)
            ValidLength(row, x, "Contact_UserDefined2", 250)
            ValidLength(row, x, "Contact_UserDefined3", 250)
            ValidLength(row, x, "Contact_UserDefined4", 250)
            ValidLength(row, x, "Contact_UserDefined5", 250)
            ValidLength(row, x, "Contact_UserDefined6", 250)
            ValidLength(row, x, "Contact_UserDefined7", 250)
            ValidLength(row, x, "Contact_UserDefined8", 250)
            ValidLength(row, x, "Contact_UserDefined9", 250)
            ValidLength(row, x, "Contact_UserDefined10", 250)

            ' The result rests only on LineErrorCount, not on values returned by the checks above.
            If LineErrorCount > 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            ' An exception is only logged. The function then ends without a Return and so yields
            ' False, the Boolean default.
            LogMessage("ValidateContact: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Each row is handled in a fixed order: company first, then the contact under that company,
    ''' then commit or rollback decided by the row's SystemErrors.
    ''' </summary>
    Public Sub ImportContact()
        Dim row As DataRow
        Dim sCompany As String
        Dim l As Long
        Dim lCompanyKey As Long
        Dim lUserKey As Long
        Dim dv As DataView
        Dim sSQL As String
        Try

            ' l is the 1-based position of the current row, reported through MoveLine.
            l = 1

            ' Accounts are loaded only when at least one of the default account columns is present
            ' in the import.
            If Me.Data.Columns.Contains("DefaultExpenseAccount") Or Me.Data.Columns.Contains("DefaultSalesAccount") Or Me.Data.Columns.Contains("DefaultAPAccount") Then
                GetAccounts()
            End If

            ' Custom field sets are loaded once, before the loop: 'Company' for the header and
            ' 'Contact' for the detail, both under the owner key mlCompanyKey.
            If mbHasCFHeader = True Then
                moCFH.GetFieldSetKey("Company", mlCompanyKey)
                moCFH.GetData()
            End If

            If mbHasCFDetail = True Then
                moCFD.GetFieldSetKey("Contact", mlCompanyKey)
                moCFD.GetData()
            End If

            ' Parameters are cleared once before the loop; every query below is built as literal
            ' SQL text.
            d.RemoveParameters()
            For Each row In Me.Data.Rows
                RaiseEvent MoveLine("Contacts", Me.Data.Rows.Count, l)
                l += 1
                ' The transaction opened here is closed at the bottom of the loop by either a
                ' commit or a rollback.
                d.BeginTransaction()

                ' Without a CompanyKey, the company is matched by ID or by name, and the result
                ' decides between update and insert.
                If Len(GetField(row, "CompanyKey")) = 0 Then
                    ' A blank company name falls back to the person's name: 'Ann' and 'Lee' give
                    ' 'Ann Lee'. That value is used for the name lookup and in the error text
                    ' further down.
                    If Len(GetStrippedField(row, "CompanyName")) = 0 Then
                        sCompany = GetField(row, "Contact_FirstName") & " " & GetField(row, "Contact_LastName")
                    Else
                        sCompany = GetField(row, "CompanyName")
                    End If

                    ' With both IDs, the lookup narrows step by step: both IDs, then VendorID
                    ' alone, then ClientID alone, stopping at the first query that returns rows.
                    ' Every query is limited to companies owned by mlCompanyKey, and single quotes
                    ' in values are doubled.
                    If Len(GetField(row, "VendorID")) > 0 And Len(GetField(row, "ClientID")) > 0 Then
                        sSQL = "Select c.CompanyKey, ISNULL(a.Address1, '') as Address1, a.PostalCode, c.Phone, c.CustomFieldKey from tCompany c (NOLOCK) Left outer join tAddress a (nolock) on c.DefaultAddressKey = a.AddressKey Where c.OwnerCompanyKey = " & mlCompanyKey & " and VendorID = '" & Replace(GetField(row, "VendorID"), "'", "''") & "' and CustomerID = '" & Replace(GetField(row, "ClientID"), "'", "''") & "'"
                        dv = d.ExecuteDataView(CommandType.Text, sSQL)
                        If Not d.Populated Then
                            sSQL = "Select c.CompanyKey, ISNULL(a.Address1, '') as Address1, a.PostalCode, c.Phone, c.CustomFieldKey from tCompany c (NOLOCK) Left outer join tAddress a (nolock) on c.DefaultAddressKey = a.AddressKey Where c.OwnerCompanyKey = " & mlCompanyKey & " and VendorID = '" & Replace(GetField(row, "VendorID"), "'", "''") & "'"
                            dv = d.ExecuteDataView(CommandType.Text, sSQL)
                            If Not d.Populated Then
                                sSQL = "Select c.CompanyKey, ISNULL(a.Address1, '') as Address1, a.PostalCode, c.Phone, c.CustomFieldKey from tCompany c (NOLOCK) Left outer join tAddress a (nolock) on c.DefaultAddressKey = a.AddressKey Where c.OwnerCompanyKey = " & mlCompanyKey & " and CustomerID = '" & Replace(GetField(row, "ClientID"), "'", "''") & "'"
                                dv = d.ExecuteDataView(CommandType.Text, sSQL)
                            End If
                        End If
                    ElseIf Len(GetField(row, "VendorID")) > 0 Then
                        sSQL = "Select c.CompanyKey, ISNULL(a.Address1, '') as Address1, a.PostalCode, c.Phone, c.CustomFieldKey from tCompany c (NOLOCK) Left outer join tAddress a (nolock) on c.DefaultAddressKey = a.AddressKey Where c.OwnerCompanyKey = " & mlCompanyKey & " and VendorID = '" & Replace(GetField(row, "VendorID"), "'", "''") & "'"
                        dv = d.ExecuteDataView(CommandType.Text, sSQL)
                    ElseIf Len(GetField(row, "ClientID")) > 0 Then
                        sSQL = "Select c.CompanyKey, ISNULL(a.Address1, '') as Address1, a.PostalCode, c.Phone, c.CustomFieldKey from tCompany c (NOLOCK) Left outer join tAddress a (nolock) on c.DefaultAddressKey = a.AddressKey Where c.OwnerCompanyKey = " & mlCompanyKey & " and CustomerID = '" & Replace(GetField(row, "ClientID"), "'", "''") & "'"
                        dv = d.ExecuteDataView(CommandType.Text, sSQL)
                    Else    'Array key not available, use the company name
                        sSQL = "Select c.CompanyKey, ISNULL(a.Address1, '') as Address1, a.PostalCode, c.Phone, c.CustomFieldKey from tCompany c (NOLOCK) Left outer join tAddress a (nolock) on c.DefaultAddressKey = a.AddressKey Where c.OwnerCompanyKey = " & mlCompanyKey & " and CompanyName = '" & Replace(sCompany, "'", "''") & "'"
                        dv = d.ExecuteDataView(CommandType.Text, sSQL)
                    End If

                    ' When several companies match, the one whose default Address1 equals the
                    ' row's Address1 is updated. If none does, the filter is cleared and the first
                    ' match is updated anyway. No match inserts a new company.
                    If d.Populated Then
                        If dv.Count > 1 Then
                            ' Example: two matches with Address1 '1 Main' and NULL, and a row with
                            ' a blank Address1. The filter keeps the second, because ISNULL in the
                            ' query turns a missing address into an empty string.
                            dv.RowFilter = "Address1 = '" & Replace(GetField(row, "Address1"), "'", "''") & "'"
                            If dv.Count > 0 Then
                                UpdateCompany(dv(0)("CompanyKey"), u.OverrideNull(dv(0)("CustomFieldKey"), 0), row)
                                lCompanyKey = CType(dv(0)("CompanyKey"), Long)
                            Else
                                dv.RowFilter = ""
                                ' With the filter cleared, dv(0) is the first row of the
                                ' unfiltered result.
                                UpdateCompany(dv(0)("CompanyKey"), u.OverrideNull(dv(0)("CustomFieldKey"), 0), row)
                                lCompanyKey = CType(dv(0)("CompanyKey"), Long)
                            End If
                        ElseIf dv.Count = 1 Then
                            UpdateCompany(dv(0)("CompanyKey"), u.OverrideNull(dv(0)("CustomFieldKey"), 0), row)
                            lCompanyKey = CType(dv(0)("CompanyKey"), Long)
                        Else
                            lCompanyKey = InsertCompany(row)
                        End If
                    Else
                        lCompanyKey = InsertCompany(row)
                    End If
                Else
                    'found the Company Key
                    lCompanyKey = GetField(row, "CompanyKey")
                    ' A supplied key is updated with custom field key 0, since no lookup row is
                    ' available to supply one.
                    UpdateCompany(lCompanyKey, 0, row)
                End If

                ' Writing the key back leaves the resolved company, including a newly inserted
                ' one, in the row itself.
                If Me.Data.Columns.Contains("CompanyKey") Then row("CompanyKey") = lCompanyKey

                ' A row that resolves no contact gets 0, not the key of the row before.
                lUserKey = 0
                ' A supplied UserKey is updated directly. Otherwise a contact is looked up only
                ' when some name is present; a row with neither name gets no contact and keeps
                ' lUserKey at 0.
                If Len(GetField(row, "UserKey")) = 0 Then
                    If Len(GetStrippedField(row, "Contact_FirstName") & GetStrippedField(row, "Contact_LastName")) > 0 Then
                        ' A company key of 0 is treated as a failed company step. No contact is
                        ' attempted, and an error naming sCompany is added instead.
                        If u.OverrideBlank(lCompanyKey) > 0 Then
                            sSQL = "Select UserKey, Phone1, CustomFieldKey from tUser (NOLOCK) Where CompanyKey = " & lCompanyKey
                            sSQL = sSQL & " and FirstName = '" & Replace(GetField(row, "Contact_FirstName"), "'", "''")
                            sSQL = sSQL & "' and LastName = '" & Replace(GetField(row, "Contact_LastName"), "'", "''") & "'"
                            dv = d.ExecuteDataView(CommandType.Text, sSQL)
                            If d.Populated Then
                                ' Contacts with the same first and last name are told apart by
                                ' Phone1, following the company pattern: the filtered first match,
                                ' else the first of all matches, else an insert.
                                If dv.Count > 1 Then
                                    dv.RowFilter = "Phone1 = '" & Replace(GetField(row, "Contact_Phone1"), "'", "''") & "'"
                                    If dv.Count > 0 Then
                                        UpdateContact(dv(0)("UserKey"), u.OverrideNull(dv(0)("CustomFieldKey"), 0), row)
                                        lUserKey = CType(dv(0)("UserKey"), Long)
                                    Else
                                        dv.RowFilter = ""
                                        UpdateContact(dv(0)("UserKey"), u.OverrideNull(dv(0)("CustomFieldKey"), 0), row)
                                        lUserKey = CType(dv(0)("UserKey"), Long)
                                    End If
                                ElseIf dv.Count = 1 Then
                                    UpdateContact(dv(0)("UserKey"), u.OverrideNull(dv(0)("CustomFieldKey"), 0), row)
                                    lUserKey = CType(dv(0)("UserKey"), Long)
                                Else
                                    lUserKey = InsertContact(lCompanyKey, row)
                                End If
                            Else
                                lUserKey = InsertContact(lCompanyKey, row)
                            End If
                        Else
                            AppendError(row, "The company " & sCompany & " could not be added")
                        End If
                    End If
                Else
                    UpdateContact(GetField(row, "UserKey"), 0, row)
                    lUserKey = GetField(row, "UserKey")
                End If

                ' The contact key, or 0 when no contact was resolved, is written back just as the
                ' company key is.
                If Me.Data.Columns.Contains("UserKey") Then row("UserKey") = lUserKey

                ' A row commits only when its SystemErrors column is empty after both steps.
                ' Committed rows are added to ToDelete; rows with errors are rolled back and stay
                ' in Data.
                If u.OverrideNull(row.Item("SystemErrors")).Length = 0 Then
                    d.CommitTransaction()
                    ToDelete.Add(row)
                Else
                    d.RollbackTransaction()
                End If
            Next

            ' dv holds the view from the last query run in the loop, or Nothing if no query ran.
            If Not IsNothing(dv) Then dv.Dispose()

        Catch ex As Exception
            ' An exception ends the loop. The current row's transaction is rolled back, rows
            ' already committed stay committed, and later rows are not processed.
            d.RollbackTransaction()
            LogMessage("ImportContact: " & ex.Message)
        End Try
    End Sub

#End Region

End Class

End Namespace
