' Wraps one SqlCommand and one SqlConnection to run stored procedures or text commands against SQL
' Server and return the results as a DataSet, DataTable, DataView, DataRow, ASObject list, reader,
' scalar or XML reader. Callers add parameters first. Those parameters stay on the shared command
' until RemoveParameters clears them. Each Exec method then runs PrepareCommand, directly or
' through ExecuteDataset, to open the connection and attach any transaction. Most finish with
' FinishCommand, which closes the connection unless auto-close is off. Parameter validation
' failures, empty result sets and bulk copy exceptions are recorded as messages in an error list
' instead of being thrown.
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports com.TheSilentGroup.Fluorine
Imports WelneLio.Framework.Converters
Namespace Support
Public Class DAL
    ''' <summary>
    ''' Internal means this class set up the connection from a connection string, and External means
    ''' the caller handed in a SqlConnection. Internal is the enum's zero value, so the
    ''' parameterless constructor, which never assigns ownership, leaves it Internal.
    ''' </summary>
    Private Enum SqlConnectionOwnership
        Internal
        [External]
    End Enum
    ''' <summary>
    ''' One command object is reused by every execution, so parameters added for one call remain for
    ''' the next until RemoveParameters is called.
    ''' </summary>
    Private moCommand As New SqlCommand
    Private moConnection As New SqlConnection
    Private moTransaction As SqlTransaction
    ''' <summary>
    ''' Holds messages from ValidateValue, empty result sets and failed bulk copies, which are read
    ''' through Errors, ErrorsHTML and ErrorCount.
    ''' </summary>
    Private mcolErrors As New ArrayList
    Private moConnectionOwnership As SqlConnectionOwnership
    ''' <summary>
    ''' Seconds that PrepareCommand copies onto the command's CommandTimeout before every execution.
    ''' </summary>
    Private mlCommandTimeOut As Long = 60
    ''' <summary>
    ''' When True, FinishCommand closes the connection after each execution. BeginTransaction,
    ''' CommitTransaction and RollbackTransaction all set it to False.
    ''' </summary>
    Private mbAutoCloseConnection As Boolean = True
    Private mbConnectionSet As Boolean = False
    Private mlReturnValue As Long
    ''' <summary>
    ''' Set by ExecuteDataset: True when the first table has rows and False when it is empty. It is
    ''' left unchanged when no table comes back.
    ''' </summary>
    Private mbPopulated As Boolean
    Private mbTransactionStarted As Boolean

    ''' <summary>
    ''' Adds an Int return-value parameter named RETURN_VALUE. The Contains check means repeated
    ''' AddParameter calls add it only once, and the ReturnValue property reads it after execution.
    ''' </summary>
    Public Function AddReturnValue()
        If moCommand.Parameters.Contains("RETURN_VALUE") = False Then
            Dim oParameter As New SqlParameter
            oParameter.ParameterName = "RETURN_VALUE"
            oParameter.SqlDbType = SqlDbType.Int
            oParameter.Direction = ParameterDirection.ReturnValue
            moCommand.Parameters.Add(oParameter)
        End If
    End Function

    Private Function ValidateValue(ParamName As String, Value As Object, dbType As SqlDbType) As Boolean
        If IsDBNull(Value) Then
            Return True
        Else
            'validate data type
            Select Case dbType
                Case SqlDbType.BigInt, SqlDbType.Decimal, SqlDbType.Float, SqlDbType.Int, SqlDbType.Money, SqlDbType.Real, SqlDbType.SmallInt, SqlDbType.SmallMoney, SqlDbType.TinyInt
                    If Not IsNumeric(Value) Then
                        mcolErrors.Add("The parameter value " & ParamName & " is not numeric")
                        Return False
                    End If
                Case SqlDbType.DateTime, SqlDbType.SmallDateTime
                    If Not IsDate(Value) Then
                        mcolErrors.Add("The parameter value " & ParamName & " is not a valid date")
                        Return False
                    End If
            End Select
            Return True
        End If
    End Function
    ''' <summary>
    ''' Opens the connection if needed and binds the active transaction when one was started here.
    ''' It then loads timeout, connection, text and type onto the shared command before the caller
    ''' executes it.
    ''' </summary>
    Private Function PrepareCommand(ByVal oCommandType As CommandType, ByVal sCommandText As String) As Boolean
        If moConnection.State <> ConnectionState.Open Then
            moConnection.Open()
        End If

        ' A transaction given through SetTransaction stays in place, because this line only
        ' overwrites the command's transaction while a transaction from BeginTransaction is
        ' active.
        If mbTransactionStarted = True And moTransaction IsNot Nothing Then
            moCommand.Transaction = moTransaction
        End If

        moCommand.CommandTimeout = mlCommandTimeOut
        moCommand.Connection = moConnection
        moCommand.CommandText = sCommandText
        moCommand.CommandType = oCommandType
    End Function
    ''' <summary>
    ''' Called from Finally blocks, so the connection is closed even when execution throws, as long
    ''' as auto-close is on.
    ''' </summary>
    Private Sub FinishCommand()
        If mbAutoCloseConnection Then
            CloseConnection()
        End If
    End Sub

    ''' <summary>
    ''' Closes and disposes the command, any transaction and the connection, including a connection
    ''' passed in through SetConnection or the constructor, then sets those fields to Nothing. After
    ''' this the instance cannot run commands, and CommandText returns an empty string.
    ''' </summary>
    Public Sub CleanUp()
        If moConnection.State <> ConnectionState.Closed Then
            moConnection.Close()
        End If

        moCommand.Dispose()
        If moTransaction IsNot Nothing Then
            moTransaction.Dispose()
        End If
        moConnection.Dispose()
        moCommand = Nothing
        moTransaction = Nothing
        mcolErrors = Nothing
        moConnection = Nothing
    End Sub
    ''' <summary>
    ''' Replaces the connection string on the current connection object and marks it Internal, so
    ''' ExecuteReader will close the connection when the reader closes.
    ''' </summary>
    Public Sub SetConnection(ConnectionString As String)
        moConnection.ConnectionString = ConnectionString
        moConnectionOwnership = SqlConnectionOwnership.Internal
        mbConnectionSet = True
    End Sub
    Public Sub CloseConnection()
        If moConnection.State <> ConnectionState.Closed Then
            moConnection.Close()
        End If
    End Sub
    ''' <summary>
    ''' Uses the caller's connection and marks it External. SetTransaction then takes effect, and
    ''' ExecuteReader leaves the connection open after the reader closes.
    ''' </summary>
    Public Sub SetConnection(ByRef oConnection As SqlConnection)
        moConnection = oConnection
        moConnectionOwnership = SqlConnectionOwnership.External
        mbConnectionSet = True
    End Sub
    ''' <summary>
    ''' The transaction is attached only when the connection is External; with an Internal
    ''' connection the call does nothing.
    ''' </summary>
    Public Sub SetTransaction(oTransaction As SqlTransaction)
       
        If moConnectionOwnership = SqlConnectionOwnership.External Then
            moCommand.Transaction = oTransaction
        End If
    End Sub

    ''' <summary>
    ''' Opens the connection and starts a ReadCommitted transaction once; a second call while one is
    ''' active does nothing. Auto-close is turned off first, so executions between this call and the
    ''' commit or rollback keep the connection and transaction open.
    ''' </summary>
    Public Sub BeginTransaction()
        mbAutoCloseConnection = False
        If mbTransactionStarted = False Then
            If moConnection.State <> ConnectionState.Open Then
                moConnection.Open()
            End If
            moTransaction = moConnection.BeginTransaction(System.Data.IsolationLevel.ReadCommitted)
            mbTransactionStarted = True
        End If
    End Sub
    ''' <summary>
    ''' Auto-close is set False just before FinishCommand, so the connection stays open after the
    ''' rollback. The caller closes it with CloseConnection or CleanUp, or sets AutoCloseConnection
    ''' back to True.
    ''' </summary>
    Public Sub RollbackTransaction()
        If mbTransactionStarted = True Then
            moTransaction.Rollback()
            mbTransactionStarted = False
            mbAutoCloseConnection = False
            FinishCommand()
        End If
    End Sub
    ''' <summary>
    ''' As with RollbackTransaction, the connection remains open afterwards, and later executions
    ''' run without a transaction.
    ''' </summary>
    Public Sub CommitTransaction()
        If mbTransactionStarted = True Then
            moTransaction.Commit()
            mbTransactionStarted = False
            mbAutoCloseConnection = False
            FinishCommand()
        End If
    End Sub

    ''' <summary>
    ''' Exposes the shared command's parameter collection for direct edits between calls.
    ''' </summary>
    Public ReadOnly Property Parameters() As SqlParameterCollection
        Get
            Return moCommand.Parameters
        End Get
    End Property
    ''' <summary>
    ''' Lets SqlParameter infer the SqlDbType from the value. Precision and scale are set only when
    ''' positive, so 0 keeps the provider's default.
    ''' </summary>
    Public Function AddParameter(Name As String, Value As Object, Optional Precision As Int16 = 0, Optional Scale As Int16 = 0) As Object
        AddReturnValue()
        Dim oParameter As New SqlParameter(Name, Value)
        oParameter.Direction = ParameterDirection.Input
        If Precision > 0 Then oParameter.Precision = CType(Precision, Byte)
        If Scale > 0 Then oParameter.Scale = CType(Scale, Byte)
        moCommand.Parameters.Add(oParameter)
    End Function
    ''' <summary>
    ''' The form the callers write, AddParameter(name, value, 0, 0), passed on to the one above.
    ''' </summary>
    Public Function AddParameter(Name As String, Value As Object, Precision As Integer, Scale As Integer) As Object
        Return AddParameter(Name, Value, CShort(Precision), CShort(Scale))
    End Function

    ''' <summary>
    ''' Sets an explicit SqlDbType once ValidateValue passes. A failing value is left out of the
    ''' command and only recorded in the error list.
    ''' </summary>
    Public Function AddParameter(Name As String, Type As SqlDbType, Value As Object) As Object
        AddReturnValue()
        If ValidateValue(Name, Value, Type) Then
            Dim oParameter As New SqlParameter(Name, Value)
            oParameter.SqlDbType = Type
            oParameter.Direction = ParameterDirection.Input
            moCommand.Parameters.Add(oParameter)
        End If
    End Function
    ''' <summary>
    ''' Works like the overload above but also sets Size, plus precision and scale when they are
    ''' positive. AddParameterDec uses it for a Decimal of size 16 with precision 24 and scale 4.
    ''' </summary>
    Public Function AddParameter(ByVal Name As String, Type As SqlDbType, Size As Integer, Value As Object, Optional Precision As Int16 = 0, Optional Scale As Int16 = 0) As Object
        AddReturnValue()
        If ValidateValue(Name, Value, Type) Then
            Dim oParameter As New SqlParameter(Name, Value)
            oParameter.SqlDbType = Type
            oParameter.Direction = ParameterDirection.Input
            oParameter.Size = Size
            If Precision > 0 Then oParameter.Precision = CType(Precision, Byte)
            If Scale > 0 Then oParameter.Scale = CType(Scale, Byte)
            moCommand.Parameters.Add(oParameter)
        End If
    End Function
    ''' <summary>
    ''' Integer values with a type and size take the overload above, not (Name, Value, Precision, Scale).
    ''' </summary>
    Public Function AddParameter(ByVal Name As String, Type As SqlDbType, Size As Integer, Value As Integer) As Object
        Return AddParameter(Name, Type, Size, CObj(Value))
    End Function


    ''' <summary>
    ''' Meant for output or input-output parameters that have no value, such as the one from
    ''' AddIdentity. Unlike the input overloads, it does not add RETURN_VALUE.
    ''' </summary>
    Public Function AddParameter(Name As String, Type As SqlDbType, Direction As ParameterDirection) As Object
        Dim oParameter As New SqlParameter
        oParameter.ParameterName = Name
        oParameter.SqlDbType = Type
        oParameter.Direction = Direction
        moCommand.Parameters.Add(oParameter)
    End Function
    Public Function AddParameter(Name As String, Type As SqlDbType, Direction As ParameterDirection, Size As Integer) As Object
        Dim oParameter As New SqlParameter
        oParameter.ParameterName = Name
        oParameter.SqlDbType = Type
        oParameter.Direction = Direction
        oParameter.Size = Size
        moCommand.Parameters.Add(oParameter)
    End Function
    ''' <summary>
    ''' Neither this overload nor the next adds a RETURN_VALUE parameter, but both still check the
    ''' value with ValidateValue.
    ''' </summary>
    Public Function AddParameter(Name As String, Type As SqlDbType, Direction As ParameterDirection, Size As Integer, Value As Object) As Object
        If ValidateValue(Name, Value, Type) Then
            Dim oParameter As New SqlParameter(Name, Value)
            oParameter.SqlDbType = Type
            oParameter.Direction = Direction
            oParameter.Size = Size
            moCommand.Parameters.Add(oParameter)
        End If
    End Function
    ''' <summary>
    ''' Precision and scale are always set here, so passing 0 sets them to 0 instead of leaving the
    ''' provider defaults.
    ''' </summary>
    Public Function AddParameter(Name As String, Type As SqlDbType, Direction As ParameterDirection, Size As Integer, Value As Object, Precision As Integer, Scale As Integer) As Object
        If ValidateValue(Name, Value, Type) Then
            Dim oParameter As New SqlParameter(Name, Value)
            oParameter.SqlDbType = Type
            oParameter.Direction = Direction
            oParameter.Size = Size
            oParameter.Precision = CType(Precision, Byte)
            oParameter.Scale = CType(Scale, Byte)
            moCommand.Parameters.Add(oParameter)
        End If
    End Function
    Public Function AddParameterDec(Name As String, Value As Object) As Object
        AddParameter(Name, SqlDbType.Decimal, 16, Value, 24, 4)
    End Function
    ''' <summary>
    ''' Adds an Int output parameter, which GetIdentity reads back under the same name after
    ''' execution.
    ''' </summary>
    Public Sub AddIdentity(Optional ParamName As String = "@oIdentity")
        AddParameter(ParamName, SqlDbType.Int, ParameterDirection.Output)
    End Sub
    ''' <summary>
    ''' Also clears the error list, so calling it before building the next command resets both
    ''' parameters and messages.
    ''' </summary>
    Public Sub RemoveParameters()
        mcolErrors.Clear()
        moCommand.Parameters.Clear()
    End Sub
    ''' <summary>
    ''' Removes one parameter by name and keeps the error list.
    ''' </summary>
    Public Sub RemoveParameters(ParamName As String)
        moCommand.Parameters.RemoveAt(ParamName)
    End Sub

    ''' <summary>
    ''' Returns DBNull instead of throwing when the name was never added, so callers can test the
    ''' result with IsDBNull.
    ''' </summary>
    Public Function GetParameterValue(sParamName As String) As Object
        If moCommand.Parameters.Contains(sParamName) Then
            Return moCommand.Parameters(sParamName).Value
        Else
            Return System.DBNull.Value
        End If
    End Function

    ''' <summary>
    ''' Returns 0 when the parameter is absent, holds DBNull or holds an empty string; otherwise it
    ''' converts the value to Long.
    ''' </summary>
    Public Function GetIdentity(Optional ByVal sParamName As String = "@oIdentity") As Long
        If moCommand.Parameters.Contains(sParamName) Then
            If IsDBNull(moCommand.Parameters(sParamName).Value) Then
                Return 0
            ElseIf Len(moCommand.Parameters(sParamName).Value) = 0 Then
                Return 0
            Else
                Return CType(moCommand.Parameters(sParamName).Value, Long)
            End If
        Else
            Return 0
        End If
    End Function

    Public ReadOnly Property CommandText() As String
        Get
            If Not IsNothing(moCommand) Then
                Return moCommand.CommandText
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing from an Integer property gives 0, so a missing RETURN_VALUE and a
    ''' procedure that returned 0 read the same.
    ''' </summary>
    Public ReadOnly Property ReturnValue() As Integer
        Get
            If moCommand.Parameters.Contains("RETURN_VALUE") Then
                Return CType(moCommand.Parameters("RETURN_VALUE").Value, Integer)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Converting a Boolean to Integer with CType gives -1 for True and 0 for False.
    ''' </summary>
    Public ReadOnly Property Populated() As Integer
        Get
            Return CType(mbPopulated, Integer)
        End Get
    End Property
    Public Property CommandTimeOut() As Long
        Get
            Return mlCommandTimeOut
        End Get
        Set(value As Long)
            mlCommandTimeOut = value
        End Set
    End Property
    Public Property AutoCloseConnection As Boolean
        Get
            Return mbAutoCloseConnection
        End Get
        Set(value As Boolean)
            mbAutoCloseConnection = value
        End Set
    End Property

    ''' <summary>
    ''' Swapping the connection here leaves the ownership flag as the constructor or SetConnection
    ''' set it.
    ''' </summary>
    Public Property Connection As SqlConnection
        Get
            Return moConnection
        End Get
        Set(value As SqlConnection)
            moConnection = value
        End Set
    End Property
    ''' <summary>
    ''' The one-argument Exec overloads all treat the text as a stored procedure name.
    ''' </summary>
    Public Function ExecNonQuery(sCommandText As String) As Long
        mlReturnValue = ExecNonQuery(CommandType.StoredProcedure, sCommandText)
        Return mlReturnValue
    End Function
    ''' <summary>
    ''' Returns the rows-affected count from ExecuteNonQuery, which is also kept in mlReturnValue.
    ''' The procedure's own return code is read through ReturnValue instead.
    ''' </summary>
    Public Function ExecNonQuery(oCommandType As CommandType, sCommandText As String) As Long
        Try
            PrepareCommand(oCommandType, sCommandText)
            mlReturnValue = moCommand.ExecuteNonQuery
        Finally
            FinishCommand()
        End Try
        Return mlReturnValue
    End Function

    Public Function ExecuteDataset(sCommandText As String) As DataSet
        Return ExecuteDataset(CommandType.StoredProcedure, sCommandText)
    End Function

    ''' <summary>
    ''' Fills every result set into the DataSet through a SqlDataAdapter that uses the shared
    ''' command. For example, a procedure returning one table with zero rows sets Populated to 0 and
    ''' adds "The requested information was not found", yet the empty table is still returned.
    ''' </summary>
    Public Function ExecuteDataset(ByVal oCommandType As CommandType, ByVal sCommandText As String) As DataSet
        Dim ods As New DataSet
        Dim oDataAdapter As New SqlDataAdapter
        Try
            Call PrepareCommand(oCommandType, sCommandText)

            oDataAdapter.SelectCommand = moCommand
            oDataAdapter.Fill(ods)
            If ods.Tables.Count > 0 Then
                If ods.Tables(0).Rows.Count > 0 Then
                    mbPopulated = True
                Else
                    mbPopulated = False
                    AddError("The requested information was not found")
                End If
            End If
        Finally
            Call FinishCommand()
        End Try
        Return ods
    End Function

    Public Function ExecuteDataView(sCommandText As String) As DataView
        Return ExecuteDataView(CommandType.StoredProcedure, sCommandText)
    End Function
    ''' <summary>
    ''' Views, tables, rows and ASObjects all come from the first table of ExecuteDataset, so they
    ''' share its Populated and error side effects. Nothing is returned when no table came back.
    ''' </summary>
    Public Function ExecuteDataView(oCommandType As CommandType, sCommandText As String) As DataView
        Dim oDataset As DataSet = Me.ExecuteDataset(oCommandType, sCommandText)
        If oDataset.Tables.Count > 0 Then
            Return oDataset.Tables(0).DefaultView
        Else
            Return Nothing
        End If
    End Function

    Public Function ExecuteDataTable(sCommandText As String) As DataTable
        Return ExecuteDataTable(CommandType.StoredProcedure, sCommandText)
    End Function
    Public Function ExecuteDataTable(oCommandType As CommandType, sCommandText As String) As DataTable
        Dim oDataset As DataSet = Me.ExecuteDataset(oCommandType, sCommandText)
        If oDataset.Tables.Count > 0 Then
            Return oDataset.Tables(0)
        Else
            Return Nothing
        End If
    End Function

    Public Function ExecuteDataRow(sCommandText As String) As DataRow
        Return ExecuteDataRow(CommandType.StoredProcedure, sCommandText)
    End Function
    ''' <summary>
    ''' Only the first row of the first table is returned; any further rows are dropped.
    ''' </summary>
    Public Function ExecuteDataRow(oCommandType As CommandType, sCommandText As String) As DataRow
        Dim oDataset As DataSet = Me.ExecuteDataset(oCommandType, sCommandText)
        If oDataset.Tables.Count > 0 Then
            If oDataset.Tables(0).Rows.Count > 0 Then
                Return oDataset.Tables(0).Rows(0)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The first row, which may be Nothing, is passed with the fields string to
    ''' WJsonSerializer.getASObjectFromDataRow, and that method decides how both are handled.
    ''' </summary>
    Public Function ExecuteASObject(oCommandType As CommandType, sCommandText As String, Optional fields As String = "") As ASObject
        Dim oRow As DataRow = Me.ExecuteDataRow(oCommandType, sCommandText)
        Dim DJSON As New WJsonSerializer()
        Return DJSON.getASObjectFromDataRow(oRow, fields)
    End Function
    Public Function ExecuteASObject(sCommandText As String) As ASObject
        Return ExecuteASObject(CommandType.StoredProcedure, sCommandText, "")
    End Function
    Public Function ExecuteASObject(sCommandText As String, fields As String) As ASObject
        Return ExecuteASObject(CommandType.StoredProcedure, sCommandText, fields)
    End Function

    Public Function ExecuteArrayList(sCommandText As String) As ArrayList
        Return ExecuteArrayList(CommandType.StoredProcedure, sCommandText)
    End Function
    ''' <summary>
    ''' Builds one ASObject per row, keyed by column name, copying values as stored, including
    ''' DBNull. An empty list is returned when there is no table.
    ''' </summary>
    Public Function ExecuteArrayList(oCommandType As CommandType, sCommandText As String) As ArrayList
        Dim oTable As DataTable = Me.ExecuteDataTable(oCommandType, sCommandText)
        Dim oArrayList As New ArrayList()
        If oTable IsNot Nothing Then
            For Each oRow As DataRow In oTable.Rows
                Dim oJson As New ASObject
                'add columns to ASObject
                For Each oColumn As DataColumn In oTable.Columns
                    oJson.Item(oColumn.ColumnName) = oRow.Item(oColumn.ColumnName)
                Next
                oArrayList.Add(oJson)
            Next
        End If
        Return oArrayList
    End Function

    Public Function ExecuteReader(ByVal sCommandText As String) As SqlDataReader
        Return ExecuteReader(CommandType.StoredProcedure, sCommandText)
    End Function
    ''' <summary>
    ''' The connection is left open for the reader, and FinishCommand is not called. With an
    ''' Internal connection, CommandBehavior.CloseConnection closes the connection when the caller
    ''' closes the reader; an External connection stays open for its owner.
    ''' </summary>
    Public Function ExecuteReader(ByVal oCommandType As CommandType, ByVal sCommandText As String) As SqlDataReader
        Dim oDataReader As SqlDataReader
        Dim oDataAdapter As New SqlDataAdapter
        Call PrepareCommand(oCommandType, sCommandText)
        If moConnectionOwnership = SqlConnectionOwnership.External Then
            oDataReader = moCommand.ExecuteReader
        Else
            oDataReader = moCommand.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        Return oDataReader
    End Function

    Public Function ExecScalar(ByVal sCommandText As String) As Object
        Return ExecScalar(CommandType.StoredProcedure, sCommandText)
    End Function
    ''' <summary>
    ''' Returns what ExecuteScalar yields, the first column of the first row, and closes the
    ''' connection afterwards when auto-close is on.
    ''' </summary>
    Public Function ExecScalar(ByVal oCommandType As CommandType, ByVal sCommandText As String) As Object
        Dim sclr As Object = Nothing
        Try
            Call PrepareCommand(oCommandType, sCommandText)
            sclr = moCommand.ExecuteScalar
        Finally
            Call FinishCommand()
        End Try
        Return sclr
    End Function

    Public Function ExecXMLReader(ByVal sCommandText As String) As Xml.XmlReader
        Return ExecXMLReader(CommandType.StoredProcedure, sCommandText)
    End Function

    Public Function ExecXMLReader(ByVal oCommandType As CommandType, ByVal sCommandText As String) As Xml.XmlReader
        Dim sXml As New System.Text.StringBuilder
        Try
            Call PrepareCommand(oCommandType, sCommandText)
            Dim xmlr As System.Xml.XmlReader = moCommand.ExecuteXmlReader
            ' The results are buffered so the returned reader stays usable after the connection closes.
            xmlr.Read()
            ' ReadOuterXml returns the current node with its children and moves past it, so each
            ' pass appends one top-level node until EOF.
            Do While Not xmlr.EOF
                sXml.Append(xmlr.ReadOuterXml())
            Loop
            xmlr.Close()
        Finally
            Call FinishCommand()
        End Try
        ' Fragment conformance lets the concatenated text hold several top-level elements without
        ' a single root element.
        Return System.Xml.XmlReader.Create(New System.IO.StringReader(sXml.ToString()), New System.Xml.XmlReaderSettings With {.ConformanceLevel = System.Xml.ConformanceLevel.Fragment})
    End Function

    ''' <summary>
    ''' Copies an array of ASObject rows into a table with SqlBulkCopy on this instance's
    ''' connection. columnMappings is a comma list of source|destination pairs, or single names used
    ''' on both sides. For example, "CustId|CustomerID,Name" maps CustId to CustomerID and Name to
    ''' Name. Any exception is recorded with AddError and makes the method return False.
    ''' </summary>
    Public Function bulkCopyFromArray(sourceArray As System.Array, destinationTableName As String, Optional columnMappings As String = "") As Boolean
        ' A name without the dbo. prefix gets one, so "Orders" becomes "dbo.Orders".
        If Not destinationTableName.StartsWith("dbo.") Then destinationTableName = "dbo." & destinationTableName
        Try
            Dim bulk As SqlBulkCopy = New SqlBulkCopy(Me.Connection)
            Dim bulkWriteToServer As SqlBulkCopy = bulk
            Dim arrColumnMappings As String() = columnMappings.Split(",")
            Dim oSourceMapping As New ASObject()
            If columnMappings.Length > 0 Then
                For Each strMapping As String In arrColumnMappings
                    If strMapping.IndexOf("|") >= 0 Then
                        Dim arrMapCols As String() = strMapping.Split("|")
                        If arrMapCols.Length = 2 Then
                            bulkWriteToServer.ColumnMappings.Add(arrMapCols(0), arrMapCols(1))
                            ' Keyed by destination column, so the row loop below can find which
                            ' source property fills each table column.
                            oSourceMapping(arrMapCols(1)) = arrMapCols(0)
                        End If
                    Else
                        bulkWriteToServer.ColumnMappings.Add(strMapping, strMapping)
                    End If
                Next
            End If

            ' Each dot-separated part has its brackets stripped and any ] doubled, then is wrapped
            ' in brackets again, so dbo.Order Items becomes [dbo].[Order Items].
            Dim sQuotedTable As String = String.Join(".", destinationTableName.Split("."c).Select(Function(sPart) "[" & sPart.Trim("["c, "]"c).Replace("]", "]]") & "]"))
            ' Reading the table supplies a DataTable with the destination schema. The fetched rows
            ' are Unchanged and the rows added below are Added, and WriteToServer with
            ' DataRowState.Added sends only the Added rows. An empty destination table also leaves
            ' the not-found message in the error list, even when the copy returns True.
            Dim dt As DataTable = Me.ExecuteDataTable(CommandType.Text, "SELECT * FROM " & sQuotedTable)
            ' Each element must be an ASObject. Any other element type makes the cast throw, and
            ' the method returns False.
            For Each oSourceRow As ASObject In sourceArray
                Dim dr As DataRow = dt.NewRow
                For Each col As DataColumn In dt.Columns
                    Dim sourceCol As String
                    ' Columns without a mapping read the source property that has the same name.
                    If oSourceMapping(col.ColumnName) IsNot Nothing Then
                        sourceCol = CStr(oSourceMapping(col.ColumnName))
                    Else
                        sourceCol = col.ColumnName
                    End If
                    dr(col) = Common.u.DBValue(oSourceRow(sourceCol))
                Next
                dt.Rows.Add(dr)
            Next

            bulkWriteToServer.DestinationTableName = destinationTableName

            ' The FinishCommand call inside ExecuteDataTable may have closed the connection, so it
            ' is reopened before the write.
            If Me.Connection.State <> ConnectionState.Open Then Me.Connection.Open()
            bulkWriteToServer.WriteToServer(dt, DataRowState.Added)

            bulkWriteToServer = Nothing
            Return True
        Catch ex As Exception
            Me.AddError(ex.Message)
            Return False
        Finally
            Call FinishCommand()
        End Try
    End Function

    Public Function Errors() As ArrayList
        Return mcolErrors
    End Function
    ''' <summary>
    ''' Each message is followed by &lt;br&gt;, and all are placed inside one div. With no errors
    ''' the result is an empty div.
    ''' </summary>
    Public Function ErrorsHTML() As String
        Dim sError As String = Nothing
        For Each err As String In mcolErrors
            sError &= err & "<br>"
        Next
        Return "<div class='error'>" & sError & "</div>"
    End Function
    ''' <summary>
    ''' The count is returned as a string, not a number.
    ''' </summary>
    Public ReadOnly Property ErrorCount As String
        Get
            Return CStr(mcolErrors.Count)
        End Get
    End Property
    Private Function AddError(err As String)
        mcolErrors.Add(err)
    End Function

    ''' <summary>
    ''' Reads the connection string from the ConnectionString app setting through Utilities.
    ''' Ownership stays at its default, Internal.
    ''' </summary>
    Public Sub New()
        Dim util As New Utilities
        moConnection.ConnectionString = util.GetAppSetting("ConnectionString")
        mbConnectionSet = True
        mbPopulated = False
    End Sub
    Public Sub New(ConnectionString As String)
        moConnection.ConnectionString = ConnectionString
        moConnectionOwnership = SqlConnectionOwnership.Internal
        mbConnectionSet = True
        mbPopulated = False
    End Sub
    Public Sub New(ByRef oConnection As SqlConnection)
        moConnection = oConnection
        moConnectionOwnership = SqlConnectionOwnership.External
        mbConnectionSet = True
        mbPopulated = False
    End Sub

End Class
End Namespace
