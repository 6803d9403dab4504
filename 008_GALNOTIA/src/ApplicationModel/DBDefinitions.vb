Imports System.Collections.Generic
Imports System.Runtime.Serialization
Namespace ApplicationModel

    ''' <summary>
    ''' Collection of DBDefinitons used by server.
    ''' </summary>
    <CollectionDataContract()> _
    Public Class DBDefinitions
        Inherits Dictionary(Of Guid, DBDefinition)
    End Class

End Namespace
