' Backs the About screen with three button handlers: two copy application details to the clipboard
' through ClipboardView, and one opens the license page. Each handler catches any exception and
' reports it through MessageView. The report passes the exception itself along with a message that
' names the failing handler.
Imports System.ComponentModel
Imports System.Windows
Imports M4LibWpf.Components
Imports M4View.Common
Imports M4View.Messaging

Namespace MainControls
Public Class AboutControl
    Inherits ComponentControl

#Region "Create and Destroy"
    Public Sub New()
        InitializeComponent()

    End Sub
#End Region

#Region "Event Handlers"
    Private Sub OnCopyApplicationInfo(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' AppInfo is read when the button is clicked, so the copied text reflects the current
            ' binding state.
            ClipboardView.SetText(SharedView.BindingView.AppInfo)
        Catch ex As System.Exception
            MessageView.Show("Exception in OnCopyApplicationInfo: " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    Private Sub OnCopyCustomComponents(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ClipboardView.SetText(SharedView.CustomComponents)
        Catch ex As System.Exception
            MessageView.Show("Exception in OnCopyCustomComponents: " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    Private Sub OnGetLicense(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            System.Diagnostics.Process.Start("http://license.example")
        Catch ex As System.Exception
            MessageView.Show("Exception in OnGetLicense: " & vbCrLf & ex.Message, ex)
        End Try
    End Sub
#End Region

End Class
End Namespace
