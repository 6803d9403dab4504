' Property-grid editor for the selection list of any ISelectionListField. When the grid supplies
' the field as a PropertyItem, it caches the field and its app model's SelectionModel. The user
' can then browse that model's lists in the selection dialog, or clear the assignment after a
' yes/no confirmation.
Imports System.Windows
Imports System.Windows.Controls
Imports Xceed.Wpf.Toolkit
Imports M4CreatorView.ApplicationModel
Imports M4CreatorView.Common
Imports M4View.Messaging

Namespace ApplicationModel.CustomEditors
    Public Class SelectionListEditor
        Inherits UserControl

        Dim selectionListField As GALNOTIA.ApplicationModel.ISelectionListField
        Dim view As SelectionListEditorView
        Dim selectionModel As GALNOTIA.ApplicationModel.SelectionModel

        Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
            ' Other DataContext values are ignored, so OnBrowse and OnRemove rely on a field
            ' having been cached here first.
            If TypeOf DataContext Is PropertyGrid.PropertyItem Then
                Dim propertyItem As PropertyGrid.PropertyItem = CType(DataContext, PropertyGrid.PropertyItem)
                If TypeOf propertyItem.Instance Is GALNOTIA.ApplicationModel.ISelectionListField Then
                    selectionListField = CType(propertyItem.Instance, GALNOTIA.ApplicationModel.ISelectionListField)
                    selectionModel = selectionListField.AppModel.SelectionModel
                    view = New SelectionListEditorView(selectionListField)
                    MainPanel.DataContext = view
                End If
            End If
        End Sub

        Private Sub OnBrowse(sender As Object, e As RoutedEventArgs)
            Dim selectionListView As New SelectionModelView(selectionModel)
            Dim item As GALNOTIA.ApplicationModel.AppModelItem = SelectAppModelItemView.ShowDialog(GetType(GALNOTIA.ApplicationModel.SelectionList), selectionListView.Items)
            ' Nothing from a cancelled dialog, or any item that is not a SelectionList, leaves the
            ' field's list as it was.
            If TypeOf item Is GALNOTIA.ApplicationModel.SelectionList Then
                Dim selectionList As GALNOTIA.ApplicationModel.SelectionList = CType(item, GALNOTIA.ApplicationModel.SelectionList)
                selectionListField.SelectionList = selectionList
            End If
        End Sub

        Private Sub OnRemove(sender As Object, e As RoutedEventArgs)
            ' Only an explicit Yes sets the field's list to Nothing.
            If MessageView.Show("Remove Selection List?", MessageButtons.YesNo) = MessageResult.Yes Then
                selectionListField.SelectionList = Nothing
            End If
        End Sub
    End Class
End Namespace
