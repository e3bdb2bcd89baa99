''' <summary>Plaid and Avalara error replies reach the caller, as the web application and DailyTasks call these classes.</summary>
Public Class PlaidAvalaraTests
    ''' <summary>
    ''' Plaid and Avalara error replies must come back to the caller in the response objects;
    ''' Plaid's body fields show up in resp and errorMessage, and Avalara's 404 becomes a fixed
    ''' message.
    ''' </summary>
    <Fact>
    Public Sub ReturnsPlaidAndAvalaraErrorReplies()
        ' Company 7 has Plaid item 5 and Avalara settings (company code ACME, logging off).
        Dim sSql As String =
            <script>
                <reply proc="sptPlaidItemGet">
                    <result><col name="AccessToken" type="nvarchar(max)"/><row AccessToken=<%= New Utilities().Encrypt("access-prod-77", True, False) %>/></result>
                </reply>
                <reply proc="sptCompanyGet">
                    <result>
                        <col name="AvalaraSandboxEnabled" type="int"/><col name="AvalaraAccountID" type="nvarchar(50)"/><col name="AvalaraLicenseKey" type="nvarchar(50)"/>
                        <col name="AvalaraCompanyCode" type="nvarchar(50)"/><col name="AvalaraLoggingEnabled" type="bit"/><col name="AvalaraDocRecordingDisabled" type="bit"/>
                        <row AvalaraSandboxEnabled="0" AvalaraAccountID="1100" AvalaraLicenseKey="LK" AvalaraCompanyCode="ACME" AvalaraLoggingEnabled="0" AvalaraDocRecordingDisabled="0"/>
                    </result>
                </reply>
            </script>.ToString()
        ' Plaid refuses the keys; Avalara does not have the invoice.
        Dim sHttp As String =
            <script>
                <reply method="POST" host="production.plaid.com" status="400">
                    <body>{"error_type": "INVALID_INPUT", "error_code": "INVALID_API_KEYS", "error_message": "invalid client_id or secret provided", "request_id": "r1"}</body>
                </reply>
                <reply method="GET" host="rest.avatax.com" path="/api/v2/companies/ACME/transactions/INV-404" status="404">
                    <body>{"error": {"code": "EntityNotFoundError", "message": "Document with ID 'INV-404' not found.", "target": "HttpRequest"}}</body>
                </reply>
            </script>.ToString()

        ' bHttps:=True makes the HTTP script also listen on 443 and 80, which is where the
        ' script's host-matched replies for production.plaid.com and rest.avatax.com are served.
        Using h As New JobHarness(sSql, sHttp, bHttps:=True)
            ' The harness pointed DBServer at the scripted SQL server's loopback port, so every
            ' query the Plaid and Avalara classes run reaches the replies in sSql.
            Dim sConn As String = Common.BuildConnString(h.Settings.DBServer, h.Settings.DBDatabase, h.Settings.DBUserID, h.Settings.DBPassword)
            ' PlaidConnect reads the access token through this connection, which is why
            ' sptPlaidItemGet returns a token encrypted with Utilities.Encrypt.
            Dim oPlaid As New PlaidConnect(sConn)
            ' All three calls are POSTs to production.plaid.com, and the script's one POST reply
            ' has no path, so each call gets the same 400 body; 7 and 5 are the company and item
            ' from the script's opening comment.
            For Each oResponse As PlaidResponse In {oPlaid.retrieveLinkToken(42, 7), oPlaid.renewPublicToken("access-prod-77"), oPlaid.removePlaidItem(7, 5)}
                Assert.True(oResponse.hasError)
                ' resp holds the parsed reply body, so error_code is the INVALID_API_KEYS value
                ' from the 400 body.
                Assert.Equal("INVALID_API_KEYS", oResponse.resp("error_code"))
                ' errorMessage takes Plaid's error_message as it is.
                Assert.Equal("invalid client_id or secret provided", oResponse.errorMessage)
            Next

            ' The invoice needs only InvoiceNumber for a void.
            Dim oInvoice As New com.TheSilentGroup.Fluorine.ASObject
            ' Together with AvalaraCompanyCode ACME from sptCompanyGet, this number forms the
            ' scripted GET path /api/v2/companies/ACME/transactions/INV-404.
            oInvoice.Add("InvoiceNumber", "INV-404")
            Dim oAvaTax As New AvalaraAvaTax(sConn, Nothing, h.Settings, 7, 42)
            ' The 404 EntityNotFoundError reply is turned into this fixed text, not Avalara's
            ' "Document with ID ... not found." message.
            Assert.Equal("This invoice does not exist on the Avalara side.", oAvaTax.voidTransaction(oInvoice).errorMessage)
        End Using
    End Sub

    ''' <summary>
    ''' Of an item's transactions, only those of card accounts are returned, even when other
    ''' accounts on the same page have some.
    ''' </summary>
    <Fact>
    Public Sub RetrievesItemCardTransactionsWhenOtherAccountsHaveSome()
        ' Plaid item 5 holds card account acc-1 and checking account acc-2, one transaction each, on one page.
        Dim sSql As String =
            <script>
                <reply sql="WHERE pi.PlaidItemKey = 5">
                    <result><col name="PlaidItemKey" type="int"/><col name="AccessToken" type="nvarchar(max)"/><row PlaidItemKey="5" AccessToken=<%= New Utilities().Encrypt("access-prod-77", True, False) %>/></result>
                </reply>
            </script>.ToString()
        ' times="1" answers /transactions/get only once, and total_transactions 2 equals the two
        ' transactions on this page.
        Dim sHttp As String =
            <script>
                <reply method="POST" host="production.plaid.com" path="/transactions/get" times="1">
                    <body>{"request_id": "r1", "total_transactions": 2, "accounts": [{"account_id": "acc-1", "subtype": "credit card"}, {"account_id": "acc-2", "subtype": "checking"}],
                        "transactions": [{"account_id": "acc-1", "transaction_id": "tx-1"}, {"account_id": "acc-2", "transaction_id": "tx-2"}]}</body>
                </reply>
            </script>.ToString()
        Using h As New JobHarness(sSql, sHttp, bHttps:=True)
            Dim oResponse As PlaidResponse = New PlaidConnect(Common.BuildConnString(h.Settings.DBServer, h.Settings.DBDatabase, h.Settings.DBUserID, h.Settings.DBPassword)).retrievePlaidItemTransactions(5)
            Assert.False(oResponse.hasError, oResponse.errorMessage)
            ' tx-2 of the checking account acc-2 is dropped, leaving the credit card account's
            ' tx-1 as the only entry.
            Assert.Equal("tx-1", Assert.Single(CType(oResponse.resp("transactions"), ArrayList).ToArray())("transaction_id"))
            ' One logged HTTP request shows that no second page was asked for after all 2
            ' transactions arrived.
            Assert.Single(h.Http.Log)
        End Using
    End Sub

    ''' <summary>
    ''' An account owner that Plaid sends with an apostrophe is saved as given.
    ''' </summary>
    <Fact>
    Public Sub SavesANewCardSubAccountOwnerWithAQuoteAsPlaidGivesIt()
        ' Plaid item 5 holds card account acc-1, whose one transaction names an owner not yet saved.
        Dim sSql As String =
            <script>
                <reply sql="ParentAccount">
                    <result><col name="AccountOwner" type="nvarchar(100)"/><col name="PlaidAccountID" type="nvarchar(50)"/><row AccountOwner="" PlaidAccountID="acc-1"/></result>
                </reply>
                <reply sql="WHERE PlaidItemKey = 5">
                    <result><col name="AccessToken" type="nvarchar(max)"/><row AccessToken=<%= New Utilities().Encrypt("access-prod-77", True, False) %>/></result>
                </reply>
            </script>.ToString()
        ' /accounts/get returns no accounts, so the only owner comes from acc-1's transaction,
        ' which the ParentAccount reply shows with an empty AccountOwner.
        Dim sHttp As String =
            <script>
                <reply method="POST" host="production.plaid.com" path="/accounts/get"><body>{"request_id": "r1", "accounts": []}</body></reply>
                <reply method="POST" host="production.plaid.com" path="/transactions/get">
                    <body>{"request_id": "r2", "transactions": [{"account_id": "acc-1", "account_owner": "O'BRIEN 1234", "transaction_id": "tx-1"}]}</body>
                </reply>
            </script>.ToString()
        Using h As New JobHarness(sSql, sHttp, bHttps:=True)
            Dim oResponse As PlaidResponse = New PlaidConnect(Common.BuildConnString(h.Settings.DBServer, h.Settings.DBDatabase, h.Settings.DBUserID, h.Settings.DBPassword)).updatePlaidItemAccounts(5)
            Assert.False(oResponse.hasError, oResponse.errorMessage)
            ' The owner is saved with one quote, so the next run finds it and does not add it again.
            Assert.Equal("O'BRIEN 1234", Assert.Single(h.Calls("sptPlaidAccountSubAccountUpdate")).Param("@AccountOwner"))
        End Using
    End Sub
End Class
