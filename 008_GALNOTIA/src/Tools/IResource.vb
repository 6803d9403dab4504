' Looks up a resource by string key and returns it as an untyped Object.
Namespace Tools
    Public Interface IResource
        Function FindResource(key As String) As Object
    End Interface
End Namespace
