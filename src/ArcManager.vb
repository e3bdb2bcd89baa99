Imports System
Imports System.Data
Imports WelneLio.Support
Imports WelneLio.Framework
Imports System.Xml

Public Class ArcManager
    Dim d As New DAL
    Dim u As New Utilities
    Dim s As New DBSession

    Dim siteID As String = ""
    Dim msConn As String

    ''' <summary>
    ''' Holds the text of the site's ArcManager node; ValidConfig goes on only when it equals
    ''' COMPANY_KEY written as a string.
    ''' </summary>
    Dim arcManager As String
    ' The partner's SFTP account and the host key (base64, as in known_hosts) its server must show, from ArcManagerConfig.xml.
    Dim msSftpUser As String
    Dim msSftpPassword As String
    Dim msSftpHostKey As String
    ''' <summary>
    ''' The owner company for every aging call and lookup query, and the value the site's ArcManager
    ''' config node must match before anything runs.
    ''' </summary>
    Const COMPANY_KEY As Long = 16534

    Const DEFAULT_CHECKMETHODKEY As Long = 217  ' check method wire

    ''' <summary>
    ''' Captured once, when the instance is created, so the aging file name, both HEADER lines and
    ''' the remote aging name all carry the same date and time, even if writing crosses midnight.
    ''' </summary>
    Dim fileTime As DateTime = Now
    ''' <summary>
    ''' Ends in a backslash, so file names can be appended directly to build full paths.
    ''' </summary>
    Dim dailyFiles As String = AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "ArcManager\Daily\"
    ''' <summary>
    ''' The name is dated (yyyyMMdd, eight digits), so the File.Exists test in process works as a
    ''' once-per-day guard.
    ''' </summary>
    Dim agingFile As String
    ''' <summary>
    ''' The name is fixed, so each daily run overwrites the previous local invoice file unless
    ''' archiveDailyFiles has already moved it.
    ''' </summary>
    Dim invoiceFile As String

    ''' <summary>
    ''' Filled by ValidConfig from ArcManagerProcess; if the node is missing it stays empty and
    ''' process falls to Case Else, which runs both schedules.
    ''' </summary>
    Dim processType As String = ""
    ''' <summary>
    ''' Ticks converted to a string once per instance, so all messages from one run go to the same
    ''' log_&lt;ticks&gt;.txt file.
    ''' </summary>
    Dim timestamp As String = Now.Ticks

    ''' <summary>
    ''' WithEvents is needed so that the OnDirList and OnSSHServerAuthentication handlers below are
    ''' wired to this component.
    ''' </summary>
    Protected WithEvents ftp As New nsoftware.IPWorksSSH.Sftp
    ''' <summary>
    ''' Filled row by row by Sftp1_OnDirList while ListDirectory runs in processPostBacks.
    ''' </summary>
    Protected WithEvents DirInfo As New DataSet

    Public Sub New(ByVal sConn As String)
        d = New DAL(sConn)
        u = New Utilities
        ' fileTime is already set by its initializer when this runs, so the aging name uses the
        ' construction date.
        agingFile = dailyFiles & "BarefootAging" & fileTime.ToString("yyyyMMdd") & ".txt"
        invoiceFile = dailyFiles & "BarefootOpenInvoice.txt"
    End Sub

