' Translates the application's database-neutral commands and schema definitions into MySQL
' statements and runs them through the MySql.Data connector, exposing them through IDBAdapter via
' private forwarding members. Queries and statements funnel into the private Execute and GetTable
' overloads, which convert a DBCommand into a MySqlCommand, take a connection from
' GetNewConnection and close it afterwards unless it belongs to the running transaction. The
' transConn field is the shared state: between BeginnTransaction and CommitTransaction or
' RollbackTransaction every command reuses its connection, and at other times each command opens
' its own. Schema work on tables, columns, indexes, foreign keys and triggers builds DDL text with
' backtick quoting and checks the existing structure with parameterised queries against
' information_schema. DBDefinition must be assigned before any call, because its setter derives
' the connection string and its SchemaName scopes every metadata query.
Imports System.ComponentModel
Imports MySql.Data.MySqlClient
Imports Microsoft.VisualBasic.FileIO
Imports GALNOTIA.Exceptions
Imports GALNOTIA.DBInterface
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.M4App

Partial Friend Class DBAdapter
   Implements IDBAdapter, IDisposable

#Region "IDisposable Support"
   Private disposedValue As Boolean ' To detect redundant calls

   ' IDisposable
   Protected Overridable Sub Dispose(disposing As Boolean)
      If Not Me.disposedValue Then
         If disposing Then
            If Me.transConn IsNot Nothing Then
               Me.transConn.Dispose()
               Me.transConn = Nothing
            End If

         End If
      End If
      Me.disposedValue = True
   End Sub

   ''' <summary>
   ''' Runs the managed cleanup and tells the garbage collector that no finalizer pass is needed for
   ''' this instance.
   ''' </summary>
   Private Overloads Sub IDisposable_Dispose() Implements IDisposable.Dispose
      Me.Dispose(True)
      GC.SuppressFinalize(Me)
   End Sub
#End Region


#Region "Properties, fields and methods"

   ''' <summary>
   ''' The setter derives connectionString from the definition at once, so the property must be
   ''' assigned before any command or Test call. Assigning Nothing fails on the GetConnectionString
   ''' call.
   ''' </summary>
   Friend Property DBDefinition As DBDefinition
      Get
         Return _DBDefinition
      End Get
      Set
         _DBDefinition = Value
         connectionString = Me._DBDefinition.GetConnectionString()
      End Set
   End Property
   Private _DBDefinition As DBDefinition
   Private connectionString As String
   ''' <summary>
   ''' Non-Nothing only between BeginnTransaction and the commit or rollback that clears it. While
   ''' it is set, GetNewConnection hands its connection to every command instead of opening a new
   ''' one.
   ''' </summary>
   Private transConn As TransConn

   ''' <summary>
   ''' Returns an open connection. Outside a transaction each call creates a fresh one that the
   ''' caller must close and dispose; inside a transaction it returns the shared transaction
   ''' connection. Any failure is wrapped in DBConnectionException with the definition attached, and
   ''' Execute and GetTable rethrow that type unchanged.
   ''' </summary>
   Private Function GetNewConnection() As MySqlConnection
      Try
         If Me.transConn Is Nothing Then
            GetNewConnection = New MySqlConnection(Me.connectionString)
            GetNewConnection.Open()
         Else
            GetNewConnection = Me.transConn.Connection
            ' The shared connection is opened here on first use or after it was closed; one that
            ' is already open is returned as it is.
            If GetNewConnection.State <> ConnectionState.Open Then
               GetNewConnection.Open()
            End If
         End If
      Catch ex As Exception
         Throw New DBConnectionException(ex.Message, Me._DBDefinition, ex)
      End Try
   End Function

   ''' <summary>
   ''' Only one transaction per adapter is allowed. A second call before commit or rollback throws
   ''' instead of replacing the running transaction.
   ''' </summary>
   Friend Sub BeginnTransaction()
      If Me.transConn IsNot Nothing Then
         Throw New StandardException("BeginnTransaction exception: Transaction already exists.")
      End If
      Me.transConn = New TransConn(Me.connectionString)
   End Sub
   Private Sub IDBAdapter_BeginnTransaction() Implements IDBAdapter.BeginnTransaction
      BeginnTransaction()
   End Sub

   Friend Sub CommitTransaction()
      ' Both the holder and its transaction must exist. If either is missing, no transaction was
      ' begun or it has already ended.
      If Me.transConn Is Nothing OrElse Me.transConn.Transaction Is Nothing Then
         Throw New StandardException("CommitTransaction exception: Transaction Is Nothing.")
      End If
      Me.transConn.Transaction.Commit()
      ' Clearing transConn returns the adapter to one connection per command and allows
      ' BeginnTransaction to be called again.
      DisposeTransConn()
   End Sub
   Private Sub IDBAdapter_CommitTransaction() Implements IDBAdapter.CommitTransaction
      CommitTransaction()
   End Sub

   Friend Sub RollbackTransaction()
      If Me.transConn Is Nothing OrElse Me.transConn.Transaction Is Nothing Then
         Throw New StandardException("RollbackTransaction exception: Transaction Is Nothing.")
      End If
      Me.transConn.Transaction.Rollback()
      DisposeTransConn()
   End Sub
   Private Sub IDBAdapter_RollbackTransaction() Implements IDBAdapter.RollbackTransaction
      RollbackTransaction()
   End Sub

   ''' <summary>
   ''' Disposes the transaction, closes and disposes the shared connection, then sets transConn to
   ''' Nothing. The cleanup runs only when a transaction object exists; otherwise transConn is left
   ''' as it is.
   ''' </summary>
   Private Sub DisposeTransConn()
      If Me.transConn IsNot Nothing AndAlso Me.transConn.Transaction IsNot Nothing Then
         If Me.transConn.Transaction IsNot Nothing Then
            CType(Me.transConn.Transaction, IDisposable).Dispose()
         End If
         If Me.transConn.Connection IsNot Nothing Then
            If Me.transConn.Connection.State = ConnectionState.Open Then
               Me.transConn.Connection.Close()
            End If
            Me.transConn.Connection.Dispose()
         End If
         CType(Me.transConn.Transaction, IDisposable).Dispose()
         Me.transConn = Nothing
      End If
   End Sub

   ''' <summary>
   ''' Upper bound of the MEDIUMTEXT range used by GetMyDBType and GetColumnType; longer strings map
   ''' to LONGTEXT.
   ''' </summary>
   Friend ReadOnly Property MaxStringSize As Integer
      Get
         Return MaxLengthMediumText
      End Get
   End Property

   ''' <summary>
   ''' Backticks are MySQL's identifier quotes. The DDL below wraps table, column, index and key
   ''' names with LeftQuote and RightQuote.
   ''' </summary>
   Private ReadOnly Property LeftQuote As String Implements IDBAdapter.LeftQuote
      Get
         Return "`"
      End Get
   End Property


   Private ReadOnly Property RightQuote As String Implements IDBAdapter.RightQuote
      Get
         Return "`"
      End Get
   End Property

   ''' <summary>
   ''' LIKE pattern characters: % matches any run of characters and _ matches exactly one.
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
   ''' Produces SQL text, not a value. The items are joined verbatim with commas, so each must
   ''' already be a valid SQL expression; for example, the items a and b give CONCAT(a,b).
   ''' </summary>
   Private Function IDBAdapter_Concat(values As List(Of String)) As String Implements IDBAdapter.Concat
      Return "CONCAT(" & String.Join(",", values) & ")"
   End Function

   ''' <summary>
   ''' Returns an expression that the server evaluates when the statement runs; no GUID is generated
   ''' on the client.
   ''' </summary>
   Private Function IDBAdapter_NewGuid() As String Implements IDBAdapter.NewGuid
      IDBAdapter_NewGuid = "UUID()"
   End Function

   ''' <summary>
   ''' Returns an expression for the server's current date and time, evaluated on the server when
   ''' the statement runs.
   ''' </summary>
   Private Function IDBAdapter_SystemDate() As String Implements IDBAdapter.SystemDate
      IDBAdapter_SystemDate = "NOW()"
   End Function

   ''' <summary>
   ''' Copies the text, type, timeout and each parameter into a new MySqlCommand that has no
   ''' connection yet; Execute and GetTable attach one later.
   ''' </summary>
   Private Function GetMySQLCommand(ByVal command As DBCommand) As MySqlCommand
      Dim myCommand As MySqlCommand
      Dim myParameter As MySqlParameter

      myCommand = New MySqlCommand()
      myCommand.CommandText = command.CommandText
      myCommand.CommandType = command.CommandType
      myCommand.CommandTimeout = command.CommandTimeout
      For Each Parameter As Parameter In command.Parameters
         myParameter = New MySqlParameter()
         myParameter.Direction = Parameter.Direction
         ' Time values are parsed with the invariant culture into a TimeSpan, so the Time
         ' parameter receives a TimeSpan rather than a string; for example, "13:45:00" becomes 13
         ' h 45 min. A Nothing value skips parsing and passes through unchanged.
         If Parameter.DataType = DataType.TimeData AndAlso Parameter.Value IsNot Nothing Then
            myParameter.Value = TimeSpan.Parse(Parameter.Value.ToString(), InvariantCulture)
         Else
            myParameter.Value = Parameter.Value
         End If
         myParameter.ParameterName = Parameter.Name
         ' The size only matters for strings, where it selects the MySQL text type.
         myParameter.MySqlDbType = GetMyDBType(Parameter.DataType, Parameter.Size)
         myCommand.Parameters.Add(myParameter)
      Next Parameter

      GetMySQLCommand = myCommand
   End Function

   ''' <summary>
   ''' Maps the neutral DataType to a connector type. Any type not listed throws
   ''' UnexpectedDataTypeException.
   ''' </summary>
   Private Function GetMyDBType(ByVal dataType As DataType, ByVal size As Long) As MySqlDbType
      Select Case dataType
         ' Auto-increment and integer parameters are both sent as 64-bit values, whatever INT or
         ' BIGINT column GetColumnType created.
         Case DataType.AutoIncrementData
            GetMyDBType = MySqlDbType.Int64
         Case DataType.BooleanData
            GetMyDBType = MySqlDbType.Bit
         Case DataType.DateTimeData
            GetMyDBType = MySqlDbType.DateTime
         Case DataType.DateData
            GetMyDBType = MySqlDbType.Date
         Case DataType.TimeData
            GetMyDBType = MySqlDbType.Time
         Case DataType.DecimalData
            GetMyDBType = MySqlDbType.Decimal
         Case DataType.GUIDData
            GetMyDBType = MySqlDbType.Guid
         Case DataType.IntegerData
            GetMyDBType = MySqlDbType.Int64
         Case DataType.StringData
            Select Case size
               ' The Case Is <= tests are evaluated in order, so a size equal to a bound takes
               ' that bound's type. A size exactly at MaxLengthText maps to Text, one above it to
               ' MediumText, and 0 or a negative size falls into VarString.
               Case Is <= MaxLengthVarChar
                  GetMyDBType = MySqlDbType.VarString
               Case Is <= MaxLengthText
                  GetMyDBType = MySqlDbType.Text
               Case Is <= MaxLengthMediumText
                  GetMyDBType = MySqlDbType.MediumText
               Case Else
                  GetMyDBType = MySqlDbType.LongText
            End Select
         Case DataType.ImagePathData
            GetMyDBType = MySqlDbType.VarString
         Case Else
            Throw New UnexpectedDataTypeException(dataType)
      End Select
   End Function

