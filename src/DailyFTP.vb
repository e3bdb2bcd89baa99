Imports System.IO
Imports System.Net.Mail
Imports System.Web
Imports System.Net.Mime
Imports Newtonsoft.Json
Imports nsoftware.IPWorks
Imports nsoftware.IPWorksSSH
Imports System.ComponentModel.ListSortDirection
Imports System.Web.UI.WebControls
Imports System.Xml
Imports WelneLio.LineItem
Imports WelneLio.Support
''' <summary>
''' Builds three CSV exports from one stored-procedure call, zips them, marks the exported purchase
''' orders as downloaded, uploads the zip over SFTP and then archives it. The public process method
''' is the entry point and calls initFTP, processBribeliaFiles and archiveBribeliaFiles in that
''' order.
''' </summary>
Public Class DailyFTP
    Private d As New DAL
    Private u As New Utilities
    Private s As New Framework.DBSession
    Private siteID As String = ""
    Private msConn As String
    ''' <summary>
    ''' This value is set once when the object is built. The export name below therefore always
    ''' carries the day before construction, not the day process runs.
    ''' </summary>
    Private fileTime As DateTime = Now.AddDays(-1)
    ''' <summary>
    ''' The path ends with a backslash so the file names below can be appended directly to it.
    ''' </summary>
    Private dailyFiles As String = AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "DailyFTP\Daily\"
    Private dailyFilesArchive As String = dailyFiles & "archive\"
    Private headerFile As String = dailyFiles & HEADER_FILE
    Private detailFile As String = dailyFiles & DETAIL_FILE
    Private accountingFile As String = dailyFiles & ACCOUNTING_FILE
    ''' <summary>
    ''' An object built just after midnight names the zip export_ plus the previous day's yyyyMMdd.
    ''' The same name is used for the working copy, the archive copy and the remote file.
    ''' </summary>
    Private exportFile As String = "export_" & fileTime.ToString("yyyyMMdd") & ".zip"
    Protected WithEvents ftp As New Sftp
    Protected WithEvents DirInfo As New DataSet
    Private ftpManager As String

    Const HEADER_FILE As String = "ElectronicOrderHeader.csv"
    Const DETAIL_FILE As String = "ElectronicOrderDetails.csv"
    Const ACCOUNTING_FILE As String = "ElectronicOrderSplitAccounting.csv"
    Const COMPANY_KEY As Long = 1

    ''' <summary>
    ''' Replaces the field-initialized DAL with one bound to the given connection string. The other
    ''' fields keep their initializers.
    ''' </summary>
    Public Sub New(sConn As String)
        d = New DAL(sConn)
        u = New Utilities
    End Sub

    ''' <summary>
    ''' The export runs only when three conditions hold: the site's config enables it, the time is
    ''' within ten minutes after midnight, and the day's zip is not yet in the archive folder. Once
    ''' the zip has been moved into the archive, later calls in the same window do nothing.
    ''' </summary>
    Public Sub process(obSettings As Config)
        If ValidConfig(obSettings) Then
            ' Hour 0 with minute below 10 means 00:00 through 00:09. A call at any other time
            ' never exports.
            If Now.Hour = 0 And Now.Minute < 10 Then
                If Not File.Exists(dailyFilesArchive & exportFile) Then
                    initFTP()
                    processBribeliaFiles()
                    ' This runs only when processBribeliaFiles returns normally. An upload failure
                    ' throws out of it, so the zip stays in the working folder, and the archive
                    ' check above lets a later call in the window try again.
                    archiveBribeliaFiles()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets up the SFTP component and opens the session that processBribeliaFiles later uploads
    ''' through.
    ''' </summary>
    Private Sub initFTP()
        ftp.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE"
        ftp.SSHEncryptionAlgorithms = "aes128-ctr,aes192-ctr,aes256-ctr,arcfour256,arcfour128,arcfour"
        ftp.SSHUser = "sftp_user"
        ftp.SSHPassword = "YOUR_SFTP_PASSWORD"
        ftp.SSHHost = "sftp.partner.example"
        ftp.Config("SSHAcceptAnyServerHostKey=true")

        ' A logon failure is only logged. The files are still built and zipped, and the upload at
        ' the end of processBribeliaFiles is still attempted.
        Try
            ftp.SSHLogon("sftp.partner.example", 22)
        Catch ex As Exception
            LogMessage("FTP LOGIN: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads one result set holding three tables in a fixed order: 0 is order headers, 1 is line
    ''' details and 2 is split accounting. Each table goes to its own CSV, the three files are
    ''' zipped, the orders are marked and the zip is uploaded. Within each file, the column names in
    ''' the header row must follow the same order as the values written for each row.
    ''' </summary>
    Private Sub processBribeliaFiles()
        If Not Directory.Exists(dailyFiles) Then Directory.CreateDirectory(dailyFiles)

        d.RemoveParameters()
        ' Tables 0, 1 and 2 are read by position, so the procedure must return all three even when
        ' they are empty. An empty table yields a CSV with only its two header lines.
        Dim ds As DataSet = d.ExecuteDataset("spDailyFTPReport")

        ' False overwrites a file left by an earlier run instead of appending to it.
        Dim sw As StreamWriter = New StreamWriter(headerFile, False)
        ' Each CSV starts with a line naming the Cp1252 encoding, then the column header line,
        ' then the data rows.
        sw.Write("Cp1252" & vbNewLine)
        sw.Write("RequisitionNumber" & ",")
        sw.Write("Title" & ",")
        sw.Write("KDSWMJProjectID" & ",")
        sw.Write("Preparer" & ",")
        sw.Write("PreparerPasswordAdapter" & ",")
        sw.Write("Requester" & ",")
        sw.Write("RequesterPasswordAdapter" & ",")
        sw.Write("OriginatingSystem" & ",")
        sw.Write("OriginatingSystemReferenceID" & ",")
        sw.Write("BusinessUnit" & ",")
        sw.Write("KDSWMJLiveData" & ",")
        sw.Write("KDSWMJProjectOwner" & vbNewLine)

        ' Writes one line per order. Database columns map onto the header names by position, so PO
        ' Number fills RequisitionNumber and Line Project Number fills KDSWMJProjectID.
        For Each dr As DataRow In ds.Tables(0).Rows
            sw.Write(dr("PO Number") & ",")
            sw.Write(dr("Line Project Name") & ",")
            sw.Write(dr("Line Project Number") & ",")
            sw.Write(dr("Preparer") & ",")
            sw.Write(dr("PreparerPasswordAdapter") & ",")
            sw.Write(dr("Requester") & ",")
            sw.Write(dr("RequesterPasswordAdapter") & ",")
            sw.Write(dr("OriginatingSystem") & ",")
            sw.Write(dr("OriginatingSystemReferenceID") & ",")
            sw.Write(dr("BusinessUnit") & ",")
            sw.Write(dr("KDSWMJLiveData") & ",")
            sw.Write(dr("Created By Email") & vbNewLine)            'Project Owner
        Next
        sw.Close()
        sw = Nothing

        Dim sw2 As StreamWriter = New StreamWriter(detailFile, False)
        sw2.Write("Cp1252" & vbNewLine)
        sw2.Write("RequisitionNumber" & ",")
        sw2.Write("LineNumber" & ",")
        sw2.Write("Quantity" & ",")
        sw2.Write("Unit" & ",")
        sw2.Write("Description" & ",")
        sw2.Write("Supplier" & ",")
        sw2.Write("SupplierLocation" & ",")
        sw2.Write("ContactID" & ",")
        sw2.Write("SetId" & ",")
        sw2.Write("SupplierPartNumber" & ",")
        sw2.Write("CommodityCodeDomain" & ",")
        sw2.Write("CommodityCodeValue" & ",")
        sw2.Write("Price" & ",")
        sw2.Write("Currency" & ",")
        sw2.Write("ShipTo" & ",")
        sw2.Write("OnSiteDate" & vbNewLine)

        ' Writes one line per order line. Line Unit Cost is written as Price and Date Created as
        ' OnSiteDate.
        For Each dr As DataRow In ds.Tables(1).Rows
            sw2.Write(dr("PO Number") & ",")
            sw2.Write(dr("Line Number") & ",")
            sw2.Write(dr("Line Quantity") & ",")
            sw2.Write(dr("Unit") & ",")
            sw2.Write(dr("Description") & ",")
            sw2.Write(dr("Supplier") & ",")
            sw2.Write(dr("SupplierLocation") & ",")
            sw2.Write(dr("ContactID") & ",")
            sw2.Write(dr("SetId") & ",")
            sw2.Write(dr("SupplierPartNumber") & ",")
            sw2.Write(dr("CommodityCodeDomain") & ",")
            sw2.Write(dr("CommodityCodeValue") & ",")
            sw2.Write(dr("Line Unit Cost") & ",")
            sw2.Write(dr("Currency") & ",")
            sw2.Write(dr("ShipTo") & ",")
            sw2.Write(dr("Date Created") & vbNewLine)
        Next
        sw2.Close()
        sw2 = Nothing

        Dim sw3 As StreamWriter = New StreamWriter(accountingFile, False)
        sw3.Write("Cp1252" & vbNewLine)
        sw3.Write("RequisitionNumber" & ",")
        sw3.Write("LineNumber" & ",")
        sw3.Write("NumberInCollection" & ",")
        sw3.Write("Percentage" & ",")
        sw3.Write("Quantity" & ",")
        sw3.Write("Amount" & ",")
        sw3.Write("Account" & ",")
        sw3.Write("Product" & ",")
        sw3.Write("Department" & ",")
        sw3.Write("BusinessUnit" & vbNewLine)

        ' Writes one line per accounting split, carrying the same RequisitionNumber and LineNumber
        ' pair as the matching detail line.
        For Each dr As DataRow In ds.Tables(2).Rows
            sw3.Write(dr("PO Number") & ",")
            sw3.Write(dr("Line Number") & ",")
            sw3.Write(dr("NumberInCollection") & ",")
            sw3.Write(dr("Percentage") & ",")
            sw3.Write(dr("Quantity") & ",")
            sw3.Write(dr("Amount") & ",")
            sw3.Write(dr("Account") & ",")
            sw3.Write(dr("Product") & ",")
            sw3.Write(dr("Department") & ",")
            sw3.Write(dr("BusinessUnit") & vbNewLine)
        Next

        sw3.Close()
        sw3 = Nothing

        Dim zipFile As Chilkat.Zip
        Dim success As Boolean

        zipFile = New Chilkat.Zip()

        zipFile.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")

        ' If the zip cannot be started, the sub exits with no order marked and nothing uploaded.
        ' Process then still goes on to archiving.
        success = zipFile.NewZip(dailyFiles & exportFile)
        If Not success Then
            Console.WriteLine(zipFile.LastErrorText)
            Exit Sub
        End If

        Dim logZip As Boolean = False

        ' Adds the three CSVs written above. The Close calls before this point release those
        ' files.
        success = zipFile.AppendOneFileOrDir(headerFile, False)
        success = zipFile.AppendOneFileOrDir(detailFile, False)
        success = zipFile.AppendOneFileOrDir(accountingFile, False)

        If Not success Then
            Console.WriteLine(zipFile.LastErrorText)
            Exit Sub
        End If

        ' On success the orders are marked and the upload follows. On failure the exit leaves
        ' every order unmarked.
        success = zipFile.WriteZipAndClose()
        If Not success Then
            Console.WriteLine(zipFile.LastErrorText)
            Exit Sub
        Else
            ' Runs one UPDATE per header row, setting Downloaded for company key 1. Single quotes
            ' in the order number are doubled, so AB'1 becomes 'AB''1' in the statement. This step
            ' runs before the upload, so the rows are already marked if the upload then throws.
            For Each dr As DataRow In ds.Tables(0).Rows
                d.RemoveParameters()
                d.ExecNonQuery(CommandType.Text, "UPDATE tPurchaseOrder SET Downloaded = 1 WHERE CompanyKey = " & COMPANY_KEY & " AND PurchaseOrderNumber = '" & dr("PO Number").ToString().Replace("'", "''") & "'")
            Next

            Try
                ftp.LocalFile = dailyFiles & exportFile
                ' The remote file takes the same name as the local zip.
                ftp.RemoteFile = "/srv/file/ftp/account01/uat/outbound/photostudio/" & exportFile
                ftp.Upload()
            Catch ex As Exception
                ' Rethrows with only the original message. Process then stops before archiving,
                ' and the caller sees the failure.
                Throw New Exception(ex.Message)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Moves the zip into the archive folder, which is the marker process checks to skip later
    ''' runs, then deletes the three working CSVs. Each step catches and logs its own failure, so
    ''' one failing step does not stop the rest.
    ''' </summary>
    Private Sub archiveBribeliaFiles()
        If Not Directory.Exists(dailyFilesArchive) Then Directory.CreateDirectory(dailyFilesArchive)
        Dim uniqueExt As String = Now.Ticks.ToString

        If Not File.Exists(dailyFilesArchive & u.FileName(exportFile)) Then
            Try
                ' The zip is moved only if it exists. After a run whose zip step failed, nothing
                ' is archived and the next call in the window tries again.
                If File.Exists(dailyFiles & exportFile) Then File.Move(dailyFiles & exportFile, dailyFilesArchive & exportFile)
            Catch ex As Exception
                LogMessage("FILENAME: " & dailyFilesArchive & u.FileName(exportFile) & vbNewLine &
                            "ARCHIVE: " & ex.Message)
            End Try
        End If

        ' The CSVs are deleted whether or not the zip was archived, since every run rebuilds them.
        If File.Exists(headerFile) Then
            Try
                File.Delete(headerFile)
            Catch ex As Exception
                LogMessage("FILENAME: " & headerFile & vbNewLine &
                            "DELETE: " & ex.Message)
            End Try
        End If

        If File.Exists(detailFile) Then
            Try
                File.Delete(detailFile)
            Catch ex As Exception
                LogMessage("FILENAME: " & detailFile & vbNewLine &
                            "DELETE: " & ex.Message)
            End Try
        End If

        If File.Exists(accountingFile) Then
            Try
                File.Delete(accountingFile)
            Catch ex As Exception
                LogMessage("FILENAME: " & accountingFile & vbNewLine &
                            "DELETE: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads TaskManagerConfig.xml from the application folder and finds the DailyFTP element under
    ''' the SiteSetting whose SiteID matches obSettings.SiteID. It returns True only when that
    ''' element's text is exactly "1", the company key as text. For example, "1" gives True and "01"
    ''' gives False. A missing file, missing element or any other value also gives False.
    ''' </summary>
    Private Function ValidConfig(obSettings As Config) As Boolean
        Dim configXML As New XmlDocument
        Dim configXMLFile As String = AppDomain.CurrentDomain.BaseDirectory.ToString & "TaskManagerConfig.xml"
        Dim fInfo As New FileInfo(configXMLFile)
        If fInfo.Exists Then
            Dim xmlString As String
            Dim reader As New StreamReader(configXMLFile)
            xmlString = reader.ReadToEnd()
            reader.Close()

            If xmlString IsNot Nothing Then
                configXML = New XmlDocument
                configXML.LoadXml(xmlString)

                Dim nsmgr As New XmlNamespaceManager(configXML.NameTable)
                ' The config elements live in this namespace, so every step in the XPath needs the
                ' s: prefix or nothing matches.
                nsmgr.AddNamespace("s", "http://tempuri.org/Data.xsd")
                If configXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:DailyFTP", nsmgr) IsNot Nothing Then
                    ' The element text is kept in ftpManager and compared with the key as a
                    ' string.
                    ftpManager = configXML.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:DailyFTP", nsmgr).InnerText

                    If ftpManager = CStr(COMPANY_KEY) Then
                        Return True
                    End If
                End If
                reader.Close()
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Appends one row per directory entry the component reports to DirInfo's "info" table. That
    ''' table must already exist with these three columns.
    ''' </summary>
    Private Sub Sftp1_OnDirList(sender As Object, e As nsoftware.IPWorksSSH.SftpDirListEventArgs) Handles ftp.OnDirList
        'build directory info
        Dim FileRow As DataRow = DirInfo.Tables("info").NewRow()
        FileRow("File Name") = e.FileName
        FileRow("File Size") = e.FileSize
        FileRow("Modification Time") = e.FileTime
        DirInfo.Tables("info").Rows.Add(FileRow)
    End Sub

    Private Sub Sftp1_OnSSHServerAuthentication(sender As Object, e As nsoftware.IPWorksSSH.SftpSSHServerAuthenticationEventArgs) Handles ftp.OnSSHServerAuthentication
        e.Accept = True
    End Sub

    ''' <summary>
    ''' Writes each message to its own file under Bribelia\Logs, named by the current tick count and
    ''' prefixed with a timestamp. Any failure is swallowed, so logging never interrupts the export.
    ''' </summary>
    Private Sub LogMessage(ms As String)
        Try
            If Not File.Exists(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "Bribelia\Logs") Then
                Directory.CreateDirectory(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "Bribelia\Logs")
            End If
            ms = "TIMESTAMP: " & Now.ToString & vbNewLine & u.OverrideBlank(ms) & vbNewLine
            Dim objWriter As New System.IO.StreamWriter(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "Bribelia\Logs\log_" & Now.Ticks & ".txt", True)
            objWriter.WriteLine(ms)
            objWriter.Close()
            objWriter = Nothing
        Catch ex As Exception
        End Try
    End Sub
End Class
