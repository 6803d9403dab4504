' Loads an employ record and its nested child records from database tables described by an access
' model, builds them into EmployRow trees, and answers questions about references, change history
' and reloads. ReadEmploy reads the root row by M4ID and optionally checks an open lock.
' AddNodeData then recursively queries each child node, with ReadNodeData building every SELECT
' and AddRowData copying result values into field start values. PostReadAction finally runs
' post-read hooks and validation over the finished tree. GetReferences finds rows elsewhere that
' point at a record through selection lists or child foreign keys, and ReloadEmployRow rereads
' existing rows through OnReload. All members are Shared and keep no state between calls.
Option Explicit On
Option Strict On

Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.DBInterface
Imports GALNOTIA.Exceptions
Imports GALNOTIA.Tools

Namespace DataAdapter

    ''' <summary>
    ''' Class to read Employ data from the database.
    ''' </summary>
    Public Class EmployReader

        ''' <summary>
        ''' Reads the employ data.
        ''' </summary>
        ''' <param name="accessModelNode">The access model node.</param>
        ''' <param name="M4ID">The GALNOTIA unique identifier.</param>
        ''' <returns>The Employ root node.</returns>
        ''' <exception cref="ArgumentNullException">accessModelNode</exception>
        ''' <exception cref="RecordNotFoundException">Thrown if no record found.</exception>
        ''' <exception cref="StandardException">ReadEmploy returned multiple rows for M4ID: ' + M4ID.ToString()</exception>
        Public Shared Function ReadEmploy(accessModelNode As AccessModelNode, M4ID As Guid) As EmployModel.EmployRow
            ' The row is built from the model node and the requested M4ID before any query runs;
            ' AddRowData later fills the Fields this row exposes.
            Dim employRow As New EmployModel.EmployRow(accessModelNode, M4ID)

            If (accessModelNode Is Nothing) Then
                Throw New ArgumentNullException("accessModelNode")
            End If

            ' The root is matched on its own M4ID column, so exactly one row is expected: zero
            ' means the record does not exist, and more than one is treated as a data error.
            Dim rootTable As DataTable = ReadNodeData(accessModelNode, M4ID, "M4ID")
            Select Case rootTable.Rows.Count
                Case 0
                    Throw New RecordNotFoundException(accessModelNode.DataNode, M4ID)
                Case 1
                    AddRowData(employRow, rootTable.Rows(0))
                    ' With open locking enabled, the lock for this M4ID is fetched or taken; if it
                    ' is held by someone else the read fails with RecordLockedException, which
                    ' receives the already filled row.
                    If accessModelNode.UseOpenLock Then
                        Dim lockData As LockData = M4App.OpenLockAdapter.GetOrSetLock(M4ID)
                        If Not lockData.IsSelfLock Then
                            Throw New RecordLockedException(employRow, lockData)
                        End If
                    End If
                Case Else
                    Throw New StandardException("ReadEmploy returned multiple rows for M4ID: " + M4ID.ToString())
            End Select

            ' Child nodes and child root nodes both go through the same recursive AddNodeData,
            ' which tells them apart by node type when choosing the key column.
            For Each accessNode As AccessNode In accessModelNode.ChildNodes
                AddNodeData(employRow, accessNode)
            Next

            For Each accessNode As AccessRootNode In accessModelNode.ChildRootNodes
                AddNodeData(employRow, accessNode)
            Next

            ' Post-read hooks and validation run only after the whole tree is filled, so they see
            ' child rows as well as the root's values.
            PostReadAction(employRow)

            Return employRow
        End Function

        ''' <summary>
        ''' Walks the row tree depth first: the row's own PostReadActions, then Validate on each of
        ''' its fields, then the same for every child row in every child node.
        ''' </summary>
        Private Shared Sub PostReadAction(employRow As EmployModel.EmployRow)
            employRow.PostReadActions()

            For Each employField As EmployModel.EmployField In employRow.Fields
                employField.Validate()
            Next

            For Each employNode As EmployModel.EmployNode In employRow.ChildNodes
                For Each childEmployRow As EmployModel.EmployRow In employNode.Rows
                    PostReadAction(childEmployRow)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Loads one child node's rows under parentRow and recurses into their children. A node
        ''' whose query yields no table or no rows adds no EmployNode, so ChildNodes only holds
        ''' nodes that have data.
        ''' </summary>
        Private Shared Sub AddNodeData(parentRow As EmployModel.EmployRow, accessNode As AccessNode)
            Dim idName As String = ""
            Dim idValue As Guid
            ' There are two ways to find child rows. A root node whose parent is a child node is
            ' matched on its own M4ID, taken from the parent row's ID field named after the child
            ' table plus M4ID; for example, table T gives key TM4ID. Otherwise the child rows hold
            ' a foreign key column named after the parent table plus M4ID, for example PM4ID for
            ' parent table P, which is compared with the parent's M4ID.
            If accessNode.IsAccessRootNodeType AndAlso accessNode.AccessRootNode.ParentIsChildNode Then
                idName = "M4ID"
                idValue = parentRow.IDFields(accessNode.DataNode.TableName + "M4ID")
            Else
                idName = parentRow.AccessNode.DataNode.TableName + "M4ID"
                idValue = parentRow.M4ID
            End If

            Dim table = ReadNodeData(accessNode, idValue, idName)
            ' ReadNodeData returns Nothing when the node has no fields, so that case is handled
            ' like an empty result.
            If table Is Nothing OrElse table.Rows.Count = 0 Then
                Return
            End If

            Dim employNode As New EmployModel.EmployNode(accessNode, parentRow)
            parentRow.ChildNodes.Add(employNode)

            For Each row As DataRow In table.Rows
                Dim employRow As EmployModel.EmployRow
                ' Each child row's identity comes from its M4ID column, converted through the
                ' node's DBAdapter in the same way that AddRowData converts GUID fields.
                employRow = New EmployModel.EmployRow(parentRow, accessNode, accessNode.DataNode.DBAdapter.ConvertToGuid(row("M4ID")))
                AddRowData(employRow, row)

                ' Every row of this node gets its own nested children, and the recursion continues
                ' until a node has no child nodes or no matching rows.
                For Each childNode As AccessNode In accessNode.GetAllChildNodes()
                    AddNodeData(employRow, childNode)
                Next
            Next
        End Sub

        Private Shared Function ReadNodeData(node As AccessNode, id As Guid, idName As String) As DataTable
            Dim command As New DBCommand()
            Dim sql As String
            Dim columnNames As New List(Of String)
            Dim param As Parameter
            ' The quote characters come from the node's own adapter, so identifiers are quoted in
            ' the dialect of the database holding this node.
            Dim leftQuote = node.DataNode.DBAdapter.LeftQuote
            Dim rightQuote = node.DataNode.DBAdapter.RightQuote

            For Each accessField In node.Fields
                columnNames.Add(accessField.DataField.QuotedFullColumnName)
            Next

            'return nothing if the node.field is empty
            If columnNames.Count = 0 Then
                Return Nothing
            End If
            ' ID, M4ID and M4User columns are appended only after the emptiness check, so a node
            ' with ID fields but no fields is still skipped. AddRowData uses the ID columns to
            ' fill IDFields, and AddNodeData uses M4ID as each child row's identity.
            For Each dataIDField In node.DataNode.IDFields
                columnNames.Add(dataIDField.QuotedFullColumnName)
            Next
            columnNames.Add(node.DataNode.QuotedTableName + "." + leftQuote + "M4ID" + rightQuote)
            columnNames.Add(node.DataNode.QuotedTableName + "." + leftQuote + "M4User" + rightQuote)

            sql = "SELECT"
            sql += vbCrLf + String.Join("," & vbCrLf, columnNames)
            sql += vbCrLf + "FROM " + node.DataNode.QuotedTableName
            ' The filter reads table.idName = @M4ID. For a root read idName is M4ID; for child
            ' reads it is the foreign key or M4ID that AddNodeData chose.
            sql += vbCrLf + "WHERE " + node.DataNode.QuotedTableName + "." + leftQuote + idName + rightQuote + " = @M4ID"

            param = New Parameter()
            param.Name = "@M4ID"
            param.DataType = ApplicationModel.DataType.GUIDData
            param.Value = id
            command.Parameters.Add(param)

            command.CommandText = sql
            command.CommandType = CommandType.Text

            Return node.DataNode.DBAdapter.GetTable(command)
        End Function

        ''' <summary>
        ''' Copies one result row into the EmployRow: M4User first, then each field's StartValue,
        ''' then the ID fields. Columns missing from the result are skipped, and an exception on one
        ''' field is logged without stopping the others, so a row can end up partly filled.
        ''' </summary>
        Private Shared Sub AddRowData(employRow As EmployModel.EmployRow, row As DataRow)
            Dim value As Object

            ' The query selects M4User; DataTable column lookups by name fall back to a
            ' case-insensitive match, so M4user finds that column.
            If row.Table.Columns.Contains("M4user") Then
                employRow.M4User = row("M4user").ToString()
            End If

            For Each employField As EmployModel.EmployField In employRow.Fields
                If row.Table.Columns.Contains(employField.AccessField.DataField.ColumnName) Then
                    Try
                        ' DBNull becomes Nothing, and GUID columns go through the adapter's
                        ' ConvertToGuid; any other value is stored as the provider returned it.
                        If row(employField.AccessField.DataField.ColumnName) Is DBNull.Value Then
                            value = Nothing
                        ElseIf employField.AccessField.DataField.DataType = ApplicationModel.DataType.GUIDData Then
                            value = employRow.AccessNode.DataNode.DBAdapter.ConvertToGuid(row(employField.AccessField.DataField.ColumnName))
                        Else
                            value = row(employField.AccessField.DataField.ColumnName)
                        End If
                        ' Reading sets StartValue, whereas UpdateRowData passes reloaded values to
                        ' OnReload instead.
                        employField.FieldValue.StartValue = value
                    Catch ex As Exception
                        LogManager.LogException("Exception in EmployReader.AddRowData - Setting StartValue.", ex)
                    End Try
                End If
            Next

            ' ID fields are keyed by column name; AddNodeData later looks up a child table's key
            ' here by that table's name plus M4ID.
            For Each dataIDField In employRow.AccessNode.DataNode.IDFields
                If row.Table.Columns.Contains(dataIDField.ColumnName) Then
                    Try
                        employRow.IDFields.Add(dataIDField.ColumnName, dataIDField.ParentNode.DBAdapter.ConvertToGuid(row(dataIDField.ColumnName)))
                    Catch ex As Exception
                        LogManager.LogException("Exception in EmployReader.AddRowData - Adding IDField.", ex)
                    End Try
                End If
            Next
        End Sub

        ''' <summary>
        ''' Gets the external references.
        ''' </summary>
        ''' <param name="employRow">The employ row.</param>
        ''' <returns>The list of external references.</returns>
        Public Shared Function GetReferences(employRow As EmployModel.EmployRow, deleting As Boolean) As EmployModel.ReferenceData
            ' Selection references are gathered in every case. Child references, which are rows
            ' whose foreign key holds this row's M4ID, are gathered only when deleting is True.
            Dim referenceData As New EmployModel.ReferenceData(employRow)

            referenceData.SelectionReferences = GetSelectionReferences(employRow, deleting)
            If deleting Then
                referenceData.ChildReferences = GetChildReferences(employRow)
            End If
            Return referenceData
        End Function

        ''' <summary>
        ''' Gets the selection references.
        ''' </summary>
        ''' <param name="employRow">The employ row.</param>
        ''' <returns>List of SelectionReference objects.</returns>
        Public Shared Function GetSelectionReferences(employRow As EmployModel.EmployRow, deleting As Boolean) As List(Of EmployModel.SelectionReference)
            ' Finds rows anywhere in the access model whose selection-list field holds a value
            ' taken from this row.
            Dim selectionReferences As List(Of EmployModel.SelectionReference) = New List(Of EmployModel.SelectionReference)

            If (employRow Is Nothing) Then
                Throw New ArgumentNullException("employRow")
            End If

            ' Creates references for each field where field value is edited and 
            ' where each field is used in a selection list.
            For Each selectionList In M4App.ClientAppModel.SelectionModel.SelectionLists
                ' Only selection lists drawn from this row's data node can take values from it,
                ' and the list's ValueField tells which field of the row supplies the stored
                ' value.
                If selectionList.DataNode.Guid = employRow.AccessNode.DataNode.Guid Then
                    For Each employField In employRow.Fields
                        If selectionList.ValueField.Guid = employField.AccessField.DataField.Guid Then
                            Dim valueEmployField = employField
                            ' When not deleting, a field is checked only if its value was edited;
                            ' when deleting, every matching field is checked.
                            If (deleting OrElse valueEmployField.FieldValue.IsEdited) Then
                                For Each accessModelNode In M4App.ClientAppModel.AccessModel.AccessModelNodes
                                    AddSelectionReferences(selectionReferences, accessModelNode, selectionList, valueEmployField)
                                Next
                            End If
                            ' The field loop stops at the first field matching the list's value
                            ' field, while the outer loop goes on to the next selection list.
                            Exit For
                        End If
                    Next
                End If
            Next

            Return selectionReferences
        End Function

        ''' <summary>
        ''' Recursively walks an access node and its child nodes, querying every field whose values
        ''' come from the given selection list.
        ''' </summary>
        Private Shared Sub AddSelectionReferences(references As List(Of EmployModel.SelectionReference), accessNode As AccessNode, selectionList As SelectionList, valueEmployField As EmployModel.EmployField)
            For Each accessField In accessNode.Fields
                If accessField.SelectionList IsNot Nothing AndAlso accessField.SelectionList.Guid = selectionList.Guid Then
                    AddSelectionReferences(references, accessField, valueEmployField)
                End If
            Next
            For Each childNode In accessNode.ChildNodes
                AddSelectionReferences(references, childNode, selectionList, valueEmployField)
            Next
        End Sub

        ''' <summary>
        ''' Queries the table behind accessField's node for rows whose column equals the row field's
        ''' validated value. With readable header fields, one reference is added per matching row,
        ''' its TargetRecord being the header values joined with comma and space, such as Smith, 42.
        ''' Without them a COUNT query runs instead and one reference such as 3 records is added,
        ''' including when the count is 0.
        ''' </summary>
        Private Shared Sub AddSelectionReferences(references As List(Of EmployModel.SelectionReference), accessField As AccessField, valueEmployField As EmployModel.EmployField)
            Dim command As New DBCommand()
            Dim sql As String
            Dim columnNames As New List(Of String)
            Dim headerColumnNames As New List(Of String)
            Dim param As Parameter
            Dim table As DataTable
            Dim parentNode As AccessNode = accessField.ParentNode
            Dim leftQuote = parentNode.DataNode.DBAdapter.LeftQuote
            Dim rightQuote = parentNode.DataNode.DBAdapter.RightQuote

            For Each accessOtherField In parentNode.Fields
                ' Only header fields with read permission are selected; if none qualify, the COUNT
                ' form is used.
                If accessOtherField.IsHeaderField AndAlso accessOtherField.ReadPermission() Then
                    columnNames.Add(accessOtherField.DataField.QuotedFullColumnName)
                    headerColumnNames.Add(accessOtherField.DataField.ColumnName)
                End If
            Next

            If columnNames.Count = 0 Then
                sql = "SELECT COUNT(*) As NUM"
            Else
                sql = "SELECT " & vbCrLf + String.Join("," & vbCrLf, columnNames)
            End If
            sql += vbCrLf + "FROM " + parentNode.DataNode.QuotedTableName
            sql += vbCrLf + "WHERE " + parentNode.DataNode.QuotedTableName + "." + accessField.DataField.QuotedColumnName + " = @EmployFieldValue"

            param = New Parameter()
            param.Name = "@EmployFieldValue"
            param.DataType = accessField.DataField.DataType
            ' The parameter takes the data type of the referencing column, not of the value field,
            ' while its value is the row field's ValidatedValue.
            param.Value = valueEmployField.FieldValue.ValidatedValue
            command.Parameters.Add(param)

            command.CommandText = sql
            command.CommandType = CommandType.Text

            table = parentNode.DataNode.DBAdapter.GetTable(command)

            If headerColumnNames.Count = 0 Then
                Dim selectionReference As New EmployModel.SelectionReference()
                selectionReference.SelectionField = valueEmployField.AccessField.Header
                selectionReference.TargetField = accessField.Header
                ' COUNT(*) without GROUP BY always returns one row, so Rows(0) exists here.
                selectionReference.TargetRecord = table.Rows(0)("NUM").ToString() + " records"
                selectionReference.TargetTable = parentNode.Header
                references.Add(selectionReference)
                Return
            End If

            For Each row As DataRow In table.Rows
                Dim targetRowStringList As New List(Of String)

                For Each headerColumnName In headerColumnNames
                    targetRowStringList.Add(row(headerColumnName).ToString())
                Next

                Dim selectionReference As New EmployModel.SelectionReference()
                selectionReference.SelectionField = valueEmployField.AccessField.Header
                selectionReference.TargetField = accessField.Header

                selectionReference.TargetRecord = String.Join(", ", targetRowStringList)
                selectionReference.TargetTable = parentNode.Header
                references.Add(selectionReference)
            Next
        End Sub

        ''' <summary>
        ''' Gets the child references.
        ''' </summary>
        ''' <param name="employRow">The employ row.</param>
        ''' <returns>List of ChildReference objects.</returns>
        Public Shared Function GetChildReferences(employRow As EmployModel.EmployRow) As List(Of EmployModel.ChildReference)
            ' Lists records in other root nodes whose foreign key column points at this row,
            ' skipping root nodes that belong to the row's own model tree.
            Dim childReferences As List(Of EmployModel.ChildReference) = New List(Of EmployModel.ChildReference)
            Dim employRootGuidList = New List(Of Guid)

            If (employRow Is Nothing) Then
                Throw New ArgumentNullException("employRow")
            End If

            ' Collects the Guids of all child root nodes below the row's own model node;
            ' AddChildReferences leaves those nodes out of the search.
            AddEmployRootGuids(employRow.AccessNode.AccessModelNode, employRootGuidList)

            For Each accessModelNode In M4App.ClientAppModel.AccessModel.AccessModelNodes
                AddChildReferences(childReferences, accessModelNode, employRow, employRootGuidList)
            Next

            Return childReferences
        End Function

        ''' <summary>
        ''' Depth-first collection of child root node Guids; the starting node itself is not added.
        ''' </summary>
        Private Shared Sub AddEmployRootGuids(accessRootNode As AccessRootNode, employRootGuids As List(Of Guid))
            For Each accessChildRootNode In accessRootNode.ChildRootNodes
                employRootGuids.Add(accessChildRootNode.Guid)
                AddEmployRootGuids(accessChildRootNode, employRootGuids)
            Next
        End Sub

        ''' <summary>
        ''' Searches the whole root-node tree for nodes built on the same data node as the row's
        ''' model node. For each match, two kinds of node are queried for rows keyed to this row,
        ''' unless their Guid is in employRootGuids: its parent when ParentIsChildNode is set, and
        ''' its child root nodes without ParentIsChildNode. The recursion then continues into all
        ''' child root nodes whether or not the node matched.
        ''' </summary>
        Private Shared Sub AddChildReferences(references As List(Of EmployModel.ChildReference), accessRootNode As AccessRootNode, employRow As EmployModel.EmployRow, employRootGuids As List(Of Guid))
            If accessRootNode.DataNode.Guid = employRow.AccessNode.AccessModelNode.DataNode.Guid Then
                If (accessRootNode.ParentIsChildNode) Then
                    If accessRootNode.ParentNode IsNot Nothing AndAlso Not employRootGuids.Contains(accessRootNode.ParentNode.Guid) Then
                        ' ParentNode is passed as an AccessNode, so the three-argument overload
                        ' runs the actual query.
                        AddChildReferences(references, accessRootNode.ParentNode, employRow)
                    End If
                End If
                For Each childRootNode In accessRootNode.ChildRootNodes
                    If Not childRootNode.ParentIsChildNode AndAlso Not employRootGuids.Contains(childRootNode.Guid) Then
                        AddChildReferences(references, childRootNode, employRow)
                    End If
                Next
            End If

            For Each childNode In accessRootNode.ChildRootNodes
                AddChildReferences(references, childNode, employRow, employRootGuids)
            Next
        End Sub

        ''' <summary>
        ''' Queries accessNode's table for rows whose column named after the row's table plus M4ID
        ''' equals the row's M4ID; for example, row table P gives column PM4ID. Readable header
        ''' fields are listed per row, joined with comma and space. Without them, one COUNT-based
        ''' reference such as 5 records is added, even when the count is 0.
        ''' </summary>
        Private Shared Sub AddChildReferences(references As List(Of EmployModel.ChildReference), accessNode As AccessNode, employRow As EmployModel.EmployRow)
            Dim command As New DBCommand()
            Dim sql As String
            Dim columnNames As New List(Of String)
            Dim param As Parameter
            Dim table As DataTable
            Dim parentNode As AccessNode = accessNode
            Dim leftQuote = parentNode.DataNode.DBAdapter.LeftQuote
            Dim rightQuote = parentNode.DataNode.DBAdapter.RightQuote

            For Each accessChildField In parentNode.Fields
                If accessChildField.IsHeaderField AndAlso accessChildField.ReadPermission() Then
                    columnNames.Add(accessChildField.DataField.ColumnName)
                End If
            Next

            If columnNames.Count = 0 Then
                sql = "SELECT COUNT(*) As NUM"
            Else
                ' Unlike the selection query, the column names here are bare, and the join wraps
                ' each one as leftQuote, name, rightQuote with commas between. The plain names
                ' stay in columnNames for reading values back from the result.
                sql = "SELECT " & vbCrLf + leftQuote + String.Join(rightQuote + "," & vbCrLf + leftQuote, columnNames) + rightQuote
            End If
            sql += vbCrLf + "FROM " + parentNode.DataNode.QuotedTableName
            ' The foreign key column name comes from the table of the row's own data node, not
            ' from accessNode.
            sql += vbCrLf + "WHERE " + parentNode.DataNode.QuotedTableName + "." + leftQuote + employRow.AccessNode.DataNode.TableName + "M4ID" + rightQuote + " = @M4ID"

            param = New Parameter()
            param.Name = "@M4ID"
            param.DataType = ApplicationModel.DataType.GUIDData
            param.Value = employRow.M4ID
            command.Parameters.Add(param)

            command.CommandText = sql
            command.CommandType = CommandType.Text

            table = accessNode.DataNode.DBAdapter.GetTable(command)

            If columnNames.Count = 0 Then
                Dim childReference As New EmployModel.ChildReference()
                childReference.TargetRecord = table.Rows(0)("NUM").ToString() + " records"
                childReference.TargetTable = parentNode.Header
                references.Add(childReference)
                Return
            End If

            For Each row As DataRow In table.Rows
                Dim targetRowStringList As New List(Of String)

                For Each childColumnName In columnNames
                    targetRowStringList.Add(row(childColumnName).ToString())
                Next

                Dim childReference As New EmployModel.ChildReference()
                childReference.TargetRecord = String.Join(", ", targetRowStringList)
                childReference.TargetTable = parentNode.Header
                references.Add(childReference)
            Next
        End Sub

        ''' <summary>
        ''' Reads the employfield change history.
        ''' </summary>
        ''' <param name="employField">The employfield.</param>
        ''' <returns> The list of history items.</returns>
        ''' <exception cref="ArgumentNullException">employField</exception>
        Public Shared Function ReadChangeHistory(employField As EmployModel.EmployField) As List(Of EmployModel.HistoryItem)
            ' Builds a condensed history of one field: the first stored entry in M4RecordID order,
            ' then each entry whose value differs from the previously kept one. For values A, A,
            ' B, B, A the result is A, B, A. Each kept item is flagged DiffersFromCurrent when its
            ' value string differs from the field's current ValueString.
            Dim historyItems As New List(Of EmployModel.HistoryItem)
            Dim table As DataTable
            Dim historyItem As EmployModel.HistoryItem
            Dim recentHistoryValue As String = ""

            If (employField Is Nothing) Then
                Throw New ArgumentNullException("employField")
            End If
            Dim dataFieldColumnName As String = employField.AccessField.DataField.ColumnName

            ' When the node's history table does not exist, nothing is read and an empty list is
            ' returned.
            If employField.AccessField.DataField.ParentNode.DBAdapter.TableExists(employField.AccessField.DataField.ParentNode.HistoryTableName) Then
                table = ReadHistoryTable(employField)

                If table.Rows.Count <> 0 Then
                    Dim row As DataRow = table.Rows(0)

                    historyItem = New EmployModel.HistoryItem With {
                        .M4Date = CType(row("M4Date"), Date),
                        .M4User = row("M4User").ToString(),
                        .Value = row("Value"),
                        .ValueString = row("Value").ToString()
                    }
                    historyItem.ValueFormattedString = EmployModel.ValueObject.FormatString(historyItem.Value, employField.AccessField, Resources.GetString("CharNullValue"))

                    recentHistoryValue = historyItem.ValueString

                    If recentHistoryValue <> employField.FieldValue.ValueString Then
                        historyItem.DiffersFromCurrent = True
                    End If

                    historyItems.Add(historyItem)
                End If

                ' The loop starts again at row 0, but that row's value equals recentHistoryValue,
                ' so it is skipped and the first entry is not duplicated. Values are compared as
                ' strings, so DBNull and an empty string count as equal.
                For Each row As DataRow In table.Rows
                    If recentHistoryValue <> row("Value").ToString() Then
                        historyItem = New EmployModel.HistoryItem With {
                            .M4Date = CType(row("M4Date"), Date),
                            .M4User = row("M4User").ToString(),
                            .Value = row("Value"),
                            .ValueString = row("Value").ToString()
                        }
                        historyItem.ValueFormattedString = EmployModel.ValueObject.FormatString(historyItem.Value, employField.AccessField, Resources.GetString("CharNullValue"))

                        recentHistoryValue = historyItem.ValueString
                        If recentHistoryValue <> employField.FieldValue.ValueString Then
                            historyItem.DiffersFromCurrent = True
                        End If

                        historyItems.Add(historyItem)
                    End If
                Next
            End If

            Return historyItems
        End Function

        ''' <summary>
        ''' Reads M4Date, M4User and the field's column aliased as Value from the history table for
        ''' the row's M4ID, ordered by M4RecordID. ReadChangeHistory depends on these alias names
        ''' and on this order.
        ''' </summary>
        Private Shared Function ReadHistoryTable(employField As EmployModel.EmployField) As DataTable
            Dim command As DBCommand
            Dim sql As String
            Dim param As Parameter
            Dim columnName As String = employField.AccessField.DataField.QuotedColumnName
            Dim tableName As String = employField.AccessField.DataField.ParentNode.QuotedHistoryTableName
            Dim leftQuote = employField.AccessField.DataField.ParentNode.DBAdapter.LeftQuote
            Dim rightQuote = employField.AccessField.DataField.ParentNode.DBAdapter.RightQuote

            sql = "Select"
            sql += vbCrLf + leftQuote + "M4Date" + rightQuote + ","
            sql += vbCrLf + leftQuote + "M4User" + rightQuote + ","
            sql += vbCrLf + columnName + " As Value"
            sql += vbCrLf + "FROM " + tableName
            sql += vbCrLf + "WHERE " + leftQuote + "M4ID" + rightQuote + " = @M4ID"
            sql += vbCrLf + "ORDER BY " + leftQuote + "M4RecordID" + rightQuote

            command = New DBCommand(sql)

            param = New Parameter()
            param.Name = "@M4ID"
            param.DataType = ApplicationModel.DataType.GUIDData
            param.Value = employField.Row.M4ID
            command.Parameters.Add(param)

            Return employField.AccessField.DataField.ParentNode.DBAdapter.GetTable(command)
        End Function

        ''' <summary>
        ''' Reload the employ row.
        ''' </summary>
        ''' <param name="employRow">The employ row.</param>
        ''' <exception cref="ArgumentNullException">employRow</exception>
        Public Shared Sub ReloadEmployRow(employRow As EmployModel.EmployRow, sender As Object)
            ' Rereads the row and, recursively, its child rows; zero or several matching rows
            ' throw just as in ReadEmploy. Only child rows already present in ChildNodes are
            ' reloaded, and no new child nodes or rows are added.
            If (employRow Is Nothing) Then
                Throw New ArgumentNullException("employRow")
            End If

            ' A new row has no stored record, so it is not queried, but its children are still
            ' visited.
            If Not employRow.IsNew Then
                Dim rootTable As DataTable = ReadNodeData(employRow.AccessNode, employRow.M4ID, "M4ID")
                Select Case rootTable.Rows.Count
                    Case 0
                        Throw New RecordNotFoundException(employRow.AccessNode.DataNode, employRow.M4ID)
                    Case 1
                        UpdateRowData(employRow, rootTable.Rows(0), sender)
                    Case Else
                        Throw New StandardException("ReadEmploy returned multiple rows for M4ID: " + employRow.M4ID.ToString())
                End Select
            End If

            For Each employNode As EmployModel.EmployNode In employRow.ChildNodes
                For Each childEmployRow As EmployModel.EmployRow In employNode.Rows
                    ReloadEmployRow(childEmployRow, sender)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Uses the same column mapping as AddRowData, but values go to FieldValue.OnReload
        ''' together with sender instead of StartValue, and ID fields are not refreshed. A failure
        ''' on one field is logged and skipped.
        ''' </summary>
        Private Shared Sub UpdateRowData(employRow As EmployModel.EmployRow, row As DataRow, sender As Object)
            Dim value As Object

            If row.Table.Columns.Contains("M4user") Then
                employRow.M4User = row("M4user").ToString()
            End If

            For Each employField In employRow.Fields
                If row.Table.Columns.Contains(employField.AccessField.DataField.ColumnName) Then
                    Try
                        value = row(employField.AccessField.DataField.ColumnName)
                        If value Is DBNull.Value Then
                            value = Nothing
                        ElseIf employField.AccessField.DataField.DataType = ApplicationModel.DataType.GUIDData Then
                            value = employRow.AccessNode.DataNode.DBAdapter.ConvertToGuid(value)
                        End If
                        employField.FieldValue.OnReload(value, sender)
                    Catch ex As Exception
                        LogManager.LogException("Exception in EmployReader.UpdateRowData.", ex)
                    End Try
                End If
            Next
        End Sub

        ''' <summary>
        ''' All members are Shared, so an instance carries no state.
        ''' </summary>
        Public Sub New()
        End Sub
    End Class

End Namespace
