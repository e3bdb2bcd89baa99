' Typed row classes give named access to the fields of the SiteSetting, Release, ReleaseDetail and
' ReleaseFile tables in the Data dataset. Each row keeps a reference to its typed owner table, and
' reads or writes a field through that table's DataColumn objects using the DataRow indexer.
' Getters cast the stored object to the property's type, and most turn the InvalidCastException
' raised by DBNull into a StrongTypingException that names the column. A caller reading a column
' that may be empty should therefore call the matching Is...Null method first. The Set...Null
' methods store DBNull to clear a field.
Option Strict Off
Option Explicit On

Partial Public Class Data
    Inherits Global.System.Data.DataSet
    
    Partial Public Class SiteSettingRow
        Inherits Global.System.Data.DataRow
        
        ''' <summary>
        ''' Returns True only when the SMTPPath field holds DBNull. It reflects a SetSMTPPathNull
        ''' call made earlier on the same row at once, without waiting for AcceptChanges.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function IsSMTPPathNull() As Boolean
            ' Passing the DataColumn object ties the test to this table's own column instance.
            ' DataRow throws if it is given a column that belongs to another table.
            Return Me.IsNull(Me.tableSiteSetting.SMTPPathColumn)
        End Function
        
        ''' <summary>
        ''' Clears SMTPPath by storing DBNull, after which IsSMTPPathNull returns True. If the
        ''' column does not allow nulls, the assignment raises NoNullAllowedException instead.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub SetSMTPPathNull()
            ' Convert.DBNull is the same singleton as DBNull.Value. Assigning through the indexer
            ' marks an unchanged attached row as Modified and raises the table's ColumnChanging
            ' and ColumnChanged events.
            Me(Me.tableSiteSetting.SMTPPathColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' Only DBNull counts as null here. Any stored string, whatever its length, counts as a
        ''' value and gives False.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function IsNonSSOPrefixNull() As Boolean
            Return Me.IsNull(Me.tableSiteSetting.NonSSOPrefixColumn)
        End Function
        
        ''' <summary>
        ''' Stores DBNull in NonSSOPrefix. The change stays in the in-memory row, and GetChanges
        ''' reports it as a modification of this row until AcceptChanges runs.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub SetNonSSOPrefixNull()
            Me(Me.tableSiteSetting.NonSSOPrefixColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' Tests the Google Calendar OAuth client ID field for DBNull. A DBNull field cannot be
        ''' cast to String, so call this before any typed read of the column.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function IsGoogleCalendarOAuthClientIDNull() As Boolean
            Return Me.IsNull(Me.tableSiteSetting.GoogleCalendarOAuthClientIDColumn)
        End Function
        
        ''' <summary>
        ''' Clears the calendar client ID. The paired client secret column keeps its value unless
        ''' SetGoogleCalendarOAuthClientSecretNull is called as well.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub SetGoogleCalendarOAuthClientIDNull()
            Me(Me.tableSiteSetting.GoogleCalendarOAuthClientIDColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' True means no calendar client secret is stored in this row. The test inspects only this
        ''' column, not the client ID next to it.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function IsGoogleCalendarOAuthClientSecretNull() As Boolean
            Return Me.IsNull(Me.tableSiteSetting.GoogleCalendarOAuthClientSecretColumn)
        End Function
        
        ''' <summary>
        ''' Stores DBNull in the calendar client secret field. As with every Set...Null method here,
        ''' the row's original version keeps the old value until AcceptChanges or RejectChanges.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub SetGoogleCalendarOAuthClientSecretNull()
            Me(Me.tableSiteSetting.GoogleCalendarOAuthClientSecretColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' Tests the Google email OAuth client ID. It is independent of the calendar and SMTP
        ''' client ID columns, each of which has its own test.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function IsGoogleEmailOAuthClientIDNull() As Boolean
            Return Me.IsNull(Me.tableSiteSetting.GoogleEmailOAuthClientIDColumn)
        End Function
        
        ''' <summary>
        ''' Clears the email client ID by storing DBNull through the typed table's column object.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub SetGoogleEmailOAuthClientIDNull()
            Me(Me.tableSiteSetting.GoogleEmailOAuthClientIDColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' True when the email OAuth client secret field is DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function IsGoogleEmailOAuthClientSecretNull() As Boolean
            Return Me.IsNull(Me.tableSiteSetting.GoogleEmailOAuthClientSecretColumn)
        End Function
        
        ''' <summary>
        ''' Clears the email client secret. Calling it on a row that is already DBNull stores DBNull
        ''' again without error.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub SetGoogleEmailOAuthClientSecretNull()
            Me(Me.tableSiteSetting.GoogleEmailOAuthClientSecretColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' Tests the Google SMTP OAuth client ID for DBNull. The SMTPPath column is a separate
        ''' field with its own test.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function IsGoogleSMTPOAuthClientIDNull() As Boolean
            Return Me.IsNull(Me.tableSiteSetting.GoogleSMTPOAuthClientIDColumn)
        End Function
        
        ''' <summary>
        ''' Clears the SMTP OAuth client ID.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub SetGoogleSMTPOAuthClientIDNull()
            Me(Me.tableSiteSetting.GoogleSMTPOAuthClientIDColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' True when the SMTP OAuth client secret field is DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function IsGoogleSMTPOAuthClientSecretNull() As Boolean
            Return Me.IsNull(Me.tableSiteSetting.GoogleSMTPOAuthClientSecretColumn)
        End Function
        
        ''' <summary>
        ''' Clears the SMTP client secret. It is the last of the six OAuth columns in this row, and
        ''' each is set and tested on its own.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub SetGoogleSMTPOAuthClientSecretNull()
            Me(Me.tableSiteSetting.GoogleSMTPOAuthClientSecretColumn) = Global.System.Convert.DBNull
        End Sub
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    Public Class ReleaseRow
        Inherits Global.System.Data.DataRow
        
        ''' <summary>
        ''' Typed owner table, cached once in the constructor so every property reaches its
        ''' DataColumn objects without recasting Me.Table.
        ''' </summary>
        Private tableRelease As ReleaseDataTable
        
        ''' <summary>
        ''' Friend keeps construction inside this assembly. The DataRowBuilder comes from the owning
        ''' table and binds the base DataRow to that table and a record.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            ' MyBase.New must run first, because Me.Table is available only after the base row has
            ' been bound through the builder.
            MyBase.New(rb)
            ' The cast throws InvalidCastException if the row's table is not a ReleaseDataTable,
            ' so a ReleaseRow always has a typed table to read columns from.
            Me.tableRelease = CType(Me.Table,ReleaseDataTable)
        End Sub
        
        ''' <summary>
        ''' Unlike the other columns, ReleaseKey has no Try/Catch and no null test. A DBNull here
        ''' surfaces as a plain InvalidCastException from CType rather than a StrongTypingException.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property ReleaseKey() As Integer
            Get
                ' CType on an Object uses Visual Basic conversion rules. A boxed Integer 42
                ' returns 42, while DBNull throws.
                Return CType(Me(Me.tableRelease.ReleaseKeyColumn),Integer)
            End Get
            Set
                ' Writes go through the DataRow indexer, so the column's DataType conversion and
                ' any constraints the table defines on this column are checked at assignment.
                Me(Me.tableRelease.ReleaseKeyColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' Reading a DBNull ReleaseID throws StrongTypingException. Test IsReleaseIDNull first when
        ''' the field may be empty.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property ReleaseID() As String
            Get
                Try 
                    Return CType(Me(Me.tableRelease.ReleaseIDColumn),String)
                Catch e As Global.System.InvalidCastException
                    ' Rewraps the cast failure so the message names the column and table, keeping
                    ' the original exception as InnerException. The message says DBNull for any
                    ' InvalidCastException caught here.
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ReleaseID' in table 'Release' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelease.ReleaseIDColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' A DBNull field never reads as False; it throws StrongTypingException. Use
        ''' IsBackupDatabaseNull to tell an unset flag from False.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property BackupDatabase() As Boolean
            Get
                Try 
                    Return CType(Me(Me.tableRelease.BackupDatabaseColumn),Boolean)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'BackupDatabase' in table 'Release' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelease.BackupDatabaseColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' Integer property: DBNull throws rather than reading as 0, so an unset Priority and a
        ''' Priority of 0 stay distinguishable through IsPriorityNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property Priority() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelease.PriorityColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Priority' in table 'Release' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelease.PriorityColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' Free-text description of the release. DBNull throws on read, so test IsDescriptionNull
        ''' first.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property Description() As String
            Get
                Try 
                    Return CType(Me(Me.tableRelease.DescriptionColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Description' in table 'Release' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelease.DescriptionColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' InstallOrder here is Integer, while ReleaseFileRow.InstallOrder is Long. Code comparing
        ''' the two must convert one side.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property InstallOrder() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelease.InstallOrderColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'InstallOrder' in table 'Release' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelease.InstallOrderColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' Date has no null state, so DBNull cannot map to a default date. Reading it throws
        ''' StrongTypingException instead of returning Date.MinValue.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property DateDownloaded() As Date
            Get
                Try 
                    Return CType(Me(Me.tableRelease.DateDownloadedColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'DateDownloaded' in table 'Release' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelease.DateDownloadedColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' DateInstalled is a separate column from DateDownloaded. A row can hold a download date
        ''' while this one is still DBNull, and each has its own null test.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property DateInstalled() As Date
            Get
                Try 
                    Return CType(Me(Me.tableRelease.DateInstalledColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'DateInstalled' in table 'Release' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelease.DateInstalledColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' LogText getter follows the same cast-and-rewrap rule as the other text columns.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property LogText() As String
            Get
                Try 
                    Return CType(Me(Me.tableRelease.LogTextColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LogText' in table 'Release' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelease.LogTextColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' PriorityName is stored in its own column on this row. Nothing in this class derives it
        ''' from Priority or keeps the two in step.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property PriorityName() As String
            Get
                Try 
                    Return CType(Me(Me.tableRelease.PriorityNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'PriorityName' in table 'Release' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelease.PriorityNameColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' True when ReleaseID holds DBNull. Call it before reading ReleaseID to avoid the
        ''' StrongTypingException.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function IsReleaseIDNull() As Boolean
            Return Me.IsNull(Me.tableRelease.ReleaseIDColumn)
        End Function
        
        ''' <summary>
        ''' Stores DBNull in ReleaseID through the cached typed table.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub SetReleaseIDNull()
            Me(Me.tableRelease.ReleaseIDColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' Lets callers tell an unset BackupDatabase flag from a stored False before reading the
        ''' Boolean property.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function IsBackupDatabaseNull() As Boolean
            Return Me.IsNull(Me.tableRelease.BackupDatabaseColumn)
        End Function
        
        ''' <summary>
        ''' Clears the BackupDatabase flag to DBNull rather than False, so later reads of the
        ''' property throw until a value is set again.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub SetBackupDatabaseNull()
            Me(Me.tableRelease.BackupDatabaseColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' True when Priority is DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function IsPriorityNull() As Boolean
            Return Me.IsNull(Me.tableRelease.PriorityColumn)
        End Function
        
        ''' <summary>
        ''' Clears Priority. It does not touch PriorityName, which keeps its value.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub SetPriorityNull()
            Me(Me.tableRelease.PriorityColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' True when the release Description is DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function IsDescriptionNull() As Boolean
            Return Me.IsNull(Me.tableRelease.DescriptionColumn)
        End Function
        
        ''' <summary>
        ''' Clears the release Description to DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub SetDescriptionNull()
            Me(Me.tableRelease.DescriptionColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' True when InstallOrder is DBNull. Check it before reading the Integer property in any
        ''' sort by install order.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function IsInstallOrderNull() As Boolean
            Return Me.IsNull(Me.tableRelease.InstallOrderColumn)
        End Function
        
        ''' <summary>
        ''' Clears InstallOrder to DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub SetInstallOrderNull()
            Me(Me.tableRelease.InstallOrderColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' True when no download date is stored.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function IsDateDownloadedNull() As Boolean
            Return Me.IsNull(Me.tableRelease.DateDownloadedColumn)
        End Function
        
        ''' <summary>
        ''' Clears DateDownloaded. DateInstalled is left as it is.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub SetDateDownloadedNull()
            Me(Me.tableRelease.DateDownloadedColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' True when no install date is stored. It can be True while IsDateDownloadedNull is False.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function IsDateInstalledNull() As Boolean
            Return Me.IsNull(Me.tableRelease.DateInstalledColumn)
        End Function
        
        ''' <summary>
        ''' Clears DateInstalled to DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub SetDateInstalledNull()
            Me(Me.tableRelease.DateInstalledColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' True when LogText is DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function IsLogTextNull() As Boolean
            Return Me.IsNull(Me.tableRelease.LogTextColumn)
        End Function
        
        ''' <summary>
        ''' Clears LogText to DBNull, not to an empty string.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub SetLogTextNull()
            Me(Me.tableRelease.LogTextColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' True when PriorityName is DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function IsPriorityNameNull() As Boolean
            Return Me.IsNull(Me.tableRelease.PriorityNameColumn)
        End Function
        
        ''' <summary>
        ''' Clears PriorityName. Priority is left as it is.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub SetPriorityNameNull()
            Me(Me.tableRelease.PriorityNameColumn) = Global.System.Convert.DBNull
        End Sub
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    Public Class ReleaseDetailRow
        Inherits Global.System.Data.DataRow
        
        ''' <summary>
        ''' Typed owner table, set once in the constructor and used by every accessor in this row.
        ''' </summary>
        Private tableReleaseDetail As ReleaseDetailDataTable
        
        ''' <summary>
        ''' Bound to its table through the DataRowBuilder. It has Friend access, like the other
        ''' typed rows here.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            ' Fails with InvalidCastException if the builder's table is not a
            ' ReleaseDetailDataTable.
            Me.tableReleaseDetail = CType(Me.Table,ReleaseDetailDataTable)
        End Sub
        
        ''' <summary>
        ''' Like ReleaseRow.ReleaseKey, this key getter has no Try/Catch and no null test, so DBNull
        ''' raises a plain InvalidCastException.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property ReleaseDetailKey() As Integer
            Get
                Return CType(Me(Me.tableReleaseDetail.ReleaseDetailKeyColumn),Integer)
            End Get
            Set
                Me(Me.tableReleaseDetail.ReleaseDetailKeyColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' ReleaseKey holds the Integer key value that a ReleaseRow also carries in its own
        ''' ReleaseKey column. Reading a DBNull value here throws StrongTypingException, so check
        ''' IsReleaseKeyNull first.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property ReleaseKey() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableReleaseDetail.ReleaseKeyColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ReleaseKey' in table 'ReleaseDetail' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableReleaseDetail.ReleaseKeyColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' Subject text of the detail row. DBNull reads throw StrongTypingException.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property Subject() As String
            Get
                Try 
                    Return CType(Me(Me.tableReleaseDetail.SubjectColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Subject' in table 'ReleaseDetail' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableReleaseDetail.SubjectColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This Description belongs to ReleaseDetail and is a different column from
        ''' ReleaseRow.Description, even though the names match.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property Description() As String
            Get
                Try 
                    Return CType(Me(Me.tableReleaseDetail.DescriptionColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Description' in table 'ReleaseDetail' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableReleaseDetail.DescriptionColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' True when this detail row has no ReleaseKey value stored.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function IsReleaseKeyNull() As Boolean
            Return Me.IsNull(Me.tableReleaseDetail.ReleaseKeyColumn)
        End Function
        
        ''' <summary>
        ''' Stores DBNull in ReleaseKey, leaving the row without a key value in that column.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub SetReleaseKeyNull()
            Me(Me.tableReleaseDetail.ReleaseKeyColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' True when Subject is DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function IsSubjectNull() As Boolean
            Return Me.IsNull(Me.tableReleaseDetail.SubjectColumn)
        End Function
        
        ''' <summary>
        ''' Clears Subject to DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub SetSubjectNull()
            Me(Me.tableReleaseDetail.SubjectColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' True when this detail row's Description is DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function IsDescriptionNull() As Boolean
            Return Me.IsNull(Me.tableReleaseDetail.DescriptionColumn)
        End Function
        
        ''' <summary>
        ''' Clears this detail row's Description.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub SetDescriptionNull()
            Me(Me.tableReleaseDetail.DescriptionColumn) = Global.System.Convert.DBNull
        End Sub
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    Partial Public Class ReleaseFileRow
        Inherits Global.System.Data.DataRow
        
        ''' <summary>
        ''' Binds the row to its table through the DataRowBuilder. The base constructor must run
        ''' before Me.Table can be read.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            ' Caches the typed table used by every accessor below. The cast throws if the row's
            ' table is not a ReleaseFileDataTable.
            Me.tableReleaseFile = CType(Me.Table,ReleaseFileDataTable)
        End Sub
        
        ''' <summary>
        ''' Key getter with no Try/Catch, so DBNull surfaces as InvalidCastException rather than
        ''' StrongTypingException.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property ReleaseFileKey() As Integer
            Get
                Return CType(Me(Me.tableReleaseFile.ReleaseFileKeyColumn),Integer)
            End Get
            Set
                Me(Me.tableReleaseFile.ReleaseFileKeyColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' ReleaseKey holds the Integer key value that a ReleaseRow carries in its own ReleaseKey
        ''' column. Check IsReleaseKeyNull before reading it.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property ReleaseKey() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableReleaseFile.ReleaseKeyColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ReleaseKey' in table 'ReleaseFile' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableReleaseFile.ReleaseKeyColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' A DBNull FileName throws StrongTypingException on read. This row has no typed null test
        ''' for it, but the base DataRow.IsNull with the column name "FileName" checks it.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property FileName() As String
            Get
                Try 
                    Return CType(Me(Me.tableReleaseFile.FileNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'FileName' in table 'ReleaseFile' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableReleaseFile.FileNameColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' Type is read as Long. CType applies Visual Basic conversion, so any boxed integral value
        ''' in range converts, and DBNull throws StrongTypingException.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property Type() As Long
            Get
                Try 
                    Return CType(Me(Me.tableReleaseFile.TypeColumn),Long)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Type' in table 'ReleaseFile' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableReleaseFile.TypeColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' Long here, unlike the Integer InstallOrder on ReleaseRow. The two orderings are separate
        ''' columns in separate tables.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property InstallOrder() As Long
            Get
                Try 
                    Return CType(Me(Me.tableReleaseFile.InstallOrderColumn),Long)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'InstallOrder' in table 'ReleaseFile' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableReleaseFile.InstallOrderColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' EncryptedSize is read as Long, so values above Integer.MaxValue are held without
        ''' overflow, and DBNull throws StrongTypingException.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property EncryptedSize() As Long
            Get
                Try 
                    Return CType(Me(Me.tableReleaseFile.EncryptedSizeColumn),Long)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'EncryptedSize' in table 'ReleaseFile' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableReleaseFile.EncryptedSizeColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' The only typed null test on this row. The other nullable columns can be checked with
        ''' DataRow.IsNull by column name.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function IsReleaseKeyNull() As Boolean
            ' Checks the ReleaseKey field of this file row for DBNull before any typed read of the
            ' ReleaseKey property.
            Return Me.IsNull(Me.tableReleaseFile.ReleaseKeyColumn)
        End Function
        
    End Class
    
End Class
