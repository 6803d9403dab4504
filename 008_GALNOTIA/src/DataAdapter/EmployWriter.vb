Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.EmployModel

Namespace DataAdapter
    ''' <summary>
    ''' Writes or deletes a row together with its child rows, one NodeDataAdapter call per row in
    ''' list order.
    ''' </summary>
    Public Class EmployWriter
        Public Shared Sub WriteEmployRows(parentEmployRow As EmployRow)
            Dim employRows As New List(Of EmployRow)
            Dim nodeData As NodeData
            Dim writtenFields As New List(Of EmployField)

            If parentEmployRow Is Nothing Then Throw New ArgumentNullException(NameOf(parentEmployRow))

            'If parentEmployRow needs to be and/or hasn't been written, add it here
            employRows.Add(parentEmployRow)
            'We only add child rows to write here, not to delete
            'Reason is that when parent row is written with trigger replication, 
            'the replication function may already have deleted its child rows if replication direction goes both ways.
            'If we still try to delete a child row that was already deleted, we get an error that we try to delete a row that isn't there
            AddChildRowsToWrite(parentEmployRow, employRows)

            For Each employRow In employRows
                nodeData = New NodeData(employRow.AccessNode.DataNode)
                For Each f In employRow.EditedFields
                    nodeData.FieldValues.Add(f.AccessField.DataField.ColumnName, f.FieldValue.ValidatedValue)
                Next

                ' A new row without edited fields is still written when its node writes empty
                ' records or when edited children need it to exist.
                If employRow.HasEditedFields OrElse
                    (employRow.IsNew AndAlso (employRow.AccessNode.WriteEmptyRecords OrElse employRow.HasEditedChildRows)) Then
                    nodeData.M4ID = employRow.M4ID
                    If employRow.IsNew Then
                        ' The link column is the parent's table name followed by "M4ID", e.g.
                        ' parent table A gives column AM4ID.
                        If employRow.ParentRow IsNot Nothing Then nodeData.FieldValues.Add(employRow.ParentRow.AccessNode.DataNode.TableName & "M4ID", employRow.ParentRow.M4ID)

                        If employRow.AccessNode.IsAccessRootNodeType Then
                            'If this record has child rows that are also new, we need to set the parent id that this row is about to create
                            For Each childNode In employRow.ChildNodes
                                ' Here the link is reversed: this row stores the M4ID of the first
                                ' row of that child node. AddChildRowsToWrite places such rows
                                ' before this one in the list.
                                If childNode.AccessNode.IsAccessRootNodeType AndAlso
                                    childNode.AccessNode.AccessRootNode.ParentIsChildNode Then
                                    'If the child row parent is this parent row, set M4id value
                                    nodeData.FieldValues.Add(childNode.AccessNode.DataNode.TableName & "M4ID", childNode.Rows(0).M4ID)
                                End If
                            Next
                        End If
                    End If

                    ' If this throws, rows earlier in the list stay written, and this row keeps
                    ' its start values and IsNew.
                    NodeDataAdapter.WriteNode(nodeData)

                    ' writtenFields grows over the whole call, so each pass also resets the start
                    ' values of rows written earlier.
                    writtenFields.AddRange(employRow.EditedFields)
                    For Each editedField In writtenFields
                        editedField.FieldValue.StartValue = editedField.FieldValue.ValidatedValue
                    Next
                    employRow.IsNew = False
                End If
            Next
        End Sub

        'AddChildRowsToWrite here loops the parent, adds child rows that need to be added to list that are to written
        'If the child row is about to be created and its row_id needs to be present before, it adds the child rows to the top of the list
        Private Shared Sub AddChildRowsToWrite(employRow As EmployRow, childRows As List(Of EmployRow))
            Dim parentRowIsNew As Boolean
            For Each childNode In employRow.ChildNodes
                If childNode.AccessNode.IsAccessRootNodeType Then
                    ' True when this row references the child node's row (ParentIsChildNode), not
                    ' when the parent row is new.
                    parentRowIsNew = childNode.AccessNode.AccessRootNode.ParentIsChildNode
                Else
                    parentRowIsNew = False
                End If
                For Each childRow In childNode.Rows
                    If childRow.IsEmployEdited Then
                        If parentRowIsNew Then
                            ' Puts the child directly before employRow so the child is written
                            ' first. employRow must already be in the list; otherwise IndexOf
                            ' returns -1 and Insert throws.
                            childRows.Insert(childRows.IndexOf(employRow), childRow)
                        Else
                            childRows.Add(childRow)
                        End If
                    End If

                    ' Recurses even for unedited rows, so edited grandchildren are still
                    ' collected.
                    AddChildRowsToWrite(childRow, childRows)
                Next
            Next
        End Sub

        Public Shared Sub DeleteEmployRow(employRow As EmployRow)
            Dim employRows As New List(Of EmployRow)

            If employRow Is Nothing Then Throw New ArgumentNullException(NameOf(employRow))

            ' A new row has no stored record, so it is not deleted, but its descendants are still
            ' visited.
            If Not employRow.IsNew Then employRows.Add(employRow)
            AddChildRowsToDelete(employRow, employRows)
            ' Rows are collected parents before children, so reversing deletes children first.
            ' Rows inserted before their parent end up after it, so they are deleted once the
            ' referencing row is gone.
            employRows.Reverse()

            For Each employRow In employRows
                NodeDataAdapter.DeleteNode(New NodeData(employRow.AccessNode.DataNode) With {.M4ID = employRow.M4ID})
            Next
        End Sub

        'AddChildRowsToDelete here loops the parent, adds child rows that need to be deleted to list that is to be deleted
        'If the child row is immediately about to be deleted and won't cascade delete its children, it adds the child rows to the top of the list
        Private Shared Sub AddChildRowsToDelete(employRow As EmployRow, childRows As List(Of EmployRow))
            Dim parentRowIsDeleting, deleteIfParentIsDeleting As Boolean
            For Each childNode In employRow.ChildNodes
                If childNode.AccessNode.IsAccessRootNodeType Then
                    ' Rows of a node this row references are deleted only when
                    ' DeleteIfParentIsDeleting is set. Ordinary child nodes are always deleted.
                    parentRowIsDeleting = childNode.AccessNode.AccessRootNode.ParentIsChildNode
                    If parentRowIsDeleting Then
                        deleteIfParentIsDeleting = parentRowIsDeleting AndAlso childNode.AccessNode.AccessRootNode.DeleteIfParentIsDeleting
                    Else
                        deleteIfParentIsDeleting = True
                    End If
                Else
                    parentRowIsDeleting = False
                    deleteIfParentIsDeleting = True
                End If

                ' When skipped, the whole subtree below that node is kept.
                If deleteIfParentIsDeleting Then
                    For Each childRow In childNode.Rows
                        If Not childRow.IsNew Then
                            If parentRowIsDeleting Then
                                ' Inserted before employRow, so after the reverse it is deleted
                                ' after the row that references it. When employRow is not in the
                                ' list it is not deleted, so the child is appended.
                                Dim insertIndex As Integer = childRows.IndexOf(employRow)
                                If insertIndex < 0 Then
                                    childRows.Add(childRow)
                                Else
                                    childRows.Insert(insertIndex, childRow)
                                End If
                            Else
                                childRows.Add(childRow)
                            End If
                        End If

                        AddChildRowsToDelete(childRow, childRows)
                    Next
                End If
            Next
        End Sub
    End Class
End Namespace
