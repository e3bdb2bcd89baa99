Namespace Support
Partial Public Class Import

#Region "Account"

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  '''   Import Company information for to a given company
  ''' </summary>
  ''' --------------------------------------------------------------------------------
  Public Sub UpdateCompany(ByVal CompanyKey As Long,
                           ByVal CustomFieldKey As Int64,
                           ByVal row As DataRow)

    ' The method updates the company columns first and then the address rows. Each column is
    ' written only when the import row has a non-empty stripped value for it, so blank cells leave
    ' the stored values unchanged. A custom-field error stops the method before the SQL is built.
    ' Any exception goes to the Catch at the end, so callers never see a throw and must check the
    ' row's errors instead.
    Try
      Dim sSQL As String
      Dim sSQLBilling As String

      ' The shipping address uses three strings. sAddressValues holds "Column = 'value' ," pairs
      ' for an UPDATE. sAddressNames holds the column list for an INSERT, and sFields holds the
      ' values in the same order. The strings that start with B hold the same three things for the
      ' billing address.
      Dim sAddressNames As String = ""
      Dim sAddressValues As String = ""
      Dim sFields As String = ""
      Dim sValues As String = ""

      Dim sBAddressNames As String = ""
      Dim sBAddressValues As String = ""
      Dim sBFields As String = ""
      Dim sBValues As String = ""

      Dim bHasBilling As Boolean = False
      Dim bHasShipping As Boolean = False
      Dim bHasCompanyType As Boolean = False

      Dim iCount As Integer
      ' This flag is set only when a non-empty billing column differs from its shipping column.
      ' With no existing billing address, a new billing row is inserted only when the flag is set.
      Dim bIsDifferent As Boolean = False

      '' Handle custom fields
      If mbHasCFHeader Then

        ' Clearing first means the ErrorCount check below reflects only this import row.
        moCFH.ClearErrors()

        '' Add a custom field
        If CustomFieldKey > 0 Then
          '' required fields have been setup in the Custom Fields Grid
          '' do an update
          moCFH.ObjectFieldSetKey = CustomFieldKey
          ' With a key from the grid, the existing record is loaded before its fields change. The
          ' key is kept in mlCFHKey so the tCompany update can link it.
          moCFH.GetData()
          mlCFHKey = CustomFieldKey
        Else
          ' Without a key, the value returned by CreateNew becomes the key that is linked to the
          ' company.
          mlCFHKey = moCFH.CreateNew()
        End If

        ' A column such as "CFCompany_Region" passes "Region" as the field name, because Mid is
        ' 1-based and position 11 is the first character after the prefix. The prefix match
        ' ignores case. A column named exactly "CFCOMPANY_" has length 10 and is skipped.
        For iCount = 0 To Data.Columns.Count - 1
          If Data.Columns(iCount).ColumnName.Length > 10 Then
            If Left(Data.Columns(iCount).ColumnName, 10).ToUpper = "CFCOMPANY_" Then ' Custom Field
              moCFH.UpdateField(Mid(Data.Columns(iCount).ColumnName, 11), GetField(row, Data.Columns(iCount).ColumnName))
            End If
          End If
        Next

        moCFH.Validated = True
        moCFH.UpdateDatabase()

        ' When a custom-field error occurs, tCompany and tAddress are left untouched. The error
        ' text is attached to the import row and the method returns.
        If moCFH.ErrorCount > 0 Then
          AppendError(row, moCFH.ErrorString)
          Exit Sub
        End If

      End If

      ' This view is filled only when a CompanyType column exists. Otherwise it stays Nothing, and
      ' the IsNothing check below guards that case.
      Dim udtCompanyTypes As DataView

      '' Need to get list of Company Types
      If Data.Columns.Contains("CompanyType") Then
        d.RemoveParameters()
        ' The list is fetched with mlCompanyKey, the same value later written as OwnerCompanyKey,
        ' not with the CompanyKey argument.
        d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
        udtCompanyTypes = d.ExecuteDataView("sptCompanyTypeGetList")
      End If

      ' Each fragment ends in a comma. The DateUpdated fragment added last has no comma, which
      ' closes the SET list correctly.
      sSQL = ""
      '' Begin building the query
      If Len(GetStrippedField(row, "CompanyName")) > 0 Then
        sSQL &= "CompanyName = '" & GetStrippedField(row, "CompanyName") & "' ,"
      End If

      If Len(GetStrippedField(row, "VendorID")) > 0 Then
        ' A non-empty VendorID also sets Vendor to 1.
        sSQL &= "Vendor = 1, VendorID = '" & GetStrippedField(row, "VendorID") & "' ,"
      End If

      If Len(GetStrippedField(row, "EINNumber")) > 0 Then
        sSQL &= "EINNumber = '" & GetStrippedField(row, "EINNumber") & "' ,"
      End If

      If Len(GetStrippedField(row, "1099Form")) > 0 Then
        ' "MISC" in any case gives 1 and "int" gives 2. Any other non-empty text gives 0. Box1099
        ' is then written from the 1099Box column even when that column is blank.
        Select Case GetStrippedField(row, "1099Form").ToLower
          Case "misc"
            sSQL &= "Type1099 = 1, "

          Case "int"
            sSQL &= "Type1099 = 2, "

          Case Else
            sSQL &= "Type1099 = 0, "

        End Select
        sSQL &= "Box1099 = '" & GetStrippedField(row, "1099Box") & "' ,"
      End If

      If Len(GetStrippedField(row, "CompanyType")) > 0 Then
        If Not IsNothing(udtCompanyTypes) Then
          ' The first row whose name matches is used. If no company type matches, no
          ' CompanyTypeKey is written and no error is recorded for the row.
          udtCompanyTypes.RowFilter = "CompanyTypeName = '" & GetStrippedField(row, "CompanyType") & "'"
          If udtCompanyTypes.Count > 0 Then
            sSQL &= "CompanyTypeKey = " & udtCompanyTypes(0)("CompanyTypeKey") & " ,"
          End If
        End If
      End If

      If Len(GetStrippedField(row, "ClientID")) > 0 Then
        ' A ClientID both marks the company as billable and sets CustomerID.
        sSQL &= "BillableClient = 1, CustomerID = '" & GetStrippedField(row, "ClientID") & "' ,"
      End If

      If Len(GetStrippedField(row, "DefaultExpenseAccount")) > 0 Then
        ' GetAccount turns the account text into a key. The key is placed in the SQL unquoted, as
        ' a number.
        sSQL &= "DefaultExpenseAccountKey = " & GetAccount(GetStrippedField(row, "DefaultExpenseAccount")) & " ,"
      End If

      If Len(GetStrippedField(row, "DefaultSalesAccount")) > 0 Then
        sSQL &= "DefaultSalesAccountKey = " & GetAccount(GetStrippedField(row, "DefaultSalesAccount")) & " ,"
      End If

      If Len(GetStrippedField(row, "DefaultAPAccount")) > 0 Then
        sSQL &= "DefaultAPAccountKey = " & GetAccount(GetStrippedField(row, "DefaultAPAccount")) & " ,"
      End If

      If Len(GetStrippedField(row, "TermsPercent")) > 0 Then
        ' The terms values go through SqlNumber and are written unquoted.
        sSQL &= "TermsPercent = " & SqlNumber(GetStrippedField(row, "TermsPercent")) & " ,"
      End If

      If Len(GetStrippedField(row, "TermsDays")) > 0 Then
        sSQL &= "TermsDays = " & SqlNumber(GetStrippedField(row, "TermsDays")) & " ,"
      End If

      If Len(GetStrippedField(row, "TermsNet")) > 0 Then
        sSQL &= "TermsNet = " & SqlNumber(GetStrippedField(row, "TermsNet")) & " ,"
      End If

      If Len(GetStrippedField(row, "WebSite")) > 0 Then
        sSQL &= "WebSite = '" & GetStrippedField(row, "WebSite") & "' ,"
      End If

      If Len(GetStrippedField(row, "Phone")) > 0 Then
        sSQL &= "Phone = '" & GetStrippedField(row, "Phone") & "' ,"
      End If

      If Len(GetStrippedField(row, "Fax")) > 0 Then
        sSQL &= "Fax = '" & GetStrippedField(row, "Fax") & "' ,"
      End If

      If Len(GetStrippedField(row, "UserDefined1")) > 0 Then
        sSQL &= "UserDefined1 = '" & GetStrippedField(row, "UserDefined1") & "' ,"
      End If

      If Len(GetStrippedField(row, "UserDefined2")) > 0 Then
        sSQL &= "UserDefined2 = '" & GetStrippedField(row, "UserDefined2") & "' ,"
      End If

      If Len(GetStrippedField(row, "UserDefined3")) > 0 Then
        sSQL &= "UserDefined3 = '" & GetStrippedField(row, "UserDefined3") & "' ,"
      End If

      If Len(GetStrippedField(row, "UserDefined4")) > 0 Then
        sSQL &= "UserDefined4 = '" & GetStrippedField(row, "UserDefined4") & "' ,"
      End If

      If Len(GetStrippedField(row, "UserDefined5")) > 0 Then
        sSQL &= "UserDefined5 = '" & GetStrippedField(row, "UserDefined5") & "' ,"
      End If

      If Len(GetStrippedField(row, "UserDefined6")) > 0 Then
        sSQL &= "UserDefined6 = '" & GetStrippedField(row, "UserDefined6") & "' ,"
      End If

      If Len(GetStrippedField(row, "UserDefined7")) > 0 Then
        sSQL &= "UserDefined7 = '" & GetStrippedField(row, "UserDefined7") & "' ,"
      End If

      If Len(GetStrippedField(row, "UserDefined8")) > 0 Then
        sSQL &= "UserDefined8 = '" & GetStrippedField(row, "UserDefined8") & "' ,"
      End If

      If Len(GetStrippedField(row, "UserDefined9")) > 0 Then
        sSQL &= "UserDefined9 = '" & GetStrippedField(row, "UserDefined9") & "' ,"
      End If

      If Len(GetStrippedField(row, "UserDefined10")) > 0 Then
        sSQL &= "UserDefined10 = '" & GetStrippedField(row, "UserDefined10") & "' ,"
      End If

      ' Description takes precedence over Comments. Both fill the Comments column, and the
      ' Comments column is read only when Description is empty.
      If Len(GetStrippedField(row, "Description")) > 0 Then
        sSQL &= "Comments = '" & GetStrippedField(row, "Description") & "' ,"
      ElseIf Len(GetStrippedField(row, "Comments")) > 0 Then
        sSQL &= "Comments = '" & GetStrippedField(row, "Comments") & "' ,"
      End If

      ' CustomFieldKey and DateUpdated are appended only when at least one company column was set.
      ' A row that carries only custom fields or addresses therefore never runs this UPDATE and
      ' never links the custom-field key.
      If Len(sSQL) > 0 Then
        If mlCFHKey > 0 Then
          sSQL &= "CustomFieldKey = " & mlCFHKey & " ,"
        End If
        ' The timestamp is ten minutes before the local clock. For example, 14:05:00 becomes
        ' 13:55:00. Formatting with the invariant culture keeps the literal the same on every
        ' machine culture.
        sSQL &= "DateUpdated = '" & Now.AddMinutes(-10).ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"

        ' For example, with only CompanyName "Name" and mlCFHKey 0, the result is "Update tCompany
        ' Set CompanyName = 'Name' ,DateUpdated = '...' Where CompanyKey = 42". The check at the
        ' early exit below then measures this full statement.
        sSQL = "Update tCompany " &
               "Set " & sSQL &
               " Where CompanyKey = " & CompanyKey

        d.ExecNonQuery(CommandType.Text, sSQL)
      End If

      '' Handle Primary (Shipping) information
      If Len(GetStrippedField(row, "Address1")) > 0 Then
        bHasShipping = True
        sAddressValues &= "Address1 = '" & GetStrippedField(row, "Address1") & "' ,"
        sAddressNames &= "Address1 ,"
        sFields &= "'" & GetStrippedField(row, "Address1") & "' ,"
      End If

      If Len(GetStrippedField(row, "Address2")) > 0 Then
        bHasShipping = True
        sAddressValues &= "Address2 = '" & GetStrippedField(row, "Address2") & "' ,"
        sAddressNames &= "Address2 ,"
        sFields &= "'" & GetStrippedField(row, "Address2") & "' ,"
      End If

      If Len(GetStrippedField(row, "Address3")) > 0 Then
        bHasShipping = True
        sAddressValues &= "Address3 = '" & GetStrippedField(row, "Address3") & "' ,"
        sAddressNames &= "Address3 ,"
        sFields &= "'" & GetStrippedField(row, "Address3") & "' ,"
      End If

      If Len(GetStrippedField(row, "City")) > 0 Then
        bHasShipping = True
        sAddressValues &= "City = '" & GetStrippedField(row, "City") & "' ,"
        sAddressNames &= "City ,"
        sFields &= "'" & GetStrippedField(row, "City") & "' ,"
      End If

      If Len(GetStrippedField(row, "State")) > 0 Then
        bHasShipping = True
        sAddressValues &= "State = '" & GetStrippedField(row, "State") & "' ,"
        sAddressNames &= "State ,"
        sFields &= "'" & GetStrippedField(row, "State") & "' ,"
      End If

      If Len(GetStrippedField(row, "PostalCode")) > 0 Then
        bHasShipping = True
        sAddressValues &= "PostalCode = '" & GetStrippedField(row, "PostalCode") & "' ,"
        sAddressNames &= "PostalCode ,"
        sFields &= "'" & GetStrippedField(row, "PostalCode") & "' ,"
      End If

      If Len(GetStrippedField(row, "Country")) > 0 Then
        bHasShipping = True
        sAddressValues &= "Country = '" & GetStrippedField(row, "Country") & "' ,"
        sAddressNames &= "Country ,"
        sFields &= "'" & GetStrippedField(row, "Country") & "' ,"
      End If

      '' Handle Billing information
      If Len(GetStrippedField(row, "BAddress1")) > 0 Then
        bHasBilling = True
        sBAddressValues &= "Address1= '" & GetStrippedField(row, "BAddress1") & "' ,"
        sBAddressNames &= "Address1 ,"
        sBFields &= "'" & GetStrippedField(row, "BAddress1") & "' ,"
        If GetStrippedField(row, "BAddress1") <> GetStrippedField(row, "Address1") Then
          bIsDifferent = True
        End If
      End If

      If Len(GetStrippedField(row, "BAddress2")) > 0 Then
        bHasBilling = True
        sBAddressValues &= "Address2= '" & GetStrippedField(row, "BAddress2") & "' ,"
        sBAddressNames &= "Address2 ,"
        sBFields &= "'" & GetStrippedField(row, "BAddress2") & "' ,"
        If GetStrippedField(row, "BAddress2") <> GetStrippedField(row, "Address2") Then
          bIsDifferent = True
        End If
      End If

      If Len(GetStrippedField(row, "BAddress3")) > 0 Then
        bHasBilling = True
        sBAddressValues &= "Address3= '" & GetStrippedField(row, "BAddress3") & "' ,"
        sBAddressNames &= "Address3 ,"
        sBFields &= "'" & GetStrippedField(row, "BAddress3") & "' ,"
        If GetStrippedField(row, "BAddress3") <> GetStrippedField(row, "Address3") Then
          bIsDifferent = True
        End If
      End If

      If Len(GetStrippedField(row, "BCity")) > 0 Then
        bHasBilling = True
        sBAddressValues &= "City = '" & GetStrippedField(row, "BCity") & "' ,"
        sBAddressNames &= "City ,"
        sBFields &= "'" & GetStrippedField(row, "BCity") & "' ,"
        If GetStrippedField(row, "BCity") <> GetStrippedField(row, "City") Then
          bIsDifferent = True
        End If
      End If

      If Len(GetStrippedField(row, "BState")) > 0 Then
        bHasBilling = True
        sBAddressValues &= "State = '" & GetStrippedField(row, "BState") & "' ,"
        sBAddressNames &= "State ,"
        sBFields &= "'" & GetStrippedField(row, "BState") & "' ,"
        If GetStrippedField(row, "BState") <> GetStrippedField(row, "State") Then
          bIsDifferent = True
        End If
      End If

      If Len(GetStrippedField(row, "BPostalCode")) > 0 Then
        bHasBilling = True
        sBAddressValues &= "PostalCode = '" & GetStrippedField(row, "BPostalCode") & "' ,"
        sBAddressNames &= "PostalCode ,"
        sBFields &= "'" & GetStrippedField(row, "BPostalCode") & "' ,"
        If GetStrippedField(row, "BPostalCode") <> GetStrippedField(row, "PostalCode") Then
          bIsDifferent = True
        End If
      End If

      If Len(GetStrippedField(row, "BCountry")) > 0 Then
        bHasBilling = True
        sBAddressValues &= "Country = '" & GetStrippedField(row, "BCountry") & "' ,"
        sBAddressNames &= "Country ,"
        sBFields &= "'" & GetStrippedField(row, "BCountry") & "' ,"
        If GetStrippedField(row, "BCountry") <> GetStrippedField(row, "Country") Then
          bIsDifferent = True
        End If
      End If

      ' The same key columns are appended to both INSERT lists: owner key, company key, NULL
      ' Entity and EntityKey, and the address name. The list ends with Active and 1, which absorbs
      ' the trailing comma of the last field.
      sBAddressNames &= "OwnerCompanyKey, CompanyKey, Entity, EntityKey, AddressName,"
      sBFields &= mlCompanyKey & ", " & CompanyKey & ", NULL, NULL, 'Billing',"

      sAddressNames &= "OwnerCompanyKey, CompanyKey, Entity, EntityKey, AddressName,"
      sFields &= mlCompanyKey & ", " & CompanyKey & ", NULL, NULL, 'Default',"

      ' Manipulate the Strings.
      sAddressValues &= "Active = 1"
      ' Ending each SET list with "Active = 1" consumes the trailing comma. With no address
      ' fields, the SET list is only "Active = 1".
      sBAddressValues &= "Active = 1"

      sBAddressNames &= "Active"
      sBFields &= "1"

      sAddressNames &= "Active"
      sFields &= "1"

      ' The method stops here only when the company UPDATE, shipping and billing are all empty.
      If Len(sSQL) = 0 And Not bHasShipping And Not bHasBilling Then Exit Sub
      Dim dr As DataRow
      Dim drNew As DataRow
      ' The address keys are read after the company UPDATE has run. Their presence decides between
      ' UPDATE and INSERT for each address.
      dr = d.ExecuteDataRow(CommandType.Text, "Select DefaultAddressKey, BillingAddressKey from tCompany (nolock) where CompanyKey = " & CompanyKey)

      ' The default address is always updated or inserted past this point, even when only billing
      ' fields were given. In that case the update sets only Active = 1, or the insert creates a
      ' 'Default' row holding just the key columns.
      If u.OverrideNull(dr("DefaultAddressKey"), 0L) > 0 Then
        d.ExecuteDataRow(CommandType.Text,
                         "Update tAddress " &
                         "Set " & sAddressValues &
                             " Where AddressKey = " & dr("DefaultAddressKey"))
      Else
        ' The INSERT and "Select @@Identity" run as one batch, so the returned row carries the new
        ' AddressKey, which is passed to ManageAddressKeys as "Default". CInt throws
        ' OverflowException for a CompanyKey above 2,147,483,647, and that exception lands in the
        ' Catch.
        sSQL = "Insert Into tAddress (" & sAddressNames & ") Values (" & sFields & _
               ")" & vbNewLine &
               "    Select @@Identity as AddressKey"
        drNew = d.ExecuteDataRow(CommandType.Text, sSQL)

        ManageAddressKeys(CInt(CompanyKey), CLng(drNew("AddressKey")), "Default")
      End If

      ' An existing billing address is updated whether or not it differs from shipping. A new
      ' billing row is inserted only when bIsDifferent is set. For example, if BCity "Oslo" equals
      ' City "Oslo" and the other billing columns are blank, no billing row is created.
      If bHasBilling Then
        If u.OverrideNull(dr("BillingAddressKey"), 0L) > 0 Then
          sSQLBilling = "Update tAddress " &
                 "Set " & sBAddressValues &
                     " Where AddressKey = " & dr("BillingAddressKey")
          d.ExecuteDataRow(CommandType.Text, sSQLBilling)
        Else
          If bIsDifferent Then
            sSQLBilling = "Insert Into tAddress (" & sBAddressNames & ") Values (" & sBFields & _
                   ")" & vbNewLine &
                   "    Select @@Identity as AddressKey"
            drNew = d.ExecuteDataRow(CommandType.Text, sSQLBilling)
            ManageAddressKeys(CInt(CompanyKey), CLng(drNew("AddressKey")), "Billing")
            bHasShipping = False
          End If
        End If
      End If

    Catch ex As Exception
      ' The message is logged and attached to the import row. Statements that already ran before
      ' the exception are not undone here.
      LogMessage("UpdateCompany: " & ex.Message)
      AppendError(row, "UpdateCompany: " & ex.Message)
    End Try

  End Sub

#End Region

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  '''   Import Contact information for to a given Company record
  ''' </summary>
  ''' --------------------------------------------------------------------------------
  Public Function InsertContact(ByVal CompanyKey As Long,
                                ByVal row As DataRow) As Long

    ' InsertContact returns the new tUser key. It returns 0 when a custom-field error occurs, and
    ' also after an exception, because the Catch never assigns the result and a Long function
    ' defaults to 0.
    Try
      Dim sSQL As String
      Dim sFields As String = ""
      Dim sValues As String = ""
      Dim iCount As Integer

      ' The key is reset so a previous row's value is never reused. When detail custom fields are
      ' off, 0 is written as CustomFieldKey.
      mlCFDKey = 0
      '' Handle custom fields
      If mbHasCFDetail Then

        moCFD.ClearErrors()
        ' A new custom-field record is created for every contact. UpdateCompany, by contrast, can
        ' reuse an existing key.
        mlCFDKey = moCFD.CreateNew()

        ' The same prefix rule applies as for companies, using "CFContact_". For example,
        ' "CFContact_Region" updates the field "Region".
        For iCount = 0 To Data.Columns.Count - 1
          If Data.Columns(iCount).ColumnName.Length > 10 Then
            If Left(Data.Columns(iCount).ColumnName, 10).ToUpper = "CFCONTACT_" Then ' Custom Field
              moCFD.UpdateField(Mid(Data.Columns(iCount).ColumnName, 11), GetField(row, Data.Columns(iCount).ColumnName))
            End If
          End If
        Next

        moCFD.Validated = True
        moCFD.ForceUpdate = True
        moCFD.UpdateDatabase()

        ' When a custom-field error occurs, no tUser row is inserted and the caller receives 0.
        If moCFD.ErrorCount > 0 Then
          AppendError(row, moCFD.ErrorString)
          InsertContact = 0
          Exit Function
        End If

      End If

      '' Begin building the query
      If Len(GetStrippedField(row, "Contact_FirstName")) > 0 Then
        sFields &= "FirstName ,"
        sValues &= "'" & GetStrippedField(row, "Contact_FirstName") & "' ,"
      End If

      If Len(GetStrippedField(row, "Contact_LastName")) > 0 Then
        sFields &= "LastName ,"
        sValues &= "'" & GetStrippedField(row, "Contact_LastName") & "' ,"
      End If

      If Len(GetStrippedField(row, "Contact_MiddleName")) > 0 Then
        sFields &= "MiddleName ,"
        sValues &= "'" & GetStrippedField(row, "Contact_MiddleName") & "' ,"
      End If

      If Len(GetStrippedField(row, "Contact_Salutation")) > 0 Then
        sFields &= "Salutation ,"
        sValues &= "'" & GetStrippedField(row, "Contact_Salutation") & "' ,"
      End If

      If Len(GetStrippedField(row, "Contact_Phone1")) > 0 Then
        sFields &= "Phone1 ,"
        sValues &= "'" & GetStrippedField(row, "Contact_Phone1") & "' ,"
      End If

      If Len(GetStrippedField(row, "Contact_Phone2")) > 0 Then
        sFields &= "Phone2 ,"
        sValues &= "'" & GetStrippedField(row, "Contact_Phone2") & "' ,"
      End If

      If Len(GetStrippedField(row, "Contact_Cell")) > 0 Then
        sFields &= "Cell ,"
        sValues &= "'" & GetStrippedField(row, "Contact_Cell") & "' ,"
      End If

      If Len(GetStrippedField(row, "Contact_Fax")) > 0 Then
        sFields &= "Fax ,"
        sValues &= "'" & GetStrippedField(row, "Contact_Fax") & "' ,"
      End If

      If Len(GetStrippedField(row, "Contact_Pager")) > 0 Then
        sFields &= "Pager ,"
        sValues &= "'" & GetStrippedField(row, "Contact_Pager") & "' ,"
      End If

      If Len(GetStrippedField(row, "Contact_Title")) > 0 Then
        sFields &= "Title ,"
        sValues &= "'" & GetStrippedField(row, "Contact_Title") & "' ,"
      End If

      If Len(GetStrippedField(row, "Contact_Email")) > 0 Then
        sFields &= "Email ,"
        sValues &= "'" & GetStrippedField(row, "Contact_Email") & "' ,"
      End If

      If Len(GetStrippedField(row, "Contact_SystemID")) > 0 Then
        sFields &= "SystemID ,"
        sValues &= "'" & GetStrippedField(row, "Contact_SystemID") & "' ,"
      End If

      If Len(GetStrippedField(row, "Contact_HourlyRate")) > 0 Then
        sFields &= "HourlyRate ,"
        ' The hourly rate and cost go through SqlNumber and are written unquoted, unlike the text
        ' columns.
        sValues &= SqlNumber(GetStrippedField(row, "Contact_HourlyRate")) & " ,"
      End If

      If Len(GetStrippedField(row, "Contact_HourlyCost")) > 0 Then
        sFields &= "HourlyCost ,"
        sValues &= SqlNumber(GetStrippedField(row, "Contact_HourlyCost")) & " ,"
      End If

      If Len(GetStrippedField(row, "Contact_UserDefined1")) > 0 Then
        sFields &= "UserDefined1 ,"
        sValues &= "'" & GetStrippedField(row, "Contact_UserDefined1") & "' ,"
      End If

      If Len(GetStrippedField(row, "Contact_UserDefined2")) > 0 Then
        sFields &= "UserDefined2 ,"
        sValues &= "'" & GetStrippedField(row, "Contact_UserDefined2") & "' ,"
      End If

      If Len(GetStrippedField(row, "Contact_UserDefined3")) > 0 Then
        sFields &= "UserDefined3 ,"
        sValues &= "'" & GetStrippedField(row, "Contact_UserDefined3") & "' ,"
      End If

      If Len(GetStrippedField(row, "Contact_UserDefined4")) > 0 Then
        sFields &= "UserDefined4 ,"
        sValues &= "'" & GetStrippedField(row, "Contact_UserDefined4") & "' ,"
      End If

      If Len(GetStrippedField(row, "Contact_UserDefined5")) > 0 Then
        sFields &= "UserDefined5 ,"
        sValues &= "'" & GetStrippedField(row, "Contact_UserDefined5") & "' ,"
      End If

      If Len(GetStrippedField(row, "Contact_UserDefined6")) > 0 Then
        sFields &= "UserDefined6 ,"
        sValues &= "'" & GetStrippedField(row, "Contact_UserDefined6") & "' ,"
      End If

      If Len(GetStrippedField(row, "Contact_UserDefined7")) > 0 Then
        sFields &= "UserDefined7 ,"
        sValues &= "'" & GetStrippedField(row, "Contact_UserDefined7") & "' ,"
      End If

      If Len(GetStrippedField(row, "Contact_UserDefined8")) > 0 Then
        sFields &= "UserDefined8 ,"
        sValues &= "'" & GetStrippedField(row, "Contact_UserDefined8") & "' ,"
      End If

      If Len(GetStrippedField(row, "Contact_UserDefined9")) > 0 Then
        sFields &= "UserDefined9 ,"
        sValues &= "'" & GetStrippedField(row, "Contact_UserDefined9") & "' ,"
      End If

      If Len(GetStrippedField(row, "Contact_UserDefined10")) > 0 Then
        sFields &= "UserDefined10 ,"
        sValues &= "'" & GetStrippedField(row, "Contact_UserDefined10") & "' ,"
      End If

      ' CustomFieldKey is always included. Its value is 0 when no detail custom fields were saved.
      sFields &= "CustomFieldKey ,"
      sValues &= mlCFDKey & " ,"

      sFields &= "CompanyKey, Active, ShowHints, OwnerCompanyKey, DateAdded, DateUpdated"
      ' DateAdded and DateUpdated are both ten minutes before now. Now is read twice, so the two
      ' values can differ when the clock ticks between the calls.
      sValues &= CompanyKey & ", 1, 1 ," & mlCompanyKey & ", '" & Now.AddMinutes(-10).ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Now.AddMinutes(-10).ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"

      ' Selecting @@Identity in the same batch returns the new key as a column named UserKey.
      sSQL = "Insert Into tUser (" & sFields & ") Values (" & sValues & ")" & vbNewLine &
             " Select @@Identity as UserKey"

      Dim dr As DataRow
      dr = d.ExecuteDataRow(CommandType.Text, sSQL)
      ' The UserKey from the returned row becomes the function result.
      InsertContact = u.OverrideNull(dr("UserKey"), 0L)

    Catch ex As Exception
      ' On failure the message is logged and attached to the row, and the result stays 0.
      LogMessage("InsertContact: " & ex.Message)
      AppendError(row, "InsertContact: " & ex.Message)
    End Try

  End Function

End Class
End Namespace
