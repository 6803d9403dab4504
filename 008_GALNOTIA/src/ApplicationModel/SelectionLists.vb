' Observable collection of SelectionList items, serialized as a data-contract collection with no
' added behaviour.
Imports System.Collections.ObjectModel
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

Namespace ApplicationModel
<CollectionDataContract>
Public Class SelectionLists
    Inherits ObservableCollection(Of SelectionList)

End Class
End Namespace
