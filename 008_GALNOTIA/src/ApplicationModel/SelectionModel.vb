' Mandatory app model item, titled "Selection Model", that owns the SelectionLists collection and
' adds new lists to it. Any change to that collection is raised again as a PropertyChanged for
' SelectionLists. Each new list is built from a DataNode and is handed the collection that will
' own it.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Runtime.Serialization


Namespace ApplicationModel
<DataContract>
Public Class SelectionModel
    Inherits AppModelItem

    Public Sub New(appModel As AppModel)
        MyBase.New(appModel)
        Title = "Selection Model"
        IsMandatory = True
    End Sub

    Private WithEvents _SelectionLists As SelectionLists

    <DataMember> <Browsable(False)>
    Public Property SelectionLists As SelectionLists
        Get
            ' Created on first read so callers never see Nothing; because the field is WithEvents,
            ' this assignment also attaches the CollectionChanged handler.
            If _SelectionLists Is Nothing Then
                _SelectionLists = New SelectionLists
            End If
            Return _SelectionLists
        End Get
        Set(value As SelectionLists)
            _SelectionLists = value
        End Set
    End Property

    Private Sub OnSelectionListsCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _SelectionLists.CollectionChanged
        RaisePropertyChanged("SelectionLists")
    End Sub

    Public Function AddNewSelectionList(dataNode As DataNode) As SelectionList
        If dataNode Is Nothing Then Throw New System.ArgumentNullException("dataNode")

        ' The node's own Title becomes the list title.
        Return AddNewSelectionList(dataNode, dataNode.Title)

    End Function

    Public Function AddNewSelectionList(dataNode As DataNode, title As String) As SelectionList
        ' The list receives the owning collection before it is added to that collection.
        Dim newSelectionList = New SelectionList(dataNode, SelectionLists)
        newSelectionList.Title = title
        SelectionLists.Add(newSelectionList)

        Return newSelectionList
    End Function

End Class

End Namespace
