Public Class DBCreationOptions
    ''' <summary>
    ''' Defaults to False, so field changes during database creation need explicit opt-in.
    ''' </summary>
    Public Property AlterFields As Boolean
End Class
