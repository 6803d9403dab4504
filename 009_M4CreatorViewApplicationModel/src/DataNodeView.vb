Imports GALNOTIA.ApplicationModel
Imports M4View.Common
Imports M4View.Messaging

''' <summary>
''' Tree node of a data node: its ID fields, standard fields and fields, then one view per child
''' node. The table itself is created with its first column, so creation only marks a missing
''' table and leaves the work to the field views.
''' </summary>
Public Class DataNodeView
    Inherits AppModelNodeView

    Public Sub New(dataNode As DataNode)
        MyBase.New(dataNode)
        Me.DataNode = dataNode
        ImageKey = DataViewFunctions.GetImageKey(dataNode, dataNode.WriteHistory)
        IDDataFieldsView = New IDDataFieldsView(Me)
        Items.Add(IDDataFieldsView)
        StandardFieldsView = New StandardDataFieldsView(dataNode)
        Items.Add(StandardFieldsView)
        DataFieldsView = New DataFieldsView(Me)
        Items.Add(DataFieldsView)
        For Each childNode In dataNode.ChildNodes
            AddChildNodeView(childNode)
        Next
        _AddChildNodeCommand = New CommandView(AddressOf OnAddChildNodeCommand)
        _AddChildNodeCommand.Header = "Add Child Node"
        _AddChildNodeCommand.IsEnabled = Not dataNode.IsFixedChildNodeCollection
    End Sub

    Public Property DataNode As DataNode
    Public Property IDDataFieldsView As IDDataFieldsView
    Public Property StandardFieldsView As StandardDataFieldsView
    Public Property DataFieldsView As DataFieldsView
    Public ReadOnly Property ChildNodeViews As New List(Of DataNodeView)

    Private Sub AddChildNodeView(childNode As DataNode)
        Dim view As New DataNodeView(childNode)
        ChildNodeViews.Add(view)
        Items.Add(view)
    End Sub

    Public ReadOnly Property AddChildNodeCommand As CommandView
    Private Sub OnAddChildNodeCommand(parameter As Object)
        Try
            AddChildNodeView(DataNode.AddNewChildNode())
        Catch ex As Exception
            MessageView.Show("Exception in DataNodeView.OnAddChildNodeCommand:" & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    Protected Overrides Sub OnItemPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        MyBase.OnItemPropertyChanged(sender, e)
        Select Case e.PropertyName
            Case "StatusMain", "StatusHistory"
                ImageKey = DataViewFunctions.GetImageKey(DataNode, DataNode.WriteHistory)
            Case "TableName"
                RaisePropertyChanged("Header")
        End Select
    End Sub

#Region "Attached views"

    ''' <summary>
    ''' The selection list views built on this node. Empty outside an application model tree.
    ''' </summary>
    Public Function GetAttachedSelectionListViews() As List(Of SelectionListView)
        If AppModelView Is Nothing Then Return New List(Of SelectionListView)
        Return AppModelView.SelectionModelView.SelectionListViews.Where(Function(v) v.SelectionList.DataNode Is DataNode).ToList()
    End Function

    Protected Sub DeleteAttachedAccessNodes()
        If AppModelView Is Nothing Then Return
        For Each view In AppModelView.AccessModelView.GetAttachedAccessNodeViews(DataNode)
            view.Delete()
        Next
    End Sub

    Protected Sub DeleteAttachedSelectionLists()
        For Each view In GetAttachedSelectionListViews()
            view.Delete()
        Next
    End Sub

#End Region