#End Region

#Region "Execute data manipulation commands"

   ''' <summary>
   ''' Wraps raw SQL text in a parameterless text command. The DDL builders in this class run their
   ''' statements through here.
   ''' </summary>
   Friend Function Execute(ByVal commandText As String) As Integer
      Dim command As New DBCommand()
      command.CommandText = commandText
      command.CommandType = CommandType.Text
      Execute = Execute(command)
   End Function
   Private Function IDBAdapter_Execute(ByVal commandText As String) As Integer Implements IDBAdapter.Execute
      Return Execute(commandText)
   End Function


   ''' <summary>
   ''' Conversion happens before the worker overload's Try block, so errors raised during
   ''' conversion, such as an unparsable time value or an unknown data type, reach the caller
   ''' without DBExecutionException wrapping.
   ''' </summary>
   Friend Function Execute(ByVal command As DBCommand) As Integer
      Dim myCommand As MySqlCommand

      myCommand = GetMySQLCommand(command)
      Execute = Execute(myCommand, command)
   End Function
   Private Function IDBAdapter_Execute(command As DBCommand) As Integer Implements IDBAdapter.Execute
      Return Execute(command)
   End Function

   ''' <summary>
   ''' Returns ExecuteNonQuery's count of affected rows. Connection failures keep their
   ''' DBConnectionException type so callers can tell them apart; any other error becomes
   ''' DBExecutionException carrying the original command and the definition.
   ''' </summary>
   Private Function Execute(ByVal myCommand As MySqlCommand, ByVal command As DBCommand) As Integer
      Try
         myCommand.Connection = GetNewConnection()
         Execute = myCommand.ExecuteNonQuery()
      Catch ex As Exception
         If TypeOf ex Is DBConnectionException Then
            Throw
         Else
            Throw New DBExecutionException(ex.Message, command, Me._DBDefinition, ex)
         End If
      Finally
         If myCommand IsNot Nothing Then
            If myCommand.Connection IsNot Nothing Then
               ' The connection is closed and disposed only when it belongs to this call. The
               ' transaction connection must stay open for the later commands of the same
               ' transaction, and only DisposeTransConn releases it.
               If Me.transConn Is Nothing OrElse myCommand.Connection IsNot Me.transConn.Connection Then
                  If myCommand.Connection.State = ConnectionState.Open Then
                     myCommand.Connection.Close()
                  End If
                  myCommand.Connection.Dispose()
               End If
            End If
            ' The command object is disposed whether or not a transaction is running.
            myCommand.Dispose()
         End If
      End Try
   End Function

#End Region

#Region "Execute data retrieval commands"

   ''' <summary>
   ''' Wraps a query in a DBCommand without parameters; CommandType keeps the DBCommand default.
   ''' </summary>
   Friend Function GetTable(ByVal sql As String) As DataTable
      Dim command As New DBCommand()
      command.CommandText = sql
      GetTable = GetTable(command)
   End Function
   Private Function IDBAdapter_GetTable(ByVal sql As String) As DataTable Implements IDBAdapter.GetTable
      Return GetTable(sql)
   End Function


   Friend Function GetTable(ByVal command As DBCommand) As DataTable
      Dim myCommand As MySqlCommand

      myCommand = GetMySQLCommand(command)
      GetTable = GetTable(myCommand, command)
   End Function
   Private Function IDBAdapter_GetTable(command As DBCommand) As DataTable Implements IDBAdapter.GetTable
      Return GetTable(command)
   End Function

   ''' <summary>
   ''' Uses the same connection and exception rules as the Execute worker, but fills a DataTable
   ''' through MySqlDataAdapter instead of counting affected rows.
   ''' </summary>
   Private Function GetTable(ByVal myCommand As MySqlCommand, ByVal command As DBCommand) As DataTable
      Dim adapter As MySqlDataAdapter = Nothing
      Dim dataTable2 As New DataTable()

      Try
         myCommand.Connection = GetNewConnection()
         adapter = New MySqlDataAdapter(myCommand)
         ' The connection is already open, so Fill uses it as it is and leaves closing to the
         ' Finally block below.
         adapter.Fill(dataTable2)
         GetTable = dataTable2
      Catch ex As Exception
         If TypeOf ex Is DBConnectionException Then
            Throw
         Else
            Throw New DBExecutionException(ex.Message, command, Me._DBDefinition, ex)
         End If
      Finally
         If myCommand IsNot Nothing Then
            If myCommand.Connection IsNot Nothing Then
               If Me.transConn Is Nothing OrElse myCommand.Connection IsNot Me.transConn.Connection Then
                  If myCommand.Connection.State = ConnectionState.Open Then
                     myCommand.Connection.Close()
                  End If
                  myCommand.Connection.Dispose()
               End If
            End If
            myCommand.Dispose()
         End If
         If adapter IsNot Nothing Then
            adapter.Dispose()
         End If
         If dataTable2 IsNot Nothing Then
            dataTable2.Dispose()
         End If
      End Try
   End Function

#End Region

#Region "Data definitions"

   ''' <summary>
   ''' Counts matching rows in information_schema.TABLES within the configured schema only, so a
   ''' table with the same name in another schema is not seen. The parameters are added in a
   ''' different order than they appear in the SQL; binding is by name.
   ''' </summary>
   Private Function TableExists(tableName As String) As Boolean Implements IDBAdapter.TableExists
      Dim command As New DBCommand()
      Dim parameter As Parameter
      Dim sql As String

      sql = "SELECT COUNT(*) AS NUM"
      sql &= vbCrLf & "FROM information_schema.TABLES"
      sql &= vbCrLf & "WHERE TABLE_SCHEMA = @TABLE_SCHEMA"
      sql &= vbCrLf & "And TABLE_NAME = @TABLE_NAME"

      command.CommandText = sql

      parameter = New Parameter()
      parameter.DataType = DataType.StringData
      parameter.Name = "@TABLE_NAME"
      parameter.Value = tableName
      command.Parameters.Add(parameter)
      parameter = New Parameter()
      parameter.DataType = DataType.StringData
      parameter.Name = "@TABLE_SCHEMA"
      parameter.Value = Me.DBDefinition.SchemaName
      command.Parameters.Add(parameter)

      ' COUNT(*) always returns exactly one row, so Rows(0) exists even when nothing matches.
      If CInt(GetTable(command).Rows(0).Item("NUM")) = 1 Then
         Return True
      Else
         Return False
      End If
   End Function


   ''' <summary>
   ''' Returns False without changing anything when the target name is already taken; otherwise
   ''' renames and returns True. The source table is not checked first, so a missing source surfaces
   ''' as DBExecutionException from Execute.
   ''' </summary>
   Private Function IDBAdapter_RenameTable(ByVal tableName As String, ByVal newTableName As String) As Boolean Implements IDBAdapter.RenameTable
      Dim sql As String

      If TableExists(newTableName) Then
         ' New table name already exists; no action
         Return False
      Else
         sql = "ALTER TABLE " & LeftQuote & tableName & RightQuote
         sql &= vbCrLf & "RENAME To " & LeftQuote & newTableName & RightQuote & ";"
         Execute(sql)
         Return True
      End If
   End Function


   ''' <summary>
   ''' No IF EXISTS is used, so a missing table surfaces as DBExecutionException.
   ''' </summary>
   Private Sub IDBAdapter_DropTable(ByVal tableName As String) Implements IDBAdapter.DropTable
      Dim sql As String

      sql = "DROP TABLE " & LeftQuote & tableName & RightQuote & ";"
      Execute(sql)
   End Sub

