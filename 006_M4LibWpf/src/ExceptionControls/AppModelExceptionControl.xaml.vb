' Shows an exception's details inside the main area. It wraps the MessageData in a
' MessageDialogView and uses the control itself as DataContext, so the markup binds through View.
' Its link handlers switch the main area, via SharedView.MainControlsView, to the user database
' definitions, the database definition selector or the app database creator control. Other
' handlers copy the info text or send the exception.
Imports M4View.Common
Imports M4View.Main
Imports M4View.Messaging
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls

Namespace ExceptionControls
    Partial Public Class AppModelExceptionControl
        Inherits M4LibWpf.Components.ComponentControl

        Public Property View As MessageDialogView

        ''' <summary>
        ''' View is assigned before DataContext is set, so the bindings find it populated when they
        ''' first evaluate.
        ''' </summary>
        Public Sub New(messageData As MessageData)
            MyBase.New()
            InitializeComponent()
            View = New MessageDialogView(messageData)
            DataContext = Me
        End Sub

        Private Sub OnShowUserDBDefinitions(sender As Object, e As Navigation.RequestNavigateEventArgs)
            SharedView.MainControlsView.ShowMainControl(MainControlType.UserDBDefinitionsControl)
        End Sub

        Private Sub OnShowDBDefinitionSelector(sender As Object, e As Navigation.RequestNavigateEventArgs)
            SharedView.MainControlsView.ShowMainControl(MainControlType.DBDefinitionSelectorControl)
        End Sub

        Private Sub OnShowAppDBCreator(sender As Object, e As Navigation.RequestNavigateEventArgs)
            SharedView.MainControlsView.ShowMainControl(MainControlType.AppDBCreatorControl)
        End Sub

        Private Sub OnCopyInfo(sender As Object, e As Navigation.RequestNavigateEventArgs)
            Clipboard.SetText(View.MessageData.Info)
        End Sub

        Private Sub OnSendException(sender As Object, e As RoutedEventArgs)
            View.SendException()
        End Sub
    End Class
End Namespace
