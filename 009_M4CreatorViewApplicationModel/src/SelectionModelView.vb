Imports GALNOTIA.ApplicationModel
Imports M4View.Common
Imports M4View.Messaging
Imports M4CreatorView.Common

''' <summary>
''' Tree node of the selection model, with one view per selection list.
''' </summary>
Public Class SelectionModelView
    Inherits AppModelNodeView

    ''' <summary>
    ''' Views for existing lists go through AddSelectionListView, so SelectionListViews and Items
    ''' are filled together.
    ''' </summary>
    Public Sub New(selectionModel As SelectionModel)
        MyBase.New(selectionModel)
        Me.SelectionModel = selectionModel
        For Each selectionList In selectionModel.SelectionLists
            AddSelectionListView(selectionList)
        Next
        _AddSelectionListCommand = New CommandView(AddressOf OnAddSelectionListCommand)
        _AddSelectionListCommand.Header = "Add Selection List"
    End Sub

    Public Property SelectionModel As SelectionModel

    Public ReadOnly Property SelectionListViews As New List(Of SelectionListView)

    ''' <summary>
    ''' Each view is kept both in the typed SelectionListViews and in the tree's Items.
    ''' SelectionListView.Delete removes it from SelectionListViews by reference, so new views must
    ''' always be added here to keep the two collections in step.
    ''' </summary>
    Private Sub AddSelectionListView(selectionList As SelectionList)
        Dim view As New SelectionListView(selectionList)
        SelectionListViews.Add(view)
        Items.Add(view)
    End Sub

    Public ReadOnly Property AddSelectionListCommand As CommandView
    Private Sub OnAddSelectionListCommand(parameter As Object)
        Try
            ' The list is built on a data node picked from the model's data tree.
            Dim selectedItem = SelectAppModelItemView.ShowDialog(New List(Of Type) From {GetType(DataRootNode), GetType(DataNode)}, AppModelView.DataModelView.Items)
            ' The dialog also allows a DataRootNode to be picked, but only a DataNode creates a
            ' list. A root node, or Nothing from a cancelled dialog, adds nothing, because TypeOf
            ' on Nothing is False.
            If TypeOf selectedItem Is DataNode Then
                AddSelectionListView(SelectionModel.AddNewSelectionList(CType(selectedItem, DataNode)))
            End If
        Catch ex As Exception
            MessageView.Show("Exception in SelectionModelView.OnAddSelectionListCommand:" & vbNewLine & ex.Message, ex)
        End Try
    End Sub

End Class

''' <summary>
''' Tree node of one selection list. Items holds only its field views, in the order of Fields.
''' </summary>
Public Class SelectionListView
    Inherits AppModelNodeView

    Public Sub New(selectionList As SelectionList)
        MyBase.New(selectionList)
        Me.SelectionList = selectionList
        For Each field In selectionList.Fields
            AddSelectionFieldView(field)
        Next
    End Sub

    Public Property SelectionList As SelectionList

    Public ReadOnly Property SelectionFieldViews As New List(Of SelectionFieldView)

    Private Sub AddSelectionFieldView(field As SelectionField)
        Dim view As New SelectionFieldView(field)
        SelectionFieldViews.Add(view)
        Items.Add(view)
    End Sub

    ''' <summary>
    ''' The model field is created first, and its returned SelectionField then gets a view in both
    ''' SelectionFieldViews and Items.
    ''' </summary>
    Public Sub AddSelectionField(dataField As DataField)
        AddSelectionFieldView(SelectionList.AddNewSelectionField(dataField))
    End Sub

    ''' <summary>
    ''' Node is cast to SelectionModelView, so CType throws if the parent is any other type. The
    ''' model list and the parent's typed view list are updated before DeleteItem runs.
    ''' </summary>
    Public Overrides Sub Delete()
        With CType(Node, SelectionModelView)
            .SelectionModel.SelectionLists.Remove(SelectionList)
            .SelectionListViews.Remove(Me)
        End With
        DeleteItem()
    End Sub

End Class
