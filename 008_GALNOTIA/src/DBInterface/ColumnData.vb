Imports GALNOTIA.ApplicationModel

Namespace DBInterface
    ''' <summary>
    ''' One column of a DataField in the main or the history table, as the adapters create and
    ''' verify it.
    ''' </summary>
    Public Class ColumnData

        ''' <summary>
        ''' historyTable decides whether every derived value below (table name, quoted name,
        ''' identifiers, index type) is taken for the parent node's history table or its main table.
        ''' </summary>
        Public Sub New(dataField As DataField, historyTable As Boolean)
            Me.DataField = dataField
            Me.HistoryTable = historyTable
        End Sub

        Public ReadOnly Property DataField As DataField

        Public ReadOnly Property HistoryTable As Boolean

        Public ReadOnly Property TableName As String
            Get
                Return DataField.ParentNode.GetTableName(HistoryTable)
            End Get
        End Property

        Public ReadOnly Property QuotedTableName As String
            Get
                ' The quoted form is the one spliced into SQL text, as in the NULL count below;
                ' TableName stays unquoted.
                Return If(HistoryTable, DataField.ParentNode.QuotedHistoryTableName, DataField.ParentNode.QuotedTableName)
            End Get
        End Property

        Public ReadOnly Property Identifier(type As IdentifierType) As String
            Get
                ' HistoryTable is passed along, so one DataField yields separate identifiers for
                ' its main-table column and its history-table column.
                Return DataField.GetIdentifier(type, HistoryTable)
            End Get
        End Property

        Public ReadOnly Property IndexType As IndexType
            Get
                Return DataField.GetDBIndexType(HistoryTable)
            End Get
        End Property

        Public ReadOnly Property IndexName As String
            Get
                ' Only a primary key takes the PrimaryKey identifier; any other IndexType value
                ' maps to the Index identifier.
                Return Identifier(If(IndexType = IndexType.PrimaryKey, IdentifierType.PrimaryKey, IdentifierType.Index))
            End Get
        End Property

        Public ReadOnly Property IsNullable As Boolean
            Get
                ' This comes from the model's data properties, not from the database;
                ' HasNullValues is what the stored data actually holds.
                Return DataField.DataProperties.IsNullable
            End Get
        End Property

        ''' <summary>
        ''' Whether the column holds NULLs; asked of the database on the first read, unless set.
        ''' </summary>
        Public Property HasNullValues As Boolean
            Get
                ' The COUNT query runs only on the first read and only if the setter was not used
                ' first; later reads return the cached answer. For example, a count of 3 gives
                ' True and a count of 0 gives False.
                If Not _HasNullValues.HasValue Then
                    Dim adapter = DataField.ParentNode.DBAdapter
                    Dim table = adapter.GetTable("SELECT COUNT(*) FROM " & QuotedTableName & " WHERE " & adapter.LeftQuote & DataField.ColumnName & adapter.RightQuote & " IS NULL")
                    ' Convert.ToInt64 accepts whatever numeric type the provider returns for
                    ' COUNT(*).
                    _HasNullValues = Convert.ToInt64(table.Rows(0)(0)) > 0
                End If
                Return _HasNullValues.Value
            End Get
            Set(value As Boolean)
                _HasNullValues = value
            End Set
        End Property
        ''' <summary>
        ''' Nothing means the database has not been asked yet.
        ''' </summary>
        Private _HasNullValues As Boolean?

    End Class

    ''' <summary>The column of an IDDataField in the main table, with the foreign key it points by.</summary>
    Public Class IDColumnData
        Inherits ColumnData

        Public Sub New(idField As IDDataField)
            ' An ID column always belongs to the main table.
            MyBase.New(idField, False)
        End Sub

        Public ReadOnly Property IDDataField As IDDataField
            Get
                Return DataField
            End Get
        End Property

        Public ReadOnly Property ForeignTableName As String
            Get
                ' This is the foreign node's main table, unquoted.
                Return IDDataField.ForeignNode.TableName
            End Get
        End Property

        Public ReadOnly Property ForeignColumnName As String
            Get
                ' The foreign key always points at the M4ID column of the foreign table.
                Return "M4ID"
            End Get
        End Property

    End Class
End Namespace
