Namespace Extensions

    ''' <summary>
    ''' {ext:StaticResource key}: the resource under key, looked up as WPF's StaticResource does.
    ''' </summary>
    Public Class StaticResource
        Inherits StaticResourceExtension

        Public Sub New()
        End Sub

        Public Sub New(resourceKey As Object)
            MyBase.New(resourceKey)
        End Sub

    End Class

End Namespace
