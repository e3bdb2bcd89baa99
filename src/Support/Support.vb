' Loads one set of administrator-defined custom fields into a shared DataView, accepts new values
' for them, checks those values and writes them back through stored procedures, and renders the
' fields as HTML table rows for editing or for reading. A caller sets Connection and then either
' FieldSetKey (field definitions with empty values) or ObjectFieldSetKey (a saved set of values),
' and then calls GetData; the update, lookup and render methods skip their work until GetData has
' populated the view. On a form post, UpdateFromForm sends each posted value through UpdateField,
' creates an object field set with CreateNew when none exists, and then runs Validate and
' UpdateDatabase in that order. The order matters because UpdateField clears the validated flag
' and UpdateDatabase writes only while that flag is set. Copy follows the same path to duplicate a
' saved set under a new key, and problems along the way are added as messages that are read back
' through ErrorCount and ErrorString.
Imports System.Web
Imports System.Web.HttpContext

Namespace Support
''' <summary>Class that helps administrators configure custom fields on website</summary>
Public Class CustomFields
    ''' <summary>
    ''' Values match the DisplayType column of each field row; RenderForDisplay and GetFormatedValue
    ''' test the same numbers as literals (1, 2, 3, 5, 8), so renumbering this enum would split the
    ''' two render paths.
    ''' </summary>
    Enum STCFDisplayType
        Numeric = 1
        Currency = 2
        DateFormat = 3
        TextBox = 4
        TextArea = 5
        RadioButton = 6
        DropDown = 7
        Separator = 8
    End Enum
    ''' <summary>
    ''' SideBySide puts the label cell and the value cell in one table row and gives separators
    ''' colspan=2; Stacked closes the row after the label, so the value cell starts a new row.
    ''' </summary>
    Enum STControlsDisplayMode
        DisplaySideBySide = 1
        DisplayStacked = 2
    End Enum
    Private d As New DAL
    Private u As New Utilities
    ''' <summary>
    ''' Side by side is the default, so a caller that never sets DisplayMode gets two-column rows.
    ''' </summary>
    Private miDisplayMode As STControlsDisplayMode = STControlsDisplayMode.DisplaySideBySide
    'Define style names
    Private msLabelClass As String = "formlabel"
    ''' <summary>
    ''' The label, edit and input class names are written only when they are non-empty, so assigning
    ''' "" removes that class attribute; the separator class is always written, even when empty.
    ''' </summary>
    Private msEditClass As String = "formedit"
    Private msSeparatorClass As String = "listtopborder"
    Private msInputClass As String = "textbox"
    'Defaults
    Private miInputWidth As Long = 300
    ''' <summary>
    ''' With AddTableTags on, the label width and the input width are written on their cells, and
    ''' their sum is the table width: 120 + 300 gives width="420".
    ''' </summary>
    Private miLabelWidth As Long = 120
    ''' <summary>
    ''' Zero means no field set is chosen; GetData refuses to run when this and mlObjectFieldSetKey
    ''' are both zero.
    ''' </summary>
    Private mlFieldSetKey As Long = 0
    ''' <summary>
    ''' Any value of zero or less leaves out the height attribute on value cells.
    ''' </summary>
    Private miRowHeight As Long = 20
    ''' <summary>
    ''' Prepended to FieldName both when naming inputs and when reading the post, so a field named
    ''' Color is rendered as CF_Color and is read back from Form("CF_Color"); changing it between
    ''' render and submit loses every value.
    ''' </summary>
    Private msPrefix As String = "CF_"
    ''' <summary>
    ''' An empty string suppresses the required-field image in RenderForInput.
    ''' </summary>
    Private msRequiredIcon As String = "../images/required.gif"
    Private msConnection As String = ""
    'Other Properties
    Private mlObjectFieldSetKey As Long = 0
    ''' <summary>
    ''' GetData is the only place that sets this to True, and UpdateField, UpdateFromForm, Validate,
    ''' UpdateDatabase, the render methods and the lookups all check it first.
    ''' </summary>
    Private mbIsPopulated As Boolean = False
    ''' <summary>
    ''' One view is shared by every method. GetCaption, GetValue, GetFormatedValue and RenderControl
    ''' leave a RowFilter on it, which Validate, UpdateDatabase and both render methods reset to "".
    ''' </summary>
    Private mdvFields As DataView
    ''' <summary>
    ''' When True, rows whose OnlyAuthorEdit is 1 are left unchanged by UpdateField, and
    ''' RenderForInput shows their value as text instead of an input.
    ''' </summary>
    Private mbEnforceOnlyAuthorEdit As Boolean = False
    ''' <summary>
    ''' Nothing in this class sets this back to False, so once Copy or a caller turns it on, every
    ''' later UpdateDatabase call rewrites all non-empty values.
    ''' </summary>
    Private mbForceUpdate As Boolean = False
    Property FieldSetKey() As Long
        Get
            Return mlFieldSetKey
        End Get
        Set(value As Long)
            mlFieldSetKey = value
        End Set
    End Property
    Property DisplayMode() As STControlsDisplayMode
        Get
            Return miDisplayMode
        End Get
        Set(ByVal vData As STControlsDisplayMode)
            miDisplayMode = vData
        End Set
    End Property
    Property EnforceOnlyAuthorEdit() As Boolean
        Get
            Return mbEnforceOnlyAuthorEdit
        End Get
        Set(value As Boolean)
            mbEnforceOnlyAuthorEdit = value
        End Set
    End Property
    Private mbAddTableTags As Boolean = False
    Property AddTableTags() As Boolean
        Get
            Return mbAddTableTags
        End Get
        Set(ByVal vData As Boolean)
            mbAddTableTags = vData
        End Set
    End Property
    Property LabelClass() As String
        Get
            Return msLabelClass
        End Get
        Set(ByVal vData As String)
            msLabelClass = vData
        End Set
    End Property
    Property EditClass() As String
        Get
            Return msEditClass
        End Get
        Set(ByVal vData As String)
            msEditClass = vData
        End Set
    End Property
    Property SeparatorClass() As String
        Get
            Return msSeparatorClass
        End Get
        Set(ByVal vData As String)
            msSeparatorClass = vData
        End Set
    End Property
    Property InputClass() As String
        Get
            Return msInputClass
        End Get
        Set(ByVal vData As String)
            msInputClass = vData
        End Set
    End Property
    Property InputWidth() As Int16
        Get
            Return CType(miInputWidth, Int16)
        End Get
        Set(ByVal vData As Int16)
            miInputWidth = vData
        End Set
    End Property
    Property LabelWidth() As Int16
        Get
            Return CType(miLabelWidth, Int16)
        End Get
        Set(ByVal vData As Int16)
            miLabelWidth = vData
        End Set
    End Property
    Property RowHeight() As Int16
        Get
            Return CType(miRowHeight, Int16)
        End Get
        Set(ByVal vData As Int16)
            miRowHeight = vData
        End Set
    End Property
    Property Connection() As String
        Get
            Return msConnection
        End Get
        Set(ByVal vData As String)
            msConnection = vData
            ' Assigning a connection string builds a fresh DAL, so any parameters added to the
            ' previous one are dropped; set Connection before the first data call that should use
            ' it.
            d = New DAL(msConnection)
        End Set
    End Property
    Property ObjectFieldSetKey() As Long
        Get
            Return mlObjectFieldSetKey
        End Get
        Set(ByVal vData As Long)
            mlObjectFieldSetKey = vData
        End Set
    End Property
    Property Prefix() As String
        Get
            Return msPrefix
        End Get
        Set(ByVal vData As String)
            msPrefix = vData
        End Set
    End Property
    Property RequiredFlag() As String
        Get
            Return msRequiredIcon
        End Get
        Set(ByVal vData As String)
            msRequiredIcon = vData
        End Set
    End Property
    ''' <summary>
    ''' Requires GetData to have created the view first; callers get a copy of the whole table, so
    ''' edits to it never reach mdvFields or the database.
    ''' </summary>
    ReadOnly Property DV() As DataView
        'Get a copy of teh dataview so it can'tbe modified
        Get
            Return mdvFields.Table.Copy.DefaultView
        End Get
    End Property
    ''' <summary>
    ''' Stays False after GetData fails, and also when a value query returns no rows.
    ''' </summary>
    ReadOnly Property DVIsPopulated() As Boolean
        Get
            Return mbIsPopulated
        End Get
    End Property
    ReadOnly Property ErrorCount() As Long
        Get
            Return CType(u.ErrorCount, Long)
        End Get
    End Property
    ''' <summary>
    ''' The text comes from ErrorGetHTML, called here with False.
    ''' </summary>
    ReadOnly Property ErrorString() As String
        Get
            Return u.ErrorGetHTML(False)
        End Get
    End Property
    ''' <summary>
    ''' UpdateField sets this to False. Validate sets it to True only when no error is counted, and
    ''' UpdateDatabase writes nothing while it is False. Copy sets it directly so that its unchanged
    ''' values can be saved.
    ''' </summary>
    Private mbValidated As Boolean = False
    Property Validated() As Boolean
        Get
            Return mbValidated
        End Get
        Set(ByVal vData As Boolean)
            mbValidated = vData
        End Set
    End Property
    Property ForceUpdate() As Boolean
        Get
            Return mbForceUpdate
        End Get
        Set(ByVal vData As Boolean)
            mbForceUpdate = vData
        End Set
    End Property
    ''' <summary>
    ''' UpdateFromForm calls this before applying a post, so messages from earlier calls do not fail
    ''' the new submission.
    ''' </summary>
    Sub ClearErrors()
        u.ErrorClearAll()
    End Sub
    Function CreateNew() As Long
        'every time a form is saved, a new record will be inserted into teh tObjectFieldSet table
        'This enables keeping track of the history for this particular security attribute
        'Create a new ObjectFieldSet
        Dim lNewKey As Long
        With d
            .RemoveParameters()
            .AddParameter("@FieldSetKey", SqlDbType.Int, 16, u.DBValue(mlFieldSetKey), 0, 0)
            .AddParameter("@oIdentity", SqlDbType.Int, ParameterDirection.Output)
            .ExecNonQuery("spCF_tObjectFieldSetInsert")
            lNewKey = u.OverrideNull(.GetParameterValue("@oIdentity"), -1L)
            If lNewKey = -1 Then
                u.ErrorAdd("The field set did not exist")
            Else
                mlObjectFieldSetKey = lNewKey
            End If
        End With
        Return lNewKey
    End Function
    ''' <summary>
    ''' Duplicates the saved values of lObjectFieldSetKey under a new key and returns that key, or 0
    ''' when given 0, in which case nothing is done. The steps must run in this order:
    ''' GetFieldSetKey finds the owning field set, GetData loads the values under the old key, and
    ''' only then does CreateNew switch mlObjectFieldSetKey to the new key.
    ''' </summary>
    Function Copy(lObjectFieldSetKey As Long) As Long
        If lObjectFieldSetKey = 0 Then Return 0
        mlObjectFieldSetKey = lObjectFieldSetKey
        GetFieldSetKey()
        GetData()
        Dim lKey As Long = CreateNew()
        ' The copied rows have not changed since loading, so the changed-only path in
        ' UpdateDatabase would write nothing; ForceUpdate writes every non-empty value, and the
        ' validated flag is set by hand because Validate is never called here.
        mbForceUpdate = True
        mbValidated = True
        UpdateDatabase()
        Return lKey
    End Function
    ''' <summary>
    ''' Looks up which field set the current mlObjectFieldSetKey belongs to, and stores the result
    ''' in mlFieldSetKey as well as returning it.
    ''' </summary>
    Function GetFieldSetKey() As Long
        With d
            .RemoveParameters()
            .AddParameter("@ObjectFieldSetKey", SqlDbType.Int, 16, mlObjectFieldSetKey, 0, 0)
            Dim r As DataRow = .ExecuteDataRow("spCF_tObjectFieldSetGet")
            mlFieldSetKey = CType(r.Item("FieldSetKey"), Long)
        End With
        Return mlFieldSetKey
    End Function
    ''' <summary>
    ''' Takes the key from the return value of spCF_GetAEFieldSet for the given entity and owner,
    ''' and overwrites mlFieldSetKey with it.
    ''' </summary>
    Function GetFieldSetKey(sAssociatedEntity As String, lOwnerEntityKey As Long) As Long
        With d
            .RemoveParameters()
            .AddParameter("@AssociatedEntity", SqlDbType.VarChar, 50, sAssociatedEntity, 0, 0)
            .AddParameter("@OwnerEntityKey", SqlDbType.Int, 16, lOwnerEntityKey, 0, 0)
            .ExecNonQuery("spCF_GetAEFieldSet")
            mlFieldSetKey = d.ReturnValue
            Return mlFieldSetKey
        End With
    End Function
    ''' <summary>
    ''' Creates a new field set for the entity and owner, and makes its identity the current
    ''' FieldSetKey.
    ''' </summary>
    Function GetNewFieldSetKey(sAssociatedEntity As String, lOwnerEntityKey As Long, sFieldSetName As String) As Long
        With d
            .RemoveParameters()
            .AddParameter("@OwnerEntityKey", SqlDbType.Int, 16, lOwnerEntityKey, 0, 0)
            .AddParameter("@AssociatedEntity", SqlDbType.VarChar, 50, sAssociatedEntity, 0, 0)
            .AddParameter("@FieldSetName", SqlDbType.VarChar, 75, sFieldSetName, 0, 0)
            .AddParameter("@oIdentity", SqlDbType.Int, ParameterDirection.Output)
            .ExecNonQuery("spCF_tFieldSetInsert")
            'Return key of newly created field set
            mlFieldSetKey = CType(.GetParameterValue("@oIdentity"), Long)
        End With
        Return mlFieldSetKey
    End Function
    Sub GetData()
        'You can either retrieve from fieldset level only
        '  GET DATA for the latest version of the fields data (lFieldSetKey = 0)
        '  OR retrieve from ObjectField set level.
        '  GET DATA for specific ObjectFieldSet = lFieldSetKey
        If mlFieldSetKey = 0 And mlObjectFieldSetKey = 0 Then
            u.ErrorAdd("You must set either a FieldSetKey or ObjectFieldSetKey")
            mbIsPopulated = False
        Else
            ' With no object field set, only the definitions are loaded. The added FieldValue
            ' column starts empty on every row, so each field begins blank until UpdateField fills
            ' it.
            If mlObjectFieldSetKey = 0 Then
                'Return the field definitions of the field set without values
                With d
                    .RemoveParameters()
                    .AddParameter("@FieldSetKey", SqlDbType.Int, 16, u.DBValue(mlFieldSetKey), 0, 0)
                    mdvFields = d.ExecuteDataView("spCF_GetFieldSetFields")
                    If mdvFields Is Nothing Then
                        u.ErrorAdd("The data requested cannot be found")
                    Else
                        'Adding FieldValue column
                        mdvFields.Table.Columns.Add("FieldValue", Type.GetType("System.String"))
                        mbIsPopulated = True
                    End If
                End With
            Else
                'Return the fields with their values using lObjectFieldSetKey
                'which should be sent by form when form is submitted
                With d
                    .RemoveParameters()
                    .AddParameter("@ObjectFieldSetKey", SqlDbType.Int, 16, u.DBValue(mlObjectFieldSetKey), 0, 0)
                    mdvFields = d.ExecuteDataView("spCF_GetFieldData")
                    If mdvFields Is Nothing Then
                        u.ErrorAdd("The data requested cannot be found")
                    Else
                        'If there are values, record number FieldSetKey used for these values
                        'since you normally don't know which setKey you would use to autopopulate empty values
                        '(Possibly only applicable when using populate with data)
                        If mdvFields.Count > 0 Then
                            ' The first row's FieldSetKey is copied into mlFieldSetKey, so a later
                            ' CreateNew attaches the new object field set to the same field set as
                            ' the loaded values.
                            mlFieldSetKey = CType(mdvFields.Item(0).Item("FieldSetKey"), Long)
                            mbIsPopulated = True
                        End If
                    End If
                End With
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sets one field's value by its FieldName, on the first matching row. It does nothing when the
    ''' view is not populated, adds an error when no row matches, and always clears the validated
    ''' flag, so Validate must run again before UpdateDatabase will write.
    ''' </summary>
    Sub UpdateField(sFieldName As String, sNewValue As String)
        Dim row As DataRow
        Dim rows() As DataRow
        mbValidated = False
        If mbIsPopulated Then
            With mdvFields.Table
                rows = .Select("FieldName = '" & sFieldName & "'")
                If rows.Length > 0 Then
                    row = rows(0)
                    'Don't do anything if the field is OnlyAuthorEdit, the person updating it is not teh author
                    If row.Item("DisplayType") <> STCFDisplayType.Separator Then
                        If Not (mbEnforceOnlyAuthorEdit And (row.Item("OnlyAuthorEdit") = 1)) Then
                            ' Any string that IsDate accepts is stored in MM/dd/yyyy form, so a
                            ' time part is dropped and a date typed in another layout is saved in
                            ' one fixed layout.
                            If IsDate(sNewValue) Then
                                row.Item("FieldValue") = Format(CDate(sNewValue), "MM/dd/yyyy")
                            Else
                                row.Item("FieldValue") = sNewValue
                            End If
                        End If
                    End If
                Else
                    u.ErrorAdd("Field '" & sFieldName & "' was not found")
                End If
            End With
        End If
    End Sub
    ''' <summary>
    ''' Returns True when the view is not populated, without reading the post. Otherwise it returns
    ''' False when any error was counted during this submission, from field lookup, CreateNew,
    ''' validation or saving.
    ''' </summary>
    Function UpdateFromForm() As Boolean
        Dim r As HttpRequest = Current.Request
        If mbIsPopulated Then
            ClearErrors()
            'Loop through dataview, updating array
            Dim dv As DataView
            ' Walks a copy of the table, so the names come from a snapshot while UpdateField edits
            ' the rows of the shared view.
            dv = mdvFields.Table.Copy.DefaultView
            For Each row As DataRowView In dv
                ' The form key is Prefix plus FieldName, the same name CreateInput gave the
                ' control.
                UpdateField(CType(row.Item("FieldName"), String), u.OverrideBlank(r.Form.Item(msPrefix & row.Item("FieldName"))))
            Next
            ' In definitions-only mode this inserts the object field set before Validate runs, so
            ' the insert happens even when the values are later rejected.
            If mlObjectFieldSetKey = 0 Then CreateNew()
            Validate()
            UpdateDatabase()
            If u.ErrorCount > 0 Then
                Return False
            Else
                Return True
            End If
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Checks every row's current value and records one message per broken rule. It returns True
    ''' only when no rule failed and no error, including ones left over from earlier calls, is
    ''' counted.
    ''' </summary>
    Function Validate() As Boolean
        Dim row As DataRow
        Dim iValue As Double
        Dim sNewValue As String
        Dim sValueList As String
        Dim sOldValue As String
        mbValidated = True
        If mbIsPopulated Then
                With mdvFields
                    ' Clears any filter left by a lookup; the loop itself walks Table.Rows, which
                    ' a filter does not restrict.
                    .RowFilter = ""
                    For Each row In .Table.Rows
                        sNewValue = u.OverrideNull(row.Item("FieldValue", DataRowVersion.Current), "")
                        sOldValue = u.OverrideNull(row.Item("FieldValue", DataRowVersion.Original), "")
                        ' Required is tested on the trimmed-to-nothing case only: an empty value
                        ' fails when Required is 1, whatever the display type.
                        If sNewValue.Length = 0 And row.Item("Required") = 1 Then
                            u.ErrorAdd("The field '" & row.Item("Caption") & "' is required")
                            mbValidated = False
                        End If
                        ' 8000 matches the VarChar size that UpdateDatabaseField sends, so a
                        ' longer value is rejected here rather than at the database.
                        If sNewValue.Length > 8000 Then
                            u.ErrorAdd("The field '" & row.Item("Caption") & "' is too long. Field values must be smaller than 8000 characters")
                            mbValidated = False
                        End If
                        Select Case row.Item("DisplayType")
                            ' Numeric and currency values are compared as numbers. With MinSize 1
                            ' and MaxSize 100, "150" is too large, "0" is too small, and an empty
                            ' value is accepted here.
                            Case STCFDisplayType.Numeric, STCFDisplayType.Currency
                                If Not IsNumeric(sNewValue) And sNewValue.Length > 0 Then
                                    u.ErrorAdd("The field '" & row.Item("Caption") & "' is not numeric")
                                    mbValidated = False
                                Else
                                    If sNewValue.Length > 0 Then
                                        'Validate Min and Max
                                        iValue = CDbl(sNewValue)
                                        If iValue < row.Item("MinSize") Then
                                            u.ErrorAdd("The field '" & row.Item("Caption") & "' is too small")
                                            mbValidated = False
                                        End If
                                        If iValue > row.Item("MaxSize") Then
                                            u.ErrorAdd("The field '" & row.Item("Caption") & "' is too large")
                                            mbValidated = False
                                        End If
                                    End If
                                End If
                            Case STCFDisplayType.DateFormat
                                'Make sure date is valid
                                If sNewValue.Length > 0 Then
                                    If Not u.ValidateDate(sNewValue, "") Then
                                        u.ErrorAdd("The field '" & row.Item("Caption") & "' is not a date value")
                                        mbValidated = False
                                    End If
                                End If
                            ' Text boxes compare the string length instead. With MinSize 3, "ab"
                            ' is too small, while an empty value skips both checks.
                            Case STCFDisplayType.TextBox
                                'Validate Min and Max
                                If sNewValue.Length > 0 Then
                                    If sNewValue.Length < row.Item("MinSize") Then
                                        u.ErrorAdd("The field '" & row.Item("Caption") & "' is too small")
                                        mbValidated = False
                                    End If
                                    If sNewValue.Length > row.Item("MaxSize") Then
                                        u.ErrorAdd("The field '" & row.Item("Caption") & "' is too large")
                                        mbValidated = False
                                    End If
                                End If
                            Case STCFDisplayType.DropDown, STCFDisplayType.RadioButton
                                ' Pipes are added at both ends of the list, e.g. "Red|Blue"
                                ' becomes "|Red|Blue|". An empty choice is not looked up, so
                                ' it passes here and only Required can
                                ' reject it.
                                sValueList = "|" & row.Item("ValueList") & "|"
                                If sNewValue.Length > 0 And InStr(1, sValueList, "|" & sNewValue & "|") = 0 Then
                                    u.ErrorAdd("The field '" & row.Item("Caption") & "' is not one of the possible options")
                                    mbValidated = False
                                End If
                        End Select
                    Next
                End With
        End If
        ' Errors recorded before this call, such as a missing field name in UpdateField or a
        ' failed CreateNew, also make validation fail.
        If ErrorCount > 0 Then mbValidated = False
        Return mbValidated
    End Function
    ''' <summary>
    ''' Writes field values only when the view is populated and the validated flag is set. Separator
    ''' rows are always skipped.
    ''' </summary>
    Sub UpdateDatabase()
        'Loops through dataview and updating each modified field
        'To force updating all records (like when copying, pass in forceUpdate as true)
        Dim sNewValue As String
        Dim sOldValue As String
        If mbIsPopulated Then
            With mdvFields
                .RowFilter = ""
                If mbValidated Then
                    For Each row As DataRow In .Table.Rows
                        'check if fields element not equal to empty- otherwise the value would
                        If row.Item("DisplayType") <> STCFDisplayType.Separator Then
                            ' was set to ""
                            sNewValue = u.OverrideNull(row.Item("FieldValue", DataRowVersion.Current), "")
                            sOldValue = u.OverrideNull(row.Item("FieldValue", DataRowVersion.Original), "")
                            ' The forced path writes every non-empty value and skips empty ones.
                            ' The changed-only path compares the Current and Original versions, so
                            ' clearing a field from "Red" to "" is written, while the forced path
                            ' would skip it.
                            If mbForceUpdate Then
                                'Insert new value even if it was not changed
                                'Do not updaste if the value is empty
                                If sNewValue.Length > 0 Then
                                    'If object FieldSet dpesn't already exist, create new one
                                    If mlObjectFieldSetKey = 0 Then
                                        CreateNew()
                                    End If
                                    'Only save data if there are no errors
                                    If ErrorCount > 0 Then Exit Sub
                                    UpdateDatabaseField(row.Item("FieldDefKey"), mlObjectFieldSetKey, row.Item("FieldValue"))
                                End If
                            Else
                                'Insert case
                                'Find if any values have been updated
                                If sNewValue <> sOldValue Then
                                    'If object FieldSet dpesn't already exist, create new one
                                    If mlObjectFieldSetKey = 0 Then
                                        CreateNew()
                                    End If
                                    'Only save data if there are no errors
                                    If ErrorCount > 0 Then Exit Sub
                            UpdateDatabaseField(row.Item("FieldDefKey"), mlObjectFieldSetKey, row.Item("FieldValue"))
                        End If
                            End If
                        End If
                    Next
                End If
            End With
        End If
    End Sub
    ''' <summary>
    ''' Saves one value per call through spCF_tFieldValueUpdate, keyed by field definition and
    ''' object field set.
    ''' </summary>
    Private Sub UpdateDatabaseField(lFieldDefKey As Long, lObjectFieldSetKey As Long, sFieldValue As String)
        With d
            .RemoveParameters()
            .AddParameter("@FieldDefKey", SqlDbType.Int, 16, u.DBValue(lFieldDefKey), 0, 0)
            .AddParameter("@ObjectFieldSetKey", SqlDbType.Int, 16, u.DBValue(lObjectFieldSetKey), 0, 0)
            .AddParameter("@FieldValue", SqlDbType.VarChar, 8000, u.DBValue(sFieldValue), 0, 0)
            .ExecNonQuery("spCF_tFieldValueUpdate")
        End With
    End Sub
    ''' <summary>
    ''' Builds one table row per field, in table order. When SetDirtyFlag is True, the flag is kept
    ''' in mbSetDirtyFlag, so each control made by CreateInput calls SetDirty() on change or click.
    ''' </summary>
    Function RenderForInput(Optional SetDirtyFlag As Boolean = False) As String
        Dim sReturn As New System.Text.StringBuilder
        Dim sText As String
        Dim sTDText As String
        Dim row As DataRow
        Dim width As Int16
        Dim sHint As String
        If mbIsPopulated Then
            ' The flag stays set after this call, and RenderControl later reuses whatever value
            ' was last set here.
            mbSetDirtyFlag = SetDirtyFlag
            'Loop through dataview and create values with current field value
            With mdvFields
                .RowFilter = ""
                width = CType(miInputWidth + miLabelWidth, Int16)
                If mbAddTableTags Then sReturn.Append("<table border=""0"" cellspacing=""0"" cellpadding=""0"" width=""" & (miInputWidth + miLabelWidth) & """ >")
                For Each row In .Table.Rows
                    sTDText = "<tr><td"
                    ' A separator becomes a single caption cell in the separator class, spanning
                    ' both columns in side-by-side mode, and gets no value cell.
                    If row.Item("DisplayType") = STCFDisplayType.Separator Then
                        sTDText = sTDText & " height=20 class=""" & msSeparatorClass & """"
                        If miDisplayMode = STControlsDisplayMode.DisplaySideBySide Then sTDText &= " colspan=2"
                        sTDText += ">" & row.Item("Caption")
                    Else
                        'Always add class even if not adding table tags (it helps identify the region)
                        If msLabelClass.Length > 0 Then
                            sTDText = sTDText & " class=""" & msLabelClass & """"
                        End If
                        'Only add width if addtabletags = true
                        If mbAddTableTags Then
                            sTDText = sTDText & " width=""" & miLabelWidth & """"
                        End If
                        If row.Item("DisplayType") = STCFDisplayType.TextArea Then
                            sTDText = sTDText & " valign=""top"" "
                        End If
                        sTDText += ">" & row.Item("Caption")
                        If msRequiredIcon.Length > 0 And row.Item("Required") = 1 Then
                            sTDText = sTDText & " &nbsp;<img src=""" & msRequiredIcon & """ >"
                        End If
                    End If
                    sTDText = sTDText & "</td>"
                    ' In stacked mode the label row is closed here, so the value cell opens a new
                    ' row.
                    If miDisplayMode = STControlsDisplayMode.DisplayStacked Then sTDText &= "</tr><tr>"
                    If row.Item("DisplayType") <> STCFDisplayType.Separator Then
                        sTDText = sTDText & "<td"
                        If msEditClass.Length > 0 Then
                            sTDText = sTDText & " class=""" & msEditClass & """"
                        End If
                        'Only add width if addtabletags = true
                        If mbAddTableTags Then
                            sTDText = sTDText & " width=""" & miInputWidth & """"
                        End If
                        'Only add height if specified
                        If miRowHeight > 0 Then sTDText = sTDText & " height=""" & miRowHeight & """ "
                        sTDText = sTDText & " valign=top"
                        ' Author-only enforcement applies only to saved values. With no object
                        ' field set, every field gets an input.
                        If mlObjectFieldSetKey > 0 Then
                            'Only display the value (no input) if the field can only be edited by its author
                            'Check to see if value is nothing (display &nbsp;
                            sText = u.OverrideNull(row.Item("FieldValue"), "")
                            If mbEnforceOnlyAuthorEdit And (row.Item("OnlyAuthorEdit") = 1) Then
                                If sText.Length > 0 Then
                                    Select Case row.Item("DisplayType")
                                        Case STCFDisplayType.Numeric
                                            'only display numeric field values if they are numeric
                                            '(Important in handling legacy data)
                                            If IsNumeric(sText) Then
                                                ' Two decimals, a leading zero and digit grouping:
                                                ' "1234.5" shows as 1,234.50 under an en-US culture.
                                                sTDText = sTDText & ">" & FormatNumber(sText, 2, TriState.True, TriState.False, TriState.True)
                                            Else
                                                sTDText = sTDText & ">" & HttpUtility.HtmlEncode(sText) & "&nbsp;"
                                            End If
                                        Case STCFDisplayType.Currency
                                            'only display currency values if they are numeric
                                            '(Important in handling legacy data)
                                            If IsNumeric(sText) Then
                                                ' Negative amounts are shown in parentheses, so "-5"
                                                ' shows as ($5.00) under an en-US culture.
                                                sTDText = sTDText & ">" & FormatCurrency(sText, 2, TriState.True, TriState.True, TriState.True)
                                            Else
                                                sTDText = sTDText & ">" & HttpUtility.HtmlEncode(sText) & "&nbsp;"
                                            End If
                                        Case STCFDisplayType.DateFormat
                                            'only display date values if they are dates
                                            '(Important in handling legacy data)
                                            If IsDate(sText) Then
                                                sTDText = sTDText & ">" & FormatDateTime(CDate(sText), DateFormat.GeneralDate)
                                            Else
                                                sTDText = sTDText & ">" & HttpUtility.HtmlEncode(sText) & "&nbsp;"
                                            End If
                                        Case Else
                                            'For all other fields, get value and replace new line w/ BR and convert quotes
                                            sTDText = sTDText & ">" & Replace(HttpUtility.HtmlEncode(sText), vbNewLine, "<br>") & "&nbsp;"
                                    End Select
                                Else
                                    sTDText = sTDText & ">&nbsp;"
                                End If
                            Else
                                sTDText = sTDText & ">" & CreateInput(row)
                            End If
                        Else
                            sTDText = sTDText & ">" & CreateInput(row)
                        End If
                    End If
                    ' The hint icon sits inside the same cell, after the value or input, and
                    ' carries the hint as its encoded alt text.
                    sHint = u.OverrideNull(row.Item("Hint"))
                    If sHint.Length > 0 Then
                        sTDText += " <img src=""../images/icon_info.gif"" alt=""" & HttpUtility.HtmlAttributeEncode(sHint) & """>&nbsp;"
                    End If
                    sTDText += "</td></tr>"
                    sReturn.Append(sTDText)
                Next
                If mbAddTableTags Then sReturn.Append("</table>")
            End With
        End If
        Return sReturn.ToString
    End Function
    ''' <summary>
    ''' Read-only counterpart of RenderForInput. It shows whatever values the view holds, with no
    ''' inputs and no hint icons, and an empty value becomes a non-breaking space.
    ''' </summary>
    Function RenderForDisplay() As String
        Dim sReturn As New System.Text.StringBuilder
        Dim sTDText As String
        Dim sText As String
        Dim row As DataRow
        If mbIsPopulated Then
            With mdvFields
                .RowFilter = ""
                If mbAddTableTags Then sReturn.Append("<table border=""0"" cellspacing=""0"" cellpadding=""0"">")
                For Each row In .Table.Rows
                    sTDText = "<tr><td"
                    If miRowHeight > 0 Then sTDText = sTDText & " height=""" & miRowHeight & """"
                    ' 5 is TextArea and 8 is Separator in STCFDisplayType. Multi-line values get a
                    ' top-aligned label.
                    If row.Item("DisplayType") = 5 Then sTDText += " valign=""top"""
                    If row.Item("DisplayType") = 8 Then
                        sTDText = sTDText & " height=20 class=""" & msSeparatorClass & """"
                        If miDisplayMode = STControlsDisplayMode.DisplaySideBySide Then
                            sTDText = sTDText & " colspan=2"
                        End If
                    Else
                        If msLabelClass.Length > 0 Then
                            sTDText = sTDText & " class=""" & msLabelClass & """"
                        End If
                        If mbAddTableTags Then
                            sTDText = sTDText & " width=""" & miLabelWidth & """"
                        End If
                    End If
                    sTDText += ">" & row.Item("Caption") & "</td>"
                    If miDisplayMode = STControlsDisplayMode.DisplayStacked Then
                        sTDText = sTDText & "</tr><tr>"
                    End If
                    ' A separator row is closed right after its caption cell.
                    If row.Item("DisplayType") = 8 Then
                        sTDText = sTDText & "</tr>"
                    Else
                        sTDText = sTDText & "<td"
                        If msEditClass.Length > 0 Then
                            sTDText = sTDText & " class=""" & msEditClass & """"
                        End If
                        If mbAddTableTags Then
                            sTDText = sTDText & " width=""" & miInputWidth & """"
                        End If
                        'Only add height if specified because it could be undesired
                        If miRowHeight > 0 Then sTDText = sTDText & " height=""" & miRowHeight & """ "
                        'For all other fields, get value and replace new line w/ BR and convert quotes
                        sText = u.OverrideNull(row.Item("FieldValue"), "")
                        If sText.Length = 0 Then
                            sTDText &= ">&nbsp;</td></tr>"
                        Else
                            Select Case row.Item("DisplayType")
                                Case 1
                                    'only display numeric field values if they are numeric
                                    '(Important in handling legacy data)
                                    If IsNumeric(sText) Then
                                        sTDText = sTDText & ">" & FormatNumber(sText, 2, TriState.True, TriState.False, TriState.True) & "</td></tr>"
                                    Else
                                        sTDText = sTDText & ">" & HttpUtility.HtmlEncode(sText) & "&nbsp;</td></tr>"
                                    End If
                                Case 2
                                    'only display currency values if they are numeric
                                    '(Important in handling legacy data)
                                    If IsNumeric(sText) Then
                                        sTDText = sTDText & ">" & FormatCurrency(sText, 2, TriState.True, TriState.True, TriState.True) & "</td></tr>"
                                    Else
                                        sTDText = sTDText & ">" & HttpUtility.HtmlEncode(sText) & "&nbsp;</td></tr>"
                                    End If
                                Case 3
                                    'only display date values if they are dates
                                    '(Important in handling legacy data)
                                    If IsDate(sText) Then
                                        sTDText = sTDText & ">" & FormatDateTime(CDate(sText), DateFormat.GeneralDate) & "</td></tr>"
                                    Else
                                        sTDText = sTDText & ">" & HttpUtility.HtmlEncode(sText) & "&nbsp;</td></tr>"
                                    End If
                                Case Else
                                    'For all other fields, get value and replace new line w/ BR and convert quotes
                                    sTDText = sTDText & ">" & Replace(HttpUtility.HtmlEncode(sText), vbNewLine, "<br>") & "&nbsp;</td></tr>"
                            End Select
                        End If
                    End If
                    sReturn.Append(sTDText)
                Next
                If mbAddTableTags Then sReturn.Append("</table>")
            End With
        End If
        Return sReturn.ToString
    End Function
    ''' <summary>
    ''' Returns the HTML control for one field row. Numeric, currency and text box fields get a text
    ''' input limited to MaxSize characters; dates get a text input with no length limit; text areas
    ''' use Size as cols and TextRows as rows. A separator gets an empty string.
    ''' </summary>
    Private Function CreateInput(Row As DataRow) As String
        Dim sReturn As New System.Text.StringBuilder
        Dim sValueList() As String
        Dim sText As String = ""
        'Display update field
        If mlObjectFieldSetKey > 0 Then
            sText = u.OverrideNull(Row.Item("FieldValue"))
        Else
            sText = ""
        End If
        Dim i As Int64
        Select Case Row.Item("DisplayType")
            Case STCFDisplayType.Numeric, STCFDisplayType.Currency, STCFDisplayType.TextBox
                If mbSetDirtyFlag Then
                    sReturn.Append("<input onchange=""SetDirty();"" type=""text""")
                Else
                    sReturn.Append("<input type=""text""")
                End If
                If msInputClass.Length > 0 Then
                    sReturn.Append(" class=""" & msInputClass & """")
                End If
                sReturn.Append(" name=""" & msPrefix & Row.Item("FieldName") & """")
                sReturn.Append(" size=""" & Row.Item("Size") & """")
                sReturn.Append(" maxlength=""" & Row.Item("MaxSize") & """")
                sReturn.Append(" value=""" & HttpUtility.HtmlAttributeEncode(sText) & """>")
            Case STCFDisplayType.DateFormat
                If mbSetDirtyFlag Then
                    sReturn.Append("<input onchange=""SetDirty();"" type=""text""")
                Else
                    sReturn.Append("<input type=""text""")
                End If
                If msInputClass.Length > 0 Then
                    sReturn.Append(" class=""" & msInputClass & """")
                End If
                sReturn.Append(" name=""" & msPrefix & Row.Item("FieldName") & """")
                sReturn.Append(" size=""" & Row.Item("Size") & """")
                sReturn.Append(" value=""" & HttpUtility.HtmlAttributeEncode(sText) & """>")
            Case STCFDisplayType.TextArea
                If mbSetDirtyFlag Then
                    sReturn.Append("<textarea wrap onchange=""SetDirty();""")
                Else
                    sReturn.Append("<textarea wrap ")
                End If
                If msInputClass.Length > 0 Then
                    sReturn.Append(" class=""" & msInputClass & """")
                End If
                sReturn.Append(" name=""" & msPrefix & Row.Item("FieldName") & """")
                sReturn.Append(" cols=""" & Row.Item("Size") & """")
                sReturn.Append(" rows=""" & Row.Item("TextRows") & """")
                sReturn.Append(">" & HttpUtility.HtmlEncode(sText) & "</textarea>")
            Case STCFDisplayType.RadioButton
                ' Each non-empty piece of the pipe list becomes one radio button: "Red||Blue"
                ' yields two. A button is checked only when it matches the value exactly, case
                ' included.
                sValueList = Split(CStr(Row.Item("ValueList")), "|")
                For i = LBound(sValueList) To UBound(sValueList)
                    If sValueList(i).Length > 0 Then
                        If mbSetDirtyFlag Then
                            sReturn.Append("<input onclick=""SetDirty();"" type=""radio""")
                        Else
                            sReturn.Append("<input type=""radio""")
                        End If
                        If msInputClass.Length > 0 Then
                            sReturn.Append(" class=""" & msInputClass & """")
                        End If
                        sReturn.Append(" name=""" & msPrefix & Row.Item("FieldName") & """")
                        sReturn.Append(" value=""" & sValueList(i) & """")
                        If sValueList(i) = sText Then sReturn.Append(" checked")
                        sReturn.Append(">" & sValueList(i) & "  ")
                    End If
                Next
            Case STCFDisplayType.DropDown
                sValueList = Split(CStr(Row.Item("ValueList")), "|")
                If mbSetDirtyFlag Then
                    sReturn.Append("<select onchange=""SetDirty();""")
                Else
                    sReturn.Append("<select ")
                End If
                If msInputClass.Length > 0 Then
                    sReturn.Append(" class=""" & msInputClass & """")
                End If
                sReturn.Append(" name=""" & msPrefix & Row.Item("FieldName") & """>")
                'add blank row
                sReturn.Append("<option value=""""></option>")
                For i = LBound(sValueList) To UBound(sValueList)
                    If sValueList(i).Length > 0 Then
                        sReturn.Append("<option value=""" & sValueList(i) & """")
                        If sValueList(i) = sText Then
                            sReturn.Append(" selected>" & sValueList(i) & "</option>")
                        Else
                            sReturn.Append(">" & sValueList(i) & "</option>")
                        End If
                    End If
                Next
                sReturn.Append("</select>")
        End Select
        Return sReturn.ToString
    End Function
    ''' <summary>
    ''' Set only by RenderForInput and read by CreateInput; it is False until RenderForInput first
    ''' runs with True.
    ''' </summary>
    Private mbSetDirtyFlag As Boolean


    ''' <summary>
    ''' Returns the caption of the first row whose FieldName matches, or "" when nothing matches or
    ''' the view is not populated. The filter it sets stays on the shared view.
    ''' </summary>
    Function GetCaption(sFieldName As String) As String
        Dim row As DataRow
        Dim sReturn = ""
        If mbIsPopulated Then
            With mdvFields
                .RowFilter = "FieldName = '" & sFieldName & "'"
                If .Count > 0 Then
                    row = .Item(0).Row
                    sReturn = CStr(row.Item("Caption"))
                End If
            End With
        End If
        Return sReturn
    End Function
    ''' <summary>
    ''' Returns the stored value as a plain string, with no number or date formatting.
    ''' </summary>
    Function GetValue(sFieldName As String) As String
        Dim row As DataRow
        Dim sReturn = ""
        If mbIsPopulated Then
            With mdvFields
                .RowFilter = "FieldName = '" & sFieldName & "'"
                If .Count > 0 Then
                    row = .Item(0).Row
                    sReturn = CStr(row.Item("FieldValue"))
                End If
            End With
        End If
        Return sReturn
    End Function
    ''' <summary>
    ''' Formats like RenderForDisplay: 1 is a number with two decimals, 2 is currency, and 3 is a
    ''' general date. Any other type returns the raw value.
    ''' </summary>
    Function GetFormatedValue(sFieldName As String) As String
        Dim row As DataRow
        Dim sReturn = ""
        If mbIsPopulated Then
            With mdvFields
                .RowFilter = "FieldName = '" & sFieldName & "'"
                If .Count > 0 Then
                    row = .Item(0).Row
                    Select Case row.Item("DisplayType")
                        Case 1
                            sReturn = FormatNumber(row.Item("FieldValue"), 2, TriState.True, TriState.False, TriState.True)
                        Case 2
                            sReturn = FormatCurrency(row.Item("FieldValue"), 2, TriState.True, TriState.True, TriState.True)
                        Case 3
                            sReturn = FormatDateTime(CDate(row.Item("FieldValue")), DateFormat.GeneralDate)
                        Case Else
                            sReturn = CStr(row.Item("FieldValue"))
                    End Select
                End If
            End With
        End If
        Return sReturn
    End Function
    ''' <summary>
    ''' Renders the control for a single field so a page can place it on its own. When the view is
    ''' not populated or the name has no match, nothing is assigned, so the result is Nothing.
    ''' </summary>
    Function RenderControl(sFieldName As String) As String
        Dim row As DataRow
        If mbIsPopulated Then
            With mdvFields
                .RowFilter = "FieldName = '" & sFieldName & "'"
                If .Count > 0 Then
                    row = .Item(0).Row
                    RenderControl = CreateInput(row)
                End If
            End With
        End If
    End Function
End Class

End Namespace
