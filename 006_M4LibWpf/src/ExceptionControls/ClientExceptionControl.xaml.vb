' Shows an error message to the user. The constructor wraps the incoming MessageData in a
' MessageDialogView and makes the control its own DataContext, so the XAML binds through the View
' property. The hyperlink handlers ignore the link target and instead switch the main window area
' through SharedView.MainControlsView. The other handlers copy the message info to the clipboard
' or pass the exception on through View.SendException.
Imports System.Windows
Imports System.Windows.Navigation
Imports M4LibWpf.Components
Imports M4View.Messaging
Imports M4View.Common

Namespace ExceptionControls
Public Class ClientExceptionControl
    Inherits ComponentControl

#Region "Fields"
    Private _View As MessageDialogView
#End Region

#Region "Public Properties"
    Public Property View() As MessageDialogView
        Get
            Return _View
        End Get
        Set(ByVal value As MessageDialogView)
            ' The setter raises no change notification, so bindings keep reading the view assigned
            ' in the constructor.
            _View = value
        End Set
    End Property
#End Region

#Region "Create and Destroy"
    Public Sub New(messageData As MessageData)
        InitializeComponent()
        View = New MessageDialogView(messageData)
        Me.DataContext = Me
    End Sub
#End Region

#Region "Event Handlers"
    Private Sub OnShowUserDBDefinitions(sender As System.Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
        SharedView.MainControlsView.ShowMainControl(M4View.Main.MainControlType.UserDBDefinitionsControl)
    End Sub

    Private Sub OnShowDBDefinitionSelector(sender As System.Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
        SharedView.MainControlsView.ShowMainControl(M4View.Main.MainControlType.DBDefinitionSelectorControl)
    End Sub

    Private Sub OnShowClient(ByVal sender As Object, ByVal e As System.Windows.Navigation.RequestNavigateEventArgs)
        SharedView.MainControlsView.ShowMainControl(M4View.Main.MainControlType.ClientControl)
    End Sub

    Private Sub OnCopyInfo(ByVal sender As Object, ByVal e As System.Windows.Navigation.RequestNavigateEventArgs)
        ' Copies whatever Info holds at click time through the WPF Clipboard.
        Clipboard.SetText(View.MessageData.Info)
    End Sub

    Private Sub OnSendException(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        View.SendException()
    End Sub
#End Region
End Class
End Namespace
