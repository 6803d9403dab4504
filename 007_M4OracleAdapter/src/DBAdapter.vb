' Implements the database adapter interface for Oracle on top of the Oracle managed data access
' client. It runs commands and queries, reads the data dictionary, and issues DDL that creates,
' checks and drops tables, columns, indexes, foreign keys, sequences and triggers. Each statement
' is built as a DBCommand with @-named parameters. GetOracleCommand translates it into an
' OracleCommand, and the private Execute or GetTable runs it on a connection from
' GetNewConnection, then closes that connection unless it belongs to the open transaction.
' BeginnTransaction stores a TransConn whose connection every later call reuses, until
' CommitTransaction or RollbackTransaction releases it. DBDefinition must be assigned before any
' database call, because it supplies the connection string and the schema name.
Imports Oracle.ManagedDataAccess.Client
Imports GALNOTIA
Imports GALNOTIA.DBInterface
Imports GALNOTIA.Exceptions
Imports GALNOTIA.ApplicationModel

Partial Friend Class DBAdapter
    Implements IDBAdapter, IDisposable

#Region "Fields"

    ''' <summary>
    ''' Backing field for DBDefinition; its SchemaName is read directly by AlterSession,
    ''' ColumnIndexExists, VerifyColumnIndex, GetForeignKeyInfo and ConstraintExists, so it must not
    ''' be Nothing when those run.
    ''' </summary>
    Private _DBDefinition As DBDefinition

    ''' <summary>
    ''' Filled only by the DBDefinition setter and stays Nothing until then; GetNewConnection,
    ''' BeginnTransaction and Test all open connections with it.
    ''' </summary>
    Private connectionString As String

    ''' <summary>
    ''' Nothing outside a transaction. While it is set, GetNewConnection hands out its connection,
    ''' and Execute and GetTable leave that connection open after each statement instead of closing
    ''' it.
    ''' </summary>
    Private transConn As TransConn

    ''' <summary>
    ''' Caches the difference between the server time and the local computer time for re-use
    ''' </summary>
    Private Shared _serverTimeDiff As TimeSpan?

#End Region

#Region "Constructors"


#End Region

#Region "Properties"

    ''' <summary>
    ''' The connection string is taken from the definition once, when the property is assigned, not
    ''' on every call, so a different definition only takes effect after a new assignment.
    ''' </summary>
    Friend Property DBDefinition As DBDefinition
        Set(value As DBDefinition)
            _DBDefinition = value
            connectionString = _DBDefinition.GetConnectionString
        End Set
        Get
            Return _DBDefinition
        End Get
    End Property

#End Region

#Region "Helper methods"

    ''' <summary>
    ''' Returns an open connection: outside a transaction, a brand-new one that the caller must
    ''' close and dispose; inside one, the shared transaction connection, which the caller must
    ''' leave open.
    ''' </summary>
    Private Function GetNewConnection() As OracleConnection

        Try
            'When not using a transaction
            If transConn Is Nothing Then
                Dim con As OracleConnection
                con = New OracleConnection(connectionString)
                con.Open()
                ' Setting CURRENT_SCHEMA makes unqualified object names in later statements
                ' resolve in the configured schema. With an empty SchemaName the login user's
                ' default schema stays in effect.
                If DBDefinition.SchemaName <> "" Then
                    AlterSession(con)
                End If

                Return con
            Else
                'When using a transaction
                Dim con As OracleConnection
                ' Inside a transaction the same connection is returned on every call, so every
                ' statement joins the transaction; it is opened again if it is not in the Open
                ' state.
                con = transConn.Connection
                If con.State <> ConnectionState.Open Then
                    con.Open()
                End If
                Return con
            End If

        Catch ex As Exception
            ' Any failure, whether from construction, Open or the schema change, becomes a
            ' DBConnectionException carrying the definition. Execute and GetTable recognise this
            ' type and pass it on unwrapped.
            Throw New DBConnectionException(ex.Message, _DBDefinition, ex)
        End Try

    End Function

#End Region

#Region "Transaction methods"

    ''' <summary>
    ''' Starts a transaction for this session. All further database calls
    ''' will be part of this transaction until CommitTransaction or RollbackTransaction is called.
    ''' </summary>
    Friend Sub BeginnTransaction() Implements IDBAdapter.BeginnTransaction

        ' Only one transaction per adapter: a second call before commit or rollback raises instead
        ' of replacing the first.
        If transConn IsNot Nothing Then
            Throw New StandardException("BeginnTransaction exception: Transaction already exists.")
        End If

        ' Storing the TransConn is what switches GetNewConnection and the cleanup in Execute and
        ' GetTable into transaction mode.
        transConn = New TransConn(connectionString)

    End Sub

    ''' <summary>
    ''' Commits a transaction previously started using BeginnTransaction
    ''' </summary>
    Friend Sub CommitTransaction() Implements IDBAdapter.CommitTransaction

        ' Both the holder and its Transaction must exist; calling this without a prior
        ' BeginnTransaction raises a StandardException.
        If transConn Is Nothing OrElse transConn.Transaction Is Nothing Then
            Throw New StandardException("CommitTransaction exception: Transaction is nothing.")
        End If

        transConn.Transaction.Commit()

        ' Releasing the holder returns the adapter to non-transaction mode, so the next statement
        ' opens its own connection.
        DisposeTransConn()

    End Sub

    ''' <summary>
    ''' Rollsback a transaction previously started using BeginnTransaction
    ''' </summary>
    Friend Sub RollbackTransaction() Implements IDBAdapter.RollbackTransaction

        If transConn Is Nothing OrElse transConn.Transaction Is Nothing Then
            Throw New StandardException("RollbackTransaction exception: Transaction Is Nothing.")
        End If

        ' Changes made by statements run since BeginnTransaction are undone, because they all ran
        ' on the transaction's connection.
        transConn.Transaction.Rollback()

        DisposeTransConn()

    End Sub

    ''' <summary>
    ''' Does nothing when there is no transaction. Otherwise it disposes the transaction, closes and
    ''' disposes its connection, and clears transConn, which ends transaction mode.
    ''' </summary>
    Private Sub DisposeTransConn()
        If transConn Is Nothing OrElse transConn.Transaction Is Nothing Then
            Exit Sub
        End If

        If transConn.Transaction IsNot Nothing Then
            transConn.Transaction.Dispose()
        End If

        If transConn.Connection IsNot Nothing Then
            If transConn.Connection.State = ConnectionState.Open Then
                transConn.Connection.Close()
            End If
            transConn.Connection.Dispose()
        End If

        transConn.Transaction.Dispose()

        transConn = Nothing
    End Sub

#End Region

