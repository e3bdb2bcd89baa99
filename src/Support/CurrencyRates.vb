' Fetches daily currency exchange rates from a remote feed and stores them. GetRatesFromAdminSite
' computes one effective date for the run and reads the currency pairs to update. It then asks
' GetRateFromFeed for each pair, with retries, and writes every rate obtained back through a
' stored procedure. GetRateFromFeed returns -1 as a failure sentinel, which the caller uses both
' to retry and to skip a pair.
Namespace Support
Public Class CurrencyRates
	Private d As DAL
    Private u As New Utilities
	Private loggingActive As Boolean = False
	Private tzs As Hashtable

	Public Sub New(sConn As String, TMSettings As Config, tzs As Hashtable)
        d = New DAL(sConn)
        loggingActive = TMSettings.loggingActive
		Me.tzs = tzs
	End Sub

    ''' <summary>
    ''' Leaves d and tzs unset, so GetRatesFromAdminSite needs the three-argument constructor.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub GetRatesFromAdminSite()
        Try
            ' Computed once, so every pair in the run is stored with the same UTC effective date.
            Dim effectiveDate As DateTime = getCommonEffectiveDate(DateTime.Today)
            d.RemoveParameters()
            Dim dv As DataView = d.ExecuteDataView(CommandType.StoredProcedure, "sptCurrencyRateDailyTaskGetList")
            LogMessage("GetRatesFromAdminSite...Starting to process " & dv.Count.ToString & " records")
            For Each drv As DataRowView In dv
                Dim fromCurrencyID As String = u.OverrideNull(drv("FromCurrencyID"), "")
                Dim toCurrencyID As String = u.OverrideNull(drv("ToCurrencyID"), "")
                Dim exchangeRate As Double

                ' Up to four attempts. A -1 result waits one second before the next try. An
                ' exception on the first three attempts retries at once; on the fourth it is
                ' rethrown to the outer Catch, which logs it and abandons all remaining pairs.
                For i As Integer = 0 To 3
                    Try
                        exchangeRate = GetRateFromFeed(fromCurrencyID, toCurrencyID)
                        If exchangeRate = -1 Then
                            Threading.Thread.Sleep(1000)
                        Else
                            Exit For
                        End If
                    Catch ex As Exception
                        If i = 3 Then
                            Throw ex
                        End If
                    End Try
                Next

                ' If the value is still -1 after four attempts, no update is written for this
                ' pair.
                If exchangeRate <> -1 Then
                    'Record what was actually grabbed from the feed and set as the next effective date to grab and post
                    d.RemoveParameters()
                    d.AddParameter("@FromCurrencyID", SqlDbType.VarChar, 10, fromCurrencyID, 0, 0)
                    d.AddParameter("@ToCurrencyID", SqlDbType.VarChar, 10, toCurrencyID, 0, 0)
                    d.AddParameter("@ExchangeRate", SqlDbType.Decimal, 16, exchangeRate, 24, 7)
                    d.AddParameter("@EffectiveDate", SqlDbType.DateTime, 8, effectiveDate, 0, 0)
                    d.ExecNonQuery(CommandType.StoredProcedure, "sptCurrencyRateDailyTaskUpdate")
                End If
            Next
            LogMessage("GetRatesFromAdminSite...Completed")
        Catch ex As Exception
            LogMessage(ex.Message)
            LogMessage(ex.StackTrace)
        End Try
    End Sub

	''' <summary>
	''' Builds FromCurrency, ToCurrency and EffectiveDate (today's local date in short format) into
	''' a query string and encrypts it with EncryptQS. It appends the result to the feed address and
	''' posts with a 180000 ms (three minute) timeout. Transport errors are logged through Utilities
	''' rather than this class's own file, and -1 is returned.
	''' </summary>
	Private Function GetRateFromFeed(ByVal fromCurrencyID As String, ByVal toCurrencyID As String) As Double
		Dim effectiveDate As Date = Today()
		Dim oText As String
		Dim swText As String
		Dim sec As String
		Dim StrURLRequest As String
        Dim result As Double

        oText = "FromCurrency=" & fromCurrencyID
		oText = oText & "&ToCurrency=" & toCurrencyID
		oText = oText & "&EffectiveDate=" & effectiveDate.ToShortDateString

        StrURLRequest = "https://admin.evrebex.example/services/ExchangeRates.aspx"

		sec = u.EncryptQS(oText)

		StrURLRequest = StrURLRequest & "?" & sec


        swText = ""
        Try
            swText = u.httpPostXML(StrURLRequest, "", 180000, "POST", "application/x-www-form-urlencoded|application/xml", Nothing)
        Catch ex As Exception
            u.LogMessage(ex.Message, False, False)
            Return -1 'sentinel value
        End Try

        ' Only the text before the first '|' is read, and within it the piece after the first '*'
        ' is the rate; for example 'A*1.25|B*2' gives 1.25. The implicit conversion to Double
        ' follows the current culture and throws on non-numeric text, which the caller's retry
        ' loop catches.
        Dim ExchangeRateParts As Array
        ExchangeRateParts = swText.Split("|")
        If ExchangeRateParts.Length = 0 Then
            LogMessage("GetRateFromFeed" & swText, True)
            Return -1 'sentinel value
        Else
            Dim RateParts As Array
            RateParts = ExchangeRateParts(0).Split("*")

            If RateParts.Length < 2 Then
                LogMessage("GetRateFromFeed" & swText, True)
                Return -1 'sentinel value
            Else
                Dim rate As Double = RateParts(1)
                result = rate
            End If
        End If

        Return result
    End Function

	''' <summary>
	''' Sets the date's time to 12:00, or 13:00 when the key equals 290, then converts it to UTC
	''' with Functions.ToUTCTime and the time-zone table. The key is fixed at 35, so the 12:00
	''' branch is the one taken.
	''' </summary>
	Private Function getCommonEffectiveDate(effectiveDate As DateTime) As DateTime
		Dim CompanyKey As Long = 35
		Dim f As New Functions
		If CompanyKey <> 290 Then
			effectiveDate = New DateTime(effectiveDate.Year, effectiveDate.Month, effectiveDate.Day, 12, 0, 0)
		Else
			effectiveDate = New DateTime(effectiveDate.Year, effectiveDate.Month, effectiveDate.Day, 13, 0, 0)
		End If
		effectiveDate = f.ToUTCTime(effectiveDate, CompanyKey, tzs)
		Return effectiveDate
	End Function

	''' <summary>
	''' Writes to MessagesDailyTasks.txt when AllLogging.txt exists, ForceWrite is set or logging is
	''' active. Write errors are swallowed.
	''' </summary>
	Public Sub LogMessage(sMessage As String, Optional ForceWrite As Boolean = False)
		Try
			If u.fileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") _
				 Or ForceWrite Or loggingActive Then
				Dim objWriter As New System.IO.StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesDailyTasks.txt", True)
				objWriter.WriteLine(sMessage)
				objWriter.Close()
				objWriter = Nothing
			End If
		Catch ex As Exception
		End Try
	End Sub

End Class
End Namespace
