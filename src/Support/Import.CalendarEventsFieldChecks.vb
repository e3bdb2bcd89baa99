' Validates and imports rows of a calendar-event table held in Data, and provides the
' field-reading, validation and error-recording helpers that the import class shares.
' ValidateCalendarEvents walks every row first and reports problems through AppendError.
' AppendError appends text to the row's SystemErrors column, sets TranErrors and raises
' LineErrorCount. ImportCalendarEvents then rebuilds each row's start and end moments, converts
' them with the user's time zone index and calls spImportCalendarEvent once per row, queuing rows
' that have no error text in ToDelete. Project rollup is a two-step sequence: ProjectRollupInit
' gathers distinct project numbers, then ProjectRollup resolves them and hands them off in one
' call.
Imports System.Data.SqlClient

Namespace Support
	Partial Public Class Import

#Region " Properties "
		''' <summary>
		''' IsOpenLine uses this quote character to tell whether a line ends inside a quoted field.
		''' </summary>
		Private ksStringQualifier As String = ControlChars.Quote
		Private ksDelimiter As String = ","
		Private ksLineDelimiter As String = ControlChars.CrLf
		Private ksCrLf As String = "<BR>"
		Private msFileName As String = ""
		Private u As New Utilities
		''' <summary>
		''' The constructor replaces this instance with one built from the supplied connection
		''' string.
		''' </summary>
		Private d As New DAL
		Private mbUseTextQualifier As Boolean = True
		Private mlCFHKey As Long = 0
		Private mlCFDKey As Long = 0
		''' <summary>
		''' Starts at 35 and is overwritten with the importing user's TimeZoneIndex at the start of
		''' ImportCalendarEvents. It is passed to every ToUTCTime call.
		''' </summary>
		Private mlTimeZoneIndex As Integer = 35
		''' <summary>
		''' Counts AppendError calls rather than rows, so a row with two problems adds 2. No shown
		''' code resets it.
		''' </summary>
		Public LineErrorCount As Long = 0
		Private TranRows As New ArrayList
		''' <summary>
		''' Collects the rows that ImportCalendarEvents finished without any text in SystemErrors.
		''' </summary>
		Private ToDelete As New ArrayList
		''' <summary>
		''' ImportCalendarEvents raises MoveLine with this shape, passing the import name,
		''' Data.Rows.Count and the current row position.
		''' </summary>
		Public Delegate Sub MoveLineEventHandler(ImportType As String, TotalCount As Long, CurrentPosition As Long)
		Private mbValidated As Boolean = False
		''' <summary>
		''' Prefix for errors caught during import, with the exception message appended after it.
		''' </summary>
		Private msSystemError As String = "Please contact customer support. An unexpected system error occurred. "
		''' <summary>
		''' Chooses which check ValidateImportField runs. Numeric is its default.
		''' </summary>
		Private Enum ValidateType
			Numeric = 1
			DateTime = 2
			YesNo = 3
		End Enum
#End Region

