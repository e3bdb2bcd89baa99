''' <summary>
''' SMTP (SendSMTP): the .eml files queued under SMTPPath\CompanyKey for each company with its own SMTP server are
''' sent through that company's server, each send recorded by sptEmailSendLogInsert; a sent file is deleted, one
''' that fails stays for the next pass.
''' </summary>
Public Class SMTPTests
    <Fact>
    Public Sub QueuedMailGoesOutThroughTheCompanysServerAndIsLogged()
        Dim sTo As String = "smtp-" & Guid.NewGuid.ToString("N") & "@example.com"
        ' Company 7's server is the SMTP server on 2525; company 8's refuses (nothing listens on port 1).
        Dim sSql As String =
            <script>
                <reply sql="as SMTPCount from tPreference"><result><col name="SMTPCount" type="int"/><row SMTPCount="2"/></result></reply>
                <reply sql="select c.CompanyKey from tPreference">
                    <result><col name="CompanyKey" type="int"/><row CompanyKey="7"/><row CompanyKey="8"/></result>
                </reply>
                <reply proc="sptPreferenceGet">
                    <when name="@CompanyKey" value="7"/>
                    <result>
                        <col name="SMTPServer" type="nvarchar(50)"/><col name="SMTPUserID" type="nvarchar(50)"/><col name="SMTPPassword" type="nvarchar(50)"/>
                        <col name="SMTPAuthMethod" type="nvarchar(50)"/><col name="SMTPPort" type="int"/><col name="SMTPSSL" type="int"/>
                        <col name="EmailFooter" type="nvarchar(50)"/><col name="SSOURLPrefix" type="nvarchar(50)"/>
                        <row SMTPServer="127.0.0.1" SMTPPort="2525" SMTPSSL="0"/>
                    </result>
                </reply>
                <reply proc="sptPreferenceGet">
                    <result>
                        <col name="SMTPServer" type="nvarchar(50)"/><col name="SMTPUserID" type="nvarchar(50)"/><col name="SMTPPassword" type="nvarchar(50)"/>
                        <col name="SMTPAuthMethod" type="nvarchar(50)"/><col name="SMTPPort" type="int"/><col name="SMTPSSL" type="int"/>
                        <col name="EmailFooter" type="nvarchar(50)"/><col name="SSOURLPrefix" type="nvarchar(50)"/>
                        <row SMTPServer="127.0.0.1" SMTPPort="1" SMTPSSL="0"/>
                    </result>
                </reply>
            </script>.ToString()
        Try
            Using h As New JobHarness(sSql)
                ' The site's own server would refuse too: only the company's settings reach the SMTP server.
                h.Settings.SMTPPort = "1"
                h.Settings.SMTPPath = Path.Combine(h.Folder, "SMTPQueue")
                Dim colEml As New List(Of String)
                For Each lCompany In {7, 8}
                    Dim sDir As String = Path.Combine(h.Folder, "SMTPQueue", lCompany.ToString)
                    Directory.CreateDirectory(sDir)
                    colEml.Add(Path.Combine(sDir, "m1.eml"))
                    File.WriteAllText(colEml.Last, String.Join(vbCrLf, {"From: office@example.com", "To: " & sTo,
                        "Subject: Invoice for company " & lCompany, "MIME-Version: 1.0", "Content-Type: text/plain; charset=utf-8", "",
                        "Invoice attached.", ""}))
                Next

                h.Run(Support.Process.enService.SMTP)

                Dim oMail As MimeKit.MimeMessage = MimeKit.MimeMessage.Load(Assert.Single(JobHarness.MailFiles(sTo)))
                Assert.Equal("Invoice for company 7", oMail.Subject)
                Assert.Equal("office@example.com", oMail.From.Mailboxes.Single().Address)
                Assert.False(File.Exists(colEml(0)))
                Assert.True(File.Exists(colEml(1)))

                Dim colLog = h.Calls("sptEmailSendLogInsert")
                Assert.Equal({7, 8}, colLog.Select(Function(r) CInt(r.Param("@CompanyKey"))))
                Assert.Equal("Email successfully sent", colLog(0).Param("@Message"))
                Assert.Equal(sTo, colLog(0).Param("@EmailToAddress"))
                Assert.Equal("Invoice for company 7", colLog(0).Param("@Subject"))
                Assert.Equal("127.0.0.1", colLog(0).Param("@SMTPServer"))
                Assert.NotEqual("Email successfully sent", colLog(1).Param("@Message"))
            End Using
        Finally
            For Each sFile In JobHarness.MailFiles(sTo)
                File.Delete(sFile)
            Next
        End Try
    End Sub

End Class
