' Placeholder entry for a collection that carries only a header; ToString returns it, so lists
' without an item template show the header text.
Namespace Controls

    ''' <summary>
    ''' Hilfsklasse für Pseudoeintrag in Collection
    ''' </summary>
    Public Class NullItem

        Public Sub New(header As String)
            Me.Header = header
        End Sub

        Private _Header As String
        Public Property Header As String
            Get
                Return _Header
            End Get
            Set(value As String)
                _Header = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return Header
        End Function

    End Class

End Namespace