#Region "Delete"

    ''' <summary>
    ''' Without tables in the database a plain confirmation is enough. Otherwise the delete dialog
    ''' decides: DeleteAndDrop drops the node's tables and those attached to it, children first,
    ''' DeleteOnly keeps them.
    ''' </summary>
    Protected Overrides Function OnDelete() As Boolean
        Dim tableNames = DataNode.GetAttachedDBTableNames(True, DataNode.WriteHistory)
        If tableNames.Count = 0 Then Return MyBase.OnDelete()
        Dim deleteData As New DeleteDBObjectData With {.ObjectType = DeleteDBObjectType.Table, .ObjectsToDelete = tableNames}
        Select Case DeleteDBObjectDialogView.ShowDialog(deleteData)
            Case DeleteDBObjectDialogResult.DeleteAndDrop
                For Each tableName In Enumerable.Reverse(tableNames)
                    DataNode.DBAdapter.DropTable(tableName)
                Next
                Return True
            Case DeleteDBObjectDialogResult.DeleteOnly
                Return True
        End Select
        Return False
    End Function

    Public Overrides Sub Delete()
        DeleteAttachedAccessNodes()
        DeleteAttachedSelectionLists()
        Dim parentView = CType(Node, DataNodeView)
        parentView.DataNode.ChildNodes.Remove(DataNode)
        parentView.ChildNodeViews.Remove(Me)
        DeleteItem()
    End Sub

#End Region

#Region "Database related methods"

    ''' <summary>
    ''' A missing table is marked WillBeCreatedWithFirstColumn; the first field view that adds a
    ''' column marks it Created. Child nodes follow their parent, so foreign keys find its table.
    ''' The ID fields come first, then the standard fields, then the node's own fields.
    ''' </summary>
    Public Sub CreateDBObjects(options As DBCreationOptions)
        SetTableStatus(DataNode.StatusMain, DataNode.TableName, DBStatus.WillBeCreatedWithFirstColumn, "Will be created with first column.")
        SetHistoryTableStatus(DBStatus.WillBeCreatedWithFirstColumn, "Will be created with first column.")
        IDDataFieldsView.CreateDBObjects(options)
        If HasStandardColumns() Then StandardFieldsView.CreateDBObjects(options)
        DataFieldsView.CreateDBObjects(options)
        For Each childView In ChildNodeViews
            childView.CreateDBObjects(options)
        Next
    End Sub

    Public Sub VerifyDBObjects()
        SetTableStatus(DataNode.StatusMain, DataNode.TableName, DBStatus.Refuted, "Table not found.")
        SetHistoryTableStatus(DBStatus.Refuted, "Table not found.")
        IDDataFieldsView.VerifyDBObjects()
        If HasStandardColumns() Then StandardFieldsView.VerifyDBObjects()
        DataFieldsView.VerifyDBObjects()
        For Each childView In ChildNodeViews
            childView.VerifyDBObjects()
        Next
    End Sub

    ''' <summary>
    ''' Only an M4Node gets the standard fields as columns; on other nodes they are not needed.
    ''' </summary>
    Private Function HasStandardColumns() As Boolean
        If DataNode.DataNodeType = DataNodeType.M4Node Then Return True
        For Each field In DataNode.StandardFields
            field.StatusMain.SetStatus(DBStatus.NotNeeded)
            field.StatusHistory.SetStatus(DBStatus.NotNeeded)
        Next
        Return False
    End Function

    Private Sub SetHistoryTableStatus(missingStatus As DBStatus, missingMessage As String)
        If DataNode.WriteHistory Then
            SetTableStatus(DataNode.StatusHistory, DataNode.HistoryTableName, missingStatus, missingMessage)
        Else
            DataNode.StatusHistory.SetStatus(DBStatus.NotNeeded)
        End If
    End Sub

    Private Sub SetTableStatus(status As DBStatusData, tableName As String, missingStatus As DBStatus, missingMessage As String)
        Try
            If DataNode.DBAdapter.TableExists(tableName) Then
                status.SetStatus(DBStatus.Verified)
            Else
                status.SetStatus(missingStatus, missingMessage)
            End If
        Catch ex As Exception
            status.SetStatus(DBStatus.Exception, ex.Message)
        End Try
    End Sub

#End Region

End Class
