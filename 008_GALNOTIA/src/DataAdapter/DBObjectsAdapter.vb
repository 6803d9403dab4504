' Static helpers that build column, index and foreign-key requests for a data field and pass them
' to the IDBAdapter of the field's parent node. Most methods reject a null argument, wrap the
' field in ColumnData or IDColumnData, and delegate to that adapter. The historyTable flag chooses
' the history-table variant. Compound changes run in a fixed order: drops come before re-adds, and
' a column's foreign key and index are dropped before the column. The node walk orders data nodes
' from the access model and data roots before identifier objects are dropped in reverse. A few
' methods write SQL text directly to count or fill nulls and to find ambiguous ID lookups.
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.DBInterface

Namespace DataAdapter
    ''' <summary>
    ''' Adapter functions for creating and maintaining database structure.  These functions can be reengineered and tested independently of the user interface.
    ''' </summary>
    Public Class DBObjectsAdapter
        ''' <summary>
        ''' Uses the application-wide M4App.DBAdapter, for callers that have no table-specific
        ''' adapter.
        ''' </summary>
        Public Shared Function GetNullValueCount(tableName As String, columnName As String) As Integer
            Return GetNullValueCount(tableName, columnName, M4App.DBAdapter)
        End Function

        Public Shared Function GetNullValueCount(tableName As String, columnName As String, dbAdapter As IDBAdapter) As Integer
            Dim qtrL As String = dbAdapter.LeftQuote
            Dim qtrR As String = dbAdapter.RightQuote
            Dim sql As String

            ' Table and column names are placed as text between the adapter's own quote strings,
            ' so each database gets its own identifier quoting.
            sql = "SELECT COUNT(*) AS NUM"
            sql &= vbCrLf & "FROM " & qtrL & tableName & qtrR
            sql &= vbCrLf & "WHERE " & qtrL & columnName & qtrR & " IS NULL"

            ' COUNT(*) with no GROUP BY always returns exactly one row, so Rows(0) exists even for
            ' an empty table. Convert.ToInt32 accepts whatever numeric type the provider returns
            ' for NUM.
            Return Convert.ToInt32(dbAdapter.GetTable(sql).Rows(0).Item("NUM"))

        End Function

        Public Shared Function VerifyColumn(columnData As ColumnData) As TestResult
            If columnData Is Nothing Then
                Throw New ArgumentNullException(NameOf(columnData))
            Else
                ' The adapter is reached through the field's parent node, so the check runs
                ' against the database that holds that node's table.
                Return columnData.DataField.ParentNode.DBAdapter.VerifyColumn(columnData)
            End If
        End Function

        Public Shared Sub AddColumn(dataField As DataField, historyTable As Boolean)
            If dataField Is Nothing Then
                Throw New ArgumentNullException(NameOf(dataField))
            Else
                ' ColumnData carries the field plus whether the main or the history table is
                ' targeted; the adapter generates the DDL from it.
                Dim columnData As New ColumnData(dataField, historyTable)
                dataField.ParentNode.DBAdapter.AddColumn(columnData)
            End If
        End Sub

        Public Shared Sub AlterColumn([field] As DataField, historyTable As Boolean)
            If [field] Is Nothing Then
                Throw New ArgumentNullException(NameOf([field]))
            Else
                Dim columnData As New ColumnData([field], historyTable)
                [field].ParentNode.DBAdapter.AlterColumn(columnData)
            End If
        End Sub

        Public Shared Sub DropColumn(dataField As DataField, historyTable As Boolean)
            If dataField Is Nothing Then
                Throw New ArgumentNullException(NameOf(dataField))
            Else
                ' Dependent objects go first: the foreign key, then the index, then the column.
                ' Many databases refuse to drop a column that a constraint or index still
                ' references.
                Dim idField As IDDataField

                If TypeOf dataField Is IDDataField Then
                    idField = dataField
                    ' Foreign keys are checked and dropped only for the main table. For
                    ' history-table columns only the index is removed before the column.
                    If Not historyTable AndAlso VerifyForeignKey(idField).Result Then
                        DropForeignKey(idField)
                    End If
                End If

                ' Verify is called first so that DropIndex is asked only for an index that exists.
                If VerifyIndex(dataField, historyTable).Result Then
                    DropIndex(dataField, historyTable)
                End If

                Dim columnData As New ColumnData(dataField, historyTable)
                dataField.ParentNode.DBAdapter.DropColumn(columnData)
            End If
        End Sub

        ''' <summary>
        ''' The value comes from the field's explicit DefaultValue or, for date fields flagged with
        ''' SystemDateIsDefaultValue, from M4App.AppTime. With no source, it returns False and
        ''' leaves the data alone. True means an update was issued, not that any rows changed.
        ''' </summary>
        Public Shared Function UpdateNullWithDefault(dataField As DataField) As Boolean
            Dim dateFieldProperties As DateProperties
            Dim newValue As Object

            'Find the default value if it exists
            If dataField.DefaultValue IsNot Nothing Then
                newValue = dataField.DefaultValue
            ElseIf TypeOf dataField.DataProperties Is DateProperties Then
                dateFieldProperties = dataField.DataProperties
                If dateFieldProperties.SystemDateIsDefaultValue Then
                    newValue = M4App.AppTime
                Else
                    Return False
                End If
            Else
                Return False
            End If

            'Update Null values with default
            UpdateNull(dataField, newValue)
            Return True
        End Function

        Public Shared Function UpdateNull(dataField As DataField, value As Object) As Integer
            Dim sql As String
            Dim cmd As DBCommand
            Dim param As Parameter

            ' The value is sent as the typed parameter @DefaultValue rather than written into the
            ' SQL. Only rows whose column is currently NULL are touched.
            sql = "UPDATE " & dataField.ParentNode.QuotedTableName
            sql &= vbCrLf & "SET " & dataField.QuotedColumnName & " = @DefaultValue"
            sql &= vbCrLf & "WHERE " & dataField.QuotedColumnName & " IS NULL"

            cmd = New DBCommand(sql)
            param = New Parameter
            param.Name = "@DefaultValue"
            ' The parameter takes the field's own DataType, so the adapter can bind it as a date,
            ' number or string to match the column.
            param.DataType = dataField.DataType
            param.Value = value
            cmd.Parameters.Add(param)

            ' Returns whatever the parent node's adapter reports from Execute for the UPDATE.
            Return dataField.ParentNode.DBAdapter.Execute(cmd)
        End Function

        Public Shared Function VerifyIndex(dataField As DataField, historyTable As Boolean) As TestResult
            If dataField Is Nothing Then
                Throw New ArgumentNullException(NameOf(dataField))
            Else
                Dim columnData As New ColumnData(dataField, historyTable)
                Return dataField.ParentNode.DBAdapter.VerifyColumnIndex(columnData)
            End If
        End Function

        Public Shared Sub AddIndex(dataField As DataField, historyTable As Boolean)
            If dataField Is Nothing Then
                Throw New ArgumentNullException(NameOf(dataField))
            Else
                Dim columnData As New ColumnData(dataField, historyTable)
                dataField.ParentNode.DBAdapter.AddColumnIndex(columnData)
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the index by dropping it and adding it again. A null field makes DropIndex
        ''' throw before AddIndex runs.
        ''' </summary>
        Public Shared Sub AlterIndex([field] As DataField, historyTable As Boolean)
            DropIndex([field], historyTable)
            AddIndex([field], historyTable)
        End Sub

        Public Shared Sub DropIndex(dataField As DataField, historyTable As Boolean)
            If dataField Is Nothing Then
                Throw New ArgumentNullException(NameOf(dataField))
            Else
                Dim columnData As New ColumnData(dataField, historyTable)
                dataField.ParentNode.DBAdapter.DropColumnIndex(columnData)
            End If
        End Sub

        Public Shared Function VerifyForeignKey(idField As IDDataField) As TestResult
            If idField Is Nothing Then
                Throw New ArgumentNullException(NameOf(idField))
            Else
                Dim idColumnData As New IDColumnData(idField)
                Return idField.ParentNode.DBAdapter.VerifyForeignKey(idColumnData)
            End If
        End Function

        ''' <summary>
        ''' GetIdentifier is called only to validate the foreign-key name, and its result is
        ''' discarded. This call comes before the null check.
        ''' </summary>
        Public Shared Sub AddForeignKey(idField As IDDataField)
            'Validate the name
            idField.GetIdentifier(DBInterface.IdentifierType.ForeignKey, False)

            If idField Is Nothing Then
                Throw New ArgumentNullException(NameOf(idField))
            Else
                Dim idColumnData As New IDColumnData(idField)
                idField.ParentNode.DBAdapter.AddForeignKey(idColumnData)
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the constraint by dropping and re-adding it through the two public methods.
        ''' Each builds its own IDColumnData.
        ''' </summary>
        Public Shared Sub AlterForeignKey(idField As IDDataField)
            If idField Is Nothing Then
                Throw New ArgumentNullException(NameOf(idField))
            Else
                DropForeignKey(idField)
                AddForeignKey(idField)
            End If
        End Sub

        Public Shared Sub DropForeignKey(idField As IDDataField)
            If idField Is Nothing Then
                Throw New ArgumentNullException(NameOf(idField))
            Else
                Dim idColumnData As New IDColumnData(idField)
                idField.ParentNode.DBAdapter.DropForeignKey(idColumnData)
            End If
        End Sub

        ''' <summary>
        ''' Access-model nodes are collected before data-root nodes. Because AddNodes skips nodes
        ''' already listed, a data node keeps the position the access model first gave it.
        ''' </summary>
        Public Shared Sub DropM4IdentifierObjects(dataModel As DataModel)
            Dim nodes As List(Of DataNode)

            'Order the nodes before dropping the objects
            nodes = New List(Of DataNode)
            For Each accessModelNode As AccessModelNode In dataModel.AppModel.AccessModel.AccessModelNodes
                AddNodes(accessModelNode, nodes)
            Next

            For Each dataRootNode As DataRootNode In dataModel.DataRootNodes
                AddNodes(dataRootNode, nodes)
            Next

            'Drop the objects
            nodes.Reverse()
            For Each dataNode As DataNode In nodes
                DropM4IdentifierObjects(dataNode)
            Next

        End Sub

        ''' <summary>
        ''' Walks one access node depth-first. It places its data node relative to the parent's data
        ''' node, then recurses into child nodes and, for root nodes, child root nodes.
        ''' </summary>
        Private Shared Sub AddNodes(accessNode As AccessNode, dataNodes As List(Of DataNode))
            Dim accessRootNode As AccessRootNode = Nothing

            If TypeOf accessNode Is AccessRootNode Then
                accessRootNode = accessNode
            End If

            'Add data nodes ordered based on the application access model hierarchy
            If accessNode.ParentNode Is Nothing Then
                AddNodes(accessNode.DataNode, Nothing, dataNodes)
            ElseIf accessRootNode IsNot Nothing Then
                ' ParentIsChildNode reverses the relation: the access parent's data node is
                ' treated as the child. It is inserted directly after this node's data node.
                If accessRootNode.ParentIsChildNode Then
                    AddNodes(accessNode.ParentNode.DataNode, accessNode.DataNode, dataNodes)
                Else
                    AddNodes(accessNode.DataNode, accessNode.ParentNode.DataNode, dataNodes)
                End If
            Else
                AddNodes(accessNode.DataNode, accessNode.ParentNode.DataNode, dataNodes)
            End If

            For Each childAccessNode As AccessNode In accessNode.ChildNodes
                AddNodes(childAccessNode, dataNodes)
            Next

            If accessRootNode IsNot Nothing Then
                For Each childAccessRootNode As AccessRootNode In accessRootNode.ChildRootNodes
                    AddNodes(childAccessRootNode, dataNodes)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Walks the data-node tree depth-first, placing each node after its own data parent.
        ''' </summary>
        Private Shared Sub AddNodes(dataNode As DataNode, dataNodes As List(Of DataNode))
            AddNodes(dataNode, dataNode.ParentNode, dataNodes)

            For Each childDataNode As DataNode In dataNode.ChildNodes
                AddNodes(childDataNode, dataNodes)
            Next
        End Sub

        ''' <summary>
        ''' The insertion rule skips a node that is already listed. Otherwise it inserts the node
        ''' right after its parent if the parent is listed, or appends it. Example: list [A, B], add
        ''' C with parent A gives [A, C, B]; reversed this is [B, C, A], so C is handled before A.
        ''' </summary>
        Private Shared Sub AddNodes(dataNode As DataNode, parentNode As DataNode, dataNodes As List(Of DataNode))
            Dim nodeIndex As Integer

            If Not dataNodes.Contains(dataNode) Then
                If parentNode IsNot Nothing AndAlso dataNodes.Contains(parentNode) Then
                    nodeIndex = dataNodes.IndexOf(parentNode)
                    dataNodes.Insert(nodeIndex + 1, dataNode)
                Else
                    dataNodes.Add(dataNode)
                End If
            End If
        End Sub

        Private Shared Sub DropM4IdentifierObjects(dataNode As DataNode)
            Dim standardField As StandardDataField
            Dim dropMainDBObjects As Boolean
            Dim dropHistoryDBObject As Boolean

            ' For each field, decide separately whether the main-table and history-table objects
            ' exist. StandardDataField can limit itself to one table. Every other field type
            ' counts as main-table, and also as history-table when the node writes history.
            For Each dataField As DataField In dataNode.AllFields
                If TypeOf dataField Is StandardDataField Then
                    standardField = dataField
                    dropMainDBObjects = Not standardField.IsHistoryTableOnly
                    dropHistoryDBObject = dataNode.WriteHistory AndAlso Not standardField.IsMainTableOnly
                Else
                    dropMainDBObjects = True
                    dropHistoryDBObject = dataNode.WriteHistory
                End If

                'Drop if already exists
                If dropMainDBObjects Then
                    ' ID fields on the main table use IDColumnData so that ID-specific objects are
                    ' covered. Their history copies are always passed as plain ColumnData.
                    If TypeOf dataField Is IDDataField Then
                        'Drop ID Column
                        dataNode.DBAdapter.DropM4IdentifierObjects(New IDColumnData(dataField))
                    Else
                        dataNode.DBAdapter.DropM4IdentifierObjects(New ColumnData(dataField, False))
                    End If
                End If

                If dropHistoryDBObject Then
                    'Drop History columns if it exists
                    dataNode.DBAdapter.DropM4IdentifierObjects(New ColumnData(dataField, True))
                End If
            Next
        End Sub

        Public Shared Function GetMultipleResultsForUpdateIDField(idDataField As IDDataField) As DataTable
            Dim sql As String

            sql = GetMultipleResultsForUpdateIDFieldSQL(idDataField)

            ' The SQL is built with the parent node's quote strings but runs on the foreign node's
            ' adapter.
            Return idDataField.ForeignNode.DBAdapter.GetTable(sql)
        End Function

        ''' <summary>
        ''' Builds a query that reports foreign-table key values matching more than one foreign row
        ''' for child rows whose ID field is still NULL. An ID lookup on those keys would be
        ''' ambiguous.
        ''' </summary>
        Public Shared Function GetMultipleResultsForUpdateIDFieldSQL(idDataField As IDDataField) As String
            Dim sql As String
            Dim leftQuote As String = idDataField.ParentNode.DBAdapter.LeftQuote
            Dim rightQuote As String = idDataField.ParentNode.DBAdapter.RightQuote
            Dim masterColumnList As List(Of String) = New List(Of String)
            Dim otherColumnList As List(Of String) = New List(Of String)
            Dim joinList As List(Of String) = New List(Of String)
            Dim fullColumnName As String

            'Create lists for the master table columns, other table columns and join columns
            For Each idColumnPair As IDColumns In idDataField.IDColumns
                'The master table for the other classes is the child table of for this node
                fullColumnName = idDataField.ForeignNode.QuotedTableName & "." & leftQuote & idColumnPair.ParentIDColumn & rightQuote
                If Not masterColumnList.Contains(fullColumnName) Then masterColumnList.Add(fullColumnName)

                fullColumnName = idDataField.ParentNode.QuotedTableName & "." & leftQuote & idColumnPair.ChildIDColumn & rightQuote
                If Not otherColumnList.Contains(fullColumnName) Then otherColumnList.Add(fullColumnName)

                joinList.Add(idDataField.ForeignNode.QuotedTableName & "." & leftQuote & idColumnPair.ParentIDColumn & rightQuote &
                            " = " & leftQuote & "child" & rightQuote & "." & leftQuote & idColumnPair.ChildIDColumn & rightQuote)
            Next

            'Create the SQL string
            sql = "SELECT " & String.Join("," & vbCrLf, masterColumnList) & ","
            sql &= vbCrLf & "COUNT(*) AS " & leftQuote & "Count" & rightQuote
            sql &= vbCrLf & "FROM " & idDataField.ForeignNode.QuotedTableName
            ' DISTINCT makes each child key combination count once, so Count reflects the number
            ' of foreign rows matched, not the number of child rows.
            sql &= vbCrLf & "INNER JOIN (SELECT DISTINCT " & String.Join("," & vbCrLf, otherColumnList)
            sql &= vbCrLf & "FROM " & idDataField.ParentNode.QuotedTableName
            sql &= vbCrLf & "WHERE " & idDataField.QuotedFullColumnName & " IS NULL) " & leftQuote & "child" & rightQuote
            sql &= vbCrLf & "ON " & String.Join(vbCrLf & "AND ", joinList)

            sql &= vbCrLf & "GROUP BY " & String.Join("," & vbCrLf, masterColumnList)
            sql &= vbCrLf & "HAVING COUNT(*) > 1"

            Return sql
        End Function

    End Class

End Namespace
