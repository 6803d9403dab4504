' Abstraction over one database engine: an implementation carries a DBDefinition and exposes
' dialect details such as string size limits, wildcards, identifier quotes and server time,
' together with SQL helpers, queries, transactions and schema operations. Schema work comes in
' groups that verify, add, alter or drop tables, columns, indexes, foreign keys and triggers, most
' taking ColumnData or IDColumnData. TriggerType, declared alongside, selects insert or update for
' GetNonM4IDFieldTrigger.
Imports System.ComponentModel
Imports System.Data

Namespace DBInterface
    Public Interface IDBAdapter
        Property DBDefinition As ApplicationModel.DBDefinition

        ''' <summary>
        ''' Two limits are exposed so that a plain string column and an indexed one can be sized
        ''' against different maxima.
        ''' </summary>
        ReadOnly Property MaxStringSize As Integer

        ReadOnly Property MaxStringSizeForIndex As Integer

        ''' <summary>
        ''' Wildcard and quote strings let callers build patterns and quoted identifiers in the
        ''' engine's own syntax.
        ''' </summary>
        ReadOnly Property WildcardMultiple As String

        ReadOnly Property WildcardSingle As String

        ReadOnly Property LeftQuote As String

        ReadOnly Property RightQuote As String

        ReadOnly Property ServerTime As Date

        Function Concat(values As List(Of String)) As String

        Function NewGuid() As String

        ''' <summary>
        ''' Returns text, unlike ServerTime, which returns a Date value.
        ''' </summary>
        Function SystemDate() As String

        Function Test() As ApplicationModel.TestResult

        ''' <summary>
        ''' GetTable and Execute each accept raw SQL text or a DBCommand; GetTable yields a
        ''' DataTable and Execute an Integer.
        ''' </summary>
        Function GetTable(sql As String) As DataTable

        Function GetTable(command As DBCommand) As DataTable

        Function Execute(commandText As String) As Integer

        Function Execute(command As DBCommand) As Integer

        ''' <summary>
        ''' The transaction members take and return nothing, so the adapter itself holds the open
        ''' transaction between begin and commit or rollback.
        ''' </summary>
        Sub BeginnTransaction()

        Sub CommitTransaction()

        Sub RollbackTransaction()

        Function TableExists(tableName As String) As Boolean

        Function RenameTable(oldTableName As String, newTableName As String) As Boolean

        Sub DropTable(tableName As String)

        Function ColumnExists(tableName As String, columnName As String) As Boolean

        Sub RenameColumn(columnData As ColumnData)

        ''' <summary>
        ''' Verify members return a TestResult rather than a Boolean, so callers get more than a
        ''' plain pass or fail.
        ''' </summary>
        Function VerifyColumn(columnData As ColumnData) As ApplicationModel.TestResult

        Function ColumnIsNullable(columnData As ColumnData) As Boolean

        Sub AddColumn(columnData As ColumnData)

        Sub AlterColumn(columnData As ColumnData)

        Sub DropColumn(columnData As ColumnData)

        ''' <summary>
        ''' Builds trigger text for an IDDataField, using TriggerType to choose insert or update.
        ''' </summary>
        Function GetNonM4IDFieldTrigger(idDataField As ApplicationModel.IDDataField, triggerName As String, triggerType As TriggerType) As String

        Function GetNonM4IDFieldUpdate(idDataField As ApplicationModel.IDDataField) As String

        Function VerifyColumnIndex(columnData As ColumnData) As ApplicationModel.TestResult

        Sub AddColumnIndex(columnData As ColumnData)

        Sub DropColumnIndex(columnData As ColumnData)

        Function VerifyForeignKey(idColumnData As IDColumnData) As ApplicationModel.TestResult

        Sub AddForeignKey(idColumnData As IDColumnData)

        Sub DropForeignKey(idColumnData As IDColumnData)

        Function TriggerExists(tableName As String, triggerName As String) As Boolean

        Sub DropTrigger(tabelName As String, triggerName As String)

        Function ConvertToGuid(value As Object) As Guid
        ''' <summary>
        ''' Try pattern: the Boolean reports success and the Guid comes back through the ByRef
        ''' argument.
        ''' </summary>
        Function TryConvertToGuid(value As Object, ByRef guidValue As Guid) As Boolean
        Function ConvertToString(value As Guid) As String

        ''' <summary>
        ''' Overloaded for both ColumnData and IDColumnData, the two column kinds the schema members
        ''' use.
        ''' </summary>
        Sub DropM4IdentifierObjects(columnData As ColumnData)
        Sub DropM4IdentifierObjects(idColumnData As IDColumnData)

    End Interface

    ''' <summary>
    ''' Insert is zero, so an unset TriggerType reads as Insert.
    ''' </summary>
    Public Enum TriggerType
        Insert
        Update
    End Enum

End Namespace
