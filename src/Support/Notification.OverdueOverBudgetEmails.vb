' Builds the text of reminder notifications for timesheets not submitted for approval, overdue
' billing worksheets and estimates, and projects or campaigns over budget. Each function clears
' the shared data helper d's parameters, adds its own, runs stored procedures into DataViews, and
' returns an empty string when nothing qualifies, so a caller can treat "" as nothing to send.
' Timesheet and budget results are plain text lines joined with vbCrLf, while billing and estimate
' results are HTML tables wrapped in EmailBase.beginForm and endForm. Dates and amounts are
' formatted through u with the culture that s.Culture gives for the company key.
Imports System.Data.SqlClient
Imports WelneLio.DAL
Imports System.Web
Imports System.Web.UI
Imports System.Net.Mail
Imports nsoftware.InEBank
Imports System.Xml.XPath
Imports System.Security.Cryptography
Imports DDay.iCal
Namespace Support
Partial Public Class Notification
#Region "Declarations"
#End Region
#Region "Properties"
#End Region
#Region "Bodies"
	''' <summary>
	''' Pairs every user returned for lMode with every loaded time period and lists each past
	''' period, ending after the user's DateAdded, for which that user has no approved time
	''' overlapping it. Single-day periods are listed only when the user has scheduled hours on that
	''' weekday.
	''' </summary>
	Private Function ODTIME(ByVal lCompanyKey As Long, ByRef lUserKey As Long, ByRef lMode As Long) As String

		Dim dtvTimes As DataView
		Dim dtvUsers As DataView
		Dim dtvApproved As DataView
		Dim drvTime As DataRowView
		Dim drvUser As DataRowView

		Dim sBody As String
		' ToShortDateString drops the time, so the value converted back to Date is today at
		' midnight, and a period must end strictly before today to be reported.
		Dim dPeriodStart As Date = Today.ToShortDateString
		Dim sPeriodBeginDate As String
		Dim sPeriodEndDate As String
		Dim sDate As String
		Dim sSQLApproved As String
		Dim sSQL As String


		' Keeps the connection open across the following commands, because a local temp table such
		' as #TimePeriods lives only for the session that created it. The Finally restores
		' auto-close, even on the early returns.
		d.AutoCloseConnection = False
		Try
		' Drops any leftover table first. The inner Try swallows the error raised when the table
		' does not exist yet.
		sSQL = "DROP TABLE #TimePeriods"
		d.RemoveParameters()
		Try
			d.ExecNonQuery(CommandType.Text, sSQL)
		Catch
		End Try

		Try
			' Creation errors are ignored as well, so a table that survived the drop is reused.
			' The truncate below then empties it either way.
			sSQL = "CREATE TABLE #TimePeriods (BeginPeriod smalldatetime null, EndPeriod smalldatetime null, AlreadyCreated char(50) null)"
			d.ExecNonQuery(CommandType.Text, sSQL)
		Catch
		End Try
		Try
			d.ExecNonQuery(CommandType.Text, "TRUNCATE TABLE #TimePeriods")
		Catch
		End Try
		d.RemoveParameters()
		d.AddParameter("@CompanyKey", lCompanyKey, 0, 0)
		d.AddParameter("@UserKey", lUserKey, 0, 0)
		d.AddParameter("@LowerRange", 1, 0, 0)
		dtvTimes = d.ExecuteDataView("spLoadTimePeriods")
		' With no periods there is nothing to compare, so the function logs the user key and
		' returns "".
		If Not d.Populated Then
			LogMessage("ODTIME: No Time Periods; UserKey: " & lUserKey, False)
			Return ""
		End If
		d.RemoveParameters()
		d.AddParameter("@Value", lMode, 0, 0)
		d.AddParameter("@UserKey", lUserKey, 0, 0)
		dtvUsers = d.ExecuteDataView("sptUserPreferenceGetUserList")
		If Not d.Populated Then
			LogMessage("ODTIME: No Users; UserKey: " & lUserKey, False)
			Return ""
		End If
		d.RemoveParameters()
		d.AddParameter("@Value", lMode, 0, 0)
		d.AddParameter("@UserKey", lUserKey, 0, 0)
		' Approved times are loaded once and then filtered in memory for each user and period
		' pair, instead of being queried again inside the loops.
		dtvApproved = d.ExecuteDataView("sptUserPreferenceGetApprovedTimes")
		sBody = ""
		For Each drvUser In dtvUsers
			For Each drvTime In dtvTimes
				' A user with no DateAdded is treated as added two months ago, so only periods
				' ending after that date are considered for them.
				sDate = u.OverrideNull(drvUser("DateAdded"), Now.AddMonths(-2).ToShortDateString)
				sPeriodBeginDate = u.OverrideNull(drvTime("BeginPeriod"), "")
				sPeriodEndDate = u.OverrideNull(drvTime("EndPeriod"), "")
				' A blank DateAdded, BeginPeriod or EndPeriod skips the pair rather than failing
				' in CDate.
				If sDate.Length > 0 And sPeriodBeginDate.Length > 0 And sPeriodEndDate.Length > 0 Then
					' Example: DateAdded 1 March, period 4 to 10 March, today 15 March gives 1 Mar
					' < 10 Mar and 10 Mar < 15 Mar, so the period is checked. A period ending
					' today or later is skipped.
					If CDate(sDate) < CDate(sPeriodEndDate) And CDate(sPeriodEndDate) < dPeriodStart Then
						' The filter keeps this user's approved rows that overlap the period: a
						' row ending on or after the period start and starting on or before the
						' period end. The raw column values are inserted as quoted text.
						sSQLApproved = "UserKey = " & drvUser("UserKey")
						sSQLApproved = sSQLApproved & " and EndDate >='" & drvTime("BeginPeriod") & "' "
						sSQLApproved = sSQLApproved & " and StartDate <='" & drvTime("EndPeriod") & "' "
						' Clearing the filter before setting the new one ensures the view is
						' rebuilt from the full table for each pair.
						dtvApproved.RowFilter = ""
						dtvApproved.RowFilter = sSQLApproved
						' Only a period with no overlapping approved row is reported.
						If dtvApproved.Count = 0 Then
							If sPeriodBeginDate = sPeriodEndDate Then
								If IsDate(sPeriodBeginDate) Then
									Dim lHours As Single = 0
									' With Sunday as the first day, Weekday returns 1 for Sunday
									' through 7 for Saturday. Only 2 to 6 set hours, so a Saturday
									' (7) leaves lHours at 0 and the day is never listed.
									Select Case Weekday(CDate(sPeriodBeginDate), FirstDayOfWeek.Sunday)
										Case 2
											lHours = u.OverrideNull(drvUser("HoursMonday"), 0.0, 2)
										Case 3
											lHours = u.OverrideNull(drvUser("HoursTuesday"), 0.0, 2)
										Case 4
											lHours = u.OverrideNull(drvUser("HoursWednesday"), 0.0, 2)
										Case 5
											lHours = u.OverrideNull(drvUser("HoursThursday"), 0.0, 2)
										Case 6
											lHours = u.OverrideNull(drvUser("HoursFriday"), 0.0, 2)
									End Select
									If lHours > 0 Then
										LogMessage("ODTIME: UserKey=" & lUserKey.ToString & "; CompanyKey=" & lCompanyKey.ToString & "; s.Culture(lCompanyKey)=" & s.Culture(lCompanyKey) & "; u.FormatDate(sPeriodEndDate, s.Culture(lCompanyKey))=" & u.FormatDate(sPeriodEndDate, s.Culture(lCompanyKey), 0) & "; u.FormatDate(sPeriodEndDate, s.Culture(lCompanyKey))=" & u.FormatDate(sPeriodEndDate, s.Culture(lCompanyKey), 0), False)
										' Each hit adds "UserName:  begin - end" followed by a
										' blank line.
										sBody = sBody & u.OverrideNull(drvUser("UserName")) & ":  " & u.FormatDate(sPeriodBeginDate, s.Culture(lCompanyKey), 0) & " - " & u.FormatDate(sPeriodEndDate, s.Culture(lCompanyKey), 0) & vbCrLf & vbCrLf
									End If
								End If
							Else
								' Multi-day periods are reported without the scheduled-hours
								' check.
								LogMessage("ODTIME: UserKey=" & lUserKey.ToString & "; CompanyKey=" & lCompanyKey.ToString & "; s.Culture(lCompanyKey)=" & s.Culture(lCompanyKey) & "; u.FormatDate(sPeriodEndDate, s.Culture(lCompanyKey))=" & u.FormatDate(sPeriodEndDate, s.Culture(lCompanyKey), 0) & "; u.FormatDate(sPeriodEndDate, s.Culture(lCompanyKey))=" & u.FormatDate(sPeriodEndDate, s.Culture(lCompanyKey), 0), False)
								sBody = sBody & u.OverrideNull(drvUser("UserName")) & ":  " & u.FormatDate(sPeriodBeginDate, s.Culture(lCompanyKey), 0) & " - " & u.FormatDate(sPeriodEndDate, s.Culture(lCompanyKey), 0) & vbCrLf & vbCrLf
							End If
						End If

					End If
				End If
			Next
		Next
		' The heading is prepended only when at least one period was found. Otherwise "" tells the
		' caller there is nothing to send.
		If Len(sBody) > 0 Then
			sBody = "These people have timesheets they should have submitted for approval." & vbCrLf & sBody
			Return sBody
		Else
			Return ""
		End If
		Finally
			d.AutoCloseConnection = True
		End Try


	End Function
	''' <summary>
	''' Renders the overdue billing worksheets returned for the user and value as an HTML table,
	''' with one row per worksheet.
	''' </summary>
	Private Function ODBILLING(ByRef lUserKey As Long, ByRef lValue As Long, ByVal lCompanyKey As Long) As String

		Dim dtv As DataView
		Dim drv As DataRowView
		Dim sBody As String

		d.RemoveParameters()
		d.AddParameter("@UserKey", lUserKey, 0, 0)
		d.AddParameter("@Value", lValue, 0, 0)
		dtv = d.ExecuteDataView("sptUserPreferenceODBILLING")
		If Not d.Populated Then
			Return ""
		End If
		' Sorting groups the rows by reviewer, then client, then worksheet ID, so each reviewer's
		' items appear together.
		dtv.Sort = "ApproverName, ClientName, BillingID"
		sBody = EmailBase.beginForm()
		sBody += "<table cellpadding = ""0"" cellspacing=""0"" border=""0"">"

		sBody += "<thead><tr>"
		sBody += "<th align=""left"" width=""120"" height=""20"">Reviewer</th>"
		sBody += "<th align=""left"" width=""150"" height=""20"">Client</th>"
		sBody += "<th align=""left"" width=""150"">Billing Worksheet ID</th>"
		sBody += "<th align=""left"" width=""150"" height=""20"">Project</th>"
		sBody += "<th align=""left"" width=""60"">Due Date</th>"
		sBody += "<th>&nbsp;</th>"
		sBody += "</tr>" & EmailBase.tableHeaderLine(5) & "</thead><tbody>"
		For Each drv In dtv
			sBody += "<tr>"
			' Null cells get &nbsp; so empty cells still render and keep the row height.
			sBody += "<td align=""left"" width=""120"" height=""20"">" & u.OverrideNull(drv("ApproverName"), "&nbsp;") & "</td>"
			sBody += "<td align=""left"" width=""150"" height=""20"">" & u.OverrideNull(drv("ClientName"), "&nbsp;") & "</td>"
			sBody += "<td align=""left"" width=""150"">" & u.OverrideNull(drv("BillingID"), "&nbsp;") & "</td>"
			sBody += "<td align=""left"" width=""150"" height=""20"">" & u.OverrideNull(drv("ProjectNumber"), "&nbsp;") & "</td>"
			' The due date is formatted in the company's culture before the null fallback is
			' applied.
			sBody += "<td align=""left"" width=""60"">" & u.OverrideNull(u.FormatDate(drv("DueDate"), s.Culture(lCompanyKey), 0), "&nbsp;") & "</td>"
			sBody += "</tr>"
		Next
		sBody += "</tbody></table>"
		sBody += EmailBase.endForm()
		Return sBody

	End Function
	''' <summary>
	''' Uses the same layout as ODBILLING, but lists estimates with their name and number. Rows are
	''' sorted by reviewer, client and estimate name.
	''' </summary>
	Private Function ODESTIMATE(ByRef lUserKey As Long, ByRef lValue As Long, ByVal lCompanyKey As Long) As String

		Dim dtv As DataView
		Dim drv As DataRowView
		Dim sBody As String

		d.RemoveParameters()
		d.AddParameter("@UserKey", lUserKey, 0, 0)
		d.AddParameter("@Value", lValue, 0, 0)
		dtv = d.ExecuteDataView("sptUserPreferenceODESTIMATE")
		If Not d.Populated Then
			Return ""
		End If
		dtv.Sort = "ApproverName, ClientName, EstimateName"
		sBody = EmailBase.beginForm()
		sBody += "<table cellpadding = ""0"" cellspacing=""0"" border=""0"">"

		sBody += "<thead><tr>"
		sBody += "<th align=""left"" width=""150"" height=""20"">Reviewer</th>"
		sBody += "<th align=""left"" width=""150"" height=""20"">Client</th>"
		sBody += "<th align=""left"" width=""150"">Estimate</th>"
		sBody += "<th align=""left"" width=""80"">Estimate #</th>"
		sBody += "<th align=""left"" width=""150"" height=""20"">Project</th>"
		sBody += "<th align=""left"" width=""50"">Due Date</th>"
		sBody += "<th>&nbsp;</th>"
		sBody += "</tr>" & EmailBase.tableHeaderLine(6) & "</thead><tbody>"
		For Each drv In dtv
			sBody += "<tr>"
			sBody += "<td align=""left"" width=""150"" height=""20"">" & u.OverrideNull(drv("ApproverName"), "&nbsp;") & "</td>"
			sBody += "<td align=""left"" width=""150"" height=""20"">" & u.OverrideNull(drv("ClientName"), "&nbsp;") & "</td>"
			sBody += "<td align=""left"" width=""150"">" & u.OverrideNull(drv("EstimateName"), "&nbsp;") & "</td>"
			sBody += "<td align=""left"" width=""80"">" & u.OverrideNull(drv("EstimateNumber"), "&nbsp;") & "</td>"
			sBody += "<td align=""left"" width=""150"" height=""20"">" & u.OverrideNull(drv("ProjectNumber"), "&nbsp;") & "</td>"
			sBody += "<td align=""left"" width=""50"">" & u.OverrideNull(u.FormatDate(drv("DueDate"), s.Culture(lCompanyKey), 0), "&nbsp;") & "</td>"
			sBody += "</tr>"
		Next
		sBody += "</tbody></table>"
		sBody += EmailBase.endForm()
		Return sBody

	End Function
	''' <summary>
	''' Writes one plain-text block per project returned by the over-budget procedure, showing
	''' budget, change orders, contingency, actuals and the remaining difference in the company's
	''' number format.
	''' </summary>
	Private Function OVERBUDGET(ByRef lUserKey As Long, ByRef lValue As Long, ByVal lValue2 As Long, ByVal CompanyKey As Long) As String

		Dim dtv As DataView
		Dim drv As DataRowView
		Dim sBody As String

		d.RemoveParameters()
		d.AddParameter("@UserKey", lUserKey, 0, 0)
		d.AddParameter("@Value", lValue, 0, 0)
		d.AddParameter("@Value2", lValue2, 0, 0)
		dtv = d.ExecuteDataView("sptUserPreferenceOVERBUDGET")
		If Not d.Populated Then
			Return ""
		End If
		sBody = ""
		For Each drv In dtv
			' The total budget is estimated labor plus estimated expenses plus approved
			' change-order labor and expense plus contingency. Projects whose total is zero or
			' negative are skipped entirely.
			If u.OverrideNull(drv("EstLabor"), 0.00, 2) + u.OverrideNull(drv("EstExpenses"), 0.00, 2) + u.OverrideNull(drv("ApprovedCOLabor"), 0.00, 2) + u.OverrideNull(drv("ApprovedCOExpense"), 0.00, 2) + u.OverrideNull(drv("Contingency"), 0.00, 2) > 0 Then
				sBody = sBody & u.OverrideNull(drv("ProjectNumber")) & " - " & u.OverrideNull(drv("ProjectName")) & vbCrLf
				sBody = sBody & "  Budget Hours : " & u.OverrideNull(drv("EstHours"), 0.00, 2) & vbCrLf
				sBody = sBody & "  Budget Amount : " & u.FormatNumber(u.OverrideNull(drv("EstLabor"), 0.00, 2) + u.OverrideNull(drv("EstExpenses"), 0.00, 2), s.Culture(CompanyKey), 2) & vbCrLf
				sBody = sBody & "  Change Orders : " & u.FormatNumber(u.OverrideNull(drv("ApprovedCOLabor"), 0.00, 2) + u.OverrideNull(drv("ApprovedCOExpense"), 0.00, 2), s.Culture(CompanyKey), 2) & vbCrLf
				' The contingency line appears only when contingency is nonzero, although the
				' amount always counts toward the total.
				If u.OverrideNull(drv("Contingency"), 0.00, 2) <> 0 Then
					sBody = sBody & "  Labor Contingency : " & u.FormatNumber(u.OverrideNull(drv("Contingency"), 0.00, 2), s.Culture(CompanyKey), 2) & vbCrLf
				End If
				sBody = sBody & "  Actual Hours : " & u.OverrideNull(drv("ActualHours"), 0.00, 2) & vbCrLf
				sBody = sBody & "  Actual Labor : " & u.FormatNumber(u.OverrideNull(drv("ActualLabor")), s.Culture(CompanyKey), 2) & vbCrLf
				sBody = sBody & "  Actual Expenses : " & u.FormatNumber(u.OverrideNull(drv("ExpReceiptAmt"), 0.00, 2) + u.OverrideNull(drv("MiscCostAmt"), 0.00, 2) + u.OverrideNull(drv("VoucherAmt"), 0.00, 2), s.Culture(CompanyKey), 2) & vbCrLf
				sBody = sBody & "  Open POs : " & u.FormatNumber(u.OverrideNull(drv("OpenPOs"), 0.00, 2), s.Culture(CompanyKey), 2) & vbCrLf
				' Difference is the total budget minus actual labor, receipts, miscellaneous
				' costs, vouchers and open POs. Example: 1000 + 200 + 100 + 0 + 50 = 1350 budget
				' against 900 + 100 + 0 + 200 + 250 = 1450 spent gives -100.
				sBody = sBody & "  Difference : " & u.FormatNumber(u.OverrideNull(drv("EstLabor"), 0.00, 2) + u.OverrideNull(drv("EstExpenses"), 0.00, 2) + u.OverrideNull(drv("ApprovedCOLabor"), 0.00, 2) + u.OverrideNull(drv("ApprovedCOExpense"), 0.00, 2) + u.OverrideNull(drv("Contingency"), 0.00, 2) - (u.OverrideNull(drv("ActualLabor"), 0.00, 2) + u.OverrideNull(drv("ExpReceiptAmt"), 0.00, 2) + u.OverrideNull(drv("MiscCostAmt"), 0.00, 2) + u.OverrideNull(drv("VoucherAmt"), 0.00, 2) + u.OverrideNull(drv("OpenPOs"), 0.00, 2)), s.Culture(CompanyKey), 2) & vbCrLf
				' The currency note is added only when CurrencyID is not blank.
				If u.OverrideBlank(drv("CurrencyID"), "") <> "" Then
					sBody = sBody & "  This project is in " & u.OverrideBlank(drv("CurrencyID"), "") & vbCrLf
				End If
				sBody = sBody & vbCrLf
			End If
		Next
		' An empty body, whether from no rows or from every row being skipped, returns "".
		If Len(sBody) > 0 Then
			Return sBody
		Else
			Return ""
		End If
	End Function
	''' <summary>
	''' Produces the same budget block and difference formula as OVERBUDGET, but for campaigns from
	''' the campaign procedure, headed by campaign ID and name.
	''' </summary>
	Private Function OVERBUDGETCAMPAIGN(ByRef lUserKey As Long, ByRef lValue As Long, ByVal lValue2 As Long, ByVal CompanyKey As Long) As String

		Dim dtv As DataView
		Dim drv As DataRowView
		Dim sBody As String

		d.RemoveParameters()
		d.AddParameter("@UserKey", lUserKey, 0, 0)
		d.AddParameter("@Value", lValue, 0, 0)
		d.AddParameter("@Value2", lValue2, 0, 0)
		dtv = d.ExecuteDataView("sptUserPreferenceOVERBUDGETCAMPAIGN")
		If Not d.Populated Then
			Return ""
		End If
		sBody = ""
		For Each drv In dtv
			' As with projects, a campaign whose total budget is zero or negative is left out of
			' the body.
			If u.OverrideNull(drv("EstLabor"), 0.00, 2) + u.OverrideNull(drv("EstExpenses"), 0.00, 2) + u.OverrideNull(drv("ApprovedCOLabor"), 0.00, 2) + u.OverrideNull(drv("ApprovedCOExpense"), 0.00, 2) + u.OverrideNull(drv("Contingency"), 0.00, 2) > 0 Then
				sBody = sBody & u.OverrideNull(drv("CampaignID")) & " - " & u.OverrideNull(drv("CampaignName")) & vbCrLf
				sBody = sBody & "  Budget Hours : " & u.OverrideNull(drv("EstHours"), 0.00, 2) & vbCrLf
				sBody = sBody & "  Budget Amount : " & u.FormatNumber(u.OverrideNull(drv("EstLabor"), 0.00, 2) + u.OverrideNull(drv("EstExpenses"), 0.00, 2), s.Culture(CompanyKey), 2) & vbCrLf
				sBody = sBody & "  Change Orders : " & u.FormatNumber(u.OverrideNull(drv("ApprovedCOLabor"), 0.00, 2) + u.OverrideNull(drv("ApprovedCOExpense"), 0.00, 2), s.Culture(CompanyKey), 2) & vbCrLf
				If u.OverrideNull(drv("Contingency"), 0.00, 2) <> 0 Then
					sBody = sBody & "  Labor Contingency : " & u.FormatNumber(u.OverrideNull(drv("Contingency"), 0.00, 2), s.Culture(CompanyKey), 2) & vbCrLf
				End If
				sBody = sBody & "  Actual Hours : " & u.OverrideNull(drv("ActualHours"), 0.00, 2) & vbCrLf
				sBody = sBody & "  Actual Labor : " & u.FormatNumber(u.OverrideNull(drv("ActualLabor")), s.Culture(CompanyKey), 2) & vbCrLf
				sBody = sBody & "  Actual Expenses : " & u.FormatNumber(u.OverrideNull(drv("ExpReceiptAmt"), 0.00, 2) + u.OverrideNull(drv("MiscCostAmt"), 0.00, 2) + u.OverrideNull(drv("VoucherAmt"), 0.00, 2), s.Culture(CompanyKey), 2) & vbCrLf
				sBody = sBody & "  Open POs : " & u.FormatNumber(u.OverrideNull(drv("OpenPOs"), 0.00, 2), s.Culture(CompanyKey), 2) & vbCrLf
				sBody = sBody & "  Difference : " & u.FormatNumber(u.OverrideNull(drv("EstLabor"), 0.00, 2) + u.OverrideNull(drv("EstExpenses"), 0.00, 2) + u.OverrideNull(drv("ApprovedCOLabor"), 0.00, 2) + u.OverrideNull(drv("ApprovedCOExpense"), 0.00, 2) + u.OverrideNull(drv("Contingency"), 0.00, 2) - (u.OverrideNull(drv("ActualLabor"), 0.00, 2) + u.OverrideNull(drv("ExpReceiptAmt"), 0.00, 2) + u.OverrideNull(drv("MiscCostAmt"), 0.00, 2) + u.OverrideNull(drv("VoucherAmt"), 0.00, 2) + u.OverrideNull(drv("OpenPOs"), 0.00, 2)), s.Culture(CompanyKey), 2) & vbCrLf
				If u.OverrideBlank(drv("CurrencyID"), "") <> "" Then
					sBody = sBody & "  This campaign is in " & u.OverrideBlank(drv("CurrencyID"), "") & vbCrLf
				End If
				sBody = sBody & vbCrLf
			End If
		Next
		If Len(sBody) > 0 Then
			Return sBody
		Else
			Return ""
		End If
	End Function
#End Region
End Class
End Namespace
