' Shows a collection property's header in the grid and opens a CollectionDialog to edit it; both
' share one CollectionView built from the item's ITitledList value.
Imports System.Windows
Imports GALNOTIA.ApplicationModel
Imports M4View
Imports M4View.Editors
Imports Xceed.Wpf.Toolkit

Namespace ApplicationModel.CustomEditors
Public Class CollectionEditor
    Private view As CollectionView
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If TypeOf DataContext Is PropertyGrid.PropertyItem Then
            Dim item As PropertyGrid.PropertyItem = DataContext

            ' Requires the grid item to be a CustomPropertyItem; a value that is not an
            ' ITitledList creates no view.
            If TypeOf CType(item, PropertyGrid.CustomPropertyItem).Value Is ITitledList Then
                Dim list As ITitledList = CType(item, PropertyGrid.CustomPropertyItem).Value

                view = New CollectionView(list)
                txtHeader.DataContext = view
            End If
        End If
    End Sub

    Private Sub OnEdit(sender As Object, e As RoutedEventArgs)
        Dim collectionDialog = New CollectionDialog
        collectionDialog.DataContext = view
        collectionDialog.ShowDialog()
    End Sub
End Class
End Namespace
