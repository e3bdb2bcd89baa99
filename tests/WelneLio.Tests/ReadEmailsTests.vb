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
                Dim oAttach = h.Calls("sptAttachmentInsert").Single()
                Assert.Equal(101, oAttach.Param("@EntityKey"))
                Assert.Equal("plan.txt", oAttach.Param("@FileName"))
                Assert.Equal("Floor plan v2", File.ReadAllText(Path.Combine(h.Folder, "1", "Attachments", "7.txt")).Trim())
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
                RunAndCheckActivity(h, sSubject)
                Dim oAttach = h.Calls("sptAttachmentInsert").Single()
                Assert.Equal("sptAttachmentInsertWebDav", oAttach.Text)
                Assert.Equal(101, oAttach.Param("@EntityKey"))
                Assert.Equal("plan.txt", oAttach.Param("@FileName"))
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

    ''' <summary>Puts a mail with a text body and the attachment plan.txt in mailuser's Maildir; returns its subject.</summary>
    Private Shared Function PutMail() As String
        Dim sSubject As String = "Site visit " & Guid.NewGuid.ToString("N")
        File.WriteAllText(Path.Combine(MAILDIR, "new", Now.Ticks & ".reademailstest"), String.Join(vbCrLf, {
            "From: Client One <client@example.com>", "To: team@example.com", "Subject: " & sSubject,
            "Date: " & DateTime.UtcNow.ToString("r"), "Message-ID: <" & Guid.NewGuid.ToString("N") & "@example.com>",
            "MIME-Version: 1.0", "Content-Type: multipart/mixed; boundary=""b1""", "",
            "--b1", "Content-Type: text/plain; charset=utf-8", "", "The crew arrives at nine.", "",
            "--b1", "Content-Type: text/plain; name=""plan.txt""", "Content-Disposition: attachment; filename=""plan.txt""", "",
            "Floor plan v2", "--b1--", ""}))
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
                           <row PopEmail="team@example.com" ActivityEmailSender="0" EmailSubjectFormat="0" ForceSystemAsFrom="0"/>
                       </result>
                   </reply>
                   <reply proc="sptActivityGetDetail"><result><col name="Subject" type="varchar(50)"/></result><result><col name="Email" type="varchar(50)"/></result></reply>
               </script>
    End Function

    ''' <summary>Runs the job once and checks the activity made of the mail, the mail check logged, and the mail gone.</summary>
    Private Shared Sub RunAndCheckActivity(h As JobHarness, sSubject As String)
        h.Settings.DiaryEmailsRun = True
        h.Run(Support.Process.enService.ReadEmails)

        Dim oNote = h.Sql.Log.Single(Function(r) r.Text = "sptActivityUpdate")
        Assert.Equal(sSubject, oNote.Param("@Subject"))
        Assert.Contains("The crew arrives at nine.", CStr(oNote.Param("@Notes")))
        Assert.Equal(4, oNote.Param("@ActivityTypeKey"))
        Assert.Equal(DBNull.Value, h.Calls("sptCompanyUpdateDiaryLastMailCheck").Single().Param("@DiaryLastMailError"))
        Assert.Empty(Directory.GetFiles(MAILDIR, "*.reademailstest*", SearchOption.AllDirectories))
    End Sub
End Class
