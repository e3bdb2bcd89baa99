' Loads a delimited text file into a DataTable and checks the rows before they are imported as
' companies and contacts. SetupTable turns the header line into upper-case string columns. AddData
' then reads each following record into a row, joining physical lines while a quoted field is
' still open. ValidateContacts checks every row and returns False once any row error is counted.
' The Delimiter, StringQualifier and LineDelimiter settings must be assigned before parsing,
' because both parsers read them. Setting CompanyKey immediately loads the company's preference
' flags, so msConn must already hold a connection string at that point.
Imports WelneLio.Support
Imports System.IO
Imports System.Data.SqlClient
Imports System.net.mail
Imports System.net.mime.MediaTypeNames
Imports WelneLio.DAL
Imports System.ComponentModel
Imports System.Web
Imports Google.GData.Calendar

Namespace Support
Partial Public Class Import

#Region " Declarations "
  ''' <summary>
  ''' SetupTable creates this table from the header line and AddData fills it; DataSource lets a
  ''' caller read it or supply its own table.
  ''' </summary>
  Private Data As DataTable
  ''' <summary>
  ''' Last column index (column count minus one); AddData stops scanning a record once it has filled
  ''' this index, so extra trailing fields are dropped.
  ''' </summary>
  Private mlNumTitles As Integer
  Private msLines As String
  Private msTitles As String
  Private msOutputString As String
  ''' <summary>
  ''' Used in the preference query and when looking up the custom field sets.
  ''' </summary>
  Private mlCompanyKey As Integer
  Private mlUserKey As Int64
  ''' <summary>
  ''' The three requirement flags are set only by GetCompanyPreferences and are True only when the
  ''' stored preference equals 1.
  ''' </summary>
  Private mbRequireClasses As Boolean
  Private mbRequireTasks As Boolean
  Private mbRequireItems As Boolean
  ''' <summary>
  ''' Connection string passed to the DAL in GetCompanyPreferences and to both CustomFields objects
  ''' in ValidateContacts.
  ''' </summary>
  Private msConn As String
  Private TMSettings As Config
  Private tzs As Hashtable
  Private dvAccounts As DataView
  ''' <summary>
  ''' Set by ValidateContacts when a column name starts with CFCOMPANY_ or CFCONTACT_; moCFH and
  ''' moCFD are created only when their flag is set.
  ''' </summary>
  Private mbHasCFHeader As Boolean
  Private mbHasCFDetail As Boolean
  Private moCFH As CustomFields
  Private moCFD As CustomFields
  Private tz As Win32TimeZone
  Private TranErrors As Boolean
#End Region

#Region " Delegates And Events "

  ''' <summary>
  ''' Opens MessagesImport.txt in the application base directory in append mode on every call and
  ''' writes one line; any exception is swallowed so a logging failure never interrupts an import.
  ''' </summary>
  Sub LogMessage(ByVal ms As String)

    Try
      Dim oWrite As New StreamWriter(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesImport.txt", True)
      oWrite.WriteLine(ms)
      oWrite.Close()
      oWrite = Nothing
    Catch ex As Exception

    End Try

  End Sub

#End Region

  ''' <summary>
  ''' The Int64 value is stored in an Integer field, so a key outside the Int32 range raises an
  ''' OverflowException. The setter then reloads the preference flags straight away.
  ''' </summary>
  WriteOnly Property CompanyKey() As Int64
    Set(ByVal Value As Int64)
      mlCompanyKey = Value

      GetCompanyPreferences()

    End Set
  End Property

  WriteOnly Property UserKey() As Int64
    Set(ByVal Value As Int64)
      mlUserKey = Value
    End Set
  End Property

  WriteOnly Property FileName() As String
    Set(ByVal Value As String)
      msFileName = Value
    End Set
  End Property

  WriteOnly Property TimeZoneIndex() As Int32
    Set(ByVal Value As Int32)
      mlTimeZoneIndex = Value
    End Set
  End Property

  ReadOnly Property Validated() As Boolean
    Get
      Return mbValidated
    End Get
  End Property

  ''' <summary>
  ''' Code 1 disables the text qualifier and clears it; code 2 enables it with a double quote. Any
  ''' other value leaves both settings as they were.
  ''' </summary>
  WriteOnly Property StringQualifier() As Int16
    Set(ByVal Value As Int16)
      Select Case Value

        Case 1
          mbUseTextQualifier = False
          ksStringQualifier = ""
        Case 2
          mbUseTextQualifier = True
          ksStringQualifier = Chr(34)

      End Select
    End Set
  End Property

  ''' <summary>
  ''' Changes only the flag, not the qualifier character, so setting True without StringQualifier =
  ''' 2 reuses whatever qualifier was set before.
  ''' </summary>
  WriteOnly Property UseTextQualifier() As Boolean
    Set(ByVal Value As Boolean)
      mbUseTextQualifier = Value
    End Set
  End Property

  ''' <summary>
  ''' 1 selects a comma, 2 an asterisk and 3 a tab; any other code falls back to a comma.
  ''' </summary>
  WriteOnly Property Delimiter() As Int16
    Set(ByVal Value As Int16)

      Select Case Value
        Case 1
          ksDelimiter = ","
        Case 2
          ksDelimiter = "*"
        Case 3
          ksDelimiter = vbTab
        Case Else
          ksDelimiter = ","
      End Select

    End Set
  End Property

  ''' <summary>
  ''' AddData inserts this text between physical lines when a quoted field spans more than one line.
  ''' </summary>
  WriteOnly Property LineDelimiter() As String
    Set(ByVal Value As String)
      ksLineDelimiter = Value
    End Set
  End Property

  WriteOnly Property OutputLineFeed() As String
    Set(ByVal Value As String)
      ksCrLf = Value
    End Set
  End Property

  ReadOnly Property ResultString() As String
    Get
      Return msOutputString
    End Get
  End Property

  ReadOnly Property ErrorString() As String
    Get
      Return u.ErrorGetHTML(False)
    End Get
  End Property

  ReadOnly Property ErrorCount() As Long
    Get
      Return u.ErrorCount
    End Get
  End Property

  ''' <summary>
  ''' Records an import request through sptImportInsert; a failure is only written to the message
  ''' log, so the caller gets no indication of it.
  ''' </summary>
  Sub LogImport(ByVal iFunction As ImportType, ByVal CompanyKey As Long, ByVal UserKey As Long, ByVal iDelimiter As Short, ByVal iTextQualifier As Short, ByVal FileName As String)
    Try

      d.RemoveParameters()
      d.AddParameter("@CompanyKey", CompanyKey, 0, 0)
      d.AddParameter("@UserKey", UserKey, 0, 0)
      d.AddParameter("@ImportType", iFunction, 0, 0)
      d.AddParameter("@Delimiter", iDelimiter, 0, 0)
      d.AddParameter("@TextQualifier", iTextQualifier, 0, 0)
      d.AddParameter("@FileName", FileName, 0, 0)
      d.ExecNonQuery("sptImportInsert")

    Catch ex As Exception
      LogMessage("LogImport: " & ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Returns Nothing when the procedure yields no rows, and also after an exception, because the
  ''' Catch block falls through without a Return.
  ''' </summary>
  Function GetOpenImports() As DataView
    Try

      d.RemoveParameters()
      Dim dv As DataView = d.ExecuteDataView("sptImportGetList")
      If d.Populated Then
        Return dv
      Else
        Return Nothing
      End If

    Catch ex As Exception
      LogMessage("GetOpenImports: " & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' DateImported is stamped with the server's local time (Now) when the status and log text are
  ''' written.
  ''' </summary>
  Sub UpdateLog(ByVal ImportKey As Long, ByVal Status As Short, ByVal Errors As String)
    Try

      d.RemoveParameters()
      d.AddParameter("@ImportKey", ImportKey, 0, 0)
      d.AddParameter("@DateImported", Now, 0, 0)
      d.AddParameter("@Status", Status, 0, 0)
      d.AddParameter("@LogText", Errors, 0, 0)
      d.ExecNonQuery("sptImportUpdate")

    Catch ex As Exception
      LogMessage("UpdateLog: " & ex.Message)
    End Try
  End Sub

  Public Property DataSource() As DataTable
    Set
      Data = Value
    End Set
    Get
      Return Data
    End Get
  End Property

  ''' <summary>
  ''' Parses the header with a per-character state machine. bFieldStart marks the first character of
  ''' a field, and bInQualifier is set when that character is the qualifier. A delimiter ends the
  ''' field only outside a qualifier, or right after the closing qualifier. Example with quotes
  ''' enabled, header "Company Name",City: the opening quote sets bInQualifier and the closing quote
  ''' is not appended. The comma follows a quote, so COMPANY NAME is added; City reaches the last
  ''' character and becomes CITY.
  ''' </summary>
  Private Sub SetupTable(ByVal sLine As String)
    Dim sChar As Char
    Dim lPos As Long
    Dim bInQualifier As Boolean
    Dim bFieldStart As Boolean
    Dim sPrevChar As Char
    Dim iColumn As Integer
    Dim sField As String

    Try
      Data = New DataTable
      bFieldStart = True

      ' A header without any delimiter is rejected, so a single-column file cannot be read.
      If InStr(sLine, ksDelimiter) > 0 Then

        For lPos = 0 To Len(sLine) - 1
          sChar = sLine.Chars(CInt(lPos))

          If sChar.ToString = ksDelimiter Then
            If bInQualifier Then
              If sPrevChar = ksStringQualifier Then
                ' DataColumnCollection.Contains ignores case, so Name and NAME count as
                ' duplicates. On a duplicate the method stops and Data keeps only the columns
                ' added so far.
                If Not Data.Columns.Contains(sField) Then
                  Data.Columns.Add(sField.ToUpper, System.Type.GetType("System.String"))
                Else
                  u.ErrorAdd("There are duplicate columns specified")
                  Return
                End If
                bFieldStart = True
                bInQualifier = False
                sField = ""
              Else
                sField &= sChar
                bFieldStart = False
              End If

              ' A delimiter that is the last character inside an unclosed qualifier still ends the
              ' field, so the final column is not lost.
              If lPos = Len(sLine) - 1 And iColumn <= Data.Columns.Count Then
                If Not Data.Columns.Contains(sField) Then
                  Data.Columns.Add(sField.ToUpper, System.Type.GetType("System.String"))
                Else
                  u.ErrorAdd("There are duplicate columns specified")
                  Return
                End If
                bFieldStart = True
                bInQualifier = False
                sField = ""
              End If
            Else
              ' An unquoted field is trimmed before the duplicate check and before it is added. A
              ' trailing delimiter closes the previous field without creating an extra empty
              ' column.
              If Not Data.Columns.Contains(sField.Trim) Then
                Data.Columns.Add(sField.ToUpper.Trim, System.Type.GetType("System.String"))
              Else
                u.ErrorAdd("There are duplicate columns specified")
                Return
              End If
              bFieldStart = True
              bInQualifier = False
              sField = ""
            End If
          Else
            If bFieldStart Then
              If sChar = ksStringQualifier And mbUseTextQualifier Then
                bInQualifier = True
              Else
                bInQualifier = False
                sField &= sChar
                If lPos = Len(sLine) - 1 Then
                  If Not Data.Columns.Contains(sField.Trim) Then
                    Data.Columns.Add(sField.ToUpper.Trim, System.Type.GetType("System.String"))
                  Else
                    u.ErrorAdd("There are duplicate columns specified")
                    Return
                  End If
                  bFieldStart = True
                  bInQualifier = False
                  sField = ""
                End If
              End If
            Else
              ' Inside a qualifier the qualifier characters themselves are skipped, so only the
              ' text between the quotes forms the name.
              If Not (sChar = ksStringQualifier And bInQualifier) Then
                sField &= sChar
              End If
              If lPos = Len(sLine) - 1 Then
                If Not Data.Columns.Contains(sField.Trim) Then
                  Data.Columns.Add(sField.ToUpper.Trim, System.Type.GetType("System.String"))
                Else
                  u.ErrorAdd("There are duplicate columns specified")
                  Return
                End If
                bFieldStart = True
                bInQualifier = False
                sField = ""
              End If
            End If
            ' Runs after any end-of-line reset above; at that point the line has no more
            ' characters left to read.
            bFieldStart = False
          End If

          sPrevChar = sChar
        Next

      Else
        u.ErrorAdd("The field delimiter was not found in the first row. The file can not be read")
      End If

    Catch ex As Exception
      LogMessage("SetupTable: " & ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Reads records from the reader's current position to its end, using the same state machine as
  ''' SetupTable. Values are written by column position and trimmed.
  ''' </summary>
  Private Sub AddData(ByVal oText As StreamReader)
    Dim bInQualifier As Boolean
    Dim sPrevChar As Char
    Dim sLine As String
    Dim sChar As Char
    Dim lPos As Long
    Dim bFieldStart As Boolean
    Dim iColumn As Integer
    Dim sField As String
    Dim drRow As DataRow
    Dim sNextLine As String

    Try
      sLine = oText.ReadLine
      LogMessage("Reading Data")

      ' While IsOpenLine reports an unfinished quoted field, the next physical line is trimmed and
      ' appended after ksLineDelimiter. Reaching end of file mid-field records an error and
      ' returns, keeping the rows already added.
      Do While IsOpenLine(sLine)
        sNextLine = oText.ReadLine
        If sNextLine Is Nothing Then
          u.ErrorAdd("The file has an open field and can not be imported")
          Return
        End If
        sLine = sLine & ksLineDelimiter & Trim(sNextLine)
      Loop

      ' Example with three columns, so mlNumTitles = 2. The record a,b,c,d fills indexes 0 to 2;
      ' the comma after c raises iColumn to 3 and ends the scan, so d is dropped. The record a,b
      ' leaves index 2 as DBNull.
      mlNumTitles = Data.Columns.Count - 1
      LogMessage("Column Count " & mlNumTitles)

      ' A blank line has no characters to scan, so it still adds a row with every column null.
      Do While sLine IsNot Nothing
        drRow = Data.NewRow
        bFieldStart = True
        iColumn = 0
        sField = ""

        For lPos = 0 To Len(sLine) - 1
          sChar = sLine.Chars(CInt(lPos))

          If sChar.ToString = ksDelimiter Then
            If bInQualifier Then
              If sPrevChar = ksStringQualifier Then
                drRow(iColumn) = Trim(sField)
                iColumn += 1
                bFieldStart = True
                bInQualifier = False
                sField = ""
              Else
                sField &= sChar
                bFieldStart = False
              End If

              ' Same end-of-line rule as in SetupTable: a trailing delimiter inside an unclosed
              ' qualifier still stores the field.
              If lPos = Len(sLine) - 1 And iColumn < Data.Columns.Count Then
                drRow(iColumn) = Trim(sField)
                iColumn += 1
                bFieldStart = True
                bInQualifier = False
                sField = ""
              End If
            Else
              drRow(iColumn) = Trim(sField)
              iColumn += 1
              bFieldStart = True
              bInQualifier = False
              sField = ""
            End If
          Else
            If bFieldStart Then
              If sChar = ksStringQualifier And mbUseTextQualifier Then
                bInQualifier = True
              Else
                bInQualifier = False
                sField &= sChar
                If lPos = Len(sLine) - 1 Then
                  drRow(iColumn) = Trim(sField)
                  iColumn += 1
                  bFieldStart = True
                  bInQualifier = False
                  sField = ""
                End If
              End If
            Else
              If Not (sChar = ksStringQualifier And bInQualifier) Then
                sField &= sChar
              End If
              If lPos = Len(sLine) - 1 Then
                drRow(iColumn) = Trim(sField)
                iColumn += 1
                bFieldStart = True
                bInQualifier = False
                sField = ""
              End If
            End If
            bFieldStart = False
          End If

          sPrevChar = sChar
          ' Checked after every character. This guarantees drRow is never indexed past the last
          ' column, even when a record has more fields than the header.
          If iColumn > mlNumTitles Then
            Exit For
          End If
        Next

        Data.Rows.Add(drRow)

        sLine = oText.ReadLine
        Do While IsOpenLine(sLine)
          sNextLine = oText.ReadLine
          If sNextLine Is Nothing Then
            u.ErrorAdd("The file has an open field and can not be imported")
            Return
          End If
          sLine = sLine & ksLineDelimiter & Trim(sNextLine)
        Loop
      Loop

    Catch ex As Exception
      LogMessage("AddData: " & ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Builds the query by concatenating the integer key. If the query or a column lookup fails, the
  ''' error is logged and the flags keep their previous values.
  ''' </summary>
  Protected Sub GetCompanyPreferences()
    Try
      Dim oDAL As New DAL(msConn)
      Dim sSQL As String = "SELECT * FROM tPreference (NOLOCK) WHERE CompanyKey = " & mlCompanyKey
      Dim drPref As DataRow = oDAL.ExecuteDataRow(CommandType.Text, sSQL)

      If u.OverrideNull(drPref("RequireClasses"), 0L) = 1 Then
        mbRequireClasses = True
      Else
        mbRequireClasses = False
      End If

      ' RequireTasks defaults to required when the stored value is null, unlike the class and item
      ' flags, which default to not required.
      If u.OverrideNull(drPref("RequireTasks"), 1L) = 1 Then
        mbRequireTasks = True
      Else
        mbRequireTasks = False
      End If

      If u.OverrideNull(drPref("RequireItems"), 0L) = 1 Then
        mbRequireItems = True
      Else
        mbRequireItems = False
      End If

    Catch ex As Exception
      LogMessage("GetCompanyPreferences: " & ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Clears earlier errors, detects custom-field columns, then checks each row. Each problem is
  ''' attached to its row through Required, AppendError or ValidLength.
  ''' </summary>
  Private Function ValidateContacts() As Boolean
    Try
      u.ErrorClearAll()

      Dim iCol As Integer
      Dim drRow As DataRow
      Dim lRow As Long

      For iCol = 0 To Data.Columns.Count - 1
        ' Only names longer than the ten-character prefix can carry a custom field name.
        If Data.Columns(iCol).ColumnName.Length > 10 Then
          If Left(Data.Columns(iCol).ColumnName, 10).ToUpper = "CFCOMPANY_" Then
            mbHasCFHeader = True
          ElseIf Left(Data.Columns(iCol).ColumnName, 10).ToUpper = "CFCONTACT_" Then
            mbHasCFDetail = True
          End If
        End If
      Next

      If mbHasCFHeader Then
        moCFH = New CustomFields
        moCFH.Connection = msConn
        moCFH.GetFieldSetKey("Company", mlCompanyKey)
      End If

      If mbHasCFDetail Then
        moCFD = New CustomFields
        moCFD.Connection = msConn
        moCFD.GetFieldSetKey("Contact", mlCompanyKey)
      End If

      ' Row numbers start at 2 for the first data row, so the header counts as row 1. This matches
      ' the file's line numbers unless a record spans several lines.
      lRow = 1
      For Each drRow In Data.Rows
        lRow += 1

        ' With no company name, the contact needs both a first and a last name. The two checks
        ' below also force first and last name to appear together whenever either is given.
        If Len(u.OverrideNull(GetField(drRow, "CompanyName"))) = 0 Then
          Required(drRow, GetField(drRow, "Contact_FirstName"), " A First Name is required if no Company Name is specified")
          Required(drRow, GetField(drRow, "Contact_LastName"), " A Last Name is required if no Company Name is specified")
        Else
          Required(drRow, GetField(drRow, "CompanyName"), " A Company Name must be specified")
        End If

        If Len(u.OverrideNull(GetField(drRow, "Contact_FirstName"))) > 0 Then
          Required(drRow, GetField(drRow, "Contact_LastName"), " A Last Name is required if a First Name is specified")
        End If

        If Len(u.OverrideNull(GetField(drRow, "Contact_LastName"))) > 0 Then
          Required(drRow, GetField(drRow, "Contact_FirstName"), " A First Name is required if a Last Name is specified")
        End If

        If Len(u.OverrideNull(GetField(drRow, "HourlyRate"))) > 0 Then
          If Not IsNumeric(u.OverrideNull(GetField(drRow, "HourlyRate"))) Then
            AppendError(drRow, "The Client hourly rate is not numeric")
          End If
        End If

        If Len(u.OverrideNull(GetField(drRow, "Contact_HourlyRate"))) > 0 Then
          If Not IsNumeric(u.OverrideNull(GetField(drRow, "Contact_HourlyRate"))) Then
            AppendError(drRow, "The contact hourly rate is not numeric")
          End If
        End If

        If Len(u.OverrideNull(GetField(drRow, "Contact_HourlyCost"))) > 0 Then
          If Not IsNumeric(u.OverrideNull(GetField(drRow, "Contact_HourlyCost"))) Then
            AppendError(drRow, "The hourly cost is not numeric")
          End If
        End If

        If Len(u.OverrideNull(GetField(drRow, "TermsPercent"))) > 0 Then
          If Not IsNumeric(u.OverrideNull(GetField(drRow, "TermsPercent"))) Then
            AppendError(drRow, "The Terms Percentage Discount is not numeric")
          ElseIf CInt(GetField(drRow, "TermsPercent")) < 0 Or CInt(GetField(drRow, "TermsPercent")) > 100 Then
            AppendError(drRow, "The Terms Percentage must be between 0 and 100")
          End If
        End If

        If Len(u.OverrideNull(GetField(drRow, "TermsDays"))) > 0 Then
          If Not IsNumeric(u.OverrideNull(GetField(drRow, "TermsDays"))) Then
            AppendError(drRow, "The TermsDays value for " & u.OverrideNull(GetField(drRow, "CompanyName")) & " is not numeric")
          End If
        End If

        If Len(u.OverrideNull(GetField(drRow, "TermsNet"))) > 0 Then
          If Not IsNumeric(u.OverrideNull(GetField(drRow, "TermsNet"))) Then
            AppendError(drRow, "The TermsNet value for " & u.OverrideNull(GetField(drRow, "CompanyName")) & " is not numeric")
          End If
        End If

        If Len(u.OverrideNull(GetField(drRow, "Contact_Email"))) > 0 Then
          If Not u.ValidateEMail(u.OverrideNull(GetField(drRow, "Contact_Email")), "") Then
            AppendError(drRow, "The contact email is not a valid email")
          End If
        End If

        ' GetYesNo is given 0 as the fallback, so a row without a Vendor or Client value is not
        ' treated as flagged.
        If GetYesNo(drRow, "Vendor", 0) = 1 Then
          If Len(GetField(drRow, "VendorID")) = 0 Then
            AppendError(drRow, "A Vendor ID is required for each contact flagged as a vendor")
          End If
        End If

        If GetYesNo(drRow, "Client", 0) = 1 Then
          If Len(GetField(drRow, "ClientID")) = 0 Then
            AppendError(drRow, "A Client ID is required for each contact flagged as a client")
          End If
        End If

        ' The form is compared case-insensitively with none, misc and int. A box is required
        ' whenever any form is given, including none.
        If Len(u.OverrideNull(GetField(drRow, "1099Form"))) > 0 Then
          If Array.IndexOf(New String() {"none", "misc", "int"}, GetField(drRow, "1099Form").ToLower) < 0 Then
            AppendError(drRow, "The 1099 Designation is not a valid value")
          End If

          If Len(u.OverrideNull(GetField(drRow, "1099Box"))) = 0 Then
            AppendError(drRow, "A 1099 Box is required when importing a 1099 Form")
          End If

          If GetField(drRow, "1099Form").ToLower = "misc" Then
            ' Boxes must match the two-digit codes exactly, so 1 fails where 01 passes.
            If Array.IndexOf(New String() {"01", "02", "03", "05", "06", "07", "08", "09", "13", "14"}, GetField(drRow, "1099Box").ToLower) < 0 Then
              AppendError(drRow, "The 1099 Box is not a valid value for the form")
            End If
          End If

          If GetField(drRow, "1099Form").ToLower = "int" Then
            If Array.IndexOf(New String() {"01", "02", "03", "05", "06"}, GetField(drRow, "1099Box").ToLower) < 0 Then
              AppendError(drRow, "The 1099 Box is not a valid value for the form")
            End If
          End If
        End If

        ' Each CFCOMPANY_ value is passed under the name that follows the prefix; Mid from
        ' position 11 skips the ten prefix characters. The whole set is validated once per row,
        ' and its error text is attached to that row.
        If mbHasCFHeader Then
          For iCol = 0 To Data.Columns.Count - 1
            If Data.Columns(iCol).ColumnName.Length > 10 Then
              ' This comparison is case-sensitive, unlike the detection loop above. It matches
              ' because SetupTable upper-cases every column name.
              If Left(Data.Columns(iCol).ColumnName, 10) = "CFCOMPANY_" Then
                moCFH.UpdateField(Mid(Data.Columns(iCol).ColumnName, 11), GetField(drRow, Data.Columns(iCol).ColumnName))
              End If
            End If
          Next
          If Not moCFH.Validate Then
            AppendError(drRow, moCFH.ErrorString)
          End If
        End If

        If mbHasCFDetail Then
          For iCol = 0 To Data.Columns.Count - 1
            If Data.Columns(iCol).ColumnName.Length > 10 Then
              If Left(Data.Columns(iCol).ColumnName, 10) = "CFCONTACT_" Then
                moCFD.UpdateField(Mid(Data.Columns(iCol).ColumnName, 11), GetField(drRow, Data.Columns(iCol).ColumnName))
              End If
            End If
          Next
          If Not moCFD.Validate Then
            AppendError(drRow, moCFD.ErrorString)
          End If
        End If

        ' Maximum character lengths per column; lRow goes with each check so the limit can be tied
        ' to its row number.
        ValidLength(drRow, lRow, "CompanyName", 100)
        ValidLength(drRow, lRow, "VendorID", 50)
        ValidLength(drRow, lRow, "CustomerID", 50)
        ValidLength(drRow, lRow, "Address1", 100)
        ValidLength(drRow, lRow, "Address2", 100)
        ValidLength(drRow, lRow, "Address3", 100)
        ValidLength(drRow, lRow, "City", 100)
        ValidLength(drRow, lRow, "State", 50)
        ValidLength(drRow, lRow, "PostalCode", 20)
        ValidLength(drRow, lRow, "Country", 50)
        ValidLength(drRow, lRow, "BAddress1", 100)
        ValidLength(drRow, lRow, "BAddress2", 100)
        ValidLength(drRow, lRow, "BAddress3", 100)
        ValidLength(drRow, lRow, "BCity", 100)
        ValidLength(drRow, lRow, "BState", 50)
        ValidLength(drRow, lRow, "BPostalCode", 20)
        ValidLength(drRow, lRow, "BCountry", 50)
        ValidLength(drRow, lRow, "WebSite", 100)
        ValidLength(drRow, lRow, "DefaultSalesAccount", 100)
        ValidLength(drRow, lRow, "Phone", 20)
        ValidLength(drRow, lRow, "Fax", 20)
        ValidLength(drRow, lRow, "EINNumber", 30)
        ValidLength(drRow, lRow, "UserDefined1", 250)
        ValidLength(drRow, lRow, "UserDefined2", 250)
        ValidLength(drRow, lRow, "UserDefined3", 250)
        ValidLength(drRow, lRow, "UserDefined4", 250)
        ValidLength(drRow, lRow, "UserDefined5", 250)
        ValidLength(drRow, lRow, "UserDefined6", 250)
        ValidLength(drRow, lRow, "UserDefined7", 250)
        ValidLength(drRow, lRow, "UserDefined8", 250)
        ValidLength(drRow, lRow, "UserDefined9", 250)
        ValidLength(drRow, lRow, "UserDefined10", 250)
        ValidLength(drRow, lRow, "Comments", 2000)
        ValidLength(drRow, lRow, "CompanyType", 50)
        ValidLength(drRow, lRow, "Contact_FirstName", 100)
        ValidLength(drRow, lRow, "Contact_LastName", 100)
        ValidLength(drRow, lRow, "Contact_MiddleName", 100)
        ValidLength(drRow, lRow, "Contact_Salutation", 10)
        ValidLength(drRow, lRow, "Contact_Phone1", 50)
        ValidLength(drRow, lRow, "Contact_Phone2", 50)
        ValidLength(drRow, lRow, "Contact_Cell", 50)
        ValidLength(drRow, lRow, "Contact_Fax", 50)
        ValidLength(drRow, lRow, "Contact_Pager", 50)
        ValidLength(drRow, lRow, "Contact_Title", 50)
        ValidLength(drRow, lRow, "Contact_Email", 100)
        ValidLength(drRow, lRow, "Contact_SystemID", 100)
        ValidLength(drRow, lRow, "Contact_UserDefined1", 250)
        ValidLength(drRow, lRow, "Contact_UserDefined2", 250)
        ValidLength(drRow, lRow, "Contact_UserDefined3", 250)
        ValidLength(drRow, lRow, "Contact_UserDefined4", 250)
        ValidLength(drRow, lRow, "Contact_UserDefined5", 250)
        ValidLength(drRow, lRow, "Contact_UserDefined6", 250)
        ValidLength(drRow, lRow, "Contact_UserDefined7", 250)
        ValidLength(drRow, lRow, "Contact_UserDefined8", 250)
        ValidLength(drRow, lRow, "Contact_UserDefined9", 250)
        ValidLength(drRow, lRow, "Contact_UserDefined10", 250)
      Next

      ' The result depends only on LineErrorCount. After an exception the function ends without a
      ' Return, which yields False.
      If LineErrorCount > 0 Then
        Return False
      Else
        Return True
      End If

    Catch ex As Exception
      LogMessage("ValidateContacts: " & ex.Message)
    End Try
  End Function

End Class
End Namespace