#Region "SQL commands"

    ''' <summary>
    ''' Reported to callers as the largest string size this adapter handles, the CLOB limit
    ''' constant.
    ''' </summary>
    ReadOnly Property MaxStringSize As Integer Implements IDBAdapter.MaxStringSize
        Get
            Return MaxLengthClob
        End Get
    End Property

    ''' <summary>
    ''' Double quotes make Oracle use an identifier exactly as written, case included. Names built
    ''' with LeftQuote and RightQuote must therefore match the stored case in dictionary lookups
    ''' such as TableExists and ColumnExists.
    ''' </summary>
    ReadOnly Property LeftQuote As String Implements IDBAdapter.LeftQuote
        Get
            Return ControlChars.Quote
        End Get
    End Property

    ReadOnly Property RightQuote As String Implements IDBAdapter.RightQuote
        Get
            Return ControlChars.Quote
        End Get
    End Property

    ''' <summary>
    ''' The LIKE wildcard for any run of characters; WildcardSingle below matches exactly one
    ''' character.
    ''' </summary>
    Friend ReadOnly Property WildcardMultiple As String
        Get
            Return "%"
        End Get
    End Property

    Friend ReadOnly Property WildcardSingle As String
        Get
            Return "_"
        End Get
    End Property

    ''' <summary>
    ''' Creates the Concat function.
    ''' </summary>
    Function Concat(values As List(Of String)) As String Implements IDBAdapter.Concat
        ' Oracle's CONCAT takes exactly two arguments, so more values are nested:
        ' CONCAT(CONCAT(a,b),c). The values are joined unquoted, as given.
        Dim result As String = values(0)
        ' A single value is returned unchanged without any CONCAT. An empty list fails on
        ' values(0) before the loop is reached.
        For i As Integer = 1 To values.Count - 1
            result = "CONCAT(" & result & "," & values(i) & ")"
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns SQL text, not a value. The server evaluates SYS_GUID() or SYSDATE wherever the
    ''' fragment is embedded in a statement.
    ''' </summary>
    Public Function NewGuid() As String Implements IDBAdapter.NewGuid
        Return "SYS_GUID()"
    End Function

    Public Function SystemDate() As String Implements IDBAdapter.SystemDate
        Return "SYSDATE"
    End Function

    ''' <summary>
    ''' Returns a new OracleCommand object for the specified command.
    ''' </summary>
    ''' <param name="command">The command for the returned OracleCommand object.</param>
    ''' <returns>The new OracleCommand object.</returns>
    Private Function GetOracleCommand(command As DBCommand) As OracleCommand

        ' The translation keeps the command text, type and timeout, and rebuilds each parameter
        ' with an Oracle type and an Oracle-ready value.
        Dim oraCommand As New OracleCommand
        ' Every @ in the text becomes :M4, so @TABLE_NAME turns into the bind name :M4TABLE_NAME.
        ' Parameter names get the same replacement below, so text and parameters stay matched.
        oraCommand.CommandText = command.CommandText.Replace("@", ":M4")
        oraCommand.CommandType = command.CommandType
        oraCommand.CommandTimeout = command.CommandTimeout

        ' Add parameters.
        For Each parameter In command.Parameters

            Dim oraParameter As OracleParameter
            oraParameter = New OracleParameter
            oraParameter.Direction = parameter.Direction
            oraParameter.ParameterName = parameter.Name.Replace("@", ":M4")
            ' The parameter's Size decides between NVARCHAR2 and CLOB for strings; see
            ' GetOraDBType.
            oraParameter.OracleDbType = GetOraDBType(parameter.DataType, parameter.Size)

            ' Nothing is sent as DBNull so the provider binds SQL NULL.
            If parameter.Value Is Nothing Then
                oraParameter.Value = DBNull.Value
            Else
                If parameter.DataType = DataType.BooleanData Then
                    ' Booleans live in NUMBER(1) columns, so True and False travel as 1 and 0,
                    ' matching the Int16 type chosen for BooleanData.
                    If CBool(parameter.Value) Then
                        oraParameter.Value = 1
                    Else
                        oraParameter.Value = 0
                    End If
                ElseIf parameter.DataType = DataType.GUIDData Then
                    ' Guids are bound to RAW as the 16 bytes from ToByteArray. ConvertToGuid turns
                    ' such bytes back with the Guid byte-array constructor, so a value read back
                    ' equals the one written.
                    oraParameter.Value = CType(parameter.Value, Guid).ToByteArray
                Else
                    oraParameter.Value = parameter.Value
                End If
            End If

            oraCommand.Parameters.Add(oraParameter)

        Next

        Return oraCommand

    End Function

    ''' <summary>
    ''' Maps the application data type to the provider type used when binding. Example: StringData
    ''' of size 500 binds as NVarchar2, while size 4000 binds as Clob. TimeData binds as an interval
    ''' day-to-second, matching the INTERVAL column type from GetColumnType. Any unmapped type
    ''' raises UnexpectedDataTypeException.
    ''' </summary>
    Private Function GetOraDBType(dataType As DataType, size As Long) As OracleDbType
        Select Case dataType
            Case DataType.AutoIncrementData
                Return OracleDbType.Int64
            Case DataType.BooleanData
                Return OracleDbType.Int16
            Case DataType.DateTimeData, DataType.DateData
                Return OracleDbType.Date
            Case DataType.TimeData
                Return OracleDbType.IntervalDS
            Case DataType.DecimalData
                Return OracleDbType.Decimal
            Case DataType.GUIDData
                Return OracleDbType.Raw
            Case DataType.IntegerData
                Return OracleDbType.Int64
            Case DataType.StringData
                If size <= 2000 Then
                    Return OracleDbType.NVarchar2
                Else
                    Return OracleDbType.Clob
                End If
            Case DataType.ImagePathData
                Return OracleDbType.NVarchar2
            Case Else
                Throw New UnexpectedDataTypeException(dataType)
        End Select
    End Function

    ''' <summary>
    ''' Executes a SQL statement that is expected NOT to return data on a new connection specific to this function.
    ''' </summary>
    ''' <param name="commandText">The SQL statement to be executed.</param>
    ''' <returns>The number of rows affected.</returns>
    Friend Function Execute(commandText As String) As Integer Implements IDBAdapter.Execute

        ' Wraps raw SQL in a parameterless text command. All the DDL builders in this class end up
        ' here.
        Dim command As New DBCommand
        command.CommandText = commandText
        command.CommandType = Data.CommandType.Text

        Return Execute(command)

    End Function

    ''' <summary>
    ''' Executes a SQL statement that is expected NOT to return data on a new connection specific to this function.
    ''' </summary>
    ''' <param name="command">The SQL statement to be executed.</param>
    ''' <returns>The number of rows affected.</returns>
    Friend Function Execute(command As DBCommand) As Integer Implements IDBAdapter.Execute

        ' The translation runs before any connection is taken, so an unmapped parameter type fails
        ' without opening a connection.
        Dim oraCommand As OracleCommand = GetOracleCommand(command)

        Return Execute(oraCommand, command)

    End Function

    Private Function Execute(oraCommand As OracleCommand, command As DBCommand) As Integer

        Try

            ' The connection is taken inside the Try, so a connection failure reaches the Catch
            ' below and is passed on as the DBConnectionException it already is.
            oraCommand.Connection = GetNewConnection()

            Execute = oraCommand.ExecuteNonQuery

        Catch ex As Exception
            ' A DBConnectionException is rethrown unchanged; any other error becomes a
            ' DBExecutionException holding the original DBCommand and definition, so callers see
            ' which statement failed.
            If TypeOf ex Is DBConnectionException Then
                Throw
            End If
            Throw New DBExecutionException(ex.Message, command, _DBDefinition, ex)
        Finally
            ' A connection that is not the transaction's connection is closed and disposed here.
            ' The transaction connection stays open for the following statements and is released
            ' only by DisposeTransConn. The command itself is disposed in every case.
            If oraCommand IsNot Nothing Then
                If oraCommand.Connection IsNot Nothing Then
                    If transConn Is Nothing OrElse oraCommand.Connection IsNot transConn.Connection Then
                        If oraCommand.Connection.State = ConnectionState.Open Then
                            oraCommand.Connection.Close()
                        End If
                        oraCommand.Connection.Dispose()
                    End If
                End If
                oraCommand.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Executes the passed in SQL select statement.
    ''' </summary>
    ''' <param name="sql">The SQL statement to be executed.</param>
    ''' <returns>The data table returned by the SQL statement.</returns>
    Friend Function GetTable(sql As String) As DataTable Implements IDBAdapter.GetTable

        ' No parameters are added, so the text reaches Oracle unchanged apart from the @ rewriting
        ' in GetOracleCommand.
        Dim command As New DBCommand
        command.CommandText = sql

        ' Return.
        Return GetTable(command)

    End Function

    ''' <summary>
    ''' Executes the passed in SQL select statement.
    ''' </summary>
    ''' <param name="command">The SQL select statement to be executed.</param>
    ''' <returns>The data table returned by the SQL statement.</returns>
    Friend Function GetTable(command As DBCommand) As DataTable Implements IDBAdapter.GetTable

        Dim oraCommand As OracleCommand = GetOracleCommand(command)

        Return GetTable(oraCommand, command)

    End Function

    ''' <summary>
    ''' Same connection and error handling as the private Execute, but the rows are loaded into a
    ''' DataTable through an OracleDataAdapter.
    ''' </summary>
    Private Function GetTable(oraCommand As OracleCommand, command As DBCommand) As DataTable
        Dim adapter As Oracle.ManagedDataAccess.Client.OracleDataAdapter = Nothing
        Dim table As New DataTable

        Try

            oraCommand.Connection = GetNewConnection()
            ' The command already has an open connection, so Fill uses it as it is and does not
            ' open or close one itself.
            adapter = New Oracle.ManagedDataAccess.Client.OracleDataAdapter(oraCommand)

            adapter.Fill(table)

            ' The return value is fixed before the Finally block runs; that block then applies the
            ' same connection rules as Execute and also disposes the data adapter.
            Return table

        Catch ex As Exception
            If TypeOf ex Is DBConnectionException Then
                Throw
            End If
            Throw New DBExecutionException(ex.Message, command, _DBDefinition, ex)
        Finally
            If oraCommand IsNot Nothing Then
                If oraCommand.Connection IsNot Nothing Then
                    If transConn Is Nothing OrElse
                        oraCommand.Connection IsNot transConn.Connection Then

                        If oraCommand.Connection.State = ConnectionState.Open Then
                            oraCommand.Connection.Close()
                        End If
                        oraCommand.Connection.Dispose()
                    End If
                End If
                oraCommand.Dispose()
            End If
            If adapter IsNot Nothing Then
                adapter.Dispose()
            End If
            If table IsNot Nothing Then
                table.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Determines if the specified table exists.
    ''' </summary>
    ''' <param name="tableName">The name of the table.</param>
    ''' <returns>True if the table exists, False if not.</returns>
    Function TableExists(tableName As String) As Boolean Implements IDBAdapter.TableExists

        ' USER_TABLES lists only tables owned by the connected user, and TABLE_NAME is compared
        ' exactly. A table created under a quoted mixed-case name matches only with the same case.
        ' A count of 1 gives True and anything else False.
        Dim command As New DBCommand
        Dim sql As String
        sql = "SELECT COUNT(*) AS NUM"
        sql &= ControlChars.NewLine & "FROM USER_TABLES"
        sql &= ControlChars.NewLine & "WHERE TABLE_NAME = @TABLE_NAME"

        command.CommandText = sql

        Dim DBParam As New Parameter
        DBParam.DataType = DataType.StringData
        DBParam.Name = "@TABLE_NAME"
        DBParam.Value = tableName
        command.Parameters.Add(DBParam)

        ' Execute and interrogate scalar.
        If CInt(GetTable(command).Rows(0)("NUM")) = 1 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Changes a table name.
    ''' </summary>
    ''' <param name="tableName">The current name of the table.</param>
    ''' <param name="newTableName">The new name of the table.</param>
    ''' <returns>True if the table is renamed, False is no change is made.</returns>
    Function RenameTable(tableName As String, newTableName As String) As Boolean Implements IDBAdapter.RenameTable

        ' NOT TO BE EXECUTED IF NEW TABLE NAME ALREADY EXISTS.
        If TableExists(newTableName) Then
            ' Renaming onto an existing name is skipped, and False reports that nothing changed.
            ' The source table is not checked, so a missing source surfaces as
            ' DBExecutionException from Execute.
            Return False
        End If

        Dim sql As String
        Dim Left As String = LeftQuote
        Dim Right As String = RightQuote

        ' Both names are double-quoted, so the rename keeps their exact case.
        sql = "ALTER TABLE " & Left & tableName & Right
        sql &= ControlChars.NewLine & "RENAME To " & Left & newTableName & Right

        Execute(sql)

        Return True

    End Function

    ''' <summary>
    ''' Drops without an existence check; a missing table makes Oracle reject the statement, which
    ''' Execute raises as DBExecutionException.
    ''' </summary>
    Sub DropTable(tableName As String) Implements IDBAdapter.DropTable

        Dim sql As String
        Dim Left As String = LeftQuote
        Dim Right As String = RightQuote

        sql = "DROP TABLE " & Left & tableName & Right
        Execute(sql)

    End Sub

#End Region

