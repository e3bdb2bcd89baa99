Imports System.Drawing.Text


Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data
Imports ITHit.WebDAV.Client

Namespace Support
Partial Public Class Import


#Region " Contact History"
    
    ''' <summary>
    ''' Writes the optional custom-field record first, then updates the tUser row for UserKey with
    ''' one UPDATE built from the row's non-empty Contact_ columns. A blank cell leaves its stored
    ''' column as it was instead of clearing it. If the custom-field save reports errors, the method
    ''' returns before tUser is touched.
    ''' </summary>
    Public Sub UpdateContact(ByVal UserKey As Long, ByVal CustomFieldKey As Long, ByVal row As DataRow)

        Try
            Dim sSQL As String
            Dim sSQLUpdate As String = ""
            Dim sSQLInsert As String = ""
            Dim i As Integer

            ' When custom fields are in use, an existing custom-field set is loaded if a positive
            ' CustomFieldKey was passed, or a new one is created otherwise. Either way mlCFDKey
            ' holds the key that is written into tUser further down.
            If mbHasCFDetail Then
                moCFD.ClearErrors()
                If CustomFieldKey > 0 Then
                    moCFD.ObjectFieldSetKey = CustomFieldKey
                    moCFD.GetData()
                    mlCFDKey = CustomFieldKey
                Else
                    mlCFDKey = moCFD.CreateNew()
                End If

                ' Only columns whose name starts with "CFContact_" (in any case) and has at least
                ' one more character are custom fields. Mid(name, 11) is 1-based, so for
                ' "CFContact_Region" the field name passed to UpdateField is "Region".
                For i = 0 To Data.Columns.Count - 1
                    If Data.Columns(i).ColumnName.Length > 10 Then
                        If Left(Data.Columns(i).ColumnName, 10).ToUpper = "CFCONTACT_" Then
                            moCFD.UpdateField(Mid(Data.Columns(i).ColumnName, 11), GetField(row, Data.Columns(i).ColumnName))
                        End If
                    End If
                Next
                moCFD.Validated = True
                moCFD.UpdateDatabase()
                If moCFD.ErrorCount > 0 Then
                    AppendError(row, moCFD.ErrorString)
                    ' Exit on error to avoid a failing update because mlCFDKey is <= 0
                    Exit Sub
                End If

            End If

            ' Each text fragment is quoted and ends with " ," so the next fragment, or the
            ' DateUpdated assignment that always comes last, can be appended without checking
            ' whether anything came before it.
            If Len(GetStrippedField(row, "Contact_FirstName")) > 0 Then sSQLUpdate &= "FirstName = '" & GetStrippedField(row, "Contact_FirstName") & "' ,"
            If Len(GetStrippedField(row, "Contact_LastName")) > 0 Then sSQLUpdate &= "LastName = '" & GetStrippedField(row, "Contact_LastName") & "' ,"
            If Len(GetStrippedField(row, "Contact_MiddleName")) > 0 Then sSQLUpdate &= "MiddleName = '" & GetStrippedField(row, "Contact_MiddleName") & "' ,"
            If Len(GetStrippedField(row, "Contact_Salutation")) > 0 Then sSQLUpdate &= "Salutation = '" & GetStrippedField(row, "Contact_Salutation") & "' ,"
            If Len(GetStrippedField(row, "Contact_Phone1")) > 0 Then sSQLUpdate &= "Phone1 = '" & GetStrippedField(row, "Contact_Phone1") & "' ,"
            If Len(GetStrippedField(row, "Contact_Phone2")) > 0 Then sSQLUpdate &= "Phone2 = '" & GetStrippedField(row, "Contact_Phone2") & "' ,"
            If Len(GetStrippedField(row, "Contact_Cell")) > 0 Then sSQLUpdate &= "Cell = '" & GetStrippedField(row, "Contact_Cell") & "' ,"
            If Len(GetStrippedField(row, "Contact_Fax")) > 0 Then sSQLUpdate &= "Fax = '" & GetStrippedField(row, "Contact_Fax") & "' ,"
            If Len(GetStrippedField(row, "Contact_Pager")) > 0 Then sSQLUpdate &= "Pager = '" & GetStrippedField(row, "Contact_Pager") & "' ,"
            If Len(GetStrippedField(row, "Contact_Title")) > 0 Then sSQLUpdate &= "Title = '" & GetStrippedField(row, "Contact_Title") & "' ,"
            If Len(GetStrippedField(row, "Contact_Email")) > 0 Then sSQLUpdate &= "Email = '" & GetStrippedField(row, "Contact_Email") & "' ,"
            If Len(GetStrippedField(row, "Contact_SystemID")) > 0 Then sSQLUpdate &= "SystemID = '" & GetStrippedField(row, "Contact_SystemID") & "' ,"
            ' HourlyRate and HourlyCost are written unquoted through SqlNumber. A value CDec
            ' cannot parse throws, and the handler below records the error on the row.
            If Len(GetStrippedField(row, "Contact_HourlyRate")) > 0 Then sSQLUpdate &= "HourlyRate = " & SqlNumber(GetStrippedField(row, "Contact_HourlyRate")) & " ,"
            If Len(GetStrippedField(row, "Contact_HourlyCost")) > 0 Then sSQLUpdate &= "HourlyCost = " & SqlNumber(GetStrippedField(row, "Contact_HourlyCost")) & " ,"
            If Len(GetStrippedField(row, "Contact_UserDefined1")) > 0 Then sSQLUpdate &= "UserDefined1 = '" & GetStrippedField(row, "Contact_UserDefined1") & "' ,"
            If Len(GetStrippedField(row, "Contact_UserDefined2")) > 0 Then sSQLUpdate &= "UserDefined2 = '" & GetStrippedField(row, "Contact_UserDefined2") & "' ,"
            If Len(GetStrippedField(row, "Contact_UserDefined3")) > 0 Then sSQLUpdate &= "UserDefined3 = '" & GetStrippedField(row, "Contact_UserDefined3") & "' ,"
            If Len(GetStrippedField(row, "Contact_UserDefined4")) > 0 Then sSQLUpdate &= "UserDefined4 = '" & GetStrippedField(row, "Contact_UserDefined4") & "' ,"
            If Len(GetStrippedField(row, "Contact_UserDefined5")) > 0 Then sSQLUpdate &= "UserDefined5 = '" & GetStrippedField(row, "Contact_UserDefined5") & "' ,"
            If Len(GetStrippedField(row, "Contact_UserDefined6")) > 0 Then sSQLUpdate &= "UserDefined6 = '" & GetStrippedField(row, "Contact_UserDefined6") & "' ,"
            If Len(GetStrippedField(row, "Contact_UserDefined7")) > 0 Then sSQLUpdate &= "UserDefined7 = '" & GetStrippedField(row, "Contact_UserDefined7") & "' ,"
            If Len(GetStrippedField(row, "Contact_UserDefined8")) > 0 Then sSQLUpdate &= "UserDefined8 = '" & GetStrippedField(row, "Contact_UserDefined8") & "' ,"

            If Len(GetStrippedField(row, "Contact_UserDefined9")) > 0 Then sSQLUpdate &= "UserDefined9 = '" & GetStrippedField(row, "Contact_UserDefined9") & "' ,"
            If Len(GetStrippedField(row, "Contact_UserDefined10")) > 0 Then sSQLUpdate &= "UserDefined10 = '" & GetStrippedField(row, "Contact_UserDefined10") & "' ,"

            ' Only a positive key is written, so CustomFieldKey is left unchanged when no
            ' custom-field record is involved.
            If mlCFDKey > 0 Then sSQLUpdate &= "CustomFieldKey = " & CStr(mlCFDKey) & " ,"

            ' Nothing to set means no UPDATE at all, so DateUpdated is not changed for a row with
            ' no contact values.
            If Len(sSQLUpdate) = 0 Then Exit Sub
            ' DateUpdated closes the SET list, which is why every earlier fragment can end with a
            ' comma. Its value is the local time minus ten minutes, formatted "yyyyMMdd HH:mm:ss"
            ' with the invariant culture. For example, 14:30:00 is written as 14:20:00, and
            ' 00:05:00 becomes 23:55:00 of the previous day.
            sSQLUpdate &= "DateUpdated = '" & Now.AddMinutes(-10).ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
            ' With only Title filled and UserKey 42, this gives "Update tUser Set Title =
            ' 'Manager' ,DateUpdated = '…' Where UserKey = 42".
            sSQL = "Update tUser Set " & sSQLUpdate & " Where UserKey = " & UserKey
            d.ExecNonQuery(CommandType.Text, sSQL)

        Catch ex As Exception
            ' The error is both logged and appended to the row, so the failing row carries the
            ' message as well.
            LogMessage("UpdateContact: " & ex.Message)
            AppendError(row, "UpdateContact: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' CDec parses the text with the current culture, and ToString with the invariant culture
    ''' always emits '.' as the decimal separator. For example, "1,234.50" under an en-US culture
    ''' becomes 1234.50. Non-numeric text throws, and the calling method's handler catches it.
    ''' </summary>
    Private Function SqlNumber(ByVal value As String) As String
        Return CDec(value).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Checks every row before import and returns True only when LineErrorCount is zero. If an
    ''' exception is caught, the function ends without a Return, so the Boolean result is False.
    ''' </summary>
    Private Function ValidateContactHistory() As Boolean

        Try
            u.ErrorClearAll()

            Dim row As DataRow
            Dim LineCount As Long = 1


            For Each row In Data.Rows
                LineCount += 1

                Required(row, GetField(row, "CompanyName"), " A Company Name is required")
                Required(row, GetField(row, "Subject"), " A subject is required")
                Required(row, GetField(row, "AssignedTo"), " The activity was not assigned to anyone")

                ' FollowUpDate is required and must pass ValidateDate. CompletedDate below is
                ' checked only when it is filled.
                If Len(GetField(row, "FollowUpDate")) > 0 Then
                    If Not ValidateDate(row, GetField(row, "FollowUpDate"), "") Then AppendError(row, "The Follow Up date is not a valid date format")
                Else
                    AppendError(row, "The Follow Up date is required")
                End If

                If Len(GetField(row, "CompletedDate")) > 0 Then
                    If Not ValidateDate(row, GetField(row, "CompletedDate"), "") Then AppendError(row, "The date completed is not a valid date format")
                End If

                ' The allowed Type values come from a company-specific string list fetched with
                ' StringID "CMActityType". The lookup runs again for every row that has a Type. If
                ' it returns nothing, the built-in list "CALL|APPT|NEXT ACTION|OTHER" is used.
                If Len(GetField(row, "Type")) > 0 Then
                    Dim sTypes As String
                    d.RemoveParameters()
                    d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
                    d.AddParameter("@StringID", "CMActityType", 0, 0)
                    Dim dvTypes As DataView = d.ExecuteDataView("sptStringCompanyGetByStringID")
                    If d.Populated Then
                        sTypes = "  " & u.OverrideNull(dvTypes(0)("StringDropDown")).ToUpper
                    Else
                        sTypes = "  CALL|APPT|NEXT ACTION|OTHER"
                    End If

                    ' The test is a case-insensitive substring search of the whole list, so "call"
                    ' or even "APP" gives a position above 0 and passes, while "Meeting" gives 0
                    ' and raises the error.
                    If InStr(1, sTypes, GetField(row, "Type").ToUpper) = 0 Then AppendError(row, "The Activity type is not a valid value")
                End If

                If Len(GetField(row, "Priority")) > 0 Then
                    ' Priority, Status and Outcome use the same substring rule against fixed
                    ' lists. For example, "Medium" passes because "MEDIUM" occurs in "2-MEDIUM",
                    ' while "4-Low" fails.
                    If InStr(1, "  1-HIGH|2-MEDIUM|3-LOW", GetField(row, "Priority").ToUpper) = 0 Then AppendError(row, "The Priority is not a valid value")
                End If

                If Len(GetField(row, "Status")) > 0 Then
                    If InStr(1, "  OPEN|COMPLETED", GetField(row, "Status").ToUpper) = 0 Then AppendError(row, "The Status is not a valid value")
                End If

                If Len(GetField(row, "Outcome")) > 0 Then
                    If InStr(1, "  SUCCESSFUL|UNSUCCESSFUL", GetField(row, "Outcome").ToUpper) = 0 Then AppendError(row, "The Outcome is not a valid value")
                End If

                If Len(GetField(row, "Notes")) > 4000 Then AppendError(row, "The note field is greater than 4000 characters")
                ValidLength(row, LineCount, "CompanyName", 100)
                ValidLength(row, LineCount, "Address1", 100)
                ValidLength(row, LineCount, "FirstName", 100)
                ValidLength(row, LineCount, "LastName", 100)
                ValidLength(row, LineCount, "Notes", 4000)

            Next

            If LineErrorCount > 0 Then
                Return (False)
            Else
                Return (True)
            End If

        Catch ex As Exception
            LogMessage("ValidateContactHistory: " & ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Sends each row to spImportContactHistory on its own, with no transaction, so rows that
    ''' succeed stay saved when later rows fail. Matching the company, contact and assigned user is
    ''' left to the procedure, which reports a failed match as a negative return value.
    ''' </summary>
    Private Sub ImportContactHistory()

        Try
            Dim row As DataRow
            Dim LineCount As Long = 1

            For Each row In Data.Rows
                LineCount += 1
                ' LineCount is raised before the event, so progress is reported from 2 up to
                ' Rows.Count + 1.
                RaiseEvent MoveLine("Contact History", Data.Rows.Count, LineCount)

                ' Parameters are cleared on every row so none from the previous row are sent
                ' again.
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)
                d.AddParameter("@CompanyName", u.DBValue(GetField(row, "CompanyName")), 0, 0)
                d.AddParameter("@Address1", u.DBValue(GetField(row, "Address1")), 0, 0)
                d.AddParameter("@FirstName", u.DBValue(GetField(row, "FirstName")), 0, 0)
                d.AddParameter("@LastName", u.DBValue(GetField(row, "LastName")), 0, 0)


                ' The fallback values "Call", "2-Medium" and "Completed" given to OverrideBlank
                ' are all members of the lists that ValidateContactHistory accepts.
                d.AddParameter("@Type", u.OverrideBlank(GetField(row, "Type"), "Call"), 0, 0)
                d.AddParameter("@Priority", u.OverrideBlank(GetField(row, "Priority"), "2-Medium"), 0, 0)

                d.AddParameter("@Subject", u.DBValue(GetField(row, "Subject")), 0, 0)
                d.AddParameter("@AssignedTo", u.DBValue(GetField(row, "AssignedTo")), 0, 0)
                d.AddParameter("@Status", u.OverrideBlank(GetField(row, "Status"), "Completed"), 0, 0)
                d.AddParameter("@Outcome", u.DBValue(GetField(row, "Outcome")), 0, 0)
                ' The column names and the parameter names differ here: FollowUpDate feeds
                ' @ActivityDate, FollowUpTime feeds @ActivityTime and CompletedDate feeds
                ' @DateCompleted.
                d.AddParameter("@ActivityDate", u.DBValue(GetField(row, "FollowUpDate")), 0, 0)
                d.AddParameter("@ActivityTime", u.DBValue(GetField(row, "FollowUpTime")), 0, 0)
                d.AddParameter("@DateCompleted", u.DBValue(GetField(row, "CompletedDate")), 0, 0)
                d.AddParameter("@Notes", u.DBValue(Trim(GetField(row, "Notes"))), 0, 0)

                d.ExecNonQuery("spImportContactHistory")
                If d.ReturnValue < 0 Then
                    ' Only -1, -2 and -3 produce a message. Any other negative value adds no
                    ' error, so the row is still queued in ToDelete below.
                    Select Case d.ReturnValue
                        Case -1
                            AppendError(row, "The company was not found")
                        Case -2
                            AppendError(row, "The contact was not found for this company")
                        Case -3
                            AppendError(row, "The assigned user was not found")
                    End Select

                End If

                ' A row is queued for removal only if its SystemErrors is still empty, so rejected
                ' rows stay in the table with their errors.
                If u.OverrideNull(row("SystemErrors")).Length = 0 Then ToDelete.Add(row)
            Next
        Catch ex As Exception
            LogMessage("ImportContactHistory: " & ex.Message)
        End Try
    End Sub

