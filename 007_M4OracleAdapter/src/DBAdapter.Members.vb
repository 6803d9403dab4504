Imports Oracle.ManagedDataAccess.Client
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.DBInterface

''' <summary>
''' The other half of DBAdapter: the column limits, the interface members the Friend members
''' stand behind, and the rows read from the data dictionary.
''' </summary>
Partial Friend Class DBAdapter

    ''' <summary>Longest NVARCHAR2 column in characters (4000 bytes in AL16UTF16); longer strings become NCLOB.</summary>
    Friend Const MaxLengthVarChar As Integer = 2000
    ''' <summary>Longest string an NCLOB column takes here: the largest .NET string length.</summary>
    Friend Const MaxLengthClob As Integer = Integer.MaxValue

    Private Property IDBAdapter_DBDefinition As DBDefinition Implements IDBAdapter.DBDefinition
        Get
            Return DBDefinition
        End Get
        Set(value As DBDefinition)
            DBDefinition = value
        End Set
    End Property

    Private ReadOnly Property IDBAdapter_MaxStringSizeForIndex As Integer Implements IDBAdapter.MaxStringSizeForIndex
        Get
            Return MaxStringSizeForIndex
        End Get
    End Property

    Private ReadOnly Property IDBAdapter_WildcardMultiple As String Implements IDBAdapter.WildcardMultiple
        Get
            Return WildcardMultiple
        End Get
    End Property

    Private ReadOnly Property IDBAdapter_WildcardSingle As String Implements IDBAdapter.WildcardSingle
        Get
            Return WildcardSingle
        End Get
    End Property

    ''' <summary>One row of USER_TAB_COLUMNS, with the column's ID sequence and trigger.</summary>
    Private Class ColumnInfo
        Public DATA_TYPE As String
        Public DATA_DEFAULT As String
        Public IsNullable As Boolean
        Public SEQUENCE_EXISTS As Boolean
        Public TRIGGER_EXISTS As Boolean
        Public CHAR_LENGTH As Integer
        Public DATA_LENGTH As Integer
        Public DATA_PRECISION As Integer
        Public DATA_SCALE As Integer
    End Class

    ''' <summary>The rules of a foreign key row of USER_CONSTRAINTS.</summary>
    Private Class ForeignKeyInfo
        Public DEFERRABLE As String
        Public DELETE_RULE As String
    End Class

End Class

''' <summary>
''' The connection of an open transaction: opened, with its transaction begun, on creation.
''' </summary>
Friend Class TransConn
    Implements IDisposable

    Public Sub New(connectionString As String)
        Connection = New OracleConnection(connectionString)
        Connection.Open()
        Transaction = Connection.BeginTransaction()
    End Sub

    Public ReadOnly Property Connection As OracleConnection

    Public ReadOnly Property Transaction As OracleTransaction

    Public Sub Dispose() Implements IDisposable.Dispose
        Transaction.Dispose()
        Connection.Dispose()
    End Sub

End Class
