' Save and open dialogs both take FileDialogProperties and return a String.
Namespace Dialogs
    Public Interface IFileDialog
        Function ShowSaveDialog(properties As FileDialogProperties) As String
        Function ShowOpenDialog(properties As FileDialogProperties) As String
    End Interface
End Namespace