#End Region

#Region " Employee"


    ''' <summary>
    ''' Requires both names and checks the optional HourlyRate, HourlyCost and Email values. Like
    ''' the other validators, it returns True only when LineErrorCount is zero, and False if an
    ''' exception is caught.
    ''' </summary>
    Private Function ValidateEmployee() As Boolean

        Try
            u.ErrorClearAll()

            Dim row As DataRow
            Dim LineCount As Long = 1


            For Each row In Data.Rows
                LineCount += 1

                Required(row, GetField(row, "FirstName"), " A first name is required")
                Required(row, GetField(row, "LastName"), " A last name is required")


                ' These IsNumeric checks run ahead of the CDec conversion that SqlNumber performs
                ' when InsertUser writes HourlyRate and HourlyCost.
                If Len(GetField(row, "HourlyRate")) > 0 Then
                    If Not IsNumeric(GetField(row, "HourlyRate")) Then AppendError(row, "The Client hourly rate is not numeric")
                End If

                If Len(GetField(row, "HourlyCost")) > 0 Then
                    If Not IsNumeric(GetField(row, "HourlyCost")) Then AppendError(row, "The hourly cost is not numeric")
                End If


                If Len(GetField(row, "Email")) > 0 Then
                    If Not u.ValidateEMail(GetField(row, "Email"), "") Then AppendError(row, "The email is not a valid email")
                End If

            Next

            If LineErrorCount > 0 Then
                Return (False)
            Else
                Return (True)
            End If


        Catch ex As Exception
            LogMessage("ValidateEmployee: " & ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Looks up each row's employee in tUser by company, first name and last name, then either
    ''' passes the UserKey to UpdateUser or calls InsertUser. When several users share the name,
    ''' Phone1 decides which one is used. Each row is committed on its own, with no transaction.
    ''' </summary>
    Private Sub ImportEmployee()

        Try
            Dim row As DataRow
            Dim dv As DataView
            Dim LineCount As Integer = 0
            Dim sSQL As String

            ' The lookups in the loop are plain text with no parameters, so parameters are cleared
            ' only once, before the loop.
            d.RemoveParameters()

            For Each row In Data.Rows
                LineCount += 1
                RaiseEvent MoveLine("Employees", Data.Rows.Count, LineCount)

                sSQL = "Select UserKey, Phone1 from tUser (NOLOCK) Where CompanyKey = " & mlCompanyKey
                ' Single quotes in the names are doubled so they stay inside the SQL literal. For
                ' example, O'Neil becomes O''Neil.
                sSQL &= " and FirstName = '" & Replace(GetField(row, "FirstName"), "'", "''")
                sSQL &= "' and LastName = '" & Replace(GetField(row, "LastName"), "'", "''") & "'"

                dv = d.ExecuteDataView(CommandType.Text, sSQL)
                If d.Populated Then
                    ' There are four outcomes. With several name matches, the first one whose
                    ' Phone1 equals the row's Phone1 is updated, and a new user is inserted if
                    ' none does. A single match is updated whatever its phone. No match inserts.
                    If dv.Count > 1 Then
                        ' RowFilter uses DataView expression syntax, in which a quote is escaped
                        ' by doubling it, the same as in the SQL above.
                        dv.RowFilter = "Phone1 = '" & Replace(GetField(row, "Phone1"), "'", "''") & "'"
                        If dv.Count > 0 Then
                            UpdateUser(dv(0)("UserKey"), row)
                        Else
                            InsertUser(row)
                        End If
                    ElseIf dv.Count = 1 Then
                        UpdateUser(dv(0)("UserKey"), row)

                    Else
                        InsertUser(row)
                    End If
                Else
                    InsertUser(row)
                End If
                ' As with contact history, only rows whose SystemErrors is still empty are queued
                ' in ToDelete.
                If u.OverrideNull(row("SystemErrors")).Length = 0 Then ToDelete.Add(row)
            Next
        Catch ex As Exception
            LogMessage("ImportEmployee: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the column list and the value list side by side, so each non-empty field adds a name
    ''' and its value at the same position. Text values are quoted, and HourlyRate and HourlyCost go
    ''' through SqlNumber.
    ''' </summary>
    Private Sub InsertUser(ByVal row As DataRow)

        Try
            Dim sSQL As String
            Dim sSQLFields As String = ""
            Dim sSQLValues As String = ""
            Dim i As Integer

            ' The columns read here have no "Contact_" prefix, unlike the ones UpdateContact
            ' reads, so the two methods expect different column names.
            If Len(GetStrippedField(row, "FirstName")) > 0 Then
                sSQLFields &= "FirstName, "
                sSQLValues &= "'" & GetStrippedField(row, "FirstName") & "' ,"
            End If

            If Len(GetStrippedField(row, "LastName")) > 0 Then
                sSQLFields &= "LastName, "
                sSQLValues &= "'" & GetStrippedField(row, "LastName") & "' ,"
            End If

            If Len(GetStrippedField(row, "Salutation")) > 0 Then
                sSQLFields &= "Salutation, "
                sSQLValues &= "'" & GetStrippedField(row, "Salutation") & "' ,"
            End If


            If Len(GetStrippedField(row, "Phone1")) > 0 Then
                sSQLFields &= "Phone1, "
                sSQLValues &= "'" & GetStrippedField(row, "Phone1") & "' ,"
            End If


            If Len(GetStrippedField(row, "Phone2")) > 0 Then
                sSQLFields &= "Phone2, "
                sSQLValues &= "'" & GetStrippedField(row, "Phone2") & "' ,"
            End If

            If Len(GetStrippedField(row, "Cell")) > 0 Then
                sSQLFields &= "Cell, "
                sSQLValues &= "'" & GetStrippedField(row, "Cell") & "' ,"
            End If

            If Len(GetStrippedField(row, "Fax")) > 0 Then
                sSQLFields &= "Fax, "
                sSQLValues &= "'" & GetStrippedField(row, "Fax") & "' ,"
            End If

            If Len(GetStrippedField(row, "Pager")) > 0 Then
                sSQLFields &= "Pager, "
                sSQLValues &= "'" & GetStrippedField(row, "Pager") & "' ,"
            End If

            If Len(GetStrippedField(row, "Title")) > 0 Then
                sSQLFields &= "Title, "
                sSQLValues &= "'" & GetStrippedField(row, "Title") & "' ,"
            End If

            If Len(GetStrippedField(row, "Email")) > 0 Then
                sSQLFields &= "Email, "
                sSQLValues &= "'" & GetStrippedField(row, "Email") & "' ,"
            End If

            If Len(GetStrippedField(row, "SystemID")) > 0 Then
                sSQLFields &= "SystemID, "
                sSQLValues &= "'" & GetStrippedField(row, "SystemID") & "' ,"
            End If

            If Len(GetStrippedField(row, "HourlyRate")) > 0 Then
                sSQLFields &= "HourlyRate, "
                sSQLValues &= SqlNumber(GetStrippedField(row, "HourlyRate")) & " ,"
            End If

            If Len(GetStrippedField(row, "HourlyCost")) > 0 Then
                sSQLFields &= "HourlyCost, "
                sSQLValues &= SqlNumber(GetStrippedField(row, "HourlyCost")) & " ,"
            End If

            If Len(GetStrippedField(row, "UserDefined1")) > 0 Then
                sSQLFields &= "UserDefined1, "
                sSQLValues &= "'" & GetStrippedField(row, "UserDefined1") & "' ,"
            End If

            If Len(GetStrippedField(row, "UserDefined2")) > 0 Then
                sSQLFields &= "UserDefined2, "
                sSQLValues &= "'" & GetStrippedField(row, "UserDefined2") & "' ,"
            End If

            If Len(GetStrippedField(row, "UserDefined3")) > 0 Then
                sSQLFields &= "UserDefined3, "
                sSQLValues &= "'" & GetStrippedField(row, "UserDefined3") & "' ,"
            End If

            If Len(GetStrippedField(row, "UserDefined4")) > 0 Then
                sSQLFields &= "UserDefined4, "
                sSQLValues &= "'" & GetStrippedField(row, "UserDefined4") & "' ,"
            End If

            If Len(GetStrippedField(row, "UserDefined5")) > 0 Then
                sSQLFields &= "UserDefined5, "
                sSQLValues &= "'" & GetStrippedField(row, "UserDefined5") & "' ,"
            End If

            If Len(GetStrippedField(row, "UserDefined6")) > 0 Then
                sSQLFields &= "UserDefined6, "
                sSQLValues &= "'" & GetStrippedField(row, "UserDefined6") & "' ,"
            End If

            If Len(GetStrippedField(row, "UserDefined7")) > 0 Then
                sSQLFields &= "UserDefined7, "
                sSQLValues &= "'" & GetStrippedField(row, "UserDefined7") & "' ,"
            End If

            If Len(GetStrippedField(row, "UserDefined8")) > 0 Then
                sSQLFields &= "UserDefined8, "
                sSQLValues &= "'" & GetStrippedField(row, "UserDefined8") & "' ,"
            End If

            If Len(GetStrippedField(row, "UserDefined9")) > 0 Then
                sSQLFields &= "UserDefined9, "
                sSQLValues &= "'" & GetStrippedField(row, "UserDefined9") & "' ,"
            End If


            If Len(GetStrippedField(row, "UserDefined10")) > 0 Then
                sSQLFields &= "UserDefined10, "
                sSQLValues &= "'" & GetStrippedField(row, "UserDefined10") & "' ,"
            End If


            ' The fixed columns Active, AutoAssign and CompanyKey always close both lists, so the
            ' trailing commas left by earlier fields are followed by a value. With only FirstName
            ' and Title filled and company key 7, the statement is "Insert Into tUser (FirstName,
            ' Title, Active, AutoAssign, CompanyKey) Values ('Ann' ,'Manager' ,1 , 0, 7)".
            sSQLFields &= "Active, AutoAssign, CompanyKey"
            sSQLValues &= "1 , 0, " & mlCompanyKey

            sSql = "Insert Into tUser (" & sSQLFields & ") Values (" & sSQLValues & ")"
            d.ExecNonQuery(CommandType.Text, sSql)

        Catch ex As Exception
            ' A failure, including a CDec error from SqlNumber, is logged and appended to the row
            ' with the msSystemError prefix, so the row is not queued in ToDelete by
            ' ImportEmployee.
            LogMessage("InsertUser: " & ex.Message)
            AppendError(row, msSystemError & ex.Message)
        End Try

    End Sub

#End Region

End Class

End Namespace
