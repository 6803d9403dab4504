' Adapts an ITitledList for an editor: it exposes the list's items, a title and a count header,
' tracks one selected item, and offers add, remove, move-up and move-down commands. Every command
' handler catches any exception and shows it through MessageView, so
' MessageView.ImplementationTypeWindow must be set before failures can be reported. Header and the
' move flags are computed from the list on every read rather than stored, so the view raises their
' change notifications itself after each edit.
Imports System.ComponentModel
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.Tools
Imports M4View.Common
Imports M4View.Messaging

Namespace Editors

    Public Class CollectionView
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Overridable Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' Source of every value shown; assigned once in the constructor and never Nothing after
        ''' it.
        ''' </summary>
        Private titledList As ITitledList

        Public Sub New(ByVal titledList As ITitledList)
            If titledList Is Nothing Then Throw New ArgumentNullException(NameOf(titledList))
            Me.titledList = titledList
        End Sub

        ''' <summary>
        ''' Returns titledList.Items directly, so adding, removing and reordering here edit the
        ''' wrapped list itself.
        ''' </summary>
        Public ReadOnly Property Collection As System.Collections.IList
            Get
                Return titledList.Items
            End Get
        End Property

        Public ReadOnly Property Title As String
            Get
                Return "Collection of " & titledList.ItemSingularName
            End Get
        End Property

        Public Property SelectedItem As Object
            Get
                Return _SelectedItem
            End Get
            Set(ByVal value As Object)
                ' Compared by reference, so assigning the already-selected object raises nothing;
                ' MoveUp and MoveDown rely on this and raise the move flags themselves.
                If _SelectedItem IsNot value Then
                    _SelectedItem = value
                    RaisePropertyChanged(NameOf(Me.SelectedItem))
                    ' ItemSelected, CanMoveUp and CanMoveDown are all derived from the selection,
                    ' so each must be re-announced whenever it changes.
                    RaisePropertyChanged(NameOf(Me.ItemSelected))

                    RaisePropertyChanged(NameOf(Me.CanMoveUp))
                    RaisePropertyChanged(NameOf(Me.CanMoveDown))
                End If
            End Set
        End Property
        Private _SelectedItem As Object

        Public ReadOnly Property ItemSelected As Boolean
            Get
                If _SelectedItem Is Nothing Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        ''' <summary>
        ''' True only when an item is selected and it is not first; with three items, index 0 gives
        ''' False and index 1 or 2 gives True.
        ''' </summary>
        Public ReadOnly Property CanMoveUp As Boolean
            Get
                If Me.SelectedItem Is Nothing Then
                    Return False
                ElseIf Me.Collection.IndexOf(Me.SelectedItem) = 0 Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        ''' <summary>
        ''' Mirrors CanMoveUp against the last index: with three items, index 2 gives False; with a
        ''' single item, index 0 is both first and last, so neither move is possible.
        ''' </summary>
        Public ReadOnly Property CanMoveDown As Boolean
            Get
                If Me.SelectedItem Is Nothing Then
                    Return False
                ElseIf Me.Collection.IndexOf(Me.SelectedItem) = Me.Collection.Count - 1 Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        ''' <summary>
        ''' Chooses the singular or plural name by count: 0 gives "0 " plus the plural name, 1 gives
        ''' "1 " plus the singular, and 5 gives "5 " plus the plural.
        ''' </summary>
        Public ReadOnly Property Header As String
            Get
                Select Case titledList.Items.Count
                    Case 0
                        Return "0 " & titledList.ItemPluralName
                    Case 1
                        Return "1 " & titledList.ItemSingularName
                    Case Else
                        Return titledList.Items.Count & " " & titledList.ItemPluralName
                End Select
            End Get
        End Property