#End Region

#Region "Data field definitions"

   ''' <summary>
   ''' Existence means GetColumnInformation found exactly one matching row; more than one row throws
   ''' there instead.
   ''' </summary>
   Private Function IDBAdapter_ColumnExists(tableName As String, columnName As String) As Boolean Implements IDBAdapter.ColumnExists
      If GetColumnInformation(tableName, columnName) Is Nothing Then
         Return False
      Else
         Return True
      End If
   End Function

   ''' <summary>
   ''' CHANGE COLUMN renames and redefines in one statement, so the full definition is rebuilt from
   ''' the field's settings. CreatedColumnName is the name currently on the server and ColumnName
   ''' the new one. Passing False applies NOT NULL immediately where the field requires it.
   ''' </summary>
   Private Sub IDBAdapter_RenameColumn(columnData As ColumnData) Implements IDBAdapter.RenameColumn
      Dim sql As String
      Dim columnDefinition As String

      columnDefinition = GetColumnType(columnData, False)
      sql = "ALTER TABLE " & LeftQuote & columnData.TableName & RightQuote _
      & " CHANGE COLUMN " & LeftQuote & columnData.DataField.CreatedColumnName & RightQuote _
      & " " & LeftQuote & columnData.DataField.ColumnName & RightQuote _
      & " " & columnDefinition & ";"
      Execute(sql)
   End Sub

   ''' <summary>
   ''' Reads the live nullability from information_schema. A missing column throws instead of
   ''' returning False.
   ''' </summary>
   Private Function IDBAdapter_ColumnIsNullable(columnData As ColumnData) As Boolean Implements IDBAdapter.ColumnIsNullable
      Dim columnInfo As ColumnInfo

      columnInfo = GetColumnInformation(columnData.TableName, columnData.DataField.ColumnName)
      If columnInfo Is Nothing Then
         Throw New Exception("M4MsSqplAdapter.DBAdapter.ColumnIsNullable: " _
                             & "Column not found. " _
                             & "TableName: " & columnData.TableName & " " _
                             & "ColunmName: " & columnData.DataField.ColumnName & ".")
      Else
         IDBAdapter_ColumnIsNullable = columnInfo.IsNullable
      End If
   End Function

   ''' <summary>
   ''' Compares the live column with its definition and collects one message per mismatch instead of
   ''' stopping at the first. It checks type and size by DataType, then the default (trigger
   ''' presence for GUIDs, DEFAULT text otherwise), then nullability. A missing column returns
   ''' NotFound before any check.
   ''' </summary>
   Private Function IDBAdapter_VerifyColumn(columnData As ColumnData) As TestResult Implements IDBAdapter.VerifyColumn
      Dim columnInfo As ColumnInfo
      Dim messages As List(Of String)
      Dim decimalProperties As DecimalProperties
      Dim integerProperties As IntegerProperties
      Dim stringProperties As StringProperties
      Dim defaultValueString As String

      columnInfo = GetColumnInformation(columnData.TableName, columnData.DataField.ColumnName)

      messages = New List(Of String)
      If columnInfo Is Nothing Then
         Return New TestResult(TestResultType.NotFound, "Column does Not exist.")
      Else
         Select Case columnData.DataField.DataType
            Case DataType.AutoIncrementData
               ' Autoincrement column
               If columnInfo.EXTRA <> "auto_increment" Then messages.Add("Data type Is Not auto increment.")
            Case DataType.BooleanData
               ' tinyint(1)
               If columnInfo.DATA_TYPE <> "tinyint" Then messages.Add("Data type Is Not tinyint.")
            Case DataType.DateTimeData
               If columnInfo.DATA_TYPE <> "datetime" Then messages.Add("Data type is not datetime.")
            Case DataType.DateData
               If columnInfo.DATA_TYPE <> "date" Then messages.Add("Data type is not date.")
            Case DataType.TimeData
               If columnInfo.DATA_TYPE <> "time" Then messages.Add("Data type is not time.")
            Case DataType.DecimalData
               If columnInfo.DATA_TYPE <> "decimal" Then
                  messages.Add("Data type is not decimal.")
               Else
                  decimalProperties = CType(columnData.DataField.DataProperties, DecimalProperties)
                  ' NUMERIC_PRECISION is the total digit count and NUMERIC_SCALE the digits after
                  ' the point, matching DECIMAL(Size,Decimals) from GetColumnType; for example,
                  ' DECIMAL(10,2) reports 10 and 2.
                  If columnInfo.NUMERIC_PRECISION <> decimalProperties.Size Then
                     messages.Add("Incorrect size. Defined size: " & decimalProperties.Size.ToString(CurrentCulture) _
                                  & " Current size: " & columnInfo.NUMERIC_PRECISION.ToString(CurrentCulture))
                  End If
                  If columnInfo.NUMERIC_SCALE <> decimalProperties.Decimals Then
                     messages.Add("Incorrect number of decimal places. Defined decimal places: " & decimalProperties.Decimals.ToString(CurrentCulture) _
                                  & " Current decimal places: " & columnInfo.NUMERIC_SCALE.ToString(CurrentCulture))
                  End If
               End If
            Case DataType.GUIDData
               ' Check column type
               If columnInfo.DATA_TYPE <> "char" Then
                  messages.Add("Data type for guid is not char.")
               ElseIf columnInfo.CHARACTER_MAXIMUM_LENGTH <> 36L Then
                  messages.Add("Incorrect length of guid column. " _
                               & "Required length: 36" _
                               & " Current length: " & columnInfo.CHARACTER_MAXIMUM_LENGTH)
               End If
            Case DataType.IntegerData
               integerProperties = CType(columnData.DataField.DataProperties, IntegerProperties)
               ' Uses the same bound as GetColumnType: a range beyond ±Integer.MaxValue needs
               ' bigint. MaxValue 3,000,000,000 expects bigint, 0 to 1000 expects int, and
               ' MinValue equal to Integer.MinValue also expects bigint because it lies one below
               ' -Integer.MaxValue.
               If integerProperties.MaxValue > Integer.MaxValue OrElse integerProperties.MinValue < -Integer.MaxValue Then
                  If columnInfo.DATA_TYPE <> "bigint" Then
                     messages.Add("Data type is not bigint.")
                  End If
               Else
                  If columnInfo.DATA_TYPE <> "int" Then
                     messages.Add("Data type is not int.")
                  End If
               End If
            Case DataType.StringData
               stringProperties = CType(columnData.DataField.DataProperties, StringProperties)
               ' The branch chosen mirrors GetColumnType, so a column created there passes here.
               ' NVARCHAR is created as varchar with the utf8 character set, which is what the
               ' first branch checks. Only that branch compares the length, because the TEXT types
               ' have fixed maxima.
               Select Case stringProperties.MaxLength
                  Case Is <= MaxLengthVarChar
                     If columnInfo.DATA_TYPE <> "varchar" OrElse columnInfo.CHARACTER_SET_NAME <> "utf8" Then
                        messages.Add("Data type is not nvarchar.")
                     ElseIf columnInfo.CHARACTER_MAXIMUM_LENGTH <> stringProperties.MaxLength Then
                        messages.Add("Incorrect length. Defined length: " & stringProperties.MaxLength _
                                     & " Current length: " & columnInfo.CHARACTER_MAXIMUM_LENGTH.ToString(CurrentCulture))
                     End If
                  Case Is <= MaxLengthText
                     If columnInfo.DATA_TYPE <> "text" Then
                        messages.Add("Data type is not text.")
                     End If
                  Case Is <= MaxLengthMediumText
                     If columnInfo.DATA_TYPE <> "mediumtext" Then
                        messages.Add("Data type is not mediumtext.")
                     End If
                  Case Else
                     If columnInfo.DATA_TYPE <> "longtext" Then
                        messages.Add("Data type is not longtext.")
                     End If
               End Select
            Case DataType.ImagePathData
               If columnInfo.DATA_TYPE <> "varchar" OrElse columnInfo.CHARACTER_SET_NAME <> "utf8" Then
                  messages.Add("Data type is not nvarchar.")
               ElseIf columnInfo.CHARACTER_MAXIMUM_LENGTH <> columnData.DataField.DataProperties.Size Then
                  messages.Add("Incorrect length. Defined length: " & columnData.DataField.DataProperties.Size _
                               & " Current length: " & columnInfo.CHARACTER_MAXIMUM_LENGTH.ToString(CurrentCulture))
               End If
            Case Else
               Throw New StandardException("Unexpected DataType: " & columnData.DataField.DataType.ToString())
         End Select
         ' A generated GUID default is a BEFORE INSERT trigger, not a column default (see
         ' SetGUIDTrigger), so the trigger's presence must match NewGuidIsDefaultValue in both
         ' directions.
         If columnData.DataField.DataType = DataType.GUIDData Then
            Dim guidProperties As GuidProperties

            guidProperties = CType(columnData.DataField.DataProperties, GuidProperties)
            Dim triggerExists As Boolean = Me.TriggerExists(columnData.TableName, columnData.Identifier(IdentifierType.Trigger))
            If guidProperties.NewGuidIsDefaultValue Then
               If Not triggerExists Then
                  messages.Add("New Guid is defined as default value, but trigger " &
                               columnData.Identifier(IdentifierType.Trigger) & " to set new Guid was not found.")
               End If
            Else
               If triggerExists Then
                  messages.Add("New Guid is not defined as default value, but trigger " &
                               columnData.Identifier(IdentifierType.Trigger) & " to set new Guid was found.")
               End If
            End If
         Else
            ' Without delimiters the expected text has the bare form the server reports, and
            ' GetColumnInformation reduces the live value to the same form. A field with no
            ' default yields Nothing, which VB's string comparison treats as equal to the empty
            ' text a NULL default becomes.
            defaultValueString = GetDefaultValueString(columnData, False)
            If columnInfo.COLUMN_DEFAULT <> defaultValueString Then
               messages.Add("Incorrect default value. Defined default: " & NothingToString(defaultValueString) _
                            & " Current default: " & NothingToString(columnInfo.COLUMN_DEFAULT))
            End If
         End If
         ' Nullability is compared in both directions, separately from the default checks above.
         If columnData.IsNullable Then
            If Not columnInfo.IsNullable Then messages.Add("Nullable defined, but column is not nullable.")
         Else
            If columnInfo.IsNullable Then messages.Add("Not nullable defined, but column is nullable.")
         End If
         If messages.Count = 0 Then
            Return New TestResult(TestResultType.Passed, "Column matches definition.")
         Else
            Return New TestResult(TestResultType.NotPassed, String.Join(vbCrLf, messages))
         End If
      End If
   End Function

   ''' <summary>
   ''' Builds the default either as a SQL literal for DDL (addStringDelimiter True, which quotes
   ''' dates, times and strings) or as the bare text the server reports, for VerifyColumn. Booleans
   ''' become 1 or 0. A Nothing or empty default goes to the CURRENT_TIMESTAMP or Nothing branch.
   ''' </summary>
   Private Function GetDefaultValueString(ByVal columnData As ColumnData, ByVal addStringDelimiter As Boolean) As String
      If columnData.DataField.DefaultValue IsNot Nothing AndAlso columnData.DataField.DefaultValue.ToString() <> "" Then
         ' Fixed default value
         Select Case columnData.DataField.DataType
            Case DataType.BooleanData
               If DirectCast(columnData.DataField.DefaultValue, Boolean) Then
                  Return "1"
               Else
                  Return "0"
               End If
            Case DataType.IntegerData
               ' Convert.ToInt64 accepts any numeric or numeric-string default, and invariant
               ' formatting gives plain digits with a leading minus, for example -42.
               Return (Convert.ToInt64(columnData.DataField.DefaultValue)).ToString(InvariantCulture)
            Case DataType.DecimalData
               ' Invariant formatting with the defined decimal places, as the server reports it:
               ' 12.5 with 2 decimals becomes "12.50" and never "12,50".
               Return (CDec(columnData.DataField.DefaultValue)).ToString("F" & CType(columnData.DataField.DataProperties, DecimalProperties).Decimals, InvariantCulture)
            Case DataType.DateTimeData
               ' The escaped separators keep the output in year-month-day order with 24-hour time,
               ' whatever date separators the current culture uses.
               Dim dateValue As Date = CDate(columnData.DataField.DefaultValue)
               If addStringDelimiter Then
                  Return "'" & dateValue.ToString("yyyy\-MM\-dd\ HH\:mm\:ss") & "'"
               Else
                  Return dateValue.ToString("yyyy\-MM\-dd\ HH\:mm\:ss")
               End If
            Case DataType.DateData
               Dim dateValue As Date = CDate(columnData.DataField.DefaultValue)
               If addStringDelimiter Then
                  Return "'" & dateValue.ToString("yyyy\-MM\-dd") & "'"
               Else
                  Return dateValue.ToString("yyyy\-MM\-dd")
               End If
            Case DataType.TimeData
               ' hh\:mm\:ss writes hours, minutes and seconds as two digits each; for example, a
               ' default of 7:5:0 becomes 07:05:00.
               Dim timeValue As TimeSpan = TimeSpan.Parse(columnData.DataField.DefaultValue.ToString())
               If addStringDelimiter Then
                  Return "'" & timeValue.ToString("hh\:mm\:ss") & "'"
               Else
                  Return timeValue.ToString("hh\:mm\:ss")
               End If
            ' Strings are wrapped in single quotes only for DDL; GetColumnInformation removes
            ' these quotes from the live value, so VerifyColumn compares bare text.
            Case DataType.StringData, DataType.ImagePathData
               If addStringDelimiter Then
                  Return "'" & columnData.DataField.DefaultValue.ToString() & "'"
               Else
                  Return columnData.DataField.DefaultValue.ToString()
               End If
            Case Else
               Throw New UnexpectedDataTypeException("M4MySqlAdapter.DBAdapter.GetDefaultValueString: " _
                                                     & "Unexpected data type for default value.", columnData.DataField.DataType)
         End Select
      Else
         ' No fixed default value
         If columnData.DataField.DataType = DataType.DateTimeData OrElse columnData.DataField.DataType = DataType.DateData Then
            ' Only date kinds can default to the server time. The keyword is returned without
            ' quotes in both modes, so DDL treats it as an expression, and GetColumnInformation
            ' maps the other function spelling to the same text.
            If CType(columnData.DataField.DataProperties, DateProperties).SystemDateIsDefaultValue Then
               ' SystemDate is default
               Return "CURRENT_TIMESTAMP"
            End If
         End If
         ' New GUID or NULL
         Return Nothing
      End If
   End Function

   ''' <summary>
   ''' Renders an absent default as the word Nothing, so mismatch messages show a visible value.
   ''' </summary>
   Private Function NothingToString(ByVal value As Object) As String
      If value Is Nothing OrElse value.ToString() = "" Then
         Return "Nothing"
      Else
         Return value.ToString()
      End If
   End Function

   ''' <summary>
   ''' Reads one column's metadata from information_schema.COLUMNS in the configured schema and
   ''' brings it into the form VerifyColumn expects. The type, extra and character set are
   ''' lower-cased, and quoted defaults are unwrapped. Returns Nothing when no row matches and
   ''' throws when more than one does.
   ''' </summary>
   Private Function GetColumnInformation(ByVal tableName As String, ByVal columnName As String) As ColumnInfo
      Dim command As New DBCommand()
      Dim parameter As Parameter
      Dim sql As String
      Dim dataTable2 As DataTable
      Dim dataRow2 As DataRow
      Dim columnInfo2 As New ColumnInfo()

      sql = "SELECT"
      sql &= vbCrLf & "DATA_TYPE,"
      sql &= vbCrLf & "COLUMN_DEFAULT,"
      sql &= vbCrLf & "IS_NULLABLE,"
      sql &= vbCrLf & "CHARACTER_MAXIMUM_LENGTH,"
      sql &= vbCrLf & "NUMERIC_PRECISION,"
      sql &= vbCrLf & "NUMERIC_SCALE,"
      sql &= vbCrLf & "EXTRA,"
      sql &= vbCrLf & "CHARACTER_SET_NAME"
      sql &= vbCrLf & "FROM information_schema.COLUMNS"
      sql &= vbCrLf & "WHERE TABLE_SCHEMA = @TABLE_SCHEMA"
      sql &= vbCrLf & "AND TABLE_NAME = @TABLE_NAME"
      sql &= vbCrLf & "AND COLUMN_NAME = @COLUMN_NAME"
      command.CommandText = sql

      parameter = New Parameter()
      parameter.DataType = DataType.StringData
      parameter.Name = "@TABLE_SCHEMA"
      parameter.Value = Me.DBDefinition.SchemaName
      command.Parameters.Add(parameter)
      parameter = New Parameter()
      parameter.DataType = DataType.StringData
      parameter.Name = "@TABLE_NAME"
      parameter.Value = tableName
      command.Parameters.Add(parameter)
      parameter = New Parameter()
      parameter.DataType = DataType.StringData
      parameter.Name = "@COLUMN_NAME"
      parameter.Value = columnName
      command.Parameters.Add(parameter)

      dataTable2 = GetTable(command)
      Select Case dataTable2.Rows.Count
         Case 0
            Return Nothing
         Case 1
            dataRow2 = dataTable2.Rows(0)
            columnInfo2.DATA_TYPE = dataRow2.Item("DATA_TYPE").ToString().ToLower(InvariantCulture)
            ' A NULL default arrives as DBNull, whose ToString is empty, so a column without a
            ' default ends up as empty text.
            columnInfo2.COLUMN_DEFAULT = dataRow2.Item("COLUMN_DEFAULT").ToString()
            ' MariaDB reports a missing default as NULL, quotes literal defaults and writes
            ' current_timestamp(); they are read in MySQL's plain form.
            If columnInfo2.COLUMN_DEFAULT = "NULL" Then columnInfo2.COLUMN_DEFAULT = ""
            ' For example, a reported 'it''s' becomes it's: the outer quotes are removed and
            ' doubled quotes collapse to one. The length test keeps a single quote character from
            ' being treated as a quoted value.
            If columnInfo2.COLUMN_DEFAULT.Length > 1 AndAlso columnInfo2.COLUMN_DEFAULT.StartsWith("'") AndAlso columnInfo2.COLUMN_DEFAULT.EndsWith("'") Then
               columnInfo2.COLUMN_DEFAULT = columnInfo2.COLUMN_DEFAULT.Substring(1, columnInfo2.COLUMN_DEFAULT.Length - 2).Replace("''", "'")
            End If
            If columnInfo2.COLUMN_DEFAULT = "current_timestamp()" Then columnInfo2.COLUMN_DEFAULT = "CURRENT_TIMESTAMP"
            ' Compared upper-cased, so yes and YES both count as nullable.
            If dataRow2.Item("IS_NULLABLE").ToString().ToUpper(InvariantCulture) = "YES" Then
               columnInfo2.IsNullable = True
            End If
            columnInfo2.EXTRA = dataRow2.Item("EXTRA").ToString().ToLower(InvariantCulture)
            columnInfo2.CHARACTER_SET_NAME = dataRow2.Item("CHARACTER_SET_NAME").ToString().ToLower(InvariantCulture)
            ' MariaDB 10.6+ and MySQL 8.0.30+ name NVARCHAR's character set utf8mb3.
            If columnInfo2.CHARACTER_SET_NAME = "utf8mb3" Then columnInfo2.CHARACTER_SET_NAME = "utf8"
            ' Character length is NULL for non-text types, and precision and scale are NULL for
            ' non-numeric types. Storing 0 lets the comparisons in VerifyColumn still run.
            If dataRow2.Item("CHARACTER_MAXIMUM_LENGTH") Is DBNull.Value Then
               columnInfo2.CHARACTER_MAXIMUM_LENGTH = 0
            Else
               columnInfo2.CHARACTER_MAXIMUM_LENGTH = CULng(dataRow2.Item("CHARACTER_MAXIMUM_LENGTH"))
            End If
            If dataRow2.Item("NUMERIC_PRECISION") Is DBNull.Value Then
               columnInfo2.NUMERIC_PRECISION = 0
            Else
               columnInfo2.NUMERIC_PRECISION = CULng(dataRow2.Item("NUMERIC_PRECISION"))
            End If
            If dataRow2.Item("NUMERIC_SCALE") Is DBNull.Value Then
               columnInfo2.NUMERIC_SCALE = 0
            Else
               columnInfo2.NUMERIC_SCALE = CULng(dataRow2.Item("NUMERIC_SCALE"))
            End If
            Return columnInfo2
         Case Else
            Throw New DBExecutionException("SELECT returned more than 1 row.", command)
      End Select
   End Function

   ''' <summary>
   ''' Creates the table with this column when the table is missing; otherwise adds the column. For
   ''' a generated GUID the column is created nullable, the trigger is installed, existing NULLs are
   ''' filled with UUID(), and only then NOT NULL is applied, so existing rows hold a GUID first.
   ''' </summary>
   Private Sub IDBAdapter_AddColumn(columnData As ColumnData) Implements IDBAdapter.AddColumn
      Dim sql As String
      Dim columnDefinition As String
      Dim guidIsDefault As Boolean

      Dim lQuote As String = LeftQuote
      Dim rQuote As String = RightQuote

      ' guidIsDefault stays False for non-GUID fields and is also passed as skipNotNull, so only a
      ' generated-GUID column is created nullable at first.
      If columnData.DataField.DataType = DataType.GUIDData Then
         guidIsDefault = CType(columnData.DataField.DataProperties, GuidProperties).NewGuidIsDefaultValue
      End If
      columnDefinition = GetColumnType(columnData, guidIsDefault)
      If Not TableExists(columnData.TableName) Then
         sql = $"CREATE TABLE {lQuote}{columnData.TableName}{rQuote} ({lQuote}{columnData.DataField.ColumnName}{rQuote} {columnDefinition});"
      Else
         sql = "ALTER TABLE " & lQuote & columnData.TableName & rQuote _
         & " ADD COLUMN " & lQuote & columnData.DataField.ColumnName & rQuote _
         & " " & columnDefinition & ";"
      End If
      Execute(sql)
      If columnData.DataField.DataType = DataType.GUIDData Then
         If guidIsDefault Then
            ' Default value is a new GUID
            SetGUIDTrigger(columnData)
            ' A nullable GUID column keeps the NULL definition from creation; only non-nullable
            ' ones are filled and then redefined.
            If Not columnData.IsNullable Then
               UpdateNullWithNewGuid(columnData)
               SetColumnTypeAndNull(columnData)
            End If
         Else
            ' Default value is not a new GUID
            If TriggerExists(columnData.TableName, columnData.Identifier(IdentifierType.Trigger)) Then
               DropTrigger(columnData.TableName, columnData.Identifier(IdentifierType.Trigger))
            End If
         End If
      End If
   End Sub

   ''' <summary>
   ''' Order matters: NULLs are filled with UUID() before CHANGE COLUMN applies NOT NULL, so the
   ''' change does not meet rows without a value. The trigger is then recreated or dropped to match
   ''' NewGuidIsDefaultValue.
   ''' </summary>
   Private Sub IDBAdapter_AlterColumn(columnData As ColumnData) Implements IDBAdapter.AlterColumn
      Dim guidIsDefault As Boolean

      If columnData.DataField.DataType = DataType.GUIDData Then
         guidIsDefault = CType(columnData.DataField.DataProperties, GuidProperties).NewGuidIsDefaultValue
      End If

      If guidIsDefault AndAlso Not columnData.IsNullable Then
         UpdateNullWithNewGuid(columnData)
      End If
      SetColumnTypeAndNull(columnData)
      If columnData.DataField.DataType = DataType.GUIDData Then
         If guidIsDefault Then
            SetGUIDTrigger(columnData)
         Else
            If TriggerExists(columnData.TableName, columnData.Identifier(IdentifierType.Trigger)) Then
               DropTrigger(columnData.TableName, columnData.Identifier(IdentifierType.Trigger))
            End If
         End If
      End If
   End Sub

   ''' <summary>
   ''' CHANGE COLUMN with the same old and new name redefines the type, nullability and default in
   ''' place. Passing False applies the configured NOT NULL.
   ''' </summary>
   Private Sub SetColumnTypeAndNull(ByVal columnData As ColumnData)
      Dim sql As String
      Dim columnDefinition As String

      columnDefinition = GetColumnType(columnData, False)
      sql = "ALTER TABLE " & LeftQuote & columnData.TableName & RightQuote _
      & " CHANGE COLUMN " & LeftQuote & columnData.DataField.ColumnName & RightQuote _
      & " " & LeftQuote & columnData.DataField.ColumnName & RightQuote _
      & " " & columnDefinition & ";"
      Execute(sql)
   End Sub

   ''' <summary>
   ''' Drops by the field's current ColumnName, not by CreatedColumnName.
   ''' </summary>
   Private Sub IDBAdapter_DropColumn(columnData As ColumnData) Implements IDBAdapter.DropColumn
      Dim sql As String

      sql = "ALTER TABLE " & LeftQuote & columnData.TableName & RightQuote _
      & " DROP COLUMN " & LeftQuote & columnData.DataField.ColumnName & RightQuote & ";"
      Execute(sql)
   End Sub

   ''' <summary>
   ''' Builds the complete column definition: the type, NULL or NOT NULL, and an optional DEFAULT
   ''' clause. For example, a non-nullable DECIMAL field with Size 10, Decimals 2 and default 12.5
   ''' yields DECIMAL(10,2) NOT NULL DEFAULT 12.50. skipNotNull forces NULL so a column can exist
   ''' before its values are filled.
   ''' </summary>
   Private Function GetColumnType(ByVal columnData As ColumnData, ByVal skipNotNull As Boolean) As String
      Dim decimalProperties As DecimalProperties
      Dim integerProperties As IntegerProperties
      Dim stringProperties As StringProperties
      Dim defaultValue As String

      Select Case columnData.DataField.DataType
         Case DataType.AutoIncrementData
            ' The primary key is part of the auto-increment definition itself, because MySQL
            ' requires an auto-increment column to be a key.
            GetColumnType = "INT AUTO_INCREMENT PRIMARY KEY"
         Case DataType.BooleanData
            GetColumnType = "TINYINT(1)"
         Case DataType.DateTimeData
            GetColumnType = "DATETIME"
         Case DataType.DateData
            GetColumnType = "DATE"
         Case DataType.TimeData
            GetColumnType = "TIME"
         Case DataType.DecimalData
            decimalProperties = CType(columnData.DataField.DataProperties, DecimalProperties)
            GetColumnType = "DECIMAL(" _
                           & decimalProperties.Size.ToString(InvariantCulture) & "," _
                           & decimalProperties.Decimals.ToString(InvariantCulture) & ")"
         Case DataType.GUIDData
            GetColumnType = "CHAR(36)"
         Case DataType.IntegerData
            integerProperties = CType(columnData.DataField.DataProperties, IntegerProperties)
            If integerProperties.MaxValue > Integer.MaxValue OrElse integerProperties.MinValue < -Integer.MaxValue Then
               GetColumnType = "BIGINT"
            Else
               GetColumnType = "INT"
            End If
         Case DataType.StringData
            stringProperties = CType(columnData.DataField.DataProperties, StringProperties)
            Select Case stringProperties.MaxLength
               Case Is <= MaxLengthVarChar
                  ' NVARCHAR is MySQL's shorthand for VARCHAR in the utf8 character set, which is
                  ' the character set VerifyColumn expects.
                  GetColumnType = "NVARCHAR(" & stringProperties.MaxLength.ToString(InvariantCulture) & ")"
               Case Is <= MaxLengthText
                  GetColumnType = "TEXT"
               Case Is <= MaxLengthMediumText
                  GetColumnType = "MEDIUMTEXT"
               Case Else
                  GetColumnType = "LONGTEXT"
            End Select
         Case DataType.ImagePathData
            GetColumnType = "NVARCHAR(" & columnData.DataField.DataProperties.Size & ")"
         Case Else
            Throw New UnexpectedDataTypeException(columnData.DataField.DataType)
      End Select
      If columnData.IsNullable OrElse skipNotNull Then
         GetColumnType &= " NULL"
      Else
         GetColumnType &= " NOT NULL"
      End If
      defaultValue = GetDefaultValueString(columnData, True)
      ' Nothing and empty text both mean no DEFAULT clause; VB's comparison treats the two alike.
      If defaultValue <> "" Then
         GetColumnType &= " DEFAULT " & defaultValue
      End If
   End Function

   ''' <summary>
   ''' The trigger is recreated rather than altered, because MySQL has no statement that changes a
   ''' trigger's body. Dropping first lets repeated calls avoid a duplicate-name error.
   ''' </summary>
   Private Sub SetGUIDTrigger(ByVal columnData As ColumnData)
      Dim sql As String

      If TriggerExists(columnData.TableName, columnData.Identifier(IdentifierType.Trigger)) Then
         DropTrigger(columnData.TableName, columnData.Identifier(IdentifierType.Trigger))
      End If
      sql = "CREATE TRIGGER " & columnData.Identifier(IdentifierType.Trigger)
      ' BEFORE INSERT lets the trigger change NEW values before the row is written.
      sql &= vbCrLf & "BEFORE INSERT ON " & columnData.QuotedTableName
      sql &= vbCrLf & "FOR EACH ROW"
      ' UUID() is assigned only when the INSERT supplies no value, so a given GUID is kept.
      sql &= vbCrLf & "IF NEW." & columnData.DataField.QuotedColumnName & " IS NULL THEN SET NEW." & columnData.DataField.QuotedColumnName & " = UUID(); END IF;"
      Execute(sql)
   End Sub

   ''' <summary>
   ''' UUID() is evaluated for each row, so every filled row gets its own GUID.
   ''' </summary>
   Private Sub UpdateNullWithNewGuid(ByVal columnData As ColumnData)
      Dim sql As String

      sql = "UPDATE " & columnData.QuotedTableName
      sql &= vbCrLf & "SET " & columnData.DataField.QuotedColumnName & " = UUID()"
      ' Only rows still lacking a value are touched, so existing GUIDs are kept.
      sql &= vbCrLf & "WHERE " & columnData.DataField.QuotedColumnName & " IS NULL;"
      Execute(sql)
   End Sub

#End Region

#Region "General framework functionality"

   ''' <summary>
   ''' Returns, without running it, the text of a BEFORE INSERT or BEFORE UPDATE trigger on the
   ''' parent table that looks up M4ID in the foreign table by matching each ID column pair against
   ''' the NEW row. For example, two pairs give a WHERE clause with two conditions joined by AND.
   ''' Other trigger types throw.
   ''' </summary>
   Private Function IDBAdapter_GetNonM4IDFieldTrigger(idDataField As IDDataField, triggerName As String, triggerType As TriggerType) As String Implements IDBAdapter.GetNonM4IDFieldTrigger
      Dim sql As String
      Dim lQuote As String
      Dim rQuote As String
      Dim joinCriterias As List(Of String)
      Dim triggerTypeText As String

      lQuote = LeftQuote
      rQuote = RightQuote

      joinCriterias = New List(Of String)
      ' Each condition compares the foreign table's parent column with the incoming row's child
      ' column.
      For Each idColumn As IDColumns In idDataField.IDColumns
         joinCriterias.Add(idDataField.ForeignNode.QuotedTableName & "." & lQuote & idColumn.ParentIDColumn & rQuote _
                           & " = NEW." & lQuote & idColumn.ChildIDColumn & rQuote)
      Next

      Select Case triggerType
         Case TriggerType.Insert
            triggerTypeText = "INSERT"
         Case TriggerType.Update
            triggerTypeText = "UPDATE"
         Case Else
            Throw New ApplicationException("Exception in DBAdapter.GetNonM4IDFieldTrigger. " _
                               & "Unexpected TriggerType: " & triggerType.ToString())
      End Select

      sql = "CREATE TRIGGER " & triggerName
      sql &= vbCrLf & "BEFORE " & triggerTypeText
      sql &= vbCrLf & "ON " & idDataField.ParentNode.QuotedTableName
      sql &= vbCrLf & "FOR EACH ROW"
      ' If the subquery finds no row, the column is set to NULL; if it finds more than one, the
      ' statement fails.
      sql &= vbCrLf & "SET NEW." & idDataField.QuotedColumnName & " ="
      sql &= vbCrLf & "(SELECT " & idDataField.ForeignNode.QuotedTableName & "." & lQuote & "M4ID" & rQuote
      sql &= vbCrLf & "FROM " & idDataField.ForeignNode.QuotedTableName
      sql &= vbCrLf & "WHERE " & String.Join(vbCrLf & "AND ", joinCriterias) & ");"
      Return sql
   End Function

   ''' <summary>
   ''' Returns the text of a multi-table UPDATE that fills in the M4ID value maintained by the
   ''' trigger above, joining the parent table to the foreign table on all ID column pairs. The IS
   ''' NULL filter leaves rows that already hold a value unchanged.
   ''' </summary>
   Private Function IDBAdapter_GetNonM4IDFieldUpdate(idDataField As IDDataField) As String Implements IDBAdapter.GetNonM4IDFieldUpdate
      Dim sql As String
      Dim lQuote As String
      Dim rQuote As String
      Dim joinCriterias As List(Of String)

      lQuote = LeftQuote
      rQuote = RightQuote

      joinCriterias = New List(Of String)
      For Each idcolumn As IDColumns In idDataField.IDColumns
         joinCriterias.Add(idDataField.ForeignNode.QuotedTableName & "." & lQuote & idcolumn.ParentIDColumn & rQuote _
                           & " = " & idDataField.ParentNode.QuotedTableName & "." & lQuote & idcolumn.ChildIDColumn & rQuote)
      Next

      sql = "UPDATE " & idDataField.ParentNode.QuotedTableName
      sql &= vbCrLf & "INNER JOIN " & idDataField.ForeignNode.QuotedTableName
      sql &= vbCrLf & "ON " & String.Join(vbCrLf & "AND ", joinCriterias)
      sql &= vbCrLf & "SET " & idDataField.QuotedFullColumnName & " = " & idDataField.ForeignNode.QuotedTableName & "." & lQuote & "M4ID" & rQuote
      sql &= vbCrLf & "WHERE " & idDataField.QuotedFullColumnName & " IS NULL"

      Return sql
   End Function