#Region "Column creation, alteration, deletion"

    ''' <summary>
    ''' Determines if the specified column exists.
    ''' </summary>
    ''' <param name="tableName">The name of the table.</param>
    ''' <param name="columnName">The name of the column.</param>
    ''' <returns>True if the column exists, False if not.</returns>
    Function ColumnExists(tableName As String, columnName As String) As Boolean Implements IDBAdapter.ColumnExists

        ' Counts matching rows in USER_TAB_COLUMNS for the user's own tables: 0 gives False, 1
        ' gives True, and any other count raises.
        Dim command As New DBCommand
        Dim DBParam As Parameter
        Dim sql As String
        sql = "SELECT"
        sql &= ControlChars.NewLine & "COUNT(*) AS NUM"
        sql &= ControlChars.NewLine & "FROM USER_TAB_COLUMNS C"
        sql &= ControlChars.NewLine & "WHERE C.TABLE_NAME = @TABLE_NAME"
        sql &= ControlChars.NewLine & "And C.COLUMN_NAME = @COLUMN_NAME"

        command.CommandText = sql

        DBParam = New Parameter
        DBParam.DataType = DataType.StringData
        DBParam.Name = "@TABLE_NAME"
        DBParam.Value = tableName
        command.Parameters.Add(DBParam)

        DBParam = New Parameter
        DBParam.DataType = DataType.StringData
        DBParam.Name = "@COLUMN_NAME"
        DBParam.Value = columnName
        command.Parameters.Add(DBParam)

        ' Execute and interrogate scalar.
        Select Case CInt(GetTable(command).Rows(0)("NUM"))
            Case 0
                Return False
            Case 1
                Return True
            Case Else
                Throw New DBExecutionException("Select returned more than 1 row.", command)
        End Select

    End Function

    ''' <summary>
    ''' Reads NULLABLE, which Oracle reports as Y or N. The column must exist, because zero rows
    ''' raise an exception. GetColumnType calls this only after ColumnExists has returned True.
    ''' </summary>
    Function ColumnIsNullable(columnData As ColumnData) As Boolean Implements IDBAdapter.ColumnIsNullable

        Dim command As New DBCommand
        Dim DBParam As Parameter
        Dim sql As String
        sql = "SELECT"
        sql &= ControlChars.NewLine & "NULLABLE"
        sql &= ControlChars.NewLine & "FROM USER_TAB_COLUMNS C"
        sql &= ControlChars.NewLine & "WHERE C.TABLE_NAME = @TABLE_NAME"
        sql &= ControlChars.NewLine & "And C.COLUMN_NAME = @COLUMN_NAME"

        command.CommandText = sql

        DBParam = New Parameter
        DBParam.DataType = DataType.StringData
        DBParam.Name = "@TABLE_NAME"
        DBParam.Value = columnData.TableName
        command.Parameters.Add(DBParam)

        DBParam = New Parameter
        DBParam.DataType = DataType.StringData
        DBParam.Name = "@COLUMN_NAME"
        DBParam.Value = columnData.DataField.ColumnName
        command.Parameters.Add(DBParam)

        Dim table As DataTable = GetTable(command)

        ' Execute and interrogate scalar.
        Select Case table.Rows.Count
            Case 0
                Throw New DBExecutionException("M4OracleDBAdapter.DBAdapter.ColumnIsNullable: Select returned no rows.", command)
            Case 1
                If table.Rows(0)("NULLABLE").ToString.ToUpper = "Y" Then
                    Return True
                Else
                    Return False
                End If
            Case Else
                Throw New DBExecutionException("M4OracleDBAdapter.DBAdapter.ColumnIsNullable: Select returned more than 1 row.", command)
        End Select

    End Function

    ''' <summary>
    ''' Renames the column from the DataField's CreatedColumnName to its ColumnName, both quoted so
    ''' their case is kept.
    ''' </summary>
    Sub RenameColumn(columnData As ColumnData) Implements IDBAdapter.RenameColumn

        Dim sql As String
        Dim Left As String = LeftQuote
        Dim Right As String = RightQuote

        sql = "ALTER TABLE " & Left & columnData.TableName & Right
        sql &= " RENAME COLUMN " & Left & columnData.DataField.CreatedColumnName & Right &
            " TO " & Left & columnData.DataField.ColumnName & Right

        Execute(sql)

    End Sub

    ''' <summary>
    ''' Compares the live column from GetColumnInformation with the definition and gathers every
    ''' mismatch instead of stopping at the first. The result is NotFound when the column is
    ''' missing, Passed when the list stays empty, and otherwise NotPassed with the messages joined
    ''' by CRLF. Example: DecimalData defined with Size 10 and Decimals 2 against a NUMBER(12,2)
    ''' column gives one message, Incorrect size. Defined size: 10 Current size: 12.
    ''' </summary>
    Function VerifyColumn(columnData As ColumnData) As TestResult Implements IDBAdapter.VerifyColumn

        Dim columnInfo As ColumnInfo = GetColumnInformation(columnData)
        Dim failureMessageParts As New List(Of String)
        Dim defaultValueMessage As String

        If columnInfo Is Nothing Then
            Return New TestResult(TestResultType.NotFound, "Column does Not exist.")
        End If

        Select Case columnData.DataField.DataType
            Case DataType.DateTimeData, DataType.DateData
                If columnInfo.DATA_TYPE <> "DATE" Then failureMessageParts.Add("Data type is not Date.")
            Case DataType.TimeData
                ' The expected text is the dictionary spelling of the type that GetColumnType
                ' creates for TimeData.
                If columnInfo.DATA_TYPE <> "INTERVAL DAY(0) TO SECOND(6)" Then failureMessageParts.Add("Data type is not intervals.")
            Case DataType.AutoIncrementData
                ' Autoincrement columns also need the sequence and trigger that
                ' CreateSequenceAndTrigger creates under the column's Identifier names; each
                ' missing one adds its own message.
                If Not columnInfo.SEQUENCE_EXISTS Then failureMessageParts.Add("No sequence found for column defined as AutoIncrementData.")
                If Not columnInfo.TRIGGER_EXISTS Then failureMessageParts.Add("No trigger found for column defined as AutoIncrementData.")
                If columnInfo.DATA_TYPE <> "NUMBER" Then failureMessageParts.Add("Data type is not number.")
            Case DataType.BooleanData
                If columnInfo.DATA_TYPE <> "NUMBER" Then failureMessageParts.Add("Data type is not number.")
                ' Precision 1 matches the NUMBER(1) from GetColumnType; a column type with no
                ' precision reads as 0 here and therefore fails.
                If columnInfo.DATA_PRECISION <> 1 Then
                    failureMessageParts.Add("Incorrect length of boolean field. Expected length: 1 Current length: " & _
                        columnInfo.DATA_PRECISION.ToString & ".")
                End If
            Case DataType.DecimalData
                If columnInfo.DATA_TYPE <> "NUMBER" Then
                    failureMessageParts.Add("Data type is not number.")
                Else
                    ' Size and decimals are compared only when the type is NUMBER, so a wrong type
                    ' yields one message instead of several follow-on ones.
                    Dim DecimalProperties As DecimalProperties = columnData.DataField.DataProperties
                    If columnInfo.DATA_PRECISION <> DecimalProperties.Size Then
                        failureMessageParts.Add("Incorrect size. Defined size: " & _
                            DecimalProperties.Size.ToString(M4App.CurrentCulture) & " Current size: " &
                            columnInfo.DATA_PRECISION.ToString(M4App.CurrentCulture))
                    End If
                    If columnInfo.DATA_SCALE <> DecimalProperties.Decimals Then
                        failureMessageParts.Add("Incorrect number of decimal places. Defined decimal places: " & _
                            DecimalProperties.Decimals.ToString(M4App.CurrentCulture) & " Current decimal places: " &
                            columnInfo.DATA_SCALE.ToString(M4App.CurrentCulture))
                    End If
                End If
            Case DataType.GUIDData
                If columnInfo.DATA_TYPE <> "RAW" Then
                    failureMessageParts.Add("Data type for guid is not raw.")
                Else
                    ' RAW length is counted in bytes, and 16 is the byte length of a Guid,
                    ' matching RAW(16) from GetColumnType.
                    If columnInfo.DATA_LENGTH <> 16 Then
                        failureMessageParts.Add("Incorrect length of guid column. Required length: 16 Current length: " & _
                            CStr(columnInfo.DATA_LENGTH))
                    End If
                End If
            Case DataType.IntegerData
                ' We need to check if data type is "NUMBER" here to be consistent with the old way of interacting with Oracle.
                Dim intProperties As IntegerProperties = columnData.DataField.DataProperties
                If columnInfo.DATA_TYPE <> "NUMBER" Then failureMessageParts.Add("Data type is not number.")
                If columnInfo.DATA_PRECISION <> intProperties.Size Then
                    failureMessageParts.Add("Incorrect size of integer field. Defined size: " & intProperties.Size.ToString(M4App.InvariantCulture) &
                        ". Current size: " & columnInfo.DATA_PRECISION.ToString & ".")
                End If
            Case DataType.StringData
                Dim stringProperties As StringProperties = columnData.DataField.DataProperties
                ' Uses the same threshold as GetColumnType. Up to MaxLengthVarChar the column must
                ' be NVARCHAR2 with CHAR_LENGTH equal to MaxLength; above it, it must be NCLOB,
                ' with no length check.
                If stringProperties.MaxLength <= MaxLengthVarChar Then
                    If columnInfo.DATA_TYPE <> "NVARCHAR2" Then
                        failureMessageParts.Add("Data type is not nvarchar2.")
                    Else
                        If columnInfo.CHAR_LENGTH <> stringProperties.MaxLength Then
                            failureMessageParts.Add("Incorrect length. Defined length: " & stringProperties.MaxLength &
                                " Current length: " & columnInfo.CHAR_LENGTH.ToString(M4App.InvariantCulture))
                        End If
                    End If
                Else
                    If columnInfo.DATA_TYPE <> "NCLOB" Then failureMessageParts.Add("Data type is not nclob.")
                End If
            Case DataType.ImagePathData
                If columnInfo.DATA_TYPE <> "NVARCHAR2" Then
                    failureMessageParts.Add("Data type is not nvarchar2.")
                Else
                    If columnInfo.CHAR_LENGTH <> columnData.DataField.DataProperties.Size Then
                        failureMessageParts.Add("Incorrect length. Defined length: " & columnData.DataField.DataProperties.Size &
                            " Current length: " & columnInfo.CHAR_LENGTH.ToString(M4App.InvariantCulture))
                    End If
                End If
            Case Else
                Throw New StandardException("Unexpected DataType: " & columnData.DataField.DataType.ToString)
        End Select

        ' Check default value.
        defaultValueMessage = GetDefaultValue(columnData)
        ' GetDefaultValue yields the same literal that GetColumnType writes after DEFAULT, and the
        ' stored default was trimmed in GetColumnInformation, so surrounding whitespace causes no
        ' mismatch. A field without a default expects the text NULL.
        If columnInfo.DATA_DEFAULT <> defaultValueMessage Then failureMessageParts.Add("Incorrect default value. Defined default: " &
            defaultValueMessage & " Current default: " & columnInfo.DATA_DEFAULT)

        ' Check nullable.
        If columnData.IsNullable Then
            ' Both directions are checked: a nullable definition needs a nullable column, and a
            ' non-nullable one needs NOT NULL.
            If Not columnInfo.IsNullable Then failureMessageParts.Add("Column not nullable.")
        Else
            If columnInfo.IsNullable Then failureMessageParts.Add("Column is nullable.")
        End If

        If failureMessageParts.Count = 0 Then
            Return New TestResult(TestResultType.Passed, "Column matches definition.")
        Else
            Return New TestResult(TestResultType.NotPassed, String.Join(vbCrLf, failureMessageParts))
        End If

    End Function

    ''' <summary>
    ''' Returns Nothing when the column is not found and a filled ColumnInfo for exactly one row;
    ''' more rows raise.
    ''' </summary>
    Private Function GetColumnInformation(columnData As ColumnData) As ColumnInfo

        Dim command As New DBCommand
        Dim DBParam As Parameter
        Dim sql As String
        Dim table As DataTable
        Dim columnInfo As New ColumnInfo
        Dim idSequenceName As String = columnData.Identifier(IdentifierType.Sequence)
        Dim idTriggerName As String = columnData.Identifier(IdentifierType.Trigger)

        sql = "SELECT"
        ' DATA_DEFAULT is a LONG column, which cannot be used in SQL expressions. Its text is
        ' therefore fetched by running a nested query through DBMS_XMLGEN.GETXMLTYPE and
        ' extracting the text node as an ordinary string. Columns without a default
        ' (DEFAULT_LENGTH null) skip this and return NULL.
        sql &= ControlChars.NewLine & "CASE WHEN DEFAULT_LENGTH IS NULL THEN NULL"
        sql &= ControlChars.NewLine & "ELSE"
        sql &= ControlChars.NewLine & "EXTRACTVALUE (DBMS_XMLGEN.GETXMLTYPE"
        sql &= ControlChars.NewLine & "( 'SELECT DATA_DEFAULT FROM USER_TAB_COLUMNS WHERE TABLE_NAME = ''' || C.TABLE_NAME || ''' AND " &
            "COLUMN_NAME = ''' || C.COLUMN_NAME || '''' ), '//text()' )"
        sql &= ControlChars.NewLine & "END AS DATA_DEFAULT,"
        sql &= ControlChars.NewLine & "C.DATA_TYPE,"
        sql &= ControlChars.NewLine & "C.NULLABLE,"
        sql &= ControlChars.NewLine & "C.CHAR_LENGTH,"
        sql &= ControlChars.NewLine & "C.DATA_LENGTH,"
        sql &= ControlChars.NewLine & "C.DATA_PRECISION,"
        sql &= ControlChars.NewLine & "C.DATA_SCALE"
        sql &= ControlChars.NewLine & "FROM USER_TAB_COLUMNS C"
        sql &= ControlChars.NewLine & "WHERE C.TABLE_NAME = @TABLE_NAME"
        sql &= ControlChars.NewLine & "And C.COLUMN_NAME = @COLUMN_NAME"

        command.CommandText = sql

        DBParam = New Parameter
        DBParam.DataType = DataType.StringData
        DBParam.Name = "@TABLE_NAME"
        DBParam.Value = columnData.TableName
        command.Parameters.Add(DBParam)

        DBParam = New Parameter
        DBParam.DataType = DataType.StringData
        DBParam.Name = "@COLUMN_NAME"
        DBParam.Value = columnData.DataField.ColumnName
        command.Parameters.Add(DBParam)

        table = GetTable(command)

        ' Interrogate scalar.
        Select Case table.Rows.Count
            Case 0
                Return Nothing
            Case 1
                Dim row As DataRow = table.Rows(0)
                ' Upper-casing with the invariant culture lets VerifyColumn compare against fixed
                ' upper-case type names.
                columnInfo.DATA_TYPE = row("DATA_TYPE").ToString.ToUpper(M4App.InvariantCulture)
                columnInfo.DATA_DEFAULT = row("DATA_DEFAULT").ToString.Trim
                If row("NULLABLE").ToString.ToUpper(M4App.InvariantCulture) = "Y" Then columnInfo.IsNullable = True
                ' Sequence and trigger existence are looked up for every column, each by its own
                ' query, although VerifyColumn uses them only for AutoIncrementData.
                columnInfo.SEQUENCE_EXISTS = SequenceExists(idSequenceName)
                columnInfo.TRIGGER_EXISTS = TriggerExists(idTriggerName)
                ' Dictionary lengths and precisions that are NULL for the column's type, such as
                ' DATA_PRECISION on a DATE or NCLOB column, are stored as 0, so the checks compare
                ' plain integers.
                If row("CHAR_LENGTH") Is DBNull.Value Then
                    columnInfo.CHAR_LENGTH = 0
                Else
                    columnInfo.CHAR_LENGTH = CType(row("CHAR_LENGTH"), Int32)
                End If
                If row("DATA_LENGTH") Is DBNull.Value Then
                    columnInfo.DATA_LENGTH = 0
                Else
                    columnInfo.DATA_LENGTH = CType(row("DATA_LENGTH"), Int32)
                End If
                If row("DATA_PRECISION") Is DBNull.Value Then
                    columnInfo.DATA_PRECISION = 0
                Else
                    columnInfo.DATA_PRECISION = CType(row("DATA_PRECISION"), Int32)
                End If
                If row("DATA_SCALE") Is DBNull.Value Then
                    columnInfo.DATA_SCALE = 0
                Else
                    columnInfo.DATA_SCALE = CType(row("DATA_SCALE"), Int32)
                End If
                Return columnInfo
            Case Else
                Throw New DBExecutionException("Select returned more than 1 row.", command)
        End Select

    End Function

    ''' <summary>
    ''' When the table does not exist yet, it is created with this column as its only column;
    ''' otherwise the column is added with ALTER TABLE ADD. For AutoIncrementData the sequence and
    ''' trigger are created afterwards, so the sequence start can be taken from the column's current
    ''' maximum.
    ''' </summary>
    Sub AddColumn(columnData As ColumnData) Implements IDBAdapter.AddColumn

        Dim Left As String = LeftQuote
        Dim Right As String = RightQuote
        Dim sql As String
        Dim columnType As String

        ' Computed before the table check. GetColumnType calls ColumnExists itself, and for a
        ' missing table the column counts as missing, so NULL or NOT NULL is always written here.
        columnType = GetColumnType(columnData)

        If TableExists(columnData.TableName) = False Then
            'USE THIS COMMAND IF LOOKING TO CREATE A NEW TABLE.
            sql = "CREATE TABLE " & Left & columnData.TableName & Right
            sql &= " (" & Left & columnData.DataField.ColumnName & Right & " " & columnType & ")"
            ' From here on columnType holds the whole statement rather than the type alone.
            columnType = sql
        Else
            'USE THIS COMMAND IF LOOKING TO ADD A NEW COLUMN.
            sql = "ALTER TABLE " & Left & columnData.TableName & Right & " ADD ("
            sql &= Left & columnData.DataField.ColumnName & Right & " " & columnType & ")"
            columnType = sql
        End If

        Execute(columnType)

        If columnData.DataField.DataType = DataType.AutoIncrementData Then
            CreateSequenceAndTrigger(columnData)
        End If

    End Sub

    ''' <summary>
    ''' Changes type, default and, when needed, nullability in a single MODIFY clause. Afterwards
    ''' the sequence and trigger are created for AutoIncrementData or dropped for any other type, so
    ''' moving a column away from autoincrement removes them. Both helpers skip objects that already
    ''' exist or are already gone.
    ''' </summary>
    Sub AlterColumn(columnData As ColumnData) Implements IDBAdapter.AlterColumn

        Dim Left As String = LeftQuote
        Dim Right As String = RightQuote
        Dim sql As String

        sql = GetColumnType(columnData)
        sql = "ALTER TABLE " & Left & columnData.TableName & Right & " MODIFY (" &
            Left & columnData.DataField.ColumnName & Right & " " & sql & ")"

        Execute(sql)

        If columnData.DataField.DataType = DataType.AutoIncrementData Then
            CreateSequenceAndTrigger(columnData)
        Else
            DropSequenceAndTrigger(columnData)
        End If

    End Sub

    ''' <summary>
    ''' The column's sequence and trigger are removed before the column itself is dropped.
    ''' </summary>
    Sub DropColumn(columnData As ColumnData) Implements IDBAdapter.DropColumn

        Dim Left As String = LeftQuote
        Dim Right As String = RightQuote
        Dim sql As String

        DropSequenceAndTrigger(columnData)

        sql = "ALTER TABLE " & Left & columnData.TableName & Right & " DROP COLUMN " &
            Left & columnData.DataField.ColumnName & Right

        Execute(sql)

    End Sub

    ''' <summary>
    ''' Builds the column definition as type, DEFAULT clause and optional NULL or NOT NULL. Example:
    ''' IntegerData with Size 10 and default 5, not nullable, on a new column gives NUMBER(10)
    ''' DEFAULT 5 NOT NULL.
    ''' </summary>
    Private Function GetColumnType(columnData As ColumnData) As String

        Dim sqlType As String
        Dim defaultValue As String

        Select Case columnData.DataField.DataType
            Case DataType.AutoIncrementData
                sqlType = "NUMBER(22)"
            Case DataType.BooleanData
                sqlType = "NUMBER(1)"
            Case DataType.DateTimeData, DataType.DateData
                sqlType = "DATE"
            Case DataType.DecimalData
                Dim decimalProperties As DecimalProperties = columnData.DataField.DataProperties
                ' The invariant culture keeps the digits free of group separators in the DDL, e.g.
                ' NUMBER(10,2).
                sqlType = "NUMBER(" & decimalProperties.Size.ToString(M4App.InvariantCulture) & "," & decimalProperties.Decimals.ToString(M4App.InvariantCulture) & ")"
            Case DataType.GUIDData
                sqlType = "RAW(16)"
            Case DataType.IntegerData
                Dim integerProperties As IntegerProperties = columnData.DataField.DataProperties
                sqlType = "NUMBER(" & integerProperties.Size.ToString(M4App.InvariantCulture) & ")"
            Case DataType.StringData
                Dim stringProperties As StringProperties = columnData.DataField.DataProperties
                ' The same threshold decides NVARCHAR2 versus NCLOB in VerifyColumn, so a created
                ' column passes that check.
                If stringProperties.MaxLength <= MaxLengthVarChar Then
                    sqlType = "NVARCHAR2(" & stringProperties.MaxLength.ToString(M4App.InvariantCulture) & ")"
                Else
                    sqlType = "NCLOB"
                End If
            Case DataType.TimeData
                sqlType = "INTERVAL DAY(0) TO SECOND(6)"
            Case DataType.ImagePathData
                sqlType = "NVARCHAR2(" & columnData.DataField.DataProperties.Size & ")"
            Case Else
                Throw New UnexpectedDataTypeException(columnData.DataField.DataType)
        End Select

        defaultValue = GetDefaultValue(columnData)
        ' GetDefaultValue returns non-empty text on every path, the text NULL when there is no
        ' default, so this clause is written each time, for example DEFAULT NULL.
        If defaultValue <> "" Then
            sqlType = sqlType & " DEFAULT " & defaultValue
        End If

        ' Nullability is restated only for a new column or when the current state differs, because
        ' Oracle rejects a MODIFY that sets a column to the NULL or NOT NULL state it already has.
        ' OrElse keeps ColumnIsNullable, which raises for a missing column, from running when the
        ' column does not exist.
        If Not ColumnExists(columnData.TableName, columnData.DataField.ColumnName) OrElse
            ColumnIsNullable(columnData) <> columnData.IsNullable Then
            If columnData.IsNullable Then
                sqlType &= " NULL"
            Else
                sqlType &= " NOT NULL"
            End If
        End If

        Return sqlType

    End Function

    ''' <summary>
    ''' Turns the field's default into an Oracle literal. Examples: Boolean True gives 1; a TimeSpan
    ''' of 01:30:00 gives interval '0 01:30:00' day(0) to second; the string it's gives N'it''s'. An
    ''' empty-string default counts as no default.
    ''' </summary>
    Private Function GetDefaultValue(columnData As ColumnData) As String

        If columnData.DataField.DefaultValue IsNot Nothing AndAlso
            columnData.DataField.DefaultValue.ToString <> "" Then

            Select Case columnData.DataField.DataType
                Case DataType.BooleanData
                    If DirectCast(columnData.DataField.DefaultValue, Boolean) Then
                        Return "1"
                    Else
                        Return "0"
                    End If
                Case DataType.IntegerData
                    ' Integers and decimals use the invariant culture, so the literal always has a
                    ' dot separator and no grouping.
                    Dim longValue As Long = Convert.ToInt64(columnData.DataField.DefaultValue)
                    Return longValue.ToString(M4App.InvariantCulture)
                Case DataType.DecimalData
                    Dim decValue As Decimal = CDec(columnData.DataField.DefaultValue)
                    Return decValue.ToString(M4App.InvariantCulture)
                Case DataType.DateTimeData, DataType.DateData
                    Dim dtValue As DateTime = CDate(columnData.DataField.DefaultValue)
                    ' The escaped slashes are written literally whatever the current culture's
                    ' date separator is. Only the date part is kept, so any time of day in the
                    ' default is dropped.
                    Return "TO_DATE('" & dtValue.ToString("yyyy\/MM\/dd") & "', 'YYYY/MM/DD')"
                Case DataType.TimeData
                    ' Only hours, minutes and seconds are written, so days and fractions of a
                    ' second in the parsed TimeSpan are dropped.
                    Dim t As TimeSpan = TimeSpan.Parse(columnData.DataField.DefaultValue.ToString)
                    Return "interval '0 " & t.ToString("hh\:mm\:ss") & "' day(0) to second"
                Case DataType.StringData, DataType.ImagePathData
                    ' Single quotes are doubled so the value stays one literal, and the N prefix
                    ' makes it a national-character literal for the NVARCHAR2 column.
                    Return "N'" & columnData.DataField.DefaultValue.ToString.Replace("'", "''") & "'"
                Case Else
                    Throw New UnexpectedDataTypeException("M4OracleAdapter.DBAdapter.GetDefaultValue: Unexpected " &
                                                          "data type for default value.", columnData.DataField.DataType)
            End Select

        Else
            ' Without an explicit default, date fields can default to the server date and Guid
            ' fields to a server-generated Guid, each chosen by a flag in its data properties.
            If columnData.DataField.DataType = DataType.DateData OrElse columnData.DataField.DataType = DataType.DateTimeData Then
                If CType(columnData.DataField.DataProperties, DateProperties).SystemDateIsDefaultValue Then
                    Return "SYSDATE"
                End If
            ElseIf columnData.DataField.DataType = DataType.GUIDData Then
                If CType(columnData.DataField.DataProperties, GuidProperties).NewGuidIsDefaultValue Then
                    Return "SYS_GUID()"
                End If
            End If
        End If

        Return "NULL"

    End Function

    ''' <summary>
    ''' Returns, without running it, the PL/SQL of a row trigger on the parent table. When any child
    ''' id column changes, it sets the id field to the M4ID of the matching foreign row. Each
    ''' IDColumns pair adds one equality to the lookup and one change test to the WHEN clause; with
    ''' two pairs the WHEN reads NEW.a &lt;&gt; OLD.a OR NEW.b &lt;&gt; OLD.b.
    ''' </summary>
    Function GetNonM4IDFieldTrigger(idDataField As IDDataField, triggerName As String, triggerType As TriggerType) As String Implements IDBAdapter.GetNonM4IDFieldTrigger

        ' The quote characters come from the parent node's adapter rather than from this instance.
        Dim Left As String = idDataField.ParentNode.DBAdapter.LeftQuote
        Dim Right As String = idDataField.ParentNode.DBAdapter.RightQuote

        ' Test if the parent record id has changed and set it.
        Dim fieldTriggerSql, triggerOperation As String
        Dim onExecute As New List(Of String)
        Dim whens As New List(Of String)

        ' Only insert and update triggers can be built; any other TriggerType raises before any
        ' SQL is assembled.
        Select Case triggerType
            Case TriggerType.Insert
                triggerOperation = "INSERT"
            Case TriggerType.Update
                triggerOperation = "UPDATE"
            Case Else
                Throw New ApplicationException("Exception in DBAdapter.GetNonM4IDFieldTrigger. Unexpected TriggerType: " & _
                    triggerType.ToString)
        End Select

        ' Get the parent id column name.
        For Each idColumnPair As IDColumns In idDataField.IDColumns
            ' The trigger body refers to the new row as :NEW, with a colon, while the WHEN clause
            ' uses NEW without one, as Oracle trigger syntax requires.
            onExecute.Add(idDataField.ForeignNode.QuotedTableName & "." & Left & idColumnPair.ParentIDColumn & Right & _
                " = :NEW." & Left & idColumnPair.ChildIDColumn & Right)
            whens.Add("NEW." & Left & idColumnPair.ChildIDColumn & Right & " <> OLD." & Left & idColumnPair.ChildIDColumn & Right)
        Next

        fieldTriggerSql = "CREATE TRIGGER " & triggerName
        fieldTriggerSql &= ControlChars.NewLine & "BEFORE " & triggerOperation
        fieldTriggerSql &= ControlChars.NewLine & "ON " & idDataField.ParentNode.QuotedTableName
        fieldTriggerSql &= ControlChars.NewLine & "FOR EACH ROW"
        fieldTriggerSql &= ControlChars.NewLine & "WHEN (" & String.Join(ControlChars.NewLine & "OR ", whens) & ")"
        fieldTriggerSql &= ControlChars.NewLine & "DECLARE"
        fieldTriggerSql &= ControlChars.NewLine & "parentm4id RAW(16);"
        fieldTriggerSql &= ControlChars.NewLine & "BEGIN"
        fieldTriggerSql &= ControlChars.NewLine & "BEGIN"

        fieldTriggerSql &= ControlChars.NewLine & "SELECT " & idDataField.ForeignNode.QuotedTableName & "." & Left & _
            "M4ID" & Right & " INTO parentm4id FROM " & idDataField.ForeignNode.QuotedTableName
        fieldTriggerSql &= ControlChars.NewLine & "WHERE " & String.Join(ControlChars.NewLine & "AND ", onExecute) & ";"
        fieldTriggerSql &= ControlChars.NewLine & "EXCEPTION"
        ' A lookup that finds no foreign row raises NO_DATA_FOUND in PL/SQL; the handler turns
        ' that into a NULL id instead of failing the insert or update.
        fieldTriggerSql &= ControlChars.NewLine & "WHEN NO_DATA_FOUND THEN"
        ' Set the id to nothing.
        fieldTriggerSql &= ControlChars.NewLine & "parentm4id := NULL;"
        fieldTriggerSql &= ControlChars.NewLine & "END;"

        fieldTriggerSql &= ControlChars.NewLine & ":NEW." & idDataField.QuotedColumnName & " := parentm4id;"

        fieldTriggerSql &= ControlChars.NewLine & "END;"

        Return fieldTriggerSql

    End Function

    ''' <summary>
    ''' Returns an UPDATE that back-fills the id field only where it is still NULL, using a
    ''' correlated subquery on the foreign table with one equality per IDColumns pair. Rows without
    ''' a match stay NULL, and a subquery that finds more than one row makes Oracle raise an error.
    ''' </summary>
    Function GetNonM4IDFieldUpdate(idDataField As IDDataField) As String Implements IDBAdapter.GetNonM4IDFieldUpdate

        Dim Left As String = idDataField.ParentNode.DBAdapter.LeftQuote
        Dim Right As String = idDataField.ParentNode.DBAdapter.RightQuote

        Dim fieldUpdateSql As String
        Dim onExecute As New List(Of String)

        ' Get the parent id column name.
        For Each IDColumnPair As IDColumns In idDataField.IDColumns
            onExecute.Add(idDataField.ForeignNode.QuotedTableName & "." & Left & IDColumnPair.ParentIDColumn & Right & _
                " = " & idDataField.ParentNode.QuotedTableName & "." & Left & IDColumnPair.ChildIDColumn & Right)
        Next

        fieldUpdateSql = "UPDATE " & idDataField.ParentNode.QuotedTableName
        fieldUpdateSql &= ControlChars.NewLine & "SET " & idDataField.QuotedFullColumnName & " ="
        fieldUpdateSql &= ControlChars.NewLine & "(SELECT"
        fieldUpdateSql &= ControlChars.NewLine & idDataField.ForeignNode.QuotedTableName & "." & Left & "M4ID" & Right
        fieldUpdateSql &= ControlChars.NewLine & "FROM " & idDataField.ForeignNode.QuotedTableName
        fieldUpdateSql &= ControlChars.NewLine & "WHERE " & String.Join(ControlChars.NewLine & "And ", onExecute) & ")"
        fieldUpdateSql &= ControlChars.NewLine & "WHERE " & idDataField.QuotedFullColumnName & " Is NULL"

        Return fieldUpdateSql

    End Function

    Function TriggerExists(tabelName As String, triggerName As String) As Boolean Implements IDBAdapter.TriggerExists

        ' NOTE: DOES NOT CONSIDER TABLE NAME!
        Return TriggerExists(triggerName)

    End Function

    Sub DropTrigger(tabelName As String, triggerName As String) Implements IDBAdapter.DropTrigger


        ' NOTE: DOES NOT CONSIDER TABLE NAME.
        DropTrigger(triggerName)

    End Sub

    ''' <summary>
    ''' Each object is created only when absent, so repeated calls, as from AlterColumn, do not
    ''' create duplicates.
    ''' </summary>
    Private Sub CreateSequenceAndTrigger(columnData As ColumnData)

        Dim sql As String
        Dim Left As String = LeftQuote
        Dim Right As String = RightQuote
        Dim idSequenceName As String = columnData.Identifier(IdentifierType.Sequence)

        If SequenceExists(idSequenceName) = False Then
            ' The sequence starts above the column's current maximum, so values already stored are
            ' not issued again.
            Dim startValue As Long = GetStartValue(columnData)
            sql = "CREATE SEQUENCE " & Left & idSequenceName & Right
            sql = sql & ControlChars.NewLine & "START WITH " & startValue.ToString(M4App.InvariantCulture)
            Execute(sql)
        End If

        Dim idTriggerName As String = columnData.Identifier(IdentifierType.Trigger)

        If TriggerExists(idTriggerName) = False Then
            sql = "CREATE TRIGGER " & Left & idTriggerName & Right
            sql = sql & ControlChars.NewLine & "BEFORE INSERT On " & columnData.QuotedTableName
            sql = sql & ControlChars.NewLine & "For Each ROW"
            sql = sql & ControlChars.NewLine & "BEGIN"
            sql = sql & ControlChars.NewLine & "<<COLUMN_SEQUENCES>>"
            sql = sql & ControlChars.NewLine & "BEGIN"
            ' The trigger fills the column from the sequence only when the insert leaves it NULL;
            ' an explicit value is kept as given.
            sql = sql & ControlChars.NewLine & "If INSERTING And :New." & columnData.DataField.QuotedColumnName & " Is NULL THEN"
            sql = sql & ControlChars.NewLine & "SELECT " & Left & idSequenceName & Right & ".NEXTVAL INTO :New." & columnData.DataField.QuotedColumnName & " FROM DUAL;"
            sql = sql & ControlChars.NewLine & "END IF;"
            sql = sql & ControlChars.NewLine & "End COLUMN_SEQUENCES;"
            sql = sql & ControlChars.NewLine & "END;"
            Execute(sql)
        End If

    End Sub

    ''' <summary>
    ''' Gets the new start value for the column if the column is of type autoincrement.
    ''' This value becomes the designated start value for the autoincrement trigger.
    ''' </summary>
    ''' <param name="columnData">The column data value.</param>
    Private Function GetStartValue(columnData As ColumnData) As Long

        ' Reads the column's current maximum with a plain query; the table and column names come
        ' pre-quoted from ColumnData.
        Dim table As DataTable
        Dim sql As String

        sql = "SELECT"
        sql = sql & ControlChars.NewLine & "MAX(" & columnData.DataField.QuotedColumnName & ") AS NUM"
        sql = sql & ControlChars.NewLine & "FROM " & columnData.QuotedTableName

        table = GetTable(sql)
        ' Get guaranteed unique value.
        If table.Rows(0)("NUM") Is DBNull.Value Then
            Return 1
        Else
            Return Convert.ToInt64(table.Rows(0)("NUM")) + 1
        End If

    End Function

    ''' <summary>
    ''' Both helpers check existence first, so a column with neither object is left untouched.
    ''' </summary>
    Private Sub DropSequenceAndTrigger(columnData As ColumnData)

        DropTrigger(columnData.Identifier(IdentifierType.Trigger))
        DropSequence(columnData.Identifier(IdentifierType.Sequence))

    End Sub

    Private Sub DropSequence(keyName As String)

        Dim sql As String
        Dim Left As String = LeftQuote
        Dim Right As String = RightQuote

        If SequenceExists(keyName) Then
            sql = "DROP SEQUENCE " & Left & keyName & Right
            Execute(sql)
        End If

    End Sub

    Private Sub DropTrigger(keyName As String)

        Dim sql As String
        Dim Left As String = LeftQuote
        Dim Right As String = RightQuote

        If TriggerExists(keyName) Then
            sql = "DROP TRIGGER " & Left & keyName & Right
            Execute(sql)
        End If

    End Sub

    ''' <summary>
    ''' Returns True if the trigger exists.
    ''' </summary>
    Private Function TriggerExists(triggerName As String) As Boolean

        Dim sql As String
        Dim DBParam As Parameter

        sql = "Select COUNT(*) As NUM" &
        ControlChars.NewLine & "FROM USER_TRIGGERS" &
        ControlChars.NewLine & "WHERE TRIGGER_NAME = @TRIGGER_NAME"

        Dim command As New DBCommand(sql)

        DBParam = New Parameter
        DBParam.Name = "@TRIGGER_NAME"
        DBParam.Value = triggerName
        command.Parameters.Add(DBParam)

        If CInt(GetTable(command).Rows(0)("NUM")) = 1 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns True if the sequence exists.
    ''' </summary>
    Private Function SequenceExists(sequenceName As String) As Boolean

        Dim sql As String
        Dim DBParam As Parameter

        sql = "Select COUNT(*) As NUM" &
        ControlChars.NewLine & "FROM USER_SEQUENCES" &
        ControlChars.NewLine & "WHERE SEQUENCE_NAME = @SEQUENCE_NAME"

        Dim command As New DBCommand(sql)

        DBParam = New Parameter
        DBParam.Name = "@SEQUENCE_NAME"
        DBParam.Value = sequenceName
        command.Parameters.Add(DBParam)

        If CInt(GetTable(command).Rows(0)("NUM")) = 1 Then
            Return True
        Else
            Return False
        End If

    End Function


#End Region

#Region "Column index creation, verification, deletion"

    ''' <summary>
    ''' Strings longer than MaxLengthVarChar become NCLOB, which Oracle cannot hold in an ordinary
    ''' index, so the NVARCHAR2 limit is reported as the indexable size.
    ''' </summary>
    Public ReadOnly Property MaxStringSizeForIndex As Integer
        Get
            Return MaxLengthVarChar
        End Get
    End Property

    ''' <summary>
    ''' Matches by index name, owning schema and table. The schema name is upper-cased the same way
    ''' AlterSession sets it, and any count above 0 gives True.
    ''' </summary>
    Private Function ColumnIndexExists(indexName As String, tableName As String,
    columnName As String) As Boolean

        Dim command As New DBCommand
        Dim DBParam As Parameter
        Dim sql As String

        sql = "SELECT COUNT(*) AS NUM" &
        ControlChars.NewLine & "FROM USER_INDEXES" &
        ControlChars.NewLine & "WHERE INDEX_NAME = @INDEX_NAME" &
        ControlChars.NewLine & "And TABLE_OWNER = @TABLE_SCHEMA" &
        ControlChars.NewLine & "And TABLE_NAME = @TABLE_NAME"

        command.CommandText = sql

        DBParam = New Parameter
        DBParam.DataType = DataType.StringData
        DBParam.Name = "@INDEX_NAME"
        DBParam.Value = indexName
        command.Parameters.Add(DBParam)

        DBParam = New Parameter
        DBParam.DataType = DataType.StringData
        DBParam.Name = "@TABLE_SCHEMA"
        DBParam.Value = _DBDefinition.SchemaName.ToUpper(M4App.InvariantCulture)
        command.Parameters.Add(DBParam)

        DBParam = New Parameter
        DBParam.DataType = DataType.StringData
        DBParam.Name = "@TABLE_NAME"
        DBParam.Value = tableName
        command.Parameters.Add(DBParam)

        If CInt(GetTable(command).Rows(0)("NUM")) = 0 Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Unique and PrimaryKey index types both expect UNIQUENESS = UNIQUE; only NotUnique expects
    ''' NONUNIQUE. No row gives NotFound, and more than one raises.
    ''' </summary>
    Function VerifyColumnIndex(columnData As ColumnData) As TestResult Implements IDBAdapter.VerifyColumnIndex

        Dim command As New DBCommand
        Dim DBParam As Parameter
        Dim sql As String
        Dim table As DataTable

        sql = "SELECT"
        sql &= ControlChars.NewLine & "UNIQUENESS"
        sql &= ControlChars.NewLine & "FROM USER_INDEXES"
        sql &= ControlChars.NewLine & "WHERE INDEX_NAME = @INDEX_NAME"
        sql &= ControlChars.NewLine & "And TABLE_OWNER = @TABLE_SCHEMA"
        sql &= ControlChars.NewLine & "And TABLE_NAME = @TABLE_NAME"

        command.CommandText = sql

        DBParam = New Parameter
        DBParam.DataType = DataType.StringData
        DBParam.Name = "@INDEX_NAME"
        DBParam.Value = columnData.IndexName
        command.Parameters.Add(DBParam)

        DBParam = New Parameter
        DBParam.DataType = DataType.StringData
        DBParam.Name = "@TABLE_SCHEMA"
        DBParam.Value = _DBDefinition.SchemaName.ToUpper(M4App.InvariantCulture)
        command.Parameters.Add(DBParam)

        DBParam = New Parameter
        DBParam.DataType = DataType.StringData
        DBParam.Name = "@TABLE_NAME"
        DBParam.Value = columnData.TableName
        command.Parameters.Add(DBParam)

        table = GetTable(command)

        Select Case table.Rows.Count
            Case 0
                Return New TestResult(TestResultType.NotFound, "Index does Not exist.")
            Case 1
                If columnData.IndexType = IndexType.NotUnique Then
                    If table.Rows(0)("UNIQUENESS").ToString = "NONUNIQUE" Then
                        Return New TestResult(TestResultType.Passed, "Valid index found.")
                    Else
                        Return New TestResult(TestResultType.NotPassed, "Invalid index found. Created index Is unique.")
                    End If
                Else
                    If table.Rows(0)("UNIQUENESS").ToString = "UNIQUE" Then
                        Return New TestResult(TestResultType.Passed, "Valid index found.")
                    Else
                        Return New TestResult(TestResultType.NotPassed, "Invalid index found. Created index Is Not unique.")
                    End If
                End If
            Case Else
                Throw New DBExecutionException("VerifyColumnIndex: select returned more than 1 row.", command)
        End Select

    End Function

    ''' <summary>
    ''' A primary key is added as a table constraint, for which Oracle creates or uses an index.
    ''' Unique and NotUnique become plain indexes named IndexName on the single column.
    ''' </summary>
    Sub AddColumnIndex(columnData As ColumnData) Implements IDBAdapter.AddColumnIndex

        Dim sql As String
        Dim Left As String = LeftQuote
        Dim Right As String = RightQuote

        Select Case columnData.IndexType
            Case IndexType.PrimaryKey
                sql = "ALTER TABLE " & Left & columnData.TableName & Right
                sql &= ControlChars.NewLine & "ADD CONSTRAINT " & Left & columnData.IndexName & Right & " PRIMARY KEY (" & Left & columnData.DataField.ColumnName & Right & ") ENABLE"
            Case IndexType.Unique
                sql = "CREATE UNIQUE INDEX " & Left & columnData.IndexName & Right & " ON " & Left & columnData.TableName & Right & " (" & Left & columnData.DataField.ColumnName & Right & ")"
            Case IndexType.NotUnique
                sql = "CREATE INDEX " & Left & columnData.IndexName & Right & " ON " & Left & columnData.TableName & Right & " (" & Left & columnData.DataField.ColumnName & Right & ")"
            Case Else
                Throw New StandardException("Unexpected index type: " & columnData.IndexType.ToString)
        End Select

        Execute(sql)

    End Sub

    ''' <summary>
    ''' Primary keys are removed through their constraint and other indexes with DROP INDEX,
    ''' matching how AddColumnIndex created them.
    ''' </summary>
    Sub DropColumnIndex(columnData As ColumnData) Implements IDBAdapter.DropColumnIndex

        Select Case columnData.IndexType
            Case IndexType.PrimaryKey
                DropPrimaryKey(columnData.IndexName, columnData.TableName)
            Case Else
                DropColumnIndex(columnData.IndexName)
        End Select

    End Sub

    Private Sub DropColumnIndex(indexName As String)

        Dim sql As String
        Dim Left As String = LeftQuote
        Dim Right As String = RightQuote

        sql = "DROP INDEX " & Left & indexName & Right
        Execute(sql)

    End Sub

    ''' <summary>
    ''' Used to drop a column primary key.
    ''' </summary>
    Private Sub DropPrimaryKey(indexName As String, tableName As String)

        Dim sql As String
        Dim Left As String = LeftQuote
        Dim Right As String = RightQuote

        sql = "ALTER TABLE " & Left & tableName & Right
        sql &= ControlChars.NewLine & "DROP CONSTRAINT" & Left & indexName & Right
        Execute(sql)

    End Sub

