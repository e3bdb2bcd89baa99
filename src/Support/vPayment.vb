' Checks card transactions for vouchers through a remote payment service and posts the vouchers
' that have a charge. process gets the voucher list from sptGLAccountGetVPaymentList and calls
' callService for each row. callService builds an encrypted query, logs it before the HTTP
' request, and logs the response afterwards under the same GUID before parsing the JSON into a
' vPaymentResponse. When the amount is not zero, post sets the voucher's posting date, runs
' spGLPostVoucher and records an event. All steps share one DAL instance, so each one clears the
' parameters before adding its own.
Imports System.Web
Imports WelneLio.Framework
Imports WelneLio.Framework.Converters
Imports WelneLio.Framework.HTTPService
Imports WelneLio.Framework.HTTPService.HTTPMethod

Namespace Support
Public Class vPayment
    Private d As DAL
    Private u As New Utilities

    Private localHost As Boolean = False

    Public Sub New(sConn As String)
        d = New DAL(sConn)
    End Sub

    ''' <summary>
    ''' With localHost set, callService sends its request to the local endpoint.
    ''' </summary>
    Public Sub process(Optional localHost As Boolean = False)
        Me.localHost = localHost

        Me.logError("Beginning vPayment process")
        Try
            Dim v As DataView
            d.RemoveParameters()
            v = d.ExecuteDataView("sptGLAccountGetVPaymentList")
            If d.Populated Then
                Me.logError("vPayment voucher count: " & v.Count.ToString)

                For Each row As DataRowView In v
                    ' Null keys become 0 here and are still passed on.
                    Dim voucherKey As Long = u.OverrideNull(row.Item("VoucherKey"), CLng(0))
                    Dim companyKey As Long = u.OverrideNull(row.Item("CompanyKey"), CLng(0))

                    Me.logError("CompanyKey: " & companyKey.ToString & ", VoucherKey: " & voucherKey.ToString)

                    ' CardPoolID and SenderID are stored encrypted and are decrypted before the
                    ' call, while the card number is passed as stored.
                    Dim response As vPaymentResponse = Me.callService(u.Decrypt(u.OverrideNull(row.Item("CardPoolID")), True, False),
                                                      u.Decrypt(u.OverrideNull(row.Item("SenderID")), True, False),
                                                      u.OverrideNull(row.Item("CCNumber")),
                                                      companyKey)

                    ' The error is forced into the log, and the voucher is not posted.
                    If response.hasError Then
                        logError(response.errorMessage, True)
                    Else
                        Me.logError("......Transaction Amount: " & response.transactionAmount.ToString)
                        ' A zero amount means there is nothing to post, so the voucher is skipped.
                        If response.transactionAmount <> 0 Then
                            Me.logError("......Posting")
                            If Not post(voucherKey, companyKey, u.OverrideNull(row.Item("InvoiceNumber")), u.OverrideNull(row.Item("VendorID"))) Then
                                Me.logError("Error posting VoucherKey: " & voucherKey)
                            End If
                        End If
                    End If
                Next
            Else
                Me.logError("No vPayment vouchers found")
            End If
        Catch ex As Exception
            Me.logError("Error during vPayment Process: " & ex.Message, True)
        End Try

        Me.logError("vPayment Process Complete")
    End Sub

    Private Function post(voucherKey As Long, companyKey As Long, invoiceNumber As String, vendorID As String) As Boolean
        Dim fX As New Functions(d)
        d.RemoveParameters()
        ' The posting date is set to today's short date string before the posting procedure runs,
        ' and it is outside the Try below, so it stays even when posting then fails.
        d.ExecNonQuery(CommandType.Text, "Update tVoucher Set PostingDate = '" & Now.ToShortDateString & "' Where VoucherKey = " & voucherKey)
        Try
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey, 0, 0)
            d.AddParameter("@VoucherKey", voucherKey, 0, 0)
            d.ExecNonQuery("spGLPostVoucher")
            ' A negative return value from spGLPostVoucher counts as a failed posting.
            If d.ReturnValue < 0 Then
                Me.logError("......Error posting. ReturnValue: " & d.ReturnValue.ToString, True)
                Return False
            Else
                Me.logError("......Posting complete")

                ' The event is logged only after a successful posting, and it uses the invoice
                ' number in its text.
                fX.LogEvent(0, companyKey, "Credit Card Charge", voucherKey, "Posted", 0, "Credit Card Charge " & invoiceNumber & " was posted.", invoiceNumber, vendorID)
            End If
        Catch ex As Exception
            Me.logError("Error posting: " & ex.Message, True)
            Return False
        End Try
        Return True
    End Function

    Private Function callService(cardPoolID As String, senderID As String, accountNumber As String, companyKey As Long) As vPaymentResponse
        Try
            ' The query is a list of name=value pairs separated by pipes, which the service reads
            ' as its method and its arguments.
            Dim qs As String = "m=TransSummary|CardPoolID=" & cardPoolID & "|SenderID=" & senderID & "|AccountNumber=" & accountNumber
            Dim dt As DateTime = Now().ToUniversalTime
            ' The a value is the UTC year, month, day, hour and minute joined through padZero,
            ' then an x, then the encrypted CardPoolID.
            qs = qs & "|a=" & dt.Year.ToString & u.padZero(dt.Month) & u.padZero(dt.Day) & u.padZero(dt.Hour) & u.padZero(dt.Minute) & "x" & u.Encrypt(cardPoolID, True, True)

            ' The whole pipe string is encrypted and then URL-encoded, so it travels as the single
            ' QS parameter.
            Dim query As String = u.Encrypt(qs, True, True)
            Dim qsEsc As String = HttpUtility.UrlEncode(query)

            Dim url As String
            If Me.localHost Then
                url = "http://localhost/vPayment/default.aspx"
            Else
                url = "http://vpayment.example/default.aspx"
            End If
            url &= "?QS=" & qsEsc

            d.RemoveParameters()
            d.AddParameter("@UserKey", 0, 0, 0)
            d.AddParameter("@CompanyKey", companyKey, 0, 0)
            d.AddParameter("@Method", "TransSummary", 0, 0)
            d.AddParameter("@QS", query, 0, 0)
            ' The insert procedure returns the new log row's key through this output parameter,
            ' which is read just below.
            d.AddParameter("@VPaymentLogKey", SqlDbType.UniqueIdentifier, ParameterDirection.Output)
            d.ExecNonQuery("sptVPaymentLogInsert")

            ' If the key comes back blank, constructing the Guid throws, and the Catch turns this
            ' into an error response.
            Dim vPaymentLogKey As New Guid(u.OverrideBlank(d.GetParameterValue("@VPaymentLogKey")))

            Dim results As String = HTTPService.Send(url, "", HTTP_GET, "", "", False, "", "", False, True, True, True)

            d.RemoveParameters()
            ' Reusing the same key attaches the raw response to the request row logged before the
            ' call.
            d.AddParameter("@VPaymentLogKey", SqlDbType.UniqueIdentifier, vPaymentLogKey)
            d.AddParameter("@Response", results, 0, 0)
            d.ExecNonQuery("sptVPaymentLogUpdateResponse")

            Dim s As New WJsonSerializer
            Return New vPaymentResponse(s.DeserializeObject(results))
        Catch ex As Exception
            Me.logError("Error posting to vPayment server: " & ex.Message, True)
            ' Any exception becomes an error-message response, so process logs it and moves on
            ' instead of posting.
            Return New vPaymentResponse("Error processing vPayment")
        End Try
    End Function

    Private Sub logError(sMessage As String, Optional ForceWrite As Boolean = False)
        Try
            ' Writes to vPayment.txt when the AllLogging.txt marker exists or ForceWrite is set,
            ' and ignores any logging error.
            If u.FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Or ForceWrite Then
                Dim writer As New System.IO.StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "vPayment.txt", True)
                writer.WriteLine(sMessage)
                writer.Close()
                writer = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' hasError is true whenever errorMessage is not empty, so either constructor can mark failure
    ''' just by setting the message.
    ''' </summary>
    Public Class vPaymentResponse
        Public transactionAmount As Double = 0
        Public transactionDate As DateTime
        Public errorMessage As String = ""

        Public ReadOnly Property hasError As Boolean
            Get
                Return errorMessage.Length > 0
            End Get
        End Property

        Public Sub New(resp As com.TheSilentGroup.Fluorine.ASObject)
            Dim u As New Utilities
            ' When the service sets hasError, only its message is read, and the amount stays 0.
            If u.OverrideBlank(resp("hasError"), False, "") Then
                errorMessage = u.OverrideBlank(resp("errorMessage"))
            Else
                ' A blank amount leaves the default of 0, which process treats as nothing to post.
                If u.OverrideBlank(resp("transactionAmount")).Length > 0 Then
                    transactionAmount = u.OverrideBlank(resp("transactionAmount"), CDbl(0), "", 2)
                End If

                ' transactionDate is assigned only when the value parses as a date, otherwise it
                ' keeps its default.
                If IsDate(resp("transactionDate")) Then
                    transactionDate = resp("transactionDate")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Used for failures on this side, when no service response could be parsed.
        ''' </summary>
        Public Sub New(errorMessage As String)
            Me.errorMessage = errorMessage
        End Sub
    End Class
End Class
End Namespace
