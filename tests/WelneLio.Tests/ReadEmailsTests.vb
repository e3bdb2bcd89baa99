''' <summary>
''' ReadEmails (DiaryEmails.ReadEmails): a mail in mailuser's Maildir, read from dovecot over POP3 or IMAP (the
''' company's EmailProtocol), becomes an activity through sptActivityUpdate, its attachment is recorded and written
''' under FilePath or to the company's WebDAV server (UsingWebDav, WebDavServerKey), and the mail is deleted from
''' the mailbox.
''' </summary>
Public Class ReadEmailsTests
    Private Const MAILDIR As String = "/var/tmp/welnelio/mail"
    ''' <summary>The folder of the WebDAV server (tests/servers.sh) behind http://127.0.0.1:8090/dav/attachments/.</summary>
    Private Const DAV_ATTACHMENTS As String = "/var/tmp/welnelio/dav/attachments"

    <Fact>
    Public Sub MailInMailboxBecomesActivityWithSavedAttachment()
        Dim sSubject As String = PutMail()
        Try
            Using h As New JobHarness(Script(0, 10110, 0).ToString)
                RunAndCheckActivity(h, sSubject)
                Assert.Equal("Floor plan v2", File.ReadAllText(Path.Combine(h.Folder, "1", "Attachments", "7.txt")).Trim())
            End Using
        Finally
            RemoveMail()
        End Try
    End Sub

    ''' <summary>
    ''' With the richTextEditor lab on, a mail whose first related item is multipart/alternative is saved whole, without
    ''' WebDAV, under FilePath as (attachment key).eml.
    ''' </summary>
    <Fact>
    Public Sub MailIsSavedAsEmlUnderFilePathWithTheRichTextEditorLab()
        Dim sSubject As String = "Site visit " & Guid.NewGuid.ToString("N")
        File.WriteAllText(Path.Combine(MAILDIR, "new", Now.Ticks & ".reademailstest"), String.Join(vbCrLf, {
            "From: Client One <client@example.com>", "To: team@example.com", "Subject: " & sSubject,
            "MIME-Version: 1.0", "Content-Type: multipart/related; boundary=""b1""", "",
            "--b1", "Content-Type: text/plain", "", "The crew arrives at nine.",
            "--b1", "Content-Type: multipart/alternative; boundary=""b2""", "", "--b2", "Content-Type: text/plain", "", "Floor plan v2", "--b2--", "--b1--", ""}))
        Dim oScript = Script(0, 10110, 0)
        oScript.Elements("reply").Single(Function(x) x.@proc = "sptLabGetCompanyList").Element("result").Add(<row LabID="richTextEditor" HasLab="1"/>)
        Try
            Using h As New JobHarness(oScript.ToString)
                h.Settings.DiaryEmailsRun = True
                h.Run(Support.Process.enService.ReadEmails)
                Assert.Equal(sSubject, MimeKit.MimeMessage.Load(Path.Combine(h.Folder, "1", "Attachments", "7.eml")).Subject)
            End Using
        Finally
            RemoveMail()
        End Try
    End Sub

    ''' <summary>
    ''' EmailProtocol 1 reads the mailbox over IMAP; UsingWebDav with a server of Type 0 PUTs the attachment to
    ''' URL/attachments/(upload folder)/(name) and records it through sptAttachmentInsertWebDav, not under FilePath.
    ''' </summary>
    <Fact>
    Public Sub MailReadOverImapHasItsAttachmentStoredOnWebDav()
        Dim sSubject As String = PutMail()
        Dim oScript = Script(1, 10143, 5)
        oScript.Add(<reply proc="sptWebDavServerGet">
                        <when name="@WebDavServerKey" value="5"/>
                        <result>
                            <col name="URL" type="varchar(100)"/><col name="Type" type="int"/>
                            <col name="AuthToken" type="varchar(50)"/><col name="RootPath" type="varchar(50)"/>
                            <row URL="http://127.0.0.1:8090/dav" Type="0"/>
                        </result>
                    </reply>)
        Dim bNewFolder As Boolean = Not Directory.Exists(DAV_ATTACHMENTS)
        If bNewFolder Then
            Dim oMkcol = Net.WebRequest.Create("http://127.0.0.1:8090/dav/attachments/")
            oMkcol.Method = "MKCOL"
            oMkcol.GetResponse().Close()
        End If
        Dim sUploadFolder As String = Nothing
        Try
            Using h As New JobHarness(oScript.ToString)
                Dim oAttach = RunAndCheckActivity(h, sSubject)
                Assert.Equal("sptAttachmentInsertWebDav", oAttach.Text)
                sUploadFolder = CStr(oAttach.Param("@Path"))
                Assert.StartsWith("tActivity_101_", sUploadFolder)
                Dim sStored As String = Path.Combine(DAV_ATTACHMENTS, sUploadFolder, "plan.txt")
                Assert.Equal("Floor plan v2", File.ReadAllText(sStored).Trim())
                Assert.Equal(New FileInfo(sStored).Length, CLng(oAttach.Param("@Size")))
                Assert.False(Directory.Exists(Path.Combine(h.Folder, "1")))
            End Using
        Finally
            RemoveMail()
            If bNewFolder Then
                If Directory.Exists(DAV_ATTACHMENTS) Then Directory.Delete(DAV_ATTACHMENTS, True)
            ElseIf sUploadFolder IsNot Nothing AndAlso Directory.Exists(Path.Combine(DAV_ATTACHMENTS, sUploadFolder)) Then
                Directory.Delete(Path.Combine(DAV_ATTACHMENTS, sUploadFolder), True)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' One pass of two companies. Company 1 reads over IMAP a reply to To-Do TD-77 with two attachments: the
    ''' reply is posted without its e-mail preview and goes out with the To-Do's number before its subject, and each
    ''' attachment is recorded with its size, the first stored on a Mac server (WebDAV Type 3), the second on Box
    ''' (Type 1). Company 2 reads over IMAP with PopPort 0: the IMAP port 993 is tried (a listener here takes and drops
    ''' the call), and the failed check is logged with company 2's own count 0, not company 1's.
    ''' </summary>
    <Fact>
    Public Sub ToDoReplyAttachmentSizesAndDefaultImapPort()
        Dim sTo As String = "crew-" & Guid.NewGuid.ToString("N") & "@example.com"
        PutMail("Railing is fixed.<!--Email Preview-->Railing fixed<!--End Email Preview-->" & vbCrLf & "## All text above this line will be posted as a comment on this To-Do [77] ##", "Railing fixed on 3rd floor")
        Dim oScript = Script(1, 10143, 5)
        oScript.Element("reply").Element("result").Add(<row CompanyKey="2" PopServer="127.0.0.1" PopUserID="mailuser" PopPassword="mailpass" PopPort="0" PopUseSSL="0" EmailProtocol="1"/>)
        ' sptWebDavServerGet: the company's own look-up and the first attachment get the Mac server, the second Box.
        Dim oCols = <cols><col name="URL" type="varchar(100)"/><col name="Type" type="int"/><col name="AuthToken" type="varchar(50)"/><col name="RootPath" type="varchar(50)"/></cols>
        oScript.AddFirst(<reply proc="sptWebDavServerGet" times="2"><result><%= oCols.Elements %><row URL="http://127.0.0.1:8088/mac" Type="3"/></result></reply>,
                         <reply proc="sptWebDavServerGet"><result><%= oCols.Elements %><row Type="1" RootPath="Jobs"/></result></reply>,
                         <reply proc="sptActivityGet">
                             <result><col name="ActivityEntity" type="varchar(20)"/><col name="ProjectKey" type="int"/><row ActivityEntity="ToDo" ProjectKey="200"/></result>
                         </reply>,
                         <reply proc="sptActivityReply" return="90"/>,
                         <reply proc="sptActivityGetDetail">
                             <result>
                                 <col name="ProjectNumber" type="varchar(20)"/><col name="ProjectName" type="varchar(50)"/><col name="Subject" type="varchar(50)"/>
                                 <col name="ActivityID" type="varchar(20)"/><col name="ActivityEntity" type="varchar(20)"/>
                                 <row ProjectNumber="P-200" ProjectName="Harbor Annex" Subject="Fix the railing" ActivityID="TD-77" ActivityEntity="ToDo"/>
                             </result>
                             <result>
                                 <col name="Email" type="varchar(100)"/><col name="UserName" type="varchar(50)"/>
                                 <col name="ClientVendorLogin" type="int"/><col name="TimeZoneIndex" type="int"/>
                                 <row Email=<%= sTo %> UserName="Kim" ClientVendorLogin="0" TimeZoneIndex="35"/>
                             </result>
                         </reply>,
                         <reply proc="sptEmailDataInsert" return="56"/>,
                         <reply proc="sptUrlInsert" return="902"/>)
        Dim sHttp As String = <script>
                                  <reply method="POST" path="/mac/attachments/*"/>
                                  <reply path="/services/webdav.aspx" query="m=newBoxAttachmentFolder"><body>FolderID:55</body></reply>
                                  <reply path="/services/webdav.aspx" query="m=getBoxAccessCode"><body>AccessCode:tok</body></reply>
                                  <reply path="/services/webdav.aspx" query="m=getBoxFileID"><body>FileID:9</body></reply>
                                  <reply path="/services/webdav.aspx" query="m=getBoxDownloadLink"><body>DownloadLink:https://upload.box.com/9</body></reply>
                                  <reply method="POST" host="upload.box.com" path="/api/2.0/files/content"/>
                                  <reply method="GET" path="/platinum/launch.aspx"><body>&lt;p&gt;Railing is fixed.&lt;/p&gt;</body></reply>
                              </script>.ToString()
        Dim oImaps As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 993)
        oImaps.Start()
        Try
            Dim oTried = oImaps.AcceptTcpClientAsync().ContinueWith(Sub(t) t.Result.Close())
            Using h As New JobHarness(oScript.ToString, sHttp, True)
                h.Settings.DiaryEmailsRun = True
                h.Run(Support.Process.enService.ReadEmails)

                Assert.Equal("Email from: client@example.com(client@example.com)" & vbCrLf & vbCrLf & "Railing is fixed.", h.Calls("sptActivityReply").Single().Param("@Notes"))
                Assert.Equal("TD-77 -  [P-200-Harbor Annex] Fix the railing", MimeKit.MimeMessage.Load(Assert.Single(JobHarness.MailFiles(sTo))).Subject)
                Assert.Equal({13, 26}, h.Calls("sptAttachmentInsertWebDav").Select(Function(r) CInt(r.Param("@Size"))))
                Assert.True(oTried.Wait(5000))
                Dim oCheck = h.Calls("sptCompanyUpdateDiaryLastMailCheck").Single(Function(r) CInt(r.Param("@CompanyKey")) = 2)
                Assert.Equal("Unable to connect to mail server.", oCheck.Param("@DiaryLastMailError"))
                Assert.Equal(0, CInt(oCheck.Param("@DiaryLastMailCount")))
            End Using
        Finally
            oImaps.Stop()
            RemoveMail()
        End Try
    End Sub

    ''' <summary>
    ''' Puts a mail with a text body (sText) and the attachment plan.txt, and with sNote also note.txt holding it, in
    ''' mailuser's Maildir; returns its subject.
    ''' </summary>
    Private Shared Function PutMail(Optional sText As String = "The crew arrives at nine.", Optional sNote As String = Nothing) As String
        Dim sSubject As String = "Site visit " & Guid.NewGuid.ToString("N")
        File.WriteAllText(Path.Combine(MAILDIR, "new", Now.Ticks & ".reademailstest"), String.Join(vbCrLf, {
            "From: Client One <client@example.com>", "To: team@example.com", "Subject: " & sSubject,
            "Date: " & DateTime.UtcNow.ToString("r"), "Message-ID: <" & Guid.NewGuid.ToString("N") & "@example.com>",
            "MIME-Version: 1.0", "Content-Type: multipart/mixed; boundary=""b1""", "",
            "--b1", "Content-Type: text/plain; charset=utf-8", "", sText, "",
            "--b1", "Content-Type: text/plain; name=""plan.txt""", "Content-Disposition: attachment; filename=""plan.txt""", "",
            "Floor plan v2", If(sNote Is Nothing, "", "--b1" & vbCrLf & "Content-Disposition: attachment; filename=""note.txt""" & vbCrLf & vbCrLf & sNote & vbCrLf) & "--b1--", ""}))
        Return sSubject
    End Function

    Private Shared Sub RemoveMail()
        For Each sFile In Directory.GetFiles(MAILDIR, "*.reademailstest*", SearchOption.AllDirectories)
            File.Delete(sFile)
        Next
    End Sub

    ''' <summary>
    ''' One company reading mailuser's mailbox on 127.0.0.1:iPort by iProtocol (EmailProtocol: 0 POP3, 1 IMAP), using
    ''' the WebDAV server iWebDavServerKey (0: none, attachments under FilePath).
    ''' </summary>
    Private Shared Function Script(iProtocol As Integer, iPort As Integer, iWebDavServerKey As Integer) As XElement
        Return <script>
                   <reply sql="FROM tPreference (NOLOCK) inner join tCompany">
                       <result>
                           <col name="CompanyKey" type="int"/><col name="PopServer" type="varchar(50)"/>
                           <col name="PopUserID" type="varchar(50)"/><col name="PopPassword" type="varchar(50)"/>
                           <col name="PopPort" type="int"/><col name="PopUseSSL" type="int"/><col name="EmailProtocol" type="int"/>
                           <col name="UsingWebDav" type="int"/><col name="WebDavServerKey" type="int"/>
                           <col name="EmailsVisibleToClient" type="int"/><col name="EmailsDefaultActivityTypeKey" type="int"/>
                           <row CompanyKey="1" PopServer="127.0.0.1" PopUserID="mailuser" PopPassword="mailpass" PopPort=<%= iPort %>
                               PopUseSSL="0" EmailProtocol=<%= iProtocol %> UsingWebDav=<%= If(iWebDavServerKey > 0, 1, 0) %>
                               WebDavServerKey=<%= iWebDavServerKey %> EmailsVisibleToClient="0" EmailsDefaultActivityTypeKey="4"/>
                       </result>
                   </reply>
                   <reply sql="from tCompany (nolock)"><result><col name="TimeZoneIndex" type="int"/><row TimeZoneIndex="35"/></result></reply>
                   <reply proc="sptLabGetCompanyList"><result><col name="LabID" type="varchar(50)"/><col name="HasLab" type="int"/></result></reply>
                   <reply sql="as NoteKey from tActivity"><result><col name="NoteKey" type="int"/><row NoteKey="0"/></result></reply>
                   <reply proc="sptUserGetByEmail">
                       <result><col name="UserKey" type="int"/><col name="Active" type="int"/><col name="OwnerCompanyKey" type="int"/></result>
                   </reply>
                   <reply proc="sptActivityUpdate" return="101"/>
                   <reply proc="sptAttachmentInsert"><out name="@oIdentity" value="7"/></reply>
                   <reply proc="sptPreferenceGet">
                       <result>
                           <col name="PopEmail" type="varchar(50)"/><col name="ActivityEmailSender" type="int"/>
                           <col name="EmailSubjectFormat" type="int"/><col name="ForceSystemAsFrom" type="int"/>
                           <col name="SystemEmail" type="varchar(50)"/><col name="ShowToDoOriginalPostLast" type="int"/>
                           <col name="SMTPServer" type="varchar(50)"/><col name="SSOURLPrefix" type="varchar(50)"/><col name="EmailFooter" type="varchar(50)"/>
                           <row PopEmail="team@example.com" ActivityEmailSender="0" EmailSubjectFormat="0" ForceSystemAsFrom="0" SMTPServer="" SSOURLPrefix="" EmailFooter=""/>
                       </result>
                   </reply>
                   <reply proc="sptActivityGetDetail"><result><col name="Subject" type="varchar(50)"/></result><result><col name="Email" type="varchar(50)"/></result></reply>
               </script>
    End Function

    ''' <summary>
    ''' Runs the job once and checks the activity made of the mail, its attachment plan.txt recorded on it, the mail check
    ''' logged, and the mail gone; returns the attachment's record.
    ''' </summary>
    Private Shared Function RunAndCheckActivity(h As JobHarness, sSubject As String) As SqlServerStandIn.Request
        h.Settings.DiaryEmailsRun = True
        h.Run(Support.Process.enService.ReadEmails)

        Dim oNote = h.Sql.Log.Single(Function(r) r.Text = "sptActivityUpdate")
        Assert.Equal(sSubject, oNote.Param("@Subject"))
        Assert.Contains("The crew arrives at nine.", CStr(oNote.Param("@Notes")))
        Assert.Equal(4, oNote.Param("@ActivityTypeKey"))
        Assert.Equal(DBNull.Value, h.Calls("sptCompanyUpdateDiaryLastMailCheck").Single().Param("@DiaryLastMailError"))
        Assert.Empty(Directory.GetFiles(MAILDIR, "*.reademailstest*", SearchOption.AllDirectories))
        Dim oAttach = h.Calls("sptAttachmentInsert").Single()
        Assert.Equal(101, oAttach.Param("@EntityKey"))
        Assert.Equal("plan.txt", oAttach.Param("@FileName"))
        Return oAttach
    End Function
End Class
