' Modal picker for one application-model item, shown as a tree of AppModelItemView nodes and
' limited to a set of allowed item types. ShowDialog stores the allowed types and items, builds
' the title from the type names, binds the dialog to itself and blocks until it closes. It then
' returns the item last accepted by the tree selection handler. OK is enabled only while the
' selected node's item is of an allowed type, and Cancel clears the choice so that Nothing is
' returned.
Imports GALNOTIA.ApplicationModel.AppModelItem
Imports M4CreatorView.ApplicationModel
Imports System.Collections.ObjectModel
Imports GALNOTIA.ApplicationModel
Imports M4CreatorView.Common

Namespace Common
    Public Class SelectAppModelItemDialog
        Implements ISelectAppModelItemDialog

        Private itemTypes As List(Of Type)

        Private _Items As ObservableCollection(Of AppModelItemView)

        Private selectedItem As AppModelItem

        Public Function ShowDialog(itemType As Type, items As ObservableCollection(Of AppModelItemView)) As AppModelItem Implements ISelectAppModelItemDialog.ShowDialog

            If itemType Is Nothing Then Throw New ArgumentNullException(NameOf(itemType))

            Dim itemTypes As New List(Of Type)
            ' The single type is wrapped in a list so both overloads share the list version's
            ' logic.
            itemTypes.Add(itemType)

            Return Me.ShowDialog(itemTypes, items)
        End Function

        Public Function ShowDialog(itemTypes As List(Of Type), items As ObservableCollection(Of AppModelItemView)) As AppModelItem Implements ISelectAppModelItemDialog.ShowDialog

            Dim types As New List(Of String)

            If itemTypes Is Nothing Then Throw New ArgumentNullException(NameOf(itemTypes))

            Me.itemTypes = itemTypes
            _Items = items

            For Each t In itemTypes
                types.Add(t.Name)
            Next

            ' Example: allowed types DataField and DataNode give the title "Select DataField,
            ' DataNode".
            Title = "Select " & String.Join(", ", types)
            Me.DataContext = Me
            MyBase.ShowDialog()

            ' Closing by any route other than Cancel, such as the title bar, returns whatever was
            ' last selected.
            Return selectedItem
        End Function

        Private Sub OnOKClick(sender As Object, e As Windows.RoutedEventArgs)
            Close()
        End Sub

        Private Sub OnCancelClick(sender As Object, e As Windows.RoutedEventArgs)
            selectedItem = Nothing
            Close()
        End Sub

        Public ReadOnly Property Items As ObservableCollection(Of AppModelItemView) Implements ISelectAppModelItemDialog.Items
            Get
                Return _Items
            End Get
        End Property

        Private Sub OnTreeViewItemChanged(sender As Object, e As Windows.RoutedPropertyChangedEventArgs(Of Object))
            If TypeOf e.NewValue Is AppModelItemView Then
                Dim selection = DirectCast(e.NewValue, AppModelItemView)
                ' Contains compares exact Type objects, so an item whose class derives from an
                ' allowed type is rejected.
                If itemTypes.Contains(selection.AppModelItem.GetType) Then
                    selectedItem = selection.AppModelItem
                    btnOK.IsEnabled = True
                    Return
                End If
            End If

            ' Any other selection, including a node that is not an AppModelItemView, disables OK
            ' and drops the earlier choice.
            btnOK.IsEnabled = False
            selectedItem = Nothing
        End Sub
    End Class

End Namespace