#Region " Calendar Events "
		''' <summary>
		''' Returns True only when LineErrorCount is zero after the loop. An exception is logged and
		''' returns False.
		''' </summary>
		Private Function ValidateCalendarEvents() As Boolean
			Try
				Dim o As DataRow

				u.ErrorClearAll()
				' The counter is incremented before any use, so the first data row is numbered 2.
				Dim lLineNumber As Long = 1

				For Each o In Data.Rows

					lLineNumber = lLineNumber + 1

					' GetField returns "" for a missing column, so an absent Subject column fails
					' this check just as a blank value does.
					Required(o, GetField(o, "Subject"), " A subject is required")

					' When EventDate is present, each time is joined to it with a space and the
					' combined text is parsed. The times therefore only need to carry a time of
					' day.
					If (Len(GetField(o, "EventDate")) > 0) Then

						If Len(GetField(o, "StartTime")) > 0 Then
							ValidateDate(o, GetField(o, "EventDate") + " " + GetField(o, "StartTime"), " The Starting Time is not a valid date format")
						End If

						If Len(GetField(o, "EndTime")) > 0 Then
							ValidateDate(o, GetField(o, "EventDate") + " " + GetField(o, "EndTime"), " The Ending Time is not a valid date format")
						End If

						' With a date but no times, midnight is appended so that the bare date is
						' still checked as a date-time.
						If Len(GetField(o, "StartTime")) = 0 And Len(GetField(o, "EndTime")) = 0 Then
							ValidateDate(o, GetField(o, "EventDate") + " 12:00 AM", " The Event Date is not a valid date format")
						End If
					Else

						' Without EventDate, both StartTime and EndTime are required and must each
						' parse as complete date-times on their own.
						If Len(GetField(o, "StartTime")) > 0 Then
							ValidateDate(o, GetField(o, "StartTime"), " The Starting Time is not a valid date format")
						Else
							AppendError(o, "A Starting Time is required")
						End If

						If Len(GetField(o, "EndTime")) > 0 Then
							ValidateDate(o, GetField(o, "EndTime"), " The Ending Time is not a valid date format")
						Else
							AppendError(o, "An Ending Time is required")
						End If

					End If

					If Len(GetField(o, "RecurringNumber")) > 0 Then
						If ValidateNumber(o, GetField(o, "RecurringNumber"), " The Quantity is not numeric") Then
							' GetYesNo defaults to "0" here, so a missing Recurring column never
							' triggers this check. A value of 0 with Recurring set to yes is
							' rejected, while values of 1 or more pass.
							If CLng(GetField(o, "RecurringNumber")) < 1 And CDbl(GetYesNo(o, "Recurring", 0)) = 1 Then
								AppendError(o, "The Recurring number must be greater than 1")
							End If
						End If
					End If

					' Limits in characters: Subject 100, Location 100, Description 4000, AuthorID
					' 50. Columns that are absent are skipped.
					ValidLength(o, lLineNumber, "Subject", 100)
					ValidLength(o, lLineNumber, "Location", 100)
					ValidLength(o, lLineNumber, "Description", 4000)
					ValidLength(o, lLineNumber, "AuthorID", 50)

				Next

				If (LineErrorCount > 0) Then
					Return False
				End If

				Return True
			Catch ex As Exception
				LogMessage("ValidateCalendarEvents: " & ex.Message)
				Return False
			End Try
		End Function

		''' <summary>
		''' Rows whose dates fail conversion are skipped after their error is recorded. Database
		''' failures are recorded on the row, and the loop continues with the next row.
		''' </summary>
		Private Sub ImportCalendarEvents()
			Try
				Dim o As DataRow
				Dim ofunctions As New Functions
				d.RemoveParameters()
				d.AddParameter("@UserKey", mlUserKey, 0, 0)
				Dim oData As DataRow = d.ExecuteDataRow("sptUserGetInfo")
				If oData IsNot Nothing Then
					mlTimeZoneIndex = u.OverrideNull(oData("TimeZoneIndex"), 35)
				End If
				Dim sStartTime As String
				Dim sEndTime As String

				Dim lLineNumber As Long = 1

				For Each o In Data.Rows

					' The event is raised before the counter moves, so the first row reports
					' position 1 out of Rows.Count.
					RaiseEvent MoveLine("Calendar Events", Data.Rows.Count, lLineNumber)

					lLineNumber = lLineNumber + 1

					If (Len(GetField(o, "EventDate")) > 0) Then
						' A missing StartTime becomes 12:00 AM and a missing EndTime becomes 11:59
						' PM, so a row with only a date covers the whole day.
						sStartTime = GetField(o, "EventDate") + " " + u.OverrideBlank(GetField(o, "StartTime"), "12:00 AM")
						sEndTime = GetField(o, "EventDate") + " " + u.OverrideBlank(GetField(o, "EndTime"), "11:59 PM")
					Else
						sStartTime = GetField(o, "StartTime")
						sEndTime = GetField(o, "EndTime")
					End If

					' A row whose dates cannot be converted records its error and the loop moves
					' on to the next row.
					Try
						' This is a trial conversion only. The same strings are converted again
						' below once they are known to parse.
						Dim dCheckStart As Date = CDate(sStartTime)
						Dim dCheckEnd As Date = CDate(sEndTime)
					Catch ex As Exception
						AppendError(o, msSystemError & ex.Message)
						Continue For
					End Try


					d.RemoveParameters()
					d.AddParameter("@Subject", u.DBValue(GetField(o, "Subject")), 0, 0)
					d.AddParameter("@Location", u.DBValue(GetField(o, "Location")), 0, 0)
					d.AddParameter("@Description", u.DBValue(GetField(o, "Description")), 0, 0)
					' ToShortDateString followed by CDate drops the time, so @StartDate and
					' @EndDate carry midnight of their day while @StartTime and @EndTime carry the
					' full moment. For a 2:30 PM start, StartDate is that day at 12:00 AM and
					' StartTime is the same day at 2:30 PM, before each goes through ToUTCTime.
					d.AddParameter("@StartDate", ofunctions.ToUTCTime(CDate(CDate(sStartTime).ToShortDateString), mlTimeZoneIndex, tzs), 0, 0)
					d.AddParameter("@EndDate", ofunctions.ToUTCTime(CDate(CDate(sEndTime).ToShortDateString), mlTimeZoneIndex, tzs), 0, 0)
					d.AddParameter("@StartTime", ofunctions.ToUTCTime(CDate(sStartTime), mlTimeZoneIndex, tzs), 0, 0)
					d.AddParameter("@EndTime", ofunctions.ToUTCTime(CDate(sEndTime), mlTimeZoneIndex, tzs), 0, 0)
					d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
					d.AddParameter("@UserKey", mlUserKey, 0, 0)
					' Only a yes value sends the row's interval and count, with a blank interval
					' sent as 1 and a blank count as 0. Otherwise all three recurrence parameters
					' are 0.
					If (CDbl(GetYesNo(o, "Recurring", 0)) = 1) Then
						d.AddParameter("@Recurring", 1, 0, 0)
						d.AddParameter("@RecurringInterval", u.OverrideBlank(GetField(o, "RecurringInterval"), 1, ""), 0, 0)
						d.AddParameter("@RecurringNumber", u.OverrideBlank(GetField(o, "RecurringNumber"), 0, ""), 0, 0)
					Else
						d.AddParameter("@Recurring", 0, 0, 0)
						d.AddParameter("@RecurringInterval", 0, 0, 0)
						d.AddParameter("@RecurringNumber", 0, 0, 0)
					End If
					d.AddParameter("@AuthorID", u.DBValue(GetField(o, "AuthorID")), 0, 0)
					' A blank ReminderTime is sent as 0.
					d.AddParameter("@ReminderTime", u.OverrideBlank(GetField(o, "ReminderTime"), 0, ""), 0, 0)

					' Mark the reminder as sent for events that start before the import ran,
					' so no reminder emails go out for past events
					If ofunctions.ToUTCTime(CDate(sStartTime), mlTimeZoneIndex, tzs) < Now.ToUniversalTime Then
						d.AddParameter("@ReminderSent", 1, 0, 0)
					Else
						d.AddParameter("@ReminderSent", 0, 0, 0)
					End If

					Try
						d.ExecNonQuery("spImportCalendarEvent")

						' author/user does not exist
						If d.ReturnValue < 0 Then
							' Only a return value of -1 maps to a message. Any other negative
							' value leaves the row without an error.
							Select Case d.ReturnValue
								Case Is = -1
									AppendError(o, "The Author specified is not valid")
							End Select
						End If
					Catch ex As Exception
						AppendError(o, msSystemError & ex.Message)
					End Try

					' Error text written earlier on this row, by validation or by this pass, keeps
					' the row out of ToDelete.
					If u.OverrideNull(o("SystemErrors")).Length = 0 Then
						ToDelete.Add(o)
					End If

				Next

			Catch ex As Exception
				LogMessage("ImportCalendarEvents: " & ex.Message)
			End Try
		End Sub
