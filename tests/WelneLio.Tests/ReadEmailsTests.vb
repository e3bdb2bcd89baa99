''' <summary>
''' ReadEmails (DiaryEmails.ReadEmails): a mail in mailuser's Maildir, read over POP3 from dovecot, becomes an
''' activity through sptActivityUpdate, its attachment is recorded and written under FilePath, and the mail is
''' deleted from the mailbox.
''' </summary>
Public Class ReadEmailsTests
    Private Const MAILDIR As String = "/var/tmp/welnelio/mail"

    <Fact>
    Public Sub MailInMailboxBecomesActivityWithSavedAttachment()
        Dim sSubject As String = "Site visit " & Guid.NewGuid.ToString("N")
        Dim sMailFile As String = Path.Combine(MAILDIR, "new", Now.Ticks & ".reademailstest")
        File.WriteAllText(sMailFile, String.Join(vbCrLf, {
            "From: Client One <client@example.com>", "To: team@example.com", "Subject: " & sSubject,
            "Date: " & DateTime.UtcNow.ToString("r"), "Message-ID: <" & Guid.NewGuid.ToString("N") & "@example.com>",
            "MIME-Version: 1.0", "Content-Type: multipart/mixed; boundary=""b1""", "",
            "--b1", "Content-Type: text/plain; charset=utf-8", "", "The crew arrives at nine.", "",
            "--b1", "Content-Type: text/plain; name=""plan.txt""", "Content-Disposition: attachment; filename=""plan.txt""", "",
            "Floor plan v2", "--b1--", ""}))
        Dim oScript = <script>
                          <reply sql="FROM tPreference (NOLOCK) inner join tCompany">
                              <result>
                                  <col name="CompanyKey" type="int"/><col name="PopServer" type="varchar(50)"/>
                                  <col name="PopUserID" type="varchar(50)"/><col name="PopPassword" type="varchar(50)"/>
                                  <col name="PopPort" type="int"/><col name="PopUseSSL" type="int"/><col name="EmailProtocol" type="int"/>
                                  <col name="UsingWebDav" type="int"/><col name="WebDavServerKey" type="int"/>
                                  <col name="EmailsVisibleToClient" type="int"/><col name="EmailsDefaultActivityTypeKey" type="int"/>
                                  <row CompanyKey="1" PopServer="127.0.0.1" PopUserID="mailuser" PopPassword="mailpass" PopPort="10110"
                                      PopUseSSL="0" EmailProtocol="0" UsingWebDav="0" WebDavServerKey="0" EmailsVisibleToClient="0"
                                      EmailsDefaultActivityTypeKey="4"/>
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
        Try
            Using h As New JobHarness(oScript.ToString)
                h.Settings.DiaryEmailsRun = True
                h.Run(Support.Process.enService.ReadEmails)

                Dim oNote = h.Sql.Log.Single(Function(r) r.Text = "sptActivityUpdate")
                Assert.Equal(sSubject, oNote.Param("@Subject"))
                Assert.Contains("The crew arrives at nine.", CStr(oNote.Param("@Notes")))
                Assert.Equal(4, oNote.Param("@ActivityTypeKey"))
                Assert.Equal(DBNull.Value, h.Calls("sptCompanyUpdateDiaryLastMailCheck").Single().Param("@DiaryLastMailError"))
                Dim oAttach = h.Calls("sptAttachmentInsert").Single()
                Assert.Equal(101, oAttach.Param("@EntityKey"))
                Assert.Equal("plan.txt", oAttach.Param("@FileName"))
                Assert.Equal("Floor plan v2", File.ReadAllText(Path.Combine(h.Folder, "1", "Attachments", "7.txt")).Trim())
                Assert.Empty(Directory.GetFiles(MAILDIR, "*.reademailstest*", SearchOption.AllDirectories))
            End Using
        Finally
            For Each sFile In Directory.GetFiles(MAILDIR, "*.reademailstest*", SearchOption.AllDirectories)
                File.Delete(sFile)
            Next
        End Try
    End Sub
End Class
