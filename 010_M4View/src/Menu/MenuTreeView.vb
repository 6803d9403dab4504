' Holds the root level of a menu tree: every MenuData passed to AddMenuItem is kept in
' MenuItemsData, and a view node for its last item is appended to Children, which is created on
' first read.
Imports System.Collections.ObjectModel
Imports GALNOTIA.ApplicationModel

Namespace Menu

    Public Class MenuTreeView

        Public Property MenuItemsData As List(Of MenuData)

        Public Sub New()
            Me.MenuItemsData = New List(Of MenuData)
        End Sub

        Public Function AddMenuItem(ByVal menuData As MenuData) As MenuItemDataView
            Dim result As MenuItemDataView = Nothing
            If menuData Is Nothing Then Throw New ArgumentNullException(NameOf(menuData))
            MenuItemsData.Add(menuData)
            ' An empty MenuData is still stored but adds no node and returns Nothing; with three
            ' items, only the one at index 2 is wrapped.
            If menuData.Count > 0 Then
                result = New MenuItemDataView(menuData(menuData.Count - 1))
                Children.Add(result)
            End If
            Return result
        End Function

        Public ReadOnly Property Children As ObservableCollection(Of MenuItemDataView)
            Get
                If _Children Is Nothing Then
                    _Children = New ObservableCollection(Of MenuItemDataView)
                End If
                Return _Children
            End Get
        End Property
        Private _Children As ObservableCollection(Of MenuItemDataView)
    End Class
End Namespace