#Region "AddItemCommand"
        ''' <summary>
        ''' The command wraps OnAddItem, and the handler turns any failure into a shown message
        ''' instead of letting it reach the caller.
        ''' </summary>
        Public Property AddItemCommand As New CommandView(AddressOf OnAddItem)
        Public Sub OnAddItem(ByVal parameter As Object)
            Try
                AddItem()
            Catch ex As Exception
                MessageView.Show("Exception in CollectionView.OnAddItem:" & vbNewLine & ex.Message, ex)
            End Try
        End Sub

        Private Sub AddItem()
            Dim temp As ITitledListItem

            Dim indexNames As New List(Of String)
            If titledList.ItemParameter IsNot Nothing Then
                ' With parameters, the ItemType constructor whose signature matches the
                ' ItemParameter values is used; otherwise ItemType needs a public parameterless
                ' constructor. The new object must implement ITitledListItem or the cast throws.
                temp = DirectCast(Activator.CreateInstance(titledList.ItemType, titledList.ItemParameter.ToArray), ITitledListItem)
            Else
                temp = DirectCast(Activator.CreateInstance(titledList.ItemType), ITitledListItem)
            End If

            ' Headers of the existing items are gathered for GetIndexedName; each item must be an
            ' ITitledListItem or CType throws, which OnAddItem reports.
            For Each _item As Object In Me.Collection
                indexNames.Add(CType(_item, ITitledListItem).Header)
            Next
            ' The base name keeps a trailing space, so the indexed title is built from the
            ' singular name followed by a space.
            temp.Title = StringFunctions.GetIndexedName(titledList.ItemSingularName & " ", indexNames)
            Me.Collection.Add(temp)

            ' The count text changes with every addition, so Header must be re-announced.
            RaisePropertyChanged(NameOf(Me.Header))
        End Sub

#End Region
#Region "RemoveItemCommand"
        Public Property RemoveItemCommand As New CommandView(AddressOf OnRemoveItem)
        Public Sub OnRemoveItem(ByVal parameter As Object)
            Try
                Me.Collection.Remove(Me.SelectedItem)

                ' Header is re-raised after removal because its count text is computed from the
                ' list.
                RaisePropertyChanged(NameOf(Me.Header))
            Catch ex As Exception
                MessageView.Show("Exception in CollectionView.OnRemoveItem:" & vbNewLine & ex.Message, ex)
            End Try
        End Sub
#End Region
#Region "MoveUpCommand"
        Public Property MoveUpCommand As New CommandView(AddressOf OnMoveUp)
        Public Sub OnMoveUp(ByVal parameter As Object)
            Try
                MoveUp()
            Catch ex As Exception
                MessageView.Show("Exception in CollectionView.OnMoveUp:" & vbNewLine & ex.Message, ex)
            End Try
        End Sub
        Private Sub MoveUp()
            Dim selItem = Me.SelectedItem
            ' Guarded by CanMoveUp, so nothing happens with no selection or when the first item is
            ' selected.
            If Me.CanMoveUp Then
                Dim idx = Me.Collection.IndexOf(selItem)
                ' Remove then Insert at the old index minus one: with [A, B, C] and C selected
                ' (index 2), removing gives [A, B] and inserting at 1 gives [A, C, B].
                Me.Collection.Remove(selItem)
                Me.Collection.Insert(idx - 1, selItem)
                ' Reassigning the same object raises nothing, because the setter compares
                ' references; the explicit notifications below refresh the move flags for the new
                ' position.
                Me.SelectedItem = selItem
                RaisePropertyChanged(NameOf(Me.CanMoveUp))
                RaisePropertyChanged(NameOf(Me.CanMoveDown))
            End If
        End Sub
#End Region
#Region "MoveDownCommand"
        Public Property MoveDownCommand As New CommandView(AddressOf OnMoveDown)
        Public Sub OnMoveDown(ByVal parameter As Object)
            Try
                MoveDown()
            Catch ex As Exception
                MessageView.Show("Exception in CollectionView.OnMoveDown:" & vbNewLine & ex.Message, ex)
            End Try
        End Sub
        Private Sub MoveDown()
            Dim selItem = Me.SelectedItem
            ' Guarded by CanMoveDown, so nothing happens with no selection or when the last item
            ' is selected.
            If Me.CanMoveDown Then
                Dim idx = Me.Collection.IndexOf(selItem)
                Me.Collection.Remove(selItem)
                ' With [A, B, C] and A selected (index 0), removing gives [B, C] and inserting at
                ' 1 gives [B, A, C].
                Me.Collection.Insert(idx + 1, selItem)
                ' As in MoveUp, this assignment raises nothing, so the move flags are raised
                ' explicitly below.
                Me.SelectedItem = selItem
                RaisePropertyChanged(NameOf(Me.CanMoveUp))
                RaisePropertyChanged(NameOf(Me.CanMoveDown))
            End If
        End Sub
#End Region

    End Class
End Namespace
