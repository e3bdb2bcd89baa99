''' <summary>
''' The CheckWebsite job: it asks the web application's sitetest.aspx; a reply holding "Working" is logged and nothing
''' else happens, any other reply restarts the worker (ProcID) and mails NotifyEmail the reply.
''' </summary>
Public Class CheckWebsiteTests
    ''' <summary>The mails that arrived at the SMTP server for sTo, each as its subject and its decoded body.</summary>
    Private Shared Function MailsTo(sTo As String) As List(Of String)
        Return JobHarness.MailFiles(sTo).Select(Function(f) MimeKit.MimeMessage.Load(f)).
            Where(Function(m) m.To.Mailboxes.Any(Function(a) a.Address = sTo)).
            Select(Function(m) m.Subject & vbLf & m.HtmlBody).ToList()
    End Function

    <Fact>
    Public Sub WorkingReplyIsLoggedAndOtherReplyRestartsAndMails()
        Dim sLog As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServiceMessages_CheckWebsite.txt")
        Dim sHttp As String = <script>
                                  <reply method="GET" path="/sitetest.aspx" query="test=1" times="1"><body>Working</body></reply>
                                  <reply method="GET" path="/sitetest.aspx" query="test=1"><body>Server Error in '/' Application</body></reply>
                              </script>.ToString()
        Using h As New JobHarness("<script/>", sHttp)
            Dim sTo As String = "ops-" & Guid.NewGuid.ToString("N") & "@example.com"
            h.Settings.NotifyEmail = sTo
            ' a process name nothing here has, so KillProcess finds nothing to end
            h.Settings.ProcID = "welnelio-no-such-worker"

            h.Run(Support.Process.enService.CheckWebsite)
            Assert.Equal(1, h.Http.Log.Count)
            Assert.Equal("test=1&Site=Site%201", h.Http.Log(0).Query)
            Assert.Empty(MailsTo(sTo))

            Dim lLogStart As Long = If(File.Exists(sLog), New FileInfo(sLog).Length, 0)
            h.Run(Support.Process.enService.CheckWebsite)
            Assert.Equal(2, h.Http.Log.Count)
            Dim colMails As List(Of String) = MailsTo(sTo)
            Assert.Equal(2, colMails.Count)
            ' the alert of UpdateStatusWindow, and the restart notice carrying the page's reply
            Assert.Single(colMails.Where(Function(m) m.Contains("Site 1 - Issue with task manager")))
            Dim sRestart As String = colMails.Single(Function(m) m.Contains("Site 1 Worker Process Restarted"))
            Assert.Contains("Server Error in '/' Application", sRestart)
            Assert.Contains("CheckWebSite is attempting to restart the server: http://localhost:8088/", File.ReadAllText(sLog).Substring(CInt(lLogStart)))
        End Using
    End Sub

    ''' <summary>An https address is asked as it is; "address|name" recipients each get the alert.</summary>
    <Fact>
    Public Sub HttpsSiteIsAskedAndAlertReachesNamedRecipients()
        Dim sHttp As String = <script><reply method="GET" path="/sitetest.aspx"><body>Down</body></reply></script>.ToString()
        Using h As New JobHarness("<script/>", sHttp, bHttps:=True)
            Dim sTo1 As String = "ops1-" & Guid.NewGuid.ToString("N") & "@example.com"
            Dim sTo2 As String = "ops2-" & Guid.NewGuid.ToString("N") & "@example.com"
            h.Settings.WebPublicSiteAddress = "https://localhost/"
            h.Settings.NotifyEmail = sTo1 & "|Ops One;" & sTo2 & "|Ops Two"
            h.Settings.ProcID = "welnelio-no-such-worker"

            h.Run(Support.Process.enService.CheckWebsite)
            Assert.StartsWith("https://localhost/sitetest.aspx", Assert.Single(h.Http.Log).Url)
            For Each sTo As String In {sTo1, sTo2}
                Assert.Contains(MailsTo(sTo), Function(m) m.Contains("Site 1 - Issue with task manager"))
            Next
        End Using
    End Sub
End Class
