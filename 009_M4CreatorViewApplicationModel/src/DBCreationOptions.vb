Public Class DBCreationOptions
    ''' <summary>
    ''' Defaults to False, so field changes during database creation need explicit opt-in.
    ''' </summary>
    Public Property AlterFields As Boolean
End Class

''' <summary>
''' Asks for the creation options through the dialog front registered in ImplementationType, which
''' is created anew on each call.
''' </summary>
Public Class DBCreationOptionsView

    Public Shared Property ImplementationType As Type

    ''' <summary>
    ''' Nothing when the dialog was cancelled.
    ''' </summary>
    Public Shared Function ShowDialog() As DBCreationOptions
        Dim dialog As IDBCreationOptionsDialog = Activator.CreateInstance(ImplementationType)
        Return dialog.ShowDialog()
    End Function

End Class
