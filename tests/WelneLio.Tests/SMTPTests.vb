''' <summary>
''' SMTP (SendSMTP): the .eml files queued under SMTPPath\CompanyKey for each company with its own SMTP server are
''' sent through that company's server, each send recorded by sptEmailSendLogInsert; a sent file is deleted, one
''' that fails stays for the next pass.
''' </summary>
Public Class SMTPTests
    ''' <summary>
    ''' Company 7's queue holds m1 (plain text, two To and one Cc) and m2 (text and HTML): every recipient of m1 is
    ''' logged and gets it, and m2 keeps its HTML part.
    ''' </summary>
    <Fact>
    Public Sub QueuedMailGoesOutThroughTheCompanysServerAndIsLogged()
        Dim sId As String = Guid.NewGuid.ToString("N")
        Dim sTo As String = "smtp-" & sId & "@example.com", sTo2 As String = "smtp2-" & sId & "@example.com", sCc As String = "smtpcc-" & sId & "@example.com"
        ' Company 7's server is the SMTP server on 2525; company 8's refuses (nothing listens on port 1).
        Dim sSql As String =
            <script>
                <reply sql="as SMTPCount from tPreference"><result><col name="SMTPCount" type="int"/><row SMTPCount="2"/></result></reply>
                <reply sql="select c.CompanyKey from tPreference">
                    <result><col name="CompanyKey" type="int"/><row CompanyKey="7"/><row CompanyKey="8"/></result>
                </reply>
                <%= From lPort In {2525, 1} Select
                    <reply proc="sptPreferenceGet">
                        <%= If(lPort = 2525, <when name="@CompanyKey" value="7"/>, Nothing) %>
                        <result>
                            <col name="SMTPServer" type="nvarchar(50)"/><col name="SMTPUserID" type="nvarchar(50)"/><col name="SMTPPassword" type="nvarchar(50)"/>
                            <col name="SMTPAuthMethod" type="nvarchar(50)"/><col name="SMTPPort" type="int"/><col name="SMTPSSL" type="int"/>
                            <col name="EmailFooter" type="nvarchar(50)"/><col name="SSOURLPrefix" type="nvarchar(50)"/>
                            <row SMTPServer="127.0.0.1" SMTPPort=<%= lPort %> SMTPSSL="0"/>
                        </result>
                    </reply> %>
            </script>.ToString()
        Try
            Using h As New JobHarness(sSql)
                ' The site's own server would refuse too, and asks for STARTTLS, which the SMTP server does not offer:
                ' only the company's settings, encryption included, reach the SMTP server.
                h.Settings.SMTPPort = "1"
                h.Settings.SMTPSSL = 2
                h.Settings.SMTPPath = Path.Combine(h.Folder, "SMTPQueue")
                Dim colEml As New List(Of String)
                For Each lCompany In {7, 8}
                    Dim sDir As String = Path.Combine(h.Folder, "SMTPQueue", lCompany.ToString)
                    Directory.CreateDirectory(sDir)
                    colEml.Add(Path.Combine(sDir, "m1.eml"))
                    File.WriteAllText(colEml.Last, String.Join(vbCrLf, {"From: office@example.com", "To: " & sTo & ", " & sTo2, "Cc: " & sCc,
                        "Subject: Invoice for company " & lCompany, "MIME-Version: 1.0", "Content-Type: text/plain; charset=utf-8", "",
                        "Invoice attached.", ""}))
                Next
                File.WriteAllText(Path.Combine(h.Folder, "SMTPQueue", "7", "m2.eml"), String.Join(vbCrLf, {"From: office@example.com", "To: " & sTo,
                    "Subject: News", "MIME-Version: 1.0", "Content-Type: multipart/alternative; boundary=b1", "",
                    "--b1", "Content-Type: text/plain; charset=utf-8", "", "News in plain text.",
                    "--b1", "Content-Type: text/html; charset=utf-8", "", "<h1>News</h1><p>in <b>HTML</b></p>", "--b1--", ""}))

                h.Run(Support.Process.enService.SMTP)

                Dim colMail = JobHarness.MailFiles(sTo).Select(Function(f) MimeKit.MimeMessage.Load(f)).ToList()
                Dim oMail As MimeKit.MimeMessage = Assert.Single(colMail, Function(m) m.Subject = "Invoice for company 7")
                Assert.Equal("office@example.com", oMail.From.Mailboxes.Single().Address)
                Assert.Equal({sTo, sTo2, sCc}.OrderBy(Function(x) x), oMail.Headers("X-RcptTo").Split(","c).Select(Function(x) x.Trim).OrderBy(Function(x) x))
                Dim oNews As MimeKit.MimeMessage = Assert.Single(colMail, Function(m) m.Subject = "News")
                Assert.Contains("<h1>News</h1><p>in <b>HTML</b></p>", oNews.HtmlBody)
                Assert.Contains("News in plain text.", oNews.TextBody)
                Assert.False(File.Exists(colEml(0)))
                Assert.True(File.Exists(colEml(1)))

                ' each recipient of m1 is logged, then the send
                Dim colLog = h.Calls("sptEmailSendLogInsert")
                Assert.Equal({7, 8}, colLog.Select(Function(r) CInt(r.Param("@CompanyKey"))).Distinct())
                Dim colInvoice = colLog.Where(Function(r) CStr(r.Param("@Subject")) = "Invoice for company 7").ToList()
                Assert.Equal({sTo, sTo2, sCc}.OrderBy(Function(x) x), colInvoice.Take(3).Select(Function(r) CStr(r.Param("@EmailToAddress"))).OrderBy(Function(x) x))
                Assert.Equal("Email successfully sent", colInvoice.Last.Param("@Message"))
                Assert.Equal("127.0.0.1", colInvoice.Last.Param("@SMTPServer"))
                Assert.NotEqual("Email successfully sent", colLog.Last.Param("@Message"))
            End Using
        Finally
            For Each sFile In JobHarness.MailFiles(sId)
                File.Delete(sFile)
            Next
        End Try
    End Sub

End Class
