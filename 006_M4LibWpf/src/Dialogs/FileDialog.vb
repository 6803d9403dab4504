' Implements IFileDialog with the WPF Microsoft.Win32 open and save dialogs. It copies the
' caller's FileDialogProperties onto the dialog, shows it modally and returns the chosen path.
Imports GALNOTIA.Dialogs

Namespace Dialogs
    Public Class FileDialog
        Implements GALNOTIA.Dialogs.IFileDialog

        Public Sub New()
        End Sub

        Public Function ShowOpenDialog(ByVal properties As FileDialogProperties) As String Implements GALNOTIA.Dialogs.IFileDialog.ShowOpenDialog
            Dim dialog As New Microsoft.Win32.OpenFileDialog()
            ' A Nothing properties argument fails with ArgumentNullException before any dialog is
            ' shown.
            If properties Is Nothing Then
                Throw New ArgumentNullException("properties")
            End If
            dialog.ValidateNames = True
            dialog.Title = properties.Title
            dialog.InitialDirectory = properties.InitialDirectory
            dialog.DefaultExt = properties.DefaultExt
            dialog.Filter = properties.Filter

            ' ShowDialog returns a nullable Boolean. Only True yields the path; a cancel (False)
            ' or Nothing both return Nothing to the caller.
            Return If(dialog.ShowDialog() = True, dialog.FileName, Nothing)
        End Function

        Public Function ShowSaveDialog(properties As FileDialogProperties) As String Implements GALNOTIA.Dialogs.IFileDialog.ShowSaveDialog
            Dim dialog As New Microsoft.Win32.SaveFileDialog()
            If properties Is Nothing Then
                Throw New ArgumentNullException("properties")
            End If
            dialog.ValidateNames = True
            dialog.Title = properties.Title
            dialog.InitialDirectory = properties.InitialDirectory
            dialog.DefaultExt = properties.DefaultExt
            dialog.Filter = properties.Filter
            ' Unlike the open dialog, the save dialog is prefilled with the suggested file name.
            dialog.FileName = properties.DefaultFileName
            Return If(dialog.ShowDialog() = True, dialog.FileName, Nothing)
        End Function
    End Class
End Namespace
