''' <summary>
''' The EmailMarketing job: for each company with auto sync on it reads the company's mailings from the email
''' marketing service (api.e2ma.net, JSON, basic authentication; for a MYEMMA company the SOAP service at rsvc1.e2ma.net),
''' records the opens of each mailing as an activity linked to the contacts who opened it, and stamps the company's last sync.
''' </summary>
Public Class EmailMarketingTests
    ''' <summary>The companies with auto sync: the tMailingSetup rows xRows.</summary>
    Private Shared Function Companies(ParamArray xRows As XElement()) As XElement
        ' The reply answers only the job's exact query text, so any change to that SELECT must be
        ' mirrored here. The col list fixes the names and SQL types the job reads, and each
        ' XElement in xRows is one company row; a row may leave columns out, as the rows in
        ' EachCompanyAndMailingSyncedOnItsOwn do for the click and opens flags.
        Return <reply sql="SELECT * FROM tMailingSetup (NOLOCK) WHERE AutoSync = 1">
                   <result>
                       <col name="CompanyKey" type="int"/><col name="EmailSystem" type="nvarchar(20)"/><col name="SyncUsers" type="tinyint"/>
                       <col name="AddActivityForBB" type="tinyint"/><col name="AddActivityForClick" type="tinyint"/><col name="AddActivityForOpens" type="tinyint"/>
                       <col name="BBDeactivate" type="tinyint"/><col name="BBRemoveFromLists" type="tinyint"/><col name="BBDelete" type="tinyint"/>
                       <col name="initialized" type="tinyint"/><col name="LastSync" type="datetime"/>
                       <%= xRows %>
                   </result>
               </reply>
    End Function

    ''' <summary>The setup sptMailingSetupGet gives for company lCompanyKey: the row xRow (account, login, activity and bounce flags).</summary>
    Private Shared Function Setup(lCompanyKey As Integer, xRow As XElement) As XElement
        ' The when element ties this reply to calls whose @CompanyKey equals lCompanyKey, so one
        ' script can hold a Setup per company and each company gets its own account, login and
        ' flags. SystemID becomes the account in the service's paths (1234 gives /1234/mailings),
        ' and UserID with Password becomes the login.
        Return <reply proc="sptMailingSetupGet">
                   <when name="@CompanyKey" value=<%= lCompanyKey %>/>
                   <result>
                       <col name="SystemID" type="int"/><col name="UserID" type="nvarchar(50)"/><col name="Password" type="nvarchar(50)"/>
                       <col name="AddActivityForBB" type="tinyint"/><col name="AddActivityForClick" type="tinyint"/><col name="AddActivityForOpens" type="tinyint"/>
                       <col name="BBDeactivate" type="tinyint"/><col name="BBRemoveFromLists" type="tinyint"/><col name="BBDelete" type="tinyint"/>
                       <col name="AddActivityForSentEmail" type="tinyint"/>
                       <%= xRow %>
                   </result>
               </reply>
    End Function

    ''' <summary>No marketing lists; a mailing's activity is 321, every member is the site's user 42, who has no activities yet.</summary>
    Private Shared Function Activity() As XElement()
        ' The empty list result means no marketing list is known. 321 is the key
        ' sptActivityUpdateEmailMarketing hands back, and it later shows up as @ActivityKey on
        ' sptActivityLinkUpdate. Every member lookup resolves to tUser 42, which is therefore the
        ' @EntityKey of each link and the @UserKey of a deleted contact.
        Return {<reply proc="sptMarketingListGetList"><result><col name="MarketingListKey" type="int"/><col name="ExternalMarketingKey" type="bigint"/></result></reply>,
                <reply proc="sptActivityUpdateEmailMarketing" return="321"/>,
                <reply proc="sptMailingListFindUser">
                    <result><col name="Entity" type="nvarchar(20)"/><col name="EntityKey" type="int"/><row Entity="tUser" EntityKey="42"/></result>
                </reply>,
                <reply proc="sptActivityGetAllForEntity">
                    <result>
                        <col name="ActivityKey" type="int"/><col name="ActivityDate" type="datetime"/><col name="Completed" type="tinyint"/>
                        <col name="DateCompleted" type="datetime"/><col name="DateUpdated" type="datetime"/>
                    </result>
                </reply>}
    End Function

    ''' <summary>
    ''' Company 7 uses the JSON service with only the opens flag set; of its two mailings only the
    ''' completed one, 55, has an opens reply, and the assertions expect exactly one activity,
    ''' linked to contact 42, for the single member who opened it.
    ''' </summary>
    <Fact>
    Public Sub RecordsOpensOfEachMailingAsActivity()
        ' With SyncUsers 0 and initialized 1 the script needs no member, field or initialize
        ' replies; sptActivityLinkUpdate returning 1 completes the one link the test checks.
        Dim sSql As String = <script>
            <%= Companies(<row CompanyKey="7" EmailSystem="EmmaJSON" SyncUsers="0" AddActivityForBB="0" AddActivityForClick="0" AddActivityForOpens="1"
                              BBDeactivate="0" BBRemoveFromLists="0" BBDelete="0" initialized="1"/>) %>
            <%= Setup(7, <row SystemID="1234" UserID="pubkey" Password="privkey" AddActivityForBB="0" AddActivityForClick="0" AddActivityForOpens="1"
                             BBDeactivate="0" BBRemoveFromLists="0" BBDelete="0"/>) %>
            <%= Activity() %>
            <reply proc="sptActivityLinkUpdate" return="1"/>
        </script>.ToString()
        ' The service asks for credentials first (401), as HttpWebRequest sends them only when challenged.
        Dim sHttp As String = <script>
            <%= Emma("/1234/mailings", "[{""mailing_id"": 55, ""name"": ""Spring News"", ""mailing_status"": ""c"", ""started_or_finished"": ""@D:2026-03-01T10:00:00""}," &
                                       "{""mailing_id"": 56, ""name"": ""Cancelled"", ""mailing_status"": ""x"", ""started_or_finished"": null}]") %>
            <%= Emma("/1234/response/55/opens", "[{""member_id"": 900, ""email"": ""pat@example.com""}]") %>
        </script>.ToString()
        ' Mailing 56 has status x and a null start, and no opens reply exists for it; the exact
        ' URL list checked below shows it is never asked for.
        Using h As New JobHarness(sSql, sHttp, bHttps:=True)
            ' The schedule time is set five minutes in the past so the EmailMarketing pass is due
            ' when Run starts.
            h.Settings.EmailMarketingScheduleTime = Now.AddMinutes(-5)

            h.Run(Support.Process.enService.EmailMarketing)

            ' Each path is refused once with 401 before it is answered, so keeping only status 200
            ' drops the challenges and leaves one entry per answered call.
            Dim colAuthorized = h.Http.Log.Where(Function(r) r.Status = 200).ToList()
            ' The order is fixed: the mailings list first, then the opens of mailing 55; no
            ' request names mailing 56.
            Assert.Equal({"https://api.e2ma.net/1234/mailings", "https://api.e2ma.net/1234/response/55/opens"}, colAuthorized.Select(Function(r) r.Url))
            ' The expected header is Basic plus the Base64 of "pubkey:privkey", the setup's UserID
            ' and Password joined by a colon; it must be on every answered call, not only the
            ' first.
            Assert.All(colAuthorized, Sub(r) Assert.Equal("Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes("pubkey:privkey")), r.Headers("Authorization")))
            ' Assert.Single fails on a second activity, so one mailing with opens must give
            ' exactly one activity, titled "Opened Email For " followed by the mailing name.
            Dim oActivity As SqlServerStandIn.Request = Assert.Single(h.Calls("sptActivityUpdateEmailMarketing"))
            Assert.Equal("Opened Email For Spring News", oActivity.Param("@Subject"))
            Assert.Equal(7, CInt(oActivity.Param("@CompanyKey")))
            ' The mailing's started_or_finished value is taken as local 10:00 on 1 March 2026, and
            ' the activity date is that instant in UTC; the expected value is built the same way,
            ' so the check holds in any time zone.
            Assert.Equal(New Date(2026, 3, 1, 10, 0, 0).ToUniversalTime(), CDate(oActivity.Param("@ActivityDate")))
            Dim oFind As SqlServerStandIn.Request = Assert.Single(h.Calls("sptMailingListFindUser"))
            ' The member_id 900 from the opens reply is the key used to find the contact.
            Assert.Equal(900, CInt(oFind.Param("@ExternalMarketingKey")))
            Dim oLink As SqlServerStandIn.Request = Assert.Single(h.Calls("sptActivityLinkUpdate"))
            ' 321 comes from the sptActivityUpdateEmailMarketing reply and 42 from the
            ' sptMailingListFindUser reply, so the link joins the created activity to the contact
            ' found for member 900.
            Assert.Equal(321, CInt(oLink.Param("@ActivityKey")))
            Assert.Equal(42, CInt(oLink.Param("@EntityKey")))
            ' LastSync goes back to when the company's sync started
            Assert.InRange(CInt(Assert.Single(h.Calls("UPDATE tMailingSetup SET LastSync = DATEADD(second, -@SyncSeconds, GETUTCDATE()) WHERE CompanyKey = 7")).Param("@SyncSeconds")), 1, 60)
            ' the pass moved the schedule on by a day and saved it, so a restart does not send again
            Assert.True(h.Settings.EmailMarketingScheduleTime > Now)
            Dim oSaved As New Xml.XmlDocument
            ' The job writes its next schedule time to this file in the application base folder;
            ' its scheduledTime text is compared with the setting's ToString, so a change to how
            ' the job formats the time breaks this check.
            oSaved.Load(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "DORLEMEXEmailMarketingSchedule.xml")
            Assert.Equal(h.Settings.EmailMarketingScheduleTime.ToString(), oSaved.SelectSingleNode("emailMarketing/scheduledTime").InnerText)
        End Using
    End Sub

    ''' <summary>A call to the JSON service: refused once for credentials (401), then answered with sBody.</summary>
    Private Shared Function Emma(sPath As String, sBody As String, Optional lStatus As Integer = 200) As XElement()
        ' Both replies share host and path. The first, limited by times="1", answers the first
        ' request with 401 and a Basic challenge. The second answers every later request with
        ' sBody at lStatus: 200, or 400 for the error body company 65 gets.
        Return {<reply host="api.e2ma.net" path=<%= sPath %> times="1" status="401"><header name="WWW-Authenticate">Basic realm="emma"</header></reply>,
                <reply host="api.e2ma.net" path=<%= sPath %> status=<%= lStatus %>><body><%= sBody %></body></reply>}
    End Function

    ''' <summary>
    ''' Companies in one pass: 63 uses an email system the job does not handle and is passed over, 61 handles each
    ''' mailing's own bounces, 62 (not initialized) is marked initialized, 65 takes the member ID of "Email already
    ''' exists", 66 deletes a bounced contact through its own connection; each of the last four gets its last sync.
    ''' </summary>
    <Fact>
    Public Sub EachCompanyAndMailingSyncedOnItsOwn()
        ' Company 63 gets no Setup reply, since only 61, 62, 65 and 66 are mapped through Setup;
        ' 61 alone has AddActivityForBB and 66 alone BBDelete. The "WHERE 1 = 2" query returns
        ' columns and no rows, and company 65's member row links member ID U650 to service key
        ' 6500.
        Dim sSql As String = <script>
            <%= Companies(<row CompanyKey="63" EmailSystem="MAILCHIMP" SyncUsers="1" AddActivityForBB="1" BBDelete="0" initialized="1"/>,
                          <row CompanyKey="61" EmailSystem="EMMAJSON" SyncUsers="0" AddActivityForBB="1" BBDelete="0" initialized="1"/>,
                          <row CompanyKey="62" EmailSystem="EMMAJSON" SyncUsers="1" AddActivityForBB="0" BBDelete="0" initialized="0"/>,
                          <row CompanyKey="65" EmailSystem="EMMAJSON" SyncUsers="1" AddActivityForBB="0" BBDelete="0" initialized="1"/>,
                          <row CompanyKey="66" EmailSystem="EMMAJSON" SyncUsers="0" AddActivityForBB="0" BBDelete="1" initialized="1"/>) %>
            <%= From k In {61, 62, 65, 66} Select
                Setup(k, <row SystemID=<%= k %> UserID="pubkey" Password="privkey" AddActivityForBB=<%= If(k = 61, 1, 0) %> AddActivityForClick="0"
                             AddActivityForOpens="0" BBDeactivate="0" BBRemoveFromLists="0" BBDelete=<%= If(k = 66, 1, 0) %>/>) %>
            <reply sql="SELECT * FROM vMailingMembers_EMMA WHERE 1 = 2"><result><col name="IGNORE_ALWAYS_MemberID" type="nvarchar(20)"/></result></reply>
            <reply sql="SELECT * FROM vMailingMembers_EMMA WHERE IGNORE_ALWAYS_CompanyKey = 65">
                <result>
                    <col name="IGNORE_ALWAYS_MemberID" type="nvarchar(20)"/><col name="IGNORE_ExternalMarketingKey" type="bigint"/><col name="DEFAULT_Email" type="nvarchar(50)"/>
                    <row IGNORE_ALWAYS_MemberID="U650" IGNORE_ExternalMarketingKey="6500" DEFAULT_Email="kim@example.com"/>
                </result>
            </reply>
            <reply sql="SELECT * FROM vMailingMembers_EMMA"><result><col name="IGNORE_ALWAYS_MemberID" type="nvarchar(20)"/></result></reply>
            <reply proc="sptMarketingListListDeleteLogGet"><result><col name="ExternalMarketingKey" type="bigint"/></result></reply>
            <%= Activity() %>
            <reply proc="sptUserGet">
                <result><col name="FirstName" type="nvarchar(20)"/><col name="LastName" type="nvarchar(20)"/><col name="OwnerKey" type="int"/><row FirstName="Lee" LastName="Ray"/></result>
            </reply>
        </script>.ToString()
        Dim sBounce As String = "[{{""member_id"": {0}, ""email"": ""m{0}@example.com"", ""delivery_type"": ""hard""}}]"
        ' Company 61 has two mailings, each with its own deliveries, and 66 has one; 62 and 65
        ' have no mailings reply. Company 65's member 6500 is refused with 400 "Email already
        ' exists" naming member 6501. Each mailing gets an empty optouts reply through SelectMany,
        ' which flattens the two-reply arrays Emma returns.
        Dim sHttp As String = <script>
            <%= Emma("/61/mailings", "[{""mailing_id"": 71, ""name"": ""March"", ""mailing_status"": ""c"", ""started_or_finished"": ""@D:2026-03-01T10:00:00""}," &
                                     "{""mailing_id"": 72, ""name"": ""April"", ""mailing_status"": ""c"", ""started_or_finished"": ""@D:2026-04-01T10:00:00""}]") %>
            <%= Emma("/61/response/71/deliveries", String.Format(sBounce, 7101)) %>
            <%= Emma("/61/response/72/deliveries", String.Format(sBounce, 7106)) %>
            <%= Emma("/65/fields", "[]") %>
            <%= Emma("/65/members/6500", "{""error"": ""Email already exists. Member ID 6501""}", 400) %>
            <%= Emma("/66/mailings", "[{""mailing_id"": 76, ""name"": ""May"", ""mailing_status"": ""c"", ""started_or_finished"": ""@D:2026-05-01T10:00:00""}]") %>
            <%= Emma("/66/response/76/deliveries", String.Format(sBounce, 7601)) %>
            <%= {"/61/response/71", "/61/response/72", "/66/response/76"}.SelectMany(Function(m) Emma(m & "/optouts", "[]")) %>
        </script>.ToString()
        Using h As New JobHarness(sSql, sHttp, bHttps:=True)
            ' Five minutes in the past, as in the first test, so the pass is due.
            h.Settings.EmailMarketingScheduleTime = Now.AddMinutes(-5)

            h.Run(Support.Process.enService.EmailMarketing)

            ' Sorting makes the check independent of call order. 7101 and 7106 come from 61's two
            ' mailings and 7601 from 66's, so each mailing's bounces are looked up exactly once
            ' and none is reused for another mailing.
            Assert.Equal({7101, 7106, 7601}, h.Calls("sptMailingListFindUser").Select(Function(r) CInt(r.Param("@ExternalMarketingKey"))).OrderBy(Function(k) k))
            ' Only 62 starts with initialized 0, so only it gets the Initialized update.
            Assert.Equal(62, CInt(Assert.Single(h.Calls("UPDATE tMailingSetup SET Initialized = 1")).Param("@CompanyKey")))
            ' 650 is the member ID U650 of company 65's row without its leading U. 6501 is the
            ' member ID read from the 400 reply's text "Email already exists. Member ID 6501", and
            ' it replaces the stored key 6500.
            Assert.Single(h.Calls("UPDATE tUser SET ExternalMarketingKey = 6501 WHERE UserKey = 650 AND OwnerCompanyKey = 65"))
            ' Contact 42 is the user every member lookup resolves to, and 66 is the only company
            ' with BBDelete set, so its one bounce, 7601, leads to the single delete.
            Assert.Equal(42, CInt(Assert.Single(h.Calls("sptUserDeleteContact")).Param("@UserKey")))
            ' No recorded statement may contain this text, so the MAILCHIMP company leaves no SQL
            ' trace at all.
            Assert.Empty(h.Calls("WHERE CompanyKey = 63"))
            ' Each handled company gets exactly one LastSync update, whatever path it took:
            ' bounces for 61 and 66, initialization for 62, the member fix for 65.
            For Each k In {61, 62, 65, 66}
                Assert.Single(h.Calls("UPDATE tMailingSetup SET LastSync = DATEADD(second, -@SyncSeconds, GETUTCDATE()) WHERE CompanyKey = " & k))
            Next
        End Using
    End Sub

    ''' <summary>The SOAP service's reply to a call of sMethod, returning the text sReturn.</summary>
    Private Shared Function Soap(sMethod As String, sReturn As String) As XElement
        ' The response element's name is built from sMethod, so it is made with New XElement in
        ' the service's namespace. Its single return child carries sReturn as text, which for
        ' getMailings and getBounces is itself an XML fragment the job reads mailing 81 and member
        ' U601 from.
        Dim oEnvelope = <soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/"><soap:Body>
                            <%= New XElement(XNamespace.Get("https://rsvc1.e2ma.net/emmaWebServices.wsdl") + (sMethod & "Response"), New XElement("return", sReturn)) %>
                        </soap:Body></soap:Envelope>
        ' A reply matches a POST to the service's path whose body contains the method name, and
        ' the envelope goes back as text/xml.
        Return <reply method="POST" host="rsvc1.e2ma.net" path="/emmaWebServices.php" bodyContains=<%= sMethod %>>
                   <header name="Content-Type">text/xml; charset=utf-8</header><body><%= oEnvelope.ToString() %></body>
               </reply>
    End Function

    ''' <summary>
    ''' A MYEMMA company (60, not initialized) through the SOAP service: its field, deleted member, member, list and
    ''' the bounces of its mailing go out with its login, and the bounce, initialized flag and last sync are written back.
    ''' </summary>
    <Fact>
    Public Sub MyEmmaCompanySyncedThroughTheSoapService()
        ' Company 60 has SyncUsers and AddActivityForBB set and initialized 0. Home_Phone is the
        ' one member column without an IGNORE_ or DEFAULT_ prefix, and it is the field the first
        ' call adds. The delete log and the list's deletes both name L77, the list's groups name
        ' U601, and list 31 has no external key yet.
        Dim sSql As String = <script>
            <%= Companies(<row CompanyKey="60" EmailSystem="MYEMMA" SyncUsers="1" AddActivityForBB="1" AddActivityForClick="0" AddActivityForOpens="0"
                              BBDeactivate="0" BBRemoveFromLists="0" BBDelete="0" initialized="0"/>) %>
            <%= Setup(60, <row SystemID="600" UserID="emmauser" Password="emmapass" AddActivityForBB="1" AddActivityForClick="0" AddActivityForOpens="0"
                              BBDeactivate="0" BBRemoveFromLists="0" BBDelete="0" AddActivityForSentEmail="0"/>) %>
            <reply sql="SELECT * FROM vMailingMembers_EMMA WHERE 1 = 2">
                <result><col name="IGNORE_ALWAYS_MemberID" type="nvarchar(20)"/><col name="DEFAULT_Email" type="nvarchar(50)"/><col name="Home_Phone" type="nvarchar(20)"/></result>
            </reply>
            <reply sql="SELECT * FROM vMailingMembers_EMMA WHERE IGNORE_ALWAYS_CompanyKey = 60">
                <result>
                    <col name="IGNORE_ALWAYS_MemberID" type="nvarchar(20)"/><col name="DEFAULT_Email" type="nvarchar(50)"/><col name="Home_Phone" type="nvarchar(20)"/>
                    <row IGNORE_ALWAYS_MemberID="U601" DEFAULT_Email="pat@example.com" Home_Phone="555-0101"/>
                </result>
            </reply>
            <reply proc="sptMarketingListListDeleteLogGet">
                <result><col name="MemberID" type="nvarchar(20)"/><col name="IGNORE_ALWAYS_MemberID" type="nvarchar(20)"/><row MemberID="L77" IGNORE_ALWAYS_MemberID="L77"/></result>
            </reply>
            <reply proc="sptMarketingListGetList">
                <result>
                    <col name="MarketingListKey" type="int"/><col name="ListName" type="nvarchar(50)"/><col name="ExternalMarketingKey" type="bigint"/>
                    <row MarketingListKey="31" ListName="Newsletter"/>
                </result>
            </reply>
            <reply proc="sptMarketingListListGetGroups"><result><col name="EntityKey" type="nvarchar(20)"/><row EntityKey="U601"/></result></reply>
            <reply proc="sptMarketingListListGetDeletes"><result><col name="EntityKey" type="nvarchar(20)"/><row EntityKey="L77"/></result></reply>
            <reply proc="sptActivityUpdateEmailMarketing" return="321"/>
            <reply proc="sptActivityLinkUpdate" return="1"/>
        </script>.ToString()
        ' deleteMembersFromGroup sits above deleteMember because its body also contains the text
        ' deleteMember. Script order is not call order; the assertions fix that separately.
        ' editMember answers A1, getMailings one mailing 81 named June, and getBounces one bounced
        ' member U601.
        Dim sHttp As String = <script>
            <%= Soap("addField", "1") %>
            <%= Soap("deleteMembersFromGroup", "1") %>
            <%= Soap("deleteMember", "1") %>
            <%= Soap("editMember", "A1") %>
            <%= Soap("addGroup", "1") %>
            <%= Soap("addMembersToGroup", "1") %>
            <%= Soap("getMailings", "<mailings><mailing><mailing_id>81</mailing_id><name>June</name><started_or_finished>2026-06-01 10:00:00</started_or_finished></mailing></mailings>") %>
            <%= Soap("getBounces", "<bounces><member><remote_id>U601</remote_id></member></bounces>") %>
            <%= Soap("getOptOuts", "<unsubs/>") %>
        </script>.ToString()
        Using h As New JobHarness(sSql, sHttp, bHttps:=True)
            h.Settings.EmailMarketingScheduleTime = Now.AddMinutes(-5)

            h.Run(Support.Process.enService.EmailMarketing)

            Dim colSoap = h.Http.Log.Where(Function(r) r.Host = "rsvc1.e2ma.net").ToList()
            ' The method is the part of the SOAPAction header after '#', with the surrounding
            ' quotes trimmed. The sequence is field, member deletes, member update, then the list
            ' and its memberships, then mailings, bounces and opt-outs.
            Assert.Equal({"addField", "deleteMember", "editMember", "addGroup", "addMembersToGroup", "deleteMembersFromGroup", "getMailings", "getBounces", "getOptOuts"},
                         colSoap.Select(Function(r) r.Headers("SOAPAction").Trim(""""c).Split("#"c)(1)))
            ' Matched fails on any call no reply covered, and each body must carry the login
            ' emmauser/emmapass and the account 600 as element text.
            Assert.All(colSoap, Sub(r) Assert.True(r.Matched AndAlso r.Body.Contains("emmauser") AndAlso r.Body.Contains("emmapass") AndAlso r.Body.Contains(">600<"), r.Body))
            ' addField carries the column Home_Phone in lower case.
            Assert.Contains("home_phone", colSoap(0).Body)
            ' deleteMember removes L77, the member from the delete log.
            Assert.Contains("L77", colSoap(1).Body)
            ' editMember sends U601 with that row's email and phone.
            Assert.True(colSoap(2).Body.Contains("U601") AndAlso colSoap(2).Body.Contains("pat@example.com") AndAlso colSoap(2).Body.Contains("555-0101"), colSoap(2).Body)
            ' addGroup creates list 31, Newsletter, which had no ExternalMarketingKey.
            Assert.True(colSoap(3).Body.Contains(">31<") AndAlso colSoap(3).Body.Contains("Newsletter"), colSoap(3).Body)
            ' addMembersToGroup adds U601 from the list's groups, and deleteMembersFromGroup
            ' removes L77 from its deletes.
            Assert.True(colSoap(4).Body.Contains("U601") AndAlso colSoap(5).Body.Contains("L77"))
            ' getBounces asks for mailing 81, taken from the getMailings reply.
            Assert.Contains(">81<", colSoap(7).Body)
            Dim oActivity As SqlServerStandIn.Request = Assert.Single(h.Calls("sptActivityUpdateEmailMarketing"))
            ' With AddActivityForBB set, the bounce on June becomes one activity titled "Bounce
            ' Backs / OptOuts For " plus the mailing name.
            Assert.Equal("Bounce Backs / OptOuts For June", oActivity.Param("@Subject"))
            Assert.Equal(60, CInt(oActivity.Param("@CompanyKey")))
            Dim oLink As SqlServerStandIn.Request = Assert.Single(h.Calls("sptActivityLinkUpdate"))
            ' 601 is the bounced remote_id U601 without its U, linked to activity 321.
            Assert.Equal({321, 601}, {CInt(oLink.Param("@ActivityKey")), CInt(oLink.Param("@EntityKey"))})
            ' The bounced user 601 of company 60 is marked DoNotEmail.
            Assert.Single(h.Calls("UPDATE tUser SET DoNotEmail = 1 WHERE OwnerCompanyKey = 60 AND UserKey = 601"))
            ' Company 60 started with initialized 0, so it is flagged initialized as well as
            ' stamped with its last sync.
            Assert.Single(h.Calls("UPDATE tMailingSetup SET Initialized = 1 WHERE CompanyKey = 60"))
            Assert.Single(h.Calls("UPDATE tMailingSetup SET LastSync = DATEADD(second, -@SyncSeconds, GETUTCDATE()) WHERE CompanyKey = 60"))
        End Using
    End Sub
End Class
