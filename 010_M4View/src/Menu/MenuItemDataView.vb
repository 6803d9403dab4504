' Wraps one MenuItemData as a node of a menu tree, with a child list created on first read so it
' is never Nothing. A Command is made only when the item is a command item, so Command stays
' Nothing otherwise. Invoking the command forwards its parameter to the item's RaiseCommand.
Imports System.Collections.ObjectModel
Imports GALNOTIA.ApplicationModel
Imports M4View.Common

Namespace Menu

    Public Class MenuItemDataView

        Public ReadOnly Property Children As ObservableCollection(Of MenuItemDataView)
            Get
                If _Children Is Nothing Then
                    _Children = New ObservableCollection(Of MenuItemDataView)
                End If
                Return _Children
            End Get
        End Property
        Private _Children As ObservableCollection(Of MenuItemDataView)

        Public Sub New(ByVal itemData As MenuItemData)
            If itemData Is Nothing Then
                Throw New ArgumentNullException(NameOf(itemData))
            End If
            Me.ItemData = itemData
            ' Decided once at construction; assigning ItemData later neither creates nor drops the
            ' command.
            If Me.ItemData.IsCommandItem Then
                _Command = New CommandView(AddressOf OnCommand)
            End If
        End Sub

        Public ReadOnly Property Command As CommandView
            Get
                Return _Command
            End Get
        End Property
        Private _Command As CommandView

        Public Sub OnCommand(ByVal parameter As Object)
            Me.ItemData.RaiseCommand(parameter)
        End Sub

        Public Property ItemData As MenuItemData
    End Class
End Namespace
