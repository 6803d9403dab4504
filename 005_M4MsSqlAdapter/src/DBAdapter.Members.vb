Imports System.Data.SqlClient
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.DBInterface

''' <summary>
''' The other half of DBAdapter: the column limit, the DBDefinition of the interface and the rows
''' read from the catalog views.
''' </summary>
Partial Friend Class DBAdapter

    ''' <summary>Longest nvarchar(n) column; longer strings become nvarchar(max).</summary>
    Friend Const MaxLengthVarChar As Integer = 4000

    Private Property IDBAdapter_DBDefinition As DBDefinition Implements IDBAdapter.DBDefinition
        Get
            Return DBDefinition
        End Get
        Set(value As DBDefinition)
            DBDefinition = value
        End Set
    End Property

    ''' <summary>One row of information_schema.COLUMNS, as GetColumnInformation reads it.</summary>
    Private Class ColumnInfo
        Public DATA_TYPE As String
        Public COLUMN_DEFAULT As String
        Public IsNullable As Boolean
        ''' <summary>True for an identity column.</summary>
        Public UniqueIdentifier As Boolean
        ''' <summary>-1 for nvarchar(max).</summary>
        Public CHARACTER_MAXIMUM_LENGTH As Long
        Public NUMERIC_PRECISION As ULong
        Public NUMERIC_SCALE As ULong
    End Class

    ''' <summary>The rules of a row of information_schema.REFERENTIAL_CONSTRAINTS.</summary>
    Private Class ForeignKeyInfo
        Public UPDATE_RULE As String
        Public DELETE_RULE As String
    End Class

    ''' <summary>A default constraint of a column, from sys.default_constraints.</summary>
    Private Class DefaultConstraint
        Public ConstraintName As String
        Public ConstraintDefinition As String
    End Class

End Class

''' <summary>
''' The connection of an open transaction: opened, with its transaction begun, on creation.
''' </summary>
Friend Class TransConn
    Implements IDisposable

    Public Sub New(connectionString As String)
        Connection = New SqlConnection(connectionString)
        Connection.Open()
        Transaction = Connection.BeginTransaction()
    End Sub

    Public ReadOnly Property Connection As SqlConnection

    Public ReadOnly Property Transaction As SqlTransaction

    Public Sub Dispose() Implements IDisposable.Dispose
        Transaction.Dispose()
        Connection.Dispose()
    End Sub

End Class
