' Modal WPF dialog for confirming database creation options. OK and Cancel set DialogResult and
' close the window. ShowDialog then returns options built from the current AlterFields user
' setting, or Nothing when the user did not confirm.
Imports System.Windows
Imports System.Windows.Input
Imports M4CreatorView.ApplicationModel

Namespace ApplicationModel
    Public Partial Class DBCreationOptionsDialog
        Implements IDBCreationOptionsDialog
        Public Sub New()
            InitializeComponent()

            ' Owning the dialog to the main window keeps it above that window while it is open.
            Me.Owner = Application.Current.MainWindow

        End Sub
        Private Sub OnHeaderMouseDown(sender As Object, e As MouseButtonEventArgs) Handles HeaderBorder.MouseDown

            If e.ChangedButton = MouseButton.Left Then
                Me.DragMove()
            End If
        End Sub

        Public Function ShowDialog() As DBCreationOptions Implements IDBCreationOptionsDialog.ShowDialog

            MyBase.ShowDialog()
            ' DialogResult is a nullable Boolean, so anything but True, including closing the
            ' window from its frame, takes the Nothing branch.
            If DialogResult Then
                Return New DBCreationOptions With {.AlterFields = GALNOTIA.M4App.UserSettings.AlterFields}
            Else
                Return Nothing

            End If

        End Function

        Private Sub OnOKClick(sender As Object, e As RoutedEventArgs)
            Me.DialogResult = True
            Me.Close()
        End Sub

        Private Sub OnCancelClick(sender As Object, e As RoutedEventArgs)
            Me.DialogResult = False
            Me.Close()

        End Sub


    End Class

End Namespace
