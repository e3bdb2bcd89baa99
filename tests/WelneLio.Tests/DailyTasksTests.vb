''' <summary>DailyTasks: once the daily time has passed, one pass runs the nightly steps and moves the time on a day.</summary>
Public Class DailyTasksTests
    ''' <summary>
    ''' One pass of the job due at dteDue (bNoTimesFile: with no times file yet); returns the times file it saved, which
    ''' is put back as it was.
    ''' </summary>
    Private Shared Function RunDue(h As JobHarness, dteDue As Date, Optional bNoTimesFile As Boolean = False) As String
        ' The job keeps its next due time in this file beside the test binaries. The current
        ' contents are read first so that Finally can put them back for later tests.
        Dim sTimesFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DORLEMEXDailyTasks.xml")
        Dim sTimes As String = File.ReadAllText(sTimesFile)
        Try
            ' When bNoTimesFile is set, the file is removed, so the job must create it on save.
            If bNoTimesFile Then File.Delete(sTimesFile)
            ' A due time in the past makes this pass do the daily work.
            h.Settings.AutoDailyTasksTime = dteDue
            h.Run(Support.Process.enService.DailyTasks)
            ' The file is read before Finally restores it, so the caller gets the text the job
            ' saved.
            Return File.ReadAllText(sTimesFile)
        Finally
            ' The original contents are restored even when the run throws.
            File.WriteAllText(sTimesFile, sTimes)
        End Try
    End Function

    <Fact>
    Public Sub ValidatesProjectTaskCodesRunsNightlyStepsAndMovesTimeOn()
        ' The other steps' lists come back empty, as from a database holding nothing for them.
        Dim sEmpty As String() = {"sptRecurTranGetList", "sptCalendarScheduledReportGetReportsToDelete", "sptCalendarScheduledReportGetReportsNotSent", "sptUserGetTransfer"}
        ' The query folds one reply into the literal for each proc in sEmpty; each reply is an
        ' empty result with a single Key column. The top-level company query also returns no rows.
        ' Only the task code check, with two codes, and the planning project, 100, get data.
        Dim sScript As String =
            <script>
                <%= From sProc In sEmpty Select <reply proc=<%= sProc %>><result><col name="Key" type="int"/></result></reply> %>
                <reply sql="Select CompanyKey from tCompany Where OwnerCompanyKey is null">
                    <result><col name="CompanyKey" type="int"/></result>
                </reply>
                <reply proc="sptCBParamsGet">
                    <result>
                        <col name="URL" type="nvarchar(200)"/><col name="PersonNumber" type="nvarchar(50)"/><col name="ExpenditureItemDate" type="nvarchar(50)"/>
                        <row URL="http://localhost:8088/validate" PersonNumber="P7" ExpenditureItemDate="3/4/2030"/>
                    </result>
                </reply>
                <reply proc="sptCBCodePercentGetTMList">
                    <result>
                        <col name="CBCodePercentKey" type="int"/><col name="ProjectNumber" type="nvarchar(50)"/><col name="TaskNumber" type="nvarchar(50)"/>
                        <col name="NonLaborResource" type="nvarchar(50)"/><col name="ExpenditureType" type="nvarchar(50)"/>
                        <row CBCodePercentKey="31" ProjectNumber="1001" TaskNumber="T1" NonLaborResource="" ExpenditureType="Labor"/>
                        <row CBCodePercentKey="32" ProjectNumber="1002" TaskNumber="T2" NonLaborResource="" ExpenditureType="Labor"/>
                    </result>
                </reply>
                <reply sql="p.PlanningProject = 1">
                    <result><col name="ProjectKey" type="int"/><row ProjectKey="100"/></result>
                </reply>
            </script>.ToString()
        ' The replies are matched by the projectNumber in the query. Code 1001 passes, and code
        ' 1002 fails with code E12.
        Dim sHttp As String =
            <script>
                <reply method="GET" path="/validate" query="projectNumber=1001"><body>{"valid": true}</body></reply>
                <reply method="GET" path="/validate" query="projectNumber=1002"><body>{"valid": false, "errorMessage": "Task closed", "errorMessageCode": "E12"}</body></reply>
            </script>.ToString()
        Using h As New JobHarness(sScript, sHttp)
            ' This is 05:00 yesterday in local time, so it is always past and the pass runs. On
            ' the 5th of a month it is 05:00 on the 4th, and a day on is 05:00 on the 5th.
            Dim dteDue As Date = Now.Date.AddHours(-19)
            ' The job sends ExpenditureItemDate 3/4/2030 to the service as 04-Mar-2030, and taskId
            ' and workOrderNumber are sent empty.
            Dim sSaved As String = RunDue(h, dteDue)

            ' Each task code is checked with the service (twice: the LL check and the PRIVEBEX check) and its result stored.
            Assert.Contains("projectNumber=1001&taskNumber=T1&taskId=&workOrderNumber=&expenditureType=Labor&expenditureItemDate=04-Mar-2030&personNumber=P7", h.Http.Log(0).Query)
            Dim colResults = h.Calls("sptCBCodePercentSetValidation")
            ' Two codes checked twice each give four stored results. The first two come from the
            ' first check, in row order 31 then 32.
            Assert.Equal(4, colResults.Count)
            Assert.Equal(31, CInt(colResults(0).Param("@CBCodePercentKey")))
            Assert.Equal("OK", colResults(0).Param("@ValidationError"))
            Assert.Equal(32, CInt(colResults(1).Param("@CBCodePercentKey")))
            ' A failure is stored as the error code, then the message, then the input parameters
            ' used. A success is stored as "OK".
            Assert.StartsWith("<br>Error Code: E12<br>Error: Task closed<br><b>Input Parameters used are:</b>", CStr(colResults(1).Param("@ValidationError")))

            ' Planning project hours, the purge, metrics and the nightly rollups all ran.
            Assert.Equal(100, CInt(Assert.Single(h.Calls("sptTaskUserHourGetForPlanningProject")).Param("@PlanningProjectKey")))
            ' Each of these steps runs exactly once in a pass.
            For Each sProc In {"spCMPurge", "sptCompanyMetricsUpdate", "sptProjectRollupDailyMetrics", "spBurnChartRollup", "sptTimeRollupQueueUpdate", "sptCampaignRollupQueueUpdate"}
                Assert.Single(h.Calls(sProc))
            Next
            ' The company rollup is called once with a null company key, which goes to the
            ' database as DBNull.
            Assert.Equal(DBNull.Value, Assert.Single(h.Calls("sptProjectRollupUpdateCompany")).Param("@CompanyKey"))

            ' The next run is a day on, in the settings and in the saved file.
            Assert.Equal(dteDue.AddDays(1), h.Settings.AutoDailyTasksTime)
            ' The saved file holds the next due time as Date.ToString() gives it in the current
            ' culture, so the check uses the same formatting.
            Assert.Contains(dteDue.AddDays(1).ToString(), sSaved)
        End Using
    End Sub

    <Fact>
    Public Sub SavesNextTimeWhenTimesFileIsMissing()
        Using h As New JobHarness("<script/>")
            Dim dteDue As Date = Now.Date.AddHours(-19)
            ' With no times file, the job still writes one that holds the next day's time.
            Assert.Contains(dteDue.AddDays(1).ToString(), RunDue(h, dteDue, bNoTimesFile:=True))
        End Using
    End Sub

    <Fact>
    Public Sub ImportsPlaidCardTransactionsIntoLinkedGLAccount()
        ' One Plaid item of company 7 whose card account acc-1 is linked to GL account 300 (one card user, 42, of GL company 12).
        Dim sToken As String = New Utilities().Encrypt("access-prod-77", True, False)
        ' The item query gives Plaid item 5 of company 7 with its token stored encrypted. The
        ' owner-account query for company 7 returns nothing. The query for item 5 gives acc-1
        ' linked to GL account 300, and account 300 has card user 42 of GL company 12.
        Dim sScript As String =
            <script>
                <reply sql="JOIN tPlaidItem pi (NOLOCK) ON pi.CompanyKey = c.CompanyKey">
                    <result>
                        <col name="Institution" type="nvarchar(100)"/><col name="PlaidItemKey" type="int"/><col name="AccessToken" type="nvarchar(max)"/><col name="CompanyKey" type="int"/>
                        <row Institution="Chase (Plaid Item 5)" PlaidItemKey="5" AccessToken=<%= sToken %> CompanyKey="7"/>
                    </result>
                </reply>
                <reply sql="WHERE pa.AccountOwner Is Not NULL And pi.CompanyKey = 7">
                    <result><col name="AccountOwner" type="nvarchar(100)"/><col name="PlaidAccountID" type="nvarchar(100)"/><col name="GLAccountKey" type="int"/></result>
                </reply>
                <reply sql="WHERE pi.PlaidItemKey = 5">
                    <result>
                        <col name="AccountOwner" type="nvarchar(100)"/><col name="PlaidAccountID" type="nvarchar(100)"/><col name="GLAccountKey" type="int"/>
                        <row PlaidAccountID="acc-1" GLAccountKey="300"/>
                    </result>
                </reply>
                <reply sql="FROM tGLAccountUser glau (nolock) INNER JOIN tUser u (nolock) ON glau.UserKey = u.UserKey WHERE glau.GLAccountKey = 300">
                    <result><col name="UserKey" type="int"/><col name="GLCompanyKey" type="int"/><row UserKey="42" GLCompanyKey="12"/></result>
                </reply>
            </script>.ToString()
        ' Plaid answers one page: a booked charge on acc-1 and a pending one, which is left for a later night.
        Dim sHttp As String =
            <script>
                <reply method="POST" host="production.plaid.com" path="/transactions/get">
                    <body>{"total_transactions": 2, "transactions": [
                        {"account_id": "acc-1", "transaction_id": "tx-1", "amount": 42.5, "name": "Coffee Shop", "original_description": "COFFEE SHOP 0123",
                         "date": "2026-03-02", "pending": false, "transaction_type": "place", "account_owner": null},
                        {"account_id": "acc-1", "transaction_id": "tx-2", "amount": 9, "name": "Taxi", "date": "2026-03-03", "pending": true, "account_owner": null}]}</body>
                </reply>
            </script>.ToString()
        ' bHttps is set because the Plaid call goes to an https host.
        Using h As New JobHarness(sScript, sHttp, bHttps:=True)
            RunDue(h, Now.Date.AddHours(-19))

            Dim oRequest As HttpStandIn.LoggedRequest = Assert.Single(h.Http.Log, Function(r) r.Host = "production.plaid.com")
            ' The token is stored encrypted in the row but sent to Plaid as plain text, so the job
            ' decrypts it before the call.
            Assert.Contains("""access_token"":""access-prod-77""", oRequest.Body)
            ' The request starts 90 days before today: on 2026-03-20 it asks from 2025-12-20.
            Assert.Contains("""start_date"":""" & Today.AddDays(-90).ToString("yyyy-MM-dd") & """", oRequest.Body)
            ' There is a single entry because the pending tx-2 is not imported.
            Dim oEntry As SqlServerStandIn.Request = Assert.Single(h.Calls("sptCCEntryUpdate"))
            Assert.Equal(7, CInt(oEntry.Param("@CompanyKey")))
            Assert.Equal(300, CInt(oEntry.Param("@GLAccountKey")))
            ' ChargedByKey and GLCompanyKey come from the GL account user query, which gives 42
            ' and 12.
            Assert.Equal(42, CInt(oEntry.Param("@ChargedByKey")))
            Assert.Equal(12, CInt(oEntry.Param("@GLCompanyKey")))
            Assert.Equal(42.5, CDbl(oEntry.Param("@Amount")))
            Assert.Equal("tx-1", oEntry.Param("@FITID"))
            Assert.Equal("Coffee Shop", oEntry.Param("@PayeeName"))
            ' The payee is Plaid's name field, and the memo is its original_description.
            Assert.Equal("COFFEE SHOP 0123", oEntry.Param("@Memo"))
            ' Plaid's date 2026-03-02 becomes the posted date at midnight.
            Assert.Equal(New Date(2026, 3, 2), CDate(oEntry.Param("@TransactionPostedDate")))
            Assert.Equal("acc-1", oEntry.Param("@TransactionAccountID"))
            ' The item's last transaction date is updated once after the import.
            Assert.Single(h.Calls("sptPlaidAccountLastTransactionDateUpdate"))
        End Using
    End Sub

    <Fact>
    Public Sub PostsVPaymentVoucherReportsFrameworkVersionsAndRemindsLargeUserKeys()
        ' A vPayment voucher the payment service reports charged, and a recurring invoice whose reminder goes to user
        ' 40000 (a key above Int16's range).
        Dim u As New Utilities()
        ' The first sptRecurTranGetList reply answers only calls with @ReminderOption "Show
        ' Reminder" and gives invoice 501. Other calls get the second, empty reply. The vPayment
        ' log insert returns a GUID key.
        Dim sScript As String =
            <script>
                <reply proc="sptGLAccountGetVPaymentList">
                    <result>
                        <col name="VoucherKey" type="int"/><col name="CompanyKey" type="int"/><col name="CardPoolID" type="nvarchar(200)"/><col name="SenderID" type="nvarchar(200)"/>
                        <col name="CCNumber" type="nvarchar(50)"/><col name="InvoiceNumber" type="nvarchar(50)"/><col name="VendorID" type="nvarchar(50)"/>
                        <row VoucherKey="900" CompanyKey="7" CardPoolID=<%= u.Encrypt("pool-1", True, False) %> SenderID=<%= u.Encrypt("sender-1", True, False) %> CCNumber="4111" InvoiceNumber="INV-9" VendorID="V1"/>
                    </result>
                </reply>
                <reply proc="sptVPaymentLogInsert"><out name="@VPaymentLogKey" value="3f2504e0-4f89-11d3-9a0c-0305e82c3301"/></reply>
                <reply proc="sptRecurTranGetList">
                    <when name="@ReminderOption" value="Show Reminder"/>
                    <result>
                        <col name="RecurTranKey" type="int"/><col name="Entity" type="nvarchar(20)"/><col name="CompanyKey" type="int"/><col name="EntityKey" type="int"/>
                        <row RecurTranKey="61" Entity="INVOICE" CompanyKey="7" EntityKey="501"/>
                    </result>
                </reply>
                <reply proc="sptRecurTranGetList"><result><col name="RecurTranKey" type="int"/></result></reply>
                <reply proc="sptRecurTranGetNotifyList">
                    <result>
                        <col name="RecurTranKey" type="int"/><col name="CompanyKey" type="int"/><col name="Email" type="nvarchar(100)"/><col name="UserKey" type="int"/>
                        <row RecurTranKey="61" CompanyKey="7" Email="ann@example.com" UserKey="40000"/>
                    </result>
                </reply>
                <reply proc="sptRecurTranGetNotifyInfo">
                    <result><col name="InvoiceNumber" type="nvarchar(50)"/><col name="ClientName" type="nvarchar(50)"/><col name="BilledAmount" type="money"/><row InvoiceNumber="I-501" ClientName="Acme" BilledAmount="10"/></result>
                </reply>
                <reply sql="SELECT @@Version AS Version">
                    <result><col name="Version" type="nvarchar(200)"/><row Version="Microsoft SQL Server 2019"/></result>
                </reply>
            </script>.ToString()
        ' The payment service replies that the charge succeeded for 125.5, and the vendor's
        ' performance page accepts any post.
        Dim sHttp As String =
            <script>
                <reply method="GET" host="vpayment.example" path="/default.aspx"><body>{"hasError": false, "transactionAmount": 125.5}</body></reply>
                <reply method="POST" host="admin.vendor.example" path="/companyPerformance.aspx"><body>&lt;response/&gt;</body></reply>
            </script>.ToString()
        Using h As New JobHarness(sScript, sHttp, bHttps:=True)
            RunDue(h, Now.Date.AddHours(-19))

            ' The voucher is checked with the service, its posting date set by a SQL batch, posted and logged.
            Assert.Single(h.Http.Log, Function(r) r.Host = "vpayment.example" AndAlso r.Path = "/default.aspx")
            ' Kind "SQL" shows the posting date is set by a text batch, not a stored procedure
            ' call.
            Assert.Equal("SQL", Assert.Single(h.Calls("Update tVoucher Set PostingDate")).Kind)
            Assert.Equal(900, CInt(Assert.Single(h.Calls("spGLPostVoucher")).Param("@VoucherKey")))
            Dim oEvent As SqlServerStandIn.Request = Assert.Single(h.Calls("sptActionLogInsert"))
            Assert.Equal(900, CInt(oEvent.Param("@EntityKey")))
            ' The comment is "Credit Card Charge ", then the voucher's InvoiceNumber, then " was
            ' posted.".
            Assert.Equal("Credit Card Charge INV-9 was posted.", oEvent.Param("@Comments"))

            ' The framework versions read from the registry are posted to the vendor's site as XML (the usage upload
            ' there goes form-typed).
            Assert.Single(h.Http.Log, Function(r) r.Path = "/companyPerformance.aspx" AndAlso r.Headers("Content-Type") = "application/xml")

            ' The reminder checks the rights of user 40000.
            Assert.Equal(40000, CInt(Assert.Single(h.Calls("sptRightAssignedGet")).Param("@UserKey")))
        End Using
    End Sub
End Class
