' Serializable list of arbitrary objects, adding nothing to List(Of Object).
Imports System.Runtime.Serialization

Namespace ApplicationModel

    <CollectionDataContract()>
    Public Class TitledListItemParameter
        Inherits List(Of Object)
    End Class


End Namespace