#End Region

#Region " Chart of Accounts "

		''' <summary>
		''' The account number has its single quotes doubled so it fits inside the quoted RowFilter
		''' literal. The result is 0 when the view was never loaded or nothing matches, and
		''' otherwise the GLAccountKey of the first match.
		''' </summary>
		Private Function GetAccount(ByVal AccountNumber As String) As Long
			Try
				If dvAccounts Is Nothing Then Return 0
				dvAccounts.RowFilter = "AccountNumber = '" & Replace(AccountNumber, "'", "''") & "'"
				If dvAccounts.Count = 0 Then Return 0
				Return dvAccounts.Item(0)("GLAccountKey")
			Catch ex As Exception
				LogMessage("GetAccount: " & ex.Message)
			End Try
		End Function


		''' <summary>
		''' Fills dvAccounts with the company's GL account list. It must run before GetAccount,
		''' which returns 0 while the view is Nothing.
		''' </summary>
		Private Sub GetAccounts()
			Try
				d.RemoveParameters()
				d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
				dvAccounts = d.ExecuteDataView("sptGLAccountGetList")
				d.RemoveParameters()
			Catch ex As Exception
				LogMessage("GetAccounts: " & ex.Message)
			End Try
		End Sub
#End Region

#Region " GetYesNo "
		''' <summary>
		''' YES, TRUE or 1, in any case and with surrounding spaces trimmed, give "1". Any other
		''' value, blank included, gives "0". BlankOverride is returned only when the column itself
		''' is absent; for example, " yes " gives "1" and "Y" gives "0".
		''' </summary>
		Public Function GetYesNo(ByVal row As DataRow, ByVal Field As String, Optional ByVal BlankOverride As Integer = 1) As String
			Try
				If (Data.Columns.Contains(Field.ToUpper)) Then
					Select Case u.OverrideNull(row(Field.ToUpper)).Trim.ToUpper
						Case "YES", "TRUE", "1"
							Return "1"
						Case Else
							Return "0"
					End Select
				Else
					Return BlankOverride
				End If
			Catch ex As Exception
				LogMessage("GetYesNo: " & ex.Message)
			End Try
		End Function

		''' <summary>
		''' Applies the same rules as GetYesNo but returns an Integer instead of a String.
		''' </summary>
		Public Function iGetYesNo(ByVal row As DataRow, ByVal Field As String, Optional ByVal BlankOverride As Integer = 1) As Integer
			Try
				If (Data.Columns.Contains(Field.ToUpper)) Then
					Select Case u.OverrideNull(row(Field.ToUpper)).Trim.ToUpper
						Case "YES", "TRUE", "1"
							Return 1
						Case Else
							Return 0
					End Select
				Else
					Return BlankOverride
				End If
			Catch ex As Exception
				LogMessage("iGetYesNo: " & ex.Message)
			End Try
		End Function
#End Region

#Region " Validation helpers "
		Public Sub ValidLength(ByVal row As DataRow, ByVal LineNumber As Long, ByVal Field As String, ByVal Length As Long)
			Try
				If (Data.Columns.Contains(Field.ToUpper)) Then
					' The length is taken after OverrideNull. A 101-character Subject checked
					' against 100 produces a message that quotes 101.
					If u.OverrideNull(row(Field.ToUpper)).Length > Length Then
						AppendError(
							row,
							"The value in field " & Field & " is longer (" & u.OverrideNull(row(Field.ToUpper)).Length &
							" characters) than the allowed value of " & Length
						)
					End If
				End If
			Catch ex As Exception
				LogMessage("ValidLength: " & ex.Message)
			End Try
		End Sub

		Private Sub Required(ByVal row As DataRow, ByVal sVal As String, ByVal sError As String)
			Try
				' The value is not trimmed, so a value made only of spaces passes.
				If sVal.Length = 0 Then
					AppendError(row, sError)
				End If
			Catch ex As Exception
				LogMessage("Required: " & ex.Message)
			End Try
		End Sub

		''' <summary>
		''' An error is appended only when sError is non-empty, which lets callers test silently.
		''' The result follows the check, and an exception returns False.
		''' </summary>
		Private Function ValidateDate(ByVal row As DataRow, ByVal sVal As String, Optional ByVal sError As String = "") As Boolean
			Try
				If u.ValidateDate(sVal, "") = False Then
					If sError.Length > 0 Then
						AppendError(row, sError)
					End If
					Return False
				Else
					Return True
				End If
			Catch ex As Exception
				LogMessage("ValidateDate: " & ex.Message)
				Return False
			End Try
		End Function

		''' <summary>
		''' Follows the same pattern as ValidateDate: the error is appended only when sError is
		''' non-empty.
		''' </summary>
		Private Function ValidateNumber(ByVal row As DataRow, ByVal sVal As String, Optional ByVal sError As String = "") As Boolean
			Try
				If u.ValidateNumber(sVal, "") = False Then
					If sError.Length > 0 Then
						AppendError(row, sError)
					End If
					Return False
				Else
					Return True
				End If
			Catch ex As Exception
				LogMessage("ValidateNumber: " & ex.Message)
			End Try
		End Function

		Private Sub ValidateEmail(ByVal row As DataRow, ByVal sVal As String, ByVal sError As String)
			Try
				If (u.ValidateEMail(sVal, "") = False) Then
					AppendError(row, sError)
				End If
			Catch ex As Exception
				LogMessage("ValidateEmail: " & ex.Message)
			End Try
		End Sub

		Private Sub ValidateImportField(ByVal row As DataRow, ByVal Field As String, Optional ByVal Type As ValidateType = ValidateType.Numeric)
			Try
				Dim sValue As String = ""

				sValue = GetField(row, Field)
				' Blank or absent values are not checked, so this never enforces a required field.
				If sValue.Length > 0 Then
					Select Case Type
						Case ValidateType.DateTime
							ValidateDate(row, sValue, "The value for " & Field & " is not a valid date.")
						Case ValidateType.Numeric
							ValidateNumber(row, sValue, "The value for " & Field & " is not a valid number.")
						Case ValidateType.YesNo
							sValue = sValue.ToUpper
							' Accepts YES, TRUE, 1, NO, FALSE or 0 in any case. Unlike GetYesNo,
							' the value is not trimmed, so " YES" with a leading space is
							' rejected.
							If sValue = "YES" Or sValue = "TRUE" Or sValue = "1" Or sValue = "NO" Or sValue = "FALSE" Or sValue = "0" Then
							Else
								AppendError(row, "The value for " & Field & " is not a valid Yes/No value.")
							End If
					End Select
				End If
			Catch ex As Exception
				LogMessage("ValidateImportField: " & ex.Message)
			End Try
		End Sub

#End Region

#Region " Portability "

		''' <summary>
		''' Column names are looked up in upper case, so Data's columns must be named in upper case
		''' for any value to be found. An absent column returns "".
		''' </summary>
		Public Function GetField(ByVal row As DataRow, ByVal Field As String) As String
			Try
				If (Data.Columns.Contains(Field.ToUpper)) Then
					Return u.OverrideNull(row(Field.ToUpper))
				Else
					Return ""
				End If
			Catch ex As Exception
				LogMessage("GetField: " & ex.Message)
			End Try
		End Function

		Public Function GetStrippedField(ByVal row As DataRow, ByVal Field As String) As String
			Try
				If (Data.Columns.Contains(Field.ToUpper)) Then
					' Doubles single quotes so the value can sit inside a quoted SQL or filter
					' literal.
					Return Replace(u.OverrideNull(row(Field.ToUpper)), "'", "''")
				Else
					Return ""
				End If
			Catch ex As Exception
				LogMessage("GetStrippedField: " & ex.Message)
			End Try
		End Function
#End Region

#Region " Complex importing structures "

		Public Sub New(ByVal sConn As String, ByVal TMSettings As Config, ByVal tzs As Hashtable)
			Try
				msConn = sConn
				d = New DAL(sConn)
				' The stored tzs table is the one passed to every ToUTCTime call in this class.
				Me.TMSettings = TMSettings
				Me.tzs = tzs
			Catch ex As Exception
				LogMessage("New: " & ex.Message)
			End Try

		End Sub


		''' <summary>
		''' Returns True when the line ends inside a quoted field. A quote opens a field only at
		''' position 1 or directly after a delimiter. It closes when a delimiter follows a quote, or
		''' when the last character is a quote. For example, a,"b,c stays open and returns True,
		''' while a,"b",c closes at the comma after b" and returns False.
		''' </summary>
		Public Function IsOpenLine(ByRef sLine As Object) As Boolean
			Try
				Dim lPos, lLen As Integer
				Dim sChar As String = ""
				Dim sPrevChar As String = ""
				Dim blnLeftQualifier As Boolean = False
				Dim lCharLength As Long

				lCharLength = Len(sLine)
				lLen = 0
				For lPos = 1 To lCharLength
					sChar = Mid(sLine, lPos, 1)
					If (blnLeftQualifier) Then
						If lPos = lCharLength And sChar = ksStringQualifier Then
							blnLeftQualifier = False
						Else
							If (sChar = ksDelimiter And sPrevChar = ksStringQualifier) Then
								blnLeftQualifier = False
							End If
						End If
					Else
						If lPos = 1 And sChar = ksStringQualifier Then
							blnLeftQualifier = True
						Else
							If (sChar = ksStringQualifier And sPrevChar = ksDelimiter) Then
								blnLeftQualifier = True
							End If
						End If
					End If
					sPrevChar = sChar
				Next
				Return blnLeftQualifier
			Catch ex As Exception
				LogMessage("IsOpenLine: " & ex.Message)
			End Try
		End Function

#End Region

#Region " Return error report "

		Private Function AppendError(ByVal row As DataRow, ByRef sErr As String) As Object
			Try
				TranErrors = True
				' The trailing space separates successive messages on the same row.
				row("SystemErrors") &= sErr & " "
				LogMessage("Validation Error: " & sErr)
				LineErrorCount += 1
			Catch ex As Exception
				LogMessage("AppendError: " & ex.Message)
			End Try
		End Function

#End Region

#Region " Project Rollup "
		Private mhProjectNumbers As New Hashtable

		Private Sub ProjectRollupInit()
			Try
				Dim sProjectNumber As String
				Dim o As DataRow

				' Keys and values are both the project number, so rows that share a number
				' collapse into one entry.
				mhProjectNumbers.Clear()
				For Each o In Data.Rows
					sProjectNumber = u.DBValue(GetField(o, "ProjectNumber"))
					If Not mhProjectNumbers.ContainsKey(sProjectNumber) Then
						mhProjectNumbers.Add(sProjectNumber, sProjectNumber)
					End If
				Next
			Catch ex As Exception
				LogMessage("ProjectRollupInit: " & ex.Message)
			End Try
		End Sub


		''' <summary>
		''' Must follow ProjectRollupInit. Each collected number is looked up for the company, and
		''' the found ProjectKeys are joined with "|", so keys 12 and 40 become "12|40" in hashtable
		''' order. Numbers that resolve to no key are dropped, and nothing is sent when none
		''' resolve.
		''' </summary>
		Private Sub ProjectRollup(ByVal iTranType As Integer)
			Try
				Dim sProjectNumber As String
				Dim e As IDictionaryEnumerator = mhProjectNumbers.GetEnumerator
				Dim sProjects As String = ""
				Dim drProject As DataRow

				Do While e.MoveNext

					sProjectNumber = e.Value

					d.RemoveParameters()
					d.RemoveParameters()
					d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
					d.AddParameter("@UserKey", 0, 0, 0)
					d.AddParameter("@ProjectNumber", sProjectNumber, 0, 0)
					drProject = d.ExecuteDataRow("sptProjectGetByNumber")
					If Not IsNothing(drProject) Then
						If Len(u.OverrideNull(drProject("ProjectKey"), "")) > 0 Then
							If Len(sProjects) = 0 Then
								sProjects = u.OverrideNull(drProject("ProjectKey"), "")
							Else
								sProjects &= "|" & u.OverrideNull(drProject("ProjectKey"), "")
							End If
						End If
					End If
				Loop

				If Len(sProjects) > 0 Then
					Dim ofunctions As New Functions
					' The Functions instance gets its own DAL built from the stored connection
					' string before the single rollup call.
					ofunctions.d = New DAL(msConn)
					ofunctions.ProjectRollup(0, sProjects, iTranType, 1, 1, 1, 1, 0, 0)
				End If

			Catch ex As Exception
				LogMessage("ProjectRollup: " & ex.Message)
			End Try
		End Sub
#End Region

	End Class


End Namespace
