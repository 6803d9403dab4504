' Translates the application's database-neutral operations into SQL Server statements run through
' SqlClient. It covers data access (Execute, GetTable), schema changes for tables, columns,
' defaults, indexes, foreign keys and triggers, and checks that compare live catalog data with
' column definitions. Each statement passes from a DBCommand through GetMsSQLCommand into a
' private Execute or GetTable worker, which takes its connection from GetNewConnection. While
' transConn is set by BeginnTransaction, all these calls share its connection and transaction
' until CommitTransaction or RollbackTransaction clears it; otherwise each call opens and closes
' its own connection. DBDefinition must be assigned first, because its setter supplies the
' connection string.
Imports GALNOTIA
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.DBInterface
Imports GALNOTIA.Exceptions
Imports System.Data.SqlClient

Partial Friend Class DBAdapter
    Implements IDBAdapter
    Implements IDisposable

    ''' <summary>
    ''' Setting the definition also recomputes connectionString, so it must be assigned before any
    ''' connection is opened; connections opened afterwards use the new string.
    ''' </summary>
    Friend Property DBDefinition() As DBDefinition
        Get
            Return _DBDefinition
        End Get
        Set(value As DBDefinition)
            _DBDefinition = value
            connectionString = _DBDefinition.GetConnectionString
        End Set
    End Property
    Private _DBDefinition As DBDefinition

    ''' <summary>
    ''' Derived from DBDefinition in its setter and read by GetNewConnection, BeginnTransaction and
    ''' Test.
    ''' </summary>
    Private connectionString As String
    ''' <summary>
    ''' Non-Nothing only between BeginnTransaction and CommitTransaction, RollbackTransaction or
    ''' Dispose. While set, GetNewConnection hands out its Connection and GetMsSQLCommand attaches
    ''' its Transaction to every command built here.
    ''' </summary>
    Private transConn As TransConn

#Region "IDisposable Support"
    Protected disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If transConn IsNot Nothing Then
                    transConn.Dispose()
                    transConn = Nothing
                End If
            End If
        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Private Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Return a new connetion if no transaction is opened.
    ''' If a transaction is opened return the transaction connection.
    ''' The caller of this function expects DBConnectiongException to be thrown in case of error.
    ''' </summary>
    ''' <returns>Connection object</returns>
    Private Function GetNewConnection() As SqlConnection
        Dim newConnection As SqlConnection

        ' A transaction connection is reused rather than replaced and is reopened only if it was
        ' closed, so the workers must not close it themselves; the Finally blocks in Execute and
        ' GetTable check for this.
        Try
            If transConn Is Nothing Then
                newConnection = New SqlConnection(connectionString)
                newConnection.Open()
            Else
                newConnection = transConn.Connection
                If newConnection.State <> ConnectionState.Open Then
                    newConnection.Open()
                End If
            End If

            Return newConnection
        Catch oError As Exception
            ' Any failure, such as a bad connection string or an unreachable server, surfaces as
            ' DBConnectionException carrying the definition; Execute and GetTable rethrow this
            ' type unchanged.
            Throw New DBConnectionException(oError.Message, _DBDefinition, oError)
        End Try
    End Function

    ''' <summary>
    ''' Only one transaction per adapter: a second call before commit or rollback throws. The holder
    ''' is built from the current connectionString, so DBDefinition must already be set.
    ''' </summary>
    Friend Sub BeginnTransaction() Implements IDBAdapter.BeginnTransaction
        If transConn IsNot Nothing Then
            Throw New StandardException("BeginnTransaction exception: Transaction already exists.")
        End If
        transConn = New TransConn(connectionString)
    End Sub

    Friend Sub CommitTransaction() Implements IDBAdapter.CommitTransaction
        ' Both the holder and its Transaction must exist; afterwards DisposeTransConn releases the
        ' holder so later calls return to one connection per command.
        If transConn Is Nothing OrElse transConn.Transaction Is Nothing Then
            Throw New StandardException("CommitTransaction exception: Transaction Is Nothing.")
        End If


        ' If Commit throws, the next line is not reached and transConn remains set, so
        ' RollbackTransaction can still be called on it.
        transConn.Transaction.Commit()
        DisposeTransConn()
    End Sub

    Friend Sub RollbackTransaction() Implements IDBAdapter.RollbackTransaction
        If transConn Is Nothing OrElse transConn.Transaction Is Nothing Then
            Throw New StandardException("RollbackTransaction exception: Transaction Is Nothing.")
        End If

        transConn.Transaction.Rollback()
        DisposeTransConn()
    End Sub

    ''' <summary>
    ''' Releases the transaction, closes and disposes its connection, and clears transConn so
    ''' GetNewConnection and GetMsSQLCommand go back to per-call connections. When the holder has no
    ''' Transaction it returns early and transConn is left as it is.
    ''' </summary>
    Private Sub DisposeTransConn()
        If transConn Is Nothing OrElse transConn.Transaction Is Nothing Then
            Exit Sub
        End If

        If transConn.Transaction IsNot Nothing Then
            transConn.Transaction.Dispose()
        End If

        ' The shared connection has to be closed here, because Execute and GetTable deliberately
        ' leave it open while a transaction is active.
        If transConn.Connection IsNot Nothing Then
            If transConn.Connection.State = ConnectionState.Open Then
                transConn.Connection.Close()
            End If
            transConn.Connection.Dispose()
        End If

        transConn.Transaction.Dispose()
        transConn = Nothing
    End Sub

    ''' <summary>
    ''' Reported as Integer.MaxValue, so callers get no practical string size limit from this
    ''' adapter.
    ''' </summary>
    Friend ReadOnly Property MaxStringSize As Integer Implements IDBAdapter.MaxStringSize
        Get
            Return Integer.MaxValue
        End Get
    End Property

    ''' <summary>
    ''' Bracket quoting as used by SQL Server; the DDL builders wrap table and column names with
    ''' LeftQuote and RightQuote, e.g. Orders becomes [Orders].
    ''' </summary>
    Private ReadOnly Property LeftQuote As String Implements IDBAdapter.LeftQuote
        Get
            Return "["
        End Get
    End Property
    Private ReadOnly Property RightQuote As String Implements IDBAdapter.RightQuote
        Get
            Return "]"
        End Get
    End Property

    ''' <summary>
    ''' LIKE wildcards in T-SQL: % matches any run of characters, _ exactly one.
    ''' </summary>
    Friend ReadOnly Property WildcardMultiple As String Implements IDBAdapter.WildcardMultiple
        Get
            Return "%"
        End Get
    End Property
    Friend ReadOnly Property WildcardSingle As String Implements IDBAdapter.WildcardSingle
        Get
            Return "_"
        End Get
    End Property

    ''' <summary>
    ''' Returns SQL text, not a value: e.g. the values [A], ' ' and [B] yield CONCAT([A],' ',[B]).
    ''' SQL Server's CONCAT treats NULL arguments as empty strings.
    ''' </summary>
    Private Function Concat(values As List(Of String)) As String Implements IDBAdapter.Concat
        Return "CONCAT(" & String.Join(",", values) & ")"
    End Function

    ''' <summary>
    ''' Returns SQL expressions to embed in statements; the server evaluates them, not this code.
    ''' </summary>
    Private Function NewGuid() As String Implements IDBAdapter.NewGuid
        Return "NEWID()"
    End Function

    Private Function SystemDate() As String Implements IDBAdapter.SystemDate
        Return "GETDATE()"
    End Function

    ''' <summary>
    ''' Copies text, type and timeout from the neutral DBCommand and converts each Parameter into a
    ''' SqlParameter. The connection is not set here; the Execute and GetTable workers assign it
    ''' afterwards.
    ''' </summary>
    Private Function GetMsSQLCommand(command As DBCommand) As SqlClient.SqlCommand
        Dim msCommand As New SqlCommand
        msCommand.CommandText = command.CommandText
        msCommand.CommandType = command.CommandType
        msCommand.CommandTimeout = command.CommandTimeout
        ' Inside a transaction SqlClient runs a command only with the connection's transaction.
        If transConn IsNot Nothing Then msCommand.Transaction = transConn.Transaction
        Dim msParameter As SqlClient.SqlParameter
        For Each parameter As DBInterface.Parameter In command.Parameters
            msParameter = New SqlClient.SqlParameter
            msParameter.Direction = parameter.Direction
            ' Data type TimeSpan is passed as string value like '9:00:00'.
            If parameter.DataType = ApplicationModel.DataType.TimeData AndAlso parameter.Value IsNot Nothing Then
                ' With the invariant culture, "9:00:00" becomes a TimeSpan of nine hours whatever
                ' the user's culture; a string TimeSpan.Parse rejects throws here, before any
                ' connection is opened.
                msParameter.Value = TimeSpan.Parse(parameter.Value.ToString(), M4App.InvariantCulture)
            ElseIf parameter.Value Is Nothing Then
                ' SqlClient treats a parameter whose Value is Nothing as not supplied, so Nothing
                ' is mapped to DBNull to send SQL NULL.
                msParameter.Value = DBNull.Value
            Else
                msParameter.Value = parameter.Value
            End If
            msParameter.ParameterName = parameter.Name
            ' The SQL type is set explicitly from the neutral data type instead of being inferred
            ' from the value; an unmapped type throws UnexpectedDataTypeException.
            msParameter.SqlDbType = GetMsDBType(parameter.DataType, parameter.Size)
            msCommand.Parameters.Add(msParameter)
        Next

        Return msCommand
    End Function

    ''' <summary>
    ''' AutoIncrementData and IntegerData both map to BigInt, so any 64-bit value fits the parameter
    ''' even for columns created as int. StringData is sent as NVarChar (Unicode), ImagePathData as
    ''' VarChar.
    ''' </summary>
    Private Function GetMsDBType(dataType As DataType, size As Long) As SqlDbType
        Dim msDataType As SqlDbType
        Select Case dataType
            Case DataType.AutoIncrementData
                msDataType = SqlDbType.BigInt
            Case DataType.BooleanData
                msDataType = SqlDbType.Bit
            Case DataType.DateTimeData
                msDataType = SqlDbType.DateTime
            Case DataType.DateData
                msDataType = SqlDbType.Date
            Case DataType.TimeData
                msDataType = SqlDbType.Time
            Case DataType.DecimalData
                msDataType = SqlDbType.Decimal
            Case DataType.GUIDData
                msDataType = SqlDbType.UniqueIdentifier
            Case DataType.IntegerData
                msDataType = SqlDbType.BigInt
            Case DataType.StringData
                msDataType = SqlDbType.NVarChar
            Case DataType.ImagePathData
                msDataType = SqlDbType.VarChar
            Case Else
                Throw New UnexpectedDataTypeException(dataType)
        End Select

        Return msDataType
    End Function

    ''' <summary>
    ''' Convenience overload for plain SQL text without parameters; the DDL helpers below such as
    ''' DropTable and RenameTable go through it.
    ''' </summary>
    Friend Function Execute(commandText As String) As Integer Implements IDBAdapter.Execute

        Dim command As New DBCommand
        command.CommandText = commandText
        command.CommandType = CommandType.Text

        Return Execute(command)
    End Function

    ''' <summary>
    ''' Entry point for parameterised statements; returns the row count from ExecuteNonQuery, which
    ''' is -1 for statements such as DDL that report none.
    ''' </summary>
    Friend Function Execute(command As DBCommand) As Integer Implements IDBAdapter.Execute
        Dim msCommand As SqlClient.SqlCommand = GetMsSQLCommand(command)

        Return Execute(msCommand, command)
    End Function

    Private Function Execute(msCommand As SqlClient.SqlCommand, command As DBCommand) As Integer
        Try
            msCommand.Connection = GetNewConnection()
            Return msCommand.ExecuteNonQuery()
        Catch ex As Exception
            ' Connection failures from GetNewConnection are rethrown unchanged so callers can tell
            ' them from statement failures, which are wrapped together with the original DBCommand
            ' for diagnostics.
            If TypeOf ex Is DBConnectionException Then
                Throw
            Else
                Throw New DBExecutionException(ex.Message, command, _DBDefinition, ex)
            End If
        Finally
            ' A connection opened just for this call is closed and disposed, but the transaction's
            ' shared connection stays open for later commands until DisposeTransConn. The command
            ' object is disposed in every case.
            If msCommand IsNot Nothing Then
                If msCommand.Connection IsNot Nothing Then
                    If transConn Is Nothing OrElse msCommand.Connection IsNot transConn.Connection Then
                        If msCommand.Connection.State = ConnectionState.Open Then
                            msCommand.Connection.Close()
                        End If
                        msCommand.Connection.Dispose()
                    End If
                End If
                msCommand.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Unlike Execute(String), CommandType is not set here, leaving whatever DBCommand uses by
    ''' default; ServerTime uses this overload for its fixed SELECT.
    ''' </summary>
    Friend Function GetTable(sql As String) As DataTable Implements IDBAdapter.GetTable
        Dim command As New DBCommand
        command.CommandText = sql

        Return GetTable(command)
    End Function

    ''' <summary>
    ''' Use transaction connection if transaction is open, otherwise use current connection.
    ''' </summary>
    Friend Function GetTable(command As DBCommand) As DataTable Implements IDBAdapter.GetTable
        Dim msCommand As SqlClient.SqlCommand = GetMsSQLCommand(command)
        Return GetTable(msCommand, command)
    End Function

    ''' <summary>
    ''' Fills a new DataTable through SqlDataAdapter on a connection from GetNewConnection, with the
    ''' same error mapping and connection cleanup as the Execute worker.
    ''' </summary>
    Private Function GetTable(msCommand As SqlClient.SqlCommand, command As DBCommand) As DataTable
        Dim msAdapter As SqlClient.SqlDataAdapter = Nothing
        Dim result As DataTable = New DataTable
        Try
            msCommand.Connection = GetNewConnection()
            msAdapter = New SqlClient.SqlDataAdapter(msCommand)
            ' Fill opens and closes a connection itself only when it is closed; here it is already
            ' open, so the adapter leaves it open and the Finally block decides whether to close
            ' it.
            msAdapter.Fill(result)

            Return result
        Catch ex As Exception
            If TypeOf ex Is DBConnectionException Then
                Throw
            Else
                Throw New DBExecutionException(ex.Message, command, _DBDefinition, ex)
            End If
        Finally
            If msCommand IsNot Nothing Then
                If msCommand.Connection IsNot Nothing Then
                    If transConn Is Nothing OrElse msCommand.Connection IsNot transConn.Connection Then
                        If msCommand.Connection.State = ConnectionState.Open Then
                            msCommand.Connection.Close()
                        End If
                        msCommand.Connection.Dispose()
                    End If
                End If
                msCommand.Dispose()
            End If
            If msAdapter IsNot Nothing Then
                msAdapter.Dispose()
            End If
            If result IsNot Nothing Then
                result.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Counts rows in information_schema.TABLES with this name inside the catalog given by
    ''' DBDefinition.SchemaName. True only for a count of exactly 1, so a name found in two schemas
    ''' of that catalog reads as False.
    ''' </summary>
    Private Function TableExists(tableName As String) As Boolean Implements IDBAdapter.TableExists
        Dim command As New DBCommand
        Dim sql As String = "SELECT COUNT(*) AS NUM FROM information_schema.TABLES"

        sql &= vbNewLine & "WHERE TABLE_CATALOG = @TABLE_CATALOG"
        sql &= vbNewLine & "AND TABLE_NAME = @TABLE_NAME"
        command.CommandText = sql

        Dim parameter As Parameter = New Parameter
        parameter.DataType = DataType.StringData
        parameter.Name = "@TABLE_NAME"
        parameter.Value = tableName
        command.Parameters.Add(parameter)

        parameter = New Parameter
        parameter.DataType = DataType.StringData
        parameter.Name = "@TABLE_CATALOG"
        parameter.Value = DBDefinition.SchemaName
        command.Parameters.Add(parameter)

        Dim returnValue As Boolean
        If CInt(GetTable(command).Rows(0)("NUM")) = 1 Then
            returnValue = True
        Else
            returnValue = False
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Returns False without changing anything when the target name is taken; otherwise runs
    ''' sp_rename and returns True. The source table is not checked first, so a missing one fails
    ''' inside sp_rename and arrives as DBExecutionException.
    ''' </summary>
    Private Function RenameTable(tableName As String, newTableName As String) As Boolean Implements IDBAdapter.RenameTable
        If TableExists(newTableName) Then
            Return False
        End If

        Dim sql As String

        Dim lQuote As String = LeftQuote
        Dim rQuote As String = RightQuote
        ' E.g. Old and New produce: EXECUTE sys.sp_rename @objname = '[Old]', @newname = [New],
        ' @objtype = 'OBJECT'.
        sql = "EXECUTE sys.sp_rename" _
            & " @objname = '" & lQuote & tableName & rQuote _
            & "', @newname = " & lQuote & newTableName & rQuote _
            & ", @objtype = 'OBJECT'"

        Execute(sql)

        Return True
    End Function

    ''' <summary>
    ''' Drops without checking existence; a missing table surfaces as DBExecutionException from
    ''' Execute.
    ''' </summary>
    Private Sub DropTable(tableName As String) Implements IDBAdapter.DropTable
        Dim sql As String
        Dim lQuote As String = LeftQuote
        Dim rQuote As String = RightQuote
        sql = "DROP TABLE " & lQuote & tableName & rQuote & ";"
        Execute(sql)
    End Sub

    ''' <summary>
    ''' Unlike TableExists, matches table and column names through sys.columns and sys.tables of the
    ''' current database with no catalog or schema filter; any count above zero means found.
    ''' </summary>
    Private Function ColumnExists(tableName As String, columnName As String) As Boolean Implements IDBAdapter.ColumnExists
        Dim sql As String = "SELECT COUNT(*) AS NUM"
        sql &= vbNewLine & "FROM sys.columns col"
        sql &= vbNewLine & "INNER JOIN sys.tables tab ON tab.object_id = col.object_id"
        sql &= vbNewLine & "WHERE col.name = @ColumnName"
        sql &= vbNewLine & "AND tab.name = @TableName"

        Dim command As New DBInterface.DBCommand(sql)
        Dim parameter As New DBInterface.Parameter
        parameter.Name = "@ColumnName"
        parameter.Value = columnName
        command.Parameters.Add(parameter)
        parameter = New DBInterface.Parameter
        parameter.Name = "@TableName"
        parameter.Value = tableName
        command.Parameters.Add(parameter)

        Dim returnValue As Boolean
        If CInt(GetTable(command).Rows(0)("NUM")) = 0 Then
            returnValue = False
        Else
            returnValue = True
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Reads nullability through GetColumnInformation; a missing column raises a plain Exception
    ''' naming table and column rather than returning False.
    ''' </summary>
    Private Function ColumnIsNullable(columnData As ColumnData) As Boolean Implements IDBAdapter.ColumnIsNullable
        Dim colInfo As ColumnInfo = GetColumnInformation(columnData)

        If colInfo Is Nothing Then
            Throw New Exception("M4MsSqlAdapter.DBAdapter.ColumnIsNullable: Column not found." _
                                & " TableName: " & columnData.TableName _
                                & " ColunmName: " & columnData.DataField.ColumnName & ".")
        End If

        Return colInfo.IsNullable
    End Function

    ''' <summary>
    ''' Renames from the physical CreatedColumnName to the defined ColumnName, e.g. table Orders,
    ''' Qty to Quantity gives EXEC sp_rename 'Orders.Qty', 'Quantity', 'COLUMN';
    ''' </summary>
    Private Sub RenameColumn(columnData As ColumnData) Implements IDBAdapter.RenameColumn
        Dim lQuote As String = LeftQuote
        Dim rQuote As String = RightQuote

        ' sp_rename 'table.old_column', 'new_column', 'COLUMN';
        '  GO

        Dim sql As String = "EXEC sp_rename '" & columnData.TableName & "." & columnData.DataField.CreatedColumnName _
            & "', '" & columnData.DataField.ColumnName & "', 'COLUMN';"
        Execute(sql)
    End Sub

    ''' <summary>
    ''' Compares the live column from GetColumnInformation with columnData and collects every
    ''' mismatch rather than stopping at the first. Returns NotFound when the column is missing,
    ''' Passed when nothing differs, otherwise NotPassed with all messages joined by line breaks.
    ''' The type checks mirror the choices GetColumnType makes when creating columns.
    ''' </summary>
    Private Function VerifyColumn(columnData As ColumnData) As TestResult Implements IDBAdapter.VerifyColumn
        Dim colInfo As ColumnInfo = GetColumnInformation(columnData)
        Dim errorList As New List(Of String)

        If colInfo Is Nothing Then
            Return New TestResult(TestResultType.NotFound, "Column does not exist.")
        End If

        Dim def As String
        Select Case columnData.DataField.DataType
            Case DataType.AutoIncrementData
                ' For auto-increment columns only the identity flag is checked; the data type
                ' itself is not compared.
                If colInfo.UniqueIdentifier = False Then
                    errorList.Add("No identity defined. Data type is not auto increment.")
                End If
            Case DataType.BooleanData
                If colInfo.DATA_TYPE <> "bit" Then
                    errorList.Add("Data type is not bit.")
                End If
            Case DataType.DateData
                If colInfo.DATA_TYPE <> "date" Then
                    errorList.Add("Data type is not date.")
                End If
            Case DataType.DateTimeData
                If colInfo.DATA_TYPE <> "datetime" Then
                    errorList.Add("Data type is not datetime.")
                End If
            Case DataType.TimeData
                If colInfo.DATA_TYPE <> "time" Then
                    errorList.Add("Data type is not time.")
                End If
            Case DataType.DecimalData
                If colInfo.DATA_TYPE <> "decimal" Then
                    errorList.Add("Data type is not decimal.")
                Else
                    ' Precision must equal Size and scale must equal Decimals, e.g. decimal(10,2)
                    ' needs Size 10 and Decimals 2; both messages can be added together.
                    Dim decProp As DecimalProperties = columnData.DataField.DataProperties
                    If colInfo.NUMERIC_PRECISION <> decProp.Size Then
                        errorList.Add("Incorrect size. Defined size: " & decProp.Size.ToString(M4App.CurrentCulture) _
                                      & " Current size: " & colInfo.NUMERIC_PRECISION.ToString(M4App.CurrentCulture))
                    End If
                    If colInfo.NUMERIC_SCALE <> decProp.Decimals Then
                        errorList.Add("Incorrect number of decimal places. Defined decimal places: " & decProp.Decimals.ToString(M4App.CurrentCulture) _
                                      & " Current decimal places: " & colInfo.NUMERIC_SCALE.ToString(M4App.CurrentCulture))
                    End If
                End If
            Case DataType.GUIDData
                If colInfo.DATA_TYPE <> "uniqueidentifier" Then
                    errorList.Add("Data type for guid is not uniqueidentifier.")
                End If
            Case DataType.IntegerData
                Dim intProp As IntegerProperties = columnData.DataField.DataProperties
                ' Same threshold as GetColumnType: bigint when MaxValue exceeds 2147483647 or
                ' MinValue is below -2147483647, so a MinValue of exactly -2147483648 already
                ' expects bigint.
                If intProp.MaxValue > Int32.MaxValue OrElse intProp.MinValue < -Int32.MaxValue Then
                    If colInfo.DATA_TYPE <> "bigint" Then
                        errorList.Add("Data type is not bigint.")
                    End If
                ElseIf colInfo.DATA_TYPE <> "int" Then
                    errorList.Add("Data type is not int.")
                End If
            Case DataType.StringData
                If colInfo.DATA_TYPE <> "nvarchar" Then
                    errorList.Add("Data type is not nvarchar.")
                    ' A wrong base type skips the length check, which would not be meaningful for
                    ' it.
                    Exit Select
                End If
                Dim strProp As StringProperties = columnData.DataField.DataProperties
                ' Up to MaxLengthVarChar the stored length must match exactly; above it the column
                ' must be nvarchar(max), which information_schema reports with length -1.
                If strProp.MaxLength <= MaxLengthVarChar Then
                    If colInfo.CHARACTER_MAXIMUM_LENGTH <> strProp.MaxLength Then
                        errorList.Add("Incorrect length of string. Defined length: " & strProp.MaxLength.ToString _
                                      & " Current length: " & colInfo.CHARACTER_MAXIMUM_LENGTH.ToString & ".")
                    End If
                ElseIf colInfo.CHARACTER_MAXIMUM_LENGTH <> -1 Then
                    errorList.Add("Data type is not nvarchar(max).")
                End If
            Case DataType.ImagePathData
                If colInfo.DATA_TYPE <> "nvarchar" Then
                    errorList.Add("Data type is not nvarchar.")
                ElseIf colInfo.CHARACTER_MAXIMUM_LENGTH <> columnData.DataField.DataProperties.Size Then
                    errorList.Add("Incorrect length. Defined length: " & columnData.DataField.DataProperties.Size _
                                  & " Current length: " & colInfo.CHARACTER_MAXIMUM_LENGTH.ToString(M4App.CurrentCulture))
                End If
            Case Else
                Throw New StandardException("Unexpected DataType: " & columnData.DataField.DataType.ToString)
        End Select

        ' GetDefaultValueString returns the text form SQL Server shows in COLUMN_DEFAULT, e.g.
        ' ((1)) for a true boolean, so a string comparison works. An absent default is Nothing,
        ' which VB compares equal to the empty COLUMN_DEFAULT of a column without a default.
        def = GetDefaultValueString(columnData)
        If colInfo.COLUMN_DEFAULT <> def Then
            ' Empty values are shown as "Nothing" so the message never shows a blank default.
            If def = "" Then
                def = "Nothing"
            End If
            If colInfo.COLUMN_DEFAULT = "" Then
                colInfo.COLUMN_DEFAULT = "Nothing"
            End If
            errorList.Add("Incorrect default value. Defined default: " & def _
                          & " Current default: " & colInfo.COLUMN_DEFAULT)
        End If

        ' Both directions are reported: a column that should accept NULL but does not, and a
        ' column that accepts NULL but should not.
        If columnData.IsNullable Then
            If Not colInfo.IsNullable Then
                errorList.Add("Column not nullable.")
            End If
        Else
            If colInfo.IsNullable Then
                errorList.Add("Column is nullable.")
            End If
        End If

        If errorList.Count = 0 Then
            Return New TestResult(TestResultType.Passed, "Column matches definition.")
        Else
            Return New TestResult(TestResultType.NotPassed, String.Join(vbNewLine, errorList))
        End If
    End Function

    ''' <summary>
    ''' Reads one column's metadata from information_schema.COLUMNS, filtered by catalog
    ''' (DBDefinition.SchemaName), table and column name. Returns Nothing when no row matches and
    ''' throws DBExecutionException when several do, e.g. the same table name in two schemas of the
    ''' catalog.
    ''' </summary>
    Private Function GetColumnInformation(columnData As ColumnData) As ColumnInfo
        Dim command As New DBCommand
        Dim sql As String
        Dim colInfo As New ColumnInfo

        sql = "SELECT"
        sql &= vbNewLine & "DATA_TYPE,"
        sql &= vbNewLine & "COLUMN_DEFAULT,"
        sql &= vbNewLine & "IS_NULLABLE,"
        sql &= vbNewLine & "CHARACTER_MAXIMUM_LENGTH,"
        sql &= vbNewLine & "NUMERIC_PRECISION,"
        sql &= vbNewLine & "NUMERIC_SCALE,"
        ' COLUMNPROPERTY with 'IsIdentity' returns 1 for identity columns; the alias
        ' UniqueIdentifier feeds ColumnInfo.UniqueIdentifier, which VerifyColumn uses for
        ' auto-increment columns.
        sql &= vbNewLine & "COLUMNPROPERTY(object_id(TABLE_SCHEMA+'.'+TABLE_NAME), COLUMN_NAME, 'IsIdentity') AS UniqueIdentifier"
        sql &= vbNewLine & "FROM information_schema.COLUMNS"
        sql &= vbNewLine & "WHERE TABLE_CATALOG = @TABLE_CATALOG"
        sql &= vbNewLine & "AND TABLE_NAME = @TABLE_NAME"
        sql &= vbNewLine & "AND COLUMN_NAME = @COLUMN_NAME"

        command.CommandText = sql

        Dim parameter As Parameter = New Parameter
        parameter.DataType = DataType.StringData
        parameter.Name = "@TABLE_CATALOG"
        parameter.Value = DBDefinition.SchemaName
        command.Parameters.Add(parameter)

        parameter = New Parameter
        parameter.DataType = DataType.StringData
        parameter.Name = "@TABLE_NAME"
        parameter.Value = columnData.TableName
        command.Parameters.Add(parameter)

        parameter = New Parameter
        parameter.DataType = DataType.StringData
        parameter.Name = "@COLUMN_NAME"
        parameter.Value = columnData.DataField.ColumnName
        command.Parameters.Add(parameter)

        Dim dt As DataTable = GetTable(command)

        Select Case dt.Rows.Count

            Case 0
                Return Nothing
            Case 1
                Dim dr As DataRow = dt.Rows(0)
                ' DATA_TYPE is lower-cased so VerifyColumn can compare it with literals like
                ' "nvarchar"; a DBNull COLUMN_DEFAULT becomes an empty string through ToString.
                colInfo.DATA_TYPE = dr("DATA_TYPE").ToString.ToLower(M4App.InvariantCulture)
                colInfo.COLUMN_DEFAULT = dr("COLUMN_DEFAULT").ToString
                If dr("IS_NULLABLE").ToString.ToUpper(M4App.InvariantCulture) = "YES" Then
                    colInfo.IsNullable = True
                End If
                If dr("UniqueIdentifier").ToString = "1" Then
                    colInfo.UniqueIdentifier = True
                End If
                ' Length, precision and scale are NULL where they do not apply, e.g. length for
                ' int or precision for nvarchar; those become 0.
                If dr("CHARACTER_MAXIMUM_LENGTH") Is DBNull.Value Then
                    colInfo.CHARACTER_MAXIMUM_LENGTH = 0
                Else
                    colInfo.CHARACTER_MAXIMUM_LENGTH = CType(dr("CHARACTER_MAXIMUM_LENGTH"), Long)
                End If
                If dr("NUMERIC_PRECISION") Is DBNull.Value Then
                    colInfo.NUMERIC_PRECISION = 0
                Else
                    colInfo.NUMERIC_PRECISION = CType(dr("NUMERIC_PRECISION"), UInt64)
                End If
                If dr("NUMERIC_SCALE") Is DBNull.Value Then
                    colInfo.NUMERIC_SCALE = 0
                Else
                    colInfo.NUMERIC_SCALE = CType(dr("NUMERIC_SCALE"), UInt64)
                End If

                Return colInfo
            Case Else
                Throw New DBExecutionException("GetColumnInformation: SELECT returned more than 1 row.", command)
        End Select

    End Function

    ''' <summary>
    ''' Adds the column to an existing table, or creates the table with this column as its only one
    ''' when TableExists reports none. The type comes from GetColumnType, nullability from
    ''' DataProperties, and a named default constraint is appended when GetDefaultValueString
    ''' returns text.
    ''' </summary>
    Private Sub AddColumn(columnData As ColumnData) Implements IDBAdapter.AddColumn
        Dim lQuote As String = LeftQuote
        Dim rQuote As String = RightQuote

        Dim sql As String
        Dim isExistingTable As Boolean = TableExists(columnData.TableName)
        If isExistingTable Then
            ' Add Column
            sql = "ALTER TABLE " & lQuote & columnData.TableName & rQuote
            sql &= vbNewLine & "ADD"

        Else
            ' Create Table
            sql = "CREATE TABLE " & lQuote & columnData.TableName & rQuote
            sql &= vbNewLine & "("

        End If
        ' E.g. a new table Orders with a non-nullable AutoIncrementData column Id and no default
        ' gives CREATE TABLE [Orders] ( [Id] int identity(1, 1) NOT NULL);
        sql &= vbNewLine & lQuote & columnData.DataField.ColumnName & rQuote
        sql &= vbNewLine & GetColumnType(columnData)

        If columnData.DataField.DataProperties.IsNullable Then
            sql &= " NULL"
        Else
            sql &= " NOT NULL"
        End If

        Dim def As String = GetDefaultValueString(columnData)
        ' The default gets its own name from Identifier(DefaultConstraint), which
        ' DropM4IdentifierObjects later compares against before dropping it.
        If def <> "" Then
            sql &= vbNewLine & "CONSTRAINT " & columnData.Identifier(IdentifierType.DefaultConstraint) _
                & " DEFAULT " & def
        End If

        ' The closing parenthesis matches the one opened after CREATE TABLE; ALTER TABLE ... ADD
        ' needs none.
        If isExistingTable Then
            sql &= ";"
        Else
            sql &= ");"
        End If

        Execute(sql)
    End Sub

    ''' <summary>
    ''' SQL Server refuses ALTER COLUMN while an index or default constraint depends on the column,
    ''' so both are dropped first, the column is altered, and then they are recreated.
    ''' </summary>
    Private Sub AlterColumn(columnData As ColumnData) Implements IDBAdapter.AlterColumn

        Dim lQuote As String = LeftQuote
        Dim rQuote As String = RightQuote

        Dim sql As String
        Dim columnType As String = GetColumnType(columnData)
        Dim definition As String
        Dim defaultConstraint As DefaultConstraint

        Dim hasIndex As Boolean
        ' The index is looked up only by its Identifier(Index) name; hasIndex records whether to
        ' rebuild it at the end.
        If ColumnIndexExists(columnData.Identifier(IdentifierType.Index)) Then
            DropColumnIndex(columnData.Identifier(IdentifierType.Index), columnData.TableName)
            hasIndex = True
        End If

        ' Any default constraint on the column is dropped whatever its name; its old definition is
        ' not reused afterwards.
        defaultConstraint = GetDefaultConstraint(columnData)
        If defaultConstraint IsNot Nothing Then
            DropDefaultConstraint(columnData.TableName, defaultConstraint)
        End If

        sql = "ALTER TABLE " & lQuote & columnData.TableName & rQuote
        sql &= vbNewLine & "ALTER COLUMN " & lQuote & columnData.DataField.ColumnName & rQuote & " " & columnType
        If columnData.IsNullable Then
            sql &= " NULL"
        Else
            sql &= " NOT NULL"
        End If
        sql &= ";"

        Execute(sql)

        definition = GetDefaultValueString(columnData)
        ' Both branches add the new default under the name Identifier(DefaultConstraint); when the
        ' new definition is empty nothing is recreated, so a previous default is gone for good.
        If defaultConstraint Is Nothing AndAlso definition <> "" Then
            ' Add default constraint
            SetDefaultValue(columnData.TableName, columnData.DataField.ColumnName,
                            columnData.Identifier(IdentifierType.DefaultConstraint), definition)
        ElseIf defaultConstraint IsNot Nothing AndAlso
            definition <> "" Then
            ' Recreate the dropped default constraint
            SetDefaultValue(columnData.TableName, columnData.DataField.ColumnName,
                            columnData.Identifier(IdentifierType.DefaultConstraint), definition)
        End If

        ' The index is rebuilt through AddColumnIndex with columnData.IndexType, unless the column
        ' is now a string longer than MaxStringSizeForIndex (255); e.g. MaxLength 300 leaves the
        ' column without its index.
        If hasIndex Then
            ' Recreate index
            If columnData.DataField.DataType <> DataType.StringData OrElse
                DirectCast(columnData.DataField.DataProperties, StringProperties).MaxLength <= MaxStringSizeForIndex Then
                AddColumnIndex(columnData)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds a named default to an existing column; defaultValue is inserted as SQL text, so it must
    ''' already be formatted as GetDefaultValueString does.
    ''' </summary>
    Private Sub SetDefaultValue(tableName As String, columnName As String, identifier As String, defaultValue As String)
        Dim lQuote As String = LeftQuote
        Dim rQuote As String = RightQuote

        Dim sql As String = "ALTER TABLE " & lQuote & tableName & rQuote _
            & " ADD CONSTRAINT " & identifier _
            & " DEFAULT " & defaultValue _
            & " FOR " & lQuote & columnName & rQuote & ";"

        Execute(sql)
    End Sub

    ''' <summary>
    ''' Finds the default constraint on this column via sys.default_constraints joined to the column
    ''' and table by ids. Only the first row is read; Nothing means the column has no default.
    ''' </summary>
    Private Function GetDefaultConstraint(columnData As ColumnData) As DefaultConstraint
        Dim command As DBCommand
        Dim sql As String
        Dim defaultConstraint As New DefaultConstraint

        sql = "SELECT"
        sql &= vbNewLine & "con.name AS ConstraintName,"
        sql &= vbNewLine & "con.definition AS ConstraintDefinition"
        sql &= vbNewLine & "FROM sys.default_constraints con"
        sql &= vbNewLine & "INNER JOIN sys.columns col ON col.object_id = con.parent_object_id"
        sql &= vbNewLine & "AND col.column_id = con.parent_column_id"
        sql &= vbNewLine & "INNER JOIN sys.tables tab ON tab.object_id = con.parent_object_id"
        sql &= vbNewLine & "WHERE col.name = @ColumnName"
        sql &= vbNewLine & "AND tab.name = @TableName"

        command = New DBInterface.DBCommand(sql)
        Dim parameter As New DBInterface.Parameter
        parameter.Name = "@ColumnName"
        parameter.Value = columnData.DataField.ColumnName
        command.Parameters.Add(parameter)
        parameter = New DBInterface.Parameter
        parameter.Name = "@TableName"
        parameter.Value = columnData.TableName
        command.Parameters.Add(parameter)

        Dim dt As DataTable
        dt = GetTable(command)

        If dt.Rows.Count = 0 Then
            Return Nothing
        End If

        defaultConstraint.ConstraintName = dt.Rows(0)("ConstraintName").ToString
        defaultConstraint.ConstraintDefinition = dt.Rows(0)("ConstraintDefinition").ToString
        Return defaultConstraint
    End Function

    ''' <summary>
    ''' The constraint name is used without brackets, exactly as GetDefaultConstraint read it from
    ''' sys.default_constraints.
    ''' </summary>
    Private Sub DropDefaultConstraint(tableName As String, constraint As DefaultConstraint)
        Dim lQuote As String = LeftQuote
        Dim rQuote As String = RightQuote

        Dim sql As String = "ALTER TABLE " & lQuote & tableName & rQuote _
            & " DROP CONSTRAINT " & constraint.ConstraintName & ";"

        Execute(sql)
    End Sub

    ''' <summary>
    ''' SQL Server will not drop a column that still has a default constraint, so the constraint is
    ''' removed first.
    ''' </summary>
    Private Sub DropColumn(columnData As ColumnData) Implements IDBAdapter.DropColumn
        Dim lQuote As String = LeftQuote
        Dim rQuote As String = RightQuote

        Dim sql As String
        Dim defaultConstraint As DefaultConstraint = GetDefaultConstraint(columnData)

        If defaultConstraint IsNot Nothing Then
            DropDefaultConstraint(columnData.TableName, defaultConstraint)
        End If

        sql = "ALTER TABLE " & lQuote & columnData.TableName & rQuote _
            & " DROP COLUMN " & lQuote & columnData.DataField.ColumnName & rQuote & ";"
        Execute(sql)
    End Sub

    ''' <summary>
    ''' Builds the SQL type for CREATE and ALTER statements. E.g. DecimalData with Size 10 and
    ''' Decimals 2 gives decimal(10,2); StringData with MaxLength 50 gives nvarchar(50), and a
    ''' MaxLength above MaxLengthVarChar gives nvarchar(max). The invariant culture keeps numbers
    ''' free of culture-specific separators.
    ''' </summary>
    Private Function GetColumnType(columnData As ColumnData) As String
        Dim columnType As String
        Select Case columnData.DataField.DataType
            Case DataType.AutoIncrementData
                ' Auto-increment columns are int identity starting at 1 with step 1, while
                ' GetMsDBType sends their parameters as BigInt.
                columnType = "int identity(1, 1)"
            Case DataType.BooleanData
                columnType = "bit"
            Case DataType.DateData
                columnType = "date"
            Case DataType.DateTimeData
                columnType = "datetime"
            Case DataType.TimeData
                columnType = "time"
            Case DataType.DecimalData
                Dim decProp As DecimalProperties = columnData.DataField.DataProperties
                columnType = "decimal(" & decProp.Size.ToString(M4App.InvariantCulture) _
                    & "," & decProp.Decimals.ToString(M4App.InvariantCulture) & ")"
            Case DataType.GUIDData
                columnType = "uniqueidentifier"
            Case DataType.IntegerData
                Dim intProp As IntegerProperties = columnData.DataField.DataProperties
                ' E.g. MaxValue 3000000000 exceeds 2147483647 and gives bigint; a range of -1000
                ' to 1000 stays int.
                If intProp.MaxValue > Int32.MaxValue OrElse intProp.MinValue < -Int32.MaxValue Then
                    columnType = "bigint"
                Else
                    columnType = "int"
                End If
            Case DataType.StringData
                Dim strProp As StringProperties = columnData.DataField.DataProperties
                If strProp.MaxLength <= MaxLengthVarChar Then
                    columnType = "nvarchar(" & strProp.MaxLength.ToString(M4App.InvariantCulture) & ")"
                Else
                    columnType = "nvarchar(max)"
                End If
            Case DataType.ImagePathData
                columnType = "nvarchar(" & columnData.DataField.DataProperties.Size & ")"
            Case Else
                Throw New UnexpectedDataTypeException(columnData.DataField.DataType)
        End Select

        Return columnType
    End Function

    ''' <summary>
    ''' Returns the default as SQL text wrapped in parentheses as SQL Server reports it, or Nothing
    ''' when none applies. An explicit DefaultValue wins; without one, date and datetime columns may
    ''' use getdate() and GUID columns newid() according to their properties. A value that cannot be
    ''' converted, e.g. a non-date string for DateData, throws.
    ''' </summary>
    Private Function GetDefaultValueString(columnData As ColumnData) As String
        If columnData.DataField.DefaultValue IsNot Nothing AndAlso columnData.DataField.DefaultValue.ToString <> "" Then
            Dim l As Long
            Dim dec As Decimal
            Dim dt As DateTime
            Dim ts As TimeSpan
            Select Case columnData.DataField.DataType
                Case DataType.BooleanData
                    If DirectCast(columnData.DataField.DefaultValue, Boolean) Then
                        ' True becomes ((1)) and False ((0)); numbers also get double parentheses,
                        ' e.g. 12.5 gives ((12.5)) with the invariant culture.
                        Return "((1))"
                    Else
                        Return "((0))"
                    End If
                Case DataType.IntegerData
                    l = Convert.ToInt64(columnData.DataField.DefaultValue)
                    Return "((" & l.ToString(M4App.InvariantCulture) & "))"
                Case DataType.DecimalData
                    dec = CDec(columnData.DataField.DefaultValue)
                    Return "((" & dec.ToString(M4App.InvariantCulture) & "))"
                Case DataType.DateData
                    dt = CDate(columnData.DataField.DefaultValue)
                    ' Escaping the hyphens and colons makes them literal separators, so the text
                    ' is yyyy-MM-dd whatever the culture; datetime defaults keep only hours and
                    ' minutes.
                    Return "('" & dt.ToString("yyyy\-MM\-dd") & "')"
                Case DataType.DateTimeData
                    dt = CDate(columnData.DataField.DefaultValue)
                    Return "('" & dt.ToString("yyyy\-MM\-dd HH\:mm") & "')"
                Case DataType.TimeData
                    ts = TimeSpan.Parse(columnData.DataField.DefaultValue.ToString)
                    ' E.g. "9:30:00" becomes ('09:30'); seconds are dropped.
                    Return "('" & ts.ToString("hh\:mm") & "')"
                Case DataType.StringData, DataType.ImagePathData
                    ' Single quotes are doubled for the SQL literal, e.g. O'Neil becomes
                    ' (N'O''Neil'); the N prefix keeps Unicode characters.
                    Return "(N'" & Replace(columnData.DataField.DefaultValue.ToString, "'", "''") & "')"
                Case Else
                    Throw New UnexpectedDataTypeException("M4MsSqlAdapter.DBAdapter.GetDefaultValue: Unexpected data type for default value.",
                                                          columnData.DataField.DataType)
            End Select
        ElseIf columnData.DataField.DataType = DataType.DateData OrElse
                columnData.DataField.DataType = DataType.DateTimeData Then
            ' DataProperties must be DateProperties here, otherwise DirectCast throws
            ' InvalidCastException.
            If DirectCast(columnData.DataField.DataProperties, DateProperties).SystemDateIsDefaultValue Then
                Return "(getdate())"
            End If
        ElseIf columnData.DataField.DataType = DataType.GUIDData AndAlso
                DirectCast(columnData.DataField.DataProperties, GuidProperties).NewGuidIsDefaultValue Then
            Return "(newid())"
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Generates, without running it, a CREATE TRIGGER on the parent table that fires after insert
    ''' or update. For each parent row in INSERTED, matched by M4ID, it sets the ID field to the
    ''' M4ID of the foreign row whose ParentIDColumn values equal the parent's ChildIDColumn values;
    ''' the LEFT JOIN sets it to NULL when no foreign row matches.
    ''' </summary>
    Private Function GetNonM4IDFieldTrigger(idDataField As IDDataField, triggerName As String, triggerType As TriggerType) As String Implements IDBAdapter.GetNonM4IDFieldTrigger
        Dim lQuote As String = LeftQuote
        Dim rQuote As String = RightQuote

        Dim whereClauselist As New List(Of String)
        For Each idColumn As IDColumns In idDataField.IDColumns
            ' Each IDColumns pair yields one join condition, and the pairs are joined with a line
            ' break and AND, e.g. two pairs give ON F.[a] = P.[b] AND F.[c] = P.[d].
            whereClauselist.Add(idDataField.ForeignNode.QuotedTableName & "." & lQuote & idColumn.ParentIDColumn & rQuote _
                                & " = " & idDataField.ParentNode.QuotedTableName & "." & lQuote & idColumn.ChildIDColumn & rQuote)
        Next

        Dim triggerTypeString As String
        Select Case triggerType
            Case TriggerType.Insert
                triggerTypeString = "INSERT"
            Case TriggerType.Update
                triggerTypeString = "UPDATE"
            ' Only Insert and Update are supported; any other TriggerType throws before SQL is
            ' built.
            Case Else
                Throw New ApplicationException("Exception in DBAdapter.GetNonM4IDFieldTrigger. Unexpected TriggerType: " & triggerType.ToString)
        End Select

        Dim sql As String

        sql = "CREATE TRIGGER " & triggerName
        sql &= vbNewLine & "ON " & idDataField.ParentNode.QuotedTableName
        sql &= vbNewLine & "AFTER " & triggerTypeString
        ' NOT FOR REPLICATION keeps the trigger from firing when a replication agent changes the
        ' table.
        sql &= vbNewLine & "NOT FOR REPLICATION"
        sql &= vbNewLine & "AS"
        sql &= vbNewLine & "UPDATE " & idDataField.ParentNode.QuotedTableName
        sql &= vbNewLine & "SET " & idDataField.QuotedFullColumnName & " = " & idDataField.ForeignNode.QuotedTableName & "." & lQuote & "M4ID" & rQuote
        sql &= vbNewLine & "FROM " & idDataField.ParentNode.QuotedTableName
        sql &= vbNewLine & "INNER JOIN INSERTED ON INSERTED." & lQuote & "M4ID" & rQuote _
            & " = " & idDataField.ParentNode.QuotedTableName & "." & lQuote & "M4ID" & rQuote
        sql &= vbNewLine & "LEFT JOIN " & idDataField.ForeignNode.QuotedTableName
        sql &= vbNewLine & "ON " & String.Join(vbNewLine & "AND ", whereClauselist) & ";"

        Return sql
    End Function

    ''' <summary>
    ''' Generates a one-off UPDATE that fills the ID field from the foreign table's M4ID only where
    ''' it is still NULL. The INNER JOIN leaves parent rows without a matching foreign row
    ''' untouched. Quotes are taken from the parent node's adapter.
    ''' </summary>
    Private Function GetNonM4IDFieldUpdate(idDataField As IDDataField) As String Implements IDBAdapter.GetNonM4IDFieldUpdate
        Dim lQuote As String = idDataField.ParentNode.DBAdapter.LeftQuote
        Dim rQuote As String = idDataField.ParentNode.DBAdapter.RightQuote

        Dim whereClauselist As New List(Of String)
        For Each idColumn As IDColumns In idDataField.IDColumns
            whereClauselist.Add(idDataField.ForeignNode.QuotedTableName & "." & lQuote & idColumn.ParentIDColumn & rQuote _
                                & " = " & idDataField.ParentNode.QuotedTableName & "." & lQuote & idColumn.ChildIDColumn & rQuote)
        Next

        Dim sql As String

        sql = "UPDATE " & idDataField.ParentNode.QuotedTableName
        sql &= vbNewLine & "SET " & idDataField.QuotedFullColumnName & " = " & idDataField.ForeignNode.QuotedTableName & "." & lQuote & "M4ID" & rQuote
        sql &= vbNewLine & "FROM " & idDataField.ParentNode.QuotedTableName
        sql &= vbNewLine & "INNER JOIN " & idDataField.ForeignNode.QuotedTableName
        sql &= vbNewLine & "ON " & String.Join(vbNewLine & "AND ", whereClauselist)
        sql &= vbNewLine & "WHERE " & idDataField.QuotedFullColumnName & " IS NULL"

        Return sql
    End Function

    ''' <summary>
    ''' AlterColumn skips rebuilding an index on string columns whose MaxLength exceeds this value.
    ''' </summary>
    Public ReadOnly Property MaxStringSizeForIndex() As Integer Implements IDBAdapter.MaxStringSizeForIndex
        Get
            Return 255
        End Get
    End Property

    ''' <summary>
    ''' sys.indexes is searched by name only, across all tables; True only for exactly one match.
    ''' </summary>
    Private Function ColumnIndexExists(indexName As String) As Boolean
        Dim command As New DBCommand
        Dim sql As String = "SELECT COUNT(*) AS NUM"
        sql &= vbNewLine & "FROM sys.indexes"
        sql &= vbNewLine & "WHERE name = @INDEX_NAME"
        command.CommandText = sql

        Dim parameter As Parameter = New Parameter
        parameter.DataType = DataType.StringData
        parameter.Name = "@INDEX_NAME"
        parameter.Value = indexName
        command.Parameters.Add(parameter)

        Dim returnValue As Boolean
        If CInt(GetTable(command).Rows(0)("NUM")) = 1 Then
            returnValue = True
        Else
            returnValue = False
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Same pattern as ColumnIndexExists, limited to primary key constraints (type 'PK').
    ''' </summary>
    Private Function PrimaryKeyExists(keyName As String) As Boolean
        Dim command As New DBCommand
        Dim sql As String = "SELECT COUNT(*) AS NUM"
        sql &= vbNewLine & "FROM sys.key_constraints"
        sql &= vbNewLine & "WHERE type = 'PK'"
        sql &= vbNewLine & "AND name = @KEY_NAME"
        command.CommandText = sql

        Dim parameter As Parameter = New Parameter
        parameter.DataType = DataType.StringData
        parameter.Name = "@KEY_NAME"
        parameter.Value = keyName
        command.Parameters.Add(parameter)

        Dim returnValue As Boolean
        If CInt(GetTable(command).Rows(0)("NUM")) = 1 Then
            returnValue = True
        Else
            returnValue = False
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Looks the index up by IndexName and checks uniqueness against IndexType: NotUnique must be
    ''' non-unique, and every other type, PrimaryKey included, must be unique. NotFound when no
    ''' index has that name; more than one match throws.
    ''' </summary>
    Private Function VerifyColumnIndex(columnData As ColumnData) As TestResult Implements IDBAdapter.VerifyColumnIndex

        Dim command As New DBCommand
        Dim sql As String = "SELECT"
        sql &= vbNewLine & "is_unique"
        sql &= vbNewLine & "FROM sys.indexes"
        sql &= vbNewLine & "WHERE name = @INDEX_NAME"
        command.CommandText = sql

        Dim parameter As Parameter = New Parameter
        parameter.DataType = DataType.StringData
        parameter.Name = "@INDEX_NAME"
        parameter.Value = columnData.IndexName
        command.Parameters.Add(parameter)

        Dim dt As DataTable = GetTable(command)

        Select Case dt.Rows.Count
            Case 0
                Return New TestResult(TestResultType.NotFound, "Index does not exist.")
            Case 1
                If columnData.IndexType = IndexType.NotUnique Then
                    If Not CBool(dt.Rows(0)("is_unique")) Then
                        Return New TestResult(TestResultType.Passed, "Valid index found.")
                    Else
                        Return New TestResult(TestResultType.NotPassed, "Invalid index found. Created index is unique.")
                    End If
                ElseIf CBool(dt.Rows(0)("is_unique")) Then
                    Return New TestResult(TestResultType.Passed, "Valid index found.")
                Else
                    Return New TestResult(TestResultType.NotPassed, "Invalid index found. Created index is not unique.")
                End If
            Case Else
                Throw New DBExecutionException("VerifyColumnIndex: select returned more than 1 row.", command)
        End Select

    End Function

    ''' <summary>
    ''' Builds DDL for columnData.IndexType: a clustered primary key constraint, or a unique or
    ''' non-unique nonclustered index on the PRIMARY filegroup. Names are bracketed directly instead
    ''' of through LeftQuote and RightQuote.
    ''' </summary>
    Private Sub AddColumnIndex(columnData As ColumnData) Implements IDBAdapter.AddColumnIndex
        Dim sql As String
        Select Case columnData.IndexType
            Case IndexType.PrimaryKey
                ' ALTER TABLE [table]
                ' ADD CONSTRAINT [indexname] PRIMARY KEY CLUSTERED ([column]);
                ' GO

                sql = "ALTER TABLE [" & columnData.TableName & "]"
                sql &= vbNewLine & "ADD CONSTRAINT [" & columnData.IndexName _
                    & "] PRIMARY KEY CLUSTERED ([" & columnData.DataField.ColumnName & "]);"
            Case IndexType.Unique
                ' CREATE UNIQUE NONCLUSTERED INDEX [index]
                ' ON [table] ([column])
                ' ON [PRIMARY]
                ' GO

                sql = "CREATE UNIQUE NONCLUSTERED INDEX [" & columnData.IndexName & "]"
                sql &= vbNewLine & "On [" & columnData.TableName _
                    & "] ([" & columnData.DataField.ColumnName & "])"
                sql &= vbNewLine & "On [PRIMARY];"
            Case IndexType.NotUnique
                ' CREATE NONCLUSTERED INDEX [index]
                ' ON [table] ([column])
                ' ON [PRIMARY]
                ' GO

                sql = "CREATE NONCLUSTERED INDEX [" & columnData.IndexName & "]"
                sql &= vbNewLine & "On [" & columnData.TableName _
                    & "] ([" & columnData.DataField.ColumnName & "])"
                sql &= vbNewLine & "On [PRIMARY];"
            Case Else
                Throw New StandardException("AddColumnIndex: Unexpected IndexType: " & columnData.IndexType.ToString)
        End Select

        Execute(sql)
    End Sub

    ''' <summary>
    ''' A primary key is a constraint and needs ALTER TABLE ... DROP CONSTRAINT, while other indexes
    ''' use DROP INDEX ... ON table.
    ''' </summary>
    Private Sub DropColumnIndex(columnData As ColumnData) Implements IDBAdapter.DropColumnIndex
        If columnData.IndexType = IndexType.PrimaryKey Then
            DropPrimaryKey(columnData.IndexName, columnData.TableName)
        Else
            DropColumnIndex(columnData.IndexName, columnData.TableName)
        End If
    End Sub

    Private Sub DropColumnIndex(indexName As String, tableName As String)
        Dim sql As String = "DROP INDEX [" & indexName & "]"
        sql &= vbNewLine & "ON [" & tableName & "];"
        Execute(sql)
    End Sub

    Private Sub DropPrimaryKey(keyName As String, tableName As String)
        Dim sql As String = "ALTER TABLE [" & tableName & "]"
        sql &= vbNewLine & "DROP CONSTRAINT [" & keyName & "];"
        Execute(sql)
    End Sub

    ''' <summary>
    ''' Reads the live rules from information_schema.REFERENTIAL_CONSTRAINTS and compares them:
    ''' Restricted must show NO ACTION, Cascade must show CASCADE. Other rule values, such as None,
    ''' are not checked.
    ''' </summary>
    Private Function VerifyForeignKey(idColumnData As IDColumnData) As TestResult Implements IDBAdapter.VerifyForeignKey
        Dim foreignKeyInfo As ForeignKeyInfo = GetForeignKeyInfo(idColumnData.Identifier(IdentifierType.ForeignKey))
        Dim errorList As New List(Of String)

        If foreignKeyInfo Is Nothing Then
            Return New TestResult(TestResultType.NotFound, "ForeignKey does Not exist.")
        End If

        Select Case idColumnData.IDDataField.ForeignKeyUpdateRule
            Case ForeignKey.Restricted
                If foreignKeyInfo.UPDATE_RULE <> "NO ACTION" Then
                    errorList.Add("Incorrect update rule: " & foreignKeyInfo.UPDATE_RULE)
                End If
            Case ForeignKey.Cascade
                If foreignKeyInfo.UPDATE_RULE <> "CASCADE" Then
                    errorList.Add("Incorrect update rule: " & foreignKeyInfo.UPDATE_RULE)
                End If
        End Select

        Select Case idColumnData.IDDataField.ForeignKeyDeleteRule
            Case ForeignKey.Restricted
                If foreignKeyInfo.DELETE_RULE <> "NO ACTION" Then
                    errorList.Add("Incorrect delete rule: " & foreignKeyInfo.DELETE_RULE)
                End If
            Case ForeignKey.Cascade
                If foreignKeyInfo.DELETE_RULE <> "CASCADE" Then
                    errorList.Add("Incorrect delete rule: " & foreignKeyInfo.DELETE_RULE)
                End If
        End Select

        If errorList.Count = 0 Then
            Return New TestResult(TestResultType.Passed, "Foreign key matches definition.")
        Else
            Return New TestResult(TestResultType.NotPassed, String.Join(vbNewLine, errorList))
        End If
    End Function

    Private Function GetForeignKeyInfo(keyName As String) As ForeignKeyInfo
        Dim command As New DBCommand
        Dim sql As String
        Dim keyInfo As New ForeignKeyInfo

        ' An empty identifier means there is no key name to look up, so the query is skipped and
        ' Nothing is returned, the same as not found.
        If keyName = "" Then
            Return Nothing
        End If

        ' The extra line breaks in this SQL text are just whitespace to the server.
        sql = "SELECT" & vbNewLine

        sql &= vbNewLine & "UPDATE_RULE," & vbNewLine
        sql &= vbNewLine & "DELETE_RULE"
        sql &= vbNewLine & "FROM information_schema.REFERENTIAL_CONSTRAINTS" & vbNewLine
        sql &= vbNewLine & "WHERE CONSTRAINT_NAME = @CONSTRAINT_NAME" & vbNewLine

        command.CommandText = sql

        Dim parameter As Parameter = New Parameter
        parameter.DataType = DataType.StringData
        parameter.Name = "@CONSTRAINT_NAME"
        parameter.Value = keyName
        command.Parameters.Add(parameter)

        Dim dt As DataTable = GetTable(command)

        Select Case dt.Rows.Count
            Case 0
                Return Nothing
            Case 1
                Dim dr As DataRow = dt.Rows(0)
                keyInfo.UPDATE_RULE = dr("UPDATE_RULE").ToString
                keyInfo.DELETE_RULE = dr("DELETE_RULE").ToString

                Return keyInfo
            Case Else
                Throw New DBExecutionException("GetForeignKeyInfo: SELECT returned more than 1 row.", command)
        End Select
    End Function

    ''' <summary>
    ''' When both delete and update rules are None, no constraint is created. Otherwise Cascade adds
    ''' ON ... CASCADE and Restricted adds nothing, leaving SQL Server's NO ACTION default that
    ''' VerifyForeignKey expects. E.g. delete Cascade with update Restricted gives only ON DELETE
    ''' CASCADE.
    ''' </summary>
    Private Sub AddForeignKey(idColumnData As IDColumnData) Implements IDBAdapter.AddForeignKey
        Dim lQuote As String = LeftQuote
        Dim rQuote As String = RightQuote

        ' ALTER TABLE [tabe]
        ' ADD CONSTRAINT [constraint]
        ' FOREIGN KEY ([column])
        ' REFERENCES [table] ([column])
        ' ON DELETE CASCADE
        ' ON UPDATE CASCADE
        ' GO

        If idColumnData.IDDataField.ForeignKeyDeleteRule = ForeignKey.None AndAlso
            idColumnData.IDDataField.ForeignKeyUpdateRule = ForeignKey.None Then

            Exit Sub
        End If

        Dim sql As String
        sql = "ALTER TABLE " & lQuote & idColumnData.TableName & rQuote
        sql &= vbNewLine & "ADD CONSTRAINT " & lQuote & idColumnData.Identifier(IdentifierType.ForeignKey) & rQuote
        sql &= vbNewLine & "FOREIGN KEY (" & lQuote & idColumnData.DataField.ColumnName & rQuote & ")"
        sql &= vbNewLine & "REFERENCES " & lQuote & idColumnData.ForeignTableName & rQuote & " (" & lQuote & idColumnData.ForeignColumnName & rQuote & ")"
        Select Case idColumnData.IDDataField.ForeignKeyDeleteRule
            Case ForeignKey.Restricted
                ' =Do nothing. "NO ACTION", when no referenced value, is default when option is omitted.
            Case ForeignKey.Cascade
                sql &= vbNewLine & "On DELETE CASCADE"
        End Select
        Select Case idColumnData.IDDataField.ForeignKeyUpdateRule
            Case ForeignKey.Restricted
                ' =Do nothing. "NO ACTION", when no referenced value, is default when option is omitted.
            Case ForeignKey.Cascade
                sql &= vbNewLine & "On UPDATE CASCADE"
        End Select
        sql &= ";"

        Dim command As New DBCommand(sql)
        Execute(command)
    End Sub

    Private Sub DropForeignKey(idColumnData As IDColumnData) Implements IDBAdapter.DropForeignKey
        ' ALTER TABLE [tabe]
        ' DROP CONSTRAINT [constraint];
        ' GO

        Dim lQuote As String = LeftQuote
        Dim rQuote As String = RightQuote

        Dim sql As String = "ALTER TABLE " & lQuote & idColumnData.TableName & rQuote
        sql &= "DROP CONSTRAINT " & lQuote & idColumnData.Identifier(IdentifierType.ForeignKey) & rQuote & ";"
        Dim command As New DBCommand(sql)
        Execute(command)
    End Sub

    ''' <summary>
    ''' Counts objects of type TR with the given name in sys.objects; True only for exactly one.
    ''' </summary>
    Private Function TriggerExists(tabelName As String, triggerName As String) As Boolean Implements IDBAdapter.TriggerExists
        Dim command As New DBCommand
        Dim sql As String = "SELECT COUNT(*) AS NUM FROM sys.objects"
        sql &= vbNewLine & "WHERE [type] = 'TR'"
        sql &= vbNewLine & "AND name = @TriggerName"
        command.CommandText = sql

        Dim parameter As Parameter = New Parameter
        parameter.DataType = DataType.StringData
        parameter.Name = "@TriggerName"
        parameter.Value = triggerName
        command.Parameters.Add(parameter)

        Dim returnValue As Boolean
        If CInt(GetTable(command).Rows(0)("NUM")) = 1 Then
            returnValue = True
        Else
            returnValue = False
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Drops by bracketed name; a missing trigger surfaces as DBExecutionException from Execute.
    ''' </summary>
    Private Sub DropTrigger(tabelName As String, triggerName As String) Implements IDBAdapter.DropTrigger
        Dim lQuote As String = LeftQuote
        Dim rQuote As String = RightQuote
        Dim sql As String = "DROP TRIGGER " & lQuote & triggerName & rQuote
        Execute(sql)
    End Sub

    ''' <summary>
    ''' The foreign key is dropped first, then the ColumnData overload removes the primary key,
    ''' index and default. Each object is dropped only when it is found, so repeated calls do not
    ''' fail on objects that are already gone.
    ''' </summary>
    Private Sub DropM4IdentifierObjects(idColumnData As IDColumnData) Implements IDBAdapter.DropM4IdentifierObjects
        If GetForeignKeyInfo(idColumnData.Identifier(IdentifierType.ForeignKey)) IsNot Nothing Then
            DropForeignKey(idColumnData)
        End If

        DropM4IdentifierObjects(DirectCast(idColumnData, ColumnData))
    End Sub

    ''' <summary>
    ''' The default constraint is dropped only when its name equals Identifier(DefaultConstraint),
    ''' so a default created under another name stays in place.
    ''' </summary>
    Private Sub DropM4IdentifierObjects(columnData As ColumnData) Implements IDBAdapter.DropM4IdentifierObjects
        If PrimaryKeyExists(columnData.Identifier(IdentifierType.PrimaryKey)) Then
            DropPrimaryKey(columnData.Identifier(IdentifierType.PrimaryKey), columnData.TableName)
        End If

        If ColumnIndexExists(columnData.Identifier(IdentifierType.Index)) Then
            DropColumnIndex(columnData.Identifier(IdentifierType.Index), columnData.TableName)
        End If

        Dim defaultConstraint As DefaultConstraint = GetDefaultConstraint(columnData)
        If defaultConstraint IsNot Nothing AndAlso
            defaultConstraint.ConstraintName = columnData.Identifier(IdentifierType.DefaultConstraint) Then
            DropDefaultConstraint(columnData.TableName, defaultConstraint)
        End If
    End Sub

    ''' <summary>
    ''' A Guid is returned as it is; anything else goes through ToString and Guid.Parse, which
    ''' throws on text that is not a GUID.
    ''' </summary>
    Private Function ConvertToGuid(value As Object) As Guid Implements IDBAdapter.ConvertToGuid
        If (TypeOf value Is Guid) Then
            Return CType(value, Guid)
        Else
            Return Guid.Parse(value.ToString())
        End If
    End Function

    ''' <summary>
    ''' Does not throw: a Nothing value makes ToString fail and the catch returns False; otherwise
    ''' the result is Guid.TryParse's.
    ''' </summary>
    Private Function TryConvertToGuid(value As Object, ByRef guidValue As Guid) As Boolean Implements IDBAdapter.TryConvertToGuid
        Try
            If (TypeOf value Is Guid) Then
                guidValue = CType(value, Guid)
            Else
                Return Guid.TryParse(value.ToString(), guidValue)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function ConvertToString(value As Guid) As String Implements IDBAdapter.ConvertToString
        ' Comparing a Guid with Nothing tests for Guid.Empty, so Guid.Empty is returned as
        ' Nothing.
        If value = Nothing Then
            Return Nothing
        End If

        Return value.ToString
    End Function

    ''' <summary>
    ''' Runs two separate stages so the result tells which one failed: first only opening a
    ''' connection, then opening a fresh one and running SELECT NULL. It always uses its own
    ''' connections, never the transaction's, and reports failures as a TestResult instead of
    ''' throwing.
    ''' </summary>
    Friend Function Test() As TestResult Implements IDBAdapter.Test
        Dim oConn As SqlConnection = Nothing
        Dim oComm As SqlCommand = Nothing

        Try
            oConn = New SqlConnection(connectionString)
            oConn.Open()
        Catch ex As Exception
            Return New TestResult(TestResultType.NotPassed, "Open connection failed.", "Exception message: " & ex.Message)
        Finally
            ' The first connection is disposed here, so the second stage starts with a new one.
            If oConn IsNot Nothing Then
                oConn.Dispose()
            End If
        End Try

        Try
            oConn = New SqlConnection(connectionString)
            oConn.Open()

            oComm = New SqlCommand("SELECT NULL", oConn)
            oComm.ExecuteNonQuery()

            Return New TestResult(TestResultType.Passed, "Connection test passed.", "Open connection and SQL command successfully completed.")
        Catch ex As Exception
            Return New TestResult(TestResultType.NotPassed, "SQL command failed.",
                                  "Open connection successfully completed." & vbNewLine _
                                  & "SQL command failed." & vbNewLine _
                                  & vbNewLine _
                                  & "Exception message: " & ex.Message)
        Finally
            If oComm IsNot Nothing Then
                oComm.Dispose()
            End If
            If oConn IsNot Nothing Then
                oConn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns local time shifted by the server's offset, measured once per adapter. E.g. server
    ''' 10:00:05 against local 10:00:00 stores 5 seconds, and a later local 11:00:00 returns
    ''' 11:00:05; the query's round-trip time ends up in the offset.
    ''' </summary>
    Private ReadOnly Property ServerTime As DateTime Implements IDBAdapter.ServerTime
        Get
            If Not dbTimeSpan.HasValue Then
                ' Calulate DB server time difference once only.  
                Dim sql As String = "SELECT GETDATE()"
                ' Inside an open transaction this query also runs on the transaction's connection,
                ' through GetTable.
                Dim dt As DateTime = CDate(GetTable(sql).Rows(0)(0))
                dbTimeSpan = dt - Now
            End If

            Return Now.Add(dbTimeSpan.Value)
        End Get
    End Property

    ''' <summary>
    ''' Nothing until ServerTime first queries the server; then holds server time minus local time.
    ''' </summary>
    Private dbTimeSpan As TimeSpan?
End Class