#Region " Main Process, Daily (aging / invoice data), Post back (check application)"

    ''' <summary>
    ''' Order matters: ValidConfig must succeed first, because it loads processType and the SFTP
    ''' user, password and host key that initFTP and the server-authentication handler need. After
    ''' that, the work is chosen by the current hour.
    ''' </summary>
    Public Sub process(ByVal obSettings As Config)
        Me.LogMessage("BEGIN ===================================== ")
        Me.LogMessage("Validating .... ")
        ' On False only the BEGIN and END lines are logged; no connection is made and no file is
        ' touched.
        If Me.ValidConfig(obSettings) Then

            ' A logon failure is only logged, so the daily branch checks ftp.Connected, while the
            ' postback branch calls the component anyway.
            initFTP()

            Me.LogMessage("Processing Type: " & processType.ToLower)
            Me.LogMessage("Processing Time: " & Now.ToString)
            ' Lower-casing lets "Daily" or "POSTBACK" in the config match.
            Select Case processType.ToLower
                Case Is = "daily"
                    ' True only during hour 22. A run at 22:40 builds and uploads the files if
                    ' today's aging file is absent; a second run at 22:55 finds the file and does
                    ' nothing.
                    If Now.Hour >= 22 And Now.Hour < 23 Then  ' between 10pm to 11pm - execute once
                        Me.LogMessage("(A) Checking if file exists ")
                        If Not System.IO.File.Exists(agingFile) AndAlso ftp.Connected Then
                            Me.processDailyFiles()
                        End If
                    ElseIf Now.Hour >= 23 Then
                        Me.archiveDailyFiles()
                    End If

                Case Is = "postback"
                    ' Hour > 6 and < 20 covers 07:00 through 19:59; a run at 06:59 or at 20:00
                    ' skips postbacks.
                    If Now.Hour > 6 And Now.Hour < 20 Then  ' during office hours
                        Me.processPostBacks()
                    End If

                ' Any other value, including an empty one, runs the daily and postback schedules
                ' one after the other; their hour windows never overlap.
                Case Else
                    If Now.Hour >= 22 And Now.Hour < 23 Then  ' between 10pm to 11pm - execute once
                        Me.LogMessage("(B) Checking if file exists ")
                        If Not System.IO.File.Exists(agingFile) AndAlso ftp.Connected Then
                            Me.processDailyFiles()
                        End If
                    ElseIf Now.Hour >= 23 Then
                        Me.archiveDailyFiles()
                    End If

                    If Now.Hour > 6 And Now.Hour < 20 Then  ' during office hours
                        Me.processPostBacks()
                    End If
            End Select

        End If

        Me.LogMessage("END ===================================== ")
    End Sub


    ''' <summary>
    ''' Sets the account from the config and turns off blanket host-key acceptance, so logon depends
    ''' on Sftp1_OnSSHServerAuthentication matching msSftpHostKey.
    ''' </summary>
    Private Sub initFTP()
        ftp.RuntimeLicense = "YOUR_RUNTIME_LICENSE"
        ftp.SSHUser = msSftpUser
        ftp.SSHPassword = msSftpPassword
        ftp.SSHHost = "sftp.partner.example"
        ' With this false, the server key is accepted only if the OnSSHServerAuthentication
        ' handler sets e.Accept.
        ftp.Config("SSHAcceptAnyServerHostKey=false")
        Try
            ' Any exception, including a rejected host key, is logged and swallowed, and process
            ' carries on.
            ftp.SSHLogon("sftp.partner.example", 22)
        Catch ex As Exception
            Me.LogMessage("FTP LOGIN: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Calls spBarefootInvoiceAging twice with the same parameters: once grouped by account for the
    ''' aging file and once by invoice for the open-invoice file. Both files are then uploaded.
    ''' </summary>
    Private Sub processDailyFiles()
        Me.LogMessage("Processing Daily Files")

        Dim dtBarefootAging As DataTable

        ' Clears parameters left from any earlier call before the aging parameter set is built.
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", COMPANY_KEY)                ' lookup company key
        ' The as-of date is sent as a short date string in the current culture.
        d.AddParameter("@AsOfDate", Now.ToShortDateString)                        ' asof_dte
        d.AddParameter("@ClientKey", DBNull.Value)
        d.AddParameter("@ParentClientKey", DBNull.Value)
        d.AddParameter("@ClassKey", DBNull.Value)
        d.AddParameter("@ProjectKey", DBNull.Value)
        d.AddParameter("@PostStatus", 0)                                '  0 = Posted Only, 1 = Unposted Only
        d.AddParameter("@AdvBill", 0)                                  '  0 = Normal, 1 = Advance
        d.AddParameter("@Receipts", 0)
        d.AddParameter("@AgingDateOption", 1)                   ' 0 = Bill Date, 1 = Invoice Date, 2 = Due Date
        d.AddParameter("@OlderThan", DBNull.Value)                   ' -- optional define X days older than.
        d.AddParameter("@SummaryOnly", 0)
        d.AddParameter("@AdvBillSalesTax", 1)
        d.AddParameter("@GLCompanyKey", -1)
        d.AddParameter("@Invoices", 1)
        d.AddParameter("@AdvBillMultiplier", 1)
        d.AddParameter("@ARAccountKey", DBNull.Value)
        d.AddParameter("@UserKey", DBNull.Value)
        d.AddParameter("@AccountManager", DBNull.Value)
        d.AddParameter("@CurrencyID", DBNull.Value)
        d.AddParameter("@GroupBy", 1)                 ' 0 = Invoice Level, 1 = Account Level

        ' run query
        Me.LogMessage("calling spBarefootInvoiceAging")
        ' Rows must carry ClientID, AccountNumber and Period0 through Period5; a DBNull period
        ' makes Convert.ToDecimal throw inside the Try below.
        dtBarefootAging = d.ExecuteDataTable("spBarefootInvoiceAging")

        ' create aging file
        Me.LogMessage("Create aging file")

        ' make folder if not exists 
        If Not System.IO.Directory.Exists(dailyFiles) Then
            System.IO.Directory.CreateDirectory(dailyFiles)
        End If

        ' False overwrites any earlier file of the same name.
        Dim swAgingFile As New System.IO.StreamWriter(agingFile, False)
        ' If any row fails, the partial file is deleted so that the File.Exists guard in process
        ' lets a later run in hour 22 try again. The exception is then rethrown out of process.
        Try
        ' Header layout is HEADER;yyyyMMdd;HHmm, so a run at 22:15 ends the header with ";2215".
        swAgingFile.Write("HEADER" & ";" & fileTime.ToString("yyyyMMdd") & ";" & fileTime.ToString("HHmm") & vbCrLf)

        ' Each account becomes one line of 11 semicolon-separated fields: facility, customer
        ' number, ClientID-AccountNumber, an empty division, six period amounts, and the currency,
        ' which is the last field and has no trailing semicolon.
        For Each drBarefootAging As DataRow In dtBarefootAging.Rows
            ' data
            swAgingFile.Write("Barefoot" & ";")                                       ' Facility
            swAgingFile.Write(drBarefootAging("ClientID") & ";")                      ' Customer Number
            swAgingFile.Write(drBarefootAging("ClientID") & "-" & drBarefootAging("AccountNumber") & ";")   ' Customer Name
            swAgingFile.Write(";")                                                    ' Division (Brand)
            ' Decimal Math.Round uses round-half-to-even, so 10.125 becomes 10.12 and 10.135
            ' becomes 10.14. "F" then prints with the current culture's decimal separator.
            swAgingFile.Write(Math.Round(Convert.ToDecimal(drBarefootAging("Period0")), 2).ToString("F") & ";")      ' Cur
            swAgingFile.Write(Math.Round(Convert.ToDecimal(drBarefootAging("Period1")), 2).ToString("F") & ";")      ' 1-30
            swAgingFile.Write(Math.Round(Convert.ToDecimal(drBarefootAging("Period2")), 2).ToString("F") & ";")      ' 31-60
            swAgingFile.Write(Math.Round(Convert.ToDecimal(drBarefootAging("Period3")), 2).ToString("F") & ";")      ' 61-90
            swAgingFile.Write(Math.Round(Convert.ToDecimal(drBarefootAging("Period4")), 2).ToString("F") & ";")      ' 91-120
            swAgingFile.Write(Math.Round(Convert.ToDecimal(drBarefootAging("Period5")), 2).ToString("F") & ";")      ' >121
            swAgingFile.Write("USD" & vbCrLf)      ' Currency
        Next
        Catch
            swAgingFile.Close()
            System.IO.File.Delete(agingFile)
            Throw
        End Try

        ' Closing flushes the buffered lines; the upload below reads this file from disk.
        swAgingFile.Close()
        swAgingFile = Nothing

        ' create invoice file
        Me.LogMessage("Create invoice file")

        ' All other parameters from the aging call are kept, so the invoice rows use the same
        ' as-of date and filters; only the grouping changes to invoice level.
        d.RemoveParameters("@GroupBy")
        d.AddParameter("@GroupBy", 0)
        Me.LogMessage("Calling spBarefootInvoiceAging")
        dtBarefootAging = d.ExecuteDataTable("spBarefootInvoiceAging")

        ' Rows must carry ClientID, AccountNumber, ClientName, InvoiceNumber, InvoiceDate, DueDate
        ' and OpenAmount.
        Dim swInvoiceFile As New System.IO.StreamWriter(invoiceFile, False)
        swInvoiceFile.Write("HEADER" & ";" & fileTime.ToString("yyyyMMdd") & ";" & fileTime.ToString("HHmm") & vbCrLf)

        ' Each invoice becomes 20 fields. The customer number is ClientID-AccountNumber, the same
        ' form that "02" postback records are later split on at the hyphen.
        For Each drBarefootCustomer As DataRow In dtBarefootAging.Rows
            ' data
            swInvoiceFile.Write(drBarefootCustomer("ClientID") & "-" & drBarefootCustomer("AccountNumber") & ";")  ' Customer Number
            swInvoiceFile.Write(drBarefootCustomer("ClientName") & ";")          ' Customer Name
            swInvoiceFile.Write("Barefoot" & ";")                                'Facility
            swInvoiceFile.Write(drBarefootCustomer("ClientID") & ";")            'Customer ID
            swInvoiceFile.Write(drBarefootCustomer("InvoiceNumber") & ";")       'Invoice ID
            ' CDate throws on a DBNull date, which stops the run with the invoice file half
            ' written.
            swInvoiceFile.Write(CDate(drBarefootCustomer("InvoiceDate")).ToString("MM/dd/yyyy") & ";")            'Transaction Date 
            swInvoiceFile.Write(CDate(drBarefootCustomer("DueDate")).ToString("MM/dd/yyyy") & ";")            'Due Date 
            swInvoiceFile.Write(";")                                            'Ship Date
            swInvoiceFile.Write(";")                                             'Ship via
            swInvoiceFile.Write(";")                                             'Warehouse
            swInvoiceFile.Write("Invoice;")                                      'Invoice Type
            swInvoiceFile.Write(";")                                             'Onward Credit Amount
            swInvoiceFile.Write(";")                                             'Pro No,3pl Credit Amount
            swInvoiceFile.Write(";")                                             'Customer PO
            swInvoiceFile.Write(Math.Round(Convert.ToDecimal(drBarefootCustomer("OpenAmount")), 2).ToString("F") & ";")    'Open_Amount
            swInvoiceFile.Write(";")                                             'Ship-to-Address1,Billing
            swInvoiceFile.Write(";")                                             'Ship-to-Address2
            swInvoiceFile.Write(";")                                             'Ship-to-City
            swInvoiceFile.Write(";")                                             'Ship-to-State
            swInvoiceFile.Write("USD")                                           'Currency ,USD
            ' Unlike an aging line, an invoice line ends with a semicolon after the currency.
            swInvoiceFile.Write(";" & vbCrLf)

        Next

        swInvoiceFile.Close()
        swInvoiceFile = Nothing

        ' upload files
        Me.LogMessage("Upload Files")
        ' RemotePath is not set here, so both uploads go to the session's current remote
        ' directory; the remote aging name is dated, so one file per day.
        ftp.LocalFile = agingFile
        ftp.RemoteFile = "BarefootAging" & fileTime.ToString("yyyyMMdd") & ".txt"
        ftp.Upload()

        ftp.LocalFile = invoiceFile
        ' The remote invoice name is fixed, so each upload replaces the previous day's file.
        ftp.RemoteFile = "BarefootOpenInvoice.txt"
        ftp.Upload()
    End Sub

    ''' <summary>
    ''' Two phases: first, move every file in the remote AccountingPostback folder into the local
    ''' PostBack folder; then post each local file in its own transaction and archive it once it is
    ''' committed.
    ''' </summary>
    Private Sub processPostBacks()
        DirInfo.Tables.Add("info")
        DirInfo.Tables("info").Columns.Add("File Name", Type.GetType("System.String"))
        DirInfo.Tables("info").Columns.Add("File Size", Type.GetType("System.Int32"))
        DirInfo.Tables("info").Columns.Add("Modification Time", Type.GetType("System.String"))

        ftp.RemotePath = "/sftpuser/AccountingPostback"
        ' ListDirectory raises OnDirList once per entry, so the "info" table is full before the
        ' loop below reads it.
        ftp.ListDirectory()

        Dim postBack As String = AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "ArcManager\PostBack\"
        ' make folder if not exists 
        If Not System.IO.Directory.Exists(postBack) Then
            System.IO.Directory.CreateDirectory(postBack)
        End If

        ' ListDirectory lists the "." and ".." entries with the files, so those two names are
        ' skipped.
        For Each drInfo As DataRow In DirInfo.Tables("info").Rows
            If drInfo("File Name") <> "." And drInfo("File Name") <> ".." Then
                Try
                    ftp.LocalFile = postBack & drInfo("File Name")
                    ftp.RemoteFile = drInfo("File Name")
                    ' The remote copy is deleted only after Download returns; a failed download
                    ' skips DeleteFile, logs the error, and leaves the remote file for the next
                    ' run.
                    ftp.Download()
                    ftp.DeleteFile(drInfo("File Name"))
                Catch ex As Exception
                    Me.LogMessage("FILE ==> " & drInfo("File Name") & vbCrLf & "ERROR ==> " & ex.Message)
                End Try
            End If
        Next

        ' GetFiles is not recursive, so the archive subfolder is left out, while files left behind
        ' by earlier failed runs are picked up again.
        Dim aryPostBackFiles() As String = System.IO.Directory.GetFiles(postBack)
        For Each sPostbackFiles As String In aryPostBackFiles

            Dim sr As IO.StreamReader = Nothing
            Try
                ' get invoices from file; its checks are posted in one transaction, so a failing line undoes the earlier ones and the
                ' file, left in the folder, is posted whole next run
                sr = New IO.StreamReader(sPostbackFiles)
                ' Everything in one file, including any check created partway through it, is
                ' committed or rolled back together.
                d.BeginTransaction()
                Dim hashHeader As Hashtable = Nothing
                Dim arInvoice As Hashtable = Nothing
                Dim newCheckKey As Long = 0

                ' The first field is the record type: "01" starts a payment, "02" applies it to an
                ' invoice, and "header", "03" and any other value are passed over.
                Do While sr.Peek() >= 0
                    Dim line As String = sr.ReadLine()

                    ' Fields are split on ";" with no quoting, so a semicolon inside a value
                    ' shifts every later field.
                    Dim lineArray As Array = line.Split(";")

                    ' parse line
                    Select Case lineArray(0)
                        Case Is = "header"

                            ' do not process

                        Case Is = "01"
                            ' An "01" record needs at least eight fields: 1 description, 2 bank GL
                            ' account number, 3 received date as MMddyyyy, 4 amount, 5 payment
                            ' type, 6 currency, 7 reference. Fewer fields throw and the whole file
                            ' rolls back.
                            hashHeader = New Hashtable()
                            hashHeader.Add("ReferenceDescription", lineArray(1))
                            hashHeader.Add("BankCode", lineArray(2))
                            hashHeader.Add("DateReceived", lineArray(3))
                            hashHeader.Add("Amount", lineArray(4))
                            hashHeader.Add("PaymentType", lineArray(5))
                            hashHeader.Add("Currency", lineArray(6))
                            hashHeader.Add("Reference", lineArray(7))
                            ' Resetting the key makes the first "02" after each "01" create a new
                            ' check; later "02" lines reuse it.
                            newCheckKey = 0

                        ' An "02" line before any "01" finds hashHeader Nothing, throws on the
                        ' payment-type lookup, and rolls back the file.
                        Case Is = "02"
                            ' this will create a check application
                            If newCheckKey = 0 Then
                                ' create a receipt first
                                ' get customer
                                Dim strSQL As String = "SELECT CompanyKey FROM tCompany (NOLOCK) WHERE UPPER(CustomerID) = UPPER('" & lineArray(1).ToString.Substring(0, lineArray(1).ToString.IndexOf("-")).Replace("'", "''") & "') AND OwnerCompanyKey = " & COMPANY_KEY
                                ' The customer ID is field 1 up to its first hyphen, so "ABC-1002"
                                ' looks up "ABC", compared in upper case. A value with no hyphen
                                ' makes Substring(0, -1) throw; an unknown customer leaves
                                ' drCustomer Nothing and fails at @ClientKey.
                                Dim drCustomer As DataRow = d.ExecuteDataRow(CommandType.Text, strSQL)

                                ' get defaultClass, Bank Account
                                strSQL = "SELECT DefaultClassKey FROM tPreference (NOLOCK) WHERE CompanyKey = " & COMPANY_KEY
                                Dim drPref As DataRow = d.ExecuteDataRow(CommandType.Text, strSQL)

                                strSQL = "SELECT CheckMethodKey FROM tCheckMethod (NOLOCK) WHERE CompanyKey = " & COMPANY_KEY & " AND UPPER(CheckMethod) = '" & hashHeader("PaymentType").ToString.ToUpper.Replace("'", "''") & "'"
                                ' The payment type is matched case-insensitively; no match gives
                                ' Nothing here, which @CheckMethodKey handles with ?.
                                Dim drCheckMLookUp As DataRow = d.ExecuteDataRow(CommandType.Text, strSQL)

                                strSQL = "SELECT GLAccountKey FROM tGLAccount (NOLOCK) WHERE CompanyKey = " & COMPANY_KEY & " AND AccountNumber = '" & hashHeader("BankCode").ToString.Replace("'", "''") & "'"
                                ' The bank code must equal a GL AccountNumber exactly; no row
                                ' leaves drGL Nothing, and reading GLAccountKey from it throws.
                                Dim drGL As DataRow = d.ExecuteDataRow(CommandType.Text, strSQL)

                                ' Characters 1–2 are the month, 3–4 the day and 5–8 the year; they
                                ' are joined with slashes and converted to Date using the current
                                ' culture. A value shorter than eight characters throws.
                                Dim dtDateReceived As Date = hashHeader("DateReceived").substring(0, 2) & "/" & hashHeader("DateReceived").substring(2, 2) & "/" & hashHeader("DateReceived").substring(4, 4)

                                d.RemoveParameters()
                                ' A CheckKey of 0 asks sptCheckUpdate for a new check, whose key
                                ' is then read from ReturnValue.
                                d.AddParameter("@CheckKey", SqlDbType.Int, 16, 0)
                                d.AddParameter("@CheckAmount", SqlDbType.Money, 16, u.OverrideBlank(hashHeader("Amount"), 0, "", DataType.Number))
                                d.AddParameter("@CheckDate", SqlDbType.SmallDateTime, 16, u.DBDateValue(dtDateReceived))
                                d.AddParameter("@PostingDate", SqlDbType.SmallDateTime, 16, u.DBDateValue(dtDateReceived))
                                d.AddParameter("@ReferenceNumber", SqlDbType.VarChar, 100, u.DBValue(hashHeader("Reference")))
                                d.AddParameter("@Description", SqlDbType.VarChar, 500, u.DBValue(hashHeader("ReferenceDescription")))
                                d.AddParameter("@CashAccountKey", SqlDbType.Int, 16, u.OverrideBlank(drGL("GLAccountKey"), -1, ""))   'SELECT GLAccountKey FROM tGLAccount (NOLOCK) WHERE AccountNumber = '@CashAccount' AND CompanyKey = @CompanyKey
                                d.AddParameter("@ClassKey", SqlDbType.Int, 16, u.DBValue(drPref("DefaultClassKey"), 0))   'SELECT DefaultClassKey FROM tPreference WHERE CompanyKey = @CompanyKey
                                d.AddParameter("@PrepayAccountKey", SqlDbType.Int, 16, DBNull.Value)
                                d.AddParameter("@DepositID", SqlDbType.VarChar, 50, u.DBDateValue(dtDateReceived.ToShortDateString))
                                ' With no matching check method row, ?. yields Nothing and
                                ' DEFAULT_CHECKMETHODKEY is passed as the fallback.
                                d.AddParameter("@CheckMethodKey", SqlDbType.Int, 16, u.OverrideBlank(drCheckMLookUp?("CheckMethodKey"), DEFAULT_CHECKMETHODKEY, ""))     'SELECT CheckMethodKey FROM tCheckMethod WHERE CompanyKey = @CompanyKey AND UPPER(CheckMethod) = UPPER(PaymentType)
                                d.AddParameter("@GLCompanyKey", SqlDbType.Int, 16, DBNull.Value)
                                d.AddParameter("@ClientKey", SqlDbType.Int, 16, u.DBValue(drCustomer("CompanyKey")))
                                d.ExecNonQuery("sptCheckUpdate")
                                ' If this is 0, the next "02" tries again to create the check. If
                                ' it is negative, neither branch runs, so every "02" until the
                                ' next "01" is skipped.
                                newCheckKey = d.ReturnValue
                            End If

                            ' create check application
                            If newCheckKey > 0 Then
                                ' get invoiceKey
                                Dim strSQL As String = "SELECT * FROM tInvoice (NOLOCK) WHERE InvoiceNumber = '" & lineArray(3).ToString.Replace("'", "''") & "' AND CompanyKey = " & COMPANY_KEY
                                ' The invoice number is field 3 and the applied amount is field 4;
                                ' an unknown invoice leaves drInvoice Nothing, which throws and
                                ' rolls back the file.
                                d.RemoveParameters()
                                Dim drInvoice As DataRow = d.ExecuteDataRow(CommandType.Text, strSQL)

                                d.RemoveParameters()
                                d.AddParameter("@CheckKey", SqlDbType.Int, 16, newCheckKey)
                                d.AddParameter("@InvoiceKey", SqlDbType.Int, 16, u.DBValue(drInvoice("InvoiceKey")))
                                ' The invoice's AR account is passed unchanged as the sales
                                ' account for the application.
                                d.AddParameter("@SalesAccountKey", SqlDbType.Int, 16, drInvoice("ARAccountKey"))
                                d.AddParameter("@OfficeKey", SqlDbType.Int, 16, u.DBValue(drInvoice("OfficeKey"), 0))
                                d.AddParameter("@DepartmentKey", SqlDbType.Int, 16, 0)
                                d.AddParameter("@ClassKey", SqlDbType.Int, 16, u.DBValue(drInvoice("ClassKey"), 0))
                                d.AddParameter("@Description", SqlDbType.VarChar, 500, "")
                                ' Each "02" applies only its own field-4 amount; the check total
                                ' comes from the "01" amount.
                                d.AddParameter("@Amount", SqlDbType.Money, 16, u.OverrideBlank(lineArray(4), 0, "", DataType.Number))
                                d.AddParameter("@Prepay", SqlDbType.TinyInt, 1, 0)
                                d.AddParameter("@SalesTaxKey", SqlDbType.Int, 16, 0)
                                d.AddParameter("@NoOverApplyCheck", SqlDbType.TinyInt, 0)
                                d.AddParameter("@TargetGLCompanyKey", SqlDbType.Int, 16, 0)
                                d.ExecNonQuery("sptCheckApplUpdate")
                            End If

                        Case Is = "03"
                            ' do not process

                    End Select
                Loop
                ' The reader is closed before the commit and before the move, so the file is no
                ' longer held open when File.Move runs.
                sr.Close()
                ' Committed only after every line has been handled, so a file is posted whole or
                ' not at all.
                d.CommitTransaction()

                ' move out of postback folder
                Dim archive As String = AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "ArcManager\PostBack\archive\"
                ' make folder if not exists 
                If Not System.IO.Directory.Exists(archive) Then
                    System.IO.Directory.CreateDirectory(archive)
                End If

                ' File.Move fails if the target exists, so a file whose name is already archived
                ' gets a ticks prefix instead of replacing the earlier one.
                If Not System.IO.File.Exists(archive & u.FileName(sPostbackFiles)) Then
                    Try
                        System.IO.File.Move(sPostbackFiles, archive & u.FileName(sPostbackFiles))
                    Catch ex As Exception
                        Me.LogMessage("FILENAME: " & archive & u.FileName(sPostbackFiles) & vbCrLf & "ARCHIVE: " & ex.Message)
                    End Try
                Else
                    ' For example, a second "pay.txt" is stored as "<ticks>_pay.txt" beside the
                    ' first.
                    System.IO.File.Move(sPostbackFiles, archive & Now.Ticks.ToString & "_" & u.FileName(sPostbackFiles))
                End If

            Catch ex As Exception
                If sr IsNot Nothing Then sr.Close()
                d.RollbackTransaction()
                Me.LogMessage("ERROR: " & ex.Message)
            End Try

        Next
        ' One close after all files; every transaction above has been committed or rolled back by
        ' then.
        d.CloseConnection()
    End Sub

    ''' <summary>
    ''' Called on every run during hour 23. The dated aging file is moved at most once, under its
    ''' own name; the invoice file is renamed with a fresh tick count on each move so that earlier
    ''' archives are never replaced.
    ''' </summary>
    Private Sub archiveDailyFiles()
        ' move into daily archive folder
        Dim archive As String = AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "ArcManager\Daily\archive\"
        ' make folder if not exists 
        If Not System.IO.Directory.Exists(archive) Then
            System.IO.Directory.CreateDirectory(archive)
        End If

        ' current aging file
        If Not System.IO.File.Exists(archive & u.FileName(agingFile)) Then
            ' If today's aging file is already archived, it is left in the daily folder rather
            ' than overwriting the archive.
            Try
                If System.IO.File.Exists(agingFile) Then
                    System.IO.File.Move(agingFile, archive & u.FileName(agingFile))
                End If
            Catch ex As Exception
                Me.LogMessage("FILENAME: " & archive & u.FileName(agingFile) & vbCrLf & "ARCHIVE: " & ex.Message)
            End Try
        End If

        ' current invoice
        Dim iTicks As String = Now.Ticks.ToString
        ' The tick count is inserted before ".txt", so the fixed invoice name becomes a distinct
        ' name in the archive each time.
        If Not System.IO.File.Exists(archive & u.FileName(invoiceFile).Replace(".txt", iTicks & ".txt")) Then
            Try
                If System.IO.File.Exists(invoiceFile) Then
                    System.IO.File.Move(invoiceFile, archive & u.FileName(invoiceFile).Replace(".txt", iTicks & ".txt"))
                End If
            Catch ex As Exception
                Me.LogMessage("FILENAME: " & archive & u.FileName(invoiceFile).Replace(".txt", iTicks & ".txt") & vbCrLf & "ARCHIVE: " & ex.Message)
            End Try
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Reads ArcManagerConfig.xml from the application folder and finds the SiteSetting whose
    ''' SiteID equals obSettings.SiteID. It returns True only when that setting's ArcManager text
    ''' matches COMPANY_KEY; in that case it also loads the process type and SFTP fields. A missing
    ''' file, site or node returns False.
    ''' </summary>
    Private Function ValidConfig(ByVal obSettings As Config) As Boolean
        Dim sr As System.IO.StreamReader
        Dim xmlAIA As New XmlDocument
        Dim file As String
        Dim str As String

        ' Resolved against the application base directory, the same root as the daily, postback
        ' and log folders.
        file = AppDomain.CurrentDomain.BaseDirectory.ToString & "ArcManagerConfig.xml"

        Dim info As New System.IO.FileInfo(file)
        If (info.Exists) Then
            sr = New System.IO.StreamReader(file)
            str = sr.ReadToEnd()
            sr.Close()

            If Not str Is Nothing Then
                xmlAIA = New System.Xml.XmlDocument
                xmlAIA.LoadXml(str)

                Dim xmlNamespace As New XmlNamespaceManager(xmlAIA.NameTable)
                xmlNamespace.AddNamespace("s", "http://tempuri.org/Data.xsd") 'Register prefix and namespace-uri.

                ' Every query goes through the "s" prefix, because the config elements live in the
                ' namespace registered above.
                If Not xmlAIA.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:ArcManager", xmlNamespace) Is Nothing Then
                    arcManager = xmlAIA.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:ArcManager", xmlNamespace).InnerText
                    ' CStr gives the constant's plain decimal digits, so the node text must match
                    ' them exactly, with no spaces or other characters.
                    If arcManager = CStr(COMPANY_KEY) Then
                        If Not xmlAIA.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:ArcManagerProcess", xmlNamespace) Is Nothing Then
                            processType = xmlAIA.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:ArcManagerProcess", xmlNamespace).InnerText
                        End If
                        ' ?. leaves a field Nothing when its node is absent; with no host key, a
                        ' non-empty server key never matches and logon is refused.
                        msSftpUser = xmlAIA.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:ArcManagerSftpUser", xmlNamespace)?.InnerText
                        msSftpPassword = xmlAIA.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:ArcManagerSftpPassword", xmlNamespace)?.InnerText
                        msSftpHostKey = xmlAIA.SelectSingleNode("s:Data/s:SiteSetting[s:SiteID='" & obSettings.SiteID & "']/s:ArcManagerSftpHostKey", xmlNamespace)?.InnerText
                        Return True
                    End If
                End If

                sr.Close()
            End If
        End If

        Return False
    End Function

#Region "FtpProcessFile"
    ''' <summary>
    ''' Adds one row per remote entry to the "info" table; processPostBacks reads only the name
    ''' column.
    ''' </summary>
    Private Sub Sftp1_OnDirList(ByVal sender As Object, ByVal e As nsoftware.IPWorksSSH.SftpDirListEventArgs) Handles ftp.OnDirList
        Dim dr As DataRow
        dr = DirInfo.Tables("info").NewRow()
        dr("File Name") = e.FileName
        dr("File Size") = e.FileSize
        dr("Modification Time") = e.FileTime
        DirInfo.Tables("info").Rows.Add(dr)
    End Sub

    ''' <summary>
    ''' The raw key bytes are base64-encoded and compared as a case-sensitive string with the
    ''' configured value, so the config must hold the key in the same base64 form.
    ''' </summary>
    Private Sub Sftp1_OnSSHServerAuthentication(ByVal sender As Object, ByVal e As nsoftware.IPWorksSSH.SftpSSHServerAuthenticationEventArgs) Handles ftp.OnSSHServerAuthentication
        ' Only the server that shows the host key set for the site is trusted.
        e.Accept = (Convert.ToBase64String(e.HostKeyB) = msSftpHostKey)
    End Sub
#End Region

#Region "Logging"

    ''' <summary>
    ''' Appends one timestamped entry to this instance's log file, creating the Logs folder first;
    ''' every error is swallowed, so logging can never stop processing.
    ''' </summary>
    Private Sub LogMessage(ByVal ms As String)
        Try
            ' CreateDirectory does nothing when the folder already exists, so calling it again on
            ' each message is harmless.
            If Not System.IO.File.Exists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "ArcManager\Logs") Then
                IO.Directory.CreateDirectory(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "ArcManager\Logs")
            End If
            ms = "TIMESTAMP: " & Now.ToString & vbCrLf & u.OverrideBlank(ms) & vbCrLf
            ' True appends, so each message in a run is added to the same per-instance file.
            Dim bw As New System.IO.StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "ArcManager\Logs\log_" & timestamp & ".txt", True)
            bw.WriteLine(ms)
            bw.Close()
            bw = Nothing

        Catch ex As Exception
        End Try

    End Sub

#End Region

End Class
