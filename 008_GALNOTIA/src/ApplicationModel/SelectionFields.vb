' Observable collection of SelectionField items, serialized as a data-contract collection.
Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization

Namespace ApplicationModel
<CollectionDataContract>
Public Class SelectionFields
    Inherits ObservableCollection(Of SelectionField)

End Class
End Namespace
