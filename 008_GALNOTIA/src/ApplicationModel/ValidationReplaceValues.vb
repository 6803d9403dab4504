' Serializable list of original/replace string pairs exposed through ITitledList, together with
' the ValidationReplaceValue item type it holds. Items is created lazily, and its
' CollectionChanged is raised again as a PropertyChanged for "Items".
' ValidationReplaceValueCollection copies Items into a typed list on first read, and IsEmpty
' checks that copy. The ITitledList names and item type are implemented privately, so they can be
' reached only through the interface.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Runtime.Serialization


Namespace ApplicationModel
<DataContract>
Public Class ValidationReplaceValues

    Implements ITitledList
    Implements INotifyPropertyChanged

    Protected Overridable Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Protected Overridable Sub RaisePropertyChanged(sender As Object, propertyName As String)
        RaiseEvent PropertyChanged(sender, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Leaves ItemParameter as Nothing; only the other constructor fills it.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(appModelItem As AppModelItem)
        ' ItemParameter carries the owning AppModelItem and is serialized with the list.
        ItemParameter = New TitledListItemParameter
        ItemParameter.Add(appModelItem)
    End Sub


    Private WithEvents _Items As TitledListItems

    <DataMember> <Browsable(False)>
    Public Property Items As TitledListItems Implements ITitledList.Items
        Get
            ' Lazy creation through the WithEvents field also hooks OnCollectionChanged; assigning
            ' through the setter moves that hook to the new collection.
            If _Items Is Nothing Then
                _Items = New TitledListItems
            End If
            Return _Items
        End Get
        Set(value As TitledListItems)
            _Items = value
        End Set
    End Property

    Private Sub OnCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _Items.CollectionChanged
        RaisePropertyChanged("Items")
    End Sub


    <DataMember> Private Property ItemParameter As TitledListItemParameter Implements ITitledList.ItemParameter

    Private ReadOnly Property ItemSingularName As String Implements ITitledList.ItemSingularName
        Get
            Return "Replace Value Pair"
        End Get
    End Property

    Private ReadOnly Property ItemPluralName As String Implements ITitledList.ItemPluralName
        Get
            Return "Replace Value Pairs"
        End Get
    End Property

    Private ReadOnly Property ItemType As Type Implements ITitledList.ItemType
        Get
            Return GetType(ValidationReplaceValue)
        End Get
    End Property

    <IgnoreDataMember>
    <Browsable(False)>
    Public ReadOnly Property ValidationReplaceValueCollection As List(Of ValidationReplaceValue)
        Get
            ' Built on first read and reused afterwards; each item is cast to
            ' ValidationReplaceValue, so an item of any other type throws InvalidCastException.
            If _ValidationReplaceValueCollection Is Nothing Then
                _ValidationReplaceValueCollection = New List(Of ValidationReplaceValue)

                For Each ttem As ValidationReplaceValue In Items
                    _ValidationReplaceValueCollection.Add(ttem)
                Next
            End If

            Return _ValidationReplaceValueCollection
        End Get
    End Property
    Dim _ValidationReplaceValueCollection As List(Of ValidationReplaceValue)

    ReadOnly Property IsEmpty As Boolean
        Get
            ' Empty means every pair has both values empty. VB treats Nothing as "" here, so a
            ' pair (Nothing, "x") makes the result False, and an empty list yields True.
            For Each item As ValidationReplaceValue In ValidationReplaceValueCollection
                If item.OriginalValue <> "" OrElse
                    item.ReplaceValue <> "" Then Return False
            Next

            Return True
        End Get
    End Property

End Class

<DataContract>
Public Class ValidationReplaceValue
    Inherits AppModelItem

    ''' <summary>
    ''' Passes the owner on to AppModelItem; both values start as Nothing.
    ''' </summary>
    Public Sub New(appModelitem As AppModelItem)
        MyBase.New(appModelitem)
    End Sub

    ''' <summary>
    ''' EmitDefaultValue False leaves a Nothing value out of the serialized output.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True)>
    <Category("ValidationReplaceValue")>
    <Description("Value to be replaced.")>
    Public Property OriginalValue As String
        Get
            Return _OriginalValue
        End Get
        Set(value As String)
            _OriginalValue = value
            ' Calls the inherited RaisePropertyChanged on every set, even when the value is
            ' unchanged.
            RaisePropertyChanged("OriginalValue")
        End Set
    End Property
    Private _OriginalValue As String

    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True)>
    <Category("ValidationReplaceValue")>
    <Description("Value to replace with.")>
    Public Property ReplaceValue As String
        Get
            Return _ReplaceValue
        End Get
        Set(value As String)
            _ReplaceValue = value
            RaisePropertyChanged("ReplaceValue")
        End Set
    End Property
    Private _ReplaceValue As String

End Class
End Namespace
