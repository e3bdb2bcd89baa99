' Links a company's Plaid items, stores their credit card accounts and owner sub-accounts, and
' imports card transactions as credit card entries through stored procedures and inline SQL. Every
' public method builds an ASObject request carrying client_id and secret and hands it to
' sendPlaidRequest, which serializes it to JSON, POSTs it, retries once, and either returns a
' PlaidResponse or throws PlaidException. Most callers catch that exception and return its status,
' and their results reach the caller as a PlaidResponse wrapping an ASObject, usually with
' error_code and error_message keys. The single d instance is shared by all methods, and its
' parameters are cleared before each command is built. An item must first be stored by
' createPlaidItem, because the later lookups find its token by key and read it back through
' u.Decrypt.
Option Explicit On
Imports com.TheSilentGroup.Fluorine

Public Class PlaidConnect

    ''' <summary>
    ''' The instance created here is replaced in the constructor by getDAL. All methods then share
    ''' that replacement, so each command first calls RemoveParameters.
    ''' </summary>
    Dim d As New Support.DAL()
    Dim u As New Support.Utilities()
    Dim jsonSer As New Framework.Converters.WJsonSerializer()
    ''' <summary>
    ''' Used only by sendPlaidRequest when serializing a request. The quoted separators are copied
    ''' as literal text rather than read as format specifiers.
    ''' </summary>
    Dim timeFormat As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ssZ"

    ''' <summary>
    ''' Each method appends its endpoint path to this base, for example "/transactions/get".
    ''' </summary>
    Const PLAID_BASE_URL As String = "https://production.plaid.com"
    Const PLAID_CLIENT_ID As String = "xxx"
    Const PLAID_SECRET As String = "xxx"

    ''' <summary>
    ''' An omitted or empty connection string gives the parameterless DAL; any other string is
    ''' passed to the DAL constructor.
    ''' </summary>
    Public Sub New(Optional connectionString As String = "")
        d = getDAL(connectionString)
    End Sub

    Private Function getDAL(Optional connectionString As String = "") As Support.DAL
        ' Length is tested rather than compared with "", so only a zero-length string selects the
        ' default DAL.
        If connectionString.Length > 0 Then
            Return New Support.DAL(connectionString)
        Else
            Return New Support.DAL()
        End If
    End Function

    'create/update the plaid item
    '   then create/update the plaid accounts associated with the company/item/access token
    Public Function createPlaidItem(companyKey As Long, public_token As String, institution As String, accounts As Array) As PlaidResponse
        ' Exchanges the short-lived public token from Link for an access token, and refuses the
        ' link unless at least one account has the subtype "credit card". It then stores the item,
        ' stores its credit card accounts under the key the procedure returns, and reads the item
        ' back. On success the response holds only an "item" key with no error_code, unlike
        ' removePlaidItem.
        Dim url As String = PLAID_BASE_URL & "/item/public_token/exchange"
        Dim resp As PlaidResponse = New PlaidResponse()
        Dim args As ASObject = New ASObject()
        Dim plaidItemKey As Long = 0
        Try
            Dim reqEX As ASObject = New ASObject()
            reqEX.Add("client_id", PLAID_CLIENT_ID)
            reqEX.Add("secret", PLAID_SECRET)
            reqEX.Add("public_token", public_token)
            ' Only PlaidException is caught here. A response that carries Plaid's error body goes
            ' on to the next block, where its missing fields end in the general Catch.
            resp = sendPlaidRequest(reqEX, url)
        Catch e2 As PlaidException
            Return New PlaidResponse(e2.status)
        End Try
        Try
            ' The token is stored as u.Encrypt returns it. Every read in this class passes it back
            ' through u.Decrypt with the same True, False arguments, so the two calls must stay
            ' paired.
            Dim access_token As Object = u.Encrypt(CType(resp.resp("access_token"), String), True, False)
            Dim hasCreditCard As Boolean = False
            ' This check runs before any database write, so a link with no credit card account
            ' never creates an item row. The scan stops at the first match.
            For Each account As ASObject In accounts
                ' With the default binary comparison the subtype must be exactly "credit card";
                ' for example, "Credit Card" does not match.
                If u.OverrideBlank(account("subtype")) = "credit card" Then
                    hasCreditCard = True
                    Exit For
                End If
            Next
            If Not hasCreditCard Then
                args.Add("error_code", "UNABLE_TO_ADD_PLAID_ACCOUNT_ERROR")
                args.Add("error_message", "Unable to find a credit card account for this Plaid Item")
                Return New PlaidResponse(args)
            End If
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@AccessToken", access_token)
            d.AddParameter("@Institution", institution)
            d.AddParameter("@ItemID", resp.resp("item_id"))
            d.AddParameter("@RequestID", resp.resp("request_id"))
            d.ExecNonQuery("sptPlaidItemUpdate")
            ' The procedure's return value becomes the item key. If it is 0 or less, no account
            ' rows are written, but the read-back below still runs with that key.
            plaidItemKey = d.ReturnValue

            If plaidItemKey > 0 Then
                'passing the acounts that were received from Plaid upon link creation
                For Each account As ASObject In accounts
                    If u.OverrideBlank(account("subtype")) = "credit card" Then
                        d.RemoveParameters()
                        d.AddParameter("@PlaidItemKey", plaidItemKey)
                        d.AddParameter("@Name", u.OverrideBlank(account("name")))
                        ' The account objects from Link carry their id under "id", whereas
                        ' /accounts/get returns it under "account_id".
                        d.AddParameter("@PlaidAccountID", u.OverrideBlank(account("id")))
                        d.AddParameter("@Mask", u.OverrideBlank(account("mask")))
                        d.AddParameter("@SubType", u.OverrideBlank(account("subtype")))
                        d.AddParameter("@Type", u.OverrideBlank(account("type")))
                        d.ExecNonQuery("sptPlaidAccountUpdate")
                    End If
                Next
            End If
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@PlaidItemKey", plaidItemKey)

            ' The row from sptPlaidItemGet is turned into an ASObject and becomes the whole
            ' success payload.
            args.Add("item", u.getASObjectFromDataRow(d.ExecuteDataRow("sptPlaidItemGet")))
        Catch ex As Exception
            ' Any failure after the exchange ends here, including one after sptPlaidItemUpdate has
            ' already run. An item row can therefore exist even when the caller receives this
            ' error.
            args.Add("error_code", "UNABLE_TO_ADD_PLAID_ACCOUNT_ERROR")
            args.Add("error_message", "Unable to create a link with Plaid Item")
            Return New PlaidResponse(args)
        End Try

        Return New PlaidResponse(args)
    End Function

    'remove item from Plaid
    Public Function removePlaidItem(companyKey As Long, plaidItemKey As Long) As PlaidResponse
        ' Finds the stored token by company and item key, asks Plaid to remove the item, and
        ' reports an empty error_code and error_message on success. No database command runs after
        ' the remove request.
        Dim url As String = PLAID_BASE_URL & "/item/remove"
        Dim resp As PlaidResponse = New PlaidResponse()
        Dim accessToken As String
        Dim args As ASObject = New ASObject()
        Try
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@PlaidItemKey", plaidItemKey)
            Dim row As DataRow = d.ExecuteDataRow("sptPlaidItemGet")
            ' Populated, not a Nothing check on the row, decides whether a token was found.
            If Not d.Populated Then
                args.Add("error_code", "MISSING_ACCESS_TOKEN_ERROR")
                args.Add("error_message", "Unable to find the access_token")
                Return New PlaidResponse(args)
            End If
            ' The decrypted token goes only into the request body and is not returned to the
            ' caller.
            accessToken = u.Decrypt(CType(row("AccessToken"), String), True, False)

            Dim reqEX As ASObject = New ASObject()
            reqEX.Add("client_id", PLAID_CLIENT_ID)
            reqEX.Add("secret", PLAID_SECRET)
            reqEX.Add("access_token", accessToken)
            resp = sendPlaidRequest(reqEX, url)
        Catch e2 As PlaidException
            Return New PlaidResponse(e2.status)
        End Try
        ' Plaid's error body is passed back as it is; success is reported as an empty error_code
        ' and error_message.
        If resp.hasError Then Return resp
        args.Add("error_code", "")
        args.Add("error_message", "")
        Return New PlaidResponse(args)
    End Function

    ' get Item's accounts from Plaid
    '    updating the sub-accounts with their appropriate names
    Public Function updatePlaidItemAccounts(plaidItemKey As Long) As PlaidResponse
        ' Reads the item's token, fetches its accounts from Plaid, and upserts those with the
        ' subtype "credit card". It then calls updateSubAccounts to record account owners seen in
        ' recent transactions, and its result becomes this method's result.
        Dim url As String = PLAID_BASE_URL & "/accounts/get"
        Dim resp As PlaidResponse = New PlaidResponse()
        Dim args As ASObject = New ASObject()
        ' The key is a Long, so the text appended to the query holds only digits and an optional
        ' sign.
        Dim q As String = "SELECT AccessToken FROM tPlaidItem (nolock) WHERE PlaidItemKey = " & plaidItemKey.ToString()
        d.RemoveParameters()

        Dim row As DataRow = d.ExecuteDataRow(CommandType.Text, q)

        ' Both a missing row and an empty stored token produce MISSING_ACCESS_TOKEN_ERROR before
        ' Plaid is called.
        If row Is Nothing OrElse u.OverrideNull(row("AccessToken")) = "" Then
            args.Add("error_code", "MISSING_ACCESS_TOKEN_ERROR")
            args.Add("error_message", "Unable to find the access_token")
            Return New PlaidResponse(args)
        End If
        Dim accessToken = u.Decrypt(CType(row("AccessToken"), String), True, False)
        Try
            Dim reqEX As ASObject = New ASObject()
            reqEX.Add("client_id", PLAID_CLIENT_ID)
            reqEX.Add("secret", PLAID_SECRET)
            reqEX.Add("access_token", accessToken)
            resp = sendPlaidRequest(reqEX, url)
        Catch e2 As PlaidException
            Return New PlaidResponse(e2.status)
        End Try

        Try
            ' When Plaid answered with an error body there is no accounts array, so the loop
            ' fails. The Catch below then forwards Plaid's own error_code and error_message.
            Dim accounts As Array = CType(resp.resp("accounts"), Array)

            For Each account As ASObject In accounts
                If u.OverrideBlank(account("subtype")) = "credit card" Then
                    d.RemoveParameters()
                    d.AddParameter("@PlaidItemKey", plaidItemKey)
                    d.AddParameter("@Name", u.OverrideBlank(account("name")))
                    ' Here the id is read from "account_id", which matches the same PlaidAccountID
                    ' column that createPlaidItem filled from "id".
                    d.AddParameter("@PlaidAccountID", u.OverrideBlank(account("account_id")))
                    d.AddParameter("@Mask", u.OverrideBlank(account("mask")))
                    d.AddParameter("@SubType", u.OverrideBlank(account("subtype")))
                    d.AddParameter("@Type", u.OverrideBlank(account("type")))
                    d.ExecNonQuery("sptPlaidAccountUpdate")
                End If
            Next
        Catch ex As Exception
            If resp.resp IsNot Nothing Then
                args.Add("error_code", resp.resp("error_code"))
                args.Add("error_message", resp.resp("error_message"))
            Else
                args.Add("error_code", "UNABLE_TO_ADD_PLAID_ACCOUNT_ERROR")
                args.Add("error_message", "Unable to create a link with Plaid Item")
            End If
            Return New PlaidResponse(args)
        End Try

        ' This line is reached only after every returned account was processed without an
        ' exception.
        Return updateSubAccounts(accessToken, plaidItemKey)
    End Function

    Public Function retrieveLinkToken(userKey As Long, companyKey As Long) As PlaidResponse
        ' Requests a Link token for the "transactions" product in US and Canada, with the company
        ' key as Plaid's user id. All users of one company therefore share one client_user_id.
        Dim url As String = PLAID_BASE_URL & "/link/token/create"
        Dim resp As PlaidResponse = New PlaidResponse()
        Dim args As ASObject = New ASObject()
        Try
            ' The arrays are serialized as JSON arrays in the request body.
            Dim countryCodes() As String = {"US", "CA"}
            Dim products() As String = {"transactions"}
            Dim reqEX As ASObject = New ASObject()
            reqEX.Add("client_id", PLAID_CLIENT_ID)
            reqEX.Add("secret", PLAID_SECRET)
            reqEX.Add("client_name", "Evrebex")
            reqEX.Add("language", "en")
            reqEX.Add("country_codes", countryCodes)
            reqEX.Add("products", products)
            Dim user As ASObject = New ASObject()
            user.Add("client_user_id", companyKey.ToString())
            reqEX.Add("user", user)
            resp = sendPlaidRequest(reqEX, url)
        Catch e2 As PlaidException
            Return New PlaidResponse(e2.status)
        End Try

        ' Plaid's error body is returned unchanged. Success carries empty error fields plus
        ' link_token.
        If resp.hasError Then Return resp
        args.Add("error_code", "")
        args.Add("error_message", "")
        args.Add("link_token", resp.resp("link_token"))
        Return New PlaidResponse(args)
    End Function

    'update FE with new public token to pass to Plaid Link
    Public Function renewPublicToken(accessToken As String) As PlaidResponse
        ' The token is placed in the request exactly as received, without u.Decrypt, so the caller
        ' must supply the plain access token.
        Dim url As String = PLAID_BASE_URL & "/item/public_token/create"
        Dim resp As PlaidResponse = New PlaidResponse()
        Dim args As ASObject = New ASObject()
        Try
            Dim reqEX As ASObject = New ASObject()
            reqEX.Add("client_id", PLAID_CLIENT_ID)
            reqEX.Add("secret", PLAID_SECRET)
            reqEX.Add("access_token", accessToken)
            resp = sendPlaidRequest(reqEX, url)
        Catch e2 As PlaidException
            Return New PlaidResponse(e2.status)
        End Try

        ' As in retrieveLinkToken, an error body is returned unchanged, and success adds the new
        ' public_token.
        If resp.hasError Then Return resp
        args.Add("error_code", "")
        args.Add("error_message", "")
        args.Add("public_token", resp.resp("public_token"))
        Return New PlaidResponse(args)
    End Function

    ' get user's Item's sub accounts from Plaid to update in Evrebex
    Private Function updateSubAccounts(plaidAccessToken As String, plaidItemKey As Long) As PlaidResponse
        ' Fetches one page of up to 500 transactions from the last 60 days. For each parent
        ' account of the item it scans that page for transactions on the account and registers any
        ' account_owner not yet known as a sub-account. The mask is the trailing number of the
        ' owner text, so "JANE DOE 1234" is stored with mask "1234".
        Dim url As String = PLAID_BASE_URL & "/transactions/get"
        Dim resp As PlaidResponse

        Dim args As ASObject = New ASObject()
        Try
            Dim options As ASObject = New ASObject()
            Dim reqEX As ASObject = New ASObject()
            reqEX.Add("client_id", PLAID_CLIENT_ID)
            reqEX.Add("secret", PLAID_SECRET)
            reqEX.Add("access_token", plaidAccessToken)
            ' The start is 60 days before now, formatted as a date only. Example: run on
            ' 2024-03-31, the window starts 2024-01-31.
            reqEX.Add("start_date", DateAdd(DateInterval.Day, (-60) * 1, Now()).ToString("yyyy-MM-dd"))
            reqEX.Add("end_date", Now.ToString("yyyy-MM-dd"))
            ' No offset is sent and there is no paging loop, so only the first 500 transactions of
            ' the window are examined.
            options.Add("count", 500)
            reqEX.Add("options", options)
            resp = sendPlaidRequest(reqEX, url)
        Catch e2 As PlaidException
            Return New PlaidResponse(e2.status)
        End Try

        Dim sql As String = "SELECT pa.AccountOwner AS AccountOwner, pa.PlaidAccountID AS PlaidAccountID "
        sql = sql & " FROM tPlaidAccount pa (nolock) "
        sql = sql & " JOIN tPlaidItem pi (nolock) on pi.PlaidItemKey = pa.PlaidItemKey "
        ' ISNULL turns a null ParentAccount into 0, so only rows explicitly flagged 1 are
        ' returned.
        sql = sql & " WHERE ISNULL(ParentAccount,0) = 1 AND pi.PlaidItemKey = " & plaidItemKey.ToString()
        d.RemoveParameters()
        ' existingSubAccount searches only the rows of this table, and rows inserted during the
        ' loop are not added to it. An owner that appears in several transactions therefore
        ' reaches sptPlaidAccountSubAccountUpdate each time.
        Dim dt As DataTable = d.ExecuteDataTable(CommandType.Text, sql)

        For Each r As DataRow In dt.Rows

            Dim plaidAccountID As String = u.OverrideNull(r("PlaidAccountID"))
            Try
                ' A failed Plaid call leaves no transactions array, and that failure is reported
                ' below as DATABASE_ERROR like any other exception in this block.
                Dim transactions As Array = CType(resp.resp("transactions"), Array)
                For Each transaction As ASObject In transactions
                    If plaidAccountID = transaction("account_id") Then
                        ' existingSubAccount leaves its last RowFilter on this shared view; the
                        ' next call replaces it.
                        Dim dv As DataView = dt.DefaultView
                        If u.OverrideBlank(transaction("account_owner")).Length > 0 Then
                            ' The owner is trimmed and passed through DBSafe before it is compared
                            ' or stored (stored with its quotes no longer doubled), while the mask is
                            ' taken from the raw owner text.
                            Dim accountOwner = Trim(u.DBSafe(CType(transaction("account_owner"), String)))
                            If Not existingSubAccount(dv, accountOwner, plaidAccountID) Then
                                d.RemoveParameters()
                                d.AddParameter("@PlaidItemKey", plaidItemKey)
                                d.AddParameter("@PlaidAccountID", plaidAccountID)
                                d.AddParameter("@AccountOwner", Replace(accountOwner, "''", "'"))
                                ' The mask comes from the raw owner text. "ACME CORP 4321" gives
                                ' "4321", and "ACME CORP" gives "0000".
                                d.AddParameter("@Mask", accountOwnerMaskedDigits(CType(transaction("account_owner"), String)))
                                d.ExecNonQuery("sptPlaidAccountSubAccountUpdate")
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception
                ' The first exception stops the loop over parent accounts. Sub-accounts already
                ' written stay in the database.
                args.Add("error_code", "DATABASE_ERROR")
                args.Add("error_message", "Error adding sub-accounts to Evrebex")
                Return New PlaidResponse(args)
            End Try
        Next

        args.Add("error_code", "")
        args.Add("error_message", "")
        Return New PlaidResponse(args)
    End Function

    Public Function downloadCCTransactions(companyKey As Long, glAccountKey As Long, plaidAccountKey As Long, Optional goBackDays As Long = 60) As PlaidResponse
        ' Finds the item, token and Plaid account id for one stored account, then pages through
        ' all its transactions over goBackDays. Each matching transaction is then handled one way:
        ' a new owner is registered without posting, one owned by a sub-account not linked to this
        ' GL account is skipped, and the rest, if not pending, are posted through
        ' sptCCEntryUpdate.
        Dim url As String = PLAID_BASE_URL & "/transactions/get"

        Dim resp As PlaidResponse = New PlaidResponse()
        Dim args As ASObject = New ASObject()
        ' All three keys are Long values, so the concatenated text contains only a number.
        Dim sql As String = "SELECT pi.PlaidItemKey, pi.AccessToken, pa.PlaidAccountID FROM tPlaidItem pi (nolock) JOIN tPlaidAccount pa (nolock) on pa.PlaidItemKey = pi.PlaidItemKey WHERE pa.PlaidAccountKey = " & plaidAccountKey.ToString()
        d.RemoveParameters()
        Dim row As DataRow = d.ExecuteDataRow(CommandType.Text, sql)
        Dim transactions As New ArrayList()

        If row Is Nothing OrElse u.OverrideNull(row("AccessToken")) = "" Then
            args.Add("error_code", "MISSING_ACCESS_TOKEN_ERROR")
            args.Add("error_message", "Unable to find the access_token")
            Return New PlaidResponse(args)
        End If

        Dim plaidAccountID As String = u.OverrideNull(row("PlaidAccountID"))
        ' DataRow looks up a column name case-insensitively when no exact match exists, so
        ' "plaidItemKey" finds the PlaidItemKey column.
        Dim plaidItemKey As Long = CType(u.OverrideNull(row("plaidItemKey")), Long)
        Dim accessToken = u.Decrypt(CType(row("AccessToken"), String), True, False)
        Try
            Dim reqEX As ASObject = New ASObject()
            reqEX.Add("client_id", PLAID_CLIENT_ID)
            reqEX.Add("secret", PLAID_SECRET)
            reqEX.Add("access_token", u.Decrypt(CType(row("AccessToken"), String), True, False))
            ' With the default of 60, the window starts 60 days before now and ends today.
            reqEX.Add("start_date", DateAdd(DateInterval.Day, (goBackDays * -1), Now()).ToString("yyyy-MM-dd"))
            reqEX.Add("end_date", Now.ToString("yyyy-MM-dd"))
            ' Each pass requests the page that starts at the number already collected. The loop
            ' stops once the collected count reaches the total_transactions from the latest page.
            ' Example: with a total of 1,230 and full pages, the offsets are 0, 500 and 1000.
            While transactions.Count < u.OverrideBlank(resp.resp("total_transactions"), 1L)
                Dim options As ASObject = New ASObject()
                options.Add("include_original_description", True)
                options.Add("count", 500)
                options.Add("offset", transactions.Count)
                ' Adding a key that is already present throws, so the previous page's options
                ' entry is removed before the new one is added.
                If reqEX("options") IsNot Nothing Then
                    reqEX.Remove("options")
                End If
                reqEX.Add("options", options)
                resp = sendPlaidRequest(reqEX, url)
                ' An error on any page discards the pages already collected. No database work has
                ' happened yet at this point.
                If resp.hasError Then
                    args.Add("error_code", resp.resp("error_code"))
                    args.Add("error_message", resp.resp("error_message"))
                    Return New PlaidResponse(args)
                End If

                For Each trans As Object In CType(resp.resp("transactions"), IEnumerable)
                    transactions.Add(trans)
                Next
            End While
        Catch e2 As PlaidException
            Return New PlaidResponse(e2.status)
        End Try
        Dim glCompanyKey As Long
        ' glCompanyKey is filled through ByRef. Both values stay 0 unless exactly one user is
        ' assigned to the GL account.
        Dim chargeByKey As Long = getChargeByUser(glAccountKey, glCompanyKey)
        Try

            'get the Plaid account's name
            sql = "SELECT pa.AccountOwner AS AccountOwner, pa.PlaidAccountID, pal.GLAccountKey AS GLAccountKey "
            sql = sql & " FROM tPlaidAccount pa (nolock) "
            sql = sql & " JOIN tPlaidItem pi (nolock) on pi.PlaidItemKey = pa.PlaidItemKey "
            sql = sql & " LEFT JOIN tPlaidAccountLink pal (nolock) on pal.PlaidAccountKey = pa.PlaidAccountKey "
            ' The query covers every Plaid account of the company, not only this item. The LEFT
            ' JOIN keeps accounts that have no link, with a null GLAccountKey.
            sql = sql & " WHERE pi.CompanyKey = " & companyKey.ToString()
            sql = sql & " ORDER BY AccountOwner ASC "
            d.RemoveParameters()
            Dim dt As DataTable = d.ExecuteDataTable(CommandType.Text, sql)

            For Each transaction As ASObject In transactions
                If plaidAccountID = transaction("account_id") Then
                    Dim dv As DataView = dt.DefaultView

                    If u.OverrideBlank(transaction("account_owner")).Length > 0 Then
                        Dim accountOwner = Trim(u.DBSafe(CType(transaction("account_owner"), String)))
                        ' A new owner is registered and the transaction is not posted in this run.
                        ' A known owner is posted only when the first row that
                        ' existingSubAccount's filter left on dv is linked to this GL account.
                        If Not existingSubAccount(dv, accountOwner, plaidAccountID) Then
                            d.RemoveParameters()
                            d.AddParameter("@PlaidItemKey", plaidItemKey)
                            d.AddParameter("@PlaidAccountID", plaidAccountID)
                            d.AddParameter("@AccountOwner", Replace(accountOwner, "''", "'"))
                            d.AddParameter("@Mask", accountOwnerMaskedDigits(CType(transaction("account_owner"), String)))
                            d.ExecNonQuery("sptPlaidAccountSubAccountUpdate")
                            Continue For
                        ElseIf u.OverrideNull(dv(0)("GLAccountKey"), 0L) = glAccountKey Then
                            'IF THE TRANS ACCOUNT NAME EXITS NOW AS A SUB-ACCOUNT - ONLY LOOK AT THOSE 
                            'THAT ARE LINKED WITH THE CURRENT GL ACCOUNT KEY
                        Else
                            Continue For
                        End If

                    Else
                        ' For a transaction without an owner, the filter keeps rows of this Plaid
                        ' account linked to this GL account. If such a row names an owner, the
                        ' account is split into sub-accounts, so the transaction is skipped.
                        dv.RowFilter = "PlaidAccountID = '" & u.DBSafe(CType(transaction("account_id"), String)) & "' AND GLAccountKey = " & glAccountKey
                        If dv.Count > 0 AndAlso u.OverrideNull(dv(0)("AccountOwner")).Length > 0 Then
                            Continue For
                        End If
                    End If

                    ' Only transactions not flagged pending are written.
                    If Not u.OverrideBlank(transaction("pending"), True) Then
                        d.RemoveParameters()
                        d.AddParameter("@CCEntryKey", DBNull.Value)
                        d.AddParameter("@CompanyKey", companyKey)
                        d.AddParameter("@GLAccountKey", glAccountKey)
                        d.AddParameter("@ProjectKey", DBNull.Value)
                        d.AddParameter("@VendorKey", DBNull.Value)
                        d.AddParameter("@ItemKey", DBNull.Value)
                        d.AddParameter("@VoucherKey", DBNull.Value)
                        d.AddParameter("@TaskKey", DBNull.Value)
                        d.AddParameter("@ChargedByKey", u.DBValue(chargeByKey))
                        d.AddParameter("@Amount", transaction("amount"))
                        ' TransactionDate is the import day, while Plaid's own date goes to
                        ' TransactionPostedDate. Plaid's transaction_id is passed as FITID.
                        d.AddParameter("@TransactionDate", Today())
                        d.AddParameter("@FITID", transaction("transaction_id"))
                        d.AddParameter("@PayeeName", u.OverrideBlank(transaction("name")))
                        d.AddParameter("@Memo", u.OverrideBlank(transaction("original_description")))
                        d.AddParameter("@TransactionPostedDate", transaction("date"))
                        d.AddParameter("@TransactionAccountID", u.OverrideBlank(transaction("account_id")))
                        d.AddParameter("@TransactionType", u.OverrideBlank(transaction("transaction_type")))
                        d.AddParameter("@OfficeKey", DBNull.Value)
                        d.AddParameter("@GLCompanyKey", u.DBValue(glCompanyKey))
                        d.AddParameter("@DepartmentKey", DBNull.Value)
                        d.AddParameter("@ExpenseAccountKey", DBNull.Value)
                        d.AddParameter("@NumberOfDigitsToCheck", 20)
                        d.AddParameter("@AccountOwner", u.DBValue(transaction("account_owner")))
                        d.ExecNonQuery("sptCCEntryUpdate")
                    End If
                End If
            Next
        Catch ex As Exception
            ' The first exception ends the loop. Entries already written stay in the database, and
            ' the error gives no sign of how far it got.
            args.Add("error_code", "DATABASE_ERROR")
            args.Add("error_message", "Error adding transaction to Evrebex")
            Return New PlaidResponse(args)
        End Try
        Return New PlaidResponse(args)
    End Function

    Public Function downloadPlaidItemCCTransactions(plaidItemKey As Long, accessToken As String, companyKey As Long) As PlaidResponse
        ' The access token is used exactly as passed, with no u.Decrypt. The method covers the
        ' last 90 days for every active credit card GL account linked to the item, and posts or
        ' registers each transaction with the same rules as downloadCCTransactions.
        Dim url As String = PLAID_BASE_URL & "/transactions/get"
        Dim resp As PlaidResponse = New PlaidResponse()
        Dim args As ASObject = New ASObject()
        Dim glAccountKey As Long
        Dim glCompanyKey As Long

        Dim transactions As New ArrayList()
        Try
            Dim reqEX As ASObject = New ASObject()
            Dim offset As Integer = 0
            Dim totalTransactions As Integer = 1
            reqEX.Add("client_id", PLAID_CLIENT_ID)
            reqEX.Add("secret", PLAID_SECRET)
            reqEX.Add("access_token", accessToken)
            reqEX.Add("start_date", DateAdd(DateInterval.Day, -90, Now()).ToString("yyyy-MM-dd"))
            reqEX.Add("end_date", Now.ToString("yyyy-MM-dd"))
            ' The offset grows by 500 per request whatever the page size. The loop ends when the
            ' collected count reaches the total, so a total of 750 gives offsets 0 and 500.
            While transactions.Count < totalTransactions
                Dim options As ASObject = New ASObject()
                options.Add("include_original_description", True)
                options.Add("count", 500)
                options.Add("offset", offset)
                If reqEX("options") IsNot Nothing Then
                    reqEX.Remove("options")
                End If
                reqEX.Add("options", options)
                offset += 500
                resp = sendPlaidRequest(reqEX, url)
                If resp.hasError Then
                    args.Add("error_code", resp.resp("error_code"))
                    args.Add("error_message", resp.resp("error_message"))
                    Return New PlaidResponse(args)
                End If
                ' The total is refreshed from every page, replacing the starting value of 1 after
                ' the first request.
                totalTransactions = CType(resp.resp("total_transactions"), Integer)
                For Each trans As Object In CType(resp.resp("transactions"), IEnumerable)
                    transactions.Add(trans)
                Next
            End While
        Catch e2 As PlaidException
            ' Unlike the other methods, this one reports a PlaidException as the code EXCEPTION
            ' with the exception's message, not as its status.
            args.Add("error_code", "EXCEPTION")
            args.Add("error_message", e2.Message)
            Return New PlaidResponse(args)
        End Try

        Try
            Dim sql As String = "SELECT pa.AccountOwner AS AccountOwner, pa.PlaidAccountID AS PlaidAccountID, pal.GLAccountKey AS GLAccountKey "
            sql = sql & " FROM tPlaidAccount pa (nolock) "
            sql = sql & " JOIN tPlaidItem pi (nolock) on pi.PlaidItemKey = pa.PlaidItemKey "
            sql = sql & " LEFT JOIN tPlaidAccountLink pal (nolock) on pal.PlaidAccountKey = pa.PlaidAccountKey "
            ' Only rows that already name an owner are loaded. existingSubAccount and the owner
            ' checks below therefore see only sub-account rows.
            sql = sql & " WHERE pa.AccountOwner Is Not NULL And pi.CompanyKey = " & companyKey.ToString()
            sql = sql & " ORDER BY AccountOwner ASC "

            d.RemoveParameters()
            Dim dt As DataTable = d.ExecuteDataTable(CommandType.Text, sql)

            'get only the user's CC or credit accounts that are linked with their Plaid item
            sql = "SELECT pa.AccountOwner, pa.PlaidAccountID, pal.GLAccountKey "
            sql = sql & "FROM tPlaidItem pi (NOLOCK) "
            sql = sql & "JOIN tPlaidAccount pa (NOLOCK) ON pa.PlaidItemKey = pi.PlaidItemKey "
            sql = sql & "JOIN tPlaidAccountLink pal (NOLOCK) ON pal.PlaidAccountKey = pa.PlaidAccountKey "
            sql = sql & "JOIN tGLAccount gla (NOLOCK) on gla.GLAccountKey = pal.GLAccountKey "
            sql = sql & "WHERE pi.PlaidItemKey = " & plaidItemKey.ToString()
            ' Only links to GL accounts with this account type code that are active and have a
            ' zero or null CCDeliveryOption take part.
            sql = sql & "AND gla.AccountType = 23 AND gla.Active = 1 AND isnull(gla.CCDeliveryOption,0) = 0"
            sql = sql & "ORDER BY AccountOwner ASC"
            d.RemoveParameters()
            Dim dvcc As DataView = d.ExecuteDataView(CommandType.Text, sql)
            Dim plaidAccountID As String
            Dim chargeByKey As Long
            ' The whole transaction list is scanned once per linked GL account. The charged-by
            ' user and GL company are looked up again for each one.
            For Each drv As DataRowView In dvcc
                plaidAccountID = u.OverrideNull(drv("PlaidAccountID"))
                glAccountKey = CType(u.OverrideNull(drv("GLAccountKey")), Long)
                chargeByKey = getChargeByUser(glAccountKey, glCompanyKey)
                For Each transaction As ASObject In transactions
                    If plaidAccountID = transaction("account_id") Then
                        Dim dv As DataView = dt.DefaultView

                        If u.OverrideBlank(transaction("account_owner")).Length > 0 Then
                            Dim accountOwner = Trim(u.DBSafe(CType(transaction("account_owner"), String)))
                            If Not existingSubAccount(dv, accountOwner, plaidAccountID) Then
                                d.RemoveParameters()
                                d.AddParameter("@PlaidItemKey", plaidItemKey)
                                d.AddParameter("@PlaidAccountID", plaidAccountID)
                                d.AddParameter("@AccountOwner", Replace(accountOwner, "''", "'"))
                                d.AddParameter("@Mask", accountOwnerMaskedDigits(CType(transaction("account_owner"), String)))
                                d.ExecNonQuery("sptPlaidAccountSubAccountUpdate")
                                Continue For
                            ElseIf u.OverrideNull(dv(0)("GLAccountKey"), 0L) = glAccountKey Then
                                'IF THE TRANS ACCOUNT NAME EXITS NOW AS A SUB-ACCOUNT - ONLY LOOK AT THOSE 
                                'THAT ARE LINKED WITH THE CURRENT GL ACCOUNT KEY
                            Else
                                Continue For
                            End If

                        Else
                            dv.RowFilter = "PlaidAccountID = '" & u.DBSafe(CType(transaction("account_id"), String)) & "' AND GLAccountKey = " & glAccountKey
                            If dv.Count > 0 AndAlso u.OverrideNull(dv(0)("AccountOwner")).Length > 0 Then
                                Continue For
                            End If
                        End If

                        If Not u.OverrideBlank(transaction("pending"), True) Then
                            d.RemoveParameters()
                            d.AddParameter("@CCEntryKey", DBNull.Value)
                            d.AddParameter("@CompanyKey", companyKey)
                            d.AddParameter("@GLAccountKey", glAccountKey)
                            d.AddParameter("@ProjectKey", DBNull.Value)
                            d.AddParameter("@VendorKey", DBNull.Value)
                            d.AddParameter("@ItemKey", DBNull.Value)
                            d.AddParameter("@VoucherKey", DBNull.Value)
                            d.AddParameter("@TaskKey", DBNull.Value)
                            d.AddParameter("@ChargedByKey", u.DBValue(chargeByKey))
                            d.AddParameter("@Amount", transaction("amount"))
                            d.AddParameter("@TransactionDate", Today())
                            d.AddParameter("@FITID", transaction("transaction_id"))
                            d.AddParameter("@PayeeName", u.OverrideBlank(transaction("name")))
                            d.AddParameter("@Memo", u.OverrideBlank(transaction("original_description")))
                            d.AddParameter("@TransactionPostedDate", transaction("date"))
                            d.AddParameter("@TransactionAccountID", u.OverrideBlank(transaction("account_id")))
                            d.AddParameter("@TransactionType", u.OverrideBlank(transaction("transaction_type")))
                            d.AddParameter("@OfficeKey", DBNull.Value)
                            d.AddParameter("@GLCompanyKey", u.DBValue(glCompanyKey))
                            d.AddParameter("@DepartmentKey", DBNull.Value)
                            d.AddParameter("@ExpenseAccountKey", DBNull.Value)
                            d.AddParameter("@NumberOfDigitsToCheck", 20)
                            d.AddParameter("@AccountOwner", u.DBValue(transaction("account_owner")))
                            d.ExecNonQuery("sptCCEntryUpdate")
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            args.Add("error_code", "DATABASE_ERROR")
            ' glAccountKey holds the GL account being processed when the exception occurred, which
            ' shows where the import stopped.
            args.Add("glAccountKey", glAccountKey)
            args.Add("error_message", "Error adding transaction to Evrebex")
            Return New PlaidResponse(args)
        End Try
        Return New PlaidResponse(args)
    End Function

    Private Function getChargeByUser(glAccountKey As Long, ByRef glCompanyKey As Long) As Long
        ' Returns the UserKey of the user assigned to the GL account and sets glCompanyKey to that
        ' user's GLCompanyKey. With no assigned user, or with more than one, both come back as 0.
        Dim ret As Long = 0
        glCompanyKey = 0
        Dim sql As String = "SELECT glau.*, u.GLCompanyKey FROM tGLAccountUser glau (nolock) INNER JOIN tUser u (nolock) ON glau.UserKey = u.UserKey WHERE glau.GLAccountKey = " & glAccountKey.ToString()
        d.RemoveParameters()
        Dim dv As DataView = d.ExecuteDataView(CommandType.Text, sql)
        If d.Populated Then
            If dv.Count = 1 Then
                ret = CType(u.OverrideNull(dv(0)("UserKey"), 0L), Long)
                glCompanyKey = CType(u.OverrideNull(dv(0)("GLCompanyKey"), 0L), Long)
            End If
        End If
        Return ret
    End Function

    ' get Item's transactions from Plaid
    Public Function retrievePlaidItemTransactions(plaidItemKey As Long, Optional goBackDays As Long = 90) As PlaidResponse
        ' Reads the item's token and pages through its transactions over goBackDays, keeping only
        ' those whose account on the same page has the subtype "credit card". Nothing is written
        ' to the database. The response carries the transactions, the decrypted token and the
        ' first request_id.
        Dim url As String = PLAID_BASE_URL & "/transactions/get"
        Dim resp As PlaidResponse = New PlaidResponse()
        Dim args As ASObject = New ASObject()
        Dim sql As String = "SELECT pi.PlaidItemKey, pi.AccessToken FROM tPlaidItem pi (nolock) WHERE pi.PlaidItemKey = " & plaidItemKey.ToString()
        d.RemoveParameters()

        Dim row As DataRow = d.ExecuteDataRow(CommandType.Text, sql)
        Dim requestID As String = ""
        Dim transactions As New ArrayList()
        If row Is Nothing OrElse u.OverrideNull(row("AccessToken")) = "" Then
            args.Add("error_code", "MISSING_ACCESS_TOKEN_ERROR")
            args.Add("error_message", "Unable to find the access_token")
            Return New PlaidResponse(args)
        End If
        Dim accessToken As String = u.Decrypt(CType(row("AccessToken"), String), True, False)
        Try
            Dim reqEX As ASObject = New ASObject()
            Dim offset As Integer = 0
            Dim totalTransactions As Integer = 1
            reqEX.Add("client_id", PLAID_CLIENT_ID)
            reqEX.Add("secret", PLAID_SECRET)
            reqEX.Add("access_token", u.Decrypt(CType(row("AccessToken"), String), True, False))
            reqEX.Add("start_date", DateAdd(DateInterval.Day, (goBackDays * -1), Now()).ToString("yyyy-MM-dd"))
            reqEX.Add("end_date", Now.ToString("yyyy-MM-dd"))
            ' The loop compares the offset, not the collected count, with the total. Example: a
            ' total of 1,100 gives requests at offsets 0, 500 and 1000, and the loop stops when
            ' the offset reaches 1500.
            While offset < totalTransactions
                Dim options As ASObject = New ASObject()
                options.Add("include_original_description", True)
                options.Add("count", 500)
                options.Add("offset", offset)
                If reqEX("options") IsNot Nothing Then
                    reqEX.Remove("options")
                End If
                reqEX.Add("options", options)
                offset += 500
                resp = sendPlaidRequest(reqEX, url)
                If resp.hasError Then
                    args.Add("error_code", resp.resp("error_code"))
                    args.Add("error_message", resp.resp("error_message"))
                    Return New PlaidResponse(args)
                End If
                totalTransactions = CType(resp.resp("total_transactions"), Integer)
                If requestID.Length = 0 Then
                    ' Only the first page's request_id is kept; later pages do not replace it.
                    requestID = resp.resp("request_id")
                End If
                ' see if account == credit card
                Dim creditCardAccounts As New List(Of ASObject)
                For Each acct As ASObject In CType(resp.resp("accounts"), IEnumerable)
                    creditCardAccounts.Add(acct)
                Next
                ' add credit card transactions
                For Each trans As Object In CType(resp.resp("transactions"), IEnumerable)
                    Dim transaction As Object = trans
                    ' Find returns Nothing when the transaction's account is missing from this
                    ' page's accounts list, and such a transaction is dropped.
                    Dim linkAcct As Object = creditCardAccounts.Find(Function (a as ASObject) a("account_id") = transaction("account_id"))
                    if not  isnothing(linkAcct) Then
                        If linkAcct("subtype") = "credit card" Then
                            transactions.Add(transaction)
                        End If
                    End If
                Next
            End While
        Catch e2 As PlaidException
            Return New PlaidResponse(e2.status)
        End Try

        args.Add("transactions", transactions)
        ' The decrypted token is returned to the caller alongside the transactions.
        args.Add("access_token", accessToken)
        args.Add("request_id", requestID)
        Return New PlaidResponse(args)
    End Function

    Public Function testConnection(accessToken As String) As PlaidResponse
        ' Decrypts the stored token and requests the last 10 days of transactions with Plaid's
        ' default options. The raw response is returned, so the caller checks hasError to see
        ' whether the item still works.
        Dim url As String = PLAID_BASE_URL & "/transactions/get"
        Dim args As ASObject = New ASObject()
        ' An empty or missing token is rejected before any request is built.
        If u.OverrideBlank(accessToken) = "" Then
            args.Add("error_code", "MISSING_ACCESS_TOKEN_ERROR")
            args.Add("error_message", "Unable to find the access_token")
            Return New PlaidResponse(args)
        End If
        Dim reqEX As ASObject = New ASObject()
        reqEX.Add("client_id", PLAID_CLIENT_ID)
        reqEX.Add("secret", PLAID_SECRET)
        reqEX.Add("access_token", u.Decrypt(accessToken, True, False))
        reqEX.Add("start_date", DateAdd(DateInterval.Day, (-10) * 1, Now()).ToString("yyyy-MM-dd"))
        reqEX.Add("end_date", Now.ToString("yyyy-MM-dd"))
        Try
            Return sendPlaidRequest(reqEX, url)
        Catch e2 As PlaidException
            Return New PlaidResponse(e2.status)
        End Try
    End Function

    Private Function sendPlaidRequest(req As ASObject, url As String) As PlaidResponse
        ' Serializes the request with timeFormat, POSTs it as JSON, and deserializes the reply
        ' into a PlaidResponse. On any exception the same request is sent once more, so a request
        ' that reached Plaid before failing is sent twice.
        Dim contentType As String = "application/json"
        Dim resp As ASObject
        Try
            resp = jsonSer.DeserializeObject(CType(Framework.HTTPService.Send(url, jsonSer.SerializeASObject(req, timeFormat), Framework.HTTPService.HTTPMethod.HTTP_POST, contentType, "", False, "", "", False, True, True, True), String))
            Return New PlaidResponse(resp)
        Catch e As Exception
            Try
                resp = jsonSer.DeserializeObject(CType(Framework.HTTPService.Send(url, jsonSer.SerializeASObject(req, timeFormat), Framework.HTTPService.HTTPMethod.HTTP_POST, contentType, "", False, "", "", False, True, True, True), String))
                Return New PlaidResponse(resp)
            Catch e2 As Exception
                Try
                    ' If the second attempt also fails, the exception's message is parsed as JSON.
                    ' When that succeeds it returns as an ordinary PlaidResponse that callers
                    ' check with hasError. When it does not, PlaidException is thrown with
                    ' UNKNOWN_PLAID_CONNECT_ERROR.
                    Return New PlaidResponse(jsonSer.DeserializeObject(e2.Message))
                Catch e3 As Exception
                    Dim args As ASObject = New ASObject()
                    args.Add("error_code", "UNKNOWN_PLAID_CONNECT_ERROR")
                    args.Add("error_message", e3.Message)
                    Throw New PlaidException(args)
                End Try
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Drops the last space-separated word when it is numeric. "JANE DOE 1234" gives "JANE DOE",
    ''' "JANE DOE" is unchanged, and "1234" alone gives "".
    ''' </summary>
    Private Function nonMaskedAccountOwner(accountOwner As String) As String
        If accountOwner.Length = 0 Then
            Return accountOwner
        End If
        ' Split always returns at least one element, so the last index exists even for a single
        ' word.
        Dim parts() As String = accountOwner.Split(" ")
        If parts.Length > 0 Then
            If IsNumeric(parts(parts.Length - 1)) Then
                Array.Resize(parts, parts.Length - 1)
            End If
            accountOwner = Join(parts, " ")
        End If
        Return Trim(accountOwner)
    End Function

    ''' <summary>
    ''' Returns the trailing numeric word of the owner text as the mask, or "0000" when the text is
    ''' empty or does not end in a number.
    ''' </summary>
    Private Function accountOwnerMaskedDigits(accountOwner As String) As String
        If accountOwner.Length = 0 Then
            Return "0000"
        End If
        Dim parts() As String = accountOwner.Split(" ")
        If parts.Length > 0 Then
            If IsNumeric(parts(parts.Length - 1)) Then
                Return Trim(parts(parts.Length - 1))
            End If
        End If
        Return "0000"
    End Function

    Private Function existingSubAccount(dv As DataView, accountOwnerName As String, accountID As String) As Boolean
        'sub accounts are stored and passed as "NAME MASKEDDIGITS" | "IBM 1234"
        '  the stored name is checked with the item's account's linked credit card transaction account name
        '  to determine if: old account | fail account | new account
        Dim plaidCondition As String = " AND PlaidAccountID = '" & accountID & "'"

        ' The first check is an exact name match, for example "JANE DOE 1234". When it matches,
        ' this filter stays on dv for the caller to read dv(0).
        dv.RowFilter = "AccountOwner = '" & accountOwnerName & "'" & plaidCondition
        If dv.Count > 0 Then
            Return True
        End If

        '  old accounts that were classified w/o masked digits "NAME"
        '      first check for "LIKE "NAME *"  with last piece of name array containing * masked digit "NAME 1234"
        '           if that masked_digits are numeric - 
        '               then strip off the digits in owner's name for query
        '           else if that masked_digits are not numeric 
        '               then try filtering with the new sub_account naming 
        Dim name() As String = accountOwnerName.Split(" ")
        ' For "" the last element is "", which is not numeric. That path ends at the length check
        ' and returns False.
        Dim possibleMaskedDigits As String = name(name.Length - 1)
        If IsNumeric(possibleMaskedDigits) Then
            ' In a RowFilter, % is a wildcard like *. For "JANE DOE 1234", a row whose owner is
            ' "1234" or ends in " 1234" matches, whatever the name before it.
            dv.RowFilter = "(AccountOwner = '" & possibleMaskedDigits & "' OR AccountOwner LIKE '% " & possibleMaskedDigits & "')" & plaidCondition
            If dv.Count > 0 Then
                Return True
            Else
                Dim cleanName As String = nonMaskedAccountOwner(accountOwnerName)
                If cleanName.Length = 0 Then
                    Return False
                End If
                ' The last check for a numeric ending is the bare name, so a row stored as "JANE
                ' DOE" matches "JANE DOE 1234".
                dv.RowFilter = "AccountOwner = '" & cleanName & "'" & plaidCondition
                If dv.Count > 0 Then
                    Return True
                End If
            End If
        Else
            ' A name without a trailing number is matched as a prefix. "JANE DOE" finds "JANE DOE
            ' 1234", so the name's own wildcard characters are escaped first.
            Dim cleanName As String = escapeRowFilterLike(nonMaskedAccountOwner(accountOwnerName))
            If cleanName.Length = 0 Then
                Return False
            End If
            dv.RowFilter = "AccountOwner LIKE '" & cleanName & "*'" & plaidCondition
            If dv.Count > 0 Then
                Return True
            End If
        End If

        ' A False result leaves the last filter on dv, and callers then register the owner as a
        ' new sub-account.
        Return False
    End Function

    ''' <summary>
    ''' Brackets make a character literal in a RowFilter LIKE pattern. "[" is replaced first, so the
    ''' brackets added for * and % are not escaped again. "A*B" becomes "A[*]B" rather than
    ''' "A[[]*]B".
    ''' </summary>
    Private Function escapeRowFilterLike(value As String) As String
        'escape [ before using it with % or * 
        Return value.Replace("[", "[[]").Replace("*", "[*]").Replace("%", "[%]")
    End Function

End Class
