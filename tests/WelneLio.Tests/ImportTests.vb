''' <summary>
''' Import (Process.ImportFiles, Import.ImportFile): each open import from sptImportGetList is read from
''' WebPath\dataexchange\imports, validated and saved by its type, its status written by sptImportUpdate, and the
''' rows that were not imported are mailed back as a CSV with their errors.
''' </summary>
Public Class ImportTests
    ''' <summary>The SQL script: one open import of the type for sEmail, then none; plus sExtra replies.</summary>
    Private Shared Function Script(iType As Integer, sEmail As String, sExtra As String) As String
        Return "<script>" &
            <reply proc="sptImportGetList" times="1">
                <result>
                    <col name="ImportKey" type="int"/><col name="CompanyKey" type="int"/><col name="UserKey" type="int"/>
                    <col name="Delimiter" type="int"/><col name="TextQualifier" type="int"/><col name="ImportType" type="int"/>
                    <col name="FileName" type="nvarchar(100)"/><col name="OriginalFileName" type="nvarchar(100)"/>
                    <col name="Email" type="nvarchar(100)"/>
                    <row ImportKey="31" CompanyKey="7" UserKey="5" Delimiter="1" TextQualifier="2" ImportType=<%= iType %>
                        FileName="upload31.csv" OriginalFileName="mydata.csv" Email=<%= sEmail %>/>
                </result>
            </reply>.ToString() & sExtra & "</script>"
    End Function

    ''' <summary>Runs the import of sCsv as the open import's file.</summary>
    Private Shared Sub RunImport(h As JobHarness, sCsv As String)
        Directory.CreateDirectory(Path.Combine(h.Folder, "dataexchange", "imports"))
        File.WriteAllText(Path.Combine(h.Folder, "dataexchange", "imports", "upload31.csv"), sCsv)
        h.Settings.WebPath = h.Folder
        h.Settings.ImportRun = True
        h.Run(Support.Process.enService.Import)
    End Sub

    <Fact>
    Public Sub ClassesAreSavedRowByRowAndTheImportIsMarkedDone()
        Using h As New JobHarness(Script(26, "", ""))
            RunImport(h, "ClassID,ClassName,Description,Active" & vbCrLf &
                         "C1,""Design, print"",First class,Yes" & vbCrLf &
                         "C2,Web,,No" & vbCrLf)

            Dim colSave = h.Calls("spImportClass")
            Assert.Equal({"C1", "C2"}, colSave.Select(Function(r) CStr(r.Param("@ClassID"))))
            Assert.Equal({"Design, print", "Web"}, colSave.Select(Function(r) CStr(r.Param("@ClassName"))))
            Assert.Equal({"First class", Nothing}, colSave.Select(Function(r) If(IsDBNull(r.Param("@Description")), Nothing, CStr(r.Param("@Description")))))
            Assert.Equal({"1", "0"}, colSave.Select(Function(r) CStr(r.Param("@Active"))))
            Assert.All(colSave, Sub(r) Assert.Equal(7, CInt(r.Param("@CompanyKey"))))
            ' Taken (-1), then done (3).
            Dim colLog = h.Calls("sptImportUpdate")
            Assert.Equal({-1, 3}, colLog.Select(Function(r) CInt(r.Param("@Status"))))
            Assert.All(colLog, Sub(r) Assert.Equal(31, CInt(r.Param("@ImportKey"))))
        End Using
    End Sub

    <Fact>
    Public Sub JournalEntriesAreSavedPerJournalInTransactionsAndOnlyTheRolledBackJournalIsMailedBack()
        Dim sTo As String = "import-" & Guid.NewGuid.ToString("N") & "@example.com"
        Dim sExtra As String =
            <x>
                <reply proc="spImportJournalEntry" times="1"><out name="@oIdentity" value="55"/></reply>
                <reply proc="spImportJournalEntry"><out name="@oIdentity" value="56"/></reply>
                <reply proc="spImportJournalEntryDetail" return="-1"><when name="@GLAccountNumber" value="9999"/></reply>
            </x>.Nodes.Aggregate(MAIL_REPLIES, Function(s, n) s & n.ToString())
        Try
            Using h As New JobHarness(Script(24, sTo, sExtra), HTTP_PAGE)
                RunImport(h, "JournalNumber,PostingDate,GLAccountNumber,DebitAmount,CreditAmount" & vbCrLf &
                             "JE1,1/15/2024,1000,100," & vbCrLf &
                             "JE1,1/15/2024,4000,,100" & vbCrLf &
                             "JE2,1/16/2024,1000,50," & vbCrLf &
                             "JE2,1/16/2024,9999,,50" & vbCrLf)

                Dim colHead = h.Sql.Log.Where(Function(r) r.Text = "spImportJournalEntry").ToList()
                Assert.Equal({"JE1", "JE2"}, colHead.Select(Function(r) CStr(r.Param("@JournalNumber"))))
                Assert.Equal("1/15/2024", colHead(0).Param("@PostingDate"))
                Assert.Equal(5, CInt(colHead(0).Param("@EnteredBy")))
                ' Each journal's lines go under the key its header put out.
                Dim colLine = h.Calls("spImportJournalEntryDetail")
                Assert.Equal({55, 55, 56, 56}, colLine.Select(Function(r) CInt(r.Param("@JournalEntryKey"))))
                Assert.Equal({"1000", "4000", "1000", "9999"}, colLine.Select(Function(r) CStr(r.Param("@GLAccountNumber"))))
                ' JE1 is committed, JE2 (a line refused) rolled back.
                Assert.Equal({"begin", "commit", "begin", "rollback"}, h.Sql.Log.Where(Function(r) r.Kind = "TRAN").Select(Function(r) r.Text))
                Assert.Equal(2, CInt(h.Calls("sptImportUpdate").Last().Param("@Status")))
                ' Only JE2's lines come back: the saved journal was dropped.
                Assert.Equal("""JOURNALNUMBER"",""POSTINGDATE"",""GLACCOUNTNUMBER"",""DEBITAMOUNT"",""CREDITAMOUNT"",""SystemErrors""" & vbCrLf &
                             """JE2"",""1/16/2024"",""1000"",""50"","""",""""" & vbCrLf &
                             """JE2"",""1/16/2024"",""9999"","""",""50"",""The GL Account specified was not valid  """ & vbCrLf, MailedCsv(sTo))
            End Using
        Finally
            DeleteMails(sTo)
        End Try
    End Sub

    <Fact>
    Public Sub RowFailingValidationStopsTheImportAndIsMailedBackWithItsError()
        Dim sTo As String = "import-" & Guid.NewGuid.ToString("N") & "@example.com"
        Try
            Using h As New JobHarness(Script(26, sTo, MAIL_REPLIES), HTTP_PAGE)
                RunImport(h, "ClassID,ClassName" & vbCrLf & "C1,Design" & vbCrLf & "C2," & vbCrLf)

                Assert.Empty(h.Calls("spImportClass"))
                Assert.Equal(2, CInt(h.Calls("sptImportUpdate").Last().Param("@Status")))
                ' The reply carries every row of the file, the failing one with its error.
                Assert.Equal("""CLASSID"",""CLASSNAME"",""SystemErrors""" & vbCrLf & """C1"",""Design"",""""" & vbCrLf &
                             """C2"","""","" A Class Name is required """ & vbCrLf, MailedCsv(sTo))
            End Using
        Finally
            DeleteMails(sTo)
        End Try
    End Sub

    ''' <summary>What the reply mail needs: the company's (empty) SMTP preferences, a short link, the mail page.</summary>
    Private Const MAIL_REPLIES As String =
        "<reply proc=""sptPreferenceGet""><result><col name=""SMTPServer"" type=""nvarchar(50)""/><col name=""EmailFooter"" type=""nvarchar(50)""/>" &
        "<col name=""SSOURLPrefix"" type=""nvarchar(50)""/><row SMTPServer=""""/></result></reply><reply proc=""sptUrlInsert"" return=""901""/>"
    Private Const HTTP_PAGE As String =
        "<script><reply method=""GET"" path=""/platinum/launch.aspx""><body>&lt;html&gt;&lt;body&gt;Import&lt;/body&gt;&lt;/html&gt;</body></reply></script>"

    ''' <summary>The CSV attached to the one mail that arrived for sTo, after checking its subject and name.</summary>
    Private Shared Function MailedCsv(sTo As String) As String
        Dim oMail As MimeKit.MimeMessage = MimeKit.MimeMessage.Load(Assert.Single(JobHarness.MailFiles(sTo)))
        Assert.Equal("File Import", oMail.Subject)
        Dim oCsv As MimeKit.MimePart = Assert.Single(oMail.Attachments.OfType(Of MimeKit.MimePart))
        Assert.Equal("mydata.csv", oCsv.FileName)
        Using oRead As New StreamReader(oCsv.Content.Open())
            Return oRead.ReadToEnd()
        End Using
    End Function

    Private Shared Sub DeleteMails(sTo As String)
        For Each sFile In JobHarness.MailFiles(sTo)
            File.Delete(sFile)
        Next
    End Sub
End Class
