Namespace Support
Partial Public Class Import

    ''' <summary>
    ''' Inserts one tCompany row from a pasted row, then optional Default and Billing address rows,
    ''' and returns the new CompanyKey. It returns 0 when the custom field record reports errors,
    ''' and also when an exception is caught, because no Return runs and an Int64 defaults to 0.
    ''' Callers can therefore test for 0. In both cases the reason is passed to AppendError with the
    ''' row.
    ''' </summary>
    Public Function InsertCompany(ByVal row As DataRow) As Int64
        Try
            Dim sSQLA As String
            Dim sSQLVA As String

            Dim sSQLB As String
            Dim sSQLVB As String

            Dim eRow As DataRow

            Dim sSQL As String
            Dim sSQL2 As String
            Dim sSQLCols As String
            Dim sSQLVals As String
            Dim lNewKey As Int64

            Dim bHasAddressA As Boolean = False
            Dim bHasAddressB As Boolean = False
            Dim bAddressBDifferent As Boolean = False

            Dim dvCoType As DataView

            Dim idx As Integer

            ' mlCFHKey is reset for each row, so a company without custom field columns stores
            ' CustomFieldKey 0 rather than the key left by the previous row.
            mlCFHKey = 0

            If mbHasCFHeader Then
                moCFH.ClearErrors()
                ' A new custom field record is created for every row before the company exists,
                ' and its key is written into the company insert below.
                mlCFHKey = moCFH.CreateNew
                For idx = 0 To Data.Columns.Count - 1
                    ' Only column names longer than the ten-character prefix are checked, so a
                    ' column named just CFCompany_ is skipped; the prefix test ignores case.
                    If Data.Columns(idx).ColumnName.Length > 10 Then
                        If Left(Data.Columns(idx).ColumnName, 10).ToUpper = "CFCOMPANY_" Then
                            ' Mid from position 11 strips the prefix, so a column named
                            ' CFCompany_Region updates the custom field Region with this row's
                            ' value.
                            moCFH.UpdateField(Mid(Data.Columns(idx).ColumnName, 11), GetField(row, Data.Columns(idx).ColumnName))
                        End If
                    End If
                Next
                moCFH.Validated = True
                moCFH.ForceUpdate = True
                moCFH.UpdateDatabase()
                ' A custom field failure stops the row before tCompany is touched, returning 0 and
                ' passing the record's ErrorString to AppendError.
                If moCFH.ErrorCount > 0 Then
                    AppendError(row, moCFH.ErrorString)
                    Return 0
                End If
            End If

            ' The company type list is loaded only when the file has a CompanyType column;
            ' otherwise dvCoType stays Nothing and the type lookup below is skipped.
            If Me.Data.Columns.Contains("CompanyType") Then
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)

                dvCoType = d.ExecuteDataView("sptCompanyTypeGetList")
            End If

            'Company
            sSQLCols &= "CompanyName ,"
            ' CompanyName is always in the column list. When it is blank, the contact's first and
            ' last names are used instead, so Ann and Lee give 'Ann Lee', and two blanks give a
            ' single space.
            If Len(GetStrippedField(row, "CompanyName")) > 0 Then
                sSQLVals &= "'" & GetStrippedField(row, "CompanyName") & "' ,"
            Else
                sSQLVals &= "'" & GetStrippedField(row, "Contact_FirstName") & " " & GetStrippedField(row, "Contact_LastName") & "' ,"
            End If

            ' Vendor is always written: a blank cell stores 0, and any other cell is converted by
            ' GetYesNo.
            sSQLCols &= "Vendor ,"
            If Len(GetStrippedField(row, "Vendor")) > 0 Then
                sSQLVals &= GetYesNo(row, "Vendor", 1) & " ,"
            Else
                sSQLVals &= "0 ,"
            End If

            ' From here on, optional columns are added to both lists only when the stripped cell
            ' is non-blank, so a blank cell leaves the column out of the insert.
            If Len(GetStrippedField(row, "VendorID")) > 0 Then
                sSQLCols &= "VendorID ,"
                sSQLVals &= "'" & GetStrippedField(row, "VendorID") & "' ,"
            End If

            If Len(GetStrippedField(row, "EINNumber")) > 0 Then
                sSQLCols &= "EINNumber ,"
                sSQLVals &= "'" & GetStrippedField(row, "EINNumber") & "' ,"
            End If

            If Len(GetStrippedField(row, "1099Form")) > 0 Then
                sSQLCols &= "Type1099 ,"

                ' The form text is matched without regard to case: misc stores 1, int stores 2,
                ' and any other text stores 0.
                Select Case GetStrippedField(row, "1099Form").ToLower
                    Case "misc"
                        sSQLVals &= "1 ,"
                    Case "int"
                        sSQLVals &= "2 ,"
                    Case Else
                        sSQLVals &= "0 ,"
                End Select

                ' Box1099 is written whenever a form is given, as empty quotes when 1099Box is
                ' blank.
                sSQLCols &= "Box1099 ,"
                sSQLVals &= "'" & GetStrippedField(row, "1099Box") & "' ,"
            End If

            If Len(GetStrippedField(row, "Client")) > 0 Then
                sSQLCols &= "BillableClient ,"
                sSQLVals &= GetYesNo(row, "Client", 1) & " ,"
            End If

            If Len(GetStrippedField(row, "ClientID")) > 0 Then
                sSQLCols &= "CustomerID ,"
                sSQLVals &= "'" & GetStrippedField(row, "ClientID") & "' ,"
            End If

            If Len(GetStrippedField(row, "CompanyType")) > 0 Then
                If Not IsNothing(dvCoType) Then
                    ' The type is matched by exact name in the loaded list. A name that is not
                    ' found leaves CompanyTypeKey out of the insert rather than failing the row.
                    dvCoType.RowFilter = "CompanyTypeName = '" & GetStrippedField(row, "CompanyType") & "'"
                    If dvCoType.Count > 0 Then
                        sSQLCols &= "CompanyTypeKey ,"
                        sSQLVals &= dvCoType(0)("CompanyTypeKey") & " ,"
                    End If
                End If
            End If

            ' Each account cell is resolved by GetAccount, and the result is inserted unquoted as
            ' the key.
            If Len(GetStrippedField(row, "DefaultExpenseAccount")) > 0 Then
                sSQLCols &= "DefaultExpenseAccountKey ,"
                sSQLVals &= GetAccount(GetStrippedField(row, "DefaultExpenseAccount")) & " ,"
            End If

            If Len(GetStrippedField(row, "DefaultSalesAccount")) > 0 Then
                sSQLCols &= "DefaultSalesAccountKey ,"
                sSQLVals &= GetAccount(GetStrippedField(row, "DefaultSalesAccount")) & " ,"
            End If

            If Len(GetStrippedField(row, "DefaultAPAccount")) > 0 Then
                sSQLCols &= "DefaultAPAccountKey ,"
                sSQLVals &= GetAccount(GetStrippedField(row, "DefaultAPAccount")) & " ,"
            End If

            ' Numeric columns are inserted without quotes after passing through SqlNumber.
            If Len(GetStrippedField(row, "HourlyRate")) > 0 Then
                sSQLCols &= "HourlyRate ,"
                sSQLVals &= SqlNumber(GetStrippedField(row, "HourlyRate")) & " ,"
            End If

            If Len(GetStrippedField(row, "TermsPercent")) > 0 Then
                sSQLCols &= "TermsPercent ,"
                sSQLVals &= SqlNumber(GetStrippedField(row, "TermsPercent")) & " ,"
            End If

            If Len(GetStrippedField(row, "TermsDays")) > 0 Then
                sSQLCols &= "TermsDays ,"
                sSQLVals &= SqlNumber(GetStrippedField(row, "TermsDays")) & " ,"
            End If

            If Len(GetStrippedField(row, "TermsNet")) > 0 Then
                sSQLCols &= "TermsNet ,"
                sSQLVals &= SqlNumber(GetStrippedField(row, "TermsNet")) & " ,"
            End If

            If Len(GetStrippedField(row, "WebSite")) > 0 Then
                sSQLCols &= "WebSite ,"
                sSQLVals &= "'" & GetStrippedField(row, "WebSite") & "' ,"
            End If

            If Len(GetStrippedField(row, "Phone")) > 0 Then
                sSQLCols &= "Phone ,"
                sSQLVals &= "'" & GetStrippedField(row, "Phone") & "' ,"
            End If

            If Len(GetStrippedField(row, "Fax")) > 0 Then
                sSQLCols &= "Fax ,"
                sSQLVals &= "'" & GetStrippedField(row, "Fax") & "' ,"
            End If

            If Len(GetStrippedField(row, "UserDefined1")) > 0 Then
                sSQLCols &= "UserDefined1 ,"
                sSQLVals &= "'" & GetStrippedField(row, "UserDefined1") & "' ,"
            End If

            If Len(GetStrippedField(row, "UserDefined2")) > 0 Then
                sSQLCols &= "UserDefined2 ,"
                sSQLVals &= "'" & GetStrippedField(row, "UserDefined2") & "' ,"
            End If

            If Len(GetStrippedField(row, "UserDefined3")) > 0 Then
                sSQLCols &= "UserDefined3 ,"
                sSQLVals &= "'" & GetStrippedField(row, "UserDefined3") & "' ,"
            End If

            If Len(GetStrippedField(row, "UserDefined4")) > 0 Then
                sSQLCols &= "UserDefined4 ,"
                sSQLVals &= "'" & GetStrippedField(row, "UserDefined4") & "' ,"
            End If

            If Len(GetStrippedField(row, "UserDefined5")) > 0 Then
                sSQLCols &= "UserDefined5 ,"
                sSQLVals &= "'" & GetStrippedField(row, "UserDefined5") & "' ,"
            End If

            If Len(GetStrippedField(row, "UserDefined6")) > 0 Then
                sSQLCols &= "UserDefined6 ,"
                sSQLVals &= "'" & GetStrippedField(row, "UserDefined6") & "' ,"
            End If

            If Len(GetStrippedField(row, "UserDefined7")) > 0 Then
                sSQLCols &= "UserDefined7 ,"
                sSQLVals &= "'" & GetStrippedField(row, "UserDefined7") & "' ,"
            End If

            If Len(GetStrippedField(row, "UserDefined8")) > 0 Then
                sSQLCols &= "UserDefined8 ,"
                sSQLVals &= "'" & GetStrippedField(row, "UserDefined8") & "' ,"
            End If

            If Len(GetStrippedField(row, "UserDefined9")) > 0 Then
                sSQLCols &= "UserDefined9 ,"
                sSQLVals &= "'" & GetStrippedField(row, "UserDefined9") & "' ,"
            End If

            If Len(GetStrippedField(row, "UserDefined10")) > 0 Then
                sSQLCols &= "UserDefined10 ,"
                sSQLVals &= "'" & GetStrippedField(row, "UserDefined10") & "' ,"
            End If

            ' Description takes priority over Comments. Comments is used only when Description is
            ' blank, and both map to the Comments column.
            If Len(GetStrippedField(row, "Description")) > 0 Then
                sSQLCols &= "Comments ,"
                sSQLVals &= "'" & GetStrippedField(row, "Description") & "' ,"
            Else
                If Len(GetStrippedField(row, "Comments")) > 0 Then
                    sSQLCols &= "Comments ,"
                    sSQLVals &= "'" & GetStrippedField(row, "Comments") & "' ,"
                End If
            End If

            ' CustomFieldKey holds the key created above, or 0 when the file has no custom field
            ' header.
            sSQLCols &= "CustomFieldKey ,"
            sSQLVals &= mlCFHKey & " ,"

            ' Every earlier piece ends with a comma, so these fixed columns must come last to
            ' close both lists without a trailing comma.
            sSQLCols &= "Active, OwnerCompanyKey, ContactOwnerKey, DateAdded, DateUpdated"
            ' Active is 1, and the owner values come from mlCompanyKey and mlUserKey. DateAdded
            ' and DateUpdated both get the local time minus ten minutes, formatted as yyyyMMdd
            ' HH:mm:ss with the invariant culture. For example, a row imported at 14:30:00 is
            ' stamped 14:20:00.
            sSQLVals &= "1 ," & mlCompanyKey & ", " & mlUserKey & ", '" & Now.AddMinutes(-10).ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Now.AddMinutes(-10).ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"


            ' The insert and the identity select run in one batch, so the select returns the key
            ' produced by this insert.
            sSQL = "Insert Into tCompany (" & sSQLCols & ") Values (" & sSQLVals & ")" & vbcrlf & " Select @@Identity as CompanyKey"

            eRow = d.ExecuteDataRow(CommandType.Text, sSQL)
            ' lNewKey is the CompanyKey used by both address rows and returned to the caller.
            lNewKey = eRow("CompanyKey")

            'Address
            If Len(GetStrippedField(row, "Address1")) > 0 Then
                bHasAddressA = True
                sSQLA &= "Address1 ,"
                sSQLVA &= "'" & GetStrippedField(row, "Address1") & "' ,"
            End If

            If Len(GetStrippedField(row, "Address2")) > 0 Then
                bHasAddressA = True
                sSQLA &= "Address2 ,"
                sSQLVA &= "'" & GetStrippedField(row, "Address2") & "' ,"
            End If

            If Len(GetStrippedField(row, "Address3")) > 0 Then
                bHasAddressA = True
                sSQLA &= "Address3 ,"
                sSQLVA &= "'" & GetStrippedField(row, "Address3") & "' ,"
            End If

            If Len(GetStrippedField(row, "City")) > 0 Then
                bHasAddressA = True
                sSQLA &= "City ,"
                sSQLVA &= "'" & GetStrippedField(row, "City") & "' ,"
            End If

            If Len(GetStrippedField(row, "State")) > 0 Then
                bHasAddressA = True
                sSQLA &= "State ,"
                sSQLVA &= "'" & GetStrippedField(row, "State") & "' ,"
            End If

            If Len(GetStrippedField(row, "PostalCode")) > 0 Then
                bHasAddressA = True
                sSQLA &= "PostalCode ,"
                sSQLVA &= "'" & GetStrippedField(row, "PostalCode") & "' ,"
            End If

            If Len(GetStrippedField(row, "Country")) > 0 Then
                bHasAddressA = True
                sSQLA &= "Country ,"
                sSQLVA &= "'" & GetStrippedField(row, "Country") & "' ,"
            End If

            ' Billing fields carry a B prefix and map to the same tAddress columns as the default
            ' fields.
            If Len(GetStrippedField(row, "BAddress1")) > 0 Then
                bHasAddressB = True
                sSQLB &= "Address1 ,"
                sSQLVB &= "'" & GetStrippedField(row, "BAddress1") & "' ,"
                ' bAddressBDifferent is set only when a non-blank billing field differs from its
                ' default counterpart, and blank billing fields never set it. For example, BCity
                ' Paris with City Paris and no other B fields inserts no Billing row, while BCity
                ' Lyon with City Paris does.
                If GetStrippedField(row, "BAddress1") <> GetStrippedField(row, "Address1") Then
                    bAddressBDifferent = True
                End If
            End If

            If Len(GetStrippedField(row, "BAddress2")) > 0 Then
                bHasAddressB = True
                sSQLB &= "Address2 ,"
                sSQLVB &= "'" & GetStrippedField(row, "BAddress2") & "' ,"
                If GetStrippedField(row, "BAddress2") <> GetStrippedField(row, "Address2") Then
                    bAddressBDifferent = True
                End If
            End If

            If Len(GetStrippedField(row, "BAddress3")) > 0 Then
                bHasAddressB = True
                sSQLB &= "Address3 ,"
                sSQLVB &= "'" & GetStrippedField(row, "BAddress3") & "' ,"
                If GetStrippedField(row, "BAddress3") <> GetStrippedField(row, "Address3") Then
                    bAddressBDifferent = True
                End If
            End If

            If Len(GetStrippedField(row, "BCity")) > 0 Then
                bHasAddressB = True
                sSQLB &= "City ,"
                sSQLVB &= "'" & GetStrippedField(row, "BCity") & "' ,"
                If GetStrippedField(row, "BCity") <> GetStrippedField(row, "City") Then
                    bAddressBDifferent = True
                End If
            End If

            If Len(GetStrippedField(row, "BState")) > 0 Then
                bHasAddressB = True
                sSQLB &= "State ,"
                sSQLVB &= "'" & GetStrippedField(row, "BState") & "' ,"
                If GetStrippedField(row, "BState") <> GetStrippedField(row, "State") Then
                    bAddressBDifferent = True
                End If
            End If

            If Len(GetStrippedField(row, "BPostalCode")) > 0 Then
                bHasAddressB = True
                sSQLB &= "PostalCode ,"
                sSQLVB &= "'" & GetStrippedField(row, "BPostalCode") & "' ,"
                If GetStrippedField(row, "BPostalCode") <> GetStrippedField(row, "PostalCode") Then
                    bAddressBDifferent = True
                End If
            End If

            If Len(GetStrippedField(row, "BCountry")) > 0 Then
                bHasAddressB = True
                sSQLB &= "Country ,"
                sSQLVB &= "'" & GetStrippedField(row, "BCountry") & "' ,"
                If GetStrippedField(row, "BCountry") <> GetStrippedField(row, "Country") Then
                    bAddressBDifferent = True
                End If
            End If

            ' Both address statements share these fixed columns. Entity and EntityKey are NULL,
            ' and AddressName tells Default from Billing. The trailing comma is closed by Active
            ' below.
            sSQLB &= "OwnerCompanyKey, CompanyKey, Entity, EntityKey, AddressName,"
            sSQLVB &= mlCompanyKey & ", " & lNewKey & ", NULL, NULL, 'Billing',"

            sSQLA &= "OwnerCompanyKey, CompanyKey, Entity, EntityKey, AddressName,"
            sSQLVA &= mlCompanyKey & ", " & lNewKey & ", NULL, NULL, 'Default',"

            ' The Default row is inserted first, so ManageAddressKeys finds its key already set
            ' when a Billing row follows.
            If bHasAddressA Then
                sSQLA &= "Active"
                sSQLVA &= "1"

                sSQL = "Insert Into tAddress (" & sSQLA & ") Values (" & sSQLVA & ")" & vbcrlf & " Select @@Identity as AddressKey"

                eRow = d.ExecuteDataRow(CommandType.Text, sSQL)
                Dim alKey As Int64 = eRow("AddressKey")
                ManageAddressKeys(lNewKey, alKey, "Default")
                bHasAddressA = False
            End If

            ' A billing address equal to the default is not stored, and the company then relies on
            ' the Default row alone.
            If bHasAddressB And bAddressBDifferent Then
                sSQLB &= "Active"
                sSQLVB &= "1"

                sSQL2 = "Insert Into tAddress (" & sSQLB & ") Values (" & sSQLVB & ")" & vbcrlf & " Select @@Identity as AddressKey"

                eRow = d.ExecuteDataRow(CommandType.Text, sSQL2)
                Dim alKey As Int64 = eRow("AddressKey")
                ' When no default fields were given, this Billing address also becomes the
                ' company's default through ManageAddressKeys.
                ManageAddressKeys(lNewKey, alKey, "Billing")
                bHasAddressB = False
            End If

            Return lNewKey
        Catch ex As Exception
            ' The exception text is logged and added to the row. The function then returns 0,
            ' since no Return statement runs.
            LogMessage("InsertCompany: " & ex.Message)
            AppendError(row, "InsertCompany: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Points tCompany at a newly inserted address without overwriting keys that are already set. A
    ''' Default address fills only DefaultAddressKey. A Billing address fills BillingAddressKey, and
    ''' also DefaultAddressKey when that is still empty.
    ''' </summary>
    Public Sub ManageAddressKeys(ByVal CK As Int32, ByVal AddressKey As Int64, ByVal KeyType As String)

        Try
            Dim eRow As DataRow

            ' Both keys are read once before any update, so the checks below work on the values as
            ' they were before this call.
            eRow = d.ExecuteDataRow(CommandType.Text, "Select DefaultAddressKey, BillingAddressKey from tCompany (nolock) where CompanyKey = " & CK)

            If KeyType = "Default" Then
                If eRow.IsNull("DefaultAddressKey") Then
                    d.ExecNonQuery(CommandType.Text, "Update tCompany Set DefaultAddressKey = " & AddressKey & "Where CompanyKey = " & CK)
                End If
            End If

            If KeyType = "Billing" Then
                If eRow.IsNull("BillingAddressKey") Then
                    d.ExecNonQuery(CommandType.Text, "Update tCompany Set BillingAddressKey = " & AddressKey & "Where CompanyKey = " & CK)
                End If
                If eRow.IsNull("DefaultAddressKey") Then
                    d.ExecNonQuery(CommandType.Text, "Update tCompany Set DefaultAddressKey = " & AddressKey & "Where CompanyKey = " & CK)
                End If
            End If

        Catch ex As Exception
            ' Failures here are only logged. The pasted row gets no error text, and InsertCompany
            ' still returns the new key.
            LogMessage("ManageAddressKeys: " & ex.Message)
        End Try

    End Sub

End Class
End Namespace
