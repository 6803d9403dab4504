Imports MySql.Data.MySqlClient
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.DBInterface

''' <summary>
''' The other half of DBAdapter: the column limits, the interface members the Friend members
''' stand behind, and the rows read from information_schema.
''' </summary>
Partial Friend Class DBAdapter

   ''' <summary>Longest NVARCHAR column; longer strings become TEXT types.</summary>
   Friend Const MaxLengthVarChar As Integer = 255
   ''' <summary>Characters of a TEXT column in utf8 (65535 bytes / 3).</summary>
   Friend Const MaxLengthText As Integer = 21844
   ''' <summary>Characters of a MEDIUMTEXT column in utf8 (16777215 bytes / 3).</summary>
   Friend Const MaxLengthMediumText As Integer = 5592404

   Private Property IDBAdapter_DBDefinition As DBDefinition Implements IDBAdapter.DBDefinition
      Get
         Return DBDefinition
      End Get
      Set(value As DBDefinition)
         DBDefinition = value
      End Set
   End Property

   Private ReadOnly Property IDBAdapter_MaxStringSize As Integer Implements IDBAdapter.MaxStringSize
      Get
         Return MaxStringSize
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

   ''' <summary>One row of information_schema.COLUMNS, as GetColumnInformation reads it.</summary>
   Private Class ColumnInfo
      Public DATA_TYPE As String
      Public COLUMN_DEFAULT As String
      Public IsNullable As Boolean
      Public CHARACTER_MAXIMUM_LENGTH As ULong
      Public NUMERIC_PRECISION As ULong
      Public NUMERIC_SCALE As ULong
      Public EXTRA As String
      Public CHARACTER_SET_NAME As String
   End Class

   ''' <summary>The rules of a row of information_schema.REFERENTIAL_CONSTRAINTS.</summary>
   Private Class ForeignKeyInfo
      Public UPDATE_RULE As String
      Public DELETE_RULE As String
   End Class

End Class

''' <summary>
''' The connection of an open transaction: opened, with its transaction begun, on creation.
''' </summary>
Friend Class TransConn
   Implements IDisposable

   Public Sub New(connectionString As String)
      Connection = New MySqlConnection(connectionString)
      Connection.Open()
      Transaction = Connection.BeginTransaction()
   End Sub

   Public ReadOnly Property Connection As MySqlConnection

   Public ReadOnly Property Transaction As MySqlTransaction

   Public Sub Dispose() Implements IDisposable.Dispose
      Transaction.Dispose()
      Connection.Dispose()
   End Sub

End Class
