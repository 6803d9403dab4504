' Modal message window behind IMessageWindow. Show wraps the MessageData in a MessageDialogView,
' takes the main window as owner when it is visible, and blocks in ShowDialog. It then returns
' whichever result a button handler stored before closing. DataContext is the window itself, so
' the markup binds through the View property.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports M4View.Messaging

Namespace Dialogs
    Partial Public Class MessageDialog
        Implements IMessageWindow

        ''' <summary>
        ''' Starts as OK, which is what Show returns if the window closes without any result button
        ''' being pressed.
        ''' </summary>
        Private result As M4View.Messaging.MessageResult = MessageResult.OK
        Public Property View As MessageDialogView

        Private Sub OnHeaderMouseDown(sender As Object, e As MouseButtonEventArgs) Handles HeaderBorder.MouseDown
            ' DragMove works only while the left button is held, so presses of other buttons are
            ' ignored.
            If e.ChangedButton = MouseButton.Left Then
                Me.DragMove()
            End If
        End Sub

        Public Function Show(messageData As MessageData) As M4View.Messaging.MessageResult Implements M4View.Messaging.IMessageWindow.Show
            Me.View = New M4View.Messaging.MessageDialogView(messageData)
            If Application.Current.MainWindow.IsVisible Then Owner = Application.Current.MainWindow
            DataContext = Me
            Me.ShowDialog()
            Return result
        End Function

        Private Sub OnOK(sender As Object, e As RoutedEventArgs)
            result = MessageResult.OK
            Close()
        End Sub

        Private Sub OnYes(sender As Object, e As RoutedEventArgs)
            result = MessageResult.Yes
            Close()
        End Sub

        Private Sub OnNo(sender As Object, e As RoutedEventArgs)
            result = MessageResult.No
            Close()
        End Sub

        Private Sub OnCancel(sender As Object, e As RoutedEventArgs)
            result = MessageResult.Cancel
            Close()
        End Sub

        Private Sub OnSendException(sender As Object, e As RoutedEventArgs)
            View.SendException()
        End Sub

        Private Sub OnCopyInfo(sender As Object, e As Navigation.RequestNavigateEventArgs)
            Clipboard.SetText(View.MessageData.Info)
        End Sub

    End Class
End Namespace
