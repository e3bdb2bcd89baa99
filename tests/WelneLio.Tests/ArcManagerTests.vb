''' <summary>
''' ArcManager (site APP4, ArcManagerConfig.xml): during office hours a post-back file in /sftpuser/AccountingPostback
''' on the partner's SFTP server (openssh, sftpuser kept in /srv/welnelio-sftp) is downloaded, taken off the server,
''' booked as a receipt (sptCheckUpdate) applied to its invoice (sptCheckApplUpdate) and archived.
''' </summary>
Public Class ArcManagerTests
    ''' <summary>
    ''' The tests create and inspect post-back files through the local file system at this path,
    ''' while the job reaches the same folder over SFTP on the loopback server.
    ''' </summary>
    Private Const POSTBACK As String = "/srv/welnelio-sftp/sftpuser/AccountingPostback"

    <Fact>
    Public Sub PostBackFileOnSftpIsDownloadedBookedAndArchived()
        ' A fresh GUID in the name keeps each run's file apart from any file another run left
        ' behind.
        Dim sName As String = "postback_" & Guid.NewGuid.ToString("N") & ".txt"
        Dim sRemote As String = Path.Combine(POSTBACK, sName)
        Dim sArchive As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ArcManager", "PostBack", "archive", sName)
        ' The file holds two checks, each an 01 line followed by the 02 line that applies it to
        ' INV-1001. The first is 150.00 by WIRE and the second is 80.00 by ZELLE.
        File.WriteAllText(sRemote, "header;20261201" & vbCrLf &
                                   "01;Lockbox deposit;1010;12012026;150.00;WIRE;USD;REF-77" & vbCrLf &
                                   "02;ACME-1;x;INV-1001;150.00" & vbCrLf &
                                   "03;1" & vbCrLf &
                                   "01;Transfer;1010;12022026;80.00;ZELLE;USD;REF-78" & vbCrLf &
                                   "02;ACME-2;x;INV-1001;80.00" & vbCrLf)
        ' The ZELLE lookup declares a column but has no row, so that payment type finds no check
        ' method. The 55 returned by sptCheckUpdate is the check key that the application must
        ' carry.
        Dim oScript = <script>
                          <reply sql="SELECT CompanyKey FROM tCompany"><result><col name="CompanyKey" type="int"/><row CompanyKey="900"/></result></reply>
                          <reply sql="SELECT DefaultClassKey FROM tPreference"><result><col name="DefaultClassKey" type="int"/><row DefaultClassKey="3"/></result></reply>
                          <reply sql="UPPER(CheckMethod) = 'ZELLE'"><result><col name="CheckMethodKey" type="int"/></result></reply>
                          <reply sql="SELECT CheckMethodKey FROM tCheckMethod"><result><col name="CheckMethodKey" type="int"/><row CheckMethodKey="12"/></result></reply>
                          <reply sql="SELECT GLAccountKey FROM tGLAccount"><result><col name="GLAccountKey" type="int"/><row GLAccountKey="45"/></result></reply>
                          <reply proc="sptCheckUpdate" return="55"/>
                          <reply sql="SELECT * FROM tInvoice">
                              <result>
                                  <col name="InvoiceKey" type="int"/><col name="ARAccountKey" type="int"/><col name="OfficeKey" type="int"/><col name="ClassKey" type="int"/>
                                  <row InvoiceKey="700" ARAccountKey="46" OfficeKey="2" ClassKey="3"/>
                              </result>
                          </reply>
                      </script>
        Try
            Using h As New JobHarness(oScript.ToString)
                ' The job processes the file when ed25519 is the configured key; the next test
                ' shows that the rsa key leaves the file untouched.
                RunAtNoon(h, "ed25519")

                ' Both checks together prove that the file was taken off the server and kept in
                ' the archive folder.
                Assert.False(File.Exists(sRemote))
                Assert.True(File.Exists(sArchive))
                ' The customer field "ACME-1" is looked up by its part before the hyphen,
                ' upper-cased.
                Assert.Contains("UPPER('ACME')", h.Calls("SELECT CompanyKey FROM tCompany")(0).Text)
                Dim oCheck = h.Calls("sptCheckUpdate")(0)
                Assert.Equal(900, oCheck.Param("@ClientKey"))
                Assert.Equal(150D, oCheck.Param("@CheckAmount"))
                ' The date field "12012026" is read as month, day, year, giving 1 December 2026.
                Assert.Equal(New Date(2026, 12, 1), oCheck.Param("@CheckDate"))
                Assert.Equal("REF-77", oCheck.Param("@ReferenceNumber"))
                Assert.Equal(45, oCheck.Param("@CashAccountKey"))
                Assert.Equal(12, oCheck.Param("@CheckMethodKey"))
                ' a payment type with no check method is booked with the default one
                Assert.Equal(217, h.Calls("sptCheckUpdate")(1).Param("@CheckMethodKey"))
                Dim oApply = h.Calls("sptCheckApplUpdate")(0)
                Assert.Equal(55, oApply.Param("@CheckKey"))
                Assert.Equal(700, oApply.Param("@InvoiceKey"))
                ' The sales account is the ARAccountKey (46) of the matched tInvoice row.
                Assert.Equal(46, oApply.Param("@SalesAccountKey"))
                Assert.Equal(150D, oApply.Param("@Amount"))
            End Using
        Finally
            ' File.Delete does not throw for a missing file, so this cleanup runs whether or not
            ' the job moved the files.
            File.Delete(sRemote)
            File.Delete(sArchive)
        End Try
    End Sub

    <Fact>
    Public Sub PostBackFileStaysOnAServerThatShowsAnotherHostKey()
        Dim sRemote As String = Path.Combine(POSTBACK, "postback_" & Guid.NewGuid.ToString("N") & ".txt")
        File.WriteAllText(sRemote, "header;20261201" & vbCrLf)
        Try
            ' An empty script is enough here, since no file is read and so no SQL is expected.
            Using h As New JobHarness("<script/>")
                RunAtNoon(h, "rsa")
                Assert.True(File.Exists(sRemote))
            End Using
        Finally
            File.Delete(sRemote)
        End Try
    End Sub

    <Fact>
    Public Sub PostBackFileWithAFailingLineIsKeptAndItsEarlierChecksUndone()
        Dim sName As String = "postback_" & Guid.NewGuid.ToString("N") & ".txt"
        Dim sRemote As String = Path.Combine(POSTBACK, sName)
        ' This is where a downloaded file stays when its booking fails, instead of moving to the
        ' archive folder.
        Dim sLocal As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ArcManager", "PostBack", sName)
        File.WriteAllText(sRemote, "01;Lockbox deposit;1010;12012026;150.00;WIRE;USD;REF-77" & vbCrLf &
                                   "02;ACME-1;x;INV-1001;100.00" & vbCrLf &
                                   "02;ACME-1;x;INV-1002;50.00" & vbCrLf)
        ' INV-1002 is not found, so its line fails after the check and INV-1001's application were posted
        Dim oScript = <script>
                          <reply sql="SELECT CompanyKey FROM tCompany"><result><col name="CompanyKey" type="int"/><row CompanyKey="900"/></result></reply>
                          <reply sql="SELECT DefaultClassKey FROM tPreference"><result><col name="DefaultClassKey" type="int"/><row DefaultClassKey="3"/></result></reply>
                          <reply sql="SELECT GLAccountKey FROM tGLAccount"><result><col name="GLAccountKey" type="int"/><row GLAccountKey="45"/></result></reply>
                          <reply proc="sptCheckUpdate" return="55"/>
                          <reply sql="INV-1001">
                              <result>
                                  <col name="InvoiceKey" type="int"/><col name="ARAccountKey" type="int"/><col name="OfficeKey" type="int"/><col name="ClassKey" type="int"/>
                                  <row InvoiceKey="700" ARAccountKey="46" OfficeKey="2" ClassKey="3"/>
                              </result>
                          </reply>
                      </script>
        Try
            Using h As New JobHarness(oScript.ToString)
                RunAtNoon(h, "ed25519")

                Assert.True(File.Exists(sLocal))
                ' Only INV-1001's application was posted before the INV-1002 line failed.
                Assert.Single(h.Calls("sptCheckApplUpdate"))
                ' The log shows one begin and a rollback with no commit, so the check and its
                ' first application were undone together.
                Assert.Equal({"begin", "rollback"}, h.Sql.Log.Where(Function(r) r.Kind = "TRAN").Select(Function(r) r.Text))
            End Using
        Finally
            File.Delete(sRemote)
            File.Delete(sLocal)
        End Try
    End Sub

    ''' <summary>
    ''' One pass of the job for site APP4 in a zone where it is noon now (post-backs are read only between 7:00 and 19:59
    ''' local time), with the loopback server's host key of type sKeyType set as the known one in ArcManagerConfig.xml.
    ''' </summary>
    Private Shared Sub RunAtNoon(h As JobHarness, sKeyType As String)
        Dim sConfig As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ArcManagerConfig.xml")
        Dim sXml As String = File.ReadAllText(sConfig)
        ' An OpenSSH .pub line reads "type base64 comment", so element 1 is the key itself.
        Dim sKey As String = File.ReadAllText("/etc/ssh/ssh_host_" & sKeyType & "_key.pub").Split(" "c)(1)
        Dim sTZ As String = Environment.GetEnvironmentVariable("TZ")
        ' This is the whole-hour shift from UTC to a zone where it is now 12, folded into −12..11.
        ' At 15 UTC: (12−15+36) Mod 24 = 9, minus 12 gives −3. At 3 UTC: 45 Mod 24 = 21, minus 12
        ' gives +9.
        Dim iOffset As Integer = ((12 - DateTime.UtcNow.Hour + 36) Mod 24) - 12
        ' The original text stays in sXml so the Finally block can put the empty element back for
        ' other tests.
        File.WriteAllText(sConfig, sXml.Replace("<ArcManagerSftpHostKey />", "<ArcManagerSftpHostKey>" & sKey & "</ArcManagerSftpHostKey>"))
        ' Etc/GMT zone names carry the inverted sign, so an offset of +9 is written "Etc/GMT-9"
        ' and −3 as "Etc/GMT+3". Zero gives plain "Etc/GMT".
        Environment.SetEnvironmentVariable("TZ", "Etc/GMT" & If(iOffset > 0, "-" & iOffset, If(iOffset < 0, "+" & -iOffset, "")))
        ' TimeZoneInfo.Local is cached, so without clearing it the job would still see the old
        ' zone despite the new TZ.
        TimeZoneInfo.ClearCachedData()
        Try
            h.Settings.SiteID = "APP4"
            h.Run(Support.Process.enService.ArcManager)
        Finally
            ' If TZ was unset, sTZ is Nothing and this removes the variable again. The cache is
            ' then cleared once more so later code sees the restored zone.
            Environment.SetEnvironmentVariable("TZ", sTZ)
            TimeZoneInfo.ClearCachedData()
            File.WriteAllText(sConfig, sXml)
        End Try
    End Sub
End Class