#End Region

#Region "Foreign key verification, creation, deletion"

    ''' <summary>
    ''' Oracle has no ON UPDATE rule, so an update rule of Cascade is represented by a deferrable
    ''' constraint, as AddForeignKey creates it, and Restricted expects a non-deferrable one. Rules
    ''' other than Restricted and Cascade add no check. Example: delete rule Cascade against a
    ''' constraint with DELETE_RULE NO ACTION gives Incorrect delete rule: NO ACTION.
    ''' </summary>
    Function VerifyForeignKey(idColumnData As IDColumnData) As TestResult Implements IDBAdapter.VerifyForeignKey

        Dim foreignKeyInfo As ForeignKeyInfo = GetForeignKeyInfo(idColumnData.Identifier(IdentifierType.ForeignKey))
        Dim failureMessageParts As New List(Of String)

        If foreignKeyInfo Is Nothing Then
            Return New TestResult(TestResultType.NotFound, "ForeignKey does not exist.")
        End If

        ' Can not update foreign key in an oracle database.
        Select Case idColumnData.IDDataField.ForeignKeyUpdateRule
            Case ForeignKey.Restricted
                If foreignKeyInfo.DEFERRABLE = "DEFERRABLE" Then failureMessageParts.Add("Incorrect update rule: " & foreignKeyInfo.DEFERRABLE)
            Case ForeignKey.Cascade
                If foreignKeyInfo.DEFERRABLE <> "DEFERRABLE" Then failureMessageParts.Add("Incorrect update rule: " & foreignKeyInfo.DEFERRABLE)
        End Select

        Select Case idColumnData.IDDataField.ForeignKeyDeleteRule
            Case ForeignKey.Restricted
                If foreignKeyInfo.DELETE_RULE = "CASCADE" Then failureMessageParts.Add("Incorrect delete rule: " & foreignKeyInfo.DELETE_RULE)
            Case ForeignKey.Cascade
                If foreignKeyInfo.DELETE_RULE <> "CASCADE" Then failureMessageParts.Add("Incorrect delete rule: " & foreignKeyInfo.DELETE_RULE)
        End Select

        If failureMessageParts.Count = 0 Then
            Return New TestResult(TestResultType.Passed, "Foreign key matches definition.")
        Else
            Return New TestResult(TestResultType.NotPassed, String.Join(vbCrLf, failureMessageParts))
        End If

    End Function

    ''' <summary>
    ''' An empty key name returns Nothing without a query, which VerifyForeignKey reports as
    ''' NotFound and DropM4IdentifierObjects treats as no key.
    ''' </summary>
    Private Function GetForeignKeyInfo(keyName As String) As ForeignKeyInfo

        Dim command As New DBCommand
        Dim DBParam As Parameter
        Dim sql As String
        Dim table As DataTable
        Dim foreignKeyInfo As New ForeignKeyInfo

        If keyName = "" Then
            Return Nothing
        End If

        sql = "SELECT"
        sql &= ControlChars.NewLine & "DEFERRABLE,"
        sql &= ControlChars.NewLine & "DELETE_RULE"
        sql &= ControlChars.NewLine & "FROM USER_CONSTRAINTS"
        sql &= ControlChars.NewLine & "WHERE CONSTRAINT_NAME = @CONSTRAINT_NAME"
        sql &= ControlChars.NewLine & "AND OWNER = @TABLE_SCHEMA"

        command.CommandText = sql

        DBParam = New Parameter
        DBParam.DataType = DataType.StringData
        DBParam.Name = "@CONSTRAINT_NAME"
        DBParam.Value = keyName
        command.Parameters.Add(DBParam)

        DBParam = New Parameter
        DBParam.DataType = DataType.StringData
        DBParam.Name = "@TABLE_SCHEMA"
        DBParam.Value = _DBDefinition.SchemaName.ToUpper(M4App.InvariantCulture)
        command.Parameters.Add(DBParam)

        table = GetTable(command)

        ' Interrogate scalar.
        Select Case table.Rows.Count
            Case 0
                Return Nothing
            Case 1
                Dim row As DataRow = table.Rows(0)
                ' Both values are upper-cased so the comparisons in VerifyForeignKey against
                ' DEFERRABLE and CASCADE work whatever case the driver returns.
                foreignKeyInfo.DEFERRABLE = row("DEFERRABLE").ToString.ToUpper(M4App.InvariantCulture)
                foreignKeyInfo.DELETE_RULE = row("DELETE_RULE").ToString.ToUpper(M4App.InvariantCulture)
                Return foreignKeyInfo
            Case Else
                Throw New DBExecutionException("GetForeignKeyInfo: SELECT returned more than 1 row.", command)
        End Select

    End Function

    ''' <summary>
    ''' Adds a foreign key for the specified foreign key.
    ''' </summary>
    Sub AddForeignKey(idColumnData As IDColumnData) Implements IDBAdapter.AddForeignKey

        Dim sql As String
        Dim Left As String = LeftQuote
        Dim Right As String = RightQuote
        Dim DBCommand As DBCommand

        ' When both rules are None, no constraint is created at all.
        If idColumnData.IDDataField.ForeignKeyDeleteRule = ForeignKey.None AndAlso
            idColumnData.IDDataField.ForeignKeyUpdateRule = ForeignKey.None Then
            Exit Sub
        End If

        sql = "ALTER TABLE " & Left & idColumnData.TableName & Right
        sql &= ControlChars.NewLine & "ADD CONSTRAINT " & Left & idColumnData.Identifier(IdentifierType.ForeignKey) & Right
        sql &= ControlChars.NewLine & "FOREIGN KEY (" & Left & idColumnData.DataField.ColumnName & Right & ")"
        sql &= ControlChars.NewLine & "REFERENCES " & Left & idColumnData.ForeignTableName & Right &
            " (" & Left & idColumnData.ForeignColumnName & Right & ")"
        ' Only Cascade adds clauses. Otherwise Oracle's default applies, which refuses to delete
        ' referenced rows. A deferred constraint is checked at commit rather than per statement.
        Select Case idColumnData.IDDataField.ForeignKeyDeleteRule
            Case ForeignKey.Cascade
                sql &= ControlChars.NewLine & "ON DELETE CASCADE"
        End Select
        Select Case idColumnData.IDDataField.ForeignKeyUpdateRule
            Case ForeignKey.Cascade
                sql &= ControlChars.NewLine & "DEFERRABLE INITIALLY DEFERRED"
        End Select
        sql &= ControlChars.NewLine & "ENABLE"

        ' Execute.
        DBCommand = New DBCommand(sql)
        Execute(DBCommand)

    End Sub

    ''' <summary>
    ''' Drops a foreign key for the specified foreign key.
    ''' </summary>
    Sub DropForeignKey(idColumnData As IDColumnData) Implements IDBAdapter.DropForeignKey

        Dim sql As String
        Dim Left As String = LeftQuote
        Dim Right As String = RightQuote
        Dim DBCommand As DBCommand

        ' Drops without an existence check; DropM4IdentifierObjects checks with GetForeignKeyInfo
        ' before calling this.
        sql = "ALTER TABLE " & Left & idColumnData.TableName & Right
        sql &= ControlChars.NewLine & "DROP CONSTRAINT " & Left & idColumnData.Identifier(IdentifierType.ForeignKey) & Right

        ' Execute.
        DBCommand = New DBCommand(sql)
        Execute(DBCommand)

    End Sub

