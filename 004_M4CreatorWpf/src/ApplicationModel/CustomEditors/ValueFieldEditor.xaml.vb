' Grid editor for a selection list's value field. It takes the SelectionList that owns the edited
' property and shows it through a ValueFieldEditorView. On click it lets the user pick a data
' field of the list's data node, which then becomes the list's ValueField.
Imports System.Windows
Imports GALNOTIA.ApplicationModel
Imports M4View
Imports Xceed.Wpf.Toolkit
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes
Imports M4CreatorView
Imports M4CreatorView.Common
Imports System.Windows.Controls.Primitives
Imports M4CreatorView.ApplicationModel

Namespace ApplicationModel.CustomEditors
Public Class ValueFieldEditor
    Private selectionList As SelectionList
    Dim view As ValueFieldEditorView
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If TypeOf DataContext Is PropertyGrid.PropertyItem Then
            Dim item As PropertyGrid.PropertyItem = DataContext

            ' Instance is the object that owns the property, not the property's value.
            If TypeOf item.Instance Is SelectionList Then
                selectionList = item.Instance

                view = New ValueFieldEditorView(selectionList)
                MainPanel.DataContext = view
            End If
        End If
    End Sub
    Private Sub OnClick(sender As Object, e As RoutedEventArgs)
        Dim classesList As New ObjectModel.ObservableCollection(Of AppModelItemView)
        Dim typesList As New List(Of Type)
        Dim df As DataField
        Dim selectedItem As AppModelItem
        Dim nodeView As New DataNodeView(selectionList.DataNode)
        Dim fieldsView As New DataFieldsView(nodeView)
        ' Only the first standard field whose column is M4ID is offered, and it is placed ahead of
        ' the node's own fields.
        For Each m4idView As DataFieldView In nodeView.StandardFieldsView.DataFieldViews
            If m4idView.DataField.ColumnName = "M4ID" Then
                classesList.Add(m4idView)
                Exit For
            End If
        Next

        For Each item As AppModelItemView In fieldsView.Items
            classesList.Add(item)
        Next

        ' Only items of these two types can be picked.
        typesList.Add(GetType(DataField))
        typesList.Add(GetType(StandardDataField))

        selectedItem = SelectAppModelItemView.ShowDialog(typesList, classesList)

        ' No selection, or an item that is not a DataField, leaves ValueField unchanged, since
        ' TypeOf on Nothing is false.
        If TypeOf selectedItem Is DataField Then
            df = selectedItem
            selectionList.ValueField = df
        End If
    End Sub
End Class
End Namespace
