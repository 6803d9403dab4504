Namespace Dialogs
    Public Class FileDialogProperties
        Public Property Title As String
        Public Property Filter As String
        Public Property InitialDirectory As String
        Public Property DefaultExt As String
        Public Property DefaultFileName As String
    End Class

    ''' <summary>
    ''' Static access to the file dialog of ImplementationType (an IFileDialog), which the program
    ''' registers at its start. A new instance serves each call.
    ''' </summary>
    Public Class FileDialogView

        Public Shared Property ImplementationType As Type

        Private Shared Function Instance() As IFileDialog
            Return Activator.CreateInstance(ImplementationType)
        End Function

        ''' <summary>The chosen path, or "" when cancelled.</summary>
        Public Shared Function ShowOpenDialog(properties As FileDialogProperties) As String
            Return If(Instance().ShowOpenDialog(properties), "")
        End Function

        ''' <summary>The chosen path, or "" when cancelled.</summary>
        Public Shared Function ShowSaveDialog(properties As FileDialogProperties) As String
            Return If(Instance().ShowSaveDialog(properties), "")
        End Function

    End Class
End Namespace
