' Serializable list of ClassDefinition validations exposed through ITitledList, which stamps each
' item with the interface type it must implement. Items that arrive through the setter or through
' CollectionChanged pass through SetItem, which picks IFieldValidation or INodeValidation based on
' the item's ParentItem. Listeners then receive a PropertyChanged for "Items".
' ValidationCollection copies Items into a typed list on first read, and IsEmpty defers to each
' ClassDefinition's own IsEmpty.
Imports GALNOTIA.ApplicationModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Runtime.Serialization


Namespace ApplicationModel
<DataContract>
Public Class Validations

    Implements ITitledList
    Implements INotifyPropertyChanged

    Protected Overridable Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Protected Overridable Sub RaisePropertyChanged(sender As Object, propertyName As String)
        RaiseEvent PropertyChanged(sender, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()

    End Sub

    Public Sub New(appModelItem As AppModelItem)
        ItemParameter = New TitledListItemParameter
        ItemParameter.Add(appModelItem)
    End Sub

    ''' <summary>
    ''' The defined class key is added to ItemParameter before the owning item, so the parameter
    ''' list holds them in that order.
    ''' </summary>
    Public Sub New(definedClassKey As String, appModelItem As AppModelItem)
        ItemParameter = New TitledListItemParameter
        ItemParameter.Add(definedClassKey)
        ItemParameter.Add(appModelItem)
    End Sub

    Private WithEvents _Items As TitledListItems

    <DataMember> <Browsable(False)>
    Public Property Items As TitledListItems Implements ITitledList.Items
        Get
            If _Items Is Nothing Then
                _Items = New TitledListItems
            End If
            Return _Items
        End Get
        Set(value As TitledListItems)
            _Items = value
            ' Replacing the whole collection raises no CollectionChanged for the items it already
            ' holds, so they are stamped here instead.
            For Each item In _Items
                SetItem(item)
            Next
        End Set
    End Property

    Private Sub OnCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _Items.CollectionChanged
        ' Removals and resets have no NewItems; for additions, items are stamped before the Items
        ' notification goes out.
        If e.NewItems IsNot Nothing Then
            For Each item As ITitledListItem In e.NewItems
                SetItem(item)
            Next
        End If
        RaisePropertyChanged("Items")

    End Sub

    Private Sub SetItem(item As ITitledListItem)
        ' DirectCast throws InvalidCastException for an item that is not a ClassDefinition;
        ' AccessField is tested first, and a parent of neither type keeps its current
        ' RequiredTypeData.
        With DirectCast(item, ClassDefinition)
            If TypeOf (.ParentItem) Is AccessField Then
                .RequiredTypeData = GetType(IFieldValidation)

            ElseIf TypeOf (.ParentItem) Is AccessNode Then
                .RequiredTypeData = GetType(INodeValidation)

            End If
        End With
    End Sub

    <IgnoreDataMember>
    <Browsable(False)>
    Public ReadOnly Property ValidationCollection As List(Of ClassDefinition)
        Get
            ' Built from Items on first read and returned as the same list afterwards.
            If _ValidationCollection Is Nothing Then
                _ValidationCollection = New List(Of ClassDefinition)

                For Each ttem As ClassDefinition In Items
                    _ValidationCollection.Add(ttem)

                Next
            End If

            Return _ValidationCollection
        End Get
    End Property
    Dim _ValidationCollection As List(Of ClassDefinition)

    <DataMember> Private Property ItemParameter As TitledListItemParameter Implements ITitledList.ItemParameter

    Private ReadOnly Property ItemSingularName As String Implements ITitledList.ItemSingularName
        Get
            Return "Validation"
        End Get
    End Property

    Private ReadOnly Property ItemPluralName As String Implements ITitledList.ItemPluralName
        Get
            Return "Validations"
        End Get
    End Property

    Private ReadOnly Property ItemType As Type Implements ITitledList.ItemType
        Get
            Return GetType(ClassDefinition)
        End Get
    End Property


    ReadOnly Property IsEmpty As Boolean
        Get
            ' True for an empty list or when every validation reports IsEmpty; the first non-empty
            ' one ends the scan with False.
            For Each item As ClassDefinition In ValidationCollection
                If Not item.IsEmpty Then Return False
            Next

            Return True
        End Get
    End Property


End Class

End Namespace