#End Region

#Region "Identifier column definitions and deletion for identifier editor"

    ''' <summary>
    ''' An empty key name gives False without a query; otherwise the constraint must match name,
    ''' table and the upper-cased schema.
    ''' </summary>
    Private Function ConstraintExists(keyName As String, tableName As String) As Boolean

        Dim command As New DBCommand
        Dim sql As String

        If keyName = "" Then
            Return False
        Else
            sql = "SELECT COUNT(*) AS NUM"
            sql &= ControlChars.NewLine & "FROM USER_CONSTRAINTS"
            sql &= ControlChars.NewLine & "WHERE CONSTRAINT_NAME = @CONSTRAINT_NAME"
            sql &= ControlChars.NewLine & "AND TABLE_NAME = @TABLE_NAME"
            sql &= ControlChars.NewLine & "AND OWNER = @TABLE_SCHEMA"
            command.CommandText = sql
            Dim DBParam As Parameter
            DBParam = New Parameter
            DBParam.DataType = DataType.StringData
            DBParam.Name = "@CONSTRAINT_NAME"
            DBParam.Value = keyName
            command.Parameters.Add(DBParam)
            DBParam = New Parameter
            DBParam.DataType = DataType.StringData
            DBParam.Name = "@TABLE_NAME"
            DBParam.Value = tableName
            command.Parameters.Add(DBParam)
            DBParam = New Parameter
            DBParam.DataType = DataType.StringData
            DBParam.Name = "@TABLE_SCHEMA"
            DBParam.Value = _DBDefinition.SchemaName.ToUpper(M4App.InvariantCulture)
            command.Parameters.Add(DBParam)
            If CInt(GetTable(command).Rows(0)("NUM")) = 0 Then
                Return False
            Else
                Return True
            End If
        End If

    End Function

    ''' <summary>
    ''' The foreign key is removed first; the cast then selects the ColumnData overload, which
    ''' removes the trigger, sequence, primary key and index.
    ''' </summary>
    Sub DropM4IdentifierObjects(idColumnData As IDColumnData) Implements IDBAdapter.DropM4IdentifierObjects

        ' Drop the foreign key id field if it exists.
        If GetForeignKeyInfo(idColumnData.Identifier(IdentifierType.ForeignKey)) IsNot Nothing Then
            DropForeignKey(idColumnData)
        End If

        DropM4IdentifierObjects(CType(idColumnData, ColumnData))
    End Sub

    ''' <summary>
    ''' Every object is checked before it is dropped, so a column that has only some of them is
    ''' handled without errors from missing objects.
    ''' </summary>
    Public Sub DropM4IdentifierObjects(columnData As ColumnData) Implements IDBAdapter.DropM4IdentifierObjects

        ' Drop the column m4id trigger if it exists.
        If TriggerExists(columnData.Identifier(IdentifierType.Trigger)) Then
            DropTrigger(columnData.Identifier(IdentifierType.Trigger))
        End If

        ' Drop the column m4id sequence if it exists.
        If SequenceExists(columnData.Identifier(IdentifierType.Sequence)) Then
            DropSequence(columnData.Identifier(IdentifierType.Sequence))
        End If

        ' Drop the column m4id primary key if it exists.
        If ConstraintExists(columnData.Identifier(IdentifierType.PrimaryKey), columnData.TableName) Then
            DropPrimaryKey(columnData.Identifier(IdentifierType.PrimaryKey), columnData.TableName)
        End If

        ' Drop the column m4id index if it exists.
        If ColumnIndexExists(columnData.Identifier(IdentifierType.Index), columnData.TableName, columnData.DataField.ColumnName) Then
            DropColumnIndex(columnData.Identifier(IdentifierType.Index))
        End If

    End Sub

