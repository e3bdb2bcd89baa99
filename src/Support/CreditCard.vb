Imports WelneLio.Support.Common

Namespace Support
	''' <summary>
	''' Downloads credit card transactions for unlocked companies, by OFX statement for GL accounts
	''' holding stored credentials or through PlaidConnect for linked items. Per-account context
	''' (company, GL account, charged-by user, GL company, institution) lives in fields set in each
	''' loop pass and read afterwards by UpdateCCEntry and CreateErrorEmail, so those calls must
	''' come after the fields are set. Only TestConnection is usable after the parameterless
	''' constructor, which leaves the connection, data layer and settings unset.
	''' </summary>
	Public Class CreditCard
		Dim d As DAL
		Dim u As New Utilities
		Public SMTPServer As String = ""
		Public SMTPUserID As String = ""
		Public SMTPPassword As String = ""
		Public SMTPAuthMethod As String = ""
		Public SMTPPort As Integer = 25
		Public SMTPSSL As Short = 0

		''' <summary>
		''' Holds the latest GetCCStatements download; UpdateCCEntry reads its transactions and card
		''' number.
		''' </summary>
		Private cc As nsoftware.InEBank.Ccstatement

		''' <summary>
		''' Account context overwritten on every loop pass of the two download methods.
		''' </summary>
		Private mlCompanyKey As Long
		Private mlFIID As Long
		Private mlGLAccountKey As Long
		''' <summary>
		''' Institution label passed into error emails; GetCCStatements clears it so its errors
		''' carry no Plaid label.
		''' </summary>
		Private mlPlaidInstitution As String = ""
		Private mlChargedByKey As Long
		Private mlGLCompanyKey As Long

		Private msConn As String
		Private s As CompanySettings
		Private nonSSOPrefix As String = ""
		Private TMSettings As Config


		Public Sub New(sConn As String, ByRef oCompanySettings As CompanySettings, TMSettings As Config)
			msConn = sConn
			d = New DAL(msConn)
			s = oCompanySettings
			Me.TMSettings = TMSettings
			nonSSOPrefix = TMSettings.NonSSOPrefix
		End Sub
		Public Sub New()
		End Sub
		''' <summary>
		''' Checks the entry fields, then requests an OFX statement for today as a credential test.
		''' Returns the transaction count as text on success, an empty string when a field is
		''' missing (hResult is never returned), or the exception message on failure, so callers
		''' tell them apart only by content.
		''' </summary>
		Public Function TestConnection(entry As Hashtable) As String
			Dim bError As Boolean = False
			Dim hResult As New Hashtable
			Dim sCCNumber As String = u.OverrideNull(entry.Item("CreditCardNumber"))
			Dim sCCLogin As String = u.OverrideNull(entry.Item("CreditCardLogin"))
			Dim sCCPassword As String = u.OverrideNull(entry.Item("CreditCardPassword"))
			Try
				' Each check overwrites the same Error entry, so with several fields missing the
				' last failed check's message is kept; the card number is not checked.
				If u.OverrideNull(entry.Item("FIOrg")).Length = 0 Then
					hResult.Item("Error") = "Invalid the Financial Institution."
					bError = True
				End If
				If sCCLogin.Length = 0 Then
					hResult.Item("Error") = "Missing the Credit Card Login."
					bError = True
				End If
				If sCCPassword.Length = 0 Then
					hResult.Item("Error") = "Missing the Credit Card Password."
					bError = True
				End If
				If Not bError Then
					Dim stmt As New nsoftware.InEBank.Ccstatement
					stmt.RuntimeLicense = "YOUR_INEBANK_RUNTIME_LICENSE"
					stmt.OFXAppId = "QWIN"
					stmt.OFXAppVersion = "1800"
					stmt.FIUrl = u.OverrideNull(entry.Item("FIUrl"))
					stmt.FIId = u.OverrideNull(entry.Item("FIID"))
					stmt.FIOrganization = u.OverrideNull(entry.Item("FIOrg"))
					stmt.CardNumber = sCCNumber
					stmt.OFXUser = sCCLogin
					stmt.OFXPassword = sCCPassword
					' Start and end are both today, so a count of 0 is still a success result.
					stmt.StartDate = CStr(Date.Today)
					stmt.EndDate = CStr(Date.Today)
					stmt.GetStatement()
					TestConnection = stmt.Transactions.Count.ToString
				Else
					TestConnection = ""
				End If
			Catch ex As Exception
				TestConnection = ex.Message
			End Try
		End Function
		''' <summary>
		''' For each Plaid item with an access token in an unlocked company, decrypts the token and
		''' asks PlaidConnect to download card transactions. An error response sets the GL account
		''' key from the response before CreateErrorEmail, so that account's users are targeted; an
		''' exception leaves the key at 0 and company administrators get the email. Each item has
		''' its own Try so one failure does not stop the others.
		''' </summary>
		Public Sub GetCCStatementsPlaid()
			'Get ONLINE VIEW credit card transactions and add to queue
			Dim sSQLcc As String = "SELECT pi.Institution + ' (Plaid Item ' + Convert(VARCHAR(20),pi.PlaidItemKey) +')' AS Institution, pi.PlaidItemKey, pi.AccessToken, c.CompanyKey "
			sSQLcc &= "FROM tCompany c (NOLOCK) "
			sSQLcc &= "JOIN tPlaidItem pi (NOLOCK) ON pi.CompanyKey = c.CompanyKey "
			sSQLcc &= "AND LEN(ISNULL(pi.AccessToken,'')) > 0 "
			sSQLcc &= "AND c.Locked = 0 "
			sSQLcc &= "ORDER BY pi.CompanyKey, pi.PlaidItemKey"
			LogError(sSQLcc)

			Try
				Dim drwView As DataRowView
				d.RemoveParameters()
				Dim dvwcc As DataView = d.ExecuteDataView(CommandType.Text, sSQLcc)
				For Each drwView In dvwcc
					Try
						Dim lPlaidItemKey As Long = u.OverrideNull(drwView("PlaidItemKey"), 0L)
						' The query's length filter keeps null tokens out, so CStr always gets a
						' value here.
						Dim sAccessToken As String = u.Decrypt(CStr(drwView("AccessToken")), True, False)

						mlCompanyKey = u.OverrideNull(drwView("CompanyKey"), 0L)
						' Reset before the download so an error path does not reuse the previous
						' item's account.
						mlGLAccountKey = 0
						mlPlaidInstitution = u.OverrideNull(drwView("Institution"))
						Dim ocPlaidConnect As New PlaidConnect(msConn)
						Dim oPlaidResponse As New PlaidResponse(Nothing)

						oPlaidResponse = ocPlaidConnect.downloadPlaidItemCCTransactions(lPlaidItemKey, sAccessToken, mlCompanyKey)
						If oPlaidResponse.hasError Then
							mlGLAccountKey = oPlaidResponse.glAccountKey
							CreateErrorEmail(oPlaidResponse.errorMessage)
							LogError(vbCrLf & Now.ToString() & " " & oPlaidResponse.errorMessage)
						End If

					Catch ex As Exception
						CreateErrorEmail(ex.Message)
						LogError(vbCrLf & Now.ToString() & ex.Message)
					End Try
				Next
			Catch ex As Exception
				LogError(vbCrLf & Now.ToString() & ex.Message)
			End Try
		End Sub
		''' <summary>
		''' Selects active GL accounts of AccountType 23 in unlocked companies with every OFX field
		''' present and a delivery option of 0 or null. For each one it finds the charged-by user,
		''' downloads the statement with decrypted credentials and stores every transaction;
		''' per-account errors are emailed and logged, and the loop moves on.
		''' </summary>
		Public Sub GetCCStatements()
			Dim sSQLcc As String = "  SELECT gla.* FROM tCompany c (nolock) "
			sSQLcc &= " JOIN tGLAccount gla (nolock) on gla.CompanyKey = c.CompanyKey "
			sSQLcc &= " WHERE(c.Locked = 0) AND gla.AccountType = 23 "
			'this should grab all cards that want delivery option of ONLINE VIEW where transactions come thru the CC Queue tied to a GL Account
			sSQLcc &= " AND gla.CreditCardLogin IS NOT NULL AND gla.CreditCardPassword IS NOT NULL AND gla.CreditCardNumber IS NOT NULL"
			sSQLcc &= " AND gla.FIName IS NOT NULL AND gla.FIID IS NOT NULL AND gla.FIOrg IS NOT NULL AND gla.FIUrl IS NOT NULL"
			sSQLcc &= " AND gla.Active = 1"
			sSQLcc &= " AND isnull(gla.CCDeliveryOption,0) = 0 "
			sSQLcc &= " ORDER BY gla.CompanyKey, gla.AccountNumber"
			LogError(sSQLcc)
			mlPlaidInstitution = ""

			Try
				Dim drwView As DataRowView
				d.RemoveParameters()
				Dim dvwcc As DataView = d.ExecuteDataView(CommandType.Text, sSQLcc)
				For Each drwView In dvwcc
					Try
						mlCompanyKey = u.OverrideNull(drwView("CompanyKey"), 0L)
						mlFIID = CLng(drwView("FIID"))
						mlGLAccountKey = CLng(drwView("GLAccountKey"))

						'Check GL Account User
						sSQLcc = "SELECT glau.*, u.GLCompanyKey FROM tGLAccountUser glau (nolock) INNER JOIN tUser u (nolock) ON glau.UserKey = u.UserKey WHERE glau.GLAccountKey = " & mlGLAccountKey.ToString()
						d.RemoveParameters()
						Dim dvGLAU As DataView = d.ExecuteDataView(CommandType.Text, sSQLcc)
						' Reset each pass so one account's user is not carried into the next.
						mlGLCompanyKey = 0
						mlChargedByKey = 0
						If d.Populated Then
							' A user and GL company are taken only when exactly one user is tied
							' to the account; none or several leave both at 0.
							If dvGLAU.Count = 1 Then
								mlChargedByKey = u.OverrideNull(dvGLAU(0)("UserKey"), 0L)
								mlGLCompanyKey = u.OverrideNull(dvGLAU(0)("GLCompanyKey"), 0L)
							End If
						End If
						' A fresh statement object per account, so UpdateCCEntry sees only this
						' account's transactions.
						cc = New nsoftware.InEBank.Ccstatement
						cc.RuntimeLicense = "YOUR_INEBANK_RUNTIME_LICENSE"
						cc.OFXAppId = "QWIN"
						cc.OFXAppVersion = "1800"
						cc.FIUrl = u.OverrideNull(drwView("FIUrl"))
						cc.FIId = u.OverrideNull(drwView("FIID"))
						cc.FIOrganization = u.OverrideNull(drwView("FIOrg"))
						cc.CardNumber = u.Decrypt(u.OverrideNull(drwView("CreditCardNumber")), True, False)
						cc.OFXUser = u.Decrypt(u.OverrideNull(drwView("CreditCardLogin")), True, False)
						cc.OFXPassword = u.Decrypt(u.OverrideNull(drwView("CreditCardPassword")), True, False)
						LogError("getting statement GLAccountKey:" & mlGLAccountKey & " CompanyKey: " & mlCompanyKey)
						cc.GetStatement()
						UpdateCCEntry()
					Catch ex As Exception
						CreateErrorEmail(ex.Message)
						LogError(vbCrLf & Now.ToString() & ex.Message)
					End Try
				Next
			Catch ex As Exception
				LogError(vbCrLf & Now.ToString() & ex.Message)
			End Try
		End Sub
		''' <summary>
		''' Writes each downloaded transaction through sptCCEntryUpdate with a null CCEntryKey,
		''' using the account fields set by GetCCStatements. Amounts are negated, e.g. a statement
		''' amount of -25.00 is stored as 25.00.
		''' </summary>
		Private Sub UpdateCCEntry()
			Dim i As Integer = 0
			LogError("Tran Count:" & cc.Transactions.Count)
			For i = 0 To cc.Transactions.Count - 1
				d.RemoveParameters()
				d.AddParameter("@CCEntryKey", DBNull.Value, 0, 0)
				d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
				d.AddParameter("@GLAccountKey", mlGLAccountKey, 0, 0)
				d.AddParameter("@ProjectKey", DBNull.Value, 0, 0)
				d.AddParameter("@VendorKey", DBNull.Value, 0, 0)
				d.AddParameter("@ItemKey", DBNull.Value, 0, 0)
				d.AddParameter("@VoucherKey", DBNull.Value, 0, 0)
				d.AddParameter("@TaskKey", DBNull.Value, 0, 0)
				d.AddParameter("@ChargedByKey", mlChargedByKey, 0, 0)
				d.AddParameter("@Amount", (CDbl(cc.Transactions(i).Amount) * -1), 0, 0)
				' The transaction date falls back to the posted date when blank, and the payee
				' falls back to the memo.
				d.AddParameter("@TransactionDate", u.OverrideBlank(cc.Transactions(i).Date, cc.Transactions(i).DatePosted), 0, 0)
				d.AddParameter("@FITID", cc.Transactions(i).FITID, 0, 0)
				d.AddParameter("@PayeeName", u.OverrideBlank(cc.Transactions(i).PayeeName, cc.Transactions(i).Memo), 0, 0)
				d.AddParameter("@Memo", cc.Transactions(i).Memo, 0, 0)
				d.AddParameter("@TransactionPostedDate", cc.Transactions(i).DatePosted, 0, 0)
				' The decrypted card number is encrypted again before storing.
				d.AddParameter("@TransactionAccountID", u.Encrypt(cc.CardNumber, True, False), 0, 0)
				d.AddParameter("@TransactionType", cc.Transactions(i).TypeDescription, 0, 0)
				d.AddParameter("@OfficeKey", DBNull.Value, 0, 0) ' '(Null Value, You Can Implement Office Key if You Have Access to that info)
				d.AddParameter("@GLCompanyKey", mlGLCompanyKey, 0, 0)
				d.AddParameter("@DepartmentKey", DBNull.Value, 0, 0)
				d.AddParameter("@ExpenseAccountKey", DBNull.Value, 0, 0)
				d.ExecNonQuery("sptCCEntryUpdate")
				If d.ReturnValue < 0 Then
					Select Case d.ReturnValue
						Case -1
						Case Else
					End Select
				End If
			Next
		End Sub
		''' <summary>
		''' With a GL account key, recipients are that account's users with an email plus the active
		''' administrators of the account's company, joined by UNION, which drops identical rows;
		''' without one, only active administrators of mlCompanyKey. Each row becomes the email data
		''' with the institution and message added, and mail is sent only when processEmailPage
		''' returns more than 0. Failures are logged, not thrown.
		''' </summary>
		Private Sub CreateErrorEmail(msg As String)
			Try
				Dim sSQL As String
				If mlGLAccountKey > 0 Then
					sSQL = " Select Distinct u.Email as Email, gla.AccountName, gla.AccountNumber, gla.CreditCardNumber, pa.Name, pa.Mask, pa.AccountOwner  "
					sSQL &= " From tGLAccount (nolock) gla "
					sSQL &= " Inner Join tGLAccountUser (nolock) au on au.GLAccountKey = gla.GLAccountKey "
					sSQL &= " Inner Join tUser (nolock) u on u.UserKey = au.UserKey"
					sSQL &= " Left Join tPlaidAccountLink (nolock) pal on pal.GLAccountKey = gla.GLAccountKey"
					sSQL &= " Left Join tPlaidAccount (nolock) pa on pa.PlaidAccountKey = pal.PlaidAccountKey"
					sSQL &= " Where (gla.GLAccountKey = " & mlGLAccountKey & " "
					sSQL &= " And u.Email IS NOT NULL )"
					sSQL &= " UNION "
					sSQL &= " Select Distinct u2.Email as Email, gla.AccountName, gla.AccountNumber, gla.CreditCardNumber, pa.Name, pa.Mask, pa.AccountOwner  "
					sSQL &= " From tGLAccount (nolock) gla "
					sSQL &= " JOIN tUser (nolock) u2 on gla.CompanyKey = u2.CompanyKey "
					sSQL &= " Left Join tPlaidAccountLink (nolock) pal on pal.GLAccountKey = gla.GLAccountKey"
					sSQL &= " Left Join tPlaidAccount (nolock) pa on pa.PlaidAccountKey = pal.PlaidAccountKey"
					sSQL &= " WHERE (gla.GLAccountKey = " & mlGLAccountKey & " and u2.Email Is Not null "
					sSQL &= " and u2.Administrator = 1 and u2.Active = 1) "
				Else
					sSQL = " Select Email as Email From tUser Where CompanyKey = " & mlCompanyKey & " AND Administrator = 1 and Active = 1"
				End If
				d.RemoveParameters()
				Dim dvw As DataView = d.ExecuteDataView(CommandType.Text, sSQL)
				Dim objEmail As New EmailV2(msConn, s, TMSettings, mlCompanyKey, 0L)
				For Each drwView As DataRowView In dvw
					Dim ht As com.TheSilentGroup.Fluorine.ASObject = u.getASObjectFromDataRow(drwView.Row)
					ht.Add("PlaidInstitution", mlPlaidInstitution)
					' IndexOf > 0 requires the phrase after the first character; when found, a
					' support contact line is appended.
					If msg.IndexOf("credentials, MFA, or required user action") > 0 Then
						ht("msg") = msg & " Contact support@helpdesk.example if you need further assistance."
					Else
						ht("msg") = msg
					End If
					With objEmail
						' The email object is created once and reused for every row, and clearAll
						' is called before each recipient is set.
						.clearAll(False)
						.subject = .localizeSubject("|0|Problem downloading Credit Card transactions|", EmailV2.EmailType.CreditCardError)
						.addTo(u.OverrideNull(drwView("Email")), "")
						.fromAddress = s.SystemEmail(mlCompanyKey, "do-not-reply@helpdesk.example")
						If .processEmailPage(EmailV2.EmailType.CreditCardError, 0L, Nothing, False, ht) > 0 Then
							.sendMail("dailyEmails", "", 0L, "")
						End If
					End With
				Next
			Catch ex As Exception
				LogError(vbCrLf & Now.ToString() & ex.Message)
			End Try
		End Sub
		''' <summary>
		''' Appends to CreditCardConnector.txt when AllLogging.txt exists, ForceWrite is True or
		''' loggingActive is set; Or evaluates every operand, so TMSettings is always read, and any
		''' error, including an unset TMSettings, is ignored.
		''' </summary>
		Private Sub LogError(sMessage As String, Optional ForceWrite As Boolean = False)
			Try
				If u.FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Or ForceWrite Or TMSettings.loggingActive Then
					Dim sw As New System.IO.StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "CreditCardConnector.txt", True)
					sw.WriteLine(sMessage)
					sw.Close()
					sw = Nothing
				End If
			Catch ex As Exception
			End Try
		End Sub
	End Class
End Namespace
