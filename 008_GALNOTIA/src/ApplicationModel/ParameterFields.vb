' An observable ParameterField collection marked for data contract collection serialization.
Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization

Namespace ApplicationModel
<CollectionDataContract>
Public Class ParameterFields : Inherits ObservableCollection(Of ParameterField)

End Class

End Namespace