#End Region

#Region "Static functions"

    ''' <summary>
    ''' Accepts the raw bytes read from a RAW(16) column, a Guid, or anything whose text Guid.Parse
    ''' accepts. A byte array must be exactly 16 bytes, and Nothing fails on ToString.
    ''' </summary>
    Function ConvertToGuid(value As Object) As Guid Implements IDBAdapter.ConvertToGuid

        If TypeOf value Is Byte() Then
            Return New Guid(CType(value, Byte()))
        ElseIf TypeOf value Is Guid Then
            Return CType(value, Guid)
        Else
            Return Guid.Parse(value.ToString)
        End If

    End Function

    Function ConvertToString(value As Guid) As String Implements IDBAdapter.ConvertToString

        ' Gives 32 upper-case hex digits in ToByteArray order, the byte order stored in RAW
        ' columns. This differs from Guid.ToString in the first three groups, whose bytes
        ' ToByteArray reverses.
        Return BitConverter.ToString(value.ToByteArray).Replace("-", "")

    End Function

    ''' <summary>
    ''' Any exception, such as a byte array that is not 16 bytes or a Nothing value, yields False.
    ''' On the string path the result of Guid.TryParse is returned directly.
    ''' </summary>
    Function TryConvertToGuid(value As Object, ByRef guidValue As Guid) As Boolean Implements IDBAdapter.TryConvertToGuid

        Try
            If TypeOf value Is Byte() Then
                guidValue = New Guid(CType(value, Byte()))
            ElseIf TypeOf value Is Guid Then
                guidValue = CType(value, Guid)
            Else
                Return Guid.TryParse(value.ToString, guidValue)
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

