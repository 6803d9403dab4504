Imports M4View.Messaging
Imports M4LibWpf.Components
Imports M4CreatorView.License

Namespace License
    Public Class LicenseControl
        Inherits ComponentControl

        Sub New()

            ' Dieser Aufruf ist für den Designer erforderlich.
            InitializeComponent()

            View = New LicenseControlView()

            ' The control itself is the data context, so the XAML binds through View paths.
            Me.DataContext = Me

        End Sub

        Property View As LicenseControlView

        Private Sub OnRemoveLicense(sender As Object, e As Windows.RoutedEventArgs)
            ' Errors are shown to the user instead of leaving the click handler.
            Try
                ' The view removes its SelectedLicense, the licence selected in the list.
                View.RemoveLicense()
            Catch ex As Exception
                MessageView.Show("Exception in LicenseControl.OnRemoveLicense: " & ex.Message, ex)
            End Try
        End Sub

        Private Sub OnRegisterAndRefresh(sender As Object, e As Windows.RoutedEventArgs)
            Try
                ' Refresh uses View.SelectedLicense, the licence selected in the list.
                If (View.SelectedLicense Is Nothing) Then
                    MessageView.Show("No license selected!", MessageButtons.Ok, MessageSeverity.Exception)
                Else
                    View.RegisterAndRefresh(View.SelectedLicense)
                End If
            Catch ex As Exception
                MessageView.Show("Exception on registration refresh:" & vbCrLf & ex.Message, ex)
            End Try
        End Sub
    End Class
End Namespace