#End Region

#Region "Column index definition"

   ''' <summary>
   ''' Strings up to the VARCHAR bound can be indexed; longer ones become TEXT types in
   ''' GetColumnType.
   ''' </summary>
   Public ReadOnly Property MaxStringSizeForIndex As Integer Implements IDBAdapter.MaxStringSizeForIndex
      Get
         Return MaxLengthVarChar
      End Get
   End Property

   ''' <summary>
   ''' information_schema.statistics holds one row per indexed column, so filtering by index,
   ''' schema, table and column gives a count of 1 when this column belongs to the named index.
   ''' </summary>
   Private Function ColumnIndexExists(ByVal indexName As String, ByVal tableName As String, ByVal columnName As String) As Boolean
      Dim command As New DBCommand()
      Dim parameter As Parameter
      Dim sql As String

      sql = "SELECT COUNT(*) AS NUM"
      sql &= vbCrLf & "FROM information_schema.statistics"
      sql &= vbCrLf & "WHERE INDEX_NAME = @INDEX_NAME"
      sql &= vbCrLf & "AND TABLE_SCHEMA = @TABLE_SCHEMA"
      sql &= vbCrLf & "AND TABLE_NAME = @TABLE_NAME"
      sql &= vbCrLf & "AND COLUMN_NAME = @COLUMN_NAME"
      command.CommandText = sql

      parameter = New Parameter()
      parameter.DataType = DataType.StringData
      parameter.Name = "@INDEX_NAME"
      parameter.Value = indexName
      command.Parameters.Add(parameter)
      parameter = New Parameter()
      parameter.DataType = DataType.StringData
      parameter.Name = "@TABLE_SCHEMA"
      parameter.Value = Me.DBDefinition.SchemaName
      command.Parameters.Add(parameter)
      parameter = New Parameter()
      parameter.DataType = DataType.StringData
      parameter.Name = "@TABLE_NAME"
      parameter.Value = tableName
      command.Parameters.Add(parameter)
      parameter = New Parameter()
      parameter.DataType = DataType.StringData
      parameter.Name = "@COLUMN_NAME"
      parameter.Value = columnName
      command.Parameters.Add(parameter)

      If CInt(GetTable(command).Rows(0).Item("NUM")) = 1 Then
         Return True
      Else
         Return False
      End If
   End Function

   ''' <summary>
   ''' MySQL always names the primary key index PRIMARY, so that name replaces IndexName for primary
   ''' keys. NON_UNIQUE is 1 for ordinary indexes and 0 for unique and primary ones; PrimaryKey and
   ''' Unique both expect 0.
   ''' </summary>
   Private Function IDBAdapter_VerifyColumnIndex(columnData As ColumnData) As TestResult Implements IDBAdapter.VerifyColumnIndex
      Dim command As New DBCommand()
      Dim parameter As Parameter
      Dim sql As String
      Dim dataTable2 As DataTable

      sql = "SELECT"
      sql &= vbCrLf & "NON_UNIQUE"
      sql &= vbCrLf & "FROM information_schema.statistics"
      sql &= vbCrLf & "WHERE INDEX_NAME = @INDEX_NAME"
      sql &= vbCrLf & "AND TABLE_SCHEMA = @TABLE_SCHEMA"
      sql &= vbCrLf & "AND TABLE_NAME = @TABLE_NAME"
      sql &= vbCrLf & "AND COLUMN_NAME = @COLUMN_NAME"
      command.CommandText = sql

      parameter = New Parameter()
      parameter.DataType = DataType.StringData
      parameter.Name = "@INDEX_NAME"
      If columnData.IndexType = IndexType.PrimaryKey Then
         parameter.Value = "PRIMARY"
      Else
         parameter.Value = columnData.IndexName
      End If
      command.Parameters.Add(parameter)
      parameter = New Parameter()
      parameter.DataType = DataType.StringData
      parameter.Name = "@TABLE_SCHEMA"
      parameter.Value = Me.DBDefinition.SchemaName
      command.Parameters.Add(parameter)
      parameter = New Parameter()
      parameter.DataType = DataType.StringData
      parameter.Name = "@TABLE_NAME"
      parameter.Value = columnData.TableName
      command.Parameters.Add(parameter)
      parameter = New Parameter()
      parameter.DataType = DataType.StringData
      parameter.Name = "@COLUMN_NAME"
      parameter.Value = columnData.DataField.ColumnName
      command.Parameters.Add(parameter)

      dataTable2 = GetTable(command)
      Select Case dataTable2.Rows.Count
         Case 0
            Return New TestResult(TestResultType.NotFound, "Index does not exist")
         Case 1
            ' NotUnique is the only kind that expects NON_UNIQUE 1. The server value is compared
            ' as text.
            If columnData.IndexType = IndexType.NotUnique Then
               ' Index
               If dataTable2.Rows(0).Item("NON_UNIQUE").ToString() = "1" Then
                  Return New TestResult(TestResultType.Passed, "Valid index found")
               Else
                  Return New TestResult(TestResultType.NotPassed, "Invalid index found. Created index is unique")
               End If
            Else
               ' Unique index
               If dataTable2.Rows(0).Item("NON_UNIQUE").ToString() = "0" Then
                  Return New TestResult(TestResultType.Passed, "Valid index found")
               Else
                  Return New TestResult(TestResultType.NotPassed, "Invalid index found. Created index is not unique")
               End If
            End If
         Case Else
            Throw New DBExecutionException("VerifyColumnIndex: Select returned more than 1 row", command)
      End Select
   End Function

   ''' <summary>
   ''' Each index kind is added through one ALTER TABLE. The primary key needs no name because MySQL
   ''' names it PRIMARY; ordinary indexes are created with USING BTREE.
   ''' </summary>
   Private Sub IDBAdapter_AddColumnIndex(columnData As ColumnData) Implements IDBAdapter.AddColumnIndex
      Dim sql As String

      Dim lQuote As String = LeftQuote
      Dim rQuote As String = RightQuote
      sql = $"ALTER TABLE {lQuote}{columnData.TableName}{rQuote}"
      Select Case columnData.IndexType
         Case IndexType.PrimaryKey
            sql &= $"{vbCrLf}ADD PRIMARY KEY ({lQuote}{columnData.DataField.ColumnName}{rQuote});"
         Case IndexType.Unique
            sql &= $"{vbCrLf}ADD UNIQUE INDEX {lQuote}{columnData.IndexName}{rQuote} ({lQuote}{columnData.DataField.ColumnName}{rQuote});"
         Case IndexType.NotUnique
            sql &= $"{vbCrLf}ADD INDEX {lQuote}{columnData.IndexName}{rQuote} USING BTREE ({lQuote}{columnData.DataField.ColumnName}{rQuote});"
      End Select
      Execute(sql)
   End Sub

   ''' <summary>
   ''' Primary keys are dropped by their fixed name PRIMARY; every other kind is dropped by
   ''' IndexName.
   ''' </summary>
   Private Sub IDBAdapter_DropColumnIndex(columnData As ColumnData) Implements IDBAdapter.DropColumnIndex
      Dim sql As String

      sql = "ALTER TABLE " & LeftQuote & columnData.TableName & RightQuote
      Select Case columnData.IndexType
         Case IndexType.PrimaryKey
            ' Handled in DropPrimaryKey
            DropPrimaryKey(columnData.TableName)
         Case Else
            DropColumnIndex(columnData.IndexName, columnData.TableName, columnData.DataField.ColumnName)
      End Select
      Execute(sql)
   End Sub

   ''' <summary>
   ''' Drops the whole named index from the table; the index is addressed by name and table.
   ''' </summary>
   Private Sub DropColumnIndex(ByVal indexName As String, ByVal tableName As String, ByVal columnName As String)
      Dim sql As String

      sql = "DROP INDEX " & LeftQuote & indexName & RightQuote
      sql &= vbCrLf & "ON " & LeftQuote & tableName & RightQuote & ";"
      Execute(sql)
   End Sub

   ''' <summary>
   ''' Dropping the index named PRIMARY removes the table's primary key.
   ''' </summary>
   Private Sub DropPrimaryKey(ByVal tableName As String)
      Dim sql As String

      sql = "DROP INDEX " & LeftQuote & "PRIMARY" & RightQuote
      sql &= vbCrLf & "ON " & LeftQuote & tableName & RightQuote & ";"
      Execute(sql)
   End Sub

#End Region

#Region "Foreign keys"

   ''' <summary>
   ''' Looks up the constraint by its generated identifier and compares UPDATE_RULE and DELETE_RULE
   ''' with the configured rules. A rule of ForeignKey.None is not checked, and mismatches are
   ''' reported together.
   ''' </summary>
   Private Function IDBAdapter_VerifyForeignKey(idColumnData As IDColumnData) As TestResult Implements IDBAdapter.VerifyForeignKey
      Dim foreignKeyInfo As ForeignKeyInfo
      Dim messages As List(Of String)

      foreignKeyInfo = GetForeignKeyInfo(idColumnData.Identifier(IdentifierType.ForeignKey))
      messages = New List(Of String)
      If foreignKeyInfo Is Nothing Then
         Return New TestResult(TestResultType.NotFound, "ForeignKey does not exist")
      Else
         Select Case idColumnData.IDDataField.ForeignKeyUpdateRule
            Case ForeignKey.Restricted
               If foreignKeyInfo.UPDATE_RULE <> "RESTRICT" Then
                  messages.Add("Incorrect update rule: " & foreignKeyInfo.UPDATE_RULE)
               End If
            Case ForeignKey.Cascade
               If foreignKeyInfo.UPDATE_RULE <> "CASCADE" Then
                  messages.Add("Incorrect update rule: " & foreignKeyInfo.UPDATE_RULE)
               End If
         End Select
         Select Case idColumnData.IDDataField.ForeignKeyDeleteRule
            Case ForeignKey.Restricted
               If foreignKeyInfo.DELETE_RULE <> "RESTRICT" Then
                  messages.Add("Incorrect delete rule: " & foreignKeyInfo.DELETE_RULE)
               End If
            Case ForeignKey.Cascade
               If foreignKeyInfo.DELETE_RULE <> "CASCADE" Then
                  messages.Add("Incorrect delete rule: " & foreignKeyInfo.DELETE_RULE)
               End If
         End Select
         If messages.Count = 0 Then
            Return New TestResult(TestResultType.Passed, "Foreign key matches definition.")
         Else
            Return New TestResult(TestResultType.NotPassed, String.Join(vbCrLf, messages))
         End If
      End If
   End Function

   ''' <summary>
   ''' An empty key name returns Nothing before any query. Rules are upper-cased, so the comparisons
   ''' with RESTRICT and CASCADE ignore case, and more than one matching row throws.
   ''' </summary>
   Private Function GetForeignKeyInfo(ByVal keyName As String) As ForeignKeyInfo
      Dim command As New DBCommand()
      Dim parameter As Parameter
      Dim sql As String
      Dim dataTable2 As DataTable
      Dim dataRow2 As DataRow
      Dim info As New ForeignKeyInfo()

      If keyName = "" Then
         Return Nothing
      End If

      sql = "SELECT"
      sql &= vbCrLf & "UPDATE_RULE,"
      sql &= vbCrLf & "DELETE_RULE"
      sql &= vbCrLf & "FROM information_schema.REFERENTIAL_CONSTRAINTS"
      sql &= vbCrLf & "WHERE CONSTRAINT_NAME = @CONSTRAINT_NAME"
      command.CommandText = sql

      parameter = New Parameter()
      parameter.DataType = DataType.StringData
      parameter.Name = "@CONSTRAINT_NAME"
      parameter.Value = keyName
      command.Parameters.Add(parameter)

      dataTable2 = GetTable(command)
      Select Case dataTable2.Rows.Count
         Case 0
            Return Nothing
         Case 1
            dataRow2 = dataTable2.Rows(0)
            info.UPDATE_RULE = dataRow2.Item("UPDATE_RULE").ToString().ToUpper(InvariantCulture)
            info.DELETE_RULE = dataRow2.Item("DELETE_RULE").ToString().ToUpper(InvariantCulture)
            Return info
         Case Else
            Throw New DBExecutionException("GetForeignKeyInfo: SELECT returned more than 1 row.", command)
      End Select
   End Function

   ''' <summary>
   ''' When neither rule is set, no key is created. Otherwise a None rule omits its ON clause and
   ''' leaves MySQL's default action; for example, delete Cascade with update None yields only ON
   ''' DELETE CASCADE.
   ''' </summary>
   Private Sub IDBAdapter_AddForeignKey(idColumnData As IDColumnData) Implements IDBAdapter.AddForeignKey
      Dim sql As String
      Dim lQuote As String
      Dim rQuote As String
      Dim command As DBCommand

      lQuote = LeftQuote
      rQuote = RightQuote

      If idColumnData.IDDataField.ForeignKeyDeleteRule = ForeignKey.None _
            AndAlso idColumnData.IDDataField.ForeignKeyUpdateRule = ForeignKey.None Then
         Exit Sub
      End If

      sql = "ALTER TABLE " & lQuote & idColumnData.TableName & rQuote
      sql &= vbCrLf & "ADD CONSTRAINT " & lQuote & idColumnData.Identifier(IdentifierType.ForeignKey) & rQuote
      sql &= vbCrLf & "FOREIGN KEY (" & lQuote & idColumnData.DataField.ColumnName & rQuote & ")"
      sql &= vbCrLf & "REFERENCES " & lQuote & idColumnData.ForeignTableName & rQuote _
         & " (" & lQuote & idColumnData.ForeignColumnName & rQuote & ")"
      Select Case idColumnData.IDDataField.ForeignKeyDeleteRule
         Case ForeignKey.Restricted
            sql &= vbCrLf & "ON DELETE RESTRICT"
         Case ForeignKey.Cascade
            sql &= vbCrLf & "ON DELETE CASCADE"
      End Select
      Select Case idColumnData.IDDataField.ForeignKeyUpdateRule
         Case ForeignKey.Restricted
            sql &= vbCrLf & "ON UPDATE RESTRICT"
         Case ForeignKey.Cascade
            sql &= vbCrLf & "ON UPDATE CASCADE"
      End Select

      sql &= ";"
      command = New DBCommand(sql)
      Execute(command)
   End Sub

   ''' <summary>
   ''' DropM4IdentifierObjects checks that the constraint exists before calling this; a missing key
   ''' would fail in Execute.
   ''' </summary>
   Private Sub DropForeignKey(idColumnData As IDColumnData) Implements IDBAdapter.DropForeignKey
      Dim sql As String
      Dim lQuote As String
      Dim rQuote As String
      Dim command As DBCommand

      lQuote = LeftQuote
      rQuote = RightQuote

      sql = "ALTER TABLE " & lQuote & idColumnData.TableName & rQuote
      sql &= vbCrLf & "DROP FOREIGN KEY " & lQuote & idColumnData.Identifier(IdentifierType.ForeignKey) & rQuote & ";"

      command = New DBCommand(sql)
      Execute(command)
   End Sub

#End Region

#Region "Triggers"

   ''' <summary>
   ''' Scoped to the schema and table, so a trigger with the same name elsewhere is not found.
   ''' </summary>
   Private Function TriggerExists(tableName As String, triggerName As String) As Boolean Implements IDBAdapter.TriggerExists
      Dim command As New DBCommand()
      Dim parameter As Parameter
      Dim sql As String

      sql = "SELECT COUNT(*) AS NUM FROM INFORMATION_SCHEMA.TRIGGERS"
      sql &= vbCrLf & "WHERE TRIGGER_SCHEMA = @SchemaName"
      sql &= vbCrLf & "AND EVENT_OBJECT_TABLE = @TableName"
      sql &= vbCrLf & "AND TRIGGER_NAME = @TriggerName"

      command.CommandText = sql

      parameter = New Parameter
      parameter.DataType = DataType.StringData
      parameter.Name = "@SchemaName"
      parameter.Value = DBDefinition.SchemaName
      command.Parameters.Add(parameter)
      parameter = New Parameter
      parameter.DataType = DataType.StringData
      parameter.Name = "@TableName"
      parameter.Value = tableName
      command.Parameters.Add(parameter)
      parameter = New Parameter
      parameter.DataType = DataType.StringData
      parameter.Name = "@TriggerName"
      parameter.Value = triggerName
      command.Parameters.Add(parameter)

      If CInt(GetTable(command).Rows(0).Item("NUM")) = 1 Then
         Return True
      Else
         Return False
      End If
   End Function

   ''' <summary>
   ''' MySQL addresses triggers by schema and name, so the statement uses the schema-qualified
   ''' trigger name.
   ''' </summary>
   Private Sub DropTrigger(tabelName As String, triggerName As String) Implements IDBAdapter.DropTrigger
      Dim sql As String

      sql = "DROP TRIGGER " & DBDefinition.SchemaName & "." & triggerName
      Execute(sql)
   End Sub

   ''' <summary>
   ''' The foreign key is dropped before the index, because MySQL refuses to drop an index that a
   ''' foreign key constraint still needs.
   ''' </summary>
   Private Sub DropM4IdentifierObjects(idColumnData As IDColumnData) Implements IDBAdapter.DropM4IdentifierObjects
      If GetForeignKeyInfo(idColumnData.Identifier(IdentifierType.ForeignKey)) IsNot Nothing Then
         DropForeignKey(idColumnData)
      End If
      DropM4IdentifierObjects(DirectCast(idColumnData, ColumnData))
   End Sub

   ''' <summary>
   ''' The generated index is dropped only if it exists, so the call can be repeated.
   ''' </summary>
   Private Sub DropM4IdentifierObjects(columnData As ColumnData) Implements IDBAdapter.DropM4IdentifierObjects
      If ColumnIndexExists(columnData.Identifier(IdentifierType.Index), columnData.TableName, columnData.DataField.ColumnName) Then
         DropColumnIndex(columnData.Identifier(IdentifierType.Index), columnData.TableName, columnData.DataField.ColumnName)
      End If

   End Sub

#End Region

#Region "GUID conversion"

   ''' <summary>
   ''' Values already typed Guid pass through. Anything else is parsed from its text, such as
   ''' CHAR(36) column content, and a malformed string throws FormatException.
   ''' </summary>
   Private Function IDBAdapter_ConvertToGuid(value As Object) As Guid Implements IDBAdapter.ConvertToGuid
      If TypeOf value Is Guid Then
         Return CType(value, Guid)
      Else
         Return Guid.Parse(value.ToString())
      End If
   End Function

   ''' <summary>
   ''' For text, the result of TryParse is returned. The Catch turns any other failure, such as
   ''' calling ToString on Nothing, into False.
   ''' </summary>
   Private Function IDBAdapter_TryConvertToGuid(value As Object, ByRef guidValue As Guid) As Boolean Implements IDBAdapter.TryConvertToGuid
      Try
         If TypeOf value Is Guid Then
            guidValue = DirectCast(value, Guid)
         Else
            Return Guid.TryParse(value.ToString(), guidValue)
         End If
         Return True
      Catch ex As Exception
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Comparing a Guid with Nothing tests for the empty Guid, which is returned as Nothing. Any
   ''' other value becomes its hyphenated text.
   ''' </summary>
   Private Function IDBAdapter_ConvertToString(value As Guid) As String Implements IDBAdapter.ConvertToString
      If value = Nothing Then
         Return Nothing
      Else
         Return value.ToString()
      End If
   End Function

#End Region

#Region "Test commands"

   ''' <summary>
   ''' Two stages give distinct failure messages: first a plain open, then a fresh connection that
   ''' opens and pings. Each stage disposes its own connection in Finally, and a first-stage failure
   ''' returns before the second stage runs. Both use connectionString directly, outside any
   ''' transaction.
   ''' </summary>
   Friend Function Test() As TestResult
      Dim myConnection As MySqlConnection = Nothing

      Try
         myConnection = New MySqlConnection(Me.connectionString)
         myConnection.Open()
      Catch ex As Exception
         Return New TestResult(TestResultType.NotPassed, "Open connection failed.",
                               "Exception message: " & ex.Message)
      Finally
         If myConnection IsNot Nothing Then
            myConnection.Dispose()
         End If
      End Try

      Try
         myConnection = New MySqlConnection(Me.connectionString)
         myConnection.Open()
         ' A False ping becomes an exception, so it produces the same failure result as a thrown
         ' error.
         If Not myConnection.Ping() Then Throw New StandardException("Ping returned False.")
         Return New TestResult(TestResultType.Passed, "Connection test passed.",
                               "Open connection and ping successfully completed.")
      Catch ex As Exception
         Return New TestResult(TestResultType.NotPassed, "Connection ping failed.",
                               "Open connection successfully completed." & vbCrLf _
                               & "Connection ping failed." & vbCrLf _
                               & vbCrLf _
                               & "Exception message: " & ex.Message)
      Finally
         If myConnection IsNot Nothing Then
            myConnection.Dispose()
         End If
      End Try
   End Function
   Private Function TestConnection() As TestResult Implements IDBAdapter.Test
      Return Test()
   End Function

#End Region

#Region "Server members"

   ''' <summary>
   ''' Shared by all adapter instances and computed once, so the first server that answers sets the
   ''' offset for every adapter, and the offset is not refreshed.
   ''' </summary>
   Private Shared ServerDifference As TimeSpan?
   ''' <summary>
   ''' Estimates the server time without a query on each call. The first call reads NOW() and stores
   ''' server time minus local time; later calls add that offset to local Now. For example, server
   ''' 10:00:05 against local 10:00:00 stores +5 s, so a later local 12:30:00 reports 12:30:05.
   ''' </summary>
   Private ReadOnly Property ServerTime As Date Implements IDBAdapter.ServerTime
      Get
         If Not ServerDifference.HasValue Then
            Dim sql As String
            Dim serverNow As Date

            sql = "SELECT NOW()"
            serverNow = CDate(GetTable(sql).Rows(0).Item(0))
            ServerDifference = serverNow - Now
         End If
         Return Now.Add(ServerDifference.Value)
      End Get
   End Property

#End Region

End Class
