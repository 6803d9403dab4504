' Owns the list of GroupDictionaryItem entries and keeps each entry's back-reference to it,
' setting the link when items are added and again for all items after deserialization. Item edits
' call OnItemPropertyChanged and collection changes call OnCollectionChanged; both surface to
' listeners as a single "Items" change notice. The ITitledList members supply the item type and
' its singular and plural display names.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace ApplicationModel

<DataContract>
Public Class GroupDictionaryItems : Implements ITitledList : Implements INotifyPropertyChanged

#Region " INotifyPropertyChanged "
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Overridable Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Protected Overridable Sub RaisePropertyChanged(ByVal sender As Object, ByVal propertyName As String)
        RaiseEvent PropertyChanged(sender, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

#Region " Serialization "
    <OnDeserialized>
    Private Sub OnDeserialized(ByVal context As StreamingContext)
        Intro()
    End Sub

    ''' <summary>
    ''' Every element must be a GroupDictionaryItem, or the loop cast throws. It reads through
    ''' Items, so a missing list becomes an empty one.
    ''' </summary>
    Private Sub Intro()
        For Each GroupDictionaryItem As GroupDictionaryItem In Me.Items
            GroupDictionaryItem.GroupDictionaryItems = Me
        Next
    End Sub
#End Region

#Region " Item Management "
    Public Sub OnItemPropertyChanged()
        RaisePropertyChanged("Items")
    End Sub
#End Region

    ''' <summary>
    ''' WithEvents rewires OnCollectionChanged to whatever collection the field holds after each
    ''' reassignment.
    ''' </summary>
    Private WithEvents _Items As TitledListItems

    <DataMember>
    <Browsable(False)>
    Public Property Items As TitledListItems Implements ITitledList.Items
        Get
            If _Items Is Nothing Then _Items = New TitledListItems
            Return _Items
        End Get
        Set(value As TitledListItems)
            _Items = value
        End Set
    End Property

    ''' <summary>
    ''' Only added items are linked; removed items keep their reference to this container. Items
    ''' already inside a list passed to the Items setter are not linked by this handler.
    ''' </summary>
    Private Sub OnCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _Items.CollectionChanged
        If e.NewItems IsNot Nothing Then
            For Each GroupDictionaryItem As GroupDictionaryItem In e.NewItems
                GroupDictionaryItem.GroupDictionaryItems = Me
            Next
        End If
        RaisePropertyChanged("Items")
    End Sub

    <IgnoreDataMember>
    Private Property ITitledList_ItemParameter As TitledListItemParameter Implements ITitledList.ItemParameter

    Private ReadOnly Property ITitledList_ItemSingularName As String Implements ITitledList.ItemSingularName
        Get
            Return "Dictionary Item"
        End Get
    End Property

    Private ReadOnly Property ITitledList_ItemPluralName As String Implements ITitledList.ItemPluralName
        Get
            Return "Dictionary Items"
        End Get
    End Property

    Private ReadOnly Property ITitledList_ItemType As Type Implements ITitledList.ItemType
        Get
            Return GetType(GroupDictionaryItem)
        End Get
    End Property

End Class

End Namespace
