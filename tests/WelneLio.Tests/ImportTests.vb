''' <summary>
''' Import (Process.ImportFiles, Import.ImportFile): each open import from sptImportGetList is read from
''' WebPath\dataexchange\imports, validated and saved by its type, its status written by sptImportUpdate, and the
''' rows that were not imported are mailed back as a CSV with their errors.
''' </summary>
Public Class ImportTests
    ''' <summary>The SQL script: the open imports 31, 32, ... of the given types and e-mails in turn, then none; plus the replies in xExtra.</summary>
    Private Shared Function Script(xExtra As XElement, ParamArray aImports() As (iType As Integer, sEmail As String)) As String
        ' Each open import becomes its own sptImportGetList reply with times="1", so successive
        ' calls return imports 31, 32 and so on in tuple order. The index n also sets the FileName
        ' upload(31+n).csv that RunImport writes. For example, (1, sTo), (1, "") yields keys 31
        ' and 32 reading upload31.csv and upload32.csv. Every import shares CompanyKey 7, UserKey
        ' 5 and OriginalFileName mydata.csv, which later asserts check. The replies are
        ' stringified and joined with xExtra's children under one script root.
        Return "<script>" & String.Concat(aImports.Select(Function(i, n) <reply proc="sptImportGetList" times="1">
                <result>
                    <col name="ImportKey" type="int"/><col name="CompanyKey" type="int"/><col name="UserKey" type="int"/>
                    <col name="Delimiter" type="int"/><col name="TextQualifier" type="int"/><col name="ImportType" type="int"/>
                    <col name="FileName" type="nvarchar(100)"/><col name="OriginalFileName" type="nvarchar(100)"/>
                    <col name="Email" type="nvarchar(100)"/>
                    <row ImportKey=<%= 31 + n %> CompanyKey="7" UserKey="5" Delimiter="1" TextQualifier="2" ImportType=<%= i.iType %>
                        FileName=<%= "upload" & (31 + n) & ".csv" %> OriginalFileName="mydata.csv" Email=<%= i.sEmail %>/>
                </result>
            </reply>.ToString())) & String.Concat(xExtra.Elements) & "</script>"
    End Function

    ''' <summary>Runs the imports of the files asCsv, in turn the files of the open imports 31, 32, ...</summary>
    Private Shared Sub RunImport(h As JobHarness, ParamArray asCsv() As String)
        ' The job reads uploads from WebPath\dataexchange\imports, and WebPath is pointed at this
        ' folder below, so the folder must exist before the files are written.
        Directory.CreateDirectory(Path.Combine(h.Folder, "dataexchange", "imports"))
        For n As Integer = 0 To asCsv.Length - 1
            ' File n is named to match the FileName of the nth import from Script, so the CSVs
            ' must be passed in the same order as the tuples given to Script.
            File.WriteAllText(Path.Combine(h.Folder, "dataexchange", "imports", "upload" & (31 + n) & ".csv"), asCsv(n))
        Next
        ' Both settings are assigned before Run, so the run sees the harness folder as WebPath and
        ' ImportRun switched on.
        h.Settings.WebPath = h.Folder
        h.Settings.ImportRun = True
        ' One run of the Import service handles every open import the script lists, one after
        ' another.
        h.Run(Support.Process.enService.Import)
    End Sub

    <Fact>
    Public Sub ClassesAreSavedRowByRowAndTheImportIsMarkedDone()
        ' Type 26 is the import whose rows reach spImportClass. It has no extra replies and an
        ' empty e-mail because every row is expected to save and nothing is mailed.
        Using h As New JobHarness(Script(<x/>, (26, "")))
            ' The second field is quoted because it holds a comma, with its quotes doubled inside
            ' the VB string. Row C2 leaves Description empty.
            RunImport(h, "ClassID,ClassName,Description,Active" & vbCrLf &
                         "C1,""Design, print"",First class,Yes" & vbCrLf &
                         "C2,Web,,No" & vbCrLf)

            Dim colSave = h.Calls("spImportClass")
            ' One spImportClass call is made per row, in file order.
            Assert.Equal({"C1", "C2"}, colSave.Select(Function(r) CStr(r.Param("@ClassID"))))
            ' The text qualifier is honoured, so "Design, print" stays one field instead of
            ' splitting at its comma.
            Assert.Equal({"Design, print", "Web"}, colSave.Select(Function(r) CStr(r.Param("@ClassName"))))
            ' A blank Description reaches the procedure as DBNull. It is mapped to Nothing here so
            ' the sequence can be compared.
            Assert.Equal({"First class", Nothing}, colSave.Select(Function(r) If(IsDBNull(r.Param("@Description")), Nothing, CStr(r.Param("@Description")))))
            ' Yes becomes "1" and No becomes "0".
            Assert.Equal({"1", "0"}, colSave.Select(Function(r) CStr(r.Param("@Active"))))
            ' The company key comes from the import row (7), not from the file, which has no such
            ' column.
            Assert.All(colSave, Sub(r) Assert.Equal(7, CInt(r.Param("@CompanyKey"))))
            ' Taken (-1), then done (3).
            Dim colLog = h.Calls("sptImportUpdate")
            ' Exactly two status writes are made: one when the import is taken and one when it
            ' finishes.
            Assert.Equal({-1, 3}, colLog.Select(Function(r) CInt(r.Param("@Status"))))
            Assert.All(colLog, Sub(r) Assert.Equal(31, CInt(r.Param("@ImportKey"))))
        End Using
    End Sub

    <Fact>
    Public Sub JournalEntriesAreSavedPerJournalInTransactionsAndOnlyTheRolledBackJournalIsMailedBack()
        ' A fresh GUID makes the address unique, so MailFiles sees only the mail sent by this
        ' test.
        Dim sTo As String = "import-" & Guid.NewGuid.ToString("N") & "@example.com"
        ' The first header call puts out identity 55 and every later one puts out 56. The detail
        ' call returns -1 only for GL account 9999, which refuses exactly one line.
        Dim xExtra =
            <x>
                <%= JobHarness.MailReplies() %>
                <reply proc="spImportJournalEntry" times="1"><out name="@oIdentity" value="55"/></reply>
                <reply proc="spImportJournalEntry"><out name="@oIdentity" value="56"/></reply>
                <reply proc="spImportJournalEntryDetail" return="-1"><when name="@GLAccountNumber" value="9999"/></reply>
            </x>
        ' Type 24 is the journal import. The tests that expect a mailed reply also hand HTTP_PAGE
        ' to the harness.
        Using h As New JobHarness(Script(xExtra, (24, sTo)), HTTP_PAGE)
            ' The file holds two journals of two lines each. Only JE2's second line uses account
            ' 9999.
            RunImport(h, "JournalNumber,PostingDate,GLAccountNumber,DebitAmount,CreditAmount" & vbCrLf &
                         "JE1,1/15/2024,1000,100," & vbCrLf &
                         "JE1,1/15/2024,4000,,100" & vbCrLf &
                         "JE2,1/16/2024,1000,50," & vbCrLf &
                         "JE2,1/16/2024,9999,,50" & vbCrLf)

            ' The headers are filtered by exact text, keeping the spImportJournalEntryDetail calls
            ' out of the list.
            Dim colHead = h.Sql.Log.Where(Function(r) r.Text = "spImportJournalEntry").ToList()
            Assert.Equal({"JE1", "JE2"}, colHead.Select(Function(r) CStr(r.Param("@JournalNumber"))))
            ' The posting date is passed on as the text of the file.
            Assert.Equal("1/15/2024", colHead(0).Param("@PostingDate"))
            ' EnteredBy is the import's UserKey 5 from the sptImportGetList row.
            Assert.Equal(5, CInt(colHead(0).Param("@EnteredBy")))
            ' Each journal's lines go under the key its header put out.
            Dim colLine = h.Calls("spImportJournalEntryDetail")
            ' Traced: JE1's header gets 55 and both its lines use it. JE2's header gets 56, and so
            ' do its two lines, including the refused 9999 line.
            Assert.Equal({55, 55, 56, 56}, colLine.Select(Function(r) CInt(r.Param("@JournalEntryKey"))))
            Assert.Equal({"1000", "4000", "1000", "9999"}, colLine.Select(Function(r) CStr(r.Param("@GLAccountNumber"))))
            ' JE1 is committed, JE2 (a line refused) rolled back.
            Assert.Equal({"begin", "commit", "begin", "rollback"}, h.Sql.Log.Where(Function(r) r.Kind = "TRAN").Select(Function(r) r.Text))
            ' One rolled-back journal leaves the import at status 2 instead of 3. Every test here
            ' that mails rows back ends with 2.
            Assert.Equal(2, CInt(h.Calls("sptImportUpdate").Last().Param("@Status")))
            ' Only JE2's lines come back: the saved journal was dropped.
            Assert.Equal("""JOURNALNUMBER"",""POSTINGDATE"",""GLACCOUNTNUMBER"",""DEBITAMOUNT"",""CREDITAMOUNT"",""SystemErrors""" & vbCrLf &
                         """JE2"",""1/16/2024"",""1000"",""50"","""",""""" & vbCrLf &
                         """JE2"",""1/16/2024"",""9999"","""",""50"",""The GL Account specified was not valid  """ & vbCrLf, MailedCsv(sTo))
        End Using
    End Sub

    <Fact>
    Public Sub RowFailingValidationStopsTheImportAndIsMailedBackWithItsError()
        Dim sTo As String = "import-" & Guid.NewGuid.ToString("N") & "@example.com"
        ' Class import with only the mail replies added and a real address, so the refused rows
        ' come back by mail.
        Using h As New JobHarness(Script(<x><%= JobHarness.MailReplies() %></x>, (26, sTo)), HTTP_PAGE)
            ' Row C2 leaves ClassName empty.
            RunImport(h, "ClassID,ClassName" & vbCrLf & "C1,Design" & vbCrLf & "C2," & vbCrLf)

            ' Even the valid C1 is not saved, so the failing row stops the import before any
            ' spImportClass call.
            Assert.Empty(h.Calls("spImportClass"))
            ' Status 2 marks the import as ended with rows refused.
            Assert.Equal(2, CInt(h.Calls("sptImportUpdate").Last().Param("@Status")))
            ' The reply carries every row of the file, the failing one with its error.
            Assert.Equal("""CLASSID"",""CLASSNAME"",""SystemErrors""" & vbCrLf & """C1"",""Design"",""""" & vbCrLf &
                         """C2"","""","" A Class Name is required """ & vbCrLf, MailedCsv(sTo))
        End Using
    End Sub

    <Fact>
    Public Sub ContactsRefuseA1099BoxNotInTheListAndSaveTheAddressOfACompanyGivenByKey()
        Dim sTo As String = "import-" & Guid.NewGuid.ToString("N") & "@example.com"
        ' Company 70 has default address 90 and no billing address, and its only contact is user
        ' 601. These replies serve the second file, which names the company by key.
        Dim xExtra =
            <x>
                <%= JobHarness.MailReplies() %>
                <reply sql="Select DefaultAddressKey, BillingAddressKey from tCompany (nolock) where CompanyKey = 70">
                    <result>
                        <col name="DefaultAddressKey" type="int"/><col name="BillingAddressKey" type="int"/>
                        <row DefaultAddressKey="90"/>
                    </result>
                </reply>
                <reply sql="from tUser (NOLOCK) Where CompanyKey = 70">
                    <result>
                        <col name="UserKey" type="int"/><col name="Phone1" type="nvarchar(50)"/><col name="CustomFieldKey" type="int"/>
                        <row UserKey="601" Phone1="555-9999"/>
                    </result>
                </reply>
            </x>
        ' There are two contact imports (type 1). Only the first, 31, has an address to mail to;
        ' 32 has an empty e-mail.
        Using h As New JobHarness(Script(xExtra, (1, sTo), (1, "")), HTTP_PAGE)
            ' The first file carries a 1099 box that fails validation. The second names company 70
            ' by key and gives only address fields plus a contact name.
            RunImport(h, "CompanyName,1099Form,1099Box" & vbCrLf & "Acme,misc,1" & vbCrLf,
                         "CompanyKey,Contact_FirstName,Contact_LastName,Address1,City" & vbCrLf & "70,Bob,Stone,12 Elm St,Springfield" & vbCrLf)

            ' Box 1 is not one of the boxes of the misc form (01, 02, ...).
            Assert.Equal(2, CInt(h.Calls("sptImportUpdate").Last(Function(r) CInt(r.Param("@ImportKey")) = 31).Param("@Status")))
            ' In the mailed CSV the headers are upper-cased, a SystemErrors column is appended,
            ' and every value is quoted. The error text keeps its trailing space.
            Assert.Equal("""COMPANYNAME"",""1099FORM"",""1099BOX"",""SystemErrors""" & vbCrLf &
                         """Acme"",""misc"",""1"",""The 1099 Box is not a valid value for the form """ & vbCrLf, MailedCsv(sTo))
            ' A row with the company's key and only its address updates the company's address.
            Assert.Equal("Update tAddress Set Address1 = '12 Elm St' ,City = 'Springfield' ,Active = 1 Where AddressKey = 90", Assert.Single(h.Calls("Update tAddress")).Text)
            ' Import 32 still ends at 3 although 31 failed, so each import is finished on its own.
            Assert.Equal(3, CInt(h.Calls("sptImportUpdate").Last(Function(r) CInt(r.Param("@ImportKey")) = 32).Param("@Status")))
        End Using
    End Sub

    <Fact>
    Public Sub ContactsFindNamesWithAQuoteAndGiveARowThatNamesNoContactNoUserKeyOfTheRowBefore()
        Dim sTo As String = "import-" & Guid.NewGuid.ToString("N") & "@example.com"
        ' The SQL the job sends doubles the apostrophe. The replies therefore match only if "Joe's
        ' Diner" and "O'Brien" arrive escaped as Joe''s and O''Brien.
        Dim xExtra =
            <x>
                <%= JobHarness.MailReplies() %>
                <%= CompanyReplies("Joe''s Diner", "FirstName = 'Bob' and LastName = 'O''Brien'", <row UserKey="601"/>) %>
            </x>
        Using h As New JobHarness(Script(xExtra, (1, sTo)), HTTP_PAGE)
            ' The first row names the company and contact by name only. The second gives company
            ' key 99, for which no reply exists, and no contact at all.
            RunImport(h, "CompanyKey,CompanyName,UserKey,Contact_FirstName,Contact_LastName,Address1" & vbCrLf &
                         ",Joe's Diner,,Bob,O'Brien," & vbCrLf & "99,Nowhere,,,,1 Main St" & vbCrLf)

            ' Joe's Diner and Bob O'Brien are found and updated, not added again.
            Assert.Empty(h.Calls("Insert Into"))
            ' The contact found as user 601 is updated by that key.
            Assert.EndsWith("Where UserKey = 601", Assert.Single(h.Calls("Update tUser Set")).Text)
            ' Company 99 is not found, so its row, which names no contact, comes back; it does not carry Bob's key.
            Assert.StartsWith("""99"",""Nowhere"",""0"","""","""",""1 Main St"",""UpdateCompany: ", MailedCsv(sTo).Split({vbCrLf}, StringSplitOptions.None)(1))
        End Using
    End Sub

    <Fact>
    Public Sub ContactsWhoseNewCompanyOrContactFailsToSaveAreRolledBackAndMailedBack()
        Dim sTo As String = "import-" & Guid.NewGuid.ToString("N") & "@example.com"
        ' Neither company is found and each new one gets key 71, but the database gives no key back for an
        ' address or a contact.
        Dim xExtra =
            <x>
                <%= JobHarness.MailReplies() %>
                <reply sql="c.OwnerCompanyKey = 7 and CompanyName"><result><col name="CompanyKey" type="int"/></result></reply>
                <reply sql="Insert Into tCompany">
                    <result><col name="CompanyKey" type="int"/><row CompanyKey="71"/></result>
                </reply>
                <reply sql="from tUser (NOLOCK) Where CompanyKey = 71"><result><col name="UserKey" type="int"/></result></reply>
            </x>
        ' There is one contact import. The replies make every company new, with key 71, and leave
        ' the address and contact without a returned key.
        Using h As New JobHarness(Script(xExtra, (1, sTo)), HTTP_PAGE)
            ' NewCo carries only an address and OtherCo only a contact. Each row therefore fails
            ' at a different step.
            RunImport(h, "CompanyName,Contact_FirstName,Contact_LastName,Address1" & vbCrLf &
                         "NewCo,,,2 Oak St" & vbCrLf & "OtherCo,Ann,Lee," & vbCrLf)

            Dim asLines() As String = MailedCsv(sTo).Split({vbCrLf}, StringSplitOptions.None)
            ' NewCo's failure is reported under the InsertCompany prefix, because its address gets
            ' no key back.
            Assert.StartsWith("""NewCo"","""","""",""2 Oak St"",""InsertCompany: ", asLines(1))
            ' OtherCo's failure is reported under InsertContact, after its company was inserted.
            Assert.StartsWith("""OtherCo"",""Ann"",""Lee"","""",""InsertContact: ", asLines(2))
        End Using
    End Sub

    <Fact>
    Public Sub ProjectsBillingStatusesContactHistoryPaymentsAndContactsSaveWhatTheFileGives()
        ' The project save returns key 500. The field set lookup gives 12 with fields 41 (Region)
        ' and 42 (Budget_Code), and the object field set insert gives 77. Payments get 81, then
        ' 82. Acme has two Bob Stones: 601 and 602.
        Dim xExtra =
            <x>
                <reply proc="spImportProject" return="500"/>
                <reply proc="spCF_GetAEFieldSet" return="12"/>
                <reply proc="spCF_GetFieldSetFields">
                    <result>
                        <col name="FieldDefKey" type="int"/><col name="FieldName" type="nvarchar(50)"/>
                        <col name="DisplayType" type="int"/><col name="OnlyAuthorEdit" type="int"/>
                        <row FieldDefKey="41" FieldName="Region" DisplayType="4" OnlyAuthorEdit="0"/>
                        <row FieldDefKey="42" FieldName="Budget_Code" DisplayType="4" OnlyAuthorEdit="0"/>
                    </result>
                </reply>
                <reply proc="spCF_tObjectFieldSetInsert"><out name="@oIdentity" value="77"/></reply>
                <reply proc="spImportPayment" times="1"><out name="@oIdentity" value="81"/></reply>
                <reply proc="spImportPayment"><out name="@oIdentity" value="82"/></reply>
                <%= CompanyReplies("Acme", "", <row UserKey="601" Phone1="555-9999"/>, <row UserKey="602" Phone1="555-0202"/>) %>
            </x>
        ' Five imports, 31 to 35, run in this order: 13 projects, 29 billing statuses, 2 contact
        ' history, 20 vendor payments and 1 contacts. The files below follow the same order.
        Using h As New JobHarness(Script(xExtra, (13, ""), (29, ""), (2, ""), (20, ""), (1, "")))
            ' Each CF_ column is matched to the field named after the prefix, so CF_Region goes to
            ' field 41 and CF_Budget_Code to field 42.
            RunImport(h, "ProjectNumber,ProjectName,ProjectStatusID,HourlyRate,CF_Region,CF_Budget_Code" & vbCrLf &
                         "P1,Alpha,ACT,125.5,West,BC-7" & vbCrLf,
                         "ProjectBillingStatusID,ProjectBillingStatus,DisplayOrder" & vbCrLf &
                         "B1,Billable,1" & vbCrLf & "B2,On hold," & vbCrLf & "B3,Closed,3" & vbCrLf,
                         "CompanyName,Subject,AssignedTo,FollowUpDate,CompletedDate" & vbCrLf &
                         "Acme,Kickoff call,jdoe,2/3/2026,2/4/2026" & vbCrLf,
                         "VendorID,CheckNumber,CheckDate,CashAccountNumber,InvoiceNumber,PaymentAmount" & vbCrLf &
                         "V1,1001,1/5/2026,1000,INV-1,10" & vbCrLf & "V1,1001,1/5/2026,1000,INV-2,20" & vbCrLf &
                         "V1,1001,1/9/2026,1000,INV-3,30" & vbCrLf,
                         "CompanyName,Contact_FirstName,Contact_LastName,Contact_Phone1" & vbCrLf & "Acme,Bob,Stone,555-0202" & vbCrLf)

            ' Projects: the rate keeps its cents, and the CF_ columns go to the project's fields.
            Assert.Equal(125.5, CDbl(Assert.Single(h.Sql.Log, Function(r) r.Text = "spImportProject").Param("@HourlyRate")))
            ' One field value update is made per CF_ column, in the order of the field set.
            Dim colField = h.Calls("spCF_tFieldValueUpdate")
            Assert.Equal({41, 42}, colField.Select(Function(r) CInt(r.Param("@FieldDefKey"))))
            Assert.Equal({"West", "BC-7"}, colField.Select(Function(r) CStr(r.Param("@FieldValue"))))
            ' Both values go into the object field set created for the project (77).
            Assert.All(colField, Sub(r) Assert.Equal(77, CInt(r.Param("@ObjectFieldSetKey"))))
            ' Billing statuses: a blank display order is 0, and the rows after it are saved too.
            Assert.Equal({1, 0, 3}, h.Calls("spImportProjectBillingStatus").Select(Function(r) CInt(r.Param("@DisplayOrder"))))
            ' Contact history: the completed date of the file.
            Assert.Equal("2/4/2026", Assert.Single(h.Calls("spImportContactHistory")).Param("@DateCompleted"))
            ' Vendor payments: one payment per check date, each with its own details.
            Assert.Equal({"1/5/2026", "1/9/2026"}, h.Sql.Log.Where(Function(r) r.Text = "spImportPayment").Select(Function(r) CStr(r.Param("@PaymentDate"))))
            ' The two details dated 1/5/2026 fall under the first payment (81). The 1/9/2026
            ' detail falls under the second (82).
            Assert.Equal({81, 81, 82}, h.Calls("spImportPaymentDetail").Select(Function(r) CInt(r.Param("@PaymentKey"))))
            ' Contacts: of two Bob Stones, the one with the file's phone number is updated.
            Assert.EndsWith("Where UserKey = 602", Assert.Single(h.Calls("Update tUser Set")).Text)
            ' All five imports end at status 3, so nothing was refused in any of them.
            For lKey As Integer = 31 To 35
                Assert.Equal(3, CInt(h.Calls("sptImportUpdate").Last(Function(r) CInt(r.Param("@ImportKey")) = lKey).Param("@Status")))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ProjectTasksKeepEveryPredecessorAndMailBackOnlyTheRowsNotImported()
        ' The domain is added per import below with -1, -2 and -3 suffixes, giving each task
        ' import its own mailbox.
        Dim sTo As String = "import-" & Guid.NewGuid.ToString("N")
        ' P-100 resolves to 100 and P-300 to 300. P-200 has no reply, so it is not found. Every
        ' project already holds task T0 (key 900) and has no predecessors. spImportTasks succeeds
        ' once and then returns -2, with an error row on temporary key -2.
        Dim xExtra =
            <x>
                <%= JobHarness.MailReplies() %>
                <reply proc="sptProjectGetByNumber"><when name="@ProjectNumber" value="P-100"/>
                    <result><col name="ProjectKey" type="int"/><row ProjectKey="100"/></result>
                </reply>
                <reply proc="sptProjectGetByNumber"><when name="@ProjectNumber" value="P-300"/>
                    <result><col name="ProjectKey" type="int"/><row ProjectKey="300"/></result>
                </reply>
                <reply proc="spScheduleGetTasks"><%= JobHarness.TaskResult(<row TaskType="2" TaskKey="900" TaskName="Brief" TaskID="T0" ScheduleTask="1" DisplayOrder="1"/>) %></reply>
                <reply proc="sptTaskGetProjectPredecessorList">
                    <result><col name="TaskPredecessorKey" type="int"/><col name="TaskKey" type="int"/><col name="PredecessorKey" type="int"/></result>
                </reply>
                <reply proc="sptTaskPredecessorGetCrossProject">
                    <result><col name="TaskKey" type="int"/><col name="PredecessorKey" type="int"/></result>
                </reply>
                <reply proc="spImportTasks" times="1"/>
                <reply proc="spImportTasks" return="-2"/>
                <reply sql="SELECT TempTaskKey, SystemErrors FROM #tTask">
                    <result>
                        <col name="TempTaskKey" type="int"/><col name="SystemErrors" type="nvarchar(100)"/>
                        <row TempTaskKey="-2" SystemErrors="The Task ID T2 already exists."/>
                    </result>
                </reply>
            </x>
        ' There are three task imports (type 14), each with its own address.
        Using h As New JobHarness(Script(xExtra, (14, sTo & "-1@example.com"), (14, sTo & "-2@example.com"), (14, sTo & "-3@example.com")), HTTP_PAGE)
            ' In the first file, T2 names its predecessors T1 and T0, separated by a pipe. The
            ' second file belongs to P-300, whose save is refused. The third has an invalid
            ' Visibility.
            RunImport(h, "ProjectNumber,TaskID,TaskName,TaskType,Predecessors" & vbCrLf &
                         "P-100,T1,Design,2," & vbCrLf & "P-200,X1,Ghost,2," & vbCrLf & "P-100,T2,Build,2,T1|T0" & vbCrLf,
                         "ProjectNumber,TaskID,TaskName,TaskType" & vbCrLf & "P-300,T1,Design,2" & vbCrLf & "P-300,T2,Build,2" & vbCrLf,
                         "ProjectNumber,TaskID,TaskName,TaskType,Visibility" & vbCrLf & "P-100,T5,Review,2,maybe" & vbCrLf)

            ' P-100: T2 (new key -2) follows both the new T1 (-1) and the project's T0 (900).
            Assert.Equal({"(-1, -2, -1)", "(-2, -2, 900)"}, h.Calls("INSERT #tTaskPredecessor").Select(Function(r) r.Text.Substring(r.Text.IndexOf("VALUES") + 7)))
            ' Only the unknown project's row comes back, not the saved P-100 rows.
            Assert.Equal("""PROJECTNUMBER"",""TASKID"",""TASKNAME"",""TASKTYPE"",""PREDECESSORS"",""SystemErrors"",""TaskKey"",""ProjectKey""" & vbCrLf &
                         """P-200"",""X1"",""Ghost"",""2"","""",""The Project Number: P-200 is not valid."","""",""""" & vbCrLf, MailedCsv(sTo & "-1@example.com"))
            ' P-300: spImportTasks refuses (-2) and its error lands on the task it names.
            Assert.Equal("""PROJECTNUMBER"",""TASKID"",""TASKNAME"",""TASKTYPE"",""SystemErrors"",""TaskKey"",""ProjectKey""" & vbCrLf &
                         """P-300"",""T1"",""Design"",""2"","""",""-1"",""300""" & vbCrLf &
                         """P-300"",""T2"",""Build"",""2"",""The Task ID T2 already exists."",""-2"",""300""" & vbCrLf, MailedCsv(sTo & "-2@example.com"))
            ' A Visibility that is not yes or no is refused.
            Assert.Equal("""PROJECTNUMBER"",""TASKID"",""TASKNAME"",""TASKTYPE"",""VISIBILITY"",""SystemErrors""" & vbCrLf &
                         """P-100"",""T5"",""Review"",""2"",""maybe"",""The value for Visibility is not a valid Yes/No value. """ & vbCrLf, MailedCsv(sTo & "-3@example.com"))
        End Using
    End Sub

    <Fact>
    Public Sub ProjectTasksWithAnErrorFromTheSaveOrARepeatedTaskIDAreMailedBack()
        Dim sTo As String = "import-" & Guid.NewGuid.ToString("N")
        ' Every project lookup returns 300, and every spImportTasks call returns -2. The error
        ' rows name temporary task -1 and the existing task 900.
        Dim xExtra =
            <x>
                <%= JobHarness.MailReplies() %>
                <reply proc="sptProjectGetByNumber"><result><col name="ProjectKey" type="int"/><row ProjectKey="300"/></result></reply>
                <reply proc="spScheduleGetTasks"><%= JobHarness.TaskResult(<row TaskType="2" TaskKey="900" TaskName="Brief" TaskID="T0" ScheduleTask="1" DisplayOrder="1"/>) %></reply>
                <reply proc="sptTaskGetProjectPredecessorList">
                    <result><col name="TaskPredecessorKey" type="int"/><col name="TaskKey" type="int"/><col name="PredecessorKey" type="int"/></result>
                </reply>
                <reply proc="sptTaskPredecessorGetCrossProject">
                    <result><col name="TaskKey" type="int"/><col name="PredecessorKey" type="int"/></result>
                </reply>
                <reply proc="spImportTasks" return="-2"/>
                <reply sql="SELECT TempTaskKey, SystemErrors FROM #tTask">
                    <result>
                        <col name="TempTaskKey" type="int"/><col name="SystemErrors" type="nvarchar(100)"/>
                        <row TempTaskKey="-1" SystemErrors="The Task ID T1 already exists."/>
                        <row TempTaskKey="900" SystemErrors="Task T0 could not be updated."/>
                    </result>
                </reply>
            </x>
        ' There are two task imports, each mailed to its own suffixed address.
        Using h As New JobHarness(Script(xExtra, (14, sTo & "-1@example.com"), (14, sTo & "-2@example.com")), HTTP_PAGE)
            ' The second file gives TaskID T7 twice in the same project.
            RunImport(h, "ProjectNumber,TaskID,TaskName,TaskType" & vbCrLf & "P-300,T1,Design,2" & vbCrLf & "P-300,T2,Build,2" & vbCrLf,
                         "ProjectNumber,TaskID,TaskName,TaskType" & vbCrLf & "P-300,T7,Design,2" & vbCrLf & "P-300,T7,Build,2" & vbCrLf)

            ' The error on T1 counts although the last error names the project's own task T0.
            Assert.Equal("""PROJECTNUMBER"",""TASKID"",""TASKNAME"",""TASKTYPE"",""SystemErrors"",""TaskKey"",""ProjectKey""" & vbCrLf &
                         """P-300"",""T1"",""Design"",""2"",""The Task ID T1 already exists."",""-1"",""300""" & vbCrLf &
                         """P-300"",""T2"",""Build"",""2"","""",""-2"",""300""" & vbCrLf, MailedCsv(sTo & "-1@example.com"))
            ' A TaskID given twice in the project refuses the project before its save.
            Dim sNot As String = "The project contained at least one invalid TaskID, the entire project was not imported. "
            ' The first T7 row carries only the project-wide message, with key -1 and project 300.
            ' The repeated row also gets "The TaskID is invalid." and empty keys, so it was given
            ' no temporary key.
            Assert.Equal("""PROJECTNUMBER"",""TASKID"",""TASKNAME"",""TASKTYPE"",""SystemErrors"",""TaskKey"",""ProjectKey""" & vbCrLf &
                         """P-300"",""T7"",""Design"",""2"",""" & sNot & """,""-1"",""300""" & vbCrLf &
                         """P-300"",""T7"",""Build"",""2"",""The TaskID is invalid. " & sNot & ""","""",""""" & vbCrLf, MailedCsv(sTo & "-2@example.com"))
        End Using
    End Sub

    <Fact>
    Public Sub EstimatesOfEachProjectAreRolledUpAfterAllTheirTaskLines()
        ' Each project number gets its own estimate identity and ProjectKey through output
        ' parameters: P1 gives 61 and 101, P2 gives 62 and 102.
        Dim xExtra =
            <x>
                <reply proc="spImportEstimate"><when name="@ProjectNumber" value="P1"/><out name="@oIdentity" value="61"/><out name="@ProjectKey" value="101"/></reply>
                <reply proc="spImportEstimate"><when name="@ProjectNumber" value="P2"/><out name="@oIdentity" value="62"/><out name="@ProjectKey" value="102"/></reply>
            </x>
        ' Type 16 is the estimate import, with no mail expected.
        Using h As New JobHarness(Script(xExtra, (16, "")))
            ' The file holds two projects with two task lines each, grouped by project.
            RunImport(h, "ProjectNumber,EstimateName,TaskID,Hours" & vbCrLf &
                         "P1,E1,T1,2" & vbCrLf & "P1,E1,T2,3" & vbCrLf & "P2,E1,T1,4" & vbCrLf & "P2,E1,T2,5" & vbCrLf)

            ' Each project's last rollup comes after its last task line, so its totals hold every line.
            Dim colLog = h.Sql.Log.Where(Function(r) r.Text = "spImportEstimateTaskDetail" OrElse r.Text = "sptEstimateRollupDetail").ToList()
            For Each lKey As Integer In {101, 102}
                ' The rollup must be the later call for each project. If a project had no rollup
                ' at all, FindLastIndex would give -1 and the check would fail.
                Assert.True(colLog.FindLastIndex(Function(r) r.Text = "sptEstimateRollupDetail" AndAlso CInt(r.Param("@ProjectKey")) = lKey) >
                            colLog.FindLastIndex(Function(r) r.Text = "spImportEstimateTaskDetail" AndAlso CInt(r.Param("@ProjectKey")) = lKey))
            Next
            ' The import ends done, at 3.
            Assert.Equal(3, CInt(h.Calls("sptImportUpdate").Last().Param("@Status")))
        End Using
    End Sub

    ''' <summary>
    ''' Shared field initializers run before any test method uses the class, so declaring this below
    ''' the tests is fine. It is one page shared by every mailing test.
    ''' </summary>
    Private Shared ReadOnly HTTP_PAGE As String = JobHarness.LaunchPage("<html><body>Import</body></html>")

    ''' <summary>
    ''' Replies that find company 70 (default address 90) of owner 7 by sCompanyName, and as its contacts xUsers for the
    ''' lookups whose text holds sUserSql.
    ''' </summary>
    Private Shared Function CompanyReplies(sCompanyName As String, sUserSql As String, ParamArray xUsers() As XElement) As XElement()
        ' The company lookup matches text that contains the name exactly as passed, so callers
        ' pass apostrophes already doubled. The user lookup adds " and " plus sUserSql only when
        ' sUserSql is non-empty. For example, an empty sUserSql matches any "from tUser (NOLOCK)
        ' Where CompanyKey = 70" query.
        Return {<reply sql=<%= "c.OwnerCompanyKey = 7 and CompanyName = '" & sCompanyName & "'" %>>
                    <result>
                        <col name="CompanyKey" type="int"/><col name="Address1" type="nvarchar(50)"/><col name="PostalCode" type="nvarchar(50)"/>
                        <col name="Phone" type="nvarchar(50)"/><col name="CustomFieldKey" type="int"/>
                        <row CompanyKey="70" Address1=""/>
                    </result>
                </reply>,
                <reply sql="Select DefaultAddressKey, BillingAddressKey from tCompany (nolock) where CompanyKey = 70">
                    <result>
                        <col name="DefaultAddressKey" type="int"/><col name="BillingAddressKey" type="int"/>
                        <row DefaultAddressKey="90"/>
                    </result>
                </reply>,
                <reply sql=<%= "from tUser (NOLOCK) Where CompanyKey = 70" & If(sUserSql.Length > 0, " and " & sUserSql, "") %>>
                    <result>
                        <col name="UserKey" type="int"/><col name="Phone1" type="nvarchar(50)"/><col name="CustomFieldKey" type="int"/>
                        <%= xUsers %>
                    </result>
                </reply>}
    End Function

    ''' <summary>The CSV attached to the one mail that arrived for sTo, after checking its subject and name; the mail is removed.</summary>
    Private Shared Function MailedCsv(sTo As String) As String
        ' Assert.Single fails if no mail, or more than one, arrived for this address.
        Dim sFile As String = Assert.Single(JobHarness.MailFiles(sTo))
        Dim oMail As MimeKit.MimeMessage = MimeKit.MimeMessage.Load(sFile)
        ' The file is deleted once loaded, so the mailbox no longer holds it after the check.
        File.Delete(sFile)
        Assert.Equal("File Import", oMail.Subject)
        ' The mail must carry exactly one attached part, and it is named after the import's
        ' OriginalFileName.
        Dim oCsv As MimeKit.MimePart = Assert.Single(oMail.Attachments.OfType(Of MimeKit.MimePart))
        Assert.Equal("mydata.csv", oCsv.FileName)
        ' The attachment's content is returned as text for exact comparison, including its
        ' trailing CRLF.
        Using oRead As New StreamReader(oCsv.Content.Open())
            Return oRead.ReadToEnd()
        End Using
    End Function
End Class