#End Region

    ''' <summary>
    ''' First opens and disposes a connection of its own, so a failure to connect is reported apart
    ''' from a failing query. Then a count query runs through Execute, which outside a transaction
    ''' also applies the schema setting from GetNewConnection.
    ''' </summary>
    Friend Function Test() As TestResult Implements IDBAdapter.Test

        'note, this test does not confirm that the specific database exists or that any user really has access to it.

        Dim dbConnection As OracleConnection = Nothing
        Dim sql As String

        Try
            dbConnection = New OracleConnection(connectionString)
            dbConnection.Open()
        Catch ex As Exception
            ' Returning from the Catch ends the test early; the Finally block still disposes the
            ' connection.
            Return New TestResult(TestResultType.NotPassed, "Open connection failed.", "Exception message: " & ex.Message)
        Finally
            If dbConnection IsNot Nothing Then
                dbConnection.Dispose()
            End If
        End Try

        Try
            dbConnection = New OracleConnection(connectionString)
            sql = "SELECT COUNT(*) FROM USER_TABLES"
            ' Running the SELECT through Execute only shows that the server accepts the query; its
            ' rows are not read.
            Execute(sql)
            Return New TestResult(TestResultType.Passed, "Connection test passed.",
                "Open connection and Select successfully completed.")
        Catch ex As Exception
            Return New TestResult(TestResultType.NotPassed, "Select failed.",
                "Open connection successfully completed." & vbNewLine &
                "Exception message: " & ex.Message)
        Finally
            If dbConnection IsNot Nothing Then
                dbConnection.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Local time plus a cached offset to the server clock, with the server asked only once.
    ''' </summary>
    Public ReadOnly Property ServerTime As Date Implements IDBAdapter.ServerTime
        Get

            'Query server only if a new query is required
            If _serverTimeDiff Is Nothing Then

                Const sql As String = "SELECT SYSDATE FROM DUAL"
                Dim serverDate As Date = CDate(GetTable(sql).Rows(0)(0))
                ' The offset is shared by all instances and never refreshed. Example: server
                ' 10:00:05 while local time reads 10:00:00 gives +5 seconds, so a later local
                ' 12:00:00 returns 12:00:05.
                _serverTimeDiff = serverDate - Now 'cache the time offset
            End If

            Return Now.Add(_serverTimeDiff.Value)
        End Get
    End Property

    Private Sub AlterSession(connection As OracleConnection)

        ' Double quotes inside the schema name are removed before it is wrapped in quotes, so they
        ' cannot end the quoted identifier early; a schema named myschema becomes "MYSCHEMA".
        Dim sql As String = "ALTER SESSION SET CURRENT_SCHEMA = " & LeftQuote &
            DBDefinition.SchemaName.ToUpper(M4App.InvariantCulture).Replace(ControlChars.Quote, "") & RightQuote
        Dim command As OracleCommand = Nothing

        Try
            command = New OracleCommand(sql, connection)
            command.ExecuteNonQuery()
        Catch ex As Exception
            ' Rethrown with its stack intact, so GetNewConnection wraps it in
            ' DBConnectionException.
            Throw
        Finally
            command?.Dispose()
        End Try

    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant dispose calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue makes later calls do nothing. Only the transaction holder is released
        ' here, because Execute and GetTable already close every other connection after each
        ' statement.
        If Not Me.disposedValue Then
            If disposing Then
                If transConn IsNot Nothing Then
                    transConn.Dispose()
                    transConn = Nothing
                End If

            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the runtime that no finalizer needs to run for this object, since Dispose has done
        ' the cleanup.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
