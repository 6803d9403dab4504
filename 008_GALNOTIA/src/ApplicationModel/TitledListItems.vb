Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization

Namespace ApplicationModel
    ''' <summary>
    ''' Collection of ITitledListItem.
    ''' </summary>
    <CollectionDataContract()>
    Public Class TitledListItems
        Inherits ObservableCollection(Of ITitledListItem)

    End Class

End Namespace
